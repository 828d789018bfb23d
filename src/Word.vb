''' <summary>
''' Serves as the base for kinds of words that have a fixed positive length and an optional value,
''' which the Value setter accepts only if it is Nothing or a valid identifier. The constructor
''' turns a length of zero or less into 1, so -3 becomes 1. CreateByKind instantiates each subclass
''' in the assembly with the given length and returns the first one whose Kind matches, and it
''' throws if none matches. Clone relies on that lookup and then copies Value.
''' </summary>
Public MustInherit Class Word
    Private ReadOnly _length As Integer = 1
    Private _value As String = Nothing

    Public MustOverride Function Kind() As String
    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(newValue As String)
            If newValue IsNot Nothing AndAlso Not ExpressionUtil.IsValidIdentifier(newValue) Then
                Throw New VersionConflictException(TextTable.TextAt1858Len108())
            End If
            _value = newValue
        End Set
    End Property
    Public ReadOnly Property Length() As Integer
        Get
            Return _length
        End Get
    End Property

    Public Sub New(length As Integer)
        If length <= 0 Then
            length = 1
        End If
        _length = length
    End Sub

    Public Shared Function CreateByKind(kindName As String, length As Integer) As Word
        For Each candidateType As Type In GetType(Word).Assembly.GetTypes()
            If candidateType.IsSubclassOf(GetType(Word)) Then
                Dim instance As Word = CType(Activator.CreateInstance(candidateType, length), Word)
                If instance.Kind() = kindName Then
                    Return instance
                End If
            End If
        Next
        Throw New VersionConflictException(TextTable.TextAt9882Len54() & kindName)
    End Function

    Public Function Clone() As Word
        Dim copy As Word = CreateByKind(Kind(), Length)
        copy.Value = Value
        Return copy
    End Function
End Class
