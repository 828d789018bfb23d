' Base for the application's view models. Each constructor requires a context and registers the
' first instance of each concrete type in a shared dictionary, which GetInstance reads so view
' models can find one another. Shared events pass requests to show a view and posted messages to
' any listener, with either an instance or a Type as sender. Commands are forwarded to the
' context.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public MustInherit Class ViewModelBase
    Implements INotifyPropertyChanged

#Region "Serivce Request Handlers"
    Public Shared Event ShowViewRequested As EventHandler
    Public Shared Event ControllerMessagePosted As EventHandler(Of Object())
#End Region

#Region "MVC Properties"
    ''' <summary>
    ''' Keyed by runtime type. A second instance of the same type is not registered, so GetInstance
    ''' keeps returning the first.
    ''' </summary>
    Private Shared _ViewModels As New Dictionary(Of Type, ViewModelBase)
    Public ReadOnly Context As ApplicationContext
    Public MustOverride Property Document As ContentModel
    Public MustOverride Sub Activate()

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Constructor"

    Public Sub New(ByVal Controller As ApplicationContext)

        If Controller Is Nothing Then Throw New ArgumentNullException(TextTable.ReadText086(), TextTable.ReadText087())
        Me.Context = Controller

        If Not _ViewModels.Keys.Contains(Me.GetType) Then _ViewModels.Add(Me.GetType, Me)

    End Sub

#End Region

#Region "Functions"

    Public Shared Function GetInstance(Of T As ViewModelBase)() As T
        Dim _T As T = Nothing
        ' When nothing of that type was registered, TryGetValue leaves _T at Nothing, and that is
        ' returned.
        _ViewModels.TryGetValue(GetType(T), _T)
        Return _T
    End Function

    Public Sub RaiseShowViewRequested()
        RaiseEvent ShowViewRequested(Me, New EventArgs())
    End Sub

    Public Shared Sub RaiseShowViewRequested(Of T As ViewModelBase)()
        ' The base type itself is skipped, so a raised request names a type derived from
        ' ViewModelBase as its sender.
        If GetType(T) IsNot GetType(ViewModelBase) Then RaiseEvent ShowViewRequested(GetType(T), New EventArgs())
    End Sub

    Public Sub PostMessage(ParamArray ValueSequence As Object())
        RaiseEvent ControllerMessagePosted(Me, ValueSequence)
    End Sub

    Public Shared Sub PostMessage(Of T As ViewModelBase)(ParamArray ValueSequence As Object())
        If GetType(T) IsNot GetType(ViewModelBase) Then RaiseEvent ControllerMessagePosted(GetType(T), ValueSequence)
    End Sub

    Public Function ExecuteCommand(ByVal Command As [Enum], Optional ByVal ParameterCollection As Object() = Nothing) As Object
        Return Me.Context.ExecuteCommand(Command, ParameterCollection)
    End Function

    ''' <summary>
    ''' CallerMemberName fills in the calling member's name when no name is passed.
    ''' </summary>
    Protected Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

    Public Sub ShowInformation()
        MessageNotifier.Show(Me.Context, TextTable.ReadText085(), TextTable.ReadText084(), MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.OkCancel, Me.Document)
    End Sub
    Public Sub ShowWarning()
        MessageNotifier.Show(Me.Context, TextTable.ReadText083(), TextTable.ReadText084(), MessageNotifier.MessageSeverity.Warning, MessageNotifier.MessageButtons.OkCancel, Me.Document)
    End Sub


End Class
