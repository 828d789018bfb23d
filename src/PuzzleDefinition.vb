' Holds a puzzle's size, from 1 to 9, and three maps from cell name to raw text: given values,
' candidate digit lists and pair constraints. Both constructors validate in the same way. The XML
' constructor reads the three maps and then rebuilds through the dictionary constructor, whose
' name and value checks throw PackageException on any fault. ToXml writes the layout the XML
' constructor reads. Solving and cell-name listing go to a PuzzleSolver built from the current
' maps on each call.
Imports System.Threading

Public Class PuzzleDefinition
    Inherits GridBase

    ''' <summary>
    ''' ParseValue uses _size as its upper bound, so each constructor sets it before any value is
    ''' parsed.
    ''' </summary>
    Private _size As Integer = 1

#Region "Structures"
    Public Function GetSize() As Integer
        Return _size
    End Function

    ''' <summary>
    ''' The maps keep the caller's text unchanged. The constructors parse only to validate, and
    ''' PuzzleSolver parses the text again when it is built.
    ''' </summary>
    Private _givens As New Dictionary(Of String, String)
    Public ReadOnly Property Givens As Dictionary(Of String, String)
        Get
            Return _givens
        End Get
    End Property

    Private _candidates As New Dictionary(Of String, String)
    Public ReadOnly Property Candidates As Dictionary(Of String, String)
        Get
            Return _candidates
        End Get
    End Property

    Private _pairConstraints As New Dictionary(Of String, String)
    Public ReadOnly Property PairConstraints As Dictionary(Of String, String)
        Get
            Return _pairConstraints
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Size comes first because ParseValue compares against it; givens, candidates and pair
    ''' constraints follow. ValidateCellName checks each name against the maps filled so far, so a
    ''' name that appears in two of the inputs throws when the second one is reached.
    ''' </summary>
    Sub New(ByVal i_Size As String, ByVal i_Givens As Dictionary(Of String, String),
              ByVal i_Candidates As Dictionary(Of String, String), ByVal i_PairConstraints As Dictionary(Of String, String))
        Try
            _size = Integer.Parse(i_Size)
        Catch ex As Exception
            Throw New PackageException(TextTable.DecodeText28())
        End Try
        ' Accepting only 1 through 9 keeps every value to a single digit, which ParseCandidates
        ' needs because it reads one character per value.
        If _size <= 0 Then Throw New PackageException(TextTable.DecodeText29())
        If _size >= 10 Then Throw New PackageException(TextTable.DecodeText30())

        For Each cellName In i_Givens.Keys
            ValidateCellName(cellName)
            ParseValue(i_Givens(cellName))

            _givens.Add(cellName, i_Givens(cellName))

        Next

        For Each cellName In i_Candidates.Keys
            ValidateCellName(cellName)
            ParseCandidates(i_Candidates(cellName))

            _candidates.Add(cellName, i_Candidates(cellName))
        Next

        For Each cellName In i_PairConstraints.Keys
            ValidateCellName(cellName)
            ParsePairs(i_PairConstraints(cellName))

            _pairConstraints.Add(cellName, i_PairConstraints(cellName))
        Next
    End Sub

    Sub New(ByVal document As Xml.XmlDocument)
        ' The root element's name must match before anything else is read. A missing size
        ' attribute fails inside the Try, because GetNamedItem returns Nothing.
        If Not document.DocumentElement.Name = TextTable.DecodeAt1578Len18() Then Throw New PackageException(TextTable.DecodeText26())
        _size = 0

        Try
            _size = Integer.Parse(document.DocumentElement.Attributes.GetNamedItem(TextTable.TextAt25282Len8()).Value)
        Catch ex As Exception
            Throw New PackageException(TextTable.DecodeText26())
        End Try
        If _size < 1 Or _size > 9 Then Throw New PackageException(TextTable.DecodeText27())

        _pairConstraints = New Dictionary(Of String, String)
        _candidates = New Dictionary(Of String, String)
        _givens = New Dictionary(Of String, String)

        ' Child nodes with other names are ignored. Names are trimmed and empty names are skipped.
        ' A duplicate name within one kind makes Dictionary.Add throw, and a missing attribute
        ' raises a null reference; both are reported as PackageException.
        For Each xmlNoeud As Xml.XmlNode In document.DocumentElement
            Try
                Select Case xmlNoeud.Name
                    Case TextTable.DecodeText09()
                        Dim cellName = xmlNoeud.Attributes.GetNamedItem(TextTable.TextAt19252Len8()).Value.Trim
                        Dim value = xmlNoeud.Attributes.GetNamedItem(TextTable.DecodeText10()).Value
                        If Not cellName = String.Empty Then _candidates.Add(cellName, value)
                    Case TextTable.DecodeText11()
                        Dim cellName = xmlNoeud.Attributes.GetNamedItem(TextTable.TextAt19252Len8()).Value.Trim
                        Dim value = xmlNoeud.Attributes.GetNamedItem(TextTable.DecodeText12()).Value
                        If Not cellName = String.Empty Then _pairConstraints.Add(cellName, value)
                    Case TextTable.DecodeText13()
                        Dim cellName = xmlNoeud.Attributes.GetNamedItem(TextTable.TextAt19252Len8()).Value.Trim
                        Dim value = xmlNoeud.Attributes.GetNamedItem(TextTable.DecodeText14()).Value.Trim
                        If Not cellName = String.Empty Then _givens.Add(cellName, value)
                End Select
            Catch ex As Exception
                Throw New PackageException(TextTable.DecodeText27())
            End Try
        Next

        ' The loop above only collects entries. This instance, which is then discarded, runs the
        ' full dictionary-constructor validation, so bad identifiers, names repeated across kinds
        ' and out-of-range values are all rejected here with one generic error.
        Try
            Dim check = New PuzzleDefinition(CStr(_size), Givens, Candidates, PairConstraints)
        Catch ex As Exception
            Throw New PackageException(TextTable.DecodeText27())
        End Try

    End Sub

    Public Shared Function FromXmlString(ByVal i_Xml As String) As PuzzleDefinition
        Dim document = New Xml.XmlDocument
        ' With no resolver, LoadXml does not fetch external resources that the XML text refers to.
        document.XmlResolver = Nothing
        document.LoadXml(i_Xml)
        Return New PuzzleDefinition(document)
    End Function

#End Region

#Region "Diapason"

    ''' <summary>
    ''' A name may appear only once across all three maps. During construction this sees only the
    ''' entries added so far.
    ''' </summary>
    Friend Sub ValidateCellName(ByVal cellName As String)
        If Not ExpressionUtil.IsValidIdentifier(cellName) Then Throw New PackageException(TextTable.DecodeText24())
        If _givens.ContainsKey(cellName) Then Throw New PackageException(TextTable.DecodeText25())
        If _candidates.ContainsKey(cellName) Then Throw New PackageException(TextTable.DecodeText25())
        If _pairConstraints.ContainsKey(cellName) Then Throw New PackageException(TextTable.DecodeText25())
    End Sub

    ''' <summary>
    ''' Returns a value in 1 to _size or throws. Blank text, text containing the DecodeText20
    ''' string, non-integers, zero, negatives and values above _size each raise their own error. For
    ''' size 4, "3" gives 3 and "5" throws.
    ''' </summary>
    Friend Function ParseValue(ByVal text As String) As Integer
        If text.Trim = String.Empty Then Throw New PackageException(TextTable.DecodeText19())
        If text.Contains(TextTable.DecodeText20()) Then Throw New PackageException(TextTable.DecodeText21())
        Dim value As Object = 1
        Try
            value = Integer.Parse(text)
        Catch ex As Exception
            Throw New PackageException(TextTable.DecodeText19())
        End Try
        If value = 0 Then Throw New PackageException(TextTable.DecodeText21())
        If value < 0 Then Throw New PackageException(TextTable.DecodeText22())
        If value > _size Then Throw New PackageException(TextTable.DecodeText23())

        Return value
    End Function

    Friend Function ParseCandidates(ByVal text As String) As List(Of Integer)
        ' After RemoveWhitespace, each remaining character is parsed as its own value, so "134"
        ' yields 1, 3 and 4. Empty text yields an empty list, and repeated digits are kept.
        text = ExpressionUtil.RemoveWhitespace(text)
        Dim values As New List(Of Integer)

        For Each character In text
            values.Add(ParseValue(character.ToString))
        Next

        Return values
    End Function

    ''' <summary>
    ''' Expects back-to-back groups written as (left,right), where each side is a candidate list;
    ''' each group adds every left value paired with every right value. For "(12,3)" the split gives
    ''' "" and "12,3)", producing (1,3) and (2,3).
    ''' </summary>
    Friend Function ParsePairs(ByVal text As String) As List(Of KeyValuePair(Of Integer, Integer))
        text = ExpressionUtil.RemoveWhitespace(text)

        Dim pairs As New List(Of KeyValuePair(Of Integer, Integer))
        If text = String.Empty Then Return pairs

        ' Splitting on the open paren makes the first piece whatever came before the first group,
        ' so that piece must be empty. It is then set to Nothing so the loop skips it.
        Dim groups = text.Split(New Char() {"("c})
        If Not groups(0) = String.Empty Then Throw New PackageException(TextTable.DecodeText15())
        groups(0) = Nothing

        For Each group In groups
            If Not group Is Nothing Then
                If Not group.EndsWith(")") Then Throw New PackageException(TextTable.DecodeText16())
                ' A first close paren earlier than the last one means there is more than one, as
                ' in "1,2)3)".
                If group.IndexOf(")"c) < group.LastIndexOf(")"c) Then Throw New PackageException(TextTable.DecodeText15())
                group = group.Replace(")", String.Empty)
                ' Exactly one comma is required. Having none fails here, and having more than one
                ' fails on the length check below.
                If Not group.Contains(",") Then Throw New PackageException(TextTable.DecodeText17())

                Dim bounds = group.Split(","c)
                If bounds.Length > 2 Then Throw New PackageException(TextTable.DecodeText18())

                Dim left = bounds(0)
                Dim right = bounds(1)

                If left = String.Empty Or right = String.Empty Then Throw New PackageException(TextTable.DecodeText19())

                For Each first In ParseCandidates(left)
                    For Each secondValue In ParseCandidates(right)
                        pairs.Add(New KeyValuePair(Of Integer, Integer)(first, secondValue))
                    Next
                Next

            End If
        Next

        Return pairs
    End Function

    ''' <summary>
    ''' Writes the root with its size attribute, then one child per entry for candidates, then pair
    ''' constraints, then givens. It uses the element and attribute names the XML constructor reads
    ''' and copies the stored text as is.
    ''' </summary>
    Public Function ToXml() As Xml.XmlDocument
        Dim document As New Xml.XmlDocument
        document.AppendChild(document.CreateElement(TextTable.DecodeAt1578Len18()))
        Dim sizeAttribute = document.CreateAttribute(TextTable.TextAt25282Len8())

        sizeAttribute.Value = _size.ToString
        document.DocumentElement.Attributes.Append(sizeAttribute)

        For Each cellName In _candidates.Keys
            Dim element As Xml.XmlElement = document.CreateElement(TextTable.DecodeText09())
            document.DocumentElement.AppendChild(element)
            Dim nameAttribute = document.CreateAttribute(TextTable.TextAt19252Len8())
            nameAttribute.Value = cellName
            element.Attributes.Append(nameAttribute)

            Dim valueAttribute = document.CreateAttribute(TextTable.DecodeText10())
            valueAttribute.Value = _candidates(cellName)
            element.Attributes.Append(valueAttribute)
        Next

        For Each cellName In _pairConstraints.Keys
            Dim element As Xml.XmlElement = document.CreateElement(TextTable.DecodeText11())
            document.DocumentElement.AppendChild(element)
            Dim nameAttribute = document.CreateAttribute(TextTable.TextAt19252Len8())
            nameAttribute.Value = cellName
            element.Attributes.Append(nameAttribute)

            Dim valueAttribute = document.CreateAttribute(TextTable.DecodeText12())
            valueAttribute.Value = _pairConstraints(cellName)
            element.Attributes.Append(valueAttribute)
        Next

        For Each cellName In _givens.Keys

            Dim element As Xml.XmlElement = document.CreateElement(TextTable.DecodeText13())
            document.DocumentElement.AppendChild(element)
            Dim nameAttribute = document.CreateAttribute(TextTable.TextAt19252Len8())
            nameAttribute.Value = cellName
            element.Attributes.Append(nameAttribute)

            Dim valueAttribute = document.CreateAttribute(TextTable.DecodeText14())
            valueAttribute.Value = _givens(cellName)
            element.Attributes.Append(valueAttribute)
        Next

        Return document
    End Function

