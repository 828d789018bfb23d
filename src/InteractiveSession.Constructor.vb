' Subscribes the new session to shared events: translator busy changes set IsBusy, and
' tuple-editor or workspace edits can mark a matching run as edited.
Partial Public Class InteractiveSession
    Inherits ViewModelBase

#Region "Constructor"

    Public Sub New(ByVal context As ApplicationContext)
        MyBase.New(context)
        AddHandler WikiTranslator.BusyChanged, AddressOf Controller_BusyChanged
        AddHandler TupleEditorViewModel.Editing, AddressOf _ReactToTupleEditing
        AddHandler LocalWorkspace.Editing, AddressOf _ReactToWorldEditing
    End Sub

#End Region

End Class
