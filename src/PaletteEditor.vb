' Builds and edits a tree of palette items under a root LabelItem, adding new numbered CheckItems
' to whichever LabelItem is the current group. Each public Add method validates its operands
' against the group and then passes into CreateItem. CreateItem refuses while the group is
' extended, checks text for dialects other than LispDialect, records it in the requirement set,
' assigns the next counter value and appends the item. Group must be set through SetGroup before
' any Add call, because the extended check dereferences it.
Imports System.Text.RegularExpressions

Partial Public Class PaletteEditor
    Friend _entryTemplate As ItemTemplate
    ''' <summary>
    ''' Holds the highest number handed out so far. CreateItem increments it before use, so
    ''' numbering continues from this value.
    ''' </summary>
    Private _counter As Integer
    Private _root As LabelItem
    Private _group As LabelItem
    ''' <summary>
    ''' Collects the text of the items created so far. ReloadNames rebuilds it from the tree.
    ''' </summary>
    Private _requirements As RequirementSet
    Private ReadOnly _errorNotTwoItemsMessage As String
    Private ReadOnly _errorNotLabelItemMessage As String
    Private ReadOnly _errorNotComplementaryMessage As String
    Private ReadOnly _errorRemoveRootMessage As String
    Friend ReadOnly _errorNotCheckItemMessage As String
    Private ReadOnly _errorNotInGroupMessage As String
    Private ReadOnly _errorMessage7 As String
    Private ReadOnly _errorMessage8 As String
    Private ReadOnly _errorGroupExtendedMessage As String
    Private ReadOnly _errorMessage10 As String
    Friend ReadOnly _errorSingleItemMessage As String
    Friend ReadOnly _errorSingleLabelMessage As String
    Private ReadOnly _errorTooManyItemsMessage As String
    Private ReadOnly _errorNoItemsMessage As String
    Private ReadOnly _errorEmptyTextMessage As String
    Private ReadOnly _errorInvalidNameMessage As String
    Private ReadOnly _errorDuplicateNameMessage As String
    Private ReadOnly _errorInvalidExpressionMessage As String
    Private ReadOnly _errorMessage19 As String
    Friend ReadOnly _errorMoreThanTwoItemsMessage As String
    Friend ReadOnly _errorNotBothCheckItemsMessage As String
    Private ReadOnly _errorEmptyFormulaMessage As String
    Private ReadOnly _errorUnsupportedSymbolMessage As String

    Public ReadOnly Property Root As LabelItem
        Get
            Return _root
        End Get
    End Property

    Public ReadOnly Property IsInitialized As Boolean

    Public ReadOnly Property Group As LabelItem
        Get
            Return _group
        End Get
    End Property

    Public Shared Function IsCheckItem(ByVal item As Object) As Boolean
        Return TypeOf item Is CheckItem
    End Function

    Public Shared Function IsLabelItem(ByVal item As Object) As Boolean
        Return TypeOf item Is LabelItem
    End Function

    Public Function IsGroupExtended() As Boolean
        ' Throws NullReferenceException when no group has been set.
        Return Group.IsExtended
    End Function

    Public Function IsRootExtended() As Boolean
        Return Root.IsExtended
    End Function

    ''' <summary>
    ''' Accepts exactly one item, which must be a CheckItem inside the current group, and returns it
    ''' typed as CheckItem.
    ''' </summary>
    Public Function ValidateCheckItem(ByVal ParamArray items As IPaletteItem()) As CheckItem
        If items.Length <> 1 Then
            Throw New ApplicationException(_errorSingleItemMessage)
        End If
        If Not IsCheckItem(items(0)) Then
            Throw New ApplicationException(_errorNotCheckItemMessage)
        End If
        If Not IsInGroup(items(0), Group) Then
            Throw New ApplicationException(_errorNotInGroupMessage)
        End If
        Return DirectCast(items(0), CheckItem)
    End Function

    Public Function FindIndices(ByVal names As String()) As Integer()
        ' Starting at -1 pairs with the +1 in GetItemAt and GetItemsAt. For example, the third
        ' node visited gets index 1, and GetItemAt(Root, 1, True) reads list position 2, which is
        ' the same node.
        Dim index As Integer = -1
        Dim result As New List(Of Integer)
        For Each node As PaletteNode In GetItems(Root, True)
            If IsCheckItem(node) Then
                ' CheckItems match by their number as text, and LabelItems match by their exact
                ' Text.
                If names.Contains(DirectCast(node, CheckItem).Number.ToString()) Then
                    result.Add(index)
                End If
            End If
            If IsLabelItem(node) AndAlso names.Contains(DirectCast(node, LabelItem).Text) Then
                result.Add(index)
            End If
            index += 1
        Next
        Return result.ToArray()
    End Function

    Public Shared Function GetItemAt(ByVal item As IPaletteItem, ByVal index As Integer, Optional ByVal recursive As Boolean = False) As IPaletteItem
        Return GetItems(item, recursive)(index + 1)
    End Function

    Public Shared Function GetItemsAt(ByVal item As IPaletteItem, ByVal indices As Integer(), Optional ByVal recursive As Boolean = False) As IPaletteItem()
        Dim all As List(Of IPaletteItem) = GetItems(item, recursive)
        Dim result As New List(Of IPaletteItem)
        For Each index As Integer In indices
            result.Add(all(index + 1))
        Next
        Return result.ToArray()
    End Function

    Public Shared Function GetCheckItems(ByVal label As LabelItem) As List(Of CheckItem)
        Dim result As New List(Of CheckItem)
        For Each item As IPaletteItem In GetItems(label, True)
            If IsCheckItem(item) Then
                result.Add(DirectCast(item, CheckItem))
            End If
        Next
        Return result
    End Function

    Private Function CreateItem(ByVal text As String, ByVal itemDialect As Dialect, ByVal ParamArray operands As IPaletteItem()) As IPaletteItem
        ' This is checked first, so nothing is validated or recorded while the group is extended.
        If IsGroupExtended() Then
            Throw New ApplicationException(_errorGroupExtendedMessage)
        End If
        ' Text for LispDialect items skips the symbol, syntax and requirement checks and is kept
        ' untrimmed.
        If Not TypeOf itemDialect Is LispDialect Then
            If text.Contains(CStr(LogicSymbols.Inequality(Nothing))) Then
                Throw New NotSupportedException(_errorUnsupportedSymbolMessage)
            End If
            ExpressionUtil.CheckSyntax(text)
            ' This call runs before the call on _requirements, so a failure here stops creation
            ' before that call is made.
            _requirements.Clone().AddRequirement(text)
            _requirements.AddRequirement(text)
            text = text.Trim()
        End If
        ' The counter is incremented before construction, so with a counter of 0 the first item
        ' gets number 1. Setting Number rebuilds the label that the constructor built with 0.
        _counter += 1
        Dim item As New CheckItem(text, itemDialect, operands) With {.Number = _counter}
        Group.AddChild(item)
        Return item
    End Function

    Public Sub AddNames(ByVal names As List(Of String), Optional ByVal goal As String = Nothing)
        Try
            ' Initialize runs on the first call. The catch block also runs it before rethrowing,
            ' so a failing first call still initializes.
            If Not IsInitialized Then
                Initialize()
            End If
            For Each name As String In names
                ' Blank or Nothing names are skipped, and the others become items with CnfDialect.
                ' A non-blank goal is syntax-checked and becomes one wrapped item with
                ' TptpDialect.
                If name IsNot Nothing AndAlso name.Trim() <> String.Empty Then
                    CreateItem(name, New CnfDialect())
                End If
            Next
            If goal IsNot Nothing AndAlso goal.Trim() <> String.Empty Then
                ExpressionUtil.CheckSyntax(goal)
                CreateItem(ExpressionUtil.WrapInGroup(goal, 3), New TptpDialect())
            End If
        Catch ex As Exception
            If Not IsInitialized Then
                Initialize()
            End If
            Throw ex
        End Try
    End Sub

    Public Sub AddFromText(ByVal text As String)
        ExpressionUtil.CheckStatements(text.Replace(TextTable.DecodeAt900Len2(), TextTable.DecodeAt246Len2()), False, False)
        Dim names As New List(Of String)
        ' The text before the first dollar sign holds names separated by semicolons. The goal is
        ' the first semicolon segment after that dollar sign, and anything after a second dollar
        ' sign is ignored. For example, a;b$c;d gives the names a and b and the goal c.
        Dim parts As String() = text.Split("$"c)
        Dim goal As String
        For Each part As String In parts(0).Split(";"c)
            If part.Trim() <> String.Empty Then
                names.Add(part)
            End If
        Next
        goal = Nothing
        If parts.Length > 1 Then
            goal = parts(1).Split(";"c)(0)
            If goal.Trim() = String.Empty Then
                goal = Nothing
            End If
        End If
        Me.AddNames(names, goal)
    End Sub

    ''' <summary>
    ''' Makes the single given LabelItem the target for all later item creation. The code does not
    ''' test where that label sits in the tree.
    ''' </summary>
    Public Sub SetGroup(ByVal ParamArray items As IPaletteItem())
        If items.Length <> 1 Then
            Throw New ApplicationException(_errorSingleLabelMessage)
        End If
        If Not IsLabelItem(items(0)) Then
            Throw New ApplicationException(_errorNotLabelItemMessage)
        End If
        _group = DirectCast(items(0), LabelItem)
    End Sub

    Public Sub AddGenerated(ByVal ParamArray items As IPaletteItem())
        If IsGroupExtended() Then
            Throw New ApplicationException(_errorGroupExtendedMessage)
        End If
        Dim names As New List(Of String)
        Dim itemDialect As Dialect = Nothing
        Dim count As Integer = items.Length
        ' One operand uses LinkParser and two use ValueResolver. Each operand must be a CheckItem
        ' in the group, and zero or more than two operands throw.
        If count = 0 Then
            Throw New ApplicationException(_errorNoItemsMessage)
        End If
        If count = 1 Then
            itemDialect = New LinkParser()
            If Not IsCheckItem(items(0)) Then
                Throw New ApplicationException(_errorNotCheckItemMessage)
            End If
            If Not IsInGroup(items(0), Group) Then
                Throw New ApplicationException(_errorNotInGroupMessage)
            End If
            names = itemDialect.Translate(Nothing, New String() {DirectCast(items(0), CheckItem).Name})
        ElseIf count = 2 Then
            itemDialect = New ValueResolver()
            If Not IsCheckItem(items(0)) Then
                Throw New ApplicationException(_errorNotCheckItemMessage)
            End If
            If Not IsInGroup(items(0), Group) Then
                Throw New ApplicationException(_errorNotInGroupMessage)
            End If
            If Not IsCheckItem(items(1)) Then
                Throw New ApplicationException(_errorNotCheckItemMessage)
            End If
            If Not IsInGroup(items(1), Group) Then
                Throw New ApplicationException(_errorNotInGroupMessage)
            End If
            Dim first As String = DirectCast(items(0), CheckItem).Name
            Dim second As String = DirectCast(items(1), CheckItem).Name
            ' If translating in the given order throws, the reversed order is tried, and any
            ' failure from that attempt propagates.
            Try
                names = itemDialect.Translate(Nothing, New String() {first, second})
            Catch ex As Exception
                names = itemDialect.Translate(Nothing, New String() {second, first})
            End Try
        ElseIf count > 2 Then
            Throw New ApplicationException(_errorTooManyItemsMessage)
        End If
        For Each name As String In names
            ' Each resulting text becomes its own item, and every one of them takes all the given
            ' items as operands.
            CreateItem(name, itemDialect, items)
        Next
    End Sub

    Public Sub AddNamed(ByVal item As CheckItem, ByVal name As String)
        If IsGroupExtended() Then
            Throw New ApplicationException(_errorGroupExtendedMessage)
        End If
        Dim itemDialect As New DirectDialect()
        If name = String.Empty Then
            itemDialect.Translate(String.Empty, New String() {item.Name})
            ' An empty name throws after Translate has been called with it. Any other name must be
            ' a valid identifier and must not match an existing group item's name.
            Throw New UnitException(_errorEmptyTextMessage)
        End If
        If Not ExpressionUtil.IsValidIdentifier(name) Then
            Throw New ConstraintViolationException(_errorInvalidNameMessage)
        End If
        Dim text As String
        For Each existing As CheckItem In GetCheckItems(Root)
            ' The pattern wraps the name in a text-table fragment. It is tested against the names
            ' of the CheckItems under Root that belong to the group.
            If IsInGroup(existing, Group) AndAlso Regex.IsMatch(existing.Name, TextTable.ReadText027() & name & TextTable.ReadText027()) Then
                Throw New ConstraintViolationException(_errorDuplicateNameMessage)
            End If
        Next
        _requirements.Clone().RemoveRequirement(name)
        text = itemDialect.Translate(name, New String() {item.Name})(0)
        CreateItem(text, itemDialect, New IPaletteItem() {item})
    End Sub

    Public Sub AddReferenced(ByVal item As CheckItem, ByVal expression As String)
        If IsGroupExtended() Then
            Throw New ApplicationException(_errorGroupExtendedMessage)
        End If
        Dim itemDialect As New FileBackedDialect()
        If expression = String.Empty Then
            itemDialect.Translate(String.Empty, New String() {item.Name})
            Throw New UnitException(_errorEmptyTextMessage)
        End If
        Dim text As String
        Try
            ExpressionUtil.ValidateExpression(expression)
        Catch ex As ErrorCodeException
            ' Rewraps the validation error with a prefixed message and keeps its error code.
            Throw New ErrorCodeException(_errorInvalidExpressionMessage & ex.Message, ex.ErrorCode)
        End Try
        _requirements.Clone().RemoveRequirement(expression)
        text = itemDialect.Translate(expression, New String() {item.Name})(0)
        CreateItem(text, itemDialect, New IPaletteItem() {item})
    End Sub

    Public Sub AddBinary(ByVal first As CheckItem, ByVal second As CheckItem, ByVal formula As String)
        If first IsNot Nothing AndAlso Not IsInGroup(first, Group) Then
            Throw New ApplicationException(_errorNotInGroupMessage)
        End If
        If second IsNot Nothing AndAlso Not IsInGroup(second, Group) Then
            Throw New ApplicationException(_errorNotInGroupMessage)
        End If
        If IsGroupExtended() Then
            Throw New ApplicationException(_errorGroupExtendedMessage)
        End If
        Dim validator As New DeductionValidator()
        ' The validator is chosen by which operands are given, and it also becomes the new item's
        ' dialect. With no operands it verifies an interval, with one it verifies an implication
        ' from that item, and with two it verifies a deduction from both.
        If first Is Nothing AndAlso second Is Nothing Then
            validator.VerifyInterval(formula)
        ElseIf first IsNot Nothing AndAlso second Is Nothing Then
            validator.VerifyImplication(first.Name, formula)
        ElseIf first Is Nothing AndAlso second IsNot Nothing Then
            validator.VerifyImplication(second.Name, formula)
        ElseIf first IsNot Nothing AndAlso second IsNot Nothing Then
            validator.VerifyDeduction(first.Name, second.Name, formula)
        End If
        ' This check runs only after the validator has already been called with the formula.
        If formula = String.Empty Then
            Throw New UnitException(_errorEmptyFormulaMessage)
        End If
        _requirements.Clone().AddRequirement(formula)
        ' The operands keep the order first then second, and whichever is Nothing is left out.
        Dim operands As New List(Of CheckItem)
        If first IsNot Nothing Then
            operands.Add(first)
        End If
        If second IsNot Nothing Then
            operands.Add(second)
        End If
        CreateItem(formula, validator, operands.ToArray())
    End Sub

    Public Sub ClearChecked()
        For Each item As CheckItem In GetCheckItems(Root)
            ' Each setter also updates the item's kind and, when statistics are tracked, its
            ' label.
            item.IsChecked = False
        Next
    End Sub

    Private Sub ReloadNames()
        Dim highest As Integer = 0
        Dim names As New RequirementSet()
        For Each item As CheckItem In GetCheckItems(Root)
            If item.Number > highest Then
                highest = item.Number
            End If
            names.AddRequirement(item.Name)
        Next
        ' Resets numbering to the highest existing number, so the next created item gets highest
        ' plus one. An empty tree gives 0, and the next item then gets 1.
        _counter = highest
        ' Replaces the requirement set with one holding the name of every existing item.
        _requirements = names
    End Sub

    Public Sub ClearMarks()
        For Each item As CheckItem In GetCheckItems(Root)
            item.IsMarked = False
        Next
    End Sub

    ''' <summary>
    ''' Immutable holder of a key, a value and a description. The editor keeps one in
    ''' _entryTemplate.
    ''' </summary>
    Public Class ItemTemplate
        Public ReadOnly Key As String
        Public ReadOnly Value As String
        Public ReadOnly Description As String
        Public Sub New(ByVal itemKey As String, ByVal itemValue As String, ByVal itemDescription As String)
            Key = itemKey
            Value = itemValue
            Description = itemDescription
        End Sub
    End Class

End Class
