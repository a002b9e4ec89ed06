''' <summary>
''' Drives the running game through its menus with simulated keys and checks the resulting mode,
''' cursor, screen text and save files. Each test calls Game.Prepare and then Game.Play, and the
''' body waits for the main menu or for slot S4 to exist before it presses anything. Slot files S1
''' to S4 with the .qls extension sit in Game.Folder. Slot builds their path so a test can read,
''' edit or delete a slot behind the game's back.
''' </summary>
Public Class MenuTests
    Private Shared Function Slot(ByVal N As Integer) As String
        Return Path.Combine(Game.Folder, "S" & N & ".qls")
    End Function

    <Fact>
    Public Sub MainMenuMarkerStopsAtBothEndsAndEnterPicksEachRow()
        Game.Prepare()
        Game.Play(
            Sub(g)
                g.WaitFor(Function() g.Mode() = Form1.DispModes.MainMenu)
                ' Up on the top row leaves the cursor at 0, and three Downs from there stop at row
                ' 2, so the marker clamps at both ends of a three-row menu.
                g.Key(Keys.Up)
                Assert.Equal(0, g.Get("Cursorloc"))
                g.Key(Keys.Down) : g.Key(Keys.Down) : g.Key(Keys.Down)
                Assert.Equal(2, g.Get("Cursorloc"))
                ' Waiting for the marker on text row 4 lets the redraw catch up before Enter opens
                ' the controls page.
                g.WaitFor(Function() g.Text(4) = "        * CONTROLS")
                g.Key(Keys.Enter)
                Assert.Equal(Form1.DispModes.ControlSetup, g.Mode())
                ' Seven Downs reach the last row of the controls page, which goes back; the cursor
                ' is still on row 2 there, so one Up then selects the continue screen.
                For i As Integer = 1 To 7 : g.Key(Keys.Down) : Next
                g.Key(Keys.Enter)
                Assert.Equal(Form1.DispModes.MainMenu, g.Mode())
                g.Key(Keys.Up)
                g.Key(Keys.Enter)
                Assert.Equal(Form1.DispModes.ContinueScreen, g.Mode())
                ' Five Downs reach that screen's last row, which also returns to the main menu.
                For i As Integer = 1 To 5 : g.Key(Keys.Down) : Next
                g.Key(Keys.Enter)
                Assert.Equal(Form1.DispModes.MainMenu, g.Mode())
                g.Key(Keys.Up)
                ' Right on the top row also leaves the menu for play.
                g.Key(Keys.Right)
                Assert.Equal(Form1.DispModes.Regular, g.Mode())
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub TestRunPlaysWithNoFileToSaveTo()
        Game.Prepare(Maps:=New Dictionary(Of Integer, String()) From {{0, Game.MapWith(5, 21, "!SFlag 1")}})
        Game.Play(
            Sub(g)
                g.WaitFor(Function() File.Exists(Slot(4)))
                ' S1 was written at start, so its write time is taken here and must not change
                ' after the flag is picked up.
                Dim Written As DateTime = File.GetLastWriteTime(Slot(1))
                g.TestRunPaused()
                Assert.Equal(Form1.DispModes.Regular, g.Mode())
                ' A test run has no file name, so the flag below is counted but nothing is saved:
                ' S1 keeps its time and no fifth .qls appears.
                Assert.Equal("", g.Get("Filename"))
                g.Hold("GoRight")
                g.Steps(3)
                Assert.Equal(1, g.Get("SFlagFlags"))
                Assert.Equal(Written, File.GetLastWriteTime(Slot(1)))
                Assert.Equal(4, Directory.GetFiles(Game.Folder, "*.qls").Length)
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub LoadScreenLoadsASlotDeleteBacksItUpAndTheLastRowGoesBack()
        Game.Prepare()
        Game.Play(
            Sub(g)
                g.WaitFor(Function() File.Exists(Slot(4)))
                Dim Two() As String = File.ReadAllLines(Slot(2))
                ' Entries 0 and 1 of a slot hold the position and entry 5 the red keys, as the
                ' checks after loading show; entry 6 of slot 3 is marked so its backup can be told
                ' from a fresh file.
                Two(0) = "200" : Two(1) = "300" : Two(5) = "3"
                File.WriteAllLines(Slot(2), Two)
                Dim Three() As String = File.ReadAllLines(Slot(3))
                Three(6) = "5"
                File.WriteAllLines(Slot(3), Three)

                g.Key(Keys.Down)
                g.Key(Keys.Enter)
                g.WaitFor(Function() g.Text(2).StartsWith("* FILE 1 "), "the slots listed")
                ' Each row shows the slot's last write time as yyyy MMM dd HH:mm.
                Assert.Equal("  FILE 2 " & File.GetLastWriteTime(Slot(2)).ToString("yyyy MMM dd HH:mm"), g.Text(3))
                g.Key(Keys.Down) : g.Key(Keys.Down)
                ' Delete on slot 3 copies its old contents to Deleted.qls and writes the slot
                ' afresh, which puts "0" back in the marked entry.
                g.Key(Keys.Delete)
                Assert.Equal(Three, File.ReadAllLines(Path.Combine(Game.Folder, "Deleted.qls")))
                Assert.Equal("0", File.ReadAllLines(Slot(3))(6))
                g.Key(Keys.Up)
                g.Key(Keys.Enter)
                Assert.Equal(Form1.DispModes.Regular, g.Mode())
                Assert.Equal(Slot(2).Replace("/", "\"), CStr(g.Get("Filename")).Replace("/", "\"))
                Assert.Equal(New Point(200, 300), g.Self())
                Assert.Equal(3, g.Get("RedKeys"))
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub LoadScreenShowsAMissingSlotAsEmptyAndDeleteOrEnterWritesItAfresh()
        Game.Prepare()
        Game.Play(
            Sub(g)
                g.WaitFor(Function() File.Exists(Slot(4)))
                File.Delete(Slot(3))
                File.Delete(Slot(4))
                g.Key(Keys.Down)
                g.Key(Keys.Enter)
                ' With slots 3 and 4 deleted, the list shows them as EMPTY rather than failing.
                g.WaitFor(Function() g.Text(5) = "  FILE 4 EMPTY", "the empty slots listed")
                Assert.Equal("  FILE 3 EMPTY", g.Text(4))
                g.Key(Keys.Down) : g.Key(Keys.Down)
                ' Delete on a missing slot creates it but has nothing to back up, so no
                ' Deleted.qls appears.
                g.Key(Keys.Delete)
                Assert.True(File.Exists(Slot(3)))
                Assert.False(File.Exists(Path.Combine(Game.Folder, "Deleted.qls")))
                g.Key(Keys.Down)
                ' Enter on missing slot 4 starts play at (80, 420), the position a fresh game
                ' starts from.
                g.Key(Keys.Enter)
                Assert.Equal(Form1.DispModes.Regular, g.Mode())
                Assert.Equal(New Point(80, 420), g.Self())
                g.Quit()
            End Sub)
    End Sub

    <Fact>
    Public Sub ControlsSwitchSchemeRebindAndAreReadBackAtTheNextStart()
        Game.Prepare()
        Game.Play(
            Sub(g)
                g.WaitFor(Function() g.Mode() = Form1.DispModes.MainMenu)
                g.Key(Keys.Down) : g.Key(Keys.Down) : g.Key(Keys.Enter)
                ' Enter on the first controls row toggles the movement keys between W, S, A, D and
                ' the arrows; three presses leave W, S, A, D.
                g.Key(Keys.Enter)
                Assert.Equal({Keys.W, Keys.S, Keys.A, Keys.D}, {g.Get("UpKey"), g.Get("DownKey"), g.Get("LeftKey"), g.Get("RightKey")})
                g.Key(Keys.Enter)
                Assert.Equal({Keys.Up, Keys.Down, Keys.Left, Keys.Right}, {g.Get("UpKey"), g.Get("DownKey"), g.Get("LeftKey"), g.Get("RightKey")})
                g.Key(Keys.Enter)
                g.Key(Keys.Down)
                ' Enter on row 1 waits for the next key, and F5 becomes the interact key.
                g.Key(Keys.Enter)
                g.Key(Keys.F5)
                Assert.Equal(Keys.F5, g.Get("InteractKey"))
                For i As Integer = 1 To 6 : g.Key(Keys.Down) : Next
                g.Key(Keys.Enter)
                Assert.Equal(Form1.DispModes.MainMenu, g.Mode())
                g.Quit()
            End Sub)
        ' After Quit, ctrls.txt holds one key name per line: the four movement keys, interact,
        ' then five more; the second Play starts afresh and must read them back.
        Assert.Equal({"W", "S", "A", "D", "F5", "C", "Z", "R", "Q", "V"}, File.ReadAllLines(Path.Combine(Game.Folder, "ctrls.txt")))
        Game.Play(
            Sub(g)
                Assert.Equal(Keys.F5, g.Get("InteractKey"))
                Assert.Equal(Keys.W, g.Get("UpKey"))
                g.Quit()
            End Sub)
    End Sub
End Class
