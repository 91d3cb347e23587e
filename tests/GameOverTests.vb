Imports System.IO

Public Class GameOverTests
    <Fact>
    Public Sub ClearingLevel5SavesAndRanksTheScoreThenStartsAgain()
        Using g As New Game()
            ' A seeded score of 999999 is above any this game can reach, so the new score is
            ' expected in second place out of two.
            File.WriteAllText("highscores.txt", "Zed,999999,1,1/1/2026,Hard" & vbLf)
            g.Choose("Hard")
            g.Press("Bury")
            ' Ten seconds fix the bonus term at CInt(4000 × e^−0.5) = 2426 and the saved third
            ' field at 10.
            g.Fire("gameTimer", 10)
            For level = 1 To 4
                g.ClearLevel()
            Next
            ' Three misses before the last find leave 36 + 3 = 39 of 40 digs, and the find adds
            ' 1200 - 10 × 10 points.
            Dim treasures = g.Field(Of List(Of Point))("treasures").ToList()
            ' Every treasure of level 5 but the last is found first, so the misses fall before the
            ' find that ends the game.
            For Each t In treasures.Take(treasures.Count - 1)
                g.Dig(t)
            Next
            For i = 1 To 3
                g.Dig(Game.Away)
            Next
            Dim expected = g.Field(Of Integer)("score") + 1100 + CInt(4000 * Math.Exp(-10 / 20)) + 39 * 50
            Dim leaderboard As New List(Of String)
            ' Inspect runs while the leaderboard dialog is still open, so its grid rows and rank
            ' label are read before Game closes it.
            g.Inspect = Sub(f)
                            If TypeOf f Is HighScoresForm Then
                                Dim rows = Game.All(f).OfType(Of DataGridView)().Single().Rows.Cast(Of DataGridViewRow)()
                                leaderboard.AddRange(rows.Select(Function(r) $"{r.Cells(1).Value} {r.Cells(2).Value} {r.DefaultCellStyle.BackColor.Name}"))
                                leaderboard.Add(Game.All(f).OfType(Of Label)().First(Function(l) l.Visible AndAlso l.Text.Contains("ranked")).Text)
                            End If
                        End Sub
            ' Fills the name prompt that opens after the final find.
            g.Replies.Enqueue("Ann")
            g.Dig(treasures.Last())

            Assert.True(g.Saw("Game Over: "))
            Dim saved = File.ReadAllLines("highscores.txt").Last().Split(","c)
            Assert.Equal({"Ann", CStr(expected), "10"}, saved.Take(3))
            Assert.Equal("Hard", saved(4))
            Assert.Equal($"🥈 Ann {expected} LightGreen", leaderboard(1))
            Assert.Contains("You ranked #2 out of 2 (All) players!", leaderboard.Last())
            Assert.True(g.Saw($"Congratulations!: Your Score: {expected}"))
            Assert.Equal(1, g.Field(Of Integer)("currentLevel"))
            Assert.Equal("Score: 0", g.Text("Score"))

            ' An empty reply blanks the name prompt, and the saved entry is then expected under
            ' the name Anonymous.
            g.Replies.Enqueue("")
            g.Press("Bury")
            For level = 1 To 5
                g.ClearLevel()
            Next
            Assert.StartsWith("Anonymous,", File.ReadAllLines("highscores.txt").Last())
        End Using
    End Sub
End Class
