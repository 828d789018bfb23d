''' <summary>The tuple editor's structure: rows → PuzzleDefinition → PuzzleSolver → ConstraintSystem.</summary>
Public Class StructureTests

    Private Shared Function Load(ByVal size As Integer, ByVal constants As String, Optional ByVal unary As String = "", Optional ByVal binary As String = "") As TupleEditorViewModel
        ' The editor is the controller's shared TupleEditor; LoadTuples replaces whatever it held
        ' before.
        Dim editor As TupleEditorViewModel = Harness.Controller.TupleEditor
        editor.LoadTuples(New PuzzleDefinition(size.ToString(), Pairs(constants), Pairs(unary), Pairs(binary)))
        Return editor
    End Function

    ''' <summary>"a=1|b=2" as a dictionary.</summary>
    Private Shared Function Pairs(ByVal text As String) As Dictionary(Of String, String)
        ' Entries are split at '|' with empty ones dropped, and each entry at '='. For example,
        ' "a=1|b=2" becomes {a: 1, b: 2} and "" becomes an empty dictionary. An entry without '='
        ' throws IndexOutOfRangeException, and a repeated key makes ToDictionary throw
        ' ArgumentException.
        Return text.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).ToDictionary(Function(pair) pair.Split("="c)(0), Function(pair) pair.Split("="c)(1))
    End Function

    <Fact>
    Public Async Function RunsTheMainWindowsStatementsOnTheStructure() As Task
        Harness.Start()
        ' There are five statements, and one verdict line is expected for each, in order.
        Harness.Workbench("P(a); Q(a); R(a, b) ∧ ¬R(a, a); ∃x: (P(x) ∧ ¬Q(x)); ∀x: P(x)")
        ' Worked through with a = 1: P(a) is true; Q(a) is false; R(1,2) holds and R(1,1) does
        ' not, so the third is true; x = 1 satisfies P ∧ ¬Q; ∀x: P(x) fails at element 2.
        Dim editor As TupleEditorViewModel = Load(3, "a=1|b=2|c=3", "P=1 3|Q=2", "R=(1,2)(2,1)")
        Await editor.ValidateAndRunAsync()
        ' Lines are split at NewLine with empty ones dropped; each line must end with its verdict,
        ' so any prefix is ignored.
        Dim lines As String() = Harness.LastMessage().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Dim expected As String() = {"True.", "False.", "True.", "True.", "False."}
        Assert.Equal(expected.Length, lines.Length)
        For index As Integer = 0 To expected.Length - 1
            Assert.EndsWith(expected(index), lines(index))
        Next
    End Function

    <Fact>
    Public Sub EvaluatesConnectivesQuantifiersAndEquality()
        ' c is mapped to element 1 like a, so a = c holds and b is the only name of element 2.
        Dim definition As PuzzleDefinition = Load(2, "a=1|b=2|c=1", "P=1", "R=(1,2)(2,1)").ToTuples()
        Assert.True(definition.TrySolve("∀x: ∃y: R(x, y)"))
        Assert.False(definition.TrySolve("∃x: R(x, x)"))
        Assert.True(definition.TrySolve("a = c ∧ a ≠ b"))
        ' P(b) is false because P holds on element 1 only, so the implication is true whatever
        ' R(b, b) is.
        Assert.True(definition.TrySolve("P(b) → R(b, b)"))
        Assert.True(definition.TrySolve("P(a) ↔ ¬P(b)"))
        Assert.True(definition.TrySolve("(∀x)(P(x) ∨ R(a, x))"))
        ' Although c also names element 1, only a and b are expected in the list.
        Assert.Equal({"a", "b"}, definition.GetCellNames())
    End Sub

    <Fact>
    Public Sub ReportsUnknownNamesWrongAritiesAndCancellation()
        Dim definition As PuzzleDefinition = Load(2, "a=1", "P=1", "R=(1,2)").ToTuples()
        ' An unknown predicate, a wrong arity and an unknown constant each produce a message
        ' naming the symbol; a statement that fails to parse throws ErrorCodeException.
        Assert.EndsWith(" T.", Assert.ThrowsAny(Of Exception)(Function() definition.TrySolve("T(a)")).Message)
        Assert.Contains(" R ", Assert.ThrowsAny(Of Exception)(Function() definition.TrySolve("R(a)")).Message)
        Assert.EndsWith(" d.", Assert.ThrowsAny(Of Exception)(Function() definition.TrySolve("P(d)")).Message)
        Assert.Throws(Of ErrorCodeException)(Function() definition.TrySolve("P(a) ∧"))
        Dim cancelled As New CancellationTokenSource()
        ' The token is cancelled before the call, so TrySolve is expected to throw
        ' OperationCanceledException.
        cancelled.Cancel()
        Assert.Throws(Of OperationCanceledException)(Function() definition.TrySolve("∀x: P(x)", cancelled))
        ' Element 2 has no constant, so the structure cannot name its elements.
        Assert.ThrowsAny(Of Exception)(Function() definition.GetCellNames())
    End Sub

    <Fact>
    Public Sub DefinitionChecksSizeValuesPairsAndNames()
        ' make calls the PuzzleDefinition constructor directly, so the checks below run against
        ' the constructor's own validation.
        Dim make = Function(size As String, constants As String, unary As String, binary As String) New PuzzleDefinition(size, Pairs(constants), Pairs(unary), Pairs(binary))
        ' A non-numeric size, 0 and 10 are each rejected with a distinct message; sizes 2, 3 and 4
        ' are accepted elsewhere in this class.
        Assert.Equal(TextTable.DecodeText28(), Assert.Throws(Of PackageException)(Function() make("x", "", "", "")).Message)
        Assert.Equal(TextTable.DecodeText29(), Assert.Throws(Of PackageException)(Function() make("0", "", "", "")).Message)
        Assert.Equal(TextTable.DecodeText30(), Assert.Throws(Of PackageException)(Function() make("10", "", "", "")).Message)
        ' With size 4, an element value of 0, 5, a negative number, a letter or a blank is
        ' rejected.
        For Each value As String In {"0", "5", "-1", "z", " "}
            Assert.Throws(Of PackageException)(Function() make("4", "a=" & value, "", ""))
        Next
        ' The cases are a missing close, a missing comma, three members, leading text, an empty
        ' member and an extra parenthesis.
        For Each pairs As String In {"(1,2", "(12)", "(1,2,3)", "x(1,2)", "(,2)", "(1,2))"}
            Assert.Throws(Of PackageException)(Function() make("4", "", "", "R=" & pairs))
        Next
        ' A name used both as a constant and as a predicate is rejected, as is a name that starts
        ' with a digit.
        Assert.Equal(TextTable.DecodeText25(), Assert.Throws(Of PackageException)(Function() make("4", "a=1", "a=1", "")).Message)
        Assert.Equal(TextTable.DecodeText24(), Assert.Throws(Of PackageException)(Function() make("4", "1a=1", "", "")).Message)
    End Sub

    <Fact>
    Public Async Function ExportsAndImportsXml() As Task
        Harness.Start()
        Dim editor As TupleEditorViewModel = Load(4, "a=1", "P=1 2", "R=(1,2)")
        Dim xml As String = Await editor.ExportXmlAsync()
        editor.Reset()
        Assert.Empty(editor.PrimaryRows)
        ' Importing the exported XML is expected to restore the size and the tuple strings of both
        ' the unary and the binary rows.
        editor.ImportXml(xml)
        Assert.Equal(4, editor.Count)
        Assert.Equal("1 2", editor.SecondaryRows.Single(Function(row) row.Name = "P").TuplesString)
        Assert.Equal("(1,2)", editor.TertiaryRows.Single().TuplesString)
        ' Malformed XML and a size of 12 each post a message instead of throwing.
        editor.ImportXml("<structure")
        Assert.Equal(TextTable.ReadText254(), Harness.LastMessage())
        editor.ImportXml("<structure size=""12"" />")
        Assert.Equal(TextTable.ReadText255(), Harness.LastMessage())
    End Function

    <Fact>
    Public Async Function ReloadAfterACellEditLeavesOneRowPerName() As Task
        Harness.Start()
        Dim editor As TupleEditorViewModel = Load(4, "a=1", "Even=2 4")
        ' The second DataGridView in AllControls' pre-order walk of the editor window is taken as
        ' the unary grid.
        Dim unary As DataGridView = AllControls(Harness.Controller.GetWindow(editor)).OfType(Of DataGridView).ElementAt(1)
        ' As the user adds e2 = 2 and presses Enter: the edit ends, the current cell moves to the new row.
        unary.Rows.Add("e2", "2")
        ' The edit on row 1 is begun and ended, and the current cell then moves to the next row,
        ' as pressing Enter would.
        unary.CurrentCell = unary.Rows(1).Cells(1)
        unary.BeginEdit(False)
        unary.EndEdit()
        unary.CurrentCell = unary.Rows(2).Cells(1)
        ' The reload is not awaited; the wait ends at five primary rows, the constant a plus one
        ' generated row for each of the four elements.
        editor.ReloadAsync()
        Await Harness.WaitFor(Function() editor.PrimaryRows.Count = 5)
        ' Each unary name is expected exactly once, with the newly added e2 row kept and not
        ' doubled.
        Assert.Equal({"Even", "e2"}, editor.SecondaryRows.Select(Function(row) row.Name))
    End Function

    Private Shared Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        ' The walk is pre-order: each child comes before its own descendants.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(child) {child}.Concat(AllControls(child)))
    End Function

    <Fact>
    Public Async Function ReloadNamesEveryElement() As Task
        Harness.Start()
        Dim editor As TupleEditorViewModel = Load(3, "a=1", "e2=1")
        editor.ReloadAsync()
        Await Harness.WaitFor(Function() editor.PrimaryRows.Count = 4)
        ' e2 is already a predicate name, so element 2's generated name becomes ee2. Element 1
        ' keeps a as its cell name even though e1 is generated for it too.
        Assert.Equal({"a", "e1", "ee2", "e3"}, editor.PrimaryRows.Select(Function(row) row.Name).ToArray())
        Assert.Equal({"a", "ee2", "e3"}, editor.ToTuples().GetCellNames())
    End Function

End Class
