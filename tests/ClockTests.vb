''' <summary>
''' Fires the game clock by hand, second by second, and checks the time label and the decaying
''' bonus, 4000 × e^(−seconds/20). It also checks that the bonus's flash and pulse timers start only
''' once the bonus falls under 1000, and that Reset stops them.
''' </summary>
Public Class ClockTests
    <Fact>
    Public Sub ClockCountsAndTheBonusFlashesAndPulsesUnder1000UntilReset()
        Using g As New Game()
            Dim flash = g.Field(Of Timer)("bonusFlashTimer")
            Dim pulse = g.Field(Of Timer)("bonusPulseTimer")
            g.Press("Bury")
            For seconds = 1 To 27
                g.Fire("gameTimer")
                Assert.Equal($"Time: {seconds}s", g.Text("Time"))
                Assert.Equal($"Bonus: {CInt(4000 * Math.Exp(-seconds / 20))}", g.Text("Bonus"))
            Next
            Assert.Equal("Bonus: 1037", g.Text("Bonus"))
            Assert.False(flash.Enabled Or pulse.Enabled)
            ' Second 28 gives 4000 × e^−1.4 ≈ 986.4, the first value under 1000, while second 27
            ' gave ≈ 1036.9.
            g.Fire("gameTimer")
            Assert.Equal("Bonus: 986", g.Text("Bonus"))
            Assert.True(flash.Enabled And pulse.Enabled)
            g.Fire("bonusFlashTimer")
            Dim bonus = g.Control(Of Label)("Bonus")
            Assert.False(bonus.Visible)
            g.Press("Reset")
            Assert.False(flash.Enabled Or pulse.Enabled)
            Assert.True(bonus.Visible)
        End Using
    End Sub
End Class
