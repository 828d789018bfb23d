''' <summary>
''' Represents a numbered palette entry that holds a name, a dialect and operand items, and builds
''' its own label and node kind from them. Each setter that changes the number, the mark or the
''' check state rebuilds the label, so the label follows the current fields. Refresh recomputes the
''' label and the kind together.
''' </summary>
Public Class CheckItem
    Inherits PaletteNode

#Region "Fields"
    Public Shared CheckSymbol As Char = "☑"c
    Public ReadOnly Name As String
    Public ReadOnly [Operator] As Dialect
    Public ReadOnly Operands() As IPaletteItem
    Private _choiceIndex As Integer = 0

    Private _markedChecked As Boolean

    Private _isMarked As Boolean

#End Region
#Region "Properties"
    Public Property Number As Integer
        Get
            Return _choiceIndex
        End Get
        Set(value As Integer)
            _choiceIndex = value

            SetLabelString()

        End Set
    End Property


    Public Property IsChecked As Boolean
        Get
            Return _markedChecked
        End Get
        Set(value As Boolean)
            _markedChecked = value
            UpdateKind()
            ' The checked state appears in the label only when statistics are tracked, so the
            ' label is rebuilt only in that case. The kind is updated every time.
            If UpdateSettings.TrackStatistics Then SetLabelString()
        End Set
    End Property
    Public Property IsMarked As Boolean
        Get
            Return _isMarked
        End Get
        Set(value As Boolean)
            _isMarked = value

            SetLabelString()
        End Set
    End Property

#End Region

#Region "Constructors"

    Public Sub New(ByVal name As String, ByVal dialect As Dialect, ByVal ParamArray operands As IPaletteItem())

        Me.Name = name
        Me.[Operator] = dialect
        Me.Operands = operands
        Me._markedChecked = False
        ' For this dialect the given name is replaced by a fixed text-table string. The label
        ' built later for this dialect does not use Name at all.
        If TypeOf dialect Is LispDialect Then
            Me.Name = TextTable.ReadText005()
        End If

        ' This runs while _choiceIndex is still 0. Callers that set Number afterwards, as
        ' CreateItem does, cause a second label build.
        Refresh()
    End Sub

#End Region


    Private Sub SetLabelString()
        Dim f As String = TextTable.ReadText074() & _choiceIndex.ToString() & TextTable.DecodeAt1202Len4() & Name & TextTable.ReadText075() & [Operator].[Alias]
        ' Branch order matters. The first branch expects Operands(0) to be a LabelItem. The second
        ' replaces the prefix built above and needs at least two CheckItem operands. The last
        ' lists every operand's number: operands numbered 3 and 5 give the opening fragment, 3,
        ' the separator, 5, then the closing fragment.
        If TypeOf [Operator] Is DfgDialect Then
            f = f & TextTable.DecodeAt6Len2() & DirectCast(Operands(0), LabelItem).Text
        ElseIf TypeOf [Operator] Is LispDialect Then
            f = [Operator].[Alias] & TextTable.DecodeAt1202Len4() & CStr(DirectCast(Operands(0), CheckItem)._choiceIndex) & TextTable.ReadText076() & CStr(DirectCast(Operands(1), CheckItem)._choiceIndex)
        ElseIf Operands.Length = 0 Then
        Else
            f = f & TextTable.ReadText077() & CStr(DirectCast(Operands(0), CheckItem)._choiceIndex)
            For i As Integer = 1 To Operands.Length - 1
                f = f & TextTable.ReadText076() & CStr(DirectCast(Operands(i), CheckItem)._choiceIndex)
            Next
            f &= TextTable.DecodeAt648Len2()
        End If
        If IsMarked Then
            f = CStr(CheckSymbol) & TextTable.DecodeAt6Len2() & f
        End If
        If UpdateSettings.TrackStatistics Then
            f = f & TextTable.ReadText070() & If(IsMarked, TextTable.ReadText078(), String.Empty) & If(IsChecked, TextTable.ReadText079(), String.Empty)
        End If

        SetLabel(f)
    End Sub

    Private Sub UpdateKind()
        If TypeOf [Operator] Is LispDialect Then
            SetKind(NodeKind.Composite)
        Else
            SetKind(NodeKind.Normal)
        End If
        ' Checked overrides whichever dialect-based kind was chosen just above.
        If IsChecked Then
            SetKind(NodeKind.Checked)
        End If
    End Sub

    Public Sub Refresh()
        SetLabelString()
        UpdateKind()
    End Sub

End Class