#End Region

    Public Overrides Function IsUnset() As Boolean
        Return _size <= 0
    End Function

#Region "Consistance"
    ''' <summary>
    ''' If the givens already hold prefix plus 1 to size, each with its own index as its value,
    ''' those names are returned without building a solver; for size 3 that is prefix&amp;"1"
    ''' through prefix&amp;"3". The first gap or mismatch ends the check and falls back to
    ''' PuzzleSolver.
    ''' </summary>
    Public Overrides Function GetCellNames() As List(Of String)
        Dim ok = True
        For index = 1 To Me.GetSize()
            Dim cellName = TextTable.DecodeText07() & index.ToString

            ok = ok AndAlso _givens.ContainsKey(cellName) AndAlso _givens(cellName).Trim.Equals(index.ToString)
            If Not ok Then Exit For
        Next

        If ok Then

            Dim names = New List(Of String)
            For index = 1 To Me.GetSize()
                names.Add(TextTable.DecodeText07() & index.ToString)
            Next

            Return names
        End If

        Return (New PuzzleSolver(Me)).GetCellNames


    End Function

    ''' <summary>
    ''' For each index from 1 to size, looks for a name for a given whose value is that index. The
    ''' plain prefix-and-index name is taken if it is free in all three maps, or kept if it is
    ''' already a given with that value. Otherwise DecodeText08 is prepended and the test repeats,
    ''' so if prefix&amp;"2" is a candidate entry, the next name tried is
    ''' DecodeText08&amp;prefix&amp;"2".
    ''' </summary>
    Public Sub AssignCellNames()
        For index = 1 To Me.GetSize()
            Dim cellName As String = TextTable.DecodeText07() & index.ToString

            Do
                If Not _givens.ContainsKey(cellName) Then
                    If Not _candidates.ContainsKey(cellName) AndAlso Not _pairConstraints.ContainsKey(cellName) Then
                        _givens.Add(cellName, index.ToString)
                        Exit Do
                    End If
                Else
                    If _givens(cellName).Trim.Equals(index.ToString) Then Exit Do
                End If

                cellName = TextTable.DecodeText08() & cellName
            Loop

        Next
    End Sub

    ''' <summary>
    ''' A new PuzzleSolver is built on each call, so edits to the maps made since construction are
    ''' seen, and every value is parsed again.
    ''' </summary>
    Public Overrides Function TrySolve(ByVal input As String, Optional ByVal cancellationToken As CancellationTokenSource = Nothing) As Boolean

        Dim solver As New PuzzleSolver(Me)
        Return solver.TrySolve(input, cancellationToken)

    End Function

    Public Overrides Async Function TrySolveAsync(ByVal input As String, Optional ByVal cancellationToken As CancellationTokenSource = Nothing) As Task(Of Boolean)

        Dim solver As New PuzzleSolver(Me)
        Return Await solver.TrySolveAsync(input, cancellationToken)

    End Function

#End Region

End Class
