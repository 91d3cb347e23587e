' Shows a leaderboard dialog built from a comma-separated score file, with a difficulty filter and
' an optional highlight for one player's result. The constructor builds the controls and then
' calls LoadScores, which parses the file into allScores and hands off to ApplyFilter. The filter
' combo box re-runs ApplyFilter on every selection change. ApplyFilter sorts the filtered entries
' by score and fills up to twenty grid rows. When a shown row matches the highlighted player and
' score, it reveals the rank label and starts the timer that drives AnimateGlow, while ClearScores
' deletes the file and resets the same shared state.
Imports System.IO

Public Class HighScoresForm
    Private filePath As String
    ''' <summary>
    ''' Holds every parsed entry whatever the filter; ApplyFilter only reads it, so switching
    ''' difficulty never rereads the file.
    ''' </summary>
    Private allScores As New List(Of (Player As String, Score As Integer, Time As Integer, [Date] As String, Difficulty As String))

    Private dgv As DataGridView
    Private highlightPlayer As String
    ''' <summary>
    ''' Defaults to -1 from the constructor; a row is highlighted only when both this score and
    ''' highlightPlayer match it.
    ''' </summary>
    Private highlightScore As Integer
    Private lblRank As Label ' Shows player rank
    Private glowTimer As Timer
    ''' <summary>
    ''' Glow state: glowStep is the alpha of the label colour, glowIncreasing its direction,
    ''' glowTimeElapsed the milliseconds since the animation started; ApplyFilter resets all three
    ''' before each start.
    ''' </summary>
    Private glowStep As Integer = 0
    Private glowIncreasing As Boolean = True
    Private glowTimeElapsed As Integer = 0

    Private uiFont As New Font("Segoe UI", 12, FontStyle.Regular)
    Private uiLabelFont As New Font("Segoe UI", 13, FontStyle.Bold)

    Private cmbFilter As ComboBox


    Public Sub New(path As String, Optional player As String = "", Optional score As Integer = -1)
        InitializeComponent()
        filePath = path
        highlightPlayer = player
        highlightScore = score

        Me.Font = uiFont
        Me.Text = "🏆 High Scores"
        Me.Size = New Size(820, 546)

        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.Bisque
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' Rank label
        lblRank = New Label() With {
            .Font = uiLabelFont,
            .Dock = DockStyle.Top,
            .Height = 40,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.DarkSlateBlue,
            .Visible = False
            }
        ' The add order of the Top-docked controls decides how they stack vertically, so moving
        ' these Add calls rearranges the layout.
        Me.Controls.Add(lblRank)

        ' Glow animation timer
        glowTimer = New Timer() With {.Interval = 80}
        ' Each tick adds this 80 ms interval to glowTimeElapsed, which is how AnimateGlow knows
        ' when its 5000 ms run is over.
        AddHandler glowTimer.Tick, AddressOf AnimateGlow

        ' DataGridView
        dgv = New DataGridView() With {
            .Font = uiFont,
            .ColumnHeadersHeight = 28,
            .Dock = DockStyle.Top,
            .Height = 270,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .BackgroundColor = Color.White,
            .RowTemplate = New DataGridViewRow() With {.Height = 28}
        }

        ' Filter panel, created after dgv
        Dim panelFilter = New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 40,
            .Padding = New Padding(10, 5, 10, 5),
            .FlowDirection = FlowDirection.LeftToRight
        }

        Dim lblFilter As New Label() With {
            .Text = "Filter by Difficulty:",
            .Font = uiFont,
            .AutoSize = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 5, 5, 0)
        }

        cmbFilter = New ComboBox() With {
            .Font = uiFont,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 150
        }
        cmbFilter.Items.AddRange(New String() {"All", "Easy", "Normal", "Hard", "Expert"})
        ' Set before the handler is attached, so this does not fire ApplyFilter before the grid
        ' columns exist; ApplyFilter also relies on SelectedItem never being Nothing.
        cmbFilter.SelectedIndex = 0
        AddHandler cmbFilter.SelectedIndexChanged, AddressOf FilterChanged

        panelFilter.Controls.Add(lblFilter)
        panelFilter.Controls.Add(cmbFilter)
        Me.Controls.Add(panelFilter)


        ' Columns
        dgv.Columns.Add("Rank", "#")
        dgv.Columns.Add("Player", "Player")
        dgv.Columns.Add("Score", "Score")
        dgv.Columns.Add("Time", "Time (s)")
        dgv.Columns.Add("Date", "Date")
        dgv.Columns.Add("Difficulty", "Difficulty")
        Me.Controls.Add(dgv)

        ' Button panel
        Dim btnPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .Height = 55,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(10)
        }

        Dim btnClose As New Button() With {.Text = "Close", .Width = 80, .AutoSize = True}
        AddHandler btnClose.Click, Sub() Me.Close()

        Dim btnClearScores As New Button() With {.Text = "Clear Scores", .Width = 100, .AutoSize = True}
        AddHandler btnClearScores.Click, AddressOf ClearScores

        btnPanel.Controls.Add(btnClose)
        btnPanel.Controls.Add(btnClearScores)
        Me.Controls.Add(btnPanel)

        ' Runs last because loading fills dgv and reads cmbFilter, lblRank and glowTimer, which
        ' must all exist by now.
        LoadScores()
    End Sub

    Private Sub LoadScores()
        dgv.Rows.Clear()
        allScores.Clear()

        ' With no file the grid stays empty and ApplyFilter is never reached, so the rank label
        ' stays hidden.
        If Not IO.File.Exists(filePath) Then
            MessageBox.Show("No high scores yet!", "Leaderboard")
            Return
        End If

        Dim lines = IO.File.ReadAllLines(filePath)

        For Each line In lines
            Dim parts = line.Split(","c)

            ' Expect 5 fields: Player, Score, Time, Date, Difficulty
            If parts.Length >= 5 Then
                Dim score As Integer
                Dim timeTaken As Integer
                ' A non-numeric field leaves the value at 0, so the line is still loaded rather
                ' than skipped.
                Integer.TryParse(parts(1), score)
                Integer.TryParse(parts(2), timeTaken)

                allScores.Add((parts(0), score, timeTaken, parts(3), parts(4)))

            ElseIf parts.Length = 4 Then
                ' Backward compatibility for older data (missing difficulty)
                Dim score As Integer
                Dim timeTaken As Integer
                Integer.TryParse(parts(1), score)
                Integer.TryParse(parts(2), timeTaken)

                ' Older four-field lines are filed under Normal, so they show with the All and
                ' Normal filters.
                allScores.Add((parts(0), score, timeTaken, parts(3), "Normal"))
            End If
        Next

        ApplyFilter()
    End Sub

    Private Sub FilterChanged(sender As Object, e As EventArgs)
        ApplyFilter()
    End Sub

    Private Sub ApplyFilter()
        dgv.Rows.Clear()

        If allScores.Count = 0 Then Return

        Dim selectedFilter As String = cmbFilter.SelectedItem.ToString()

        ' With All selected this is the same list as allScores; OrderByDescending then builds a
        ' new list, so allScores keeps its file order.
        Dim filtered = allScores

        ' Filter logic
        If selectedFilter <> "All" Then
            ' Case-insensitive, so a file value of "hard" still matches the Hard filter.
            filtered = allScores.Where(Function(x) x.Difficulty.Equals(selectedFilter, StringComparison.OrdinalIgnoreCase)).ToList()
        End If

        ' Sort and then render
        Dim sorted = filtered.OrderByDescending(Function(x) x.Score).ToList()

        Dim highlightRank As Integer = 0
        ' Counts every filtered entry, not just the twenty shown, e.g. 35 Hard entries give "out
        ' of 35".
        Dim totalPlayers As Integer = sorted.Count

        ' Caps the grid at twenty rows; with 5 entries i runs 0 to 4, and with none the bound is
        ' -1 and the loop is skipped.
        For i = 0 To Math.Min(sorted.Count - 1, 19)
            Dim rank = i + 1
            Dim nameDisplay = sorted(i).Player
            Select Case i
                Case 0 : nameDisplay = "🥇 " & nameDisplay
                Case 1 : nameDisplay = "🥈 " & nameDisplay
                Case 2 : nameDisplay = "🥉 " & nameDisplay
            End Select

            Dim rowIndex = dgv.Rows.Add(rank.ToString(), nameDisplay, sorted(i).Score, sorted(i).Time, sorted(i).Date, sorted(i).Difficulty)
            Dim row = dgv.Rows(rowIndex)

            Select Case i
                Case 0 : row.DefaultCellStyle.BackColor = Color.Gold
                Case 1 : row.DefaultCellStyle.BackColor = Color.Silver
                Case 2 : row.DefaultCellStyle.BackColor = Color.FromArgb(205, 127, 50)
                Case Else : row.DefaultCellStyle.BackColor = Color.Beige
            End Select

            ' Checked after the medal colour, so a matching top-three row still turns green; if
            ' several rows match, highlightRank ends as the lowest of them, and a match below
            ' twentieth place is never found.
            If String.Equals(sorted(i).Player, highlightPlayer, StringComparison.OrdinalIgnoreCase) AndAlso
           sorted(i).Score = highlightScore Then
                row.DefaultCellStyle.BackColor = Color.LightGreen
                row.DefaultCellStyle.Font = New Font(dgv.Font, FontStyle.Bold)
                dgv.FirstDisplayedScrollingRowIndex = rowIndex
                highlightRank = rank
            End If
        Next

        ' Show rank
        If highlightRank > 0 Then
            lblRank.Text = $"🏅 You ranked #{highlightRank} out of {totalPlayers} ({cmbFilter.SelectedItem}) players!"
            lblRank.Visible = True
            ' Resetting here restarts the full five-second pulse on every filter change that still
            ' shows the player.
            glowStep = 0
            glowIncreasing = True
            glowTimeElapsed = 0
            glowTimer.Start()
        Else
            lblRank.Visible = False
            glowTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Pulses the label's alpha by 15 per tick: from 0 it climbs 15, 30 … 255 over 17 ticks, then
    ''' swings between 100 and 255. Tick 63 (5040 ms) stops it and restores the opaque colour.
    ''' </summary>
    Private Sub AnimateGlow(sender As Object, e As EventArgs)
        glowTimeElapsed += glowTimer.Interval
        If glowTimeElapsed >= 5000 Then
            glowTimer.Stop()
            lblRank.ForeColor = Color.DarkSlateBlue
            Return
        End If

        If glowIncreasing Then
            glowStep += 15
            ' Clamping keeps the alpha inside Color.FromArgb's 0–255 range; an overshoot such as
            ' 100 + 165 = 265 becomes 255.
            If glowStep >= 255 Then glowStep = 255 : glowIncreasing = False
        Else
            glowStep -= 15
            If glowStep <= 100 Then glowStep = 100 : glowIncreasing = True
        End If

        lblRank.ForeColor = Color.FromArgb(glowStep, Color.DarkSlateBlue)
    End Sub

    Private Sub ClearScores(sender As Object, e As EventArgs)
        If Not IO.File.Exists(filePath) Then
            MessageBox.Show("No scores to clear.", "Clear Scores")
            Return
        End If

        Dim result = MessageBox.Show("Are you sure you want to clear all high scores?", "Confirm Clear", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

        ' Delete runs first inside the Try, so if it throws, the loaded scores and grid are left
        ' as they were.
        If result = DialogResult.Yes Then
            Try
                IO.File.Delete(filePath)
                allScores.Clear()
                dgv.Rows.Clear()
                lblRank.Visible = False
                glowTimer.Stop()
                MessageBox.Show("High scores cleared!", "Done")
            Catch ex As Exception
                MessageBox.Show("Failed to clear scores: " & ex.Message)
            End Try
        End If
    End Sub
End Class
