''' <summary>
''' Supplies a Keyword that Dialect.Create matches, plus an Alias; Translate stays the base version
''' and returns an empty list.
''' </summary>
Public Class CnfDialect
    Inherits Dialect

    Public Overrides ReadOnly Property Keyword As String
        Get
            Return TextTable.ReadText020()
        End Get
    End Property

    Public Overrides ReadOnly Property [Alias] As String
        Get
            Return TextTable.ReadText019()
        End Get
    End Property

End Class
