''' <summary>
''' Splits a logical link expression, taken from the first extra argument, into the one or two
''' subexpressions it rests on. It reads the main operator and, for a negation, the operator
''' directly under it. A double negation gives one part, and every other accepted shape gives two;
''' any other shape raises UnsatisfiedConstraintException.
''' </summary>
Public Class LinkParser
    Inherits Dialect

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property Keyword As String
        Get
            Return TextTable.DecodeAt34560Len26()
        End Get
    End Property

    Public Overrides ReadOnly Property [Alias] As String
        Get
            Return TextTable.DecodeAt28422Len16()
        End Get
    End Property

    Public Overrides Function Translate(text As String, ParamArray args As String()) As List(Of String)
        ' args must hold at least one element. Outer grouping is stripped before the operator is
        ' read, so a fully bracketed expression is split on its real main operator.
        Dim link As String = args(0)
        ExpressionUtil.CheckSyntax(link)
        link = ExpressionUtil.StripOuterGroups(link)
        Dim first As String = Nothing
        Dim second As String = Nothing
        Dim parts As List(Of String)
        Dim op As Char = ExpressionUtil.MainOperator(link)

        ' The operator decides which operands are taken. For a conjunction of P and Q, the list is
        ' [P, Q], each with its own outer grouping removed.
        Select Case op
            Case LogicSymbols.Conjunction()
                first = ExpressionUtil.LeftOperand(link)
                second = ExpressionUtil.RightOperand(link)
                first = ExpressionUtil.StripOuterGroups(first)
                second = ExpressionUtil.StripOuterGroups(second)
            ' A negation is accepted only when its operand is itself a negation, a disjunction or
            ' an implication (plain or strict). The inner operand's operator is read after
            ' stripping the inner operand's own grouping.
            Case LogicSymbols.Negation()
                Dim inner As String = ExpressionUtil.RightOperand(link)
                inner = ExpressionUtil.StripOuterGroups(inner)
                Dim innerOp As Char = ExpressionUtil.MainOperator(inner)

                Select Case innerOp
                    Case LogicSymbols.Negation()
                        ' Not-not-P yields the single part P; second stays Nothing, so only one
                        ' element is added below.
                        first = ExpressionUtil.RightOperand(inner)
                        first = ExpressionUtil.StripOuterGroups(first)
                        second = Nothing
                    Case LogicSymbols.Disjunction()
                        first = ExpressionUtil.LeftOperand(inner)
                        second = ExpressionUtil.RightOperand(inner)
                        first = ExpressionUtil.StripOuterGroups(first)
                        second = ExpressionUtil.StripOuterGroups(second)
                        ' Both disjuncts of a negated disjunction go through WrapInGroup with 3.
                        ' For a negated implication only the consequent does, and the antecedent
                        ' is kept as stripped.
                        first = ExpressionUtil.WrapInGroup(first, 3)
                        second = ExpressionUtil.WrapInGroup(second, 3)
                    Case LogicSymbols.Implication(), LogicSymbols.StrictImplication()
                        first = ExpressionUtil.LeftOperand(inner)
                        second = ExpressionUtil.RightOperand(inner)
                        first = ExpressionUtil.StripOuterGroups(first)
                        second = ExpressionUtil.StripOuterGroups(second)
                        second = ExpressionUtil.WrapInGroup(second, 3)
                    Case Else
                        Throw New UnsatisfiedConstraintException(TextTable.DecodeAt34042Len108())
                End Select
            Case Else
                Throw New UnsatisfiedConstraintException(TextTable.DecodeAt34042Len108())
        End Select

        ' Nothing parts are skipped, so the list length, 1 or 2, tells callers which shape was
        ' matched.
        parts = New List(Of String)()
        If first IsNot Nothing Then parts.Add(first)
        If second IsNot Nothing Then parts.Add(second)
        Return parts
    End Function
End Class
