' Turns a PuzzleDefinition's text maps into typed tables at construction: each given becomes an
' integer, each candidate list a Boolean array and each pair list a Boolean matrix, all indexed
' directly by value. BuildConstraintSystem wraps these tables as a ConstraintSystem over the
' domain 1 to size. Cell listing and both solve methods build a new system on each call.
Imports System.Threading

Public Class PuzzleSolver
    Inherits GridBase

#Region "Structures"

    Private _size As Integer = 1

    Public Function GetSize() As Integer
        Return _size
    End Function

    Private _fixedValues As New Dictionary(Of String, Integer)
    Public ReadOnly Property FixedValues As Dictionary(Of String, Integer)
        Get
            Return _fixedValues
        End Get
    End Property


    Private _candidateSets As New Dictionary(Of String, Boolean())
    Public ReadOnly Property CandidateSets As Dictionary(Of String, Boolean())
        Get
            Return _candidateSets
        End Get
    End Property


    Private _pairSets As New Dictionary(Of String, Boolean(,))
    Public ReadOnly Property PairSets As Dictionary(Of String, Boolean(,))
        Get
            Return _pairSets
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Parsing goes through the definition's own ParseValue, ParseCandidates and ParsePairs, so
    ''' every value lies in 1 to size and can index the tables. Text that fails those checks makes
    ''' this constructor throw.
    ''' </summary>
    Sub New(ByVal definition As PuzzleDefinition)
        _size = definition.GetSize

        _fixedValues = New Dictionary(Of String, Integer)

        For Each cellName In definition.Givens.Keys
            Dim value = definition.ParseValue(definition.Givens(cellName))
            _fixedValues.Add(cellName, value)
        Next

        For Each cellName In definition.Candidates.Keys
            ' The length is size + 1 so values index the array directly, and slot 0 stays False.
            ' For size 4 and candidates "13", only slots 1 and 3 are True.
            Dim allowed As Boolean() = New Boolean(_size) {}
            For index = 1 To _size
                allowed(index) = False
            Next

            Dim values = definition.ParseCandidates(definition.Candidates(cellName))
            For Each value In values
                allowed(value) = True
            Next
            _candidateSets.Add(cellName, allowed)
        Next

        For Each cellName In definition.PairConstraints.Keys
            ' Row is the left value and column the right. For "(12,3)", cells (1,3) and (2,3)
            ' become True and every other pair stays False.
            Dim allowed As Boolean(,) = New Boolean(_size, _size) {}

            For row = 1 To _size
                For column = 1 To _size
                    allowed(row, column) = False
                Next
            Next

            Dim pairs = definition.ParsePairs(definition.PairConstraints(cellName))
            For Each pair In pairs
                allowed(pair.Key, pair.Value) = True
            Next
            _pairSets.Add(cellName, allowed)
        Next

    End Sub

#End Region

#Region "Diapason"
    Public Function BuildConstraintSystem() As ConstraintSystem(Of Integer)
        Dim constraints As New ConstraintSystem(Of Integer)
        For value = 1 To _size
            constraints.Domain.Add(value)
        Next

        For Each cellName In _fixedValues.Keys
            constraints.Constants.Add(cellName, _fixedValues(cellName))
        Next

        For Each cellName In _candidateSets.Keys
            Dim allowed As Boolean() = _candidateSets(cellName)
            ' allowed is declared inside the loop, so each lambda keeps its own cell's array. The
            ' domain holds exactly 1 to size, which matches the indices the tables fill.
            constraints.UnaryPredicates.Add(cellName, New ConstraintSystem(Of Integer).ValuePredicate(Function(value) CBool(allowed.GetValue(value))))
        Next

        For Each cellName In _pairSets.Keys
            Dim allowed As Boolean(,) = _pairSets(cellName)
            constraints.BinaryRelations.Add(cellName, New ConstraintSystem(Of Integer).PairPredicate(Function(first, second) CBool(allowed.GetValue(first, second))))
        Next

        Return constraints
    End Function

    Public Overrides Function IsUnset() As Boolean
        Return _size <= 0
    End Function

    Public Overrides Function GetCellNames() As List(Of String)
        Return BuildConstraintSystem().GetElementNames()
    End Function

    ''' <summary>
    ''' Checking the input and using the cancellation token are left to ConstraintSystem.Holds, run
    ''' on a system built fresh from the current tables.
    ''' </summary>
    Public Overrides Function TrySolve(ByVal input As String, Optional ByVal cancellationToken As CancellationTokenSource = Nothing) As Boolean
        Return BuildConstraintSystem().Holds(input, cancellationToken)

    End Function

    Public Overrides Async Function TrySolveAsync(ByVal input As String, Optional ByVal cancellationToken As CancellationTokenSource = Nothing) As Task(Of Boolean)
        Return Await BuildConstraintSystem().HoldsAsync(input, cancellationToken)

    End Function

#End Region
End Class
