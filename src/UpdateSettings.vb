''' <summary>
''' The program's options and the figures of the product feed, kept in an XML file beside the
''' signature settings.
''' </summary>
Public Module UpdateSettings

    Public Enum CheckResult
        UpToDate
        UpdateAvailable
        UpdateRequired
        Failed
    End Enum

    ''' <summary>
    ''' The path is the local application data folder, a folder part from TextTable, and
    ''' settings.xml; SetOption creates the folder when it saves.
    ''' </summary>
    Private ReadOnly _fileName As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & TextTable.TextAt23144Len22() & "/settings.xml"
    ''' <summary>
    ''' Defaults for every known option; LoadFromFile only overwrites keys already here and
    ''' SetOption writes all of them, so unknown elements in the file are dropped on the next save.
    ''' ClientId is a fresh 32-digit GUID each start until a saved one loads.
    ''' </summary>
    Private _options As New Dictionary(Of String, String) From {
        {"TrackStatistics", "False"}, {"AllowPrerelease", "False"}, {"NotifyOnUpdate", "False"}, {"AutoCheckEnabled", "False"},
        {"DownloadLink", "http://localhost:8765/homework/"}, {"FeedUrl", "http://localhost:8765/feed/"},
        {"ClientId", Guid.NewGuid().ToString("N")}, {"Channel", "stable"}, {"LatestVersion", ""}, {"IsUpdateRequired", "False"},
        {"ActivationKey", ""}}

    ''' <summary>Palette labels show statistics.</summary>
    Public Property TrackStatistics As Boolean
        Get
            ' CBool on the stored text; text that is not a boolean makes the getter throw.
            Return CBool(_options("TrackStatistics"))
        End Get
        Set(value As Boolean)
            SetOption("TrackStatistics", value.ToString())
        End Set
    End Property

    ''' <summary>Plain ASCII connectives instead of Unicode signs.</summary>
    Public Property PlainSymbols As Boolean
        Get
            ' Kept under the AllowPrerelease key, so the XML element carries that name.
            Return CBool(_options("AllowPrerelease"))
        End Get
        Set(value As Boolean)
            SetOption("AllowPrerelease", value.ToString())
        End Set
    End Property

    ''' <summary>Quantifiers written "∀x: φ" rather than "(∀x)φ".</summary>
    Public Property ColonQuantifiers As Boolean
        Get
            ' Kept under the NotifyOnUpdate key.
            Return CBool(_options("NotifyOnUpdate"))
        End Get
        Set(value As Boolean)
            SetOption("NotifyOnUpdate", value.ToString())
        End Set
    End Property

    ''' <summary>The double arrows instead of the single ones.</summary>
    Public Property DoubleArrows As Boolean
        Get
            ' Kept under the AutoCheckEnabled key.
            Return CBool(_options("AutoCheckEnabled"))
        End Get
        Set(value As Boolean)
            SetOption("AutoCheckEnabled", value.ToString())
        End Set
    End Property

    Public ReadOnly Property FeedUrl As String
        Get
            Return _options("FeedUrl")
        End Get
    End Property

    Public ReadOnly Property ClientId As String
        Get
            Return _options("ClientId")
        End Get
    End Property

    Public ReadOnly Property ProductId As String
        Get
            ' The assembly's simple name, not a stored option.
            Return GetType(UpdateSettings).Assembly.GetName().Name
        End Get
    End Property

    Public ReadOnly Property Channel As String
        Get
            Return _options("Channel")
        End Get
    End Property

    Public ReadOnly Property IsDefaultChannel As Boolean
        Get
            Return Channel = "stable"
        End Get
    End Property

    Public ReadOnly Property CurrentVersion As Version
        Get
            Return GetType(UpdateSettings).Assembly.GetName().Version
        End Get
    End Property

    ''' <summary>The feed's latest version at the last check; the current one before any check.</summary>
    Public ReadOnly Property LatestVersion As Version
        Get
            Dim result As Version = Nothing
            ' An empty or unparsable stored text falls back to the running assembly's version, so
            ' HasNewerVersion then gives False.
            Return If(Version.TryParse(_options("LatestVersion"), result), result, CurrentVersion)
        End Get
    End Property

    Public ReadOnly Property IsUpdateRequired As Boolean
        Get
            Return CBool(_options("IsUpdateRequired"))
        End Get
    End Property

    Public Function GetDownloadLink() As String
        Return _options("DownloadLink")
    End Function

    Public Function HasNewerVersion() As Boolean
        Return LatestVersion > CurrentVersion
    End Function

    ''' <summary>Whether an activation key is stored.</summary>
    Public Function HasUserCredentials() As Boolean
        Return CryptoHelper.DecryptText(_options("ActivationKey")) <> String.Empty
    End Function

    Public Sub AppendElement(ByVal doc As XmlDocument, ByVal name As String, ByVal value As String)
        ' Appends one child element with the text as its content to the document's root; the
        ' document must already have a root.
        doc.DocumentElement.AppendChild(doc.CreateElement(name)).InnerText = value
    End Sub

    ''' <summary>
    ''' Every change saves the whole table; the value is set in memory first, so it holds even when
    ''' the write fails and only an error box reports it.
    ''' </summary>
    Private Sub SetOption(ByVal name As String, ByVal value As String)
        _options(name) = value
        Try
            Dim doc As New XmlDocument
            ' Each option becomes one element under a settings root, named after its key.
            doc.AppendChild(doc.CreateElement("settings"))
            For Each pair As KeyValuePair(Of String, String) In _options
                AppendElement(doc, pair.Key, pair.Value)
            Next
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(_fileName))
            doc.Save(_fileName)
        Catch ex As Exception
            MessageNotifier.Show(Nothing, "The settings could not be saved: " & ex.Message, "Settings", MessageNotifier.MessageSeverity.Error, MessageNotifier.MessageButtons.Ok, Nothing)
        End Try
    End Sub

    ''' <summary>Reads the file; a missing one is written with the defaults.</summary>
    Public Sub LoadFromFile()
        Try
            Dim doc As New XmlDocument()
            ' Any element whose name is a known key replaces the default; the others are ignored.
            doc.Load(_fileName)
            For Each node As XmlNode In doc.DocumentElement
                If _options.ContainsKey(node.Name) Then _options(node.Name) = node.InnerText
            Next
        Catch ex As IO.IOException
            ' A missing file or folder raises an IOException subclass, so the defaults, with this
            ' run's new ClientId, are written out; other failures, such as malformed XML, keep the
            ' defaults unsaved.
            SetOption("ClientId", ClientId)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Reads the feed's version document and keeps its figures.</summary>
    Public Async Function CheckForUpdateAsync() As Task(Of CheckResult)
        Try
            Dim doc As New XmlDocument()
            ' A fresh client fetches version.xml from the feed; its root must carry latest and
            ' minimum attributes, or parsing throws.
            doc.LoadXml(Await New WebClient().DownloadStringTaskAsync(FeedUrl & "version.xml"))
            Dim latest As Version = Version.Parse(doc.DocumentElement.GetAttribute("latest"))
            ' Required when the running version is below minimum. Example: running 1.2, minimum
            ' 1.3, latest 1.4 gives UpdateRequired; running 1.4 gives UpToDate.
            Dim required As Boolean = CurrentVersion < Version.Parse(doc.DocumentElement.GetAttribute("minimum"))
            ' LatestVersion is set without a save of its own; the SetOption call on the next line
            ' writes it together with IsUpdateRequired.
            _options("LatestVersion") = latest.ToString()
            SetOption("IsUpdateRequired", required.ToString())
            If required Then Return CheckResult.UpdateRequired
            Return If(latest > CurrentVersion, CheckResult.UpdateAvailable, CheckResult.UpToDate)
        Catch ex As Exception
            ' Network and parse failures alike become Failed; both parses come before any option
            ' changes, so the stored figures stay as they were.
            Return CheckResult.Failed
        End Try
    End Function

End Module
