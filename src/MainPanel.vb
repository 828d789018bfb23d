''' <summary>
''' View model for the main window. It holds three content documents (left, right, base) and tracks
''' which one is active. It publishes status, title and busy state through change notifications and
''' builds the label arrays for the menus. Actions that check text follow one pattern: read the
''' text, reject blank input, validate it with ExpressionUtil.CheckStatements, select the failing
''' character when an ErrorCodeException carries a position, then report through MessageNotifier.
''' RunSingle, RunBatch and ApplyInputAsync work on the active Document. CompareDocumentsAsync and
''' CheckDocumentsAsync pass the left and right texts to one shared ParallelSolver and set IsBusy
''' while they await it. The title is rebuilt whenever ActivationClient raises Updated.
''' </summary>
Public Class MainPanel
    Inherits ViewModelBase

#Region "WINDOW MAIN"

    ''' <summary>
    ''' Writes the OS version and Linux distribution to the console. When OSVersion is Nothing, the
    ''' ?. yields Nothing and If falls back to ReadText249. The title stays at its ReadText118
    ''' default until the first ActivationClient.Updated event runs RefreshTitle.
    ''' </summary>
    Public Sub New(ByVal context As ApplicationContext)
        MyBase.New(context)
        Console.WriteLine(TextTable.ReadText248() & If(LogicPaletStd.OSInfo.OSVersion?.ToString(), TextTable.ReadText249()))
        Console.WriteLine(TextTable.ReadText250() & LogicPaletStd.OSInfo.LinuxDistribution.ToString())
        AddHandler ActivationClient.Updated, AddressOf RefreshTitle
    End Sub

#End Region

    ''' <summary>
    ''' LeftDocument and RightDocument are the inputs of CompareDocumentsAsync and
    ''' CheckDocumentsAsync, which read their Text without a null check, so both must be assigned
    ''' before either action runs. In this class BaseDocument is used only by the Document setter's
    ''' selection reset.
    ''' </summary>
    Public LeftDocument As ContentModel = Nothing
    Public RightDocument As ContentModel = Nothing
    Public BaseDocument As ContentModel = Nothing

    ''' <summary>
    ''' One solver instance is shared. CompareDocumentsAsync and CheckDocumentsAsync start proofs on
    ''' it, and ResetDiffer cancels through it.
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
            ' The notification follows the selection resets, so listeners see the cleared
            ' selections. It is raised on every assignment, even when the same instance is
            ' assigned again.
            Me.RaisePropertyChanged(TextTable.ReadText253())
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
            ' VB string comparison treats Nothing and "" as equal, so changing between those two
            ' raises no notification.
            If value <> _statusMessage Then
                _statusMessage = value
                Me.RaisePropertyChanged(TextTable.ReadText103())
            End If
        End Set
    End Property
    Private _statusMessage As String = TextTable.ReadText117()

    Public Property StatusState() As Status.DisplayMode
        Get
            Return _statusState
        End Get
        Set(ByVal value As Status.DisplayMode)
            ' Assigning the current mode again raises no notification.
            If Not value = _statusState Then
                _statusState = value
                Me.RaisePropertyChanged(TextTable.ReadText102())
            End If
        End Set
    End Property
    Private _statusState As Status.DisplayMode = Status.DisplayMode.[Nothing]

    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            ' Unlike StatusMessage and StatusState, Title raises a notification even when the
            ' value does not change.
            _title = value
            Me.RaisePropertyChanged(TextTable.ReadText101())
        End Set
    End Property
    Private _title As String = TextTable.ReadText118()

    Public Property IsBusy() As Boolean
        Get
            Return _isBusy
        End Get
        Private Set(ByVal value As Boolean)
            ' The busy notification is raised first, then the status pair is updated. Turning busy
            ' off restores ReadText117 and DisplayMode.Nothing, the initial values of
            ' _statusMessage and _statusState, which overwrites any status set while busy. Each of
            ' those setters notifies only if its value actually changes.
            _isBusy = value
            Me.RaisePropertyChanged(TextTable.ReadText251())
            If value Then
                StatusMessage = TextTable.ReadText252()
                StatusState = Status.DisplayMode.Busy
            Else
                StatusMessage = TextTable.ReadText117()
                StatusState = Status.DisplayMode.[Nothing]
            End If
        End Set
    End Property
    Private _isBusy As Boolean = False

    Public Overrides Sub Activate()
        ' Activation is handed entirely to the application context passed to the constructor.
        Me.Context.Activate()
    End Sub

    Public Shared Function GetMenuLabels() As String()
        ' Both arrays hold 14 entries in the same order. Only the entries at indexes 7 and 8
        ' differ: the strict implication and equivalence symbols are used when DoubleArrows is on.
        If UpdateSettings.DoubleArrows Then
            ' The binary connectives at indexes 4, 5, 7 and 8 have DecodeAt6Len2 on both sides,
            ' the same text HandleKeyInput inserts for "˽". The quantifiers, the negation and the
            ' remaining entries are not wrapped.
            Return {LogicSymbols.UniversalQuantifier(), LogicSymbols.ExistentialQuantifier(), TextTable.ReadText077(), TextTable.DecodeAt648Len2(), TextTable.DecodeAt6Len2() & LogicSymbols.Conjunction() & TextTable.DecodeAt6Len2(), TextTable.DecodeAt6Len2() & LogicSymbols.Disjunction() & TextTable.DecodeAt6Len2(), LogicSymbols.Negation(), TextTable.DecodeAt6Len2() & LogicSymbols.StrictImplication() & TextTable.DecodeAt6Len2(), TextTable.DecodeAt6Len2() & LogicSymbols.StrictEquivalence() & TextTable.DecodeAt6Len2(), TextTable.ReadText050(), LogicSymbols.Inequality(), TextTable.ReadText076(), TextTable.DecodeAt58Len2(), TextTable.DecodeAt134Len2()}
        Else
            Return {LogicSymbols.UniversalQuantifier(), LogicSymbols.ExistentialQuantifier(), TextTable.ReadText077(), TextTable.DecodeAt648Len2(), TextTable.DecodeAt6Len2() & LogicSymbols.Conjunction() & TextTable.DecodeAt6Len2(), TextTable.DecodeAt6Len2() & LogicSymbols.Disjunction() & TextTable.DecodeAt6Len2(), LogicSymbols.Negation(), TextTable.DecodeAt6Len2() & LogicSymbols.Implication() & TextTable.DecodeAt6Len2(), TextTable.DecodeAt6Len2() & LogicSymbols.Equivalence() & TextTable.DecodeAt6Len2(), TextTable.ReadText050(), LogicSymbols.Inequality(), TextTable.ReadText076(), TextTable.DecodeAt58Len2(), TextTable.DecodeAt134Len2()}
        End If
    End Function

    ''' <summary>
    ''' Like GetViewLabels and GetHelpLabels, this builds a new 14-entry array from TextTable on
    ''' each call, so changes to one result do not affect later calls.
    ''' </summary>
    Public Shared Function GetEditLabels() As String()
        Return {TextTable.ReadText236(), TextTable.ReadText237(), TextTable.ReadText238(), TextTable.ReadText239(), TextTable.ReadText240(), TextTable.ReadText241(), TextTable.ReadText242(), TextTable.ReadText243(), TextTable.ReadText244(), TextTable.ReadText245(), TextTable.ReadText246(), TextTable.ReadText247(), TextTable.DecodeAt3988Len2(), TextTable.DecodeAt3992Len2()}
    End Function

    Public Shared Function GetViewLabels() As String()
        Return {TextTable.ReadText222(), TextTable.ReadText223(), TextTable.ReadText224(), TextTable.ReadText225(), TextTable.ReadText226(), TextTable.ReadText227(), TextTable.ReadText228(), TextTable.ReadText229(), TextTable.ReadText230(), TextTable.ReadText231(), TextTable.ReadText232(), TextTable.ReadText233(), TextTable.ReadText234(), TextTable.ReadText235()}
    End Function

    Public Shared Function GetHelpLabels() As String()
        Return {TextTable.ReadText208(), TextTable.ReadText209(), TextTable.ReadText210(), TextTable.ReadText211(), TextTable.ReadText212(), TextTable.ReadText213(), TextTable.ReadText214(), TextTable.ReadText215(), TextTable.ReadText216(), TextTable.ReadText217(), TextTable.ReadText218(), TextTable.ReadText219(), TextTable.ReadText220(), TextTable.ReadText221()}
    End Function

    Public Shared Function GetStoredPaths() As String()
        ' Splits on ';' and drops empty pieces. For example, "a;;b;" gives {"a", "b"}, and an
        ' empty signature gives an empty array. LoadFileListAsync posts the same split after a
        ' signature is accepted.
        Return SignatureSettings.Signature.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Every key goes to the active Document. Any exception, including one caused by Document being
    ''' Nothing, is caught and shown as an info message instead of being propagated.
    ''' </summary>
    Public Sub HandleKeyInput(ByVal arg As String)

        Try
            ' The "˽" key inserts the DecodeAt6Len2 text rather than the glyph itself. Keys other
            ' than the three special ones are inserted verbatim, and the box takes the focus after every key.
            If arg = "˽"c.ToString() Then
                Document.SmartWrite(TextTable.DecodeAt6Len2())
            ElseIf arg = "↵"c.ToString() Then
                Document.InsertLineBreak()
            ElseIf arg = "←"c.ToString() Then
                Document.DeleteBackward()
            Else
                Document.SmartWrite(arg)
            End If

            Document.Focus()

        Catch ex As Exception
            ' The DecodeAt35996Len22 prefix is shared by the general Exception handlers around
            ' statement checks and proofs in this class.
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() & ex.Message, TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
        End Try

    End Sub

    Public Sub RunSingle()

        ' TextToCheck is the part of the document that gets validated, and TextToCheckStart is
        ' where that part begins within the whole text. The pair lets error offsets be mapped back
        ' into the document.
        Dim entries As String = Document.TextToCheck
        Dim errorindex As Integer = Document.TextToCheckStart

        ' Occurrences of DecodeAt246Len2 are removed before trimming, so text made only of those
        ' and whitespace counts as empty. ApplyInputAsync is stricter and rejects any text that
        ' contains DecodeAt246Len2 at all.
        If entries.Replace(TextTable.DecodeAt246Len2(), String.Empty).Trim() = String.Empty Then
            MessageNotifier.Show(Me.Context, TextTable.ReadText205(), TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
            Exit Sub
        End If

        Try
            ' RunSingle is the only caller that passes True as the third argument. On success the
            ' result is shown with OkCancel, but Show is not awaited and the answer is not used.
            ExpressionUtil.CheckStatements(entries, Document.UseDocumentIndex, True)

            MessageNotifier.Show(Me.Context, TextTable.ReadText207(), TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.OkCancel, Document)

        Catch ke As ErrorCodeException
            ' The error code is treated as an offset inside the checked text and shifted by its
            ' start. For example, with a start of 40 and an ErrorCode of 5, one character at 45 is
            ' selected.
            Document.SelectAndScroll(errorindex + ke.ErrorCode, 1)

            MessageNotifier.Show(Me.Context, TextTable.DecodeAt42840Len28() & ke.Message & TextTable.DecodeAt42Len2(), TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)

        Catch ex As Exception
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() & ex.Message, TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
        End Try

    End Sub

    Public Sub RunBatch()

        Dim entries As String = Document.TextToCheck
        Dim errorindex As Integer = Document.TextToCheckStart

        If entries.Replace(TextTable.DecodeAt246Len2(), String.Empty).Trim() = String.Empty Then
            MessageNotifier.Show(Me.Context, TextTable.ReadText205(), TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
            Exit Sub
        End If

        Try
            ' The whole text is validated first. Requirements are built only when no entry fails.
            ExpressionUtil.CheckStatements(entries, Document.UseDocumentIndex, False)
        Catch ke As ErrorCodeException
            Document.SelectAndScroll(errorindex + ke.ErrorCode, 1)

            MessageNotifier.Show(Me.Context, TextTable.DecodeAt42840Len28() & ke.Message & TextTable.DecodeAt42Len2(), TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)

            ' Any failure of the statement check ends RunBatch before the requirement loop runs.
            Exit Sub
        Catch ex As Exception
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() & ex.Message, TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
            Exit Sub
        End Try

        ' counter starts at 1 and increases only after AddRequirement succeeds, so the handlers
        ' below report the 1-based number of the failing non-blank entry. For "a; ;b" with b
        ' failing, a moves counter to 2, the blank piece is skipped, and entry 2 is reported. If
        ' ToString fails after three entries were added, counter reads 4.
        Dim counter As Integer = 1
        Try
            ' Split keeps empty and whitespace-only pieces. The Trim test below filters them out
            ' and does not count them.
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

            MessageNotifier.Show(Me.Context, messages.ToString(), TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.OkCancel, Document)

        Catch ci As InvalidRequirementException

            ' The invalid-requirement, evaluation and general handlers all build the same message:
            ' ReadText206, the entry number, DecodeAt1202Len4 and the exception text.
            MessageNotifier.Show(Me.Context, TextTable.ReadText206() & counter.ToString & TextTable.DecodeAt1202Len4() & ci.Message, TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
        Catch cj As RequirementEvaluationException

            MessageNotifier.Show(Me.Context, TextTable.ReadText206() & counter.ToString & TextTable.DecodeAt1202Len4() & cj.Message, TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
        Catch ex As Exception

            MessageNotifier.Show(Me.Context, TextTable.ReadText206() & counter.ToString & TextTable.DecodeAt1202Len4() & ex.Message, TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
        End Try

    End Sub

    '|BASIC WINDOW - ASSETS|===============================================================================================================================================

    Public Sub ResetDiffer()
        ' Cancels through the prover shared with CompareDocumentsAsync and CheckDocumentsAsync.
        Me.prover.Cancel()
    End Sub

    Public Sub ShowLogPanel()

        ViewModelBase.RaiseShowViewRequested(Of LibraryViewModel)()

    End Sub

    Public Sub ShowPrimaryPanel()
        ' ExecuteCommand with SlotKind.Unset runs before the show request only when GetInstance
        ' returns Nothing. Once an instance exists, the request is raised directly.
        If (ViewModelBase.GetInstance(Of LocalWorkspace)() Is Nothing) Then ExecuteCommand(SlotKind.Unset, Nothing)
        ViewModelBase.RaiseShowViewRequested(Of LocalWorkspace)()
    End Sub

    Public Sub ShowSearchPanel()
        ViewModelBase.RaiseShowViewRequested(Of TupleEditorViewModel)()
    End Sub

    Public Sub ShowHistoryPanel()
        ViewModelBase.RaiseShowViewRequested(Of InteractiveSession)()
    End Sub

    Public Function GetReportName(ByVal kind As ReportKind) As String

        ' Each of the seven named kinds maps to ReadText197 through ReadText203. Any other integer
        ' value stored in a ReportKind falls through to ReadText204.
        Select Case kind
            Case ReportKind.Summary
                Return TextTable.ReadText197()
            Case ReportKind.Detailed
                Return TextTable.ReadText198()
            Case ReportKind.Brief
                Return TextTable.ReadText199()
            Case ReportKind.Full
                Return TextTable.ReadText200()
            Case ReportKind.Compact
                Return TextTable.ReadText201()
            Case ReportKind.Verbose
                Return TextTable.ReadText202()
            Case ReportKind.Minimal
                Return TextTable.ReadText203()
            Case Else
                Return TextTable.ReadText204()
        End Select
    End Function

    Public Sub SendFormattedA()
        ' In VB, Not applies to the whole Is test. With Document Nothing, ?. yields Nothing, so
        ' nothing is posted when either the document or its text is missing.
        If Not Document?.TextToCheck Is Nothing Then
            Me.PostMessage(MessageKind.Text, ExpressionUtil.ToFalseLiterals(Document.TextToCheck))

        End If
    End Sub

    Public Sub SendFormattedB()
        If Not Document?.TextToCheck Is Nothing Then
            ' Mirrors SendFormattedA but posts the text converted by ToTrueLiterals.
            Me.PostMessage(MessageKind.Text, ExpressionUtil.ToTrueLiterals(Document.TextToCheck))

        End If
    End Sub

#Region "CONSOLE FUNCTIONS"

    Private Sub RefreshTitle()
        ' Runs on every ActivationClient.Updated event. A resolved activation shows ReadText114
        ' followed by the key, and any other state shows ReadText115.
        If (ActivationClient.IsResolved = True) Then
            Me.Title = TextTable.ReadText114() & ActivationClient.ActivationKey
        Else
            Me.Title = TextTable.ReadText115()
        End If
    End Sub

    Public Async Sub ApplyInputAsync()

        Dim entries As String = Document.TextToCheck
        Dim errorindex As Integer = Document.TextToCheckStart

        ' Input is rejected when it is blank after trimming whitespace and outer ';', or when it
        ' contains DecodeAt246Len2 anywhere.
        If entries.Trim().Trim(";"c).Trim() = String.Empty OrElse entries.Trim().Trim(";"c).Contains(TextTable.DecodeAt246Len2()) Then
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt14778Len78(), TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
            Exit Sub
        End If

        Try
            ' Validation runs on the untrimmed text, so ErrorCode plus TextToCheckStart still
            ' points into the document as it is.
            ExpressionUtil.CheckStatements(entries, Document.UseDocumentIndex, False)
        Catch ke As ErrorCodeException
            Document.SelectAndScroll(errorindex + ke.ErrorCode, 1)

            MessageNotifier.Show(Me.Context, TextTable.DecodeAt42840Len28() & ke.Message & TextTable.DecodeAt42Len2(), TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
            Exit Sub
        Catch ex As Exception
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() & ex.Message, TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Document)
            Exit Sub
        End Try

        ' Only the ends are trimmed: "  ;a;b; " becomes ";a;b;", then "a;b". Inner semicolons
        ' remain.
        entries = entries.Trim().Trim(";"c).Trim()

        ' StripOuterGroups runs before LeftOperand, RightOperand and MainOperator, so all three
        ' work on the same reduced text.
        entries = ExpressionUtil.StripOuterGroups(entries)

        Dim message1 As String = ExpressionUtil.LeftOperand(entries)
        Dim message2 As String = ExpressionUtil.RightOperand(entries)

        Dim messageFeedback As String = String.Empty

        ' Implication and StrictImplication share one branch, as do Equivalence and
        ' StrictEquivalence, so either DoubleArrows label set reaches the same handling. Case Else
        ' leaves messageFeedback empty but the dialog is still shown, and Ok then posts both
        ' operands without group stripping.
        Select Case ExpressionUtil.MainOperator(entries)

            Case LogicSymbols.Conjunction()

                ' Binary connectives strip outer groups from both operands, so the posted lines
                ' carry no enclosing grouping.
                message1 = ExpressionUtil.StripOuterGroups(message1)
                message2 = ExpressionUtil.StripOuterGroups(message2)

                messageFeedback = TextTable.DecodeAt13238Len126() & System.Environment.NewLine
                messageFeedback &= TextTable.DecodeAt9988Len118() & System.Environment.NewLine

            Case LogicSymbols.Disjunction()

                message1 = ExpressionUtil.StripOuterGroups(message1)
                message2 = ExpressionUtil.StripOuterGroups(message2)

                messageFeedback = TextTable.DecodeAt6968Len126() & System.Environment.NewLine
                messageFeedback &= TextTable.DecodeAt9988Len118() & System.Environment.NewLine


            Case LogicSymbols.Implication(), LogicSymbols.StrictImplication()

                message1 = ExpressionUtil.StripOuterGroups(message1)
                message2 = ExpressionUtil.StripOuterGroups(message2)

                messageFeedback = TextTable.DecodeAt4828Len78() & System.Environment.NewLine
                messageFeedback &= TextTable.DecodeAt3064Len142() & System.Environment.NewLine


            Case LogicSymbols.Equivalence(), LogicSymbols.StrictEquivalence()

                message1 = ExpressionUtil.StripOuterGroups(message1)
                message2 = ExpressionUtil.StripOuterGroups(message2)

                messageFeedback = TextTable.DecodeAt43726Len114() & System.Environment.NewLine
                messageFeedback &= TextTable.DecodeAt9988Len118() & System.Environment.NewLine

            Case LogicSymbols.Negation()

                ' The unary cases (negation and both quantifiers) discard message1, so Ok posts
                ' only the right operand as one line. Both quantifier texts end without a trailing
                ' NewLine, unlike the connective cases.
                message2 = ExpressionUtil.StripOuterGroups(message2)

                message1 = Nothing

                messageFeedback = TextTable.DecodeAt40836Len70() & System.Environment.NewLine
                messageFeedback &= TextTable.DecodeAt38826Len134() & System.Environment.NewLine

            Case LogicSymbols.UniversalQuantifier()

                message2 = ExpressionUtil.StripOuterGroups(message2)

                message1 = Nothing

                messageFeedback = TextTable.DecodeAt35818Len102() & System.Environment.NewLine
                messageFeedback &= TextTable.DecodeAt29266Len176()

            Case LogicSymbols.ExistentialQuantifier()

                message2 = ExpressionUtil.StripOuterGroups(message2)

                message1 = Nothing

                messageFeedback = TextTable.DecodeAt29158Len108() & System.Environment.NewLine
                messageFeedback &= TextTable.DecodeAt29266Len176()

            Case "="c

                ' For =, inequality and ChrW(0), message1 is kept unstripped and message2 is
                ' cleared.
                message2 = Nothing

                messageFeedback = TextTable.DecodeAt26916Len98()

            Case LogicSymbols.Inequality()

                message2 = Nothing

                messageFeedback = TextTable.DecodeAt24402Len102()

            Case ChrW(0)

                message2 = Nothing

                messageFeedback = TextTable.DecodeAt27032Len84() & System.Environment.NewLine
                messageFeedback &= TextTable.DecodeAt3866Len72()

            Case Else
        End Select

        ' The dialog is awaited. Only MessageStatus.Ok leads to posting, and any other answer ends
        ' the method silently.
        Dim answer As MessageNotifier.MessageStatus = Await MessageNotifier.ShowAsync(Me.Context, messageFeedback, TextTable.DecodeAt294Len26(), MessageNotifier.MessageSeverity.Question, MessageNotifier.MessageButtons.OkCancel, Document)

        Select Case answer

            Case MessageNotifier.MessageStatus.Ok ' ok

                Dim splitText As String = Nothing

                ' Both operands produce two lines and a lone right operand produces one. When only
                ' message1 is set (after =, inequality or ChrW(0)), splitText stays Nothing and
                ' nothing is posted.
                If Not message1 Is Nothing AndAlso Not message2 Is Nothing Then
                    ' With two operands, each trimmed operand is followed by DecodeAt244Len4 and a
                    ' newline. A lone right operand uses DecodeAt6Len2 instead.
                    splitText = message1.Trim() & TextTable.DecodeAt244Len4() & System.Environment.NewLine & message2.Trim() & TextTable.DecodeAt244Len4() & System.Environment.NewLine

                ElseIf Not message2 Is Nothing Then
                    splitText = message2.Trim() & TextTable.DecodeAt6Len2() & System.Environment.NewLine

                End If

                If Not splitText Is Nothing Then
                    Me.PostMessage(MessageKind.Text, splitText)
                End If

        End Select

    End Sub

    Public Async Sub CompareDocumentsAsync()

        ' Only RightDocument is tested for blank or DecodeAt246Len2 content here. LeftDocument
        ' goes straight to validation.
        If RightDocument.Text.Trim().Trim(";"c).Trim() = String.Empty OrElse RightDocument.Text.Trim().Trim(";"c).Contains(TextTable.DecodeAt246Len2()) Then
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt18768Len76(), TextTable.DecodeAt16992Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, RightDocument)
            Exit Sub
        End If

        Try
            ExpressionUtil.CheckStatements(LeftDocument.Text, False, False)
        Catch ke As ErrorCodeException
            ' The whole Text is validated, so ErrorCode is used directly with no start offset.
            ' Left-side errors use the DecodeAt16274Len60 prefix and right-side errors use
            ' DecodeAt15308Len60, which tells the two sides apart.
            LeftDocument.SelectAndScroll(ke.ErrorCode, 1)
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt16274Len60() & ke.Message & TextTable.DecodeAt42Len2(), TextTable.DecodeAt16992Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, LeftDocument)
            Exit Sub
        Catch ex As Exception
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() & ex.Message, TextTable.DecodeAt16992Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, LeftDocument)
            Exit Sub
        End Try

        Try
            ExpressionUtil.CheckStatements(RightDocument.Text, False, False)
        Catch ke As ErrorCodeException
            RightDocument.SelectAndScroll(ke.ErrorCode, 1)
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt15308Len60() & ke.Message & TextTable.DecodeAt42Len2(), TextTable.DecodeAt16992Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, RightDocument)
            Exit Sub
        Catch ex As Exception
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() & ex.Message, TextTable.DecodeAt16992Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, RightDocument)
            Exit Sub
        End Try

        Dim feedback As String = String.Empty
        Dim buttons As MessageNotifier.MessageButtons = MessageNotifier.MessageButtons.Ok
        ' The right text loses outer whitespace and then outer ';' but is not trimmed again: " a ;
        ' " becomes "a ;" and then "a ". The left text is split on ';' with empty pieces kept, so
        ' ProveAsync receives every piece, blank ones included.
        Dim proving As Task(Of Boolean) = prover.ProveAsync(RightDocument.Text.Trim().Trim(";"c), LeftDocument.Text.Split(";"c))

        Try
            ' The proof is already running when busy is set. Awaiting it inside Try routes any
            ' exception carried by the task into the handlers below.
            IsBusy = True
            If Await proving Then
                feedback = TextTable.DecodeAt13542Len76()
            Else
                feedback = TextTable.DecodeAt21854Len86()
            End If
            ' OkCancel is offered only when the proof finished with either outcome. Every failure
            ' path keeps Ok.
            buttons = MessageNotifier.MessageButtons.OkCancel
        Catch ke As ErrorCodeException
            feedback = TextTable.DecodeAt42840Len28() & ke.Message & TextTable.DecodeAt1034Len4()
        Catch ci As InvalidRequirementException
            feedback = TextTable.DecodeAt9234Len34() & ci.Message
        Catch cj As RequirementEvaluationException
            feedback = TextTable.DecodeAt1508Len14() & cj.Message & TextTable.DecodeAt8656Len98()
        Catch ex As Exception
            feedback = TextTable.DecodeAt35996Len22() & ex.Message
        End Try

        ' Every exception type is caught above, so busy is cleared before the result dialog
        ' appears. The dialog is owned by the active Document rather than by LeftDocument or
        ' RightDocument, which own the validation messages.
        IsBusy = False
        Await MessageNotifier.ShowAsync(Me.Context, feedback, TextTable.DecodeAt16992Len24(), MessageNotifier.MessageSeverity.Info, buttons, Document)

    End Sub

    Public Async Sub CheckDocumentsAsync()

        ' Unlike CompareDocumentsAsync, both sides must pass the blank and DecodeAt246Len2 test
        ' before validation.
        If LeftDocument.Text.Trim().Trim(";"c).Trim() = String.Empty OrElse LeftDocument.Text.Trim().Trim(";"c).Contains(TextTable.DecodeAt246Len2()) Then
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt6386Len76(), TextTable.DecodeAt16992Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, LeftDocument)
            Exit Sub
        End If

        If RightDocument.Text.Trim().Trim(";"c).Trim() = String.Empty OrElse RightDocument.Text.Trim().Trim(";"c).Contains(TextTable.DecodeAt246Len2()) Then
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt18768Len76(), TextTable.DecodeAt16992Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, RightDocument)
            Exit Sub
        End If

        Try
            ExpressionUtil.CheckStatements(LeftDocument.Text, False, False)
        Catch ke As ErrorCodeException
            LeftDocument.SelectAndScroll(ke.ErrorCode, 1)
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt16274Len60() & ke.Message & TextTable.DecodeAt42Len2(), TextTable.DecodeAt16992Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, LeftDocument)
            Exit Sub
        Catch ex As Exception
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() & ex.Message, TextTable.DecodeAt16992Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, LeftDocument)
            Exit Sub
        End Try

        Try
            ExpressionUtil.CheckStatements(RightDocument.Text, False, False)
        Catch ke As ErrorCodeException
            RightDocument.SelectAndScroll(ke.ErrorCode, 1)
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt15308Len60() & ke.Message & TextTable.DecodeAt42Len2(), TextTable.DecodeAt16992Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, RightDocument)
            Exit Sub
        Catch ex As Exception
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt35996Len22() & ex.Message, TextTable.DecodeAt16992Len24(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, RightDocument)
            Exit Sub
        End Try

        Dim feedback As String = String.Empty
        Dim buttons As MessageNotifier.MessageButtons = MessageNotifier.MessageButtons.Ok
        ' Both texts are passed whole after trimming outer whitespace and outer ';', left first.
        ' Neither text is split, unlike the left side in CompareDocumentsAsync.
        Dim proving As Task(Of Boolean) = prover.ProveRaceAsync(LeftDocument.Text.Trim().Trim(";"c), RightDocument.Text.Trim().Trim(";"c))

        Try
            IsBusy = True
            If Await proving Then
                feedback = TextTable.DecodeAt5206Len78()
            Else
                feedback = TextTable.DecodeAt3348Len88()
            End If
            buttons = MessageNotifier.MessageButtons.OkCancel
        Catch ke As ErrorCodeException
            feedback = TextTable.DecodeAt42840Len28() & ke.Message & TextTable.DecodeAt1034Len4()
        Catch ci As InvalidRequirementException
            feedback = TextTable.DecodeAt9234Len34() & ci.Message
        Catch cj As RequirementEvaluationException
            feedback = TextTable.DecodeAt1508Len14() & cj.Message & TextTable.DecodeAt8656Len98()
        Catch ex As Exception
            feedback = TextTable.DecodeAt35996Len22() & ex.Message
        End Try

        IsBusy = False
        ' The busy status and the dialog follow the same sequence as in CompareDocumentsAsync:
        ' busy is cleared, then the dialog is shown with the result and its buttons.
        Await MessageNotifier.ShowAsync(Me.Context, feedback, TextTable.DecodeAt16992Len24(), MessageNotifier.MessageSeverity.Info, buttons, Document)

    End Sub

    Public Async Function LoadFileListAsync() As Task

        Dim prompt As String = TextTable.DecodeAt496Len156()
        ' The current signature, with DecodeAt246Len2 replaced by DecodeAt844Len4, is offered as
        ' the default answer.
        Dim answer As DialogRequest.DialogResult = Await DialogRequest.RequestAsync(Me.Context, prompt, TextTable.DecodeAt294Len26(), SignatureSettings.Signature.Replace(TextTable.DecodeAt246Len2(), TextTable.DecodeAt844Len4()))

        ' Any choice other than Accept leaves the stored signature unchanged.
        If answer.Choice <> DialogRequest.DialogChoice.Accept Then Return

        ' The accepted answer is stored as returned. It is then posted as an Info message split on
        ' ';' with empty pieces dropped, the same split GetStoredPaths uses.
        SignatureSettings.Signature = answer.Answer
        Me.PostMessage(MessageKind.Info, SignatureSettings.Signature.Split({";"c}, StringSplitOptions.RemoveEmptyEntries))

    End Function

    ''' <summary>
    ''' In this class, Text is posted by SendFormattedA, SendFormattedB and ApplyInputAsync, and
    ''' Info by LoadFileListAsync.
    ''' </summary>
    Public Enum MessageKind
        Info
        Text
        [Error]
    End Enum

    ''' <summary>
    ''' In this class only Unset is used, by ShowPrimaryPanel.
    ''' </summary>
    Public Enum SlotKind
        Unset
        Primary
        Secondary
    End Enum

    ''' <summary>
    ''' GetReportName maps each of these members to its own text.
    ''' </summary>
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
