''' <summary>
''' The words placed on a grid, with their places. Statements are evaluated over them.
''' </summary>
Public Class WordSet

    ''' <summary>
    ''' Placements in the order they were added; a word's index here is both its domain element in
    ''' BuildSystem and its position in the list GetWords returns. In this file, AddTo is the only
    ''' code that adds to it.
    ''' </summary>
    Private ReadOnly _placements As New List(Of WordPlacement)

    ''' <summary>
    ''' An immutable pairing of a word with its grid cell; Row and Column feed the position
    ''' relations in BuildSystem.
    ''' </summary>
    Public Class WordPlacement
        Public ReadOnly Word As Word
        Public ReadOnly Row As Integer
        Public ReadOnly Column As Integer

        Public Sub New(ByVal word As Word, ByVal row As Integer, ByVal column As Integer)
            Me.Word = word
            Me.Row = row
            Me.Column = column
        End Sub

        Public Sub AddTo(ByVal target As WordSet)
            ' The nested class can reach the outer private list. Nothing stops the same placement
            ' being added twice, and it then counts as two words.
            target._placements.Add(Me)
        End Sub
    End Class

    Public Function HasWords() As Boolean
        Return _placements.Count > 0
    End Function

    Public Function CountWords() As Integer
        Return _placements.Count
    End Function

    ''' <summary>The names of the words, in order. Throws when a word has no name.</summary>
    Public Function GetWords() As List(Of String)
        Dim names As New List(Of String)
        For Each placement As WordPlacement In _placements
            ' The throw happens at the first unnamed word, so a caller never receives a partial
            ' list.
            If placement.Word.Value Is Nothing Then Throw New VersionConflictException("Every shape needs a name.")
            names.Add(placement.Word.Value)
        Next
        Return names
    End Function

    Public Function MatchesAny(ByVal statement As String, Optional ByVal tokenSource As CancellationTokenSource = Nothing) As Boolean
        ' A fresh system is built on each call, so words added since the last call are seen; the
        ' token source is passed on unchanged.
        Return BuildSystem().Holds(statement, tokenSource)
    End Function

    Public Function MatchesAnyAsync(ByVal statement As String, Optional ByVal tokenSource As CancellationTokenSource = Nothing) As Task(Of Boolean)
        Return BuildSystem().HoldsAsync(statement, tokenSource)
    End Function

    ''' <summary>The domain is the words' indices; constants are their names.</summary>
    Private Function BuildSystem() As ConstraintSystem(Of Integer)
        Dim system As New ConstraintSystem(Of Integer)
        For index As Integer = 0 To _placements.Count - 1
            system.Domain.Add(index)
            ' An unnamed word stays in the domain, so quantifiers range over it, but no constant
            ' can refer to it.
            If _placements(index).Word.Value IsNot Nothing Then system.Constants.Add(_placements(index).Word.Value, index)
        Next
        ' Kind is compared with fixed strings, which the Circle, Square and Triangle classes in
        ' World.vb return.
        system.UnaryPredicates.Add("Circle", Function(i) _placements(i).Word.Kind() = "Circle")
        system.UnaryPredicates.Add("Square", Function(i) _placements(i).Word.Kind() = "Square")
        system.UnaryPredicates.Add("Triangle", Function(i) _placements(i).Word.Kind() = "Triangle")
        ' Size comes from Word.Length: 1 is Small, 2 Medium and 3 Large, and any other length
        ' satisfies none of the three.
        system.UnaryPredicates.Add("Small", Function(i) _placements(i).Word.Length = 1)
        system.UnaryPredicates.Add("Medium", Function(i) _placements(i).Word.Length = 2)
        system.UnaryPredicates.Add("Large", Function(i) _placements(i).Word.Length = 3)
        ' All comparisons are strict. Words at columns 2 and 5 give LeftOf(0,1) true, but two
        ' words in the same column are neither LeftOf nor RightOf each other. Above means a
        ' smaller row number.
        system.BinaryRelations.Add("LeftOf", Function(i, j) _placements(i).Column < _placements(j).Column)
        system.BinaryRelations.Add("RightOf", Function(i, j) _placements(i).Column > _placements(j).Column)
        system.BinaryRelations.Add("Above", Function(i, j) _placements(i).Row < _placements(j).Row)
        system.BinaryRelations.Add("Below", Function(i, j) _placements(i).Row > _placements(j).Row)
        system.BinaryRelations.Add("Larger", Function(i, j) _placements(i).Word.Length > _placements(j).Word.Length)
        system.BinaryRelations.Add("Smaller", Function(i, j) _placements(i).Word.Length < _placements(j).Word.Length)
        Return system
    End Function

End Class
