''' <summary>
''' A structure that statements are evaluated in: the tuple editor's definition, its typed solver,
''' or the world's grid.
''' </summary>
Public MustInherit Class GridBase

    Public MustOverride Function IsUnset() As Boolean

    ''' <summary>One name for each element of the domain, in domain order.</summary>
    Public MustOverride Function GetCellNames() As List(Of String)

    Public MustOverride Function TrySolve(ByVal input As String, Optional ByVal cancellationToken As CancellationTokenSource = Nothing) As Boolean

    Public MustOverride Function TrySolveAsync(ByVal input As String, Optional ByVal cancellationToken As CancellationTokenSource = Nothing) As Task(Of Boolean)

End Class
