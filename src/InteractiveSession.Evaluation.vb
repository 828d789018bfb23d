' Feeds a statement to the current translator, shows the converted result in the attached output
' and records it in the history stack. A run started by RunLocal or RunRemote arrives here in a
' Running state. After a successful conversion the state becomes the matching Paused state, and a
' failure stops the session and reports a message.
Partial Public Class InteractiveSession
    Inherits ViewModelBase
    ''' <summary>
    ''' Only the first source is kept. Status is set after _output so that the Ready branch of the
    ''' Status setter has an output to write to.
    ''' </summary>
    Public Sub Attach(ByVal source As DocumentSource)
        If _output Is Nothing Then
            _output = source
            Status = SessionStatus.Ready
        End If
    End Sub

#Region "Input Reader"

    Public Async Sub EvaluateCode(ByVal _Statement As String) 'Do not change from sub to function

        Dim _ReadResult As String

        If Me._translator Is Nothing Then Exit Sub

        If Me.Status = SessionStatus.LocalRunning OrElse Me.Status = SessionStatus.RemoteRunning Then

            Me.IsBusy = True
            ' While a run is in progress the call marks the session busy and waits one second. If
            ' an edit or stop arrived meanwhile it clears busy and gives up; otherwise it goes on
            ' to convert.
            Await Task.Delay(1000)

            If Me.Status = SessionStatus.Stopped OrElse Me.Status = SessionStatus.LocalEdited OrElse Me.Status = SessionStatus.RemoteEdited Then
                'The call is over
                Me.IsBusy = False
                Exit Sub
            End If

        End If

        Try
            _ReadResult = Await Me._translator.ConvertAsync(_Statement)
            _output.ShowHtml(_ReadResult, Nothing)

            If Me.Status = SessionStatus.LocalRunning Then Me.Status = SessionStatus.LocalPaused
            If Me.Status = SessionStatus.RemoteRunning Then Me.Status = SessionStatus.RemotePaused

            Me._ExplanationStack.Push(New HistoryEntry(_ReadResult, Me.Status))
            Me.CanGoBack = Me._ExplanationStack.Count > 1

        Catch ex As ErrorCodeException
            Me.Status = SessionStatus.Stopped
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt10532Len26(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        Catch ex As OperationCanceledException
            If Me.Status = SessionStatus.LocalRunning OrElse Me.Status = SessionStatus.RemoteRunning Then Me.Status = SessionStatus.Stopped
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt31448Len90(), TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        Catch ex As Exception
            Me.Status = SessionStatus.Stopped
            Dim _Message As String = ex.Message.Trim
            ' A message whose first character equals its lowercase form gets a prefix: "bad token"
            ' is prefixed, "Bad token" is not.
            If _Message <> String.Empty AndAlso _Message(0) = _Message.ToLower.Chars(0) Then _Message = TextTable.DecodeAt1508Len14() & _Message
            If Not _Message.EndsWith(TextTable.DecodeAt42Len2()) Then _Message &= TextTable.DecodeAt42Len2()
            MessageNotifier.Show(Me.Context, _Message, TextTable.DecodeAt35794Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        End Try

    End Sub

#End Region


End Class
