''' <summary>
''' A finite structure: a domain, constants naming elements, unary predicates and binary
''' relations. Statements are evaluated in it.
''' </summary>
Public Class ConstraintSystem(Of T)

    Public Delegate Function ValuePredicate(ByVal value As T) As Boolean
    Public Delegate Function PairPredicate(ByVal first As T, ByVal second As T) As Boolean

    ''' <summary>The domain.</summary>
    Public Domain As New List(Of T)
    ''' <summary>Constants: name to element.</summary>
    Public Constants As New Dictionary(Of String, T)
    ''' <summary>Unary predicates.</summary>
    Public UnaryPredicates As New Dictionary(Of String, ValuePredicate)
    ''' <summary>Binary relations.</summary>
    Public BinaryRelations As New Dictionary(Of String, PairPredicate)

    ''' <summary>For each element in domain order, the first constant naming it.</summary>
    Public Function GetElementNames() As List(Of String)
        ' Each domain element is searched for among all constants, so a domain element that
        ' appears twice gets its name twice.
        Dim names As New List(Of String)
        For Each element As T In Domain
            Dim name As String = Nothing
            For Each pair As KeyValuePair(Of String, T) In Constants
                ' The shared Equals also accepts Nothing, and it picks the first match in the
                ' dictionary's enumeration order.
                If Equals(pair.Value, element) Then name = pair.Key : Exit For
            Next
            If name Is Nothing Then Throw New ApplicationException("No constant names the element " & element.ToString() & ".")
            names.Add(name)
        Next
        Return names
    End Function

    Public Function Holds(ByVal statement As String, Optional ByVal cancellation As CancellationTokenSource = Nothing) As Boolean
        ' Syntax is checked once for the whole statement, and the recursive calls skip this check.
        ExpressionUtil.CheckSyntax(statement)
        Return Evaluate(statement, New Dictionary(Of String, T), cancellation)
    End Function

    Public Function HoldsAsync(ByVal statement As String, Optional ByVal cancellation As CancellationTokenSource = Nothing) As Task(Of Boolean)
        Return Task.Run(Function() Holds(statement, cancellation))
    End Function

    Private Function Evaluate(ByVal text As String, ByVal bound As Dictionary(Of String, T), ByVal cancellation As CancellationTokenSource) As Boolean
        ' Cancellation is checked on every recursive step, so a long quantifier loop stops at its
        ' next subformula.
        If cancellation IsNot Nothing Then cancellation.Token.ThrowIfCancellationRequested()
        ' Outer parentheses are removed first, so the main operator is found at the top level of
        ' what remains.
        text = ExpressionUtil.StripOuterGroups(text)
        Dim op As Char = ExpressionUtil.MainOperator(text)
        Select Case op
            Case LogicSymbols.Negation()
                Return Not Evaluate(ExpressionUtil.RightOperand(text), bound, cancellation)
            Case LogicSymbols.Conjunction()
                Return Evaluate(ExpressionUtil.LeftOperand(text), bound, cancellation) AndAlso Evaluate(ExpressionUtil.RightOperand(text), bound, cancellation)
            Case LogicSymbols.Disjunction()
                Return Evaluate(ExpressionUtil.LeftOperand(text), bound, cancellation) OrElse Evaluate(ExpressionUtil.RightOperand(text), bound, cancellation)
            Case LogicSymbols.Implication(), LogicSymbols.StrictImplication()
                ' Both strict and plain implication are read materially: a false left side makes
                ' the statement true without evaluating the right side.
                Return Not Evaluate(ExpressionUtil.LeftOperand(text), bound, cancellation) OrElse Evaluate(ExpressionUtil.RightOperand(text), bound, cancellation)
            Case LogicSymbols.Equivalence(), LogicSymbols.StrictEquivalence()
                Return Evaluate(ExpressionUtil.LeftOperand(text), bound, cancellation) = Evaluate(ExpressionUtil.RightOperand(text), bound, cancellation)
            Case LogicSymbols.UniversalQuantifier(), LogicSymbols.ExistentialQuantifier()
                Dim variable As String = ExpressionUtil.LeftOperand(text).Trim()
                Dim body As String = ExpressionUtil.RightOperand(text)
                Dim universal As Boolean = (op = LogicSymbols.UniversalQuantifier())
                For Each element As T In Domain
                    ' Each element gets a copy of the bindings, so the inner variable shadows an
                    ' outer one of the same name without leaking into sibling subformulas.
                    Dim inner As New Dictionary(Of String, T)(bound)
                    inner(variable) = element
                    ' The loop returns at the first counterexample. For domain {a, b} and a
                    ' universal statement with P(a) false, it returns False after a. An
                    ' existential statement returns True at the first element that satisfies it.
                    ' On an empty domain the universal is True and the existential is False.
                    If Evaluate(body, inner, cancellation) <> universal Then Return Not universal
                Next
                Return universal
            Case "="c, LogicSymbols.Inequality()
                Dim same As Boolean = Equals(Term(ExpressionUtil.LeftOperand(text), bound), Term(ExpressionUtil.RightOperand(text), bound))
                ' With same True, "=" yields True and inequality yields False.
                Return same = (op = "="c)
        End Select

        Dim name As String = ExpressionUtil.ExtractName(text)
        Dim arguments As String() = ExpressionUtil.GetArguments(text)
        ' A name without arguments gets an empty array, so it falls through to the error messages
        ' below.
        If arguments Is Nothing Then arguments = New String() {}
        ' Arity chooses between the tables, so one name may be both a unary predicate and a binary
        ' relation.
        If arguments.Length = 1 AndAlso UnaryPredicates.ContainsKey(name) Then Return UnaryPredicates(name)(Term(arguments(0), bound))
        If arguments.Length = 2 AndAlso BinaryRelations.ContainsKey(name) Then Return BinaryRelations(name)(Term(arguments(0), bound), Term(arguments(1), bound))
        ' A known name with the wrong number of arguments gets its own message, distinct from an
        ' unknown name.
        If UnaryPredicates.ContainsKey(name) OrElse BinaryRelations.ContainsKey(name) Then
            Throw New ApplicationException("The predicate " & name & " does not take " & arguments.Length.ToString() & " arguments.")
        End If
        Throw New ApplicationException("The structure has no predicate " & name & ".")
    End Function

    ''' <summary>A term is a bound variable or a constant.</summary>
    Private Function Term(ByVal text As String, ByVal bound As Dictionary(Of String, T)) As T
        text = text.Trim()
        ' Bound variables are checked before constants, so a quantified variable hides a constant
        ' with the same name.
        If bound.ContainsKey(text) Then Return bound(text)
        If Constants.ContainsKey(text) Then Return Constants(text)
        Throw New ApplicationException("The structure has no constant " & text & ".")
    End Function

End Class
