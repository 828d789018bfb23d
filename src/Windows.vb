''' <summary>
''' The main window: the statements, premises and conclusion boxes, the keypad and the
''' workbench's commands and options.
''' </summary>
Public Class MainWindow
    Inherits ViewWindow

    Private ReadOnly _keypad As New TabControl With {.Dock = DockStyle.Bottom, .Height = 110}
    Private ReadOnly _panel As MainPanel

    Public Sub New(ByVal model As MainPanel)
        MyBase.New(model)
        _panel = model
        ' The base constructor made buttons from the panel's public methods; they are removed so
        ' only the commands and options added below appear.
        Commands.Controls.Clear()
        Dim boxes As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2}
        boxes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        boxes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        boxes.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        boxes.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        ' The statements box spans both columns of the top row, premises and conclusion share the
        ' bottom row, and the statements box is the panel's document at first.
        model.BaseDocument = AddBox(boxes, "Statements", 0, 0, 2)
        model.LeftDocument = AddBox(boxes, "Premises", 0, 1, 1)
        model.RightDocument = AddBox(boxes, "Conclusion", 1, 1, 1)
        model.Document = model.BaseDocument
        Controls.Add(boxes)
        Controls.Add(_keypad)
        ' Brought to the front so the boxes dock last and fill what the keypad and the command
        ' strip leave.
        boxes.BringToFront()
        FillKeypad()
        ' Each caption is bound to the panel method on its line, not to a method of the same name.
        AddCommand("Check", AddressOf model.RunSingle)
        AddCommand("Symbols", AddressOf model.RunBatch)
        AddCommand("Split", AddressOf model.ApplyInputAsync)
        AddCommand("Plain", AddressOf model.SendFormattedA)
        AddCommand("Unicode", AddressOf model.SendFormattedB)
        AddCommand("Signature", Sub() model.LoadFileListAsync())
        AddCommand("Follows", AddressOf model.CompareDocumentsAsync)
        AddCommand("Equivalent", AddressOf model.CheckDocumentsAsync)
        AddCommand("Stop", AddressOf model.ResetDiffer)
        AddCommand("World", AddressOf model.ShowPrimaryPanel)
        AddCommand("Tuples", AddressOf model.ShowSearchPanel)
        AddCommand("Session", AddressOf model.ShowHistoryPanel)
        AddCommand("Palette", AddressOf model.ShowLogPanel)
        AddCommand("Homework", AddressOf ViewModelBase.RaiseShowViewRequested(Of ProblemBrowser))
        AddCommand("Activation", AddressOf ActivateAsync)
        ' Each option is a check box bound to a stored setting; ticking it saves the setting at
        ' once and rebuilds the keypad, reading its labels again.
        AddOption("Statistics", Function() UpdateSettings.TrackStatistics, Sub(v) UpdateSettings.TrackStatistics = v)
        AddOption("ASCII", Function() UpdateSettings.PlainSymbols, Sub(v) UpdateSettings.PlainSymbols = v)
        AddOption("∀x: φ", Function() UpdateSettings.ColonQuantifiers, Sub(v) UpdateSettings.ColonQuantifiers = v)
        AddOption("⇒ ⇔", Function() UpdateSettings.DoubleArrows, Sub(v) UpdateSettings.DoubleArrows = v)
    End Sub

    Private Function AddBox(ByVal table As TableLayoutPanel, ByVal caption As String, ByVal column As Integer, ByVal row As Integer, ByVal span As Integer) As ContentModel
        Dim box As New ContentModel With {.Font = New Font(FontFamily.GenericSansSerif, 12)}
        Dim group As Control = Titled(caption, box)
        table.Controls.Add(group, column, row)
        table.SetColumnSpan(group, span)
        ' Entering a box makes it the panel's document, so text handed to Receive goes to the box
        ' that last had focus.
        AddHandler box.Enter, Sub() _panel.Document = box
        Return box
    End Function

    Private Sub AddOption(ByVal caption As String, ByVal getter As Func(Of Boolean), ByVal setter As Action(Of Boolean))
        ' The box starts from the stored value; the setter runs on every change of Checked.
        Dim box As New CheckBox With {.Text = caption, .Checked = getter(), .AutoSize = True}
        AddHandler box.CheckedChanged, Sub()
                                           setter(box.Checked)
                                           FillKeypad()
                                       End Sub
        Commands.Controls.Add(box)
    End Sub

    ''' <summary>The keypad's pages; a key calls HandleKeyInput.</summary>
    Private Sub FillKeypad()
        ' Pages are rebuilt from scratch, so repeated calls do not pile up tabs, and each call
        ' reads the label lists afresh.
        _keypad.TabPages.Clear()
        Dim pages As New Dictionary(Of String, String()) From {
            {"Symbols", MainPanel.GetMenuLabels()}, {"Edit", MainPanel.GetEditLabels()}, {"View", MainPanel.GetViewLabels()},
            {"Help", MainPanel.GetHelpLabels()}, {"Signature", MainPanel.GetStoredPaths()}}
        For Each page In pages
            Dim keys As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
            For Each label As String In page.Value
                Dim key As New Button With {.Text = label, .UseMnemonic = False, .AutoSize = True, .MinimumSize = New Size(40, 30)}
                ' Each key passes its own label text to HandleKeyInput; the loop variable is
                ' captured per iteration.
                AddHandler key.Click, Sub() _panel.HandleKeyInput(label)
                keys.Controls.Add(key)
            Next
            Dim tab As New TabPage(page.Key)
            tab.Controls.Add(keys)
            _keypad.TabPages.Add(tab)
        Next
    End Sub

    ''' <summary>Asks for the activation key and hands it to the licence check.</summary>
    Private Async Sub ActivateAsync()
        Dim answer As DialogRequest.DialogResult = Await DialogRequest.RequestAsync(Model.Context, "Activation key:", "Activation")
        If answer.Choice <> DialogRequest.DialogChoice.Accept Then Return
        Try
            ' The typed key goes with a SHA-1 hex digest of the machine name; any failure is shown
            ' as an error box titled Activation.
            Await ActivationClient.ActivateAsync(answer.Answer, CryptoHelper.ComputeSha1Hex(Environment.MachineName))
        Catch ex As Exception
            MessageNotifier.Show(Model.Context, ex.Message, "Activation", MessageNotifier.MessageSeverity.Error, MessageNotifier.MessageButtons.Ok, Nothing)
        End Try
    End Sub

    Public Overrides Sub Receive(ByVal values As Object())
        ' A Text message puts values(1) into the current document, replacing only the selection
        ' when there is one; an Info message rebuilds the keypad; other kinds are ignored.
        If values(0).Equals(MainPanel.MessageKind.Text) Then
            If _panel.Document.SelectionLength > 0 Then _panel.Document.ReplaceSelection(CStr(values(1))) Else _panel.Document.Text = CStr(values(1))
        End If
        If values(0).Equals(MainPanel.MessageKind.Info) Then FillKeypad()
    End Sub

