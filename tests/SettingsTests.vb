''' <summary>The signature dialog and file, and the notation options of UpdateSettings.</summary>
Public Class SettingsTests

    <Fact>
    Public Async Function TheSignatureDialogStoresTheSignatureAndRenewsTheKeys() As Task
        ' Signature is shared static state, so it is saved here and restored in Finally whatever
        ' the test does.
        Dim saved As String = SignatureSettings.Signature
        Try
            ' The input has stray spaces and an empty entry between ";;"; the expected stored
            ' value drops both and appends twelve copies of a fixed text piece.
            Harness.Start(" P(*) ;; Q(*,*) ;")
            Await Harness.Workbench("").LoadFileListAsync()
            Assert.Equal("P(*);Q(*,*)" & String.Concat(Enumerable.Repeat(TextTable.TextAt43912Len8(), 12)), SignatureSettings.Signature)
            Assert.Equal(MainPanel.MessageKind.Info, Harness.Posted.Single()(0))
            ' Slot 1 of the posted values is expected to begin with the two symbols, followed by
            ' "*".
            Assert.Equal({"P(*)", "Q(*,*)", "*"}, CType(Harness.Posted.Single()(1), String()).Take(3))
            ' The XML is built, the signature is reset, and ReadXml is expected to bring back the
            ' stored paths from that XML alone.
            Dim file As XmlDocument = SignatureSettings.BuildXmlDocument()
            SignatureSettings.Signature = saved
            SignatureSettings.ReadXml(file)
            Assert.Equal({"P(*)", "Q(*,*)"}, MainPanel.GetStoredPaths().Take(2))
            SignatureSettings.LoadFromFile()
            Assert.Equal("Q(*,*)", MainPanel.GetStoredPaths()(1))
            Dim foreign As New XmlDocument()
            foreign.LoadXml("<other />")
            ' A document with a different root element is rejected with an exception.
            Assert.ThrowsAny(Of Exception)(Sub() SignatureSettings.ReadXml(foreign))
        Finally
            SignatureSettings.Signature = saved
        End Try
    End Function

    <Fact>
    Public Sub OptionsChangeTheNotation()
        ' All four options are static; Finally resets them to False so later tests start from the
        ' defaults.
        Try
            Dim panel As MainPanel = Harness.Workbench("")
            UpdateSettings.ColonQuantifiers = True
            panel.HandleKeyInput("∀")
            panel.HandleKeyInput("x")
            ' With colon quantifiers on, a quantifier key followed by a variable key yields "∀x:
            ' ".
            Assert.Equal("∀x: ", panel.BaseDocument.Text)
            UpdateSettings.ColonQuantifiers = False
            panel = Harness.Workbench("")
            ' With colon quantifiers off, "(" "∀" "x" produce the prefix form "(∀x)", and the P(*)
            ' template takes the following key x as its argument.
            For Each key As String In {"(", "∀", "x", "P(*)", "x"}
                panel.HandleKeyInput(key)
            Next
            Assert.Equal("(∀x)P(x)", panel.BaseDocument.Text)
            ' Normalize removes the space after the quantifier prefix and puts single spaces
            ' around →.
            Assert.Equal("(∀x)(P(x) → Q(x))", ExpressionUtil.Normalize("(∀x) (P(x)→Q(x))"))
            UpdateSettings.DoubleArrows = True
            ' With double arrows on, menu labels 7 and 8 (zero-based) are expected to be ⇒ and ⇔
            ' once trimmed.
            Assert.Equal({"⇒", "⇔"}, MainPanel.GetMenuLabels().Skip(7).Take(2).Select(Function(label) label.Trim()))
            Assert.Equal("P ⇒ Q", ExpressionUtil.ToTrueLiterals("P > Q"))
            UpdateSettings.DoubleArrows = False
            UpdateSettings.PlainSymbols = True
            Assert.Equal("~", MainPanel.GetMenuLabels()(6))
            UpdateSettings.PlainSymbols = False
            UpdateSettings.TrackStatistics = True
            ' TrackStatistics is expected to add a fixed text to the label of an enabled
            ' LabelItem.
            Assert.Contains(TextTable.ReadText071(), New LabelItem("") With {.IsEnabled = True}.GetLabel())
        Finally
            UpdateSettings.ColonQuantifiers = False
            UpdateSettings.DoubleArrows = False
            UpdateSettings.PlainSymbols = False
            UpdateSettings.TrackStatistics = False
        End Try
    End Sub

End Class
