''' <summary>
''' A multiline box holding statements; the view models read and edit it through these members.
''' </summary>
Public Class ContentModel
    Inherits TextBox

    Public Sub New()
        Multiline = True
        ScrollBars = ScrollBars.Vertical
        HideSelection = False
    End Sub

    ''' <summary>The text to check: the selection, else all.</summary>
    Public ReadOnly Property TextToCheck As String
        Get
            Return If(SelectionLength > 0, SelectedText, Text)
        End Get
    End Property

    ''' <summary>Where TextToCheck starts in the text.</summary>
    Public ReadOnly Property TextToCheckStart As Integer
        Get
            Return If(SelectionLength > 0, SelectionStart, 0)
        End Get
    End Property

    ''' <summary>Whether error positions leave line breaks out; a text box counts them.</summary>
    Public ReadOnly Property UseDocumentIndex As Boolean
        Get
            Return False
        End Get
    End Property

    Public Sub SmartWrite(ByVal s As String)
        LogicPaletStd.SmartWriter.SmartWrite(Me, s)
    End Sub

    Public Sub InsertLineBreak()
        ReplaceSelection(Environment.NewLine)
    End Sub

    ''' <summary>Deletes the selection, or the character before the caret.</summary>
    Public Sub DeleteBackward()
        If SelectionLength = 0 AndAlso SelectionStart > 0 Then [Select](SelectionStart - 1, 1)
        ReplaceSelection(String.Empty)
    End Sub

    Public Sub SelectAndScroll(ByVal start As Integer, ByVal length As Integer)
        [Select](start, length)
        ScrollToCaret()
    End Sub

    Public Sub ReplaceSelection(ByVal s As String)
        SelectedText = s
    End Sub

End Class
