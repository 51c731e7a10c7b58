Imports System.Drawing.Drawing2D

''' <summary>
''' Menu drawing and input, display scaling and loading or releasing resources.
''' </summary>
Module VbScreen

    ' Bakgrunn:
    Public BackColor As Color
    Public MenuFont As Font
    Public GameFont As Font
    ' Skjermens størrelse:
    Public ScreenHeight As Long = 480
    Public ScreenWidth As Long = 640
    ' Bakgrunnsflaten:
    Public ScreenRect As Rectangle = New Rectangle(0, 0, ScreenWidth, ScreenHeight)

    ' Skjermen:
    Public ScaledWidth As Double = ScreenWidth
    Public ScaledHeight As Double = ScreenHeight
    Public ScaledTransform As Matrix = New Matrix
    ' Dobbel bufering! 
    Public context As BufferedGraphicsContext = BufferedGraphicsManager.Current

    ' Start meny:
    Private Tell As Short
    ''' <summary>
    ''' Zero-based index of the highlighted menu line, counted in the order DrawStart draws them.
    ''' </summary>
    Private CurrentSelect As Short
    ''' <summary>
    ''' The arrow keys keep this between 0 and 50.
    ''' </summary>
    Public Speed As Short = 1

    ' Bilder
    Public Pic(1) As Image

    ' Endre skjerm størrelse:
    Public Function EndreSkjermStørrelse()
        ' Dobbel bufering! 
        Dim context As BufferedGraphicsContext = BufferedGraphicsManager.Current
        'this sets the maximum size of the buffer to the size of
        'the primary display. 
        context.MaximumBuffer = Screen.PrimaryScreen.Bounds.Size
        ' Ting jeg endret!
        BackColor = Color.Aqua
        MenuFont = Form1.Font
        ' Menu text is Times New Roman at 36 points, and GameFont is the same face at 24.
        MenuFont = Microsoft.VisualBasic.Compatibility.VB6.Support.FontChangeName(MenuFont, "Times New Roman")
        MenuFont = Microsoft.VisualBasic.Compatibility.VB6.Support.FontChangeSize(MenuFont, 36)
        GameFont = MenuFont
        GameFont = Microsoft.VisualBasic.Compatibility.VB6.Support.FontChangeSize(MenuFont, 24)
        ' These are disposed in Clean.
        Pic(0) = Image.FromFile(GetResourcePath("Ting.png"))
        Pic(1) = Image.FromFile(GetResourcePath("Ani.png"))
        LoadWAV("box.wav")
        LoadWAV("jingle.wav")
        LoadWAV("nothing.wav")
    End Function

    ' Avslutt spillet:
    Public Function Clean()
        ' The path is quoted because MCI splits its command string on spaces.
        mciSendString("close """ & GetResourcePath("bomber.mid") & """", vbNullString, 0, 0)
        UnloadWAV()
        ' Entries are Nothing if Clean runs before the pictures are loaded.
        For Each item As Image In Pic
            If item IsNot Nothing Then
                item.Dispose()
            End If
        Next
        End
    End Function

    'Not the best way to load resources, but works good enough
    Public Function GetResourcePath(ByVal fileName As String) As String
        ' Resolved against the program folder, not the working directory.
        Return System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Resources", fileName)
    End Function
    Public Function GetLevelPath(ByVal levelName As String) As String
        Return System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Levels", levelName)
    End Function

    ' Dette må tilføyes for å skalere screen.
    Public Sub UpdateScale(ByVal newSize As Rectangle)
        ' Størrelsen på skjermen:
        Dim DisplaySize As Size = Screen.PrimaryScreen.Bounds.Size
        ' We need to take the min of our current maximised/minimised size and the 
        ' resolution of the screen to prevent the height/width of the form from 
        ' hitting the border of the screen. If this happens, it'll start adding 
        ' scroll bars, which is undesirable for this application.
        Dim scaleX As Double = Math.Min(newSize.Width, DisplaySize.Width) / ScreenWidth
        ' Clamped to the display so the client area never grows past the screen.
        Dim scaleY As Double = Math.Min(newSize.Height, DisplaySize.Height) / ScreenHeight
        ' One factor for both axes keeps the 640x480 proportions: 1280x720 gives 2 and 1.5, so 1.5
        ' and a 960x720 picture.
        Dim scale As Double = Math.Min(scaleX, scaleY)
        Dim newTransform As Matrix = New Matrix                    ' this is the newest transform matrix
        newTransform.Scale(scale, scale)                           ' scale everything
        ScaledWidth = ScreenWidth * scale
        ScaledHeight = ScreenHeight * scale
        ScaledTransform = newTransform                             ' finally, save the matrix
    End Sub

    ' Start game:
    Public Sub Start()
        ' One latch per key (down, up, left, right, Enter), so a held key acts once per press.
        Dim down(4) As Short
        Dim DoOnce As Short
        ' DoOnce is 1 when the Resume line is shown, which pushes every later line down one index.
        If GameOver = False Then
            DoOnce = 1
        Else
            DoOnce = 0
        End If
        ' The loop also ends by Exit Do, or never returns because Clean ends the program.
        Do Until ExitGame = True

            '--- (for double buffered drawing for smooth moving)
            Using W As Graphics = Form1.CreateGraphics, bfr As BufferedGraphics = context.Allocate _
            (W, New Rectangle(0, 0, CInt(ScaledWidth), CInt(ScaledHeight)))    ' (+1 autoamtically lost due to .5 rounding...)
                '--- scale the buffer
                bfr.Graphics.Transform = ScaledTransform
                '--- draw the background
                Using br As New SolidBrush(BackColor)
                    bfr.Graphics.FillRectangle(br, ScreenRect)
                End Using
                '--- draw everything
                DrawStart(bfr.Graphics)
                ' Multi tast: hver tast har sin egen plass i arrayen, så et trykk bare teller én gang:
                If GetKeyState(VK_DOWN) < 0 Then
                    If down(0) = 0 Then
                        down(0) = 1
                        ' Dobbelsjekk! Man skal ikke hoppe over!
                        CurrentSelect += 1S
                        ' Wraps past the last line: with Resume there are 5 lines (0..4), without
                        ' it 4 (0..3).
                        If CurrentSelect = 4 + DoOnce Then
                            CurrentSelect = 0S
                        End If
                    End If
                Else
                    down(0) = 0
                End If
                If GetKeyState(VK_UP) < 0 Then
                    If down(1) = 0 Then
                        down(1) = 1
                        ' Dobbelsjekk! Man skal ikke hoppe over!
                        CurrentSelect -= 1S
                        If CurrentSelect = -1S Then
                            CurrentSelect = 3S + DoOnce
                        End If
                    End If
                Else
                    down(1) = 0
                End If
                ' Hvis CurrentSelect er Speed eller Sound kan dette skje:
                If CurrentSelect = 1S + DoOnce Or CurrentSelect = 2S + DoOnce Then
                    If GetKeyState(VK_LEFT) < 0 Then
                        If down(2) = 0 Then
                            down(2) = 1
                            ' Reads as (Speed = 0) = False, so Speed stops at 0.
                            If Speed = 0 = False And CurrentSelect = 1S + DoOnce Then
                                Speed -= 1
                            End If
                            If CurrentSelect = 2 + DoOnce Then
                                ' Left and right both just toggle Sound.
                                Sound = Not (Sound)
                            End If
                        End If
                    Else
                        down(2) = 0
                    End If
                    If GetKeyState(VK_RIGHT) < 0 Then
                        If down(3) = 0 Then
                            down(3) = 1
                            If Speed = 50 = False And CurrentSelect = 1S + DoOnce Then
                                Speed += 1
                            End If
                            If CurrentSelect = 2 + DoOnce Then
                                Sound = Not (Sound)
                            End If
                        End If
                    Else
                        down(3) = 0
                    End If
                End If
                If GetKeyState(Keys.Return) < 0 Then
                    If down(4) = 0 Then
                        down(4) = 1
                        ' Without Resume, index 0 is New Game.
                        If GameOver = True Then
                            If CurrentSelect = 0S + DoOnce Then
                                Exit Do
                            ElseIf CurrentSelect = 3S + DoOnce Then
                                Clean()
                            End If
                        Else
                            ' With Resume, 0 is Resume (sets Igjen) and 1 is New Game.
                            If CurrentSelect = 0S Then
                                Igjen = True
                                Exit Do
                            ElseIf CurrentSelect = 0S + DoOnce Then
                                Exit Do
                            ElseIf CurrentSelect = 3S + DoOnce Then
                                Clean()
                            End If
                        End If
                    End If
                Else
                    down(4) = 0
                End If
                '--- make sure all is displayed
                Application.DoEvents()
                '--- draw the completed buffer to the screen
                ' (through a Graphics made after DoEvents, which may have closed the window)
                Using target As Graphics = Form1.CreateGraphics
                    bfr.Render(target)
                End Using
                '--- let the CPU cool down for a sec
                System.Threading.Thread.Sleep(30)
                '--- done!
            End Using
        Loop
    End Sub

    ' Start menyen:
    Private Sub DrawStart(ByVal g As Graphics)
        ' Reset every frame so line numbering starts again at the top.
        Tell = 0
        If GameOver = False Then
            PrintText(g, "Resume", MenuFont)
        End If
        PrintText(g, "New Game", MenuFont)
        PrintText(g, "Speed: " & Speed, MenuFont)
        PrintText(g, "Sound: " & Sound, MenuFont)
        PrintText(g, "End", MenuFont)
    End Sub
    Private Sub PrintText(ByVal g As Graphics, ByRef Text As String, ByVal font As Font)
        Tell += 1S
        ' Valgt linje tegnes i rødt:
        Dim Farg As Brush = IIf(Tell - 1S = CurrentSelect, Brushes.Red, Brushes.Black)
        Dim Xpos As Integer = (ScreenWidth / 2) - (Compatibility.TextWidth(g, font, Text) / 2)
        ' Each line sits one text height below the previous; the second line is drawn 36 above the
        ' vertical centre.
        Dim Ypos As Integer = (ScreenHeight / 2) - ((2 - Tell) * Compatibility.TextHeight(g, font, "A")) - 36
        g.DrawString(Text, font, Farg, Xpos, Ypos)
    End Sub
End Module
