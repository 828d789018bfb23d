Imports LogicPaletStd

Public Class StoragePaths

    Public Shared ReadOnly AppDirectoryName As String = TextTable.DecodeText48()
    Public Shared ReadOnly SetupNotice As String = TextTable.DecodeText49() & Environment.NewLine & TextTable.DecodeText50()
    Public Shared ReadOnly ConfigFileName As String = TextTable.DecodeText51()

    ''' <summary>
    ''' A new nine-element array is built on each read, so callers can change it freely. The
    ''' DecodeAt6Len2 entry appears twice, at the second and sixth positions.
    ''' </summary>
    Public Shared ReadOnly Property DefaultEntries As String()
        Get

            Dim result As New List(Of String)

            result.AddRange(New String() {TextTable.DecodeText41(), TextTable.DecodeAt6Len2(), TextTable.DecodeText42(), TextTable.DecodeText43(), TextTable.DecodeText44(), TextTable.DecodeAt6Len2()})
            result.AddRange(New String() {TextTable.DecodeText45(), TextTable.DecodeText46(), TextTable.DecodeText47()})

            Return result.ToArray

        End Get
    End Property

    ''' <summary>
    ''' Platforms are tested in order Windows, Mac, Linux. The prefix is concatenated directly with
    ''' no separator added. An unknown platform returns the bare name, which resolves against the
    ''' working directory.
    ''' </summary>
    Public Shared Function GetStoragePath() As String

        If OSInfo.IsWindows Then

            Return TextTable.DecodeText39() & AppDirectoryName

        ElseIf OSInfo.IsMac Then

            Return TextTable.DecodeText40() & AppDirectoryName

        ElseIf OSInfo.IsLinux Then

            Return TextTable.ReadText063() & AppDirectoryName

        Else

            Return AppDirectoryName

        End If

    End Function

End Class
