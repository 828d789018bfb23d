' Backs an editor that keeps three editable lists of name/tuple rows, a size value limited to 0–9,
' and status text for the view. ToTuples turns the rows into a PuzzleDefinition, and LoadTuples
' turns one back into rows; XML import, export and reload all pass through these two methods.
' TestTuplesAsync checks the rows by building a definition and reports any error through
' StatusText, StatusKind and a message box. ValidateAndRunAsync splits the main panel's text on
' semicolons and solves each part in turn, one cancellation source per part, which
' CancelValidation can cancel.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Xml

Public Class TupleEditorViewModel
    Inherits ViewModelBase
    ''' <summary>
    ''' The three lists map in order to the given, candidate and pair-constraint dictionaries of a
    ''' PuzzleDefinition, both in ToTuples and in LoadTuples.
    ''' </summary>
    Public PrimaryRows As New ObservableCollection(Of TupleRow)
    Public SecondaryRows As New ObservableCollection(Of TupleRow)
    Public TertiaryRows As New ObservableCollection(Of TupleRow)
    ''' <summary>
    ''' Starts at 9, the upper limit the Count setter accepts, and Reset restores it to 9.
    ''' </summary>
    Private _count As Integer = 9
    Private _statusText As String = TextTable.DecodeAt17810Len10
    Private _statusKind As Status.DisplayMode = Status.DisplayMode.Normal
    Private _countText As String = TextTable.DecodeAt6Len2
    Private _isReady As Boolean = False
    Private _isBusy As Boolean = False
    ''' <summary>
    ''' Holds only the source made for the part being solved most recently; it stays Nothing until
    ''' ValidateAndRunAsync first runs, so CancelValidation does nothing before then.
    ''' </summary>
    Private _cancellation As CancellationTokenSource = Nothing
    ''' <summary>
    ''' Shared, so a handler added through any instance receives Editing from every instance; the
    ''' sender identifies which instance raised it.
    ''' </summary>
    Public Shared Event Editing As EventHandler
    Public Overrides Property Document As ContentModel
        Get
            Return Nothing
        End Get
        Set(value As ContentModel)

        End Set
    End Property
    Public Property Count As Integer
        Get
            Return _count
        End Get
        Set(value As Integer)
            ' Values outside 0–9 throw a PackageException and leave _count unchanged; setting 10,
            ' for example, throws, and setting the current value raises no change notification.
            If Value < 0 Then
                Throw New PackageException(TextTable.ReadText267)
            ElseIf Value > 9 Then
                Throw New PackageException(TextTable.TextAt32594Len80)
            ElseIf Value <> _count Then
                _count = Value
                RaisePropertyChanged(TextTable.TextAt30564Len24)
                ' CountText is derived only here, so it follows every accepted change to Count.
                UpdateCountText()
            End If
        End Set
    End Property
    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(value As String)
            If Value <> _statusText Then
                _statusText = Value
                RaisePropertyChanged(TextTable.ReadText103)
            End If
        End Set
    End Property
    Public Property StatusKind As Status.DisplayMode
        Get
            Return _statusKind
        End Get
        Set(value As Status.DisplayMode)
            If value <> _statusKind Then
                _statusKind = value
                RaisePropertyChanged(TextTable.ReadText102)
            End If
        End Set
    End Property
    Public Property CountText As String
        Get
            Return _countText
        End Get
        Set(value As String)
            If Value <> _countText Then
                _countText = Value
                RaisePropertyChanged(TextTable.ReadText101)
            End If
        End Set
    End Property
    Public Property IsReady As Boolean
        Get
            Return _isReady
        End Get
        Private Set(value As Boolean)
            If Value <> _isReady Then
                _isReady = Value
                RaisePropertyChanged(TextTable.ReadText100)
            End If
        End Set
    End Property
    Public Property IsBusy As Boolean
        Get
            Return _isBusy
        End Get
        Private Set(value As Boolean)
            If Value <> _isBusy Then
                _isBusy = Value
                RaisePropertyChanged(TextTable.ReadText195)
                ' Each real change of IsBusy also refreshes the status fields through
                ' UpdateStatus.
                UpdateStatus()
            End If
        End Set
    End Property
    Private Sub UpdateStatus()
        IsReady = IsBusy
        If (IsBusy) Then
            StatusText = TextTable.ReadText193
            StatusKind = Status.DisplayMode.Alert
        Else
            StatusText = TextTable.DecodeAt17810Len10
            StatusKind = Status.DisplayMode.Normal
        End If
    End Sub
    Private Sub UpdateCountText()
        ' Count is inserted into a table format string as placeholder text.
        CountText = String.Format(TextTable.ReadText266, Count.ToString)
    End Sub
    Public Sub New(source As ApplicationContext)
        MyBase.New(source)
        ' A new editor starts with two sample rows in each list.
        PrimaryRows.Add(New TupleRow() With {.Name = TextTable.ReadText256, .TuplesString = TextTable.ReadText257})
        PrimaryRows.Add(New TupleRow() With {.Name = TextTable.ReadText258, .TuplesString = TextTable.ReadText259})
        SecondaryRows.Add(New TupleRow() With {.Name = TextTable.ReadText190, .TuplesString = TextTable.ReadText260})
        SecondaryRows.Add(New TupleRow() With {.Name = TextTable.ReadText188, .TuplesString = TextTable.ReadText261})
        TertiaryRows.Add(New TupleRow() With {.Name = TextTable.ReadText262, .TuplesString = TextTable.ReadText263})
        TertiaryRows.Add(New TupleRow() With {.Name = TextTable.ReadText264, .TuplesString = TextTable.ReadText265})
    End Sub
    Public Overrides Sub Activate()
        Context.Activate()
    End Sub
    Public Sub RaiseEditing()
        RaiseEvent Editing(Me, New EventArgs)
    End Sub
    Public Sub Reset()
        PrimaryRows.Clear()
        SecondaryRows.Clear()
        TertiaryRows.Clear()
        ' If Count is already 9 this raises no notification, because the setter ignores unchanged
        ' values.
        Count = 9
        ' Posts ResetMode.Default as the message payload after the rows and size are restored.
        PostMessage(New Object() {ResetMode.Default})
    End Sub
    Public Function ToTuples() As PuzzleDefinition
        Dim givens As New Dictionary(Of String, String)
        Dim candidates As New Dictionary(Of String, String)
        Dim pairConstraints As New Dictionary(Of String, String)
        For Each row As TupleRow In PrimaryRows
            ' Rows whose name is empty or only whitespace are skipped. The check trims, but the
            ' key that is stored is the untrimmed name, so a name with extra spaces is a different
            ' key from the same name without them.
            If row.Name.Trim <> String.Empty Then
                ' Dictionary.Add throws ArgumentException on a duplicate key, so two rows with the
                ' same name in one list make ToTuples fail, and TestTuplesAsync then reports that
                ' failure.
                givens.Add(row.Name, row.TuplesString)
            End If
        Next
        For Each row As TupleRow In SecondaryRows
            If row.Name.Trim <> String.Empty Then
                candidates.Add(row.Name, row.TuplesString)
            End If
        Next
        For Each row As TupleRow In TertiaryRows
            If row.Name.Trim <> String.Empty Then
                pairConstraints.Add(row.Name, row.TuplesString)
            End If
        Next
        ' Count goes to the definition as text, for example "9".
        Return New PuzzleDefinition(Count.ToString, givens, candidates, pairConstraints)
    End Function
    Public Sub LoadTuples(definition As PuzzleDefinition)
        PrimaryRows.Clear()
        SecondaryRows.Clear()
        TertiaryRows.Clear()
        ' Rows are rebuilt in the order in which the definition's dictionaries enumerate.
        For Each pair In definition.Givens
            PrimaryRows.Add(New TupleRow() With {.Name = pair.Key, .TuplesString = pair.Value})
        Next
        For Each pair In definition.Candidates
            SecondaryRows.Add(New TupleRow() With {.Name = pair.Key, .TuplesString = pair.Value})
        Next
        For Each pair In definition.PairConstraints
            TertiaryRows.Add(New TupleRow() With {.Name = pair.Key, .TuplesString = pair.Value})
        Next
        ' This runs after the rows are replaced, so a size outside 0–9 throws from the Count
        ' setter while the lists already hold the new rows.
        Count = definition.GetSize
    End Sub
    Public Sub ImportXml(xml As String)
        Try
            Dim definition As PuzzleDefinition = PuzzleDefinition.FromXmlString(xml)
            LoadTuples(definition)
        Catch ex As XmlException
            MessageNotifier.Show(Context, TextTable.ReadText254, TextTable.DecodeAt1578Len18, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        Catch ex As Exception
            MessageNotifier.Show(Context, TextTable.ReadText255, TextTable.DecodeAt1578Len18, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        End Try
    End Sub
    Public Function CanValidate() As Boolean
        ' Returns the Slot.First command result as a Boolean; the async entry points treat true
        ' here, together with false from IsValidating, as a reason to refuse.
        Return CBool(ExecuteCommand(Slot.First, Nothing))
    End Function
    Public Function IsValidating() As Boolean
        Return CBool(ExecuteCommand(Slot.Second, Nothing))
    End Function
    Public Class TupleRow
        Public Property Name As String = String.Empty
        Public Property TuplesString As String = String.Empty
    End Class
    Public Async Function ExportXmlAsync() As Task(Of String)
        ' When the Slot.Second command returns false and the Slot.First command returns true, the
        ' user sees a notice and export returns Nothing without checking the rows.
        If Not IsValidating() AndAlso CanValidate() Then
            Await MessageNotifier.ShowAsync(Context, TextTable.DecodeAt23070Len56, TextTable.DecodeAt1578Len18, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
            Return Nothing
        End If
        If Not Await TestTuplesAsync() Then Return Nothing
        ' A newline is inserted before each occurrence of a two-character table string in the XML.
        ' The final Trim then removes the newline that would lead the text if that string starts
        ' it.
        Return ToTuples.ToXml.OuterXml.Replace(TextTable.DecodeAt2294Len2, Environment.NewLine & TextTable.DecodeAt2294Len2).Trim
    End Function
    Public Async Function TestTuplesAsync() As Task(Of Boolean)
        ' Waits 200 ms before building the definition, so every call of this method takes at least
        ' that long.
        Await Task.Delay(200)
        Dim exp As Exception = Nothing
        Try
            ToTuples()
            StatusText = TextTable.DecodeAt17810Len10
            StatusKind = Status.DisplayMode.Normal
            Return True
        Catch ex As Exception
            exp = ex
        End Try
        ' Periods are trimmed from both ends of the message for the status line. The message box
        ' uses the full message in lowercase, after a fixed prefix.
        StatusText = exp.Message.Trim("."c)
        StatusKind = Status.DisplayMode.Alert
        Await MessageNotifier.ShowAsync(Context, TextTable.DecodeAt22008Len38 & exp.Message.ToLower, TextTable.DecodeAt1578Len18, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        Return False
    End Function
    Public Async Function ValidateAndRunAsync() As Task
        If Not IsValidating() AndAlso CanValidate() Then
            Await MessageNotifier.ShowAsync(Context, TextTable.DecodeAt23070Len56, TextTable.DecodeAt1578Len18, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
            Return
        End If
        ' The main panel or its document may be missing; either case gives Nothing, and the method
        ' then returns silently with no message.
        Dim tuplesText As String = GetInstance(Of MainPanel)()?.Document?.Text
        If tuplesText Is Nothing Then Return
        If tuplesText.Trim = String.Empty Then
            MessageNotifier.Show(Context, TextTable.DecodeAt138Len110, TextTable.DecodeAt1578Len18, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        ElseIf IsBusy Then
            MessageNotifier.Show(Context, TextTable.DecodeAt20932Len146, TextTable.DecodeAt1578Len18, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
        ElseIf Await TestTuplesAsync() Then
            ' IsBusy is set before the loop so that a second call takes the branch above and shows
            ' a busy message instead of starting a parallel run.
            IsBusy = True
            Dim index As Integer = 0
            ' Empty or blank parts are skipped without advancing index. For "a;;b", the parts "a",
            ' "" and "b" are reported as 1 and 2.
            Dim parts() As String = tuplesText.Split(";"c)
            Dim resultText As String = String.Empty
            Dim result As Boolean = False
            For Each part As String In parts
                If part.Trim = String.Empty Then Continue For
                index += 1
                resultText += String.Format(TextTable.DecodeAt17784Len26, index.ToString)
                ' A fresh source is made for each part, so CancelValidation affects only the part
                ' being solved at that moment.
                _cancellation = New CancellationTokenSource
                Try
                    ' A new definition is built from the current rows for each part, so edits made
                    ' during the run affect the parts that follow.
                    result = Await ToTuples.TrySolveAsync(part, _cancellation)
                    resultText += result.ToString & TextTable.DecodeAt42Len2 & Environment.NewLine
                Catch ex As ErrorCodeException
                    ' An ErrorCodeException adds a fixed line, and other exceptions add their
                    ' message; in both cases the loop goes on to the next part.
                    resultText += TextTable.DecodeAt16966Len26 & Environment.NewLine
                Catch ex As OperationCanceledException
                    resultText += Environment.NewLine & TextTable.DecodeAt320Len66
                    ' Cancellation adds a closing line and stops the remaining parts. Earlier
                    ' results are still shown below.
                    Exit For
                Catch ex As Exception
                    resultText += ex.Message & Environment.NewLine
                End Try
            Next
            IsBusy = False
            If resultText.Trim = String.Empty Then
                MessageNotifier.Show(Context, TextTable.DecodeAt15022Len64, TextTable.DecodeAt1578Len18, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
            Else
                ' OkCopy lets the user copy the collected per-part results.
                MessageNotifier.Show(Context, resultText.Trim, TextTable.DecodeAt1578Len18, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.OkCopy, Nothing)
            End If
        End If
    End Function
    ''' <summary>
    ''' Async Sub, so callers cannot await it. Failures after the check are swallowed by the empty
    ''' Catch, which leaves the rows as they were.
    ''' </summary>
    Public Async Sub ReloadAsync()
        If Not IsValidating() AndAlso CanValidate() Then
            Await MessageNotifier.ShowAsync(Context, TextTable.DecodeAt23070Len56, TextTable.DecodeAt1578Len18, MessageNotifier.MessageSeverity.Info, MessageNotifier.MessageButtons.Ok, Nothing)
            Return
        End If
        If Await TestTuplesAsync() Then
            Try
                Dim definition As PuzzleDefinition = ToTuples()
                ' The definition is rebuilt from the rows, AssignCellNames is applied, and the
                ' result is loaded back, so the visible rows show whatever AssignCellNames
                ' changed.
                definition.AssignCellNames()
                LoadTuples(definition)
            Catch

            End Try
        End If
    End Sub
    Public Sub CancelValidation()
        Try
            ' Any exception from Cancel is swallowed.
            _cancellation?.Cancel()
        Catch ex As Exception

        End Try
    End Sub
    Public Sub OpenConfig()
        RaiseShowViewRequested(Of InteractiveSession)()
    End Sub
    Public Enum ResetMode As Integer
        [Default]
    End Enum
    Public Enum Slot As Integer
        First
        Second
    End Enum
End Class
