Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Public Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Public ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager(TextTable.DecodeText57(), GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Public ReadOnly Property ExamIntroductionTemplate() As String
            Get
                Return ResourceManager.GetString(TextTable.DecodeText56(), resourceCulture)
            End Get
        End Property

        Public ReadOnly Property GeoWorld_idp() As String
            Get
                Return ResourceManager.GetString(TextTable.DecodeText55(), resourceCulture)
            End Get
        End Property

        Public ReadOnly Property GeoWorldVanJo__idp() As String
            Get
                Return ResourceManager.GetString(TextTable.DecodeText54(), resourceCulture)
            End Get
        End Property

        Public ReadOnly Property HomeworkIntroductionTemplate() As String
            Get
                Return ResourceManager.GetString(TextTable.DecodeText53(), resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SpassInputTemplate() As String
            Get
                Return ResourceManager.GetString(TextTable.DecodeText52(), resourceCulture)
            End Get
        End Property

    End Module

End Namespace
