Imports System.IO

Public Class ScoresTests
    <Fact>
    Public Sub LeaderboardListsFiltersAndClearsTheSavedScores()
        Using g As New Game()
            ' Player i scores i × 10, with even i on Hard and odd i on Easy.
            Dim lines = Enumerable.Range(1, 22).Select(Function(i) $"P{i},{i * 10},{i},1/{i}/2026,{If(i Mod 2 = 0, "Hard", "Easy")}").ToList()
            ' Old has no difficulty field and is expected as Normal, while Short, with only three
            ' fields, is expected not to be listed.
            lines.Add("Old,1000,5,1/1/2025")
            lines.Add("Short,5000,5")
            File.WriteAllLines("highscores.txt", lines)
            Dim listed As List(Of String) = Nothing, hard As List(Of String) = Nothing
            Dim kept As Boolean
            g.Inspect = Sub(f)
                            If Not TypeOf f Is HighScoresForm Then Return
                            Dim grid = Game.All(f).OfType(Of DataGridView)().Single()
                            Dim rows = Function() grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) $"{r.Cells(2).Value} {r.Cells(5).Value}").ToList()
                            listed = rows()
                            Game.All(f).OfType(Of ComboBox)().Single().SelectedItem = "Hard"
                            hard = rows()
                            ' Each queued reply answers the confirm box that the next click opens:
                            ' No keeps the file, and Yes deletes it.
                            g.Replies.Enqueue("No")
                            g.Control(Of Button)("Clear Scores", f).PerformClick()
                            kept = File.Exists("highscores.txt")
                            g.Replies.Enqueue("Yes")
                            g.Control(Of Button)("Clear Scores", f).PerformClick()
                        End Sub
            g.Press("Scores")

            ' Twenty rows are listed: Old's 1000, then 220 down to 40, so P1 to P3 fall off the
            ' bottom.
            Dim best = {"1000 Normal"}.Concat(Enumerable.Range(4, 19).Reverse().Select(Function(i) $"{i * 10} {If(i Mod 2 = 0, "Hard", "Easy")}"))
            Assert.Equal(best, listed)
            ' The Hard filter keeps the eleven even players, 220 down to 20, and drops Old's
            ' Normal entry.
            Assert.Equal(Enumerable.Range(1, 11).Reverse().Select(Function(i) $"{i * 20} Hard"), hard)
            Assert.True(kept)
            Assert.True(g.Saw("Confirm Clear: Are you sure"))
            Assert.False(File.Exists("highscores.txt"))
            Assert.True(g.Saw("High scores cleared!"))

            ' With the file gone, Scores shows a message instead of the leaderboard.
            g.Press("Scores")
            Assert.True(g.Saw("Leaderboard: No high scores yet!"))
        End Using
    End Sub
End Class
