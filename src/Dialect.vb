''' <summary>
''' Base for the dialect types: each subclass exposes a Keyword and an Alias, and Create turns a
''' descriptor string into a new instance by comparing the string with each subclass's Keyword.
''' </summary>
Public MustInherit Class Dialect

    Public MustOverride ReadOnly Property Keyword As String

    Public MustOverride ReadOnly Property [Alias] As String

    ''' <summary>
    ''' Subclasses that do not override this perform no translation, so callers get an empty list.
    ''' </summary>
    Public Overridable Function Translate(ByVal term As String, ParamArray variables() As String) As List(Of String)

        Return New List(Of String)

    End Function

    Public Shared Function Create(ByVal TypeDescriptor As String) As Dialect

        ' Each case builds a throwaway instance only to read its Keyword. Cases are tried from top
        ' to bottom, so if two Keywords were equal the earlier type would win. A descriptor that
        ' matches none raises ParseException.
        Select Case TypeDescriptor

            Case (New CnfDialect).Keyword
                Return New CnfDialect

            Case (New TptpDialect).Keyword
                Return New TptpDialect

            Case (New DfgDialect).Keyword
                Return New DfgDialect

            Case (New DirectDialect).Keyword
                Return New DirectDialect

            Case (New FileBackedDialect).Keyword
                Return New FileBackedDialect

            Case (New LispDialect).Keyword
                Return New LispDialect

            Case (New LinkParser).Keyword
                Return New LinkParser

            Case (New ValueResolver).Keyword
                Return New ValueResolver

            Case (New DeductionValidator).Keyword
                Return New DeductionValidator

            Case Else
                Throw New ParseException(TextTable.ReadText021())

        End Select

    End Function

End Class
