''' <summary>
''' Checks single rules of the game on a hidden game that Game.Unshown builds from one map: wall
''' sides, gate swaps, the waves that move lifts and beasts, the ground mesh and map loading. Each
''' test calls the game's methods through g.Call and reads fields and cells back.
''' </summary>
Public Class RulesTests
    ''' <summary>Moves one step from (X, Y) through KeyPressHandling and returns where the player ends.</summary>
    Private Shared Function Moved(ByVal g As Game, ByVal X As Integer, ByVal Y As Integer, ByVal Direction As Integer) As Point
        ' Directions 0 to 3 are left, up, right and down; only the chosen one's flag is True.
        g.Set("Self", New Point(X, Y))
        g.Call("KeyPressHandling", Direction = 0, Direction = 1, Direction = 2, Direction = 3, True)
        Return g.Self()
    End Function

    <Fact>
    Public Sub WallSetsUndoOnlyMovesThatCrossATileEdgeIntoAWall()
        Dim g As Game = Game.Unshown(Game.MapWith(5, 10, "B", 15, 10, "A", 25, 10, "C"))
        ' "B" has a wall on its left side, "A" on its top side.
        Assert.Equal(New Point(84, 200), Moved(g, 84, 200, 2))
        Assert.Equal(New Point(104, 200), Moved(g, 100, 200, 2))
        ' From 100 the player is on "B" and moves right freely, but going left crosses the same
        ' wall.
        Assert.Equal(New Point(100, 200), Moved(g, 100, 200, 0))
        ' "A" at y = 200 likewise blocks a step down from 184 and a step up from 200.
        Assert.Equal(New Point(300, 184), Moved(g, 300, 184, 3))
        Assert.Equal(New Point(300, 200), Moved(g, 300, 200, 1))
        ' "C" blocks only as the upper of two rows the player straddles.
        Assert.Equal(New Point(488, 200), Moved(g, 484, 200, 2))
        Assert.Equal(New Point(484, 208), Moved(g, 484, 208, 2))
    End Sub

    <Fact>
    Public Sub SwapGatesTurnsOneColourOnAndPassesTheToggleToGatesOfAColourLeftAtTheSameState()
        Dim g As Game = Game.Unshown(Game.MapWith(1, 1, "O", 2, 1, "P", 3, 1, "Q", 4, 1, "R", 5, 1, "S", 6, 1, "T"))
        ' Blue and green start at states 1 and 2; after three swaps red is 2, green 101 and blue
        ' 102, and the red pair, swapped twice, is back in its first order.
        CType(g.Get("OnBlue"), Byte())(0) = 1
        CType(g.Get("OnGreen"), Byte())(0) = 2
        g.Call("SwapGates", "O"c, "P"c)
        Assert.Equal({"P", "O"}, {g.Cell(1, 1, 0), g.Cell(2, 1, 0)})
        g.Call("SwapGates", "Q"c, "R"c)
        g.Call("SwapGates", "S"c, "T"c)
        Assert.Equal({2, 101, 102}, {CType(g.Get("OnRed"), Byte())(0), CType(g.Get("OnGreen"), Byte())(0), CType(g.Get("OnBlue"), Byte())(0)})
        Assert.Equal({"O", "P", "R", "Q", "T", "S"}, Enumerable.Range(1, 6).Select(Function(x) g.Cell(x, 1, 0)))
    End Sub

    <Fact>
    Public Sub WavesThatMoveLiftsAndBeastsKeepTheirShapes()
        Dim g As Game = Game.Unshown(Game.PlainMap())
        Dim Wave = Function(Name As String, R As Single) CSng(g.Call(Name, R))
        ' HexagonWave rises from 0 to 2 by 1.5, holds, falls to 0 by 3.5 and is 0 below 0;
        ' TriangleWave runs from 1 at 0 to -1 at 1 and back to 1 at 2.
        Assert.Equal({0, 1, 2, 2, 1, 0, 0}, {0, 0.5F, 1.5F, 2, 2.5F, 3.5F, -0.5F}.Select(Function(R) Wave("HexagonWave", R)))
        Assert.Equal({1, 0.5F, -1, 0, 1}, {0, 0.25F, 1, 1.5F, 2}.Select(Function(R) Wave("TriangleWave", R)))
        Assert.Equal({0.5F, 1, 0.5F, 0}, {0.5F, 1, 2, 3}.Select(Function(R) Wave("ScaleneWave", R)))
        Assert.Equal({0.5F, 1, 0.5F, 0}, {0.5F, 1, 1.5F, 2.5F}.Select(Function(R) Wave("TripointWave", R)))
    End Sub

    <Fact>
    Public Sub RaisedGroundEndingARowDoesNotLiftABridgeStartingTheNext()
        Dim g As Game = Game.Unshown(Game.MapWith(39, 5, "3", 0, 6, "4"))
        Dim Buffer As New Microsoft.DirectX.Direct3D.VertexBuffer(GetType(Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured), 28380, Nothing,
                                                                  Microsoft.DirectX.Direct3D.Usage.WriteOnly, Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured.Format, Microsoft.DirectX.Direct3D.Pool.Managed)
        g.Call("SetMapVertexBufferData", Buffer, Nothing, 0)
        Dim Mesh() As Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured = Buffer.Lock(0, 0)
        ' A row holds 39 tiles of 24 vertices and a last one of 18; the "4" tile is at height 1.
        Assert.Equal({1.0F, 1.0F, 1.0F}, {Mesh(6 * 954).Z, Mesh(6 * 954 + 1).Z, Mesh(6 * 954 + 3).Z})
    End Sub

    <Fact>
    Public Sub LoadMapKeepsSignAndPickupTextUpToTheAtSign()
        Dim g As Game = Game.Unshown(Game.MapWith(1, 0, "?Hi there", 2, 0, "!Red Key", 3, 0, "x"))
        ' Cells (0, 0) and (39, 0) read "1" and (1, 1) reads "0" where nothing was set.
        Assert.Equal({"1", "?Hi there", "!Red Key", "x", "1"}, {g.Cell(0, 0, 0), g.Cell(1, 0, 0), g.Cell(2, 0, 0), g.Cell(3, 0, 0), g.Cell(39, 0, 0)})
        Assert.Equal("0", g.Cell(1, 1, 0))
    End Sub
End Class
