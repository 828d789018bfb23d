''' <summary>
''' A view model that turns UI actions on arrays of PaletteNode into calls on one PaletteEditor and
''' reports each outcome by posting a ViewState value through PostMessage. Simple actions call the
''' editor once and send any exception to ShowError, which shows a notice and posts Unknown. Actions
''' that need text open a dialog through DialogRequest, try the editor call, and on chosen exception
''' types await themselves again with a new prompt. That loop ends on success, on cancel, or when an
''' unmatched type reaches a notice. The status text follows ActivationClient through its Updated
''' event, and each bindable property raises a change notification when set.
''' </summary>
Public Class LibraryViewModel
    Inherits ViewModelBase

#Region "Entorno"
    ''' <summary>
    ''' Every action in this class works on this one editor. It is a public field, so code holding
    ''' the view model reaches the same instance.
    ''' </summary>
    Public Library As New PaletteEditor
    Private _loaded As Boolean = False
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Title and StatusText start with these table texts until something assigns them. The
    ''' constructor replaces the status only when activation is already resolved.
    ''' </summary>
    Private _title As String = TextTable.ReadText117()
    Private _displayMode As Status.DisplayMode = Status.DisplayMode.ClassicPlayer
    Private _subtitle As String = Nothing
    Private _statusText As String = TextTable.ReadText118()

    ''' <summary>
    ''' Each setter stores the value and raises the change notification every time, with no check
    ''' for an equal value; the property name passed is read from TextTable.
    ''' </summary>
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
    ''' This override always returns Nothing and its setter discards the value, so this view model
    ''' holds no document.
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
    ''' A ViewState is the first element of every message posted here. Found is the only one posted
    ''' with a second element, the indices from OpenPageAsync. Unknown marks a cancel or an error.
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
    ''' <summary>
    ''' The handler is attached before the resolved check. If activation is not resolved yet,
    ''' StatusText keeps its ReadText118 start value, not the ReadText115 text that UpdateStatusText
    ''' sets for that state.
    ''' </summary>
    Public Sub New(ByVal context As ApplicationContext)
        MyBase.New(context)
        AddHandler ActivationClient.Updated, AddressOf Me.UpdateStatusText
        If ActivationClient.IsResolved Then Me.StatusText = TextTable.ReadText114() + ActivationClient.ActivationKey
    End Sub
#End Region

