' Loads a remote XML catalog of homework and exam identifiers, exposes it as two linked selection
' lists, and drives a browser-style DocumentSource that shows the page for the chosen pair.
' Catalog text is fetched by LoadDocumentAsync and checked by LoadCatalog. Choosing a homework
' fills the exam list through LoadExams, and choosing an exam points Document2 at a matching
' address. Four activity flags (downloading, loading the document, submitting, sending) feed
' IsBusy and the status line through UpdateBusyState and UpdateStatus. AttachDocument must run
' first, because most methods dereference Document2 without checking it. SubmitAsync, PostMessage
' and UploadFeedbackAsync send the fields read from that document to remote services and report
' each outcome in a message box.
Imports System.Xml
Imports System.Reflection

''' <summary>Élément qui gère le chargement du catalogue des devoirs et examens, ainsi que leur envoi.</summary>
Public Class ProblemBrowser
    Inherits ViewModelBase

#Region "Membres"
    ''' <summary>Le document affiché par l'élément.</summary>
    Public Document2 As DocumentSource = Nothing

    ''' <summary>Le lien de la page d'accueil.</summary>
    Public ReadOnly HomeUri As New Uri(UpdateSettings.GetDownloadLink() & TextTable.ReadText151())

    ''' <summary>Le document XML du catalogue du serveur distant.</summary>
    Private _catalog As XmlDocument = Nothing

    ''' <summary>Liste des devoirs.</summary>
    Private _homeworkItems As New List(Of ListItem)

    ''' <summary>Liste des examens.</summary>
    Private _examItems As New List(Of ListItem)

    ''' <summary>Le devoir sélectionné.</summary>
    Private _selectedHomework As ListItem

    ''' <summary>L'examen sélectionné.</summary>
    Private _selectedExam As ListItem

    ''' <summary>Détermine si le document contient une identification.</summary>
    Private _isAuthenticated As Boolean = False

    ''' <summary>Détermine si le document est en cours de chargement.</summary>
    Private _isLoadingDocument As Boolean = False

    ''' <summary>Détermine si le client web est en cours de téléchargement.</summary>
    Private _isDownloading As Boolean = False

    ''' <summary>Détermine si un envoi est en cours.</summary>
    Private _isSubmitting As Boolean = False

    ''' <summary>
    ''' Not read or written by any code in this class.
    ''' </summary>
    Private _isProcessing As Boolean = False

    ''' <summary>Détermine si un message est en cours d'envoi.</summary>
    Private _isSending As Boolean = False

    ''' <summary>Détermine si le moteur effectue une tâche.</summary>
    Private _isBusy As Boolean = False

    ''' <summary>Le texte d'état à afficher aux utilisateurs.</summary>
    Private _statusText As String = TextTable.ReadText117()

    ''' <summary>Le type d'affichage de l'état.</summary>
    Private _statusSeverity As Status.DisplayMode = Status.DisplayMode.Normal

    ''' <summary>Le texte d'introduction.</summary>
    Private _introText As String = TextTable.ReadText118()

    ''' <summary>Le client web permettant de télécharger le catalogue.</summary>
    Private _webClient As New Net.WebClient

    ''' <summary>Le service distant utilisé pour l'envoi des messages.</summary>
    Private _remoteService As New RemoteService

#End Region

