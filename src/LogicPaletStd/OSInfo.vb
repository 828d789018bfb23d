' Detects the operating system once, in the shared constructor, and exposes the result through
' read-only shared properties. The platform checks run Windows, then macOS, then Linux, so at most
' one flag is set. On Linux, release files are probed in a fixed order, and the first file that
' exists decides the distribution and version through ReadOSInfoFromFile, which uses
' GetNameValueCollection for key=value content. On any other platform all flags stay False, the
' distribution stays Unknown and the version stays Nothing.
Imports App.Editor
Namespace Global.LogicPaletStd
    Public Class OSInfo

#Region "Fields"
        Private Shared pIsWindows As Boolean = False
        Private Shared pIsMac As Boolean = False
        Private Shared pIsLinux As Boolean = False
        Private Shared pOSVersion As Version = Nothing
        ''' <summary>
        ''' On Linux this stays Unknown when no probed file exists, or when the first matching file
        ''' lacks both distribution markers.
        ''' </summary>
        Private Shared pLinuxDistribution As EnumDistribution = EnumDistribution.Unknown

#End Region

#Region "Properties"
        Public Shared ReadOnly Property IsWindows As Boolean
            Get
                Return pIsWindows
            End Get
        End Property
        Public Shared ReadOnly Property IsMac As Boolean
            Get
                Return pIsMac
            End Get
        End Property
        Public Shared ReadOnly Property IsLinux As Boolean
            Get
                Return pIsLinux
            End Get
        End Property
        Public Shared ReadOnly Property OSVersion As Version
            Get
                Return pOSVersion
            End Get
        End Property
        Public Shared ReadOnly Property LinuxDistribution As EnumDistribution
            Get
                Return pLinuxDistribution
            End Get
        End Property
#End Region

#Region "Methods"
        Shared Sub New()
            If Runtime.InteropServices.RuntimeInformation.IsOSPlatform(Runtime.InteropServices.OSPlatform.Windows) Then
                pIsWindows = True
            ElseIf Runtime.InteropServices.RuntimeInformation.IsOSPlatform(Runtime.InteropServices.OSPlatform.OSX) Then
                pIsMac = True
            ElseIf Runtime.InteropServices.RuntimeInformation.IsOSPlatform(Runtime.InteropServices.OSPlatform.Linux) Then
                pIsLinux = True
            End If

            If IsWindows Then
                pLinuxDistribution = EnumDistribution.NotApplicable
                ' Version.TryParse sets pOSVersion to Nothing when the stripped description does
                ' not parse.
                Version.TryParse(Runtime.InteropServices.RuntimeInformation.OSDescription.Replace(TextTable.ReadText067(), "").Replace(TextTable.ReadText068(), ""), pOSVersion)
            ElseIf IsMac Then
                pLinuxDistribution = EnumDistribution.NotApplicable
                pOSVersion = Nothing
            ElseIf IsLinux Then
                ' Each call returns False only when its file is missing, so the first file that
                ' exists ends the search, even if it cannot be read or parsed.
                If ReadOSInfoFromFile(TextTable.ReadText052()) Then Exit Sub
                If ReadOSInfoFromFile(TextTable.ReadText053()) Then Exit Sub
                If ReadOSInfoFromFile(TextTable.ReadText054()) Then Exit Sub
                If ReadOSInfoFromFile(TextTable.ReadText055()) Then Exit Sub
                If ReadOSInfoFromFile(TextTable.ReadText056()) Then Exit Sub
                ReadOSInfoFromFile(TextTable.ReadText057())
            End If
        End Sub


        Private Shared Function ReadOSInfoFromFile(ByVal filePath As String) As Boolean
            If Not System.IO.File.Exists(filePath) Then Return False
            Dim content As String = String.Empty
            Dim name As String = TextTable.ReadText051()
            Dim versionText As String = String.Empty

            Try
                ' A read failure is swallowed and leaves content empty. The method still returns
                ' True, so no later candidate file is tried.
                content = IO.File.ReadAllText(filePath)
            Catch ex As Exception
            End Try

            ' The cases compare against the same text-table paths that the constructor passes in,
            ' so each probed file reaches its own branch.
            Select Case filePath
                Case TextTable.ReadText052()
                    If content.Contains(TextTable.ReadText058()) Then
                        pLinuxDistribution = EnumDistribution.Ubuntu
                    ElseIf content.Contains(TextTable.ReadText059()) Then
                        pLinuxDistribution = EnumDistribution.LinuxMint
                    End If
                    Try
                        ' GetValues returns Nothing for a missing key, so indexing it throws and
                        ' versionText stays empty. When a key is repeated, its first value is
                        ' used.
                        versionText = GetNameValueCollection(content).GetValues(name)(0)
                    Catch ex As Exception
                    End Try
                Case TextTable.ReadText053(), TextTable.ReadText054()
                    pLinuxDistribution = EnumDistribution.Debian
                    versionText = content
                Case TextTable.ReadText055()
                    pLinuxDistribution = EnumDistribution.Fedora
                    ' After lowercasing and removing two fragments, only the text before the first
                    ' opening parenthesis is kept.
                    versionText = content.ToLower.Replace(TextTable.ReadText060(), "").Replace(TextTable.ReadText061(), "").Split("("c)(0)
                Case TextTable.ReadText056()
                    pLinuxDistribution = EnumDistribution.CentOS
                    versionText = content.Replace(TextTable.ReadText062(), "").Replace(TextTable.ReadText063(), "").Replace(TextTable.ReadText061(), "").Replace(TextTable.ReadText064(), "")
                Case TextTable.ReadText057()
                    pLinuxDistribution = EnumDistribution.Suse
                    If content.Contains(TextTable.ReadText065()) Then pLinuxDistribution = EnumDistribution.OpenSuse
                    Try
                        ' Takes the text between the first and second equals sign. Content with no
                        ' equals sign throws here and leaves versionText empty.
                        versionText = content.Split("="c)(1)
                    Catch ex As Exception
                    End Try
            End Select

            versionText = versionText.Trim
            ' Text that lacks this fragment gets a suffix appended before parsing. If parsing
            ' still fails, pOSVersion becomes Nothing.
            If Not versionText.Contains(TextTable.DecodeAt42Len2()) Then versionText += TextTable.ReadText066()
            Version.TryParse(versionText, pOSVersion)

            Return True
        End Function

        Public Shared Function GetNameValueCollection(ByVal str As String) As Specialized.NameValueCollection
            Dim values As New Specialized.NameValueCollection
            ' Both separators split the text into entries, and blank entries are dropped. Only
            ' entries that contain the marker fragment are kept, and each is split on the equals
            ' sign into a trimmed name and value.
            For Each item As String In str.Split(New String() {TextTable.ReadText048(), TextTable.ReadText049()}, StringSplitOptions.RemoveEmptyEntries)
                If item.Contains(TextTable.ReadText050()) Then
                    ' NameValueCollection.Add appends to an existing key rather than replacing it,
                    ' so a repeated key collects several values.
                    values.Add(item.Split("="c)(0).Trim, item.Split("="c)(1).Trim)
                End If
            Next
            Return values
        End Function

#End Region

#Region "Enums"
        Public Enum EnumDistribution
            ''' <summary>
            ''' Used for Windows and macOS, where no distribution files are probed.
            ''' </summary>
            NotApplicable
            Unknown
            Debian
            Ubuntu
            LinuxMint
            Fedora
            CentOS
            OpenSuse
            Suse
        End Enum

#End Region

    End Class
End Namespace
