''' <summary>A place of the world's grid, holding at most one word.</summary>
Public Class Cell
    Public ReadOnly Row As Integer
    Public ReadOnly Column As Integer
    ''' <summary>
    ''' Nothing means the cell is empty. Setting this raises no event, so a change is only drawn
    ''' after Refresh.
    ''' </summary>
    Public Property Word As Word

    ''' <summary>Raised by Refresh, so the cell's view can redraw.</summary>
    Public Event Changed As EventHandler

    Public Sub New(ByVal row As Integer, ByVal column As Integer)
        Me.Row = row
        Me.Column = column
    End Sub

    Public Sub Refresh()
        ' With no handler attached, RaiseEvent does nothing.
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub
End Class

Public Class Circle
    Inherits Word
    Public Sub New(ByVal length As Integer)
        MyBase.New(length)
    End Sub
    ''' <summary>
    ''' WordSet's Circle, Square and Triangle predicates compare against these exact strings, so
    ''' changing one breaks them.
    ''' </summary>
    Public Overrides Function Kind() As String
        Return "Circle"
    End Function
End Class

Public Class Square
    Inherits Word
    Public Sub New(ByVal length As Integer)
        MyBase.New(length)
    End Sub
    Public Overrides Function Kind() As String
        Return "Square"
    End Function
End Class

Public Class Triangle
    Inherits Word
    Public Sub New(ByVal length As Integer)
        MyBase.New(length)
    End Sub
    Public Overrides Function Kind() As String
        Return "Triangle"
    End Function
End Class
