Partial Public Class ParallelSolver(Of T As {Solver, New})

    ''' <summary>
    ''' The joined text is "first;second". The first instance proves the second formula from the
    ''' first, the second instance the other direction.
    ''' </summary>
    Private Sub ProveWithFirst(ByVal joined As Object)
        Dim parts As String() = CStr(joined).Split(";"c)
        Try
            impl1Entails = Impl1.Prove(parts(1), parts(0))
            If impl1Entails Then
                impl1Done = True
            Else
                impl1IsCanceled = True
                Impl2.Cancel()
            End If
        Catch ex As OperationCanceledException
        Catch ex As Exception
            impl1Exc = ex
        End Try
    End Sub

    Private Sub ProveWithSecond(ByVal joined As Object)
        Dim parts As String() = CStr(joined).Split(";"c)
        Try
            impl2Entails = Impl2.Prove(parts(0), parts(1))
            If impl2Entails Then
                impl2Done = True
            Else
                impl2IsCanceled = True
                Impl1.Cancel()
            End If
        Catch ex As OperationCanceledException
        Catch ex As Exception
            impl2Exc = ex
        End Try
    End Sub

End Class
