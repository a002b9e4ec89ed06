' Runs the entire game from the form's Shown handler. It sizes the window to the primary screen,
' creates a Direct3D 9 device with its render states, then loads textures, controls, the world and
' every map, and writes default save slots S1 to S4 where they are missing. It then loops until
' Running becomes False, which inside this loop can only happen while Application.DoEvents runs.
' On each pass it branches on Dispmode to set the camera and light, menu text or animation state,
' refills the vertex buffers before each render call, and advances the shared counters Tick,
' SecTick and TextTimer.
Imports System.IO
Imports System.Math
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The whole game runs inside this Shown handler, raised once the window is on screen. It sets
    ''' up the device and state, then loops until Running is cleared, then releases the resources.
    ''' </summary>
    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' The outer Try/Finally runs its cleanup after a normal loop exit and after a caught error
        ' alike. The inner Try splits DirectX failures, which are reported in message boxes, from
        ' every other exception.
        Try
            Try
                ' The form is moved to the screen origin and given the primary screen's full
                ' bounds, so it covers that whole screen.
                Me.Left = 0
                Me.Top = 0
                Me.Size = Screen.PrimaryScreen.Bounds.Size()

                ' Startup always enters the main menu, with no file name chosen yet.
                Dispmode = DispModes.MainMenu
                Filename = ""

                ' SetPresentParams must fill PsPms before the Device constructor reads it. The
                ' device uses adapter 0, hardware rasterization and software vertex processing,
                ' and takes this form as its window.
                PsPms = New PresentParameters
                SetPresentParams(PsPms)
                D9 = New Device( _
                    0, _
                    DeviceType.Hardware, _
                    Me, _
                    CreateFlags.SoftwareVertexProcessing, _
                    PsPms _
                    )

                'initialize renderstates
                D9.RenderState.CullMode = Cull.CounterClockwise
                'orientation doesn't matter
                D9.RenderState.ZBufferEnable = True

                ' Ambient light is dark gray, so faces that light 0 does not reach still show
                ' faintly, depending on each material's Ambient color.
                D9.RenderState.Lighting = True
                D9.RenderState.Ambient = Color.DarkGray

                ' Alpha blending stays on for every draw, so anything drawn with alpha below full
                ' blends with what is already in the target.
                D9.RenderState.AlphaBlendEnable = True
                D9.RenderState.SourceBlend = Blend.SourceAlpha
                'when alpha blending it's important to get the order right: source
                '  (the byte associated with the primitive)
                'times source alpha (the byte in the alpha part of the color and texture)
                'plus destination (the byte associated with pixels calculated/specified BEFORE the primitive which needs alpha blending)
                'times destination alpha.
                D9.RenderState.DestinationBlend = Blend.InvSourceAlpha

                ' Linear table fog fades to gray between depths 702 and 900. The camera sits at z
                ' 700 over a scene aimed toward z -5, so geometry near the map plane is only
                ' lightly fogged, and anything well behind it fades to gray.
                D9.RenderState.FogColor = Color.Gray
                D9.RenderState.FogStart = 702.0F
                D9.RenderState.FogEnd = 900.0F
                D9.RenderState.FogTableMode = FogMode.Linear
                D9.RenderState.FogEnable = True

                'init classes
                Music = New Sonic3
                'init variables
                Wlppr.Ambient = Color.Black
                ' Wlppr has a black ambient color, so it is lit only by the diffuse light. Skin
                ' takes both ambient and diffuse light, so it never goes fully dark.
                Wlppr.Diffuse = Color.White
                Skin.Ambient = Color.White
                Skin.Diffuse = Color.White

                ' The textures loaded here (MapTx, FontTx, SpriTx) are disposed after the loop
                ' ends.
                LoadTextures()
                ' This is the default overhead view. The eye is at (399,301,700) and looks at
                ' (401,299,-5), a one-unit offset that tilts the view slightly. The up vector
                ' (0,-1,0) puts -Y at the top of the screen. The view is centered near (400,300).
                Camera = New Vector3(399, 301, 700)
                FocusPt = New Vector3(401, 299, -5)
                CamNormal = New Vector3(0, -1, 0)

                ' Every draw in this program uses triangle lists, so vertex counts come in
                ' multiples of three.
                PrT = PrimitiveType.TriangleList

                ' All four buffers use the Managed pool and are WriteOnly; they are refilled each
                ' pass by the Set... routines rather than read back.
                MapVxB = New VertexBuffer( _
                    GetType(CustomVertex.PositionNormalTextured), _
                    NUMVERTICESFORMAP, _
                    D9, _
                    Usage.WriteOnly, _
                    CustomVertex.PositionNormalTextured.Format, _
                    Pool.Managed _
                )
                ' The 144 sprite vertices give 48 triangles in a triangle list.
                SpriVxB = New VertexBuffer( _
                    GetType(CustomVertex.PositionNormalTextured), _
                    144, _
                    D9, _
                    Usage.WriteOnly, _
                    CustomVertex.PositionNormalTextured.Format, _
                    Pool.Managed _
                )
                ' The text and timer buffers hold pretransformed screen-space vertices, so the
                ' camera does not move them. These 11550 vertices give 3850 triangles.
                TextBfr = New VertexBuffer( _
                    GetType(CustomVertex.TransformedColoredTextured), _
                    11550, _
                    D9, _
                    Usage.WriteOnly, _
                    CustomVertex.TransformedColoredTextured.Format, _
                    Pool.Managed _
                )
                ' The 48 timer vertices give 16 triangles.
                TimerBfr = New VertexBuffer( _
                    GetType(CustomVertex.TransformedColoredTextured), _
                    48, _
                    D9, _
                    Usage.WriteOnly, _
                    CustomVertex.TransformedColoredTextured.Format, _
                    Pool.Managed _
                )

                ' The key bindings must be loaded here, because the controls screen prints them
                ' through their ToString.
                LoadControls()
                ' Maps 0 through MM inclusive are read from files\0.txt onward. Each map starts
                ' with the red, blue and green states set to 0, 1 and 2.
                LoadWorld(Application.StartupPath & "\files\globedat.txt")
                For i As Integer = 0 To MM
                    LoadMap(Application.StartupPath & "\files\" & i.ToString & ".txt", i)
                    OnRed(i) = 0
                    OnBlue(i) = 1
                    OnGreen(i) = 2
                Next

                ' This is the starting position and the starting SGV. MapApplyProperties must run
                ' after SGV is set, because it applies the map that SGV selects. Copying both into
                ' the save point makes the death sequence return here until a later save point
                ' replaces them.
                Self = New Point(80, 420)
                SGV = New Point(0, 2)
                MapApplyProperties()
                Resolute = 1
                SavePointSelf = Self
                SavePointSGV = SGV
                ' SelfLift starts at the last map index.
                SelfLift = MM

                ' Slots 1 to 4 (S1.qls to S4.qls) are created from the fresh starting state when
                ' missing. Existing files are never overwritten here.
                For i As Integer = 1 To 4
                    If Not File.Exists( _
                        Application.StartupPath & "\S" & i.ToString & ".qls" _
                    ) Then
                        SaveGame(Application.StartupPath & "\S" & i.ToString & ".qls")
                    End If
                Next

                ' One line of sample text is shown for one pass, since TextTimer starts at 1.
                CusText(0) = "TEST TEXT."
                CusLines = 1
                TextTimer = 1
                'text always active
                SetupFonts(TextBfr, D9)
                ' Lighting runs only after the device and its render states exist, because it
                ' configures the device's lights.
                Lighting()

                ' Show and Focus make the form receive keyboard input from the first pass.
                Me.Show()
                Me.Focus()

                'begin main loop
                Running = True
                ' Every mode branch below ends by rendering. Shared counters advance after the
                ' branch, so every mode sees the Tick value from before this pass's increment.
                Do While Running
                    ' Regular play.
                    If Dispmode = DispModes.Regular Then
                        ' In zenith mode the camera follows Self with the same one-unit tilt as
                        ' the fixed view, and light 0 hangs over Self. For example, Self (80,420)
                        ' puts the eye at (79,421,700). Otherwise the camera and light return to
                        ' the fixed center view.
                        If ZenithMode Then
                            Camera = New Vector3(Self.X - 1, Self.Y + 1, 700)
                            FocusPt = New Vector3(Self.X + 1, Self.Y - 1, -5)
                            CamNormal = New Vector3(0, -1, 0)
                            D9.Lights(0).Position = New Vector3( _
                            Self.X, _
                            Self.Y, _
                            LIGHTHEIGHT)
                            D9.Lights(0).Enabled = True
                        Else
                            Camera = New Vector3(399, 301, 700)
                            FocusPt = New Vector3(401, 299, -5)
                            CamNormal = New Vector3(0, -1, 0)
                            D9.Lights(0).Position = New Vector3(400, 300, LIGHTHEIGHT)
                            D9.Lights(0).Enabled = True
                        End If
                        ' While paused, the world stops changing, but the frame is still rebuilt
                        ' and drawn.
                        If Not Paused Then
                            Movement()
                            ' Gates swap once every 30 loop passes, so their rate depends on the
                            ' loop speed.
                            If Tick Mod 30 = 0 Then
                                ' SwapGates is called with the characters X and Y.
                                SwapGates("X"c, "Y"c)
                            End If
                            ' SkiPsn and BeastPsn run after Movement, so they see this pass's new
                            ' state.
                            SkiPsn()
                            BeastPsn()
                        End If

                        ' Map and sprite vertices are rewritten every pass, before RenderRegular
                        ' draws them.
                        SetMapVertexBufferData(MapVxB, D9, MapID)
                        SetSpriteVertexBufferData(SpriVxB, D9)

                        ' This branch does not refill TextBfr, so it draws whatever the last
                        ' SetupFonts call wrote.
                        SetupTimer(TimerBfr, D9)
                        'text always active
                        RenderRegular()
                        ' TextTimer counts down once per pass and stops at 0.
                        If TextTimer > 0 Then TextTimer -= 1
                    ElseIf Dispmode = DispModes.MainMenu Then
                        ' The menu screens repeat the same camera choice as play, so ZenithMode
                        ' also changes the menu backdrop.
                        If ZenithMode Then
                            Camera = New Vector3(Self.X - 1, Self.Y + 1, 700)
                            FocusPt = New Vector3(Self.X + 1, Self.Y - 1, -5)
                            CamNormal = New Vector3(0, -1, 0)
                            D9.Lights(0).Position = New Vector3( _
                            Self.X, _
                            Self.Y, _
                            LIGHTHEIGHT)
                            D9.Lights(0).Enabled = True
                        Else
                            Camera = New Vector3(399, 301, 700)
                            FocusPt = New Vector3(401, 299, -5)
                            CamNormal = New Vector3(0, -1, 0)
                            D9.Lights(0).Position = New Vector3(400, 300, LIGHTHEIGHT)
                            D9.Lights(0).Enabled = True
                        End If
                        CusText(0) = "        --QUADRILL--"
                        CusText(1) = ""
                        If Cursorloc = 0 Then
                            CusText(2) = "        * TEST RUN (DO NOT SAVE)"
                            CusText(3) = "          NEW/RESUME"
                            CusText(4) = "          CONTROLS"
                        ElseIf Cursorloc = 1 Then
                            CusText(2) = "          TEST RUN (DO NOT SAVE)"
                            CusText(3) = "        * NEW/RESUME"
                            CusText(4) = "          CONTROLS"
                        ElseIf Cursorloc = 2 Then
                            CusText(2) = "          TEST RUN (DO NOT SAVE)"
                            CusText(3) = "          NEW/RESUME"
                            CusText(4) = "        * CONTROLS"
                        End If
                        ' In the menus Tick wraps once it passes 40 and then gets its normal
                        ' increment, so 41 becomes 1 by the end of the pass.
                        If Tick > 40 Then Tick = 0
                        CusLines = 5

                        ' The map and sprites are still drawn behind the menu text.
                        SetMapVertexBufferData(MapVxB, D9, MapID)
                        SetSpriteVertexBufferData(SpriVxB, D9)

                        'text always active
                        SetupFonts(TextBfr, D9)
                        ' The menu branches call SetupFonts before SetupTimer and rendering, so
                        ' the text changed this pass shows at once.
                        SetupTimer(TimerBfr, D9)
                        RenderRegular()
                    ElseIf Dispmode = DispModes.ControlSetup Then
                        If ZenithMode Then
                            Camera = New Vector3(Self.X - 1, Self.Y + 1, 700)
                            FocusPt = New Vector3(Self.X + 1, Self.Y - 1, -5)
                            CamNormal = New Vector3(0, -1, 0)
                            D9.Lights(0).Position = New Vector3( _
                             Self.X, _
                             Self.Y, _
                             LIGHTHEIGHT)
                            D9.Lights(0).Enabled = True
                        Else
                            Camera = New Vector3(399, 301, 700)
                            FocusPt = New Vector3(401, 299, -5)
                            CamNormal = New Vector3(0, -1, 0)
                            D9.Lights(0).Position = New Vector3(400, 300, LIGHTHEIGHT)
                            D9.Lights(0).Enabled = True
                        End If
                        ' Each binding is printed with its ToString name.
                        CusText(0) = "  --CONTROLS (PRESS ENTER TO CHANGE)--"
                        CusText(1) = ""
                        CusText(2) = "  NAVIGATION " & UpKey.ToString & ", " & _
                        LeftKey.ToString & ", " & _
                        DownKey.ToString & ", and " & _
                        RightKey.ToString
                        CusText(3) = "  INTERACT " & InteractKey.ToString
                        CusText(4) = "  CLEAR TEXT " & ClearKey.ToString
                        CusText(5) = "  WALK/RUN " & WalkKey.ToString
                        CusText(6) = "  RETRY " & RetryKey.ToString
                        CusText(7) = "  SHOW STATUS " & DisplayKey.ToString
                        CusText(8) = "  SWITCH CAMERA MODE " & CameraKey.ToString
                        CusText(9) = "  < BACK TO MAIN MENU"

                        ' This overwrites the first character of the selected line with "*". Every
                        ' line starts with two spaces, so "  INTERACT" becomes "* INTERACT".
                        ' ControlCursorloc 0 marks the navigation line and 7 marks the back line.
                        CusText(ControlCursorloc + 2) = "*" & CusText(ControlCursorloc + 2).Substring(1)

                        If Tick > 40 Then Tick = 0
                        ' Ten lines are shown, CusText 0 to 9.
                        CusLines = 10

                        SetMapVertexBufferData(MapVxB, D9, MapID)
                        SetSpriteVertexBufferData(SpriVxB, D9)

                        'text always active
                        SetupFonts(TextBfr, D9)
                        SetupTimer(TimerBfr, D9)
                        RenderRegular()
                    ElseIf Dispmode = DispModes.ContinueScreen Then
                        ' This branch leaves the camera and light untouched, so they stay as the
                        ' previous mode set them.
                        CusText(0) = "  --LOAD GAME (Press Delete to clear selected file)--"
                        CusText(1) = ""
                        ' Slot i+1 reads S{i+1}.qls; for example, i = 0 reads S1.qls. A present
                        ' file is shown with its last write time, formatted as year, short month,
                        ' day and 24-hour time. A missing file is shown as EMPTY.
                        For i As Integer = 0 To 3
                            If File.Exists( _
                                Application.StartupPath & "\S" & (i + 1) & ".qls" _
                            ) Then
                                CusText(i + 2) = "  FILE " & (i + 1).ToString & " " & _
                                File.GetLastWriteTime( _
                                    Application.StartupPath & "\S" & (i + 1) & ".qls" _
                                ).ToString("yyyy MMM dd HH:mm")
                            Else
                                CusText(i + 2) = "  FILE " & (i + 1).ToString & " EMPTY"
                            End If
                        Next

                        ' The back entry sits on CusText(6).
                        CusText(6) = "  < BACK TO MAIN MENU"

                        ' ControlCursorloc is reused here. Values 0 to 3 pick file 1 to 4, and 4
                        ' picks the back line.
                        CusText(ControlCursorloc + 2) = "*" & CusText(ControlCursorloc + 2).Substring(1)

                        If Tick > 40 Then Tick = 0
                        ' Seven lines are shown, CusText 0 to 6.
                        CusLines = 7

                        SetMapVertexBufferData(MapVxB, D9, MapID)
                        SetSpriteVertexBufferData(SpriVxB, D9)

                        'text always active
                        SetupFonts(TextBfr, D9)
                        SetupTimer(TimerBfr, D9)
                        RenderRegular()
                    ElseIf Dispmode = DispModes.Scroll Then
                        ' SecTick rises only on passes where Tick is even, so the 75-step scroll
                        ' takes about 150 passes. Steps 0 to 24 hold still, steps 25 to 50 slide
                        ' Self across the screen, and steps 51 to 74 hold again before play
                        ' resumes.
                        If Tick Mod 2 = 0 Then
                            SecTick += 1
                        End If
                        If SecTick >= 75 Then
                            Dispmode = DispModes.Regular
                        ElseIf SecTick >= 25 AndAlso SecTick <= 50 Then
                            ' SecTick only increments on even-Tick passes, so this test is true on
                            ' exactly one pass, the one where SecTick became 25. The map therefore
                            ' switches once per scroll, and the map buffer is rebuilt only then.
                            If SecTick = 25 AndAlso Tick Mod 2 = 0 Then
                                ' Direction 2 steps SGV +1 in X, 3 steps it +1 in Y, 0 steps it -1
                                ' in X, and any other value steps it -1 in Y.
                                If ScrollDir = 2 Then
                                    SGV.Offset(1, 0)
                                ElseIf ScrollDir = 3 Then
                                    SGV.Offset(0, 1)
                                ElseIf ScrollDir = 0 Then
                                    SGV.Offset(-1, 0)
                                Else ' ScrollDir=1
                                    SGV.Offset(0, -1)
                                End If
                                MapApplyProperties()
                                SetMapVertexBufferData(MapVxB, D9, MapID)
                            End If
                            ' Self slides from the edge it entered toward the opposite edge using
                            ' integer division. For direction 2 at SecTick 30: 780 - (760*5)\25 =
                            ' 780 - 152 = 628, and at 50 it reaches 20. Direction 3 runs Y from
                            ' 580 to 20, direction 0 runs X from 4 to 764, and direction 1 runs Y
                            ' from 4 to 564.
                            If ScrollDir = 2 Then
                                Self.X = 780 - (760 * (SecTick - 25)) \ 25
                            ElseIf ScrollDir = 3 Then
                                Self.Y = 580 - (560 * (SecTick - 25)) \ 25
                            ElseIf ScrollDir = 0 Then
                                Self.X = 4 + (760 * (SecTick - 25)) \ 25
                            Else 'ScrollDir=1
                                Self.Y = 4 + (560 * (SecTick - 25)) \ 25
                            End If
                        End If
                        ' Only lighting and sprites are refreshed on every scroll pass, and
                        ' RenderScroll draws them.
                        ScrollLighting()
                        SetSpriteVertexBufferData(SpriVxB, D9)
                        RenderScroll()
                    ElseIf Dispmode = DispModes.Death Then
                        ' The death sequence counts SecTick on even-Tick passes. Up to step 50 the
                        ' light turns red and the camera glides toward Self and down. At step s
                        ' the eye's X is 400 + (Self.X - 400) * s / 100, so with Self.X = 600 the
                        ' eye reaches X 500 at s = 50, while Z drops from 700 to 400.
                        If Tick Mod 2 = 0 Then
                            SecTick += 1
                        End If
                        If SecTick <= 50 Then
                            D9.Lights(0).Diffuse = Color.Red
                            D9.Lights(0).Enabled = True
                            Camera = New Vector3( _
                             400.0F + ((Self.X - 400.0F) * (SecTick / 100.0F)), _
                             300.0F + ((Self.Y - 300.0F) * (SecTick / 100.0F)), _
                             700.0F - 6 * SecTick _
                            )
                            FocusPt = New Vector3( _
                             400.0F + ((Self.X - 400.0F) * (SecTick / 100.0F)), _
                             300.0F + ((Self.Y - 300.0F) * (SecTick / 100.0F)), _
                             -5 _
                            )
                            ' The up vector turns by s/16 radians. It starts at (0,-1,0), the
                            ' normal up vector, and at s = 50 it has turned about 3.1 radians,
                            ' close to a half turn.
                            CamNormal = New Vector3( _
                             Sin(SecTick / 16.0F), _
                             -Cos(SecTick / 16.0F), _
                             0 _
                            )
                        Else
                            ' After step 50 the white light and fixed camera are restored, play
                            ' resumes, and Self and SGV return to the save point. The map
                            ' properties and map buffer are rebuilt before this pass renders.
                            ' SecTick keeps its value when leaving this branch.
                            D9.Lights(0).Diffuse = Color.White
                            D9.Lights(0).Enabled = True
                            Camera = New Vector3(399, 301, 700)
                            FocusPt = New Vector3(401, 299, -5)
                            CamNormal = New Vector3(0, -1, 0)
                            Dispmode = DispModes.Regular
                            Self = SavePointSelf
                            ' SHigh is set back to 0 on respawn.
                            SHigh = 0

                            SGV = SavePointSGV
                            MapApplyProperties()
                            SetMapVertexBufferData(MapVxB, D9, MapID)
                        End If
                        SetSpriteVertexBufferData(SpriVxB, D9)
                        RenderRegular()
                    ElseIf Dispmode = DispModes.FlagRoll Then
                        ' The flag roll advances SecTick by one on every pass (see the end of this
                        ' branch), so the sequence lasts 1300 passes. Every 100 steps it captions
                        ' flag n, and 50 steps later it tests bit n-1 of SFlagFlags.
                        If SecTick = 0 Then
                            CusText(0) = "SFlag 1 of Alvadoro City Historical Ship"
                            CusLines = 1
                            TextTimer = 100
                            SetupFonts(TextBfr, D9)
                            ShowStars = True
                        ElseIf SecTick = 50 Then
                            ' The And gives a nonzero value when the flag's bit is set. For
                            ' example, SFlagFlags = 5 lights flags 1 and 3. A set bit turns the
                            ' tile at (5,6) of map MM into an apostrophe.
                            If SFlagFlags And 1 Then
                                Map(5, 6, MM) = "'"
                            End If
                            ' Each burst restarts every star at a point above the flag's tile. Its
                            ' unit-length direction is angle Tick+j in radians, so neighboring
                            ' stars spread apart and each burst depends on the Tick at that pass.
                            For j As Integer = 0 To STARSMAX
                                StarSplash(j) = New PointF(100, 120)
                                StarVelocity(j) = New PointF(Cos(Tick + j), Sin(Tick + j))
                            Next
                        ElseIf SecTick = 100 Then
                            CusText(0) = "SFlag 2 of Tiel-Ci Tip"
                            CusLines = 1
                            TextTimer = 100
                            SetupFonts(TextBfr, D9)
                        ElseIf SecTick = 150 Then
                            If SFlagFlags And 2 Then
                                Map(7, 6, MM) = "'"
                            End If
                            For j As Integer = 0 To STARSMAX
                                StarSplash(j) = New PointF(140, 120)
                                StarVelocity(j) = New PointF(Cos(Tick + j), Sin(Tick + j))
                            Next
                        ElseIf SecTick = 200 Then
                            CusText(0) = "SFlag 3 of Entae City Trapshrine"
                            CusLines = 1
                            TextTimer = 100
                            SetupFonts(TextBfr, D9)
                        ElseIf SecTick = 250 Then
                            If SFlagFlags And 4 Then
                                Map(9, 6, MM) = "'"
                            End If
                            For j As Integer = 0 To STARSMAX
                                StarSplash(j) = New PointF(180, 120)
                                StarVelocity(j) = New PointF(Cos(Tick + j), Sin(Tick + j))
                            Next
                        ElseIf SecTick = 300 Then
                            CusText(0) = "SFlag 4 of Sauraqia Plague Tunnel"
                            CusLines = 1
                            TextTimer = 100
                            SetupFonts(TextBfr, D9)
                        ElseIf SecTick = 350 Then
                            If SFlagFlags And 8 Then
                                Map(11, 6, MM) = "'"
                            End If
                            For j As Integer = 0 To STARSMAX
                                StarSplash(j) = New PointF(220, 120)
                                StarVelocity(j) = New PointF(Cos(Tick + j), Sin(Tick + j))
                            Next
                        ElseIf SecTick = 400 Then
                            CusText(0) = "SFlag 5 of ShirleEye Dual Rapids"
                            CusLines = 1
                            TextTimer = 100
                            SetupFonts(TextBfr, D9)
                        ElseIf SecTick = 450 Then
                            If SFlagFlags And 16 Then
                                Map(13, 6, MM) = "'"
                            End If
                            For j As Integer = 0 To STARSMAX
                                StarSplash(j) = New PointF(260, 120)
                                StarVelocity(j) = New PointF(Cos(Tick + j), Sin(Tick + j))
                            Next
                        ElseIf SecTick = 500 Then
                            CusText(0) = "SFlag 6 of Wontikhau City Pier"
                            CusLines = 1
                            TextTimer = 100
                            SetupFonts(TextBfr, D9)
                        ElseIf SecTick = 550 Then
                            If SFlagFlags And 32 Then
                                Map(15, 6, MM) = "'"
                            End If
                            For j As Integer = 0 To STARSMAX
                                StarSplash(j) = New PointF(300, 120)
                                StarVelocity(j) = New PointF(Cos(Tick + j), Sin(Tick + j))
                            Next
                        ElseIf SecTick = 600 Then
                            CusText(0) = "SFlag 7 of Protycsureil Prototype Bridge"
                            CusLines = 1
                            TextTimer = 100
                            SetupFonts(TextBfr, D9)
                        ElseIf SecTick = 650 Then
                            If SFlagFlags And 64 Then
                                Map(24, 6, MM) = "'"
                            End If
                            For j As Integer = 0 To STARSMAX
                                StarSplash(j) = New PointF(480, 120)
                                StarVelocity(j) = New PointF(Cos(Tick + j), Sin(Tick + j))
                            Next
                        ElseIf SecTick = 700 Then
                            CusText(0) = "SFlag 8 of Pethrifield Cavern Plot"
                            CusLines = 1
                            TextTimer = 100
                            SetupFonts(TextBfr, D9)
                        ElseIf SecTick = 750 Then
                            If SFlagFlags And 128 Then
                                Map(26, 6, MM) = "'"
                            End If
                            For j As Integer = 0 To STARSMAX
                                StarSplash(j) = New PointF(520, 120)
                                StarVelocity(j) = New PointF(Cos(Tick + j), Sin(Tick + j))
                            Next
                        ElseIf SecTick = 800 Then
                            CusText(0) = "SFlag 9 of Victarialo Button Lodge"
                            CusLines = 1
                            TextTimer = 100
                            SetupFonts(TextBfr, D9)
                        ElseIf SecTick = 850 Then
                            If SFlagFlags And 256 Then
                                Map(28, 6, MM) = "'"
                            End If
                            For j As Integer = 0 To STARSMAX
                                StarSplash(j) = New PointF(560, 120)
                                StarVelocity(j) = New PointF(Cos(Tick + j), Sin(Tick + j))
                            Next
                        ElseIf SecTick = 900 Then
                            CusText(0) = "SFlag 10 of Aufreuder Beach Site"
                            CusLines = 1
                            TextTimer = 100
                            SetupFonts(TextBfr, D9)
                        ElseIf SecTick = 950 Then
                            If SFlagFlags And 512 Then
                                Map(30, 6, MM) = "'"
                            End If
                            For j As Integer = 0 To STARSMAX
                                StarSplash(j) = New PointF(600, 120)
                                StarVelocity(j) = New PointF(Cos(Tick + j), Sin(Tick + j))
                            Next
                        ElseIf SecTick = 1000 Then
                            CusText(0) = "SFlag 11 of Cryolith Canyonside"
                            CusLines = 1
                            TextTimer = 100
                            SetupFonts(TextBfr, D9)
                        ElseIf SecTick = 1050 Then
                            If SFlagFlags And 1024 Then
                                Map(32, 6, MM) = "'"
                            End If
                            For j As Integer = 0 To STARSMAX
                                StarSplash(j) = New PointF(640, 120)
                                StarVelocity(j) = New PointF(Cos(Tick + j), Sin(Tick + j))
                            Next
                        ElseIf SecTick = 1100 Then
                            CusText(0) = "SFlag 12 of New Jeff City Statue"
                            CusLines = 1
                            TextTimer = 100
                            SetupFonts(TextBfr, D9)
                        ElseIf SecTick = 1150 Then
                            If SFlagFlags And 2048 Then
                                Map(34, 6, MM) = "'"
                            End If
                            For j As Integer = 0 To STARSMAX
                                StarSplash(j) = New PointF(680, 120)
                                StarVelocity(j) = New PointF(Cos(Tick + j), Sin(Tick + j))
                            Next
                        ElseIf SecTick = 1200 Then
                            ' The winner line appears only when SFlagFlags equals FULLSFLAGS
                            ' exactly. Any other value shows no text at step 1200.
                            If SFlagFlags = FULLSFLAGS Then
                                CusText(0) = "You are the winner."
                                CusLines = 1
                                TextTimer = 100
                                SetupFonts(TextBfr, D9)
                            End If
                        ElseIf SecTick = 1300 Then
                            ' At step 1300 play resumes and the stars are hidden; SecTick keeps
                            ' its value.
                            Dispmode = DispModes.Regular
                            ShowStars = False
                        End If
                        ' Each pass moves every star 8 units along its velocity. SAng combines the
                        ' star index with a slow Tick-based spin; for example, j = 2 and Tick =
                        ' 400 give 100 + 0.25*40 = 110.
                        For j As Integer = 0 To STARSMAX
                            StarSplash(j).X += 8 * StarVelocity(j).X
                            StarSplash(j).Y += 8 * StarVelocity(j).Y
                            SAng(j) = (50 * j) + (0.25F * (Tick Mod 360))
                        Next
                        SetMapVertexBufferData(MapVxB, D9, MapID)
                        SetSpriteVertexBufferData(SpriVxB, D9)
                        RenderRegular()
                        ' This extra increment belongs to the flag roll only, so this sequence
                        ' counts every pass while Scroll and Death count every other pass.
                        SecTick += 1
                        If TextTimer > 0 Then TextTimer -= 1
                    End If
                    ' Tick advances in every mode. It is wrapped only in the menu screens, so
                    ' during play it keeps growing and the Mod tests keep working. ExitCooldown
                    ' drops once per pass with no floor here.
                    Tick += 1
                    ExitCooldown -= 1
                    ' DoEvents lets queued window messages, including key presses and close
                    ' requests, run between passes. Without it the loop would never see input, and
                    ' Running could not change.
                    Application.DoEvents()
                Loop

                'only reach this point if Running=False
                MapTx(0).Dispose()
                MapTx(1).Dispose()
                MapTx(2).Dispose()
                MapTx(3).Dispose()
                FontTx.Dispose()
                MapVxB.Dispose()
                SpriTx.Dispose()
                SpriVxB.Dispose()
                TextBfr.Dispose()
                TimerBfr.Dispose()
                D9.Dispose()
            Catch dX As DirectXException
                ' DirectX failures are reported in two message boxes: a short explanation, then
                ' the full exception text.
                MessageBox.Show("Error initializing DirectX 9.  Chances are that your graphics card does not support this version.")
                MessageBox.Show(dX.ToString)
            Catch ex As Exception
                ' Any other error puts its message in the title bar and the full text in debug
                ' output. DoEvents lets the new title paint, and the three-second sleep keeps it
                ' on screen before the form closes.
                Me.Text = ex.Message
                Debug.WriteLine(ex.ToString)
                Application.DoEvents()
                Threading.Thread.Sleep(3000)
            End Try
        Finally
            ' Cleared here too, after an error in the loop, so that Form1_Closing lets this close through.
            Running = False
            ' Close runs after both normal and error exits, ending the form once the loop or its
            ' error handling finishes.
            Me.Close()
        End Try
    End Sub

End Class
