''' <summary>
''' Plays short scenes on hand-built maps and checks how the player moves and how the world answers:
''' walls and water, scrolling, pickups, interaction, teleports, deaths, pushes, gates, lifts, the
''' status page, the camera, the flag roll and a save round trip. Game.Prepare takes an optional
''' world grid of map IDs and a set of maps made with Game.MapWith, and Game.Play then runs the test
''' body against the live game. Most tests begin with TestRunPaused, advance with Steps while a
''' movement action is held, and change fields through g.Do with Set and Call.
''' </summary>
Public Class PlayTests
    ''' <summary>
    ''' Takes alternating map IDs and row arrays, so it expects an even count; a later pair with the
    ''' same ID replaces the earlier one.
    ''' </summary>
    Private Shared Function Maps(ByVal ParamArray Pairs() As Object) As Dictionary(Of Integer, String())
        Dim d As New Dictionary(Of Integer, String())
        For i As Integer = 0 To Pairs.Length - 1 Step 2
            d(CInt(Pairs(i))) = CType(Pairs(i + 1), String())
        Next
        Return d
    End Function

    ''' <summary>A world on map 0 but for the screens given as (x, y, map).</summary>
    Private Shared Function World(ByVal ParamArray Screens() As Integer) As Integer(,)
        ' The grid is 17 by 17, indices 0 to 16; for example World(1, 2, 185) puts map 185 at
        ' screen (1, 2).
        Dim w(16, 16) As Integer
        For i As Integer = 0 To Screens.Length - 1 Step 3
            w(Screens(i), Screens(i + 1)) = Screens(i + 2)
        Next
        Return w
    End Function

    <Fact>
    Public Sub WallsStopThePlayerWaterStopsItWithoutARaftAndTheWalkKeyChangesThePace()
        ' Tiles are 20 pixels, so the player at (80, 420) stands on tile (4, 21); row 21 gets
        ' water at tile 8 and a wall at tile 12.
        Game.Prepare(Maps:=Maps(0, Game.MapWith(8, 21, "2", 12, 21, "1")))
        Game.Play(
            Sub(g)
                g.TestRunPaused()
                g.Hold("GoRight")
                g.Steps(30)
                ' Without the raft the player, 16 pixels wide, stops at 144 with its right side on
                ' 160, the water's left edge, although 30 steps would carry it much further.
                Assert.Equal(New Point(144, 420), g.Self())
                g.Do(Sub() g.Set("HasRaft", True))
                g.Steps(30)
                ' With the raft it crosses the water and stops at 224, again flush against the
                ' wall at 240.
                Assert.Equal(New Point(224, 420), g.Self())
                g.Place(80, 420)
                ' Z switches to walking: 8 steps move 8 pixels, 80 to 88, and a second Z restores
                ' 4 pixels a step, 88 to 120.
                g.Key(Keys.Z)
                g.Steps(8)
                Assert.Equal(New Point(88, 420), g.Self())
                g.Key(Keys.Z)
                g.Steps(8)
                Assert.Equal(New Point(120, 420), g.Self())
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub LeavingAtTheEdgeScrollsToTheNextMapAndAppliesItsProperties()
        ' Map 0 gets "0" at (39, 21) so the player can leave through the right edge; screen (1, 2)
        ' holds map 185 and (2, 2) map 128.
        Game.Prepare(World(1, 2, 185, 2, 2, 128), Maps(0, Game.MapWith(39, 21, "0"), 185, Game.MapWith(5, 3, "&", 12, 7, "&")))
        Game.Play(
            Sub(g)
                g.TestRunPaused()
                g.Place(776, 420)
                g.Hold("GoRight")
                ' Stepping past 776 enters Scroll mode; once Regular returns, the player has moved
                ' to x = 20 on screen (1, 2).
                g.Steps(1)
                Assert.Equal(Form1.DispModes.Scroll, g.Mode())
                g.WaitFor(Function() g.Mode() = Form1.DispModes.Regular, "the scroll to end")
                Assert.Equal(New Point(1, 2), g.Get("SGV"))
                Assert.Equal(New Point(20, 420), g.Self())
                Assert.Equal(185, g.Get("MapID"))
                ' Title line, music, depth mark and wind values all come from map 185 once the
                ' scroll ends.
                Assert.Equal("-------------------Incog Valley-------------------", g.Text(0))
                Assert.EndsWith("ecave.mid", CType(g.Get("Music"), Sonic3).Mfn)
                Assert.True(CBool(g.Get("HasDepth")))
                Assert.Equal(186, g.Get("DepthMark"))
                Assert.True(CBool(g.Get("WindsEnabled")))
                Assert.Equal({100, 240, -400, -400}, CType(g.Get("WindLeft"), Integer()))
                ' A map of a region with no depth or wind keeps none from the map before.
                g.Do(Sub()
                         g.Set("SGV", New Point(2, 2))
                         ' Calling MapApplyProperties after setting SGV applies the new screen's
                         ' properties without a scroll.
                         g.Call("MapApplyProperties")
                     End Sub)
                Assert.Equal({False, False}, {g.Get("HasDepth"), g.Get("WindsEnabled")})
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub PickupsCountUpAndAnSFlagSavesTheSlotWithItsSplit()
        ' Nine pickups fill tiles 5 to 13 of row 21, ending in SFlag 3.
        Game.Prepare(Maps:=Maps(0, Game.MapWith(5, 21, "!Red Key", 6, 21, "!Green Key", 7, 21, "!Blue Key", 8, 21, "!Raft", 9, 21, "!Pass",
                                                10, 21, "!Runio", 11, 21, "!CarModel", 12, 21, "!500", 13, 21, "!SFlag 3")))
        Game.Play(
            Sub(g)
                g.WaitFor(Function() g.Mode() = Form1.DispModes.MainMenu)
                ' Down, Enter, Enter loads slot 1 through the continue screen, so unlike a test
                ' run there is a file for the flag to save to.
                g.Key(Keys.Down) : g.Key(Keys.Enter) : g.Key(Keys.Enter)
                g.Down(Keys.Pause)
                g.Hold("GoRight")
                g.Steps(50, 1000)
                ' Each pickup adds one, "!500" adds 500 to the score, and SFlag 3 sets bit 2 of
                ' SFlagFlags, giving 4.
                Assert.Equal({1, 1, 1, 1, 1, 1, 500, 4}, {g.Get("RedKeys"), g.Get("GreenKeys"), g.Get("BlueKeys"), g.Get("Passes"), g.Get("RunioCount"), g.Get("CarModels"), g.Get("Score"), g.Get("SFlagFlags")})
                Assert.True(CBool(g.Get("HasRaft")))
                ' A taken pickup leaves a plain "0" cell, and its name shows as text.
                Assert.Equal("0", g.Cell(13, 21, 0))
                Assert.Equal("Found SFlag 3!", g.Text(0))
                ' TimeSplits counts from flag 1, so flag 3's split is entry 2.
                Dim Split As Integer = CType(g.Get("TimeSplits"), Integer())(2)
                Assert.InRange(Split, 1000, 1050)
                Dim Saved() As String = File.ReadAllLines(Path.Combine(Game.Folder, "S1.qls"))
                ' The save holds the flag bits at entry 11 and that split at entry 16 of the slot
                ' file.
                Assert.Equal("4", Saved(11))
                Assert.Equal(Split.ToString, Saved(16))
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub InteractReadsSignsFlipsSwitchesAndOpensPassesAndKeyDoors()
        Game.Prepare()
        Game.Play(
            Sub(g)
                g.TestRunPaused()
                ' The player stands on tile (5, 21); each Probes row is the tile in front for
                ' facings 0 to 3, which are left, up, right and down.
                Dim Probes(,) As Integer = {{4, 21}, {5, 20}, {6, 21}, {5, 22}}
                For Facing As Integer = 0 To 3
                    g.Place(100, 420, Facing)
                    g.SetCell(Probes(Facing, 0), Probes(Facing, 1), "?Sign " & Facing)
                    ' E shows the sign's text after its "?" whichever way the player faces.
                    g.Key(Keys.E)
                    Assert.Equal("Sign " & Facing, g.Text(0))
                    g.SetCell(Probes(Facing, 0), Probes(Facing, 1), "0")
                Next
                g.Place(100, 420, 2)
                g.SetCell(6, 21, "+")
                ' Facing right, E flips the switch between "+" and "-".
                g.Key(Keys.E)
                Assert.Equal("-", g.Cell(6, 21, 0))
                g.Key(Keys.E)
                Assert.Equal("+", g.Cell(6, 21, 0))
                For Each Door As String() In {New String() {"/", "Passes"}, New String() {"(", "RedKeys"}, New String() {")", "GreenKeys"}, New String() {"*", "BlueKeys"}}
                    g.SetCell(6, 21, Door(0))
                    ' Without the item E leaves the door alone; with one, a pass door opens to
                    ' "0", a key door to "-", and the item is used up.
                    g.Key(Keys.E)
                    Assert.Equal(Door(0), g.Cell(6, 21, 0))
                    g.Do(Sub() g.Set(Door(1), 1))
                    g.Key(Keys.E)
                    Assert.Equal(If(Door(0) = "/", "0", "-"), g.Cell(6, 21, 0))
                    Assert.Equal(0, g.Get(Door(1)))
                Next
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub TeleporterWarpStoneAndStairsMoveThePlayer()
        ' Screen (0, 2) holds map 8 with pads at tiles (2, 2) and (30, 20) and a stone at (10,
        ' 10); screens (2, 3), (3, 3) and (4, 4) hold maps 25, 26 and 72.
        Game.Prepare(World(0, 2, 8, 2, 3, 25, 3, 3, 26, 4, 4, 72),
                     Maps(8, Game.MapWith(10, 10, " ", 2, 2, "o", 30, 20, "o"), 25, Game.MapWith(10, 10, "<"), 72, Game.MapWith(5, 10, " ")))
        Game.Play(
            Sub(g)
                g.TestRunPaused()
                g.Place(36, 40)
                g.Hold("GoRight")
                g.Steps(1)
                ' Stepping onto the pad at (2, 2) lands the player on the other pad, tile (30, 20)
                ' being (600, 400), and sets a cooldown of 7, which the test zeroes before each
                ' later crossing.
                Assert.Equal(New Point(600, 400), g.Self())
                Assert.Equal(7, g.Get("TeleportCooldown"))
                g.Do(Sub() g.Set("TeleportCooldown", 0))
                g.Place(196, 200)
                g.Steps(1)
                ' The stone moves the player to screen (2, 3), map 25, and records (200, 200) on
                ' the screen it left as the save point.
                Assert.Equal(New Point(2, 3), g.Get("SGV"))
                Assert.Equal(25, g.Get("MapID"))
                Assert.Equal(24, g.Get("DepthMark"))
                Assert.Equal(7, g.Get("TeleportCooldown"))
                Assert.Equal(New Point(200, 200), g.Get("SavePointSelf"))
                Assert.Equal(New Point(0, 2), g.Get("SavePointSGV"))
                g.Do(Sub() g.Set("TeleportCooldown", 0))
                g.Place(196, 200)
                ' Map 25's "<" on the same tile takes the player on to map 26.
                g.Steps(1)
                Assert.Equal(26, g.Get("MapID"))
                Assert.Equal(7, g.Get("TeleportCooldown"))
                ' Map 72's stone trades one car model for one pass a crossing, though the player
                ' stands on it for two ticks.
                g.Do(Sub()
                         g.Set("SGV", New Point(4, 4))
                         g.Call("MapApplyProperties")
                         g.Set("CarModels", 3)
                         g.Set("TeleportCooldown", 0)
                     End Sub)
                g.Place(96, 200)
                g.Steps(4)
                Assert.Equal({2, 1}, {g.Get("CarModels"), g.Get("Passes")})
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub RestrictionTakesTheRaftAndACreviceFallKillsBackToItsSavePoint()
        ' Tile (10, 10) is the restriction and tile (20, 10), at x = 400, a ";" crevice.
        Game.Prepare(Maps:=Maps(0, Game.MapWith(10, 10, ChrW(18), 20, 10, ";")))
        Game.Play(
            Sub(g)
                g.TestRunPaused()
                g.Do(Sub() g.Set("HasRaft", True))
                g.Place(196, 200)
                g.Hold("GoRight")
                g.Steps(1)
                ' Crossing the restriction takes the raft, clears the tile and makes it the save
                ' point.
                Assert.False(CBool(g.Get("HasRaft")))
                Assert.Equal("0", g.Cell(10, 10, 0))
                Assert.Equal(New Point(200, 200), g.Get("SavePointSelf"))
                g.Place(396, 200)
                g.Steps(1)
                Assert.Equal(Form1.DispModes.Death, g.Mode())
                ' Releasing GoRight keeps the revived player from walking off the save point
                ' before its position is checked.
                g.Hold("GoRight", False)
                g.WaitFor(Function() g.Mode() = Form1.DispModes.Regular, "the death to end")
                Assert.Equal(New Point(200, 200), g.Self())
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub ConveyorsWindsAndTurnTilesPushThePlayer()
        ' Screen (0, 2) gets map 184 with tiles "x", "Z", "z" and "Y"; no movement is held, so any
        ' motion comes from the map.
        Game.Prepare(World(0, 2, 184), Maps(184, Game.MapWith(10, 10, "x", 10, 15, "Z", 10, 20, "z", 20, 20, "Y", 30, 2, "&")))
        Game.Play(
            Sub(g)
                g.TestRunPaused()
                g.Do(Sub() g.Set("HasRaft", True))
                g.Place(200, 200)
                g.Steps(1)
                ' Each case is one step with a 4-pixel push: "x" right, then down at (600, 100),
                ' "Z" up, "z" down, "Y" left.
                Assert.Equal(New Point(204, 200), g.Self())
                g.Place(600, 100)
                g.Steps(1)
                Assert.Equal(New Point(600, 104), g.Self())
                g.Place(200, 300, 1)
                g.Steps(1)
                Assert.Equal(New Point(200, 296), g.Self())
                g.Place(200, 400, 2)
                g.Steps(1)
                Assert.Equal(New Point(200, 404), g.Self())
                ' The "z" tile also turns the player to facing 3, down.
                Assert.Equal(3, g.Get("SDir"))
                g.Place(400, 400, 2)
                g.Steps(1)
                Assert.Equal(New Point(396, 400), g.Self())
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub GateSwitchSwapsGatesAndDoorsCycleAsThePlayerPasses()
        ' The switch "U" sits at tile (9, 10), just left of the player at (200, 200); "O" and "P"
        ' at (30, 5) and (31, 5) are the red gates.
        Game.Prepare(Maps:=Maps(0, Game.MapWith(9, 10, "U", 30, 5, "O", 31, 5, "P", 10, 15, "]")))
        Game.Play(
            Sub(g)
                g.TestRunPaused()
                g.Place(200, 200)
                g.Hold("GoLeft")
                g.Steps(1)
                Assert.Equal({"P", "O"}, {g.Cell(30, 5, 0), g.Cell(31, 5, 0)})
                ' After the swap the red state reads 102.
                Assert.Equal(102, CType(g.Get("OnRed"), Byte())(0))
                Dim Doors As New List(Of String)
                g.Place(224, 300)
                ' The door "]" at tile (10, 15) changes as the player passes: "\" going left, "["
                ' coming back right, then "2" on the next pass left.
                g.Steps(10)
                Doors.Add(g.Cell(10, 15, 0))
                g.Hold("GoLeft", False)
                g.Hold("GoRight")
                g.Steps(9)
                Doors.Add(g.Cell(10, 15, 0))
                g.Hold("GoRight", False)
                g.Hold("GoLeft")
                g.Steps(9)
                Doors.Add(g.Cell(10, 15, 0))
                Assert.Equal({"\", "[", "2"}, Doors)
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub LiftsCarryThePlayerAndBeastsAndTheRetryKeyKillBackToTheSavePoint()
        ' Screen (0, 2) holds map 83 and (1, 2) map 53, as Prepare supplies them with no maps
        ' given.
        Game.Prepare(World(0, 2, 83, 1, 2, 53))
        Game.Play(
            Sub(g)
                g.TestRunPaused()
                g.Steps(1, 0)
                g.Place(562, 62)
                g.Steps(1, 25)
                ' The lift carries the player 20 pixels, 62 to 82, and leaves SHigh at 4.
                Assert.Equal(New Point(562, 82), g.Self())
                Assert.Equal(4.0F, g.Get("SHigh"))
                g.Do(Sub()
                         g.Set("SGV", New Point(1, 2))
                         g.Call("MapApplyProperties")
                     End Sub)
                g.Place(242, 402)
                g.Steps(1, 0)
                ' Touching the beast on map 53 kills the player, who returns to (80, 420) on
                ' screen (0, 2), map 83, as no other save point was set.
                Assert.Equal(Form1.DispModes.Death, g.Mode())
                g.WaitFor(Function() g.Mode() = Form1.DispModes.Regular, "the death to end")
                Assert.Equal(New Point(80, 420), g.Self())
                Assert.Equal(New Point(0, 2), g.Get("SGV"))
                Assert.Equal(83, g.Get("MapID"))
                g.Place(300, 300)
                ' R kills the player on purpose, with the same return.
                g.Key(Keys.R)
                Assert.Equal(Form1.DispModes.Death, g.Mode())
                g.WaitFor(Function() g.Mode() = Form1.DispModes.Regular, "the death to end")
                Assert.Equal(New Point(80, 420), g.Self())
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub StatusPageShowsScoreKeysAndFlagsWithTheirSplits()
        Game.Prepare()
        Game.Play(
            Sub(g)
                g.TestRunPaused()
                g.Do(Sub()
                         ' Worked through: 500 of 16600 is 3.01%, shown as 3%; flags 5 is bits 0
                         ' and 2, so SFlags 1 and 3; splits count sixtieths of a second, so 250000
                         ' is 4166 seconds, 01:09:26, and 3600 is 00:01:00.
                         g.Set("Score", 500) : g.Set("RedKeys", 2) : g.Set("GreenKeys", 1) : g.Set("BlueKeys", 3) : g.Set("Passes", 4)
                         g.Set("SFlagFlags", 5) : g.Set("HasRaft", True)
                         CType(g.Get("TimeSplits"), Integer())(0) = 250000
                         CType(g.Get("TimeSplits"), Integer())(2) = 3600
                     End Sub)
                g.Key(Keys.Q)
                Assert.Equal("Score: 500/16600, 3%", g.Text(0))
                Assert.Equal("Red Keys: 2   Green Keys: 1", g.Text(1))
                Assert.Equal("Blue Keys: 3  Passes: 4", g.Text(2))
                Assert.Equal("SFlags: 1 3 ", g.Text(4))
                Assert.Equal("I am holding a raft.", g.Text(5))
                Assert.Equal("SF 1: 01:09:26 SF 3: 00:01:00 ", g.Text(6))
                ' The page fills 10 text lines.
                Assert.Equal(10, g.Get("CusLines"))
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub CameraSwitchClearTextAndPause()
        Game.Prepare()
        Game.Play(
            Sub(g)
                g.TestRunPaused()
                ' The test run starts paused, so this Pause resumes play, which the walk below
                ' needs.
                g.Key(Keys.Pause)
                g.Key(Keys.V)
                Assert.True(CBool(g.Get("ZenithMode")))
                ' Zenith mode moves the camera until it rests at (79, 421, 700) over the player at
                ' (80, 420).
                g.WaitFor(Function() g.Get("Camera").Equals(New Microsoft.DirectX.Vector3(79, 421, 700)), "the camera over the player")
                g.Key(Keys.Q)
                ' Q's status text starts a timer between 200 and 300; C runs it down to 0.
                Assert.InRange(CInt(g.Get("TextTimer")), 200, 300)
                g.Key(Keys.C)
                g.WaitFor(Function() CInt(g.Get("TextTimer")) = 0, "the text to clear")
                g.Down(Keys.Right)
                g.WaitFor(Function() g.Self().X > 100, "walking")
                g.Key(Keys.Pause)
                Dim Stopped As Point = g.Self()
                ' Once paused again, 10 passes leave the player where it stopped.
                g.Passes(10)
                Assert.Equal(Stopped, g.Self())
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub FlagRollMarksTheFlagsHeldAndNamesAWinnerOnlyWithAllTwelve()
        Game.Prepare(World(0, 2, 255), Maps(255, Game.MapWith(10, 10, " ")))
        Game.Play(
            Sub(g)
                g.TestRunPaused()
                ' 4095 has all twelve low bits set, one per SFlag, while 1 holds only the first.
                For Each Flags As Integer In {1, 4095}
                    g.Do(Sub()
                             g.Set("SFlagFlags", Flags)
                             ' A new approach to the stone, not the same crossing as the roll before.
                             g.Set("TeleportCooldown", 0)
                         End Sub)
                    ' Marks left by the previous roll are cleared, so each roll must set them
                    ' again.
                    g.SetCell(5, 6, "0")
                    g.SetCell(7, 6, "0")
                    g.Place(196, 200)
                    g.Hold("GoRight")
                    g.Steps(1)
                    Assert.Equal(Form1.DispModes.FlagRoll, g.Mode())
                    ' Flag 1's mark "'" goes on cell (5, 6) of map 255 while its name shows as
                    ' text.
                    g.WaitFor(Function() g.Cell(5, 6, 255) = "'", "the first flag's mark")
                    Assert.Equal("SFlag 1 of Alvadoro City Historical Ship", g.Text(0))
                    ' SecTick is pushed ahead to the second flag's turn, and later near the roll's
                    ' end; cell (7, 6) is marked only when flag 2 is held.
                    g.Do(Sub() g.Set("SecTick", 140))
                    g.WaitFor(Function() CInt(g.Get("SecTick")) > 150, "the second flag")
                    Assert.Equal(If(Flags = 1, "0", "'"), g.Cell(7, 6, 255))
                    g.Do(Sub() g.Set("SecTick", 1190))
                    g.WaitFor(Function() g.Mode() = Form1.DispModes.Regular, "the roll to end")
                    ' The winner line appears just when all twelve flags are held.
                    Assert.Equal(Flags = 4095, g.Text(0) = "You are the winner.")
                Next
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub SavedGameLoadsBackTheSameState()
        Game.Prepare()
        Game.Play(
            Sub(g)
                g.TestRunPaused()
                Dim FN As String = Path.Combine(Game.Folder, "round.qls")
                Dim Cells(,,) As String = CType(g.Get("Map"), String(,,))
                Dim Fields() As String = {"HasRaft", "RedKeys", "GreenKeys", "BlueKeys", "Passes", "RunioCount", "CarModels", "SFlagFlags", "Score", "Tick"}
                Dim Values() As Object = {True, 1, 2, 3, 4, 5, 6, 7, 8, 9}
                g.Do(Sub()
                         g.Set("Self", New Point(120, 140)) : g.Set("SGV", New Point(3, 4))
                         For i As Integer = 0 To Fields.Length - 1 : g.Set(Fields(i), Values(i)) : Next
                         For i As Integer = 0 To 11 : CType(g.Get("TimeSplits"), Integer())(i) = 100 + i : Next
                         ' Every cell of all 256 maps, 40 by 30, gets its own label so a restored
                         ' cell shows where it came from.
                         For m As Integer = 0 To 255 : For y As Integer = 0 To 29 : For x As Integer = 0 To 39
                                     Cells(x, y, m) = x & "," & y & "," & m
                                 Next : Next : Next
                         g.Call("SaveGame", FN)
                         g.Set("Self", New Point(0, 0)) : g.Set("SGV", New Point(0, 0))
                         ' Everything is then reset, HasRaft to False and the counts to 0, so
                         ' LoadGame must supply each value.
                         For i As Integer = 0 To Fields.Length - 1 : g.Set(Fields(i), If(i = 0, CObj(False), 0)) : Next
                         Array.Clear(CType(g.Get("TimeSplits"), Integer()), 0, 12)
                         For m As Integer = 0 To 255 : For y As Integer = 0 To 29 : For x As Integer = 0 To 39
                                     Cells(x, y, m) = "0"
                                 Next : Next : Next
                         g.Call("LoadGame", FN)
                         Assert.Equal(New Point(120, 140), g.Self())
                         Assert.Equal(New Point(3, 4), g.Get("SGV"))
                         For i As Integer = 0 To Fields.Length - 1 : Assert.Equal(Values(i), g.Get(Fields(i))) : Next
                         Assert.Equal(Enumerable.Range(100, 12).ToArray(), CType(g.Get("TimeSplits"), Integer()))
                     End Sub)
                Dim Restored As Integer
                For m As Integer = 0 To 255 : For y As Integer = 0 To 29 : For x As Integer = 0 To 39
                            If Cells(x, y, m) <> "0" Then
                                Assert.Equal(x & "," & y & "," & m, Cells(x, y, m))
                                Restored += 1
                            End If
                        Next : Next : Next
                ' Of the 307200 cells only 431 come back from the file, each with its own label;
                ' the rest stay "0".
                Assert.Equal(431, Restored)
                g.Quit()
            End Sub)
    End Sub
End Class
