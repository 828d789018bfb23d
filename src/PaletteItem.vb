''' <summary>
''' Tree node contract: parent and indexed child access, adding children, and a NodeKind state that
''' can be read and set.
''' </summary>
Public Interface IPaletteItem
    Function GetParent() As IPaletteItem
    Function GetChild(ByVal index As Integer) As IPaletteItem
    Sub AddChild(ByVal item As IPaletteItem)
    Sub SetKind(ByVal kind As NodeKind)
    Function GetKind() As NodeKind
End Interface

Public Enum NodeKind
    Normal
    Active
    Enabled
    Disabled
    Composite
    Checked
End Enum