End Class

''' <summary>The palette: a tree of the proof; commands act on the checked nodes.</summary>
Public Class PaletteWindow
    Inherits ViewWindow

    Private ReadOnly _tree As New TreeView With {.Dock = DockStyle.Fill, .CheckBoxes = True, .Font = New Font(FontFamily.GenericSansSerif, 11)}
    ''' <summary>
    ''' Indexed by a node's kind in NodeKind order: Normal black, Active blue, Enabled dark green,
    ''' Disabled gray, Composite purple, Checked dark red.
    ''' </summary>
    Private Shared ReadOnly Colours As Color() = {Color.Black, Color.Blue, Color.DarkGreen, Color.Gray, Color.Purple, Color.DarkRed}

    Public Sub New(ByVal model As LibraryViewModel)
        MyBase.New(model)
        Controls.Add(_tree)
        _tree.BringToFront()
        AddHandler _tree.AfterCheck, AddressOf OnCheck
        ShowTree()
    End Sub

    ''' <summary>A formula's check box is its IsChecked state, shown in its label and colour.</summary>
    Private Sub OnCheck(ByVal sender As Object, ByVal e As TreeViewEventArgs)
        Dim item As CheckItem = TryCast(e.Node.Tag, CheckItem)
        ' Nodes that are not formulas, and events where the box already matches IsChecked, are
        ' ignored, so setting Checked in Receive changes IsChecked only where it differs.
        If item Is Nothing OrElse item.IsChecked = e.Node.Checked Then Return
        item.IsChecked = e.Node.Checked
        ' Label and colour are read again after the change so the node shows the new state.
        e.Node.Text = item.GetLabel()
        e.Node.ForeColor = Colours(item.GetKind())
    End Sub

    Private Sub ShowTree()
        ' The tree is rebuilt in full on each call, so the selection is lost; before Initialize
        ' the palette shows nothing.
        _tree.Nodes.Clear()
        Dim library As PaletteEditor = DirectCast(Model, LibraryViewModel).Library
        If library.IsInitialized Then _tree.Nodes.Add(CreateNode(library.Root))
        _tree.ExpandAll()
    End Sub

    Private Function CreateNode(ByVal item As PaletteNode) As TreeNode
        ' A node's check box starts from IsChecked for formulas and unchecked for labels; the item
        ' is kept in Tag for the commands.
        Dim node As New TreeNode(item.GetLabel()) With {.Tag = item, .ForeColor = Colours(item.GetKind()), .Checked = TypeOf item Is CheckItem AndAlso DirectCast(item, CheckItem).IsChecked}
        For index As Integer = 0 To item.GetChildCount() - 1
            node.Nodes.Add(CreateNode(DirectCast(item.GetChild(index), PaletteNode)))
        Next
        Return node
    End Function

    Private Function AllNodes(ByVal nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        Return nodes.Cast(Of TreeNode).SelectMany(Function(node) {node}.Concat(AllNodes(node.Nodes)))
    End Function

    Protected Overrides Function SelectedNodes() As PaletteNode()
        ' Ticked nodes win; with none ticked the highlighted node is used, and with neither the
        ' array is empty.
        Dim chosen As List(Of TreeNode) = AllNodes(_tree.Nodes).Where(Function(node) node.Checked).ToList()
        If chosen.Count = 0 AndAlso _tree.SelectedNode IsNot Nothing Then chosen.Add(_tree.SelectedNode)
        Return chosen.Select(Function(node) DirectCast(node.Tag, PaletteNode)).ToArray()
    End Function

    Public Overrides Sub Receive(ByVal values As Object())
        ' Any message rebuilds the tree; a Found message then ticks exactly the nodes GetItemsAt
        ' returns for the index array in values(1), clearing all other ticks.
        ShowTree()
        If values(0).Equals(LibraryViewModel.ViewState.Found) Then
            Dim found As IPaletteItem() = PaletteEditor.GetItemsAt(DirectCast(Model, LibraryViewModel).Library.Root, DirectCast(values(1), Integer()), True)
            For Each node As TreeNode In AllNodes(_tree.Nodes)
                node.Checked = found.Contains(DirectCast(node.Tag, IPaletteItem))
            Next
        End If
    End Sub

End Class

''' <summary>The tuple editor: the size and three tables of constants, predicates and relations.</summary>
Public Class TupleEditorWindow
    Inherits ViewWindow

    Private ReadOnly _editor As TupleEditorViewModel
    Private ReadOnly _size As New NumericUpDown With {.Minimum = 0, .Maximum = 9, .Dock = DockStyle.Top}
    Private ReadOnly _tables As New List(Of DataGridView)
    ''' <summary>
    ''' Set while Commit writes rows back, so the collection's change events do not refill the table
    ''' being edited.
    ''' </summary>
    Private _committing As Boolean
    ''' <summary>
    ''' Set while Fill loads a table, so Commit ignores any event raised while the table is half
    ''' filled.
    ''' </summary>
    Private _filling As Boolean

    Public Sub New(ByVal model As TupleEditorViewModel)
        MyBase.New(model)
        _editor = model
        Text = "Tuple editor"
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3}
        ' Three tables side by side, one per row collection of the model; each writes back when an
        ' edit ends or a row is deleted, and refills when its collection changes from elsewhere.
        For Each pair In {Tuple.Create("Constants", model.PrimaryRows), Tuple.Create("Unary predicates", model.SecondaryRows), Tuple.Create("Binary relations", model.TertiaryRows)}
            Dim rows As Collections.ObjectModel.ObservableCollection(Of TupleEditorViewModel.TupleRow) = pair.Item2
            Dim table As New DataGridView With {.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
            table.Columns.Add("Name", "Name")
            table.Columns.Add("Values", "Values")
            ' Each handler captures its own table and rows, so an edit commits only the table it
            ' came from.
            AddHandler table.CellEndEdit, Sub() Commit(table, rows)
            AddHandler table.UserDeletedRow, Sub() Commit(table, rows)
            AddHandler rows.CollectionChanged, Sub() If Not _committing Then OnUiThread(Sub() Fill(table, rows))
            Fill(table, rows)
            _tables.Add(table)
            layout.Controls.Add(Titled(pair.Item1, table))
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33))
        Next
        _size.Value = model.Count
        ' Value changes made from code, such as the model's own update, return at once because the
        ' counts already match.
        AddHandler _size.ValueChanged, Async Sub()
                                           If model.Count = CInt(_size.Value) Then Return
                                           model.Count = CInt(_size.Value)
                                           ' A click on an arrow is announced once the button is up: Mono's spinner
                                           ' misses a release made while a message box is open, and counts on.
                                           Do Until Control.MouseButtons = MouseButtons.None
                                               ' Polls every 50 ms until no mouse button is down;
                                               ' the count itself is already stored above.
                                               Await Task.Delay(50)
                                           Loop
                                           model.RaiseEditing()
                                       End Sub
        AddHandler model.PropertyChanged, Sub() OnUiThread(Sub() _size.Value = model.Count)
        Controls.Add(layout)
        Controls.Add(_size)
        layout.BringToFront()
        AddCommand("Import", AddressOf Import)
        AddCommand("Export", AddressOf ExportAsync)
    End Sub

    ''' <summary>
    ''' True while any table has a cell open for editing, whose text is not yet in the model.
    ''' </summary>
    Public ReadOnly Property HasPendingEdit As Boolean
        Get
            Return _tables.Any(Function(table) table.IsCurrentCellInEditMode)
        End Get
    End Property

    Public ReadOnly Property IsCommitting As Boolean
        Get
            Return _committing
        End Get
    End Property

    Private Sub Fill(ByVal table As DataGridView, ByVal rows As IList(Of TupleEditorViewModel.TupleRow))
        _filling = True
        table.Rows.Clear()
        For Each row As TupleEditorViewModel.TupleRow In rows
            table.Rows.Add(row.Name, row.TuplesString)
        Next
        _filling = False
    End Sub

    ''' <summary>The table's rows go back into the view model; the edit is announced.</summary>
    Private Sub Commit(ByVal table As DataGridView, ByVal rows As IList(Of TupleEditorViewModel.TupleRow))
        If _filling Then Return
        _committing = True
        ' The whole collection is replaced from the table, skipping the blank new-row line; empty
        ' cells become empty strings. Example: rows a and b with b's values cell empty give two
        ' rows, b with TuplesString empty.
        rows.Clear()
        For Each row As DataGridViewRow In table.Rows
            If Not row.IsNewRow Then rows.Add(New TupleEditorViewModel.TupleRow With {.Name = If(CStr(row.Cells(0).Value), ""), .TuplesString = If(CStr(row.Cells(1).Value), "")})
        Next
        _committing = False
        ' Announced once, after all rows are back and _committing is clear.
        _editor.RaiseEditing()
    End Sub

    Private Sub Import()
        Using dialog As New OpenFileDialog With {.Filter = "XML|*.xml"}
            ' The chosen file's whole text goes to ImportXml; a cancelled dialog changes nothing.
            If dialog.ShowDialog() = DialogResult.OK Then _editor.ImportXml(IO.File.ReadAllText(dialog.FileName))
        End Using
    End Sub

    Private Async Sub ExportAsync()
        Dim xml As String = Await _editor.ExportXmlAsync()
        If xml Is Nothing Then Return
        Using dialog As New SaveFileDialog With {.Filter = "XML|*.xml"}
            If dialog.ShowDialog() = DialogResult.OK Then IO.File.WriteAllText(dialog.FileName, xml)
        End Using
    End Sub

End Class

''' <summary>
''' The world: a board of cells. Click an empty cell to place a shape of the chosen kind and
''' size, or a shape to select it for naming or removal.
''' </summary>
Public Class WorldWindow
    Inherits ViewWindow

    Private ReadOnly _world As LocalWorkspace
    Private ReadOnly _kind As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _size As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _name As New TextBox With {.Width = 80}
    Private ReadOnly _notes As New TextBox With {.Dock = DockStyle.Right, .Width = 300, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    Private _selected As Cell

    Public Sub New(ByVal model As LocalWorkspace)
        MyBase.New(model)
        _world = model
        Text = "World"
        ' The kind names double as keys of the signs table in ShowCell and are passed to
        ' CreateByKind as they stand.
        _kind.Items.AddRange({"Circle", "Square", "Triangle"})
        ' The size is the selected index plus one, so these three entries give sizes 1 to 3; the
        ' captions are not parsed.
        _size.Items.AddRange({"1 small", "2 medium", "3 large"})
        _kind.SelectedIndex = 0
        _size.SelectedIndex = 0
        Commands.Controls.AddRange(New Control() {_kind, _size, _name})
        ' Both commands do nothing until a cell has been clicked.
        AddCommand("Name", Sub() If _selected IsNot Nothing Then model.NameWord(_selected, _name.Text))
        AddCommand("Remove", Sub() If _selected IsNot Nothing Then model.RemoveWord(_selected))
        Dim board As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = model.Board.Size, .RowCount = model.Board.Size}
        For row As Integer = 0 To model.Board.Size - 1
            ' 12.5 percent is one eighth, one share for each of the board's 8 rows and columns.
            board.RowStyles.Add(New RowStyle(SizeType.Percent, 12.5F))
            board.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12.5F))
            For column As Integer = 0 To model.Board.Size - 1
                Dim cell As Cell = model.Board(row, column)
                Dim view As New Button With {.Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericSansSerif, 14)}
                AddHandler view.Click, Sub() OnCellClick(cell)
                ' A cell's Changed event redraws its own button; each cell and button pair is
                ' fixed when the loop builds it.
                AddHandler cell.Changed, Sub() ShowCell(cell, view)
                board.Controls.Add(view, column, row)
            Next
        Next
        Controls.Add(board)
        Controls.Add(_notes)
        board.BringToFront()
        ' The notes box shows the caption on the first line and the notes below, on any property
        ' change.
        AddHandler model.PropertyChanged, Sub() OnUiThread(Sub() _notes.Text = model.NotesCaption & Environment.NewLine & model.Notes)
    End Sub

    Private Sub OnCellClick(ByVal cell As Cell)
        ' A click on an empty cell places a new shape first; on a filled cell it only selects.
        ' Either way the name box shows the shape's value.
        If cell.Word Is Nothing Then _world.PlaceWord(cell, CStr(_kind.SelectedItem), _size.SelectedIndex + 1)
        _selected = cell
        _name.Text = cell.Word.Value
    End Sub

    Private Sub ShowCell(ByVal cell As Cell, ByVal view As Button)
        Dim signs As New Dictionary(Of String, String) From {{"Circle", "●"}, {"Square", "■"}, {"Triangle", "▲"}}
        If cell.Word Is Nothing Then
            view.Text = String.Empty
        Else
            ' Text is the kind's sign, a size letter and the value; Length indexes the split of "
            ' S M L", whose first entry is empty, so 1 gives S, 2 M and 3 L.
            view.Text = signs(cell.Word.Kind()) & " S M L".Split(" "c)(cell.Word.Length) & " " & cell.Word.Value
        End If
    End Sub

End Class
