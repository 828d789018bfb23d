''' <summary>
''' Represents a text-only palette entry whose label and node kind are rebuilt from three flags
''' after every change. The active and enabled setters keep the rule that an active item is always
''' enabled: turning active on also enables it, and turning enabled off also deactivates it.
''' </summary>
Public Class LabelItem
    Inherits PaletteNode

#Region "Fields"
    Public ReadOnly Text As String
    Private _isActive As Boolean
    Private _isEnabled As Boolean
    Private _isExtended As Boolean
#End Region
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            _isActive = value
            If _isActive Then _isEnabled = True
            Rebuild()
        End Set
    End Property
    Public Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
        Set(value As Boolean)
            _isEnabled = value
            If Not _isEnabled Then _isActive = False
            Rebuild()
        End Set
    End Property
    Public Property IsExtended As Boolean
        Get
            Return _isExtended
        End Get
        Set(value As Boolean)
            _isExtended = value
            Rebuild()
        End Set
    End Property
    Public Sub New(ByVal text As String)
        ' Throws unless only whitespace remains after removing the two TextTable fragments. A
        ' Nothing text throws NullReferenceException here.
        If text.Replace(TextTable.ReadText022(), "").Replace(TextTable.ReadText023(), "").Trim() <> String.Empty Then
            Throw New ApplicationException(TextTable.ReadText073())
        End If
        Me.Text = text
        Me._isActive = False
        Me._isEnabled = False
        Me._isExtended = False

        Rebuild()
    End Sub


    Public Sub Rebuild()
        SetLabel(TextTable.ReadText069() & Text & TextTable.ReadText070())
        ' The enabled suffix appears only while statistics are tracked. The extended suffix does
        ' not depend on that setting.
        If UpdateSettings.TrackStatistics AndAlso IsEnabled Then
            SetLabel(GetLabel() & TextTable.ReadText071())
        End If
        If IsExtended Then
            SetLabel(GetLabel() & TextTable.ReadText072())
        End If

        ' The kind priority is Active, then Enabled, then Disabled. Because active implies
        ' enabled, an active item never reaches the Enabled branch.
        If IsActive Then
            SetKind(NodeKind.Active)
        ElseIf IsEnabled Then
            SetKind(NodeKind.Enabled)
        Else
            SetKind(NodeKind.Disabled)
        End If
    End Sub

End Class
