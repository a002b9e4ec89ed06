' Fills locked Direct3D vertex buffers with textured triangle lists. One routine turns a character
' tile map layer and a height map into sloped tile tops plus the vertical walls between
' neighbouring tiles. The other lays out flat quads for lifts, the player, beasts, winds and
' stars. Both write through the array returned by Lock, advance a running index by whole
' triangles, pass the array to NormalizeTriangles with PrT and Unlock at the end. Each buffer must
' be sized for the largest count its loops can write, since walls and optional sprite groups
' change the total.
Imports System.Math
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Walks every tile of map layer MI row by row. Each tile gets 12 vertices for its
    ''' four-triangle top, then 6 for a wall against the right neighbour when X &lt; MX and 6 for a
    ''' wall against the tile below when Y &lt; MY. For MX = MY = 1 that is 4*12 + 2*6 + 2*6 = 72,
    ''' so the buffer needs (MX+1)(MY+1)*12 + MX(MY+1)*6 + (MX+1)MY*6 entries. Wall code reads the
    ''' top vertices back at fixed negative offsets, so the top must be written first.
    ''' </summary>
    Private Sub SetMapVertexBufferData(ByVal vxbf As VertexBuffer, ByVal D9 As Device, ByVal MI As Integer)
        Dim VertexBufferPointer As Integer = 0
        ' All writes below go into this locked array, which is handed back to the buffer only at
        ' Unlock.
        Dim VertexData() As CustomVertex.PositionNormalTextured = vxbf.Lock(0, LockFlags.None)

        Dim Q1, Q2, Q3, Q4 As Single
        Dim ch As Char
        Dim zh As Single
        Dim W, Z As Single
        Dim Transp As Boolean

        For Y = 0 To MY
            ' Transp is set from a right-hand neighbour, so it starts clear on each row.
            Transp = False
            For X = 0 To MX
                ' Only the first character of each map string matters here.
                ch = Map(X, Y, MI).Chars(0)
                ' The character code picks a cell in the texture sheet, 64 cells per row, each
                ' 2*dTX wide and 2*dTY high. For 'A' (65), 65 Mod 64 = 1 and 65 \ 64 = 1, so Q1 =
                ' 2*dTX and Q4 = 2*dTY. The dTY*4*Ts term added to every Tv shifts the whole
                ' lookup further down the sheet.
                Q1 = (Convert.ToInt32(ch) Mod 64) * dTX * 2 : Q4 = (Convert.ToInt32(ch) \ 64) * dTY * 2
                zh = MapHeight(X, Y)

                ' Corners at X*20 and X*20+20 and a centre point form four triangles sharing the
                ' centre: left (0,1,2), top (3,4,5), right (6,7,8) and bottom (9,10,11). For '3'
                ' or '5' the top-edge corners sit at zh+2 and the centre at zh+1, while the
                ' bottom-edge corners stay at zh, so the tile slopes down toward +Y.
                VertexData(VertexBufferPointer) = New CustomVertex.PositionNormalTextured(X * 20, Y * 20, If(ch = "3"c OrElse ch = "5"c OrElse (Transp AndAlso ch = "4"c), zh + 2, zh), -IRThree, -IRThree, IRThree, Q1, 0 + dTY * 4 * Ts + Q4)
                VertexData(VertexBufferPointer + 1) = New CustomVertex.PositionNormalTextured(X * 20 + 10, Y * 20 + 10, If(ch = "3"c OrElse ch = "5"c OrElse (Transp AndAlso ch = "4"c), zh + 1, zh), 0, 0, 1, Q1 + dTX, dTY + dTY * 4 * Ts + Q4)
                VertexData(VertexBufferPointer + 2) = New CustomVertex.PositionNormalTextured(X * 20, Y * 20 + 20, zh, -IRThree, IRThree, IRThree, Q1, dTY * 2 + dTY * 4 * Ts + Q4)
                VertexData(VertexBufferPointer + 3) = New CustomVertex.PositionNormalTextured(X * 20 + 20, Y * 20, If(ch = "3"c OrElse ch = "5"c OrElse (Transp AndAlso ch = "4"c), zh + 2, zh), IRThree, -IRThree, IRThree, Q1 + dTX + dTX, 0 + dTY * 4 * Ts + Q4)
                ' Copies reuse already built corners, so triangles sharing a point get identical
                ' position, normal and texture coordinates.
                VertexData(VertexBufferPointer + 4) = VertexData(VertexBufferPointer + 1)
                VertexData(VertexBufferPointer + 5) = VertexData(VertexBufferPointer)
                VertexData(VertexBufferPointer + 6) = New CustomVertex.PositionNormalTextured(X * 20 + 20, Y * 20 + 20, zh, IRThree, IRThree, IRThree, Q1 + dTX + dTX, dTY * 2 + dTY * 4 * Ts + Q4)
                VertexData(VertexBufferPointer + 7) = VertexData(VertexBufferPointer + 1)
                VertexData(VertexBufferPointer + 8) = VertexData(VertexBufferPointer + 3)
                VertexData(VertexBufferPointer + 9) = VertexData(VertexBufferPointer + 2)
                VertexData(VertexBufferPointer + 10) = VertexData(VertexBufferPointer + 1)
                VertexData(VertexBufferPointer + 11) = VertexData(VertexBufferPointer + 6)
                ' From here VertexBufferPointer-9 is the top-right corner (index 3), -6 the
                ' bottom-right (index 6) and -10 the bottom-left (index 2). All wall code below
                ' depends on these offsets.
                VertexBufferPointer += 12

                'Left, Right
                If X < MX Then
                    ' The right wall runs along this tile's right edge, between corners 3 and 6.
                    ' It always takes six vertices, even when both heights match.
                    ch = Map(X + 1, Y, MI).Chars(0) : W = MapHeight(X + 1, Y)
                    If ch = "3"c OrElse ch = "5"c Then
                        Transp = True
                    Else
                        Transp = False
                    End If
                    ' When the neighbour is not higher, the wall hangs from this tile's edge down
                    ' to W and keeps this tile's cell. Its lower corners take Tu = Q1, so the face
                    ' spans the cell's width.
                    If W <= zh Then
                        VertexData(VertexBufferPointer) = VertexData(VertexBufferPointer - 9)
                        VertexData(VertexBufferPointer + 1) = VertexData(VertexBufferPointer - 9) : VertexData(VertexBufferPointer + 1).Z = W : VertexData(VertexBufferPointer + 1).Tu = Q1
                        VertexData(VertexBufferPointer + 2) = VertexData(VertexBufferPointer - 6) : VertexData(VertexBufferPointer + 3) = VertexData(VertexBufferPointer - 6) : VertexData(VertexBufferPointer + 3).Z = W : VertexData(VertexBufferPointer + 3).Tu = Q1
                        VertexData(VertexBufferPointer + 4) = VertexData(VertexBufferPointer + 2) : VertexData(VertexBufferPointer + 5) = VertexData(VertexBufferPointer + 1)
                    Else
                        ' A higher neighbour textures the wall from its own cell Q2, Q3, split
                        ' with the same Mod 64 and \ 64 rule. The upper corners move to height W
                        ' and the lower ones stay on this tile's edge.
                        Q2 = (Convert.ToInt32(ch) Mod 64) * dTX * 2 : Q3 = (Convert.ToInt32(ch) \ 64) * dTY * 2
                        VertexData(VertexBufferPointer) = VertexData(VertexBufferPointer - 9) : VertexData(VertexBufferPointer).Tu = Q2 + dTX + dTX : VertexData(VertexBufferPointer).Tv = 0 + dTY * 4 * Ts + Q3
                        ' A '3' or '5' neighbour has its top edge raised by 2, so the wall corner
                        ' at Y*20 goes to W + 2 to meet it, while the corner at Y*20+20 stays at
                        ' W.
                        If Transp Then VertexData(VertexBufferPointer + 1) = VertexData(VertexBufferPointer - 9) : VertexData(VertexBufferPointer + 1).Z = W + 2 : VertexData(VertexBufferPointer + 1).Tu = Q2 : VertexData(VertexBufferPointer + 1).Tv = 0 + dTY * 4 * Ts + Q3 Else VertexData(VertexBufferPointer + 1) = VertexData(VertexBufferPointer - 9) : VertexData(VertexBufferPointer + 1).Z = W : VertexData(VertexBufferPointer + 1).Tu = Q2 : VertexData(VertexBufferPointer + 1).Tv = 0 + dTY * 4 * Ts + Q3
                        VertexData(VertexBufferPointer + 2) = VertexData(VertexBufferPointer - 6) : VertexData(VertexBufferPointer + 2).Tu = Q2 + dTX + dTX : VertexData(VertexBufferPointer + 2).Tv = dTY * 2 + dTY * 4 * Ts + Q3
                        VertexData(VertexBufferPointer + 3) = VertexData(VertexBufferPointer - 6) : VertexData(VertexBufferPointer + 3).Z = W : VertexData(VertexBufferPointer + 3).Tu = Q2 : VertexData(VertexBufferPointer + 3).Tv = dTY * 2 + dTY * 4 * Ts + Q3
                        VertexData(VertexBufferPointer + 4) = VertexData(VertexBufferPointer + 2) : VertexData(VertexBufferPointer + 5) = VertexData(VertexBufferPointer + 1)
                    End If
                    'Down, Up
                    If Y < MY Then
                        ' The bottom wall lies along corners 2 and 6, the edge shared with the
                        ' tile below. It fills indices 6 to 11, after the right wall's six.
                        ch = Map(X, Y + 1, MI).Chars(0) : W = MapHeight(X, Y + 1)
                        ' The lower tile's raised top edge lies on this shared edge, so its height
                        ' is lifted by 2 before comparing, and Z keeps the plain height. For
                        ' example, zh = 5 and a '3' below at height 4 gives W = 6, so that tile's
                        ' cell textures a wall rising from 5 to 6.
                        If ch = "3"c OrElse ch = "5"c Then
                            Z = W
                            W += 2
                        End If

                        ' A lower neighbour makes the wall hang from this edge down to W with this
                        ' tile's cell. The upper corners keep their bottom-of-cell Tv and the
                        ' lower ones get the cell's top Tv, so the face spans the cell's height.
                        If W < zh Then
                            VertexData(VertexBufferPointer + 6) = VertexData(VertexBufferPointer - 10)
                            VertexData(VertexBufferPointer + 7) = VertexData(VertexBufferPointer - 6)
                            VertexData(VertexBufferPointer + 8) = VertexData(VertexBufferPointer - 10) : VertexData(VertexBufferPointer + 8).Z = W : VertexData(VertexBufferPointer + 8).Tv = 0 + dTY * 4 * Ts + Q4 : VertexData(VertexBufferPointer + 8).Tu = Q1
                            VertexData(VertexBufferPointer + 9) = VertexData(VertexBufferPointer - 6) : VertexData(VertexBufferPointer + 9).Z = W : VertexData(VertexBufferPointer + 9).Tv = 0 + dTY * 4 * Ts + Q4 : VertexData(VertexBufferPointer + 9).Tu = Q1 + dTX + dTX
                            VertexData(VertexBufferPointer + 10) = VertexData(VertexBufferPointer + 8) : VertexData(VertexBufferPointer + 11) = VertexData(VertexBufferPointer + 7)
                        Else
                            ' Otherwise the lower tile's cell textures a face rising from this
                            ' tile's bottom edge to W. Equal heights also land here, since
                            ' bottom-edge corners are always at zh, giving a face with no height.
                            Q2 = (Convert.ToInt32(ch) Mod 64) * dTX * 2 : Q3 = (Convert.ToInt32(ch) \ 64) * dTY * 2
                            VertexData(VertexBufferPointer + 6) = VertexData(VertexBufferPointer - 10) : VertexData(VertexBufferPointer + 6).Tu = Q2 : VertexData(VertexBufferPointer + 6).Tv = dTY * 2 + dTY * 4 * Ts + Q3
                            VertexData(VertexBufferPointer + 7) = VertexData(VertexBufferPointer - 6) : VertexData(VertexBufferPointer + 7).Tu = Q2 + dTX + dTX : VertexData(VertexBufferPointer + 7).Tv = dTY * 2 + dTY * 4 * Ts + Q3
                            VertexData(VertexBufferPointer + 8) = VertexData(VertexBufferPointer - 10) : VertexData(VertexBufferPointer + 8).Z = W : VertexData(VertexBufferPointer + 8).Tv = 0 + dTY * 4 * Ts + Q3 : VertexData(VertexBufferPointer + 8).Tu = Q2
                            VertexData(VertexBufferPointer + 9) = VertexData(VertexBufferPointer - 6) : VertexData(VertexBufferPointer + 9).Z = W : VertexData(VertexBufferPointer + 9).Tv = 0 + dTY * 4 * Ts + Q3 : VertexData(VertexBufferPointer + 9).Tu = Q2 + dTX + dTX
                            VertexData(VertexBufferPointer + 10) = VertexData(VertexBufferPointer + 8) : VertexData(VertexBufferPointer + 11) = VertexData(VertexBufferPointer + 7)
                        End If
                        ' Puts back the unraised height saved in Z.
                        If ch = "3"c OrElse ch = "5"c Then W = Z
                        ' Steps past the right and bottom walls together.
                        VertexBufferPointer += 12
                    Else
                        ' On the last row only the right wall was written.
                        VertexBufferPointer += 6
                    End If
                ElseIf Y < MY Then
                    ' The last column has no right neighbour, so the bottom wall takes the first
                    ' six slots after the top, still reading corners at -10 and -6. As before, '3'
                    ' and '5' lift W by 2.
                    ch = Map(X, Y + 1, MI).Chars(0) : W = MapHeight(X, Y + 1)
                    If ch = "3"c OrElse ch = "5"c Then W += 2

                    ' Same two cases as the bottom wall above, but written at indices 0 to 5. The
                    ' tile at the last column and last row gets no wall at all.
                    If W < zh Then
                        VertexData(VertexBufferPointer) = VertexData(VertexBufferPointer - 10)
                        VertexData(VertexBufferPointer + 1) = VertexData(VertexBufferPointer - 6)
                        VertexData(VertexBufferPointer + 2) = VertexData(VertexBufferPointer - 10) : VertexData(VertexBufferPointer + 2).Z = W : VertexData(VertexBufferPointer + 2).Tv = 0 + dTY * 4 * Ts + Q4 : VertexData(VertexBufferPointer + 2).Tu = Q1
                        VertexData(VertexBufferPointer + 3) = VertexData(VertexBufferPointer - 6) : VertexData(VertexBufferPointer + 3).Z = W : VertexData(VertexBufferPointer + 3).Tv = 0 + dTY * 4 * Ts + Q4 : VertexData(VertexBufferPointer + 3).Tu = Q1 + dTX + dTX
                        VertexData(VertexBufferPointer + 4) = VertexData(VertexBufferPointer + 2) : VertexData(VertexBufferPointer + 5) = VertexData(VertexBufferPointer + 1)
                    Else
                        Q2 = (Convert.ToInt32(ch) Mod 64) * dTX * 2 : Q3 = (Convert.ToInt32(ch) \ 64) * dTY * 2
                        VertexData(VertexBufferPointer) = VertexData(VertexBufferPointer - 10) : VertexData(VertexBufferPointer).Tu = Q2 : VertexData(VertexBufferPointer).Tv = dTY * 2 + dTY * 4 * Ts + Q3
                        VertexData(VertexBufferPointer + 1) = VertexData(VertexBufferPointer - 6) : VertexData(VertexBufferPointer + 1).Tu = Q2 + dTX + dTX : VertexData(VertexBufferPointer + 1).Tv = dTY * 2 + dTY * 4 * Ts + Q3
                        VertexData(VertexBufferPointer + 2) = VertexData(VertexBufferPointer - 10) : VertexData(VertexBufferPointer + 2).Z = W : VertexData(VertexBufferPointer + 2).Tv = 0 + dTY * 4 * Ts + Q3 : VertexData(VertexBufferPointer + 2).Tu = Q2
                        VertexData(VertexBufferPointer + 3) = VertexData(VertexBufferPointer - 6) : VertexData(VertexBufferPointer + 3).Z = W : VertexData(VertexBufferPointer + 3).Tv = 0 + dTY * 4 * Ts + Q3 : VertexData(VertexBufferPointer + 3).Tu = Q2 + dTX + dTX
                        VertexData(VertexBufferPointer + 4) = VertexData(VertexBufferPointer + 2) : VertexData(VertexBufferPointer + 5) = VertexData(VertexBufferPointer + 1)
                    End If
                    VertexBufferPointer += 6
                End If

            Next X
        Next Y
        ' NormalizeTriangles gets the whole array and PrT only after every vertex is in place, and
        ' before Unlock.
        NormalizeTriangles(VertexData, PrT)
        vxbf.Unlock()
    End Sub

    ''' <summary>
    ''' Builds flat quads of six vertices each, as triangles (0,1,2) and (3,2,1), in a fixed order:
    ''' each lift, the player, each beast, then winds and stars only when their flags are set. The
    ''' count is 6*(LIFTSMAX+1) + 6 + 6*(BEASTSMAX+1), plus 6*(WINDSMAX+1) and 6*(STARSMAX+1) when
    ''' enabled. The buffer must therefore hold the total with both flags on.
    ''' </summary>
    Private Sub SetSpriteVertexBufferData(ByVal vxbf As VertexBuffer, ByVal D9 As Device)
        Dim VertexBufferPointer As Integer = 0
        Dim VertexData() As CustomVertex.PositionNormalTextured = vxbf.Lock(0, LockFlags.None)
        For z = 0 To LIFTSMAX
            ' Each lift is a 20 by 20 square at its stored position, one unit above SkiHigh,
            ' textured from u 0 to 1/16 and v 0.375 to 0.5.
            VertexData(VertexBufferPointer) = New CustomVertex.PositionNormalTextured(Skilift(z).X, Skilift(z).Y, 1 + SkiHigh(z), 0, 0, 1, 0, 0.375)
            VertexData(VertexBufferPointer + 1) = New CustomVertex.PositionNormalTextured(Skilift(z).X + 20, Skilift(z).Y, 1 + SkiHigh(z), 0, 0, 1, 1 / 16, 0.375)
            VertexData(VertexBufferPointer + 2) = New CustomVertex.PositionNormalTextured(Skilift(z).X, Skilift(z).Y + 20, 1 + SkiHigh(z), 0, 0, 1, 0, 1 / 2)
            VertexData(VertexBufferPointer + 3) = New CustomVertex.PositionNormalTextured(Skilift(z).X + 20, Skilift(z).Y + 20, 1 + SkiHigh(z), 0, 0, 1, 1 / 16, 1 / 2)
            ' Indices 4 and 5 repeat corners 2 and 1, so the second triangle (3,2,1) covers the
            ' other half of the square.
            VertexData(VertexBufferPointer + 4) = VertexData(VertexBufferPointer + 2)
            VertexData(VertexBufferPointer + 5) = VertexData(VertexBufferPointer + 1)
            VertexBufferPointer += 6
        Next z
        ' The player quad is 16 by 16. SDir picks a 1/16-wide column, so SDir = 3 maps u from 3/16
        ' to 4/16 within the top 1/8 of the sheet.
        VertexData(VertexBufferPointer) = New CustomVertex.PositionNormalTextured(Self.X, Self.Y, 1 + SHigh, 0, 0, 1, SDir / 16, 0)
        VertexData(VertexBufferPointer + 1) = New CustomVertex.PositionNormalTextured(Self.X + 16, Self.Y, 1 + SHigh, 0, 0, 1, (SDir + 1) / 16, 0)
        VertexData(VertexBufferPointer + 2) = New CustomVertex.PositionNormalTextured(Self.X, Self.Y + 16, 1 + SHigh, 0, 0, 1, SDir / 16, 1 / 8)
        VertexData(VertexBufferPointer + 3) = New CustomVertex.PositionNormalTextured(Self.X + 16, Self.Y + 16, 1 + SHigh, 0, 0, 1, (SDir + 1) / 16, 1 / 8)
        VertexData(VertexBufferPointer + 4) = VertexData(VertexBufferPointer + 2)
        VertexData(VertexBufferPointer + 5) = VertexData(VertexBufferPointer + 1)
        VertexBufferPointer += 6

        For z As Integer = 0 To BEASTSMAX
            ' Beasts share the column starting at u = 3/4, and BeastSet picks a 1/8-high row:
            ' BeastSet = 2 gives v from 0.25 to 0.375.
            VertexData(VertexBufferPointer) = New CustomVertex.PositionNormalTextured(Beasts(z).X, Beasts(z).Y, 1 + BeastHigh(z), 0, 0, 1, 3 / 4, 1 / 8 * BeastSet)
            VertexData(VertexBufferPointer + 1) = New CustomVertex.PositionNormalTextured(Beasts(z).X + 20, Beasts(z).Y, 1 + BeastHigh(z), 0, 0, 1, 3 / 4 + 1 / 16, 1 / 8 * BeastSet)
            VertexData(VertexBufferPointer + 2) = New CustomVertex.PositionNormalTextured(Beasts(z).X, Beasts(z).Y + 20, 1 + BeastHigh(z), 0, 0, 1, 3 / 4, 1 / 8 * (BeastSet + 1))
            VertexData(VertexBufferPointer + 3) = New CustomVertex.PositionNormalTextured(Beasts(z).X + 20, Beasts(z).Y + 20, 1 + BeastHigh(z), 0, 0, 1, 3 / 4 + 1 / 16, 1 / 8 * (BeastSet + 1))
            VertexData(VertexBufferPointer + 4) = VertexData(VertexBufferPointer + 2)
            VertexData(VertexBufferPointer + 5) = VertexData(VertexBufferPointer + 1)
            VertexBufferPointer += 6
        Next z

        If WindsEnabled Then
            For z As Integer = 0 To WINDSMAX
                ' Wind quads sit at height 20, with their top at y = 20*(Tick Mod 15) and their
                ' bottom at twice that. The quad therefore both moves and stretches over a 15-tick
                ' cycle: Tick Mod 15 = 3 gives y from 60 to 120, and 0 collapses it to a line.
                VertexData(VertexBufferPointer) = New CustomVertex.PositionNormalTextured(WindLeft(z), 20 * (Tick Mod 15), 20, 0, 0, 1, 0, 1 / 2)
                VertexData(VertexBufferPointer + 1) = New CustomVertex.PositionNormalTextured(WindLeft(z) + 20, 20 * (Tick Mod 15), 20, 0, 0, 1, 1 / 16, 1 / 2)
                VertexData(VertexBufferPointer + 2) = New CustomVertex.PositionNormalTextured(WindLeft(z), 20 * (Tick Mod 15) * 2, 20, 0, 0, 1, 0, 1 / 2 + 1 / 8)
                VertexData(VertexBufferPointer + 3) = New CustomVertex.PositionNormalTextured(WindLeft(z) + 20, 20 * (Tick Mod 15) * 2, 20, 0, 0, 1, 1 / 16, 1 / 2 + 1 / 8)
                VertexData(VertexBufferPointer + 4) = VertexData(VertexBufferPointer + 2)
                VertexData(VertexBufferPointer + 5) = VertexData(VertexBufferPointer + 1)
                VertexBufferPointer += 6
            Next z
        End If

        If ShowStars Then
            For z = 0 To STARSMAX
                ' Each star is a square of half-diagonal 14, centred 14 right and 14 down from its
                ' StarSplash position and turned by SAng. Corners 0 and 3 lie opposite along angle
                ' SAng, and corners 1 and 2 along the perpendicular. At SAng = 0 they fall at +X,
                ' +Y, -Y and -X from the centre, a diamond drawn at height 40.
                VertexData(VertexBufferPointer) = New CustomVertex.PositionNormalTextured(StarSplash(z).X + 14 + 14 * Cos(SAng(z)), StarSplash(z).Y + 14 - 14 * Sin(SAng(z)), 40, 0, 0, 1, 1 / 16, 1 / 2)
                VertexData(VertexBufferPointer + 1) = New CustomVertex.PositionNormalTextured(StarSplash(z).X + 14 + 14 * Sin(SAng(z)), StarSplash(z).Y + 14 + 14 * Cos(SAng(z)), 40, 0, 0, 1, 2 / 16, 1 / 2)
                VertexData(VertexBufferPointer + 2) = New CustomVertex.PositionNormalTextured(StarSplash(z).X + 14 - 14 * Sin(SAng(z)), StarSplash(z).Y + 14 - 14 * Cos(SAng(z)), 40, 0, 0, 1, 1 / 16, 1 / 2 + 1 / 8)
                VertexData(VertexBufferPointer + 3) = New CustomVertex.PositionNormalTextured(StarSplash(z).X + 14 - 14 * Cos(SAng(z)), StarSplash(z).Y + 14 + 14 * Sin(SAng(z)), 40, 0, 0, 1, 2 / 16, 1 / 2 + 1 / 8)
                VertexData(VertexBufferPointer + 4) = VertexData(VertexBufferPointer + 2)
                VertexData(VertexBufferPointer + 5) = VertexData(VertexBufferPointer + 1)
                VertexBufferPointer += 6
            Next z
        End If
        ' Same finishing step as the map: NormalizeTriangles on the full array, then Unlock.
        NormalizeTriangles(VertexData, PrT)
        vxbf.Unlock()
    End Sub

End Class
