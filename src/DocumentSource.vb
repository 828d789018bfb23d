''' <summary>
''' Page view of the session and of the homework browser. Stand-in for an HTML engine, which
''' does not run under Mono: it shows a page's text with the tags left out.
''' </summary>
Public Class DocumentSource
    Inherits UserControl

    Public Event XStartsDownloading As EventHandler
    Public Event XEndsDownloading As EventHandler
    Public Event XDocumentLoadedOrCancelled As EventHandler

    Private ReadOnly _view As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}
    Private ReadOnly _client As New WebClient With {.Encoding = System.Text.Encoding.UTF8}
    Private _address As Uri
    Private _html As String = String.Empty
    Private _loadedHtml As String = String.Empty

    Public Sub New()
        Controls.Add(_view)
    End Sub

    ''' <summary>The address; setting it downloads the page.</summary>
    Public Property bih As Uri
        Get
            Return _address
        End Get
        Set(value As Uri)
            _address = value
            Download()
        End Set
    End Property

    ''' <summary>Whether the page is one of the feed's.</summary>
    Public ReadOnly Property bii As Boolean
        Get
            Return _address IsNot Nothing AndAlso _address.OriginalString.StartsWith(UpdateSettings.FeedUrl)
        End Get
    End Property

    ''' <summary>The page's text with the tags left out.</summary>
    Public ReadOnly Property PageText As String
        Get
            Return _view.Text
        End Get
    End Property

    Private Async Sub Download()
        RaiseEvent XStartsDownloading(Me, EventArgs.Empty)
        Dim html As String
        Try
            html = Await _client.DownloadStringTaskAsync(_address)
        Catch ex As Exception
            html = "<p>" & WebUtility.HtmlEncode(ex.Message) & "</p>"
        End Try
        _loadedHtml = html
        ud(html, _address)
        RaiseEvent XEndsDownloading(Me, EventArgs.Empty)
        RaiseEvent XDocumentLoadedOrCancelled(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Shows the given HTML under the given address; Nothing keeps the address.</summary>
    Public Sub ud(ByVal html As String, ByVal address As Uri)
        If address IsNot Nothing Then _address = address
        _html = html
        Show(html)
    End Sub

    Private Overloads Sub Show(ByVal html As String)
        Dim text As String = Regex.Replace(html, "<(br\s*/?|/p|/div|/h\d|/li|/tr|/title)>", vbCrLf, RegexOptions.IgnoreCase)
        text = Regex.Replace(text, "<(script|style)[^>]*>.*?</\1>|<[^>]*>", String.Empty, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        _view.Text = WebUtility.HtmlDecode(text).Trim()
    End Sub

    ''' <summary>The value of the page's form field of that name, empty when absent.</summary>
    Public Function ue(ByVal name As String) As String
        For Each field As Match In Regex.Matches(_html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            If Regex.IsMatch(field.Value, "\bname=""" & Regex.Escape(name) & """", RegexOptions.IgnoreCase) Then
                Return WebUtility.HtmlDecode(Regex.Match(field.Value, "\bvalue=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value)
            End If
        Next
        Return String.Empty
    End Function

    Public Sub JTOyF()
        If _address IsNot Nothing Then bih = _address
    End Sub

    Public Sub uc()
        _client.CancelAsync()
    End Sub

    ''' <summary>Saves the page's HTML to a file the user picks.</summary>
    Public Sub qgrYJ()
        Using dialog As New SaveFileDialog With {.Filter = "HTML|*.html"}
            If dialog.ShowDialog() = DialogResult.OK Then IO.File.WriteAllText(dialog.FileName, _html)
        End Using
    End Sub

    ''' <summary>Shows the page again as it was loaded.</summary>
    Public Sub krDFCZ()
        _html = _loadedHtml
        Show(_html)
    End Sub

End Class
