Imports FloThot

Public Class FileTests
    Inherits FormTest

    ''' <summary>
    ''' Gets a ToolStripMenuItem field by its name.
    ''' </summary>
    Private Function Item(name As String) As ToolStripMenuItem
        Return DirectCast(Field(f, name), ToolStripMenuItem)
    End Function

    ''' <summary>
    ''' Writes a blank 8 by 8 bitmap to a temp path and returns that path, to serve as a readable
    ''' background image.
    ''' </summary>
    Private Shared Function ImageFile(name As String) As String
        Dim file = TempFile(name)
        Using bmp As New Bitmap(8, 8)
            bmp.Save(file)
        End Using
        Return file
    End Function

    <Fact>
    Public Sub SaveThenLoadKeepsTheDiagram()
        Dim background = ImageFile("bg.png")
        Dim a As New Box(New Point(10, 20), "first")
        Dim poly As New Box(New Point(200, 40), New Size(100, 100), "poly", ShapeType.Polygon)
        poly.PolygonPoints = poly.GetPolygonPoints()
        Boxes(f).AddRange({a, poly})
        Connections(f).Add(New Connection(a, poly, Boxes(f)) With {.Style = ConnectorStyle.Curved})
        ' The connection's indexes go stale once a box is put in front of the others.
        Boxes(f).Insert(0, New Box(New Point(500, 500), "moved in front"))
        Labels(f).Add(New LabelItem(New Point(30, 300), "note") With {.FontSize = 20})
        ' The pan and the background image are stored in the file as well, and are checked below
        ' on a second form.
        SetField(f, "panOffset", New Point(100, -50))
        SetField(f, "gBgImg", background)
        Dim file = TempFile("roundtrip.fjson")

        Run(f, "SaveFlowchart", file)

        Dim g = Open()
        Try
            Run(g, "LoadFlowchart", file)
            ' After loading, the box order is kept and the connection still joins "first" to
            ' "poly", now at indexes 1 and 2, so saving must follow the boxes themselves rather
            ' than the stale indexes.
            Assert.Equal({"moved in front", "first", "poly"}, Boxes(g).Select(Function(b) b.Text))
            Assert.Equal(poly.PolygonPoints, Boxes(g)(2).PolygonPoints)
            Dim c = Connections(g).Single()
            Assert.Same(Boxes(g)(1), c.From)
            Assert.Same(Boxes(g)(2), c.To)
            Assert.Equal(ConnectorStyle.Curved, c.Style)
            Assert.Equal(20.0F, Labels(g).Single().FontSize)
            Assert.Equal(New Point(100, -50), Field(g, "panOffset"))
            Assert.NotNull(g.BackgroundImage)
            ' A load puts the file path in brackets in the title and leaves the diagram marked
            ' unchanged.
            Assert.Equal("FloThot [" & file & "]", g.Text)
            Assert.False(CBool(Field(g, "contentChanged")))
        Finally
            g.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ReloadRereadsTheSavedFile()
        ' Reload drops the box added since loading and reads the sample's two boxes back.
        Dim file = Sample.NewFile()
        Run(f, "LoadFlowchart", file)
        Run(f, "AddBoxAtMouse", New Point(0, 0))
        Item("ReloadToolStripMenuItem").PerformClick()
        Assert.Equal(2, Boxes(f).Count)
    End Sub

    <Fact>
    Public Sub UnreadableFileOrNoFileLeavesTheCanvasAsItWas()
        Run(f, "LoadFlowchart", Sample.NewFile())
        Dim broken = TempFile("broken.fjson")
        IO.File.WriteAllText(broken, "{ not json")
        ' Bad JSON and a missing file each end in an Open message, and the sample's two boxes and
        ' one connection stay.
        Assert.Equal("Open", Answering("OK", Sub() Run(f, "LoadFlowchart", broken)))
        Assert.Equal("Open", Answering("OK", Sub() Run(f, "LoadFlowchart", TempFile("missing.fjson"))))
        Assert.Equal(2, Boxes(f).Count)
        Assert.Equal(1, Connections(f).Count)

        Dim fresh = Open()
        Try
            ' A form with no file loaded has nothing to reload, which is reported under Open as
            ' well.
            Assert.Equal("Open", Answering("OK", Sub() DirectCast(Field(fresh, "ReloadToolStripMenuItem"), ToolStripMenuItem).PerformClick()))
        Finally
            fresh.Close()
        End Try
    End Sub

    <Fact>
    Public Sub UnreadableBackgroundImageIsReportedAndTheDiagramStillOpens()
        Dim notAnImage = TempFile("not-an-image.png")
        IO.File.WriteAllText(notAnImage, "text")
        Dim file = TempFile("bad-background.fjson")
        Run(f, "AddBoxAtMouse", New Point(0, 0))
        SetField(f, "gBgImg", notAnImage)
        Run(f, "SaveFlowchart", file)

        ' The background path holds text, not an image: the load reports it but still takes in the
        ' box and sets the title, leaving no background image.
        Assert.Equal("Open", Answering("OK", Sub() Run(f, "LoadFlowchart", file)))
        Assert.Single(Boxes(f))
        Assert.Null(f.BackgroundImage)
        Assert.Equal("FloThot [" & file & "]", f.Text)
    End Sub

    <Fact>
    Public Sub SaveThatCannotWriteShowsAMessageAndKeepsTheChangesUnsaved()
        Run(f, "AddBoxAtMouse", New Point(0, 0))
        ' A path in a folder that does not exist cannot be written, so the failed save must keep
        ' contentChanged set and not adopt the path as currentFilePath.
        Dim file = TempFile(Path.Combine("no such folder", "x.fjson"))
        Assert.Equal("Save", Answering("OK", Sub() Run(f, "SaveFlowchart", file)))
        Assert.True(CBool(Field(f, "contentChanged")))
        Assert.Null(Field(f, "currentFilePath"))
    End Sub

    <Fact>
    Public Sub NewAndEraseAllEmptyTheCanvas()
        Dim background = ImageFile("bg2.png")
        ' New asks first about the unsaved delete; Erase All does not.
        For Each menu In {"NewToolStripMenuItem", "EraseAllToolStripMenuItem"}
            Run(f, "LoadFlowchart", Sample.NewFile())
            SetField(f, "gBgImg", background)
            ' With the sample's pan (10, 20), Delete at (70, 80) acts on canvas point (60, 60),
            ' leaving an unsaved change for New to ask about; answering No still empties the
            ' canvas.
            Key(f, Keys.Delete, 70, 80)
            Assert.Equal(If(menu = "NewToolStripMenuItem", "Unsaved Changes", Nothing), Answering("No", Sub() Item(menu).PerformClick()))
            Assert.Empty(Boxes(f))
            Assert.Empty(Connections(f))
            Assert.Empty(Labels(f))
            Assert.Equal(Point.Empty, Field(f, "panOffset"))
            Assert.Null(Field(f, "gBgImg"))
            ' With no file open, the brackets in the title are empty.
            Assert.Equal("FloThot []", f.Text)
            ' Nothing is left to undo.
            Key(f, Keys.Control Or Keys.Z)
            Assert.Empty(Boxes(f))
        Next
    End Sub

    <Fact>
    Public Sub SavedFileGoesFirstInTheRecentFilesAndOpensFromThere()
        Dim first = TempFile("first.fjson"), second = TempFile("second.fjson")
        Run(f, "AddBoxAtMouse", New Point(0, 0))
        Run(f, "SaveFlowchart", first)
        Run(f, "AddBoxAtMouse", New Point(200, 0))
        Run(f, "SaveFlowchart", second)
        ' Each save puts its path at the top of the recent list, whose items carry the full path
        ' in ToolTipText, so the later save, second, comes first.
        Dim recent = Item("mnuRecentFiles").DropDownItems
        Assert.Equal({second, first}, recent.Cast(Of ToolStripItem)().Take(2).Select(Function(i) i.ToolTipText))

        ' recent(1) is first.fjson, which holds one box.
        recent(1).PerformClick()
        Assert.Single(Boxes(f))
        Assert.Equal(first, Field(f, "currentFilePath"))
    End Sub

    <Fact>
    Public Sub DeleteKeyAndCtrlZBringBackABoxWithItsConnections()
        Run(f, "LoadFlowchart", Sample.NewFile())
        ' selected is the same list object as the field, so the assertions on it below see what
        ' Delete takes out of it.
        Dim selected = DirectCast(Field(f, "selectedBoxes"), List(Of Box))
        selected.AddRange(Boxes(f))
        ' The sample's pan is (10, 20): "End" is at (300, 200) on the canvas.
        Key(f, Keys.Delete, 350, 250)
        ' Delete removes End from the boxes and from the selection and drops its connection;
        ' Ctrl+Z brings both back, with the connection again pointing at the restored box at index
        ' 1.
        Assert.Equal({"Start"}, Boxes(f).Select(Function(b) b.Text))
        Assert.Equal({"Start"}, selected.Select(Function(b) b.Text))
        Assert.Empty(Connections(f))

        Key(f, Keys.Control Or Keys.Z)
        Assert.Equal(2, Boxes(f).Count)
        Assert.Same(Boxes(f)(1), Connections(f).Single().To)

        ' Scroll Lock at (80, 100), canvas point (70, 80), is expected to hit Start and set its
        ' text alignment to Near.
        Key(f, Keys.Scroll, 80, 100)
        Assert.Equal(StringAlignment.Near, Boxes(f)(0).TextAlign)
    End Sub

    <Fact>
    Public Sub AutoSaveSavesTheFileOnItsInterval()
        Dim chk = DirectCast(Field(f, "chkAutoSave"), CheckBox)
        Dim tim = DirectCast(Field(f, "timSave"), Timer)
        ' Ticking the box starts the timer; a tick with no current file only puts a warning in the
        ' status bar.
        chk.Checked = True
        Assert.True(tim.Enabled)
        Run(f, "timSave_Tick", tim, EventArgs.Empty)
        Assert.StartsWith("⚠️ For auto save", DirectCast(Field(f, "ToolStripStatusLabel1"), ToolStripStatusLabel).Text)

        Dim file = Sample.NewFile()
        Run(f, "LoadFlowchart", file)
        Run(f, "AddBoxAtMouse", New Point(0, 0))
        ' Once a file is loaded, a tick writes it: the file then holds the sample's two boxes plus
        ' the added one, and contentChanged is cleared.
        Run(f, "timSave_Tick", tim, EventArgs.Empty)
        Assert.False(CBool(Field(f, "contentChanged")))
        Assert.Equal(3, Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText(file))("Boxes").Count())
        chk.Checked = False
        Assert.False(tim.Enabled)
    End Sub

    <Fact>
    Public Sub QuitAsksAboutUnsavedChanges()
        Run(f, "AddBoxAtMouse", New Point(0, 0))
        ' With an unsaved box, Quit asks first, and the answer Yes leaves the form open.
        Answering("Yes", Sub() Item("QuitToolStripMenuItem").PerformClick())
        Assert.False(f.IsDisposed)

        Dim file = TempFile("autosaved.fjson")
        Run(f, "SaveFlowchart", file)
        Run(f, "AddBoxAtMouse", New Point(200, 0))
        DirectCast(Field(f, "chkAutoSave"), CheckBox).Checked = True
        ' With Auto Save ticked, closing saves without asking.
        Assert.Null(Answering("No", Sub() Item("QuitToolStripMenuItem").PerformClick()))
        Assert.True(f.IsDisposed)
        ' The file written on closing has both boxes, so the quit saved the box added after the
        ' manual save.
        Assert.Equal(2, Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText(file))("Boxes").Count())
    End Sub
End Class
