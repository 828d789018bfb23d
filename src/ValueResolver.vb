''' <summary>
''' Derives a single conclusion from two formulas, where the first is a compound rule and the second
''' is a premise matched against its operands. Translate checks and ungroups both inputs, then
''' branches on the main operator of the first formula: disjunction, implication, equivalence, or a
''' negated conjunction or equivalence. Each branch compares the ungrouped operands with the premise
''' through AreEquivalent or AreComplementary and returns the remaining operand, either as is or
''' passed through WrapInGroup. Any operator or operand combination with no matching rule throws
''' UnsatisfiedConstraintException.
''' </summary>
Public Class ValueResolver
	Inherits Dialect

    Public Overrides ReadOnly Property Keyword As String
        Get
            Return TextTable.DecodeText38()
        End Get
    End Property
    Public Overrides ReadOnly Property [Alias] As String
        Get
            Return TextTable.DecodeAt28422Len16()
        End Get
    End Property

    Public Overrides Function Translate(term As String, ParamArray parameters() As String) As List(Of String)

        ' At least two parameters are required, and fewer throws before any check runs. Only the
        ' first two are read.
        Dim invoer1 As String = parameters(0)
        Dim invoer2 As String = parameters(1)

        ' Syntax is checked before StripOuterGroups, so malformed input fails here rather than in
        ' operand splitting.
        ExpressionUtil.CheckSyntax(invoer1)
        ExpressionUtil.CheckSyntax(invoer2)

        invoer1 = ExpressionUtil.StripOuterGroups(invoer1)
        invoer2 = ExpressionUtil.StripOuterGroups(invoer2)

        Dim juisteAntwoord As String = Nothing
        Dim foutBijGenererenExceptionMessage As String = TextTable.DecodeText37()

        Dim links As String = String.Empty
        Dim rechts As String = String.Empty

        ' The main operator is taken after outer groups are removed, so a fully parenthesised
        ' formula still classifies by its top connective.
        Dim hoofdOperator As Char = ExpressionUtil.MainOperator(invoer1)

        Select Case hoofdOperator

            Case LogicSymbols.Disjunction(Nothing)

                links = ExpressionUtil.LeftOperand(invoer1)
                rechts = ExpressionUtil.RightOperand(invoer1)
                links = ExpressionUtil.StripOuterGroups(links)
                rechts = ExpressionUtil.StripOuterGroups(rechts)

                ' For example, when the first formula is P or Q and the second is complementary to
                ' P, the result is Q. The left operand is tried first.
                If ExpressionUtil.AreComplementary(links, invoer2) Then
                    juisteAntwoord = rechts
                ElseIf ExpressionUtil.AreComplementary(rechts, invoer2) Then
                    juisteAntwoord = links
                Else
                    Throw New UnsatisfiedConstraintException(foutBijGenererenExceptionMessage)
                End If

            Case LogicSymbols.Implication(Nothing),
                 LogicSymbols.StrictImplication(Nothing)

                links = ExpressionUtil.LeftOperand(invoer1)
                rechts = ExpressionUtil.RightOperand(invoer1)
                links = ExpressionUtil.StripOuterGroups(links)
                rechts = ExpressionUtil.StripOuterGroups(rechts)

                ' The first check matches the premise against the antecedent and returns the
                ' consequent. The second check runs only when that fails: a premise complementary
                ' to the consequent yields the antecedent through WrapInGroup.
                If ExpressionUtil.AreEquivalent(links, invoer2) Then
                    juisteAntwoord = rechts
                ElseIf ExpressionUtil.AreComplementary(rechts, invoer2) Then
                    juisteAntwoord = ExpressionUtil.WrapInGroup(links, 3)
                Else
                    Throw New UnsatisfiedConstraintException(foutBijGenererenExceptionMessage)
                End If

            Case LogicSymbols.Equivalence(Nothing),
                 LogicSymbols.StrictEquivalence(Nothing)

                links = ExpressionUtil.LeftOperand(invoer1)
                rechts = ExpressionUtil.RightOperand(invoer1)
                links = ExpressionUtil.StripOuterGroups(links)
                rechts = ExpressionUtil.StripOuterGroups(rechts)

                ' Equivalence is symmetric, so each operand is tried in turn. An equal premise
                ' returns the other side plain, and a complementary premise returns it through
                ' WrapInGroup.
                If ExpressionUtil.AreEquivalent(links, invoer2) Then
                    juisteAntwoord = rechts
                ElseIf ExpressionUtil.AreEquivalent(rechts, invoer2) Then
                    juisteAntwoord = links
                ElseIf ExpressionUtil.AreComplementary(links, invoer2) Then
                    juisteAntwoord = ExpressionUtil.WrapInGroup(rechts, 3)
                ElseIf ExpressionUtil.AreComplementary(rechts, invoer2) Then
                    juisteAntwoord = ExpressionUtil.WrapInGroup(links, 3)
                Else
                    Throw New UnsatisfiedConstraintException(foutBijGenererenExceptionMessage)
                End If

            Case LogicSymbols.Negation(Nothing)

                ' For a negation, only the right operand is taken as the negated body, and its own
                ' main operator selects the rule.
                Dim voorbereidend As String = ExpressionUtil.RightOperand(invoer1)
                voorbereidend = ExpressionUtil.StripOuterGroups(voorbereidend)

                Dim invoerOnderzoek As Char = ExpressionUtil.MainOperator(voorbereidend)

                Select Case invoerOnderzoek

                    Case LogicSymbols.Conjunction(Nothing)

                        links = ExpressionUtil.LeftOperand(voorbereidend)
                        rechts = ExpressionUtil.RightOperand(voorbereidend)
                        links = ExpressionUtil.StripOuterGroups(links)
                        rechts = ExpressionUtil.StripOuterGroups(rechts)

                        ' Under a negated conjunction, matching one conjunct returns the other
                        ' through WrapInGroup.
                        If ExpressionUtil.AreEquivalent(links, invoer2) Then
                            juisteAntwoord = ExpressionUtil.WrapInGroup(rechts, 3)
                        ElseIf ExpressionUtil.AreEquivalent(rechts, invoer2) Then
                            juisteAntwoord = ExpressionUtil.WrapInGroup(links, 3)
                        Else
                            Throw New UnsatisfiedConstraintException(foutBijGenererenExceptionMessage)
                        End If

                    Case LogicSymbols.Equivalence(Nothing),
                         LogicSymbols.StrictEquivalence(Nothing)

                        links = ExpressionUtil.LeftOperand(voorbereidend)
                        rechts = ExpressionUtil.RightOperand(voorbereidend)
                        links = ExpressionUtil.StripOuterGroups(links)
                        rechts = ExpressionUtil.StripOuterGroups(rechts)

                        ' Here the wrapping is the reverse of the plain equivalence case. A
                        ' matching premise gives the other side through WrapInGroup, and a
                        ' complementary premise gives it plain.
                        If ExpressionUtil.AreEquivalent(links, invoer2) Then
                            juisteAntwoord = ExpressionUtil.WrapInGroup(rechts, 3)
                        ElseIf ExpressionUtil.AreEquivalent(rechts, invoer2) Then
                            juisteAntwoord = ExpressionUtil.WrapInGroup(links, 3)
                        ElseIf ExpressionUtil.AreComplementary(links, invoer2) Then
                            juisteAntwoord = rechts
                        ElseIf ExpressionUtil.AreComplementary(rechts, invoer2) Then
                            juisteAntwoord = links
                        Else
                            Throw New UnsatisfiedConstraintException(foutBijGenererenExceptionMessage)
                        End If

                    ' Negations of any other connective have no rule.
                    Case Else
                        Throw New UnsatisfiedConstraintException(foutBijGenererenExceptionMessage)

                End Select


            Case Else
                Throw New UnsatisfiedConstraintException(foutBijGenererenExceptionMessage)

        End Select

        ' The result is returned as a list to fit the Dialect signature.
        Dim result As New List(Of String)

        If juisteAntwoord IsNot Nothing Then result.Add(juisteAntwoord)

        Return result

    End Function

End Class
