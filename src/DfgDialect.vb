''' <summary>
''' Supplies a Keyword that Dialect.Create matches, plus an Alias; Translate stays the base version
''' and returns an empty list.
''' </summary>
Public Class DfgDialect
    Inherits Dialect

    Public Overrides ReadOnly Property Keyword As String
        Get
            Return TextTable.ReadText016()
        End Get
    End Property

    Public Overrides ReadOnly Property [Alias] As String
        Get
            Return TextTable.ReadText015()
        End Get
    End Property

End Class
