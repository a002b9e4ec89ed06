' Positions each map's moving lifts and hazards from the shared Tick counter, and loads and saves
' ten key bindings in a text file. SkiPsn first asks SelfColWithLift which lift Self overlaps,
' using the previous positions, and saves that lift's spot. It then parks every lift, places the
' ones MapID uses and moves Self by the lift's change so Self rides along. BeastPsn parks and
' places hazards the same way, then switches Dispmode to Death when one overlaps Self. The wave
' helpers turn Tick into repeating shapes, and the resize handler reapplies alpha blending on D9.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form





    ''' <summary>
    ''' Reads ctrls.txt from the startup folder as ten lines, one Keys name per line, in the fixed
    ''' order that SaveControls writes. Enum.Parse throws on a name that is not a Keys member. It
    ''' also throws on Nothing, which ReadLine returns when the file has fewer lines than expected,
    ''' so bindings assigned before the failing line keep their new values.
    ''' </summary>
    Private Sub LoadControls()
        Dim Reader As IO.StringReader
        Dim KeyName As String

        ' The file is read whole and closed at once, so a failed parse below leaves it free.
        Reader = New System.IO.StringReader(System.IO.File.ReadAllText(Application.StartupPath & "\ctrls.txt"))
        KeyName = Reader.ReadLine

        ' Enum.Parse is case-sensitive here and also accepts a comma-separated list of flags,
        ' which is how Keys.ToString writes a key combined with modifiers.
        UpKey = System.Enum.Parse(GetType(Keys), KeyName)

        KeyName = Reader.ReadLine
        DownKey = System.Enum.Parse(GetType(Keys), KeyName)

        KeyName = Reader.ReadLine
        LeftKey = System.Enum.Parse(GetType(Keys), KeyName)

        KeyName = Reader.ReadLine
        RightKey = System.Enum.Parse(GetType(Keys), KeyName)

        KeyName = Reader.ReadLine
        InteractKey = System.Enum.Parse(GetType(Keys), KeyName)

        KeyName = Reader.ReadLine
        ClearKey = System.Enum.Parse(GetType(Keys), KeyName)

        KeyName = Reader.ReadLine
        WalkKey = System.Enum.Parse(GetType(Keys), KeyName)

        KeyName = Reader.ReadLine
        RetryKey = System.Enum.Parse(GetType(Keys), KeyName)

        KeyName = Reader.ReadLine
        DisplayKey = System.Enum.Parse(GetType(Keys), KeyName)

        KeyName = Reader.ReadLine
        CameraKey = System.Enum.Parse(GetType(Keys), KeyName)


        Reader.Close()

    End Sub

    ''' <summary>
    ''' Overwrites ctrls.txt with the current bindings, one Keys name per line. The line order must
    ''' match the reads in LoadControls, or the bindings come back swapped.
    ''' </summary>
    Private Sub SaveControls()
        Dim Writer As IO.StreamWriter

        Writer = New System.IO.StreamWriter(Application.StartupPath & "\ctrls.txt")
        Writer.WriteLine(UpKey.ToString)
        Writer.WriteLine(DownKey.ToString)
        Writer.WriteLine(LeftKey.ToString)
        Writer.WriteLine(RightKey.ToString)
        Writer.WriteLine(InteractKey.ToString)
        Writer.WriteLine(ClearKey.ToString)
        Writer.WriteLine(WalkKey.ToString)
        Writer.WriteLine(RetryKey.ToString)
        Writer.WriteLine(DisplayKey.ToString)
        Writer.WriteLine(CameraKey.ToString)

        Writer.Close()

    End Sub


    ''' <summary>
    ''' Repeats every 4 units. It rises from 0 to 2 on [0,1), holds 2 on [1,2), falls back to 0 on
    ''' [2,3) and holds 0 on [3,4). IEEERemainder can return a value down to -2, so a negative
    ''' result is moved up by 4. Example: R=2.5 gives IEEERemainder=-1.5, so Q=2.5 and the result is
    ''' 6-5=1.
    ''' </summary>
    Private Function HexagonWave(ByVal R As Single) As Single
        Dim Q As Double

        Q = System.Math.IEEERemainder(R, 4)

        If Q < 0 Then Q = Q + 4

        If Q < 1 Then Return 2 * Q
        If Q < 2 Then Return 2
        If Q < 3 Then Return 6 - 2 * Q

        Return 0
    End Function

    ''' <summary>
    ''' Repeats every 2 units and ranges from -1 to 1. It falls from 1 to -1 on [0,1), then climbs
    ''' back to 1 on [1,2). Example: R=0.25 gives 0.5, and R=1.5 gives 0.
    ''' </summary>
    Private Function TriangleWave(ByVal R As Single) As Single
        Dim Q As Double

        Q = System.Math.IEEERemainder(R, 2)

        If Q < 0 Then Q = Q + 2
        If Q < 1 Then Return -2 * Q + 1
        Return 2 * Q - 3

    End Function


    ''' <summary>
    ''' Repeats every 3 units and ranges from 0 to 1. It rises at slope 1 on [0,1), then falls back
    ''' to 0 over [1,3) at half that slope. Example: Q=2 gives 1.5-1=0.5.
    ''' </summary>
    Private Function ScaleneWave(ByVal R As Single) As Single
        Dim Q As Double

        Q = System.Math.IEEERemainder(R, 3)
        If Q < 0 Then Q = Q + 3
        If Q < 1 Then Return Q
        Return 1.5 - 0.5 * Q
    End Function

    ''' <summary>
    ''' Repeats every 3 units. It rises 0 to 1 on [0,1), falls back to 0 on [1,2) and then rests at
    ''' 0 for the last third of the cycle.
    ''' </summary>
    Private Function TripointWave(ByVal R As Single) As Single
        Dim Q As Double

        Q = System.Math.IEEERemainder(R, 3)
        If Q < 0 Then Q = Q + 3
        If Q < 1 Then Return Q
        If Q < 2 Then Return 2 - Q
        Return 0
    End Function

    ''' <summary>
    ''' The order of steps matters. The overlap test and SLOld must use the lift positions from
    ''' before this tick's reset, so the difference applied to Self at the end is exactly this
    ''' tick's movement of that lift.
    ''' </summary>
    Private Sub SkiPsn()
        Dim Cx As Byte
        Dim SLOld As Point

        ' SelfColWithLift returns a lift index from 0 to 4 or MM, so the checks below act only
        ' when the result is below 5.
        SelfLift = SelfColWithLift()


        If SelfLift < 5 Then
            SLOld.X = Skilift(SelfLift).X
            SLOld.Y = Skilift(SelfLift).Y

        End If

        ' Moves every lift to -3200,-3200 and sets its height to 0. Any lift that the current
        ' MapID does not place stays far away, and on a map with no case below every lift stays
        ' parked. None of the cases below places Skilift(0).
        For Cx = 0 To LIFTSMAX
            Skilift(Cx).X = -3200
            Skilift(Cx).Y = -3200
            SkiHigh(Cx) = 0
        Next

        Select Case MapID
            Case 6
                ' Offsetting one axis's phase by 1 makes HexagonWave trace a rectangle loop. Here
                ' X runs from 500 to 600 and Y from 100 to 160, with one lap every 4*48=192 ticks.
                Skilift(1).X = 500 + 50 * HexagonWave(Tick / 48)
                Skilift(1).Y = 100 + 30 * HexagonWave((Tick / 48) + 1)

                Skilift(2).Y = 1740
                Skilift(2).X = 980 - 80 * HexagonWave(Tick / 96)

            Case 7
                Skilift(1).X = 500 + 40 * HexagonWave((Tick / 96))
                Skilift(1).Y = 440 + 30 * HexagonWave((Tick / 96) + 1)

            Case 23
                Skilift(1).X = 380 + 40 * HexagonWave((Tick / 72))
                Skilift(1).Y = 80

            Case 25
                Skilift(1).X = 380 + 20 * HexagonWave((Tick / 48))
                Skilift(1).Y = 40 + 70 * HexagonWave((Tick / 48))

            Case 52
                Skilift(1).X = 540 + 10 * HexagonWave(Tick / 60)
                Skilift(1).Y = 60 + 40 * HexagonWave((Tick / 60) + 1)

                Skilift(2).X = 560 + 40 * HexagonWave((Tick / 60) + 1)
                Skilift(2).Y = 420 + 40 * HexagonWave(Tick / 60)


            Case 83
                Skilift(1).X = 560
                Skilift(1).Y = 60 + 20 * HexagonWave(Tick / 50)

            Case 92

                Skilift(1).X = 180 + 50 * HexagonWave((Tick / 72) + 1)
                Skilift(1).Y = 80 + 30 * HexagonWave((Tick / 72))

            Case 93
                Skilift(1).X = 200 + 120 * HexagonWave((Tick / 64) + 1)
                Skilift(1).Y = 380 + 60 * HexagonWave(Tick / 64)

                Skilift(2).X = 240 + 100 * HexagonWave((Tick / 48) + 1)
                Skilift(2).Y = 100 + 120 * HexagonWave(Tick / 64)

            Case 94
                ' These two lifts swing on sine and cosine with a period of about 2π*54, roughly
                ' 339 ticks. Lift 1 spans X from 240 to 600.
                Skilift(1).X = 420 + 180 * System.Math.Sin(Tick / 54)
                Skilift(1).Y = 460

                Skilift(2).X = 360 + 120 * System.Math.Cos(Tick / 54)
                Skilift(2).Y = 280

            Case 119
                Skilift(1).X = 360 + 30 * HexagonWave((Tick / 48) + 1)
                Skilift(1).Y = 320 + 40 * HexagonWave(Tick / 48)

            Case 161
                Skilift(1).X = 660 + 80 * System.Math.Cos(Tick / 40)
                ' Squaring the sine keeps Y between 320 and 340 and gives two bumps for each
                ' horizontal swing.
                Skilift(1).Y = 320 + 20 * System.Math.Sin(Tick / 40) * System.Math.Sin(Tick / 40)

            Case 172
                Skilift(1).X = 180 + 30 * HexagonWave(Tick / 80)
                Skilift(1).Y = 340
                ' SkiHigh feeds SHigh while Self rides this lift.
                SkiHigh(1) = 16

                Skilift(2).X = 600 - 30 * HexagonWave(Tick / 80)
                Skilift(2).Y = 380
                SkiHigh(2) = 16

            Case 174
                Skilift(1).X = 260 + 160 * System.Math.Cos(Tick / 24)
                Skilift(1).Y = 300 + 20 * System.Math.Sin(Tick / 24) * System.Math.Sin(Tick / 24)

            Case 175
                ' Lifts 1 and 2 share X and sit 20 apart vertically, so they move as a pair.
                Skilift(1).X = 330 + 270 * System.Math.Sin(Tick / 20)
                Skilift(1).Y = 300 + 80 * System.Math.Cos(Tick / 20) * System.Math.Cos(Tick / 20)

                Skilift(2).X = 330 + 270 * System.Math.Sin(Tick / 20)
                Skilift(2).Y = 280 + 80 * System.Math.Cos(Tick / 20) * System.Math.Cos(Tick / 20)

            Case 176
                Skilift(1).X = 390 + 290 * System.Math.Sin(Tick / 16)
                Skilift(1).Y = 300 + 180 * System.Math.Cos(Tick / 16) * System.Math.Cos(Tick / 16)

                Skilift(2).X = 390 + 290 * System.Math.Sin(Tick / 16)
                Skilift(2).Y = 280 + 180 * System.Math.Cos(Tick / 16) * System.Math.Cos(Tick / 16)

            Case 183
                Skilift(1).X = 160
                Skilift(1).Y = 110 + 30 * HexagonWave(Tick / 60)

            Case 188
                Skilift(1).X = 80 + 70 * HexagonWave(Tick / 60)
                Skilift(1).Y = 100
                SkiHigh(1) = 24

                Skilift(2).X = 560 + 80 * HexagonWave(Tick / 60)
                Skilift(2).Y = 220

            Case 189
                Skilift(1).X = 560 + 50 * HexagonWave(Tick / 60)
                Skilift(1).Y = 260

            Case 209

                Skilift(1).X = 120 + 90 * HexagonWave(Tick / 60 + 1)
                Skilift(1).Y = 200 + 40 * HexagonWave(Tick / 60)

                Skilift(2).X = 500 + 90 * HexagonWave(Tick / 60 + 1)
                Skilift(2).Y = 300

            Case 220
                Skilift(1).X = 500 + 80 * HexagonWave(Tick / 60 + 1)
                Skilift(1).Y = 180 + 50 * HexagonWave(Tick / 60)

            Case 227
                Skilift(1).X = 300
                Skilift(1).Y = 440 + 60 * System.Math.Cos(Tick / 40)

            Case 235
                Skilift(1).X = 320 + 60 * System.Math.Cos(Tick / 36)
                Skilift(1).Y = 420

            Case 247
                Skilift(1).X = 500 + 40 * HexagonWave(Tick / 60 + 1)
                Skilift(1).Y = 400 - 40 * HexagonWave(Tick / 60)

                Skilift(2).X = 100 + 120 * HexagonWave(Tick / 40 + 1)
                Skilift(2).Y = 160 + 40 * HexagonWave(Tick / 40)


            Case 248
                Skilift(1).X = 680
                ' The cube of the cosine stays within -1 to 1, so Y ranges from 300 to 380 and the
                ' motion slows near the ends.
                Skilift(1).Y = 340 + 40 * System.Math.Cos(Tick / 40) * System.Math.Cos(Tick / 40) * System.Math.Cos(Tick / 40)

            Case 254
                Skilift(1).X = 400 + 10 * System.Math.Sin(Tick / 100)
                Skilift(1).Y = 100 + 180 * HexagonWave(Tick / 50)

        End Select

        If SelfLift < 5 Then

            ' Adds the lift's movement to Self. Example: the lift moves from X=520 to X=522, so
            ' Self.X grows by 2. SHigh is then set 4 above that lift's SkiHigh.
            Self.X += Skilift(SelfLift).X - SLOld.X
            Self.Y += Skilift(SelfLift).Y - SLOld.Y
            SHigh = SkiHigh(SelfLift) + 4
        End If


    End Sub
    ''' <summary>
    ''' Parks every hazard, places the ones the current MapID uses, then checks each one for overlap
    ''' with Self.
    ''' </summary>
    Private Sub BeastPsn()

        Dim Cx As Byte
        For Cx = 0 To BEASTSMAX
            Beasts(Cx).X = -3200
            Beasts(Cx).Y = -3200
        Next


        Select Case MapID
            Case 53
                Beasts(0).X = 240
                ' Y spans 40 to 400. Beast 1 moves opposite to beast 0 with a shorter period, so
                ' the two do not stay in step.
                Beasts(0).Y = 220 + 180 * TriangleWave(Tick / 64)

                Beasts(1).X = 420
                Beasts(1).Y = 400 - 180 * TriangleWave(Tick / 54)

            Case 54
                Beasts(0).X = 360
                Beasts(0).Y = 60 + 20 * System.Math.Sin(Tick / 25)


                Beasts(1).X = 380 - 20 * System.Math.Cos(Tick / 25)
                ' Beast 1 circles (380,220) with radius 20. The others swing along a single axis
                ' with the same period.
                Beasts(1).Y = 220 - 20 * System.Math.Sin(Tick / 25)


                Beasts(2).X = 100
                Beasts(2).Y = 300 + 20 * System.Math.Cos(Tick / 25)


                Beasts(3).X = 480 - 20 * System.Math.Sin(Tick / 25)
                Beasts(3).Y = 440


            Case 78
                Beasts(0).X = 600
                ' The four beasts are a quarter cycle apart, so they pass 340 one after another.
                Beasts(0).Y = 340 + 60 * System.Math.Sin(Tick / 32)
                Beasts(1).X = 640
                Beasts(1).Y = 340 + 60 * System.Math.Cos(Tick / 32)
                Beasts(2).X = 680
                Beasts(2).Y = 340 - 60 * System.Math.Sin(Tick / 32)
                Beasts(3).X = 740
                Beasts(3).Y = 340 - 60 * System.Math.Cos(Tick / 32)

            Case 84
                Beasts(0).X = 100
                ' All four beasts share one TripointWave phase. Two sweep Y from 0 to 600 and two
                ' sweep X from 0 to 800, then all rest at 0 for 60 ticks. Cases 85 to 91 change
                ' only the fixed coordinates.
                Beasts(0).Y = 600 * TripointWave(Tick / 60)

                Beasts(1).X = 460
                Beasts(1).Y = 600 * TripointWave(Tick / 60)

                Beasts(2).X = 800 * TripointWave(Tick / 60)
                Beasts(2).Y = 160


                Beasts(3).X = 800 * TripointWave(Tick / 60)
                Beasts(3).Y = 520


            Case 85
                Beasts(0).X = 100
                Beasts(0).Y = 600 * TripointWave(Tick / 60)

                Beasts(1).X = 520
                Beasts(1).Y = 600 * TripointWave(Tick / 60)

                Beasts(2).X = 800 * TripointWave(Tick / 60)
                Beasts(2).Y = 160

                Beasts(3).X = 800 * TripointWave(Tick / 60)
                Beasts(3).Y = 520

            Case 86
                Beasts(0).X = 100
                Beasts(0).Y = 600 * TripointWave(Tick / 60)

                Beasts(1).X = 580
                Beasts(1).Y = 600 * TripointWave(Tick / 60)

                Beasts(2).X = 800 * TripointWave(Tick / 60)
                Beasts(2).Y = 160

                Beasts(3).X = 800 * TripointWave(Tick / 60)
                Beasts(3).Y = 520

            Case 87
                Beasts(0).X = 180
                Beasts(0).Y = 600 * TripointWave(Tick / 60)

                Beasts(1).X = 620
                Beasts(1).Y = 600 * TripointWave(Tick / 60)

                Beasts(2).X = 800 * TripointWave(Tick / 60)
                Beasts(2).Y = 160

                Beasts(3).X = 800 * TripointWave(Tick / 60)
                Beasts(3).Y = 520

            Case 88
                Beasts(0).X = 100
                Beasts(0).Y = 600 * TripointWave(Tick / 60)

                Beasts(1).X = 460
                Beasts(1).Y = 600 * TripointWave(Tick / 60)

                Beasts(2).X = 800 * TripointWave(Tick / 60)
                Beasts(2).Y = 80

                Beasts(3).X = 800 * TripointWave(Tick / 60)
                Beasts(3).Y = 420


            Case 89
                Beasts(0).X = 100
                Beasts(0).Y = 600 * TripointWave(Tick / 60)

                Beasts(1).X = 540
                Beasts(1).Y = 600 * TripointWave(Tick / 60)

                Beasts(2).X = 800 * TripointWave(Tick / 60)
                Beasts(2).Y = 80

                Beasts(3).X = 800 * TripointWave(Tick / 60)
                Beasts(3).Y = 420


            Case 90
                Beasts(0).X = 100
                Beasts(0).Y = 600 * TripointWave(Tick / 60)

                Beasts(1).X = 580
                Beasts(1).Y = 600 * TripointWave(Tick / 60)

                Beasts(2).X = 800 * TripointWave(Tick / 60)
                Beasts(2).Y = 80

                Beasts(3).X = 800 * TripointWave(Tick / 60)
                Beasts(3).Y = 420

            Case 91
                Beasts(0).X = 180
                Beasts(0).Y = 600 * TripointWave(Tick / 60)

                Beasts(1).X = 620
                Beasts(1).Y = 600 * TripointWave(Tick / 60)

                Beasts(2).X = 800 * TripointWave(Tick / 60)
                Beasts(2).Y = 80

                Beasts(3).X = 800 * TripointWave(Tick / 60)
                Beasts(3).Y = 420


            Case 120
                Beasts(0).X = 300
                ' Five beasts in one row rise together over 80 ticks from Y=180 to 400, then sink
                ' back over 160 ticks.
                Beasts(0).Y = 180 + 220 * ScaleneWave(Tick / 80)

                Beasts(1).X = 340
                Beasts(1).Y = 180 + 220 * ScaleneWave(Tick / 80)

                Beasts(2).X = 380
                Beasts(2).Y = 180 + 220 * ScaleneWave(Tick / 80)

                Beasts(3).X = 420
                Beasts(3).Y = 180 + 220 * ScaleneWave(Tick / 80)

                Beasts(4).X = 460
                Beasts(4).Y = 180 + 220 * ScaleneWave(Tick / 80)


            Case 131
                ' Traces a rectangle loop with X from 260 to 720 and Y from 60 to 440, one lap
                ' every 288 ticks.
                Beasts(0).X = 260 + 230 * HexagonWave(Tick / 72 + 1)
                Beasts(0).Y = 60 + 190 * HexagonWave(Tick / 72)

            Case 183

                Beasts(0).X = 80
                Beasts(0).Y = 110 + 30 * System.Math.Cos(Tick / 32)

            Case 194

                Beasts(0).X = 640
                Beasts(0).Y = 280 + 260 * System.Math.Sin(Tick / 40)

            Case 196

                Beasts(0).Y = 240
                ' Five beasts stacked 20 apart, from Y=240 to Y=320, sweep together in X from 40
                ' to 720.
                Beasts(0).X = 380 + 340 * System.Math.Cos(Tick / 64)

                Beasts(1).Y = 260
                Beasts(1).X = 380 + 340 * System.Math.Cos(Tick / 64)


                Beasts(2).Y = 280
                Beasts(2).X = 380 + 340 * System.Math.Cos(Tick / 64)


                Beasts(3).Y = 300
                Beasts(3).X = 380 + 340 * System.Math.Cos(Tick / 64)

                Beasts(4).Y = 320
                Beasts(4).X = 380 + 340 * System.Math.Cos(Tick / 64)

            Case 230
                Beasts(0).X = 380
                Beasts(0).Y = 320 + 180 * System.Math.Sin(Tick / 20)

            Case 235

                Beasts(0).X = 140 + 460 * TripointWave(Tick / 60)
                Beasts(0).Y = 80

        End Select

        ' Box overlap between each hazard, with side BEASTSIZE, and Self, with side SELFSIZE. The
        ' strict comparisons mean boxes that only touch at an edge do not count.
        For Cx = 0 To BEASTSMAX
            If Beasts(Cx).X + BEASTSIZE > Self.X Then
                If Self.X + SELFSIZE > Beasts(Cx).X Then
                    If Beasts(Cx).Y + BEASTSIZE > Self.Y Then
                        If Self.Y + SELFSIZE > Beasts(Cx).Y Then
                            ' The loop does not stop at a hit, so further overlaps only set the
                            ' same values again.
                            Dispmode = DispModes.Death
                            SecTick = 0
                        End If
                    End If
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Returns the first index from 0 to 4 whose lift overlaps Self, or MM if none does. The loop
    ''' stops as soon as Colval changes. The comparisons are inclusive, with fixed offsets of 16 and
    ''' 20. Example: a lift at (500,100) and Self at (490,115) give 500≤506, 490≤520, 100≤131 and
    ''' 115≤120, so this is a hit.
    ''' </summary>
    Private Function SelfColWithLift() As Integer
        Dim X As Integer
        Dim Colval As Integer

        Colval = MM
        X = 0
        While X < 5 AndAlso Colval = MM


            If Skilift(X).X <= Self.X + 16 Then
                If Self.X <= Skilift(X).X + 20 Then
                    If Skilift(X).Y <= Self.Y + 16 Then
                        If Self.Y <= Skilift(X).Y + 20 Then
                            Colval = X
                        End If
                    End If
                End If
            End If
            X = X + 1
        End While

        Return Colval

    End Function


    ''' <summary>
    ''' Turns alpha blending back on each time the form resizes, and does nothing while D9 is
    ''' Nothing. With these factors the output is source*alpha + destination*(1-alpha). Example:
    ''' alpha 0.25 keeps a quarter of the new pixel and three quarters of what was already there.
    ''' </summary>
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Not D9 Is Nothing Then
            D9.RenderState.AlphaBlendEnable = True

            D9.RenderState.SourceBlend = Microsoft.DirectX.Direct3D.Blend.SourceAlpha
            D9.RenderState.DestinationBlend = Microsoft.DirectX.Direct3D.Blend.InvSourceAlpha


        End If

    End Sub


    ''' <summary>
    ''' Holds seven display states, numbered 0 to 6 in the order listed. BeastPsn sets Death when
    ''' Self overlaps a hazard.
    ''' </summary>
    Public Enum DispModes
        Regular
        Scroll
        Death
        FlagRoll
        MainMenu
        ControlSetup
        ContinueScreen

    End Enum

End Class
