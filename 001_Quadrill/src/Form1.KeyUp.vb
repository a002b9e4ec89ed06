' Turns key releases into menu navigation, save-slot handling, key rebinding and in-game actions,
' choosing one block by Dispmode; the last block serves every other Dispmode value, play included.
' Each menu screen moves a cursor (Cursorloc or ControlCursorloc), keeps it within that screen's
' item count and switches Dispmode on Enter, so the next release is read by the new screen. During
' play, bound keys are compared in a fixed If/ElseIf order. The interact key probes two map cells
' beside the player in the facing direction, rewrites the Map tile text in place and spends
' Passes, RedKeys, GreenKeys or BlueKeys. On-screen text goes through CusText, CusLines and
' TextTimer, then SetupFonts.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Form1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Main menu rows are 0 to start play, 1 for the continue screen and 2 for the controls
        ' screen. Down and Up keep Cursorloc within 0..2, so pressing past either end leaves it
        ' where it is. Right does the same as Enter.
        If Dispmode = DispModes.MainMenu Then
            If e.KeyCode = Keys.Down Then
                Cursorloc += 1
                If Cursorloc >= 3 Then Cursorloc = 2
            ElseIf e.KeyCode = Keys.Up Then
                Cursorloc -= 1
                If Cursorloc < 0 Then Cursorloc = 0
            ElseIf e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Right Then
                If Cursorloc = 0 Then
                    Dispmode = DispModes.Regular
                    ' Tick restarts at 0 for a new game, and the stats display later shows it as
                    ' Time.
                    Tick = 0
                    ' PlayMusic runs only when Music.Mfn names a different file, so a matching track
                    ' is not started again.
                    If Music.Mfn <> Application.StartupPath & "\adventure.mid" Then Music.PlayMusic(Application.StartupPath & "\adventure.mid")
                ElseIf Cursorloc = 2 Then
                    ' ControlCursorloc is shared by the controls and continue screens, so it is
                    ' reset to 0 on entry and each screen's own bounds then apply.
                    Dispmode = DispModes.ControlSetup
                    ControlCursorloc = 0
                ElseIf Cursorloc = 1 Then
                    Dispmode = DispModes.ContinueScreen
                    ControlCursorloc = 0
                End If
            End If
            Exit Sub
        End If

        ' Continue-screen rows 0..3 are save slots and row 4 returns to the main menu, so the
        ' cursor is held within 0..4.
        If Dispmode = DispModes.ContinueScreen Then
            If e.KeyCode = Keys.Down Then
                ControlCursorloc += 1
                If ControlCursorloc >= 5 Then ControlCursorloc = 4
            ElseIf e.KeyCode = Keys.Up Then
                ControlCursorloc -= 1
                If ControlCursorloc < 0 Then ControlCursorloc = 0
            ElseIf e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Right Then
                If ControlCursorloc = 4 Then
                    Dispmode = DispModes.MainMenu
                    Exit Sub
                End If
                ' Slot row n maps to the file S(n+1).qls in the startup folder. For example,
                ' ControlCursorloc 2 gives StartupPath & "\S3.qls". Filename keeps that path after
                ' this handler returns.
                Filename = Application.StartupPath & "\S" & CStr(ControlCursorloc + 1) & ".qls"
                ' An empty slot is first written holding a fresh game, as at the start.
                If Not System.IO.File.Exists(Filename) Then SaveGame(Filename)
                ' MapApplyProperties is called only after LoadGame has read the slot, and play
                ' then resumes in Regular mode.
                LoadGame(Filename)
                MapApplyProperties()
                Dispmode = DispModes.Regular
            ElseIf e.KeyCode = Keys.Delete Then
                ' Row 4 is the return entry and has no slot file, so Delete there does nothing.
                If ControlCursorloc >= 4 Then Exit Sub
                ' The slot, if it has a file, is copied to Deleted.qls before SaveGame overwrites it
                ' with the current state; reversing the two would back up the new contents.
                ' Overwrite True keeps only the latest backup.
                If System.IO.File.Exists(Application.StartupPath & "\S" & CStr(ControlCursorloc + 1) & ".qls") Then System.IO.File.Copy(Application.StartupPath & "\S" & CStr(ControlCursorloc + 1) & ".qls", Application.StartupPath & "\Deleted.qls", True)
                ' The slot then holds whatever game state is in memory at this moment.
                SaveGame(Application.StartupPath & "\S" & CStr(ControlCursorloc + 1) & ".qls")
            End If
            Exit Sub
        End If

        If Dispmode = DispModes.ControlSetup Then
            ' ModifyKey is set by releasing Enter on rows 1..6, so the next key released, whatever
            ' it is, becomes the binding for that row. The capture then clears itself and returns,
            ' so that release is not also taken as navigation. Because this handler runs on
            ' release, the Enter that started the capture is already up and cannot bind itself.
            ' Rows 0 and 7 never reach this Select.
            If ModifyKey Then
                Select Case ControlCursorloc
                    Case 1
                        InteractKey = e.KeyCode
                    Case 2
                        ClearKey = e.KeyCode
                    Case 3
                        WalkKey = e.KeyCode
                    Case 4
                        RetryKey = e.KeyCode
                    Case 5
                        DisplayKey = e.KeyCode
                    Case 6
                        CameraKey = e.KeyCode
                End Select
                ModifyKey = False
                Exit Sub
            End If
            ' Control rows run 0..7: row 0 switches the movement scheme, rows 1..6 are rebindable
            ' actions, and row 7 saves and returns.
            If e.KeyCode = Keys.Down Then
                ControlCursorloc += 1
                If ControlCursorloc >= 8 Then ControlCursorloc = 7
            ElseIf e.KeyCode = Keys.Up Then
                ControlCursorloc -= 1
                If ControlCursorloc < 0 Then ControlCursorloc = 0
            ElseIf e.KeyCode = Keys.Enter Then
                If ControlCursorloc = 7 Then
                    Dispmode = DispModes.MainMenu
                    ' In this handler, bindings are written by SaveControls only on leaving
                    ' through row 7; changes made before that stay in memory.
                    SaveControls()
                ElseIf ControlCursorloc > 0 Then
                    ModifyKey = True
                Else
                    ' The scheme is judged by UpKey alone. W switches all four keys to the arrows,
                    ' and any other UpKey switches to WASD.
                    If UpKey = Keys.W Then
                        UpKey = Keys.Up
                        LeftKey = Keys.Left
                        RightKey = Keys.Right
                        DownKey = Keys.Down
                    Else
                        UpKey = Keys.W
                        LeftKey = Keys.A
                        RightKey = Keys.D
                        DownKey = Keys.S
                    End If
                End If
            End If
            Exit Sub
        End If

        ' Play-mode bindings are tested in this fixed order, so if two actions share a key, only
        ' the earlier one in the chain responds. Releasing a movement key clears its Go flag.
        If e.KeyCode = LeftKey Then
            GoLeft = False
        ElseIf e.KeyCode = UpKey Then
            GoUp = False
        ElseIf e.KeyCode = RightKey Then
            GoRight = False
        ElseIf e.KeyCode = DownKey Then
            GoDown = False
        ElseIf e.KeyCode = ClearKey Then
            ' ClearKey sets TextTimer to 1 rather than 0, which leaves one unit on the text timer
            ' instead of ending it here.
            TextTimer = 1
        ElseIf e.KeyCode = WalkKey Then
            ' Subtracting from 5 flips Resolute between two values that sum to 5. For example, 2
            ' becomes 3 and 3 becomes 2, and a second press restores the starting value.
            Resolute = 5 - Resolute
        ElseIf e.KeyCode = CameraKey Then
            ZenithMode = Not ZenithMode
        ElseIf e.KeyCode = RetryKey Then
            ' Retry switches to Death mode and resets SecTick to 0.
            Dispmode = DispModes.Death
            SecTick = 0
        ElseIf e.KeyCode = DisplayKey Then
            ' The percentage uses integer division and truncates. For example, Score 37 of
            ' MAXIMUMSCORE 120 gives 3700 \ 120 = 30.
            CusText(0) = "Score: " + Score.ToString + "/" + MAXIMUMSCORE.ToString + ", " + (Score * 100 \ MAXIMUMSCORE).ToString + "%"
            CusText(1) = "Red Keys: " + RedKeys.ToString + "   Green Keys: " + GreenKeys.ToString
            CusText(2) = "Blue Keys: " + BlueKeys.ToString + "  Passes: " + Passes.ToString
            CusText(3) = "Car Models: " + CarModels.ToString + " Runios: " + RunioCount.ToString + "|Time: " + Tick.ToString
            ' Rows 6..9 are built by appending in the loop below, so they are emptied first;
            ' otherwise a second press would repeat the old entries.
            CusText(6) = "" : CusText(7) = "" : CusText(8) = "" : CusText(9) = ""

            ' SFList starts as Nothing, which the & operator treats as empty, so with no flags set
            ' row 4 reads just "SFlags: ".
            Dim SFList As String
            For I As Integer = 0 To 11
                ' Each of the 12 low bits of SFlagFlags marks one SF, numbered I + 1. They are
                ' listed three per row in row 6 + I \ 3, so SF 1-3 go on row 6 and SF 10-12 on row
                ' 9.
                If SFlagFlags And (1 << I) Then
                    SFList &= (I + 1).ToString & " "
                    ' TimeSplits(I) is split into base-60 fields by dividing by 216000, 3600 and
                    ' 60 (60³, 60², 60), taking each result Mod 60 and showing two digits apiece;
                    ' the part below 60 is dropped. For example, 250000 gives 1, 69 Mod 60 = 9 and
                    ' 4166 Mod 60 = 26, shown as "01:09:26".
                    CusText(6 + (I \ 3)) &= "SF " & (I + 1).ToString & ": " & ((TimeSplits(I) \ 216000) Mod 60).ToString("00") & ":" & ((TimeSplits(I) \ 3600) Mod 60).ToString("00") & ":" & ((TimeSplits(I) \ 60) Mod 60).ToString("00") & " "
                End If
            Next
            CusText(4) = "SFlags: " & SFList
            If HasRaft Then
                CusText(5) = "I am holding a raft."
            Else
                CusText(5) = ""
            End If

            ' CusLines 10 covers CusText(0) through CusText(9). TextTimer 300 is the same value
            ' that sign text uses below.
            CusLines = 10
            TextTimer = 300
            SetupFonts(TextBfr, D9)
        ElseIf e.KeyCode = InteractKey Then
            ' When SelfLift is below MM and the player's position is off the Skilift entry at
            ' SelfLift, the press only moves Self onto that entry and returns. That skips the tile
            ' checks and the SetupFonts call at the end. CInt rounds fractional coordinates to the
            ' nearest integer before the comparison.
            If SelfLift < MM Then
                If CInt(Self.X) <> Skilift(SelfLift).X OrElse CInt(Self.Y) <> Skilift(SelfLift).Y Then
                    Self.X = Skilift(SelfLift).X
                    Self.Y = Skilift(SelfLift).Y
                    Exit Sub
                End If
            End If

            ' SDir picks the facing side, and each side probes two cells 4 units past the player,
            ' at offsets 0 and 16 along that side; Map cells are 20 units on each axis. For SDir 0
            ' with Self at (43, 58): column (43-4)\20 = 1, rows 58\20 = 2 and 74\20 = 3, so the
            ' probes are cells (1,2) and (1,3).
            If SDir = 0 Then
                ' Checks run in a fixed priority: sign "?", then "+", then "/", then the locks
                ' "(", ")" and "*", then "-". For each kind the first probe is tested before the
                ' second, and at most one cell changes per press. Because "+" is tested before
                ' "-", a toggle flips only once per press. Every probed cell must hold at least
                ' one character for Chars(0).
                If Map(((Self.X - 4) \ 20), (Self.Y \ 20), MapID).Chars(0) = "?" Then
                    ' The text of a "?" cell after its first character becomes the single message
                    ' line.
                    CusText(0) = Map((Self.X - 4) \ 20, Self.Y \ 20, MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map(((Self.X - 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "?" Then
                    CusText(0) = Map((Self.X - 4) \ 20, ((Self.Y + 16) \ 20), MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map(((Self.X - 4) \ 20), Self.Y \ 20, MapID).Chars(0) = "+" Then
                    Map(((Self.X - 4) \ 20), Self.Y \ 20, MapID) = "-"
                ElseIf Map(((Self.X - 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "+" Then
                    Map(((Self.X - 4) \ 20), ((Self.Y + 16) \ 20), MapID) = "-"
                ElseIf Map(((Self.X - 4) \ 20), (Self.Y \ 20), MapID).Chars(0) = "/" AndAlso Passes > 0 Then
                    Map(((Self.X - 4) \ 20), Self.Y \ 20, MapID) = SuitableReplacement((Self.X - 4) \ 20, Self.Y \ 20)
                    Passes -= 1
                ElseIf Map(((Self.X - 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "/" AndAlso Passes > 0 Then
                    Map(((Self.X - 4) \ 20), ((Self.Y + 16) \ 20), MapID) = SuitableReplacement((Self.X - 4) \ 20, ((Self.Y + 16) \ 20))
                    Passes -= 1
                ElseIf Map(((Self.X - 4) \ 20), (Self.Y \ 20), MapID).Chars(0) = "(" Then
                    ' A lock that matches without a key still ends the chain. Nothing changes, and
                    ' a "-" in the other probe is not toggled on this press.
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map(((Self.X - 4) \ 20), Self.Y \ 20, MapID) = "-"
                    End If
                ElseIf Map(((Self.X - 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "(" Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map(((Self.X - 4) \ 20), ((Self.Y + 16) \ 20), MapID) = "-"
                    End If
                ElseIf Map(((Self.X - 4) \ 20), (Self.Y \ 20), MapID).Chars(0) = ")" Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map(((Self.X - 4) \ 20), Self.Y \ 20, MapID) = "-"
                    End If
                ElseIf Map(((Self.X - 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = ")" Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map(((Self.X - 4) \ 20), ((Self.Y + 16) \ 20), MapID) = "-"
                    End If
                ElseIf Map(((Self.X - 4) \ 20), (Self.Y \ 20), MapID).Chars(0) = "*" Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map(((Self.X - 4) \ 20), Self.Y \ 20, MapID) = "-"
                    End If
                ElseIf Map(((Self.X - 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "*" Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map(((Self.X - 4) \ 20), ((Self.Y + 16) \ 20), MapID) = "-"
                    End If
                ElseIf Map(((Self.X - 4) \ 20), (Self.Y \ 20), MapID).Chars(0) = "-" Then
                    Map(((Self.X - 4) \ 20), Self.Y \ 20, MapID) = "+"
                ElseIf Map(((Self.X - 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "-" Then
                    Map(((Self.X - 4) \ 20), ((Self.Y + 16) \ 20), MapID) = "+"
                End If
            ElseIf SDir = 1 Then
                If Map((Self.X \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "?" Then
                    CusText(0) = Map((Self.X) \ 20, ((Self.Y - 4) \ 20), MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "?" Then
                    CusText(0) = Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map((Self.X \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "+" Then
                    Map((Self.X \ 20), ((Self.Y - 4) \ 20), MapID) = "-"
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "+" Then
                    Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID) = "-"
                ElseIf Map((Self.X \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "/" AndAlso Passes > 0 Then
                    Map((Self.X \ 20), ((Self.Y - 4) \ 20), MapID) = SuitableReplacement(Self.X \ 20, ((Self.Y - 4) \ 20))
                    Passes -= 1
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "/" AndAlso Passes > 0 Then
                    Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID) = SuitableReplacement(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20))
                    Passes -= 1
                ElseIf Map((Self.X \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "(" Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map((Self.X \ 20), ((Self.Y - 4) \ 20), MapID) = "-"
                    End If
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "(" Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID) = "-"
                    End If
                ElseIf Map((Self.X \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = ")" Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map((Self.X \ 20), ((Self.Y - 4) \ 20), MapID) = "-"
                    End If
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = ")" Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID) = "-"
                    End If
                ElseIf Map((Self.X \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "*" Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map((Self.X \ 20), ((Self.Y - 4) \ 20), MapID) = "-"
                    End If
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "*" Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID) = "-"
                    End If
                ElseIf Map((Self.X \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "-" Then
                    Map((Self.X \ 20), ((Self.Y - 4) \ 20), MapID) = "+"
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "-" Then
                    Map(((Self.X + 16) \ 20), ((Self.Y - 4) \ 20), MapID) = "+"
                End If
            ElseIf SDir = 2 Then
                If Map((Self.X + 16 + 4) \ 20, (Self.Y \ 20), MapID).Chars(0) = "?" Then
                    CusText(0) = Map((Self.X + 16 + 4) \ 20, (Self.Y \ 20), MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "?" Then
                    CusText(0) = Map((Self.X + 16 + 4) \ 20, ((Self.Y + 16) \ 20), MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y \ 20), MapID).Chars(0) = "+" Then
                    Map((Self.X + 16 + 4) \ 20, (Self.Y \ 20), MapID) = "-"
                ElseIf Map(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "+" Then
                    Map(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20), MapID) = "-"
                ElseIf Map(((Self.X + 16 + 4) \ 20), (Self.Y \ 20), MapID).Chars(0) = "/" AndAlso Passes > 0 Then
                    Map(((Self.X + 16 + 4) \ 20), (Self.Y \ 20), MapID) = SuitableReplacement(((Self.X + 16 + 4) \ 20), (Self.Y \ 20))
                    Passes -= 1
                ElseIf Map(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "/" AndAlso Passes > 0 Then
                    Map(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20), MapID) = SuitableReplacement(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20))
                    Passes -= 1
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y \ 20), MapID).Chars(0) = "(" Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map((Self.X + 16 + 4) \ 20, (Self.Y \ 20), MapID) = "-"
                    End If
                ElseIf Map(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "(" Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20), MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y \ 20), MapID).Chars(0) = ")" Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map((Self.X + 16 + 4) \ 20, (Self.Y \ 20), MapID) = "-"
                    End If
                ElseIf Map(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = ")" Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20), MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y \ 20), MapID).Chars(0) = "*" Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map((Self.X + 16 + 4) \ 20, (Self.Y \ 20), MapID) = "-"
                    End If
                ElseIf Map(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "*" Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20), MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y \ 20), MapID).Chars(0) = "-" Then
                    Map((Self.X + 16 + 4) \ 20, (Self.Y \ 20), MapID) = "+"
                ElseIf Map(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "-" Then
                    Map(((Self.X + 16 + 4) \ 20), ((Self.Y + 16) \ 20), MapID) = "+"
                End If
            Else
                If Map((Self.X \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = "?" Then
                    CusText(0) = Map((Self.X) \ 20, ((Self.Y + 16 + 4) \ 20), MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = "?" Then
                    CusText(0) = Map((Self.X + 16) \ 20, ((Self.Y + 16 + 4) \ 20), MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map((Self.X \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = "+" Then
                    Map((Self.X \ 20), ((Self.Y + 16 + 4) \ 20), MapID) = "-"
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = "+" Then
                    Map(((Self.X + 16) \ 20), ((Self.Y + 16 + 4) \ 20), MapID) = "-"
                ElseIf Map((Self.X \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = "/" AndAlso Passes > 0 Then
                    Map((Self.X \ 20), ((Self.Y + 16 + 4) \ 20), MapID) = SuitableReplacement((Self.X \ 20), ((Self.Y + 16 + 4) \ 20))
                    Passes -= 1
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = "/" AndAlso Passes > 0 Then
                    Map(((Self.X + 16) \ 20), ((Self.Y + 16 + 4) \ 20), MapID) = SuitableReplacement((Self.X + 16) \ 20, ((Self.Y + 16 + 4) \ 20))
                    Passes -= 1
                ElseIf Map((Self.X \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = "(" Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map((Self.X \ 20), ((Self.Y + 16 + 4) \ 20), MapID) = "-"
                    End If
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = "(" Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map(((Self.X + 16) \ 20), ((Self.Y + 16 + 4) \ 20), MapID) = "-"
                    End If
                ElseIf Map((Self.X \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = ")" Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map((Self.X \ 20), ((Self.Y + 16 + 4) \ 20), MapID) = "-"
                    End If
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = ")" Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map(((Self.X + 16) \ 20), ((Self.Y + 16 + 4) \ 20), MapID) = "-"
                    End If
                ElseIf Map((Self.X \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = "*" Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map((Self.X \ 20), ((Self.Y + 16 + 4) \ 20), MapID) = "-"
                    End If
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = "*" Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map(((Self.X + 16) \ 20), ((Self.Y + 16 + 4) \ 20), MapID) = "-"
                    End If
                ElseIf Map((Self.X \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = "-" Then
                    Map((Self.X \ 20), ((Self.Y + 16 + 4) \ 20), MapID) = "+"
                ElseIf Map(((Self.X + 16) \ 20), ((Self.Y + 16 + 4) \ 20), MapID).Chars(0) = "-" Then
                    Map(((Self.X + 16) \ 20), ((Self.Y + 16 + 4) \ 20), MapID) = "+"
                End If
            End If
            ' SetupFonts runs whenever TextTimer is still positive. That includes text left from
            ' an earlier message, even if this press changed only a tile.
            If TextTimer > 0 Then SetupFonts(TextBfr, D9)
        End If
    End Sub

End Class
