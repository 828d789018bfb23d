''' <summary>
''' Page view of the session and of the homework browser. Stand-in for an HTML engine, which
''' does not run under Mono: it shows a page's text with the tags left out, and its links.
''' </summary>
Public Class DocumentSource
    Inherits UserControl

    Public Event XStartsDownloading As EventHandler
    Public Event XEndsDownloading As EventHandler
    Public Event XDocumentLoadedOrCancelled As EventHandler
    ''' <summary>The user followed a link; the window decides where it leads.</summary>
    Public Event LinkFollowed As EventHandler(Of Uri)

    Private WithEvents _view As New LinkLabel With {.AutoSize = True, .UseMnemonic = False, .Location = New Point(4, 4)}
    Private ReadOnly _client As New WebClient With {.Encoding = System.Text.Encoding.UTF8}
    Private _address As Uri
    Private _html As String = String.Empty
    Private _loadedHtml As String = String.Empty

    Public Sub New()
        AutoScroll = True
        BackColor = SystemColors.Window
        Controls.Add(_view)
    End Sub

    Private Sub OnLinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles _view.LinkClicked
        RaiseEvent LinkFollowed(Me, DirectCast(e.Link.LinkData, Uri))
    End Sub

    ''' <summary>The text wraps at the view's width.</summary>
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        _view.MaximumSize = New Size(Math.Max(1, ClientSize.Width - 20), 0)
        FitHeight()
    End Sub

    ''' <summary>Under Mono an AutoSize label is only as tall as its unwrapped lines; this makes room for the wrapped ones.</summary>
    Private Sub FitHeight()
        _view.MinimumSize = New Size(0, TextRenderer.MeasureText(_view.Text, _view.Font, New Size(_view.MaximumSize.Width, 0), TextFormatFlags.WordBreak).Height)
    End Sub

    ''' <summary>The address; setting it downloads the page.</summary>
    Public Property Address As Uri
        Get
            Return _address
        End Get
        Set(value As Uri)
            _address = value
            Download()
        End Set
    End Property

    ''' <summary>Whether the page is one of the feed's.</summary>
    Public ReadOnly Property IsFeedPage As Boolean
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
        ShowHtml(html, _address)
        RaiseEvent XEndsDownloading(Me, EventArgs.Empty)
        RaiseEvent XDocumentLoadedOrCancelled(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Shows the given HTML under the given address; Nothing keeps the address.</summary>
    Public Sub ShowHtml(ByVal html As String, ByVal address As Uri)
        If address IsNot Nothing Then _address = address
        _html = html
        Show(html)
    End Sub

    ''' <summary>Shows the text; each link's text, marked by ChrW(1) and ChrW(2), can be followed.</summary>
    Private Overloads Sub Show(ByVal html As String)
        Dim targets As New List(Of String)
        Dim text As String = Regex.Replace(html, "<a\b[^>]*\bhref=""([^""]*)""[^>]*>", Function(link)
                                                                                    targets.Add(WebUtility.HtmlDecode(link.Groups(1).Value))
                                                                                    Return ChrW(1)
                                                                                End Function, RegexOptions.IgnoreCase)
        text = Regex.Replace(text, "</a>", ChrW(2), RegexOptions.IgnoreCase)
        text = Regex.Replace(text, "<(br\s*/?|/p|/div|/h\d|/li|/tr|/title)>", vbCrLf, RegexOptions.IgnoreCase)
        text = Regex.Replace(text, "<(script|style)[^>]*>.*?</\1>|<[^>]*>", String.Empty, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim shown As New Text.StringBuilder()
        Dim links As New List(Of LinkLabel.Link)
        Dim opened As Integer = 0
        Dim start As Integer = -1
        For Each c As Char In WebUtility.HtmlDecode(text).Trim()
            If c = ChrW(1) Then
                start = shown.Length
                opened += 1
            ElseIf c = ChrW(2) Then
                If start >= 0 Then links.Add(New LinkLabel.Link(start, shown.Length - start, New Uri(If(_address, New Uri("about:blank")), targets(opened - 1))))
                start = -1
            Else
                shown.Append(c)
            End If
        Next
        ' Each page gets a new label: under Mono a label keeps the index of the link last clicked,
        ' which can lie past the next page's links.
        Dim old As LinkLabel = _view
        _view = New LinkLabel With {.AutoSize = True, .UseMnemonic = False, .Location = old.Location, .MaximumSize = old.MaximumSize, .Text = shown.ToString()}
        FitHeight()
        _view.Links.Clear()
        For Each link As LinkLabel.Link In links
            _view.Links.Add(link)
        Next
        Controls.Add(_view)
        old.Dispose()
    End Sub

    ''' <summary>The value of the page's form field of that name, empty when absent.</summary>
    Public Function GetFieldValue(ByVal name As String) As String
        For Each field As Match In Regex.Matches(_html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            If Regex.IsMatch(field.Value, "\bname=""" & Regex.Escape(name) & """", RegexOptions.IgnoreCase) Then
                Return WebUtility.HtmlDecode(Regex.Match(field.Value, "\bvalue=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value)
            End If
        Next
        Return String.Empty
    End Function

    Public Sub Reload()
        If _address IsNot Nothing Then Address = _address
    End Sub

    Public Sub CancelDownload()
        _client.CancelAsync()
    End Sub

    ''' <summary>Saves the page's HTML to a file the user picks.</summary>
    Public Sub SaveHtml()
        Using dialog As New SaveFileDialog With {.Filter = "HTML|*.html"}
            If dialog.ShowDialog() = DialogResult.OK Then IO.File.WriteAllText(dialog.FileName, _html)
        End Using
    End Sub

    ''' <summary>Shows the page again as it was loaded.</summary>
    Public Sub ShowLoadedPage()
        _html = _loadedHtml
        Show(_html)
    End Sub

End Class
