''' <summary>
''' One test a job, through the game's own loop: Game and the menu with keys held by xdotool, or
''' DoTicks on the shipped levels.
''' </summary>
Public Class GameTests
    ''' <summary>
    ''' Every test starts with sound on, ExitGame cleared and speed 1. The fonts, pictures and
    ''' sounds load only once, even though xUnit builds a new GameTests for each test.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    <Fact>
    Sub MenuSettingsChangeSpeedAndTurnTheSoundOff()
        Dim s = Sounds(Sub() RunGame("sleep 0.8; k Down; k Right; k Down; k Left; k Up; k Up; k Return; " &
                                     "xdotool keydown Right; sleep 1; xdotool keyup Right", 5.5))
        Assert.Equal(2S, VbScreen.Speed)
        Assert.False(Mario.Sound)
        Assert.True(Coins > 0)
        Assert.DoesNotContain("play", s)
        Assert.DoesNotContain("bomber", s)
    End Sub

    <Fact>
    Sub NewGameStartsLevelOneAndLoopsTheMusic()
        ' This is a stale player: level 2, one life, three hearts and a checkpoint at (40, 10).
        ' New Game must reset every one of these fields.
        Dim p = Pl : p.Liv = 1 : p.Hjerter = 3 : p.XX = 40 : p.YY = 10 : p.Level = 2 : Pl = p
        ' With MusicSeconds at 34, the 4 s run is expected to log the music a second time, as
        ' "play … from 0", besides its first plain play.
        Mario.MusicSeconds = 34
        Dim s = Sounds(Sub() RunGame("sleep 0.5; k Return", 4))
        p = Pl
        ' The reset expects level 1, 5 lives, 1 heart, 3 slots, no checkpoint and the start at
        ' (64, 320), which is tile (2, 10) times 32.
        Assert.Equal({1, 5, 1, 3, 0, 0, 64, 320}, {p.Level, p.Liv, p.Hjerter, p.MaxH, p.XX, p.YY, p.X, p.Y})
        Dim mid = """" & VbScreen.GetResourcePath("bomber.mid") & """"
        Assert.Contains("open " & mid, s)
        ' The vbLf makes sure the plain first play is checked, and not only the later "from 0"
        ' one.
        Assert.Contains("play " & mid & vbLf, s)
        Assert.Contains("play " & mid & " from 0", s)
    End Sub

    <Fact>
    Sub WalkJumpFallAndScroll()
        Dim g = Level(1)
        Hold("Left", Sub() Ticks(g, 10))
        ' The start is X 64, and Left stops one tile further at 32, so column 0 acts as a wall.
        Assert.Equal(32.0, Pl.X)                      ' stopped by the wall
        Hold("Right", Sub() Ticks(g, 50))
        Ticks(g, 1)
        Assert.Equal(432.0, Pl.X)
        ' The canvas is 640 wide, so X plus CameraX equal to 320 keeps the player at its middle.
        Assert.Equal(320, Pl.X + CInt(GetF("CameraX")))   ' the camera keeps the player in the middle
        Dim top = 320.0
        ' Y grows downward, so the smallest Y seen over 14 held ticks is the top of the jump. That
        ' top is 240, which is 80 px above the ground at 320.
        Hold("Up", Sub()
                       For i As Integer = 1 To 14
                           Ticks(g, 1) : top = Math.Min(top, Pl.Y)
                       Next
                   End Sub)
        Assert.Equal(240.0, top)                      ' 80 px up at most
        Ticks(g, 8)
        Assert.Equal(320.0, Pl.Y)
        ' Releasing Up after 3 ticks leaves Y at 296, only 24 px up. The player is then back on
        ' the ground 5 ticks later.
        Hold("Up", Sub() Ticks(g, 3))
        Assert.Equal(296.0, Pl.Y)                     ' let go early: lower
        Ticks(g, 5)
        Assert.Equal(320.0, Pl.Y)
        ' Dropping from 300 must end at 320, exactly on row 10, and not somewhere between rows.
        Dim p = Pl : p.Y = 300 : Pl = p
        Ticks(g, 3)
        Assert.Equal(320.0, Pl.Y)                     ' lands on a whole row
    End Sub

    <Fact>
    Sub CoinsAndBoxes()
        Dim g = Level(1)
        ' Walking right for 12 ticks takes the coins at columns 4 and 5 of row 10, which become
        ' "A". The coin at column 6 stays "I".
        Dim s = Sounds(Sub() Hold("Right", Sub() Ticks(g, 12)))
        Assert.Equal(2S, Coins)
        Assert.Equal({"A", "A", "I"}, {Tiles()(4, 10), Tiles()(5, 10), Tiles()(6, 10)})
        Assert.Contains("play """ & VbScreen.GetResourcePath("jingle.wav") & """ from 0", s)
        ' X 256 puts the player under the box at column 8, row 8. The jump hits it from below,
        ' which turns it to "M" and gives one coin.
        Dim p = Pl : p.X = 256 : Pl = p
        s = Sounds(Sub() Hold("Up", Sub() Ticks(g, 8)))
        Assert.Equal("M", Tiles()(8, 8))
        Assert.Equal(3S, Coins)
        Assert.Contains("box.wav", s)
    End Sub

    <Fact>
    Sub ItemsChangeHeartsLivesAndSlots()
        Dim g = Level(1, 160, 320)
        ' One item of each tag is dropped on the player per tick. Items go after the four objects
        ' that level 1 loads, hence Skip(4) below.
        For Each t As Short In {5, 8, 9, 6}
            Mario.CreateObjekt(160, 320, t)
            Ticks(g, 1)
        Next
        Dim p = Pl
        ' From 1 heart, 5 lives and 3 slots, the four items are expected to leave 1 heart, 6 lives
        ' and 4 slots, and the player does not move.
        Assert.Equal({1, 6, 4, 160}, {p.Hjerter, p.Liv, p.MaxH, p.X})
        Assert.DoesNotContain(True, Objects().Skip(4).Select(Function(o) o.Enabled))
    End Sub

    <Fact>
    Sub WalkersTurnAndHurt()
        Dim g = Level(2)
        Dim xs As New List(Of Double)
        For i As Integer = 1 To 150
            Ticks(g, 1) : xs.Add(Objects()(0).X)
        Next
        ' This walker on level 2 is expected to stay between columns 14 and 17, always on row 9 (Y
        ' 288).
        Assert.InRange(xs.Min(), 14 * 32 - 16, 15 * 32)  ' turns at both ledges of its platform
        Assert.InRange(xs.Max(), 16 * 32, 17 * 32 + 16)
        Assert.Equal(288.0, Objects()(0).Y)
        g = Level(1)
        xs.Clear()
        For i As Integer = 1 To 100
            Ticks(g, 1) : xs.Add(Objects()(0).X)
        Next
        Assert.InRange(xs.Min(), 25 * 32 - 16, 26 * 32)   ' turns at both walls of its trench
        Assert.InRange(xs.Max(), 26 * 32, 27 * 32 + 16)
        ' The walker below is placed at X 70, beside the player at 64. The touch costs one heart
        ' and sets the safe time Udødelig to 50, so the next tick costs nothing.
        Dim p = Pl : p.Hjerter = 2 : Pl = p
        Mario.DeleteAllObjekts()
        Mario.CreateObjekt(70, 320, 0)
        Ticks(g, 1)
        Assert.Equal(1, Pl.Hjerter)                      ' a side touch costs a heart
        Assert.Equal(50.0F, Pl.Udødelig)
        Ticks(g, 1)
        Assert.Equal(1, Pl.Hjerter)                      ' then a short safe time
        Mario.DeleteAllObjekts()
        ' Column 79 (X 2528) is the last one. With open floor there, the walker must step out of
        ' the grid and be disabled.
        Tiles()(79, 10) = "A"
        Mario.CreateObjekt(79 * 32, 320, 0)              ' at the last column, no right wall
        Mario.DoObjekts(g, 0, 1)
        Assert.False(Objects()(0).Enabled)               ' leaves the grid
    End Sub

    <Fact>
    Sub DyingCostsALifeUntilTheGameIsOver()
        ' X 1536 is column 48, which lies above a deadly tile.
        Dim g = Level(1, 48 * 32, 320)                   ' above the deadly 0
        Dim p = Pl : p.Liv = 3 : Pl = p
        Dim f = Global.Project1.My.MyProject.Forms.Form1
        ' Form1_Shown is detached so that showing the form does not start Game's own loop.
        GetType(Form).GetEvent("Shown").RemoveEventHandler(f, [Delegate].CreateDelegate(GetType(EventHandler), f, "Form1_Shown"))
        f.Show() : Application.DoEvents()                ' the window, without the game loop
        Ticks(g, 1)
        Dim shot As New Bitmap(1, 1)
        Graphics.FromImage(shot).CopyFromScreen(f.PointToScreen(New Point(300, 150)), Point.Empty, New Size(1, 1))
        f.Hide()
        ' The tick that kills the player is expected to leave the form's pixel at (300, 150)
        ' sky-colored.
        Assert.Equal(Color.Aqua.ToArgb(), shot.GetPixel(0, 0).ToArgb())  ' the fall was drawn there
        Assert.Equal({2, 64}, {Pl.Liv, Pl.X})
        ' A walker on the player while at 1 heart costs a life, from 2 to 1. The player is put
        ' back at the start with 1 heart.
        Mario.CreateObjekt(64, 320, 0)                  ' the last heart lost
        Ticks(g, 1)
        Assert.Equal({1, 64, 1}, {Pl.Liv, Pl.X, Pl.Hjerter})
        ' X 1832 lies over a gap. The loop ticks until the lives are gone or the player is below
        ' row 15 (Y 480).
        p = Pl : p.X = 57 * 32 + 8 : Pl = p             ' over the gap
        While Pl.Liv > 0 And Pl.Y < 15 * 32
            Ticks(g, 1)
        End While
        ' Reaching 0 lives does not end the game yet. The next tick is expected to return 1
        ' (restart) and set GameOver.
        Assert.Equal(0, Pl.Liv)
        Assert.False(Mario.GameOver)
        Assert.Equal(1, Ticks(g, 1))
        Assert.True(Mario.GameOver)
    End Sub

    <Fact>
    Sub CheckpointAndExit()
        ' Starting at column 39, walking right reaches the checkpoint at (40, 10). Its position is
        ' stored in XX and YY, and its tile becomes "W".
        Dim g = Level(1, 39 * 32, 320)
        Hold("Right", Sub() Ticks(g, 4))
        Assert.Equal({40, 10}, {Pl.XX, Pl.YY})
        Assert.Equal("W", Tiles()(40, 10))
        ' Y 488 is below the screen. One tick costs a life (5 to 4) and returns the player to the
        ' checkpoint: 40 times 32 is 1280, and 10 times 32 is 320.
        Dim p = Pl : p.Y = 15 * 32 + 8 : Pl = p
        Ticks(g, 1)
        Assert.Equal({1280, 320, 4}, {Pl.X, Pl.Y, Pl.Liv})  ' back at the checkpoint
        ' Starting at column 75, walking right reaches the exit at column 76, which loads level 2.
        p = Pl : p.X = 75 * 32 : Pl = p
        Hold("Right", Sub() Ticks(g, 4))
        Assert.Equal(2S, Pl.Level)
        Assert.Equal(29S, CType(GetF("E"), Short())(0))
        Assert.InRange(Pl.X, 64, 88)
    End Sub

    <Fact>
    Sub PauseResumeAndNewGame()
        Const Walk = "sleep 0.8; k Return; sleep 0.3; xdotool keydown Right; sleep 1; xdotool keyup Right; sleep 0.3; k Escape; sleep 0.3; "
        Dim s = Sounds(Sub() RunGame(Walk & "k Return; sleep 0.5", 5))
        Assert.Contains("close """ & VbScreen.GetResourcePath("bomber.mid") & """", s)
        Assert.InRange(Pl.X, 200, 400)                   ' resumed where it stood
        RunGame(Walk & "k Down; k Return; xdotool keydown Right; sleep 0.3; xdotool keyup Right; sleep 0.3", 5.5)
        Assert.InRange(Pl.X, 72, 160)                    ' a new game from the start
    End Sub
End Class
