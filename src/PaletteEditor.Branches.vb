Partial Public Class PaletteEditor

    ''' <summary>
    ''' Sets the English texts of the errors that the branch commands throw as ApplicationException.
    ''' </summary>
    Public Sub New()
        _errorNotTwoItemsMessage = "Select exactly two formulas to close a branch."
        _errorNotLabelItemMessage = "Select a branch."
        _errorNotComplementaryMessage = "The two formulas are not the negation of each other."
        _errorRemoveRootMessage = "The root of the proof cannot be removed."
        _errorNotCheckItemMessage = "Select a numbered formula."
        _errorNotInGroupMessage = "The formula does not lie on the current branch."
        _errorGroupExtendedMessage = "The current branch is closed."
        _errorSingleItemMessage = "Select exactly one formula."
        _errorSingleLabelMessage = "Select exactly one item."
        _errorTooManyItemsMessage = "Select at most two formulas."
        _errorNoItemsMessage = "Select one or two formulas."
        _errorEmptyTextMessage = "Enter a text."
        _errorInvalidNameMessage = "That is not a valid name."
        _errorDuplicateNameMessage = "That name is already used on this branch."
        _errorInvalidExpressionMessage = "Invalid term: "
        _errorMoreThanTwoItemsMessage = "Select at most two formulas."
        _errorNotBothCheckItemsMessage = "Both selected items must be numbered formulas."
        _errorEmptyFormulaMessage = "Enter a formula."
        _errorUnsupportedSymbolMessage = "The inequality sign is not supported in a proof."
    End Sub

    ''' <summary>Makes the root label, which is the first group.</summary>
    Public Sub Initialize()
        ' The root starts enabled and is also the first current group; the counter restarts at
        ' zero and the requirement set is replaced.
        _root = New LabelItem(String.Empty) With {.IsEnabled = True}
        _group = _root
        _counter = 0
        _requirements = New RequirementSet()
        _IsInitialized = True
    End Sub

    ''' <summary>
    ''' The node followed by its children; with recursive, by all its descendants, depth first.
    ''' </summary>
    Public Shared Function GetItems(ByVal item As IPaletteItem, Optional ByVal recursive As Boolean = False) As List(Of IPaletteItem)
        ' The item comes first. Example: a root with children A and B, A having child C, gives
        ' root, A, B, or root, A, C, B with recursive.
        Dim result As New List(Of IPaletteItem) From {item}
        Dim node As PaletteNode = DirectCast(item, PaletteNode)
        For index As Integer = 0 To node.GetChildCount() - 1
            If recursive Then
                result.AddRange(GetItems(node.GetChild(index), True))
            Else
                result.Add(node.GetChild(index))
            End If
        Next
        Return result
    End Function

    ''' <summary>Whether the item lies in the group or in a group above it.</summary>
    Public Shared Function IsInGroup(ByVal item As IPaletteItem, ByVal group As LabelItem) As Boolean
        ' Walks up from the group through its ancestors and succeeds when one is the item's
        ' parent, so an item in a sibling branch fails.
        Dim current As IPaletteItem = group
        While current IsNot Nothing
            If current Is item.GetParent() Then Return True
            current = current.GetParent()
        End While
        Return False
    End Function

    ''' <summary>
    ''' Closes the current branch on two complementary formulas. The root is closed once every
    ''' branch is.
    ''' </summary>
    Public Sub CloseBranch(ByVal ParamArray items As IPaletteItem())
        ' Checks run in order, exactly two items, each numbered and on the current branch, then
        ' complementary names; the first failure throws.
        If items.Length <> 2 Then Throw New ApplicationException(_errorNotTwoItemsMessage)
        For Each item As IPaletteItem In items
            If Not IsCheckItem(item) Then Throw New ApplicationException(_errorNotCheckItemMessage)
            If Not IsInGroup(item, Group) Then Throw New ApplicationException(_errorNotInGroupMessage)
        Next
        If Not ExpressionUtil.AreComplementary(DirectCast(items(0), CheckItem).Name, DirectCast(items(1), CheckItem).Name) Then
            Throw New ApplicationException(_errorNotComplementaryMessage)
        End If
        ' The closing item is made from both formulas with a LispDialect; RemoveItem reopens a
        ' branch when a numbered formula whose Operator is a LispDialect is removed.
        CreateItem(String.Empty, New LispDialect(), items)
        Group.IsExtended = True
        ' Any label that is not extended and has no label children, an open leaf branch, stops the
        ' method before the root closes.
        For Each node As IPaletteItem In GetItems(Root, True)
            If IsLabelItem(node) AndAlso Not DirectCast(node, LabelItem).IsExtended AndAlso
               Not GetItems(node).Skip(1).Any(Function(child) IsLabelItem(child)) Then Return
        Next
        Root.IsExtended = True
    End Sub

    ''' <summary>
    ''' Splits the current group into two branches, the first holding the text and the second its
    ''' negation, and makes the first the group.
    ''' </summary>
    Public Sub SplitBranch(ByVal text As String)
        Dim parent As LabelItem = Group
        Dim first As New LabelItem(parent.Text & TextTable.ReadText022()) With {.IsEnabled = True}
        Dim second As New LabelItem(parent.Text & TextTable.ReadText023()) With {.IsEnabled = True}
        ' The next two lines move the new formula from the parent to the first branch, before
        ' either branch is attached.
        Dim item As IPaletteItem = CreateItem(text, New DfgDialect(), first)
        parent.RemoveChild(item)
        first.AddChild(item)
        ' The group is switched to the second branch so the negation, the trimmed text wrapped by
        ' WrapInGroup, is created there; both branches join the parent afterwards and first ends
        ' as the group.
        _group = second
        CreateItem(ExpressionUtil.WrapInGroup(text.Trim(), 3), New DfgDialect(), second)
        parent.AddChild(first)
        parent.AddChild(second)
        _group = first
    End Sub

    ''' <summary>Removes a formula or a branch and renumbers.</summary>
    Public Sub RemoveItem(ByVal item As PaletteNode)
        ' An item without a LabelItem parent, such as the root, is refused before anything
        ' changes.
        Dim parent As LabelItem = TryCast(item.GetParent(), LabelItem)
        If parent Is Nothing Then Throw New ApplicationException(_errorRemoveRootMessage)
        parent.RemoveChild(item)
        ' Removing a closing formula reopens its branch and the root.
        If TypeOf item Is CheckItem AndAlso TypeOf DirectCast(item, CheckItem).Operator Is LispDialect Then
            parent.IsExtended = False
            Root.IsExtended = False
        End If
        ' If the removed subtree holds the current group, the parent becomes the group so it stays
        ' in the tree; names are renumbered last.
        If GetItems(item, True).Contains(Group) Then _group = parent
        ReloadNames()
    End Sub

End Class
