''' <summary>
''' Abstract prover: subclasses supply DisplayName, a blocking Prove and Cancel. ProveAsync runs
''' Prove on the thread pool after a 10 ms delay.
''' </summary>
Public MustInherit Class Solver

    Public MustOverride ReadOnly Property DisplayName As String

    Public MustOverride Function Prove(ByVal formula As String, ParamArray premises() As String) As Boolean

    Public MustOverride Sub Cancel()

    Public Function ProveAsync(ByVal formula As String, ParamArray premises() As String) As Task(Of Boolean)
        Return Task.Run(Async Function()
                            Await Task.Delay(10)

                            Return Prove(formula, premises)

                        End Function)
    End Function

End Class
