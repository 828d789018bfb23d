Public Class LibraryViewModel
    Inherits ViewModelBase

#Region "Entorno"
    Public Library As New PaletteEditor
    Private _loaded As Boolean = False
#End Region

#Region "Propiedades"
    Private _title As String = TextTable.ReadText117()
    Private _displayMode As Status.DisplayMode = Status.DisplayMode.ClassicPlayer
    Private _subtitle As String = Nothing
    Private _statusText As String = TextTable.ReadText118()

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            _title = value
            Me.RaisePropertyChanged(TextTable.ReadText103())
        End Set
    End Property
    Public Property DisplayMode As Status.DisplayMode
        Get
            Return _displayMode
        End Get
        Set(value As Status.DisplayMode)
            _displayMode = value
            Me.RaisePropertyChanged(TextTable.ReadText102())
        End Set
    End Property
    Public Property Subtitle As String
        Get
            Return _subtitle
        End Get
        Set(value As String)
            _subtitle = value
            Me.RaisePropertyChanged(TextTable.ReadText119())
        End Set
    End Property
    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(value As String)
            _statusText = value
            Me.RaisePropertyChanged(TextTable.ReadText101())
        End Set
    End Property
    ''' <summary>
    ''' Always returns Nothing, and assigned values are discarded.
    ''' </summary>
    Public Overrides Property Document As ContentModel
        Get
            Return Nothing
        End Get
        Set(value As ContentModel)
        End Set
    End Property
#End Region

#Region "Enumeraciones"
    ''' <summary>
    ''' Posted as the first element of the message array after each operation. Unknown marks a
    ''' cancel or a failure.
    ''' </summary>
    Public Enum ViewState
        Unknown = 0
        Ready = 1
        Saved = 2
        Added = 3
        Failed = 4
        Found = 5
    End Enum
#End Region

#Region "Constructores"
    Public Sub New(ByVal e As ApplicationContext)
        MyBase.New(e)
        ' UpdateStatusText takes no arguments; VB relaxed delegate conversion lets it handle
        ' the event anyway.
        AddHandler ActivationClient.Updated, AddressOf Me.UpdateStatusText
        ' Updated covers later changes, and this line sets the text when the client is already
        ' resolved at construction. If it isn't resolved, the initial field text stays until
        ' Updated fires.
        If ActivationClient.IsResolved Then Me.StatusText = TextTable.ReadText114() + ActivationClient.ActivationKey
    End Sub
#End Region

#Region "Metodos"
    Public Overrides Sub Activate()
        Me.Context.Activate()
    End Sub
    Public Sub AddItems(e As PaletteNode())
        Try
            Me.Library.SetGroup(e)
            Me.PostMessage(New Object() {ViewState.Added})
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Sub
    Public Sub RemoveItems(e As PaletteNode())
        Try
            Me.Library.AddGenerated(e)
            Me.PostMessage(New Object() {ViewState.Saved})
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Sub
    Public Sub CommitItems(e As PaletteNode())
        Try
            Me.Library.CloseBranch(e)
            Me.PostMessage(New Object() {ViewState.Saved})
            ' The notice is shown only after CloseBranch succeeded and Saved was posted.
            If Me.Library.IsRootExtended Then MessageNotifier.Show(Me.Context, TextTable.ReadText116(), TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Nodes that aren't CheckItem are skipped. Ready is posted even when nothing changed.
    ''' </summary>
    Public Sub SelectItems(e As PaletteNode())
        For Each item In e
            If TypeOf item Is CheckItem Then CType(item, CheckItem).IsMarked = True
        Next
        Me.PostMessage(New Object() {ViewState.Ready})
    End Sub
    Public Sub DeselectItems(e As PaletteNode())
        For Each item In e
            If TypeOf item Is CheckItem Then CType(item, CheckItem).IsMarked = False
        Next
        Me.PostMessage(New Object() {ViewState.Ready})
    End Sub
    ''' <summary>
    ''' Unlike the other item actions there is no Try here, so a failure reaches the caller and
    ''' no state is posted. ClearMarks runs before ClearChecked.
    ''' </summary>
    Public Sub ResetItems()
        Me.Library.ClearMarks()
        Me.Library.ClearChecked()
        Me.PostMessage(New Object() {ViewState.Ready})
    End Sub
    ''' <summary>
    ''' TypeOf also matches derived types, so the first branch that matches decides the message.
    ''' Every path ends by posting Unknown.
    ''' </summary>
    Private Sub ShowError(e As Exception)
        If TypeOf e Is ErrorCodeException Then
            ' Only error-code failures get a prefix and suffix around the message. Constraint
            ' and application errors show the message as it is, and any other exception gets a
            ' generic prefix.
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt25400Len28() + e.Message + TextTable.DecodeAt42Len2(), TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        ElseIf TypeOf e Is ConstraintViolationException Then
            MessageNotifier.Show(Me.Context, e.Message, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        ElseIf TypeOf e Is ApplicationException Then
            MessageNotifier.Show(Me.Context, e.Message, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        Else
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() + e.Message, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        End If
        Me.PostMessage(New Object() {ViewState.Unknown})
    End Sub
#End Region

#Region "Bit"
    Public Sub ReloadView()
        ViewModelBase.RaiseShowViewRequested(Of MainPanel)()
    End Sub
    ''' <summary>
    ''' Flips the stored setting; no state message is posted.
    ''' </summary>
    Public Sub ToggleOption()
        UpdateSettings.TrackStatistics = Not UpdateSettings.TrackStatistics
    End Sub
#End Region

#Region "Dispositivo"
    Private Sub OnActivationUpdated(sender As Object, e As EventArgs)
        Me.UpdateStatusText()
    End Sub
    Private Sub UpdateStatusText()
        If ActivationClient.IsResolved Then
            Me.StatusText = TextTable.ReadText114() + ActivationClient.ActivationKey
        Else
            Me.StatusText = TextTable.ReadText115()
        End If
    End Sub
#End Region

#Region "Bit"
    Public Async Function RunChecksAsync() As Task
        ' Because of OrElse, confirmation is asked only when the library is not initialized.
        ' Any answer other than Yes posts Unknown.
        If Me.Library.IsInitialized OrElse (Await MessageNotifier.ShowAsync(Me.Context, TextTable.DecodeAt17208Len132(), TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Question, MessageNotifier.MessageButtons.YesNo, Nothing)) = MessageNotifier.MessageStatus.Yes Then
            Dim comentario As String = LogicSymbols.UniversalQuantifier() & TextTable.DecodeAt6928Len30() & LogicSymbols.StrictImplication() & TextTable.DecodeAt6Len2() & LogicSymbols.ExistentialQuantifier() & TextTable.DecodeAt1812Len30() & LogicSymbols.Conjunction() & TextTable.DecodeAt6Len2() & LogicSymbols.Negation() & TextTable.DecodeAt820Len106()
            If Not UpdateSettings.NotifyOnUpdate Then
                comentario = String.Format(TextTable.DecodeAt3986Len208(), LogicSymbols.UniversalQuantifier(), LogicSymbols.StrictImplication(), LogicSymbols.ExistentialQuantifier(), LogicSymbols.Conjunction(), LogicSymbols.Negation())
            End If
            ' This runs after the template choice, so the strict-to-plain symbol swap applies
            ' to either version of the text.
            If Not UpdateSettings.AutoCheckEnabled Then
                comentario = comentario.Replace(LogicSymbols.StrictImplication(), LogicSymbols.Implication()).Replace(LogicSymbols.StrictEquivalence(), LogicSymbols.Equivalence())
            End If
            Await Me.RunChecksAsync(TextTable.DecodeAt37206Len152(), comentario, Nothing)
        Else
            Me.PostMessage(New Object() {ViewState.Unknown})
        End If
    End Function
    ''' <summary>
    ''' Retry loop: each failure awaits a new call that reuses the user's last answer as the
    ''' prefill, so the user edits the text instead of retyping it. Cancelling at any depth
    ''' posts Unknown and unwinds. Here e is the prompt and aa the prefill. The Integer? is
    ''' handed to the dialog, and only ErrorCodeException supplies it.
    ''' </summary>
    Private Async Function RunChecksAsync(e As String, Optional aa As String = "", Optional ab As Integer? = Nothing) As Task
        Dim ac = Await DialogRequest.RequestAsync(Me.Context, e, TextTable.DecodeAt34246Len24(), aa, ab)
        If ac.Choice <> DialogRequest.DialogChoice.Accept Then
            Me.PostMessage(New Object() {ViewState.Unknown})
            Return
        End If

        Dim ad As Exception = Nothing
        Try
            Me.Library.AddFromText(ac.Answer)
        Catch ex As Exception
            ad = ex
        End Try

        ' On success, Ready is posted before the title, subtitle and display mode change.
        If ad Is Nothing Then
            Me.PostMessage(New Object() {ViewState.Ready})
            Me.Title = TextTable.DecodeAt33582Len84()
            Me.Subtitle = TextTable.DecodeAt31538Len230()
            Me.DisplayMode = Status.DisplayMode.ClassicPlayer
            Return
        End If

        ' Select Case on GetType compares exact types, so a subclass of a listed exception
        ' falls through to Case Else and ends the retry loop with a generic message.
        Select Case ad.GetType
            Case GetType(NotSupportedException)
                Await Me.RunChecksAsync(ad.Message, ac.Answer, Nothing)
            Case GetType(ErrorCodeException)
                Await Me.RunChecksAsync(TextTable.DecodeAt42840Len28() + ad.Message + TextTable.DecodeAt16576Len24(), ac.Answer, DirectCast(ad, ErrorCodeException).ErrorCode)
            Case GetType(InvalidRequirementException)
                Await Me.RunChecksAsync(TextTable.DecodeAt9234Len34() + ad.Message + TextTable.DecodeAt16578Len22(), ac.Answer, Nothing)
            Case GetType(RequirementEvaluationException)
                Await Me.RunChecksAsync(TextTable.DecodeAt25160Len64() + ad.Message + TextTable.DecodeAt16578Len22(), ac.Answer, Nothing)
            Case Else
                MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() + ad.Message, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Me.PostMessage(New Object() {ViewState.Unknown})
        End Select
    End Function
    Public Async Function ImportItemsAsync(e As PaletteNode()) As Task
        Try
            ' Import is refused while the group is extended. The exception goes through
            ' ShowError like any other failure.
            If Me.Library.IsGroupExtended Then
                Throw New ApplicationException(TextTable.DecodeAt36862Len136())
            End If
            Await Me.ImportItemsAsync(Me.Library.ValidateCheckItem(e).Name)
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Function
    ''' <summary>
    ''' The parameter roles differ from RunChecksAsync: e is the prefill and aa the prompt. A
    ''' Nothing prompt is replaced by the default one, so the public overload opens the dialog
    ''' with the item's name filled in.
    ''' </summary>
    Private Async Function ImportItemsAsync(e As String, Optional aa As String = vbNullString, Optional ab As Integer? = Nothing) As Task
        If aa Is Nothing Then aa = TextTable.DecodeAt23662Len90()
        Dim ac = Await DialogRequest.RequestAsync(Me.Context, aa, TextTable.DecodeAt21800Len32(), e, ab)
        If ac.Choice <> DialogRequest.DialogChoice.Accept Then
            Me.PostMessage(New Object() {ViewState.Unknown})
            Return
        End If

        Dim ad As Exception = Nothing
        Try
            Me.Library.SplitBranch(ac.Answer)
        Catch ex As Exception
            ad = ex
        End Try

        If ad Is Nothing Then
            Me.PostMessage(New Object() {ViewState.Saved})
            Return
        End If

        Select Case ad.GetType
            Case GetType(NotSupportedException)
                Await Me.ImportItemsAsync(ac.Answer, ad.Message, Nothing)
            Case GetType(ErrorCodeException)
                Await Me.ImportItemsAsync(ac.Answer, TextTable.DecodeAt25400Len28() + ad.Message + TextTable.DecodeAt16576Len24(), DirectCast(ad, ErrorCodeException).ErrorCode)
            Case GetType(InvalidRequirementException)
                Await Me.ImportItemsAsync(ac.Answer, TextTable.DecodeAt9234Len34() + ad.Message + TextTable.DecodeAt16578Len22(), Nothing)
            Case GetType(RequirementEvaluationException)
                Await Me.ImportItemsAsync(ac.Answer, TextTable.DecodeAt9234Len34() + ad.Message + TextTable.DecodeAt16578Len22(), Nothing)
            Case Else
                MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() + ad.Message, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Me.PostMessage(New Object() {ViewState.Unknown})
        End Select
    End Function
    Public Async Function DeleteItemsAsync(e As PaletteNode()) As Task
        Try
            Await Me.DeleteItemsAsync(Me.Library.ValidateCheckItem(e))
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Function
    ''' <summary>
    ''' A Nothing prompt, the default, means a first attempt with no dialog and an empty name.
    ''' Only a UnitException from AddNamed leads to asking the user for a name.
    ''' </summary>
    Private Async Function DeleteItemsAsync(e As CheckItem, Optional aa As String = vbNullString, Optional ab As String = "", Optional ac As Integer? = Nothing) As Task
        Dim ad As DialogRequest.DialogResult = Nothing
        Dim ae As Exception = Nothing
        Try
            If aa Is Nothing Then
                Me.Library.AddNamed(e, String.Empty)
            Else
                ad = Await DialogRequest.RequestAsync(Me.Context, aa, TextTable.DecodeAt20878Len54(), ab, Nothing)
                If ad.Choice <> DialogRequest.DialogChoice.Accept Then
                    Me.PostMessage(New Object() {ViewState.Unknown})
                    Return
                End If
                Me.Library.AddNamed(e, ad.Answer)
            End If
        Catch ex As Exception
            ae = ex
        End Try

        If ae Is Nothing Then
            Me.PostMessage(New Object() {ViewState.Saved})
        Else
            Select Case ae.GetType
                Case GetType(UnitException)
                    ' A UnitException retries with a fixed prompt and an empty prefill. The
                    ' prompt is not Nothing, so the next call shows the dialog.
                    Await Me.DeleteItemsAsync(e, TextTable.DecodeAt19622Len130(), "", Nothing)
                Case GetType(InvalidRequirementException)
                    ' ad is still Nothing after the silent first attempt, so the retry prefill
                    ' falls back to an empty string.
                    Await Me.DeleteItemsAsync(e, TextTable.DecodeAt9234Len34() + ae.Message + TextTable.DecodeAt16578Len22(), If(ad?.Answer, String.Empty), Nothing)
                Case GetType(RequirementEvaluationException)
                    Await Me.DeleteItemsAsync(e, TextTable.DecodeAt16480Len120(), If(ad?.Answer, String.Empty), Nothing)
                Case GetType(ConstraintViolationException)
                    Await Me.DeleteItemsAsync(e, ae.Message + TextTable.DecodeAt16578Len22(), If(ad?.Answer, String.Empty), Nothing)
                Case Else
                    Me.ShowError(ae)
            End Select
        End If
    End Function
    Public Async Function ProcessItemsAsync(e As PaletteNode()) As Task
        Try
            Await Me.ProcessItemsAsync(Me.Library.ValidateCheckItem(e))
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Function
    ''' <summary>
    ''' This uses the same silent-first, then-prompt flow as DeleteItemsAsync, around
    ''' AddReferenced. Here the Integer? is also passed to the dialog.
    ''' </summary>
    Private Async Function ProcessItemsAsync(e As CheckItem, Optional aa As String = vbNullString, Optional ab As String = "", Optional ac As Integer? = Nothing) As Task
        Dim ad As DialogRequest.DialogResult = Nothing
        Dim ae As Exception = Nothing
        Try
            If aa Is Nothing Then
                Me.Library.AddReferenced(e, String.Empty)
            Else
                ad = Await DialogRequest.RequestAsync(Me.Context, aa, TextTable.DecodeAt13756Len50(), ab, ac)
                If ad.Choice <> DialogRequest.DialogChoice.Accept Then
                    Me.PostMessage(New Object() {ViewState.Unknown})
                    Return
                End If
                Me.Library.AddReferenced(e, ad.Answer)
            End If
        Catch ex As Exception
            ae = ex
        End Try

        If ae Is Nothing Then
            Me.PostMessage(New Object() {ViewState.Saved})
        Else
            Select Case ae.GetType
                Case GetType(UnitException)
                    Await Me.ProcessItemsAsync(e, TextTable.DecodeAt12654Len84(), "", Nothing)
                Case GetType(ErrorCodeException)
                    Await Me.ProcessItemsAsync(e, ae.Message + TextTable.DecodeAt16576Len24(), If(ad?.Answer, String.Empty), DirectCast(ae, ErrorCodeException).ErrorCode)
                Case GetType(InvalidRequirementException)
                    Await Me.ProcessItemsAsync(e, TextTable.DecodeAt9234Len34() + ae.Message + TextTable.DecodeAt16578Len22(), If(ad?.Answer, String.Empty), Nothing)
                Case GetType(RequirementEvaluationException)
                    Await Me.ProcessItemsAsync(e, TextTable.DecodeAt10272Len58() + ae.Message + TextTable.DecodeAt16578Len22(), If(ad?.Answer, String.Empty), Nothing)
                Case GetType(ConstraintViolationException)
                    Await Me.ProcessItemsAsync(e, ae.Message + TextTable.DecodeAt16578Len22(), If(ad?.Answer, String.Empty), Nothing)
                Case Else
                    Me.ShowError(ae)
            End Select
        End If
    End Function
    Public Async Function ValidateItemsAsync(e As PaletteNode()) As Task
        Try
            ' Accepts zero items, one check item or two check items. Any other count, or a
            ' node that isn't a check item, raises an ApplicationException that ShowError
            ' displays. Case 0 also passes Nothing as the prompt, so the first attempt runs
            ' without a dialog.
            Select Case e.Length
                Case 0
                    Await Me.ValidateItemsAsync(Nothing, Nothing, Nothing)
                Case 1
                    If Not PaletteEditor.IsCheckItem(e(0)) Then
                        Throw New ApplicationException(Me.Library._errorNotCheckItemMessage)
                    End If
                    Await Me.ValidateItemsAsync(CType(e(0), CheckItem), Nothing)
                Case 2
                    If Not PaletteEditor.IsCheckItem(e(0)) Then
                        Throw New ApplicationException(Me.Library._errorNotBothCheckItemsMessage)
                    End If
                    If Not PaletteEditor.IsCheckItem(e(1)) Then
                        Throw New ApplicationException(Me.Library._errorNotBothCheckItemsMessage)
                    End If
                    Await Me.ValidateItemsAsync(CType(e(0), CheckItem), CType(e(1), CheckItem))
                Case Else
                    Throw New ApplicationException(Me.Library._errorMoreThanTwoItemsMessage)
            End Select
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Function
    ''' <summary>
    ''' This uses the same flow around AddBinary. Either item may be Nothing, because the public
    ''' overload passes Nothing for items that weren't given.
    ''' </summary>
    Private Async Function ValidateItemsAsync(e As CheckItem, aa As CheckItem, Optional ab As String = vbNullString, Optional ac As String = "", Optional ad As Integer? = Nothing) As Task
        Dim ae As DialogRequest.DialogResult = Nothing
        Dim af As Exception = Nothing
        Try
            If ab Is Nothing Then
                Me.Library.AddBinary(e, aa, String.Empty)
            Else
                ae = Await DialogRequest.RequestAsync(Me.Context, ab, TextTable.DecodeAt9062Len26(), ac, ad)
                If ae.Choice <> DialogRequest.DialogChoice.Accept Then
                    Me.PostMessage(New Object() {ViewState.Unknown})
                    Return
                End If
                Me.Library.AddBinary(e, aa, ae.Answer)
            End If
        Catch ex As Exception
            af = ex
        End Try

        If af Is Nothing Then
            Me.PostMessage(New Object() {ViewState.Saved})
        Else
            Select Case af.GetType
                Case GetType(UnitException)
                    Dim strA As String = String.Empty
                    Dim strB As String = String.Empty
                    ' The prompt depends on which items are present. With two items, the
                    ' prefill is the other item's name when one item's main operator is '='
                    ' after outer groups are stripped. For example, if only e's main operator
                    ' is '=', aa.Name is offered. When both are '=', the prefill stays empty.
                    If e Is Nothing AndAlso aa Is Nothing Then
                        strA = TextTable.DecodeAt8392Len170()
                    ElseIf e IsNot Nothing And aa Is Nothing Then
                        strA = TextTable.DecodeAt5056Len150()
                        strB = e.Name
                    ElseIf e Is Nothing And aa IsNot Nothing Then
                        strA = TextTable.DecodeAt5056Len150()
                        strB = aa.Name
                    Else
                        strA = TextTable.DecodeAt1356Len152()
                        If ExpressionUtil.MainOperator(ExpressionUtil.StripOuterGroups(e.Name)) = "="c Then
                            strB = aa.Name
                        End If
                        If ExpressionUtil.MainOperator(ExpressionUtil.StripOuterGroups(aa.Name)) = "="c Then
                            strB = e.Name
                        End If
                        If ExpressionUtil.MainOperator(ExpressionUtil.StripOuterGroups(e.Name)) = "="c AndAlso ExpressionUtil.MainOperator(ExpressionUtil.StripOuterGroups(aa.Name)) = "="c Then
                            strB = String.Empty
                        End If
                    End If
                    ' No error code is passed here, so the dialog receives Nothing for it.
                    Await Me.ValidateItemsAsync(e, aa, strA, strB)
                Case GetType(NotSupportedException)
                    Await Me.ValidateItemsAsync(e, aa, af.Message, If(ae?.Answer, String.Empty), Nothing)
                Case GetType(ErrorCodeException)
                    Await Me.ValidateItemsAsync(e, aa, TextTable.DecodeAt25400Len28() + af.Message + TextTable.DecodeAt16576Len24(), If(ae?.Answer, String.Empty), DirectCast(af, ErrorCodeException).ErrorCode)
                Case GetType(InvalidRequirementException)
                    Await Me.ValidateItemsAsync(e, aa, TextTable.DecodeAt9234Len34() + af.Message + TextTable.DecodeAt16578Len22(), If(ae?.Answer, String.Empty), Nothing)
                Case GetType(RequirementEvaluationException)
                    Await Me.ValidateItemsAsync(e, aa, TextTable.DecodeAt41310Len74() + af.Message + TextTable.DecodeAt16578Len22(), If(ae?.Answer, String.Empty), Nothing)
                Case GetType(ConstraintViolationException)
                    Await Me.ValidateItemsAsync(e, aa, af.Message + TextTable.DecodeAt16578Len22(), If(ae?.Answer, String.Empty), Nothing)
                Case Else
                    Me.ShowError(af)
            End Select
        End If
    End Function
    Public Async Function OpenPageAsync(Optional e As String = Nothing) As Task
        If e Is Nothing Then e = TextTable.DecodeAt38162Len164()

        Dim ad = Await DialogRequest.RequestAsync(Me.Context, e, TextTable.DecodeAt23854Len28(), "", Nothing)
        ' Cancel and success both jump to the end without posting any state.
        If ad.Choice <> DialogRequest.DialogChoice.Accept Then
            GoTo ohe
        End If

        Dim ag As Exception = Nothing
        Try
            ' The answer is split on both commas and semicolons. Empty pieces are kept,
            ' because String.Split keeps them by default.
            Dim numarry = Me.Library.FindIndices(ad.Answer.Split(","c, ";"c))
            ' Found is the only state posted with a second element, the indices returned by
            ' FindIndices.
            Me.PostMessage(New Object() {ViewState.Found, numarry})
        Catch ex As Exception
            ag = ex
        End Try

        If ag Is Nothing Then GoTo ohe

        ' The prefix is added only when the prompt doesn't already contain the marker text.
        ' The retry reopens the dialog with an empty answer and without the error's message.
        If Not e.Contains(TextTable.DecodeAt2256Len14()) Then
            e = TextTable.DecodeAt27440Len30() + e
        End If

        Await Me.OpenPageAsync(e)
ohe:
    End Function
    ''' <summary>
    ''' Async Sub: callers can't await it or observe its exceptions. Library errors are caught
    ''' below and shown.
    ''' </summary>
    Public Async Sub RemoveItemsAsync(e As PaletteNode())
        ' Exactly one node is required. Otherwise an error is shown and Unknown is posted
        ' before any confirmation is asked.
        If e.Length <> 1 Then
            MessageNotifier.Show(Me.Context, Me.Library._errorSingleLabelMessage, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
            Me.PostMessage(New Object() {ViewState.Unknown})
            Return
        End If

        If (Await MessageNotifier.ShowAsync(Me.Context, TextTable.DecodeAt34776Len146(), TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Question, MessageNotifier.MessageButtons.YesNo, Nothing)) = MessageNotifier.MessageStatus.Yes Then
            Dim item As PaletteNode = e(0)
            Try
                ' Only CheckItem and LabelItem nodes are removed. Any other node type changes
                ' nothing but still posts Ready.
                If TypeOf item Is CheckItem Then Me.Library.RemoveItem(item)
                If TypeOf item Is LabelItem Then Me.Library.RemoveItem(item)
                Me.PostMessage(New Object() {ViewState.Ready})
            Catch ex As Exception
                MessageNotifier.Show(Me.Context, ex.Message, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Me.PostMessage(New Object() {ViewState.Unknown})
            End Try
        End If
    End Sub
#End Region

End Class
