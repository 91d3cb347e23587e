Imports System.Configuration
Imports System.IO
Imports System.Reflection

''' <summary>
''' Starts the real Form1 the way the program's application framework creates it, in a working
''' folder of its own, and answers each modal dialog it opens: a message box with the next queued
''' reply (or its only button), the name prompt with the next queued reply (or its default), and
''' any other window by closing it; Inspect sees each dialog first. Shown keeps "caption: text" of
''' each. The game clock ticks only when the test fires it.
''' </summary>
Friend NotInheritable Class Game
    Implements IDisposable

    Private Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    ''' <summary>Treasures lie at x 50 and more and y 20 and more, so this point is out of every
    ''' hit range under 50.</summary>
    Public Shared ReadOnly Away As New Point(2, 2)

    Public ReadOnly Window As Form1
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Shown As New List(Of String)
    Public ReadOnly Replies As New Queue(Of String)
    Public Inspect As Action(Of Form)

    Private ReadOnly answerer As New Timer() With {.Interval = 30}
    Private ReadOnly answered As New HashSet(Of Form)
    Private ReadOnly oldFolder As String = Environment.CurrentDirectory
    Private failure As Exception

    Public Sub New(Optional keepSettings As Boolean = False)
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        ' A difficulty saved by an earlier test or run must not leak into this one.
        If Not keepSettings Then
            UserSettings("DifficultyLevel") = ""
            UserSettings.Save()
        End If
        AddHandler answerer.Tick, AddressOf Answer
        answerer.Start()
        Dim app = Activator.CreateInstance(GetType(Form1).Assembly.GetType("Bury_Treasure.My.MyApplication"), True)
        app.GetType().GetMethod("OnCreateMainForm", Hidden).Invoke(app, Nothing)
        Window = CType(app.GetType().GetProperty("MainForm", Hidden).GetValue(app), Form1)
        Window.Show()
        Application.DoEvents()
        Field(Of Timer)("gameTimer").Interval = Integer.MaxValue
    End Sub

    Public Shared ReadOnly Property UserSettings As ApplicationSettingsBase
        Get
            Dim settingsType = GetType(Form1).Assembly.GetType("Bury_Treasure.My.MySettings")
            Return CType(settingsType.GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        End Get
    End Property

    Public Function Field(Of T)(name As String) As T
        Return CType(GetType(Form1).GetField(name, Hidden).GetValue(Window), T)
    End Function

    Public Function Control(Of T As Control)(text As String, Optional parent As Control = Nothing) As T
        Return All(If(parent, Window)).OfType(Of T)().First(Function(c) c.Text.StartsWith(text))
    End Function

    Public Shared Function All(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(All(c)))
    End Function

    Public Function Text(label As String) As String
        Return Control(Of Label)(label).Text
    End Function

    Public Sub Press(button As String)
        Control(Of Button)(button).PerformClick()
        Application.DoEvents()
    End Sub

    Public Sub Choose(difficulty As String)
        All(Window).OfType(Of ComboBox)().Single().SelectedItem = difficulty
    End Sub

    Public Function Saw(part As String) As Boolean
        Return Shown.Any(Function(s) s.Contains(part))
    End Function

    ''' <summary>Clicks the dig area at a point of its own.</summary>
    Public Sub Dig(at As Point)
        GetType(Control).GetMethod("OnMouseClick", Hidden).Invoke(Field(Of Panel)("_gameArea"), {New MouseEventArgs(MouseButtons.Left, 1, at.X, at.Y, 0)})
    End Sub

    ''' <summary>Lets one of Form1's timers tick, the game clock once a second.</summary>
    Public Sub Fire(timer As String, Optional times As Integer = 1)
        For i = 1 To times
            GetType(Timer).GetMethod("OnTick", Hidden).Invoke(Field(Of Timer)(timer), {EventArgs.Empty})
        Next
    End Sub

    ''' <summary>Digs at each treasure of the level in turn.</summary>
    Public Sub ClearLevel()
        For Each t In Field(Of List(Of Point))("treasures").ToList()
            Dig(t)
        Next
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse Not f.Visible OrElse Not answered.Add(f) Then Continue For
            Dim message = CStr(f.GetType().GetField("msgbox_text", Hidden)?.GetValue(f))
            Shown.Add(f.Text & ": " & message)
            ' Answered from the dialog's own loop, so that a dialog opened by Inspect is answered too.
            f.BeginInvoke(New Action(Sub() Reply(f, message IsNot Nothing)))
        Next
    End Sub

    Private Sub Reply(f As Form, isMessage As Boolean)
        ' A failure here must not leave the dialog open, or the test would wait forever.
        Try
            Inspect?.Invoke(f)
        Catch ex As Exception
            failure = ex
        End Try
        Dim buttons = f.Controls.OfType(Of Button)().ToList()
        Dim prompt = f.Controls.OfType(Of TextBox)().FirstOrDefault()
        If prompt IsNot Nothing Then
            If Replies.Count > 0 Then prompt.Text = Replies.Dequeue()
            buttons.First(Function(b) b.Text = "OK").PerformClick()
        ElseIf isMessage Then
            Dim choice = If(buttons.Count > 1, Replies.Dequeue(), buttons(0).Text)
            buttons.First(Function(b) b.Text = choice).PerformClick()
        Else
            f.Close()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        answerer.Stop()
        ' Form1 never stops its own timers, so they would tick on into the next test.
        For Each t In GetType(Form1).GetFields(Hidden).Where(Function(x) x.FieldType Is GetType(Timer))
            CType(t.GetValue(Window), Timer).Stop()
        Next
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            f.Dispose()
        Next
        Environment.CurrentDirectory = oldFolder
        Directory.Delete(Folder, True)
        If failure IsNot Nothing Then Throw New InvalidOperationException("Inspecting a dialog failed", failure)
    End Sub
End Class
