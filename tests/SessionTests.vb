''' <summary>The step-by-step explanation (InteractiveSession) and the world it can run on.</summary>
Public Class SessionTests

    Private Shared Function Session(ByVal statement As String) As InteractiveSession
        ' Every test gets the controller's single InteractiveSession; Start, Workbench and Reset
        ' are run first so nothing from an earlier run remains.
        Harness.Start()
        Harness.Workbench(statement)
        Harness.Controller.Session.Reset()
        Return Harness.Controller.Session
    End Function

    Private Shared Sub LoadStructure()
        ' Two elements, a → 1 and b → 2, with P true on element 1 only, so ∀x: P(x) holds for a
        ' and fails for b.
        Harness.Controller.TupleEditor.LoadTuples(New PuzzleDefinition("2", New Dictionary(Of String, String) From {{"a", "1"}, {"b", "2"}}, New Dictionary(Of String, String) From {{"P", "1"}}, New Dictionary(Of String, String)))
    End Sub

    <Fact>
    Public Async Function ExplainsAQuantifiedStatementFollowsAStepAndGoesBack() As Task
        Dim run As InteractiveSession = Session("∀x: P(x)")
        LoadStructure()
        ' RunRemote returns before the run ends; the test polls until the status reaches
        ' RemotePaused.
        run.RunRemote()
        Await Harness.WaitFor(Function() run.Status = InteractiveSession.SessionStatus.RemotePaused)
        Dim explanation As String = Harness.Page.PageText
        Assert.Contains("P(a) is true", explanation)
        Assert.Contains("P(b) is false", explanation)
        ' No step has been followed yet, so there is nothing to go back to.
        Assert.False(run.CanGoBack)
        ' The user clicks the first step's link, the one of x = a.
        Dim view As LinkLabel = Harness.Page.Controls.OfType(Of LinkLabel).Single()
        ' OnLinkClicked is not public and is invoked by reflection, raising the click for link 0
        ' without any mouse input.
        GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(view, {New LinkLabelLinkClickedEventArgs(view.Links(0))})
        Await Harness.WaitFor(Function() run.CanGoBack)
        Assert.StartsWith("P(a) is true", Harness.Page.PageText)
        ' GoBack is expected to restore the exact earlier page text and leave no further history.
        run.GoBack()
        Assert.Equal(explanation, Harness.Page.PageText)
        Assert.False(run.CanGoBack)
    End Function

    ''' <summary>A mouse click, as the window system sends it, on the link of that index in the page.</summary>
    Private Shared Sub ClickLink(ByVal index As Integer)
        ' Unlike the test above, this sends real mouse messages, so LinkLabel's own hit testing
        ' decides which link is clicked.
        Dim view As LinkLabel = Harness.Page.Controls.OfType(Of LinkLabel).Single()
        ' Reading Handle creates the native window if it does not exist yet; Message.Create below
        ' needs that handle.
        Dim handle As IntPtr = view.Handle
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' PointInLink is a non-public LinkLabel method called by reflection; its result is
        ' compared by reference with the wanted link.
        Dim inLink = Function(x As Integer, y As Integer) GetType(LinkLabel).GetMethod("PointInLink", flags).Invoke(view, {x, y}) Is view.Links(index)
        ' Points are scanned row by row, top to bottom and left to right, and the first one inside
        ' the link is kept; First throws if the link covers no point.
        Dim spot As Drawing.Point = (From y In Enumerable.Range(0, view.Height) From x In Enumerable.Range(0, view.Width) Where inLink(x, y) Select New Drawing.Point(x, y)).First()
        ' &H201 and &H202 are WM_LBUTTONDOWN and WM_LBUTTONUP, and wParam 1 is MK_LBUTTON. lParam
        ' packs y in the high word and x in the low word, so the point (3, 10) gives 10 << 16 Or 3
        ' = 655363.
        For Each mouseMessage As Integer In {&H201, &H202}
            GetType(Control).GetMethod("WndProc", flags).Invoke(view, {Message.Create(handle, mouseMessage, New IntPtr(1), New IntPtr(spot.Y << 16 Or spot.X))})
        Next
    End Sub

    <Fact>
    Public Async Function AClickOnAPageAfterAFollowedLinkPastItsLinks() As Task
        Dim run As InteractiveSession = Session("∀x: (P(x) → ∃y: R(y, x))")
        ' Three elements named a, b and c; P holds on element 1 only, and R only for the pair
        ' (1,1).
        Harness.Controller.TupleEditor.LoadTuples(New PuzzleDefinition("3", New Dictionary(Of String, String) From {{"a", "1"}, {"b", "2"}, {"c", "3"}}, New Dictionary(Of String, String) From {{"P", "1"}}, New Dictionary(Of String, String) From {{"R", "(1,1)"}}))
        run.RunRemote()
        Await Harness.WaitFor(Function() run.Status = InteractiveSession.SessionStatus.RemotePaused)
        ClickLink(2)
        Await Harness.WaitFor(Function() run.CanGoBack)
        Dim page As String = Harness.Page.PageText
        ' The second click arrives after the page has changed; the check expects it to reach a
        ' page that starts with P(c).
        ClickLink(0)
        Await Harness.WaitFor(Function() Harness.Page.PageText <> page)
        Assert.StartsWith("P(c)", Harness.Page.PageText)
    End Function

    <Fact>
    Public Async Function AnEditOfTheTupleEditorStopsTheRun() As Task
        Dim run As InteractiveSession = Session("∃x: P(x)")
        LoadStructure()
        run.RunRemote()
        ' The status changes to RemoteRunning synchronously, before RunRemote returns.
        Assert.Equal(InteractiveSession.SessionStatus.RemoteRunning, run.Status)
        ' RaiseEditing is expected to set RemoteEdited at once, while the background work may
        ' still be busy.
        Harness.Controller.TupleEditor.RaiseEditing()
        Assert.Equal(InteractiveSession.SessionStatus.RemoteEdited, run.Status)
        Await Harness.WaitFor(Function() Not run.IsBusy)
        ' The extra wait after IsBusy clears checks that the ending run does not replace
        ' RemoteEdited with another status.
        Await Task.Delay(300)
        Assert.Equal(InteractiveSession.SessionStatus.RemoteEdited, run.Status)
    End Function

    <Fact>
    Public Sub RefusesARunWithoutNamesOrOnAnEmptyWorld()
        Dim run As InteractiveSession = Session("P(a)")
        ' In a world of three elements only element 1 has a name, so the run is expected to be
        ' refused with a message.
        Harness.Controller.TupleEditor.LoadTuples(New PuzzleDefinition("3", New Dictionary(Of String, String) From {{"a", "1"}}, New Dictionary(Of String, String), New Dictionary(Of String, String)))
        run.RunRemote()
        Assert.Equal(TextTable.ReadText092(), Harness.LastMessage())
        ' A statement ending in ∧ does not parse; it is refused with its own message, and the
        ' session stays Stopped.
        Harness.Workbench("P(a) ∧")
        run.RunRemote()
        Assert.Equal(TextTable.ReadText095(), Harness.LastMessage())
        Assert.Equal(InteractiveSession.SessionStatus.Stopped, run.Status)
    End Sub

    <Fact>
    Public Async Function RunsOnTheWorld() As Task
        Dim run As InteractiveSession = Session("∃x: (Circle(x) ∧ Small(x))")
        Harness.Controller.Workbench.ShowPrimaryPanel()
        Dim world As LocalWorkspace = ViewModelBase.GetInstance(Of LocalWorkspace)()
        ' On an emptied board, RunLocal is refused with a message instead of running.
        world.ClearAll()
        run.RunLocal()
        Assert.Equal(TextTable.DecodeAt33226Len46(), Harness.LastMessage())
        ' A size-1 circle named c and a size-3 square named s: the explanation is expected to call
        ' the conjunction true for c and false for s.
        world.PlaceWord(world.Board(0, 0), "Circle", 1)
        world.NameWord(world.Board(0, 0), "c")
        world.PlaceWord(world.Board(1, 1), "Square", 3)
        world.NameWord(world.Board(1, 1), "s")
        run.RunLocal()
        Await Harness.WaitFor(Function() run.Status = InteractiveSession.SessionStatus.LocalPaused)
        Assert.Contains("Circle(c) ∧ Small(c) is true", Harness.Page.PageText)
        Assert.Contains("Circle(s) ∧ Small(s) is false", Harness.Page.PageText)
        ' Removing a shape while the run is paused is expected to move the status to LocalEdited.
        world.RemoveWord(world.Board(1, 1))
        Assert.Equal(InteractiveSession.SessionStatus.LocalEdited, run.Status)
    End Function

