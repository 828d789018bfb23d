''' <summary>
''' Instantiates a quantified formula with a term. The formula's main operator must be an
''' existential quantifier, or a negation whose operand is a universal quantifier. ExpressionUtil
''' splits off the bound variable and body, and the result is the body with the variable replaced by
''' the term. An empty term returns an empty list, but only after the formula's shape has been
''' checked.
''' </summary>
Public Class DirectDialect
    Inherits Dialect

    Public Overrides ReadOnly Property Keyword As String
        Get
            Return TextTable.ReadText014()
        End Get
    End Property

    Public Overrides ReadOnly Property [Alias] As String
        Get
            Return TextTable.ReadText013()
        End Get
    End Property

    ''' <summary>
    ''' variables(0) must hold the formula. A formula of any other shape throws
    ''' UnsatisfiedConstraintException whatever the term is.
    ''' </summary>
    Public Overrides Function Translate(ByVal term As String, ParamArray variables() As String) As List(Of String)

        Dim formula As String = variables(0)
        Dim requirements As New RequirementSet
        requirements.AddRequirement(formula)

        Dim body As String = ExpressionUtil.StripOuterGroups(formula)
        Dim variable As String = String.Empty
        Dim mainOperator As Char = ExpressionUtil.MainOperator(body)

        Select Case mainOperator

            Case LogicSymbols.ExistentialQuantifier()
                variable = ExpressionUtil.LeftOperand(body)
                body = ExpressionUtil.RightOperand(body)
                body = ExpressionUtil.StripOuterGroups(body)

            ' A negated universal is accepted like an existential. The universal under the
            ' negation supplies the variable, and its body goes through WrapInGroup before
            ' substitution.
            Case LogicSymbols.Negation()
                body = ExpressionUtil.RightOperand(body)
                body = ExpressionUtil.StripOuterGroups(body)

                If ExpressionUtil.MainOperator(body) <> LogicSymbols.UniversalQuantifier() Then
                    Throw New UnsatisfiedConstraintException(TextTable.ReadText011())
                End If

                variable = ExpressionUtil.LeftOperand(body)
                body = ExpressionUtil.RightOperand(body)
                body = ExpressionUtil.StripOuterGroups(body)
                body = ExpressionUtil.WrapInGroup(body, 3)

            Case Else
                Throw New UnsatisfiedConstraintException(TextTable.ReadText011())

        End Select

        Dim result As New List(Of String)

        ' Example: for an existential over x with body P(x) and term a, the list holds the one
        ' result of Substitute(P(x), x, a). The term must be a single identifier, or
        ' ConstraintViolationException is thrown.
        If term <> String.Empty Then

            If Not ExpressionUtil.IsValidIdentifier(term) Then
                Throw New ConstraintViolationException(TextTable.ReadText012())
            End If

            requirements.RemoveRequirement(term)
            result.Add(ExpressionUtil.Substitute(body, variable, term))

        End If

        Return result

    End Function

End Class