#Region "Propriétés"
    ''' <summary>Obtient ou définit la liste des devoirs.</summary>
    Public Property HomeworkItems() As List(Of ListItem)
        Get
            Return _homeworkItems
        End Get
        Private Set(ByVal v As List(Of ListItem))
            ' Replacing the list also clears the selected homework. Through SelectedHomework and
            ' LoadExams, that empties the exam list and clears the selected exam too.
            _homeworkItems = v
            RaisePropertyChanged(TextTable.ReadText168())
            SelectedHomework = Nothing
        End Set
    End Property

    ''' <summary>Obtient ou définit le devoir sélectionné.</summary>
    Public Property SelectedHomework() As ListItem
        Get
            Return Me._selectedHomework
        End Get
        Set(ByVal v As ListItem)
            ' Items are compared by Text, with Nothing treated as an empty string. Re-selecting an
            ' item with the same Text is therefore a no-op and raises nothing. Going from Nothing
            ' to an item whose Text is "" is also a no-op.
            If (If(v?.Text, "") = If(Me._selectedHomework?.Text, "")) = False Then
                Me._selectedHomework = v
                Me.RaisePropertyChanged(TextTable.ReadText167())
                ' Rebuilds the exam list for the new homework before the status is refreshed.
                ' Passing Nothing empties the exam list.
                Me.LoadExams(Me._selectedHomework?.Text)
                Me.UpdateStatus()
            End If
        End Set
    End Property

    ''' <summary>Obtient ou définit la liste des examens du devoir sélectionné.</summary>
    Public Property ExamItems() As List(Of ListItem)
        Get
            Return Me._examItems
        End Get
        Private Set(ByVal v As List(Of ListItem))
            ' Clearing SelectedExam here does not call SelectDocument, because that setter exits
            ' early when either id is Nothing.
            Me._examItems = v
            Me.RaisePropertyChanged(TextTable.ReadText166())
            Me.SelectedExam = Nothing
        End Set
    End Property

    ''' <summary>Obtient ou définit l'examen sélectionné.</summary>
    Public Property SelectedExam() As ListItem
        Get
            Return Me._selectedExam
        End Get
        Set(ByVal v As ListItem)
            ' Uses the same Text-based change test as SelectedHomework. Navigation happens only
            ' when both the homework and the exam are non-Nothing, which SelectDocument checks
            ' itself.
            If (If(v?.Text, "") = If(Me._selectedExam?.Text, "")) = False Then
                Me._selectedExam = v
                Me.RaisePropertyChanged(TextTable.ReadText165())
                Me.SelectDocument(Me._selectedHomework?.Text, Me._selectedExam?.Text)
            End If
        End Set
    End Property

    ''' <summary>Obtient ou définit si le document contient une identification.</summary>
    Public Property IsAuthenticated() As Boolean
        Get
            Return Me._isAuthenticated
        End Get
        Set(ByVal v As Boolean)
            Me._isAuthenticated = v
            Me.RaisePropertyChanged(TextTable.ReadText164())
        End Set
    End Property


    ''' <summary>Définit si le client web est en cours de téléchargement.</summary>
    Public Property IsDownloading() As Boolean
        Get
            Return Me._isDownloading
        End Get
        Private Set(ByVal v As Boolean)
            ' The old value is kept so that notifications fire only on a real change.
            Dim ea As Boolean = Me._isDownloading
            If v Then
                Me._isDownloading = True
            Else
                ' A request to clear the flag is overridden while the shared web client still
                ' reports IsBusy. This keeps the flag true when one of several overlapping
                ' web-client operations finishes.
                Me._isDownloading = Me._webClient.IsBusy
            End If

            If Me._isDownloading <> ea Then
                Me.RaisePropertyChanged(TextTable.ReadText163())
                Me.UpdateBusyState()
                Me.UpdateStatus()
            End If

        End Set
    End Property


    ''' <summary>Obtient ou définit si le document est en cours de chargement.</summary>
    Public Property IsLoadingDocument() As Boolean
        Get
            Return Me._isLoadingDocument
        End Get
        Private Set(ByVal v As Boolean)
            ' Each activity setter ignores unchanged values. On a change it recomputes IsBusy and
            ' the status text, so those two derived values never need to be set directly.
            If v <> Me._isLoadingDocument Then
                Me._isLoadingDocument = v
                Me.RaisePropertyChanged(TextTable.ReadText162())
                Me.UpdateBusyState()
                Me.UpdateStatus()
            End If
        End Set
    End Property

    ''' <summary>Obtient ou définit si un envoi est en cours.</summary>
    Public Property IsSubmitting() As Boolean
        Get
            Return Me._isSubmitting
        End Get
        Private Set(ByVal v As Boolean)
            If v <> Me._isSubmitting Then
                Me._isSubmitting = v
                Me.RaisePropertyChanged(TextTable.ReadText161())
                Me.UpdateBusyState()
                Me.UpdateStatus()
            End If

        End Set
    End Property

    ''' <summary>Obtient ou définit si un message est en cours d'envoi.</summary>
    Public Property IsSending() As Boolean
        Get
            Return Me._isSending
        End Get
        Private Set(ByVal v As Boolean)
            If v <> Me._isSending Then
                Me._isSending = v
                Me.RaisePropertyChanged(TextTable.ReadText160())
                Me.UpdateBusyState()
                Me.UpdateStatus()
            End If
        End Set
    End Property

    ''' <summary>Obtient ou définit si le moteur effectue une tâche.</summary>
    Public Property IsBusy() As Boolean
        Get
            Return Me._isBusy
        End Get
        Private Set(ByVal v As Boolean)
            If v <> Me._isBusy Then
                Me._isBusy = v
                Me.RaisePropertyChanged(TextTable.ReadText100())
            End If
        End Set
    End Property

    ''' <summary>Fait dépendre IsBusy exclusivement des autres états d'activité.</summary>
    Private Sub UpdateBusyState()
        ' IsBusy is true exactly when at least one of the four activity flags is set. For example,
        ' it stays true after downloading ends if a submission is still running.
        If Me.IsDownloading OrElse Me.IsLoadingDocument OrElse Me.IsSubmitting OrElse Me.IsSending Then
            Me.IsBusy = True
        Else
            Me.IsBusy = False
        End If
    End Sub


    ''' <summary>Obtient ou définit le texte d'état à afficher aux utilisateurs.</summary>
    Public Property StatusText() As String
        Get
            Return Me._statusText
        End Get
        Set(ByVal v As String)
            If v <> Me._statusText Then
                Me._statusText = v
                Me.RaisePropertyChanged(TextTable.ReadText103())
            End If
        End Set
    End Property

    ''' <summary>Obtient ou définit le type d'affichage de l'état.</summary>
    Public Property StatusSeverity() As Status.DisplayMode
        Get
            Return Me._statusSeverity
        End Get
        Set(ByVal v As Status.DisplayMode)
            If v <> Me._statusSeverity Then
                Me._statusSeverity = v
                Me.RaisePropertyChanged(TextTable.ReadText102())
            End If
        End Set
    End Property


    ''' <summary>Obtient ou définit le texte d'introduction.</summary>
    Public Property IntroText() As String
        Get
            Return Me._introText
        End Get
        Set(ByVal v As String)
            If v <> Me._introText Then
                Me._introText = v
                Me.RaisePropertyChanged(TextTable.ReadText101())
            End If
        End Set
    End Property

    ''' <summary>Rafraîchit le texte d'état en fonction des tâches en cours et de la sélection.</summary>
    Private Sub UpdateStatus()
        Dim nv As String
        ' While any activity runs, the status is a busy prefix followed by one fragment per active
        ' task. The result is trimmed of '+' characters at both ends so that separators at either
        ' edge drop out when only some fragments apply.
        If Me.IsDownloading OrElse Me.IsLoadingDocument OrElse Me.IsSubmitting OrElse Me.IsSending Then
            nv = TextTable.ReadText153()
            If Me.IsDownloading OrElse Me.IsLoadingDocument Then nv &= TextTable.ReadText154()
            If Me.IsSubmitting Then nv &= TextTable.ReadText155()
            If Me.IsSending Then nv &= TextTable.ReadText156()
            Me.StatusText = nv.Trim("+"c)
            Me.StatusSeverity = Status.DisplayMode.Busy
        Else
            ' With nothing selected, the idle status shows an update notice when a newer version
            ' exists, or the default text otherwise.
            If Me.SelectedExam Is Nothing OrElse Me.SelectedHomework Is Nothing Then
                Me.StatusText = If(UpdateSettings.HasNewerVersion(), String.Format(TextTable.ReadText157(), UpdateSettings.ProductId, UpdateSettings.Channel), TextTable.ReadText117())
                Me.StatusSeverity = Status.DisplayMode.Normal
                Return
            End If

            ' The open/closed state is taken from the fields of the loaded document, not from the
            ' list selection. So the status reflects the page actually shown.
            Dim homework As String = Document2.GetFieldValue(TextTable.ReadText120())
            Dim exam As String = Document2.GetFieldValue(TextTable.ReadText121())
            ' ItemState values other than the three listed leave the previous status unchanged.
            Select Case Me.GetItemState(homework, exam)
                Case ItemRules.ItemState.Unknown
                    Me.StatusText = TextTable.ReadText117()
                    Me.StatusSeverity = Status.DisplayMode.Normal

                Case ItemRules.ItemState.Open
                    Me.StatusText = TextTable.ReadText158()
                    Me.StatusSeverity = Status.DisplayMode.Normal

                Case ItemRules.ItemState.Closed
                    Me.StatusText = TextTable.ReadText159()
                    Me.StatusSeverity = Status.DisplayMode.Warning
            End Select
        End If
    End Sub

    ''' <summary>Rafraîchit le texte d'introduction selon l'activation.</summary>
    Private Sub UpdateIntroText()
        ' The introduction shows the activation key once activation is resolved, and the default
        ' text before that. The constructor subscribes this method to ActivationClient.Updated so
        ' that it follows later changes.
        If ActivationClient.IsResolved Then
            Me.IntroText = String.Format(TextTable.ReadText152(), ActivationClient.ActivationKey)
        Else
            Me.IntroText = TextTable.ReadText118()
        End If
    End Sub

    ''' <summary>
    ''' The inherited document slot is always empty, and assignments to it are discarded. The
    ''' displayed content is held in Document2 instead.
    ''' </summary>
    Public Overrides Property Document() As ContentModel
        Get
            Return Nothing
        End Get
        Set(ByVal v As ContentModel)
        End Set
    End Property

