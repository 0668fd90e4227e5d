Imports FloThot

Public Class ToolsTests
    Inherits FormTest

    ''' <summary>
    ''' Clicks a menu item held in a form field of that name.
    ''' </summary>
    Private Sub Click(name As String)
        DirectCast(Field(f, name), ToolStripMenuItem).PerformClick()
    End Sub

    Private Function Selected() As List(Of Box)
        Return DirectCast(Field(f, "selectedBoxes"), List(Of Box))
    End Function

    <Fact>
    Public Sub FindAndFindNextWalkBoxesThenLabelsAndStartOver()
        ' "Alpha" and "ALPHABET" contain "alpha" without regard to case; "beta" does not.
        Boxes(f).AddRange({New Box(New Point(0, 0), "Alpha"), New Box(New Point(200, 0), "beta"), New Box(New Point(400, 0), "ALPHABET")})
        Labels(f).Add(New LabelItem(New Point(1000, 800), "alpha note"))

        Run(f, "FindText", "alpha", False)
        Assert.Same(Boxes(f)(0), Selected().Single())
        ' The match is centred in the view: a default 100 by 60 box at (0, 0) has its centre at
        ' (50, 30), so the pan is half the client size less that centre.
        Assert.Equal(New Point(f.ClientSize.Width \ 2 - 50, f.ClientSize.Height \ 2 - 30), Field(f, "panOffset"))
        Click("FindNextToolStripMenuItem")
        Assert.Same(Boxes(f)(2), Selected().Single())
        Click("FindNextToolStripMenuItem")
        ' After the last box, the search moves on to labels, and selecting a label clears the box
        ' selection.
        Assert.Empty(Selected())
        Assert.Same(Labels(f)(0), DirectCast(Field(f, "selectedLabels"), List(Of LabelItem)).Single())
        ' Past the last match a Find dialog reports the end, and the following click starts over
        ' at the first box.
        Assert.Equal("Find", Answering("OK", Sub() Click("FindNextToolStripMenuItem")))
        Click("FindNextToolStripMenuItem")
        Assert.Same(Boxes(f)(0), Selected().Single())

        ' An empty search opens no dialog at all.
        Assert.Null(Answering("OK", Sub() Run(f, "FindText", "", False)))
        Assert.Equal("Find", Answering("OK", Sub() Run(f, "FindText", "gamma", False)))
    End Sub

    <Fact>
    Public Sub EnterOrDoubleClickOnAFolderSearchResultOpensIt()
        Dim marker = TempFile("opened.txt")
        Dim result = TempFile("result.fjson")
        ' An executable file, so that the shell runs it when it is opened.
        File.WriteAllText(result, "#!/bin/sh" & vbLf & "echo ""$0"" >> '" & marker & "'" & vbLf)
        Process.Start("chmod", "+x " & result).WaitForExit()
        ' A host form with a grid shaped like the folder search results, whose FullPath column
        ' holds the file to open.
        Using host As New Form()
            Dim dgv As New DataGridView With {.AllowUserToAddRows = False}
            host.Controls.Add(dgv)
            dgv.Columns.Add("FileName", "File Name")
            dgv.Columns.Add("FullPath", "Full Path")
            dgv.Rows.Add("other.fjson", TempFile("other.fjson"))
            dgv.Rows.Add("result.fjson", result)
            host.Show()
            ' The current cell is on the second row, so opening the first row instead would fail
            ' the check.
            dgv.CurrentCell = dgv.Rows(1).Cells(0)

            Run(f, "dgv_KeyDown", dgv, New KeyEventArgs(Keys.Enter))
            ' Enter and double-click each open the file once, so the marker must end with two
            ' lines.
            Run(f, "Dgv_CellDoubleClick", dgv, New DataGridViewCellEventArgs(0, 1))
        End Using
        Dim until = DateTime.Now.AddSeconds(10)
        ' The opened scripts run on their own, so the test polls until two lines appear or 10
        ' seconds pass.
        While (Not File.Exists(marker) OrElse File.ReadAllLines(marker).Length < 2) AndAlso DateTime.Now < until
            Threading.Thread.Sleep(100)
        End While
        Assert.Equal({result, result}, File.ReadAllLines(marker))
    End Sub

    <Fact>
    Public Sub ExtractTextListsTheSavedTexts()
        ' With no file loaded, the command only shows a dialog captioned "Text extract".
        Assert.Equal("Text extract", Answering("OK", Sub() Click("ExtractTextFromJSONToolStripMenuItem")))
        Run(f, "LoadFlowchart", Sample.NewFile())
        Dim shown As String = Nothing
        ' The inspect callback reads the dialog's one text box, and the dialog is then closed
        ' because no button is named.
        Answering(Nothing, Sub() Click("ExtractTextFromJSONToolStripMenuItem"), Sub(dlg) shown = Descendants(dlg).OfType(Of TextBox)().Single().Text)
        ' Box texts come first, then label texts, one per line.
        Assert.Equal(String.Join(Environment.NewLine, {"Start", "End", "a note"}), shown)
    End Sub

    <Fact>
    Public Sub ArrangeHierarchyPutsChildrenBelowAndUndoPutsThemBack()
        Dim root As New Box(New Point(500, 500), "root"), a As New Box(New Point(0, 0), "a"), b As New Box(New Point(40, 300), "b")
        Boxes(f).AddRange({root, a, b})
        Connections(f).AddRange({New Connection(root, a, Boxes(f)), New Connection(root, b, Boxes(f))})
        Click("AutoArrangeHierarchyToolStripMenuItem")
        Assert.True(CBool(Field(f, "contentChanged")))
        ' Children go one level below the root: 60 for the root's height plus a gap of 80.
        Assert.Equal(root.Position.Y + 60 + 80, a.Position.Y)
        Assert.Equal(a.Position.Y, b.Position.Y)
        ' The two children share a row, ordered as their connectors were added.
        Assert.True(a.Position.X < b.Position.X)
        Click("UndoArrangeToolStripMenuItem")
        ' Undo puts back each original position exactly.
        Assert.Equal({New Point(500, 500), New Point(0, 0), New Point(40, 300)}, Boxes(f).Select(Function(x) x.Position))
    End Sub

    <Fact>
    Public Sub ArrangeHierarchyLaysOutADiagramWithALoop()
        Dim a As New Box(New Point(0, 0), "a"), b As New Box(New Point(300, 300), "b"), d As New Box(New Point(600, 0), "d")
        Boxes(f).AddRange({a, b, d})
        ' d to b closes a loop with b to d, and the layout must still end.
        Connections(f).AddRange({New Connection(a, b, Boxes(f)), New Connection(b, d, Boxes(f)), New Connection(d, b, Boxes(f))})
        Click("AutoArrangeHierarchyToolStripMenuItem")
        ' Levels follow first reach from a: b one step down (+140), d two (+280). The back edge
        ' from d to b does not move b.
        Assert.Equal({a.Position.Y + 140, a.Position.Y + 280}, {b.Position.Y, d.Position.Y})
        Click("AutoArrangeHierarchyLRToolStripMenuItem")
        ' Left to right, each level moves 180 across: a box width of 100 plus the gap of 80.
        Assert.Equal({a.Position.X + 180, a.Position.X + 360}, {b.Position.X, d.Position.X})
    End Sub

    <Fact>
    Public Sub DiagramImageCoversTheWholeDiagram()
        ' With no diagram there is nothing to draw, and a dialog says so.
        Assert.Equal("Copy to Clipboard", Answering("OK", Sub() Click("CopyToClipboardToolStripMenuItem")))
        Run(f, "LoadFlowchart", Sample.NewFile())
        ' Boxes from (50, 60) to (380, 280) and the label below them, with a 20 px margin.
        Using img = DirectCast(Run(f, "DrawFlowchartImage"), Bitmap)
            ' The image starts 20 pixels before (50, 60), so its pixel (25, 25) is canvas point
            ' (55, 65), inside the light blue Start box, while (5, 5) lies in the white margin.
            Assert.Equal(380 - 50 + 40, img.Width)
            Assert.True(img.Height > 280 - 60 + 40)
            Assert.Equal(Color.LightBlue.ToArgb(), img.GetPixel(25, 25).ToArgb())
            Assert.Equal(Color.White.ToArgb(), img.GetPixel(5, 5).ToArgb())
        End Using
        ' Drawing the image leaves the view's pan at the loaded (10, 20).
        Assert.Equal(New Point(10, 20), Field(f, "panOffset"))
    End Sub

    <Fact>
    Public Sub ListToBoxesAddsOneBoxPerItemInOrder()
        ' Items are split on semicolons; blank and whitespace-only items add no box, and boxes are
        ' laid out left to right.
        Run(f, "AddBoxesFromList", "a; ;b;c;")
        Assert.Equal({"a", "b", "c"}, Boxes(f).Select(Function(b) b.Text))
        Assert.True(Boxes(f)(0).Position.X < Boxes(f)(1).Position.X)
        Run(f, "AddBoxesFromList", "")
        ' An empty list adds nothing.
        Assert.Equal(3, Boxes(f).Count)
    End Sub

    <Fact>
    Public Sub ColourOfSelectedBoxesChangesThemOnly()
        ' With nothing selected, the command only shows a dialog captioned "Update color".
        Assert.Equal("Update color", Answering("OK", Sub() Click("UpdateColorOfSelectedObjectsToolStripMenuItem")))
        Boxes(f).AddRange({New Box(New Point(0, 0), "a", Color.Red), New Box(New Point(200, 0), "b", Color.Green), New Box(New Point(400, 0), "c", Color.Yellow)})
        SetField(f, "selectedBoxes", New List(Of Box) From {Boxes(f)(0), Boxes(f)(1)})
        ' The dialog opens on the first selected box's colour.
        Assert.Equal("Color", Answering("OK", Sub() Click("UpdateColorOfSelectedObjectsToolStripMenuItem")))
        ' OK keeps the dialog's starting red, so the green box turns red while the unselected
        ' yellow box stays.
        Assert.Equal({Color.Red.ToArgb(), Color.Red.ToArgb(), Color.Yellow.ToArgb()}, Boxes(f).Select(Function(b) b.Color.ToArgb()))
    End Sub

    <Fact>
    Public Sub TabbedTextBecomesAConnectedHierarchy()
        Run(f, "AddBoxAtMouse", New Point(0, 0))
        ' CObj hands the array to Run as one argument; otherwise ParamArray would spread its six
        ' strings as six arguments. Tab depth picks the parent, the blank line is skipped, "B " is
        ' trimmed and "Other" starts a second root with no connector.
        Run(f, "ImportHierarchy", CObj({"Root", vbTab & "A", vbTab & vbTab & "A1", "", vbTab & "B ", "Other"}))
        ' The box added first is gone, so the import replaces the diagram rather than adding to
        ' it.
        Assert.Equal({"Root", "A", "A1", "B", "Other"}, Boxes(f).Select(Function(b) b.Text))
        Assert.Equal({"Root>A", "A>A1", "Root>B"}, Connections(f).Select(Function(c) c.From.Text & ">" & c.To.Text))
        Assert.True(Boxes(f)(1).Position.Y > Boxes(f)(0).Position.Y)
        ' The result is an unsaved, changed diagram with no file path.
        Assert.Null(Field(f, "currentFilePath"))
        Assert.True(CBool(Field(f, "contentChanged")))
    End Sub

    <Fact>
    Public Sub CustomShapeDrawnInForm2PastesAsAPolygon()
        Click("DrawCustomShapeToolStripMenuItem")
        ' The command opens exactly one shape editor form.
        Dim creator = Application.OpenForms.OfType(Of Form2)().Single()
        Try
            ' (250, 70) is nearly level with the point before it and stays where it was clicked;
            ' (160, 266) is 40 degrees up from (120, 300) and goes onto the diagonal.
            For Each p In {New Point(50, 50), New Point(250, 70), New Point(120, 300), New Point(160, 266)}
                ' Each vertex is a full click, down then up, at its point.
                Run(creator, "Form2_MouseDown", creator, New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0))
                Run(creator, "Form2_MouseUp", creator, New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0))
            Next
            ' Enter finishes the shape so that Paste can place it.
            Run(creator, "Form2_KeyDown", creator, New KeyEventArgs(Keys.Enter))
        Finally
            ' Closed in Finally so a failure does not leave the editor open for later tests.
            creator.Close()
        End Try
        ' Paste places the shape at the mouse by moving its first vertex there: (50, 50) + (350,
        ' 250) = (400, 300). Snapped (157, 263) becomes (507, 513).
        Cursor.Position = f.PointToScreen(New Point(400, 300))
        Click("PasteToolStripMenuItem")
        Dim b = Boxes(f).Single()
        Assert.Equal(ShapeType.Polygon, b.Shape)
        Assert.Equal({New Point(400, 300), New Point(600, 320), New Point(470, 550), New Point(507, 513)}, b.PolygonPoints)
        Assert.Equal(New Point(400, 300), b.Position)
    End Sub

    <Fact>
    Public Sub AboutShowsTheNameAndVersionAndTheHelpPageIsShipped()
        Click("AboutToolStripMenuItem")
        Dim about = Application.OpenForms.OfType(Of frmAbout)().Single()
        Assert.Contains("FloThot", about.Controls.OfType(Of Label)().Single().Text)
        ' The About text carries the program name and the assembly version.
        Assert.Contains(GetType(Form1).Assembly.GetName().Version.ToString(), about.Controls.OfType(Of Label)().Single().Text)
        about.Controls.OfType(Of Button)().Single().PerformClick()
        ' Its button closes the form and disposes it.
        Assert.True(about.IsDisposed)
        ' The help page must be copied next to the built program.
        Assert.True(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FloThotHelp.html")))
    End Sub
End Class
