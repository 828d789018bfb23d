' Wraps two instances of one solver type. DisplayName and Prove forward to the first instance
' only, and Cancel goes to both. ProveRace runs both instances on separate threads against one
' combined input and merges their outcomes. The threads report through shared instance fields
' holding done, canceled, exception and entails flags. ResetVars clears these fields before each
' race, and they are read only after both threads have been joined.
Imports System.Threading
Partial Public Class ParallelSolver(Of T As {Solver, New})
    Inherits Solver

    Private Impl1, Impl2 As T

    Private impl1Thread, impl2Thread As Thread

    Private impl1Done, impl2Done As Boolean
    Private impl1IsCanceled As Boolean
    Private impl2IsCanceled As Boolean
    Private impl1Exc As Exception
    Private impl2Exc As Exception
    Private impl1Entails, impl2Entails As Boolean

    Public Sub New()

        Impl1 = Activator.CreateInstance(Of T)
        Impl2 = Activator.CreateInstance(Of T)

    End Sub

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return Impl1.DisplayName
        End Get
    End Property

    Public Overrides Function Prove(ByVal formula As String, ParamArray premises() As String) As Boolean

        Return Impl1.Prove(formula, premises)

    End Function

    Public Function ProveRace(ByVal spec As String, ByVal axioms As String) As Boolean

        ResetVars()

        ' spec and axioms are joined with a fixed separator, and the same string is passed to both
        ' threads.
        Dim raceSpec As String = spec & TextTable.DecodeAt246Len2() & axioms

        impl1Thread = New Thread(AddressOf ProveWithFirst)
        impl2Thread = New Thread(AddressOf ProveWithSecond)

        impl1Thread.Start(raceSpec)
        impl2Thread.Start(raceSpec)

        ' Both joins must finish before the flags are read, or a thread still running could leave
        ' them only partly set.
        impl1Thread.Join()
        impl2Thread.Join()

        ' Outcomes are checked in this order: the first instance's exception, then the second's,
        ' then any cancellation (False), then both done (True). Anything else becomes
        ' OperationCanceledException.
        If Not impl1Exc Is Nothing Then
            Throw impl1Exc
        ElseIf Not impl2Exc Is Nothing Then
            Throw impl2Exc
        ElseIf (impl1IsCanceled Or impl2IsCanceled) Then
            Return False
        ElseIf (impl1Done And impl2Done) Then
            Return True
        Else
            Throw New OperationCanceledException(DisplayName & TextTable.ReadText004())
        End If
    End Function

    Public Function ProveRaceAsync(ByVal spec As String, ByVal axioms As String) As Task(Of Boolean)
        ' Runs ProveRace on the thread pool after a 10 ms delay. Its exceptions fault the returned
        ' task.
        Return Task.Run(Async Function()
                            Await Task.Delay(10)

                            Return ProveRace(spec, axioms)

                        End Function)
    End Function

    Private Sub ResetVars()

        impl1Done = False
        impl2Done = False
        impl1IsCanceled = False
        impl2IsCanceled = False
        impl1Exc = Nothing
        impl2Exc = Nothing
        impl1Entails = False
        impl2Entails = False

    End Sub

    Private Sub PrintState()

        MessageNotifier.Show(Nothing,
                         TextTable.DecodeAt22174Len18() & impl1Done.ToString &
                         TextTable.DecodeAt13136Len22() & impl2Done.ToString &
                         TextTable.DecodeAt21392Len24() & impl1IsCanceled.ToString &
                         TextTable.ReadText001() & impl2IsCanceled.ToString &
                         TextTable.ReadText002() & impl1Entails.ToString &
                         TextTable.ReadText003() & impl2Entails.ToString, "",
                         MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.OK, Nothing)

    End Sub

    Public Overrides Sub Cancel()

        Impl1.Cancel()
        Impl2.Cancel()

    End Sub
End Class
