Public Class PlayTests
    <Fact>
    Public Sub BuryStartsALevelOnlyWhenNoneIsPlayed()
        Using g As New Game()
            g.Press("Bury")
            Assert.True(g.Saw("Level 1 started!" & vbCrLf & "Find 5 treasures."))
            Assert.Equal("Treasures: 5", g.Text("Treasures"))
            Dim buried = g.Field(Of List(Of Point))("treasures").ToList()
            Dim digs = g.Text("Clicks Left")
            g.Press("Bury")
            Assert.True(g.Saw("You’re already playing!"))
            Assert.Equal(buried, g.Field(Of List(Of Point))("treasures"))
            Assert.Equal(digs, g.Text("Clicks Left"))
            Assert.Single(g.Shown, Function(s) s.Contains("started!"))
        End Using
    End Sub

    <Fact>
    Public Sub DigsAreUsedRewardedAndRunOut()
        Using g As New Game()
            g.Dig(Game.Away)
            Assert.Equal("Clicks Left: 30", g.Text("Clicks Left"))

            g.Press("Bury")
            Assert.Equal("Clicks Left: 33", g.Text("Clicks Left"))
            g.Dig(Game.Away)
            Assert.Equal("Clicks Left: 32", g.Text("Clicks Left"))

            Dim treasures = g.Field(Of List(Of Point))("treasures").ToList()
            g.Fire("gameTimer", 30)
            g.Dig(treasures(0))
            Assert.True(g.Saw("You found a treasure! +700 points"))
            Assert.Equal("Score: 700", g.Text("Score"))
            ' 31 + 3 digs is capped at the 30 of maxClicks.
            Assert.Equal("Clicks Left: 30", g.Text("Clicks Left"))
            Assert.Equal("Treasures: 4", g.Text("Treasures"))

            For i = 1 To 4
                g.Dig(Game.Away)
            Next
            g.Fire("gameTimer", 70)
            g.Dig(treasures(1))
            Assert.True(g.Saw("You found a treasure! +50 points"))
            Assert.Equal("Score: 750", g.Text("Score"))
            Assert.Equal("Clicks Left: 28", g.Text("Clicks Left"))

            For i = 1 To 27
                g.Dig(Game.Away)
            Next
            Assert.False(g.Saw("No more digs left!"))
            g.Dig(Game.Away)
            Assert.True(g.Saw("Out of Clicks: No more digs left! Round over."))
        End Using
    End Sub
End Class
