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
    Public ReadOnly Property bim As String
        Get
            Return If(SelectionLength > 0, SelectedText, Text)
        End Get
    End Property

    ''' <summary>Where bim starts in the text.</summary>
    Public ReadOnly Property bio As Integer
        Get
            Return If(SelectionLength > 0, SelectionStart, 0)
        End Get
    End Property

    ''' <summary>Whether error positions leave line breaks out; a text box counts them.</summary>
    Public ReadOnly Property bir As Boolean
        Get
            Return False
        End Get
    End Property

    Public Sub uq(ByVal s As String)
        LogicPaletStd.SmartWriter.SmartWrite(Me, s)
    End Sub

    Public Sub ul()
        ReplaceSelection(Environment.NewLine)
    End Sub

    ''' <summary>Deletes the selection, or the character before the caret.</summary>
    Public Sub I6gAIZ()
        If SelectionLength = 0 AndAlso SelectionStart > 0 Then [Select](SelectionStart - 1, 1)
        ReplaceSelection(String.Empty)
    End Sub

    Public Sub KF52s()
        Focus()
    End Sub

    Public Sub RS0MsZ(ByVal start As Integer, ByVal length As Integer)
        [Select](start, length)
        ScrollToCaret()
    End Sub

    Public Sub ReplaceSelection(ByVal s As String)
        SelectedText = s
    End Sub

End Class
