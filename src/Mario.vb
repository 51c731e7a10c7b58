''' <summary>
''' Runs a tile-based side-scroller. Game owns the window loop. LoadLevel fills the Bokser character
''' grid and the Objekter slot array from a level file. DoTicks moves the player and then each
''' nearby object through DoObjekts, and DrawAll paints tiles, objects and the status row into an
''' offscreen bitmap that Game scales onto the form. The simulation runs in fixed ticks of
''' TickDuration while drawing happens every frame, blending a cloned GameState taken at the start
''' of a tick with the live state so motion looks smooth between ticks. Every move is tested first
''' with Colisjon, which scans nearby cells, checks overlap with COLLIDE and lets DoHO apply tile
''' effects such as collecting, checkpoints, deadly tiles and the level exit. All state lives in
''' module fields shared by these routines, so a LoadLevel call made inside a tick replaces the grid
''' and objects under the running loops, which is why several paths then return 2 or Restart to stop
''' work on stale positions.
''' </summary>
Module Mario
    ''' <summary>
    ''' Set True at the start of Game and when Liv reaches 0; while it is True DoTicks restarts the
    ''' session, and DoHO does not report a level change as 2.
    ''' </summary>
    Public GameOver As Boolean
    ''' <summary>
    ''' ClipTop, ClipLeft and ClipRight are scratch values for BitmapBlt only. Penger rises by one
    ''' per collected 'I' tile or struck 'J'/'R' block, and DoTicks trades each 100 of it for one
    ''' Liv.
    ''' </summary>
    Private ClipTop, Penger, ClipLeft, ClipRight As Short
    ''' <summary>
    ''' Screen offset added to world pixel positions when drawing; it is zero or negative once the
    ''' view has scrolled, so the view's left edge is at world X = -CameraX.
    ''' </summary>
    Private CameraX, CameraY As Integer
    Private Player_Renamed As Player
    ''' <summary>
    ''' Fixed pool of 1000 object slots; Enabled marks a slot in use, and CreateObjekt takes the
    ''' first slot whose Enabled is False.
    ''' </summary>
    Private Objekter_Renamed(999) As Objekter
    ''' <summary>
    ''' Upper bounds of the tile grid read from the level file: E(0) is the last column index and
    ''' E(1) the last row index of Bokser.
    ''' </summary>
    Private E(1) As Short
    ''' <summary>
    ''' Animation phase counted in ticks and wrapped to 0 on reaching 9; DrawBoks uses it to pick
    ''' the frame for 'I' cells.
    ''' </summary>
    Private State As Double
    ''' <summary>
    ''' Tile grid indexed (column, row), one character per cell; 'A' is the empty cell LoadLevel
    ''' leaves behind spawn markers, and Colisjon treats it as passable.
    ''' </summary>
    Private Bokser(,) As String
    Private FramesPerSecond As Short
    ''' <summary>
    ''' Scratch for COLLIDE, rewritten on every call.
    ''' </summary>
    Private LowerReach As Short
    ''' <summary>
    ''' Set by LoadLevel so the next frame in Game restarts its timing instead of blending from
    ''' positions on the replaced level.
    ''' </summary>
    Private LevelJustLoaded As Boolean
    Public Const SColor As Short = 24
    Public Pic1 As Image
    Public Igjen As Boolean
    Public MusicSeconds As Integer
    Public Sound As Boolean
    Public ExitGame As Boolean
    ''' <summary>
    ''' Tile size in pixels; world positions are divided by these to find grid cells.
    ''' </summary>
    Private Const BW As Short = 32
    Private Const BH As Short = 32
    ''' <summary>
    ''' Pixels covered per tick by walking, falling and rising.
    ''' </summary>
    Private Const PixelGo As Short = 8

    Private Const TickDuration As Double = 1 / 30 ' usually 1/30 seconds

    Public Const vbDstInvert As Integer = 5570569
    Public Const vbMergeCopy As Integer = 12583114
    Public Const vbMergePaint As Integer = 12255782
    Public Const vbNotSrcCopy As Integer = 3342344
    Public Const vbNotSrcErase As Integer = 1114278
    Public Const vbPatCopy As Integer = 15728673
    Public Const vbPatInvert As Integer = 5898313
    Public Const vbPatPaint As Integer = 16452105
    Public Const vbSrcAnd As Integer = 8913094
    Public Const vbSrcCopy As Integer = 13369376
    Public Const vbSrcErase As Integer = 4457256
    Public Const vbSrcInvert As Integer = 6684742
    Public Const vbSrcPaint As Integer = 15597702


    ''' <summary>
    ''' The asynchronous key state has its sign bit set while the key is held, so callers test for a
    ''' value below zero.
    ''' </summary>
    Public Declare Function GetKeyState Lib "user32" _
     Alias "GetAsyncKeyState" (ByVal vKey As Integer) As Short
    Public Const VK_LEFT As Integer = 37
    Public Const VK_UP As Integer = 38
    Public Const VK_RIGHT As Integer = 39
    Public Const VK_DOWN As Integer = 40

    Public Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer


    ''' <summary>
    ''' Runs until ExitGame is set. The outer Do starts a fresh session whenever DoTicks returns
    ''' Restart, and the inner While renders one frame per pass and runs at most one simulation tick
    ''' per frame. A runtime error raised here, or in a called routine that has no handler of its
    ''' own, jumps to Bug.
    ''' </summary>
    Public Sub Game()
        Dim BackBuffer As BufferedGraphics
        Dim BufferTarget As Graphics
        Dim BufferWidth, BufferHeight As Integer
        Dim FrameCount, LastSecond As Short
        On Error GoTo Bug
        Sound = True

        Igjen = False

        GameOver = True

        ' Offscreen frame at the unscaled screen size; every frame and tick draws into it, and it
        ' reaches the window only through BackBuffer with ScaledTransform.
        Dim B As New System.Drawing.Bitmap(VbScreen.ScreenWidth, VbScreen.ScreenHeight, Imaging.PixelFormat.Format32bppPArgb)

        Do
            VbScreen.Start()
            ' A restart through Continue Do lands here, so the previous session's buffer and its
            ' Graphics are released before the first frame makes new ones.
            If BackBuffer IsNot Nothing Then BackBuffer.Dispose() : BufferTarget.Dispose()
            BufferWidth = 0 : BufferHeight = 0 : BackBuffer = Nothing
            Using G As Graphics = Form1.CreateGraphics
                Dim gm As GameState = Nothing
                ' prevTickTime is the fractional tick count at which the snapshot gm was taken;
                ' NaN forces a fresh snapshot on the next frame.
                Dim prevTickTime As Double = Double.NaN
                Dim curTickTime As Double = 0
                ' Starting at -1 means Int(curTickTime) = 0 on the first frame is already greater,
                ' so the first tick runs at once.
                Dim prevTickTick As Double = -1.0
                Dim watch As New Stopwatch()
                watch.Start()
                GameOver = False
                ' When Igjen is True the player and level carry over; otherwise the player starts
                ' again on level 1 with 5 Liv, 1 Hjerter out of a MaxH of 3 and no checkpoint.
                If Igjen = True Then
                    Igjen = False
                Else
                    Player_Renamed.Level = 1 : Player_Renamed.Liv = 5 : Player_Renamed.MaxH = 3
                    Player_Renamed.Hjerter = 1
                    Player_Renamed.X = 0 : Player_Renamed.Y = 0 : Player_Renamed.XX = 0 : Player_Renamed.YY = 0
                    ' Nothing is passed because no frame target exists yet, so the level loads
                    ' without being drawn.
                    LoadLevel(Nothing, Player_Renamed.Level)
                    Debug.Print("Started")

                    If Sound = True Then
                        ' The music device is opened by its path and played; DoTicks closes it on
                        ' Escape, and the loop below replays it every 36 counted seconds.
                        MciSendString("open """ & VbScreen.GetResourcePath("bomber.mid") & """", 0, 0, 0)
                        MciSendString("play """ & VbScreen.GetResourcePath("bomber.mid") & """", 0, 0, 0)
                    End If
                End If

                While Not ExitGame
                    ' The back buffer is rebuilt only when the scaled window size differs from the
                    ' size it was allocated for.
                    If BackBuffer Is Nothing OrElse BufferWidth <> CInt(VbScreen.ScaledWidth) OrElse BufferHeight <> CInt(VbScreen.ScaledHeight) Then
                        If BackBuffer IsNot Nothing Then BackBuffer.Dispose() : BufferTarget.Dispose()
                        BufferTarget = Form1.CreateGraphics
                        BackBuffer = VbScreen.context.Allocate(BufferTarget, New Rectangle(0, 0, VbScreen.ScaledWidth, VbScreen.ScaledHeight))
                        BufferWidth = VbScreen.ScaledWidth
                        BufferHeight = VbScreen.ScaledHeight
                        Debug.Print("Reallocating buffer context")
                    End If

                    ' Reset leaves the stopwatch stopped at zero, so dt is 0 on this frame and
                    ' time spent loading is not simulated; the stopwatch starts again further
                    ' down.
                    If LevelJustLoaded Then
                        watch.Reset()
                        LevelJustLoaded = False
                        prevTickTime = Double.NaN
                    End If

                    ' dt is the frame's elapsed time in ticks: at 1/30 s per tick, a 50 ms frame
                    ' gives dt = 1.5. The stopwatch restarts every frame, so curTickTime is the
                    ' running sum of these values.
                    Dim curTime As Double = watch.Elapsed.TotalSeconds
                    Dim dt As Double = curTime / TickDuration
                    ' throttle tick rate if debugging
                    If Debugger.IsAttached AndAlso dt > 1 Then dt = 1
                    curTickTime += dt
                    ' The snapshot is taken when the whole part of curTickTime changes and before
                    ' DoTicks runs, so gm holds the state at the start of the tick. Cloning the
                    ' array copies each Objekter value, and Player is copied because it is a
                    ' structure.
                    If Double.IsNaN(prevTickTime) OrElse
                        Int(prevTickTime) <> Int(curTickTime) Then
                        ' mark a new tick
                        gm = New GameState(
                        DirectCast(Objekter_Renamed.Clone, Objekter()),
                        Player_Renamed,
                        CameraX,
                        CameraY)
                        prevTickTime = curTickTime
                    End If

                    watch.Reset()
                    watch.Start()

                    ' State advances one unit per tick, so the nine phases of the 'I' animation
                    ' take 9 ticks.
                    State += dt
                    If State >= 9 Then State = 0
                    FrameCount = FrameCount + 1
                    ' Once a wall-clock second, FramesPerSecond takes the frames counted in it and
                    ' MusicSeconds counts on toward the music restart.
                    If DateAndTime.Second(TimeOfDay) <> LastSecond Then FramesPerSecond = FrameCount : FrameCount = 0 : LastSecond = DateAndTime.Second(TimeOfDay) : MusicSeconds = MusicSeconds + 1

                    ' After 36 counted seconds the music plays again from the start; this is the
                    ' only place the counter is reset.
                    If MusicSeconds = 36 And Sound = True Then
                        MusicSeconds = 0

                        If Sound = True Then MciSendString("play """ & VbScreen.GetResourcePath("bomber.mid") & """ from 0", 0, 0, 0)
                    End If

                    Using bg As Graphics = Graphics.FromImage(B)
                        bg.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                        ' curTickTime - prevTickTime is the part of a tick elapsed since the
                        ' snapshot. It is 0 on the snapshot frame, which therefore shows gm
                        ' unchanged, and LinearInterpolation clamps it to 1.
                        DrawAll(bg, gm, GetGameState(), curTickTime - prevTickTime)

                        ' prevTickTick advances by exactly one per tick run, so when a slow frame
                        ' moves curTickTime across several whole ticks, the missing ticks run one
                        ' per following frame. Example: a jump from 0.9 to 3.2 runs tick 1 now and
                        ' ticks 2 and 3 on the next two frames.
                        If Int(curTickTime) > Int(prevTickTick) Then
                            prevTickTick += 1.0
                            Select Case DoTicks(bg, 1)
                                Case NextGameState.Restart
                                    ' Restart leaves both Using blocks, disposing bg and G, and
                                    ' begins the outer Do again.
                                    Continue Do
                                Case NextGameState.Running
                                    ' continue
                            End Select
                        End If

                        BackBuffer.Graphics.Transform = VbScreen.ScaledTransform
                        BackBuffer.Graphics.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                        ' B is drawn at its own size while the buffer's transform scales it to the
                        ' window; nearest-neighbour keeps pixel edges sharp.
                        BackBuffer.Graphics.DrawImageUnscaled(B, 0, 0)
                        BackBuffer.Render()
                    End Using


                    ' The loop never hands control back to the form's message loop, so DoEvents
                    ' lets queued window messages be handled between frames.
                    Application.DoEvents()

                    ' A non-zero Speed adds a fixed sleep, in milliseconds, to every frame.
                    If VbScreen.Speed <> 0 Then Threading.Thread.Sleep(VbScreen.Speed)
                End While
            End Using
            ' Reached only when ExitGame ends the While, so Game returns.
            Exit Do
        Loop
        Exit Sub

Bug:
        ' The error number and text are shown, and End then stops the whole process.
        Form1.Hide() : Application.DoEvents()
        MsgBox("Feil: " & (Err.Number) & ", " & ErrorToString(), MsgBoxStyle.Critical, "FEIL!")
        End
    End Sub

    ''' <summary>
    ''' Advances the simulation by one tick: camera follow, timers, keyboard input, the player's
    ''' gravity and jump, the fall-out check, and then every enabled object near the view. Returns
    ''' Restart when Escape is held or the game is over. Every other path returns Running, including
    ''' the early returns after a level reload, which stop further work on the replaced grid.
    ''' </summary>
    Private Function DoTicks(buffer As Graphics, simulatedTicks As Double) As NextGameState
        Dim X As Short
        ' N is the number of ticks each step covers; every movement below scales by it, so one
        ' step is PixelGo * N = 8 px.
        Dim N As Integer = 1

        simulatedTicks += 1
        Debug.Print("Simulated tick: " & simulatedTicks & ", X: " & Player_Renamed.X & ", Y: " & Player_Renamed.Y)

        ' When the player is off centre, CameraX is set so that X + CameraX equals half the screen
        ' width. This happens only while the player is more than 9 columns from either end of the
        ' grid, so the view stops at the level ends. With a 640 px screen, X = 500 and CameraX = 0
        ' give CameraX = -(500 - 320) = -180.
        If (Player_Renamed.X + CameraX > (VbScreen.ScreenWidth / 2)) And (Int(Player_Renamed.X / BW) < E(0) - 9) Then CameraX = CInt(CameraX - (Player_Renamed.X + CameraX - (VbScreen.ScreenWidth / 2)))
        If (Player_Renamed.X + CameraX < (VbScreen.ScreenWidth / 2)) And (Int(Player_Renamed.X / BW) > 9) Then CameraX = CInt(CameraX - (Player_Renamed.X + CameraX - (VbScreen.ScreenWidth / 2)))

        ' Vertical follow works the same way, with limits of 9 rows from the bottom and 7 from the
        ' top.
        If (Player_Renamed.Y + CameraY > (VbScreen.ScreenHeight / 2)) And (Int(Player_Renamed.Y / BH) < E(1) - 9) Then CameraY = CInt(CameraY - (Player_Renamed.Y + CameraY - (VbScreen.ScreenHeight / 2)))
        If (Player_Renamed.Y + CameraY < (VbScreen.ScreenHeight / 2)) And (Int(Player_Renamed.Y / BH) > 7) Then CameraY = CInt(CameraY - (Player_Renamed.Y + CameraY - (VbScreen.ScreenHeight / 2)))

        ' Udødelig counts down one per tick; while it is above zero, side contact with enemies
        ' costs no Hjerter and DrawAll uses the other sprite row.
        If Player_Renamed.Udødelig > 0 Then Player_Renamed.Udødelig = Player_Renamed.Udødelig - N

        ' Each 100 Penger become one extra Liv, and the remainder is kept.
        If Penger >= 100 Then
            Penger = Penger - 100
            Player_Renamed.Liv = Player_Renamed.Liv + 1
        End If

        ' Escape closes the music and restarts with GameOver False; because Igjen is False, the
        ' new session begins again at level 1.
        If GetKeyState(Keys.Escape) < 0 Then
            If Sound = True Then MciSendString("close """ & VbScreen.GetResourcePath("bomber.mid") & """", 0, 0, 0)
            GameOver = False
            Return NextGameState.Restart
        End If

        ' The target position is tested before moving. Only the left move is bounded by X > 0.
        If GetKeyState(VK_LEFT) < 0 And Player_Renamed.X > 0 And Colisjon(buffer, CShort(Player_Renamed.X - PixelGo * N), CShort(Player_Renamed.Y), True, "Left") = 0 Then
            Player_Renamed.X = Player_Renamed.X - PixelGo * N
            ' Vei True records that the last move was to the left, and DrawAll picks the facing
            ' from it.
            Player_Renamed.Vei = True
            Debug.Print("New X: " & Player_Renamed.X)
        End If

        ' The probe passes Play True, so DoHO acts on every cell it overlaps. An 'I' cell is
        ' collected and does not block. Touching 'Z' or a deadly tile reloads the level and makes
        ' Colisjon return 2, so the move is not applied to the new level.
        If GetKeyState(VK_RIGHT) < 0 And Colisjon(buffer, CShort(Player_Renamed.X + PixelGo * N), CShort(Player_Renamed.Y), True, "Right") = 0 Then
            Player_Renamed.X = Player_Renamed.X + PixelGo * N
            Player_Renamed.Vei = False
            Debug.Print("New X: " & Player_Renamed.X)
        End If

        ' A jump starts only while Ok shows the player was standing. Hopp = 10 ticks of 8 px gives
        ' a full rise of 80 px, which is two and a half tiles.
        If GetKeyState(VK_UP) < 0 And Player_Renamed.Ok = True Then
            Player_Renamed.Hopp = 5 * 2
            Player_Renamed.Ok = False
        End If

        ' Letting go of the key ends the rise at once, so holding it longer gives a higher jump.
        If GetKeyState(VK_UP) >= 0 Then
            If Player_Renamed.Hopp <> 0 Then Player_Renamed.Hopp = 0
        End If

        ' Losing the last Liv, or GameOver already being set, restarts the session from level 1
        ' because Igjen is cleared.
        If Player_Renamed.Liv = 0 Then
            GameOver = True
            Igjen = False
            Return NextGameState.Restart
        End If

        If GameOver = True Then
            Igjen = False
            Return NextGameState.Restart
        End If

        ' With no rise left, the player is probed 8 px lower. A result of 0 lets the fall happen
        ' and marks the player airborne; any other result means the player is standing.
        If Player_Renamed.Hopp <= 0 Then
            X = Colisjon(buffer, CShort(Player_Renamed.X), CShort(Player_Renamed.Y + PixelGo * N), True, "Down")
            If X = 0 Then
                Player_Renamed.Y = Player_Renamed.Y + PixelGo * N
                Player_Renamed.Ok = False
                Debug.Print("New Y: " & Player_Renamed.Y)
            Else
                Player_Renamed.Ok = True
            End If

            ' Landing snaps Y to the nearest row: Y = 70 gives Round(2.19) * 32 = 64, so the
            ' player sits flush on the tile.
            If X = 1 Then Player_Renamed.Y = (System.Math.Round(Player_Renamed.Y / BH)) * BH
            ' 2 means DoHO reloaded the level, so the rest of the tick is skipped.
            If X = 2 Then Return NextGameState.Running
        End If

        ' The rise is probed at the current position because the Up window already reaches one row
        ' higher; a hit stops the jump and lets Dunk react to the cell overhead.
        If Player_Renamed.Hopp > 0 Then
            X = Colisjon(buffer, CShort(Player_Renamed.X), CShort(Player_Renamed.Y), True, "Up")

            If X = 0 Then
                Player_Renamed.Y = Player_Renamed.Y - PixelGo * N
                Player_Renamed.Hopp = Player_Renamed.Hopp - N
            Else
                Player_Renamed.Hopp = 0
                Dunk()
            End If
        End If

        ' Dropping below the last row costs one Liv and reloads the level directly, without the
        ' Lose animation; a checkpoint in XX and YY is kept.
        If Int(Player_Renamed.Y / BH) > E(1) Then
            Player_Renamed.Liv = Player_Renamed.Liv - 1
            LoadLevel(buffer, Player_Renamed.Level)
            Debug.Print("Player killed")
        End If


        ' Only enabled objects with X greater than 636 px left of the view's left edge and less
        ' than 1316 px right of it are updated; the rest stay frozen. With CameraX = -1000,
        ' objects with X above 364 and below 2316 move.
        Dim A As Integer = 0
        Dim B As Short
        While A <= 999
            If Objekter_Renamed(A).Enabled = True And (Objekter_Renamed(A).X + 636 > 0 - CameraX) And (Objekter_Renamed(A).X - 36 < 0 - CameraX + 1280) Then
                B = DoObjekts(buffer, A, N)
                ' 2 from DoObjekts means the level was just reloaded, so the remaining slots wait
                ' for the next tick.
                If B = 2 Then Return NextGameState.Running
            End If
            A = A + 1
        End While

        Return NextGameState.Running
    End Function

    ''' <summary>
    ''' Wraps the live object array rather than a copy, so this state keeps changing as the
    ''' simulation runs; Player and the camera values are copied at the call.
    ''' </summary>
    Public Function GetGameState()
        Return New GameState(Objekter_Renamed, Player_Renamed, CameraX, CameraY)
    End Function

    ''' <summary>
    ''' Updates object slot A for one tick and handles its contact with the player and with other
    ''' objects. Tags 0, 2, 3, 5, 6, 8 and 9 walk and fall; 1 and 4 rest until pushed and then
    ''' slide; 7 rises and sinks on a timer. Only a tag-7 contact returns 2; the other paths that
    ''' reload the level return the default 0.
    ''' </summary>
    Public Function DoObjekts(G As Graphics, ByRef A As Short, elapsedTicks As Double) As Short
        Dim X, Y As Integer
        Dim N As Short

        If Objekter_Renamed(A).Tag = 0 Or Objekter_Renamed(A).Tag = 2 Or Objekter_Renamed(A).Tag = 3 Or Objekter_Renamed(A).Tag = 5 Or _
        Objekter_Renamed(A).Tag = 6 Or Objekter_Renamed(A).Tag = 8 Or Objekter_Renamed(A).Tag = 9 Then
            ' Assigning the Double quotient to an Integer rounds to the nearest whole number, and
            ' to even on .5, so X = 48 and X = 80 both give cell 2.
            X = Objekter_Renamed(A).X / BW
            Y = Objekter_Renamed(A).Y / BH

            Dim speed As Double
            ' Tag 5 moves 8 / 1.2, about 6.7 px per tick; the other tags move 8 px.
            If Objekter_Renamed(A).Tag = 5 Then
                speed = elapsedTicks * PixelGo / 1.2
            Else
                speed = elapsedTicks * PixelGo
            End If

            'Vanlige boks
            If Objekter_Renamed(A).Vei = 0 Then
                N = Colisjon(G, CShort(Objekter_Renamed(A).X - speed * 2), CShort(Objekter_Renamed(A).Y), False, "Left")
                If N = 0 Then
                    Objekter_Renamed(A).X = Objekter_Renamed(A).X - speed
                Else
                    Objekter_Renamed(A).Vei = 1
                End If
            End If

            If Objekter_Renamed(A).Vei = 1 Then
                N = Colisjon(G, CShort(Objekter_Renamed(A).X + speed * 2), CShort(Objekter_Renamed(A).Y), False, "Right")
                If N = 0 Then
                    Objekter_Renamed(A).X = Objekter_Renamed(A).X + speed
                Else
                    Objekter_Renamed(A).Vei = 0
                End If
            End If

            ' Gravity for these tags: a free probe 8 px lower lets the object fall one step per
            ' tick.
            N = Colisjon(G, CShort(Objekter_Renamed(A).X), CShort(Objekter_Renamed(A).Y + PixelGo * elapsedTicks), False, "Down")

            If N = 0 Then Objekter_Renamed(A).Y = Objekter_Renamed(A).Y + PixelGo * elapsedTicks

            ' Objects leaving the grid are switched off. Passing this check keeps X - 1, X + 1 and
            ' Y + 1 below inside the grid.
            If X <= 0 Or Y < 0 Or (X + 1) > E(0) Or (Y + 1) > E(1) Then
                Objekter_Renamed(A).Enabled = False
                GoTo L1
            End If

            ' An open cell below-left ('A' or 'U', both passable in Colisjon) sends tags 0, 2 and
            ' 3 right, and one below-right sends them left, so they turn at ledges. When both are
            ' open the second test wins and they head left.
            If Bokser(X - 1, Y + 1) = "A" Or Bokser(X - 1, Y + 1) = "U" Then
                If Objekter_Renamed(A).Tag <> 5 And Objekter_Renamed(A).Tag <> 6 And Objekter_Renamed(A).Tag <> 8 And Objekter_Renamed(A).Tag <> 9 Then
                    Objekter_Renamed(A).Vei = 1
                End If
            End If

            If Bokser(X + 1, Y + 1) = "A" Or Bokser(X + 1, Y + 1) = "U" Then
                If Objekter_Renamed(A).Tag <> 5 And Objekter_Renamed(A).Tag <> 6 And Objekter_Renamed(A).Tag <> 8 And Objekter_Renamed(A).Tag <> 9 Then
                    Objekter_Renamed(A).Vei = 0
                End If
            End If


            ' The player is the first point for COLLIDE, and a player more than 7 px higher than
            ' the object counts as landing on it.
            If COLLIDE(CShort(Player_Renamed.X), CShort(Player_Renamed.Y), CShort(Objekter_Renamed(A).X), CShort(Objekter_Renamed(A).Y), BW, "A") = 1 Then
                'Er vi over monsteret?
                If Player_Renamed.Y < Objekter_Renamed(A).Y - 7 Then
                    ' Landing on tag 0 or 3 turns it into tag 1 or 4 and bounces the player with
                    ' Hopp 15 and 10 ticks of Udødelig. The bounce lasts only while the up key is
                    ' held, since DoTicks zeroes Hopp on release.
                    If Objekter_Renamed(A).Tag = 0 Then
                        Objekter_Renamed(A).Tag = 1
                        Player_Renamed.Hopp = 15
                        Player_Renamed.Udødelig = 5 * 2
                        Player_Renamed.Ok = False
                    End If

                    ' Tag 2 is removed outright when landed on.
                    If Objekter_Renamed(A).Tag = 2 Then Objekter_Renamed(A).Enabled = False
                    If Objekter_Renamed(A).Tag = 3 Then
                        Objekter_Renamed(A).Tag = 4
                        Player_Renamed.Hopp = 15
                        Player_Renamed.Udødelig = 5 * 2
                        Player_Renamed.Ok = False
                    End If

                    ' Tags 5, 6, 8 and 9 are collected on any contact, from above or from the
                    ' side, and their slot is freed.
                    If Objekter_Renamed(A).Tag = 5 Then
                        PlussPåLiv()
                        Objekter_Renamed(A).Enabled = False
                    End If
                    If Objekter_Renamed(A).Tag = 6 Then
                        TaFraLiv(G)
                        Objekter_Renamed(A).Enabled = False
                    End If
                    If Objekter_Renamed(A).Tag = 8 Then
                        Player_Renamed.Liv = Player_Renamed.Liv + 1
                        Objekter_Renamed(A).Enabled = False
                    End If
                    If Objekter_Renamed(A).Tag = 9 Then
                        PlussPåMax()
                        Objekter_Renamed(A).Enabled = False
                    End If
                Else
                    If Objekter_Renamed(A).Tag = 5 Then
                        PlussPåLiv()
                        Objekter_Renamed(A).Enabled = False
                    ElseIf Objekter_Renamed(A).Tag = 6 Then
                        TaFraLiv(G)
                        Objekter_Renamed(A).Enabled = False
                    ElseIf Objekter_Renamed(A).Tag = 8 Then
                        Player_Renamed.Liv = Player_Renamed.Liv + 1
                        Objekter_Renamed(A).Enabled = False
                    ElseIf Objekter_Renamed(A).Tag = 9 Then
                        PlussPåMax()
                        Objekter_Renamed(A).Enabled = False
                    Else
                        ' Side contact with any other tag costs one Hjerter unless Udødelig is
                        ' still running. It always refills Udødelig to 50, so staying in contact
                        ' keeps the player protected.
                        If Player_Renamed.Udødelig <= 0 Then
                            Player_Renamed.Hjerter = Player_Renamed.Hjerter - 1
                        End If

                        Player_Renamed.Udødelig = 50
                        ' Losing the last Hjerter plays Lose, which takes one Liv, and then
                        ' reloads the level with Hjerter back at 1.
                        If Player_Renamed.Hjerter = 0 Then
                            Application.DoEvents()
                            Player_Renamed.Hjerter = 1
                            Lose(G)
                            LoadLevel(G, Player_Renamed.Level)
                            Debug.Print("Player killed")
                        End If
                    End If
                End If
            End If
        End If

        ' Every tag except 5, 6 and 7 swaps Vei between 0 and 1 when it overlaps an enabled object
        ' of a different tag, while same-tag objects pass through each other. Only slots 0 to 100
        ' are compared, and a Vei of 2 is left as it is.
        If Objekter_Renamed(A).Tag <> 5 And Objekter_Renamed(A).Tag <> 6 And Objekter_Renamed(A).Tag <> 7 Then
            Dim B As Integer = 0
            While B <= 100
                If (Objekter_Renamed(B).Enabled = True) And (B <> A) And (Objekter_Renamed(B).Tag <> Objekter_Renamed(A).Tag) Then
                    If CCOLLIDE(CShort(Objekter_Renamed(B).X), CShort(Objekter_Renamed(B).Y), CShort(Objekter_Renamed(A).X), CShort(Objekter_Renamed(A).Y), BW) = 1 Then
                        If Objekter_Renamed(A).Vei = 0 Then
                            Objekter_Renamed(A).Vei = 1
                        ElseIf Objekter_Renamed(A).Vei = 1 Then
                            Objekter_Renamed(A).Vei = 0
                        End If
                    End If
                End If
                B = B + 1
            End While
        End If

        ' Tags 1 and 4 use Vei differently: 0 is at rest, 1 slides left and 2 slides right, at BW
        ' / 2 = 16 px per tick. They fall at half speed, 4 px per tick.
        If Objekter_Renamed(A).Tag = 1 Or Objekter_Renamed(A).Tag = 4 Then
            X = Objekter_Renamed(A).X / BW
            Y = Objekter_Renamed(A).Y / BH

            If X <= 0 Or Y < 0 Or X > E(0) + 1 Or (Y + 1) > E(1) Then
                Objekter_Renamed(A).Enabled = False
                GoTo L1
            End If

            N = Colisjon(G, CShort(Objekter_Renamed(A).X), CShort(Objekter_Renamed(A).Y + PixelGo * 0.5 * elapsedTicks), False, "Down")

            If N = 0 Then Objekter_Renamed(A).Y = Objekter_Renamed(A).Y + PixelGo * 0.5 * elapsedTicks

            If COLLIDE(CShort(Player_Renamed.X), CShort(Player_Renamed.Y), CShort(Objekter_Renamed(A).X), CShort(Objekter_Renamed(A).Y), BW, "A") = 1 Then
                ' Touching a resting one pushes it away from the player: a player to its right
                ' sends it left (Vei 1), and one to its left sends it right. Touching a sliding
                ' one hurts the player exactly as a walker's side contact does.
                If Objekter_Renamed(A).Vei = 0 Then
                    If Player_Renamed.X > Objekter_Renamed(A).X Then Objekter_Renamed(A).Vei = 1
                    If Player_Renamed.X < Objekter_Renamed(A).X Then Objekter_Renamed(A).Vei = 2
                Else
                    If Player_Renamed.Udødelig <= 0 Then
                        Player_Renamed.Hjerter = Player_Renamed.Hjerter - 1
                    End If

                    Player_Renamed.Udødelig = 50
                    If Player_Renamed.Hjerter = 0 Then
                        Application.DoEvents()
                        Player_Renamed.Hjerter = 1
                        Lose(G)
                        LoadLevel(G, Player_Renamed.Level)
                        Debug.Print("Player killed")
                    End If
                End If
            End If

            ' A slide that meets a wall reverses direction instead of stopping.
            If Objekter_Renamed(A).Vei = 1 Then
                N = Colisjon(G, CShort(Objekter_Renamed(A).X - BW / 2 * elapsedTicks), CShort(Objekter_Renamed(A).Y), False, "Left")
                If N = 0 Then
                    Objekter_Renamed(A).X = Objekter_Renamed(A).X - BW / 2 * elapsedTicks
                Else
                    Objekter_Renamed(A).Vei = 2
                End If
            End If

            If Objekter_Renamed(A).Vei = 2 Then
                N = Colisjon(G, CShort(Objekter_Renamed(A).X + BW / 2 * elapsedTicks), CShort(Objekter_Renamed(A).Y), False, "Right")
                If N = 0 Then
                    Objekter_Renamed(A).X = Objekter_Renamed(A).X + BW / 2 * elapsedTicks
                Else
                    Objekter_Renamed(A).Vei = 1
                End If
            End If
        End If

        ' Tag 7 runs a cycle counted in field A. It rests at Vei 0 until A reaches 40, rises 8 px
        ' per tick at Vei 1 until A reaches 20 or the Up probe hits, then sinks at Vei 2 until A
        ' reaches 40. The rise takes 21 steps and the fall 20 steps plus the final extra one, 168
        ' px each way; an early stop still sets A to 20, so the fall always takes 21 steps.
        If Objekter_Renamed(A).Tag = 7 Then
            Objekter_Renamed(A).A = Objekter_Renamed(A).A + elapsedTicks

            ' Any touch with tag 7 kills at once, whatever the Hjerter or Udødelig, and returning
            ' 2 stops DoTicks from updating other slots against the reloaded level.
            If COLLIDE(CShort(Player_Renamed.X), CShort(Player_Renamed.Y), CShort(Objekter_Renamed(A).X), CShort(Objekter_Renamed(A).Y), BW, "A") = 1 Then
                Lose(G)
                LoadLevel(G, Player_Renamed.Level)
                DoObjekts = 2
                Debug.Print("Player killed")
                GoTo L1
            End If

            If (Objekter_Renamed(A).Vei = 0) And (Objekter_Renamed(A).A >= 40) Then
                Objekter_Renamed(A).A = 0
                Objekter_Renamed(A).Vei = 1
            End If

            If Objekter_Renamed(A).Vei = 1 Then Objekter_Renamed(A).Y = Objekter_Renamed(A).Y - PixelGo * elapsedTicks
            If Objekter_Renamed(A).Vei = 2 Then Objekter_Renamed(A).Y = Objekter_Renamed(A).Y + PixelGo * elapsedTicks

            If Objekter_Renamed(A).Vei = 1 Then
                ' With Play False, Colisjon lets '0', '1' and '2' cells through, so the '1' tile
                ' that LoadLevel leaves where this object starts does not stop the rise.
                If (Objekter_Renamed(A).A >= 5 * 4) Or (Colisjon(G, CShort(Objekter_Renamed(A).X), CShort(Objekter_Renamed(A).Y), False, "Up")) = 1 Then
                    Objekter_Renamed(A).Vei = 2
                    Objekter_Renamed(A).A = (5 * 4)
                End If
            End If

            If Objekter_Renamed(A).Vei = 2 Then
                If (Objekter_Renamed(A).A >= 40) Then
                    Objekter_Renamed(A).Y = Objekter_Renamed(A).Y + PixelGo * elapsedTicks
                    Objekter_Renamed(A).Vei = 0
                    Objekter_Renamed(A).A = 0
                End If
            End If
        End If

L1:
    End Function

    ''' <summary>
    ''' Resets the camera and the object pool, then reads Level&lt;n&gt;.dat. The file holds two
    ''' numbers giving E(0) and E(1), then one text line per grid row with one character per column.
    ''' Marker characters become objects or the player start and are replaced in the grid; every
    ''' other character is stored as the tile. Writing beyond the ReDim bounds raises an error, so a
    ''' row may hold at most E(0) + 1 characters and the file at most E(1) + 1 rows.
    ''' </summary>
    Public Sub LoadLevel(g As Graphics, ByRef Level As Short)
        Dim B As Integer = FreeFile()
        Dim A As String
        Dim C As Short
        Dim D As Short
        Dim Lengde As Short
        Debug.Print("Open level " & Level)

        CameraX = 0 : CameraY = 0
        Player_Renamed.Ok = True : DeleteAllObjekts()

        FileOpen(B, VbScreen.GetLevelPath("Level" & Level & ".dat"), OpenMode.Input)


        Input(B, E(0))
        Input(B, E(1))

        ' The values read are upper bounds, so the grid gets E(0) + 1 columns and E(1) + 1 rows.
        ReDim Bokser(E(0), E(1))

        While Not EOF(B)
            A = LineInput(B) : Lengde = Len(A)

            For C = 1 To Lengde
                Bokser(C - 1, D) = Mid(A, C, 1)

                ' 'Y' marks the player start at column and row times 32; column 5, row 10 gives
                ' (160, 320).
                If Bokser(C - 1, D) = "Y" Then
                    Bokser(C - 1, D) = "A"
                    Player_Renamed.X = (C - 1) * BW
                    Player_Renamed.Y = D * BH
                End If


                ' 'N', 'O' and 'P' spawn objects of tag 0, 2 and 3 at the cell's pixel position
                ' and leave an empty 'A' cell.
                If Bokser(C - 1, D) = "N" Then
                    Dim X2 As Short
                    Dim Y2 As Short
                    Dim T2 As Short
                    X2 = (C - 1) * BW
                    Y2 = D * BH
                    T2 = 0

                    CreateObjekt(X2, Y2, T2)

                    Bokser(C - 1, D) = "A"
                End If

                If Bokser(C - 1, D) = "O" Then
                    Dim X2 As Short
                    Dim Y2 As Short
                    Dim T2 As Short
                    X2 = (C - 1) * BW
                    Y2 = D * BH
                    T2 = 2

                    CreateObjekt(X2, Y2, T2)

                    Bokser(C - 1, D) = "A"
                End If

                If Bokser(C - 1, D) = "P" Then
                    Dim X2 As Short
                    Dim Y2 As Short
                    Dim T2 As Short
                    X2 = (C - 1) * BW
                    Y2 = D * BH
                    T2 = 3

                    CreateObjekt(X2, Y2, T2)

                    Bokser(C - 1, D) = "A"
                End If

                ' '3' spawns a tag 7 object and leaves a '1' tile under it, which kills the player
                ' on touch while objects pass through it.
                If Bokser(C - 1, D) = "3" Then
                    Dim X2 As Short
                    Dim Y2 As Short
                    Dim T2 As Short
                    X2 = (C - 1) * BW
                    Y2 = D * BH
                    T2 = 7

                    CreateObjekt(X2, Y2, T2)

                    Bokser(C - 1, D) = "1"
                End If
            Next

            D = D + 1
        End While

        FileClose(B)

        ' A checkpoint stored by DoHO overrides the 'Y' start, but only when both XX and YY are
        ' non-zero, so a checkpoint in column 0 or row 0 is not used.
        If (Not (Player_Renamed.XX = 0)) And (Not (Player_Renamed.YY = 0)) Then
            Player_Renamed.X = Player_Renamed.XX * BW : Player_Renamed.Y = Player_Renamed.YY * BH
        End If

        Debug.Print("Teleport player to X: " & Player_Renamed.X & ", Y: " & Player_Renamed.Y)

        ' When called during play, the new level is drawn at once into the target passed in.
        If Not (g Is Nothing) Then
            DrawAll(g)
        End If

        LevelJustLoaded = True
    End Sub

    ''' <summary>
    ''' Draws the live state with no blending; LoadLevel and each frame of Lose use it.
    ''' </summary>
    Public Sub DrawAll(G As Graphics)
        DrawAll(G, Nothing, GetGameState(), 0)
    End Sub

    Public Delegate Function IntegerExtractor(state As GameState) As Integer
    Public Delegate Function DoubleExtractor(state As GameState) As Double

    ''' <summary>
    ''' Paints one frame: background, the visible tile columns, the player, the status row and then
    ''' each enabled object. Camera and positions are blended between prevState and currState by
    ''' deltaTicks. When prevState is Nothing the current values are drawn unchanged.
    ''' </summary>
    Public Sub DrawAll(G As Graphics, prevState As GameState, currState As GameState, deltaTicks As Double)
        Using br As New SolidBrush(VbScreen.BackColor)
            G.FillRectangle(br, VbScreen.ScreenRect)
        End Using

        Dim A As Short
        ' The camera offset is blended too, so scrolling keeps step with the blended player
        ' position.
        Dim offsetX As Integer = LinearInterpolation(prevState, currState, deltaTicks, Function(s) s.offsetX)
        Dim offsetY As Integer = LinearInterpolation(prevState, currState, deltaTicks, Function(s) s.offsetY)
        Dim objOffsetX As Double
        Dim objOffsetY As Double

        For A = 0 To E(1)
            ' 21 columns are drawn, starting at the column under the view's left edge: offsetX =
            ' -100 gives Int(100 / 32) = 3, so columns 3 to 23. Every row is drawn, and DrawBoks
            ' drops cells outside the grid.
            For B As Short = CShort(Int((0 - offsetX) / BW)) To CShort((Int((0 - offsetX) / BW)) + 20)
                DrawBoks(G, B, A, offsetX, offsetY)
            Next
        Next A

        objOffsetX = LinearInterpolation(prevState, currState, deltaTicks, Function(s) s.player.X)
        objOffsetY = LinearInterpolation(prevState, currState, deltaTicks, Function(s) s.player.Y)

        ' While Udødelig is running the player comes from the sprite row at BW * 3; Vei picks the
        ' facing in both cases.
        If (currState.player.Udødelig <= 0) Then
            If (currState.player.Vei = False) Then BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), 18, BH, 0, 0, BW, vbSrcAnd)
            If (currState.player.Vei = True) Then BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), 18, BH, 0, (BW * 1.75), BW, vbSrcAnd)
        Else
            If (currState.player.Vei = False) Then BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), 18, BH, 0, 0, BW * 3, vbSrcAnd)
            If (currState.player.Vei = True) Then BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), 18, BH, 0, 9, BW * 3, vbSrcAnd)
        End If

        BitmapBlt(g, CShort(VbScreen.ScreenWidth - Compatibility.TextWidth(g, VbScreen.GameFont, "        100")), 2, 18, BH, 0, BW * 1.5, BW, vbSrcAnd)
        BitmapBlt(g, 0, 2, 18, BH, 0, 0, BW, vbSrcAnd)
        g.DrawString(Penger, VbScreen.GameFont, Brushes.Black, (VbScreen.ScreenWidth - Compatibility.TextWidth(g, VbScreen.GameFont, "     100")), 0)
        g.DrawString(" x " & currState.player.Liv, VbScreen.GameFont, Brushes.Black, 0, 12)

        ' Six heart slots start at x = 140 in 32 px steps. A slot is full while Hjerter reaches
        ' it, empty while only MaxH reaches it, and not drawn above MaxH. With Hjerter 2 and MaxH
        ' 3, the slots at 140 and 172 are full and the one at 204 is empty.
        For A = 1 To 6
            If (currState.player.Hjerter >= A) Then
                If (currState.player.MaxH >= A) Then BitmapBlt(g, CShort(100 + ((40) + ((A - 1) * BW))), 2, BW, BH, 0, BW * 2, BW * 2.5, vbSrcAnd)
            Else
                If (currState.player.MaxH >= A) Then BitmapBlt(g, CShort(100 + ((40) + ((A - 1) * BW))), 2, BW, BH, 0, BW * 1.5, BW * 2.5, vbSrcAnd)
            End If
        Next

        For A = 0 To 999
            If Not (currState.objects(A).Enabled) Then Continue For

            ' Blending uses the snapshot only if the slot was enabled in it too; otherwise an
            ' object created since, such as one released from a block, would slide in from the
            ' freed slot's old position.
            Dim prevObjState As GameState = If(prevState IsNot Nothing AndAlso prevState.objects(A).Enabled,
                                               prevState, Nothing)
            Dim s As Short = currState.objects(A).Tag
            Dim N As Short = currState.objects(A).Vei
            objOffsetX = LinearInterpolation(prevObjState, currState, deltaTicks, Function(c) c.objects(A).X)
            objOffsetY = LinearInterpolation(prevObjState, currState, deltaTicks, Function(c) c.objects(A).Y)

            ' Objects more than BW + BW / 8 = 36 px outside the view horizontally are skipped.
            If (objOffsetX + (BW + (BW / 8)) > (0 - offsetX)) And (objOffsetX - (BW + (BW / 8)) < (0 - offsetX + VbScreen.ScreenWidth)) Then
                ' The sprite follows Tag, and for tags 0, 3 and 7 also Vei; tag 7 has no sprite
                ' for Vei 0, so it is not drawn while resting.
                Select Case s
                    Case Is = 0
                        If N = 1 Then BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), BW, BH, 0, BW / 2, BW, vbSrcAnd)
                        If N = 0 Then BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), BW, BH, 0, BW, BW, vbSrcAnd)
                    Case Is = 1
                        BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), 30, BH, 0, 65, BW, vbSrcAnd)
                    Case Is = 2
                        BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), BW, BH, 0, BW / 2, BW * 1.5, vbSrcAnd)

                    Case Is = 3
                        If N = 1 Then BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), BW, BH, 0, BW * 1.5, BW * 1.5, vbSrcAnd)
                        If N = 0 Then BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), BW, BH, 0, 0, (2 * BH), vbSrcAnd)

                    Case Is = 4 : BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), BW, BH, 0, BW, (BW * 2), vbSrcAnd)
                    Case Is = 5 : BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), BW, BH, 0, BW / 2, (BW * 2.5), vbSrcAnd)
                    Case Is = 6 : BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), BW, BH, 0, BW, (3.5 * BH), vbSrcAnd)
                    Case Is = 7
                        If N = 1 Then BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), BW, BH, 0, BW, (BW * 4), vbSrcAnd)
                        If N = 2 Then BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), BW, BH, 0, 2 * BW, (BW * 4), vbSrcAnd)

                    Case Is = 8
                        BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), BW, BH, 0, BW / 2, BW * (4 + (1 / 2)), vbSrcAnd)

                    Case Is = 9
                        BitmapBlt(g, CShort(offsetX + objOffsetX), CShort(offsetY + objOffsetY), BW, BH, 0, BW, BW * (4 + (1 / 2)), vbSrcAnd)
                End Select
            End If

        Next A
        ' The frame count Game measured each second is drawn below the first text line.
        g.DrawString(FramesPerSecond, VbScreen.GameFont, Brushes.Black, 0, Compatibility.TextHeight(g, VbScreen.GameFont, "A"))
    End Sub

    ''' <summary>
    ''' Draws one grid cell by its character, each mapped to a fixed sheet position in the half
    ''' units BitmapBlt expects. Characters not listed, 'A' among them, draw nothing, and cells
    ''' outside the grid are ignored.
    ''' </summary>
    Public Sub DrawBoks(G As Graphics, X As Short, Y As Short, offsetX As Integer, offsetY As Integer)

        If X < 0 Or Y < 0 Or X > E(0) Or Y > E(1) Then Exit Sub

        If Bokser(X, Y) = "B" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 0, 0, vbSrcCopy)
        If Bokser(X, Y) = "C" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW / 2, 0, vbSrcCopy)
        If Bokser(X, Y) = "D" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW, 0, vbSrcCopy)
        If Bokser(X, Y) = "E" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 1.5, 0, vbSrcCopy)

        If Bokser(X, Y) = "F" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW, BW * 0.5, vbSrcCopy)
        If Bokser(X, Y) = "G" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 1.5, BW * 0.5, vbSrcCopy)
        If Bokser(X, Y) = "H" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, 0, BW * 0.5, vbSrcCopy)

        If Bokser(X, Y) = "I" Then 'Kullmynt
            ' CInt(State) gives 0 to 9, so the source X steps by 16 half units per phase, and
            ' these frames come from image 1 of VbScreen.Pic.
            BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, CShort(CInt(State) * 16), 0, vbSrcAnd, 1)
        End If


        If Bokser(X, Y) = "J" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 0.5, BW * 0.5, vbSrcCopy)
        If Bokser(X, Y) = "K" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 0.5, BW * 0.5, vbSrcCopy)
        If Bokser(X, Y) = "L" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 0.5, BW * 0.5, vbSrcCopy)
        If Bokser(X, Y) = "M" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 2, BW * 0.5, vbSrcCopy)

        If Bokser(X, Y) = "Q" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, 0, BW * 2.5, vbSrcCopy)
        If Bokser(X, Y) = "R" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, 0, BW * 2.5, vbSrcCopy)
        If Bokser(X, Y) = "S" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, 0, BW * 2.5, vbSrcCopy)
        If Bokser(X, Y) = "T" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW, BW * 3, vbSrcCopy)

        If Bokser(X, Y) = "U" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 1.5, BW * 3, vbSrcCopy)
        If Bokser(X, Y) = "V" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 2, BW * 3, vbSrcCopy)
        If Bokser(X, Y) = "W" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, 0, 3.5 * BH, vbSrcCopy)
        If Bokser(X, Y) = "X" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 0.5, 3.5 * BH, vbSrcCopy)

        If Bokser(X, Y) = "0" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 2, 3.5 * BH, vbSrcCopy)
        If Bokser(X, Y) = "1" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, 0, BW * 4, vbSrcCopy)
        If Bokser(X, Y) = "2" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 0.5, BW * 4, vbSrcCopy)
        If Bokser(X, Y) = "4" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 0.5, BW * 0.5, vbSrcCopy)
        If Bokser(X, Y) = "5" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 0.5, BW * 0.5, vbSrcCopy)
        If Bokser(X, Y) = "6" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 1.5, 3.5 * BH, vbSrcCopy)
        If Bokser(X, Y) = "7" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 1.5, BW * 4, vbSrcCopy)

        If Bokser(X, Y) = "Z" Then BitmapBlt(G, CShort(offsetX + X * BW), CShort(offsetY + Y * BH), BW, BH, 0, BW * 2, BW * 2, vbSrcAnd)
    End Sub

    ''' <summary>
    ''' Returns 1 when the first point lies between 28 px left and 16 px right of the second, and
    ''' between BOXSIZE above and LowerReach below it (both exclusive); otherwise 0. For tile "1" the
    ''' lower reach is 8 px instead of BOXSIZE.
    ''' </summary>
    Public Function COLLIDE(XPOSITION1 As Short, YPOSITION1 As Short, XPOSITION2 As Short, YPOSITION2 As Short, BOXSIZE As Short, Ting As String) As Short
        ' In Colisjon the first point is the tile and the second the probe. A probe at Y 72
        ' touches an ordinary tile at Y 96, since 96 < 104, but a '1' tile there only once the
        ' probe passes Y 88.
        LowerReach = BOXSIZE
        If Ting = "1" Then LowerReach = 8
        If XPOSITION1 > (XPOSITION2 - 28) And XPOSITION1 < XPOSITION2 + (2 * 8) And YPOSITION1 > YPOSITION2 - BOXSIZE And YPOSITION1 < YPOSITION2 + LowerReach Then COLLIDE = 1
    End Function

    ''' <summary>
    ''' The symmetric form of COLLIDE: 1 when the points are less than BOXSIZE apart on both axes,
    ''' so two 32 px objects touch when their corners are within 31 px in X and in Y.
    ''' </summary>
    Public Function CCOLLIDE(XPOSITION1 As Short, YPOSITION1 As Short, XPOSITION2 As Short, YPOSITION2 As Short, BOXSIZE As Short) As Short
        If XPOSITION1 > XPOSITION2 - BOXSIZE And XPOSITION1 < XPOSITION2 + BOXSIZE And YPOSITION1 > YPOSITION2 - BOXSIZE And YPOSITION1 < YPOSITION2 + BOXSIZE Then CCOLLIDE = 1
    End Function

    ''' <summary>
    ''' Tests whether a body at (XX, YY) moving in Direction overlaps a blocking cell, scanning a
    ''' small window of cells and letting DoHO decide what each touched cell does. Returns 0 when
    ''' nothing blocks, 1 for a solid cell and 2 when DoHO reloaded the level. Play True marks the
    ''' player's probe, which can collect and trigger cells, while objects pass False.
    ''' </summary>
    Public Function Colisjon(G As Graphics, XX As Short, YY As Short, Play As Boolean, Direction As String) As Short
        Dim X, Y, Z, AA, A, B As Short


        ' Each direction scans columns X to B and rows Y to A around the probe's cell; a Down
        ' probe at (100, 72) scans columns 2 to 4 and rows 2 to 3. Any other Direction takes the
        ' full 3 by 3 window.
        Select Case LCase(Direction)
            Case Is = "left"
                X = Int(XX / BW) - 1
                B = Int(XX / BW)
                Y = Int(YY / BH) - 1
                A = (Int(YY / BH) + 1)

            Case Is = "right"
                X = Int(XX / BW)
                B = Int(XX / BW) + 1
                Y = Int(YY / BH) - 1
                A = (Int(YY / BH) + 1)

            Case Is = "up"
                X = Int(XX / BW) - 1
                B = (Int(XX / BW) + 1)
                Y = Int(YY / BH) - 1
                A = Int(YY / BH)

            Case Is = "down"
                X = Int(XX / BW) - 1
                B = (Int(XX / BW) + 1)
                Y = Int(YY / BH)
                A = Int(YY / BH) + 1

            Case Else
                X = Int(XX / BW) - 1
                B = (Int(XX / BW) + 1)
                Y = Int(YY / BH) - 1
                A = (Int(YY / BH) + 1)
        End Select

        For Z = X To B
            For AA = Y To A
                ' Cells outside the grid never block.
                If Z >= 0 And AA >= 0 And Z <= E(0) And AA <= E(1) Then


                    ' 'A', 'T', 'U' and 'W' never block, and objects (Play False) also pass 'I'
                    ' cells.
                    If Bokser(Z, AA) <> "A" And Bokser(Z, AA) <> "T" And Bokser(Z, AA) <> "U" And Bokser(Z, AA) <> "W" Then
                        If Play = False And Bokser(Z, AA) = "I" Then
                        Else
                            ' For that Down probe at (100, 72), cell (3, 3) at (96, 96) overlaps:
                            ' 96 lies between 72 and 116 and between 40 and 104, so a solid tile
                            ' there stops the fall.
                            If COLLIDE(CShort(BW * Z), CShort(BH * AA), XX, YY, BW, Bokser(Z, AA)) = 1 Then
                                Dim X2 As Short
                                X2 = DoHO(G, Z, AA, Play)
                                ' DoHO's 1 means the cell was consumed or is passable here, so
                                ' scanning goes on; 2 ends the scan because the grid was just
                                ' replaced; 0 means an ordinary solid cell.
                                If X2 = 1 Then
                                ElseIf X2 = 2 Then
                                    Return 2
                                Else
                                    Return 1
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next Z

    End Function

    ''' <summary>
    ''' Applies the effect of touching cell (A, B) and tells Colisjon how to treat it: 1 to pass, 2
    ''' after a level reload, and the default 0 to block. Only the player's probe collects 'I',
    ''' takes the exit 'Z', stores the 'V' checkpoint or dies on '0', '1' and '2'. For objects the
    ''' deadly cells pass and the others block.
    ''' </summary>
    Public Function DoHO(G As Graphics, ByRef A As Short, ByRef B As Short, ByRef Play As Boolean) As Short
        If Bokser(A, B) = "I" And Play = True Then
            DoHO = 1
            PlayWAV("jingle.wav")
            Bokser(A, B) = "A"
            Penger = Penger + 1
        End If

        ' Taking 'Z' moves to the next level from its 'Y' start with the checkpoint cleared. The
        ' result is 2 unless GameOver is set, so Colisjon and DoTicks stop using the replaced
        ' grid.
        If Bokser(A, B) = "Z" And Play = True Then
            DoHO = 1
            Player_Renamed.Level = Player_Renamed.Level + 1 : Player_Renamed.XX = 0 : Player_Renamed.YY = 0 : Player_Renamed.X = 0 : Player_Renamed.Y = 0
            LoadLevel(G, Player_Renamed.Level)

            If Not GameOver Then
                DoHO = 2
            End If
            Exit Function
        ElseIf Bokser(A, B) = "V" And Play = True Then
            If Play = True Then
                DoHO = 1
                ' The checkpoint stores the cell, which then becomes 'W', a cell Colisjon skips,
                ' so it is taken only once.
                Player_Renamed.XX = A : Player_Renamed.YY = B
                Bokser(A, B) = "W"
            Else
                DoHO = 1
                Exit Function
            End If
        End If

        ' For the player, '0', '1' and '2' run Lose and reload the level.
        If (Bokser(A, B) = "0") Or (Bokser(A, B) = "1") Or (Bokser(A, B) = "2") Then
            If Play = True Then
                Lose(G)
                DoHO = 2
                LoadLevel(G, Player_Renamed.Level)
                Debug.Print("Player killed")
            Else
                If Play = False Then DoHO = 1
            End If
        End If
    End Function

