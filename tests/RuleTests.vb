''' <summary>
''' The rules that the jobs rest on, at their edges.
''' </summary>
Public Class RuleTests
    Public Sub New()
        Init()
    End Sub

    <Fact>
    Sub CollideEdges()
        ' The second box is fixed at (100, 100) with size 32. For "A" a hit spans x 73 to 115 and
        ' y 69 to 131, so 72, 116, 68 and 132 all miss.
        Dim hits = Function(x As Short, y As Short, t As String) Mario.COLLIDE(x, y, 100, 100, 32, t)
        Assert.Equal({1, 0, 1, 0, 1, 0, 1, 0}, {hits(73, 100, "A"), hits(72, 100, "A"), hits(115, 100, "A"), hits(116, 100, "A"),
                                                hits(100, 69, "A"), hits(100, 68, "A"), hits(100, 131, "A"), hits(100, 132, "A")})
        ' For tile "1" the reach below shrinks: y 107 still hits, but 108 does not.
        Assert.Equal({1, 0}, {hits(100, 107, "1"), hits(100, 108, "1")})
        Dim near = Function(x As Short, y As Short) Mario.CCOLLIDE(x, y, 100, 100, 32)
        ' CCOLLIDE reaches 31 px on each side: 69 and 131 hit, while 68 and 132 miss.
        Assert.Equal({1, 0, 1, 0, 1, 0}, {near(69, 100), near(68, 100), near(131, 100), near(132, 100), near(100, 131), near(100, 68)})
    End Sub

    <Fact>
    Sub ColisjonAnswers()
        Dim g = Level(1)
        ' Colisjon returns 1 for blocked, 0 for free, and 2 when the tile kills and the level
        ' reloads. With False, as at X 120, a coin is passed without being taken.
        Assert.Equal(1, Mario.Colisjon(g, 64, 328, True, "Down"))      ' ground
        Assert.Equal(1, Mario.Colisjon(g, 24, 320, True, "Left"))      ' wall
        Assert.Equal(0, Mario.Colisjon(g, 640, 320, True, "Right"))    ' T and U
        Assert.Equal(0, Mario.Colisjon(g, 1952, 320, True, "Right"))   ' W
        Assert.Equal(0, Mario.Colisjon(g, 120, 320, False, "Right"))   ' a coin, not taken
        Assert.Equal("I", Tiles()(4, 10))
        Tiles()(79, 10) = "A"
        Assert.Equal(0, Mario.Colisjon(g, 2528, 320, True, "Right"))   ' the last column, no right wall
        ' X 1536 is column 48, the deadly tile.
        Assert.Equal(2, Mario.Colisjon(g, 1536, 328, True, "Down"))    ' deadly, reloaded
    End Sub

    <Fact>
    Sub DoHOTiles()
        Dim g = Level(1)
        Dim play = True, no = False
        ' Passing False only reports: a coin gives 0. Passing True takes it, gives 1, empties the
        ' tile and adds a coin.
        Assert.Equal(0, Mario.DoHO(g, 4, 10, no))
        Assert.Equal(1, Mario.DoHO(g, 4, 10, play))
        Assert.Equal({"A", "1"}, {Tiles()(4, 10), CStr(Coins)})
        ' The checkpoint is taken first so that each death in the loop reloads at X 1280.
        Assert.Equal(1, Mario.DoHO(g, 40, 10, play))
        Assert.Equal({"W", "40", "10"}, {Tiles()(40, 10), CStr(Pl.XX), CStr(Pl.YY)})
        For Each c In {"0", "1", "2"}
            Tiles()(5, 5) = c
            Assert.Equal(1, Mario.DoHO(g, 5, 5, no))
            Dim liv = Pl.Liv
            ' Each of "0", "1" and "2" reports 1 when play is False. With play it gives 2, costs
            ' one life and reloads.
            Assert.Equal(2, Mario.DoHO(g, 5, 5, play))
            Assert.Equal(liv - 1, Pl.Liv)
            Assert.Equal(1280.0, Pl.X)                                   ' reloaded at the checkpoint
        Next
        ' The exit at column 76 moves to level 2, clears the checkpoint and starts at X 64.
        Assert.Equal(2, Mario.DoHO(g, 76, 10, play))
        Assert.Equal({2, 0, 64}, {Pl.Level, Pl.XX, Pl.X})
    End Sub

    <Fact>
    Sub DunkEachBox()
        ' The player stands at (256, 288), one row under the box at column 8, row 8.
        Dim g = Level(1, 256, 288)
        ' Box, item tag (-1 none), coins gained, tile after, box.wav, nothing.wav
        For Each k In {"J,-1,1,M,1,0", "R,-1,1,M,1,0", "K,5,0,M,1,0", "S,5,0,M,1,0", "L,6,0,M,1,0",
                       "4,8,0,M,1,0", "5,9,0,M,1,0", "Q,-1,0,A,0,0", "B,-1,0,B,0,1"}
            Dim w = k.Split(","c)
            Mario.DeleteAllObjekts()
            Tiles()(8, 8) = w(0)
            Dim before = Coins
            Dim s = Sounds(Sub() Mario.Dunk())
            ' An item is expected one row above the box, at (256, 224). When no object is enabled,
            ' DefaultIfEmpty yields "-1@256,224", so the no-item cases compare the same way.
            Dim item = Objects().Where(Function(o) o.Enabled).Select(Function(o) o.Tag & "@" & o.X & "," & o.Y).DefaultIfEmpty("-1@256,224").First()
            Assert.Equal(w(1) & "@256,224", item)
            Assert.Equal(CInt(w(2)), Coins - before)
            Assert.Equal(w(3), Tiles()(8, 8))
            Assert.Equal({w(4) = "1", w(5) = "1"}, {s.Contains("box.wav"), s.Contains("nothing.wav")})
        Next
    End Sub

    <Fact>
    Sub LoadLevelMarkersAndCheckpointStart()
        ' The start marker and the four object markers become "A" once loaded, while (44, 11)
        ' stays the deadly "1". The objects get tags 0, 2, 3 and 7, all on row 11 (Y 352).
        Level(1)
        Assert.Equal({64, 320}, {Pl.X, Pl.Y})
        Assert.Equal({"A", "A", "A", "A", "1"}, {Tiles()(2, 10), Tiles()(26, 11), Tiles()(31, 11), Tiles()(36, 11), Tiles()(44, 11)})
        Assert.Equal({0, 832, 352, 2, 992, 352, 3, 1152, 352, 7, 1408, 352},
                     Objects().Take(4).SelectMany(Function(o) {o.Tag, o.X, o.Y}).Select(Function(v) CInt(v)))
        ' A checkpoint at (40, 10) starts the player at (1280, 320). Only XX is then cleared, and
        ' XX = 0 alone brings back the start marker.
        Dim p = Pl : p.XX = 40 : p.YY = 10 : Pl = p
        Mario.LoadLevel(Nothing, 1)
        Assert.Equal({1280, 320}, {Pl.X, Pl.Y})
        p = Pl : p.XX = 0 : Pl = p
        Mario.LoadLevel(Nothing, 1)
        Assert.Equal({64, 320}, {Pl.X, Pl.Y})
    End Sub

    <Fact>
    Sub LinearInterpolationClampsAndStartsFromNothing()
        Dim a As New Mario.GameState(Nothing, Nothing, 100, 0), b As New Mario.GameState(Nothing, Nothing, 108, 0)
        Dim x As Mario.IntegerExtractor = Function(s) s.offsetX
        ' With 100 and 108, t = 0.25 gives 100 + 0.25 × 8 = 102. A t below 0 clamps to 100 and a t
        ' above 1 clamps to 108. A missing first state yields the second state's value.
        Assert.Equal({102, 100, 108, 108}, {Mario.LinearInterpolation(a, b, 0.25, x), Mario.LinearInterpolation(a, b, -1, x),
                                            Mario.LinearInterpolation(a, b, 2, x), Mario.LinearInterpolation(Nothing, b, 0.25, x)})
    End Sub

    <Fact>
    Sub HeartsAndSlotsStopAtTheirCaps()
        Dim g = Level(1, 500, 320)
        Dim p = Pl : p.Hjerter = 3 : p.MaxH = 3 : Pl = p
        ' At 3 of 3 hearts, a heart adds nothing. Four slot raises from 3 stop at 6.
        Mario.PlussPåLiv()
        Assert.Equal(3, Pl.Hjerter)
        For i As Integer = 1 To 4
            Mario.PlussPåMax()
        Next
        Assert.Equal(6, Pl.MaxH)
        Mario.TaFraLiv(g)
        Assert.Equal({2, 500}, {Pl.Hjerter, Pl.X})
        ' Losing the last heart is expected to reload at X 64 with 1 heart and 5 lives.
        Mario.TaFraLiv(g) : Mario.TaFraLiv(g)
        Assert.Equal({1, 64, 5}, {Pl.Hjerter, Pl.X, Pl.Liv})              ' none left: reloaded
    End Sub

    <Fact>
    Sub HundredCoinsMakeALife()
        Dim g = Level(1)
        SetF("Penger", 250S)
        ' One tick turns only one hundred coins into a life: 250 gives 150 coins and 6 lives, not
        ' 50.
        Ticks(g, 1)
        Assert.Equal({150, 6}, {Coins, Pl.Liv})
    End Sub

    <Fact>
    Sub UpdateScaleTakesTheSmallerFactorWithinTheScreen()
        ' For 1280x720 the factors are min(1280/640, 720/480) = 1.5, giving a width of 960. A
        ' 4000x4000 screen is held at 1024x768, which is 1.6 times 640x480.
        VbScreen.UpdateScale(New Rectangle(0, 0, 1280, 720))
        Assert.Equal({960.0F, 1.5F, 1.5F}, {CSng(VbScreen.ScaledWidth), VbScreen.ScaledTransform.Elements(0), VbScreen.ScaledTransform.Elements(3)})
        VbScreen.UpdateScale(New Rectangle(0, 0, 4000, 4000))
        Assert.Equal({1024.0, 768.0}, {VbScreen.ScaledWidth, VbScreen.ScaledHeight})
    End Sub

    <Fact>
    Sub MenuLimitsAndResumeLine()
        Mario.GameOver = True : VbScreen.Speed = 0
        RunMenu("sleep 0.3; k Left; k Down; k Right; k Up; k Up; k Return", 1)
        Assert.Equal(0S, VbScreen.Speed)
        Assert.False(Mario.Sound)                                         ' Right toggles too
        VbScreen.Speed = 50
        ' At speed 50, Right raises nothing, so 50 is the upper limit.
        RunMenu("sleep 0.3; k Right; k Up; k Return", 1)
        Assert.Equal(50S, VbScreen.Speed)
        Mario.GameOver = False : Mario.Igjen = False
        RunMenu("sleep 0.3; k Up; k Up; k Up; k Up; k Return", 0)         ' five lines: 4, 3, 2, 1
        Assert.False(Mario.Igjen)
        RunMenu("sleep 0.3; k Down; k Return", 4)                          ' wraps to Resume
        Assert.True(Mario.Igjen)
    End Sub

    <Fact>
    Sub StompKickAndFire()
        ' The player starts 20 px above each object. Stomping turns tag 0 into 1 and tag 3 into 4,
        ' both still enabled, while tag 2 is disabled.
        Dim g = Level(1, 200, 300)
        For Each t As Short In {0, 3, 2}
            Mario.DeleteAllObjekts()
            Mario.CreateObjekt(200, 320, t)
            Mario.DoObjekts(g, 0, 1)
            Assert.Equal(If(t = 0, "1True", If(t = 3, "4True", "2False")), Objects()(0).Tag & Objects()(0).Enabled)
        Next
        Mario.DeleteAllObjekts()
        Mario.CreateObjekt(200, 320, 1)
        ' Tag 1 is placed beside the player with Udødelig at 0. The first touch kicks it (Vei 2)
        ' without harm, and the next costs a heart.
        Dim p = Pl : p.X = 190 : p.Y = 320 : p.Hjerter = 2 : p.Udødelig = 0 : Pl = p
        Mario.DoObjekts(g, 0, 1)
        Assert.Equal({2, 2}, {Objects()(0).Vei, Pl.Hjerter})                ' kicked away, no harm
        Mario.DoObjekts(g, 0, 1)
        Assert.Equal(1, Pl.Hjerter)                                         ' moving, it hurts
        g = Level(1)
        ' Object 3 of level 1 (tag 7, Y 352) is stepped 44 times and must have risen above Y 336.
        ' Touching it then returns 2, costs a life and reloads at X 64.
        For i As Integer = 1 To 44
            Mario.DoObjekts(g, 3, 1)
        Next
        Assert.True(Objects()(3).Y < 352 - 16)                              ' the fire rises
        p = Pl : p.X = Objects()(3).X : p.Y = Objects()(3).Y : Pl = p
        Assert.Equal(2, Mario.DoObjekts(g, 3, 1))
        Assert.Equal({4, 64}, {Pl.Liv, Pl.X})
    End Sub
End Class
