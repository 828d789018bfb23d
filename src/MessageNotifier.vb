''' <summary>
''' Carries a request to show a message box from code that has no direct access to the user
''' interface. Show and ShowAsync build an instance and raise the shared MessageDisplayRequested
''' event with it as the event argument. A subscribed handler displays the message and writes the
''' user's choice into Result, which ShowAsync polls.
''' </summary>
Public NotInheritable Class MessageNotifier
    Public Enum MessageStatus
        None
        Ok
        Cancel
        Abort
        Retry
        Ignore
        Yes
        No
    End Enum
    Public Enum MessageSeverity
        Info
        Warning
        [Error]
        Question
    End Enum

    Public Enum MessageButtons
        Ok
        OkCancel
        AbortRetryIgnore
        YesNoCancel
        YesNo
        OkCopy
        Help
    End Enum


    Public Shared Event MessageDisplayRequested As EventHandler(Of MessageNotifier)


    Public Shared Sub Show(ByVal owner As ApplicationContext, ByVal text As String, Optional ByVal title As String = "", Optional ByVal level As MessageSeverity = MessageSeverity.Info, Optional ByVal buttonSet As MessageButtons = MessageButtons.OkCancel, Optional ByVal extra As ContentModel = Nothing)
        Dim notifier As New MessageNotifier(owner, text, title, level, buttonSet, extra)
        ' Fire-and-forget: any Result a handler sets is never read here, and with no subscribers
        ' nothing happens.
        RaiseEvent MessageDisplayRequested(Nothing, notifier)
    End Sub
    Public Shared Async Function ShowAsync(ByVal owner As ApplicationContext, ByVal text As String, Optional ByVal title As String = "", Optional ByVal level As MessageSeverity = MessageSeverity.Info, Optional ByVal buttonSet As MessageButtons = MessageButtons.OkCancel, Optional ByVal extra As ContentModel = Nothing) As Task(Of MessageStatus)
        If owner Is Nothing Then Throw New ArgumentNullException(TextTable.DecodeAt28936Len10(), TextTable.DecodeAt32878Len174())

        Dim notifier As New MessageNotifier(owner, text, title, level, buttonSet, extra)
        RaiseEvent MessageDisplayRequested(Nothing, notifier)
        ' Polls every 100 ms. The task completes only after some handler sets Result, so it stays
        ' pending if no subscriber answers.
        While Not notifier.Result.HasValue
            Await Task.Delay(100)
        End While
        Return notifier.Result.Value
    End Function

    '-----------------------------------------------------------------------------------------------------------

    Public ReadOnly Origin As ApplicationContext = Nothing
    Public ReadOnly Message As String = String.Empty
    Public ReadOnly Caption As String = String.Empty
    Public ReadOnly Severity As MessageSeverity
    Public ReadOnly Buttons As MessageButtons
    ''' <summary>
    ''' The one mutable field. Nothing means there is no answer yet, and a handler assigns it to let
    ''' ShowAsync finish.
    ''' </summary>
    Public Result As MessageStatus? = Nothing
    Public ReadOnly Attachment As ContentModel = Nothing

    ''' <summary>
    ''' The constructor is private, so instances come only from Show and ShowAsync.
    ''' </summary>
    Private Sub New(ByVal owner As ApplicationContext, ByVal text As String, ByVal title As String, ByVal level As MessageSeverity, ByVal buttonSet As MessageButtons, Optional ByVal extra As ContentModel = Nothing)
        Me.Origin = owner
        Me.Message = text
        Me.Caption = title
        Me.Severity = level
        Me.Buttons = buttonSet
        Me.Result = Nothing
        Me.Attachment = extra
    End Sub
End Class
