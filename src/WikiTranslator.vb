' Builds a textual account of a logical statement by looking up each named page in a GridBase and
' appending text, lemmas, rule links and existence answers into one per-instance buffer.
' ConvertAsync runs Process, which clears that buffer and checks the whole statement first. It
' then splits the statement by its main operator and checks each operand, or, for a quantifier,
' the body with each cell name substituted. AssertOp then closes with text chosen partly from the
' whole statement's answer. A shared busy flag lets only one conversion run at a time across all
' instances, and a shared cancellation source lets CancelPending stop the latest lookup.
Imports System.Net
Imports System.Threading

Public Class WikiTranslator
    ''' <summary>
    ''' Source used to look up the pages named in a statement
    ''' </summary>
    Public ReadOnly _pageSource As GridBase
    ''' <summary>
    ''' Accumulated conversion output
    ''' </summary>
    Private result As String = String.Empty

    ''' <summary>
    ''' Shared by every instance and replaced by each CheckExists call, so it refers only to the
    ''' most recent lookup.
    ''' </summary>
    Private Shared cts_busy As CancellationTokenSource = Nothing
    ''' <summary>
    ''' Backing field for IsBusy; because it is shared, two WikiTranslator objects cannot convert at
    ''' the same time.
    ''' </summary>
    Private Shared _busy As Boolean = False

    Public Shared Event BusyChanged As EventHandler(Of Boolean)
    Public Shared Property IsBusy As Boolean
        Get
            Return _busy
        End Get
        Private Set(value As Boolean)
            ' Assigning the current value raises no event, so handlers see only real transitions.
            ' The sender is the WikiTranslator type because the event is shared.
            If value = _busy Then Return

            _busy = value
            RaiseEvent BusyChanged(GetType(WikiTranslator), _busy)
        End Set
    End Property

    Public Sub New(pageSource As GridBase)
        Me._pageSource = pageSource
    End Sub

    Private Shared Function EncodeRule(value As String) As String
        Dim prefix As String = TextTable.DecodeAt41844Len22()
        ' WebUtility.UrlEncode turns spaces into '+' and escapes reserved characters before the
        ' value is placed into the format with the prefix; for example, a name 'A B' is inserted
        ' as 'A+B'.
        value = WebUtility.UrlEncode(value)
        Return String.Format(TextTable.DecodeAt40488Len64(), prefix, value)
    End Function

    Private Shared Function EncodeLemma(value As String) As String
        Return String.Format(TextTable.DecodeAt29442Len68(), value)
    End Function

    Private Shared Function EncodeResult(value As String) As String
        Return String.Format(TextTable.DecodeAt6086Len68(), value)
    End Function

    ''' <summary>
    ''' Append a line separator to the output
    ''' </summary>
    Private Sub AppendLine()
        Me.result &= TextTable.DecodeAt2422Len12()
    End Sub

    ''' <summary>
    ''' Append a string to the output
    ''' </summary>
    '''
    ''' <param name="value">Text to append</param>
    Private Sub Append(value As String)
        Me.result &= value
    End Sub

    ''' <summary>
    ''' Append a lemma to the output
    ''' </summary>
    '''
    ''' <param name="value">Lemma</param>
    Private Sub AppendLemma(value As String)
        Me.result &= EncodeLemma(value)
    End Sub

    ''' <summary>
    ''' Append a rule to the output
    ''' </summary>
    '''
    ''' <param name="value">Rule</param>
    Private Sub AppendRule(value As String)
        Me.result &= EncodeRule(value)
    End Sub

    Private Sub AppendLog(operatorChar As Char)
        ' Appends the heading for the main operator. Plain and strict implication share their
        ' surrounding text and differ only in the inserted symbol, as do the two equivalences.
        ' Negation and the quantifiers use fixed text without the symbol, and an unlisted
        ' character appends nothing.
        Select Case operatorChar
            Case LogicSymbols.Conjunction()
                Me.Append(TextTable.DecodeAt4608Len58() & LogicSymbols.Conjunction() & TextTable.DecodeAt3018Len42())
                Return
            Case LogicSymbols.Disjunction()
                Me.Append(TextTable.DecodeAt1754Len58() & LogicSymbols.Disjunction() & TextTable.DecodeAt3018Len42())
                Return
            Case LogicSymbols.Implication()
                Me.Append(TextTable.DecodeAt60Len60() & LogicSymbols.Implication() & TextTable.DecodeAt42882Len114())
                Return
            Case LogicSymbols.StrictImplication()
                Me.Append(TextTable.DecodeAt60Len60() & LogicSymbols.StrictImplication() & TextTable.DecodeAt42882Len114())
                Return
            Case LogicSymbols.Equivalence()
                Me.Append(TextTable.DecodeAt40578Len60() & LogicSymbols.Equivalence() & TextTable.DecodeAt3018Len42())
                Return
            Case LogicSymbols.StrictEquivalence()
                Me.Append(TextTable.DecodeAt40578Len60() & LogicSymbols.StrictEquivalence() & TextTable.DecodeAt3018Len42())
                Return
            Case LogicSymbols.Negation()
                Me.Append(TextTable.DecodeAt38512Len80())
                Return
            Case LogicSymbols.UniversalQuantifier()
                Me.Append(TextTable.DecodeAt36472Len130())
                Return
            Case LogicSymbols.ExistentialQuantifier()
                Me.Append(TextTable.DecodeAt33906Len136())
                Return
        End Select
    End Sub

    ''' <summary>
    ''' holds is the result for the whole statement and picks the quantifier wording.
    ''' Negation and unlisted operators append nothing.
    ''' </summary>
    Private Sub AssertOp(op As Char, holds As Boolean)
        ' The equality group (=, inequality and ChrW(0)) shares one fixed text. Only the
        ' quantifier cases depend on holds: each writes a common line and a line break, then
        ' wording for true or for false.
        Select Case op
            Case LogicSymbols.Conjunction() : Me.Append(TextTable.DecodeAt30624Len142())
            Case LogicSymbols.Disjunction() : Me.Append(TextTable.DecodeAt27142Len154())
            Case LogicSymbols.Implication(), LogicSymbols.StrictImplication() : Me.Append(TextTable.DecodeAt43362Len196())
            Case LogicSymbols.Equivalence(), LogicSymbols.StrictEquivalence() : Me.Append(TextTable.DecodeAt19394Len170())
            Case LogicSymbols.Negation() : Me.Append("")
            Case LogicSymbols.UniversalQuantifier()
                Me.Append(TextTable.DecodeAt15530Len106())
                Me.AppendLine()

                If holds Then
                    Me.Append(TextTable.DecodeAt39606Len202())
                Else
                    Me.Append(TextTable.DecodeAt7716Len220())
                End If
            Case LogicSymbols.ExistentialQuantifier()
                Me.Append(TextTable.DecodeAt15530Len106())
                Me.AppendLine()

                If holds Then
                    Me.Append(TextTable.DecodeAt3586Len222())
                Else
                    Me.Append(TextTable.DecodeAt41942Len208())
                End If
            Case "="c, LogicSymbols.Inequality(), ChrW(0)
                Me.Append(TextTable.DecodeAt36616Len112())
        End Select
    End Sub

    Public Sub CancelPending()
        Try
            ' Cancels only the source created by the latest CheckExists call. If no lookup has
            ' started yet, the field is Nothing and nothing happens, and any exception thrown by
            ' Cancel is swallowed.
            cts_busy?.Cancel()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Convert a given statement
    ''' </summary>
    '''
    ''' <returns>Converted output</returns>
    Public Async Function ConvertAsync(statement As String) As Task(Of String)
        ' Process fills result. Exceptions from it, including the busy one, reach the caller
        ' instead of partial text being returned.
        Await Me.Process(statement)
        Return Me.result
    End Function

    Private Async Function Process(input As String) As Task
        Try
            ' A call made while any instance is converting throws here before result is touched.
            ' The matching catch below rethrows without clearing IsBusy, so the running conversion
            ' keeps its flag.
            If IsBusy Then Throw New UnitStateException(TextTable.DecodeAt13638Len82())
            IsBusy = True

            ' Clear result
            Me.result = String.Empty
            Me.AppendLemma(input)

            ' write separator
            Me.Append(TextTable.DecodeAt26Len6())
            ' The whole statement is looked up first, and its answer is kept in ordered for
            ' AssertOp at the end.
            Dim ordered As Boolean = Await Me.CheckExists(input)
            Me.Append(TextTable.DecodeAt10802Len32())

            ' Split the expression
            Dim lemma As String = ExpressionUtil.StripOuterGroups(input)
            Dim firstName As String = ExpressionUtil.LeftOperand(lemma)
            Dim secondName As String = ExpressionUtil.RightOperand(lemma)
            Dim marker As Char = ExpressionUtil.MainOperator(lemma) ' Operator used

            ' Binary operators list both operands, each as a lemma followed by its existence
            ' answer and rule link. Only the whole statement's answer, not the operands' answers,
            ' reaches AssertOp.
            Select Case marker
                Case LogicSymbols.Conjunction(), LogicSymbols.Disjunction(), LogicSymbols.Implication(),
                     LogicSymbols.Equivalence(), LogicSymbols.StrictImplication(), LogicSymbols.StrictEquivalence()
                    firstName = ExpressionUtil.StripOuterGroups(firstName)
                    secondName = ExpressionUtil.StripOuterGroups(secondName)
                    Me.AppendLog(marker)
                    Me.AppendLine()

                    Me.Append(TextTable.DecodeAt10346Len38())
                    Me.AppendLemma(firstName)
                    Me.Append(TextTable.DecodeAt26Len6())
                    Await Me.CheckExists(firstName)
                    Me.Append(TextTable.DecodeAt1034Len4())
                    Me.AppendRule(firstName)
                    Me.AppendLine()

                    Me.Append(TextTable.DecodeAt9544Len40())
                    Me.AppendLemma(secondName)
                    Me.Append(TextTable.DecodeAt26Len6())
                    Await Me.CheckExists(secondName)
                    Me.Append(TextTable.DecodeAt1034Len4())
                    Me.AppendRule(secondName)
                    Me.AppendLine()

                    Me.AssertOp(marker, ordered)
                ' A negation lists just its right operand and, unlike the binary and quantifier
                ' branches, ends without calling AssertOp.
                Case LogicSymbols.Negation()
                    secondName = ExpressionUtil.StripOuterGroups(secondName)
                    Me.AppendLog(marker)
                    Me.AppendLemma(secondName)
                    Me.Append(TextTable.DecodeAt8930Len18())
                    Await Me.CheckExists(secondName)
                    Me.Append(TextTable.DecodeAt1034Len4())
                    Me.AppendRule(secondName)
                ' For a quantifier, the left operand is the bound name and the right operand is
                ' the body. The body is checked once per cell name with the bound name
                ' substituted; a body over x with cells c1 and c2 yields two checked lemmas, one
                ' with c1 and one with c2.
                Case LogicSymbols.UniversalQuantifier(), LogicSymbols.ExistentialQuantifier()
                    secondName = ExpressionUtil.StripOuterGroups(secondName)
                    Me.AppendLog(marker)
                    Dim parentTitle As String = firstName

                    Me.Append(parentTitle)
                    Me.Append(TextTable.DecodeAt42Len2())
                    Me.AppendLine()
                    Me.Append(TextTable.DecodeAt8116Len70())
                    Me.AppendLemma(secondName)
                    Me.Append(TextTable.DecodeAt6706Len118())
                    Me.AppendLine()

                    ' Each iteration awaits its lookup before the next starts, so lookups run one
                    ' after another and the output keeps the order of the cell names.
                    For Each item As String In Me._pageSource.GetCellNames()
                        Me.Append(TextTable.DecodeAt2892Len8() & parentTitle & TextTable.DecodeAt25290Len6() & item & TextTable.DecodeAt4414Len14())
                        Dim itemTitle As String = ExpressionUtil.Substitute(secondName, parentTitle, item)
                        Me.AppendLemma(itemTitle)
                        Me.Append(TextTable.DecodeAt8930Len18())
                        Await Me.CheckExists(itemTitle)
                        Me.Append(TextTable.DecodeAt1034Len4())
                        Me.AppendRule(itemTitle)
                        Me.AppendLine()
                    Next

                    Me.AssertOp(marker, ordered)
                Case "="c, LogicSymbols.Inequality(), ChrW(0)
                    Me.AssertOp(marker, ordered)
            End Select

            ' IsBusy is cleared here on normal completion, or in the general catch below. An
            ' operator matching no case still reaches this line, with only the whole-statement
            ' part written.
            IsBusy = False
        Catch ex As UnitStateException
            Throw ex
        Catch ex As Exception
            IsBusy = False
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Ask the page source whether a page exists and append the answer to the output
    ''' </summary>
    Private Async Function CheckExists(input As String) As Task(Of Boolean)
        ' A fresh source for each lookup replaces the shared one, so a cancel issued earlier does
        ' not affect later lookups.
        cts_busy = New CancellationTokenSource()
        Dim exists As Boolean = Await Me._pageSource.TrySolveAsync(input, cts_busy)
        ' Boolean.ToString gives True or False; lowering it puts true or false into the result
        ' format.
        Me.result &= EncodeResult(exists.ToString().ToLower())
        Return exists
    End Function
End Class
