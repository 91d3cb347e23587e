''' <summary>
''' Checks that clearing a level moves on to the next one, and that Reset returns the level,
''' treasures, labels and difficulty factor to their start. A helper clears a level at a chosen
''' second, then reads the rating from the Level Complete message and the factor from the Difficulty
''' label, so the tests can follow both as time passes.
''' </summary>
Public Class LevelTests
    <Fact>
    Public Sub ClearingALevelStartsTheNextUntilReset()
        Using g As New Game()
            Dim factor = g.Control(Of Label)("Difficulty")
            Assert.Equal("Difficulty x1.00", factor.Text)
            Assert.True(factor.Parent.ClientRectangle.Contains(factor.Bounds))
            g.Press("Bury")
            g.Fire("gameTimer", 5)
            g.ClearLevel()
            Assert.True(g.Saw("Level Complete: You cleared Level 1!" & vbCrLf & "Performance: Excellent (Speed & Efficiency)" & vbCrLf & "Next Level Difficulty: 1.25×"))
            Assert.Equal("Difficulty x1.25", factor.Text)
            Assert.True(g.Saw("Level 2 started!" & vbCrLf & "Find 6 treasures."))
            Assert.Equal(2, g.Field(Of Integer)("currentLevel"))
            Assert.Equal("Score: 4750", g.Text("Score"))
            Assert.Equal("Time: 5s", g.Text("Time"))

            g.Press("Reset")
            Assert.Equal("Difficulty x1.00", factor.Text)
            Assert.Equal(1, g.Field(Of Integer)("currentLevel"))
            Assert.Empty(g.Field(Of List(Of Point))("treasures"))
            For Each shown In {"Score: 0", "Time: 0s", "Clicks Left: 50", "Treasures: 0"}
                Assert.Equal(shown, g.Text(shown.Split(":"c)(0)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub RatingFollowsTheTimeAndTheFactorStaysWithinItsClamp()
        Using g As New Game()
            ' Each level ends with all 50 digs left (51 after level 1), so the rating rests on the
            ' seconds so far, here chosen just past each bound: 24/30 plus 0.408, then 30/59, 36/119
            ' and 42/141, plus 0.4.
            g.Press("Bury")
            Assert.Equal("Excellent (Speed & Efficiency) x1.25", ClearAt(g, 30))
            ' The expected factors match multiplying by 1.25, 1.15, 1.05 and then 0.9: 1.25 × 1.15
            ' ≈ 1.44, then × 1.05 ≈ 1.51, then × 0.9 ≈ 1.36.
            Assert.Equal("Good (Balanced) x1.44", ClearAt(g, 59))
            Assert.Equal("Fair x1.51", ClearAt(g, 119))
            Assert.Equal("Needs Improvement x1.36", ClearAt(g, 141))

            g.Press("Reset")
            g.Press("Bury")
            Assert.Equal("Needs Improvement x0.90", ClearAt(g, 100))
            Assert.Equal("Needs Improvement x0.81", ClearAt(g, 128))
            ' 0.81 × 0.9 would be 0.729, so the factor stops at 0.80.
            Assert.Equal("Needs Improvement x0.80", ClearAt(g, 201))

            g.Press("Reset")
            g.Press("Bury")
            For Each expected In {"x1.25", "x1.56", "x1.95", "x2.44"}
                Assert.EndsWith(expected, ClearAt(g, 0))
            Next
            Dim last As String = Nothing
            ' 2.44 × 1.25 would pass 3, so the factor stops at 2.50; it is read inside the Game
            ' Over dialog, before the game starts over.
            g.Inspect = Sub(f) If f.Text = "Game Over" Then last = g.Text("Difficulty")
            g.ClearLevel()
            Assert.Equal("Difficulty x2.50", last)
        End Using
    End Sub

    Private Shared Function ClearAt(g As Game, second As Integer) As String
        ' The count is only the seconds still missing, so the argument is an absolute second. At
        ' or below the clock's value the loop runs no times and fires nothing, which ClearAt(g, 0)
        ' relies on.
        g.Fire("gameTimer", second - g.Field(Of Integer)("elapsedSeconds"))
        g.ClearLevel()
        Dim message = g.Shown.Last(Function(s) s.StartsWith("Level Complete"))
        ' The line break before "Performance: " leaves an empty piece, so index 2 holds the
        ' rating, e.g. "Excellent (Speed & Efficiency)".
        Dim performance = message.Split({"Performance: ", vbCrLf}, StringSplitOptions.None)(2)
        Return performance & g.Text("Difficulty").Substring("Difficulty".Length)
    End Function
End Class
