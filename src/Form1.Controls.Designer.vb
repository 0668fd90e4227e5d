Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents QuitToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HowToUseToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As ToolStripStatusLabel
    Friend WithEvents AboutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CopyToClipboardToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ListToBoxesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExportAsPPTXToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UpdateColorOfSelectedObjectsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveAsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EraseAllToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FindToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FindNextToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ArrangeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SnapToGridToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DistributeHorizontallyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DistributeVerticallyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AlignTopToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AlignCenterToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AutoArrangeHierarchyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UndoArrangeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AlignLeftToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AutoArrangeMindMapToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator5 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents TabbedTextToDiagramToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FixOverlappingToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
    Friend WithEvents AutoArrangeHierarchyLRToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ReloadToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents JSONDataToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As ToolStripSeparator
    Friend WithEvents FindInFolderToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As ToolStripSeparator
End Class
