Imports System.Text.RegularExpressions

''' <summary>
''' Every ErrorCodeException thrown here carries a character index in ErrorCode. Each recursive
''' caller adds the offset of the substring it passed down before rethrowing, so the index that
''' reaches the top refers to the text the outermost caller was given.
''' </summary>
Public Class ExpressionUtil

    ''' <summary> Removes all whitespace from the string. </summary>
    Public Shared Function RemoveWhitespace(ByVal text As String) As String

        Dim result As String = String.Empty
        For Each c As Char In text
            ' Char.IsWhiteSpace also matches tabs and line breaks, so those are removed too.
            If (Not Char.IsWhiteSpace(c)) Then result &= c
        Next

        Return result

    End Function

    ''' <summary>
    ''' Returns the index of the first occurence of a specific character at a specific bracket depth.
    ''' Returns -1 if the character is not found.
    ''' </summary>
    Public Shared Function IndexOfAtDepth(ByVal text As String, ByVal character As Char, ByVal depth As Integer) As Int32

        Dim found As Integer = -1
        Dim position As Integer = 0
        Dim currentDepth As Integer = 0

        For Each c As Char In text
            Select Case c
                ' A closing bracket lowers the depth before the test and an opening bracket raises
                ' it after, so both bracket characters of a group count at the depth outside that
                ' group. Example: in "a&(b&c)" the "&" at depth 0 is at 1, the "&" at depth 1 is
                ' at 4, and "(" is found at depth 0.
                Case ")"c, "]"c, "}"c : currentDepth -= 1
            End Select
            If (currentDepth = depth And c = character) Then
                found = position
                Exit For
            End If
            Select Case c
                Case "("c, "["c, "{"c : currentDepth += 1
            End Select
            position += 1
        Next

        Return found

    End Function

    ''' <summary> Returns the index of the first occurence of a specific character that is not part of any parenthesised group and returns -1 if the character is a bracket. </summary>
    Public Shared Function FindOperatorIndex(ByVal text As String, ByVal operatorChar As Char) As Int32

        ' Brackets and the colon are structural and never count as operators.
        If (IsOpenBracket(operatorChar) OrElse IsCloseBracket(operatorChar) OrElse operatorChar = ":"c) Then Return -1

        Dim index As Integer = IndexOfAtDepth(text, operatorChar, 0)
        Dim colonIndex As Integer = IndexOfAtDepth(text, ":"c, 0)
        ' Operators at or after a top-level colon belong to a quantifier body and are never
        ' main-operator candidates here.
        If ((colonIndex > -1) AndAlso (index >= colonIndex)) Then Return -1

        Return index

    End Function

    ''' <summary> Returns the index of the main operator. Brackets are ignored. </summary>
    Public Shared Function FindMainOperator(ByVal text As String) As Int32

        Dim index As Integer

        ' For a text that is one group, the main operator is reported as the opening bracket
        ' itself, so callers switch on the bracket character.
        If IsSingleGroup(text) Then Return FirstOpenBracketIndex(text)

        index = -1

        ' Operators are tried from loosest to tightest binding: quantifier, equivalence,
        ' implication, disjunction, conjunction, negation, bracketed quantifier, equality,
        ' inequality. Within one level the leftmost occurrence wins, so "a&b&c" splits into "a"
        ' and "b&c". Quantifiers and negation count only at the start of the trimmed text.
        If ((index = -1) AndAlso (text.Trim.StartsWith(LogicSymbols.ExistentialQuantifier()))) Then
            index = FindOperatorIndex(text, LogicSymbols.ExistentialQuantifier())
        End If

        If ((index = -1) AndAlso (text.Trim.StartsWith(LogicSymbols.UniversalQuantifier()))) Then
            index = FindOperatorIndex(text, LogicSymbols.UniversalQuantifier())
        End If

        If index = -1 Then
            ' Both the plain and strict forms sit on the same level, and the earlier of the two
            ' positions is taken.
            index = SmallestNonNegative(FindOperatorIndex(text, LogicSymbols.Equivalence()), FindOperatorIndex(text, LogicSymbols.StrictEquivalence()))
        End If

        If index = -1 Then
            index = SmallestNonNegative(FindOperatorIndex(text, LogicSymbols.Implication()), FindOperatorIndex(text, LogicSymbols.StrictImplication()))
        End If

        If index = -1 Then index = FindOperatorIndex(text, LogicSymbols.Disjunction())
        If index = -1 Then index = FindOperatorIndex(text, LogicSymbols.Conjunction())

        If ((index = -1) AndAlso (text.Trim.StartsWith(LogicSymbols.Negation()))) Then
            index = FindOperatorIndex(text, LogicSymbols.Negation())
        End If

        ' A quantifier directly inside a leading group is searched at depth 1, since its symbol
        ' sits inside that group.
        If ((index = -1) AndAlso (RemoveWhitespace(text).StartsWith(TextTable.ReadText077() & LogicSymbols.ExistentialQuantifier()))) Then
            index = IndexOfAtDepth(text, LogicSymbols.ExistentialQuantifier(), 1)
        End If

        If ((index = -1) AndAlso (RemoveWhitespace(text).StartsWith(TextTable.ReadText077() & LogicSymbols.UniversalQuantifier()))) Then
            index = IndexOfAtDepth(text, LogicSymbols.UniversalQuantifier(), 1)
        End If

        If index = -1 Then index = FindOperatorIndex(text, "="c)
        If index = -1 Then index = FindOperatorIndex(text, LogicSymbols.Inequality())

        Return index

    End Function

    ''' <summary> Returns the smaller of two indexes that is not negative, or -1 if both are negative. </summary>
    Private Shared Function SmallestNonNegative(ByVal first As Int32, ByVal second As Int32) As Int32

        Dim result As Integer

        result = Math.Min(first, second)
        ' Examples: (5, -1) gives 5, (3, 7) gives 3, (-1, -1) gives -1.
        If (result < 0) Then result = Math.Max(first, second)
        If (result < 0) Then Return -1
        Return result

    End Function

    ''' <summary> Returns the main operator or a null character if the string has no operator. Brackets are ignored. </summary>
    Public Shared Function MainOperator(ByVal text As String) As Char

        Dim index As Integer = FindMainOperator(text)

        If (index > -1) Then Return text(index)

        ' Nothing for a Char is Chr(0), which callers treat as "no operator" in their Case Chr(0)
        ' branches.
        Return Nothing

    End Function

    ''' <summary> Returns the right operand or nothing if the string has no operator. </summary>
    Public Shared Function RightOperand(ByVal text As String) As String

        Dim trimmed As String = text.Trim

        If (trimmed.StartsWith(TextTable.ReadText077()) Or trimmed.StartsWith(TextTable.DecodeAt58Len2()) Or trimmed.StartsWith(TextTable.DecodeAt3988Len2())) Then
            ' The result is discarded; the call runs only for its exceptions, so an unclosed or
            ' mismatched leading group is reported before any operator search.
            FindMatchingBracket(text, FirstOpenBracketIndex(text))
        End If

        Dim index As Int32 = FindMainOperator(text)

        If (index = -1) Then Return Nothing

        Select Case text(index)
            Case LogicSymbols.Equivalence(), LogicSymbols.Implication(), LogicSymbols.StrictEquivalence(), LogicSymbols.StrictImplication(), LogicSymbols.Disjunction(), LogicSymbols.Conjunction()
                Dim operand As String = text.Substring(index + 1)
                If (operand.Trim = String.Empty) Then Throw New ErrorCodeException(TextTable.TextAt26170Len44(), index + 1)
                Return operand
            Case LogicSymbols.Negation()
                Dim operand As String = text.Substring(index + 1)
                If (operand.Trim = String.Empty) Then Throw New ErrorCodeException(TextTable.TextAt25526Len50(), index + 1)
                Return operand
            Case LogicSymbols.ExistentialQuantifier(), LogicSymbols.UniversalQuantifier()
                ' The body of a quantifier starts after the first ")" or ":" that follows the
                ' symbol.
                index = text.IndexOfAny(New Char() {")"c, ":"c}, index)
                Dim operand As String = text.Substring(index + 1)
                If (operand.Trim = String.Empty) Then Throw New ErrorCodeException(TextTable.TextAt44652Len38(), index + 1)
                Return operand
            Case "="c, LogicSymbols.Inequality()
                Dim operand As String = text.Substring(index + 1)
                If (operand.Trim = String.Empty) Then Throw New ErrorCodeException(TextTable.TextAt23334Len26(), index + 1)
                Return operand
            Case "("c, "["c, "{"c
                ' The group case uses the trimmed text because IsSingleGroup held, so its first
                ' and last characters are the brackets.
                Dim operand As String = trimmed.Substring(1, trimmed.Length - 2)
                If (operand.Trim = String.Empty) Then Throw New ErrorCodeException(TextTable.TextAt44652Len38(), index + 1)
                Return operand
        End Select

        Return Nothing

    End Function

    ''' <summary> Returns the left operand or nothing if the string has no operator. Brackets don't affect tokenization. </summary>
    Public Shared Function LeftOperand(ByVal text As String) As String

        Dim trimmed As String = text.Trim

        If (trimmed.StartsWith(TextTable.ReadText077()) Or trimmed.StartsWith(TextTable.DecodeAt58Len2()) Or trimmed.StartsWith(TextTable.DecodeAt3988Len2())) Then
            FindMatchingBracket(text, FirstOpenBracketIndex(text))
        End If

        Dim index As Int32 = FindMainOperator(text)

        If (index = -1) Then Return Nothing

        Select Case text(index)
            Case LogicSymbols.Equivalence(), LogicSymbols.Implication(), LogicSymbols.StrictEquivalence(), LogicSymbols.StrictImplication(), LogicSymbols.Disjunction(), LogicSymbols.Conjunction()
                Dim operand As String = text.Substring(0, index)
                If (operand.Trim = String.Empty) Then Throw New ErrorCodeException(TextTable.TextAt18378Len42(), index)
                Return operand
            Case LogicSymbols.Negation()
                ' Negation and groups have no left operand and yield an empty string, while
                ' Nothing means no operator at all.
                Return String.Empty
            Case LogicSymbols.ExistentialQuantifier(), LogicSymbols.UniversalQuantifier()
                Dim endIndex As Int32 = text.IndexOfAny(New Char() {")"c, ":"c}, index)
                If (endIndex = -1) Then Throw New ErrorCodeException(TextTable.TextAt22046Len52(), index)
                ' A header closed by ")" is accepted only in the bracketed-quantifier form, where
                ' the trimmed text starts with TextTable.ReadText077.
                If ((text(endIndex) = ")"c) AndAlso (Not trimmed.StartsWith(TextTable.ReadText077()))) Then Throw New ErrorCodeException(TextTable.TextAt20538Len46(), index)
                ' The bound variable name lies between the quantifier symbol and the header end
                ' and must pass IsValidIdentifier.
                Dim name As String = text.Substring(index + 1, endIndex - index - 1).Trim
                If (IsValidIdentifier(name)) Then Return name
                Throw New ErrorCodeException(TextTable.TextAt20538Len46(), index)
            Case "="c, LogicSymbols.Inequality()
                Dim operand As String = text.Substring(0, index)
                If (operand.Trim = String.Empty) Then Throw New ErrorCodeException(TextTable.TextAt23334Len26(), index)
                Return operand
            Case "("c, "["c, "{"c
                Return String.Empty
        End Select

        Return Nothing

    End Function

    ''' <summary> Returns whether the name of a variable is valid. </summary>
    Public Shared Function IsValidIdentifier(ByVal name As String) As Boolean

        Dim valid As Boolean = True

        Try
            ValidateIdentifier(name)
        Catch ex As ErrorCodeException
            valid = False
        End Try

        Return valid

    End Function

    ''' <summary> Throws an exception if the name of a variable is invalid. </summary>
    Public Shared Sub ValidateIdentifier(ByVal name As String)

        If (name Is Nothing) Then Throw New ErrorCodeException(TextTable.TextAt19564Len38(), 0)
        If (name = String.Empty) Then Throw New ErrorCodeException(TextTable.TextAt19564Len38(), 0)
        ' Rules: not Nothing, not empty, first character a letter, every character a letter or
        ' digit. Error indexes are positions within name.
        If (Not Char.IsLetter(name(0))) Then Throw New ErrorCodeException(TextTable.TextAt32296Len30(), 0)

        Dim position As Int32 = 0

        For Each c As Char In name
            ' Whitespace is tested before the letter-or-digit test so that it gets its own
            ' message.
            If (Char.IsWhiteSpace(c)) Then Throw New ErrorCodeException(TextTable.TextAt38766Len46(), position)
            If (Not Char.IsLetterOrDigit(c)) Then Throw New ErrorCodeException(TextTable.TextAt16732Len48(), position)
            position += 1
        Next

    End Sub

    ''' <summary> Returns the name of the variable in the left factor of the string. </summary>
    Public Shared Function ExtractName(ByVal text As String) As String

        Dim name As String
        ' The name is the text before the first bracket, or the whole text if there is none.
        If FirstOpenBracketIndex(text) = -1 Then name = text.Trim() Else name = text.Substring(0, FirstOpenBracketIndex(text)).Trim()

        Try
            ValidateIdentifier(name)
        Catch ex As ErrorCodeException
            ' The name was trimmed, so the leading whitespace length is added to point back into
            ' text.
            Throw New ErrorCodeException(ex.Message, ex.ErrorCode + LeadingWhitespace(text).Length)
        End Try

        Return name

    End Function

    ''' <summary> Returns the index of the first opening parenthesis. </summary>
    Public Shared Function FirstOpenBracketIndex(ByVal text As String) As Integer

        ' IndexOfAny returns -1 when no bracket is present.
        FirstOpenBracketIndex = text.IndexOfAny(New [Char]() {"("c, "["c, "{"c})

    End Function

    ''' <summary> Returns the index of the last opening parenthesis. Whitespaces are ignored. </summary>
    Public Shared Function LastOpenBracketIndex(ByVal text As String) As Integer

        LastOpenBracketIndex = text.LastIndexOfAny(New [Char]() {"("c, "["c, "{"c})

    End Function

    ''' <summary> Returns the index of the last closing parenthesis. Whitespaces are ignored. </summary>
    Public Shared Function LastCloseBracketIndex(ByVal text As String) As Integer

        LastCloseBracketIndex = text.LastIndexOfAny(New Char() {")"c, "]"c, "}"c})

    End Function

    ''' <summary> Returns the index of the first closing parenthesis. Whitespaces are ignored. </summary>
    Public Shared Function FirstCloseBracketIndex(ByVal text As String) As Integer

        FirstCloseBracketIndex = text.IndexOfAny(New Char() {")"c, "]"c, "}"c})

    End Function

    ''' <summary>
    ''' Returns the index of the closing parenthesis and throws an exception if the parenthesised group is not closed properly.
    ''' </summary>
    Public Shared Function FindMatchingBracket(ByVal text As String, ByVal startIndex As Integer) As Integer
        'If brackets ("()", "[]", "{}") are used, the string need not end with the closing bracket.
        'If whitespace characters occur before or after the group, the index refers to the original string.

        FindMatchingBracket = -1

        Dim groupText As String = text.Substring(startIndex)

        ' startIndex must point at text starting with one of the three TextTable prefixes;
        ' otherwise an ApplicationException is thrown, which the ErrorCodeException handlers do
        ' not catch.
        If (Not (groupText.StartsWith(TextTable.ReadText077()) Or groupText.StartsWith(TextTable.DecodeAt58Len2()) Or groupText.StartsWith(TextTable.DecodeAt3988Len2()))) Then Throw New System.ApplicationException(TextTable.TextAt15658Len44())

        Dim position As Integer = 0
        Dim depth As Integer = 0

        For Each c As Char In groupText
            ' All three bracket kinds share one depth count, and the kind is compared only after
            ' the match is found. Example: "(a]" matches at 2 and then fails the ")" test at 2.
            Select Case c
                Case ")"c, "]"c, "}"c
                    depth -= 1
                    If (depth = 0) Then
                        ' position counts within groupText, so startIndex is added to give an
                        ' index into text.
                        FindMatchingBracket = position + startIndex
                        Exit For
                    End If
                Case "("c, "["c, "{"c
                    depth += 1
            End Select
            position += 1
        Next

        ' An unclosed group is reported at the end of the text without trailing whitespace.
        If (FindMatchingBracket = -1) Then Throw New ErrorCodeException(TextTable.TextAt14912Len44(), text.TrimEnd.Length)

        Select Case text(startIndex)
            Case "("c : If (text(FindMatchingBracket) <> ")"c) Then Throw New ErrorCodeException(TextTable.TextAt13618Len20(), FindMatchingBracket)
            Case "["c : If (text(FindMatchingBracket) <> "]"c) Then Throw New ErrorCodeException(TextTable.TextAt29940Len20(), FindMatchingBracket)
            Case "{"c : If (text(FindMatchingBracket) <> "}"c) Then Throw New ErrorCodeException(TextTable.TextAt12634Len20(), FindMatchingBracket)
        End Select

    End Function

    ''' <summary> Throws an exception if the left factor contains extraneous characters before or after the parenthesised expression. </summary>
    Public Shared Sub ValidateArgumentList(ByVal text As String)

        Dim trimmed As String = text.Trim

        If (Not (trimmed.StartsWith(TextTable.ReadText077()) Or trimmed.StartsWith(TextTable.DecodeAt58Len2()) Or trimmed.StartsWith(TextTable.DecodeAt3988Len2()))) Then Throw New ErrorCodeException(TextTable.TextAt15748Len42(), LeadingWhitespace(text).Length)
        Dim openIndex As Integer = FirstOpenBracketIndex(text)
        ' The group must close on the last non-whitespace character; anything after it is reported
        ' at the character following the closing bracket.
        If (FindMatchingBracket(text, openIndex) < text.TrimEnd.Length - 1) Then Throw New ErrorCodeException(TextTable.TextAt10474Len40(), FindMatchingBracket(text, openIndex) + 1)

    End Sub

    ''' <summary>Returns whether the left factor is parenthesised. Whitespaces are ignored.</summary>
    Public Shared Function IsSingleGroup(ByVal text As String) As Boolean

        Try
            Dim trimmed As String = text.Trim
            If (Not (trimmed.StartsWith(TextTable.ReadText077()) Or trimmed.StartsWith(TextTable.DecodeAt58Len2()) Or trimmed.StartsWith(TextTable.DecodeAt3988Len2()))) Then Return False
            ' Example: "(a)&(b)" closes its first group at 2, before the last index 6, so it is
            ' not a single group.
            If (FindMatchingBracket(trimmed, 0) < trimmed.Length - 1) Then Return False

            Return True
        Catch ex As Exception
            'This should only catch parentheses mismatches.
            Return False
        End Try

    End Function

    ''' <summary> Returns the leading whitespace characters of the string. </summary>
    Public Shared Function LeadingWhitespace(ByVal text As String) As String

        LeadingWhitespace = String.Empty
        For Each c As Char In text
            If Not Char.IsWhiteSpace(c) Then Exit For
            ' TextTable.DecodeAt6Len2 is appended once per leading whitespace character, not the
            ' character itself.
            LeadingWhitespace &= TextTable.DecodeAt6Len2()
        Next

    End Function

    ''' <summary>Returns the trailing whitespace characters of the string.</summary>
    Public Shared Function TrailingWhitespace(ByVal text As String) As String

        TrailingWhitespace = text.Substring(text.TrimEnd.Length)

    End Function

    ''' <summary> Returns the index of the first character after the first whitespace gap, or -1 if there is none. </summary>
    Private Shared Function IndexAfterFirstGap(ByVal text As String) As Int32

        Dim index As Integer = -1
        Dim position As Integer = 0
        Dim gapFound As Boolean = False
        For Each c As Char In text.TrimStart
            ' The position is shifted by the removed leading whitespace to refer to text. Example:
            ' "  ab cd" gives 5.
            If gapFound And Not Char.IsWhiteSpace(c) Then index = position + text.Length - text.TrimStart.Length : Exit For
            If Char.IsWhiteSpace(c) Then gapFound = True
            position += 1
        Next
        Return index

    End Function

    ''' <summary> Returns the text up to and including the first closing parenthesis or colon, trimmed. </summary>
    Public Shared Function HeaderText(ByVal text As String) As String

        Dim endIndex As Int32 = text.IndexOfAny(New Char() {")"c, ":"c})
        ' With neither ")" nor ":" present, endIndex is -1 and the header is empty.
        Dim header As String = text.Substring(0, endIndex + 1).Trim
        HeaderText = header

    End Function

    ''' <summary> Returns the split string as an array. The character delimits subexpressions. Characters inside brackets are ignored. </summary>
    Public Shared Function SplitTopLevel(ByVal text As String, ByVal separator As Char) As String()

        ' The split below uses a one-element array holding Chr(0), so input that already contains
        ' Chr(0) is rejected to keep splits at the replaced separators only.
        If text.IndexOf(Chr(0)) > -1 Then Throw New ErrorCodeException(TextTable.TextAt17708Len52(), text.IndexOf(Chr(0)))

        Dim depth As Int32 = 0
        Dim marked As String = String.Empty

        For Each c As Char In text
            Select Case c
                Case ")"c, "]"c, "}"c : depth -= 1
            End Select
            ' Same depth rule as IndexOfAtDepth. Example: "f(a,b),c" split on "," gives "f(a,b)"
            ' and "c".
            If depth = 0 And c = separator Then marked &= TextTable.TextAt32128Len2() Else marked &= c
            Select Case c
                Case "("c, "["c, "{"c : depth += 1
            End Select
        Next

        Return marked.Split(New Char(0) {})

    End Function

    ''' <summary> Returns the substrings of a function call, if the string is a function call. Whitespaces are ignored. </summary>
    Public Shared Function GetArguments(ByVal text As String) As String()

        text = text.TrimEnd

        Dim openIndex As Integer = FirstOpenBracketIndex(text)

        If openIndex = -1 Then Return Nothing

        Try
            ValidateArgumentList(text.Substring(openIndex))
        Catch ex As ErrorCodeException
            Throw New ErrorCodeException(ex.Message, ex.ErrorCode + openIndex)
        End Try

        ' After ValidateArgumentList the closing bracket is the last character, so the span
        ' excludes both brackets.
        GetArguments = SplitTopLevel(text.Substring(openIndex + 1, text.Length - openIndex - 2), ","c)
        Dim position As Int32 = openIndex + 1

        For Each argument As String In GetArguments
            If (argument.Trim = String.Empty) Then Throw New ErrorCodeException(TextTable.TextAt42216Len34(), position)
            ' position tracks where each argument starts, and the 1 skips the comma. Example: in
            ' "f(a,,b)" the empty argument is reported at 4.
            position += argument.Length + 1
        Next

    End Function

    ''' <summary> Throws an exception if an error occurs while checking the string for validity. </summary>
    Public Shared Sub ValidateExpression(ByVal text As String)

        Dim offset As Int32 = 0

        Try
            ExtractName(text)

            Dim arguments As String() = GetArguments(text)

            ' A name without an argument list is complete.
            If (arguments Is Nothing) Then Exit Sub

            ' offset points at the start of the argument being checked, so errors from the
            ' recursion refer to text.
            offset = FirstOpenBracketIndex(text) + 1

            For Each argument As String In arguments
                ValidateExpression(argument)
                offset += argument.Length + 1
            Next
        Catch ex As ErrorCodeException
            Throw New ErrorCodeException(ex.Message, ex.ErrorCode + offset)
        End Try

    End Sub

    ''' <summary> Returns whether a string is constructed properly. Whitespaces are ignored. </summary>
    Public Shared Function IsValidExpression(ByVal text As String) As Boolean

        IsValidExpression = True

        Try
            ValidateExpression(text)
        Catch ex As ErrorCodeException
            IsValidExpression = False
        End Try

    End Function

    ''' <summary> Throws an exception if the string is no valid code. Whitespaces are ignored. </summary>
    Public Shared Sub ValidateOrThrow(ByVal text As String)

        ValidateExpression(text)

    End Sub

    ''' <summary> Throws an exception if the string is invalid. Brackets are ignored. </summary>
    Public Shared Sub CheckSyntax(ByVal text As String)
        'This is only the first of 2 subs that need to be called to completely check any code.

        Dim offset As Int32 = 0

        Try
            Select Case MainOperator(text)
                Case LogicSymbols.Equivalence(), LogicSymbols.Implication(), LogicSymbols.StrictEquivalence(), LogicSymbols.StrictImplication(), LogicSymbols.Disjunction(), LogicSymbols.Conjunction()
                    CheckSyntax(LeftOperand(text))
                    ' offset is set only after the left operand is checked, so left errors keep
                    ' offset 0 and right errors are shifted past the operator.
                    offset = FindMainOperator(text) + 1
                    CheckSyntax(RightOperand(text))
                Case LogicSymbols.Negation()
                    offset = FindMainOperator(text) + 1
                    CheckSyntax(RightOperand(text))
                Case LogicSymbols.ExistentialQuantifier(), LogicSymbols.UniversalQuantifier()
                    ' Called only for the header checks its exceptions provide.
                    LeftOperand(text)
                    Dim header As String = String.Concat(LeadingWhitespace(text), HeaderText(text))
                    ' Errors in the body are shifted by the leading whitespace plus the header
                    ' length.
                    offset = header.Length
                    CheckSyntax(RightOperand(text))
                Case "("c, "["c, "{"c
                    offset = FindMainOperator(text) + 1
                    CheckSyntax(RightOperand(text))
                Case "="c, LogicSymbols.Inequality()
                    ValidateExpression(LeftOperand(text))
                    offset = FindMainOperator(text) + 1
                    ValidateExpression(RightOperand(text))
                Case Chr(0) 'The string has no operator.
                    ValidateOrThrow(text)
            End Select
        Catch ex As ErrorCodeException
            Throw New ErrorCodeException(ex.Message, ex.ErrorCode + offset)
        End Try

    End Sub

    ''' <summary> Throws an exception if the string or any of its substrings are invalid. </summary>
    Public Shared Sub CheckStatements(ByVal text As String, Optional ByVal useDocumentIndex As Boolean = False, Optional ByVal checkSymbols As Boolean = False)
        'This is the main fire and forget function. useDocumentIndex indicates whether exceptions are thrown with the index of the string
        'or with the index of the original document. checkSymbols triggers the additional symbol check.

        Dim offset As Int32 = 0

        Try
            For Each statement As String In text.Split(";"c)
                If (statement.Trim <> String.Empty) Then
                    CheckSyntax(statement)
                    If checkSymbols Then ThrowIfInvalid(statement)
                End If
                ' The 1 accounts for the ";" removed by Split, so offset stays at the start of the
                ' next statement.
                offset += statement.Length + 1
            Next
        Catch ex As ErrorCodeException
            Dim index As Int32 = ex.ErrorCode + offset
            ' Each Environment.NewLine before the error shortens the index by its length, giving a
            ' position in the text without line breaks.
            If useDocumentIndex Then index = text.Substring(0, index).Replace(Environment.NewLine, String.Empty).Length
            Throw New ErrorCodeException(ex.Message, index)
        End Try

    End Sub

    ''' <summary> Replaces one variable by another in every subexpression.</summary>
    Private Shared Function SubstituteCore(ByVal text As String, ByVal search As String, ByVal replacement As String) As String

        Dim result As String
        search = search.Trim
        replacement = replacement.Trim
        Dim rightPart As String
        rightPart = String.Empty

        Select Case MainOperator(text)
            Case LogicSymbols.Equivalence(), LogicSymbols.Implication(), LogicSymbols.StrictEquivalence(), LogicSymbols.StrictImplication(), LogicSymbols.Disjunction(), LogicSymbols.Conjunction(), "="c, LogicSymbols.Inequality()
                Dim leftPart As String
                leftPart = SubstituteCore(LeftOperand(text), search, replacement)
                rightPart = SubstituteCore(RightOperand(text), search, replacement)
                result = leftPart & MainOperator(text) & rightPart
            Case LogicSymbols.Negation()
                Dim leftPart As String
                leftPart = LeadingWhitespace(text)
                rightPart = SubstituteCore(RightOperand(text), search, replacement)
                result = leftPart & MainOperator(text) & rightPart
            Case LogicSymbols.ExistentialQuantifier(), LogicSymbols.UniversalQuantifier()
                Dim leftPart As String
                leftPart = LeadingWhitespace(text) & HeaderText(text)
                ' A quantifier that binds the searched variable shadows it, so its body is kept
                ' unchanged.
                If (LeftOperand(text) = search) Then rightPart = RightOperand(text) Else rightPart = SubstituteCore(RightOperand(text), search, replacement)
                result = leftPart & rightPart
            Case "("c, "["c, "{"c
                Dim leftPart As String
                leftPart = LeadingWhitespace(text)
                rightPart = SubstituteCore(RightOperand(text), search, replacement)
                ' The text from the last closing bracket on keeps the closing bracket and any
                ' trailing whitespace.
                result = leftPart & MainOperator(text) & rightPart & text.Substring(LastCloseBracketIndex(text))
            Case Chr(0)
                ' Substitute only calls this after search passes IsValidIdentifier, so search
                ' holds only letters and digits when placed into the pattern.
                result = Regex.Replace(text, TextTable.ReadText027() & search & TextTable.ReadText027(), replacement)
        End Select

        Return result

    End Function

    ''' <summary> Returns the string with variable replaced by another. </summary>
    Public Shared Function Substitute(ByVal text As String, ByVal search As String, ByVal replacement As String) As String

        search = search.Trim
        replacement = replacement.Trim

        Try
            CheckSyntax(text)
        Catch ex As ErrorCodeException
            Throw New ErrorCodeException(TextTable.TextAt7342Len58() & ex.Message, ex.ErrorCode)
        End Try

        If Not IsValidIdentifier(search) Then Throw New ErrorCodeException(TextTable.TextAt43594Len132(), 0)

        Try
            ValidateExpression(replacement)
        Catch ex As ErrorCodeException
            Throw New ErrorCodeException(TextTable.TextAt19058Len52() & ex.Message, ex.ErrorCode)
        End Try

        Return SubstituteCore(text, search, replacement)

    End Function

    ''' <summary> Returns a converted line of code. Whitespaces and brackets are ignored. </summary>
    Public Shared Function ToCanonical(ByVal text As String) As String

        ToCanonical = String.Empty
        text = RemoveWhitespace(text)
        Dim leftPart, rightPart As String
        leftPart = LeftOperand(text)
        rightPart = RightOperand(text)

        Select Case MainOperator(text)
            Case LogicSymbols.Conjunction() : ToCanonical = TextTable.TextAt2744Len8() & ToCanonical(leftPart) & TextTable.ReadText076() & ToCanonical(rightPart) & TextTable.DecodeAt648Len2()
            Case LogicSymbols.Disjunction() : ToCanonical = TextTable.TextAt2250Len6() & ToCanonical(leftPart) & TextTable.ReadText076() & ToCanonical(rightPart) & TextTable.DecodeAt648Len2()
            ' Plain and strict forms map to the same output so that AreEquivalent treats them as
            ' equal.
            Case LogicSymbols.Implication(), LogicSymbols.StrictImplication() : ToCanonical = TextTable.TextAt1842Len16() & ToCanonical(leftPart) & TextTable.ReadText076() & ToCanonical(rightPart) & TextTable.DecodeAt648Len2()
            Case LogicSymbols.Equivalence(), LogicSymbols.StrictEquivalence() : ToCanonical = TextTable.TextAt1626Len12() & ToCanonical(leftPart) & TextTable.ReadText076() & ToCanonical(rightPart) & TextTable.DecodeAt648Len2()
            Case LogicSymbols.Negation() : ToCanonical = TextTable.TextAt1176Len8() & ToCanonical(rightPart) & TextTable.DecodeAt648Len2()
            Case LogicSymbols.UniversalQuantifier() : ToCanonical = TextTable.TextAt35044Len16() & ToCanonical(leftPart) & TextTable.TextAt134Len4() & ToCanonical(rightPart) & TextTable.DecodeAt648Len2()
            Case LogicSymbols.ExistentialQuantifier() : ToCanonical = TextTable.TextAt44Len16() & ToCanonical(leftPart) & TextTable.TextAt134Len4() & ToCanonical(rightPart) & TextTable.DecodeAt648Len2()
            ' Groups are dropped, so redundant brackets and bracket kinds do not affect the
            ' canonical form.
            Case "("c, "["c, "{"c : ToCanonical = ToCanonical(rightPart)
            Case "="c : ToCanonical = TextTable.TextAt7704Len12() & ToCanonical(leftPart) & TextTable.ReadText076() & ToCanonical(rightPart) & TextTable.DecodeAt648Len2()
            Case LogicSymbols.Inequality() : ToCanonical = TextTable.TextAt20002Len20() & ToCanonical(leftPart) & TextTable.ReadText076() & ToCanonical(rightPart) & TextTable.TextAt4104Len4()
            Case Chr(0)
                ' Inside a leaf, bracket kinds are unified so that "f[a]" and "f(a)" compare
                ' equal.
                Dim plain As String = text.Replace("["c, "("c)
                plain = plain.Replace("{"c, "("c)
                plain = plain.Replace("]"c, ")"c)
                plain = plain.Replace("}"c, ")"c)
                ToCanonical = plain
        End Select

        Return ToCanonical

    End Function

    ''' <summary> Returns the string in human-readable form. Whitespaces are removed. </summary>
    Public Shared Function ToDisplayString(ByVal text As String) As String

        ToDisplayString = String.Empty
        text = RemoveWhitespace(text)
        Dim leftPart, rightPart As String
        leftPart = LeftOperand(text)
        rightPart = RightOperand(text)

        Select Case MainOperator(text)
            Case LogicSymbols.Conjunction() : ToDisplayString = TextTable.ReadText077() & ToDisplayString(leftPart) & TextTable.TextAt42610Len6() & ToDisplayString(rightPart) & TextTable.DecodeAt648Len2()
            Case LogicSymbols.Disjunction() : ToDisplayString = TextTable.ReadText077() & ToDisplayString(leftPart) & TextTable.TextAt42804Len6() & ToDisplayString(rightPart) & TextTable.DecodeAt648Len2()
            Case LogicSymbols.Implication(), LogicSymbols.StrictImplication() : ToDisplayString = TextTable.ReadText077() & ToDisplayString(leftPart) & TextTable.TextAt5492Len8() & ToDisplayString(rightPart) & TextTable.DecodeAt648Len2()
            Case LogicSymbols.Equivalence(), LogicSymbols.StrictEquivalence() : ToDisplayString = TextTable.ReadText077() & ToDisplayString(leftPart) & TextTable.TextAt42298Len10() & ToDisplayString(rightPart) & TextTable.DecodeAt648Len2()
            Case LogicSymbols.Negation() : ToDisplayString = TextTable.TextAt37468Len2() & ToDisplayString(rightPart)
            Case LogicSymbols.UniversalQuantifier() : ToDisplayString = TextTable.TextAt33052Len6() & ToDisplayString(leftPart) & TextTable.TextAt12928Len6() & ToDisplayString(rightPart) & TextTable.DecodeAt648Len2()
            Case LogicSymbols.ExistentialQuantifier() : ToDisplayString = TextTable.TextAt40012Len6() & ToDisplayString(leftPart) & TextTable.TextAt12928Len6() & ToDisplayString(rightPart) & TextTable.DecodeAt648Len2()
            Case "("c, "["c, "{"c : ToDisplayString = ToDisplayString(rightPart)
            Case "="c : ToDisplayString = ToDisplayString(leftPart) & TextTable.DecodeAt25290Len6() & ToDisplayString(rightPart)
            Case LogicSymbols.Inequality() : ToDisplayString = ToDisplayString(leftPart) & TextTable.TextAt41150Len8() & ToDisplayString(rightPart)
            Case Chr(0)
                Dim plain As String = text.Replace("["c, "("c)
                plain = plain.Replace("{"c, "("c)
                plain = plain.Replace("]"c, ")"c)
                plain = plain.Replace("}"c, ")"c)
                ToDisplayString = plain
        End Select

    End Function

    ''' <summary>Splits a string into a list of strings. Returns a list of simplified printable lines of code.</summary>
    Public Shared Function SplitExpressions(ByVal text As String, ByVal separators As String()) As List(Of String)
        'Removes whitespaces from the string first.

        text = RemoveWhitespace(text)
        Dim lines As New List(Of String)
        Dim lineNumber As Integer = 1

        ' RemoveEmptyEntries skips empty pieces, so lineNumber counts only nonempty expressions.
        For Each expression As String In text.Split(separators, StringSplitOptions.RemoveEmptyEntries)

            Try
                CheckSyntax(expression)
            Catch ex As Exception
                ' The original message is dropped and only the line number is reported.
                Throw New ApplicationException(TextTable.TextAt23190Len48() & lineNumber.ToString() & TextTable.DecodeAt42Len2())
            End Try

            lineNumber += 1
            lines.Add(Normalize(expression))

        Next

        Return lines

    End Function

    ''' <summary>Returns a simplified printable line of code.</summary>
    Public Shared Function Normalize(ByVal text As String) As String

        Dim result As String = NormalizeCore(text, True)
        ' StripOuterGroups loops until the main operator is no bracket, so the returned line never
        ' is one group spanning the whole text.
        result = StripOuterGroups(result)
        Return result

    End Function

    Private Shared Function NormalizeCore(ByVal text As String, ByVal convertHeaders As Boolean) As String
        'Whitespaces are removed.

        'convertHeaders determines whether quantifier headers are written without enclosing brackets.
        'It is turned off for left operands in nested calls.

        Dim result As String = String.Empty
        text = RemoveWhitespace(text)
        Dim leftPart As String = LeftOperand(text)
        Dim rightPart As String = RightOperand(text)

        Select Case MainOperator(text)
            ' Left operands are normalized with convertHeaders False, so a quantifier there keeps
            ' its enclosing brackets.
            Case LogicSymbols.Conjunction() : result = NormalizeCore(leftPart, False) & TextTable.DecodeAt6Len2() & LogicSymbols.Conjunction() & TextTable.DecodeAt6Len2() & NormalizeCore(rightPart, convertHeaders)
            Case LogicSymbols.Disjunction() : result = NormalizeCore(leftPart, False) & TextTable.DecodeAt6Len2() & LogicSymbols.Disjunction() & TextTable.DecodeAt6Len2() & NormalizeCore(rightPart, convertHeaders)

            Case LogicSymbols.Implication(), LogicSymbols.StrictImplication()
                If UpdateSettings.DoubleArrows = True Then
                    ' DoubleArrows decides which of the two implication symbols is written;
                    ' either input form yields the same output.
                    result = NormalizeCore(leftPart, False) & TextTable.DecodeAt6Len2() & LogicSymbols.StrictImplication() & TextTable.DecodeAt6Len2() & NormalizeCore(rightPart, convertHeaders)
                Else
                    result = NormalizeCore(leftPart, False) & TextTable.DecodeAt6Len2() & LogicSymbols.Implication() & TextTable.DecodeAt6Len2() & NormalizeCore(rightPart, convertHeaders)
                End If
            Case LogicSymbols.Equivalence(), LogicSymbols.StrictEquivalence()
                If UpdateSettings.DoubleArrows = True Then
                    result = NormalizeCore(leftPart, False) & TextTable.DecodeAt6Len2() & LogicSymbols.StrictEquivalence() & TextTable.DecodeAt6Len2() & NormalizeCore(rightPart, convertHeaders)
                Else
                    result = NormalizeCore(leftPart, False) & TextTable.DecodeAt6Len2() & LogicSymbols.Equivalence() & TextTable.DecodeAt6Len2() & NormalizeCore(rightPart, convertHeaders)
                End If

            Case LogicSymbols.Negation()
                result = LogicSymbols.Negation() & NormalizeCore(rightPart, convertHeaders)

            Case LogicSymbols.UniversalQuantifier(), LogicSymbols.ExistentialQuantifier()
                If (UpdateSettings.ColonQuantifiers) Then
                    If convertHeaders Then
                        rightPart = StripOuterGroups(rightPart)
                        result = MainOperator(text) & leftPart & TextTable.DecodeAt1202Len4() & NormalizeCore(rightPart, True)
                    Else
                        Dim openBracket As Char = LogicSymbols.OpenParen
                        ' The enclosing bracket is the strongest kind found in the body: "{" if
                        ' any, else "[" if any, else "(". Example: the body "a&[b|c]" gives "["
                        ' and "]".
                        For Each c As Char In rightPart
                            If (c = "["c) AndAlso (openBracket <> "{"c) Then openBracket = c
                            If (c = "{"c) Then openBracket = c
                        Next
                        Dim closeBracket As Char = LogicSymbols.CloseParen
                        If (openBracket = "["c) Then closeBracket = LogicSymbols.CloseBracket
                        If (openBracket = "{"c) Then closeBracket = LogicSymbols.CloseBrace

                        rightPart = StripOuterGroups(rightPart)
                        result = openBracket & MainOperator(text) & leftPart & TextTable.DecodeAt1202Len4() & NormalizeCore(rightPart, True) & closeBracket
                    End If
                Else
                    ' Without the option the header stays in brackets, and the body follows it.
                    result = TextTable.ReadText077() & MainOperator(text) & leftPart & TextTable.DecodeAt648Len2() & NormalizeCore(rightPart, convertHeaders)
                End If

            Case LogicSymbols.OpenParen
                ' A group that directly holds another single group collapses to the inner one;
                ' otherwise the same kind of bracket is written back.
                If IsSingleGroup(rightPart) Then result = NormalizeCore(rightPart, convertHeaders) Else result = TextTable.ReadText077() & NormalizeCore(rightPart, True) & TextTable.DecodeAt648Len2()
            Case LogicSymbols.OpenBracket
                If IsSingleGroup(rightPart) Then result = NormalizeCore(rightPart, convertHeaders) Else result = TextTable.DecodeAt58Len2() & NormalizeCore(rightPart, True) & TextTable.DecodeAt134Len2()
            Case LogicSymbols.OpenBrace
                If IsSingleGroup(rightPart) Then result = NormalizeCore(rightPart, convertHeaders) Else result = TextTable.DecodeAt3988Len2() & NormalizeCore(rightPart, True) & TextTable.DecodeAt3992Len2()
            Case "="c
                result = NormalizeCore(leftPart, False) & TextTable.ReadText050() & NormalizeCore(rightPart, convertHeaders)
            Case LogicSymbols.Inequality()
                result = NormalizeCore(leftPart, False) & LogicSymbols.Inequality() & NormalizeCore(rightPart, convertHeaders)
            Case Chr(0)
                result = text
        End Select

        Return result

    End Function

    ''' <summary> Throws an exception if the string's symbols are invalid. </summary>
    Public Shared Sub ThrowIfInvalid(ByVal text As String)

        Dim validationError As ErrorCodeException = Nothing
        If Not TryValidate(text, validationError) Then Throw validationError

    End Sub

    ''' <summary> Returns whether the string's symbols are valid. </summary>
    Public Shared Function TryValidate(ByVal text As String, Optional ByRef validationError As ErrorCodeException = Nothing) As Boolean

        Dim index As Int32
        Dim balance As Int32

        validationError = Nothing

        If UpdateSettings.ColonQuantifiers Then

            balance = 0
            For Each c As Char In text
                Select Case c
                    Case LogicSymbols.ExistentialQuantifier(), LogicSymbols.UniversalQuantifier()
                        ' Each quantifier must be closed by one colon, and balance counts the
                        ' unmatched quantifiers. Example: two quantifiers and one colon give 1,
                        ' which gets its own message.
                        balance += 1
                        Continue For
                    Case ":"c
                        balance -= 1
                End Select
            Next
            If Not (balance = 0) Then
                Dim message As String = balance.ToString() & TextTable.TextAt1284Len72()
                If balance = 1 Then message = TextTable.TextAt37518Len74()
                validationError = New ErrorCodeException(message, 0)
                Return False
            End If

        Else

            ' Without ColonQuantifiers any colon is an error.
            Dim colonIndex As Integer = text.IndexOf(":"c)
            If (colonIndex > -1) Then
                validationError = New ErrorCodeException(TextTable.TextAt23606Len56(), colonIndex)
                Return False
            End If

        End If

        index = -1
        ' Only the implication symbol selected by DoubleArrows is allowed; the check is
        ' skipped when both symbols are the same character.
        If LogicSymbols.Implication() <> LogicSymbols.StrictImplication() Then
            If Not UpdateSettings.DoubleArrows Then
                index = text.IndexOf(LogicSymbols.StrictImplication())
            Else
                index = text.IndexOf(LogicSymbols.Implication())
            End If
            If index > -1 Then validationError = New ErrorCodeException(TextTable.TextAt36018Len56(), index)
        End If
        If LogicSymbols.Equivalence() <> LogicSymbols.StrictEquivalence() Then
            If Not UpdateSettings.DoubleArrows Then
                index = text.IndexOf(LogicSymbols.StrictEquivalence())
            Else
                index = text.IndexOf(LogicSymbols.Equivalence())
            End If
            ' When both an implication and an equivalence error exist, this later one is the one
            ' returned.
            If index > -1 Then validationError = New ErrorCodeException(TextTable.TextAt14856Len56(), index)
        End If

        Return validationError Is Nothing

    End Function

    ''' <summary> Returns the string with the argument inserted into every quantifier. Brackets are ignored.</summary>
    Public Shared Function SubstituteArgument(ByVal text As String, ByVal argument As String) As String

        SubstituteArgument = String.Empty
        Dim leftPart, rightPart As String
        leftPart = LeftOperand(text)
        rightPart = RightOperand(text)

        Select Case MainOperator(text)
            Case LogicSymbols.Conjunction(), LogicSymbols.Disjunction(), LogicSymbols.Implication(), LogicSymbols.Equivalence(), LogicSymbols.StrictImplication(), LogicSymbols.StrictEquivalence(), "="c, LogicSymbols.Inequality()
                SubstituteArgument = SubstituteArgument(leftPart, argument) & MainOperator(text) & SubstituteArgument(rightPart, argument)
            Case LogicSymbols.Negation()
                SubstituteArgument = LeadingWhitespace(text) & LogicSymbols.Negation() & SubstituteArgument(rightPart, argument)
            Case LogicSymbols.UniversalQuantifier() 'All other cases merely serve to trim the format
                ' Universal quantifiers join the argument condition with implication, existential
                ' ones with conjunction.
                SubstituteArgument = HeaderText(text) & TextTable.ReadText077() & argument & TextTable.ReadText077() & leftPart & TextTable.TextAt840Len4() & LogicSymbols.Implication() & TextTable.DecodeAt6Len2() & SubstituteArgument(rightPart, argument).Trim & TextTable.DecodeAt648Len2()
            Case LogicSymbols.ExistentialQuantifier()
                SubstituteArgument = HeaderText(text) & TextTable.ReadText077() & argument & TextTable.ReadText077() & leftPart & TextTable.TextAt840Len4() & LogicSymbols.Conjunction() & TextTable.DecodeAt6Len2() & SubstituteArgument(rightPart, argument).Trim & TextTable.DecodeAt648Len2()
            Case "("c, "["c, "{"c
                SubstituteArgument = LeadingWhitespace(text) & TextTable.ReadText077() & SubstituteArgument(rightPart, argument) & TextTable.DecodeAt648Len2() & TrailingWhitespace(text)
            Case Chr(0)
                Dim plain As String = text.Replace("["c, "("c)
                plain = plain.Replace("{"c, "("c)
                plain = plain.Replace("]"c, ")"c)
                plain = plain.Replace("}"c, ")"c)
                SubstituteArgument = plain
        End Select

    End Function

    ''' <summary> Returns whether the expression, apart from leading quantifiers and groups, contains no quantifier. </summary>
    Public Shared Function IsAtomic(ByVal text As String) As Boolean

        ' Called for its exceptions; only the right operand is used.
        LeftOperand(text)
        Dim rightPart As String = RightOperand(text)

        Select Case MainOperator(text)
            ' Leading quantifiers and groups are peeled off before the rest is checked for
            ' quantifier symbols.
            Case LogicSymbols.UniversalQuantifier(), LogicSymbols.ExistentialQuantifier(), "("c, "["c, "{"c : IsAtomic = IsAtomic(rightPart)
            Case Else : IsAtomic = Not text.Contains(LogicSymbols.UniversalQuantifier().ToString) And Not text.Contains(LogicSymbols.ExistentialQuantifier().ToString)
        End Select

    End Function

    ''' <summary> Returns whether two strings have the same canonical form. Whitespaces and brackets are ignored. </summary>
    Public Shared Function AreEquivalent(ByVal first As String, ByVal second As String) As Boolean

        Return ToCanonical(first) = ToCanonical(second)

    End Function

    ''' <summary> Returns whether one string is the negation of the other. Whitespaces and brackets are ignored.</summary>
    Public Shared Function AreComplementary(ByVal first As String, ByVal second As String) As Boolean

        ' The negation of first is compared with second and the other way round; a double negation
        ' is not reduced to its operand.
        Return AreEquivalent(WrapInGroup(first), second) Or AreEquivalent(first, WrapInGroup(second))

    End Function

    ''' <summary> Returns the negation of the string, placed in brackets of the given kind.</summary>
    Public Shared Function WrapInGroup(ByVal text As String, Optional ByVal bracketKind As Integer = 1) As String

        Select Case bracketKind
            ' Kinds 1 and below use the first bracket style, 2 the second, 3 and above the third.
            Case Is <= 1
                Return LogicSymbols.Negation() & TextTable.ReadText077() & text & TextTable.DecodeAt648Len2()
            Case 2
                Return LogicSymbols.Negation() & TextTable.DecodeAt58Len2() & text & TextTable.DecodeAt134Len2()
            Case Else
                Return LogicSymbols.Negation() & TextTable.DecodeAt3988Len2() & text & TextTable.DecodeAt3992Len2()
        End Select

    End Function

    ''' <summary> Removes the enclosing brackets of an expression.</summary>
    Public Shared Function StripOuterGroups(ByVal text As String) As String

        ' The loop ends when MainOperator returns Chr(0) or any operator that is not an opening
        ' bracket.
        While IsOpenBracket(MainOperator(text))
            text = RightOperand(text)
        End While

        Return text.Trim

    End Function

    ''' <summary> Returns whether the character is an opening bracket.</summary>
    Public Shared Function IsOpenBracket(ByVal c As Char) As Boolean

        If c = "("c Or c = "["c Or c = "{"c Then Return True
        Return False

    End Function

    ''' <summary> Returns whether the character is a closing bracket.</summary>
    Public Shared Function IsCloseBracket(ByVal c As Char) As Boolean

        If c = ")"c Or c = "]"c Or c = "}"c Then Return True
        Return False

    End Function

    ''' <summary> Returns the input string with the symbols converted to plain text.</summary>
    Public Shared Function ToAsciiOperators(ByVal text As String) As String

        ' Plain and strict forms map to the same text, so converting back picks one form by
        ' DoubleArrows.
        Return text.Replace(LogicSymbols.Conjunction(), "&"c).Replace(LogicSymbols.Disjunction(), "|"c).Replace(LogicSymbols.Negation(), "~"c).Replace(LogicSymbols.Implication(), TextTable.TextAt5494Len4()).Replace(LogicSymbols.Equivalence(), TextTable.TextAt32130Len6()).Replace(LogicSymbols.StrictImplication(), TextTable.TextAt5494Len4()).Replace(LogicSymbols.StrictEquivalence(), TextTable.TextAt32130Len6()).Replace(LogicSymbols.ExistentialQuantifier(), TextTable.ReadText172()).Replace(LogicSymbols.UniversalQuantifier(), TextTable.TextAt384Len2()).Replace(LogicSymbols.Inequality(), TextTable.TextAt37468Len4())

    End Function

    ''' <summary> Returns the input string with each symbol's True variant replaced by its False variant.</summary>
    Public Shared Function ToFalseLiterals(ByVal text As String) As String

        Return text.Replace(LogicSymbols.Conjunction(True), LogicSymbols.Conjunction(False)).Replace(LogicSymbols.Disjunction(True), LogicSymbols.Disjunction(False)).Replace(LogicSymbols.Negation(True), LogicSymbols.Negation(False)).Replace(LogicSymbols.Implication(True), LogicSymbols.Implication(False)).Replace(LogicSymbols.Equivalence(True), LogicSymbols.Equivalence(False)).Replace(LogicSymbols.StrictImplication(True), LogicSymbols.StrictImplication(False)).Replace(LogicSymbols.StrictEquivalence(True), LogicSymbols.StrictEquivalence(False)).Replace(LogicSymbols.ExistentialQuantifier(True), LogicSymbols.ExistentialQuantifier(False)).Replace(LogicSymbols.UniversalQuantifier(True), LogicSymbols.UniversalQuantifier(False)).Replace(LogicSymbols.Inequality(True), LogicSymbols.Inequality(False))

    End Function

    ''' <summary> Returns the input string with each symbol's False variant replaced by its True variant.</summary>
    Public Shared Function ToTrueLiterals(ByVal text As String) As String

        ' Both False forms of implication and of equivalence become the True form selected by
        ' DoubleArrows.
        Return text.Replace(LogicSymbols.Conjunction(False), LogicSymbols.Conjunction(True)).Replace(LogicSymbols.Disjunction(False), LogicSymbols.Disjunction(True)).Replace(LogicSymbols.Negation(False), LogicSymbols.Negation(True)).Replace(LogicSymbols.Implication(False), If(UpdateSettings.DoubleArrows, LogicSymbols.StrictImplication(True), LogicSymbols.Implication(True))).Replace(LogicSymbols.Equivalence(False), If(UpdateSettings.DoubleArrows, LogicSymbols.StrictEquivalence(True), LogicSymbols.Equivalence(True))).Replace(LogicSymbols.StrictImplication(False), If(UpdateSettings.DoubleArrows, LogicSymbols.StrictImplication(True), LogicSymbols.Implication(True))).Replace(LogicSymbols.StrictEquivalence(False), If(UpdateSettings.DoubleArrows, LogicSymbols.StrictEquivalence(True), LogicSymbols.Equivalence(True))).Replace(LogicSymbols.ExistentialQuantifier(False), LogicSymbols.ExistentialQuantifier(True)).Replace(LogicSymbols.UniversalQuantifier(False), LogicSymbols.UniversalQuantifier(True)).Replace(LogicSymbols.Inequality(False), LogicSymbols.Inequality(True))

    End Function

    ''' <summary> Returns the input string with plain text converted to symbols.</summary>
    Public Shared Function FromAsciiOperators(ByVal text As String) As String

        Dim result As String = text
        result = result.Replace("&"c, LogicSymbols.Conjunction())
        result = result.Replace("|"c, LogicSymbols.Disjunction())
        result = result.Replace(TextTable.TextAt37468Len4(), LogicSymbols.Inequality())
        result = result.Replace("~"c, LogicSymbols.Negation())

        ' Same choice by DoubleArrows as in ToTrueLiterals and NormalizeCore.
        If UpdateSettings.DoubleArrows Then
            result = result.Replace(TextTable.TextAt32130Len6(), LogicSymbols.StrictEquivalence())
            result = result.Replace(TextTable.TextAt5494Len4(), LogicSymbols.StrictImplication())
        Else
            result = result.Replace(TextTable.TextAt32130Len6(), LogicSymbols.Equivalence())
            result = result.Replace(TextTable.TextAt5494Len4(), LogicSymbols.Implication())
        End If

        result = result.Replace(TextTable.ReadText172(), LogicSymbols.ExistentialQuantifier())
        result = result.Replace(TextTable.TextAt384Len2(), LogicSymbols.UniversalQuantifier())

        Return result

    End Function

    ''' <summary> Returns the string between two text constants. </summary>
    Friend Shared Function ExtractBetween(ByVal text As String, ByVal startMarker As String, ByVal endMarker As String) As String

        Dim startMarkers As String() = New String() {startMarker}
        Dim endMarkers As String() = New String() {endMarker}

        If Not text.Contains(startMarker) Then Throw New TargetMismatchException(TextTable.TextAt8624Len32() & startMarker & TextTable.TextAt32856Len22())
        ' Only the first start marker counts, and the result ends at the first end marker after
        ' it. Example: "a[b]c[d]" with "[" and "]" gives "b".
        text = text.Split(startMarkers, StringSplitOptions.None)(1)
        If Not text.Contains(endMarker) Then Throw New TargetMismatchException(TextTable.TextAt8624Len32() & endMarker & TextTable.TextAt32856Len22())
        ExtractBetween = text.Split(endMarkers, StringSplitOptions.None)(0)

    End Function

    ''' <summary> Returns the statements of the string, each in brackets, joined by conjunctions. </summary>
    Public Shared Function JoinStatements(ByVal text As String) As String

        Dim statements As String() = text.Split(";"c)

        JoinStatements = String.Empty

        For Each statement As String In statements

            If statement.Trim <> String.Empty Then

                ' Each nonempty statement is trimmed and wrapped; input with no nonempty statement
                ' gives an empty string.
                statement = TextTable.DecodeAt3988Len2() & statement.Trim & TextTable.DecodeAt3992Len2()
                If (JoinStatements <> String.Empty) Then JoinStatements &= LogicSymbols.Conjunction() & statement Else JoinStatements &= statement

            End If

        Next

    End Function

End Class
