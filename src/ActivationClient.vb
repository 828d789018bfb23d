Imports System.Net

Public Class ActivationClient

    ''' <summary>
    ''' Raised by ResetState and by every outcome of ActivateAsync, including each failure just
    ''' before its VersionException is thrown. The sender is always a fresh Object, not the class.
    ''' </summary>
    Public Shared Event Updated As EventHandler

    Private Shared _isResolved As Boolean = False
    Private Shared _activationKey As String = String.Empty
    Private Shared _activationMessage As String = String.Empty
    Private Shared _errorText As String = String.Empty
    Private Shared _state As ActivationState = ActivationState.Idle
    Private Shared _machineId As String = String.Empty
    ''' <summary>
    ''' One shared WebClient serves every activation request. CancelRequest acts on whatever upload
    ''' it is running, and the ContentType header set on it stays in place between calls.
    ''' </summary>
    Private Shared client As New WebClient()

    Public Shared ReadOnly Property IsResolved As Boolean
        Get
            Return _isResolved
        End Get
    End Property

    Public Shared ReadOnly Property ActivationKey As String
        Get
            Return _activationKey
        End Get
    End Property

    Public Shared ReadOnly Property ActivationMessage As String
        Get
            Return _activationMessage
        End Get
    End Property

    Public Shared ReadOnly Property ErrorText As String
        Get
            Return _errorText
        End Get
    End Property

    Public Shared ReadOnly Property State As ActivationState
        Get
            Return _state
        End Get
    End Property

    Friend Shared ReadOnly Property MachineId As String
        Get
            Return _machineId
        End Get
    End Property

    ''' <summary>
    ''' Runs once, before the first use of any shared member, and appends decoded text to
    ''' CryptoHelper's CipherKey and CipherIv, so those values change as soon as this class is
    ''' touched.
    ''' </summary>
    Shared Sub New()
        CryptoHelper.CipherKey &= TextTable.DecodeText32()
        CryptoHelper.CipherIv &= TextTable.DecodeText33()
    End Sub

    ''' <summary>
    ''' Returns every shared field to Idle or empty, then notifies listeners so bound views can
    ''' refresh.
    ''' </summary>
    Public Shared Sub ResetState()
        _activationKey = String.Empty
        _machineId = String.Empty
        _state = ActivationState.Idle
        _isResolved = False
        _activationMessage = String.Empty
        _errorText = String.Empty
        RaiseEvent Updated(New Object(), New EventArgs())
    End Sub

    ''' <summary>
    ''' The stored machine id counts as verified when its SHA-1 hex digest equals a decoded constant
    ''' string.
    ''' </summary>
    Private Shared Function IsMachineVerified() As Boolean
        Return CryptoHelper.ComputeSha1Hex(_machineId) = TextTable.DecodeText31()
    End Function

    Public Shared Sub CancelRequest()
        client.CancelAsync()
    End Sub

    ''' <summary>
    ''' The argument is ignored, and all state lives in shared members.
    ''' </summary>
    Public Sub New(argument As Integer)
    End Sub

    ''' <summary>
    ''' Stores the trimmed key and id, sets Pending, posts the request and sorts the trimmed reply
    ''' into outcomes. A Nothing key or id throws at Trim after _isResolved has already been
    ''' cleared.
    ''' </summary>
    Public Shared Async Function ActivateAsync(key As String, machineIdentifier As String) As Task

        _isResolved = False
        key = key.Trim()
        machineIdentifier = machineIdentifier.Trim()
        ' Both values were already trimmed above, so these Trim calls change nothing.
        _activationKey = key.Trim()
        _machineId = machineIdentifier.Trim()
        _state = ActivationState.Pending

        ' Gegevens voor de aanvraag samenstellen
        Dim postGegevens As String = TextTable.DecodeAt13528Len14() & key & TextTable.DecodeAt16712Len20() & machineIdentifier & TextTable.DecodeAt16174Len20() & UpdateSettings.ClientId
        Dim adres As String = UpdateSettings.FeedUrl & TextTable.DecodeAt15702Len46()

        Dim antwoord As String
        Try
            client.Headers(HttpRequestHeader.ContentType) = TextTable.DecodeAt14956Len66()
            ' On any request failure the original exception is dropped. Callers get a fixed
            ' message in a VersionException after Updated fires.
            antwoord = Await client.UploadStringTaskAsync(adres, postGegevens)
        Catch ex As Exception
            antwoord = TextTable.DecodeAt44734Len64()
            RaiseEvent Updated(New Object(), New EventArgs())
            Throw New VersionException(antwoord)
        End Try

        antwoord = antwoord.Trim()

        ' The checks run in order and the first match wins. A reply matching both the prefix and a
        ' later marker takes this branch.
        If antwoord.StartsWith(TextTable.DecodeAt10796Len6()) Then
            _isResolved = True
            _errorText = String.Empty
            ' Drops the first three characters of the reply and removes every occurrence of a
            ' decoded fragment to form the message.
            _activationMessage = antwoord.Substring(3).Replace(TextTable.DecodeAt10710Len14(), String.Empty)
            RaiseEvent Updated(New Object(), New EventArgs())
        ElseIf antwoord.Contains(TextTable.DecodeAt10462Len12()) Then
            _isResolved = True
            _errorText = String.Empty
            ' Keeps the text after the first marker up to the first period. For example, "xx" +
            ' marker + "Abc.def" yields "Abc".
            _activationMessage = antwoord.Split(New String() {TextTable.DecodeAt10462Len12()}, StringSplitOptions.None)(1).Split("."c)(0)
            ' Only this branch can set Verified, and only when the hash matches. Otherwise the
            ' state stays Pending even though the request is resolved.
            If IsMachineVerified() Then
                _state = ActivationState.Verified
            End If
            RaiseEvent Updated(New Object(), New EventArgs())
        ElseIf antwoord.Contains(TextTable.DecodeAt9816Len28()) Then
            RaiseEvent Updated(New Object(), New EventArgs())
            Throw New VersionException(TextTable.DecodeAt9798Len68())
        ElseIf antwoord.Contains(TextTable.DecodeAt7936Len60()) Then
            RaiseEvent Updated(New Object(), New EventArgs())
            Throw New VersionException(TextTable.DecodeAt41234Len76())
        ElseIf antwoord.ToLower().Contains(TextTable.DecodeAt5418Len54()) Then
            RaiseEvent Updated(New Object(), New EventArgs())
            Throw New VersionException(TextTable.DecodeAt44734Len64())
        Else
            ' An unrecognised reply becomes the exception message itself.
            RaiseEvent Updated(New Object(), New EventArgs())
            Throw New VersionException(antwoord)
        End If

    End Function

    Public Enum ActivationState As Integer
        Idle = 0
        Pending = 1
        Verified = 2
    End Enum

End Class
