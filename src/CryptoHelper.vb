Imports System.Security.Cryptography
Imports System.Text

Friend Class CryptoHelper

    Friend Shared HashSalt As String = TextTable.DecodeText34()

    ''' <summary>
    ''' De sleutel voor de AES encryptie
    ''' </summary>
    Friend Shared CipherKey As String = TextTable.DecodeText35()

    ''' <summary>
    ''' De initialisation vector van de AES encryptie
    ''' </summary>
    Friend Shared CipherIv As String = TextTable.DecodeText36()

    ''' <summary>
    ''' Creëert een SHA1-hash van een gegeven tekst, geeft de hash terug als een string
    ''' </summary>
    Friend Shared Function ComputeSha1Hex(ByVal Tekst As String) As String

        ' Omzetten van de string naar een array van bytes
        Dim data() As Byte = Encoding.UTF8.GetBytes(Tekst)

        ' SHA-1 hash creëren
        Dim hash() As Byte = New SHA1CryptoServiceProvider().ComputeHash(data)

        ' Omvormen tot een string
        Dim Resultaat As String = String.Empty
        For Each b As Byte In hash
            Dim s As String = b.ToString(TextTable.ReadText236())
            If s.Length = 1 Then s = TextTable.DecodeText20() & s
            Resultaat &= s
        Next

        ' Geef het resultaat terug
        Return Resultaat

    End Function

    ''' <summary>
    ''' Versleutelt de gegeven string naar een string met behulp van de AES versleuteling
    ''' </summary>
    Friend Shared Function EncryptText(ByVal Tekst As String) As String

        ' Als de tekst leeg is, niets doen
        If Tekst = String.Empty Then Return String.Empty

        ' De te versleutelen boodschap als array van bytes
        Dim ByteTekst() As Byte = Encoding.UTF8.GetBytes(Tekst)

        ' De AES algoritme creëren en configureren
        Dim AES As New RijndaelManaged() With {
            .Padding = PaddingMode.Zeros
        }

        ' De AES algoritme gebruiken om de cryptor te creëren
        Dim cryptor As ICryptoTransform = AES.CreateEncryptor(Encoding.UTF8.GetBytes(CipherKey), Encoding.UTF8.GetBytes(CipherIv))

        ' De lengte van de ByteTekst nemen
        Dim tekstlengte As Integer = ByteTekst.Length

        ' We creëren een array van bytes met ruimte om de encrypted tekst in te zetten
        Dim mArray(tekstlengte) As Byte

        ' Blokken transformeren
        Dim metTheBlokTransformerEffing As Integer = 0
        While (metTheBlokTransformerEffing < (tekstlengte - 16))

            ' Blok per blok, in de cryptor steken, tekst versleutelen, en in de mArray steken
            cryptor.TransformBlock(ByteTekst, metTheBlokTransformerEffing, 16, mArray, metTheBlokTransformerEffing)

            ' Index verhogen
            metTheBlokTransformerEffing += 16

        End While

        ' mArray heet resizen
        ReDim Preserve mArray(metTheBlokTransformerEffing + 15)

        ' Resterende deel enkrypten
        Dim laatsteBlok() As Byte = cryptor.TransformFinalBlock(ByteTekst, metTheBlokTransformerEffing, tekstlengte - metTheBlokTransformerEffing)

        ' Laatste blok in de mArray steken
        For LaatsteBLokLoopEffing As Integer = 0 To 15

            ' Index berekenen adhv index loop en index teksverwerking
            mArray(metTheBlokTransformerEffing + LaatsteBLokLoopEffing) = laatsteBlok(LaatsteBLokLoopEffing)

        Next

        ' Encrypted tekst omzetten naar een string en teruggeven
        Return Convert.ToBase64String(mArray)

    End Function

    ''' <summary>
    ''' Ontsleutelt de gegeven versleutelde tekst en geeft de oorspronkelijke tekst terug
    ''' </summary>
    Friend Shared Function DecryptText(ByVal Tekst As String) As String

        ' Als de tekst leeg is, niets doen
        If Tekst = String.Empty Then Return String.Empty

        ' De te de-versleutelen boodschap als array van bytes
        Dim ByteTekst() As Byte = Convert.FromBase64String(Tekst)

        ' De AES algoritme creëren en configureren
        Dim AES As New RijndaelManaged() With {
            .Padding = PaddingMode.Zeros
        }

        ' De AES algoritme gebruiken om de cryptor te creëren
        Dim cryptor As ICryptoTransform = AES.CreateDecryptor(Encoding.UTF8.GetBytes(CipherKey), Encoding.UTF8.GetBytes(CipherIv))

        ' De lengte van de ByteTekst nemen
        Dim tekstlengte As Integer = ByteTekst.Length

        ' We creëren een array van bytes met ruimte om de ontsleutelde tekst in te zetten
        Dim mArray(tekstlengte) As Byte

        ' Blokken transformeren
        Dim metTheBlokTransformerEffing As Integer = 0
        While (metTheBlokTransformerEffing < (tekstlengte - 16))

            ' Blok per blok, in de cryptor steken, tekst ontsleutelen, en in de mArray steken
            cryptor.TransformBlock(ByteTekst, metTheBlokTransformerEffing, 16, mArray, metTheBlokTransformerEffing)

            ' Index verhogen
            metTheBlokTransformerEffing += 16

        End While

        ' mArray heet resizen
        ReDim Preserve mArray(metTheBlokTransformerEffing + 15)

        ' Resterende deel ontsleutelen
        Dim laatsteBlok() As Byte = cryptor.TransformFinalBlock(ByteTekst, metTheBlokTransformerEffing, tekstlengte - metTheBlokTransformerEffing)

        ' Laatste blok in de mArray steken
        For LaatsteBLokLoopEffing As Integer = 0 To 15

            ' Index berekenen adhv index loop en index teksverwerking
            mArray(metTheBlokTransformerEffing + LaatsteBLokLoopEffing) = laatsteBlok(LaatsteBLokLoopEffing)

        Next

        ' Ontsleutelde tekst omzetten naar een string en teruggeven
        Return Encoding.UTF8.GetString(mArray).Replace(TextTable.TextAt32128Len2(), String.Empty)

    End Function

End Class
