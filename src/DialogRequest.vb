''' <summary>
''' Asks the UI for a user decision without holding a reference to it. RequestAsync packs the prompt
''' texts into a request, raises the shared DialogDisplayRequested event with that request as its
''' argument, then waits until a subscriber writes a Choice into the request's Result, which it
''' returns. The subscriber and the waiting caller share that one Result object, so a handler must
''' set Choice on it; setting only Answer does not end the wait.
''' </summary>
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

    Public Shared Event DialogDisplayRequested As EventHandler(Of DialogRequest)
    Public ReadOnly Context As ApplicationContext = Nothing
    Public ReadOnly Prompt As String = String.Empty
    Public ReadOnly Caption As String = String.Empty
    Public ReadOnly Details As String = String.Empty
    Public ReadOnly SelectionIndex As Integer? = Nothing
    Public Result As DialogResult
    Private Sub New(ByVal context As ApplicationContext, ByVal prompt As String, ByVal caption As String, ByVal details As String, ByVal selectionIndex As Integer?)
        Me.Context = context
        Me.Prompt = prompt
        Me.Caption = caption
        Me.Details = details
        Me.SelectionIndex = selectionIndex
        ' A fresh result has no Choice, so the wait in RequestAsync starts out unresolved.
        Me.Result = New DialogResult
    End Sub
    Public Shared Async Function RequestAsync(ByVal context As ApplicationContext, ByVal prompt As String, Optional ByVal caption As String = "", Optional ByVal details As String = "", Optional ByVal selectionIndex As Integer? = Nothing) As Task(Of DialogResult)

        If context Is Nothing Then Throw New ArgumentNullException(TextTable.DecodeAt28936Len10(), TextTable.DecodeAt28910Len194())
        Dim request As New DialogRequest(context, prompt, caption, details, selectionIndex)
        RaiseEvent DialogDisplayRequested(Nothing, request)

        ' Polls every 100 ms. Only a non-Nothing Choice ends the wait, and with no subscriber the wait never ends.
        Do Until request.Result.Choice.HasValue
            Await Task.Delay(100)
        Loop

        Return request.Result

    End Function
End Class
