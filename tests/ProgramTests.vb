Imports System.IO
Imports System.Threading

''' <summary>
''' Project1.exe run as its users run it, in the Xvfb display, driven by xdotool.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    Private ReadOnly Game As Process
    Private ReadOnly Err As New Text.StringBuilder

    ''' <summary>
    ''' xUnit builds one instance per test, so each test runs its own Project1.exe under mono. The
    ''' program starts in the test binaries' folder, and the asserts build Resources paths from that
    ''' same folder.
    ''' </summary>
    Public Sub New()
        Game = New Process()
        Game.StartInfo = New ProcessStartInfo("mono", "Project1.exe") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
            .UseShellExecute = False, .RedirectStandardError = True}
        AddHandler Game.ErrorDataReceived, Sub(s, e)
                                               SyncLock Err
                                                   Err.AppendLine(e.Data)
                                               End SyncLock
                                           End Sub
        Game.Start()
        Game.BeginErrorReadLine()
        ' This polls for up to 10 s (100 × 100 ms) for the window to appear. It then waits 1.5 s
        ' more so the menu is drawn and its sounds are opened.
        For i As Integer = 1 To 100
            If Window() <> "" Then Exit For
            Thread.Sleep(100)
        Next
        Thread.Sleep(1500)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' WaitForExit after Kill ensures the next test's window search finds only its own process.
        If Not Game.HasExited Then Game.Kill()
        Game.WaitForExit()
    End Sub

    ''' <summary>
    ''' xdotool prints the ids of visible windows whose title is exactly Form1. An empty string
    ''' means that no window is shown yet.
    ''' </summary>
    Private Function Window() As String
        Dim x As New Process()
        x.StartInfo = New ProcessStartInfo("xdotool", "search --onlyvisible --name ^Form1$") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        x.Start()
        Dim id = x.StandardOutput.ReadToEnd().Trim()
        x.WaitForExit()
        Return id
    End Function

    Private Sub Key(k As String)
        ' Each key is held 200 ms and then followed by a 200 ms pause, the same rhythm as k in
        ' Helpers.Script.
        Xdo("keydown " & k) : Thread.Sleep(200) : Xdo("keyup " & k) : Thread.Sleep(200)
    End Sub

    Private Function Shot() As Bitmap
        Dim file = Path.GetTempFileName() & ".png"
        ' ImageMagick's import saves the window as a PNG. The copy keeps the pixels after Using
        ' disposes the Bitmap loaded from the file.
        Process.Start("import", "-window " & Window() & " " & file).WaitForExit()
        Using b As New Bitmap(file)
            Return New Bitmap(b)
        End Using
    End Function

    Private Function Sounds() As String
        ' The pause lets lines still in the pipe reach Err before the snapshot is taken.
        Thread.Sleep(300)
        SyncLock Err
            Return Err.ToString()
        End SyncLock
    End Function

    ''' <summary>The menu's text lines, top to bottom, and the index of the red one.</summary>
    Private Function Menu(b As Bitmap) As Tuple(Of Integer, Integer)
        ' A pixel row counts as text if it has a dark pixel within x 100–600 and y 50–450, or any
        ' strong red pixel. Each run of text rows is one menu line. red takes the index of the
        ' line being counted. For example, four runs with red in the first give (4, 0).
        Dim lines = 0, red = -1, inLine = False
        For y As Integer = 0 To b.Height - 1
            Dim text = False, isRed = False
            For x As Integer = 0 To 640
                Dim c = b.GetPixel(x, y)
                If c.R > 200 And c.G < 60 And c.B < 60 Then isRed = True
                If c.R < 60 And c.G < 60 And c.B < 60 And x > 100 And x < 600 And y > 50 And y < 450 Then text = True
                If isRed Then text = True
            Next
            If text And Not inLine Then lines += 1
            If isRed Then red = lines - 1
            inLine = text
        Next
        Return Tuple.Create(lines, red)
    End Function

    Private Function Ended() As Boolean
        ' Returns True only if the program exits within 8 s.
        Return Game.WaitForExit(8000)
    End Function

    <Fact>
    Sub StartShowsTheMenu()
        ' The window is expected to measure 713x494, and the three wave files are opened at start.
        ' The music opens only with a game.
        Assert.Contains("713x494", Run("xdotool", "getwindowgeometry " & Window()))
        For Each wav In {"box.wav", "jingle.wav", "nothing.wav"}
            Assert.Contains("open """ & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", wav) & """", Sounds())
        Next
        Dim b = Shot()
        Assert.Equal(Color.Aqua.ToArgb(), b.GetPixel(20, 20).ToArgb())
        Assert.Equal(Tuple.Create(4, 0), Menu(b))
    End Sub

    <Fact>
    Sub ArrowsMoveTheRedLineAndWrap()
        Key("Up")
        Assert.Equal(Tuple.Create(4, 3), Menu(Shot()))
        Key("Down")
        Assert.Equal(Tuple.Create(4, 0), Menu(Shot()))
        Key("Down")
        Assert.Equal(Tuple.Create(4, 1), Menu(Shot()))
    End Sub

    <Fact>
    Sub NewGameDrawsTheLevelAndPlaysTheMusic()
        Key("Return")
        Thread.Sleep(500)
        Dim mid = """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "bomber.mid") & """"
        ' Stripping vbCr lets the check work with CRLF line endings: open must be directly
        ' followed by play.
        Assert.Contains("open " & mid & vbLf & "play " & mid & vbLf, Sounds().Replace(vbCr, ""))
        ' s maps points of the 640x480 picture onto the window. In the pictures tested here it
        ' works out to 1, but it would follow a taller capture.
        Dim b = Shot(), s = b.Height / 480
        Dim ground = Color.FromArgb(139, 69, 19).ToArgb()
        Assert.Equal(ground, b.GetPixel(300 * s, 400 * s).ToArgb())       ' the ground
        Assert.Equal(ground, b.GetPixel(73 * s, 336 * s).ToArgb())        ' the player on it
        Assert.Equal(Color.Gold.ToArgb(), b.GetPixel(144 * s, 336 * s).ToArgb()) ' a coin
        Assert.Equal(Color.Aqua.ToArgb(), b.GetPixel(300 * s, 150 * s).ToArgb())
        ' Enumerable.Range(12, 28) covers y 12 to 39. Some pixel in column 40 there must be black
        ' text.
        Assert.Contains(True, Enumerable.Range(12, 28).Select(Function(y) b.GetPixel(40, y).ToArgb() = Color.Black.ToArgb()))
    End Sub

    <Fact>
    Sub ResizingDuringPlayScalesThePictureByOneFactor()
        Key("Return")
        ' At 1000x720 the factors are 1000/640 = 1.5625 and 720/480 = 1.5. The smaller one, 1.5,
        ' applies to both axes, giving a 960x720 picture. So x 950 lies on the ground and x 980
        ' lies past the picture.
        Xdo("windowsize " & Window() & " 1000 720")
        Thread.Sleep(1000)
        Dim b = Shot()
        Assert.Equal(Color.FromArgb(139, 69, 19).ToArgb(), b.GetPixel(950, 700).ToArgb()) ' the ground, 1.5 times
        Assert.Equal(Color.Black.ToArgb(), b.GetPixel(980, 700).ToArgb())                ' past the 960x720 picture
    End Sub

    <Fact>
    Sub EndClosesTheSoundsAndEnds()
        Key("Down") : Key("Down") : Key("Down") : Key("Return")
        Assert.True(Ended())
        For Each f In {"bomber.mid", "box.wav", "jingle.wav", "nothing.wav"}
            Assert.Contains("close """ & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", f) & """", Sounds())
        Next
    End Sub

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (name As IntPtr) As IntPtr
    Private Declare Function XInternAtom Lib "libX11.so.6" (d As IntPtr, name As String, onlyIfExists As Boolean) As Long
    Private Declare Function XSendEvent Lib "libX11.so.6" (d As IntPtr, w As Long, propagate As Boolean, mask As Long, ev As Long()) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (d As IntPtr) As Integer

    <Fact>
    Sub ClosingTheWindowEnds()
        ' What a window manager's close button sends: WM_PROTOCOLS with WM_DELETE_WINDOW.
        Dim d = XOpenDisplay(IntPtr.Zero)
        ' ev is the event buffer, in 8-byte fields. Index 4 is the window, 5 the message type, 6
        ' the format, and 7 the first data item.
        Dim ev(23) As Long
        ev(0) = 33 : ev(4) = CLng(Window()) : ev(5) = XInternAtom(d, "WM_PROTOCOLS", False)
        ev(6) = 32 : ev(7) = XInternAtom(d, "WM_DELETE_WINDOW", False)
        ' With an event mask of 0, the event goes to the client that created the window, which is
        ' the program itself.
        XSendEvent(d, ev(4), False, 0, ev)
        XCloseDisplay(d)
        Assert.True(Ended())
    End Sub

    Private Function Run(file As String, args As String) As String
        Dim x As New Process()
        x.StartInfo = New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        x.Start()
        ' Reads all of standard output before waiting for exit.
        Run = x.StandardOutput.ReadToEnd()
        x.WaitForExit()
    End Function
End Class
