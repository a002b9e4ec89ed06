' Runs the player's movement rules on a 20-pixel tile map each tick. Movement reads the tile codes
' under the four corners of the player's 16-pixel box and applies forced motion from arrow floors,
' winds and turn tiles through KeyPressHandling. When the player moved or was pushed, it then
' triggers whatever the tiles underneath call for. Teleport, WarpStone and TakeTheStairs move the
' player or change SGV, and they share TeleportCooldown so a pad does not fire again on the next
' tick. Crevices start a LandResolve sequence that later calls of Movement work through before any
' input is read again.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Inventory

    Private Sub Movement()
        ' Set when an arrow floor, wind or turn tile pushed the player this tick, so the tile
        ' triggers at the end still run without any key held.
        Dim ForcedMovement As Boolean
        Dim Occupant(3) As Char
        Dim Oldpos As Point
        ' Oldpos is compared with Self near the end to decide whether MvmtIdx becomes MM.
        MvmtIdx = 0
        Oldpos = Self
        ' A positive LandResolve means a crevice fall is still being resolved, and player input is
        ' not read at all on such ticks.
        If LandResolve > 0 Then
            Dim NoSolidCollide As String
            If HasRaft Then
                NoSolidCollide = GeneralWall  'Everything is solid
            Else
                NoSolidCollide = GeneralWall & "2vwxy"  'Same as above, but also excludes liquid floors
            End If
            ' On a hit the player steps 4 pixels against SDir, reading SDir 0 to 3 as left, up,
            ' right, down (the order of the KeyPressHandling calls below), so SDir 0 adds to X.
            ' Five steps cover one 20-pixel tile; if the fifth step still collides, the death
            ' display starts.
            If GenCollDet(NoSolidCollide) Then
                If SDir = 0 Then
                    Self.X += 4
                ElseIf SDir = 1 Then
                    Self.Y += 4
                ElseIf SDir = 2 Then
                    Self.X -= 4
                ElseIf SDir = 3 Then
                    Self.Y -= 4
                End If
                LandResolve -= 1
                If LandResolve = 0 Then
                    Dispmode = DispModes.Death : SecTick = 0
                End If
            Else
                ' A free landing spot ends the sequence at once, so input handling resumes on the
                ' next call.
                LandResolve = 0
            End If
        Else
            '# Takes care of former recursion, also covers 0123 and () manually
            If Tick Mod Resolute = 0 Then '# Excludes Crevices floor from speed mod
                KeyPressHandling(GoLeft, GoUp, GoRight, GoDown, True)
                If GoLeft OrElse GoUp OrElse GoRight OrElse GoDown Then
                    TurnCooldown = 0  'From No Input/Force to Lock
                End If
            End If
        End If
        ' Each corner is mapped to a tile by integer division. For Self = (38, 45), the left
        ' column is 38\20 = 1, the right one is 53\20 = 2, the top row is 2 and the bottom row is
        ' 60\20 = 3. Only the first character of a cell string is the tile code.
        Occupant(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)(0)
        Occupant(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0)
        Occupant(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)
        Occupant(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)
        '# 0123 and () Modifier Lock
        If Tick Mod 2 = 0 Then ' 0123; Force and Lock; Left Up Right Down
            '# Force takes into account the input of the hex itself as well
            If "vwxy".IndexOf(Occupant(0)) >= 0 OrElse "vwxy".IndexOf(Occupant(1)) >= 0 OrElse _
               "vwxy".IndexOf(Occupant(2)) >= 0 OrElse "vwxy".IndexOf(Occupant(3)) >= 0 Then
                ' Counts how many of the four corners sit on each arrow tile.
                Dim i As Integer, Lc As Integer = 0, Uc As Integer = 0, Rc As Integer = 0, Dc As Integer = 0
                For i = 0 To 3
                    If Occupant(i) = "v" Then
                        Lc += 1
                    ElseIf Occupant(i) = "w" Then
                        Uc += 1
                    ElseIf Occupant(i) = "x" Then
                        Rc += 1
                    ElseIf Occupant(i) = "y" Then
                        Dc += 1
                    End If
                Next i
                ' A direction is forced only when at least two corners share that arrow, so one
                ' stray corner pushes nothing. A box straddling two different arrows with two
                ' corners each gets both directions at once.
                KeyPressHandling(Lc > 1, Uc > 1, Rc > 1, Dc > 1, False)
                ForcedMovement = True
            End If
            If WindsEnabled Then
                Dim i As Integer = 0
                ' The first wind column (WindLeft, 20 wide) that overlaps the player's 16-pixel
                ' span pushes down and ends the scan. For WindLeft(i) = 100, any X from 85 to 119
                ' overlaps.
                Do While i <= WINDSMAX
                    If Self.X + 16 > WindLeft(i) AndAlso Self.X < WindLeft(i) + 20 Then
                        KeyPressHandling(False, False, False, True, False)
                        ForcedMovement = True : Exit Do  'WINDS: Force: Down
                    Else
                        i += 1
                    End If
                Loop
            End If
        End If
        ' These checks run every tick, unlike arrows and winds. Z, z and Y are tested in that
        ' order, so only the first one found under any corner applies.
        If Occupant(0) = "Z" OrElse Occupant(1) = "Z" OrElse Occupant(2) = "Z" OrElse Occupant(3) = "Z" Then 'Check greater priority modifiers first
            ' The current facing is passed straight back, so the player keeps going the same way.
            KeyPressHandling(SDir = 0, SDir = 1, SDir = 2, SDir = 3, False) : TurnCooldown = 0 : ForcedMovement = True  'TCW:  Lock: Look Ahead
        ElseIf Occupant(0) = "z" OrElse Occupant(1) = "z" OrElse Occupant(2) = "z" OrElse Occupant(3) = "z" Then
            ' A turn maps facing down to left, left to up, up to right and right to down. The
            ' player then goes straight ahead for TURNCOOLDOWNMAX ticks before the tile can turn
            ' them again.
            If TurnCooldown <= 0 Then
                KeyPressHandling(SDir = 3, SDir = 0, SDir = 1, SDir = 2, True) : TurnCooldown = TURNCOOLDOWNMAX  'TCCW: Force and Turn: Look Right
            Else
                KeyPressHandling(SDir = 0, SDir = 1, SDir = 2, SDir = 3, False) : TurnCooldown -= 1 ': TCCW: Lock: Look Ahead
            End If
            ForcedMovement = True
        ElseIf Occupant(0) = "Y" OrElse Occupant(1) = "Y" OrElse Occupant(2) = "Y" OrElse Occupant(3) = "Y" Then
            ' The facing is shifted by two, so a player facing left is pushed right, and one
            ' facing up is pushed down.
            KeyPressHandling(SDir = 2, SDir = 3, SDir = 0, SDir = 1, False) : TurnCooldown = 0 : ForcedMovement = True  'SCW:  Lock: Look Down
        Else
            ' Leaving all turn tiles clears the cooldown, so the next z tile turns at once.
            TurnCooldown = 0
        End If
        If Self.X = Oldpos.X AndAlso Self.Y = Oldpos.Y Then
            ' MvmtIdx becomes MM only when nothing so far in this call has changed Self.
            MvmtIdx = MM
        End If                       'Must apply liftweight so it can fall in a crevice
        '# The empty tile ("") cases also efficiently covers when a tile passed the other hex movement modifiers intact
        If GoUp OrElse GoLeft OrElse GoRight OrElse GoDown OrElse ForcedMovement Then
            ' Corners are read again because the position may have changed since the first read.
            Occupant(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)(0)
            Occupant(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0)
            Occupant(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)
            Occupant(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)
            ' SHigh takes the greatest MapHeight found under any of the four corners.
            SHigh = Math.Max(Math.Max(MapHeight(Self.X \ 20, Self.Y \ 20), _
                                      MapHeight((Self.X + 16 - 1) \ 20, Self.Y \ 20)), _
                             Math.Max(MapHeight(Self.X \ 20, (Self.Y + 16 - 1) \ 20), _
                                      MapHeight((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20)))
            ' A fall needs all four corners on crevice tiles. With a 16-pixel box in 20-pixel
            ' tiles, a single crevice tile only holds the whole box when X mod 20 and Y mod 20 are
            ' both between 0 and 4.
            If Crevices.IndexOf(Occupant(0)) >= 0 AndAlso _
               Crevices.IndexOf(Occupant(3)) >= 0 AndAlso _
               Crevices.IndexOf(Occupant(1)) >= 0 AndAlso _
               Crevices.IndexOf(Occupant(2)) >= 0 Then
                '# Sep: L 1 U 5 R 2 D 6. Tun: L 4 U 7 R 8 D 3. NN | W | O O O O | T T T T | Pit
                If SelfLift = MM Then
                    ' Five landing steps are allowed, matching the countdown at the top of
                    ' Movement.
                    LandResolve = 5
                    ' SDir is chosen by alignment, and the X test comes after the Y test, so X
                    ' wins when both match. For Self = (40, 64), Y mod 20 = 4 gives SDir 1, then X
                    ' mod 20 = 0 gives SDir 2, so landing steps subtract from X. Other offsets
                    ' keep the old SDir.
                    If Self.Y Mod 20 = 0 Then
                        SDir = 3
                    ElseIf Self.Y Mod 20 = 4 Then
                        SDir = 1
                    End If
                    If Self.X Mod 20 = 0 Then
                        SDir = 2
                    ElseIf Self.X Mod 20 = 4 Then
                        SDir = 0
                    End If
                    ' For several maps the offset equals the downstairs offset in TakeTheStairs;
                    ' map 118 uses (-5, 7) in both. A fall therefore reaches the same SGV as the
                    ' stairs down. Any map not listed ends in death and cancels the landing.
                    Select Case MapID
                        Case 19 : SGV.Offset(2, 0) : MapApplyProperties()
                        Case 25 : SGV.Offset(1, 0) : MapApplyProperties()
                        Case 50 : SGV.Offset(-7, 6) : MapApplyProperties()
                        Case 118 : SGV.Offset(-5, 7) : MapApplyProperties()
                        Case 119 : SGV.Offset(-1, 2) : MapApplyProperties()
                        Case 120 : SGV.Offset(0, 3) : MapApplyProperties()
                        Case 121 : SGV.Offset(6, -5) : MapApplyProperties()
                        Case 122 : SGV.Offset(1, 1) : MapApplyProperties()
                        Case 123 : SGV.Offset(1, 3) : MapApplyProperties()
                        Case 124 To 127 : SGV.Offset(-12, -3) : MapApplyProperties()
                        Case 148 : SGV.Offset(1, 1) : MapApplyProperties()
                        Case 149 : SGV.Offset(1, 1) : MapApplyProperties()
                        Case 174 : SGV.Offset(0, 1) : MapApplyProperties()
                        Case 175 : SGV.Offset(0, 1) : MapApplyProperties()
                        Case 177 : SGV.Offset(0, 1) : MapApplyProperties()
                        Case 178 : SGV.Offset(0, 1) : MapApplyProperties()
                        Case 185 : SGV.Offset(1, 0) : MapApplyProperties()
                        Case 219 To 226 : SGV.Offset(0, 2) : MapApplyProperties()
                        Case 236 : SGV.Offset(0, 3) : MapApplyProperties()
                        Case 237 : SGV.Offset(-1, 1) : MapApplyProperties()
                        Case 238 : SGV.Offset(-1, 1) : MapApplyProperties()
                        Case 239 : SGV.Offset(0, 3) : MapApplyProperties()
                        Case 240 : SGV.Offset(0, 3) : MapApplyProperties()
                        Case 241 : SGV.Offset(-3, -4) : MapApplyProperties()
                        Case 242 : SGV.Offset(1, 2) : MapApplyProperties()
                        Case 243 : SGV.Offset(-1, 0) : MapApplyProperties()
                        Case 244 : SGV.Offset(-5, -6) : MapApplyProperties()
                        Case 245 : SGV.Offset(0, -2) : MapApplyProperties()
                        Case 246 : SGV.Offset(-1, 2) : MapApplyProperties()
                        Case 247 : SGV.Offset(0, -2) : MapApplyProperties()
                        Case 248 : SGV.Offset(-2, 0) : MapApplyProperties()
                        Case 249 : SGV.Offset(0, -2) : MapApplyProperties()
                        Case 250 : SGV.Offset(-2, -3) : MapApplyProperties()
                        Case 251 : SGV.Offset(-3, 1) : MapApplyProperties()
                        Case 252 : SGV.Offset(-1, 3) : MapApplyProperties()
                        Case Else : Dispmode = DispModes.Death : SecTick = 0 : LandResolve = 0
                    End Select
                End If
            ElseIf Occupant(0) = "o" AndAlso Occupant(1) = "o" AndAlso Occupant(2) = "o" AndAlso Occupant(3) = "o" Then
                'Process o & Teleport
                If TeleportCooldown = 0 Then Teleport(Occupant(0), Self.X \ 20, Self.Y \ 20)
            ElseIf Occupant(0) = "p" AndAlso Occupant(1) = "p" AndAlso Occupant(2) = "p" AndAlso Occupant(3) = "p" Then
                'Process p & Teleport
                If TeleportCooldown = 0 Then Teleport(Occupant(0), Self.X \ 20, Self.Y \ 20)
            ElseIf Occupant(0) = "q" AndAlso Occupant(1) = "q" AndAlso Occupant(2) = "q" AndAlso Occupant(3) = "q" Then
                'Process q & Teleport
                If TeleportCooldown = 0 Then Teleport(Occupant(0), Self.X \ 20, Self.Y \ 20)
            ElseIf Occupant(0) = " " AndAlso Occupant(1) = " " AndAlso Occupant(2) = " " AndAlso Occupant(3) = " " Then
                ' As with the o, p and q pads above, stones and stairs need all four corners on
                ' the same tile and TeleportCooldown back at 0.
                If TeleportCooldown = 0 Then WarpStone()
            ElseIf Occupant(0) = "<" AndAlso Occupant(1) = "<" AndAlso Occupant(2) = "<" AndAlso Occupant(3) = "<" Then
                If TeleportCooldown = 0 Then TakeTheStairs(False)
            ElseIf Occupant(0) = ">" AndAlso Occupant(1) = ">" AndAlso Occupant(2) = ">" AndAlso Occupant(3) = ">" Then
                If TeleportCooldown = 0 Then TakeTheStairs(True)
            ElseIf Occupant(0) = ChrW(18) AndAlso Occupant(1) = ChrW(18) AndAlso Occupant(2) = ChrW(18) AndAlso Occupant(3) = ChrW(18) Then
                ' ProcessRestrict overwrites this tile, so it fires only once per restriction
                ' tile. The tile used is the one under the top-left corner.
                ProcessRestrict(Self.X \ 20, Self.Y \ 20, MapID)
            Else
                '# Ensure all four char are read and copies segmented from same item
                Dim S As String
                ' Only the first corner holding "!" is collected this tick; any others are picked
                ' up on later ticks. The text after "!" is the item name, so "!Red Key" gives "Red
                ' Key".
                If Occupant(0) = "!" Then
                    S = Map(Self.X \ 20, Self.Y \ 20, MapID).Substring(1)
                    Map(Self.X \ 20, Self.Y \ 20, MapID) = SuitableReplacement(Self.X \ 20, Self.Y \ 20)
                    ProcessDiscovery(S)
                ElseIf Occupant(1) = "!" Then
                    S = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID).Substring(1)
                    Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID) = SuitableReplacement((Self.X + 16 - 1) \ 20, Self.Y \ 20)
                    ProcessDiscovery(S)
                ElseIf Occupant(2) = "!" Then
                    S = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID).Substring(1)
                    Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID) = SuitableReplacement(Self.X \ 20, (Self.Y + 16 - 1) \ 20)
                    ProcessDiscovery(S)
                ElseIf Occupant(3) = "!" Then
                    S = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID).Substring(1)
                    Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = SuitableReplacement((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20)
                    ProcessDiscovery(S)
                End If
            End If
            ' The cooldown only counts down on ticks that reach this block, that is, when moving
            ' or forced, so standing still holds it. A pad that just set the maximum already loses
            ' one step here.
            If TeleportCooldown > 0 Then TeleportCooldown -= 1
        End If
    End Sub

    ''' <summary>
    ''' Applies a picked-up item to the inventory counters or save flags, then shows a "Found ...!"
    ''' message for 300 timer ticks.
    ''' </summary>
    Private Sub ProcessDiscovery(ByVal S As String)
        If S = "Red Key" Then
            RedKeys += 1
        ElseIf S = "Green Key" Then
            GreenKeys += 1
        ElseIf S = "Blue Key" Then
            BlueKeys += 1
        ElseIf S = "Raft" Then
            HasRaft = True
        ElseIf S = "Pass" Then
            Passes += 1
        ElseIf S = "Runio" Then
            RunioCount += 1
        ElseIf S = "CarModel" Then
            CarModels += 1
        ElseIf S = "SFlag 1" Then
            ' Each "SFlag n" sets bit n-1 (SFlag 5 sets 16), records the current Tick in
            ' TimeSplits(n-1) and saves at once.
            SFlagFlags = SFlagFlags Or 1
            TimeSplits(0) = Tick
            SaveGame(Filename)
        ElseIf S = "SFlag 2" Then
            SFlagFlags = SFlagFlags Or 2
            TimeSplits(1) = Tick
            SaveGame(Filename)
        ElseIf S = "SFlag 3" Then
            SFlagFlags = SFlagFlags Or 4
            TimeSplits(2) = Tick
            SaveGame(Filename)
        ElseIf S = "SFlag 4" Then
            SFlagFlags = SFlagFlags Or 8
            TimeSplits(3) = Tick
            SaveGame(Filename)
        ElseIf S = "SFlag 5" Then
            SFlagFlags = SFlagFlags Or 16
            TimeSplits(4) = Tick
            SaveGame(Filename)
        ElseIf S = "SFlag 6" Then
            SFlagFlags = SFlagFlags Or 32
            TimeSplits(5) = Tick
            SaveGame(Filename)
        ElseIf S = "SFlag 7" Then
            SFlagFlags = SFlagFlags Or 64
            TimeSplits(6) = Tick
            SaveGame(Filename)
        ElseIf S = "SFlag 8" Then
            SFlagFlags = SFlagFlags Or 128
            TimeSplits(7) = Tick
            SaveGame(Filename)
        ElseIf S = "SFlag 9" Then
            SFlagFlags = SFlagFlags Or 256
            TimeSplits(8) = Tick
            SaveGame(Filename)
        ElseIf S = "SFlag 10" Then
            SFlagFlags = SFlagFlags Or 512
            TimeSplits(9) = Tick
            SaveGame(Filename)
        ElseIf S = "SFlag 11" Then
            SFlagFlags = SFlagFlags Or 1024
            TimeSplits(10) = Tick
            SaveGame(Filename)
        ElseIf S = "SFlag 12" Then
            SFlagFlags = SFlagFlags Or 2048
            TimeSplits(11) = Tick
            SaveGame(Filename)
        ElseIf S.EndsWith("0") Then
            Score += Integer.Parse(S)
            S &= " points"
        End If
        CusText(0) = "Found " & S & "!"
        CusLines = 1 : TextTimer = 300
        SetupFonts(TextBfr, D9)
    End Sub

    ''' <summary>
    ''' Turns the restriction tile into "0", removes the raft, shows a notice, and makes the current
    ''' Self and SGV the save point.
    ''' </summary>
    Private Sub ProcessRestrict(ByVal X As Integer, ByVal Y As Integer, ByVal MI As Integer)
        Map(X, Y, MI) = "0"
        HasRaft = False
        CusText(0) = "Restriction has consumed the Raft.  Raft was lost."
        CusLines = 1 : TextTimer = 300
        SetupFonts(TextBfr, D9)
        SavePointSelf = Self
        SavePointSGV = SGV
    End Sub

    ''' <summary>
    ''' Scans rows top to bottom and columns left to right, and moves the player to the first cell
    ''' with the same tile code that is not the skipped cell. If no other cell matches, nothing
    ''' moves and the cooldown is not set, so the pad tries again on every tick the player stays on
    ''' it.
    ''' </summary>
    Private Sub Teleport(ByVal FindChar As Char, ByVal SkipX As Integer, ByVal SkipY As Integer)
        Dim x, y As Integer
        For y = 0 To MY
            For x = 0 To MX
                If Map(x, y, MapID)(0) = FindChar AndAlso (x <> SkipX OrElse y <> SkipY) Then
                    ' The player's top-left corner is placed on the target tile's corner, so all
                    ' four corners land on the pad.
                    Self.X = x * 20
                    Self.Y = y * 20
                    ' Setting both counters to their limits makes the Next statements leave both
                    ' loops after this cell.
                    x = MX : y = MY  'Loop exit
                    TeleportCooldown = TELEPORTCOOLDOWNMAX
                End If
            Next x
        Next y
    End Sub

    ''' <summary>
    ''' Toggles the gate pair LH/RH. O/P updates OnRed, Q/R updates OnGreen and S/T updates OnBlue;
    ''' the state of the toggled color decides whether the 101/102 values or the 1/2 values are
    ''' written.
    ''' </summary>
    Private Sub SwapGates(ByVal LH As Char, ByVal RH As Char)
        Dim x, y As Integer
        ' At most one other color is lowered from 102 to 101 (or from 2 to 1), and the checks run
        ' in a fixed order: green before blue here. A further match may call SwapGates again,
        ' which re-enters this logic for that pair.
        If LH = "O"c Then
            If OnRed(MapID) < 50 Then 'PULSE / OFF
                If OnGreen(MapID) = 102 Then  'Do not do anything for others if the color is already on
                    OnGreen(MapID) = 101
                    If OnBlue(MapID) = 101 Then SwapGates("S"c, "T"c) 'Get the toggle effect to other gates of the same color
                ElseIf OnBlue(MapID) = 102 Then
                    OnBlue(MapID) = 101
                    If OnGreen(MapID) = 101 Then SwapGates("Q"c, "R"c)
                End If
                OnRed(MapID) = 102
            Else 'ON / GO
                If OnGreen(MapID) = 2 Then
                    OnGreen(MapID) = 1
                    If OnBlue(MapID) = 1 Then SwapGates("S"c, "T"c) 'Get the toggle effect to other gates of the same color
                ElseIf OnBlue(MapID) = 2 Then
                    OnBlue(MapID) = 1
                    If OnGreen(MapID) = 1 Then SwapGates("Q"c, "R"c)
                End If
                OnRed(MapID) = 2
            End If
        ElseIf LH = "Q"c Then
            If OnGreen(MapID) < 50 Then 'PULSE / OFF
                If OnBlue(MapID) = 102 Then
                    OnBlue(MapID) = 101
                    If OnRed(MapID) = 101 Then SwapGates("O"c, "P"c)
                ElseIf OnRed(MapID) = 102 Then
                    OnRed(MapID) = 101
                    If OnBlue(MapID) = 101 Then SwapGates("S"c, "T"c)
                End If
                OnGreen(MapID) = 102
            Else 'ON / GO
                If OnBlue(MapID) = 2 Then
                    OnBlue(MapID) = 1
                    If OnRed(MapID) = 1 Then SwapGates("O"c, "P"c)
                ElseIf OnRed(MapID) = 2 Then
                    OnRed(MapID) = 1
                    If OnBlue(MapID) = 1 Then SwapGates("S"c, "T"c)
                End If
                OnGreen(MapID) = 2
            End If
        ElseIf LH = "S"c Then
            If OnBlue(MapID) < 50 Then 'PULSE / OFF
                If OnRed(MapID) = 102 Then
                    OnRed(MapID) = 101
                    If OnGreen(MapID) = 101 Then SwapGates("Q"c, "R"c)
                ElseIf OnGreen(MapID) = 102 Then
                    OnGreen(MapID) = 101
                    If OnRed(MapID) = 101 Then SwapGates("O"c, "P"c)
                End If
                OnBlue(MapID) = 102
            Else 'ON / GO
                If OnRed(MapID) = 2 Then
                    OnRed(MapID) = 1
                    If OnGreen(MapID) = 1 Then SwapGates("Q"c, "R"c)
                ElseIf OnGreen(MapID) = 2 Then
                    OnGreen(MapID) = 1
                    If OnRed(MapID) = 1 Then SwapGates("O"c, "P"c)
                End If
                OnBlue(MapID) = 2
            End If
        End If
        ' Every cell of the current map whose code is LH becomes RH and vice versa. The whole cell
        ' string is replaced by the single character.
        For y = 0 To MY
            For x = 0 To MX
                If Map(x, y, MapID)(0) = LH Then
                    Map(x, y, MapID) = RH
                ElseIf Map(x, y, MapID)(0) = RH Then
                    Map(x, y, MapID) = LH
                End If
            Next x
        Next y
    End Sub

    ''' <summary>
    ''' Every consumed cell becomes "0", whatever its coordinates.
    ''' </summary>
    Private Function SuitableReplacement(ByVal X As Integer, ByVal Y As Integer) As String
        Return "0" 'Decide what to replace disappearing objects with.  Do not check for multipart swap
    End Function


    ''' <summary>
    ''' Applies a warp stone for the current map, usually by shifting SGV, after making the current
    ''' position the save point.
    ''' </summary>
    Private Sub WarpStone()
        ' The save point is taken before SGV changes, so it records where the stone was used.
        SavePointSelf = Self
        SavePointSGV = SGV
        Select Case MapID
            Case 8 : SGV.Offset(2, 1)
            Case 21 : SGV.Offset(-1, 5)
            Case 27 : SGV.Offset(-6, 5)
            Case 31 : SGV.Offset(-1, 2)
            Case 37 : SGV.Offset(7, -3)
            Case 39 : SGV.Offset(-2, 5)
            Case 43 : SGV.Offset(3, 3)
            ' This stone only works once RunioCount is at least 5; otherwise SGV stays as it is.
            Case 62 : If RunioCount >= 5 Then SGV.Offset(0, -1)
            Case 66 : SGV.Offset(-9, 3)
            Case 72
                ' Each use spends one car model. Only a stone in the left part of the map (Self.X
                ' below 300) grants a Pass through ProcessDiscovery; the other one just shows a
                ' hint.
                If CarModels > 0 Then
                    CarModels -= 1
                    If Self.X < 300 Then
                        ProcessDiscovery("Pass")
                    Else
                        CusText(0) = "Find the other car model and use the other warpstone."
                        CusLines = 1 : TextTimer = 300
                        SetupFonts(TextBfr, D9)
                    End If
                End If
            Case 79 : SGV.Offset(2, 15)
            Case 95 : SGV.Offset(-4, 1)
            Case 101 : SGV.Offset(-13, 4)
            Case 117 : SGV.Offset(3, -7)
            Case 131 : SGV.Offset(-5, 9)
            Case 143 : SGV.Offset(-2, -7)
            Case 150 : SGV.Offset(9, 5)
            ' These maps set SGV to a fixed point instead of shifting it.
            Case 164 To 169 : SGV = New Point(2, 8)
            Case 183 : SGV.Offset(-8, -1)
            Case 190 : SGV.Offset(1, 1)
            Case 197 : SGV.Offset(7, -5)
            Case 210 : SGV.Offset(-8, 16)
            Case 226 : SGV.Offset(3, -5)
            Case 250 : SGV.Offset(-12, 6)
            ' On map MM the stone starts the FlagRoll display instead of moving the player.
            Case MM : Dispmode = DispModes.FlagRoll : SecTick = 0
        End Select
        ' Runs even when no case matched, so an unlisted map is applied again at the same SGV.
        MapApplyProperties()
        ' As on stairs, the cooldown keeps a stone that leaves the player on it from firing on
        ' every tick of one crossing.
        TeleportCooldown = TELEPORTCOOLDOWNMAX
    End Sub

    ''' <summary>
    ''' Shifts SGV by a per-map offset for stairs. On maps where the two directions differ, Upstairs
    ''' chooses the offset.
    ''' </summary>
    Private Sub TakeTheStairs(ByVal Upstairs As Boolean)
        Select Case MapID
            ' Map 24 also records DepthMark and builds a new managed, write-only vertex buffer for
            ' that map, filled by SetMapVertexBufferData.
            Case 24 : SGV.Offset(-1, 0) : DepthMark = 24 : DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, _
                                                                                     Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed) : SetMapVertexBufferData(DownVxB, D9, DepthMark)
            Case 25 : SGV.Offset(1, 0)
            Case 43 : SGV.Offset(-7, 5)
            Case 54 : SGV.Offset(7, -5)
            Case 72 : SGV.Offset(7, 0)
            Case 75 : SGV.Offset(-7, 0)
            Case 109 : SGV.Offset(5, -7)
            Case 114 : SGV.Offset(12, 3)
            ' On map 118, going up shifts by (1, -2) and going down by (-5, 7), which matches the
            ' crevice offset for 118 in Movement.
            Case 118 : If Upstairs Then SGV.Offset(1, -2) Else SGV.Offset(-5, 7)
            Case 119 : If Upstairs Then SGV.Offset(0, -3) Else SGV.Offset(-1, 2)
            Case 120 : If Upstairs Then SGV.Offset(-6, 5) Else SGV.Offset(0, 3)
            Case 121 : If Upstairs Then SGV.Offset(-1, -1) Else SGV.Offset(6, -5)
            Case 122 : If Upstairs Then SGV.Offset(-1, -3) Else SGV.Offset(1, 1)
            Case 123 : SGV.Offset(1, 3)
            Case 124 : SGV.Offset(-12, -3)
            Case 146 : SGV.Offset(-1, -1)
            Case 148 : SGV.Offset(1, 1)
            Case 162 : SGV.Offset(-4, -2)
            Case 163 : SGV.Offset(4, 2)
            Case 172 : SGV.Offset(0, -1)
            Case 174 : SGV.Offset(0, 1)
            Case 185 : SGV.Offset(1, 0)
            Case 211 To 218 : SGV.Offset(0, -2)
            Case 219 To 226 : SGV.Offset(0, 2)
            Case 227, 230, 231 : SGV.Offset(0, -3)
            Case 228 To 229 : SGV.Offset(1, -1)
            Case 232 : SGV.Offset(3, 4)
            Case 233 : SGV.Offset(-1, -2)
            Case 234 : SGV.Offset(1, 0)
            Case 235 : SGV.Offset(5, 6)
            Case 236, 240 : If Upstairs Then SGV.Offset(0, 2) Else SGV.Offset(0, 3)
            Case 237 : If Upstairs Then SGV.Offset(1, -2) Else SGV.Offset(-1, 1)
            Case 238 : If Upstairs Then SGV.Offset(0, 2) Else SGV.Offset(-1, 1)
            Case 239 : If Upstairs Then SGV.Offset(2, 0) Else SGV.Offset(0, 3)
            Case 241 : If Upstairs Then SGV.Offset(2, 3) Else SGV.Offset(-3, -4)
            Case 242 : If Upstairs Then SGV.Offset(3, -1) Else SGV.Offset(1, 2)
            Case 243 : If Upstairs Then SGV.Offset(1, -3) Else SGV.Offset(-1, 0)
            Case 244 : SGV.Offset(-5, -6)
            Case 245, 249 : SGV.Offset(0, -2)
            Case 246 : SGV.Offset(-1, 2)
            Case 247 : SGV.Offset(0, -2)
            Case 248 : SGV.Offset(-2, 0)
            Case 250 : SGV.Offset(-2, -3)
            Case 251 : SGV.Offset(-3, 1)
            Case 252 : SGV.Offset(-1, 3)
        End Select
        ' As in WarpStone, the map is applied even when no case matched. The cooldown stops the
        ' arrival tile from firing again at once.
        MapApplyProperties()
        TeleportCooldown = TELEPORTCOOLDOWNMAX
    End Sub

End Class
