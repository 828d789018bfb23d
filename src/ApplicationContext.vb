''' <summary>
''' The program's controller: it holds the view models, shows their windows and answers their
''' requests for messages, input and state.
''' </summary>
Public Class ApplicationContext
    Inherits System.Windows.Forms.ApplicationContext

    Public ReadOnly Workbench As MainPanel
    Public ReadOnly Palette As LibraryViewModel
    Public ReadOnly TupleEditor As TupleEditorViewModel
    Public ReadOnly Session As InteractiveSession
    Public ReadOnly Browser As ProblemBrowser
    Private ReadOnly _windows As New Dictionary(Of ViewModelBase, ViewWindow)

    ''' <summary>
    ''' Both settings files are loaded before any view model is built, so the settings are already
    ''' in place when each view model is created.
    ''' </summary>
    Public Sub New()
        UpdateSettings.LoadFromFile()
        SignatureSettings.LoadFromFile()
        Workbench = New MainPanel(Me)
        Palette = New LibraryViewModel(Me)
        TupleEditor = New TupleEditorViewModel(Me)
        Session = New InteractiveSession(Me)
        Browser = New ProblemBrowser(Me)
    End Sub

    <STAThread>
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Dim controller As New ApplicationContext()
        ' These handlers are attached to shared events, so they serve requests from every view
        ' model and notifier instance and not only the ones held in the fields above.
        AddHandler ViewModelBase.ShowViewRequested, AddressOf controller.OnShowViewRequested
        AddHandler ViewModelBase.ControllerMessagePosted, AddressOf controller.OnMessagePosted
        AddHandler MessageNotifier.MessageDisplayRequested, AddressOf controller.OnMessageDisplayRequested
        AddHandler DialogRequest.DialogDisplayRequested, AddressOf controller.OnDialogDisplayRequested
        ' The workbench window is created here, before Application.Run, because the context's
        ' message loop needs a main form to show and to end on.
        controller.MainForm = controller.GetWindow(controller.Workbench)
        Application.Run(controller)
    End Sub

    ''' <summary>Brings the main window forward.</summary>
    Public Sub Activate()
        MainForm?.Activate()
    End Sub

    ''' <summary>Commands that view models hand to the controller.</summary>
    Public Function ExecuteCommand(ByVal command As [Enum], ByVal parameters As Object()) As Object
        Dim tupleWindow As TupleEditorWindow = Nothing
        ' The tuple window exists only once the tuple editor has been shown, so both queries below
        ' answer False until then.
        If _windows.ContainsKey(TupleEditor) Then tupleWindow = DirectCast(_windows(TupleEditor), TupleEditorWindow)
        ' The command is matched by enum value, so each enum type needs its own branch; any
        ' command not listed returns Nothing.
        If command.Equals(MainPanel.SlotKind.Unset) Then
            Return New LocalWorkspace(Me)
        ElseIf command.Equals(TupleEditorViewModel.Slot.First) Then
            Return tupleWindow IsNot Nothing AndAlso tupleWindow.HasPendingEdit
        ElseIf command.Equals(TupleEditorViewModel.Slot.Second) Then
            Return tupleWindow IsNot Nothing AndAlso tupleWindow.IsCommitting
        End If
        Return Nothing
    End Function

    Protected Overrides Sub OnMainFormClosed(sender As Object, e As EventArgs)
        ' The browser shuts down before the base call, because the base call ends the
        ' application's message loop.
        Browser.Shutdown()
        MyBase.OnMainFormClosed(sender, e)
    End Sub

    ''' <summary>The view model a sender stands for: itself, or the registered one of its type.</summary>
    Private Function FindViewModel(ByVal sender As Object) As ViewModelBase
        If TypeOf sender Is ViewModelBase Then Return DirectCast(sender, ViewModelBase)
        ' A sender that is not a view model is compared as a Type against the registered models;
        ' the local workspace may not exist yet, so Nothing entries are skipped.
        Dim known As ViewModelBase() = {Workbench, Palette, TupleEditor, Session, Browser, ViewModelBase.GetInstance(Of LocalWorkspace)()}
        Return known.FirstOrDefault(Function(model) model IsNot Nothing AndAlso model.GetType() Is sender)
    End Function

    ''' <summary>The view model's window, created on first use.</summary>
    Public Function GetWindow(ByVal model As ViewModelBase) As ViewWindow
        ' Windows are created lazily and cached, so each view model has at most one window for the
        ' life of the program.
        If Not _windows.ContainsKey(model) Then _windows(model) = ViewWindow.Create(model)
        Return _windows(model)
    End Function

    Private Sub OnShowViewRequested(ByVal sender As Object, ByVal e As EventArgs)
        Dim model As ViewModelBase = FindViewModel(sender)
        If model Is Nothing Then Return
        Dim window As ViewWindow = GetWindow(model)
        window.Show()
        window.BringToFront()
        window.Activate()
    End Sub

    Private Sub OnMessagePosted(ByVal sender As Object, ByVal values As Object())
        Dim model As ViewModelBase = FindViewModel(sender)
        ' Messages for a model whose window was never created are dropped rather than creating the
        ' window.
        If model IsNot Nothing AndAlso _windows.ContainsKey(model) Then _windows(model).Receive(values)
    End Sub

    Private Sub OnMessageDisplayRequested(ByVal sender As Object, ByVal notifier As MessageNotifier)
        Dim buttons As MessageBoxButtons = MessageBoxButtons.OK
        Select Case notifier.Buttons
            Case MessageNotifier.MessageButtons.OkCancel : buttons = MessageBoxButtons.OKCancel
            Case MessageNotifier.MessageButtons.AbortRetryIgnore : buttons = MessageBoxButtons.AbortRetryIgnore
            Case MessageNotifier.MessageButtons.YesNoCancel : buttons = MessageBoxButtons.YesNoCancel
            Case MessageNotifier.MessageButtons.YesNo : buttons = MessageBoxButtons.YesNo
            ' OkCopy copies the message to the clipboard and leaves the box with a single OK
            ' button.
            Case MessageNotifier.MessageButtons.OkCopy : Clipboard.SetText(notifier.Message)
        End Select
        Dim icon As MessageBoxIcon = MessageBoxIcon.Information
        Select Case notifier.Severity
            Case MessageNotifier.MessageSeverity.Warning : icon = MessageBoxIcon.Warning
            Case MessageNotifier.MessageSeverity.Error : icon = MessageBoxIcon.Error
            Case MessageNotifier.MessageSeverity.Question : icon = MessageBoxIcon.Question
        End Select
        Dim answer As DialogResult = MessageBox.Show(MainForm, notifier.Message, notifier.Caption, buttons, icon)
        Dim results As New Dictionary(Of DialogResult, MessageNotifier.MessageStatus) From {
            {DialogResult.OK, MessageNotifier.MessageStatus.Ok}, {DialogResult.Cancel, MessageNotifier.MessageStatus.Cancel},
            {DialogResult.Abort, MessageNotifier.MessageStatus.Abort}, {DialogResult.Retry, MessageNotifier.MessageStatus.Retry},
            {DialogResult.Ignore, MessageNotifier.MessageStatus.Ignore}, {DialogResult.Yes, MessageNotifier.MessageStatus.Yes},
            {DialogResult.No, MessageNotifier.MessageStatus.No}}
        ' Any answer missing from the table, including None, is reported as None.
        notifier.Result = If(results.ContainsKey(answer), results(answer), MessageNotifier.MessageStatus.None)
    End Sub

    ''' <summary>
    ''' A small modal input window: the prompt, the answer it opens with (Details) and the index
    ''' in that answer to select.
    ''' </summary>
    Private Sub OnDialogDisplayRequested(ByVal sender As Object, ByVal request As DialogRequest)
        Using window As New Form With {.Text = request.Caption, .Width = 560, .Height = 200, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False}
            Dim prompt As New Label With {.Text = request.Prompt, .Left = 10, .Top = 10, .Width = 530, .Height = 60}
            Dim answer As New TextBox With {.Text = request.Details, .Left = 10, .Top = 75, .Width = 530}
            Dim accept As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Left = 360, .Top = 110}
            Dim decline As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Left = 450, .Top = 110}
            window.Controls.AddRange(New Control() {prompt, answer, accept, decline})
            window.AcceptButton = accept
            window.CancelButton = decline
            ' The start index is clamped to the text length and one character is selected, so an
            ' index past the end puts the caret at the end.
            If request.SelectionIndex.HasValue Then answer.Select(Math.Min(request.SelectionIndex.Value, answer.TextLength), 1)
            If window.ShowDialog(MainForm) = DialogResult.OK Then
                request.Result.Answer = answer.Text
                request.Result.Choice = DialogRequest.DialogChoice.Accept
            Else
                ' Closing the window without OK also counts as Decline, and in that case Answer is
                ' left unchanged.
                request.Result.Choice = DialogRequest.DialogChoice.Decline
            End If
        End Using
    End Sub

End Class
