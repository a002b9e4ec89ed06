' Builds and draws the form's Direct3D frames. SetupFonts and SetupTimer fill locked vertex
' buffers with screen-space glyph quads cut from texture atlases. RenderRegular and RenderScroll
' set transforms and lights, then draw the map and sprite buffers. RenderRegular then draws the
' timer and text buffers with depth testing off, so they must be filled before it runs. The same
' file holds helpers for world matrices, primitive counts and flat face normals, plus loaders for
' the textures and a whitespace-separated grid of world indices.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Public Class Form1 : Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes one quad of 6 vertices per character, using a stride of 330 vertices (55 characters ×
    ''' 6) per line. The atlas is 16 columns by 8 rows, so code X maps to column X Mod 16 and row X
    ''' \ 16, and each cell is U = 1/16 wide and R = 1/8 tall. For example, "A" (65) is row 4,
    ''' column 1, giving u 0.0625–0.125 and v 0.5–0.625.
    ''' </summary>
    Private Sub SetupFonts(ByVal vxbf As Direct3D.VertexBuffer, ByVal D9 As Direct3D.Device)
        Dim X, Y, V, J As Integer
        Dim S, T, R, U As Single
        ' Each glyph cell is 16×16 pixels, and line J starts at y = 16J + 16, so the first line
        ' sits one cell below the top edge.
        S = 16
        T = 16
        R = 0.125F
        U = 0.0625F
        ' The locked array covers the whole buffer and stays locked until Unlock below, which has
        ' to happen before the buffer is drawn.
        Dim Vs() As CustomVertex.TransformedColoredTextured = vxbf.Lock(0, LockFlags.None)
        Dim temp As CustomVertex.TransformedColoredTextured
        For J = 0 To CusLines - 1
            ' Only 55 characters per line are written, which matches the 330 stride. For a shorter
            ' line, the later slots keep whatever vertices they held before this call.
            For V = 0 To Math.Min(54, CusText(J).Length - 1)
                X = Convert.ToInt32(CusText(J).Chars(V))
                Y = X \ 16
                X = X Mod 16
                If Dispmode = DispModes.MainMenu Then
                    ' Vertex order is top-left, top-right, bottom-left, bottom-right, then copies
                    ' of slots 2 and 1, which makes triangles (0,1,2) and (3,2,1). Colour darkens
                    ' from the top-left corner to the bottom-right corner, and each display mode
                    ' uses its own hue.
                    temp = New CustomVertex.TransformedColoredTextured(S * V, T * J + 16, 40, 1, &HFF00FF00, X / 16, Y / 8)
                    Vs(330 * J + 6 * V) = temp
                    temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), T * J + 16, 40, 1, &HFF00DD00, X / 16 + U, Y / 8)
                    Vs(330 * J + 6 * V + 1) = temp
                    temp = New CustomVertex.TransformedColoredTextured(S * V, T * (J + 1) + 16, 40, 1, &HFF00DD00, X / 16, Y / 8 + R)
                    Vs(330 * J + 6 * V + 2) = temp
                    temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), T * (J + 1) + 16, 40, 1, &HFF008800, X / 16 + U, Y / 8 + R)
                    Vs(330 * J + 6 * V + 3) = temp
                    Vs(330 * J + 6 * V + 4) = Vs(330 * J + 6 * V + 2)
                    Vs(330 * J + 6 * V + 5) = Vs(330 * J + 6 * V + 1)
                ElseIf Dispmode = DispModes.ContinueScreen Then
                    temp = New CustomVertex.TransformedColoredTextured(S * V, T * J + 16, 40, 1, &HFF00FFFF, X / 16, Y / 8)
                    Vs(330 * J + 6 * V) = temp
                    temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), T * J + 16, 40, 1, &HFF00DDDD, X / 16 + U, Y / 8)
                    Vs(330 * J + 6 * V + 1) = temp
                    temp = New CustomVertex.TransformedColoredTextured(S * V, T * (J + 1) + 16, 40, 1, &HFF00DDDD, X / 16, Y / 8 + R)
                    Vs(330 * J + 6 * V + 2) = temp
                    temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), T * (J + 1) + 16, 40, 1, &HFF008888, X / 16 + U, Y / 8 + R)
                    Vs(330 * J + 6 * V + 3) = temp
                    Vs(330 * J + 6 * V + 4) = Vs(330 * J + 6 * V + 2)
                    Vs(330 * J + 6 * V + 5) = Vs(330 * J + 6 * V + 1)
                ElseIf Dispmode = DispModes.ControlSetup Then
                    ' On the control screen, the text line two below the cursor index turns orange
                    ' while ModifyKey is set and Tick exceeds 20.
                    If (ModifyKey) AndAlso (Tick > 20) AndAlso (J - 2 = ControlCursorloc) Then
                        temp = New CustomVertex.TransformedColoredTextured(S * V, T * J + 16, 40, 1, &HFFFF8000, X / 16, Y / 8)
                        Vs(330 * J + 6 * V) = temp
                        temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), T * J + 16, 40, 1, &HFFDD7000, X / 16 + U, Y / 8)
                        Vs(330 * J + 6 * V + 1) = temp
                        temp = New CustomVertex.TransformedColoredTextured(S * V, T * (J + 1) + 16, 40, 1, &HFFDD7000, X / 16, Y / 8 + R)
                        Vs(330 * J + 6 * V + 2) = temp
                        temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), T * (J + 1) + 16, 40, 1, &HFF884400, X / 16 + U, Y / 8 + R)
                        Vs(330 * J + 6 * V + 3) = temp
                        Vs(330 * J + 6 * V + 4) = Vs(330 * J + 6 * V + 2)
                        Vs(330 * J + 6 * V + 5) = Vs(330 * J + 6 * V + 1)
                    Else
                        temp = New CustomVertex.TransformedColoredTextured(S * V, T * J + 16, 40, 1, &HFFFFFF00, X / 16, Y / 8)
                        Vs(330 * J + 6 * V) = temp
                        temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), T * J + 16, 40, 1, &HFFDDDD00, X / 16 + U, Y / 8)
                        Vs(330 * J + 6 * V + 1) = temp
                        temp = New CustomVertex.TransformedColoredTextured(S * V, T * (J + 1) + 16, 40, 1, &HFFDDDD00, X / 16, Y / 8 + R)
                        Vs(330 * J + 6 * V + 2) = temp
                        temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), T * (J + 1) + 16, 40, 1, &HFF888800, X / 16 + U, Y / 8 + R)
                        Vs(330 * J + 6 * V + 3) = temp
                        Vs(330 * J + 6 * V + 4) = Vs(330 * J + 6 * V + 2)
                        Vs(330 * J + 6 * V + 5) = Vs(330 * J + 6 * V + 1)
                    End If
                Else
                    temp = New CustomVertex.TransformedColoredTextured(S * V, T * J + 16, 40, 1, &HFFFFFFFF, X / 16, Y / 8)
                    Vs(330 * J + 6 * V) = temp
                    temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), T * J + 16, 40, 1, &HFFDDDDDD, X / 16 + U, Y / 8)
                    Vs(330 * J + 6 * V + 1) = temp
                    temp = New CustomVertex.TransformedColoredTextured(S * V, T * (J + 1) + 16, 40, 1, &HFFDDDDDD, X / 16, Y / 8 + R)
                    Vs(330 * J + 6 * V + 2) = temp
                    temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), T * (J + 1) + 16, 40, 1, &HFF888888, X / 16 + U, Y / 8 + R)
                    Vs(330 * J + 6 * V + 3) = temp
                    Vs(330 * J + 6 * V + 4) = Vs(330 * J + 6 * V + 2)
                    Vs(330 * J + 6 * V + 5) = Vs(330 * J + 6 * V + 1)
                End If
            Next

        Next
        vxbf.Unlock()
    End Sub

    ''' <summary>
    ''' Formats Tick as three two-digit fields divided by 216000, 3600 and 60, then lays out 8 quads
    ''' at y 0–16. For example, Tick = 7385 gives "00:02:03". Each field wraps at 60.
    ''' </summary>
    Private Sub SetupTimer(ByVal vxbf As Direct3D.VertexBuffer, ByVal D9 As Direct3D.Device)
        Dim X, V, J As Integer
        Dim S, T As Single
        Dim Time As String
        Time = ((Tick \ 216000) Mod 60).ToString("00") + ":" + _
               ((Tick \ 3600) Mod 60).ToString("00") + ":" + _
               ((Tick \ 60) Mod 60).ToString("00")
        S = 16
        T = 16

        Dim Vs() As CustomVertex.TransformedColoredTextured = vxbf.Lock(0, LockFlags.None)
        Dim temp As CustomVertex.TransformedColoredTextured
        J = 0
        For V = 0 To 7
            ' Positions 2 and 5 are always the separators in the "00:00:00" layout, so they take a
            ' fixed atlas cell instead of a digit cell.
            If (V = 2) OrElse (V = 5) Then
                ' The separator cell spans u 104/128 = 0.8125 to 108/128 = 0.84375 and v 0 to
                ' 16/256.
                temp = New CustomVertex.TransformedColoredTextured(S * V, 0, 0, 1, &HFFFFFFFF, &H68 / &H80, 0)
                Vs(J) = temp
                temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), 0, 0, 1, &HFFFFFFFF, &H6C / &H80, 0)
                Vs(J + 1) = temp
                temp = New CustomVertex.TransformedColoredTextured(S * V, T, 0, 1, &HFFFFFFFF, &H68 / &H80, T / &H100)
                Vs(J + 2) = temp
                temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), T, 0, 1, &HFFFFFFFF, &H6C / &H80, T / &H100)
                Vs(J + 3) = temp
                Vs(J + 4) = Vs(J + 2)
                Vs(J + 5) = Vs(J + 1)
            Else
                ' Subtracting 48 turns "0"–"9" into 0–9. Digit X spans u 0.5 + X/32 to 0.5 +
                ' (X+1)/32, so "3" covers 0.59375–0.625 and "9" ends at 0.8125, exactly where the
                ' separator cell begins.
                X = Convert.ToInt32(Time.Chars(V)) - 48
                temp = New CustomVertex.TransformedColoredTextured(S * V, 0, 0, 1, &HFFFFFFFF, 0.5F + X / 32, 0)
                Vs(J) = temp
                temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), 0, 0, 1, &HFFFFFFFF, 0.5F + (X + 1) / 32, 0)
                Vs(J + 1) = temp
                temp = New CustomVertex.TransformedColoredTextured(S * V, T, 0, 1, &HFFFFFFFF, 0.5F + X / 32, T / 256)
                Vs(J + 2) = temp
                temp = New CustomVertex.TransformedColoredTextured(S * (V + 1), T, 0, 1, &HFFFFFFFF, 0.5F + (X + 1) / 32, T / 256)
                Vs(J + 3) = temp
                Vs(J + 4) = Vs(J + 2)
                Vs(J + 5) = Vs(J + 1)
            End If
            ' Six vertices per position gives 48 vertices, which is the 16 triangles that
            ' RenderRegular draws from TimerBfr.
            J = J + 6
        Next
        vxbf.Unlock()
    End Sub

    ''' <summary>
    ''' Returns a height chosen by the first character of the map cell at (X, Y) on layer MapID. The
    ''' explicit zero list gives the same result as Case Else. An empty cell string would throw on
    ''' Chars(0).
    ''' </summary>
    Private Function MapHeight(ByVal X As Integer, ByVal Y As Integer) As Single
        Select Case Map(X, Y, MapID).Chars(0)
            Case "Y"c, "?"c 'in
                Return 8
            Case "P"c, "("c, ")"c, "*"c, "+"c, ","c, "/"c, "1"c, "$"c, "R"c, "T"c
                Return 32
            Case "2"c 'out
                Return -8
            Case "a"c, "b"c, "c"c, "d"c, "e"c, "f"c, "g"c, "h"c, "i"c, "j"c, "k"c, "l"c, "m"c, "n"c, "4"c
                Return 1
            Case ";"c
                Return -12
            Case "%"c, "'"c, "-"c, "."c, "0"c, "3"c, "5"c, "7"c, "8"c, "9"c, ":"c, "<"c, ">"c, "@"c, _
                 "B"c, "C"c, "D"c, "E"c, "F"c, "G"c, "H"c, "I"c, "J"c, "K"c, "L"c, "M"c, "N"c, "O"c, _
                 "Q"c, "S"c, "U"c, "W"c, "X"c, "Z"c, "\"c, "]"c, "^"c, "_"c, "`"c
                Return 0
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Cycles four map texture frames, moving to the next frame every 4 ticks. For example, Tick 13
    ''' gives 13 \ 4 = 3, then 3 Mod 4 = 3.
    ''' </summary>
    Private Sub RenderRegular() 'This sub needs further optimizations.
        Dim Texturenumber As Integer
        Texturenumber = (Tick \ 4) Mod 4
        D9.Clear(ClearFlags.ZBuffer Or ClearFlags.Target, Color.SeaGreen, 1, 0)
        D9.BeginScene()

        SetMatrices()

        D9.VertexFormat = CustomVertex.PositionNormalTextured.Format

        ' With depth on, DownVxB is drawn first under the depth world matrix. SetMatrices then
        ' restores the normal world matrix before the map and sprites are drawn over it.
        If HasDepth Then
            ApplyDepthMatrix()
            D9.Material = Wlppr
            D9.SetTexture(0, MapTx(Texturenumber))
            D9.SetStreamSource(0, DownVxB, 0)
            D9.DrawPrimitives(PrT, 0, NUMPRIMITIVESFORMAP)

            SetMatrices()
            D9.Material = Wlppr
            D9.SetTexture(0, MapTx(Texturenumber))
            D9.SetStreamSource(0, MapVxB, 0)
            D9.DrawPrimitives(PrT, 0, NUMPRIMITIVESFORMAP)

            D9.Material = Skin
            D9.SetTexture(0, SpriTx)
            D9.SetStreamSource(0, SpriVxB, 0)
            D9.DrawPrimitives(PrimitiveType.TriangleList, 0, NUMPRIMITIVESFORSPRITES)
        Else
            D9.Material = Wlppr
            D9.SetTexture(0, MapTx(Texturenumber))
            D9.SetStreamSource(0, MapVxB, 0)
            D9.DrawPrimitives(PrT, 0, GetPrimitiveCount(PrT, NUMVERTICESFORMAP))

            D9.Material = Skin
            D9.SetTexture(0, SpriTx)
            D9.SetStreamSource(0, SpriVxB, 0)
            ' With stars shown, only the first 48 sprite triangles (144 vertices) are drawn.
            If ShowStars Then
                D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 8 * 6)
            Else
                D9.DrawPrimitives(PrimitiveType.TriangleList, 0, NUMPRIMITIVESFORSPRITES)
            End If
        End If

        ' The overlay uses pre-transformed vertices. Turning the z-buffer off keeps the text on
        ' top of the 3D scene, and turning it back on before EndScene restores depth testing for
        ' the next frame.
        D9.Transform.World = Matrix.Identity
        D9.RenderState.ZBufferEnable = False
        D9.SetTexture(0, FontTx)
        D9.VertexFormat = CustomVertex.TransformedColoredTextured.Format


        D9.SetStreamSource(0, TimerBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2 * 8)

        ' TextTimer gates the text overlay, so TextBfr is drawn only while that counter is
        ' positive.
        If TextTimer > 0 Then
            D9.SetStreamSource(0, TextBfr, 0)
            ' Two triangles for each of a line's CHARACTERCOUNT glyphs.
            D9.DrawPrimitives(PrimitiveType.TriangleList, 0, (CusLines * CHARACTERCOUNT) << 1)
        End If

        D9.RenderState.ZBufferEnable = True
        D9.EndScene()
        D9.Present()
    End Sub

    ''' <summary>
    ''' Multiplies the cosine of X·PiHalf by the sine of Y·PiHalf. For example, X = 0 reduces it to
    ''' Sin(Y·PiHalf).
    ''' </summary>
    Private Function F(ByVal X As Single, ByVal Y As Single) As Single
        Return Convert.ToSingle(Math.Cos(X * PiHalf)) * Convert.ToSingle(Math.Sin(Y * PiHalf))
    End Function

    ''' <summary>
    ''' Loads every texture from the application's startup folder. Map and font images treat opaque
    ''' pure green as the colour key, and the sprite image treats opaque black as the key, so those
    ''' texels become transparent. A missing file makes TextureLoader throw.
    ''' </summary>
    Private Sub LoadTextures()
        Dim Str As String
        Str = Application.StartupPath
        Me.MapTx(0) = TextureLoader.FromFile(D9, Str + "\tst0.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.None, Filter.None, &HFF00FF00)
        Me.MapTx(1) = TextureLoader.FromFile(D9, Str + "\tst1.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.None, Filter.None, &HFF00FF00)
        Me.MapTx(2) = TextureLoader.FromFile(D9, Str + "\tst2.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.None, Filter.None, &HFF00FF00)
        Me.MapTx(3) = TextureLoader.FromFile(D9, Str + "\tst3.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.None, Filter.None, &HFF00FF00)
        Me.SpriTx = TextureLoader.FromFile(D9, Str + "\picme.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.None, Filter.None, &HFF000000)
        Me.FontTx = TextureLoader.FromFile(D9, Str + "\files\nofade.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.None, Filter.None, &HFF00FF00)
    End Sub

    ''' <summary>
    ''' Sets a perspective projection with field of view PiThird, aspect 1 and depth range 100–1000,
    ''' and a view built from the shared Camera, FocusPt and CamNormal fields. The world matrix
    ''' stretches y by 4/3 about the point (400,300). It translates to the origin, scales, then
    ''' translates back, in that order under row-vector multiplication. For example, (400,375)
    ''' becomes (0,75), then (0,100), then (400,400).
    ''' </summary>
    Private Sub SetMatrices()
        D9.Transform.Projection = Matrix.PerspectiveFovLH(PiThird, 1.0F, 100.0F, 1000.0F)
        D9.Transform.View = Matrix.LookAtLH(Camera, FocusPt, CamNormal)

        Dim Translation1, Translation2, ScaleFactor, M1 As Matrix
        Translation1 = Matrix.Translation(-400, -300, 0)
        Translation2 = Matrix.Translation(400, 300, 0)
        ScaleFactor = Matrix.Scaling(1, 4 / 3, 1)
        M1 = Matrix.Multiply(Matrix.Multiply(Translation1, ScaleFactor), Translation2)
        D9.Transform.World = M1
    End Sub

    ''' <summary>
    ''' Applies the same y stretch about (400,300), and also scales z by 1.5 and shifts it by −128.
    ''' For example, z = 10 becomes 15 and then −113, so the lower layer sits behind the main map.
    ''' </summary>
    Private Sub ApplyDepthMatrix()
        Dim Translation1, Translation2, ScaleFactor, M1 As Matrix
        Translation1 = Matrix.Translation(-400, -300, 0)
        Translation2 = Matrix.Translation(400, 300, -128)
        ScaleFactor = Matrix.Scaling(1, 4 / 3, 1.5)
        M1 = Matrix.Multiply(Matrix.Multiply(Translation1, ScaleFactor), Translation2)
        D9.Transform.World = M1
    End Sub

    ''' <summary>
    ''' Draws a fixed view for scrolling: the map with texture frame 0, then two PrT primitives read
    ''' from the sprite buffer starting 30 vertices in. The offset is given in bytes, which is why
    ''' it is multiplied by StrideSize.
    ''' </summary>
    Private Sub RenderScroll() 'This sub needs heavy optimization; holy moly.
        D9.Clear(ClearFlags.ZBuffer Or ClearFlags.Target, Color.Black, 1, 0)

        D9.VertexFormat = CustomVertex.PositionNormalTextured.Format
        D9.BeginScene()

        SetScrollMatrices()
        D9.Material = Wlppr
        D9.SetTexture(0, MapTx(0))
        D9.SetStreamSource(0, MapVxB, 0)
        D9.DrawPrimitives(PrT, 0, GetPrimitiveCount(PrT, NUMVERTICESFORMAP))

        D9.Material = Skin
        D9.SetTexture(0, SpriTx)
        ' The offset is 30 × StrideSize bytes, so the stream starts at vertex 30.
        D9.SetStreamSource(0, SpriVxB, 30 * CustomVertex.PositionNormalTextured.StrideSize)
        D9.DrawPrimitives(PrT, 0, 2)

        D9.EndScene()
        D9.Present()
    End Sub

    Private Sub Lighting()
        D9.Lights(0).Type = LightType.Point
        D9.Lights(0).Position = New Vector3(400, 300, LIGHTHEIGHT)
        D9.Lights(0).Range = 640
        D9.Lights(0).Diffuse = Color.White
        D9.Lights(0).Enabled = True
    End Sub

    ''' <summary>
    ''' Raises the light by 30 units per SecTick up to 25, and lowers it symmetrically from SecTick
    ''' 50. For example, SecTick 60 gives LIGHTHEIGHT + 450. For values 26–49 the position is not
    ''' set, so the light stays where the previous call left it.
    ''' </summary>
    Private Sub ScrollLighting()
        D9.Lights(0).Type = LightType.Point

        If SecTick <= 25 Then
            D9.Lights(0).Position = New Vector3(400, 300, LIGHTHEIGHT + 30.0F * SecTick)
        ElseIf SecTick >= 50 Then
            D9.Lights(0).Position = New Vector3(400, 300, LIGHTHEIGHT + 30.0F * (75 - SecTick))
        Else
            'No Illumination
        End If
        D9.Lights(0).Range = 640
        D9.Lights(0).Diffuse = Color.DarkGray
        D9.Lights(0).Enabled = True
    End Sub

    Private Sub SetScrollMatrices()
        D9.Transform.Projection = Matrix.PerspectiveFovLH(PiThird, 1.0F, 100.0F, 1000.0F)
        ' These writes change the shared Camera, FocusPt and CamNormal fields, so a later
        ' SetMatrices call uses this view unless something resets them. The up vector points along
        ' negative y.
        Camera = New Vector3(399, 301, 700)
        FocusPt = New Vector3(401, 299, -5)
        CamNormal = New Vector3(0, -1, 0)
        D9.Transform.View = Matrix.LookAtLH(Camera, FocusPt, CamNormal)

        Dim Translation1, Translation2 As Matrix, Scale As Matrix
        Translation1 = Matrix.Translation(-400, -300, 0)
        Translation2 = Matrix.Translation(400, 300, 0)
        Scale = Matrix.Scaling(1, 4 / 3, 1)
        D9.Transform.World = Matrix.Multiply(Matrix.Multiply(Translation1, Scale), Translation2)
    End Sub

    ''' <summary>
    ''' Converts a vertex count into the primitive count DrawPrimitives expects. For example, 300
    ''' vertices as a TriangleList gives 100 and as a TriangleStrip gives 298. A type not listed
    ''' returns the Integer default of 0.
    ''' </summary>
    Private Function GetPrimitiveCount(ByVal PrT As Direct3D.PrimitiveType, ByVal VertexNum As Integer) As Integer
        Select Case PrT
            Case Direct3D.PrimitiveType.LineList
                Return VertexNum \ 2
            Case Direct3D.PrimitiveType.LineStrip
                Return VertexNum - 1
            Case Direct3D.PrimitiveType.PointList
                Return VertexNum
            Case Direct3D.PrimitiveType.TriangleFan
                Return VertexNum - 2
            Case Direct3D.PrimitiveType.TriangleList
                Return VertexNum \ 3
            Case Direct3D.PrimitiveType.TriangleStrip
                Return VertexNum - 2
        End Select
    End Function

    ''' <summary>
    ''' Returns the unnormalised cross product (B−A)×(C−A). Swapping B and C reverses the winding
    ''' and flips the normal's direction.
    ''' </summary>
    Private Function GetNormal(ByVal A As Vector3, ByVal B As Vector3, ByVal C As Vector3) As Vector3
        Dim AB As Vector3
        Dim AC As Vector3
        AB = Vector3.Subtract(B, A)
        AC = Vector3.Subtract(C, A)
        Dim N As Vector3
        N = Vector3.Cross(AB, AC)
        Return N
    End Function

    ''' <summary>
    ''' Gives each triangle one flat normal, written in place into all three of its vertices. Only
    ''' TriangleList is handled, and other types leave the array unchanged. Stepping from index 2 by
    ''' 3 ignores one or two leftover vertices at the end.
    ''' </summary>
    Private Sub NormalizeTriangles(ByRef vs() As CustomVertex.PositionNormalTextured, ByVal PrT As Direct3D.PrimitiveType)
        If PrT = Direct3D.PrimitiveType.TriangleList Then
            Dim X As Integer
            For X = 2 To vs.GetUpperBound(0) Step 3
                Dim Norm As Vector3
                Norm = GetNormal(vs(X - 2).Position, vs(X - 1).Position, vs(X).Position)
                Norm.Normalize()
                vs(X - 2).Normal = Norm
                vs(X - 1).Normal = Norm
                vs(X).Normal = Norm
            Next

        End If
    End Sub

    ''' <summary>
    ''' Reads GY + 1 lines and splits each on single spaces, parsing the first GX + 1 tokens into
    ''' WorldMapIndex(column, row). Extra tokens are ignored. A short line, a missing line or
    ''' doubled spaces (which produce empty tokens) make the split or Integer.Parse throw.
    ''' </summary>
    Private Sub LoadWorld(ByVal FN As String)
        Dim Str As System.IO.StreamReader
        Dim s() As String
        Dim I, T, P As Integer
        Str = New System.IO.StreamReader(FN)
        For P = 0 To GY
            Dim line As String
            line = Str.ReadLine
            s = line.Split(New Char() {" "c})
            For T = 0 To GX
                line = s(T)
                I = Integer.Parse(line)
                WorldMapIndex(T, P) = I
            Next
            T = 0
        Next
        Str.Close()

    End Sub

End Class
