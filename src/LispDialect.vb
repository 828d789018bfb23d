''' <summary>
''' Supplies a Keyword that Dialect.Create matches, plus an Alias; Translate stays the base version
''' and returns an empty list.
''' </summary>
Public Class LispDialect
    Inherits Dialect

    Public Overrides ReadOnly Property Keyword As String
        Get
            Return TextTable.ReadText006()
        End Get
    End Property

    Public Overrides ReadOnly Property [Alias] As String
        Get
            Return TextTable.ReadText005()
        End Get
    End Property

End Class
