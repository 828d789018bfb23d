Public Class DialogRequest
    Public Class DialogResult
        Public Answer As String
        Public Choice As DialogChoice?
        Public Sub New()
            Answer = String.Empty
            Choice = Nothing
        End Sub
    End Class
    Public Enum DialogChoice As Integer
        Accept
        Decline
        Later
    End Enum

    ''' <summary>
    ''' A handler must eventually set Result.Choice; otherwise RequestAsync never completes.
    ''' </summary>
    Public Shared Event DialogDisplayRequested As EventHandler(Of DialogRequest)
    Public ReadOnly Context As ApplicationContext = Nothing
    Public ReadOnly Title As String = String.Empty
    Public ReadOnly Message As String = String.Empty
    Public ReadOnly Details As String = String.Empty
    Public ReadOnly Timeout As Integer? = Nothing
    Public Result As DialogResult
    ''' <summary>
    ''' Only RequestAsync creates instances. Result starts with an empty answer and no choice.
    ''' </summary>
    Private Sub New(ByVal context As ApplicationContext, ByVal title As String, ByVal message As String, ByVal details As String, ByVal timeout As Integer?)
        Me.Context = context
        Me.Title = title
        Me.Message = message
        Me.Details = details
        Me.Timeout = timeout
        Me.Result = New DialogResult
    End Sub
    Public Shared Async Function RequestAsync(ByVal context As ApplicationContext, ByVal title As String, Optional ByVal message As String = "", Optional ByVal details As String = "", Optional ByVal timeout As Integer? = Nothing) As Task(Of DialogResult)

        If context Is Nothing Then Throw New ArgumentNullException(TextTable.DecodeAt28936Len10(), TextTable.DecodeAt28910Len194())
        Dim _Dialog As New DialogRequest(context, title, message, details, timeout)
        RaiseEvent DialogDisplayRequested(Nothing, _Dialog)

        ' Polls every 100 ms. Only a non-Nothing Choice ends the wait; Timeout is not applied
        ' here, and with no subscriber the wait never ends.
        Do Until _Dialog.Result.Choice.HasValue
            Await Task.Delay(100)
        Loop

        Return _Dialog.Result

    End Function
End Class
