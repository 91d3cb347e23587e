Imports System.Reflection

Public Class MapTests
    <Fact>
    Public Sub MapShowsTreasuresFindsAndDigsWhereTheyLieInTheDigArea()
        Using g As New Game()
            g.Press("Bury")
            g.Press("Map")
            Dim map = Application.OpenForms.OfType(Of MapForm)().Single()
            Dim area = g.Field(Of Panel)("_gameArea").ClientSize
            ' The map draws the dig area into this box, 10 pixels in from each edge. onMap scales
            ' a dig-area point into it: x 200 in a 400-wide area with a 300-wide box lands at 150
            ' + 10 = 160.
            Dim box As New Rectangle(10, 10, map.ClientSize.Width - 20, map.ClientSize.Height - 20)
            Dim onMap = Function(p As Point) New Point(CInt(p.X * box.Width / area.Width) + 10, CInt(p.Y * box.Height / area.Height) + 10)
            ' Points drawn clear of the other markers and of the legend in the box's lower right.
            Dim treasures = g.Field(Of List(Of Point))("treasures").ToList()
            Dim clear = Function(p As Point) p.X < box.Right - 110 OrElse p.Y < box.Bottom - 50
            ' A point counts only if it is clear of the legend and more than 30 map pixels, by x
            ' plus y distance, from every other treasure, so its pixel color can come from no
            ' other marker.
            Dim alone = Function(p As Point) clear(onMap(p)) AndAlso treasures.All(Function(t) t = p OrElse Math.Abs(onMap(t).X - onMap(p).X) + Math.Abs(onMap(t).Y - onMap(p).Y) > 30)
            Dim found = treasures.First(alone)
            Dim unfound = treasures.Last(alone)
            Dim miss = Enumerable.Range(1, 100).Select(Function(i) New Point(i * 37 Mod area.Width, i * 23 Mod area.Height)).First(Function(p) p.Y > 30 AndAlso alone(p))

            g.Dig(miss)
            ' Eight pixels below a treasure is still close enough to count as finding it.
            g.Dig(found + New Size(0, 8))
            Using picture As New Bitmap(map.ClientSize.Width, map.ClientSize.Height), canvas = Graphics.FromImage(picture)
                ' OnPaint is called onto a bitmap so the drawn pixels can be read back.
                GetType(MapForm).GetMethod("OnPaint", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(map, {New PaintEventArgs(canvas, map.ClientRectangle)})
                Assert.Equal(Color.Gold.ToArgb(), picture.GetPixel(onMap(unfound).X, onMap(unfound).Y).ToArgb())
                Assert.Equal(Color.LightGreen.ToArgb(), picture.GetPixel(onMap(found).X, onMap(found).Y).ToArgb())
                Assert.Equal(Color.Red.ToArgb(), picture.GetPixel(onMap(miss).X, onMap(miss).Y).ToArgb())
            End Using

            ' A second press is expected to bring back the same map window rather than open
            ' another.
            g.Press("Map")
            Assert.Same(map, Application.OpenForms.OfType(Of MapForm)().Single())
        End Using
    End Sub
End Class
