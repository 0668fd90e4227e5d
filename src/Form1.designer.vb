Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EraseAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReloadToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.OpenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRecentFiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveAsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.QuitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.View100ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.CutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.FindToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FindNextToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FindInFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.JSONDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ArrangeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UndoArrangeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.SnapToGridToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FixOverlappingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.AutoArrangeHierarchyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutoArrangeHierarchyLRToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutoArrangeMindMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.DistributeHorizontallyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DistributeVerticallyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.AlignTopToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AlignCenterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AlignLeftToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyToClipboardToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListToBoxesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UpdateColorOfSelectedObjectsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportAsPPTXToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TabbedTextToDiagramToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DrawCustomShapeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BackgroundImageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HowToUseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.chkAutoSave = New System.Windows.Forms.CheckBox()
        Me.timSave = New System.Windows.Forms.Timer(Me.components)
        Me.ExtractTextFromJSONToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.EditToolStripMenuItem, Me.ToolsToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Padding = New System.Windows.Forms.Padding(4, 1, 0, 1)
        Me.MenuStrip1.Size = New System.Drawing.Size(800, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewToolStripMenuItem, Me.EraseAllToolStripMenuItem, Me.ReloadToolStripMenuItem, Me.ToolStripSeparator8, Me.OpenToolStripMenuItem, Me.mnuRecentFiles, Me.SaveToolStripMenuItem, Me.SaveAsToolStripMenuItem, Me.ToolStripSeparator1, Me.QuitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 22)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'NewToolStripMenuItem
        '
        Me.NewToolStripMenuItem.Name = "NewToolStripMenuItem"
        Me.NewToolStripMenuItem.Size = New System.Drawing.Size(168, 22)
        Me.NewToolStripMenuItem.Text = "&New"
        Me.NewToolStripMenuItem.ToolTipText = "Clears canvas"
        '
        'EraseAllToolStripMenuItem
        '
        Me.EraseAllToolStripMenuItem.Name = "EraseAllToolStripMenuItem"
        Me.EraseAllToolStripMenuItem.Size = New System.Drawing.Size(168, 22)
        Me.EraseAllToolStripMenuItem.Text = "&Erase All"
        Me.EraseAllToolStripMenuItem.ToolTipText = "Clears canvas, no warning"
        '
        'ReloadToolStripMenuItem
        '
        Me.ReloadToolStripMenuItem.Name = "ReloadToolStripMenuItem"
        Me.ReloadToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F5
        Me.ReloadToolStripMenuItem.Size = New System.Drawing.Size(168, 22)
        Me.ReloadToolStripMenuItem.Text = "&Reload"
        Me.ReloadToolStripMenuItem.ToolTipText = "Load last saved version"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(165, 6)
        '
        'OpenToolStripMenuItem
        '
        Me.OpenToolStripMenuItem.Name = "OpenToolStripMenuItem"
        Me.OpenToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.OpenToolStripMenuItem.Size = New System.Drawing.Size(168, 22)
        Me.OpenToolStripMenuItem.Text = "&Open..."
        Me.OpenToolStripMenuItem.ToolTipText = "Open file"
        '
        'mnuRecentFiles
        '
        Me.mnuRecentFiles.Name = "mnuRecentFiles"
        Me.mnuRecentFiles.Size = New System.Drawing.Size(168, 22)
        Me.mnuRecentFiles.Text = "Recent &files"
        '
        'SaveToolStripMenuItem
        '
        Me.SaveToolStripMenuItem.Name = "SaveToolStripMenuItem"
        Me.SaveToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F10
        Me.SaveToolStripMenuItem.Size = New System.Drawing.Size(168, 22)
        Me.SaveToolStripMenuItem.Text = "&Save"
        Me.SaveToolStripMenuItem.ToolTipText = "Save current file"
        '
        'SaveAsToolStripMenuItem
        '
        Me.SaveAsToolStripMenuItem.Name = "SaveAsToolStripMenuItem"
        Me.SaveAsToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.W), System.Windows.Forms.Keys)
        Me.SaveAsToolStripMenuItem.Size = New System.Drawing.Size(168, 22)
        Me.SaveAsToolStripMenuItem.Text = "Save &As..."
        Me.SaveAsToolStripMenuItem.ToolTipText = "Save file"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(165, 6)
        '
        'QuitToolStripMenuItem
        '
        Me.QuitToolStripMenuItem.Name = "QuitToolStripMenuItem"
        Me.QuitToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Q), System.Windows.Forms.Keys)
        Me.QuitToolStripMenuItem.Size = New System.Drawing.Size(168, 22)
        Me.QuitToolStripMenuItem.Text = "&Quit"
        Me.QuitToolStripMenuItem.ToolTipText = "Exit app"
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.View100ToolStripMenuItem, Me.ToolStripSeparator9, Me.CutToolStripMenuItem, Me.CopyToolStripMenuItem, Me.PasteToolStripMenuItem, Me.ToolStripSeparator2, Me.FindToolStripMenuItem, Me.FindNextToolStripMenuItem, Me.FindInFolderToolStripMenuItem, Me.ToolStripSeparator7, Me.JSONDataToolStripMenuItem, Me.ExtractTextFromJSONToolStripMenuItem})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Size = New System.Drawing.Size(39, 22)
        Me.EditToolStripMenuItem.Text = "&Edit"
        '
        'View100ToolStripMenuItem
        '
        Me.View100ToolStripMenuItem.Name = "View100ToolStripMenuItem"
        Me.View100ToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F4
        Me.View100ToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.View100ToolStripMenuItem.Text = "View 100%"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(201, 6)
        '
        'CutToolStripMenuItem
        '
        Me.CutToolStripMenuItem.Name = "CutToolStripMenuItem"
        Me.CutToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F6
        Me.CutToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.CutToolStripMenuItem.Text = "Cut"
        Me.CutToolStripMenuItem.ToolTipText = "Cut selected objects"
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F7
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.CopyToolStripMenuItem.Text = "Copy"
        Me.CopyToolStripMenuItem.ToolTipText = "Copy selected objects"
        '
        'PasteToolStripMenuItem
        '
        Me.PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        Me.PasteToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F8
        Me.PasteToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.PasteToolStripMenuItem.Text = "Paste"
        Me.PasteToolStripMenuItem.ToolTipText = "Paste selected objects"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(201, 6)
        '
        'FindToolStripMenuItem
        '
        Me.FindToolStripMenuItem.Name = "FindToolStripMenuItem"
        Me.FindToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.FindToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.FindToolStripMenuItem.Text = "&Find..."
        Me.FindToolStripMenuItem.ToolTipText = "Find text"
        '
        'FindNextToolStripMenuItem
        '
        Me.FindNextToolStripMenuItem.Name = "FindNextToolStripMenuItem"
        Me.FindNextToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F3
        Me.FindNextToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.FindNextToolStripMenuItem.Text = "Find Next"
        Me.FindNextToolStripMenuItem.ToolTipText = "Find next matching text"
        '
        'FindInFolderToolStripMenuItem
        '
        Me.FindInFolderToolStripMenuItem.Name = "FindInFolderToolStripMenuItem"
        Me.FindInFolderToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.F3), System.Windows.Forms.Keys)
        Me.FindInFolderToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.FindInFolderToolStripMenuItem.Text = "Find in folder..."
        Me.FindInFolderToolStripMenuItem.ToolTipText = "Find text in all .fjson files in current folder"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(201, 6)
        '
        'JSONDataToolStripMenuItem
        '
        Me.JSONDataToolStripMenuItem.Name = "JSONDataToolStripMenuItem"
        Me.JSONDataToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.F1), System.Windows.Forms.Keys)
        Me.JSONDataToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.JSONDataToolStripMenuItem.Text = "&JSON data"
        Me.JSONDataToolStripMenuItem.ToolTipText = "Edit underlying .fjson ⚠️"
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ArrangeToolStripMenuItem, Me.CopyToClipboardToolStripMenuItem, Me.ListToBoxesToolStripMenuItem, Me.UpdateColorOfSelectedObjectsToolStripMenuItem, Me.ExportAsPPTXToolStripMenuItem, Me.TabbedTextToDiagramToolStripMenuItem, Me.DrawCustomShapeToolStripMenuItem, Me.BackgroundImageToolStripMenuItem})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(47, 22)
        Me.ToolsToolStripMenuItem.Text = "Too&ls"
        '
        'ArrangeToolStripMenuItem
        '
        Me.ArrangeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UndoArrangeToolStripMenuItem, Me.ToolStripSeparator6, Me.SnapToGridToolStripMenuItem, Me.FixOverlappingToolStripMenuItem, Me.ToolStripSeparator3, Me.AutoArrangeHierarchyToolStripMenuItem, Me.AutoArrangeHierarchyLRToolStripMenuItem, Me.AutoArrangeMindMapToolStripMenuItem, Me.ToolStripSeparator4, Me.DistributeHorizontallyToolStripMenuItem, Me.DistributeVerticallyToolStripMenuItem, Me.ToolStripSeparator5, Me.AlignTopToolStripMenuItem, Me.AlignCenterToolStripMenuItem, Me.AlignLeftToolStripMenuItem})
        Me.ArrangeToolStripMenuItem.Name = "ArrangeToolStripMenuItem"
        Me.ArrangeToolStripMenuItem.Size = New System.Drawing.Size(293, 22)
        Me.ArrangeToolStripMenuItem.Text = "&Arrange"
        '
        'UndoArrangeToolStripMenuItem
        '
        Me.UndoArrangeToolStripMenuItem.Name = "UndoArrangeToolStripMenuItem"
        Me.UndoArrangeToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.UndoArrangeToolStripMenuItem.Text = "Undo arrange"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(207, 6)
        '
        'SnapToGridToolStripMenuItem
        '
        Me.SnapToGridToolStripMenuItem.Name = "SnapToGridToolStripMenuItem"
        Me.SnapToGridToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.SnapToGridToolStripMenuItem.Text = "&Snap to grid"
        '
        'FixOverlappingToolStripMenuItem
        '
        Me.FixOverlappingToolStripMenuItem.Name = "FixOverlappingToolStripMenuItem"
        Me.FixOverlappingToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.FixOverlappingToolStripMenuItem.Text = "&Fix overlapping"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(207, 6)
        '
        'AutoArrangeHierarchyToolStripMenuItem
        '
        Me.AutoArrangeHierarchyToolStripMenuItem.Name = "AutoArrangeHierarchyToolStripMenuItem"
        Me.AutoArrangeHierarchyToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.AutoArrangeHierarchyToolStripMenuItem.Text = "Auto arrange hierarchy 🔽"
        '
        'AutoArrangeHierarchyLRToolStripMenuItem
        '
        Me.AutoArrangeHierarchyLRToolStripMenuItem.Name = "AutoArrangeHierarchyLRToolStripMenuItem"
        Me.AutoArrangeHierarchyLRToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.AutoArrangeHierarchyLRToolStripMenuItem.Text = "Auto arrange hierarchy ▶️"
        '
        'AutoArrangeMindMapToolStripMenuItem
        '
        Me.AutoArrangeMindMapToolStripMenuItem.Name = "AutoArrangeMindMapToolStripMenuItem"
        Me.AutoArrangeMindMapToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.AutoArrangeMindMapToolStripMenuItem.Text = "Auto arrange mind map"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(207, 6)
        '
        'DistributeHorizontallyToolStripMenuItem
        '
        Me.DistributeHorizontallyToolStripMenuItem.Name = "DistributeHorizontallyToolStripMenuItem"
        Me.DistributeHorizontallyToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.DistributeHorizontallyToolStripMenuItem.Text = "Distribute horizontally"
        '
        'DistributeVerticallyToolStripMenuItem
        '
        Me.DistributeVerticallyToolStripMenuItem.Name = "DistributeVerticallyToolStripMenuItem"
        Me.DistributeVerticallyToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.DistributeVerticallyToolStripMenuItem.Text = "Distribute vertically"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(207, 6)
        '
        'AlignTopToolStripMenuItem
        '
        Me.AlignTopToolStripMenuItem.Name = "AlignTopToolStripMenuItem"
        Me.AlignTopToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.AlignTopToolStripMenuItem.Text = "Align top"
        '
        'AlignCenterToolStripMenuItem
        '
        Me.AlignCenterToolStripMenuItem.Name = "AlignCenterToolStripMenuItem"
        Me.AlignCenterToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.AlignCenterToolStripMenuItem.Text = "Align center"
        '
        'AlignLeftToolStripMenuItem
        '
        Me.AlignLeftToolStripMenuItem.Name = "AlignLeftToolStripMenuItem"
        Me.AlignLeftToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.AlignLeftToolStripMenuItem.Text = "Align left"
        '
        'CopyToClipboardToolStripMenuItem
        '
        Me.CopyToClipboardToolStripMenuItem.Name = "CopyToClipboardToolStripMenuItem"
        Me.CopyToClipboardToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.P), System.Windows.Forms.Keys)
        Me.CopyToClipboardToolStripMenuItem.Size = New System.Drawing.Size(293, 22)
        Me.CopyToClipboardToolStripMenuItem.Text = "&Copy to Clipboard"
        Me.CopyToClipboardToolStripMenuItem.ToolTipText = "Copy entire canvas as image into clipboard"
        '
        'ListToBoxesToolStripMenuItem
        '
        Me.ListToBoxesToolStripMenuItem.Name = "ListToBoxesToolStripMenuItem"
        Me.ListToBoxesToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.L), System.Windows.Forms.Keys)
        Me.ListToBoxesToolStripMenuItem.Size = New System.Drawing.Size(293, 22)
        Me.ListToBoxesToolStripMenuItem.Text = "&List to boxes..."
        Me.ListToBoxesToolStripMenuItem.ToolTipText = "Converts semicolon delimited text to shapes"
        '
        'UpdateColorOfSelectedObjectsToolStripMenuItem
        '
        Me.UpdateColorOfSelectedObjectsToolStripMenuItem.Name = "UpdateColorOfSelectedObjectsToolStripMenuItem"
        Me.UpdateColorOfSelectedObjectsToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.K), System.Windows.Forms.Keys)
        Me.UpdateColorOfSelectedObjectsToolStripMenuItem.Size = New System.Drawing.Size(293, 22)
        Me.UpdateColorOfSelectedObjectsToolStripMenuItem.Text = "&Update color of selected objects..."
        Me.UpdateColorOfSelectedObjectsToolStripMenuItem.ToolTipText = "Changes color of selected objects"
        '
        'ExportAsPPTXToolStripMenuItem
        '
        Me.ExportAsPPTXToolStripMenuItem.Name = "ExportAsPPTXToolStripMenuItem"
        Me.ExportAsPPTXToolStripMenuItem.Size = New System.Drawing.Size(293, 22)
        Me.ExportAsPPTXToolStripMenuItem.Text = "Send to &Power Point"
        Me.ExportAsPPTXToolStripMenuItem.ToolTipText = "Opens objects in Power Point (if installed)"
        '
        'TabbedTextToDiagramToolStripMenuItem
        '
        Me.TabbedTextToDiagramToolStripMenuItem.Name = "TabbedTextToDiagramToolStripMenuItem"
        Me.TabbedTextToDiagramToolStripMenuItem.Size = New System.Drawing.Size(293, 22)
        Me.TabbedTextToDiagramToolStripMenuItem.Text = "&Tabbed text to diagram..."
        Me.TabbedTextToDiagramToolStripMenuItem.ToolTipText = "Converts tab delimited hierarchical text into connected objects"
        '
        'DrawCustomShapeToolStripMenuItem
        '
        Me.DrawCustomShapeToolStripMenuItem.Name = "DrawCustomShapeToolStripMenuItem"
        Me.DrawCustomShapeToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F11
        Me.DrawCustomShapeToolStripMenuItem.Size = New System.Drawing.Size(293, 22)
        Me.DrawCustomShapeToolStripMenuItem.Text = "&Draw custom shape..."
        Me.DrawCustomShapeToolStripMenuItem.ToolTipText = "Freehand drawing of custom shape"
        '
        'BackgroundImageToolStripMenuItem
        '
        Me.BackgroundImageToolStripMenuItem.Name = "BackgroundImageToolStripMenuItem"
        Me.BackgroundImageToolStripMenuItem.Size = New System.Drawing.Size(293, 22)
        Me.BackgroundImageToolStripMenuItem.Text = "&Background image..."
        Me.BackgroundImageToolStripMenuItem.ToolTipText = "Insert a background image"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AboutToolStripMenuItem, Me.HowToUseToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 22)
        Me.HelpToolStripMenuItem.Text = "&Help"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(185, 22)
        Me.AboutToolStripMenuItem.Text = "&About"
        '
        'HowToUseToolStripMenuItem
        '
        Me.HowToUseToolStripMenuItem.Name = "HowToUseToolStripMenuItem"
        Me.HowToUseToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F1), System.Windows.Forms.Keys)
        Me.HowToUseToolStripMenuItem.Size = New System.Drawing.Size(185, 22)
        Me.HowToUseToolStripMenuItem.Text = "&How to use?"
        Me.HowToUseToolStripMenuItem.ToolTipText = "Opens help file"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripStatusLabel2})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 428)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(800, 22)
        Me.StatusStrip1.TabIndex = 1
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(730, 17)
        Me.ToolStripStatusLabel1.Spring = True
        Me.ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.BackColor = System.Drawing.SystemColors.Control
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(55, 17)
        Me.ToolStripStatusLabel2.Text = "X=0, Y=0"
        '
        'chkAutoSave
        '
        Me.chkAutoSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkAutoSave.AutoSize = True
        Me.chkAutoSave.Location = New System.Drawing.Point(720, 3)
        Me.chkAutoSave.Name = "chkAutoSave"
        Me.chkAutoSave.Size = New System.Drawing.Size(76, 17)
        Me.chkAutoSave.TabIndex = 2
        Me.chkAutoSave.Text = "Auto Save"
        Me.chkAutoSave.UseVisualStyleBackColor = True
        '
        'timSave
        '
        Me.timSave.Interval = 30000
        '
        'ExtractTextFromJSONToolStripMenuItem
        '
        Me.ExtractTextFromJSONToolStripMenuItem.Name = "ExtractTextFromJSONToolStripMenuItem"
        Me.ExtractTextFromJSONToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.ExtractTextFromJSONToolStripMenuItem.Text = "E&xtract text from JSON"
        Me.ExtractTextFromJSONToolStripMenuItem.ToolTipText = "Extract all text from diagram"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.chkAutoSave)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "Form1"
        Me.Text = "FloThot - flow chart with ease"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents FileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OpenToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents NewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
End Class
