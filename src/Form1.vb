' Runs a click-to-dig treasure hunt on one form: BuryTreasure scatters hidden points over the play
' panel, GameArea_MouseClick spends a dig on each click and tests distances to those points, and
' EndGame rates the finished level, scales the next one and, after the last level, records a
' score. Shared fields carry the state between these steps: the treasure and found lists, the dig
' budget, the elapsed time and score for the whole run, and the adaptive difficulty factor. Four
' WinForms timers drive the clock, the bonus label's flash and pulse, and the expanding dig rings
' painted in GameArea_Paint. The Load handler must build the controls before anything reads or
' writes the labels or the difficulty combo box.
Imports System.IO
Imports System.Media
Imports System.Drawing.Drawing2D

Public Class Form1
    ' Game Variables
    Private hitRange As Integer = treasureRadius
    ''' <summary>
    ''' Size of the gold disc drawn for a found treasure that has no image; hitRange starts from it,
    ''' but SetDifficulty later replaces that hit radius.
    ''' </summary>
    Private Const treasureRadius As Integer = 10
    Private treasureCount As Integer = 5
    Private rand As New Random()
    ''' <summary>
    ''' Subset of treasures already dug up; a level is cleared when its count reaches
    ''' treasures.Count, and only these points are painted on the panel.
    ''' </summary>
    Private foundTreasures As New List(Of Point)()
    Private treasures As New List(Of Point)()
    ''' <summary>
    ''' Holds every click on the panel, including clicks made before any treasure is buried; painted
    ''' as shadow dots and sent to the map, and cleared on each bury and reset.
    ''' </summary>
    Private playerClickPoints As New List(Of Point)()
    ''' <summary>
    ''' Created lazily by ShowMap and created again once the user has closed it.
    ''' </summary>
    Private mapWindow As MapForm
    Private digSound As SoundPlayer
    Private foundSound As SoundPlayer
    Private shovelIcon As Image
    Private treasureImages As New List(Of Image)()
    ''' <summary>
    ''' Picks one image per treasure point at bury time so the same picture is drawn on each
    ''' repaint; keyed by Point, so two treasures at identical coordinates share one entry.
    ''' </summary>
    Private treasureImageAssignments As New Dictionary(Of Point, Image)()
    Private gameTimer As New Timer()
    Private bonusFlashTimer As New Timer()
    Private bonusPulseTimer As New Timer()
    Private digAnimationTimer As New Timer()
    ''' <summary>
    ''' Active dig rings: DigAnimation_Tick grows Radius and counts ticks in Step, and drops an
    ''' entry once Step passes 15.
    ''' </summary>
    Private digAnimations As New List(Of (Location As Point, Radius As Integer, [Step] As Integer))()

    ' Score/Difficulty Variables
    Private elapsedSeconds As Integer = 0
    Private score As Integer = 0
    Private basePoints As Integer = 1000
    Private currentDifficulty As String = "Normal"
    Private currentLevel As Integer = 1
    Private maxLevels As Integer = 5
    ''' <summary>
    ''' True from BuryTreasure until EndGame or ResetGame; it blocks burying a second set mid-level.
    ''' </summary>
    Private levelInProgress As Boolean = False

    ' Clicks Variables
    Private maxClicks As Integer = 30  ' Limited digs per round
    ''' <summary>
    ''' Dig budget for the current level; BuryTreasure sets it from maxClicks scaled by
    ''' levelDifficultyFactor, each counted click takes one, and a find gives some back.
    ''' </summary>
    Private remainingClicks As Integer = 30
    ''' <summary>
    ''' Multiplied after each cleared level according to performance and clamped to 0.8–2.5; it
    ''' scales the treasure count up and the dig budget down.
    ''' </summary>
    Private levelDifficultyFactor As Double = 1.0
    Private lastLevelPerformance As String = String.Empty

    ' UI Elements
    Private WithEvents gameArea As Panel
    Private lblTime As Label
    Private lblScore As Label
    Private lblLeft As Label
    Private lblClicks As Label
    Private lblBonus As Label
    Private cbDifficulty As ComboBox
    Private uiFont As Font = New Font("Segoe UI", 11, FontStyle.Regular)
    Private uiLabelFont As Font = New Font("Segoe UI", 12, FontStyle.Bold)

    ' High Score File
    Private highScoreFile As String = "highscores.txt"

    ' Bonus Animation State
    Private bonusFlashVisible As Boolean = True
    ''' <summary>
    ''' Alpha channel of the bonus label's pulsing red, swept between 100 and 255 by BonusPulse_Tick
    ''' and restarted at 150 each time the pulse begins.
    ''' </summary>
    Private bonusPulseStep As Integer = 150
    Private pulseIncreasing As Boolean = True
    ''' <summary>
    ''' Bonus value below which UpdateBonusDisplay starts the warning flash and pulse.
    ''' </summary>
    Private criticalBonusThreshold As Integer = 1000

    ''' <summary>
    ''' Order matters: ApplySavedSettings and UpdateAllDisplays write to labels and cbDifficulty, so
    ''' CreateUI must run before them.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        InitializeForm()
        CreateUI()
        WireUpTimers()
        LoadAssets()
        ApplySavedSettings()
        UpdateAllDisplays()
    End Sub

    Private Sub InitializeForm()
        Me.Text = "Treasure Hunt!"
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.BackColor = Color.FromArgb(248, 236, 207)
        Me.Font = uiFont
        Me.Size = New Size(960, 640)
        Me.DoubleBuffered = True
    End Sub

    Private Sub CreateUI()
        ' --- Header Panel ------------------------------------------------------------------
        Dim header As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 84,
            .Padding = New Padding(10),
            .BackColor = Color.FromArgb(225, 204, 169)
        }
        Controls.Add(header)

        ' Left: Buttons & Difficulty ComboBox
        Dim leftFlow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Left,
            .Size = New Size(550, 40),
            .FlowDirection = FlowDirection.LeftToRight
        }
        header.Controls.Add(leftFlow)

        Dim btnBury As New Button() With {.Text = "Bury", .Width = 90, .AutoSize = True}
        Dim btnReset As New Button() With {.Text = "Reset", .Width = 90, .AutoSize = True}
        Dim btnMap As New Button() With {.Text = "Map", .Width = 90, .AutoSize = True}
        Dim btnScores As New Button() With {.Text = "Scores", .Width = 110, .AutoSize = True}
        AddHandler btnBury.Click, AddressOf BuryTreasure
        AddHandler btnReset.Click, AddressOf ResetGame
        AddHandler btnMap.Click, AddressOf ShowMap
        AddHandler btnScores.Click, AddressOf ShowHighScores
        leftFlow.Controls.AddRange({btnBury, btnReset, btnMap, btnScores})

        cbDifficulty = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 120
        }
        cbDifficulty.Items.AddRange({"Easy", "Normal", "Hard", "Expert"})
        ' The selection is set before the handler is attached, so this does not fire
        ' DifficultyChanged or save the setting. ApplySavedSettings then shows the saved difficulty.
        cbDifficulty.SelectedItem = "Normal"
        AddHandler cbDifficulty.SelectedIndexChanged, AddressOf DifficultyChanged
        leftFlow.Controls.Add(cbDifficulty)

        ' Right: Info Layout
        Dim rightFlow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Right,
            .Size = New Size(350, 40),
            .FlowDirection = FlowDirection.LeftToRight
        }
        header.Controls.Add(rightFlow)

        lblTime = New Label() With {.AutoSize = True, .Font = uiFont}
        lblScore = New Label() With {.AutoSize = True, .Font = uiFont}
        lblLeft = New Label() With {.AutoSize = True, .Font = uiFont}
        lblClicks = New Label() With {.AutoSize = True, .Font = uiFont}
        lblBonus = New Label() With {.AutoSize = True, .Font = uiLabelFont}
        lblBonus.ForeColor = Color.DarkGreen
        ' UpdateDifficultyDisplay finds this label by its "Difficulty" text.
        Dim lblDifficulty As New Label() With {.AutoSize = True, .Font = uiFont, .Text = "Difficulty x1.00"}

        rightFlow.Controls.AddRange({lblTime, lblScore, lblLeft, lblClicks, lblBonus, lblDifficulty})

        ' --- Main Game Area ---------------------------------------------------------------
        gameArea = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(244, 222, 179)
        }
        Controls.Add(gameArea)

        ' Panel.DoubleBuffered is protected, so reflection sets it on this instance to keep the
        ' 25-frames-per-second ring repaints from flickering.
        Dim prop = gameArea.GetType().GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If prop IsNot Nothing Then prop.SetValue(gameArea, True, Nothing)

        AddHandler gameArea.Paint, AddressOf GameArea_Paint
        AddHandler gameArea.MouseClick, AddressOf GameArea_MouseClick
    End Sub

    ''' <summary>
    ''' Each asset is optional and read by relative name from the working directory; a missing or
    ''' unreadable file leaves its field Nothing or the image list shorter, and the sound helpers
    ''' and the painter fall back to system sounds and plain discs.
    ''' </summary>
    Private Sub LoadAssets()
        ' Sounds
        Try
            If File.Exists("dig.wav") Then
                digSound = New SoundPlayer("dig.wav")
                ' LoadAsync loads the wave data in the background, so the form opens without
                ' waiting on the file.
                digSound.LoadAsync()
            End If
            If File.Exists("found.wav") Then
                foundSound = New SoundPlayer("found.wav")
                foundSound.LoadAsync()
            End If
        Catch
        End Try
        ' Image Assets
        If File.Exists("shovel.png") Then
            Try
                shovelIcon = Image.FromFile("shovel.png")
            Catch
            End Try
        End If
        ' Only images that load are kept, so treasureImages holds zero to three entries;
        ' BuryTreasure skips image assignment when it is empty.
        For Each f In {"coin.png", "gem.png", "chest.png"}
            If File.Exists(f) Then
                Try
                    treasureImages.Add(Image.FromFile(f))
                Catch
                End Try
            End If
        Next
    End Sub

    Private Sub WireUpTimers()
        ' One tick per second, so elapsedSeconds counts whole seconds of running time and pauses
        ' while the timer is stopped.
        gameTimer.Interval = 1000
        AddHandler gameTimer.Tick, AddressOf GameTimer_Tick
        bonusFlashTimer.Interval = 300
        AddHandler bonusFlashTimer.Tick, AddressOf BonusFlash_Tick
        bonusPulseTimer.Interval = 80
        AddHandler bonusPulseTimer.Tick, AddressOf BonusPulse_Tick
        digAnimationTimer.Interval = 40
        AddHandler digAnimationTimer.Tick, AddressOf DigAnimation_Tick
        ' The ring timer runs for the form's lifetime; its tick does nothing while digAnimations
        ' is empty.
        digAnimationTimer.Start()
    End Sub

    ''' <summary>
    ''' Starts a level: it refuses while one is running, clears per-level lists and bonus effects,
    ''' scales treasure count and dig budget by levelDifficultyFactor, places the treasures, then
    ''' starts the clock. EndGame also calls it directly to begin the next level.
    ''' </summary>
    Private Sub BuryTreasure(sender As Object, e As EventArgs)
        If levelInProgress Then
            MessageBox.Show("You’re already playing! Find all treasures to advance.")
            Return
        End If
        ' Only level 1 starts a fresh run; later levels keep the running score and time, which
        ' feed EndGame's ratios and the final bonus.
        If currentLevel = 1 Then
            score = 0
            elapsedSeconds = 0
        End If
        treasures.Clear()
        foundTreasures.Clear()
        levelInProgress = True
        playerClickPoints.Clear()
        ' The flash and pulse stop and the label turns green; UpdateAllDisplays below restarts
        ' them if the carried-over time already puts the bonus under the threshold.
        bonusFlashTimer.Stop()
        bonusPulseTimer.Stop()
        lblBonus.ForeColor = Color.DarkGreen
        lblBonus.Visible = True

        ' Get level-difficulty parameters
        Dim areaW As Integer = Math.Max(200, gameArea.ClientSize.Width - 20)
        Dim areaH As Integer = Math.Max(120, gameArea.ClientSize.Height - 20)

        ' There are at least three treasures: Easy's 3 at factor 0.8 gives CInt(2.4) = 2, which is
        ' raised to 3; Normal at factor 1.0 gives 5.
        Dim treasureCountScaled As Integer = Math.Max(3, CInt(treasureCount * levelDifficultyFactor))
        ' Worked numbers: treasureCount 5 and factor 1.25 give CInt(6.25) = 6 treasures and
        ' CInt(50 / 1.125) = 44 digs. At factor 0.8 this gives CInt(50 / 0.72) = 69 digs, which is
        ' more than maxClicks. The digs never fall below 10.
        Dim scaledMaxClicks As Integer = Math.Max(10, CInt(maxClicks / (levelDifficultyFactor * 0.9)))

        ' On Normal at factor 1.0 the level opens with CInt(50 / 0.9) = 56 digs, and Expert with
        ' 33.
        remainingClicks = scaledMaxClicks
        For i = 1 To treasureCountScaled
            ' Random.Next excludes its upper bound, so x lies in [50, areaW − 50) and y in [20,
            ' areaH − 20); points may repeat, and no spacing between treasures is enforced.
            treasures.Add(New Point(rand.Next(50, areaW - 50), rand.Next(20, areaH - 20)))
        Next

        ' Assign random image
        treasureImageAssignments.Clear()
        If treasureImages.Count > 0 Then
            For Each t In treasures
                treasureImageAssignments(t) = treasureImages(rand.Next(treasureImages.Count))
            Next
        End If

        UpdateAllDisplays()
        ' The dialog appears before gameTimer starts, so time spent reading it is not counted.
        MessageBox.Show($"Level {currentLevel} started!{vbCrLf}Find {treasureCountScaled} treasures.", "Next Level")
        PlayFoundSound()
        gameTimer.Start()
        gameArea.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns to a fresh level 1 at base difficulty, keeping the chosen difficulty and its
    ''' maxClicks; no treasures exist until Bury is pressed again. It also runs after the digs run
    ''' out and after the final level.
    ''' </summary>
    Private Sub ResetGame(sender As Object, e As EventArgs)
        levelDifficultyFactor = 1.0
        lastLevelPerformance = String.Empty
        currentLevel = 1
        levelInProgress = False
        treasures.Clear()
        foundTreasures.Clear()
        playerClickPoints.Clear()
        score = 0
        elapsedSeconds = 0
        bonusFlashTimer.Stop()
        bonusPulseTimer.Stop()
        lblBonus.ForeColor = Color.DarkGreen
        lblBonus.Visible = True
        gameTimer.Stop()
        ' This budget is unscaled; BuryTreasure replaces it with the scaled count when the next
        ' level starts.
        remainingClicks = maxClicks
        UpdateAllDisplays()
        UpdateDifficultyDisplay()
        gameArea.Invalidate()
    End Sub

    ''' <summary>
    ''' Reuses one map window; closing a non-modal form disposes it, so the IsDisposed check decides
    ''' whether a new one is needed.
    ''' </summary>
    Private Sub ShowMap(sender As Object, e As EventArgs)
        If mapWindow Is Nothing OrElse mapWindow.IsDisposed Then
            mapWindow = New MapForm()
        End If
        UpdateMap()
        mapWindow.Show()
        mapWindow.BringToFront()
    End Sub

    ''' <summary>
    ''' Sends the map copies of the current state: unfound treasures via Except, which also drops
    ''' duplicate points, the found ones and all clicks, plus the panel size as the coordinate
    ''' frame. It does nothing while no live map window exists.
    ''' </summary>
    Private Sub UpdateMap()
        If mapWindow IsNot Nothing AndAlso Not mapWindow.IsDisposed Then
            Dim gameAreaBounds As New Rectangle(0, 0, gameArea.ClientSize.Width, gameArea.ClientSize.Height)
            mapWindow.UpdateMap(treasures.Except(foundTreasures).ToList(), foundTreasures.ToList(), playerClickPoints.ToList(), gameAreaBounds)
        End If
    End Sub

    Private Sub GameTimer_Tick(sender As Object, e As EventArgs)
        ' Each second refreshes every label, which also lets UpdateBonusDisplay start the warning
        ' effects.
        elapsedSeconds += 1
        UpdateAllDisplays()
    End Sub

    Private Sub BonusFlash_Tick(sender As Object, e As EventArgs)
        ' Toggles the bonus label every 300 ms; ResetGame and BuryTreasure stop this timer and
        ' make the label visible again.
        bonusFlashVisible = Not bonusFlashVisible
        lblBonus.Visible = bonusFlashVisible
    End Sub

    ''' <summary>
    ''' Sweeps the alpha in steps of 15 between 100 and 255: from 150 it reaches 255 after seven
    ''' ticks (560 ms), then falls back to 100 over the next eleven.
    ''' </summary>
    Private Sub BonusPulse_Tick(sender As Object, e As EventArgs)
        If pulseIncreasing Then
            bonusPulseStep += 15
            If bonusPulseStep >= 255 Then
                bonusPulseStep = 255
                pulseIncreasing = False
            End If
        Else
            bonusPulseStep -= 15
            If bonusPulseStep <= 100 Then
                bonusPulseStep = 100
                pulseIncreasing = True
            End If
        End If
        lblBonus.ForeColor = Color.FromArgb(bonusPulseStep, 255, 60, 60)
    End Sub

    ''' <summary>
    ''' Records the click for the map and the shadow dots. If a level has treasures, it then spends
    ''' one dig, starts a ring and tests for a hit. A hit scores, returns digs and may end the level
    ''' through EndGame; an empty budget afterwards resets the whole game.
    ''' </summary>
    Private Sub GameArea_MouseClick(sender As Object, e As MouseEventArgs)
        playerClickPoints.Add(e.Location)
        UpdateMap()
        ' Before any bury, or after a reset, clicks cost nothing and only make a sound.
        If treasures.Count = 0 Then
            PlayDigSound()
            Return
        End If

        ' A new ring starts at radius 5 on step 0.
        digAnimations.Add((e.Location, 5, 0))

        ' Clicks consumption logic:
        remainingClicks -= 1
        If remainingClicks < 0 Then remainingClicks = 0
        UpdateClicksDisplay()

        PlayDigSound()

        For Each t In treasures
            Dim dx = e.X - t.X
            Dim dy = e.Y - t.Y
            ' A hit needs a Euclidean distance strictly below hitRange, which is 40 on Normal: an
            ' offset of (24, 30) gives about 38.4 and hits, while (30, 30) gives about 42.4 and
            ' misses.
            Dim distance = Math.Sqrt(dx * dx + dy * dy)
            If distance < hitRange AndAlso Not foundTreasures.Contains(t) Then
                foundTreasures.Add(t)
                ' Points fall by 10 per elapsed second, with a floor of 50: on Normal a find at 30
                ' s earns 1000 − 300 = 700, and a find at 95 s or later earns 50.
                Dim timePenalty = elapsedSeconds * 10
                Dim points = Math.Max(50, basePoints - timePenalty)
                score += points
                ' Worked numbers with maxClicks 50: 49 digs left become 52 and are capped at 50;
                ' 55 left become 58 and drop back to 55.
                remainingClicks += 3                                 ' reward for a successful dig
                ' The reward stops at maxClicks, but a scaled start count above it is never
                ' lowered by a find.
                If remainingClicks > maxClicks Then remainingClicks = Math.Max(maxClicks, remainingClicks - 3)
                UpdateClicksDisplay()

                PlayFoundSound()
                MessageBox.Show($"You found a treasure! +{points} points", "Success")
                gameArea.Invalidate()
                UpdateMap()
                UpdateAllDisplays()
                ' The last find ends the level; EndGame either buries the next level or resets the
                ' game before this handler continues.
                If foundTreasures.Count >= treasures.Count Then
                    EndGame()
                End If
                ' Only one treasure counts per click. Leaving here also stops the loop from
                ' advancing over treasures after EndGame may have cleared and refilled the list,
                ' which a List enumerator would reject.
                Exit For
            End If
        Next
        ' Checked after the hit test, so a find on the last dig still counts. Running out is a
        ' lost round, not a cleared level, so the game starts over.
        If remainingClicks <= 0 Then
            MessageBox.Show("No more digs left! Round over.", "Out of Clicks")
            ResetGame(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Every 40 ms each ring grows by 4 px and ages one step; the tuple is a value type, so the
    ''' changed copy must be written back into the list. A ring lives 16 ticks, about 640 ms, and
    ''' reaches radius 69 before RemoveAll drops it.
    ''' </summary>
    Private Sub DigAnimation_Tick(sender As Object, e As EventArgs)
        If digAnimations.Count > 0 Then
            For i = 0 To digAnimations.Count - 1
                Dim a = digAnimations(i)
                a.Radius += 4
                a.Step += 1
                digAnimations(i) = a
            Next
            digAnimations.RemoveAll(Function(a) a.Step > 15)
            ' Repaints the whole panel, including on the tick that removes the last ring, so that
            ' ring is erased.
            gameArea.Invalidate(New Rectangle(0, 0, gameArea.ClientSize.Width, gameArea.ClientSize.Height))
        End If
    End Sub

    ''' <summary>
    ''' Draws the frame, the found treasures (unfound ones are not drawn), the fading dig rings with
    ''' an optional shovel icon, then a small translucent dot for every click, so the dots sit on
    ''' top.
    ''' </summary>
    Private Sub GameArea_Paint(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' Area frame
        Using borderPen As New Pen(Color.Brown, 2)
            g.DrawRectangle(borderPen, 0, 0, gameArea.ClientSize.Width - 1, gameArea.ClientSize.Height - 1)
        End Using

        ' Draw found treasures
        For Each t In foundTreasures
            If treasureImageAssignments.ContainsKey(t) Then
                Dim img = treasureImageAssignments(t)
                Dim imgSize = 28
                ' Images are scaled to 28 px and centred on the point, whatever their source size.
                g.DrawImage(img, t.X - imgSize \ 2, t.Y - imgSize \ 2, imgSize, imgSize)
            Else
                Using treasureBrush As New SolidBrush(Color.Gold)
                    ' A treasure without an image is a gold disc of radius treasureRadius, smaller
                    ' than the hit radius players dig with.
                    g.FillEllipse(treasureBrush, t.X - treasureRadius, t.Y - treasureRadius, treasureRadius * 2, treasureRadius * 2)
                End Using
                g.DrawEllipse(Pens.Black, t.X - treasureRadius, t.Y - treasureRadius, treasureRadius * 2, treasureRadius * 2)
            End If
        Next

        ' Draw animated digs
        For Each a In digAnimations
            ' Opacity falls by 15 per step: 255 at step 0 and 30 at step 15, the last step drawn.
            Dim alpha = 255 - a.Step * 15
            If alpha < 0 Then alpha = 0
            Using ringP As New Pen(Color.FromArgb(alpha, Color.SaddleBrown), 2)
                g.DrawEllipse(ringP, a.Location.X - a.Radius, a.Location.Y - a.Radius, a.Radius * 2, a.Radius * 2)
            End Using
            If shovelIcon IsNot Nothing Then
                Dim sz = 24
                g.DrawImage(shovelIcon, a.Location.X - sz \ 2, a.Location.Y - sz \ 2, sz, sz)
            End If
        Next

        ' Draw shadows for clicks
        For Each p In playerClickPoints
            Using shadowBrush As New SolidBrush(Color.FromArgb(110, Color.Black))
                g.FillEllipse(shadowBrush, p.X - 3, p.Y - 3, 6, 6)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Rates the finished level and adjusts levelDifficultyFactor. It then either starts the next
    ''' level or, after level maxLevels, computes and records the final score and resets. The click
    ''' handler calls it while its loop is still open.
    ''' </summary>
    Private Sub EndGame()
        gameTimer.Stop()
        levelInProgress = False

        ' Worked example, level 1 on Normal: the target is 40 s; finishing at 20 s with 40 of 50
        ' digs left gives timeRatio 2.0 and clicksRatio 0.8, so 1.2 + 0.32 = 1.52 and the factor
        ' rises by 25 %.
        Dim levelBasePoints = 30 + currentLevel * 10
        ' elapsedSeconds covers the whole run, not just this level, and Max guards against
        ' dividing by zero.
        Dim timeRatio = levelBasePoints / Math.Max(1, elapsedSeconds)
        ' "/" is floating-point division in Visual Basic, so 40 / 50 gives 0.8; the ratio can
        ' exceed 1 when the scaled start budget is above maxClicks.
        Dim clicksRatio = remainingClicks / Math.Max(1, maxClicks)
        Dim performanceScore = timeRatio * 0.6 + clicksRatio * 0.4

        If performanceScore > 1.2 Then
            levelDifficultyFactor *= 1.25                          ' Harder!
            lastLevelPerformance = "Excellent (Speed & Efficiency)"
        ElseIf performanceScore > 0.9 Then
            levelDifficultyFactor *= 1.15
            lastLevelPerformance = "Good (Balanced)"
        ElseIf performanceScore > 0.7 Then
            levelDifficultyFactor *= 1.05
            lastLevelPerformance = "Fair"
        Else
            levelDifficultyFactor *= 0.9                           ' Easier
            lastLevelPerformance = "Needs Improvement"
        End If
        ' Clamps the compounded factor: four Excellent levels give 1.25^4 ≈ 2.44, which stays
        ' inside the range, and repeated 0.9 steps stop at 0.8.
        levelDifficultyFactor = Math.Max(0.8, Math.Min(2.5, levelDifficultyFactor))

        UpdateDifficultyDisplay()

        ' Levels below maxLevels chain straight into the next bury; this dialog appears before the
        ' new treasures are placed.
        If currentLevel < maxLevels Then
            MessageBox.Show($"You cleared Level {currentLevel}!{vbCrLf}" &
                        $"Performance: {lastLevelPerformance}{vbCrLf}" &
                        $"Next Level Difficulty: {levelDifficultyFactor:F2}×{vbCrLf}" &
                        $"Get ready for Level {currentLevel + 1}!",
                        "Level Complete")
            currentLevel += 1
            BuryTreasure(Nothing, Nothing)
        Else
            ' Blank or cancelled input returns an empty string, which becomes Anonymous.
            Dim playerName As String = InputBox("You found all the treasures! Enter your name:", "Game Over", "Player")
            If String.IsNullOrWhiteSpace(playerName) Then playerName = "Anonymous"

            ' Scoring logic: base score + time bonus + click bonus
            Dim baseScore As Integer = score
            Dim timeBase As Integer = 4000
            Dim timeDecayFactor As Double = 20.0
            ' Uses the same decay as the live bonus label: 4000 at 0 s, and 4000 × e^−3 ≈ 199 at
            ' 60 s in total.
            Dim timeBonus As Integer = CInt(timeBase * Math.Exp(-elapsedSeconds / timeDecayFactor))
            ' Bonus per remaining dig by difficulty name: 30, 40 and 50, and 60 for Expert or any
            ' other name.
            Dim diffClicksBonus As Integer = If(currentDifficulty = "Easy", 30, If(currentDifficulty = "Normal", 40, If(currentDifficulty = "Hard", 50, 60)))
            Dim clickBonus As Integer = remainingClicks * diffClicksBonus
            Dim totalScore As Integer = baseScore + timeBonus + clickBonus

            ' Save high score to local file
            Dim scoreEntry = $"{playerName},{totalScore},{elapsedSeconds},{DateTime.Now},{currentDifficulty}"
            ' A failed write is reported, and the leaderboard and summary still appear.
            Try
                File.AppendAllText(highScoreFile, scoreEntry & Environment.NewLine)
            Catch ex As Exception
                MessageBox.Show("Could not save high score: " & ex.Message)
            End Try

            ' Show High Scores Leaderboard form
            Try
                ' Receives the file plus this player's name and score; ShowHighScores passes an
                ' empty name and −1 instead.
                Dim highScoresForm As New HighScoresForm(highScoreFile, playerName, totalScore)
                highScoresForm.ShowDialog()
            Catch
            End Try

            Dim message = $"Your Score: {totalScore}{vbCrLf}" &
                          $"Base Score: {baseScore}{vbCrLf}" &
                          $"Time Bonus: +{timeBonus}{vbCrLf}" &
                          $"Click Bonus: +{clickBonus} ({remainingClicks} digs left){vbCrLf}" &
                          $"Time: {elapsedSeconds} seconds"
            MessageBox.Show(message, "Congratulations!", MessageBoxButtons.OK, MessageBoxIcon.Information)

            ' Reset for new game
            remainingClicks = maxClicks
            currentLevel = 1
            ResetGame(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Refreshes every header label except the difficulty label, which UpdateDifficultyDisplay
    ''' handles.
    ''' </summary>
    Private Sub UpdateAllDisplays()
        UpdateTimeDisplay()
        UpdateScoreDisplay()
        UpdateLeftDisplay()
        UpdateClicksDisplay()
        UpdateBonusDisplay()
    End Sub

    Private Sub UpdateTimeDisplay()
        lblTime.Text = $"Time: {elapsedSeconds}s"
    End Sub

    Private Sub UpdateScoreDisplay()
        lblScore.Text = $"Score: {score}"
    End Sub

    Private Sub UpdateLeftDisplay()
        ' Max keeps the displayed count from going negative.
        lblLeft.Text = $"Treasures: {Math.Max(0, treasures.Count - foundTreasures.Count)}"
    End Sub

    Private Sub UpdateClicksDisplay()
        lblClicks.Text = $"Clicks Left: {remainingClicks}"
    End Sub

    ''' <summary>
    ''' Recomputes from elapsedSeconds the time bonus that game over adds. The bonus drops below
    ''' 1000 from 28 s, where 4000 × e^−1.4 ≈ 986 while 27 s gives about 1037. Below the threshold,
    ''' pulse and flash start once, gated on the pulse timer; at or above it, only the pulse stops
    ''' and the label turns green.
    ''' </summary>
    Private Sub UpdateBonusDisplay()
        Dim timeBase As Integer = 4000
        Dim timeDecayFactor As Double = 20.0
        Dim bonus As Integer = CInt(timeBase * Math.Exp(-elapsedSeconds / timeDecayFactor))
        lblBonus.Text = $"Bonus: {bonus}"
        If bonus < criticalBonusThreshold Then
            If Not bonusPulseTimer.Enabled Then
                pulseIncreasing = True
                bonusPulseStep = 150
                bonusPulseTimer.Start()
                bonusFlashTimer.Start()
            End If
        Else
            lblBonus.ForeColor = Color.DarkGreen
            If bonusPulseTimer.Enabled Then bonusPulseTimer.Stop()
        End If
    End Sub

    Private Sub UpdateDifficultyDisplay()
        ' Walks the top-level panels, then their child containers, then those containers' labels;
        ' the difficulty label sits two levels down in the header's right flow panel, and the
        ' first match ends the search.
        For Each ctrl As Control In Me.Controls
            If TypeOf ctrl Is Panel Then
                For Each subCtrl As Control In ctrl.Controls
                    For Each lbl As Label In subCtrl.Controls.OfType(Of Label)()
                        If lbl.Text.StartsWith("Difficulty") Then
                            lbl.Text = $"Difficulty x{levelDifficultyFactor:F2}"
                            Return
                        End If
                    Next
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Exceptions from playback are swallowed; without a loaded dig.wav the system beep plays
    ''' instead.
    ''' </summary>
    Private Sub PlayDigSound()
        Try
            If digSound IsNot Nothing Then
                digSound.Play()
            Else
                SystemSounds.Beep.Play()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Falls back to the system asterisk sound when found.wav was not loaded, and swallows playback
    ''' errors.
    ''' </summary>
    Private Sub PlayFoundSound()
        Try
            If foundSound IsNot Nothing Then
                foundSound.Play()
            Else
                SystemSounds.Asterisk.Play()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a user selection and when ApplySavedSettings selects a saved name other than Normal.
    ''' It applies the values at once, even mid-level, and stores the choice in user settings,
    ''' ignoring save errors.
    ''' </summary>
    Private Sub DifficultyChanged(sender As Object, e As EventArgs)
        Dim cb = CType(sender, ComboBox)
        currentDifficulty = cb.SelectedItem.ToString
        SetDifficulty(currentDifficulty)
        ' Save difficulty level in user settings for future games
        Try
            My.Settings.DifficultyLevel = currentDifficulty
            My.Settings.Save()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sets treasure count, hit radius, base points and dig budget for each of the four names, then
    ''' doubles the radius to 60, 40, 30 or 20 px. It also resets the live dig budget to the
    ''' unscaled maxClicks.
    ''' </summary>
    Private Sub SetDifficulty(level As String)
        Select Case level
            Case "Easy"
                treasureCount = 3
                hitRange = 30
                basePoints = 800
                maxClicks = 60
            Case "Normal"
                treasureCount = 5
                hitRange = 20
                basePoints = 1000
                maxClicks = 50
            Case "Hard"
                treasureCount = 7
                hitRange = 15
                basePoints = 1200
                maxClicks = 40
            Case "Expert"
                treasureCount = 10
                hitRange = 10
                basePoints = 1500
                maxClicks = 30
        End Select
        hitRange *= 2
        remainingClicks = maxClicks
        UpdateClicksDisplay()
    End Sub

    ''' <summary>
    ''' If nothing is saved, Normal applies, as the difficulty list shows.
    ''' </summary>
    Private Sub ApplySavedSettings()
        ' On launch, restore last difficulty from user settings, if it exists
        Try
            ' An empty setting keeps the current value, which is Normal at start.
            Dim savedDifficulty As String = My.Settings.DifficultyLevel
            If Not String.IsNullOrEmpty(savedDifficulty) Then
                currentDifficulty = savedDifficulty
            End If
            ' Called directly because selecting Normal on the combo box raises no event while it
            ' already shows Normal.
            SetDifficulty(currentDifficulty)
            ' Unless the name is Normal, this fires DifficultyChanged, which applies and saves it
            ' again.
            cbDifficulty.SelectedItem = currentDifficulty
        Catch
            ' If error/not present, do nothing
        End Try
    End Sub

    Private Sub ShowHighScores(sender As Object, e As EventArgs)
        Try
            ' Opened from the header with no current entry, so the name is empty and the score is
            ' −1; errors building or showing it are reported in a message.
            Dim hs As New HighScoresForm(highScoreFile, "", -1)
            hs.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("High scores unavailable: " & ex.Message)
        End Try
    End Sub

End Class
