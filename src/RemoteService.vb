''' <summary>Posts formulas to the product feed's remote service.</summary>
Public Class RemoteService

    ''' <summary>
    ''' SendAsync refuses to start while this instance's client is busy; Cancel stops the send in
    ''' progress.
    ''' </summary>
    Private ReadOnly _client As New WebClient()

    Public Async Function SendAsync(ByVal lines As String()) As Task(Of String)
        If _client.IsBusy Then Throw New InvalidOperationException("A message is already being sent.")
        Try
            ' Lines go joined by LF; web failures become TargetException with the same message.
            Return Await _client.UploadStringTaskAsync(UpdateSettings.FeedUrl & "remote", String.Join(vbLf, lines))
        Catch ex As WebException
            Throw New TargetException(ex.Message)
        End Try
    End Function

    Public Sub Cancel()
        _client.CancelAsync()
    End Sub

End Class
