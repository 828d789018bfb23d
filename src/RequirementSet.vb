''' <summary>
''' Walks a logical expression to build a signature of the symbols it uses, then checks simple
''' one-step deductions against that signature. RequirementSet recurses through the expression by
''' main operator and sorts each name into a role. Names applied where a formula is expected go to
''' Required with their argument count. Names used inside terms go to Optional, and quantified
''' variables go to Excluded; InvalidRequirementException is thrown when one name takes two roles or
''' two arities. DeductionValidator runs every input through one shared RequirementSet, then uses
''' Implies and Intersects to match a conclusion's shape against a premise, optionally rewriting
''' terms through one equation. The remaining classes are exception types, a few of which derive
''' from one another so that one Catch covers a family.
''' </summary>
Public Class RequirementSet

    ''' <summary>
    ''' Maps each name used in formula position to its argument count; AddRequiredVersion keeps one
    ''' arity per name and refuses names already in Optional or Excluded.
    ''' </summary>
    Public Required As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Maps names used inside terms to their argument count; arity 0 marks a name that occurred
    ''' with no arguments, and ToString lists those apart from the rest.
    ''' </summary>
    Public [Optional] As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Quantified variables and names passed to AddExcluded; the Add methods refuse to put these
    ''' into Required or Optional afterwards.
    ''' </summary>
    Public Excluded As New List(Of String)

    ''' <summary>
    ''' Recursively classifies every name in expression. inFormula tells whether the current
    ''' subexpression stands where a formula is expected (True) or a term (False). checkBound is
    ''' passed True only by the outer call and makes the gathered bound names be stored as
    ''' zero-arity Optional entries at the end. Returns a copy of the bound-name list as it stands
    ''' after the walk.
    ''' </summary>
    Private Function Collect(expression As String, inFormula As Boolean, checkBound As Boolean) As List(Of String)

        ' As a Static local in an instance method, this list keeps its contents across recursive
        ' calls and across later calls on the same instance; a Clone gets its own list, which
        ' starts empty.
        Static boundNames As New List(Of String)

        Select Case ExpressionUtil.MainOperator(expression)

            ' Both sides of a connective are formulas, so names applied there end up in Required.
            Case LogicSymbols.Equivalence(), LogicSymbols.Implication(), LogicSymbols.StrictEquivalence(), LogicSymbols.StrictImplication(), LogicSymbols.Disjunction(), LogicSymbols.Conjunction()

                Collect(ExpressionUtil.LeftOperand(expression), True, False)
                Collect(ExpressionUtil.RightOperand(expression), True, False)

            Case LogicSymbols.Negation()

                Collect(ExpressionUtil.RightOperand(expression), True, False)

            ' The left operand is the quantified variable and the right operand the body; the
            ' variable is put in Excluded, and its bare uses inside the body are gathered as bound
            ' names.
            Case LogicSymbols.ExistentialQuantifier(), LogicSymbols.UniversalQuantifier()

                Dim variable As String = ExpressionUtil.LeftOperand(expression).Trim()

                Dim body As String = ExpressionUtil.RightOperand(expression)

                ' Records whether the name was already in the bound list before this body, so
                ' leaving the body does not drop an entry that existed earlier.
                Dim wasBound As Boolean = False

                If (boundNames.Contains(variable)) Then
                    wasBound = True
                End If

                AddExcluded(variable)

                Collect(body, True, False)

                If (wasBound) Then
                    Exit Select
                End If

                ' Removing the variable after its body means occurrences captured by this
                ' quantifier are not returned to callers, while names free in the body stay
                ' listed.
                boundNames.Remove(variable)

            ' Equality and inequality compare terms, so both sides are walked with inFormula False
            ' and any applications in them go to Optional.
            Case "="c, LogicSymbols.Inequality()

                Collect(ExpressionUtil.LeftOperand(expression), False, False)
                Collect(ExpressionUtil.RightOperand(expression), False, False)

            ' A bracket group keeps the caller's inFormula flag, so a parenthesised formula still
            ' yields Required names.
            Case "("c, "["c, "{"c

                Collect(ExpressionUtil.RightOperand(expression), inFormula, False)

            ' Chr(0) marks an application or a bare name; arity is the number of arguments, and a
            ' missing argument array counts as zero.
            Case Chr(0)
                Dim name As String = ExpressionUtil.ExtractName(expression).Trim()

                Dim arguments As String() = ExpressionUtil.GetArguments(expression)

                If (arguments Is Nothing) Then
                    arguments = New String(-1) {}
                End If

                Dim arity As Integer = arguments.Length

                ' In formula position the name acts as a predicate: a name currently in the bound
                ' list is rejected, otherwise it must keep a single arity in Required.
                If (inFormula) Then

                    If (boundNames.Contains(name)) Then
                        Throw New InvalidRequirementException((TextTable.DecodeAt39924Len48() & (name & TextTable.DecodeText06())))
                    End If

                    AddRequiredVersion(name, arity)

                End If

                If (Not inFormula) Then

                    ' In term position a name with arguments is a function symbol kept in
                    ' Optional; a bare name is gathered into the bound list instead.
                    If (arity > 0) Then

                        If (boundNames.Contains(name)) Then
                            Throw New InvalidRequirementException((TextTable.DecodeText02() & (name & TextTable.DecodeText06())))
                        End If

                        AddOptionalVersion(name, arity)

                    Else

                        AddBound(name, boundNames)

                    End If

                End If

                ' Arguments are always terms. For example, P applied to x and f(y) in formula
                ' position puts P in Required with arity 2, f in Optional with arity 1, and x and
                ' y in the bound list.
                For Each argument As String In arguments
                    Collect(argument, False, False)
                Next

        End Select

        ' Each bound name is stored in Optional with arity 0 (Nothing converts to 0 for Integer).
        ' Any refusal, such as the name already being in Required or Excluded, is rethrown as
        ' RequirementEvaluationException naming that name.
        If (checkBound) Then
            For Each boundName As String In boundNames
                Try
                    AddOptionalVersion(boundName, Nothing)
                Catch exception As Exception

                    Throw New RequirementEvaluationException((TextTable.DecodeAt21450Len26() & (boundName & TextTable.DecodeAt34586Len26())))
                End Try
            Next
        End If

        ' A new list is returned so callers cannot change the static bound list through it.
        Dim names As New List(Of String)
        For Each boundName As String In boundNames
            names.Add(boundName)
        Next

        Return names
    End Function

    ''' <summary>
    ''' The walk runs first on a throwaway Clone so a conflicting expression throws before this
    ''' instance's collections change, then repeats here. The copy starts with an empty bound list,
    ''' while this instance keeps the one from earlier calls.
    ''' </summary>
    Public Sub AddRequirement(expression As String)
        ExpressionUtil.CheckSyntax(expression)
        Call Clone().Collect(expression, True, True)
        Call Collect(expression, True, True)
    End Sub

    ''' <summary>
    ''' Same trial-then-apply order, but checkBound is False. Names are still sorted into Required,
    ''' Optional and Excluded, bound names are not written to Optional, and the bound list is
    ''' returned.
    ''' </summary>
    Public Function ResolveRequirement(expression As String) As List(Of String)
        ExpressionUtil.CheckSyntax(expression)
        Call Clone().Collect(expression, True, False)
        Return Collect(expression, True, False)
    End Function

    ''' <summary>
    ''' Validates with ValidateExpression and walks the whole expression as a term with checkBound
    ''' True. A top-level application therefore lands in Optional, and bound names are written to
    ''' Optional with arity 0.
    ''' </summary>
    Public Sub RemoveRequirement(expression As String)
        ExpressionUtil.ValidateExpression(expression)
        Call Clone().Collect(expression, False, True)
        Call Collect(expression, False, True)
    End Sub

    ''' <summary>
    ''' Trims name and rejects invalid identifiers, negative arity, and names already in Optional or
    ''' Excluded. Adding P with arity 2 twice keeps one entry, but a later call with arity 1 throws.
    ''' </summary>
    Public Sub AddRequiredVersion(name As String, arity As Integer)
        name = name.Trim()
        If (Not ExpressionUtil.IsValidIdentifier(name)) Then
            Throw New InvalidRequirementException((TextTable.TextAt34206Len40()))
        End If

        If (arity < 0) Then
            Throw New InvalidRequirementException((TextTable.DecodeText01()))
        End If

        If ([Optional].ContainsKey(name)) Then
            Throw New InvalidRequirementException((TextTable.DecodeAt39924Len48() & (name & TextTable.TextAt41488Len84())))
        End If

        If (Excluded.Contains(name)) Then
            Throw New InvalidRequirementException((TextTable.DecodeAt39924Len48() & (name & TextTable.DecodeText03())))
        End If

        If Not Required.ContainsKey(name) Then
            Required.Add(name, arity)
            Return
        End If

        If (Required(name) <> arity) Then
            Throw New InvalidRequirementException((TextTable.DecodeAt39924Len48() & (name & TextTable.DecodeText05())))
        End If
    End Sub

    ''' <summary>
    ''' Mirror of AddRequiredVersion for term-level names: conflicts are checked against Required
    ''' and Excluded, and an existing entry must carry the same arity.
    ''' </summary>
    Public Sub AddOptionalVersion(name As String, arity As Integer)
        name = name.Trim()
        If (Not ExpressionUtil.IsValidIdentifier(name)) Then
            Throw New InvalidRequirementException((TextTable.TextAt34206Len40()))
        End If

        If (arity < 0) Then
            Throw New InvalidRequirementException((TextTable.DecodeText01()))
        End If

        If (Required.ContainsKey(name)) Then
            Throw New InvalidRequirementException((TextTable.DecodeText02() & (name & TextTable.TextAt35520Len60())))
        End If

        If (Excluded.Contains(name)) Then
            Throw New InvalidRequirementException((TextTable.DecodeText02() & (name & TextTable.DecodeText03())))
        End If

        If Not [Optional].ContainsKey(name) Then
            [Optional].Add(name, arity)
            Return
        End If

        If ([Optional](name) <> arity) Then
            Throw New InvalidRequirementException((TextTable.DecodeText02() & (name & TextTable.DecodeText04())))
        End If
    End Sub

    ''' <summary>
    ''' Refuses names already in Required or Optional; a name already excluded is silently kept
    ''' once.
    ''' </summary>
    Public Sub AddExcluded(name As String)
        name = name.Trim()
        If (Not ExpressionUtil.IsValidIdentifier(name)) Then
            Throw New InvalidRequirementException((TextTable.TextAt34206Len40()))
        End If

        If (Required.ContainsKey(name)) Then
            Throw New InvalidRequirementException((TextTable.DecodeAt21450Len26() & (name & TextTable.TextAt35520Len60())))
        End If

        If ([Optional].ContainsKey(name)) Then
            Throw New InvalidRequirementException((TextTable.DecodeAt21450Len26() & (name & TextTable.TextAt41488Len84())))
        End If

        If Not Excluded.Contains(name) Then
            Excluded.Add(name)
        End If
    End Sub

    ''' <summary>
    ''' Adds name to the given list unless it is a predicate or a function with arguments. An
    ''' Optional entry with arity 0 is allowed, since checkBound stores bound names exactly that way
    ''' on earlier calls. Excluded is not checked, which lets a quantifier's variable be bound
    ''' inside its own body.
    ''' </summary>
    Private Sub AddBound(name As String, names As List(Of String))
        name = name.Trim()
        If (Not ExpressionUtil.IsValidIdentifier(name)) Then
            Throw New InvalidRequirementException((TextTable.TextAt34206Len40()))
        End If

        If (Required.ContainsKey(name)) Then
            Throw New InvalidRequirementException((TextTable.TextAt21450Len50() & (name & TextTable.TextAt35520Len60())))
        End If

        If ([Optional].ContainsKey(name) AndAlso [Optional](name) <> 0) Then
            Throw New InvalidRequirementException((TextTable.TextAt21450Len50() & (name & TextTable.TextAt20286Len60())))
        End If

        If Not names.Contains(name) Then
            names.Add(name)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the set through the Add methods in the order Required, Optional, Excluded, so every
    ''' entry is validated again. If the public collections were edited directly so that one name
    ''' sits in two of them, the copy throws.
    ''' </summary>
    Public Function Clone() As RequirementSet

        Dim copy As New RequirementSet()

        For Each requiredPair As KeyValuePair(Of String, Integer) In Required
            copy.AddRequiredVersion(requiredPair.Key, requiredPair.Value)
        Next

        For Each optionalPair As KeyValuePair(Of String, Integer) In [Optional]
            copy.AddOptionalVersion(optionalPair.Key, optionalPair.Value)
        Next

        For Each name As String In Excluded
            copy.AddExcluded(name)
        Next

        Return copy
    End Function

    ''' <summary>
    ''' Builds text from the Optional entries and then the Required entries, each as name and arity.
    ''' A section is left out entirely when its collection is empty, and Excluded is not shown.
    ''' </summary>
    Public Function FormatSummary() As String

        Dim optionalText As String = String.Empty

        For Each key As String In [Optional].Keys
            optionalText = (optionalText & TextTable.ReadText077() & key & TextTable.ReadText076() & [Optional](key).ToString() & TextTable.TextAt18618Len6())
        Next

        ' Trimming spaces and commas from both ends strips such characters left at the edges by
        ' the per-entry prefix and separator.
        optionalText = optionalText.Trim(New Char() {" "c, ","c})

        If (optionalText <> String.Empty) Then
            optionalText = TextTable.TextAt18536Len20() & optionalText & TextTable.TextAt20870Len8()
        End If

        Dim requiredText As String = String.Empty

        For Each key As String In Required.Keys
            requiredText = (requiredText & TextTable.ReadText077() & key & TextTable.ReadText076() & Required(key).ToString() & TextTable.TextAt18618Len6())
        Next

        requiredText = requiredText.Trim(New Char() {" "c, ","c})

        If (requiredText <> String.Empty) Then
            requiredText = (TextTable.TextAt17834Len22() & requiredText & TextTable.TextAt20870Len8())
        End If

        Return (TextTable.TextAt17340Len36() & optionalText & requiredText & TextTable.TextAt28730Len24())
    End Function

    ''' <summary>
    ''' Builds four sections in fixed order: Required with arities, Optional with nonzero arity,
    ''' zero-arity Optional names without arity, and Excluded. Unlike FormatSummary, each section's
    ''' wrapper text is emitted even when the section is empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim requiredText As String = String.Empty

        For Each key As String In Required.Keys
            requiredText = (requiredText & TextTable.ReadText077() & key & TextTable.TextAt592Len4() & Required(key).ToString() & TextTable.TextAt18618Len6())
        Next

        requiredText = requiredText.Trim(New Char() {" "c, ","c})

        requiredText = TextTable.TextAt15636Len22() & requiredText & TextTable.DecodeAt7190Len4()

        Dim optionalText As String = String.Empty

        For Each key As String In [Optional].Keys

            If [Optional](key) <> 0 Then

                optionalText = (optionalText & TextTable.ReadText077() & key & TextTable.TextAt37200Len6() & [Optional](key).ToString() & TextTable.TextAt18618Len6())
            End If
        Next

        optionalText = optionalText.Trim(New Char() {" "c, ","c})

        optionalText = (TextTable.TextAt19110Len22() & optionalText & TextTable.DecodeAt7190Len4())

        ' Zero-arity Optional names, including bound names stored by checkBound, are listed apart
        ' from function symbols.
        Dim constantText As String = String.Empty
        For Each key As String In [Optional].Keys
            If [Optional](key) = 0 Then
                constantText = (constantText & key & TextTable.TextAt592Len4())
            End If
        Next

        constantText = constantText.Trim(New Char() {" "c, ","c})

        constantText = TextTable.TextAt14330Len22() & constantText & TextTable.DecodeAt7190Len4()

        Dim excludedText As String = String.Empty
        For Each name As String In Excluded
            excludedText = excludedText & name & TextTable.TextAt592Len4()
        Next

        excludedText = excludedText.Trim(New Char() {" "c, ","c})

        excludedText = TextTable.TextAt39836Len22() & excludedText & TextTable.DecodeAt7190Len4()

        Return requiredText & optionalText & constantText & excludedText
    End Function

    ''' <summary>
    ''' Uses a fresh instance per call, so its static bound list starts empty and nothing carries
    ''' over between calls.
    ''' </summary>
    Public Shared Function ParseRequirements(expression As String) As List(Of String)
        Dim requirements As New RequirementSet()
        Return requirements.ResolveRequirement(expression)
    End Function

    ''' <summary>
    ''' Wraps the expression, then prefixes one universal quantifier for each name returned by
    ''' ParseRequirements. The name list is evaluated once before the loop, so reassigning
    ''' expression inside it does not change the iteration. Each prefix goes to the front, so with
    ''' names x then y the quantifier on y ends up outermost.
    ''' </summary>
    Public Shared Function BuildRequirementText(expression As String) As String
        ExpressionUtil.CheckSyntax(expression)

        expression = (TextTable.DecodeAt3988Len2() & expression & TextTable.DecodeAt3992Len2())

        For Each name As String In ParseRequirements(expression)

            ' ColonQuantifiers picks between two prefix layouts; the second also puts text before
            ' the quantifier symbol.
            If (UpdateSettings.ColonQuantifiers) Then
                expression = LogicSymbols.UniversalQuantifier() & name & TextTable.DecodeAt1202Len4() & expression
            Else
                expression = TextTable.ReadText077() & LogicSymbols.UniversalQuantifier() & name & TextTable.DecodeAt648Len2() & expression
            End If
        Next

        Return expression
    End Function

