''' <summary>
''' Mirror of the direct dialect's Translate. It accepts a formula whose main operator is a
''' universal quantifier, or a negation over an existential one, and replaces the bound variable in
''' the body with the given term. The term may be any expression that
''' ExpressionUtil.ValidateExpression accepts, not only an identifier. An empty term yields an empty
''' list once the formula's shape has been checked.
''' </summary>
Public Class FileBackedDialect
    Inherits Dialect

    Public Overrides ReadOnly Property Keyword As String
        Get
            Return TextTable.ReadText010()
        End Get
    End Property

    Public Overrides ReadOnly Property [Alias] As String
        Get
            Return TextTable.ReadText009()
        End Get
    End Property

    Public Overrides Function Translate(ByVal term As String, ParamArray variables() As String) As List(Of String)

        Dim formula As String = variables(0)
        Dim requirements As New RequirementSet
        requirements.AddRequirement(formula)

        Dim body As String = ExpressionUtil.StripOuterGroups(formula)
        Dim variable As String = String.Empty
        Dim mainOperator As Char = ExpressionUtil.MainOperator(body)

        Select Case mainOperator

            Case LogicSymbols.UniversalQuantifier()
                variable = ExpressionUtil.LeftOperand(body)
                body = ExpressionUtil.RightOperand(body)
                body = ExpressionUtil.StripOuterGroups(body)

            ' Under a negation only an existential is allowed. Its variable is taken, and its body
            ' is passed through WrapInGroup before substitution.
            Case LogicSymbols.Negation()
                body = ExpressionUtil.RightOperand(body)
                body = ExpressionUtil.StripOuterGroups(body)

                If ExpressionUtil.MainOperator(body) <> LogicSymbols.ExistentialQuantifier() Then
                    Throw New UnsatisfiedConstraintException(TextTable.ReadText007())
                End If

                variable = ExpressionUtil.LeftOperand(body)
                body = ExpressionUtil.RightOperand(body)
                body = ExpressionUtil.StripOuterGroups(body)
                body = ExpressionUtil.WrapInGroup(body, 3)

            Case Else
                Throw New UnsatisfiedConstraintException(TextTable.ReadText007())

        End Select

        Dim result As New List(Of String)

        If term <> String.Empty Then

            ' Any exception from validation is rethrown as ConstraintViolationException. The
            ' original message is appended to a fixed prefix, so callers see one exception type
            ' for a bad term.
            Try
                ExpressionUtil.ValidateExpression(term)
            Catch ex As Exception
                Throw New ConstraintViolationException(TextTable.ReadText008() & ex.Message)
            End Try

            requirements.RemoveRequirement(term)
            ' Example: for a universal over x with body P(x) and a valid term t, the result is the
            ' single entry Substitute(P(x), x, t).
            result.Add(ExpressionUtil.Substitute(body, variable, term))

        End If

        Return result

    End Function

End Class
