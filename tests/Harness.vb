<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One controller for the test run, as the program makes it, and the answers a window would
''' give to its message boxes and input dialogs.
''' </summary>
Public Class Harness
    Public Shared ReadOnly Controller As ApplicationContext
    Public Shared ReadOnly Messages As New List(Of MessageNotifier)
    Public Shared ReadOnly Dialogs As New List(Of DialogRequest)
    Public Shared ReadOnly Posted As New List(Of Object())
    ''' <summary>Dialog answers in order; Nothing declines.</summary>
    Public Shared ReadOnly Answers As New Queue(Of String)
    Public Shared Reply As MessageNotifier.MessageStatus = MessageNotifier.MessageStatus.Ok

    ''' <summary>The page view that the session's window attaches to the session.</summary>
    Public Shared ReadOnly Page As DocumentSource

    Shared Sub New()
        ' No window runs a message loop here, so awaits must not return to a forms context.
        WindowsFormsSynchronizationContext.AutoInstall = False
        Controller = New ApplicationContext()
        Page = Controller.GetWindow(Controller.Session).Controls.OfType(Of DocumentSource).Single()
        StartStubServer()
        UpdateSettings.TrackStatistics = False
        UpdateSettings.PlainSymbols = False
        UpdateSettings.ColonQuantifiers = False
        UpdateSettings.DoubleArrows = False
        AddHandler MessageNotifier.MessageDisplayRequested, Sub(sender, notifier)
                                                                SyncLock Messages
                                                                    Messages.Add(notifier)
                                                                End SyncLock
                                                                notifier.Result = Reply
                                                            End Sub
        AddHandler DialogRequest.DialogDisplayRequested, Sub(sender, request)
                                                             Dialogs.Add(request)
                                                             Dim answer As String = If(Answers.Count > 0, Answers.Dequeue(), Nothing)
                                                             request.Result.Answer = answer
                                                             request.Result.Choice = If(answer Is Nothing, DialogRequest.DialogChoice.Decline, DialogRequest.DialogChoice.Accept)
                                                         End Sub
        AddHandler ViewModelBase.ControllerMessagePosted, Sub(sender, values) Posted.Add(values)
    End Sub

    ''' <summary>Starts the stub server of the homework site and the feed unless it runs already.</summary>
    Private Shared Sub StartStubServer()
        Try
            Call New Net.WebClient().DownloadString(UpdateSettings.FeedUrl & "version.xml")
        Catch ex As Net.WebException
            Dim server As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/StubServer/bin/Debug/net48/StubServer.exe")
            Dim address As String = New Uri(UpdateSettings.FeedUrl).GetLeftPart(UriPartial.Authority) & "/"
            Dim stub As Process = Process.Start(New ProcessStartInfo("mono", """" & server & """ " & address) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            stub.StandardOutput.ReadLine()
            ' The stub logs every request: its output is read on, so it never waits on a full pipe.
            stub.StandardOutput.ReadToEndAsync()
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() stub.Kill()
        End Try
    End Sub

    ''' <summary>Clears what earlier tests left and queues the dialog answers of this one.</summary>
    Public Shared Sub Start(ParamArray answers As String())
        SyncLock Messages
            Messages.Clear()
        End SyncLock
        Dialogs.Clear()
        Posted.Clear()
        Harness.Answers.Clear()
        For Each answer As String In answers
            Harness.Answers.Enqueue(answer)
        Next
        Reply = MessageNotifier.MessageStatus.Ok
    End Sub

    ''' <summary>Waits until the condition holds (the view models' async subs run on).</summary>
    Public Shared Async Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Task
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > until Then Throw New TimeoutException()
            Await Task.Delay(50)
        Loop
    End Function

    Public Shared Function LastMessage() As String
        SyncLock Messages
            Return If(Messages.Count = 0, Nothing, Messages.Last().Message)
        End SyncLock
    End Function

    ''' <summary>The main window's three boxes, as the window hands them to the workbench.</summary>
    Public Shared Function Workbench(ByVal statements As String, Optional ByVal premises As String = "", Optional ByVal conclusion As String = "") As MainPanel
        Dim panel As MainPanel = Controller.Workbench
        If panel.BaseDocument Is Nothing Then
            panel.BaseDocument = New ContentModel()
            panel.LeftDocument = New ContentModel()
            panel.RightDocument = New ContentModel()
        End If
        panel.BaseDocument.Text = statements
        panel.LeftDocument.Text = premises
        panel.RightDocument.Text = conclusion
        panel.Document = panel.BaseDocument
        Return panel
    End Function
End Class