#End Region

#Region "Constructeurs"
    Public Sub New(ByVal m As ApplicationContext)
        MyBase.New(m)


        ' Sets the introduction text once at construction so that it is correct before any
        ' activation update arrives.
        UpdateIntroText()
        AddHandler ActivationClient.Updated, AddressOf UpdateIntroText
    End Sub

#End Region

#Region "Méthodes"

    Public Overrides Sub Activate()
        Me.Context.Activate()
    End Sub

    ''' <summary>Attache le document une seule fois et s'abonne à ses événements.</summary>
    Public Sub AttachDocument(ByVal e As DocumentSource)
        ' Only the first document is attached. Later calls return without re-subscribing, which
        ' avoids duplicate event handlers.
        If Document2 IsNot Nothing Then Return
        Document2 = e

        ' This is an Async Sub, so it runs only up to its first await. The catalog download
        ' continues in the background while the home page is shown and handlers are attached.
        LoadDocumentAsync()
        ShowIntroduction()

        ' Both handlers run whenever a page finishes loading or is cancelled. Authentication is
        ' updated first, and then the list selection is synchronised with the page's fields.
        AddHandler Document2.XDocumentLoadedOrCancelled, AddressOf UpdateAuthentication
        AddHandler Document2.XDocumentLoadedOrCancelled, AddressOf SyncSelection
        AddHandler Document2.XStartsDownloading, AddressOf OnDownloadStarted
        AddHandler Document2.XEndsDownloading, AddressOf OnDownloadEnded

    End Sub

    ''' <summary>Télécharge le texte du catalogue.</summary>
    ''' <returns>Le texte téléchargé.</returns>
    Private Async Function FetchTextAsync() As Task(Of String)
        Try
            ' Marks the download as active before the request starts. The Finally block resets it
            ' even when the download fails.
            Me.IsDownloading = True
            Return Await Me._webClient.DownloadStringTaskAsync(String.Concat(UpdateSettings.GetDownloadLink(), TextTable.DecodeAt258Len36()))

        Catch ex As Exception
            ' Any failure, whether network or otherwise, is replaced by one generic exception
            ' carrying a table message. LoadDocumentAsync then shows that message.
            Throw New Exception(TextTable.DecodeAt10928Len176())

        Finally
            Me.IsDownloading = False
        End Try
    End Function

    ''' <summary>Télécharge et charge le catalogue.</summary>
    Public Async Sub LoadDocumentAsync()
        Try
            Dim u As String = Await Me.FetchTextAsync()
            Dim xml As New XmlDocument
            ' Without a resolver, XmlDocument does not fetch external entities or DTDs referenced
            ' by the downloaded text.
            xml.XmlResolver = Nothing
            xml.LoadXml(u)
            Me.LoadCatalog(xml)

        Catch ex As Exception
            ' Download, parse and validation errors all end here as an informational message. In
            ' that case the previous catalog and lists stay as they were.
            MessageNotifier.Show(Me.Context, ex.Message, TextTable.DecodeAt1598Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        End Try

    End Sub

    ''' <summary>Valide le catalogue XML et remplit la liste des devoirs.</summary>
    ''' <param name="catalog">Le document XML à charger.</param>
    Private Sub LoadCatalog(ByVal catalog As XmlDocument)
        ' The lists are built into a local list first. A malformed catalog throws before
        ' HomeworkItems or _catalog is touched, so a rejected catalog leaves the old state intact.
        Dim items As New List(Of ListItem)
        If catalog Is Nothing = False Then
            Dim errorText As String = TextTable.ReadText141()
            ' The root element must carry the expected name; otherwise the whole catalog is
            ' rejected.
            If catalog.DocumentElement.Name <> TextTable.ReadText145() Then Throw New Exception(errorText)

            Dim homeworkId = String.Empty
            Dim examId = String.Empty
            ' Every child of the root must be a homework node, and every child of a homework node
            ' must be an exam node. Each node needs an id attribute that passes IsValidIdentifier
            ' once a table prefix is added and table text is replaced. A node without that
            ' attribute fails with a null reference, which the caller's handler also catches.
            For Each homeworkNode As XmlNode In catalog.DocumentElement
                If homeworkNode.Name <> TextTable.DecodeAt1610Len16() Then Throw New Exception(errorText)
                homeworkId = homeworkNode.Attributes.GetNamedItem(TextTable.ReadText144()).Value
                If ExpressionUtil.IsValidIdentifier(TextTable.ReadText022() & homeworkId.Replace(TextTable.ReadText146(), TextTable.ReadText022())) = False Then Throw New Exception(errorText)

                For Each examNode As XmlNode In homeworkNode
                    If examNode.Name <> TextTable.ReadText143() Then Throw New Exception(errorText)
                    examId = examNode.Attributes.GetNamedItem(TextTable.ReadText144()).Value
                    If ExpressionUtil.IsValidIdentifier(TextTable.ReadText022() & examId.Replace(TextTable.ReadText146(), TextTable.ReadText022())) = False Then Throw New Exception(errorText)
                Next
                ' Exam ids are only validated here. LoadExams reads them again from _catalog when
                ' a homework is chosen.
                items.Add(New ListItem(homeworkId))
            Next

            ' HomeworkItems is assigned before _catalog. Its setter's chain ends in
            ' LoadExams(Nothing), which returns without reading the catalog.
            Me.HomeworkItems = items
            Me._catalog = catalog
            Me.ExamItems = New List(Of ListItem)
        End If
    End Sub

    ''' <summary>Remplit la liste des examens du devoir donné.</summary>
    ''' <param name="homework">Le devoir dont il faut chercher les examens.</param>
    Private Sub LoadExams(ByVal homework As String)
        ' Clearing the homework selection empties the exam list. This also clears SelectedExam
        ' through the ExamItems setter.
        If homework Is Nothing Then
            Me.ExamItems = New List(Of ListItem)
            Return
        End If

        Dim items As New List(Of ListItem)
        Dim errorText As String = TextTable.ReadText141()
        Try
            If Me._catalog Is Nothing Then Throw New Exception(errorText)
            ' The query passed to SelectSingleNode is built from table text around the homework
            ' id. So the id text itself becomes part of the query.
            Dim homeworkNode = Me._catalog.SelectSingleNode(TextTable.ReadText132() & homework & TextTable.ReadText133())
            If homeworkNode Is Nothing Then Throw New Exception(TextTable.ReadText142())

            Dim examId As String = String.Empty
            For Each examNode As XmlNode In homeworkNode
                If examNode.Name <> TextTable.ReadText143() Then Throw New Exception(errorText)
                examId = examNode.Attributes.GetNamedItem(TextTable.ReadText144()).Value
                items.Add(New ListItem(examId))
            Next

        Catch ex As Exception
            items = New List(Of ListItem)
            MessageNotifier.Show(Me.Context, ex.Message, TextTable.DecodeAt1598Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        End Try

        Me.ExamItems = items
    End Sub

    ''' <summary>Affiche le document du devoir et de l'examen donnés.</summary>
    ''' <param name="e">Le devoir.</param>
    ''' <param name="ss">L'examen.</param>
    Private Sub SelectDocument(ByVal e As String, ByVal ss As String)
        ' Navigation needs both ids. Uri construction errors are swallowed, and Document2 keeps
        ' its current address.
        If e Is Nothing OrElse ss Is Nothing Then Return
        Try
            Me.Document2.Address = New Uri(UpdateSettings.GetDownloadLink() & TextTable.ReadText138() & e & TextTable.ReadText139() & ss & TextTable.ReadText140())
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>Retourne l'état d'un examen selon le catalogue.</summary>
    ''' <param name="e1">Le devoir.</param>
    ''' <param name="e2">L'examen.</param>
    ''' <returns>L'état de l'examen.</returns>
    Public Function GetItemState(ByVal e1 As String, ByVal e2 As String) As ItemRules.ItemState
        ' Empty or Nothing ids give Unknown without touching the catalog.
        If String.IsNullOrEmpty(e1) OrElse String.IsNullOrEmpty(e2) Then Return ItemRules.ItemState.Unknown

        Try   ' Une erreur inattendue dans l'XML retourne aussi Unknown.
            ' Each lookup reuses n. A missing catalog, homework or exam raises a null reference
            ' exception, which the Catch turns into Unknown.
            Dim n = Me._catalog.SelectSingleNode(TextTable.ReadText132() & e1 & TextTable.ReadText133())
            n = n.SelectSingleNode(TextTable.ReadText134() & e2 & TextTable.ReadText133())
            n = n.Attributes.GetNamedItem(TextTable.ReadText135())
            ' Only an explicit closed status value yields Closed. A missing attribute, the open
            ' value, or any other value all yield Open.
            If n Is Nothing Then   ' Il n'existe pas un attribut de statut.
                Return ItemRules.ItemState.Open
            End If

            Dim sts As String = n.Value
            If sts = TextTable.ReadText136() Then
                Return ItemRules.ItemState.Open

            ElseIf sts = TextTable.ReadText137() Then
                Return ItemRules.ItemState.Closed

            Else   ' Statut inconnu, traité comme sans statut.
                Return ItemRules.ItemState.Open
            End If

        Catch ex As Exception
            Return ItemRules.ItemState.Unknown
        End Try

    End Function


    ''' <summary>Vérifie si un lien peut être ouvert dans l'élément.</summary>
    ''' <returns>True ssi le lien mène au site de téléchargement, au flux ou à la page autorisée.</returns>
    Public Function IsAllowedLink(ByVal e As Uri) As Boolean
        ' Accepts addresses that start with the download link or the feed URL, or that exactly
        ' equal one fixed address. The check is an ordinal prefix comparison on the original,
        ' unnormalised string.
        Return e.OriginalString.StartsWith(UpdateSettings.GetDownloadLink()) OrElse e.OriginalString.StartsWith(UpdateSettings.FeedUrl) OrElse e.OriginalString = TextTable.DecodeAt41844Len22()
    End Function

    Public Sub SaveDocument()
        Me.Document2.SaveHtml()
    End Sub

    Public Sub ResetChanges()
        Me.Document2.ShowLoadedPage()
    End Sub

    ''' <summary>Recharge le catalogue ou le document affiché.</summary>
    Public Sub ReloadDocument()
        Try
            ' When no catalog is loaded, or when the home page is shown, the lists and the catalog
            ' are discarded and the catalog is downloaded again. Otherwise only the current page
            ' is reloaded.
            If Me._catalog Is Nothing OrElse Me.Document2.Address.AbsolutePath = Me.HomeUri.AbsolutePath Then
                Me.HomeworkItems = New List(Of ListItem)
                Me._catalog = Nothing
                ' When an update is required, the home page is rendered locally by
                ' ShowIntroduction instead of being fetched from HomeUri.
                If UpdateSettings.IsUpdateRequired = False Then
                    If Me.Document2.Address.AbsolutePath = Me.HomeUri.AbsolutePath Then
                        Me.Document2.Reload()

                    Else
                        Me.Document2.Address = Me.HomeUri
                    End If
                Else
                    Me.ShowIntroduction()

                End If

                Me.LoadDocumentAsync()

            Else
                Me.Document2.Reload()
                ' Reloading a page for which IsFeedPage is set also uploads the feedback.
                If Me.Document2.IsFeedPage Then Me.UploadFeedbackAsync()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub CancelLoading()
        ' The null-conditional call lets this run before AttachDocument without failing.
        Me.Document2?.CancelDownload()
    End Sub

    ''' <summary>Affiche la page d'accueil.</summary>
    Public Sub ShowIntroduction()
        If UpdateSettings.IsUpdateRequired Then
            ' The generated HTML is shown under HomeUri, so address comparisons against HomeUri
            ' elsewhere still treat it as the home page.
            Me.Document2.ShowHtml(Me.BuildIntroduction(), Me.HomeUri)

        Else
            Me.Document2.Address = Me.HomeUri
        End If

    End Sub

    ''' <summary>Génère l'introduction de la page d'accueil.</summary>
    ''' <returns>L'introduction selon le type d'utilisateur.</returns>
    Private Function BuildIntroduction() As String
        ' Uses the channel suffix for non-default channels and a fixed label for the default
        ' channel.
        Dim d = String.Concat(TextTable.ReadText147(), UpdateSettings.Channel)
        If UpdateSettings.IsDefaultChannel Then d = TextTable.ReadText148()

        Dim f = My.Resources.HomeworkIntroductionTemplate
        ' Users with credentials get the exam template, and all other users get the homework
        ' template. Both templates get the product id and channel label substituted in.
        If UpdateSettings.HasUserCredentials() Then f = My.Resources.ExamIntroductionTemplate

        Return f.Replace(TextTable.ReadText149(), UpdateSettings.ProductId).Replace(TextTable.ReadText150(), d)
    End Function


    ''' <summary>Ouvre la page en ligne dans le navigateur.</summary>
    Public Sub OpenInBrowser()
        ' The feed URL is rewritten by text replacement to form the page address.
        Dim lu As String = UpdateSettings.FeedUrl.Replace(TextTable.ReadText127(), TextTable.ReadText128())
        Try
            ' A build newer than the latest published version is refused. All failures, including
            ' this one and errors from Process.Start, end in the same message.
            If UpdateSettings.LatestVersion < UpdateSettings.CurrentVersion Then Throw New Exception(TextTable.ReadText129())
            ' On Linux the address is passed as an argument to a launcher program read from the
            ' table. Elsewhere the address is opened directly through the shell.
            If LogicPaletStd.OSInfo.IsLinux Then
                Process.Start(TextTable.ReadText130(), lu)
            Else
                Process.Start(lu)
            End If

        Catch ex As Exception
            MessageNotifier.Show(Me.Context, TextTable.ReadText131(), TextTable.DecodeAt1598Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        End Try
    End Sub

    ''' <summary>Crée la requête à partir des champs du document.</summary>
    Private Function CreateRequest() As HomeworkRequest
        ' Returns Nothing when no identification field was found on the page. Callers treat that
        ' case separately from a SyntaxException.
        If Me.IsAuthenticated = False Then Return Nothing

        Dim homework = Me.Document2.GetFieldValue(TextTable.ReadText120()).Trim
        Dim exam = Me.Document2.GetFieldValue(TextTable.ReadText121()).Trim
        Dim kind = Me.Document2.GetFieldValue(TextTable.ReadText122()).Trim
        Dim title = Me.Document2.GetFieldValue(TextTable.ReadText123()).Trim
        Dim content = Me.Document2.GetFieldValue(TextTable.ReadText124()).Trim
        Dim solution = Me.Document2.GetFieldValue(TextTable.ReadText125()).Trim
        ' All six fields are required after trimming. A single blank field rejects the whole
        ' request with a SyntaxException.
        If homework = String.Empty OrElse exam = String.Empty OrElse kind = String.Empty OrElse title = String.Empty OrElse content = String.Empty OrElse solution = String.Empty Then Throw New SyntaxException(TextTable.ReadText126())

        Return HomeworkRequest.Create(homework, exam, kind, title, New System.Text.StringBuilder(content), solution)
    End Function


    Public Sub ResetNavigation()
        ViewModelBase.RaiseShowViewRequested(Of MainPanel)()
    End Sub

    ''' <summary>Arrête les chargements et les envois en cours.</summary>
    Public Sub Shutdown()
        ' Stops the document download, the shared web client, any ItemRules submission and the
        ' remote service, in that order. Only the last of these has its exceptions suppressed.
        Me.CancelLoading()
        Me._webClient.CancelAsync()
        ItemRules.CancelSubmit()
        Try
            Me._remoteService.Cancel()
        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Événements"

    ''' <summary>Met à jour l'identification selon le document chargé.</summary>
    Private Sub UpdateAuthentication()
        ' The page counts as authenticated exactly when its homework field is not empty.
        IsAuthenticated = (Document2.GetFieldValue(TextTable.ReadText120()) <> String.Empty)
    End Sub


    ''' <summary>Synchronise la sélection avec le document chargé.</summary>
    Private Sub SyncSelection()
        Dim homework = Document2.GetFieldValue(TextTable.ReadText120())
        Dim exam = Document2.GetFieldValue(TextTable.ReadText121())
        ' A page lacking either id clears the homework selection, and with it the exam list and
        ' exam selection.
        If homework = String.Empty OrElse exam = String.Empty Then
            Me.SelectedHomework = Nothing
        Else
            ' The homework must be set first: its setter rebuilds ExamItems, and the exam is then
            ' searched in that new list. Find returns Nothing for ids that are absent from the
            ' catalog, which leaves the selection cleared.
            Me.SelectedHomework = Me.HomeworkItems.Find(Function(obj As ListItem) obj.Text = homework)
            ' Selecting the exam makes SelectDocument set Document2.Address from the two ids.
            Me.SelectedExam = Me.ExamItems.Find(Function(obj As ListItem) obj.Text = exam)
        End If

        Me.UpdateStatus()
    End Sub

    ''' <summary>Indique que le document commence à se charger.</summary>
    Private Sub OnDownloadStarted()
        Me.IsLoadingDocument = True
    End Sub

    ''' <summary>Indique que le document a fini de se charger.</summary>
    Private Sub OnDownloadEnded()
        Me.IsLoadingDocument = False
    End Sub

#End Region

    ''' <summary>Élément de liste de devoirs ou d'examens.</summary>
    Public Class ListItem

        ''' <summary>L'identifiant de l'élément.</summary>
        Public Text As String

        ''' <summary>Initialise un élément de liste.</summary>
        ''' <param name="e">L'identifiant du devoir ou de l'examen.</param>
        Public Sub New(ByVal e As String)
            ' Text keeps the original case. It is what the selection comparisons and the document
            ' address use.
            Me.Text = e
        End Sub


        ''' <summary>Affiche l'élément en majuscules.</summary>
        Public Overrides Function ToString() As String
            ' The upper-cased form is for display only; a Nothing Text would make this call throw.
            Return Me.Text.ToUpper
        End Function

    End Class

#Region "Méthodes asynchrones"

    ''' <summary>Exécute la requête du document.</summary>
    Public Async Sub RunRequestAsync()
        Try
            ' Both a missing request (page not authenticated) and a missing field
            ' (SyntaxException) end in an informational message. Neither case throws out of this
            ' Async Sub.
            Dim z = Me.CreateRequest()
            If z Is Nothing Then
                MessageNotifier.Show(Me.Context, TextTable.DecodeAt7102Len88(), TextTable.DecodeAt1598Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Return
            End If

            Await z.OpenAsync()

        Catch ex As Exception
            MessageNotifier.Show(Me.Context, ex.Message, TextTable.DecodeAt1598Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        End Try
    End Sub

    ''' <summary>Envoie le travail du document.</summary>
    Public Async Sub SubmitAsync()
        ' The message caption starts generic and becomes homework plus separator plus exam once
        ' the request is known.
        Dim et As String = TextTable.DecodeAt1598Len28()
        Try
            Dim z = Me.CreateRequest()
            If z Is Nothing Then
                MessageNotifier.Show(Me.Context, TextTable.DecodeAt7102Len88(), et, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Return
            End If

            ' Activation is checked after the request has been built, so field errors are reported
            ' before activation problems.
            If ActivationClient.IsResolved = False Then
                MessageNotifier.Show(Me.Context, TextTable.DecodeAt5510Len106(), et, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Return
            End If

            ' Requests flagged by AnswersInMainWindow are refused while the main panel is busy.
            If z.AnswersInMainWindow Then
                If ViewModelBase.GetInstance(Of MainPanel)()?.IsBusy = True Then
                    MessageNotifier.Show(Me.Context, TextTable.DecodeAt3448Len138(), et, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                    Return
                End If
            End If

            et = String.Concat(z.Homework, TextTable.DecodeAt6Len2(), z.Exam)
            ' The answer is read before the state check. It is later passed both to
            ' ItemRules.SubmitAsync and to PostMessage.
            Dim n = z.GetAnswer()
            Dim sts = Me.GetItemState(z.Homework, z.Exam)
            Select Case sts
                Case ItemRules.ItemState.Closed
                    Dim uf = TextTable.DecodeAt44412Len194()
                    If Await MessageNotifier.ShowAsync(Me.Context, uf, et, MessageNotifier.MessageSeverity.Warning, MessageNotifier.MessageButtons.YesNo, Nothing) <> MessageNotifier.MessageStatus.No Then Return

            End Select

            ' Only one submission can run at a time. A second call while IsSubmitting is set is
            ' refused with a message, not queued.
            If Me.IsSubmitting Then
                MessageNotifier.Show(Me.Context, TextTable.DecodeAt39420Len186(), et, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Return
            End If
            Me.IsSubmitting = True

            Try
                ' The update check runs only when the current build is not newer than the latest
                ' published one. A required update, a failed check or an exception each clear
                ' IsSubmitting before returning, so later submissions are not blocked.
                If UpdateSettings.LatestVersion >= UpdateSettings.CurrentVersion Then
                    Select Case Await UpdateSettings.CheckForUpdateAsync()
                        Case UpdateSettings.CheckResult.UpdateRequired
                            Me.IsSubmitting = False
                            MessageNotifier.Show(Me.Context, TextTable.DecodeAt35060Len206(), et, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                            Return
                        Case UpdateSettings.CheckResult.Failed
                            Me.IsSubmitting = False
                            MessageNotifier.Show(Me.Context, TextTable.DecodeAt30242Len186(), et, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                            Return
                    End Select
                End If

            Catch ex As Exception
                Me.IsSubmitting = False
                MessageNotifier.Show(Me.Context, TextTable.DecodeAt25888Len114(), et, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
                Return
            End Try

            Dim result As String = String.Empty
            result = Await ItemRules.SubmitAsync(z, n, sts, ActivationClient.ActivationKey, ActivationClient.MachineId)
            ' If SubmitAsync throws, the outer catch blocks clear the flag instead.
            Me.IsSubmitting = False

            MessageNotifier.Show(Me.Context, result, et, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)

            ' A follow-up message is offered only for ExamRequest instances whose lower-cased
            ' result contains a table marker. It is sent only if the user answers Yes.
            If result.ToLower.Contains(TextTable.DecodeAt23318Len16()) AndAlso TypeOf z Is ExamRequest Then
                If Await MessageNotifier.ShowAsync(Me.Context, String.Concat(TextTable.DecodeAt22818Len228(), Environment.NewLine, TextTable.DecodeAt17856Len68()), et, MessageNotifier.MessageSeverity.Question, MessageNotifier.MessageButtons.YesNo, Nothing) = MessageNotifier.MessageStatus.Yes Then
                    Me.PostMessage(z.Solution, n)
                End If
            End If

        Catch ex As MissingTokenException
            Me.IsSubmitting = False
            Dim msg As String = TextTable.DecodeAt15960Len214()
            MessageNotifier.Show(Me.Context, msg, et, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Help, Nothing)

        Catch ex As Exception
            Me.IsSubmitting = False
            Dim l = ex.Message.Trim
            ' A message that starts with a character equal to its lower-case form (a lower-case
            ' letter, digit or symbol) gets a table prefix. For example, "timeout" becomes the
            ' prefix followed by "timeout", while "Timeout" is left as it is.
            If l <> String.Empty AndAlso l(0) = l.ToLower()(0) Then l = String.Concat(TextTable.DecodeAt1508Len14(), l)
            ' Appends the closing table suffix unless the message already ends with it.
            If l.EndsWith(TextTable.DecodeAt42Len2()) = False Then l &= TextTable.DecodeAt42Len2()
            MessageNotifier.Show(Me.Context, l, et, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)

        End Try
    End Sub


    ''' <summary>Envoie un message au service distant et affiche la réponse.</summary>
    ''' <param name="subject">Le sujet du message.</param>
    ''' <param name="body">Le contenu du message.</param>
    Private Async Sub PostMessage(ByVal subject As String, ByVal body As String)
        ' The payload joins two logic symbol characters, table separators, the subject and the
        ' body into the single string that is sent.
        Dim cnt As String = String.Concat(CStr(LogicSymbols.Negation(Nothing)), TextTable.DecodeAt41866Len4(), subject, TextTable.DecodeAt3992Len2(), CStr(LogicSymbols.Equivalence(Nothing)), TextTable.DecodeAt3988Len2(), body, TextTable.DecodeAt41840Len4())
        ' Only one message can be in flight; a second call is refused with a message.
        If Me.IsSending Then
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt41070Len80(), "", MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
            Return
        End If

        Me.IsSending = True

        Try
            Dim answer As String = Await Me._remoteService.SendAsync(New String() {cnt})

            ' IsSending is cleared before the view switch. The notes are shown only if a
            ' LocalWorkspace instance exists after the view request.
            Me.IsSending = False
            ViewModelBase.RaiseShowViewRequested(Of LocalWorkspace)()
            Dim tph As LocalWorkspace = ViewModelBase.GetInstance(Of LocalWorkspace)()
            Dim caption As String = TextTable.DecodeAt24580Len218()
            If tph IsNot Nothing Then tph.ShowNotes(answer, caption, Nothing, True, False)

        Catch ex As InvalidOperationException
            Me.IsSending = False
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt20040Len52(), TextTable.DecodeAt1598Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)

        Catch ex As TargetException
            Me.IsSending = False
            MessageNotifier.Show(Me.Context, String.Concat(TextTable.DecodeAt18844Len158(), Environment.NewLine, TextTable.DecodeAt36396Len76()), TextTable.DecodeAt1598Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)

        Catch ex As ErrorCodeException
            Me.IsSending = False
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt10532Len26(), TextTable.DecodeAt1598Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)

        Catch ex As Exception
            Me.IsSending = False
            MessageNotifier.Show(Me.Context, String.Concat(TextTable.DecodeAt1508Len14(), ex.Message), TextTable.DecodeAt1598Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)

        End Try
    End Sub


    ''' <summary>Envoie le retour de l'utilisateur au flux et affiche la réponse.</summary>
    Public Async Sub UploadFeedbackAsync()
        ' Feedback cannot be uploaded before activation is resolved.
        If ActivationClient.IsResolved = False Then
            MessageNotifier.Show(Me.Context, TextTable.DecodeAt5510Len106(), TextTable.DecodeAt1598Len28(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
            Return
        End If

        Dim un As String = ActivationClient.ActivationKey
        Dim sp As String = ActivationClient.MachineId
        ' The request body is a format string filled with the activation key, the machine id and
        ' the client id, in that order.
        Dim sr = String.Format(TextTable.DecodeAt38006Len72(), un, sp, UpdateSettings.ClientId)
        Dim ad = String.Concat(UpdateSettings.FeedUrl, TextTable.DecodeAt8782Len34())

        Try
            ' Uses the shared web client, so this upload counts as downloading for IsBusy. Its
            ' IsBusy state can also delay clearing that flag.
            Me.IsDownloading = True
            ' The content-type header is set on the shared client's header collection, so it
            ' persists for later requests made through that client.
            Me._webClient.Headers(Net.HttpRequestHeader.ContentType) = TextTable.DecodeAt14956Len66()
            Dim e = Await Me._webClient.UploadStringTaskAsync(ad, sr)
            Dim sep As String = TextTable.DecodeAt7460Len66()
            ' When the separator appears, only the text between its first and second occurrences
            ' is kept. For "a<sep>b<sep>c" that is "b", and for "a<sep>b" it is also "b".
            If e.Contains(sep) Then
                e = e.Split(New String() {sep}, StringSplitOptions.None)(1)
            End If

            ' A response containing a table marker is replaced entirely by a fixed table text
            ' before it is displayed.
            If e.Contains(TextTable.DecodeAt6462Len52()) Then e = TextTable.DecodeAt26628Len120()
            ' The HTML is shown with a Nothing address, so it does not match HomeUri.
            Me.Document2.ShowHtml(e, Nothing)
            Me.IsDownloading = False

        Catch ex As Exception
            ' Network or display errors clear the flag and show the exception text with an empty
            ' caption.
            Me.IsDownloading = False
            MessageNotifier.Show(Me.Context, ex.Message, "", MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)

        End Try

    End Sub
#End Region

End Class
