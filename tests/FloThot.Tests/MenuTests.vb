Imports FloThot

Public Class MenuTests
    Inherits FormTest

    ''' <summary>
    ''' Reads a context menu from a form field by reflection.
    ''' </summary>
    Private Function Menu(name As String) As ContextMenuStrip
        Return DirectCast(Field(f, name), ContextMenuStrip)
    End Function

    Private Sub Click(menuName As String, text As String)
        ' Flattens each top-level item with its direct drop-down items, so submenu entries such as
        ' the connector styles can be clicked by their text.
        Dim items = Menu(menuName).Items.Cast(Of ToolStripItem)().SelectMany(Function(i) {i}.Concat(DirectCast(i, ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem)()))
        ' Ampersands are stripped so that mnemonic markers need not be written. First throws when
        ' no item has that text.
        items.First(Function(i) i.Text.Replace("&", "") = text).PerformClick()
    End Sub

    <Fact>
    Public Sub ShiftRightClickOpensTheMenuOfWhatIsUnderTheMouse()
        Run(f, "LoadFlowchart", Sample.NewFile())
        ' Holding marks Shift as down in the toolkit's keyboard state, and Using releases it even
        ' when an assertion fails.
        Using Holding(Keys.ShiftKey)
            ' After the pan of (10, 20) is taken off, (80, 100) is canvas point (70, 80), inside
            ' Start, which spans (50, 60) to (150, 120).
            Mouse(f, "Form1_MouseDown", MouseButtons.Right, 80, 100)
            Assert.Same(Boxes(f)(0), Field(f, "rightClickedBox"))
            Assert.True(Menu("boxContextMenu").Visible)
            ' Each menu is closed before the next click opens another.
            Menu("boxContextMenu").Close()
            ' The connector runs between the boxes' edges, along the line from (100, 90) to
            ' (340, 240) on the canvas, which the sample's pan moves by (10, 20).
            Mouse(f, "Form1_MouseDown", MouseButtons.Right, 230, 185)
            Assert.Same(Connections(f)(0), Field(f, "rightClickedConnection"))
            Menu("connectionContextMenu").Close()
            ' (115, 325) less the pan is (105, 305), just inside the label placed at (100, 300).
            Mouse(f, "Form1_MouseDown", MouseButtons.Right, 115, 325)
            Assert.Same(Labels(f)(0), Field(f, "rightClickedLabel"))
            Menu("labelContextMenu").Close()
        End Using
    End Sub

    <Fact>
    Public Sub ShiftRightClickFindsACurvedConnectorWhereItIsDrawn()
        ' Nothing is loaded here, so no pan applies and client points equal canvas points.
        Boxes(f).AddRange({New Box(New Point(0, 0), "a"), New Box(New Point(400, 0), "b")})
        Connections(f).Add(New Connection(Boxes(f)(0), Boxes(f)(1), Boxes(f)) With {.Style = ConnectorStyle.Curved})
        ' Drawn from the edges (100, 30) and (400, 30), the curve bulges down to (250, 86).
        Using Holding(Keys.ShiftKey)
            ' Boxes 100 by 60 put the facing edge points at x 100 and x 400, level at y 30.
            Mouse(f, "Form1_MouseDown", MouseButtons.Right, 250, 86)
        End Using
        Assert.Same(Connections(f)(0), Field(f, "rightClickedConnection"))
        Menu("connectionContextMenu").Close()
    End Sub

    <Fact>
    Public Sub ShapeMenuChangesTheClickedShapeOnly()
        ' Both boxes start red, so the second one shows whether a command touched more than the
        ' clicked box.
        Boxes(f).AddRange({New Box(New Point(0, 0), "a", Color.Red), New Box(New Point(200, 0), "b", Color.Red)})
        ' Setting the field stands in for the right click that would choose the box.
        SetField(f, "rightClickedBox", Boxes(f)(0))
        Click("boxContextMenu", "Align Left")
        Assert.Equal(StringAlignment.Near, Boxes(f)(0).TextAlign)
        Click("boxContextMenu", "Align Center")
        Assert.Equal(StringAlignment.Center, Boxes(f)(0).TextAlign)
        ' Cancelling the colour dialog must leave the colour unchanged.
        Assert.Equal("Color", Answering("Cancel", Sub() Click("boxContextMenu", "Change Color")))
        Assert.Equal(Color.Red, Boxes(f)(0).Color)
        Click("boxContextMenu", "Transparent")
        Assert.Equal(Color.Transparent, Boxes(f)(0).Color)
        Assert.Equal(Color.Red, Boxes(f)(1).Color)
        Assert.Equal(New Point(200, 0), Boxes(f)(1).Position)
    End Sub

    <Fact>
    Public Sub ShapeMenuDeletesDuplicatesAndReorders()
        Dim poly As New Box(New Point(0, 0), New Size(100, 100), "p", ShapeType.Polygon)
        ' Storing the computed points gives the polygon explicit vertices, which a duplicate must
        ' carry and shift.
        poly.PolygonPoints = poly.GetPolygonPoints()
        Dim other As New Box(New Point(300, 0), "o")
        Boxes(f).AddRange({poly, other})
        Connections(f).Add(New Connection(poly, other, Boxes(f)))
        SetField(f, "rightClickedBox", poly)

        Click("boxContextMenu", "Duplicate Shape")
        Dim copy = Boxes(f)(2)
        Assert.NotSame(poly, copy)
        ' Duplicates are placed 20 pixels right of and below the original, and their vertices move
        ' with them.
        Assert.Equal(New Point(20, 20), copy.Position)
        Assert.Equal(poly.PolygonPoints(0) + New Size(20, 20), copy.PolygonPoints(0))
        copy.OffsetPolygon(5, 5)
        ' Offsets add up on the copy: 20 from duplication plus 5 gives 25 from the original
        ' vertex.
        Assert.Equal(poly.GetPolygonPoints()(0) + New Size(25, 25), copy.PolygonPoints(0))

        ' Front and back are the two ends of the boxes list.
        Click("boxContextMenu", "Bring to Front")
        Assert.Same(poly, Boxes(f).Last())
        Click("boxContextMenu", "Send to Back")
        Assert.Same(poly, Boxes(f).First())

        ' Deleting a shape also removes the connectors attached to it, and one undo brings both
        ' back.
        Click("boxContextMenu", "Delete Shape")
        Assert.DoesNotContain(poly, Boxes(f))
        Assert.Empty(Connections(f))
        Key(f, Keys.Control Or Keys.Z)
        Assert.Contains(poly, Boxes(f))
        Assert.Single(Connections(f))
    End Sub

    <Fact>
    Public Sub ConnectorMenuSetsStyleThicknessAndDeletes()
        Boxes(f).AddRange({New Box(New Point(0, 0), "a"), New Box(New Point(300, 0), "b")})
        Dim c As New Connection(Boxes(f)(0), Boxes(f)(1), Boxes(f))
        Connections(f).Add(c)
        SetField(f, "rightClickedConnection", c)

        ' "Line" maps to the enum value StraightNoArrow. Straight comes last so the connector ends
        ' in that style.
        For Each style In {"Curved", "Orthogonal", "Line", "Straight"}
            Click("connectionContextMenu", style)
            Assert.Equal(If(style = "Line", "StraightNoArrow", style), c.Style.ToString())
        Next
        Click("connectionContextMenu", "Increase Thickness")
        ' One increase gives 3. Three decreases from 3 end at 1, not lower.
        Assert.Equal(3.0F, c.Thickness)
        For i As Integer = 1 To 3
            Click("connectionContextMenu", "Decrease Thickness")
        Next
        Assert.Equal(1.0F, c.Thickness)
        Assert.Equal("Color", Answering("Cancel", Sub() Click("connectionContextMenu", "Change Connector Color")))
        ' Cancelling the dialog leaves the connector's default black.
        Assert.Equal(Color.Black, c.Color)
        Click("connectionContextMenu", "Delete Connection")
        Assert.Empty(Connections(f))
        ' Deleting a connector leaves both of its boxes in place.
        Assert.Equal(2, Boxes(f).Count)
    End Sub

    <Fact>
    Public Sub LabelMenuDeletesDuplicatesAndSizesTheFont()
        Dim l As New LabelItem(New Point(10, 10), "note") With {.FontSize = 10}
        Labels(f).Add(l)
        SetField(f, "rightClickedLabel", l)

        Click("labelContextMenu", "Duplicate Label")
        Assert.NotSame(l, Labels(f)(1))
        ' Like shapes, a duplicated label sits 20 pixels right of and below the original: (10, 10)
        ' becomes (30, 30).
        Assert.Equal(New Point(30, 30), Labels(f)(1).Position)
        Assert.Equal("note", Labels(f)(1).Text)

        Click("labelContextMenu", "Increase font size")
        ' An increase adds 2 (10 to 12). If decreases also take 2, five of them would reach 2, so
        ' the 6 shows a lower limit.
        Assert.Equal(12.0F, l.FontSize)
        For i As Integer = 1 To 5
            Click("labelContextMenu", "Decrease font size")
        Next
        Assert.Equal(6.0F, l.FontSize)

        Click("labelContextMenu", "Delete Label")
        Assert.DoesNotContain(l, Labels(f))
        ' Undo restores the same label object, not a copy.
        Key(f, Keys.Control Or Keys.Z)
        Assert.Contains(l, Labels(f))
    End Sub

    <Fact>
    Public Sub CutCopyAndPasteKeepConnectorsAndTheirStyle()
        Run(f, "LoadFlowchart", Sample.NewFile())
        ' The connector is restyled first so that the paste can be checked for keeping its style,
        ' colour and thickness.
        Connections(f)(0).Style = ConnectorStyle.Curved
        Connections(f)(0).Color = Color.FromArgb(200, 30, 30)
        Connections(f)(0).Thickness = 5
        ' A new list, so that the form's selection does not share the boxes list itself.
        SetField(f, "selectedBoxes", New List(Of Box)(Boxes(f)))
        DirectCast(Field(f, "CopyToolStripMenuItem"), ToolStripMenuItem).PerformClick()
        DirectCast(Field(f, "PasteToolStripMenuItem"), ToolStripMenuItem).PerformClick()
        Assert.Equal(4, Boxes(f).Count)
        ' The pasted boxes come after the originals, and the pasted connector joins those copies,
        ' not Start and End.
        Dim pasted = Connections(f)(1)
        Assert.Same(Boxes(f)(2), pasted.From)
        Assert.Same(Boxes(f)(3), pasted.To)
        Assert.Equal(ConnectorStyle.Curved, pasted.Style)
        ' Compared by ARGB value, because Color equality also compares how a colour was made, not
        ' only its channels.
        Assert.Equal(Color.FromArgb(200, 30, 30).ToArgb(), pasted.Color.ToArgb())
        Assert.Equal(5.0F, pasted.Thickness)

        ' After the paste the selection holds the pasted copies, so cutting removes them and their
        ' connector and leaves the originals.
        DirectCast(Field(f, "CutToolStripMenuItem"), ToolStripMenuItem).PerformClick()
        Assert.Equal({"Start", "End"}, Boxes(f).Select(Function(b) b.Text))
        Assert.Single(Connections(f))
    End Sub
End Class
