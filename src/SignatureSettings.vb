' Holds one signature string, normalizes each value assigned to it, and keeps it as a small XML
' file under the local application data folder. Assigning Signature writes the file at once
' through BuildXmlDocument and SaveToFile. LoadFromFile reads an XML document and passes it to
' ReadXml, which assigns Signature again, so a successful load also rewrites the file.
Imports System.Xml

Public Module SignatureSettings
    Public Const DefaultSignature As String = "P1(*);P2(*);P3(*);P4(*);P5(*);P6(*);T1(*,*,*);R1(*,*);R2(*,*);R3(*,*);R4(*,*);R5(*,*);R6(*,*);T2(*,*,*)"

    Private _signature As String = TextTable.TextAt37606Len206()

    Public Property Signature As String
        Get
            Return _signature
        End Get
        Set(value As String)
            ' A value of Nothing is ignored, so nothing is stored or saved.
            If value IsNot Nothing Then
                value = value.Trim().Trim(";"c).Replace(TextTable.DecodeAt6Len2(), String.Empty)
                Do While value.Contains(TextTable.TextAt44244Len4())
                    value = value.Replace(TextTable.TextAt44244Len4(), TextTable.DecodeAt246Len2())
                Loop
                ' Pads a short value by appending one fixed entry for each entry it lacks compared
                ' with the initial text. For example, 5 entries there and 3 here append two. A
                ' value with as many entries or more is left as is.
                For i As Integer = 1 To TextTable.TextAt37606Len206().Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).Count() - value.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).Count()
                    value &= TextTable.TextAt43912Len8()
                Next
                _signature = value.Trim(";"c)
                SaveToFile()
            End If
        End Set
    End Property

    Public Function BuildXmlDocument() As XmlDocument
        Dim doc As New XmlDocument
        doc.AppendChild(doc.CreateElement(TextTable.TextAt35944Len44()))
        UpdateSettings.AppendElement(doc, TextTable.TextAt42444Len34(), Signature.Trim)
        Return doc
    End Function

    Public Sub SaveToFile()
        Try
            Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & TextTable.TextAt23144Len22()
            IO.Directory.CreateDirectory(folder)
            BuildXmlDocument().Save(folder & TextTable.TextAt35942Len54())
        Catch ex As Exception
            MessageNotifier.Show(Nothing, TextTable.TextAt29878Len62(), TextTable.TextAt13364Len48(), MessageNotifier.MessageSeverity.Error, MessageNotifier.MessageButtons.OK, Nothing)
        End Try
    End Sub

    Public Sub ReadXml(doc As XmlDocument)
        ' Rejects a document whose root name differs. Among the children, only those with the
        ' matching name are read, and the last one assigned wins.
        If doc.DocumentElement.Name <> TextTable.TextAt35944Len44() Then
            Throw New Exception(TextTable.TextAt28342Len66())
        End If

        For Each nd As XmlNode In doc.DocumentElement
            Select Case nd.Name
                Case TextTable.TextAt42444Len34()
                    Signature = nd.InnerText.Trim
            End Select
        Next
    End Sub

    Public Sub LoadFromFile()
        Try
            Dim text As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & TextTable.TextAt35920Len76()
            Dim doc As New XmlDocument
            ' With no resolver set, the load does not fetch external resources. Any failure is
            ' swallowed and the current signature stays.
            doc.XmlResolver = Nothing
            doc.Load(text)
            ReadXml(doc)
        Catch ex As Exception
        End Try
    End Sub
End Module
