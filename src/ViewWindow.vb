''' <summary>
''' A view model's window: its content, each of its public commands as a button and its status
''' texts in the status bar.
''' </summary>
Public Class ViewWindow
    Inherits Form

    Public ReadOnly Model As ViewModelBase
    Protected ReadOnly Commands As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
    Private ReadOnly _status As New Status With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    ''' <summary>
    ''' Public methods with these names never become buttons, even when their parameters would
    ''' qualify.
    ''' </summary>
    Private Shared ReadOnly NotCommands As String() = {"Activate", "RaiseEditing", "ToTuples", "CanValidate", "IsValidating", "GetPromptText", "Shutdown", "ExportXmlAsync"}

    Public Sub New(ByVal model As ViewModelBase)
        Me.Model = model
        Text = model.GetType().Name
        Width = 980
        Height = 640
        Dim bar As New StatusStrip
        bar.Items.Add(_status)
        Controls.Add(bar)
        Controls.Add(Commands)
        ' Only public instance methods declared on the model's own class are scanned, so inherited
        ' ones never become buttons.
        For Each method As MethodInfo In model.GetType().GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            Dim parameters As ParameterInfo() = method.GetParameters()
            If method.IsSpecialName OrElse NotCommands.Contains(method.Name) Then Continue For
            ' A method whose parameters are all optional, or that has none, is called with the
            ' defaults; one taking just a PaletteNode array gets SelectedNodes at click time;
            ' every other method is left out.
            If parameters.All(Function(p) p.IsOptional) Then
                AddCommand(method.Name, Sub() method.Invoke(model, parameters.Select(Function(p) p.DefaultValue).ToArray()))
            ElseIf parameters.Length = 1 AndAlso parameters(0).ParameterType Is GetType(PaletteNode()) Then
                AddCommand(method.Name, Sub() method.Invoke(model, New Object() {SelectedNodes()}))
            End If
        Next
        ' PropertyChanged may come from another thread, so ShowState is marshalled to the window's
        ' thread; it also runs once now to show the initial state.
        AddHandler model.PropertyChanged, Sub() OnUiThread(AddressOf ShowState)
        ShowState()
    End Sub

    Public Shared Function Create(ByVal model As ViewModelBase) As ViewWindow
        ' Known view model types get their own window class and any other gets a PageWindow; the
        ' checks run in order, so the first match wins.
        If TypeOf model Is MainPanel Then Return New MainWindow(DirectCast(model, MainPanel))
        If TypeOf model Is LibraryViewModel Then Return New PaletteWindow(DirectCast(model, LibraryViewModel))
        If TypeOf model Is TupleEditorViewModel Then Return New TupleEditorWindow(DirectCast(model, TupleEditorViewModel))
        If TypeOf model Is LocalWorkspace Then Return New WorldWindow(DirectCast(model, LocalWorkspace))
        Return New PageWindow(model)
    End Function

    Protected Sub AddCommand(ByVal name As String, ByVal action As Action)
        ' The name is split before each capital that follows a lower-case letter, so CloseBranch
        ' shows as Close Branch.
        Dim button As New Button With {.Text = Regex.Replace(name, "(?<=[a-z])(?=[A-Z])", " "), .AutoSize = True}
        AddHandler button.Click, Sub()
                                     Try
                                         action()
                                     Catch ex As Exception
                                         ' Any exception is shown as an error box titled with the
                                         ' window's text; for a reflected call the inner exception
                                         ' carries the real message, since Invoke wraps it.
                                         MessageNotifier.Show(Model.Context, If(ex.InnerException, ex).Message, Text, MessageNotifier.MessageSeverity.Error, MessageNotifier.MessageButtons.Ok, Nothing)
                                     End Try
                                 End Sub
        Commands.Controls.Add(button)
    End Sub

    ''' <summary>The content under a caption, filling its place.</summary>
    Protected Shared Function Titled(ByVal caption As String, ByVal content As Control) As Control
        ' The label is added after the content and docked to the top; WinForms docks later-added
        ' controls first, so the label takes the top strip and the content fills the rest.
        Dim frame As New Panel With {.Dock = DockStyle.Fill}
        content.Dock = DockStyle.Fill
        frame.Controls.Add(content)
        frame.Controls.Add(New Label With {.Text = caption, .Dock = DockStyle.Top, .Height = 18})
        Return frame
    End Function

    Protected Sub OnUiThread(ByVal action As Action)
        ' Runs the action at once when already on the window's thread, otherwise queues it there
        ' without waiting.
        If InvokeRequired Then BeginInvoke(action) Else action()
    End Sub

    ''' <summary>The nodes a palette command acts on.</summary>
    Protected Overridable Function SelectedNodes() As PaletteNode()
        Return New PaletteNode() {}
    End Function

    ''' <summary>Values that the view model posted to its window.</summary>
    Public Overridable Sub Receive(ByVal values As Object())
    End Sub

    ''' <summary>Title, status texts and status mode, read from the view model's properties.</summary>
    Protected Overridable Sub ShowState()
        Dim texts As New List(Of String)
        ' Only string and DisplayMode properties declared on the model's own class are read.
        For Each p As PropertyInfo In Model.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            ' Title sets the window caption, a DisplayMode property sets the status colour, and
            ' every other non-blank string whose name does not start with Notes joins the status
            ' text, separated by bars.
            If p.PropertyType Is GetType(String) AndAlso p.Name = "Title" Then
                Text = CStr(p.GetValue(Model))
            ElseIf p.PropertyType Is GetType(String) AndAlso Not p.Name.StartsWith("Notes") Then
                If Not String.IsNullOrWhiteSpace(CStr(p.GetValue(Model))) Then texts.Add(CStr(p.GetValue(Model)))
            ElseIf p.PropertyType Is GetType(Status.DisplayMode) Then
                _status.Mode = CType(p.GetValue(Model), Status.DisplayMode)
            End If
        Next
        _status.Text = String.Join("   |   ", texts)
    End Sub

    ''' <summary>Windows other than the main one hide when closed, and show again on request.</summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' A user close of any window but the main one is cancelled and the window hidden, so it
        ' keeps its state; other close reasons, and the main window, proceed.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not TypeOf Model Is MainPanel Then
            e.Cancel = True
            Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub

End Class

''' <summary>The session's and the homework browser's window: a page view, and the browser's lists.</summary>
Public Class PageWindow
    Inherits ViewWindow

    Private ReadOnly _homework As New ListBox With {.Dock = DockStyle.Left, .Width = 140}
    Private ReadOnly _exams As New ListBox With {.Dock = DockStyle.Left, .Width = 140}
    ''' <summary>
    ''' Set while ShowLists rewrites the lists, so the resulting SelectedIndexChanged events are not
    ''' echoed back into the browser.
    ''' </summary>
    Private _syncing As Boolean

    Public Sub New(ByVal model As ViewModelBase)
        MyBase.New(model)
        Dim page As New DocumentSource With {.Dock = DockStyle.Fill}
        Controls.Add(page)
        ' Brought forward so the page docks last and fills the space the docked lists leave; the
        ' order is repeated after the lists are added.
        page.BringToFront()
        AddHandler page.LinkFollowed, AddressOf OnLinkFollowed
        Text = "Explanation"
        If TypeOf model Is InteractiveSession Then DirectCast(model, InteractiveSession).Attach(page)
        Dim browser As ProblemBrowser = TryCast(model, ProblemBrowser)
        If browser Is Nothing Then Return
        Text = "Homework"
        Controls.Add(_exams)
        Controls.Add(_homework)
        _homework.BringToFront()
        _exams.BringToFront()
        page.BringToFront()
        AddHandler _homework.SelectedIndexChanged, Sub() If Not _syncing Then browser.SelectedHomework = CType(_homework.SelectedItem, ProblemBrowser.ListItem)
        AddHandler _exams.SelectedIndexChanged, Sub() If Not _syncing Then browser.SelectedExam = CType(_exams.SelectedItem, ProblemBrowser.ListItem)
        AddHandler browser.PropertyChanged, Sub() OnUiThread(AddressOf ShowLists)
        browser.AttachDocument(page)
    End Sub

    ''' <summary>
    ''' A followed link: the session explains the formula of an about:blank#formula link, the
    ''' browser opens a link that it allows in its page.
    ''' </summary>
    Private Sub OnLinkFollowed(ByVal sender As Object, ByVal address As Uri)
        Dim formulaLink As String = TextTable.DecodeAt41844Len22() & "#"
        ' formulaLink is a TextTable prefix followed by #; the rest of such a link is URL-decoded
        ' and evaluated by the session, and any other link the models refuse does nothing.
        If TypeOf Model Is InteractiveSession AndAlso address.OriginalString.StartsWith(formulaLink) Then
            DirectCast(Model, InteractiveSession).EvaluateCode(WebUtility.UrlDecode(address.OriginalString.Substring(formulaLink.Length)))
        ElseIf TypeOf Model Is ProblemBrowser AndAlso DirectCast(Model, ProblemBrowser).IsAllowedLink(address) Then
            DirectCast(sender, DocumentSource).Address = address
        End If
    End Sub

    ''' <summary>The homework and exam lists follow the browser's lists and selection.</summary>
    Private Sub ShowLists()
        Dim browser As ProblemBrowser = DirectCast(Model, ProblemBrowser)
        _syncing = True
        ' Each list is refilled only when its items differ from the browser's, so an unchanged
        ' list keeps its items; the selection is then set from the browser.
        For Each pair In {Tuple.Create(_homework, browser.HomeworkItems, browser.SelectedHomework), Tuple.Create(_exams, browser.ExamItems, browser.SelectedExam)}
            If Not pair.Item1.Items.Cast(Of Object).SequenceEqual(pair.Item2) Then
                pair.Item1.Items.Clear()
                pair.Item1.Items.AddRange(pair.Item2.ToArray())
            End If
            pair.Item1.SelectedItem = pair.Item3
        Next
        _syncing = False
    End Sub

End Class
