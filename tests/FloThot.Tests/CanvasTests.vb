Imports FloThot

Public Class CanvasTests
    Inherits FormTest

    <Fact>
    Public Sub CanvasMenuAddsEachKindAtTheClickedPoint()
        ' At zoom 1 the canvas point is the screen point minus the pan, so the right-click at
        ' (110, 220) lands at (100, 200), where every new item is expected.
        SetField(f, "panOffset", New Point(10, 20))
        Mouse(f, "Form1_MouseDown", MouseButtons.Right, 110, 220)
        Dim menu = DirectCast(Field(f, "canvasContextMenu"), ContextMenuStrip)
        Assert.True(menu.Visible)
        ' The menu is closed before its items are clicked, so the items must work from the point
        ' stored at the right-click; items 0 to 5 are the five shape kinds and one label, and item
        ' 6 is Paste Image.
        menu.Close()
        For i As Integer = 0 To 5
            menu.Items(i).PerformClick()
        Next

        Assert.Equal({"Rectangle", "Circle", "Diamond", "RoundedRectangle", "Polygon"}, Boxes(f).Select(Function(b) b.Shape.ToString()))
        Assert.All(Boxes(f), Sub(b)
                                 Assert.Equal(New Point(100, 200), b.Position)
                                 Assert.Equal(Color.LightBlue, b.Color)
                             End Sub)
        ' The circle, at index 1, is expected to be square.
        Assert.Equal(Boxes(f)(1).Size.Width, Boxes(f)(1).Size.Height)
        ' The polygon, at index 4, gets six corner points.
        Assert.Equal(6, Boxes(f)(4).PolygonPoints.Count)
        Assert.Equal(New Point(100, 200), Labels(f).Single().Position)
        Assert.True(CBool(Field(f, "contentChanged")))
    End Sub

    <Fact>
    Public Sub F1AndInsertAddUnderTheCursor()
        ' With no pan, the points passed to Key come back unchanged as positions: F1 adds a box at
        ' (300, 200) and Insert adds a circle at (500, 100).
        Key(f, Keys.F1, 300, 200)
        Key(f, Keys.Insert, 500, 100)
        Assert.Equal(New Point(300, 200), Boxes(f)(0).Position)
        Assert.Equal(ShapeType.Circle, Boxes(f)(1).Shape)
        Assert.Equal(New Point(500, 100), Boxes(f)(1).Position)
    End Sub

    <Fact>
    Public Sub HitTestsAndCanvasCoordinates()
        Dim b As New Box(New Point(10, 20), "b")
        ' A box made without a size is 100 by 60: (10, 20) to (109, 79) is inside, while x = 110
        ' and y = 80 are outside, so the right and bottom edges are exclusive.
        Assert.True(b.Contains(New Point(10, 20)))
        Assert.True(b.Contains(New Point(109, 79)))
        Assert.False(b.Contains(New Point(110, 50)))
        Assert.False(b.Contains(New Point(50, 80)))
        Dim l As New LabelItem(New Point(10, 20), "a label")
        ' The label's hit area starts at its position and, like the box's, stops one pixel short
        ' of its Bounds height.
        Assert.True(l.Contains(New Point(12, 22)))
        Assert.False(l.Contains(New Point(9, 22)))
        Assert.False(l.Contains(New Point(12, 20 + l.Bounds.Value.Height)))

        ' With pan (50, -20) the canvas point is (300 - 50, 200 + 20) = (250, 220), and a mouse
        ' move shows the same numbers in the status bar.
        SetField(f, "panOffset", New Point(50, -20))
        Assert.Equal(New Point(250, 220), Run(f, "ToLogical", New Point(300, 200)))
        Mouse(f, "Form1_MouseMove", MouseButtons.None, 300, 200)
        Assert.Equal("X=250, Y=220", DirectCast(Field(f, "ToolStripStatusLabel2"), ToolStripStatusLabel).Text)
        ' Zoom divides the screen point before the pan is taken off: (300 / 2 - 50, 200 / 2 + 20)
        ' = (100, 120).
        SetField(f, "zoomFactor", 2.0F)
        Assert.Equal(New Point(100, 120), Run(f, "ToLogical", New Point(300, 200)))
    End Sub

    <Fact>
    Public Sub PastedImageBecomesAnImageBox()
        Clipboard.SetText("no image here")
        ' With only text on the clipboard, Paste Image (item 6) must end in a message named Paste
        ' Image and add no box.
        Assert.Equal("Paste Image", Answering("OK", Sub() DirectCast(Field(f, "canvasContextMenu"), ContextMenuStrip).Items(6).PerformClick()))
        Assert.Empty(Boxes(f))

        ' The box must keep its own copy of the picture: its pixel (5, 5) still reads as red after
        ' img is disposed at End Using, and its Rect is the position plus the image's 30 by 20
        ' size.
        Using img As New Bitmap(30, 20)
            img.SetPixel(5, 5, Color.Red)
            Run(f, "AddImageBox", img, New Point(40, 50))
        End Using
        Dim b = Boxes(f).Single()
        Assert.Equal(New Rectangle(40, 50, 30, 20), b.Rect)
        Assert.Equal(Color.Red.ToArgb(), DirectCast(b.Image, Bitmap).GetPixel(5, 5).ToArgb())
    End Sub

    <Fact>
    Public Sub DragMovesAShapeAndACornerResizesIt()
        ' PolygonPoints are set from GetPolygonPoints so that the drag below can show they move
        ' with the box.
        Dim poly As New Box(New Point(300, 100), New Size(100, 100), "p", ShapeType.Polygon)
        poly.PolygonPoints = poly.GetPolygonPoints()
        Boxes(f).AddRange({New Box(New Point(100, 100), "a"), poly})
        Dim firstPoint = poly.PolygonPoints(0)

        ' Pressing inside box a (100..199, 100..159) and moving by (20, 30) moves it to (120,
        ' 130).
        Mouse(f, "Form1_MouseDown", MouseButtons.Left, 150, 130)
        Mouse(f, "Form1_MouseMove", MouseButtons.Left, 170, 160)
        Mouse(f, "Form1_MouseUp", MouseButtons.Left, 170, 160)
        Assert.Equal(New Point(120, 130), Boxes(f)(0).Position)
        Assert.True(CBool(Field(f, "contentChanged")))

        ' Dragging the polygon 10 to the right must shift its stored points by the same 10, not
        ' only its Position.
        Mouse(f, "Form1_MouseDown", MouseButtons.Left, 350, 150)
        Mouse(f, "Form1_MouseMove", MouseButtons.Left, 360, 150)
        Mouse(f, "Form1_MouseUp", MouseButtons.Left, 360, 150)
        Assert.Equal(New Point(310, 100), poly.Position)
        Assert.Equal(New Point(firstPoint.X + 10, firstPoint.Y), poly.PolygonPoints(0))

        ' The bottom-right handle of the first box.
        SetField(f, "contentChanged", False)
        ' Box a now spans (120, 130) to (220, 190); pressing at (215, 185), 5 pixels inside that
        ' corner, grabs the handle. The new size is the mouse point minus the position, (260 -
        ' 120, 230 - 130) = 140 by 100, so the 5-pixel grab offset is not kept.
        Mouse(f, "Form1_MouseDown", MouseButtons.Left, 215, 185)
        Mouse(f, "Form1_MouseMove", MouseButtons.Left, 260, 230)
        Mouse(f, "Form1_MouseUp", MouseButtons.Left, 260, 230)
        Assert.Equal(New Rectangle(120, 130, 140, 100), Boxes(f)(0).Rect)
        Assert.True(CBool(Field(f, "contentChanged")))
    End Sub

    <Fact>
    Public Sub RightDragConnectsTwoBoxesButNotABoxToItself()
        Boxes(f).AddRange({New Box(New Point(100, 100), "a"), New Box(New Point(300, 100), "b")})
        ' Press and release both land in box a, so no connection is made.
        Mouse(f, "Form1_MouseDown", MouseButtons.Right, 150, 130)
        Mouse(f, "Form1_MouseUp", MouseButtons.Right, 160, 140)
        Assert.Empty(Connections(f))

        Mouse(f, "Form1_MouseDown", MouseButtons.Right, 150, 130)
        Mouse(f, "Form1_MouseMove", MouseButtons.Right, 250, 130)
        ' The release at (350, 130) lies inside b (300..399, 100..159), giving one connection from
        ' a to b.
        Mouse(f, "Form1_MouseUp", MouseButtons.Right, 350, 130)
        Dim c = Connections(f).Single()
        Assert.Same(Boxes(f)(0), c.From)
        Assert.Same(Boxes(f)(1), c.To)
    End Sub

    <Fact>
    Public Sub EditingWritesTheTextBackOnEnterAndKeepsItOnEscape()
        Boxes(f).Add(New Box(New Point(100, 100), "old"))
        Labels(f).Add(New LabelItem(New Point(100, 300), "label"))

        ' A double-click on the box opens editingTextBox holding the box text; Enter writes the
        ' typed text back and takes the TextBox off the form.
        Mouse(f, "Form1_MouseDoubleClick", MouseButtons.Left, 150, 130)
        Dim tb = DirectCast(Field(f, "editingTextBox"), TextBox)
        Assert.Equal("old", tb.Text)
        tb.Text = "new"
        Run(tb, "OnKeyDown", New KeyEventArgs(Keys.Enter))
        Assert.Equal("new", Boxes(f)(0).Text)
        Assert.DoesNotContain(tb, f.Controls.Cast(Of Control)())

        ' F2 over the label opens editingLabelTextBox; Escape drops the typed text and sets the
        ' field back to Nothing.
        Key(f, Keys.F2, 105, 305)
        tb = DirectCast(Field(f, "editingLabelTextBox"), TextBox)
        tb.Text = "changed"
        Run(tb, "OnKeyDown", New KeyEventArgs(Keys.Escape))
        Assert.Equal("label", Labels(f)(0).Text)
        Assert.Null(Field(f, "editingLabelTextBox"))

        ' Leaving the TextBox keeps what was typed.
        Key(f, Keys.F2, 105, 305)
        tb = DirectCast(Field(f, "editingLabelTextBox"), TextBox)
        tb.Text = "renamed"
        Run(tb, "OnLeave", EventArgs.Empty)
        Assert.Equal("renamed", Labels(f)(0).Text)
    End Sub

    <Fact>
    Public Sub AnEndedEditGivesTheFormTheKeysAndALabelEditKeepsDeleteAndInsert()
        Boxes(f).Add(New Box(New Point(100, 100), "box"))
        Labels(f).Add(New LabelItem(New Point(100, 300), "label"))
        ' Ending a box edit with Enter must give focus back to the form so that its key handling
        ' works again.
        Key(f, Keys.F2, 150, 130)
        Run(Field(f, "editingTextBox"), "OnKeyDown", New KeyEventArgs(Keys.Enter))
        Assert.True(f.ContainsFocus)

        ' While the label is being edited, Delete over the box and Insert on empty canvas must
        ' neither remove nor add a box.
        Key(f, Keys.F2, 105, 305)
        Key(f, Keys.Delete, 150, 130)
        Key(f, Keys.Insert, 400, 400)
        Assert.Equal({"box"}, Boxes(f).Select(Function(b) b.Text))
    End Sub

    <Fact>
    Public Sub RubberBandSelectsAGroupThatMovesTogether()
        Boxes(f).AddRange({New Box(New Point(100, 100), "a"), New Box(New Point(300, 100), "b"), New Box(New Point(600, 400), "out")})
        Labels(f).Add(New LabelItem(New Point(200, 250), "l"))
        ' Dragging from empty canvas at (50, 50) to (420, 270) selects what lies inside: boxes a
        ' and b and the label at (200, 250), but not the box at (600, 400).
        Mouse(f, "Form1_MouseDown", MouseButtons.Left, 50, 50)
        Mouse(f, "Form1_MouseMove", MouseButtons.Left, 420, 270)
        Mouse(f, "Form1_MouseUp", MouseButtons.Left, 420, 270)
        Assert.Equal(2, DirectCast(Field(f, "selectedBoxes"), List(Of Box)).Count)
        Assert.Single(DirectCast(Field(f, "selectedLabels"), List(Of LabelItem)))

        ' Dragging b by (10, 20) moves every selected item by the same amount and leaves the
        ' unselected box where it was.
        Mouse(f, "Form1_MouseDown", MouseButtons.Left, 350, 130)
        Mouse(f, "Form1_MouseMove", MouseButtons.Left, 360, 150)
        Mouse(f, "Form1_MouseUp", MouseButtons.Left, 360, 150)
        Assert.Equal({New Point(110, 120), New Point(310, 120), New Point(600, 400)}, Boxes(f).Select(Function(b) b.Position))
        Assert.Equal(New Point(210, 270), Labels(f)(0).Position)
        Assert.True(CBool(Field(f, "contentChanged")))
    End Sub

    <Fact>
    Public Sub WheelAndMiddleButtonPanCtrlWheelZoomsReadOnly()
        ' A wheel notch of 120 pans by 40 pixels: the plain wheel at -120 moves y by -40, and with
        ' Shift the +120 goes to x instead, giving (40, -40).
        Mouse(f, "Form1_MouseWheel", MouseButtons.None, 0, 0, -120)
        Using Holding(Keys.ShiftKey)
            Mouse(f, "Form1_MouseWheel", MouseButtons.None, 0, 0, 120)
        End Using
        Assert.Equal(New Point(40, -40), Field(f, "panOffset"))

        ' A middle-button drag by (30, -10) adds to the pan, giving (70, -50); the move after
        ' MouseUp, at (200, 200), must not pan any further.
        Mouse(f, "Form1_MouseDown", MouseButtons.Middle, 100, 100)
        Mouse(f, "Form1_MouseMove", MouseButtons.Middle, 130, 90)
        Mouse(f, "Form1_MouseUp", MouseButtons.Middle, 130, 90)
        Mouse(f, "Form1_MouseMove", MouseButtons.None, 200, 200)
        Assert.Equal(New Point(70, -50), Field(f, "panOffset"))

        Key(f, Keys.Control Or Keys.Home)
        Assert.Equal(Point.Empty, Field(f, "panOffset"))

        ' With Ctrl, one wheel notch zooms from 1 to 1.1 instead of panning, and at that zoom the
        ' canvas is read-only until View 100% sets the zoom back to 1.
        Using Holding(Keys.ControlKey)
            Run(f, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 0, 0, 120))
        End Using
        Assert.Equal(1.1F, CSng(Field(f, "zoomFactor")), 3)
        Assert.True(CBool(Field(f, "isReadOnly")))
        DirectCast(Field(f, "View100ToolStripMenuItem"), ToolStripMenuItem).PerformClick()
        Assert.Equal(1.0F, CSng(Field(f, "zoomFactor")))
        Assert.False(CBool(Field(f, "isReadOnly")))
    End Sub

    <Fact>
    Public Sub CtrlClickOnALabelCentresTheViewOrReportsABadLink()
        ' A label reading "@=500,400" links to canvas point (500, 400): Ctrl-click sets the pan so
        ' that this point lands in the centre of the client area, pan = (width \ 2 - 500, height \
        ' 2 - 400).
        Labels(f).Add(New LabelItem(New Point(100, 100), "@=500,400"))
        Labels(f).Add(New LabelItem(New Point(100, 200), "not a link"))
        Using Holding(Keys.ControlKey)
            Mouse(f, "Form1_MouseClick", MouseButtons.Left, 105, 105)
            Assert.Equal(New Point(f.ClientSize.Width \ 2 - 500, f.ClientSize.Height \ 2 - 400), Field(f, "panOffset"))
            ' Resetting the pan puts the second label back at (100, 200) on screen so the click at
            ' (105, 205) hits it; its text is not a link, so an error message is expected.
            SetField(f, "panOffset", Point.Empty)
            Assert.Equal("Link open error", Answering("OK", Sub() Mouse(f, "Form1_MouseClick", MouseButtons.Left, 105, 205)))
        End Using
    End Sub
End Class
