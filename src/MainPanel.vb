Public Class MainPanel
    Inherits ViewModelBase

#Region "WINDOW MAIN"

    Public Sub New(ByVal employer As ApplicationContext)
        MyBase.New(employer)
        ' When OSVersion is Nothing, the fallback text is printed in its place.
        Console.WriteLine(CStr(TextTable.ReadText248()) & If(LogicPaletStd.OSInfo.OSVersion?.ToString(), CStr(TextTable.ReadText249())))
        Console.WriteLine(CStr(TextTable.ReadText250()) & LogicPaletStd.OSInfo.LinuxDistribution.ToString())
        ' The title keeps its initial text until Updated is first raised.
        AddHandler ActivationClient.Updated, AddressOf RefreshTitle
    End Sub

#End Region

    Public LeftDocument As ContentModel = Nothing
    Public RightDocument As ContentModel = Nothing
    Public BaseDocument As ContentModel = Nothing

    ''' <summary>
    ''' This single prover instance serves both CompareDocumentsAsync and CheckDocumentsAsync, and
    ''' ResetDiffer cancels it.
    ''' </summary>
    Private prover As New ParallelSolver(Of SpassSolver)

    Public Overrides Property Document As ContentModel
        Get
            Return CurrentDocument
        End Get
        Set(ByVal value As ContentModel)
            ' In all parts, only one dataset can be active.
            CurrentDocument = value
            ' Identity is checked with Is, so only the exact new instance keeps its SelectionLength. Setting
            ' Nothing resets every non-null document.
            If Not (value Is Me.BaseDocument) AndAlso Not (Me.BaseDocument Is Nothing) Then
                Me.BaseDocument.SelectionLength = 0
            End If
            If Not (value Is Me.LeftDocument) AndAlso Not (Me.LeftDocument Is Nothing) Then
                Me.LeftDocument.SelectionLength = 0
            End If
            If Not (value Is Me.RightDocument) AndAlso Not (Me.RightDocument Is Nothing) Then
                Me.RightDocument.SelectionLength = 0
            End If
            Me.RaisePropertyChanged(CStr(TextTable.ReadText253()))
        End Set
    End Property
    ''' <summary>
    ''' Assigning this field directly skips the SelectionLength reset and the change notification done by
    ''' Document.
    ''' </summary>
    Public CurrentDocument As ContentModel = Nothing

    Public Property StatusMessage() As String
        Get
            Return _statusMessage
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and "" as equal, so switching between them
            ' raises no notification.
            If value <> _statusMessage Then
                _statusMessage = value
                Me.RaisePropertyChanged(CStr(TextTable.ReadText103()))
            End If
        End Set
    End Property
    Private _statusMessage As String = CStr(TextTable.ReadText117())

    Public Property StatusState() As Status.DisplayMode
        Get
            Return _statusState
        End Get
        Set(ByVal value As Status.DisplayMode)
            If Not value = _statusState Then
                _statusState = value
                Me.RaisePropertyChanged(CStr(TextTable.ReadText102()))
            End If
        End Set
    End Property
    Private _statusState As Status.DisplayMode = Status.DisplayMode.[Nothing]

    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            ' Unlike the other properties here, Title notifies on every set, even when the value
            ' is unchanged.
            _title = value
            Me.RaisePropertyChanged(CStr(TextTable.ReadText101()))
        End Set
    End Property
    Private _title As String = CStr(TextTable.ReadText118())

    Public Property IsBusy() As Boolean
        Get
            Return _isBusy
        End Get
        Private Set(ByVal value As Boolean)
            ' The busy flag is announced before the status text changes. Clearing it always
            ' restores the idle message and state, overwriting any status set while busy.
            _isBusy = value
            Me.RaisePropertyChanged(CStr(TextTable.ReadText251()))
            If value Then
                StatusMessage = CStr(TextTable.ReadText252())
                StatusState = Status.DisplayMode.Busy
            Else
                StatusMessage = CStr(TextTable.ReadText117())
                StatusState = Status.DisplayMode.[Nothing]
            End If
        End Set
    End Property
    Private _isBusy As Boolean = False

    Public Overrides Sub Activate()
        Me.Context.Activate()
    End Sub

    Public Shared Function GetMenuLabels() As String()
        ' Both arrays hold 14 entries in the same order. Only the entries at indexes 7 and 8
        ' differ: the strict implication and equivalence symbols are used when auto-check is on.
        If UpdateSettings.AutoCheckEnabled Then
            Return {LogicSymbols.UniversalQuantifier(), LogicSymbols.ExistentialQuantifier(), CStr(TextTable.ReadText077()), CStr(TextTable.DecodeAt648Len2()), CStr(TextTable.DecodeAt6Len2()) & LogicSymbols.Conjunction() & CStr(TextTable.DecodeAt6Len2()), CStr(TextTable.DecodeAt6Len2()) & LogicSymbols.Disjunction() & CStr(TextTable.DecodeAt6Len2()), LogicSymbols.Negation(), CStr(TextTable.DecodeAt6Len2()) & LogicSymbols.StrictImplication() & CStr(TextTable.DecodeAt6Len2()), CStr(TextTable.DecodeAt6Len2()) & LogicSymbols.StrictEquivalence() & CStr(TextTable.DecodeAt6Len2()), CStr(TextTable.ReadText050()), LogicSymbols.Inequality(), CStr(TextTable.ReadText076()), CStr(TextTable.DecodeAt58Len2()), CStr(TextTable.DecodeAt134Len2())}
        Else
            Return {LogicSymbols.UniversalQuantifier(), LogicSymbols.ExistentialQuantifier(), CStr(TextTable.ReadText077()), CStr(TextTable.DecodeAt648Len2()), CStr(TextTable.DecodeAt6Len2()) & LogicSymbols.Conjunction() & CStr(TextTable.DecodeAt6Len2()), CStr(TextTable.DecodeAt6Len2()) & LogicSymbols.Disjunction() & CStr(TextTable.DecodeAt6Len2()), LogicSymbols.Negation(), CStr(TextTable.DecodeAt6Len2()) & LogicSymbols.Implication() & CStr(TextTable.DecodeAt6Len2()), CStr(TextTable.DecodeAt6Len2()) & LogicSymbols.Equivalence() & CStr(TextTable.DecodeAt6Len2()), CStr(TextTable.ReadText050()), LogicSymbols.Inequality(), CStr(TextTable.ReadText076()), CStr(TextTable.DecodeAt58Len2()), CStr(TextTable.DecodeAt134Len2())}
        End If
    End Function

    Public Shared Function GetEditLabels() As String()
        Return {CStr(TextTable.ReadText236()), CStr(TextTable.ReadText237()), CStr(TextTable.ReadText238()), CStr(TextTable.ReadText239()), CStr(TextTable.ReadText240()), CStr(TextTable.ReadText241()), CStr(TextTable.ReadText242()), CStr(TextTable.ReadText243()), CStr(TextTable.ReadText244()), CStr(TextTable.ReadText245()), CStr(TextTable.ReadText246()), CStr(TextTable.ReadText247()), CStr(TextTable.DecodeAt3988Len2()), CStr(TextTable.DecodeAt3992Len2())}
    End Function

    Public Shared Function GetViewLabels() As String()
        Return {CStr(TextTable.ReadText222()), CStr(TextTable.ReadText223()), CStr(TextTable.ReadText224()), CStr(TextTable.ReadText225()), CStr(TextTable.ReadText226()), CStr(TextTable.ReadText227()), CStr(TextTable.ReadText228()), CStr(TextTable.ReadText229()), CStr(TextTable.ReadText230()), CStr(TextTable.ReadText231()), CStr(TextTable.ReadText232()), CStr(TextTable.ReadText233()), CStr(TextTable.ReadText234()), CStr(TextTable.ReadText235())}
    End Function

    Public Shared Function GetHelpLabels() As String()
        Return {CStr(TextTable.ReadText208()), CStr(TextTable.ReadText209()), CStr(TextTable.ReadText210()), CStr(TextTable.ReadText211()), CStr(TextTable.ReadText212()), CStr(TextTable.ReadText213()), CStr(TextTable.ReadText214()), CStr(TextTable.ReadText215()), CStr(TextTable.ReadText216()), CStr(TextTable.ReadText217()), CStr(TextTable.ReadText218()), CStr(TextTable.ReadText219()), CStr(TextTable.ReadText220()), CStr(TextTable.ReadText221())}
    End Function

    Public Shared Function GetStoredPaths() As String()
        ' Empty segments are dropped, so ";;a;" yields {"a"} and an empty signature yields an
        ' empty array.
        Return SignatureSettings.Signature.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Sub HandleKeyInput(ByVal arg As String)

        Try
            ' The "˽" key inserts the DecodeAt6Len2 text rather than the glyph itself. Keys other
            ' than the three special ones are inserted verbatim, and the box takes the focus after every key.
            If arg = "˽"c.ToString() Then
                Document.SmartWrite(CStr(TextTable.DecodeAt6Len2()))
            ElseIf arg = "↵"c.ToString() Then
                Document.InsertLineBreak()
            ElseIf arg = "←"c.ToString() Then
                Document.DeleteBackward()
            Else
                Document.SmartWrite(arg)
            End If

            Document.Focus()

        Catch ex As Exception
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt35996Len22()) & ex.Message, CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
        End Try

    End Sub

    Public Sub RunSingle()

        Dim entries As String = Document.TextToCheck
        Dim errorindex As Integer = Document.TextToCheckStart

        ' Input made only of whitespace and occurrences of the DecodeAt246Len2 text counts as
        ' empty.
        If entries.Replace(CStr(TextTable.DecodeAt246Len2()), String.Empty).Trim() = String.Empty Then
            MessageNotifier.Show(Me.Context, CStr(TextTable.ReadText205()), CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
            Exit Sub
        End If

        Try
            ' RunSingle passes True as the last argument where RunBatch passes False.
            ExpressionUtil.CheckStatements(entries, Document.UseDocumentIndex, True)

            ' The success dialog offers OkCancel, but its result is not used.
            MessageNotifier.Show(Me.Context, CStr(TextTable.ReadText207()), CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.OkCancel, Document)

        Catch ke As ErrorCodeException
            ' ErrorCode is an offset from the start index read into errorindex. For example,
            ' errorindex 10 and ErrorCode 4 give position 14, passed with 1.
            Document.SelectAndScroll(errorindex + ke.ErrorCode, 1)

            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt42840Len28()) & ke.Message & CStr(TextTable.DecodeAt42Len2()), CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)

        Catch ex As Exception
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt35996Len22()) & ex.Message, CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
        End Try

    End Sub

    Public Sub RunBatch()

        Dim entries As String = Document.TextToCheck
        Dim errorindex As Integer = Document.TextToCheckStart

        If entries.Replace(CStr(TextTable.DecodeAt246Len2()), String.Empty).Trim() = String.Empty Then
            MessageNotifier.Show(Me.Context, CStr(TextTable.ReadText205()), CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
            Exit Sub
        End If

        Try
            ExpressionUtil.CheckStatements(entries, Document.UseDocumentIndex, False)
        Catch ke As ErrorCodeException
            Document.SelectAndScroll(errorindex + ke.ErrorCode, 1)

            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt42840Len28()) & ke.Message & CStr(TextTable.DecodeAt42Len2()), CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)

            ' Any failure of the statement check ends RunBatch before the requirement loop runs.
            Exit Sub
        Catch ex As Exception
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt35996Len22()) & ex.Message, CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
            Exit Sub
        End Try

        ' The counter starts at 1 and rises only after AddRequirement succeeds, so on a failure it
        ' holds the 1-based position of the failing non-empty statement. For example, with "p; ;q"
        ' and q failing, blank segments are skipped, p makes it 2, and 2 is reported.
        Dim counter As Integer = 1
        Try
            Dim entriesAr As String() = entries.Split(";"c)

            Dim messages As New RequirementSet

            For Each e As String In entriesAr

                If e.Trim() = String.Empty Then
                    ' ignore
                Else
                    messages.AddRequirement(e)
                    counter += 1
                End If

            Next

            ' display feed back

            MessageNotifier.Show(Me.Context, messages.ToString(), CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.OkCancel, Document)

        Catch ci As InvalidRequirementException

            MessageNotifier.Show(Me.Context, CStr(TextTable.ReadText206()) & counter.ToString & CStr(TextTable.DecodeAt1202Len4()) & ci.Message, CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
        Catch cj As RequirementEvaluationException

            MessageNotifier.Show(Me.Context, CStr(TextTable.ReadText206()) & counter.ToString & CStr(TextTable.DecodeAt1202Len4()) & cj.Message, CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
        Catch ex As Exception

            MessageNotifier.Show(Me.Context, CStr(TextTable.ReadText206()) & counter.ToString & CStr(TextTable.DecodeAt1202Len4()) & ex.Message, CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
        End Try

    End Sub

    '|BASIC WINDOW - ASSETS|===============================================================================================================================================

    Public Sub ResetDiffer()
        Me.prover.Cancel()
    End Sub

    Public Sub ShowLogPanel()

        ViewModelBase.RaiseShowViewRequested(Of LibraryViewModel)()

    End Sub

    Public Sub ShowPrimaryPanel()
        ' ExecuteCommand runs only when no LocalWorkspace instance exists yet, and always before
        ' the view is requested.
        If (ViewModelBase.GetInstance(Of LocalWorkspace)() Is Nothing) Then ExecuteCommand(SlotKind.Unset, Nothing)
        ViewModelBase.RaiseShowViewRequested(Of LocalWorkspace)()
    End Sub

    Public Sub ShowSearchPanel()
        ViewModelBase.RaiseShowViewRequested(Of TupleEditorViewModel)()
    End Sub

    Public Sub ShowHistoryPanel()
        ViewModelBase.RaiseShowViewRequested(Of InteractiveSession)()
    End Sub

    Public Function GetReportName(ByVal auxFilelistInput As ReportKind) As String

        Select Case auxFilelistInput
            Case ReportKind.Summary
                Return CStr(TextTable.ReadText197())
            Case ReportKind.Detailed
                Return CStr(TextTable.ReadText198())
            Case ReportKind.Brief
                Return CStr(TextTable.ReadText199())
            Case ReportKind.Full
                Return CStr(TextTable.ReadText200())
            Case ReportKind.Compact
                Return CStr(TextTable.ReadText201())
            Case ReportKind.Verbose
                Return CStr(TextTable.ReadText202())
            Case ReportKind.Minimal
                Return CStr(TextTable.ReadText203())
            ' An enum variable can hold any Integer, so values outside the seven members land
            ' here.
            Case Else
                Return CStr(TextTable.ReadText204())
        End Select
    End Function

    Public Sub SendFormattedA()
        ' With the null-conditional, a missing Document makes the whole test Nothing, so nothing
        ' is posted.
        If Not Document?.TextToCheck Is Nothing Then
            Me.PostMessage(MessageKind.Text, ExpressionUtil.ToFalseLiterals(Document.TextToCheck))

        End If
    End Sub

    Public Sub SendFormattedB()
        If Not Document?.TextToCheck Is Nothing Then
            Me.PostMessage(MessageKind.Text, ExpressionUtil.ToTrueLiterals(Document.TextToCheck))

        End If
    End Sub

#Region "CONSOLE FUNCTIONS"

    Private Sub RefreshTitle()
        If (ActivationClient.IsResolved = True) Then
            Me.Title = CStr(TextTable.ReadText114()) & ActivationClient.ActivationKey
        Else
            Me.Title = CStr(TextTable.ReadText115())
        End If
    End Sub

    ''' <summary>
    ''' Being Async Sub, it cannot be awaited, and control returns to the caller at the first Await.
    ''' </summary>
    Public Async Sub ApplyInputAsync()

        Dim entries As String = Document.TextToCheck
        Dim errorindex As Integer = Document.TextToCheckStart

        ' Here input containing the DecodeAt246Len2 text is rejected outright, whereas RunSingle
        ' and RunBatch only remove it before testing for emptiness.
        If entries.Trim().Trim(";"c).Trim() = String.Empty OrElse entries.Trim().Trim(";"c).Contains(CStr(TextTable.DecodeAt246Len2())) Then
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt14778Len78()), CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
            Exit Sub
        End If

        Try
            ExpressionUtil.CheckStatements(entries, Document.UseDocumentIndex, False)
        Catch ke As ErrorCodeException
            Document.SelectAndScroll(errorindex + ke.ErrorCode, 1)

            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt42840Len28()) & ke.Message & CStr(TextTable.DecodeAt42Len2()), CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
            Exit Sub
        Catch ex As Exception
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt35996Len22()) & ex.Message, CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
            Exit Sub
        End Try

        ' Trimming runs whitespace, then ';', then whitespace, because a space can sit before the
        ' trailing ';'. For example, " p∧q ; " becomes "p∧q ;", then "p∧q ", then "p∧q".
        entries = entries.Trim().Trim(";"c).Trim()

        ' Outer groups are stripped before the split, so the main operator is looked for inside a
        ' fully bracketed formula.
        entries = ExpressionUtil.StripOuterGroups(entries)

        Dim message1 As String = ExpressionUtil.LeftOperand(entries)
        Dim message2 As String = ExpressionUtil.RightOperand(entries)

        Dim messageFeedback As String = String.Empty

        ' Unary connectives keep only the right operand, and =, inequality and ChrW(0) keep only
        ' the left. An operator matched by no case leaves both operands as returned and the
        ' feedback text empty, and the dialog is still shown.
        Select Case ExpressionUtil.MainOperator(entries)

            Case LogicSymbols.Conjunction()

                message1 = ExpressionUtil.StripOuterGroups(message1)
                message2 = ExpressionUtil.StripOuterGroups(message2)

                messageFeedback = CStr(TextTable.DecodeAt13238Len126()) & System.Environment.NewLine
                messageFeedback &= CStr(TextTable.DecodeAt9988Len118()) & System.Environment.NewLine

            Case LogicSymbols.Disjunction()

                message1 = ExpressionUtil.StripOuterGroups(message1)
                message2 = ExpressionUtil.StripOuterGroups(message2)

                messageFeedback = CStr(TextTable.DecodeAt6968Len126()) & System.Environment.NewLine
                messageFeedback &= CStr(TextTable.DecodeAt9988Len118()) & System.Environment.NewLine


            Case LogicSymbols.Implication(), LogicSymbols.StrictImplication()

                message1 = ExpressionUtil.StripOuterGroups(message1)
                message2 = ExpressionUtil.StripOuterGroups(message2)

                messageFeedback = CStr(TextTable.DecodeAt4828Len78()) & System.Environment.NewLine
                messageFeedback &= CStr(TextTable.DecodeAt3064Len142()) & System.Environment.NewLine


            Case LogicSymbols.Equivalence(), LogicSymbols.StrictEquivalence()

                message1 = ExpressionUtil.StripOuterGroups(message1)
                message2 = ExpressionUtil.StripOuterGroups(message2)

                messageFeedback = CStr(TextTable.DecodeAt43726Len114()) & System.Environment.NewLine
                messageFeedback &= CStr(TextTable.DecodeAt9988Len118()) & System.Environment.NewLine

            Case LogicSymbols.Negation()

                message2 = ExpressionUtil.StripOuterGroups(message2)

                message1 = Nothing

                messageFeedback = CStr(TextTable.DecodeAt40836Len70()) & System.Environment.NewLine
                messageFeedback &= CStr(TextTable.DecodeAt38826Len134()) & System.Environment.NewLine

            Case LogicSymbols.UniversalQuantifier()

                message2 = ExpressionUtil.StripOuterGroups(message2)

                message1 = Nothing

                messageFeedback = CStr(TextTable.DecodeAt35818Len102()) & System.Environment.NewLine
                messageFeedback &= CStr(TextTable.DecodeAt29266Len176())

            Case LogicSymbols.ExistentialQuantifier()

                message2 = ExpressionUtil.StripOuterGroups(message2)

                message1 = Nothing

                messageFeedback = CStr(TextTable.DecodeAt29158Len108()) & System.Environment.NewLine
                messageFeedback &= CStr(TextTable.DecodeAt29266Len176())

            Case "="c

                message2 = Nothing

                messageFeedback = CStr(TextTable.DecodeAt26916Len98())

            Case LogicSymbols.Inequality()

                message2 = Nothing

                messageFeedback = CStr(TextTable.DecodeAt24402Len102())

            Case ChrW(0)

                message2 = Nothing

                messageFeedback = CStr(TextTable.DecodeAt27032Len84()) & System.Environment.NewLine
                messageFeedback &= CStr(TextTable.DecodeAt3866Len72())

            Case Else
        End Select

        Dim feedbackInco As MessageNotifier.MessageStatus = Await MessageNotifier.ShowAsync(Me.Context, messageFeedback, CStr(TextTable.DecodeAt294Len26()), MessageNotifier.MessageSeverity.Question, MessageNotifier.MessageButtons.OkCancel, Document)

        Select Case feedbackInco

            ' Only Ok posts the split. Cancel, or any other status, leaves everything unchanged.
            Case MessageNotifier.MessageStatus.Ok ' ok

                Dim resultcom As String = Nothing

                ' Both operands produce two lines and a lone right operand produces one. When only
                ' message1 is set (after =, inequality or ChrW(0)), resultcom stays Nothing and
                ' nothing is posted.
                If Not message1 Is Nothing AndAlso Not message2 Is Nothing Then
                    resultcom = message1.Trim() & CStr(TextTable.DecodeAt244Len4()) & System.Environment.NewLine & message2.Trim() & CStr(TextTable.DecodeAt244Len4()) & System.Environment.NewLine

                ElseIf Not message2 Is Nothing Then
                    resultcom = message2.Trim() & CStr(TextTable.DecodeAt6Len2()) & System.Environment.NewLine

                End If

                If Not resultcom Is Nothing Then
                    Me.PostMessage(MessageKind.Text, resultcom)
                End If

        End Select

    End Sub

    Public Async Sub CompareDocumentsAsync()

        ' Only the right document is tested for emptiness here, before either document is checked.
        If RightDocument.Text.Trim().Trim(";"c).Trim() = String.Empty OrElse RightDocument.Text.Trim().Trim(";"c).Contains(CStr(TextTable.DecodeAt246Len2())) Then
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt18768Len76()), CStr(TextTable.DecodeAt16992Len24()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, RightDocument)
            Exit Sub
        End If

        Try
            ExpressionUtil.CheckStatements(LeftDocument.Text, False, False)
        Catch ke As ErrorCodeException
            ' Here ErrorCode is passed as a position on its own, with no start index added, unlike
            ' the handlers in RunSingle, RunBatch and ApplyInputAsync.
            LeftDocument.SelectAndScroll(ke.ErrorCode, 1)
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt16274Len60()) & ke.Message & CStr(TextTable.DecodeAt42Len2()), CStr(TextTable.DecodeAt16992Len24()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, LeftDocument)
            Exit Sub
        Catch ex As Exception
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt35996Len22()) & ex.Message, CStr(TextTable.DecodeAt16992Len24()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, LeftDocument)
            Exit Sub
        End Try

        Try
            ExpressionUtil.CheckStatements(RightDocument.Text, False, False)
        Catch ke As ErrorCodeException
            RightDocument.SelectAndScroll(ke.ErrorCode, 1)
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt15308Len60()) & ke.Message & CStr(TextTable.DecodeAt42Len2()), CStr(TextTable.DecodeAt16992Len24()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, RightDocument)
            Exit Sub
        Catch ex As Exception
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt35996Len22()) & ex.Message, CStr(TextTable.DecodeAt16992Len24()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, RightDocument)
            Exit Sub
        End Try

        Dim feedback As String = String.Empty
        Dim buttons As MessageNotifier.MessageButtons = MessageNotifier.MessageButtons.Ok
        ' The right text goes in as one string with outer ';' removed, and the left text goes in
        ' as its raw ';' segments. Those segments are not trimmed, so a trailing ';' adds an empty
        ' last element.
        Dim proving As Task(Of Boolean) = prover.ProveAsync(RightDocument.Text.Trim().Trim(";"c), LeftDocument.Text.Split(";"c))

        Try
            IsBusy = True
            If Await proving Then
                feedback = CStr(TextTable.DecodeAt13542Len76())
            Else
                feedback = CStr(TextTable.DecodeAt21854Len86())
            End If
            ' OkCancel is offered only when proving finished with a result. Any exception leaves
            ' the single Ok button.
            buttons = MessageNotifier.MessageButtons.OkCancel
        Catch ke As ErrorCodeException
            feedback = CStr(TextTable.DecodeAt42840Len28()) & ke.Message & CStr(TextTable.DecodeAt1034Len4())
        Catch ci As InvalidRequirementException
            feedback = CStr(TextTable.DecodeAt9234Len34()) & ci.Message
        Catch cj As RequirementEvaluationException
            feedback = CStr(TextTable.DecodeAt1508Len14()) & cj.Message & CStr(TextTable.DecodeAt8656Len98())
        Catch ex As Exception
            feedback = CStr(TextTable.DecodeAt35996Len22()) & ex.Message
        End Try

        ' This runs after every catch, so the busy status is cleared before the dialog appears,
        ' whatever the proof outcome.
        IsBusy = False
        Await MessageNotifier.ShowAsync(Me.Context, feedback, CStr(TextTable.DecodeAt16992Len24()), MessageNotifier.MessageSeverity.Info, buttons, Document)

    End Sub

    Public Async Sub CheckDocumentsAsync()

        ' The left document is tested first, and if it fails the right one is never examined.
        If LeftDocument.Text.Trim().Trim(";"c).Trim() = String.Empty OrElse LeftDocument.Text.Trim().Trim(";"c).Contains(CStr(TextTable.DecodeAt246Len2())) Then
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt6386Len76()), CStr(TextTable.DecodeAt16992Len24()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, LeftDocument)
            Exit Sub
        End If

        If RightDocument.Text.Trim().Trim(";"c).Trim() = String.Empty OrElse RightDocument.Text.Trim().Trim(";"c).Contains(CStr(TextTable.DecodeAt246Len2())) Then
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt18768Len76()), CStr(TextTable.DecodeAt16992Len24()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, RightDocument)
            Exit Sub
        End If

        Try
            ExpressionUtil.CheckStatements(LeftDocument.Text, False, False)
        Catch ke As ErrorCodeException
            LeftDocument.SelectAndScroll(ke.ErrorCode, 1)
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt16274Len60()) & ke.Message & CStr(TextTable.DecodeAt42Len2()), CStr(TextTable.DecodeAt16992Len24()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, LeftDocument)
            Exit Sub
        Catch ex As Exception
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt35996Len22()) & ex.Message, CStr(TextTable.DecodeAt16992Len24()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, LeftDocument)
            Exit Sub
        End Try

        Try
            ExpressionUtil.CheckStatements(RightDocument.Text, False, False)
        Catch ke As ErrorCodeException
            RightDocument.SelectAndScroll(ke.ErrorCode, 1)
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt15308Len60()) & ke.Message & CStr(TextTable.DecodeAt42Len2()), CStr(TextTable.DecodeAt16992Len24()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, RightDocument)
            Exit Sub
        Catch ex As Exception
            MessageNotifier.Show(Me.Context, CStr(TextTable.DecodeAt35996Len22()) & ex.Message, CStr(TextTable.DecodeAt16992Len24()), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, RightDocument)
            Exit Sub
        End Try

        Dim feedback As String = String.Empty
        Dim buttons As MessageNotifier.MessageButtons = MessageNotifier.MessageButtons.Ok
        Dim proving As Task(Of Boolean) = prover.ProveRaceAsync(LeftDocument.Text.Trim().Trim(";"c), RightDocument.Text.Trim().Trim(";"c))

        Try
            IsBusy = True
            If Await proving Then
                feedback = CStr(TextTable.DecodeAt5206Len78())
            Else
                feedback = CStr(TextTable.DecodeAt3348Len88())
            End If
            buttons = MessageNotifier.MessageButtons.OkCancel
        Catch ke As ErrorCodeException
            feedback = CStr(TextTable.DecodeAt42840Len28()) & ke.Message & CStr(TextTable.DecodeAt1034Len4())
        Catch ci As InvalidRequirementException
            feedback = CStr(TextTable.DecodeAt9234Len34()) & ci.Message
        Catch cj As RequirementEvaluationException
            feedback = CStr(TextTable.DecodeAt1508Len14()) & cj.Message & CStr(TextTable.DecodeAt8656Len98())
        Catch ex As Exception
            feedback = CStr(TextTable.DecodeAt35996Len22()) & ex.Message
        End Try

        IsBusy = False
        Await MessageNotifier.ShowAsync(Me.Context, feedback, CStr(TextTable.DecodeAt16992Len24()), MessageNotifier.MessageSeverity.Info, buttons, Document)

    End Sub

    Public Async Function LoadFileListAsync() As Task

        Dim prompt As String = CStr(TextTable.DecodeAt496Len156())
        ' The current signature is shown with each DecodeAt246Len2 text replaced by
        ' DecodeAt844Len4. The accepted answer is stored exactly as entered.
        Dim answer As DialogRequest.DialogResult = Await DialogRequest.RequestAsync(Me.Context, prompt, CStr(TextTable.DecodeAt294Len26()), SignatureSettings.Signature.Replace(CStr(TextTable.DecodeAt246Len2()), CStr(TextTable.DecodeAt844Len4())))

        ' Any choice other than Accept leaves the stored signature unchanged.
        If answer.Choice <> DialogRequest.DialogChoice.Accept Then Return

        SignatureSettings.Signature = answer.Answer
        ' Only the non-empty ';' segments of the new signature are posted.
        Me.PostMessage(MessageKind.Info, SignatureSettings.Signature.Split({";"c}, StringSplitOptions.RemoveEmptyEntries))

    End Function

    Public Enum MessageKind
        Info
        Text
        [Error]
    End Enum

    Public Enum SlotKind
        Unset
        Primary
        Secondary
    End Enum

    Public Enum ReportKind
        Summary
        Detailed
        Brief
        Full
        Compact
        Verbose
        Minimal
    End Enum

#End Region

End Class
