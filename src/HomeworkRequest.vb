''' <summary>
''' An exercise of the homework site. A homework asks for a proof in the palette.
''' </summary>
Public Class HomeworkRequest

    Public ReadOnly Homework As String
    Public ReadOnly Exam As String
    Public ReadOnly Title As String
    Public ReadOnly Content As String
    Public ReadOnly Solution As String

    Protected Sub New(ByVal homework As String, ByVal exam As String, ByVal title As String, ByVal content As String, ByVal solution As String)
        Me.Homework = homework
        Me.Exam = exam
        Me.Title = title
        Me.Content = content
        Me.Solution = solution
    End Sub

    ''' <summary>An exam request when kind names an exam, else a homework request.</summary>
    Public Shared Function Create(ByVal homework As String, ByVal exam As String, ByVal kind As String, ByVal title As String, ByVal content As Text.StringBuilder, ByVal solution As String) As HomeworkRequest
        If kind.Equals("exam", StringComparison.OrdinalIgnoreCase) Then Return New ExamRequest(homework, exam, title, content.ToString(), solution)
        Return New HomeworkRequest(homework, exam, title, content.ToString(), solution)
    End Function

    ''' <summary>Whether the answer comes from the main window.</summary>
    Public Overridable ReadOnly Property AnswersInMainWindow As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>Starts the proof (premises$goal) in a new palette and shows it.</summary>
    Public Overridable Function OpenAsync() As Task
        Dim palette As LibraryViewModel = ViewModelBase.GetInstance(Of LibraryViewModel)()
        palette.Library = New PaletteEditor()
        palette.Library.AddFromText(Content)
        palette.PostMessage(LibraryViewModel.ViewState.Ready)
        palette.RaiseShowViewRequested()
        Return Task.CompletedTask
    End Function

    ''' <summary>The proof: the palette items' labels, one a line.</summary>
    Public Overridable Function GetAnswer() As String
        Dim library As PaletteEditor = ViewModelBase.GetInstance(Of LibraryViewModel)().Library
        Return String.Join(Environment.NewLine, PaletteEditor.GetItems(library.Root, True).Select(Function(item) DirectCast(item, PaletteNode).GetLabel()))
    End Function

End Class

''' <summary>An exam asks for a formula, written in the main window's statements box.</summary>
Public Class ExamRequest
    Inherits HomeworkRequest

    Public Sub New(ByVal homework As String, ByVal exam As String, ByVal title As String, ByVal content As String, ByVal solution As String)
        MyBase.New(homework, exam, title, content, solution)
    End Sub

    Public Overrides ReadOnly Property AnswersInMainWindow As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function OpenAsync() As Task
        Dim main As MainPanel = ViewModelBase.GetInstance(Of MainPanel)()
        main.BaseDocument.Text = Content
        main.Document = main.BaseDocument
        main.RaiseShowViewRequested()
        Return Task.CompletedTask
    End Function

    Public Overrides Function GetAnswer() As String
        Return ViewModelBase.GetInstance(Of MainPanel)().BaseDocument.Text
    End Function

End Class
