''' <summary>
''' Start-up tests: each calls Game.Prepare, then runs the form through Game.Play or Game.PlayAlone
''' and drives it via g. One checks the main menu and the four slot files in Game.Folder before
''' pressing Escape twice; the others close the form or clear Map while the loop runs.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartShowsTheMenuWritesMissingSlotsAndEndsOnEscapeTwice()
        Game.Prepare()
        Game.Play(
            Sub(g)
                g.WaitFor(Function() g.Text(0) = "        --QUADRILL--", "the main menu")
                Assert.Equal(Form1.DispModes.MainMenu, g.Mode())
                Assert.Equal(5, g.Get("CusLines"))
                Assert.Equal("        * TEST RUN (DO NOT SAVE)", g.Text(2))
                Assert.Equal("          NEW/RESUME", g.Text(3))
                Assert.Equal("          CONTROLS", g.Text(4))
                For i As Integer = 1 To 4
                    Assert.True(File.Exists(Path.Combine(Game.Folder, "S" & i & ".qls")))
                Next
                ' A first Escape must leave Running true; only the second one, sent with Down,
                ' ends play.
                g.Key(Keys.Escape)
                Assert.True(CBool(g.Get("Running")))
                g.Down(Keys.Escape)
            End Sub)
    End Sub

    <Fact>
    Public Sub CloseRequestWhileTheLoopRunsEndsTheGame()
        Game.Prepare()
        Game.PlayAlone(Sub(g) g.Do(AddressOf g.Form.Close))
    End Sub

    <Fact>
    Public Sub AnErrorInTheLoopShowsItInTheTitleAndEndsTheGame()
        Game.Prepare()
        Dim Shown As Form1 = Nothing
        Game.PlayAlone(
            Sub(g)
                Shown = g.Form
                g.Do(Sub() g.Set("Map", Nothing))
            End Sub)
        Assert.StartsWith("Object reference not set", Shown.Text)
    End Sub
End Class
