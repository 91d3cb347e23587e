<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs with parallelization off, because every test shares the saved user settings, the current
''' directory and the process's open forms.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartShowsTheGameWindow()
        Using g As New Game()
            Assert.True(g.Window.Visible)
            Assert.Equal("Treasure Hunt!", g.Window.Text)
            For Each b In {"Bury", "Reset", "Map", "Scores"}
                Assert.Equal(b, g.Control(Of Button)(b).Text)
            Next
            Dim list = Game.All(g.Window).OfType(Of ComboBox)().Single()
            Assert.Equal({"Easy", "Normal", "Hard", "Expert"}, list.Items.Cast(Of String)())
            ' With nothing saved, Normal is shown and applies.
            Assert.Equal("Normal", list.SelectedItem)
            ' Game.Text finds a label by the start of its text, so passing the full expected text
            ' checks the whole of it.
            For Each l In {"Time: 0s", "Score: 0", "Treasures: 0", "Clicks Left: 50", "Bonus: 4000"}
                Assert.Equal(l, g.Text(l))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ChosenDifficultyIsKeptForTheNextLaunch()
        ' Game clears the saved difficulty here, so this window starts on Normal before Hard is
        ' chosen.
        Using g As New Game()
            g.Choose("Hard")
            Assert.Equal("Clicks Left: 40", g.Text("Clicks Left"))
        End Using
        ' Read back from the saved file, as the next launch does.
        Game.UserSettings.Reload()
        Assert.Equal("Hard", Game.UserSettings("DifficultyLevel"))
        ' keepSettings keeps the saved Hard, so the new window should open on Hard with its 40
        ' digs.
        Using g As New Game(keepSettings:=True)
            Assert.Equal("Clicks Left: 40", g.Text("Clicks Left"))
            Assert.Equal("Hard", Game.All(g.Window).OfType(Of ComboBox)().Single().SelectedItem)
            g.Choose("Normal")
            Assert.Equal("Clicks Left: 50", g.Text("Clicks Left"))
        End Using
    End Sub
End Class
