''' <summary>The tableau palette, driven through LibraryViewModel as its window drives it.</summary>
Public Class PaletteTests

    Private Shared ReadOnly Palette As LibraryViewModel = Harness.Controller.Palette

    ''' <summary>Starts a new proof from premises$goal.</summary>
    Private Shared Async Function StartAsync(ByVal problem As String) As Task
        ' Library is replaced before Harness.Start, so each test begins with a fresh PaletteEditor
        ' and no items from an earlier test; the Palette field itself is the controller's one
        ' shared instance.
        Palette.Library = New PaletteEditor()
        Harness.Start(problem)
        ' The Yes reply is set before RunChecksAsync, so any question raised while the checks run
        ' gets Yes.
        Harness.Reply = MessageNotifier.MessageStatus.Yes
        Await Palette.RunChecksAsync()
    End Function

    Private Shared Function Item(ByVal number As Integer) As CheckItem
        ' Single throws when no item, or more than one, carries that number, so a wrong or
        ' repeated number fails the test at the lookup.
        Return PaletteEditor.GetCheckItems(Palette.Library.Root).Single(Function(checkItem) checkItem.Number = number)
    End Function

    Private Shared Function Names() As String()
        Return PaletteEditor.GetCheckItems(Palette.Library.Root).Select(Function(checkItem) checkItem.Name).ToArray()
    End Function

    Private Shared Function LastState() As LibraryViewModel.ViewState
        ' Each Posted entry is an array of values; slot 0 of the latest entry is read as the view
        ' state.
        Return CType(Harness.Posted.Last()(0), LibraryViewModel.ViewState)
    End Function

    <Fact>
    Public Async Function ProvesByCasesUpToTheCompleteNotice() As Task
        ' Text before the $ gives the premises, split at ';', and text after it the goal; the next
        ' assertion expects the goal as the third item, written ¬{Q(a)}.
        Await StartAsync("P(a) ∨ Q(a); ¬P(a)$Q(a)")
        Assert.Equal({"P(a) ∨ Q(a)", "¬P(a)", "¬{Q(a)}"}, Names())
        Await Palette.ImportItemsAsync({Item(1)})
        Assert.Equal("P(a) ∨ Q(a)", Harness.Dialogs.Last().Details)
        ' Start is called again with "P(a)" before the second import of item 1, and the check
        ' below expects that import to open exactly two branches.
        Harness.Start("P(a)")
        Await Palette.ImportItemsAsync({Item(1)})
        ' Skip(1) drops the first LabelItem, leaving only the two branch labels; the first branch
        ' is expected to be the current group.
        Dim branches As LabelItem() = PaletteEditor.GetItems(Palette.Library.Root, True).OfType(Of LabelItem).Skip(1).ToArray()
        Assert.Equal(2, branches.Length)
        Assert.Same(branches(0), Palette.Library.Group)
        Palette.CommitItems({Item(4), Item(2)})
        Assert.True(branches(0).IsExtended)
        ' Committing items 1 and 2 is expected to leave the view state Unknown rather than extend
        ' anything.
        Palette.CommitItems({Item(1), Item(2)})
        Assert.Equal(LibraryViewModel.ViewState.Unknown, LastState())
        ' Work moves to the second branch, where removing items 1 and 5 is expected to yield item
        ' 7, Q(a).
        Palette.AddItems({branches(1)})
        Palette.RemoveItems({Item(1), Item(5)})
        Assert.Equal("Q(a)", Item(7).Name)
        Palette.CommitItems({Item(7), Item(3)})
        ' With both branches extended, the root counts as extended, and the last message is
        ' compared with the completion notice text.
        Assert.True(Palette.Library.IsRootExtended())
        Assert.Equal(TextTable.ReadText116(), Harness.LastMessage())
    End Function

    <Fact>
    Public Async Function AppliesTheRulesOfOneAndTwoFormulas() As Task
        ' Nothing follows the $, so there is no goal item and only the two premises are numbered,
        ' 1 and 2.
        Await StartAsync("(P(a) ∧ Q(a)) ∧ ∃x: R(x); ∀x: (R(x) → S(x))$")
        ' Removing item 1 splits the conjunction into items 3 and 4, as the next assertion checks.
        Palette.RemoveItems({Item(1)})
        Assert.Equal({"P(a) ∧ Q(a)", "∃x: R(x)"}, {Item(3).Name, Item(4).Name})
        ' "b" answers the name prompt of the existential step, so the instance R(b) arrives as
        ' item 5.
        Harness.Start("b")
        Await Palette.DeleteItemsAsync({Item(4)})
        Assert.Equal("R(b)", Item(5).Name)
        Harness.Start("b")
        ' The same name "b" instantiates the universal premise, giving R(b) → S(b) as item 6.
        Await Palette.ProcessItemsAsync({Item(2)})
        Assert.Equal("R(b) → S(b)", Item(6).Name)
        ' Items 6 and 5, R(b) → S(b) and R(b), give S(b) as item 7.
        Palette.RemoveItems({Item(6), Item(5)})
        Assert.Equal("S(b)", Item(7).Name)
        ' Items 6 and 3 are expected to add nothing and leave the view state Unknown.
        Palette.RemoveItems({Item(6), Item(3)})
        Assert.Equal(LibraryViewModel.ViewState.Unknown, LastState())
        Harness.Start("c = c")
        ' With no items selected, the text queued by Start is expected to be added as item 8.
        Await Palette.ValidateItemsAsync({})
        Assert.Equal("c = c", Item(8).Name)
        ' A name taken on the branch is refused and asked again.
        Harness.Start("b", Nothing)
        Await Palette.DeleteItemsAsync({Item(4)})
        Assert.Equal(TextTable.DecodeAt20878Len54(), Harness.Dialogs.Last().Caption)
        Assert.Equal(2, Harness.Dialogs.Count)
    End Function

    <Fact>
    Public Async Function FindsRemovesAndMarksItems() As Task
        Await StartAsync("P(a); Q(a); R(a)$")
        ' "2,3" is the input for the find step; slot 1 of the resulting Posted entry holds the
        ' indices of the found items.
        Harness.Start("2,3")
        Await Palette.OpenPageAsync()
        Assert.Equal(LibraryViewModel.ViewState.Found, LastState())
        ' The posted indices are resolved back to items through GetItemsAt and compared with items
        ' 2 and 3.
        Dim found As IPaletteItem() = PaletteEditor.GetItemsAt(Palette.Library.Root, CType(Harness.Posted.Last()(1), Integer()), True)
        Assert.Equal({Item(2), Item(3)}, found.Cast(Of CheckItem))
        ' The root is passed along with item 1, but only item 1 is checked as marked.
        Palette.SelectItems({Item(1), Palette.Library.Root})
        Assert.True(Item(1).IsMarked)
        Palette.ResetItems()
        Assert.False(Item(1).IsMarked)
        Harness.Start()
        Harness.Reply = MessageNotifier.MessageStatus.Yes
        ' The call is not awaited; WaitFor polls until the list has shrunk to two names.
        Palette.RemoveItemsAsync({Item(2)})
        Await Harness.WaitFor(Function() Names().Length = 2)
        Palette.Library.AddNames(New List(Of String) From {"S(a)"})
        ' After item 2 was removed, the new name takes number 4, so the freed number 2 is not
        ' given out again.
        Assert.Equal(4, Item(4).Number)
        Assert.Equal({"P(a)", "R(a)", "S(a)"}, Names())
    End Function

End Class
