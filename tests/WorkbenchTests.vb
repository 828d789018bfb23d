''' <summary>The main window's workbench (MainPanel) and the SPASS prover behind it.</summary>
Public Class WorkbenchTests

    Private Shared Function Posted(ByVal kind As MainPanel.MessageKind) As String
        ' Takes the latest Posted entry whose slot 0 equals kind and returns slot 1 as text, or
        ' Nothing when no entry matches.
        Return Harness.Posted.Where(Function(values) values(0).Equals(kind)).Select(Function(values) CStr(values(1))).LastOrDefault()
    End Function

    <Fact>
    Public Sub CheckSelectsTheErrorPosition()
        Harness.Start()
        ' The expected selection lands on the second ∧: "P(a);" is 5 characters, then the newline,
        ' then "Q(a) ∧ " is 7 more, so the start is 12 plus the newline length.
        Dim panel As MainPanel = Harness.Workbench("P(a);" & Environment.NewLine & "Q(a) ∧ ∧ R(a)")
        panel.RunSingle()
        Assert.StartsWith(TextTable.DecodeAt42840Len28(), Harness.LastMessage())
        Assert.Equal(12 + Environment.NewLine.Length, panel.BaseDocument.SelectionStart)
        ' A quantifier in parenthesised prefix form, and a text with only blank statements, each
        ' give their own message.
        Harness.Workbench("(∀x)P(x)").RunSingle()
        Assert.Equal(TextTable.ReadText207(), Harness.LastMessage())
        Harness.Workbench(" ; ").RunSingle()
        Assert.Equal(TextTable.ReadText205(), Harness.LastMessage())
    End Sub

    <Fact>
    Public Sub SymbolsListsTheSignatureOrTheFailingStatement()
        Harness.Start()
        ' For a valid text, the symbols report lists the predicate R and the function f.
        Harness.Workbench("P(a); R(a, f(b))").RunBatch()
        Assert.Contains("R", Harness.LastMessage())
        Assert.Contains("f", Harness.LastMessage())
        ' P is used with two arities, so the message is expected to start with a fixed text
        ' followed by 2, the second statement.
        Harness.Workbench("P(a); P(a, b)").RunBatch()
        Assert.StartsWith(TextTable.ReadText206() & "2", Harness.LastMessage())
    End Sub

    <Fact>
    Public Async Function SplitPostsTheParts() As Task
        Harness.Start()
        ' ApplyInputAsync is not awaited; WaitFor polls until a Text entry is posted, which here
        ' holds both parts of the implication, one per line.
        Harness.Workbench("(P(a) → Q(a))").ApplyInputAsync()
        Await Harness.WaitFor(Function() Posted(MainPanel.MessageKind.Text) IsNot Nothing)
        Assert.Equal("P(a) ;" & Environment.NewLine & "Q(a) ;" & Environment.NewLine, Posted(MainPanel.MessageKind.Text))
        Harness.Start()
        ' With a Cancel reply, no Text entry is expected to be posted at all.
        Harness.Reply = MessageNotifier.MessageStatus.Cancel
        Harness.Workbench("¬P(a)").ApplyInputAsync()
        Await Harness.WaitFor(Function() Harness.Messages.Count > 0)
        Assert.Null(Posted(MainPanel.MessageKind.Text))
    End Function

    <Fact>
    Public Async Function SplitOfASelectedStatementKeepsTheOthers() As Task
        Harness.Start()
        Dim panel As MainPanel = Harness.Workbench("")
        Dim window As ViewWindow = Harness.Controller.GetWindow(panel)
        ' The text is set on BaseDocument, which is then made the active document; the selection
        ' starts at offset 6, after "P(a); ", and runs for 13 characters, covering "(Q(a) ∧
        ' R(a))".
        panel.BaseDocument.Text = "P(a); (Q(a) ∧ R(a))"
        panel.Document = panel.BaseDocument
        panel.BaseDocument.Select(6, 13)
        panel.ApplyInputAsync()
        Await Harness.WaitFor(Function() Posted(MainPanel.MessageKind.Text) IsNot Nothing)
        ' The posted values reach the window only through Receive, which the test calls by hand.
        window.Receive(Harness.Posted.Last())
        Assert.Equal("P(a); Q(a) ;" & Environment.NewLine & "R(a) ;" & Environment.NewLine, panel.BaseDocument.Text)
    End Function

    <Fact>
    Public Sub ConvertsBetweenPlainAndUnicodeSymbols()
        Harness.Start()
        Dim panel As MainPanel = Harness.Workbench("∀x: (P(x) → ¬Q(x) ∨ x ≠ a)")
        panel.SendFormattedA()
        ' Plain form maps ∀ to !, → to >, ¬ to ~, ∨ to | and ≠ to #; the next call maps ? to ∃, &
        ' to ∧ and % to ↔.
        Assert.Equal("!x: (P(x) > ~Q(x) | x # a)", Posted(MainPanel.MessageKind.Text))
        Harness.Workbench("?x: (P(x) & Q(x) % R(x))").SendFormattedB()
        Assert.Equal("∃x: (P(x) ∧ Q(x) ↔ R(x))", Posted(MainPanel.MessageKind.Text))
    End Sub

    Private Shared Async Function Verdict(ByVal run As Action) As Task(Of String)
        Harness.Start()
        run()
        ' The wait ends when a message with the verdict caption appears, with 60 passed as
        ' WaitFor's limit; the text of the last message is returned.
        Await Harness.WaitFor(Function() Harness.Messages.Any(Function(message) message.Caption = TextTable.DecodeAt16992Len24()), 60)
        Return Harness.LastMessage()
    End Function

    <Fact>
    Public Async Function ProvesWithSpassWhetherTheConclusionFollows() As Task
        Dim panel As MainPanel = Harness.Workbench("", "∀x: (P(x) → Q(x)); P(a)", "Q(a)")
        ' Q(a) follows from the premises, and Q(b) does not, so each case is compared with its own
        ' verdict text.
        Assert.Equal(TextTable.DecodeAt13542Len76(), Await Verdict(AddressOf panel.CompareDocumentsAsync))
        panel.RightDocument.Text = "Q(b)"
        Assert.Equal(TextTable.DecodeAt21854Len86(), Await Verdict(AddressOf panel.CompareDocumentsAsync))
    End Function

    <Fact>
    Public Async Function ProvesWithSpassWhetherTwoFormulasAreEquivalent() As Task
        ' The two formulas differ only in the order of the conjuncts and the bound variable's
        ' name; the ∨ version is expected to get the other verdict.
        Dim panel As MainPanel = Harness.Workbench("", "P(a) ∧ ∃x: Q(x)", "∃y: Q(y) ∧ P(a)")
        Assert.Equal(TextTable.DecodeAt5206Len78(), Await Verdict(AddressOf panel.CheckDocumentsAsync))
        panel.RightDocument.Text = "P(a) ∨ ∃y: Q(y)"
        Assert.Equal(TextTable.DecodeAt3348Len88(), Await Verdict(AddressOf panel.CheckDocumentsAsync))
    End Function

    <Fact>
    Public Async Function AStoppedEquivalenceReportsTheCancellation() As Task
        ' SPASS runs on without end in one direction (commutativity and associativity do not give idempotence).
        Dim ac As String = "(∀x: ∀y: m(x, y) = m(y, x)) ∧ ∀x: ∀y: ∀z: m(m(x, y), z) = m(x, m(y, z))"
        Dim panel As MainPanel = Harness.Workbench("", ac, ac & " ∧ ∀x: m(x, x) = x")
        ' The check is started without awaiting; after 3000 ms ResetDiffer stops it, and the
        ' reported message is expected to be three fixed texts joined together.
        Dim message As Task(Of String) = Verdict(AddressOf panel.CheckDocumentsAsync)
        Await Task.Delay(3000)
        panel.ResetDiffer()
        Assert.Equal(TextTable.DecodeAt35996Len22() & TextTable.DecodeAt712Len10() & TextTable.ReadText004(), Await message)
    End Function

    <Fact>
    Public Sub ProvesEqualitiesAndSkipsBlankPremises()
        Dim spass As New SpassSolver()
        ' Prove with a single argument is expected to succeed on this tautology.
        Assert.True(spass.Prove("a = b ∨ a ≠ b"))
        ' A blank " " among the arguments is expected to be skipped without a parse error, and the
        ' call as a whole returns False.
        Assert.False(New SpassSolver().Prove("f(a) = a", " ", "∀x: x = f(x) → P(x)"))
    End Sub

End Class
