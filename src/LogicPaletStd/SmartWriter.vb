' Writes typed text into an editor box with logic-aware adjustments. After a quantifier symbol it
' adds a suffix, and it consumes or steps around a '*' that follows the caret. SmartWrite copies
' the box's text, caret and selection into a StringWithCaret and edits that copy. It then writes
' back only the changed span, described by two counts: how many original characters from the old
' caret are replaced, and how many new characters take their place.
Imports App.Editor
Namespace Global.LogicPaletStd
Public Class SmartWriter

    Public Shared Sub SmartWrite(ByVal box As ContentModel, ByVal str As String)

        Dim scaret As StringWithCaret = Nothing

        scaret.Text = box.Text
        scaret.CaretIndex = box.SelectionStart
        scaret.SelectionLength = box.SelectionLength

        Dim ocaret As Integer = box.SelectionStart
        Dim osel As Integer = box.SelectionLength

        Dim nsel As Integer = 0
        Dim ncaret As Integer = 0

        scaret.SmartWrite(str, nsel, ncaret)

        ' The box selection is resized to the source count before replacing, so every original
        ' character the edit removed is overwritten. For example, typing with no selection and
        ' consuming one '*' gives nsel 1.
        If nsel <> osel Then
            box.SelectionLength = nsel
        End If

        ' The replacement is the edited copy from the old caret for ncaret characters. This covers
        ' the typed text, any added suffix and any characters the caret stepped over.
        box.ReplaceSelection(scaret.Text.Substring(ocaret, ncaret))

        box.Select(scaret.CaretIndex, 0)

    End Sub

    Public Structure StringWithCaret

        ''' <summary>
        ''' The counts start as the selection length and the length of str. They grow for each later
        ''' character that is deleted (source), inserted (target) or stepped over (both).
        ''' </summary>
        Public Sub SmartWrite(ByVal str As String,
                     Optional ByRef sourceCriticalRegionLength As Integer = 0,
                     Optional ByRef targetCriticalRegionLength As Integer = 0)

            sourceCriticalRegionLength = SelectionLength
            targetCriticalRegionLength = str.Length

            ' Empty input, or input containing one fixed sequence, is refused before anything is
            ' edited.
            If str.Length = 0 Then
                Throw New InvalidOperationException(TextTable.DecodeAt20682Len148())
            ElseIf str.Contains(TextTable.DecodeAt7190Len4()) Then
                Throw New InvalidOperationException(TextTable.DecodeAt17464Len150())
            End If


            Insert(str)

            Dim preceedingText As String = Me.PreceedingText()

            ' Dropping the just-inserted str leaves the text before the insertion point, so the
            ' quantifier test looks at what preceded the typed text.
            preceedingText = preceedingText.Substring(0, preceedingText.Length - str.Length)

            If preceedingText.Trim(" "c).EndsWith(LogicSymbols.UniversalQuantifier()) Or preceedingText.Trim(" "c).EndsWith(LogicSymbols.ExistentialQuantifier()) Then

                ' ColonQuantifiers chooses which suffix follows a quantifier, and the target count
                ' is raised by 2 or 1 to match.
                If UpdateSettings.ColonQuantifiers Then

                    Insert(TextTable.DecodeAt1202Len4())

                    targetCriticalRegionLength += 2

                Else

                    Insert(TextTable.DecodeAt648Len2())

                    targetCriticalRegionLength += 1

                End If

            ElseIf str.Contains(TextTable.DecodeAt3440Len2()) Then

                ' A '*' already after the caret is consumed instead of inserting closing text. In
                ' that case the caret then lands on the first '*' of str. For example, with str of
                ' length 5 and '*' at index 2, the caret moves back 3 places.
                If NextCharacter() = "*"c Then
                    DeleteNextCharacter()
                    sourceCriticalRegionLength += 1
                Else

                    Insert(TextTable.DecodeAt6Len2())
                    MoveCaret(-1)
                    targetCriticalRegionLength += 1
                End If

                MoveCaret(str.IndexOf("*"c) - str.Length)

            Else

                ' Comparing against a missing next character yields Nothing, which If treats as
                ' false, so reaching the end of the text ends each check.
                If NextCharacter() = "*"c Then

                    DeleteNextCharacter()
                    sourceCriticalRegionLength += 1

                    ' Close brackets exist in both the old and the new text, so stepping over them
                    ' raises both counts. After them, one space is deleted and one comma is
                    ' stepped over.
                    Do While NextCharacter().HasValue AndAlso ExpressionUtil.IsCloseBracket(NextCharacter().Value)
                        MoveCaret(1)
                        sourceCriticalRegionLength += 1
                        targetCriticalRegionLength += 1
                    Loop

                    If NextCharacter() = " "c Then

                        DeleteNextCharacter()
                        sourceCriticalRegionLength += 1

                    End If

                    If NextCharacter() = ","c Then

                        MoveCaret(1)
                        sourceCriticalRegionLength += 1
                        targetCriticalRegionLength += 1

                    End If

                End If

            End If

        End Sub

        Public Text As String

        Public CaretIndex As Integer

        Public SelectionLength As Integer

        ''' <summary>
        ''' The selection is replaced by str, leaving the caret after it and nothing selected.
        ''' </summary>
        Private Sub Insert(ByVal str As String)

            Text = Text.Remove(CaretIndex, SelectionLength)
            Text = Text.Insert(CaretIndex, str)

            CaretIndex += str.Length
            SelectionLength = 0

        End Sub

        Private Function NextCharacter() As Char?
            If CaretIndex < Text.Length Then
                Return Text(CaretIndex)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Does nothing at the end of the text. Because the selection starts at the caret, a
        ''' removed character also shortens a non-empty selection.
        ''' </summary>
        Private Sub DeleteNextCharacter()
            If CaretIndex < Text.Length Then
                Text = Text.Remove(CaretIndex, 1)

                If SelectionLength > 0 Then
                    SelectionLength += -1
                End If
            End If
        End Sub

        Private Function PreceedingText() As String
            Return Text.Substring(0, CaretIndex)
        End Function

        ''' <summary>
        ''' The caret is clamped to 0..Text.Length, so moves that are too long stop at either end.
        ''' </summary>
        Private Sub MoveCaret(ByVal steps As Integer)
            CaretIndex += steps

            If CaretIndex < 0 Then
                CaretIndex = 0
            End If

            If CaretIndex > Text.Length Then
                CaretIndex = Text.Length
            End If

        End Sub

    End Structure

End Class
End Namespace
