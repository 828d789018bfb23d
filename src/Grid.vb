' Keeps a square grid of cells, where each cell may hold a Word whose string value must be a valid
' identifier and must be unique across the grid. AssignWord and IsWordAvailable enforce these
' rules before a value is stored. Every query, including the GridBase overrides, builds a fresh
' WordSet from the current cells and delegates to it.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Threading.Tasks
Public Class Grid
    Inherits GridBase

    ''' <summary>
    ''' Size is both the row count and the column count; for example, size 3 gives indices 0 to 2 in
    ''' each dimension.
    ''' </summary>
    Public ReadOnly Size As Integer
    Private ReadOnly cells As Cell(,)
    Default Public ReadOnly Property Item(row As Integer, column As Integer) As Cell
        Get
            Return cells(row, column)
        End Get
    End Property
    ''' <summary>
    ''' Every position gets its own Cell that knows its coordinates, so no element of cells is
    ''' Nothing after construction.
    ''' </summary>
    Public Sub New(size As Integer)
        Me.Size = size
        ReDim cells(Me.Size - 1, Me.Size - 1)
        For row As Integer = 0 To Me.Size - 1
            For column As Integer = 0 To Me.Size - 1
                cells(row, column) = New Cell(row, column)
            Next
        Next
    End Sub
    Public Sub ClearAll()
        For Each target As Cell In cells
            If target.Word IsNot Nothing Then
                Grid.ClearCell(target)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Removes the Word object itself, not just its value, so AssignWord on that cell throws until
    ''' a Word is attached again.
    ''' </summary>
    Public Shared Sub ClearCell(cell As Cell)
        If cell IsNot Nothing Then
            cell.Word = Nothing
            cell.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Checks run in a fixed order: a Nothing cell is ignored silently, a cell without a Word
    ''' throws, then the identifier is validated, then uniqueness is checked, and only after that is
    ''' the value stored and the cell refreshed.
    ''' </summary>
    Public Sub AssignWord(cell As Cell, word As String)
        If cell Is Nothing Then
            Return
        End If

        If cell.Word Is Nothing Then
            Throw New VersionConflictException(TextTable.DecodeAt24798Len98())
        End If

        ExpressionUtil.ValidateIdentifier(word)
        If Not IsWordAvailable(cell, word) Then
            Throw New VersionConflictException(TextTable.TextAt42616Len134())
        End If
        cell.Word.Value = word
        cell.Refresh()
    End Sub

    ''' <summary>
    ''' A Nothing word counts as available because it clears a value. The scan skips the cell
    ''' itself, so if cell A holds "x", asking for "x" on A returns True, while asking on B returns
    ''' False.
    ''' </summary>
    Public Function IsWordAvailable(cell As Cell, word As String) As Boolean
        If cell Is Nothing OrElse cell.Word Is Nothing Then
            Return False
        End If
        If word Is Nothing Then
            Return True
        End If

        Try
            ExpressionUtil.ValidateIdentifier(word)
        Catch ex As Exception
            Return False
        End Try

        For Each other As Cell In cells
            If other IsNot Nothing Then
                Dim otherValue As String = other.Word?.Value
                If otherValue IsNot Nothing AndAlso otherValue = word AndAlso other IsNot cell Then
                    Return False
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Not cached, so each query below rescans the whole grid at a cost proportional to Size
    ''' squared.
    ''' </summary>
    Public Function CollectWords() As WordSet
        Dim result As New WordSet()
        For Each target As Cell In cells
            If target.Word IsNot Nothing Then
                Call New WordSet.WordPlacement(target.Word, target.Row, target.Column).AddTo(result)
            End If
        Next
        Return result
    End Function

    Public Function MatchesAny(text As String, Optional tokenSource As CancellationTokenSource = Nothing) As Boolean
        Return CollectWords.MatchesAny(text, tokenSource)
    End Function
    Public Overrides Function IsUnset() As Boolean
        Return Not HasWords()
    End Function
    Public Overrides Function GetCellNames() As List(Of String)
        Return GetWords()
    End Function
    ''' <summary>
    ''' The CancellationTokenSource is passed through unchanged to the WordSet match.
    ''' </summary>
    Public Overrides Function TrySolve(input As String, Optional cancellationToken As CancellationTokenSource = Nothing) As Boolean
        Return MatchesAny(input, cancellationToken)
    End Function
    Public Overrides Async Function TrySolveAsync(input As String, Optional cancellationToken As CancellationTokenSource = Nothing) As Task(Of Boolean)
        Return Await MatchesAnyAsync(input, cancellationToken)
    End Function
    Public Function HasWords() As Boolean
        Return CollectWords.HasWords
    End Function
    Public Function CountWords() As Integer
        Return CollectWords.CountWords()
    End Function
    Public Function GetWords() As List(Of String)
        Return CollectWords.GetWords
    End Function
    Public Async Function MatchesAnyAsync(text As String, Optional tokenSource As CancellationTokenSource = Nothing) As Task(Of Boolean)
        Return Await CollectWords.MatchesAnyAsync(text, tokenSource)
    End Function
End Class
