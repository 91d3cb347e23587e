Public Class LevelTests
    <Fact>
    Public Sub ClearingALevelShowsTheNextFactorUntilReset()
        Using g As New Game()
            Dim factor = g.Control(Of Label)("Difficulty")
            Assert.Equal("Difficulty x1.00", factor.Text)
            Assert.True(factor.Parent.ClientRectangle.Contains(factor.Bounds))
            g.Press("Bury")
            g.Fire("gameTimer", 5)
            g.ClearLevel()
            Assert.Equal("Difficulty x1.25", factor.Text)
            g.Press("Reset")
            Assert.Equal("Difficulty x1.00", factor.Text)
        End Using
    End Sub
End Class
