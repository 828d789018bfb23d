' Starts and manages evaluation runs. RunLocal and RunRemote validate the statement from the main
' panel and check their source editor. They then build a translator over its data, set the Running
' state, clear the history and hand the statement to EvaluateCode. GoBack walks back through the
' history stack that EvaluateCode fills. The edit handlers move a matching run into an Edited
' state, which cancels it through the Status setter.
Partial Public Class InteractiveSession
    Inherits ViewModelBase


#Region "Service Request Invokers"

    Public Overrides Sub Activate()
        Me.Context.Activate()
    End Sub

#End Region


#Region "Explanation Paragraph Display"
    Public Function GetPromptText() As String
        Return TextTable.ReadText096()
    End Function

    ''' <summary>
    ''' One history step: the converted text that was shown and the session state at that moment, so
    ''' GoBack can restore both.
    ''' </summary>
    Private Class HistoryEntry
        Public Property Explanation As String
        Public Property SessionState As SessionStatus
        Public Sub New(ByVal text As String, ByVal state As SessionStatus)
            Explanation = text
            SessionState = state
        End Sub
    End Class

    ''' <summary>
    ''' The top entry is the result currently shown. EvaluateCode pushes, GoBack pops, and edits,
    ''' stops and new runs clear it.
    ''' </summary>
    Private _ExplanationStack As New Stack(Of HistoryEntry)

#Region "Revert Paragraph Display"

    Public Sub GoBack()

        If _ExplanationStack.Count > 1 Then

            ' Drops the shown entry, then shows the one beneath without removing it. With entries
            ' A and B, B is popped and A is shown with its state restored; the remaining count of
            ' one turns CanGoBack off.
            Call _ExplanationStack.Pop()

            Dim _Item As HistoryEntry = _ExplanationStack.Peek

            _output.ShowHtml(_Item.Explanation, Nothing)
            ' The restored state goes through the Status setter, so its usual side effects apply;
            ' a state equal to the current one does nothing.
            Me.Status = _Item.SessionState
            Me.CanGoBack = _ExplanationStack.Count > 1

        End If

    End Sub

    Private Sub _ClearExplanationStack()

        _ExplanationStack.Clear()
        Me.CanGoBack = False

    End Sub

#End Region

