''' <summary>
''' The words placed on a grid, with their places. Statements are evaluated over them.
''' </summary>
Public Class WordSet

    Private ReadOnly _placements As New List(Of WordPlacement)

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
            If placement.Word.Value Is Nothing Then Throw New VersionConflictException("Every shape needs a name.")
            names.Add(placement.Word.Value)
        Next
        Return names
    End Function

    Public Function MatchesAny(ByVal statement As String, Optional ByVal tokenSource As CancellationTokenSource = Nothing) As Boolean
        Return BuildSystem().iz(statement, tokenSource)
    End Function

    Public Function MatchesAnyAsync(ByVal statement As String, Optional ByVal tokenSource As CancellationTokenSource = Nothing) As Task(Of Boolean)
        Return BuildSystem().ja(statement, tokenSource)
    End Function

    ''' <summary>The domain is the words' indices; constants are their names.</summary>
    Private Function BuildSystem() As ConstraintSystem(Of Integer)
        Dim system As New ConstraintSystem(Of Integer)
        Dim p As List(Of WordPlacement) = _placements
        For index As Integer = 0 To p.Count - 1
            system.ajy.Add(index)
            If p(index).Word.Value IsNot Nothing Then system.akc.Add(p(index).Word.Value, index)
        Next
        system.ajz.Add("Circle", Function(i) p(i).Word.Kind() = "Circle")
        system.ajz.Add("Square", Function(i) p(i).Word.Kind() = "Square")
        system.ajz.Add("Triangle", Function(i) p(i).Word.Kind() = "Triangle")
        system.ajz.Add("Small", Function(i) p(i).Word.Length = 1)
        system.ajz.Add("Medium", Function(i) p(i).Word.Length = 2)
        system.ajz.Add("Large", Function(i) p(i).Word.Length = 3)
        system.aka.Add("LeftOf", Function(i, j) p(i).Column < p(j).Column)
        system.aka.Add("RightOf", Function(i, j) p(i).Column > p(j).Column)
        system.aka.Add("Above", Function(i, j) p(i).Row < p(j).Row)
        system.aka.Add("Below", Function(i, j) p(i).Row > p(j).Row)
        system.aka.Add("Larger", Function(i, j) p(i).Word.Length > p(j).Word.Length)
        system.aka.Add("Smaller", Function(i, j) p(i).Word.Length < p(j).Word.Length)
        Return system
    End Function

End Class