End Class

''' <summary>
''' Checks one-step inferences: inputs are registered in one RequirementSet so every name keeps one
''' role and arity across them, then the conclusion's shape is matched against a premise.
''' </summary>
Public Class DeductionValidator
    Inherits Dialect

    ''' <summary>
    ''' Built once per instance by inserting the inequality symbol into the TextTable text.
    ''' </summary>
    Private ReadOnly unsupportedMessage As String = String.Format((TextTable.ReadText047()), LogicSymbols.Inequality())

    Public Overrides ReadOnly Property Keyword As String
        Get
            Return TextTable.TextAt34752Len24()
        End Get
    End Property
    Public Overrides ReadOnly Property [Alias] As String
        Get
            Return TextTable.TextAt7280Len16()
        End Get
    End Property
    ''' <summary>
    ''' Returns True when conclusion has the same shape as premise, recursing on the premise's main
    ''' operator and comparing terms through Intersects. A non-Nothing equation must have '=' as its
    ''' main operator and is checked again at every level. Operators must agree, except that either
    ''' implication kind matches either implication kind, and likewise for the two equivalence
    ''' kinds.
    ''' </summary>
    Public Shared Function Implies(premise As String, conclusion As String, equation As String) As Boolean

        If Not (equation Is Nothing) Then
            ExpressionUtil.CheckSyntax(equation)
            equation = ExpressionUtil.StripOuterGroups(equation)
            If (ExpressionUtil.MainOperator(equation) <> "="c) Then
                Throw New ArgumentException((TextTable.TextAt20608Len74()))
            End If
        End If

        ExpressionUtil.CheckSyntax(premise)
        premise = ExpressionUtil.StripOuterGroups(premise)
        Dim premiseLeft As String = ExpressionUtil.LeftOperand(premise)
        Dim premiseRight As String = ExpressionUtil.RightOperand(premise)
        Dim premiseOperator As Char = ExpressionUtil.MainOperator(premise)
        ExpressionUtil.CheckSyntax(conclusion)
        conclusion = ExpressionUtil.StripOuterGroups(conclusion)
        Dim conclusionLeft As String = ExpressionUtil.LeftOperand(conclusion)
        Dim conclusionRight As String = ExpressionUtil.RightOperand(conclusion)
        Dim conclusionOperator As Char = ExpressionUtil.MainOperator(conclusion)
        Dim operatorChar As Char = premiseOperator
        Select Case operatorChar
            Case LogicSymbols.Conjunction(), LogicSymbols.Disjunction()
                If (premiseOperator <> conclusionOperator) Then
                    Return False

                End If

                Return Implies(premiseLeft, conclusionLeft, equation) AndAlso Implies(premiseRight, conclusionRight, equation)
            Case LogicSymbols.Negation()
                If (premiseOperator <> conclusionOperator) Then
                    Return False

                End If

                Return Implies(premiseRight, conclusionRight, equation)
            ' A strict implication premise matches a plain implication conclusion and the reverse;
            ' each side is then matched in order.
            Case LogicSymbols.Implication(), LogicSymbols.StrictImplication()
                Dim innerOperator As Char = conclusionOperator
                Select Case innerOperator

                    Case LogicSymbols.Implication(), LogicSymbols.StrictImplication()

                        Return Implies(premiseLeft, conclusionLeft, equation) AndAlso Implies(premiseRight, conclusionRight, equation)
                    Case Else
                        Return False
                End Select
            Case LogicSymbols.Equivalence(), LogicSymbols.StrictEquivalence()
                Dim innerOperator As Char = conclusionOperator
                Select Case innerOperator

                    Case LogicSymbols.Equivalence(), LogicSymbols.StrictEquivalence()

                        Return Implies(premiseLeft, conclusionLeft, equation) AndAlso Implies(premiseRight, conclusionRight, equation)
                    Case Else
                        Return False
                End Select
            ' Quantifiers must agree in kind and in variable, compared after trimming; bound
            ' variables are never renamed to make them match.
            Case LogicSymbols.UniversalQuantifier(), LogicSymbols.ExistentialQuantifier()

                If (premiseOperator <> conclusionOperator) Then
                    Return False

                End If

                Return (premiseLeft.Trim() = conclusionLeft.Trim() AndAlso Implies(premiseRight, conclusionRight, equation))
            ' Sides may match in order or swapped. With equation c = d, premise f(c) = a implies a
            ' = f(d): in order, f(c) against a fails on the names, but swapped, f(c) against f(d)
            ' holds through the equation and a against a is equivalent.
            Case "="c, LogicSymbols.Inequality()

                If (premiseOperator <> conclusionOperator) Then
                    Return False

                End If

                Return (Intersects(premiseLeft, conclusionLeft, equation) AndAlso Intersects(premiseRight, conclusionRight, equation) OrElse Intersects(premiseLeft, conclusionRight, equation) AndAlso Intersects(premiseRight, conclusionLeft, equation))
            ' Atoms must share name and argument count, and each argument pair must intersect; a
            ' missing argument array counts as none.
            Case Chr(0)

                If (premiseOperator <> conclusionOperator) Then
                    Return False

                End If

                If (ExpressionUtil.ExtractName(premise) <> ExpressionUtil.ExtractName(conclusion)) Then
                    Return False

                End If

                Dim premiseArguments As String() = ExpressionUtil.GetArguments(premise)
                Dim conclusionArguments As String() = ExpressionUtil.GetArguments(conclusion)

                If (premiseArguments Is Nothing) Then
                    premiseArguments = New String(-1) {}
                End If

                If (conclusionArguments Is Nothing) Then
                    conclusionArguments = New String(-1) {}
                End If

                If (premiseArguments.Length <> conclusionArguments.Length) Then
                    Return False

                End If

                For i As Integer = 0 To premiseArguments.Length - 1

                    If Not Intersects(premiseArguments(i), conclusionArguments(i), equation) Then
                        Return False
                    End If
                Next

                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Decides whether two terms may be treated as equal. Equivalent terms match at once; otherwise
    ''' the answer is False with no equation. With an equation l = r, the pair matches when it is
    ''' (l, r) or (r, l), or when both share a name and arity and every argument pair intersects.
    ''' For example, with a = b, f(a, c) against f(b, c) is True: a and b match the equation, and c
    ''' and c are equivalent.
    ''' </summary>
    Public Shared Function Intersects(left As String, right As String, equation As String) As Boolean

        ExpressionUtil.ValidateExpression(left)
        ExpressionUtil.ValidateExpression(right)

        If (ExpressionUtil.AreEquivalent(left, right)) Then
            Return True
        End If

        If (equation Is Nothing) Then
            Return False
        End If

        ExpressionUtil.CheckSyntax(equation)
        equation = ExpressionUtil.StripOuterGroups(equation)

        If (ExpressionUtil.MainOperator(equation) <> "="c) Then
            Throw New ArgumentException((TextTable.TextAt20608Len74()))
        End If

        Dim equationLeft As String = ExpressionUtil.LeftOperand(equation)
        Dim equationRight As String = ExpressionUtil.RightOperand(equation)

        If (ExpressionUtil.AreEquivalent(left, equationLeft) AndAlso ExpressionUtil.AreEquivalent(right, equationRight)) Then
            Return True
        End If

        If (ExpressionUtil.AreEquivalent(left, equationRight) AndAlso ExpressionUtil.AreEquivalent(right, equationLeft)) Then
            Return True
        End If

        ' Descending through arguments lets one equation rewrite any number of positions, so f(a,
        ' a) against f(b, b) also holds under a = b.
        If (ExpressionUtil.ExtractName(left) <> ExpressionUtil.ExtractName(right)) Then
            Return False
        End If

        Dim leftArguments As String() = ExpressionUtil.GetArguments(left)
        Dim rightArguments As String() = ExpressionUtil.GetArguments(right)

        If (leftArguments Is Nothing) Then
            leftArguments = New String(-1) {}
        End If

        If (rightArguments Is Nothing) Then
            rightArguments = New String(-1) {}
        End If

        If (leftArguments.Length <> rightArguments.Length) Then
            Return False
        End If

        For i As Integer = 0 To leftArguments.Length - 1

            If Not Intersects(leftArguments(i), rightArguments(i), equation) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' An empty text is accepted without checks, and in Visual Basic a Nothing string compares
    ''' equal to String.Empty here too. Otherwise the text must be an equation with equivalent
    ''' sides, else ConstraintViolationException.
    ''' </summary>
    Public Sub VerifyInterval(equation As String)

        If (equation <> String.Empty) Then
            ExpressionUtil.CheckSyntax(equation)
            equation = ExpressionUtil.StripOuterGroups(equation)
            If (ExpressionUtil.MainOperator(equation) <> "="c) Then
                Throw New ConstraintViolationException((TextTable.TextAt5616Len196()))
            End If
            Dim leftSide As String = ExpressionUtil.LeftOperand(equation)
            Dim rightSide As String = ExpressionUtil.RightOperand(equation)
            If Not ExpressionUtil.AreEquivalent(leftSide, rightSide) Then
                Throw New ConstraintViolationException((TextTable.TextAt926Len250()))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rejects inputs containing the inequality symbol and registers premise and conclusion in one
    ''' RequirementSet, so a name must keep its role and arity across both. The premise must also
    ''' contain the ReadText050 text. A non-empty conclusion must then follow from the premise by
    ''' Implies with no equation.
    ''' </summary>
    Public Sub VerifyImplication(premise As String, conclusion As String)
        If premise.Contains(LogicSymbols.Inequality()) Then
            Throw New NotSupportedException(Me.unsupportedMessage)
        End If

        ExpressionUtil.CheckSyntax(premise)
        Dim requirements As New RequirementSet()
        requirements.AddRequirement(premise)
        If Not premise.Contains(TextTable.ReadText050()) Then
            Throw New UnsatisfiedConstraintException((TextTable.TextAt38960Len180()))
        End If

        If (conclusion <> String.Empty) Then
            If conclusion.Contains(LogicSymbols.Inequality()) Then
                Throw New NotSupportedException(Me.unsupportedMessage)
            End If

            ExpressionUtil.CheckSyntax(conclusion)
            requirements.AddRequirement(conclusion)

            If Not Implies(premise, conclusion, Nothing) Then
                Throw New ConstraintViolationException((TextTable.TextAt34922Len90()))
            End If
        End If
    End Sub

    ''' <summary>
    ''' At least one of first and second must be an equation once outer groups are stripped, and all
    ''' three inputs share one RequirementSet. The conclusion must follow from the other premise
    ''' rewritten by the equation, or from the equation alone.
    ''' </summary>
    Public Sub VerifyDeduction(first As String, second As String, conclusion As String)
        If first.Contains(LogicSymbols.Inequality()) Then
            Throw New NotSupportedException(Me.unsupportedMessage)
        End If

        ExpressionUtil.CheckSyntax(first)
        Dim requirements As New RequirementSet()
        requirements.AddRequirement(first)
        If second.Contains(LogicSymbols.Inequality()) Then
            Throw New NotSupportedException(Me.unsupportedMessage)
        End If

        ExpressionUtil.CheckSyntax(second)
        requirements.AddRequirement(second)
        first = ExpressionUtil.StripOuterGroups(first)
        second = ExpressionUtil.StripOuterGroups(second)
        Dim firstIsEquation As Boolean = (ExpressionUtil.MainOperator(first) = "="c)
        Dim secondIsEquation As Boolean = (ExpressionUtil.MainOperator(second) = "="c)

        If (Not firstIsEquation AndAlso Not secondIsEquation) Then
            Throw New UnsatisfiedConstraintException((TextTable.TextAt39244Len176()))
        End If

        If (conclusion <> String.Empty) Then

            If conclusion.Contains(LogicSymbols.Inequality()) Then
                Throw New NotSupportedException(Me.unsupportedMessage)
            End If

            ExpressionUtil.CheckSyntax(conclusion)
            requirements.AddRequirement(conclusion)

            ' Only second is an equation: first rewritten by second, or second on its own, must
            ' yield the conclusion.
            If Not firstIsEquation Then
                If Not Implies(first, conclusion, second) AndAlso Not Implies(second, conclusion, Nothing) Then
                    Throw New ConstraintViolationException((TextTable.TextAt28174Len92()))
                End If
            Else
                ' Only first is an equation: the mirror case, with second rewritten by first.
                If Not secondIsEquation Then
                    If (Not Implies(second, conclusion, first) AndAlso Not Implies(first, conclusion, Nothing)) Then
                        Throw New ConstraintViolationException((TextTable.TextAt28174Len92()))
                    End If
                Else
                    ' Both are equations. The Catch also receives the ConstraintViolationException
                    ' thrown inside the Try, so a failure of first rewritten by second falls
                    ' through to second rewritten by first. The deduction fails only when that
                    ' second check also fails.
                    Try
                        If (Not Implies(first, conclusion, second)) Then
                            Throw New ConstraintViolationException((TextTable.TextAt28174Len92()))
                        End If
                    Catch exception As Exception
                        If (Not Implies(second, conclusion, first)) Then
                            Throw New ConstraintViolationException((TextTable.TextAt28174Len92()))
                        End If
                    End Try
                End If
            End If
        End If
    End Sub
    <Obsolete("Do not use this function. It throws NotImplementedException. Use instead the overloaded sub VerifyDeduction.")>
    Public Overrides Function Translate(text As String, ParamArray args() As String) As List(Of String)
        Throw New NotImplementedException()
    End Function

End Class

''' <summary>
''' Application exception carrying a numeric code alongside its message.
''' </summary>
Public Class ErrorCodeException
    Inherits ApplicationException

    ''' <summary>
    ''' Stays 0 unless the two-argument constructor supplies a value.
    ''' </summary>
    Public ErrorCode As Integer

    Sub New()
        Me.ErrorCode = 0
    End Sub

    Sub New(text As String)
        MyBase.New(text)
        Me.ErrorCode = 0
    End Sub

    Sub New(text As String, type As Integer)
        MyBase.New(text)
        Me.ErrorCode = 0
        Me.ErrorCode = type
    End Sub

End Class

Public Class ParseException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ArgumentParseException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class InvalidRequirementException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class RequirementEvaluationException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ConstraintViolationException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Derives from ConstraintViolationException, so a Catch for that type also receives these.
''' </summary>
Public Class UnsatisfiedConstraintException : Inherits ConstraintViolationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ValidationException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class SyntaxException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class


''' <summary>
''' Derives from SyntaxException, so handlers for that type cover it too.
''' </summary>
Public Class UnexpectedTokenException : Inherits SyntaxException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Also derives from SyntaxException, like UnexpectedTokenException.
''' </summary>
Public Class MissingTokenException : Inherits SyntaxException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class VersionException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class VersionConflictException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class PackageException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class PackageNotFoundException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class SourceException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class SourceUnavailableException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class TargetException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class TargetMismatchException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class UnitException : Inherits ApplicationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class


''' <summary>
''' The only exception type here that derives from InvalidOperationException rather than, directly
''' or through another, from ApplicationException.
''' </summary>
Public Class UnitStateException : Inherits InvalidOperationException
    Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