#Region "Lyder"
    ''' <summary>
    ''' Reacts to a rise stopped under the cell directly above the player's cell, which is found by
    ''' rounding, so X = 100 gives column 3. Some blocks become 'M' and either release an object one
    ''' row above themselves or give one Penger; 'Q' is removed; other cells only play a sound.
    ''' </summary>
    Public Sub Dunk()
        Dim A As Short
        Dim B As Short
        A = CShort(Player_Renamed.X / BW)
        B = CShort(Player_Renamed.Y / BH)

        ' 'K' and 'S' release a tag 5 object, and 'J' and 'R' give one Penger.
        If Bokser(A, B - 1) = "K" Or Bokser(A, B - 1) = "S" Then
            PlayWAV("box.wav")
            Bokser(A, (B - 1)) = "M" : CreateObjekt(A * BW, (B - 2) * BH, 5)
        ElseIf Bokser(A, B - 1) = "J" Or Bokser(A, B - 1) = "R" Then
            PlayWAV("box.wav")
            Bokser(A, B - 1) = "M"
            Penger = Penger + 1
        ElseIf Bokser(A, B - 1) <> "Q" And Bokser(A, B - 1) <> "L" And Bokser(A, B - 1) <> "4" And Bokser(A, B - 1) <> "5" Then
            PlayWAV("nothing.wav")
        End If

        ' The first chain skipped 'Q', 'L', '4' and '5'. 'Q' vanishes without a sound, and 'L',
        ' '4' and '5' release tags 6, 8 and 9 with the box sound.
        If Bokser(A, B - 1) = "Q" Then Bokser(A, B - 1) = "A"

        If Bokser(A, B - 1) = "L" Then
            Bokser(A, (B - 1)) = "M"
            CreateObjekt(A * BW, (B - 2) * BH, 6)
            PlayWAV("box.wav")
        ElseIf Bokser(A, B - 1) = "4" Then
            Bokser(A, (B - 1)) = "M"
            CreateObjekt(A * BW, (B - 2) * BH, 8)
            PlayWAV("box.wav")
        ElseIf Bokser(A, B - 1) = "5" Then
            Bokser(A, (B - 1)) = "M"
            CreateObjekt(A * BW, (B - 2) * BH, 9)
            PlayWAV("box.wav")
        End If
    End Sub

    ''' <summary>
    ''' Opens the file once through LoadWAV, then plays it from the start, so a sound already
    ''' playing begins again. Errors are ignored, and nothing happens while Sound is False.
    ''' </summary>
    Public Sub PlayWAV(ByRef WAVtoPlay As String)
        On Error Resume Next
        If Sound = False Then Exit Sub

        LoadWAV(WAVtoPlay)

        Dim full = VbScreen.GetResourcePath(WAVtoPlay)
        mciSendString("play """ & full & """ from 0", Nothing, 0, 0)
    End Sub

    ''' <summary>
    ''' Keys are the full paths of MCI devices already opened; the value only marks that a path is
    ''' present.
    ''' </summary>
    Public soundCache As New Dictionary(Of String, Boolean)

    Public Sub LoadWAV(WAVtoPlay As String)
        Dim full = VbScreen.GetResourcePath(WAVtoPlay)
        If Not soundCache.ContainsKey(full) Then
            soundCache(full) = True
            MciSendString("open """ & full & """", Nothing, 0, 0)
        End If

    End Sub

    ''' <summary>
    ''' Sends a close for every path LoadWAV opened.
    ''' </summary>
    Public Sub UnloadWAV()
        For Each v In soundCache.Keys
            MciSendString("close """ & v & """", Nothing, 0, 0)
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Only Enabled is cleared; the other fields keep their values until CreateObjekt writes them.
    ''' </summary>
    Public Sub DeleteAllObjekts()
        Dim A As Integer
        For A = 0 To 999
            Objekter_Renamed(A).Enabled = False
        Next A
    End Sub

    ''' <summary>
    ''' Fills the first free slot and sets Vei 0. When all 1000 slots are enabled, B keeps its
    ''' default 0 and slot 0 is overwritten. Field A is left as it was.
    ''' </summary>
    Public Sub CreateObjekt(ByRef X As Short, ByRef Y As Short, ByRef Tag As Short)
        Dim A As Integer
        Dim B As Integer
        For A = 0 To 999
            If Objekter_Renamed(A).Enabled = False Then
                B = A
                Exit For
            End If
        Next A
        Objekter_Renamed(B).Enabled = True : Objekter_Renamed(B).X = X : Objekter_Renamed(B).Y = Y : Objekter_Renamed(B).Vei = 0 : Objekter_Renamed(B).Tag = Tag
    End Sub

    ''' <summary>
    ''' Costs one Liv and plays the fall animation in place, holding the game loop until the
    ''' player's Y passes the screen height; each caller reloads the level afterwards. The step
    ''' starts at B = -8 and grows by one per frame, so the player first climbs 7 + 6 + ... + 1 = 28
    ''' px, then falls faster until moving 8 px per frame.
    ''' </summary>
    Public Sub Lose(G As Graphics)
        Dim B As Short
        Player_Renamed.Liv = Player_Renamed.Liv - 1

        B = -(PixelGo)
        While Player_Renamed.Y <= VbScreen.ScreenHeight
            ' G draws into the game's offscreen bitmap, which reaches the window only after the
            ' tick, so each frame of the fall is drawn into a bitmap of its own and scaled to the
            ' window as the game loop does.
            Using W As Graphics = Form1.CreateGraphics, bfr As BufferedGraphics = VbScreen.context.Allocate(W, New Rectangle(0, 0, VbScreen.ScaledWidth, VbScreen.ScaledHeight)),
                Frame As New Bitmap(VbScreen.ScreenWidth, VbScreen.ScreenHeight, Imaging.PixelFormat.Format32bppPArgb), bg As Graphics = Graphics.FromImage(Frame)
                DrawAll(bg)
                bfr.Graphics.Transform = VbScreen.ScaledTransform
                bfr.Graphics.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                bfr.Graphics.DrawImageUnscaled(Frame, 0, 0)
                bfr.Render()
            End Using

            If B <> PixelGo Then
                B = B + 1
            End If
            Player_Renamed.Y = Player_Renamed.Y + B
            Application.DoEvents()
            If VbScreen.Speed <> 0 Then Threading.Thread.Sleep(VbScreen.Speed)
        End While
    End Sub

    ''' <summary>
    ''' Adds one Hjerter, held at MaxH.
    ''' </summary>
    Public Sub PlussPåLiv()
        Player_Renamed.Hjerter = Player_Renamed.Hjerter + 1
        If Player_Renamed.Hjerter = Player_Renamed.MaxH + 1 Then Player_Renamed.Hjerter = Player_Renamed.MaxH
    End Sub

    ''' <summary>
    ''' MaxH stops at 6, the number of heart slots DrawAll shows.
    ''' </summary>
    Public Sub PlussPåMax()
        If Player_Renamed.MaxH <> 6 Then Player_Renamed.MaxH = Player_Renamed.MaxH + 1
    End Sub

    ''' <summary>
    ''' Copies an nWidth by nHeight block from image picIndex of VbScreen.Pic to (X, Y) on g,
    ''' clipped at the screen's left, top and right edges. XSrc and YSrc are doubled before use
    ''' while the size is not, so callers give sheet positions in half units: XSrc = BW * 1.5 reads
    ''' from x 96.
    ''' </summary>
    Public Sub BitmapBlt(ByRef g As Graphics, X As Short, Y As Short, nWidth As Short, nHeight As Short, hSrcDC As Integer, XSrc As Short, YSrc As Short, dwRop As Integer, Optional picIndex As Integer = 0)

        If X < 0 Then
            If X < -nWidth Then Exit Sub
            ClipLeft = -X
        Else
            ClipLeft = 0
        End If

        If Y < 0 Then
            If Y < -nHeight Then Exit Sub
            ClipTop = -Y
        Else
            ClipTop = 0
        End If

        ' ClipRight is the overhang as a negative number and trims the source on its right side.
        If X + nWidth > VbScreen.ScreenRect.Right Then
            ClipRight = CShort(VbScreen.ScreenRect.Right - (X + nWidth))
        Else
            ClipRight = 0
        End If

        ' Example: X = -10, nWidth 32 and XSrc 16 give source x 42 to 64, 22 px wide, drawn at x
        ' 0.
        Dim Render As Rectangle = Rectangle.FromLTRB(XSrc * 2 + ClipLeft, YSrc * 2 + ClipTop, XSrc * 2 + nWidth + ClipRight, YSrc * 2 + nHeight)
        Dim out As New Rectangle(X + ClipLeft, Y + ClipTop, Render.Width, Render.Height)

        g.DrawImage(VbScreen.Pic(picIndex), out, Render.X, Render.Y, Render.Width, Render.Height, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Takes one Hjerter; at zero it restores 1 and reloads the level, without costing a Liv or
    ''' playing Lose.
    ''' </summary>
    Public Sub TaFraLiv(G As Graphics)
        Player_Renamed.Hjerter = Player_Renamed.Hjerter - 1

        If Player_Renamed.Hjerter = 0 Then
            Player_Renamed.Hjerter = 1

            LoadLevel(G, Player_Renamed.Level)
        End If
    End Sub

    ''' <summary>
    ''' Blends from prevState to currentState by deltaTicks clamped to 0..1, or returns the current
    ''' value when there is no previous state. Previous 100, current 108 and delta 0.25 give 102;
    ''' this overload rounds the result to an Integer.
    ''' </summary>
    Public Function LinearInterpolation(prevState As GameState, currentState As GameState, deltaTicks As Double, stateExtractor As IntegerExtractor) As Integer
        If prevState Is Nothing Then Return stateExtractor(currentState)

        Dim delta = Math.Min(Math.Max(deltaTicks, 0), 1)
        Return stateExtractor(prevState) * (1 - delta) + stateExtractor(currentState) * (delta)
    End Function
    ''' <summary>
    ''' The same blend for Double values such as positions, without rounding.
    ''' </summary>
    Public Function LinearInterpolation(prevState As GameState, currentState As GameState, deltaTicks As Double, stateExtractor As DoubleExtractor) As Double
        If prevState Is Nothing Then Return stateExtractor(currentState)

        Dim delta = Math.Min(Math.Max(deltaTicks, 0), 1)
        Return stateExtractor(prevState) * (1 - delta) + stateExtractor(currentState) * (delta)
    End Function

    ''' <summary>
    ''' Holds what DrawAll needs for one frame. ReadOnly fixes only the references, so the array's
    ''' elements can still change, which is why Game clones the array for its snapshot.
    ''' </summary>
    Public Class GameState
        Public ReadOnly objects As Objekter()
        Public ReadOnly player As Player
        Public ReadOnly offsetX As Integer
        Public ReadOnly offsetY As Integer
        Public Sub New(objects As Objekter(), player As Player, offsetX As Integer, offsetY As Integer)
            Me.objects = objects
            Me.player = player
            Me.offsetX = offsetX
            Me.offsetY = offsetY
        End Sub
    End Class

    ''' <summary>
    ''' Tells Game whether to keep running or to start its outer loop again.
    ''' </summary>
    Private Enum NextGameState
        Running
        Restart
    End Enum

    ''' <summary>
    ''' One object slot, in world pixels. Vei's meaning depends on Tag, as set out in DoObjekts, and
    ''' A is a tick counter used only by tag 7.
    ''' </summary>
    Public Structure Objekter
        Dim Enabled As Boolean
        Dim X, Y As Double
        Dim Vei As Short
        Dim Tag As Short
        Dim A As Single
    End Structure

    ''' <summary>
    ''' XX and YY hold the checkpoint cell, with 0 meaning none. Ok is True while standing and
    ''' allows a jump. Hopp counts the ticks of rise left, Udødelig the ticks of protection left,
    ''' and Vei is True after a move to the left.
    ''' </summary>
    Public Structure Player
        Dim Tag As Short
        Dim Vei As Boolean

        Dim XX As Double
        Dim YY As Double
        Dim Ok As Boolean
        Dim Level As Short

        Dim Liv As Short
        Dim Hjerter As Short
        Dim MaxH As Short

        Dim X As Double
        Dim Y As Double

        Dim Udødelig As Single
        Dim Hopp As Single
    End Structure
End Module
