''' <summary>The signature file and the notation options of UpdateSettings.</summary>
Public Class SettingsTests

    <Fact>
    Public Sub SavesAndReadsBackTheSignature()
        Dim saved As String = SignatureSettings.Signature
        Try
            SignatureSettings.Signature = " P(*) ;; Q(*,*) ;"
            Assert.Equal("P(*);Q(*,*)" & String.Concat(Enumerable.Repeat(TextTable.TextAt43912Len8(), 12)), SignatureSettings.Signature)
            Dim file As XmlDocument = SignatureSettings.BuildXmlDocument()
            SignatureSettings.Signature = saved
            SignatureSettings.ReadXml(file)
            Assert.Equal({"P(*)", "Q(*,*)"}, MainPanel.GetStoredPaths().Take(2))
            SignatureSettings.LoadFromFile()
            Assert.Equal("Q(*,*)", MainPanel.GetStoredPaths()(1))
            Dim foreign As New XmlDocument()
            foreign.LoadXml("<other />")
            Assert.ThrowsAny(Of Exception)(Sub() SignatureSettings.ReadXml(foreign))
        Finally
            SignatureSettings.Signature = saved
        End Try
    End Sub

    <Fact>
    Public Sub OptionsChangeTheNotation()
        Try
            Dim panel As MainPanel = Harness.Workbench("")
            UpdateSettings.NotifyOnUpdate = True
            panel.HandleKeyInput("∀")
            panel.HandleKeyInput("x")
            Assert.Equal("∀x: ", panel.BaseDocument.Text)
            UpdateSettings.NotifyOnUpdate = False
            panel = Harness.Workbench("")
            For Each key As String In {"(", "∀", "x", "P(*)", "x"}
                panel.HandleKeyInput(key)
            Next
            Assert.Equal("(∀x)P(x)", panel.BaseDocument.Text)
            UpdateSettings.AutoCheckEnabled = True
            Assert.Equal({"⇒", "⇔"}, MainPanel.GetMenuLabels().Skip(7).Take(2).Select(Function(label) label.Trim()))
            Assert.Equal("P ⇒ Q", ExpressionUtil.ToTrueLiterals("P > Q"))
            UpdateSettings.AutoCheckEnabled = False
            UpdateSettings.AllowPrerelease = True
            Assert.Equal("~", MainPanel.GetMenuLabels()(6))
            UpdateSettings.AllowPrerelease = False
            UpdateSettings.TrackStatistics = True
            Assert.Contains(TextTable.ReadText071(), New LabelItem("") With {.IsEnabled = True}.GetLabel())
        Finally
            UpdateSettings.NotifyOnUpdate = False
            UpdateSettings.AutoCheckEnabled = False
            UpdateSettings.AllowPrerelease = False
            UpdateSettings.TrackStatistics = False
        End Try
    End Sub

End Class
