' Reacts to the player entering a new map and sets up the Direct3D window. MapApplyProperties
' looks up MapID from the world grid and picks the area name, the Ts value, the music track and
' whether a lower map layer and winds are active. It builds that lower layer's vertex buffer when
' needed and frees the one it replaces, then shows the area name as a banner and records wind
' columns from the map cells. Form1_Closing coordinates shutdown with the game loop through the
' shared Running flag, and SetPresentParams fills in the presentation settings for the device.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Clearing Running on close lets the game loop end before the form is disposed. While the loop
    ''' runs, the close waits for the loop to end and close the form outside DoEvents, where Mono's
    ''' message loop sees it.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Cancel must read Running before it is cleared. If the two lines were swapped, the close
        ' would never be cancelled and the form could be disposed while the loop still draws.
        e.Cancel = Running
        Running = False
    End Sub

    Private Sub MapApplyProperties()
        ' MapID comes from WorldMapIndex at SGV's X and Y. Every later step keys on it: the Select
        ' below, the lower-layer choice and the cell scan through Map's third index.
        MapID = WorldMapIndex(SGV.X, SGV.Y)

        ' All WINDSMAX + 1 entries are reset, so any slot the cell scan at the end does not refill
        ' holds -400 rather than a column left over from the previous map.
        For w As Integer = 0 To WINDSMAX
            WindLeft(w) = -400
        Next
        ' Depth and wind start off, so that only the maps that have them turn them on.
        HasDepth = False
        WindsEnabled = False
        ' A lower layer built for an earlier map is released once a new one replaces it.
        Dim OldDownVxB As VertexBuffer = DownVxB

        ' A MapID outside 0 to 255 matches no case and keeps the previous AreaName and Ts.
        Select Case MapID


            ' Each case ends by calling PlayMusic only when Music.Mfn differs from the case's
            ' path. Moving between maps that share a track therefore skips the call.
            Case 0 To 8
                AreaName = "Initializa Field"
                Ts = 0
                If Not Music.Mfn = Application.StartupPath & "\adventure.mid" Then Music.PlayMusic(Application.StartupPath & "\adventure.mid")
            Case 9 To 21 ' Alvadoro/Caveis Mtns\ALVAcave
                AreaName = "Alvadoro City"
                Ts = 0
                ' Map 19 is the only map in this range with a lower layer, and it draws map 21
                ' beneath it.
                If MapID = 19 Then
                    HasDepth = True
                    DepthMark = 21
                    ' Every lower layer uses the same buffer shape: NUMVERTICESFORMAP vertices of
                    ' PositionNormalTextured in the managed pool, which Direct3D restores on its
                    ' own after a device reset. SetMapVertexBufferData then fills it from map
                    ' DepthMark on device D9.
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, _
                                   D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                Else
                    HasDepth = False
                End If
                If Not Music.Mfn = Application.StartupPath & "\alva.mid" Then Music.PlayMusic(Application.StartupPath & "\alva.mid")
            Case 22 To 27
                AreaName = "Cereal Forest"
                Ts = 9
                ' Map 25 lies over map 24, where its stairs and crevices lead, and shows it below.
                If MapID = 25 Then
                    HasDepth = True
                    DepthMark = 24
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, _
                                   D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                Else
                    HasDepth = False
                End If
                If Not Music.Mfn = Application.StartupPath & "\crforest.mid" Then Music.PlayMusic(Application.StartupPath & "\crforest.mid")

            Case 28 To 37 'Jungilitis \jun2cave rock;jungle
                AreaName = "Jungilitis, Large Tropical Jungle"
                Ts = 9
                If Not Music.Mfn = Application.StartupPath & "\jungilis2.mid" Then Music.PlayMusic(Application.StartupPath & "\jungilis2.mid")
            Case 38 To 39 'the Impasse \waste
                AreaName = "The Impasse"
                Ts = 8
                If Not Music.Mfn = Application.StartupPath & "\sornate.mid" Then Music.PlayMusic(Application.StartupPath & "\sornate.mid")
            Case 40 To 54 'Bucksla Port and Prison Dock \sea
                AreaName = "Backsla Port and Mauasom Prison-Maze"
                Ts = 4
                ' Only map 50 in the port range gets a lower layer, and that layer is map 47.
                If MapID = 50 Then
                    HasDepth = True
                    DepthMark = 47
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, _
                                   D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                Else
                    HasDepth = False
                End If
                If Not Music.Mfn = Application.StartupPath & "\seasine.mid" Then Music.PlayMusic(Application.StartupPath & "\seasine.mid")

            Case 55 To 66 'EntaeWorld2.jpg Town \toomachrooms
                AreaName = "Entae City"
                Ts = 10
                If Not Music.Mfn = Application.StartupPath & "\mocava.mid" Then Music.PlayMusic(Application.StartupPath & "\mocava.mid")
            ' Map 79 shares the settings of 67 to 75. Maps 76 to 78 keep the same name and music
            ' and differ only in Ts. The ranges do not overlap, so each MapID reaches at most one
            ' case.
            Case 67 To 75, 79 'armilage
                AreaName = "Sauraqia and Tunnel of the Plague"
                Ts = 11
                If Not Music.Mfn = Application.StartupPath & "\4sight.mid" Then Music.PlayMusic(Application.StartupPath & "\4sight.mid")
            Case 76 To 78 'Sauraqia Forest, \armilage
                AreaName = "Sauraqia and Tunnel of the Plague"
                Ts = 5
                If Not Music.Mfn = Application.StartupPath & "\4sight.mid" Then Music.PlayMusic(Application.StartupPath & "\4sight.mid")
            Case 80 To 95 'Wai Change Town \Double
                AreaName = "Wai Change City"
                Ts = 0
                If Not Music.Mfn = Application.StartupPath & "\double.mid" Then Music.PlayMusic(Application.StartupPath & "\double.mid")
            Case 96 To 101 'Shirle Eye Mtn Cataract \flash;cave-int; 256, 264-266, 270
                AreaName = "Shirle Eye Mountain Cataract"
                Ts = 10
                If Not Music.Mfn = Application.StartupPath & "\hasseen.mid" Then Music.PlayMusic(Application.StartupPath & "\hasseen.mid")
            Case 102 To 127 'Wont city \hasseen-towns; 112
                AreaName = "Wontikhau City"
                Ts = 4
                ' Maps 124 to 127 each draw the map ten below them, for example 124 over 114 and
                ' 127 over 117. Map 118 is paired with 109 instead.
                If MapID >= 124 And MapID <= 127 Then
                    HasDepth = True
                    DepthMark = MapID - 10
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, _
                                   D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                ElseIf MapID = 118 Then
                    HasDepth = True
                    DepthMark = 109
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, _
                                D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                Else
                    HasDepth = False
                End If
                If Not Music.Mfn = Application.StartupPath & "\lake.mid" Then Music.PlayMusic(Application.StartupPath & "\lake.mid")
            Case 128 To 134 'Repulz For \rocktunnel; 138-141
                AreaName = "Repulz Forest"
                Ts = 9
                If Not Music.Mfn = Application.StartupPath & "\galile.mid" Then Music.PlayMusic(Application.StartupPath & "\galile.mid")
            Case 135 To 149 'Protysc City
                AreaName = "City of Protycsureil"
                Ts = 11
                ' Only maps 148 and 149 turn winds on in this range. Each draws the map two below
                ' it, so 148 shows 146.
                If MapID = 148 Or MapID = 149 Then
                    WindsEnabled = True
                    HasDepth = True
                    DepthMark = MapID - 2
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, _
                                   D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                Else
                    HasDepth = False
                    WindsEnabled = False
                End If
                If Not Music.Mfn = Application.StartupPath & "\icebeach.mid" Then Music.PlayMusic(Application.StartupPath & "\icebeach.mid")
            Case 150 To 162 'Tallisilla Mnts in\sand; 152-155 paths
                AreaName = "Town of Idealwhile and the Pethrifield"
                Ts = 1
                If Not Music.Mfn = Application.StartupPath & "\sand.mid" Then Music.PlayMusic(Application.StartupPath & "\sand.mid")
            Case 163 To 169 'The Pethrified Town, sand, pits in the mtns specifics.
                AreaName = "Town of Idealwhile and the Pethrifield"
                Ts = 5
                If Not Music.Mfn = Application.StartupPath & "\sand.mid" Then Music.PlayMusic(Application.StartupPath & "\sand.mid")
            Case 170 To 183 'Victarialo Mnts \sand;cluttered
                AreaName = "Victarialo Mountain"
                Ts = 0
                ' Two different offsets apply here: 174 and 175 draw two maps below (174 shows
                ' 172), while 177 and 178 draw the next map up (177 shows 178).
                If MapID = 174 Or MapID = 175 Then
                    HasDepth = True
                    DepthMark = MapID - 2
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, _
                                   D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                ElseIf MapID = 177 Or MapID = 178 Then
                    HasDepth = True
                    DepthMark = MapID + 1
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, _
                                   D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                Else
                    HasDepth = False
                End If
                If Not Music.Mfn = Application.StartupPath & "\action2.mid" Then Music.PlayMusic(Application.StartupPath & "\action2.mid")
            Case 184 To 185 'sewers \sewer;cave;cave-rocks,waste.bmp 271-281 possibly also 185
                AreaName = "Incog Valley"
                ' Winds are on for both 184 and 185, and only 185 has a lower layer. Its DepthMark
                ' of 186 is the first map of the Incog Ravine case.
                WindsEnabled = True
                Ts = 0
                If MapID = 185 Then
                    HasDepth = True
                    DepthMark = 186
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, _
                                   D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                Else
                    HasDepth = False
                End If
                If Not Music.Mfn = Application.StartupPath & "\ecave.mid" Then Music.PlayMusic(Application.StartupPath & "\ecave.mid")
            Case 186 To 190 'Incog Ravine \cave
                AreaName = "Incog Ravine"
                WindsEnabled = False
                HasDepth = False
                Ts = 5
                If Not Music.Mfn = Application.StartupPath & "\ecave.mid" Then Music.PlayMusic(Application.StartupPath & "\ecave.mid")
            Case 191 To 194 'AufreuderJungle \jungle;stump1;219
                AreaName = "Aufreuder Jungle"
                Ts = 9
                If Not Music.Mfn = Application.StartupPath & "\naught.mid" Then Music.PlayMusic(Application.StartupPath & "\naught.mid")
            Case 195 To 197 'Aufreuder 'Z' to Naught Island
                AreaName = "Aufreuder Beach"
                Ts = 1
                If Not Music.Mfn = Application.StartupPath & "\naught.mid" Then Music.PlayMusic(Application.StartupPath & "\naught.mid")
            Case 198 To 210 'Basicilia Mining, \cave; 201; 205 -ice; 212-217 refinery;ice
                AreaName = "Basicilia Mining Town"
                Ts = 7
                If Not Music.Mfn = Application.StartupPath & "\blizz.mid" Then Music.PlayMusic(Application.StartupPath & "\blizz.mid")
            Case 211 To 226 'Cryolith ARC: 211, 219, 22-23, 26-27, 30-31, 
                AreaName = "Cryolith Canyon"
                Ts = 7
                ' Winds are on in both branches, so every map from 211 to 226 has winds. Only 219
                ' to 226 add a layer eight maps lower, for example 219 over 211 and 226 over 218.
                If MapID >= 219 And MapID <= 226 Then
                    HasDepth = True
                    WindsEnabled = True
                    DepthMark = MapID - 8
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, _
                                   D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                Else
                    HasDepth = False
                    WindsEnabled = True
                End If
                If Not Music.Mfn = Application.StartupPath & "\japja.mid" Then Music.PlayMusic(Application.StartupPath & "\japja.mid")
            Case 227 To 252 'Gato City: 228-9, 235-8, 247-50
                AreaName = "Concluzion Tunnel"
                Ts = 12
                WindsEnabled = True
                ' Winds are on for the whole range. Maps 236 to 252 draw the map nine below, for
                ' example 236 over 227 and 252 over 243, so the lowest layer is the range's first
                ' map.
                If MapID >= 236 And MapID <= 252 Then
                    HasDepth = True
                    DepthMark = MapID - 9
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, _
                                   D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                Else
                    HasDepth = False
                End If
                If Not Music.Mfn = Application.StartupPath & "\jbattle.mid" Then Music.PlayMusic(Application.StartupPath & "\jbattle.mid")
            Case 253 To 255 'New Jeff City \adventure.mid
                AreaName = "New Jeff City"
                Ts = 0
                WindsEnabled = False
                HasDepth = False
                If Not Music.Mfn = Application.StartupPath & "\adventure.mid" Then Music.PlayMusic(Application.StartupPath & "\adventure.mid")
        End Select
        ' The old buffer is disposed only when a case built a new one. If the new map has no lower
        ' layer, DownVxB still refers to the old buffer and it is kept, with HasDepth False.
        If OldDownVxB IsNot Nothing AndAlso OldDownVxB IsNot DownVxB Then OldDownVxB.Dispose()

        ' Both sides get (50 - length) \ 2 dashes. "Incog Ravine" has 12 characters and gets 19 on
        ' each side, 50 in total. "Repulz Forest" has 13 characters: 37 \ 2 gives 18, so the
        ' banner is 49 wide.
        CusText(0) = New String("-"c, (50 - AreaName.Length) \ 2) + AreaName + New String("-"c, (50 - AreaName.Length) \ 2)
        ' The banner is a single line, and TextTimer restarts at 300 on each map change.
        CusLines = 1
        TextTimer = 300
        ' SetupFonts runs after CusText(0) is set, on every map change, with the same TextBfr and
        ' D9.
        SetupFonts(TextBfr, D9)
        ' k starts at 0 because VB initialises Integer locals, and it counts the wind cells found
        ' so far.
        Dim i As Integer, j As Integer, k As Integer
        ' The scan goes row by row, columns inner, so WindLeft is filled in row-major order of the
        ' marked cells.
        For j = 0 To MY
            For i = 0 To MX
                ' A cell counts when its string starts with "&", so each cell must hold at least
                ' one character. The stored value is the column times 20, so column 3 gives 60.
                If Map(i, j, MapID).Chars(0) = "&" Then
                    WindLeft(k) = i * 20
                    k += 1
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' The settings are written into the caller's PresentParameters object, since the sub returns
    ''' nothing. The form is the device window, in windowed mode. Discard leaves the back buffer
    ''' undefined after each Present, and a 16-bit depth buffer is created with the device.
    ''' </summary>
    Private Sub SetPresentParams(ByVal PP As PresentParameters)
        PP.DeviceWindow = Me
        PP.Windowed = True
        PP.SwapEffect = SwapEffect.Discard
        PP.EnableAutoDepthStencil = True
        PP.AutoDepthStencilFormat = DepthFormat.D16

    End Sub

End Class
