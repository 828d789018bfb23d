' Holds the session's state and the text properties a view binds to. Changing Status is where the
' status text is updated and the matching page is written to the output; on an edit or stop it
' also cancels the translator and empties the history. IsBusy in turn drives the busy indicator
' and the prompt text and style.
Partial Public Class InteractiveSession
    Inherits ViewModelBase

    Public Enum SessionStatus As Integer
        Ready
        LocalRunning
        RemoteRunning
        LocalPaused
        RemotePaused
        LocalEdited
        RemoteEdited
        Stopped
    End Enum
    ''' <summary>
    ''' Always reads as Nothing and discards assignments.
    ''' </summary>
    Public Overrides Property Document As ContentModel
        Get
            Return Nothing
        End Get
        Set(ByVal value As ContentModel)

        End Set
    End Property

    ''' <summary>
    ''' Assigned once by Attach. Every Status branch except the Paused ones writes to it, so it must
    ''' be set before the status first changes.
    ''' </summary>
    Public _output As DocumentSource = Nothing
    Private _translator As WikiTranslator = Nothing

#Region "Explanation Paragraph Display"
    ''' <summary>
    ''' Starts as Stopped, so assigning Stopped before any other state does nothing in the setter.
    ''' </summary>
    Private _status As SessionStatus = SessionStatus.Stopped
    Private _promptText As String = TextTable.DecodeAt17810Len10()
    Private _promptKind As Global.Status.DisplayMode = Global.Status.DisplayMode.Normal
    Private _statusText As String = TextTable.ReadText097()
    Private _isBusyIndicatorVisible As Boolean = False
    Private _isBusy As Boolean = False

    Public Property Status As SessionStatus
        Get
            Return _status
        End Get
        Private Set(ByVal value As SessionStatus)
            ' Equal values are ignored, so repeating a state neither refreshes the output nor
            ' cancels work.
            If value <> _status Then
                _status = value
                Me.RaisePropertyChanged(TextTable.ReadText105())
                Select Case value
                    Case SessionStatus.Ready
                        Me.StatusText = TextTable.ReadText097()
                        _output.ShowHtml(Me.GetPromptText(), Nothing)
                    Case SessionStatus.LocalRunning
                        Me.StatusText = TextTable.ReadText106()
                        _output.ShowHtml(TextTable.ReadText107(), Nothing)
                    Case SessionStatus.RemoteRunning
                        Me.StatusText = TextTable.ReadText108()
                        _output.ShowHtml(TextTable.ReadText109(), Nothing)
                    ' Paused states change only the status text; the output already shows the
                    ' result EvaluateCode just wrote.
                    Case SessionStatus.LocalPaused
                        Me.StatusText = TextTable.ReadText106()
                    Case SessionStatus.RemotePaused
                        Me.StatusText = TextTable.ReadText108()
                    Case SessionStatus.LocalEdited
                        Me.StatusText = TextTable.ReadText110()
                        _output.ShowHtml(TextTable.ReadText111(), Nothing)
                        ' An edit invalidates the run: the pending conversion is cancelled and the
                        ' history is emptied, which also turns CanGoBack off.
                        Me.CancelEvaluation()
                        Me._ClearExplanationStack()
                    Case SessionStatus.RemoteEdited
                        Me.StatusText = TextTable.ReadText110()
                        _output.ShowHtml(TextTable.ReadText112(), Nothing)
                        Me.CancelEvaluation()
                        Me._ClearExplanationStack()
                    Case SessionStatus.Stopped
                        Me.StatusText = TextTable.ReadText113()
                        _output.ShowHtml(Me.GetPromptText(), Nothing)
                        Me.CancelEvaluation()
                        Me._ClearExplanationStack()
                End Select
            End If
        End Set
    End Property

    ''' <summary>
    ''' Derived from the history: true only with two or more entries, since GoBack needs one entry
    ''' to drop and one to show. The setter ignores its value and only raises the change
    ''' notification, so bindings re-read the getter.
    ''' </summary>
    Public Property CanGoBack As Boolean
        Get
            Return _ExplanationStack.Count > 1
        End Get
        Private Set(ByVal value As Boolean)
            Me.RaisePropertyChanged(TextTable.ReadText104())
        End Set
    End Property

    Public Property PromptText As String
        Get
            Return _promptText
        End Get
        Set(ByVal value As String)
            If value <> _promptText Then
                _promptText = value
                Me.RaisePropertyChanged(TextTable.ReadText103())
            End If
        End Set
    End Property

    Public Property PromptKind As Global.Status.DisplayMode
        Get
            Return _promptKind
        End Get
        Set(ByVal value As Global.Status.DisplayMode)
            If value <> _promptKind Then
                _promptKind = value
                Me.RaisePropertyChanged(TextTable.ReadText102())
            End If
        End Set
    End Property

    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(ByVal value As String)
            If value <> _statusText Then
                _statusText = value
                Me.RaisePropertyChanged(TextTable.ReadText101())
            End If
        End Set
    End Property

    Public Property IsBusyIndicatorVisible As Boolean
        Get
            Return _isBusyIndicatorVisible
        End Get
        Private Set(ByVal value As Boolean)
            If value <> _isBusyIndicatorVisible Then
                _isBusyIndicatorVisible = value
                Me.RaisePropertyChanged(TextTable.ReadText100())
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set from the translator's BusyChanged event and by the wait path in EvaluateCode.
    ''' </summary>
    Public Property IsBusy As Boolean
        Get
            Return _isBusy
        End Get
        Private Set(ByVal value As Boolean)
            If value <> _isBusy Then
                _isBusy = value
                Me.RaisePropertyChanged(TextTable.ReadText099())
                Me._UpdateBusyIndicator()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirrors IsBusy into the indicator and switches the prompt between its busy text and style
    ''' and the normal ones. Called only from the IsBusy setter, after a real change.
    ''' </summary>
    Private Sub _UpdateBusyIndicator()
        Me.IsBusyIndicatorVisible = Me.IsBusy
        If Me.IsBusy Then
            Me.PromptText = TextTable.ReadText098()
            Me.PromptKind = Global.Status.DisplayMode.Busy
        Else
            Me.PromptText = TextTable.DecodeAt17810Len10()
            Me.PromptKind = Global.Status.DisplayMode.Normal
        End If
    End Sub
#End Region

End Class