#Region "Metodos"
    Public Overrides Sub Activate()
        ' The activation is passed straight to the application context.
        Me.Context.Activate()
    End Sub
    ''' <summary>
    ''' Added is posted only if SetGroup returns normally. A throw goes to ShowError, which posts
    ''' Unknown instead.
    ''' </summary>
    Public Sub AddItems(nodes As PaletteNode())
        Try
            Me.Library.SetGroup(nodes)
            Me.PostMessage(New Object() {ViewState.Added})
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The nodes go to Library.AddGenerated, and Saved is posted on success. A failure reaches
    ''' ShowError.
    ''' </summary>
    Public Sub RemoveItems(nodes As PaletteNode())
        Try
            Me.Library.AddGenerated(nodes)
            Me.PostMessage(New Object() {ViewState.Saved})
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Sub
    Public Sub CommitItems(nodes As PaletteNode())
        Try
            ' If CloseBranch throws, neither Saved nor the notice happens. ShowError reports the
            ' error instead.
            Me.Library.CloseBranch(nodes)
            Me.PostMessage(New Object() {ViewState.Saved})
            ' The notice is shown only after CloseBranch succeeded and Saved was posted.
            If Me.Library.IsRootExtended Then MessageNotifier.Show(Me.Context, TextTable.ReadText116(), TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Nodes that are not CheckItem are skipped. Ready is posted even when nothing was marked,
    ''' including for an empty array. There is no Try, so a Nothing array throws to the caller.
    ''' </summary>
    Public Sub SelectItems(nodes As PaletteNode())
        For Each item In nodes
            If TypeOf item Is CheckItem Then CType(item, CheckItem).IsMarked = True
        Next
        Me.PostMessage(New Object() {ViewState.Ready})
    End Sub
    ''' <summary>
    ''' This mirrors SelectItems with IsMarked set to False, and it has the same skip and Ready
    ''' rules.
    ''' </summary>
    Public Sub DeselectItems(nodes As PaletteNode())
        For Each item In nodes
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
    ''' The checks run in order, and TypeOf also matches derived types, so the first matching branch
    ''' decides the text. ErrorCodeException messages are wrapped in two fixed texts.
    ''' ConstraintViolationException and ApplicationException messages are shown as they are. Any
    ''' other type gets a fixed prefix. Every branch uses Info severity with an Ok button.
    ''' </summary>
    Private Sub ShowError(e As Exception)
        If TypeOf e Is ErrorCodeException Then
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt25400Len28() + e.Message + TextTable.DecodeAt42Len2(), TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        ElseIf TypeOf e Is ConstraintViolationException Then
            MessageNotifier.Show(Me.Context, e.Message, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        ElseIf TypeOf e Is ApplicationException Then
            MessageNotifier.Show(Me.Context, e.Message, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        Else
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() + e.Message, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        End If
        ' Show is not awaited, so Unknown is posted right after the notice is requested, whichever
        ' branch ran.
        Me.PostMessage(New Object() {ViewState.Unknown})
    End Sub
#End Region

#Region "Bit"
    Public Sub ReloadView()
        ' This asks, through the base class, for the MainPanel view to be shown.
        ViewModelBase.RaiseShowViewRequested(Of MainPanel)()
    End Sub
    Public Sub ToggleOption()
        ' Each call flips the shared setting, so two calls restore the value it had.
        UpdateSettings.TrackStatistics = Not UpdateSettings.TrackStatistics
    End Sub
#End Region

#Region "Dispositivo"
    ''' <summary>
    ''' This has the standard event handler signature and only forwards to UpdateStatusText.
    ''' </summary>
    Private Sub OnActivationUpdated(sender As Object, e As EventArgs)
        Me.UpdateStatusText()
    End Sub
    ''' <summary>
    ''' A resolved activation shows a fixed text followed by the key. Otherwise a different fixed
    ''' text replaces the whole status.
    ''' </summary>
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
            ' The default prefill alternates symbols from LogicSymbols with table texts in a fixed
            ' order.
            Dim comentario As String = LogicSymbols.UniversalQuantifier() & TextTable.DecodeAt6928Len30() & LogicSymbols.StrictImplication() & TextTable.DecodeAt6Len2() & LogicSymbols.ExistentialQuantifier() & TextTable.DecodeAt1812Len30() & LogicSymbols.Conjunction() & TextTable.DecodeAt6Len2() & LogicSymbols.Negation() & TextTable.DecodeAt820Len106()
            If Not UpdateSettings.ColonQuantifiers Then
                ' When ColonQuantifiers is off, a format string replaces the whole text.
                ' String.Format gets the same five symbols as arguments 0 to 4.
                comentario = String.Format(TextTable.DecodeAt3986Len208(), LogicSymbols.UniversalQuantifier(), LogicSymbols.StrictImplication(), LogicSymbols.ExistentialQuantifier(), LogicSymbols.Conjunction(), LogicSymbols.Negation())
            End If
            If Not UpdateSettings.DoubleArrows Then
                ' This runs after either version is built, so it applies to both. Each
                ' StrictImplication becomes Implication and each StrictEquivalence becomes
                ' Equivalence.
                comentario = comentario.Replace(LogicSymbols.StrictImplication(), LogicSymbols.Implication()).Replace(LogicSymbols.StrictEquivalence(), LogicSymbols.Equivalence())
            End If
            ' The built text is the dialog's prefill, not its prompt. No error code is passed on
            ' the first try.
            Await Me.RunChecksAsync(TextTable.DecodeAt37206Len152(), comentario, Nothing)
        Else
            Me.PostMessage(New Object() {ViewState.Unknown})
        End If
    End Function
    ''' <summary>
    ''' Retry loop: each failure awaits a new call that reuses the user's last answer as the
    ''' prefill, so the user edits the text instead of retyping it. Cancelling at any depth
    ''' posts Unknown and unwinds. The error code is handed to the dialog, and only
    ''' ErrorCodeException supplies it.
    ''' </summary>
    Private Async Function RunChecksAsync(prompt As String, Optional prefill As String = "", Optional errorCode As Integer? = Nothing) As Task
        Dim reply = Await DialogRequest.RequestAsync(Me.Context, prompt, TextTable.DecodeAt34246Len24(), prefill, errorCode)
        If reply.Choice <> DialogRequest.DialogChoice.Accept Then
            Me.PostMessage(New Object() {ViewState.Unknown})
            Return
        End If

        Dim failure As Exception = Nothing
        Try
            ' Only AddFromText sits inside the Try. A failure in the dialog call itself propagates
            ' to whoever awaits this method.
            Me.Library.AddFromText(reply.Answer)
        Catch ex As Exception
            failure = ex
        End Try

        If failure Is Nothing Then
            ' Ready is posted before the title, subtitle and mode change, so a message handler
            ' sees the old values.
            Me.PostMessage(New Object() {ViewState.Ready})
            Me.Title = TextTable.DecodeAt33582Len84()
            Me.Subtitle = TextTable.DecodeAt31538Len230()
            Me.DisplayMode = Status.DisplayMode.ClassicPlayer
            Return
        End If

        ' Select Case compares Type objects for equality, so only the exact types listed match. A
        ' derived exception goes to Case Else, unlike the TypeOf checks in ShowError.
        Select Case failure.GetType
            Case GetType(NotSupportedException)
                ' For NotSupportedException, the exception message itself becomes the next prompt,
                ' with no added text.
                Await Me.RunChecksAsync(failure.Message, reply.Answer, Nothing)
            Case GetType(ErrorCodeException)
                Await Me.RunChecksAsync(TextTable.DecodeAt42840Len28() + failure.Message + TextTable.DecodeAt16576Len24(), reply.Answer, DirectCast(failure, ErrorCodeException).ErrorCode)
            Case GetType(InvalidRequirementException)
                Await Me.RunChecksAsync(TextTable.DecodeAt9234Len34() + failure.Message + TextTable.DecodeAt16578Len22(), reply.Answer, Nothing)
            Case GetType(RequirementEvaluationException)
                Await Me.RunChecksAsync(TextTable.DecodeAt25160Len64() + failure.Message + TextTable.DecodeAt16578Len22(), reply.Answer, Nothing)
            Case Else
                ' Unmatched types end the loop with a notice and Unknown, without another dialog.
                MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() + failure.Message, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Me.PostMessage(New Object() {ViewState.Unknown})
        End Select
    End Function
    Public Async Function ImportItemsAsync(nodes As PaletteNode()) As Task
        Try
            ' An extended group stops the action before any dialog opens. The ApplicationException
            ' is caught below, so ShowError shows its message unchanged and posts Unknown.
            If Me.Library.IsGroupExtended Then
                Throw New ApplicationException(TextTable.DecodeAt36862Len136())
            End If
            ' ValidateCheckItem runs first. If it throws, no dialog opens and ShowError handles
            ' the exception. Its Name becomes the first prefill.
            Await Me.ImportItemsAsync(Me.Library.ValidateCheckItem(nodes).Name)
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Unlike RunChecksAsync, this takes the prefill first and the prompt second. A
    ''' Nothing prompt is replaced by the default one, so the public overload opens the dialog
    ''' with the item's name filled in.
    ''' </summary>
    Private Async Function ImportItemsAsync(prefill As String, Optional prompt As String = vbNullString, Optional errorCode As Integer? = Nothing) As Task
        If prompt Is Nothing Then prompt = TextTable.DecodeAt23662Len90()
        Dim reply = Await DialogRequest.RequestAsync(Me.Context, prompt, TextTable.DecodeAt21800Len32(), prefill, errorCode)
        If reply.Choice <> DialogRequest.DialogChoice.Accept Then
            Me.PostMessage(New Object() {ViewState.Unknown})
            Return
        End If

        Dim failure As Exception = Nothing
        Try
            ' Saved is posted only when SplitBranch returns normally. Its exceptions are captured
            ' so the retry choice below can be made outside the Catch.
            Me.Library.SplitBranch(reply.Answer)
        Catch ex As Exception
            failure = ex
        End Try

        If failure Is Nothing Then
            Me.PostMessage(New Object() {ViewState.Saved})
            Return
        End If

        ' InvalidRequirementException and RequirementEvaluationException build the same prompt
        ' here. The ErrorCodeException branch uses the same prefix as ShowError and passes the
        ' code to the dialog.
        Select Case failure.GetType
            Case GetType(NotSupportedException)
                Await Me.ImportItemsAsync(reply.Answer, failure.Message, Nothing)
            Case GetType(ErrorCodeException)
                Await Me.ImportItemsAsync(reply.Answer, TextTable.DecodeAt25400Len28() + failure.Message + TextTable.DecodeAt16576Len24(), DirectCast(failure, ErrorCodeException).ErrorCode)
            Case GetType(InvalidRequirementException)
                Await Me.ImportItemsAsync(reply.Answer, TextTable.DecodeAt9234Len34() + failure.Message + TextTable.DecodeAt16578Len22(), Nothing)
            Case GetType(RequirementEvaluationException)
                Await Me.ImportItemsAsync(reply.Answer, TextTable.DecodeAt9234Len34() + failure.Message + TextTable.DecodeAt16578Len22(), Nothing)
            Case Else
                MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() + failure.Message, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Me.PostMessage(New Object() {ViewState.Unknown})
        End Select
    End Function
    Public Async Function DeleteItemsAsync(nodes As PaletteNode()) As Task
        Try
            ' The item that ValidateCheckItem returns is passed on. A throw from it, or any
            ' exception that escapes the awaited retry chain, reaches ShowError.
            Await Me.DeleteItemsAsync(Me.Library.ValidateCheckItem(nodes))
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Function
    ''' <summary>
    ''' The first call has a Nothing prompt, so it tries AddNamed with an empty name and opens no
    ''' dialog. Only a failure leads to a dialog. The dialog call is inside the Try, so its
    ''' exceptions are dispatched by type like AddNamed's.
    ''' </summary>
    Private Async Function DeleteItemsAsync(item As CheckItem, Optional prompt As String = vbNullString, Optional prefill As String = "", Optional errorCode As Integer? = Nothing) As Task
        Dim reply As DialogRequest.DialogResult = Nothing
        Dim failure As Exception = Nothing
        Try
            If prompt Is Nothing Then
                Me.Library.AddNamed(item, String.Empty)
            Else
                ' This dialog always receives Nothing as the error code, whatever errorCode holds.
                ' There is also no ErrorCodeException case below, so that type reaches ShowError.
                reply = Await DialogRequest.RequestAsync(Me.Context, prompt, TextTable.DecodeAt20878Len54(), prefill, Nothing)
                If reply.Choice <> DialogRequest.DialogChoice.Accept Then
                    Me.PostMessage(New Object() {ViewState.Unknown})
                    Return
                End If
                Me.Library.AddNamed(item, reply.Answer)
            End If
        Catch ex As Exception
            failure = ex
        End Try

        If failure Is Nothing Then
            Me.PostMessage(New Object() {ViewState.Saved})
        Else
            Select Case failure.GetType
                Case GetType(UnitException)
                    ' UnitException always restarts with a fixed prompt and an empty field, even
                    ' after a typed answer.
                    Await Me.DeleteItemsAsync(item, TextTable.DecodeAt19622Len130(), "", Nothing)
                Case GetType(InvalidRequirementException)
                    ' reply is still Nothing after the silent first attempt, so the retry prefill
                    ' falls back to an empty string.
                    Await Me.DeleteItemsAsync(item, TextTable.DecodeAt9234Len34() + failure.Message + TextTable.DecodeAt16578Len22(), If(reply?.Answer, String.Empty), Nothing)
                Case GetType(RequirementEvaluationException)
                    Await Me.DeleteItemsAsync(item, TextTable.DecodeAt16480Len120(), If(reply?.Answer, String.Empty), Nothing)
                Case GetType(ConstraintViolationException)
                    Await Me.DeleteItemsAsync(item, failure.Message + TextTable.DecodeAt16578Len22(), If(reply?.Answer, String.Empty), Nothing)
                Case Else
                    ' ShowError also posts Unknown, so every exit from this loop posts exactly one
                    ' state.
                    Me.ShowError(failure)
            End Select
        End If
    End Function
    Public Async Function ProcessItemsAsync(nodes As PaletteNode()) As Task
        Try
            Await Me.ProcessItemsAsync(Me.Library.ValidateCheckItem(nodes))
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Function
    ''' <summary>
    ''' This works like the private DeleteItemsAsync, with AddReferenced in place of AddNamed. Here
    ''' the dialog does receive errorCode, and ErrorCodeException has its own retry case.
    ''' </summary>
    Private Async Function ProcessItemsAsync(item As CheckItem, Optional prompt As String = vbNullString, Optional prefill As String = "", Optional errorCode As Integer? = Nothing) As Task
        Dim reply As DialogRequest.DialogResult = Nothing
        Dim failure As Exception = Nothing
        Try
            If prompt Is Nothing Then
                Me.Library.AddReferenced(item, String.Empty)
            Else
                reply = Await DialogRequest.RequestAsync(Me.Context, prompt, TextTable.DecodeAt13756Len50(), prefill, errorCode)
                If reply.Choice <> DialogRequest.DialogChoice.Accept Then
                    Me.PostMessage(New Object() {ViewState.Unknown})
                    Return
                End If
                Me.Library.AddReferenced(item, reply.Answer)
            End If
        Catch ex As Exception
            failure = ex
        End Try

        If failure Is Nothing Then
            Me.PostMessage(New Object() {ViewState.Saved})
        Else
            Select Case failure.GetType
                Case GetType(UnitException)
                    Await Me.ProcessItemsAsync(item, TextTable.DecodeAt12654Len84(), "", Nothing)
                Case GetType(ErrorCodeException)
                    ' Unlike the other methods, the ErrorCodeException prompt has no leading text.
                    ' The message is followed by the usual suffix, and the code goes to the
                    ' dialog.
                    Await Me.ProcessItemsAsync(item, failure.Message + TextTable.DecodeAt16576Len24(), If(reply?.Answer, String.Empty), DirectCast(failure, ErrorCodeException).ErrorCode)
                Case GetType(InvalidRequirementException)
                    Await Me.ProcessItemsAsync(item, TextTable.DecodeAt9234Len34() + failure.Message + TextTable.DecodeAt16578Len22(), If(reply?.Answer, String.Empty), Nothing)
                Case GetType(RequirementEvaluationException)
                    Await Me.ProcessItemsAsync(item, TextTable.DecodeAt10272Len58() + failure.Message + TextTable.DecodeAt16578Len22(), If(reply?.Answer, String.Empty), Nothing)
                Case GetType(ConstraintViolationException)
                    Await Me.ProcessItemsAsync(item, failure.Message + TextTable.DecodeAt16578Len22(), If(reply?.Answer, String.Empty), Nothing)
                Case Else
                    Me.ShowError(failure)
            End Select
        End If
    End Function
    Public Async Function ValidateItemsAsync(nodes As PaletteNode()) As Task
        Try
            ' The array length picks the form. Zero nodes means both items are Nothing, one node
            ' fills only firstItem, and two nodes fill both. More than two throws before any
            ' editor call. A Nothing array throws NullReferenceException here, which ShowError
            ' reports.
            Select Case nodes.Length
                Case 0
                    ' The third argument is the prompt. Passing Nothing keeps the first attempt
                    ' silent, as in the other calls.
                    Await Me.ValidateItemsAsync(Nothing, Nothing, Nothing)
                Case 1
                    ' Each node is checked before the CType cast, so a wrong node type becomes an
                    ' ApplicationException with the editor's message and not an
                    ' InvalidCastException.
                    If Not PaletteEditor.IsCheckItem(nodes(0)) Then
                        Throw New ApplicationException(Me.Library._errorNotCheckItemMessage)
                    End If
                    Await Me.ValidateItemsAsync(CType(nodes(0), CheckItem), Nothing)
                Case 2
                    If Not PaletteEditor.IsCheckItem(nodes(0)) Then
                        Throw New ApplicationException(Me.Library._errorNotBothCheckItemsMessage)
                    End If
                    If Not PaletteEditor.IsCheckItem(nodes(1)) Then
                        Throw New ApplicationException(Me.Library._errorNotBothCheckItemsMessage)
                    End If
                    Await Me.ValidateItemsAsync(CType(nodes(0), CheckItem), CType(nodes(1), CheckItem))
                Case Else
                    Throw New ApplicationException(Me.Library._errorMoreThanTwoItemsMessage)
            End Select
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Function
    ''' <summary>
    ''' The first attempt calls AddBinary with an empty text and no dialog. Either item may be
    ''' Nothing. A retry reuses the same two items, and only the prompt, prefill and error code
    ''' change.
    ''' </summary>
    Private Async Function ValidateItemsAsync(firstItem As CheckItem, secondItem As CheckItem, Optional prompt As String = vbNullString, Optional prefill As String = "", Optional errorCode As Integer? = Nothing) As Task
        Dim reply As DialogRequest.DialogResult = Nothing
        Dim failure As Exception = Nothing
        Try
            If prompt Is Nothing Then
                Me.Library.AddBinary(firstItem, secondItem, String.Empty)
            Else
                reply = Await DialogRequest.RequestAsync(Me.Context, prompt, TextTable.DecodeAt9062Len26(), prefill, errorCode)
                If reply.Choice <> DialogRequest.DialogChoice.Accept Then
                    Me.PostMessage(New Object() {ViewState.Unknown})
                    Return
                End If
                Me.Library.AddBinary(firstItem, secondItem, reply.Answer)
            End If
        Catch ex As Exception
            failure = ex
        End Try

        If failure Is Nothing Then
            Me.PostMessage(New Object() {ViewState.Saved})
        Else
            Select Case failure.GetType
                Case GetType(UnitException)
                    ' On UnitException the prefill comes from the items, not from the user's last
                    ' answer.
                    Dim retryPrompt As String = String.Empty
                    Dim retryPrefill As String = String.Empty
                    ' The prompt depends on which items are present. With two items, the
                    ' prefill is the other item's name when one item's main operator is '='
                    ' after outer groups are stripped. For example, if only firstItem's main operator
                    ' is '=', secondItem.Name is offered. When both are '=', the prefill stays empty.
                    If firstItem Is Nothing AndAlso secondItem Is Nothing Then
                        ' With neither item, the prompt is fixed and the prefill stays empty.
                        retryPrompt = TextTable.DecodeAt8392Len170()
                    ElseIf firstItem IsNot Nothing And secondItem Is Nothing Then
                        ' With one item, both one-item cases use the same prompt and offer that
                        ' item's name.
                        retryPrompt = TextTable.DecodeAt5056Len150()
                        retryPrefill = firstItem.Name
                    ElseIf firstItem Is Nothing And secondItem IsNot Nothing Then
                        retryPrompt = TextTable.DecodeAt5056Len150()
                        retryPrefill = secondItem.Name
                    Else
                        retryPrompt = TextTable.DecodeAt1356Len152()
                        If ExpressionUtil.MainOperator(ExpressionUtil.StripOuterGroups(firstItem.Name)) = "="c Then
                            retryPrefill = secondItem.Name
                        End If
                        If ExpressionUtil.MainOperator(ExpressionUtil.StripOuterGroups(secondItem.Name)) = "="c Then
                            retryPrefill = firstItem.Name
                        End If
                        If ExpressionUtil.MainOperator(ExpressionUtil.StripOuterGroups(firstItem.Name)) = "="c AndAlso ExpressionUtil.MainOperator(ExpressionUtil.StripOuterGroups(secondItem.Name)) = "="c Then
                            retryPrefill = String.Empty
                        End If
                    End If
                    ' This retry passes no error code, so the dialog gets Nothing for it.
                    Await Me.ValidateItemsAsync(firstItem, secondItem, retryPrompt, retryPrefill)
                Case GetType(NotSupportedException)
                    ' Other types keep the user's last answer as the prefill. After the silent
                    ' first attempt, reply is Nothing, so the prefill is an empty string.
                    Await Me.ValidateItemsAsync(firstItem, secondItem, failure.Message, If(reply?.Answer, String.Empty), Nothing)
                Case GetType(ErrorCodeException)
                    Await Me.ValidateItemsAsync(firstItem, secondItem, TextTable.DecodeAt25400Len28() + failure.Message + TextTable.DecodeAt16576Len24(), If(reply?.Answer, String.Empty), DirectCast(failure, ErrorCodeException).ErrorCode)
                Case GetType(InvalidRequirementException)
                    Await Me.ValidateItemsAsync(firstItem, secondItem, TextTable.DecodeAt9234Len34() + failure.Message + TextTable.DecodeAt16578Len22(), If(reply?.Answer, String.Empty), Nothing)
                Case GetType(RequirementEvaluationException)
                    Await Me.ValidateItemsAsync(firstItem, secondItem, TextTable.DecodeAt41310Len74() + failure.Message + TextTable.DecodeAt16578Len22(), If(reply?.Answer, String.Empty), Nothing)
                Case GetType(ConstraintViolationException)
                    Await Me.ValidateItemsAsync(firstItem, secondItem, failure.Message + TextTable.DecodeAt16578Len22(), If(reply?.Answer, String.Empty), Nothing)
                Case Else
                    Me.ShowError(failure)
            End Select
        End If
    End Function
    ''' <summary>
    ''' The dialog always opens with an empty field, and the prompt defaults to a fixed text. Cancel
    ''' jumps to Finish and posts no state, unlike the other dialog actions.
    ''' </summary>
    Public Async Function OpenPageAsync(Optional prompt As String = Nothing) As Task
        If prompt Is Nothing Then prompt = TextTable.DecodeAt38162Len164()

        Dim reply = Await DialogRequest.RequestAsync(Me.Context, prompt, TextTable.DecodeAt23854Len28(), "", Nothing)
        If reply.Choice <> DialogRequest.DialogChoice.Accept Then
            GoTo Finish
        End If

        Dim failure As Exception = Nothing
        Try
            ' The answer is split on commas and semicolons, and empty pieces are kept. For
            ' example, "2,5;7" gives three parts, and "2,,5" gives "2", "" and "5".
            Dim indices = Me.Library.FindIndices(reply.Answer.Split(","c, ";"c))
            ' Found is posted with the indices as the message's second element. It is posted
            ' inside the Try, so it happens only if FindIndices returned.
            Me.PostMessage(New Object() {ViewState.Found, indices})
        Catch ex As Exception
            failure = ex
        End Try

        ' A failure shows no notice and does not report its message. It only changes the prompt
        ' for the next try.
        If failure Is Nothing Then GoTo Finish

        ' The fixed text is put in front only when the prompt does not already contain the checked
        ' text.
        If Not prompt.Contains(TextTable.DecodeAt2256Len14()) Then
            prompt = TextTable.DecodeAt27440Len30() + prompt
        End If

        ' Each failed try awaits a new dialog, and the user's last answer is not carried into it.
        Await Me.OpenPageAsync(prompt)
Finish:
    End Function
    ''' <summary>
    ''' This is an Async Sub, so callers cannot await it or catch what escapes it. Only the
    ''' RemoveItem call is inside a Try.
    ''' </summary>
    Public Async Sub RemoveItemsAsync(nodes As PaletteNode())
        ' Anything other than exactly one node shows the editor's message and posts Unknown, and
        ' no confirmation is asked.
        If nodes.Length <> 1 Then
            MessageNotifier.Show(Me.Context, Me.Library._errorSingleLabelMessage, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
            Me.PostMessage(New Object() {ViewState.Unknown})
            Return
        End If

        ' Any answer other than Yes returns without posting a state.
        If (Await MessageNotifier.ShowAsync(Me.Context, TextTable.DecodeAt34776Len146(), TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Question, MessageNotifier.MessageButtons.YesNo, Nothing)) = MessageNotifier.MessageStatus.Yes Then
            Dim item As PaletteNode = nodes(0)
            Try
                ' Only CheckItem and LabelItem nodes are passed to RemoveItem. Ready is still
                ' posted for any other node type, though nothing was removed.
                If TypeOf item Is CheckItem OrElse TypeOf item Is LabelItem Then Me.Library.RemoveItem(item)
                Me.PostMessage(New Object() {ViewState.Ready})
            Catch ex As Exception
                ' Errors here bypass ShowError. The message is shown as it is, without ShowError's
                ' per-type wrapping, and then Unknown is posted.
                MessageNotifier.Show(Me.Context, ex.Message, TextTable.DecodeAt23854Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Me.PostMessage(New Object() {ViewState.Unknown})
            End Try
        End If
    End Sub
#End Region

End Class
