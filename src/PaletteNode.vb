' Base for palette items that form a parent-child tree, each carrying a display label and a node
' kind. AddChild links both directions: it appends to the child list and sets the child's parent.
' Subclasses produce labels and kinds through the protected SetLabel and SetKind.
Imports System.Reflection

#Region "Items"


<DefaultMember("Child")>
Public MustInherit Class PaletteNode
    Implements IPaletteItem
    Private _parent As PaletteNode = Nothing
    ''' <summary>
    ''' Children keep insertion order. GetChild indexes this list directly, so an index out of range
    ''' throws ArgumentOutOfRangeException.
    ''' </summary>
    Private _childs As New List(Of PaletteNode)
    Private _isExpanded As Boolean = False
    Private _controlText As String = String.Empty
    Private _kind As NodeKind = NodeKind.Normal
    Private _selectedItem As IPaletteItem = Nothing

    Public Function GetParent() As IPaletteItem Implements IPaletteItem.GetParent
        Return _parent
    End Function
    Public Function GetChildCount() As Integer
        Return _childs.Count
    End Function
    Public Function GetChild(ByVal index As Integer) As IPaletteItem Implements IPaletteItem.GetChild
        Return _childs(index)
    End Function
    Public Function GetIsExpanded() As Boolean
        Return _isExpanded
    End Function
    Public Function GetSelectedItem() As IPaletteItem
        Return _selectedItem
    End Function
    Protected Sub SetSelectedItem(ByVal item As IPaletteItem)
        _selectedItem = item
    End Sub

    Protected Sub New()
    End Sub


    Protected Sub SetLabel(ByVal text As String)
        ' Rejecting Nothing keeps GetLabel from ever returning Nothing, since the field starts as
        ' an empty string.
        If text Is Nothing Then Throw New ArgumentNullException(TextTable.ReadText081(), TextTable.ReadText082())
        Me._controlText = text
    End Sub

    Public Function GetLabel() As String
        Return _controlText
    End Function


    Public Sub AddChild(ByVal item As IPaletteItem) Implements IPaletteItem.AddChild
        ' Only PaletteNode instances can become children, because the parent link is a private
        ' field of this class.
        If Not TypeOf item Is PaletteNode Then
            Throw New InvalidOperationException(TextTable.ReadText080())
        End If
        _childs.Add(DirectCast(item, PaletteNode))

        DirectCast(item, PaletteNode)._parent = Me
    End Sub
    Friend Sub RemoveChild(ByVal item As IPaletteItem)
        ' Other IPaletteItem types are ignored rather than rejected.
        If TypeOf item Is PaletteNode Then
            _childs.Remove(DirectCast(item, PaletteNode))
        End If
    End Sub

    Protected Sub SetKind(ByVal kind As NodeKind) Implements IPaletteItem.SetKind
        Me._kind = kind
    End Sub
    Public Function GetKind() As NodeKind Implements IPaletteItem.GetKind
        Return Me._kind
    End Function

#Region "HelperFunctions"


#End Region

End Class
#End Region