#Region "Reset To Idle Display"

    Public Sub Reset()
        Me.Status = SessionStatus.Stopped
    End Sub

    Private Function _ValidateStatement() As String

        ' Reads the text from the registered MainPanel instance. With no panel, no document or no
        ' text the method returns Nothing without showing a message.
        Dim _Result As String = ViewModelBase.GetInstance(Of MainPanel)()?.Document?.TextToCheck

        ' Strips whitespace, then surrounding semicolons, then whitespace again: "  x ;; " becomes
        ' "x ;;", then "x ", then "x".
        If _Result Is Nothing Then Return Nothing Else _Result = _Result.Trim.Trim(";"c).Trim

        ' Empty text, or text containing a particular two-character sequence, is refused with a
        ' message.
        If _Result = String.Empty OrElse _Result.Contains(TextTable.DecodeAt246Len2()) Then

            MessageNotifier.Show(Me.Context, TextTable.DecodeAt14778Len78(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
            Return Nothing

        Else

            Try
                ' Any exception from the syntax check counts as invalid, and its details are not
                ' shown.
                ExpressionUtil.CheckSyntax(_Result)
            Catch ex As Exception
                MessageNotifier.Show(Me.Context, TextTable.ReadText095(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Return Nothing
            End Try

            Return _Result

        End If
    End Function
    Public Sub RunLocal()

        Dim _Statement As String = Me._ValidateStatement

        If _Statement IsNot Nothing Then

            ' A busy session refuses a new run before anything is changed.
            If Me.IsBusy Then
                MessageNotifier.Show(Me.Context, TextTable.ReadText088(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Exit Sub
            End If

            Dim _E2Editor As LocalWorkspace = ViewModelBase.GetInstance(Of LocalWorkspace)()

            ' Each failed check shows its own message and returns before the status or the
            ' translator changes.
            If _E2Editor Is Nothing Then
                MessageNotifier.Show(Me.Context, TextTable.ReadText093(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Exit Sub
            End If

            Dim _E2s As GridBase = _E2Editor.Board

            If _E2s Is Nothing Then
                MessageNotifier.Show(Me.Context, TextTable.ReadText093(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Exit Sub
            End If

            If _E2s.IsUnset() Then
                MessageNotifier.Show(Me.Context, TextTable.DecodeAt33226Len46(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Exit Sub
            End If

            Try
                ' The result is discarded; the call only proves that the board's cell names can be
                ' read before a run starts.
                Call _E2s.GetCellNames()
            Catch ex As Exception
                MessageNotifier.Show(Me.Context, TextTable.ReadText094(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Exit Sub
            End Try

            ' Status changes before the translator is replaced. Because the status is now
            ' LocalRunning, EvaluateCode takes its one-second wait path before converting.
            Me.Status = SessionStatus.LocalRunning
            Me._translator = New WikiTranslator(_E2s)

            Me._ClearExplanationStack()
            Me.EvaluateCode(_Statement)

        End If

    End Sub
    Public Sub RunRemote()

        Dim _Statement As String = Me._ValidateStatement

        If _Statement IsNot Nothing Then

            If Me.IsBusy Then
                MessageNotifier.Show(Me.Context, TextTable.ReadText088(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Exit Sub
            End If

            Dim _CclEditor As TupleEditorViewModel = ViewModelBase.GetInstance(Of TupleEditorViewModel)()

            If _CclEditor Is Nothing Then
                MessageNotifier.Show(Me.Context, TextTable.ReadText089(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Exit Sub
            End If

            ' Refuses when the editor is not validating but could validate.
            If _CclEditor.IsValidating() = False AndAlso _CclEditor.CanValidate() Then
                MessageNotifier.Show(Me.Context, TextTable.ReadText090(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Exit Sub
            End If

            Dim _CclSpecifier As PuzzleDefinition

            Try
                _CclSpecifier = _CclEditor.ToTuples()
            Catch ex As Exception
                MessageNotifier.Show(Me.Context, TextTable.ReadText091(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Exit Sub
            End Try

            Try
                ' As in RunLocal, only whether the call throws matters.
                _CclSpecifier.GetCellNames()
            Catch ex As Exception
                MessageNotifier.Show(Me.Context, TextTable.ReadText092(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Exit Sub
            End Try

            Me.Status = SessionStatus.RemoteRunning
            Me._translator = New WikiTranslator(_CclSpecifier)

            Me._ClearExplanationStack()
            Me.EvaluateCode(_Statement)

        End If

    End Sub
    Public Sub CancelEvaluation()
        Try
            ' Any exception from cancelling is swallowed, so the Status setter that calls this
            ' still finishes its branch.
            If Me._translator IsNot Nothing Then Call Me._translator.CancelPending()
        Catch ex As Exception
        End Try
    End Sub

#End Region

#End Region
#Region "Status Handlers"

#Region "Busy Status Handler"
    Private Sub Controller_BusyChanged(sender As Object, busy As Boolean)
        Me.IsBusy = busy
    End Sub
#End Region
#Region "Edit Event Handlers"

    ''' <summary>
    ''' Only remote runs react to tuple edits; Ready, Stopped and local states are left alone.
    ''' </summary>
    Private Sub _ReactToTupleEditing()
        If Me.Status = SessionStatus.RemoteRunning OrElse Me.Status = SessionStatus.RemotePaused Then Me.Status = SessionStatus.RemoteEdited
    End Sub

#End Region
#Region "Edit Event Handlers"

    Private Sub _ReactToWorldEditing()
        ' Workspace edits affect only local runs; a remote run keeps going.
        If Me.Status = SessionStatus.LocalRunning OrElse Me.Status = SessionStatus.LocalPaused Then Me.Status = SessionStatus.LocalEdited
    End Sub

#End Region
#End Region

End Class
