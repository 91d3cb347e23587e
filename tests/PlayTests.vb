''' <summary>
''' Checks that Bury starts a level only when none is running, and how digs are spent. Each dig
''' costs one, and a find's points fall as the clock runs. A find gives digs back up to a cap, and
''' using the last dig ends the round and starts the game over.
''' </summary>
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
            ' A single start message shows that the second press did not start another level.
            Assert.Single(g.Shown, Function(s) s.Contains("started!"))
        End Using
    End Sub

    <Fact>
    Public Sub DigsAreUsedRewardedAndRunOut()
        Using g As New Game()
            ' Before Bury a dig is ignored and the 50 digs stay.
            g.Dig(Game.Away)
            Assert.Equal("Clicks Left: 50", g.Text("Clicks Left"))

            g.Press("Bury")
            ' Bury gives level 1 fifty-six digs, more than the cap that finds refill to.
            Assert.Equal("Clicks Left: 56", g.Text("Clicks Left"))
            g.Dig(Game.Away)
            Assert.Equal("Clicks Left: 55", g.Text("Clicks Left"))

            Dim treasures = g.Field(Of List(Of Point))("treasures").ToList()
            g.Fire("gameTimer", 30)
            g.Dig(treasures(0))
            Assert.True(g.Saw("You found a treasure! +700 points"))
            Assert.Equal("Score: 700", g.Text("Score"))
            ' Above the 50 of maxClicks, a find keeps the 54 digs left and takes none away.
            Assert.Equal("Clicks Left: 54", g.Text("Clicks Left"))
            Assert.Equal("Treasures: 4", g.Text("Treasures"))

            For i = 1 To 4
                g.Dig(Game.Away)
            Next
            ' 30 + 70 makes 100 seconds, and a find is now worth only 50 instead of 700.
            g.Fire("gameTimer", 70)
            g.Dig(treasures(1))
            Assert.True(g.Saw("You found a treasure! +50 points"))
            Assert.Equal("Score: 750", g.Text("Score"))
            ' 49 + 3 digs is capped at the 50 of maxClicks.
            Assert.Equal("Clicks Left: 50", g.Text("Clicks Left"))

            ' From 50, 49 misses leave one dig and no message; only the dig that uses up the last
            ' one ends the round.
            For i = 1 To 49
                g.Dig(Game.Away)
            Next
            Assert.False(g.Saw("No more digs left!"))
            g.Dig(Game.Away)
            Assert.True(g.Saw("Out of Clicks: No more digs left! Round over."))
            ' A lost round clears no level: the game starts over.
            Assert.False(g.Saw("Level Complete"))
            Assert.Equal(1, g.Field(Of Integer)("currentLevel"))
            Assert.Equal("Difficulty x1.00", g.Text("Difficulty"))
            Assert.Equal("Treasures: 0", g.Text("Treasures"))
        End Using
    End Sub
End Class
