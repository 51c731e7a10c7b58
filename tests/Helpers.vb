Imports System.IO
Imports System.Threading

''' <summary>
''' Reaches the game's private state, holds keys on the X display and reads what the sound
''' stand-in writes to standard error.
''' </summary>
Module Helpers
    Private ReadOnly Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static
    Private Loaded As Boolean
    Private ReadOnly Canvas As New Bitmap(640, 480) ' kept: a Graphics does not keep its Bitmap alive

    ''' <summary>Loads the fonts, pictures and sounds once, as Form1_Load does.</summary>
    Sub Init()
        If Not Loaded Then VbScreen.EndreSkjermStørrelse() : Loaded = True
        Mario.Sound = True : Mario.ExitGame = False : VbScreen.Speed = 1
    End Sub

    Function GetF(name As String, Optional m As Type = Nothing) As Object
        Return If(m, GetType(Mario)).GetField(name, Flags).GetValue(Nothing)
    End Function

    Sub SetF(name As String, value As Object, Optional m As Type = Nothing)
        Call If(m, GetType(Mario)).GetField(name, Flags).SetValue(Nothing, value)
    End Sub

    Property Pl As Mario.Player
        Get
            Return GetF("Player_Renamed")
        End Get
        Set(value As Mario.Player)
            SetF("Player_Renamed", value)
        End Set
    End Property

    Function Tiles() As String(,)
        Return GetF("Bokser")
    End Function

    Function Objects() As Mario.Objekter()
        Return GetF("Objekter_Renamed")
    End Function

    ReadOnly Property Coins As Short
        Get
            Return GetF("Penger")
        End Get
    End Property

    ''' <summary>A fresh game on the given level with the player at (x, y).</summary>
    Function Level(n As Short, Optional x As Double = -1, Optional y As Double = -1) As Graphics
        Dim p As Mario.Player = Nothing
        p.Level = n : p.Liv = 5 : p.Hjerter = 1 : p.MaxH = 3
        Pl = p
        Mario.GameOver = False : SetF("Penger", 0S)
        Mario.LoadLevel(Nothing, n)
        p = Pl
        If x >= 0 Then p.X = x
        If y >= 0 Then p.Y = y
        Pl = p
        Return Graphics.FromImage(Canvas)
    End Function

    ''' <summary>Runs DoTicks count times and returns the last result (0 running, 1 restart).</summary>
    Function Ticks(g As Graphics, count As Integer) As Integer
        Dim r As Integer
        For i As Integer = 1 To count
            r = GetType(Mario).GetMethod("DoTicks", Flags).Invoke(Nothing, {g, 1.0})
        Next
        Return r
    End Function

    Sub Xdo(args As String)
        Process.Start("xdotool", args).WaitForExit()
    End Sub

    ''' <summary>Runs action with the keys held down on the X display.</summary>
    Sub Hold(keys As String, action As Action)
        Xdo("keydown " & keys)
        Thread.Sleep(50)
        Try
            action()
        Finally
            Xdo("keyup " & keys)
            Thread.Sleep(50)
        End Try
    End Sub

    ''' <summary>Runs a shell script of xdotool steps in the background; k presses a key.</summary>
    Function Script(steps As String) As Process
        Return Process.Start("bash", "-c ""k(){ xdotool keydown $1; sleep 0.2; xdotool keyup $1; sleep 0.2; }; " & steps & """")
    End Function

    ''' <summary>Runs Mario.Game while steps press keys, and ends it after seconds.</summary>
    Sub RunGame(steps As String, seconds As Double)
        SetF("CurrentSelect", 0S, GetType(VbScreen))
        Dim s = Script(steps)
        Dim t As New Thread(Sub()
                                Thread.Sleep(CInt(seconds * 1000))
                                Mario.ExitGame = True
                            End Sub)
        t.Start()
        Mario.Game()
        t.Join() : s.WaitForExit()
        Mario.ExitGame = False
    End Sub

    ''' <summary>Runs the menu while steps press keys, from the given line.</summary>
    Sub RunMenu(steps As String, line As Short)
        SetF("CurrentSelect", line, GetType(VbScreen))
        Dim s = Script(steps)
        VbScreen.Start()
        s.WaitForExit()
    End Sub

    Private Declare Function dup Lib "libc" (fd As Integer) As Integer
    Private Declare Function dup2 Lib "libc" (fd As Integer, fd2 As Integer) As Integer
    Private Declare Function close Lib "libc" (fd As Integer) As Integer
    Private Declare Function openFile Lib "libc" Alias "open" (path As String, flags As Integer, mode As Integer) As Integer

    ''' <summary>The lines that the sound stand-in writes while action runs.</summary>
    Function Sounds(action As Action) As String
        Dim file = Path.GetTempFileName()
        Dim saved = dup(2)
        Dim fd = openFile(file, 577, 420) ' O_WRONLY Or O_CREAT Or O_TRUNC, 0644
        dup2(fd, 2) : close(fd)
        Try
            action()
        Finally
            dup2(saved, 2) : close(saved)
        End Try
        Return System.IO.File.ReadAllText(file)
    End Function
End Module