End Class

''' <summary>The world's grid: shapes, names and the statements evaluated over them.</summary>
Public Class WorldTests

    <Fact>
    Public Sub PlacesAndNamesShapes()
        Harness.Start()
        ' A separate LocalWorkspace is built here instead of the shared instance used in
        ' SessionTests.
        Dim world As New LocalWorkspace(Harness.Controller)
        Dim grid As Grid = world.Board
        Assert.True(grid.IsUnset())
        world.PlaceWord(grid(0, 0), "Circle", 1)
        world.PlaceWord(grid(0, 1), "Square", 2)
        ' GetWords throws while a placed shape has no name.
        Assert.Throws(Of VersionConflictException)(Function() grid.GetWords())
        grid.AssignWord(grid(0, 0), "c")
        ' A name already used on the grid, a name starting with a digit and a name for the empty
        ' cell (5, 5) are each refused, the digit case with a different exception type.
        Assert.Throws(Of VersionConflictException)(Sub() grid.AssignWord(grid(0, 1), "c"))
        Assert.Throws(Of ErrorCodeException)(Sub() grid.AssignWord(grid(0, 1), "1s"))
        Assert.Throws(Of VersionConflictException)(Sub() grid.AssignWord(grid(5, 5), "e"))
        ' NameWord on the workspace reports the duplicate as a message instead of throwing.
        world.NameWord(grid(0, 1), "c")
        Assert.Equal(TextTable.TextAt42616Len134(), Harness.LastMessage())
        ' Giving a cell the name it already has is accepted.
        grid.AssignWord(grid(0, 0), "c")
        grid.AssignWord(grid(0, 1), "s")
        Assert.Equal({"c", "s"}, grid.GetWords())
        world.RemoveWord(grid(0, 0))
        Assert.Equal(1, grid.CountWords())
    End Sub

    <Fact>
    Public Sub EvaluatesKindsSizesAndPositions()
        Dim grid As New Grid(8)
        ' Each tuple holds kind, size, the two grid indices and a name. The positional checks
        ' below hold only if the first index is the row, counted from the top, and the second is
        ' the column: c(0,0) is left of s(2,3), s is right of t(5,1), and t lies below s.
        For Each shape In {Tuple.Create("Circle", 1, 0, 0, "c"), Tuple.Create("Square", 3, 2, 3, "s"), Tuple.Create("Triangle", 2, 5, 1, "t")}
            grid(shape.Item3, shape.Item4).Word = Word.CreateByKind(shape.Item1, shape.Item2)
            grid.AssignWord(grid(shape.Item3, shape.Item4), shape.Item5)
        Next
        Assert.True(grid.MatchesAny("Circle(c) ∧ Square(s) ∧ Triangle(t) ∧ ¬Circle(s)"))
        ' The sizes map 1 to Small, 2 to Medium and 3 to Large, which also makes Larger(s, t) true
        ' (3 > 2) and Smaller(c, t) true (1 < 2).
        Assert.True(grid.MatchesAny("Small(c) ∧ Large(s) ∧ Medium(t) ∧ ¬Medium(c)"))
        Assert.True(grid.MatchesAny("LeftOf(c, s) ∧ RightOf(s, t) ∧ Above(c, t) ∧ Below(t, s)"))
        Assert.True(grid.MatchesAny("Larger(s, t) ∧ Smaller(c, t) ∧ ¬Larger(c, c)"))
        Assert.True(grid.MatchesAny("∀x: (Circle(x) → Small(x))"))
        Assert.False(grid.MatchesAny("∃x: (Square(x) ∧ Small(x))"))
        ' This is false because s, in column 3, has no shape to its right.
        Assert.False(grid.MatchesAny("∀x: ∃y: LeftOf(x, y)"))
        Assert.Equal({"c", "s", "t"}, grid.GetCellNames())
    End Sub

End Class
