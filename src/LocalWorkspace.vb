''' <summary>The world: an 8 by 8 grid of shapes that statements are evaluated in.</summary>
Public Class LocalWorkspace
    Inherits ViewModelBase

    ''' <summary>Raised on every change to the world.</summary>
    Public Shared Event Editing As EventHandler

    ''' <summary>
    ''' An 8 by 8 grid; the constructor hooks each of its cells, so any cell's Changed event raises
    ''' the shared Editing event.
    ''' </summary>
    Public ReadOnly Board As New Grid(8)
    Public Property Notes As String = String.Empty
    Public Property NotesCaption As String = String.Empty

    Public Sub New(ByVal context As ApplicationContext)
        MyBase.New(context)
        For row As Integer = 0 To Board.Size - 1
            For column As Integer = 0 To Board.Size - 1
                ' Editing is Shared, so subscribers hear edits of every workspace; the sender
                ' tells them which one.
                AddHandler Board(row, column).Changed, Sub(sender, e) RaiseEvent Editing(Me, EventArgs.Empty)
            Next
        Next
    End Sub

    ''' <summary>
    ''' This view model has no editable document: the getter always gives Nothing and the setter
    ''' ignores its value.
    ''' </summary>
    Public Overrides Property Document As ContentModel
        Get
            Return Nothing
        End Get
        Set(value As ContentModel)
        End Set
    End Property

    Public Overrides Sub Activate()
        Context.Activate()
    End Sub

    ''' <summary>Shows a text under a caption in the notes, replacing them unless append.</summary>
    Public Sub ShowNotes(ByVal text As String, ByVal caption As String, ByVal address As Uri, ByVal show As Boolean, ByVal append As Boolean)
        NotesCaption = caption
        ' With append the text goes on a new line after the old notes; otherwise it replaces them.
        Notes = If(append, Notes & Environment.NewLine & text, text)
        RaisePropertyChanged(NameOf(Notes))
        If show Then RaiseShowViewRequested()
    End Sub

    Public Sub PlaceWord(ByVal cell As Cell, ByVal kind As String, ByVal size As Integer)
        cell.Word = Word.CreateByKind(kind, size)
        cell.Refresh()
    End Sub

    Public Sub NameWord(ByVal cell As Cell, ByVal name As String)
        Try
            ' Any exception from the grid's assignment becomes an error box titled World; the
            ' caller never sees it.
            Board.AssignWord(cell, name)
        Catch ex As Exception
            MessageNotifier.Show(Context, ex.Message, "World", MessageNotifier.MessageSeverity.Error, MessageNotifier.MessageButtons.Ok, Nothing)
        End Try
    End Sub

    Public Sub RemoveWord(ByVal cell As Cell)
        Grid.ClearCell(cell)
    End Sub

    Public Sub ClearAll()
        Board.ClearAll()
    End Sub

End Class
