' Moves the player's 16-pixel sprite, held in Self, through a grid of 20-pixel tiles read from Map
' at the current MapID, and decides after each 4-pixel step whether to keep it. KeyPressHandling
' makes the step, then tries in order a lift contact through SelfColWithLift, the general blocking
' mask through GenCollDet, and the one-sided wall sets through the matching directional detector,
' undoing the step when a wall is hit. A step that survives either starts a screen scroll at the
' edge or, at exact tile alignments, calls SwapGates or rewrites a door tile in Map. Every
' detector samples the tiles under the sprite's four corners, and the routine shares SelfLift,
' SDir, Dispmode, SecTick and ScrollDir with the rest of the form.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Samples the tiles under the sprite's four corners, using its last pixel at X+15 and Y+15,
    ''' and returns True when the first character of any of them appears in Mask; assigning the Map
    ''' string to a Char keeps only its first character. Example: at X=28, Y=40 the columns are
    ''' 28\20=1 and 43\20=2, and both rows are 40\20=2 and 55\20=2, so two distinct tiles are
    ''' tested.
    ''' </summary>
    Private Function GenCollDet(ByVal Mask As String) As Boolean
        Dim Items(3) As Char
        Items(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)
        Items(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)
        Items(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Items(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Return (Mask.IndexOfAny(Items) >= 0)

    End Function


    ''' <summary>
    ''' Checks one-sided walls that stop a rightward step. The Src set is matched on the two
    ''' left-corner tiles, the column being left, and the Des sets on the two right-corner tiles,
    ''' the column being entered; when nothing matches the function keeps its default of False.
    ''' </summary>
    Private Function RightCollDet() As Boolean
        Dim Items(3) As Char
        Items(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)
        Items(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)
        Items(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Items(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        If SrcBRightWll.IndexOf(Items(0)) >= 0 Then
            RightCollDet = True
        ElseIf SrcBRightWll.IndexOf(Items(2)) >= 0 Then
            RightCollDet = True
        End If

        ' With Y Mod 20 at most 4 the sprite's 16 rows fit in one tile row (Y=44 spans 44..59, all
        ' row 2), so Items(1) and Items(3) are the same tile and the plain set applies; otherwise
        ' the sprite straddles two rows and its top and bottom tiles are checked against separate
        ' corner sets.
        If Self.Y Mod 20 <= 4 Then
            If DesBRightWll.IndexOf(Items(1)) >= 0 Then
                RightCollDet = True
            ElseIf DesBRightWll.IndexOf(Items(3)) >= 0 Then
                RightCollDet = True
            End If
        Else
            If DesBRightUpCrnWll.IndexOf(Items(1)) >= 0 Then
                RightCollDet = True
            ElseIf DesBRightDnCrnWll.IndexOf(Items(3)) >= 0 Then
                RightCollDet = True
            End If
        End If

        ' With X Mod 20 at most 4 both sprite columns are the same tile (X=24 gives 24\20=1 and
        ' 39\20=1), so no tile boundary is being crossed and any match above is discarded.
        ' Positions move on a 4-pixel lattice, so this covers remainders 0 and 4.
        If Self.X Mod 20 <= 4 Then
            RightCollDet = False
        End If
    End Function

    ''' <summary>
    ''' Mirror of RightCollDet for a leftward step: Src sets are matched on the right-corner tiles
    ''' being left and Des sets on the left-corner tiles being entered, with the same single-row and
    ''' single-column rules.
    ''' </summary>
    Private Function LeftCollDet() As Boolean
        Dim Items(3) As Char
        Items(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)
        Items(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)
        Items(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Items(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)

        If SrcBLeftWll.IndexOf(Items(1)) >= 0 Then
            LeftCollDet = True
        ElseIf SrcBLeftWll.IndexOf(Items(3)) >= 0 Then
            LeftCollDet = True
        End If

        ' The same row-alignment split as the rightward case, here choosing which sets the left
        ' column's top and bottom tiles are compared with.
        If Self.Y Mod 20 <= 4 Then
            If DesBLeftWll.IndexOf(Items(0)) >= 0 Then
                LeftCollDet = True
            ElseIf DesBLeftWll.IndexOf(Items(2)) >= 0 Then
                LeftCollDet = True
            End If
        Else
            If DesBLeftUpCrnWll.IndexOf(Items(0)) >= 0 Then
                LeftCollDet = True
            ElseIf DesBLeftDnCrnWll.IndexOf(Items(2)) >= 0 Then
                LeftCollDet = True
            End If
        End If

        If Self.X Mod 20 <= 4 Then
            LeftCollDet = False
        End If
    End Function

    ''' <summary>
    ''' Vertical counterpart: the Src set is matched on the bottom-corner tiles being left, the Des
    ''' sets on the top-corner tiles being entered, and X and Y swap roles in the alignment tests.
    ''' </summary>
    Private Function UpCollDet() As Boolean
        Dim Items(3) As Char
        Items(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)
        Items(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)
        Items(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Items(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        If SrcBUpWll.IndexOf(Items(2)) >= 0 Then
            UpCollDet = True
        ElseIf SrcBUpWll.IndexOf(Items(3)) >= 0 Then
            UpCollDet = True
        End If

        ' X Mod 20 decides whether the top edge lies in one tile column or straddles two,
        ' selecting the plain set or the separate left and right corner sets.
        If Self.X Mod 20 <= 4 Then
            If DesBUpWll.IndexOf(Items(0)) >= 0 Then
                UpCollDet = True
            ElseIf DesBUpWll.IndexOf(Items(1)) >= 0 Then
                UpCollDet = True
            End If
        Else
            If DesBUpLfCrnWll.IndexOf(Items(0)) >= 0 Then
                UpCollDet = True
            ElseIf DesBUpRtCrnWll.IndexOf(Items(1)) >= 0 Then
                UpCollDet = True
            End If
        End If

        ' A sprite lying inside one tile row is not crossing a horizontal boundary, so the result
        ' is cleared.
        If Self.Y Mod 20 <= 4 Then
            UpCollDet = False
        End If
    End Function

    ''' <summary>
    ''' Same scheme for a downward step: the top-corner tiles are tested against the Src set and the
    ''' bottom-corner tiles against the Des sets.
    ''' </summary>
    Private Function DownCollDet() As Boolean
        Dim Items(3) As Char
        Items(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)
        Items(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)
        Items(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Items(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        If SrcBDownWll.IndexOf(Items(0)) >= 0 Then
            DownCollDet = True
        ElseIf SrcBDownWll.IndexOf(Items(1)) >= 0 Then
            DownCollDet = True
        End If

        ' X Mod 20 again chooses between the one-column and two-column cases, this time for the
        ' bottom edge.
        If Self.X Mod 20 <= 4 Then
            If DesBDownWll.IndexOf(Items(2)) >= 0 Then
                DownCollDet = True
            ElseIf DesBDownWll.IndexOf(Items(3)) >= 0 Then
                DownCollDet = True
            End If
        Else
            If DesBDownLfCrnWll.IndexOf(Items(2)) >= 0 Then
                DownCollDet = True
            ElseIf DesBDownRtCrnWll.IndexOf(Items(3)) >= 0 Then
                DownCollDet = True
            End If
        End If

        If Self.Y Mod 20 <= 4 Then
            DownCollDet = False
        End If
    End Function

    ''' <summary>
    ''' Applies one frame of input: at most one horizontal step, with left winning when both left
    ''' and right are set, and then at most one vertical step, so a diagonal press moves the sprite
    ''' twice with each axis checked on its own. AutoFace controls whether SDir follows the
    ''' direction moved, using 0 left, 1 up, 2 right, 3 down, the same codes later written to
    ''' ScrollDir.
    ''' </summary>
    Private Sub KeyPressHandling(ByVal ProcLeft As Boolean, ByVal ProcUp As Boolean, ByVal ProcRight As Boolean, ByVal ProcDown As Boolean, ByVal AutoFace As Boolean)
        Dim XCollMask As String

        ' The characters appended when there is no raft block movement only on foot; with a raft,
        ' GeneralWall alone is used as the mask.
        If HasRaft Then
            XCollMask = GeneralWall
        Else
            XCollMask = GeneralWall + "2vwxy"
        End If

        'This is to make sure that left has higher priority in case moving diagonally

        Dim SelfColLift As Integer

        If ProcLeft Then
            If AutoFace Then
                SDir = 0
            End If
            ' Steps snap to the 4-pixel lattice: X=20 goes to 16, but an unaligned X=22 goes only
            ' to 20, so the later Mod 20 tests see only 0, 4, 8, 12 or 16.
            If Self.X Mod 4 = 0 Then
                Self.X -= 4
            Else
                Self.X -= Self.X Mod 4
            End If
            ' Lift contact is checked first. SelfLift is reset to MM on every step and keeps the
            ' lift number only on contact, and in that case the step stands and no wall, edge,
            ' switch or door test runs.
            SelfColLift = SelfColWithLift()
            SelfLift = MM
            If SelfColLift <> MM Then
                SelfLift = SelfColLift
            ElseIf GenCollDet(XCollMask) Then
                ' A blocked step is undone by moving 4 pixels back; both the mask test and the
                ' one-sided wall test lead to this undo.
                Self.Offset(4, 0)
            ElseIf LeftCollDet() Then
                Self.Offset(4, 0)
            ElseIf Self.X = 4 Then

                ' Reaching X=4 on an open step switches the form to scroll mode, restarts SecTick
                ' and records the direction in ScrollDir; the position itself is not changed here.
                Dispmode = DispModes.Scroll
                SecTick = 0
                ScrollDir = 0
            Else
                ' Gate switches fire only at X Mod 20 = 16, the one step where the left edge has
                ' just entered a new tile column (X=40 to 36), so each crossing of a U, V or W
                ' tile calls SwapGates once with its letter pair. Either sprite row may hold the
                ' switch.
                If ((Map(Self.X \ 20, Self.Y \ 20, MapID).Chars(0) = "U"c) OrElse (Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID).Chars(0) = "U"c)) _
                    AndAlso Self.X Mod 20 = 16 Then
                    SwapGates("O"c, "P"c)
                ElseIf ((Map(Self.X \ 20, Self.Y \ 20, MapID).Chars(0) = "V"c) OrElse (Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID).Chars(0) = "V"c)) _
                    AndAlso Self.X Mod 20 = 16 Then
                    SwapGates("Q"c, "R"c)
                ElseIf ((Map(Self.X \ 20, Self.Y \ 20, MapID).Chars(0) = "W"c) OrElse (Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID).Chars(0) = "W"c)) _
                    AndAlso Self.X Mod 20 = 16 Then
                    SwapGates("S"c, "T"c)
                Else
                    '*************************************************
                    'Open or Close A Door
                    '*************************************************
                    If Map(((Self.X + 16) \ 20), (Self.Y \ 20), MapID).Chars(0) = "[" Then
                        ' Doors change behind the sprite: at X Mod 20 = 4 the column (X+16)\20 is
                        ' the one the right edge has just left (X=24 looks at column 2 while
                        ' X+15=39 is in column 1). The first door character found, top row before
                        ' bottom, decides the outcome; if its alignment test fails nothing changes
                        ' and the other row is not examined. Each pass advances the tile one
                        ' stage: ] to \, \ to [, and [ to 2.
                        If Self.X Mod 20 = 4 Then
                            Map(((Self.X + 16) \ 20), (Self.Y \ 20), MapID) = "2"
                        End If
                    ElseIf Map(((Self.X + 16) \ 20), ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "[" Then
                        If Self.X Mod 20 = 4 Then
                            Map(((Self.X + 16) \ 20), ((Self.Y + 16 - 1) \ 20), MapID) = "2"
                        End If
                    ElseIf Map(((Self.X + 16) \ 20), (Self.Y \ 20), MapID).Chars(0) = "\" Then
                        If Self.X Mod 20 = 4 Then
                            Map(((Self.X + 16) \ 20), (Self.Y \ 20), MapID) = "["
                        End If
                    ElseIf Map(((Self.X + 16) \ 20), ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "\" Then
                        If Self.X Mod 20 = 4 Then
                            Map(((Self.X + 16) \ 20), ((Self.Y + 16 - 1) \ 20), MapID) = "["
                        End If

                    ElseIf Map(((Self.X + 16) \ 20), (Self.Y \ 20), MapID).Chars(0) = "]" Then
                        If Self.X Mod 20 = 4 Then
                            Map(((Self.X + 16) \ 20), (Self.Y \ 20), MapID) = ("\")
                        End If
                    ElseIf Map(((Self.X + 16) \ 20), ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "]" Then
                        If Self.X Mod 20 = 4 Then
                            Map(((Self.X + 16) \ 20), ((Self.Y + 16 - 1) \ 20), MapID) = ("\")
                        End If
                    End If
                End If
            End If
        ElseIf ProcRight Then
            If AutoFace Then
                SDir = 2
            End If
            ' The rightward snap rounds up instead: X=20 goes to 24, and an unaligned X=22 also
            ' goes to 24.
            If Self.X Mod 4 = 0 Then
                Self.X += 4
            Else
                Self.X += (4 - Self.X Mod 4)
            End If
            SelfColLift = SelfColWithLift()
            SelfLift = MM
            If SelfColLift <> MM Then
                SelfLift = SelfColLift
            ElseIf GenCollDet(XCollMask) Then
                ' Undo as in the leftward branch, moving 4 pixels back.
                Self.Offset(-4, 0)
            ElseIf RightCollDet() Then
                Self.Offset(-4, 0)
            ElseIf Self.X = 780 Then

                ' X=780 is the right-hand trigger; the sprite's last pixel is then at 795.
                Dispmode = DispModes.Scroll
                SecTick = 0
                ScrollDir = 2
            Else
                ' Moving right, the switch test uses the right-edge column, and X Mod 20 = 8 marks
                ' the step where X+15 has just crossed into a new column (X=28 puts pixel 43 three
                ' pixels into column 2).
                If ((Map(((Self.X + 16 - 1) \ 20), (Self.Y \ 20), MapID).Chars(0) = "U"c) _
                    OrElse (Map(((Self.X + 16 - 1) \ 20), ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "U"c)) _
                    AndAlso Self.X Mod 20 = 8 Then
                    SwapGates("O"c, "P"c)
                ElseIf ((Map(((Self.X + 16 - 1) \ 20), (Self.Y \ 20), MapID).Chars(0) = "V"c) _
                    OrElse (Map(((Self.X + 16 - 1) \ 20), ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "V"c)) _
                    AndAlso Self.X Mod 20 = 8 Then
                    SwapGates("Q"c, "R"c)
                ElseIf ((Map(((Self.X + 16 - 1) \ 20), (Self.Y \ 20), MapID).Chars(0) = "W"c) _
                    OrElse (Map(((Self.X + 16 - 1) \ 20), ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "W"c)) _
                    AndAlso Self.X Mod 20 = 8 Then
                    SwapGates("S"c, "T"c)
                Else
                    If Map(((Self.X - 4) \ 20), (Self.Y \ 20), MapID).Chars(0) = "[" Then
                        ' At X Mod 20 = 0 the column (X-4)\20 is the one the left edge has just
                        ' vacated (X=40 looks at column 1), and the same door stages apply as in
                        ' the leftward case.
                        If Self.X Mod 20 = 0 Then
                            Map(((Self.X - 4) \ 20), (Self.Y \ 20), MapID) = "2"
                        End If
                    ElseIf Map(((Self.X - 4) \ 20), ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "[" Then
                        If Self.X Mod 20 = 0 Then
                            Map(((Self.X - 4) \ 20), ((Self.Y + 16 - 1) \ 20), MapID) = "2"
                        End If
                    ElseIf Map(((Self.X - 4) \ 20), (Self.Y \ 20), MapID).Chars(0) = "\" Then
                        If Self.X Mod 20 = 0 Then
                            Map(((Self.X - 4) \ 20), (Self.Y \ 20), MapID) = "["
                        End If
                    ElseIf Map(((Self.X - 4) \ 20), ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "\" Then
                        If Self.X Mod 20 = 0 Then
                            Map(((Self.X - 4) \ 20), ((Self.Y + 16 - 1) \ 20), MapID) = "["
                        End If

                    ElseIf Map(((Self.X - 4) \ 20), (Self.Y \ 20), MapID).Chars(0) = "]" Then
                        If Self.X Mod 20 = 0 Then
                            Map(((Self.X - 4) \ 20), (Self.Y \ 20), MapID) = ("\")
                        End If
                    ElseIf Map(((Self.X - 4) \ 20), ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "]" Then
                        If Self.X Mod 20 = 0 Then
                            Map(((Self.X - 4) \ 20), ((Self.Y + 16 - 1) \ 20), MapID) = ("\")
                        End If
                    End If
                End If
            End If

        End If

        ' Vertical movement is a separate If, so it also runs after a horizontal step taken in the
        ' same call; up takes priority over down.
        If ProcUp Then
            If AutoFace Then
                SDir = 1
            End If
            ' Y snaps to the 4-pixel lattice exactly as X does when moving left.
            If (Self.Y Mod 4 = 0) Then
                Self.Y -= 4
            Else
                Self.Y -= Self.Y Mod 4
            End If
            SelfColLift = SelfColWithLift()
            SelfLift = MM
            If SelfColLift <> MM Then
                SelfLift = SelfColLift
            ElseIf GenCollDet(XCollMask) Then
                Self.Offset(0, 4)
            ElseIf UpCollDet() Then
                Self.Offset(0, 4)
            ElseIf Self.Y = 4 Then

                ' Y=4 is the top trigger, recorded as ScrollDir 1.
                Dispmode = DispModes.Scroll
                SecTick = 0
                ScrollDir = 1
            Else
                ' Switches are detected on the top row across both sprite columns, at Y Mod 20 =
                ' 16, when the top edge has just entered a new row.
                If ((Map(Self.X \ 20, Self.Y \ 20, MapID).Chars(0) = "U"c) OrElse (Map(((Self.X + 16 - 1) \ 20), (Self.Y \ 20), MapID).Chars(0) = "U"c)) _
                    AndAlso Self.Y Mod 20 = 16 Then
                    SwapGates("O"c, "P"c)
                ElseIf ((Map(Self.X \ 20, Self.Y \ 20, MapID).Chars(0) = "V"c) OrElse (Map(((Self.X + 16 - 1) \ 20), (Self.Y \ 20), MapID).Chars(0) = "V"c)) _
                    AndAlso Self.Y Mod 20 = 16 Then
                    SwapGates("Q"c, "R"c)
                ElseIf ((Map(Self.X \ 20, Self.Y \ 20, MapID).Chars(0) = "W"c) OrElse (Map(((Self.X + 16 - 1) \ 20), (Self.Y \ 20), MapID).Chars(0) = "W"c)) _
                    AndAlso Self.Y Mod 20 = 16 Then
                    SwapGates("S"c, "T"c)
                Else
                    If Map(Self.X \ 20, ((Self.Y + 16) \ 20), MapID).Chars(0) = "[" Then
                        ' At Y Mod 20 = 4 the row (Y+16)\20 is the one the bottom edge has just
                        ' left (Y=24 looks at row 2), so the door below the sprite is advanced one
                        ' stage.
                        If Self.Y Mod 20 = 4 Then
                            Map(Self.X \ 20, ((Self.Y + 16) \ 20), MapID) = "2"
                        End If
                    ElseIf Map(((Self.X + 16 - 1) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "[" Then
                        If Self.Y Mod 20 = 4 Then
                            Map(((Self.X + 16 - 1) \ 20), ((Self.Y + 16) \ 20), MapID) = "2"
                        End If
                    ElseIf Map(Self.X \ 20, ((Self.Y + 16) \ 20), MapID).Chars(0) = "\" Then
                        If Self.Y Mod 20 = 4 Then
                            Map(Self.X \ 20, ((Self.Y + 16) \ 20), MapID) = "["
                        End If
                    ElseIf Map(((Self.X + 16 - 1) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "\" Then
                        If Self.Y Mod 20 = 4 Then
                            Map(((Self.X + 16 - 1) \ 20), ((Self.Y + 16) \ 20), MapID) = "["
                        End If
                    ElseIf Map(Self.X \ 20, ((Self.Y + 16) \ 20), MapID).Chars(0) = "]" Then
                        If Self.Y Mod 20 = 4 Then
                            Map(Self.X \ 20, ((Self.Y + 16) \ 20), MapID) = "\"
                        End If
                    ElseIf Map(((Self.X + 16 - 1) \ 20), ((Self.Y + 16) \ 20), MapID).Chars(0) = "]" Then
                        If Self.Y Mod 20 = 4 Then
                            Map(((Self.X + 16 - 1) \ 20), ((Self.Y + 16) \ 20), MapID) = "\"
                        End If
                    End If
                End If
            End If
        ElseIf ProcDown Then
            If AutoFace Then
                SDir = 3
            End If
            ' Moving down rounds up like moving right: Y=20 goes to 24, and Y=22 also goes to 24.
            If (Self.Y Mod 4 = 0) Then
                Self.Y += 4
            Else
                Self.Y += (4 - Self.Y Mod 4)
            End If
            SelfColLift = SelfColWithLift()
            SelfLift = MM
            If SelfColLift <> MM Then
                SelfLift = SelfColLift
            ElseIf GenCollDet(XCollMask) Then
                Self.Offset(0, -4)
            ElseIf DownCollDet() Then
                Self.Offset(0, -4)
            ElseIf Self.Y = 580 Then

                ' Y=580 is the bottom trigger, recorded as ScrollDir 3.
                Dispmode = DispModes.Scroll
                SecTick = 0
                ScrollDir = 3
            Else
                ' The bottom-row switch test uses Y Mod 20 = 8, the step where Y+15 has just
                ' entered a new tile row.
                If ((Map(Self.X \ 20, ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "U"c) OrElse (Map(((Self.X + 16 - 1) \ 20), ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "U"c)) _
                    AndAlso Self.Y Mod 20 = 8 Then
                    SwapGates("O"c, "P"c)
                ElseIf ((Map(Self.X \ 20, ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "V"c) OrElse (Map(((Self.X + 16 - 1) \ 20), ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "V"c)) _
                    AndAlso Self.Y Mod 20 = 8 Then
                    SwapGates("Q"c, "R"c)
                ElseIf ((Map(Self.X \ 20, ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "W"c) OrElse (Map(((Self.X + 16 - 1) \ 20), ((Self.Y + 16 - 1) \ 20), MapID).Chars(0) = "W"c)) _
                    AndAlso Self.Y Mod 20 = 8 Then
                    SwapGates("S"c, "T"c)
                Else
                    If Map(Self.X \ 20, ((Self.Y - 4) \ 20), MapID).Chars(0) = "[" Then
                        ' At Y Mod 20 = 0 the row (Y-4)\20 is the one the top edge has just left
                        ' (Y=60 looks at row 2), so the door above the sprite is advanced one
                        ' stage.
                        If Self.Y Mod 20 = 0 Then
                            Map(Self.X \ 20, ((Self.Y - 4) \ 20), MapID) = "2"
                        End If
                    ElseIf Map(((Self.X + 16 - 1) \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "[" Then
                        If Self.Y Mod 20 = 0 Then
                            Map(((Self.X + 16 - 1) \ 20), ((Self.Y - 4) \ 20), MapID) = "2"
                        End If
                    ElseIf Map(Self.X \ 20, ((Self.Y - 4) \ 20), MapID).Chars(0) = "\" Then
                        If Self.Y Mod 20 = 0 Then
                            Map(Self.X \ 20, ((Self.Y - 4) \ 20), MapID) = "["
                        End If
                    ElseIf Map(((Self.X + 16 - 1) \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "\" Then
                        If Self.Y Mod 20 = 0 Then
                            Map(((Self.X + 16 - 1) \ 20), ((Self.Y - 4) \ 20), MapID) = "["
                        End If
                    ElseIf Map(Self.X \ 20, ((Self.Y - 4) \ 20), MapID).Chars(0) = "]" Then
                        If Self.Y Mod 20 = 0 Then
                            Map(Self.X \ 20, ((Self.Y - 4) \ 20), MapID) = "\"
                        End If
                    ElseIf Map(((Self.X + 16 - 1) \ 20), ((Self.Y - 4) \ 20), MapID).Chars(0) = "]" Then
                        If Self.Y Mod 20 = 0 Then
                            Map(((Self.X + 16 - 1) \ 20), ((Self.Y - 4) \ 20), MapID) = "\"
                        End If
                    End If
                End If
            End If
        End If

    End Sub
End Class
