Namespace Global

    ''' <summary>
    ''' Status bar text of a window; its display mode sets the colour.
    ''' </summary>
    Public Class Status
        Inherits ToolStripStatusLabel

        ''' <summary>
        ''' ViewWindow.ShowState sets the mode from any view model property of this enum type.
        ''' </summary>
        Public Enum DisplayMode
            Normal
            Busy
            Alert
            Warning
            ClassicPlayer
            [Nothing]
        End Enum

        Private _mode As DisplayMode = DisplayMode.Normal

        Public Property Mode As DisplayMode
            Get
                Return _mode
            End Get
            Set(value As DisplayMode)
                ' The getter returns exactly the last value set, even one outside the enum.
                _mode = value
                ' Normal, Nothing and any other value fall to the system control text colour; the
                ' other four modes each pick a fixed dark colour.
                Select Case value
                    Case DisplayMode.Busy : ForeColor = Color.DarkBlue
                    Case DisplayMode.Alert : ForeColor = Color.DarkRed
                    Case DisplayMode.Warning : ForeColor = Color.DarkOrange
                    Case DisplayMode.ClassicPlayer : ForeColor = Color.DarkGreen
                    Case Else : ForeColor = SystemColors.ControlText
                End Select
            End Set
        End Property

    End Class

End Namespace
