' Draws a scaled overview of treasure positions, found treasures and player clicks inside a margin
' of the form. UpdateMap replaces the three point lists and the source rectangle, then Invalidate
' schedules OnPaint. OnPaint maps each point from the source rectangle's coordinates into the draw
' area. Until UpdateMap supplies a rectangle with a positive size, only a fallback message is
' painted.
Imports System.IO

Public Class MapForm
    Inherits Form

    ' Map state
    Private treasures As New List(Of Point)
    Private foundTreasurePoints As New List(Of Point)
    Private playerClicks As New List(Of Point)

    ' UI
    Private uiFont As New Font("Segoe UI", 12, FontStyle.Regular)
    Private treasureImages As New List(Of Image)
    Private rand As New Random()

    ' Map bounds info
    Private sourceMapRect As Rectangle = Rectangle.Empty

    ' Constructor
    Public Sub New()
        InitializeComponent()
        Me.Text = "Treasure Map"
        Me.Size = New Size(320, 260)
        Me.BackColor = Color.Beige
        Me.DoubleBuffered = True
        Me.Font = uiFont

        ' Optional treasure PNGs
        For Each f In {"coin.png", "gem.png", "chest.png"}
            ' Paths are relative to the working directory; missing files are skipped, and with
            ' none found, treasures are drawn as gold dots.
            If File.Exists(f) Then
                treasureImages.Add(Image.FromFile(f))
            End If
        Next
    End Sub

    ' Public method to update the map
    Public Sub UpdateMap(activeTreasures As List(Of Point),
                         foundTreasures As List(Of Point),
                         clickPoints As List(Of Point),
                         sourceRect As Rectangle)

        ' Nothing is replaced by an empty list so OnPaint can loop without null checks; the
        ' caller's list object itself is kept, so later changes to it show on the next repaint.
        treasures = If(activeTreasures, New List(Of Point))
        foundTreasurePoints = If(foundTreasures, New List(Of Point))
        playerClicks = If(clickPoints, New List(Of Point))
        sourceMapRect = sourceRect
        Invalidate()
    End Sub

    ' Main painting routine
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim g = e.Graphics
        g.Clear(Me.BackColor)

        If sourceMapRect = Rectangle.Empty OrElse sourceMapRect.Width <= 0 OrElse sourceMapRect.Height <= 0 _
        Then
            ' Draw fallback if the map bounds are invalid
            Using f As New Font("Segoe UI", 10, FontStyle.Italic)
                g.DrawString("Map unavailable (invalid map bounds).", f, Brushes.Black, 10, 10)
            End Using
            Return
        End If

        ' Drawing area with a margin
        Dim drawArea As New Rectangle(10, 10, ClientSize.Width - 20, ClientSize.Height - 20)
        If drawArea.Width <= 0 OrElse drawArea.Height <= 0 Then Return

        ' Calculate scale based on available space (not full ClientSize)
        Dim scaleX = drawArea.Width / sourceMapRect.Width
        Dim scaleY = drawArea.Height / sourceMapRect.Height
        Dim offsetX = drawArea.X
        Dim offsetY = drawArea.Y

        ' Helper to map from original map coordinates to form coordinates
        Dim map = Function(p As Point) As Point
                      ' E.g. source X 0, width 800, draw width 280: scale 0.35, so X 400 maps to
                      ' 140 + 10 = 150; CInt rounds half to even.
                      Dim x = CInt((p.X - sourceMapRect.X) * scaleX) + offsetX
                      Dim y = CInt((p.Y - sourceMapRect.Y) * scaleY) + offsetY
                      Return New Point(x, y)
                  End Function

        ' Draw map border
        g.DrawRectangle(Pens.Brown, drawArea)

        ' Draw active treasures
        For Each t In treasures
            Dim p = map(t)
            If treasureImages.Count > 0 Then
                Dim imgSize = 12
                ' The image is picked at random on every paint, so a treasure's icon can change
                ' whenever the form repaints.
                Dim img = treasureImages(rand.Next(treasureImages.Count))
                ' Centres the 12-pixel icon on the mapped point; the fallback dots below are
                ' centred the same way with 8 pixels.
                g.DrawImage(img, p.X - imgSize \ 2, p.Y - imgSize \ 2, imgSize, imgSize)
            Else
                g.FillEllipse(Brushes.Gold, p.X - 4, p.Y - 4, 8, 8)
                g.DrawEllipse(Pens.Brown, p.X - 4, p.Y - 4, 8, 8)
            End If
        Next

        ' Draw found treasures
        For Each found In foundTreasurePoints
            Dim p = map(found)
            g.FillEllipse(Brushes.LightGreen, p.X - 4, p.Y - 4, 8, 8)
            g.DrawEllipse(Pens.DarkGreen, p.X - 4, p.Y - 4, 8, 8)
        Next

        ' Draw player click markers
        Using pen As New Pen(Color.Red, 2)
            For Each clickPoint In playerClicks
                Dim p = map(clickPoint)
                ' Two 12-pixel diagonals form an X centred on the click.
                g.DrawLine(pen, p.X - 6, p.Y - 6, p.X + 6, p.Y + 6)
                g.DrawLine(pen, p.X + 6, p.Y - 6, p.X - 6, p.Y + 6)
            Next
        End Using

        ' Draw legend text
        Using f As New Font("Segoe UI", 8, FontStyle.Regular)
            ' Anchored 100 pixels in from the right and 40 up from the bottom of the draw area, so
            ' the legend follows form resizes.
            Dim legendX = drawArea.Right - 100
            Dim legendY = drawArea.Bottom - 40
            g.DrawString("Legend:", f, Brushes.Black, legendX, legendY)

            ' The legend always shows a gold dot for unfound treasures, even when image icons are
            ' used on the map.
            g.FillEllipse(Brushes.Gold, legendX + 45, legendY, 8, 8)
            g.DrawString("Unfound", f, Brushes.Black, legendX + 60, legendY - 2)

            g.FillEllipse(Brushes.LightGreen, legendX + 45, legendY + 12, 8, 8)
            g.DrawString("Found", f, Brushes.Black, legendX + 60, legendY + 10)

            g.DrawLine(Pens.Red, legendX + 47, legendY + 26, legendX + 55, legendY + 34)
            g.DrawString("Clicks", f, Brushes.Black, legendX + 60, legendY + 22)
        End Using
    End Sub
End Class
