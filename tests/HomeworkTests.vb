''' <summary>
''' The homework browser against the stub server, the licence check that stays in force, and
''' behind it the submission, the remote service and the update check.
''' </summary>
Public Class HomeworkTests

    ''' <summary>
    ''' This is the harness's single shared controller, so the selection and attached page carry
    ''' over from test to test. Tests run one at a time because the harness disables
    ''' parallelization.
    ''' </summary>
    Private Shared ReadOnly Browser As ProblemBrowser = Harness.Controller.Browser

    ''' <summary>The browser with its page view, as its window attaches it, and the catalog loaded.</summary>
    Private Shared Async Function OpenAsync(ByVal homework As String, ByVal exam As String) As Task(Of DocumentSource)
        Harness.Start()
        ' A page is attached only on the first call; later calls reuse it.
        If Browser.Document2 Is Nothing Then Browser.AttachDocument(New DocumentSource())
        ' The catalog loads asynchronously; this waits until exactly two homework items are
        ' present.
        Await Harness.WaitFor(Function() Browser.HomeworkItems.Count = 2)
        Browser.SelectedHomework = Browser.HomeworkItems.Single(Function(item) item.Text = homework)
        Browser.SelectedExam = Browser.ExamItems.Single(Function(item) item.Text = exam)
        ' Selecting starts an asynchronous load. Waiting for the page's exam field and an idle
        ' browser keeps the assertions from racing that load.
        Await Harness.WaitFor(Function() Browser.IsAuthenticated AndAlso Browser.Document2.GetFieldValue("exam") = exam AndAlso Not Browser.IsBusy)
        Return Browser.Document2
    End Function

    <Fact>
    Public Async Function ListsTheCatalogAndShowsAnExamWithItsState() As Task
        Dim page As DocumentSource = Await OpenAsync("hw1", "ex2")
        ' Item Text is lowercase, as the selections by "hw1" show, while ToString gives the
        ' upper-case form.
        Assert.Equal({"HW1", "HW2"}, Browser.HomeworkItems.Select(Function(item) item.ToString()))
        Assert.Equal({"ex1", "ex2"}, Browser.ExamItems.Select(Function(item) item.Text))
        Assert.Equal("hw1", page.GetFieldValue("homework"))
        Assert.Equal(TextTable.ReadText159(), Browser.StatusText)
        Assert.Equal(ItemRules.ItemState.Open, Browser.GetItemState("hw2", "ex1"))
        ' A homework the catalog lacks yields Unknown rather than an exception.
        Assert.Equal(ItemRules.ItemState.Unknown, Browser.GetItemState("hw3", "ex1"))
        Browser.ShowIntroduction()
        ' ShowIntroduction ends the authenticated state and clears the selection asynchronously,
        ' then returns the page to HomeUri.
        Await Harness.WaitFor(Function() Not Browser.IsAuthenticated AndAlso Not Browser.IsBusy)
        Assert.Null(Browser.SelectedHomework)
        Assert.Equal(Browser.HomeUri, page.Address)
    End Function

    <Fact>
    Public Async Function RunsAHomeworkInThePaletteAndAnExamInTheMainWindow() As Task
        Await OpenAsync("hw1", "ex1")
        ' The call is not awaited; its effect is observed by polling the palette's check items.
        Browser.RunRequestAsync()
        Await Harness.WaitFor(Function() Harness.Controller.Palette.Library.IsInitialized AndAlso PaletteEditor.GetCheckItems(Harness.Controller.Palette.Library.Root).Count = 3)
        Assert.Equal("¬{Q(a)}", PaletteEditor.GetCheckItems(Harness.Controller.Palette.Library.Root).Last().Name)
        ' The boxes are emptied first, so the wait on a non-empty base text can only pass once the
        ' exam's content has arrived.
        Dim panel As MainPanel = Harness.Workbench("")
        Await OpenAsync("hw1", "ex2")
        Browser.RunRequestAsync()
        Await Harness.WaitFor(Function() panel.BaseDocument.Text <> "")
        Assert.Equal(Browser.Document2.GetFieldValue("content"), panel.BaseDocument.Text)
    End Function

    <Fact>
    Public Async Function TheLicenceRefusesActivationSubmissionAndFeedback() As Task
        Await OpenAsync("hw2", "ex1")
        ' The stub's activation endpoint answers KEY_REFUSED to every key, so activation always
        ' fails here.
        Dim refusal As Exception = Await Assert.ThrowsAsync(Of VersionException)(Function() ActivationClient.ActivateAsync(TextTable.DecodeAt10462Len12() & "probe", "machine"))
        Assert.Equal(TextTable.DecodeAt9798Len68(), refusal.Message)
        Assert.False(ActivationClient.IsResolved)
        ' The call is not awaited; the next line reads the message at once, so the test expects
        ' the refusal to be shown before the first await.
        Browser.SubmitAsync()
        Assert.Equal(TextTable.DecodeAt5510Len106(), Harness.LastMessage())
        Browser.UploadFeedbackAsync()
        Assert.Equal(TextTable.DecodeAt5510Len106(), Harness.LastMessage())
    End Function

    <Fact>
    Public Async Function SubmitsAsksTheRemoteServiceAndChecksForUpdates() As Task
        ' Passing "exam" as the kind makes Create return an ExamRequest, which the next line
        ' asserts.
        Dim request As HomeworkRequest = HomeworkRequest.Create("hw2", "ex1", "exam", "Title", New Text.StringBuilder("P(a)"), "P(a) ∧ Q(a)")
        Assert.IsType(Of ExamRequest)(request)
        ' The stub builds the receipt from the form, naming the homework and saying "accepted"
        ' unless the state is Closed.
        Dim receipt As String = Await ItemRules.SubmitAsync(request, "P(a)", ItemRules.ItemState.Open, "key", "machine")
        Assert.Contains("hw2", receipt)
        Assert.Contains("accepted", receipt)
        Assert.DoesNotContain("accepted", Await ItemRules.SubmitAsync(request, "P(a)", ItemRules.ItemState.Closed, "key", "machine"))
        ' The stub asks SpassSolver to prove the negation of the sent line. Conjunction commutes,
        ' so the first formula has no counterexample, while P(a) and P(b) can differ in the
        ' second.
        Assert.Equal("No counterexample found for: ¬({P(a) ∧ Q(a)}↔{Q(a) ∧ P(a)})", Await New RemoteService().SendAsync({"¬({P(a) ∧ Q(a)}↔{Q(a) ∧ P(a)})"}))
        Assert.Equal("A counterexample exists for: ¬({P(a)}↔{P(b)})", Await New RemoteService().SendAsync({"¬({P(a)}↔{P(b)})"}))
        Assert.Equal(UpdateSettings.CheckResult.UpToDate, Await UpdateSettings.CheckForUpdateAsync())
        Assert.False(UpdateSettings.IsUpdateRequired)
    End Function

End Class
