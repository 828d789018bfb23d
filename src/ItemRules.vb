''' <summary>Submits answers to the homework site.</summary>
Public Class ItemRules

    Public Enum ItemState
        Unknown
        Open
        Closed
    End Enum

    ''' <summary>
    ''' One client shared by every call, so CancelSubmit cancels whatever submission this client has
    ''' in progress.
    ''' </summary>
    Private Shared _client As New WebClient()

    ''' <summary>Posts the submission and returns the site's reply.</summary>
    Public Shared Async Function SubmitAsync(ByVal request As HomeworkRequest, ByVal answer As String, ByVal state As ItemState, ByVal key As String, ByVal machine As String) As Task(Of String)
        ' The seven fields are posted form-encoded to the submit address under the download link;
        ' the state goes as its enum name, such as Open.
        Dim form As New Specialized.NameValueCollection From {
            {"homework", request.Homework}, {"exam", request.Exam}, {"title", request.Title}, {"answer", answer},
            {"state", state.ToString()}, {"key", key}, {"machine", machine}}
        Dim reply As Byte() = Await _client.UploadValuesTaskAsync(UpdateSettings.GetDownloadLink() & "submit", form)
        Return Text.Encoding.UTF8.GetString(reply)
    End Function

    Public Shared Sub CancelSubmit()
        _client.CancelAsync()
    End Sub

End Class
