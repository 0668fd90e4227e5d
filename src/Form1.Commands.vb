Imports System.Drawing.Imaging
Imports System.IO
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits Form

    Private Const labelFontStep As Single = 2.0F
    Private Const minLabelFontSize As Single = 6.0F
    ' Copies of boxes and labels land this far right and down of the original.
    Private Const duplicateOffset As Integer = 20

    '##########################################################################################################
    '‼ FILES
    ''' <summary>
    ''' Replaces the diagram with the file's content. A file that can't be read or parsed leaves
    ''' the canvas as it was.
    ''' </summary>
    Private Sub LoadFlowchart(path As String)
        ' An empty path means nothing has been saved or opened yet, so there is nothing to load;
        ' the warning is shown and the canvas is left untouched.
        If String.IsNullOrEmpty(path) Then
            MessageBox.Show("No file has been opened yet.", "Open", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim data As FlowchartData
        Try
            ' Reading and parsing happen before ClearCanvas, so a missing file, bad JSON or a JSON
            ' null that deserializes to Nothing all end in the Catch below while the current
            ' diagram stays on screen.
            data = JsonConvert.DeserializeObject(Of FlowchartData)(File.ReadAllText(path))
            If data Is Nothing Then Throw New InvalidDataException("The file holds no diagram.")
        Catch ex As Exception
            MessageBox.Show("Unable to open " & path & ": " & ex.Message, "Open", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' ClearCanvas also empties both undo stacks, so Ctrl+Z cannot bring back items from the
        ' diagram that was open before.
        ClearCanvas()
        ' Boxes are added before the connections, so RestoreReferences below receives the fully
        ' loaded box list that matches the FromIndex and ToIndex values written by SaveFlowchart.
        If data.Boxes IsNot Nothing Then boxes.AddRange(data.Boxes)
        If data.Labels IsNot Nothing Then labels.AddRange(data.Labels)
        If data.Connections IsNot Nothing Then
            For Each c In data.Connections
                c.RestoreReferences(boxes)
                connections.Add(c)
            Next
        End If

        ' Metadata is optional. Without it the pan stays at Point.Empty from ClearCanvas and the
        ' window keeps its size.
        If data.Meta IsNot Nothing Then
            panOffset = New Point(data.Meta.LastPanX, data.Meta.LastPanY)
            ' A background path that no longer exists is skipped without a message. gBgImg then
            ' stays Nothing, and the next save drops the path.
            If Not String.IsNullOrEmpty(data.Meta.BgImg) AndAlso File.Exists(data.Meta.BgImg) Then
                gBgImg = data.Meta.BgImg
                Try
                    BackgroundImage = Image.FromFile(gBgImg)
                    BackgroundImageLayout = bgLayout
                Catch ex As Exception
                    MessageBox.Show("Unable to open the background image " & gBgImg & ": " & ex.Message, "Open", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
            ' The saved size is used only if both sides are positive, so a zero or missing width
            ' or height leaves the window as it is.
            If data.Meta.Fwidth > 0 AndAlso data.Meta.Fheight > 0 Then
                Size = New Size(data.Meta.Fwidth, data.Meta.Fheight)
            End If
        End If

        ' SetCurrentFile is reached only after a successful parse, so a failed open keeps the old
        ' title, path and recent-files order.
        SetCurrentFile(path)
    End Sub

    ''' <summary>
    ''' Writes the boxes, connections, labels and view state as indented JSON. The file becomes
    ''' current only if the write succeeds.
    ''' </summary>
    Private Sub SaveFlowchart(path As String)
        Try
            ' The indexes go stale when boxes are reordered or deleted, so they are taken anew.
            For Each c In connections
                ' IndexOf returns -1 if an endpoint is not in boxes. The stored index is then -1
                ' rather than a position.
                c.FromIndex = boxes.IndexOf(c.From)
                c.ToIndex = boxes.IndexOf(c.To)
            Next
            Dim data As New FlowchartData With {
                .Meta = New Metadata With {
                    .Version = Application.ProductVersion,
                    .BgImg = gBgImg,
                    .LastPanX = panOffset.X,
                    .LastPanY = panOffset.Y,
                    .Fwidth = Width,
                    .Fheight = Height},
                .Boxes = boxes,
                .Connections = connections,
                .Labels = labels}
            File.WriteAllText(path, JsonConvert.SerializeObject(data, Formatting.Indented))
        Catch ex As Exception
            MessageBox.Show("Unable to save " & path & ": " & ex.Message, "Save", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On failure this Return skips SetCurrentFile, so contentChanged stays True and the
            ' title still shows the previous path.
            Return
        End Try
        SetCurrentFile(path)
    End Sub

    ''' <summary>
    ''' The diagram on screen now matches this file: it becomes the current file, the title
    ''' shows it and it goes first in the recent files.
    ''' </summary>
    Private Sub SetCurrentFile(path As String)
        currentFilePath = path
        contentChanged = False
        Text = "FloThot [" & path & "]"
        ' Called after both a load and a save, so whichever file was touched last moves to the top
        ' of the recent list.
        RecentFilesManager.AddRecentFile(path)
        UpdateRecentMenu()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Drops the selection and every in-progress drag, resize, connect, rubber-band or pan gesture.
    ''' The diagram's contents are not touched.
    ''' </summary>
    Private Sub RedrawAndReset()
        selectedBoxes.Clear()
        selectedLabels.Clear()
        draggingBox = Nothing
        draggingLabel = Nothing
        resizingBox = Nothing
        resizeDirection = GraphicsHelper.ResizeDir.None
        isConnecting = False
        connectionSource = Nothing
        isSelecting = False
        isMovingSelection = False
        isPanning = False
        Invalidate()
    End Sub

    ''' <summary>
    ''' Empties the diagram, the selection, the undo history, the pan and the background.
    ''' zoomFactor, currentFilePath and the title are left as they were.
    ''' </summary>
    Private Sub ClearCanvas()
        boxes.Clear()
        connections.Clear()
        labels.Clear()
        selectedBoxes.Clear()
        selectedLabels.Clear()
        UndoStack.Clear()
        UndoConnections.Clear()
        panOffset = Point.Empty
        gBgImg = Nothing
        BackgroundImage = Nothing
        Invalidate()
    End Sub

    ''' <summary>
    ''' UndoStack is shared by box and label deletes. A box entry has a matching UndoConnections
    ''' entry and a label entry has none, so the two stacks stay in step only while that pairing
    ''' holds.
    ''' </summary>
    Private Sub UndoDelete()
        If UndoStack.Count = 0 Then Return
        Dim item = UndoStack.Pop()
        If TypeOf item Is Box Then
            ' DeleteBox pushed the box and its connections together.
            boxes.Add(DirectCast(item, Box))
            connections.AddRange(UndoConnections.Pop())
        ElseIf TypeOf item Is LabelItem Then
            labels.Add(DirectCast(item, LabelItem))
        End If
        contentChanged = True
        Invalidate()
    End Sub

    '##########################################################################################################
    '‼ CANVAS
    ''' <summary>
    ''' Client pixels to canvas coordinates, the inverse of Form1_Paint, which draws each item at
    ''' its position plus panOffset, scaled by zoomFactor.
    ''' </summary>
    Private Function ToLogical(clientPoint As Point) As Point
        ' Example: with zoomFactor 2 and panOffset (10, 5), client point (100, 60) gives (50 - 10,
        ' 30 - 5) = (40, 25). CInt rounds halves to even, so odd pixels at odd zooms can land one
        ' unit off.
        Return New Point(CInt(clientPoint.X / zoomFactor) - panOffset.X, CInt(clientPoint.Y / zoomFactor) - panOffset.Y)
    End Function

    ''' <summary>
    ''' Shared entry point for new shapes: it appends the box, which puts it in front, and marks the
    ''' diagram as changed.
    ''' </summary>
    Private Sub AddShape(b As Box)
        boxes.Add(b)
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub AddBoxAtMouse(pt As Point)
        AddShape(New Box(pt, "Box"))
    End Sub

    Private Sub AddCircleAtMouse(pt As Point)
        ' Square, since a circle's resize handles sit on the corners of its bounding square.
        AddShape(New Box(pt, New Size(80, 80), "Circle", ShapeType.Circle))
    End Sub

    Private Sub AddBoxToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' lastContextClickPos is passed straight into the new box, so the handlers depend on it
        ' already holding a canvas position when the menu opens.
        AddBoxAtMouse(lastContextClickPos)
    End Sub

    Private Sub AddCircleToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AddCircleAtMouse(lastContextClickPos)
    End Sub

    Private Sub AddDiamondToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AddShape(New Box(lastContextClickPos, New Size(120, 80), "Diamond", ShapeType.Diamond))
    End Sub

    Private Sub AddRoundedBoxToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AddShape(New Box(lastContextClickPos, New Size(100, 60), "Rounded box", ShapeType.RoundedRectangle))
    End Sub

    Private Sub AddPolygonToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim b As New Box(lastContextClickPos, New Size(100, 100), "Polygon", ShapeType.Polygon)
        ' The hexagon's points are kept, so moving and resizing act on them.
        b.PolygonPoints = b.GetPolygonPoints()
        AddShape(b)
    End Sub

    Private Sub AddLabelToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Labels do not go through AddShape because that only handles boxes. The same change flag
        ' and repaint are done here by hand.
        labels.Add(New LabelItem(lastContextClickPos, "Label"))
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub PasteImageToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim img As Image = Nothing
        Try
            ' Clipboard access can throw while another process holds the clipboard. That is
            ' reported, while an empty or non-image clipboard gets the information message below
            ' instead.
            If Clipboard.ContainsImage() Then img = Clipboard.GetImage()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Paste Image", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        If img Is Nothing Then
            MessageBox.Show("There is no image on the clipboard.", "Paste Image", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        AddImageBox(img, lastContextClickPos)
    End Sub

    ''' <summary>
    ''' A box sized to the image that holds it as base64 PNG.
    ''' </summary>
    Private Sub AddImageBox(img As Image, pt As Point)
        Using ms As New MemoryStream()
            ' Re-encoding as PNG stores the image losslessly whatever format the clipboard gave.
            ' The box takes the image's pixel size as its canvas size.
            img.Save(ms, ImageFormat.Png)
            AddShape(New Box(pt, img.Size, "", ShapeType.Rectangle) With {.ImageData = Convert.ToBase64String(ms.ToArray())})
        End Using
    End Sub

    ''' <summary>
    ''' Puts a TextBox over the box (topmost) or label under the point. Enter or leaving it
    ''' writes the text back; Escape leaves the text as it was.
    ''' </summary>
    Private Sub StartEditingAtPoint(canvasPt As Point)
        ' LastOrDefault picks the topmost of any overlapping boxes, because later boxes are drawn
        ' over earlier ones.
        Dim box = Aggregate bx In boxes
                  Where bx.Contains(canvasPt)
                  Into LastOrDefault()
        ' Labels are searched only when no box is hit, so a box wins where a label overlaps it.
        Dim lbl = If(box Is Nothing, labels.FirstOrDefault(Function(l) l.Contains(canvasPt)), Nothing)
        If box Is Nothing AndAlso lbl Is Nothing Then Return

        Dim r = If(box IsNot Nothing, box.Rect, lbl.Bounds.Value)
        r.Offset(panOffset)
        ' The bounds apply the same mapping as drawing, canvas plus panOffset then times
        ' zoomFactor. Example: a box at (40, 25) with pan (10, 5) and zoom 2 lands at (100, 60).
        ' Width is at least 100 pixels so tiny boxes stay editable.
        Dim tb As New TextBox With {
            .Text = If(box IsNot Nothing, box.Text, lbl.Text),
            .Bounds = New Rectangle(CInt(r.X * zoomFactor), CInt(r.Y * zoomFactor), Math.Max(CInt(r.Width * zoomFactor), 100), CInt(r.Height * zoomFactor))}
        ' editingTextBox is whatever edit is in progress; a label's stays in editingLabelTextBox too.
        editingTextBox = tb
        If box Is Nothing Then editingLabelTextBox = tb

        ' The finished flag lets each TextBox commit or cancel once. Without it, Escape would
        ' cancel and the Leave raised during removal would then commit the text anyway.
        Dim finished As Boolean = False
        Dim finish = Sub(commit As Boolean)
                         ' Removing the TextBox makes it lose focus, which calls this again.
                         If finished Then Return
                         finished = True
                         If commit Then
                             If box IsNot Nothing Then box.Text = tb.Text Else lbl.Text = tb.Text
                             contentChanged = True
                         End If
                         editingTextBox = Nothing
                         editingLabelTextBox = Nothing
                         Controls.Remove(tb)
                         tb.Dispose()
                         ' The removed TextBox held the focus; the form takes it back for its keys.
                         Focus()
                         Invalidate()
                     End Sub
        AddHandler tb.KeyDown, Sub(s As Object, ev As KeyEventArgs)
                                   If ev.KeyCode = Keys.Enter OrElse ev.KeyCode = Keys.Escape Then
                                       ' SuppressKeyPress stops Enter and Escape from reaching the
                                       ' TextBox and beeping or inserting anything.
                                       ev.SuppressKeyPress = True
                                       finish(ev.KeyCode = Keys.Enter)
                                   End If
                               End Sub
        ' Clicking elsewhere or tabbing away counts as accepting the edit.
        AddHandler tb.Leave, Sub() finish(True)
        Controls.Add(tb)
        tb.BringToFront()
        ' Focus and SelectAll let typing replace the old text at once.
        tb.Focus()
        tb.SelectAll()
    End Sub

    '##########################################################################################################
    '‼ SHAPE, CONNECTOR AND LABEL MENUS
    ''' <summary>
    ''' Shows a ColorDialog that starts at the given colour and keeps its custom colours between
    ''' uses. Returns Nothing on Cancel.
    ''' </summary>
    Private Function PickColor(current As Color) As Color?
        Using dlg As New ColorDialog With {.Color = current, .CustomColors = savedCustomColors, .FullOpen = True}
            Dim result = dlg.ShowDialog(Me)
            ' The custom colours are kept even when the dialog is cancelled, so colours added
            ' before Cancel are still offered next time.
            savedCustomColors = dlg.CustomColors
            If result <> DialogResult.OK Then Return Nothing
            Return dlg.Color
        End Using
    End Function

    Private Sub ChangeBoxColor(sender As Object, e As EventArgs)
        ' rightClickedBox is Nothing when the menu opened over empty canvas. Each shape command
        ' returns early in that case.
        If rightClickedBox Is Nothing Then Return
        Dim picked = PickColor(rightClickedBox.Color)
        If picked.HasValue Then
            rightClickedBox.Color = picked.Value
            contentChanged = True
            Invalidate()
        End If
    End Sub

    Private Sub MakeBoxTransparent(sender As Object, e As EventArgs)
        If rightClickedBox Is Nothing Then Return
        rightClickedBox.Color = Color.Transparent
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub DeleteSelectedShape(sender As Object, e As EventArgs)
        DeleteBox(rightClickedBox)
    End Sub

    Private Sub DuplicateSelectedBox(sender As Object, e As EventArgs)
        If rightClickedBox Is Nothing Then Return
        Dim src = rightClickedBox
        ' Every visible property is copied. The offset keeps the copy from hiding the original,
        ' and AddShape puts it in front.
        Dim copy As New Box(New Point(src.Position.X + duplicateOffset, src.Position.Y + duplicateOffset), src.Size, src.Text, src.Shape) With {
            .Color = src.Color,
            .TextAlign = src.TextAlign,
            .CornerRadius = src.CornerRadius,
            .ImageData = src.ImageData}
        If src.PolygonPoints IsNot Nothing Then
            ' Polygon vertices are absolute canvas points, so they are shifted by the same offset
            ' and built into a new list; otherwise the copy's outline would stay on the original.
            copy.PolygonPoints = src.PolygonPoints.Select(Function(p) New Point(p.X + duplicateOffset, p.Y + duplicateOffset)).ToList()
        End If
        AddShape(copy)
    End Sub

    ''' <summary>
    ''' Boxes are drawn in list order and hit tests pick the last, so the end of the list is the
    ''' front.
    ''' </summary>
    Private Overloads Sub BringToFront(sender As Object, e As EventArgs)
        If rightClickedBox Is Nothing Then Return
        boxes.Remove(rightClickedBox)
        boxes.Add(rightClickedBox)
        contentChanged = True
        Invalidate()
    End Sub

    Private Overloads Sub SendToBack(sender As Object, e As EventArgs)
        If rightClickedBox Is Nothing Then Return
        boxes.Remove(rightClickedBox)
        ' Inserting at index 0 draws the box first, under every other box, and hit tests reach it
        ' last.
        boxes.Insert(0, rightClickedBox)
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub ChangeConnectionColor(sender As Object, e As EventArgs)
        If rightClickedConnection Is Nothing Then Return
        Dim picked = PickColor(rightClickedConnection.Color)
        If picked.HasValue Then
            rightClickedConnection.Color = picked.Value
            contentChanged = True
            Invalidate()
        End If
    End Sub

    Private Sub DeleteConnection(sender As Object, e As EventArgs)
        ' List.Remove returns False for Nothing or an already-removed connection, so nothing is
        ' flagged in that case. Deleted connections are not pushed onto the undo stacks.
        If connections.Remove(rightClickedConnection) Then
            contentChanged = True
            Invalidate()
        End If
    End Sub

    Private Sub SetConnectionStyle(style As ConnectorStyle)
        If rightClickedConnection Is Nothing Then Return
        rightClickedConnection.Style = style
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub ChangeConnectionStyleToStraight(sender As Object, e As EventArgs)
        SetConnectionStyle(ConnectorStyle.Straight)
    End Sub

    Private Sub ChangeConnectionStyleToCurved(sender As Object, e As EventArgs)
        SetConnectionStyle(ConnectorStyle.Curved)
    End Sub

    Private Sub ChangeConnectionStyleToOrthogonal(sender As Object, e As EventArgs)
        SetConnectionStyle(ConnectorStyle.Orthogonal)
    End Sub

    ' A line is a straight connector without an arrowhead.
    Private Sub ChangeConnectionStyleToLine(sender As Object, e As EventArgs)
        SetConnectionStyle(ConnectorStyle.StraightNoArrow)
    End Sub

    Private Sub ChangeConnectionThickness(delta As Single)
        If rightClickedConnection Is Nothing Then Return
        ' Thickness never drops below 1. Example: at 1.5, Decrease gives 0.5, which is raised to
        ' 1.
        rightClickedConnection.Thickness = Math.Max(1.0F, rightClickedConnection.Thickness + delta)
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub IncreaseConnectionThickness(sender As Object, e As EventArgs)
        ChangeConnectionThickness(1)
    End Sub

    Private Sub DecreaseConnectionThickness(sender As Object, e As EventArgs)
        ChangeConnectionThickness(-1)
    End Sub

    Private Sub DeleteSelectedLabel(sender As Object, e As EventArgs)
        ' Remove returns False when no label was right-clicked or it is already gone, so nothing
        ' is pushed on the undo stack in that case.
        If Not labels.Remove(rightClickedLabel) Then Return
        selectedLabels.Remove(rightClickedLabel)
        ' Ctrl+Z brings it back.
        UndoStack.Push(rightClickedLabel)
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub DuplicateSelectedLabel(sender As Object, e As EventArgs)
        If rightClickedLabel Is Nothing Then Return
        Dim src = rightClickedLabel
        ' Only position, text and font size are carried over to the copy.
        labels.Add(New LabelItem(New Point(src.Position.X + duplicateOffset, src.Position.Y + duplicateOffset), src.Text) With {.FontSize = src.FontSize})
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub ChangeLabelFontSize(delta As Single)
        If rightClickedLabel Is Nothing Then Return
        ' The floor is applied after the step. Example: at 7, Decrease gives 5, which becomes 6.
        ' At 6, Decrease leaves it at 6.
        rightClickedLabel.FontSize = Math.Max(minLabelFontSize, rightClickedLabel.FontSize + delta)
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub IncreaseLabelFontSize(sender As Object, e As EventArgs)
        ChangeLabelFontSize(labelFontStep)
    End Sub

    Private Sub DecreaseLabelFontSize(sender As Object, e As EventArgs)
        ChangeLabelFontSize(-labelFontStep)
    End Sub

    '##########################################################################################################
    '‼ EDIT AND TOOLS MENUS
    ''' <summary>
    ''' Case-insensitive search of box texts, then label texts. Find Next goes on after the last
    ''' match; once nothing more matches, the next Find Next starts over.
    ''' </summary>
    Private Sub FindText(text As String, continueFromLast As Boolean)
        ' A fresh search restarts at the first box. Find Next keeps lastSearchText, lastSearchType
        ' and lastSearchIndex from the previous call.
        If Not continueFromLast Then
            lastSearchText = text
            lastSearchIndex = -1
            lastSearchType = "box"
        End If
        If String.IsNullOrEmpty(lastSearchText) Then Return

        ' Example: with boxes "Start" and "End" and label "end note", searching "end" finds box 1,
        ' the next Find Next finds label 0, and the one after shows the message and resets to
        ' boxes.
        If lastSearchType = "box" Then
            For i As Integer = lastSearchIndex + 1 To boxes.Count - 1
                If TextMatches(boxes(i).Text) Then
                    lastSearchIndex = i
                    ' The selection lists are replaced with new lists, not cleared, so the single
                    ' match becomes the whole selection.
                    selectedBoxes = New List(Of Box) From {boxes(i)}
                    selectedLabels = New List(Of LabelItem)()
                    CenterCanvasAt(boxes(i).GetCenter())
                    Return
                End If
            Next
            ' Once the boxes run out the search moves to labels from index 0. That is why
            ' lastSearchIndex is reset here.
            lastSearchType = "label"
            lastSearchIndex = -1
        End If

        For i As Integer = lastSearchIndex + 1 To labels.Count - 1
            If TextMatches(labels(i).Text) Then
                lastSearchIndex = i
                selectedBoxes = New List(Of Box)()
                selectedLabels = New List(Of LabelItem) From {labels(i)}
                Dim r = labels(i).Bounds.Value
                ' Labels have no GetCenter, so the centre is worked out from Bounds with integer
                ' division.
                CenterCanvasAt(New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
                Return
            End If
        Next

        lastSearchType = "box"
        lastSearchIndex = -1
        MessageBox.Show("No more matches for """ & lastSearchText & """.", "Find", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Function TextMatches(candidate As String) As Boolean
        ' Boxes or labels with Nothing text never match. An empty search text never gets here,
        ' because FindText returns first.
        Return candidate IsNot Nothing AndAlso candidate.IndexOf(lastSearchText, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ' Enter on a Find in folder result opens it, as a double-click does.
    Private Sub dgv_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            ' Handled stops the grid's own Enter handling, which would otherwise move the current
            ' row down before the file is opened.
            OpenSelectedFile(DirectCast(sender, DataGridView))
        End If
    End Sub

    Private Sub ChangeSelectedBoxesColor(sender As Object, e As EventArgs)
        If selectedBoxes.Count = 0 Then
            MessageBox.Show("Select one or more shapes first.", "Update color", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The dialog starts at the first selected box's colour. The chosen colour is then applied
        ' to every selected box, so mixed colours become one.
        Dim picked = PickColor(selectedBoxes(0).Color)
        If Not picked.HasValue Then Return
        For Each b In selectedBoxes
            b.Color = picked.Value
        Next
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub ListToBoxes()
        ' InputBox returns an empty string on Cancel. That yields no items, so Cancel adds
        ' nothing.
        AddBoxesFromList(InputBox("Enter the texts of the new shapes, separated by ;", "List to boxes"))
    End Sub

    ''' <summary>
    ''' Each non-empty item between ';' becomes a box, laid out in rows from the visible top-left
    ''' of the canvas.
    ''' </summary>
    Private Sub AddBoxesFromList(list As String)
        ' Items that are empty or only spaces after trimming are dropped. Example: "A; ;B;" gives
        ' A and B.
        Dim items = list.Split(";"c).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToList()
        If items.Count = 0 Then Return
        Const gapX As Integer = 140, gapY As Integer = 100
        ' The start point is a client position just below the menu strip, turned into canvas
        ' coordinates so the boxes appear at the visible top-left whatever the pan and zoom.
        Dim origin = ToLogical(New Point(20, MenuStrip1.Bottom + 20))
        ' Example: a client width of 600 gives (600 - 40) \ 140 = 4 per row, so the fifth item (i
        ' = 4) starts row two at origin plus (0, 100). At least one per row, even in a narrow
        ' window.
        Dim perRow = Math.Max(1, (ClientSize.Width - 40) \ gapX)
        For i As Integer = 0 To items.Count - 1
            boxes.Add(New Box(New Point(origin.X + (i Mod perRow) * gapX, origin.Y + (i \ perRow) * gapY), items(i)))
        Next
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub ImportHierarchyAndLoad()
        Using ofd As New OpenFileDialog()
            ofd.Filter = "Text files|*.txt|All files|*.*"
            ofd.Title = "Tabbed text to diagram"
            If ofd.ShowDialog() <> DialogResult.OK Then Exit Sub
            ImportHierarchy(File.ReadAllLines(ofd.FileName))
        End Using
    End Sub

    ''' <summary>
    ''' Each non-empty line becomes a box; its depth is its count of leading tabs, and it is
    ''' connected from the nearest line above it one level up. The result is a new unsaved
    ''' diagram.
    ''' </summary>
    Private Sub ImportHierarchy(lines As IEnumerable(Of String))
        ' The current diagram and its undo history are dropped before import, with no
        ' unsaved-changes check here.
        ClearCanvas()
        Dim hierarchy As New Dictionary(Of Box, List(Of Box))
        ' The lines above the current one that can still be its parent, deepest on top.
        Dim open As New Stack(Of KeyValuePair(Of Integer, Box))
        For Each line In lines
            If String.IsNullOrWhiteSpace(line) Then Continue For
            ' Only leading tab characters count toward depth; counting stops at the first other
            ' character. Trim below removes all surrounding whitespace from the text.
            Dim depth = line.Length - line.TrimStart(ControlChars.Tab).Length
            Dim b As New Box(Point.Empty, line.Trim())
            boxes.Add(b)
            ' Entries at the same or deeper depth cannot be parents. Example: for lines A, tab B,
            ' two tabs C, tab D, reading D pops C and B, leaving A as its parent.
            While open.Count > 0 AndAlso open.Peek().Key >= depth
                open.Pop()
            End While
            If open.Count > 0 Then
                Dim parent = open.Peek().Value
                ' Each line has at most one parent, so the result is a forest: lines at depth 0
                ' have no parent.
                connections.Add(New Connection(parent, b, boxes))
                If Not hierarchy.ContainsKey(parent) Then hierarchy(parent) = New List(Of Box)()
                hierarchy(parent).Add(b)
            End If
            open.Push(New KeyValuePair(Of Integer, Box)(depth, b))
        Next
        ' Every box is still at Point.Empty here. The parent-to-children map and the client size
        ' are passed to Arrange.AutoArrangeHierarchical along with the boxes.
        Arrange.AutoArrangeHierarchical(boxes, hierarchy, ClientSize.Width, ClientSize.Height, 50, 80)
        ' The imported diagram has no file, so the title has empty brackets and contentChanged
        ' marks it unsaved.
        currentFilePath = Nothing
        contentChanged = True
        Text = "FloThot []"
        Invalidate()
    End Sub

    Private Sub CopyFlowchartToClipboard()
        ' DrawFlowchartImage needs at least one box or label, because the unseeded Aggregate over
        ' the bounds throws on an empty sequence.
        If boxes.Count = 0 AndAlso labels.Count = 0 Then
            MessageBox.Show("The diagram is empty.", "Copy to Clipboard", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Clipboard.SetImage(DrawFlowchartImage())
    End Sub

    ''' <summary>
    ''' The whole diagram, drawn as Form1_Paint draws it, on a bitmap just large enough for it.
    ''' </summary>
    Private Function DrawFlowchartImage() As Bitmap
        ' Polygon vertices are added as 1x1 rectangles so that a polygon reaching outside its Rect
        ' is still fully inside the bitmap.
        Dim rects = boxes.Select(Function(b) b.Rect).Concat(labels.Select(Function(l) l.Bounds.Value)).
            Concat(boxes.Where(Function(b) b.Shape = ShapeType.Polygon).SelectMany(Function(b) b.GetPolygonPoints()).Select(Function(p) New Rectangle(p, New Size(1, 1))))
        Dim bounds = rects.Aggregate(Function(a, b) Rectangle.Union(a, b))
        ' Example: items spanning (100, 50) to (300, 200) give bounds (80, 30) with size 240 by
        ' 190. Drawing with panOffset (-80, -30) then puts the item at 100 at x = 20.
        bounds.Inflate(20, 20)

        Dim bmp As New Bitmap(bounds.Width, bounds.Height)
        Dim savedPan = panOffset, savedZoom = zoomFactor
        ' The view and selection are swapped out only for this drawing. The Finally block restores
        ' them even if painting throws, so the window is not left panned or deselected.
        Dim savedBoxes = selectedBoxes, savedLabels = selectedLabels
        Try
            ' Drawn at 100% with the diagram's top-left at the bitmap's, without selection marks.
            panOffset = New Point(-bounds.X, -bounds.Y)
            zoomFactor = 1.0F
            selectedBoxes = New List(Of Box)()
            selectedLabels = New List(Of LabelItem)()
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                Form1_Paint(Me, New PaintEventArgs(g, New Rectangle(Point.Empty, bmp.Size)))
            End Using
        Finally
            panOffset = savedPan
            zoomFactor = savedZoom
            selectedBoxes = savedBoxes
            selectedLabels = savedLabels
        End Try
        ' The caller owns the returned bitmap.
        Return bmp
    End Function

    '##########################################################################################################
    '‼ SEND TO POWER POINT
    ''' <summary>
    ''' Opens PowerPoint through late binding and rebuilds the diagram on one blank slide: a shape
    ''' per box, a line per connector and a text box per label, placed relative to the diagram's
    ''' top-left.
    ''' </summary>
    Private Sub ExportToPowerPointLateBinding()
        ' PowerPoint's own constants.
        Const ppLayoutBlank As Integer = 12
        Const msoTrue As Integer = -1, msoFalse As Integer = 0
        Const msoShapeRectangle As Integer = 1, msoShapeDiamond As Integer = 4
        Const msoShapeRoundedRectangle As Integer = 5, msoShapeOval As Integer = 9
        Const msoTextOrientationHorizontal As Integer = 1
        Const msoArrowheadTriangle As Integer = 2
        ' Screen pixels at 96 dpi to points.
        Const pt As Single = 0.75F

        ' ppApp is typed Object, so every PowerPoint member below is resolved at run time; a
        ' missing member or a wrong argument shows up as an exception caught at the end.
        Dim ppApp As Object
        Try
            ' CreateObject fails when no PowerPoint COM class is registered, which is reported as
            ' PowerPoint not installed.
            ppApp = CreateObject("PowerPoint.Application")
        Catch ex As Exception
            MessageBox.Show("PowerPoint is not installed.", "Send to Power Point", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End Try

        Try
            ppApp.Visible = msoTrue
            Dim slide = ppApp.Presentations.Add().Slides.Add(1, ppLayoutBlank)
            ' The top-left of all box and label positions becomes the slide origin, so the
            ' leftmost item sits at the slide's left edge and the topmost at its top. Polygon
            ' vertices are not part of this minimum.
            Dim points = boxes.Select(Function(b) b.Position).Concat(labels.Select(Function(l) l.Position)).ToList()
            Dim originX = If(points.Count > 0, points.Min(Function(p) p.X), 0)
            Dim originY = If(points.Count > 0, points.Min(Function(p) p.Y), 0)

            For Each b In boxes
                Dim left = (b.Position.X - originX) * pt, top = (b.Position.Y - originY) * pt
                Dim width = b.Size.Width * pt, height = b.Size.Height * pt
                If b.HasImage Then
                    ' Image boxes are written to a PNG in the temp folder because AddPicture takes
                    ' a file path. With LinkToFile false and SaveWithDocument true, the picture is
                    ' stored in the presentation.
                    Dim imageFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".png")
                    b.Image.Save(imageFile, ImageFormat.Png)
                    slide.Shapes.AddPicture(imageFile, msoFalse, msoTrue, left, top, width, height)
                    Continue For
                End If

                Dim shp As Object
                If b.Shape = ShapeType.Polygon Then
                    ' A closed polyline through the polygon's points.
                    Dim pts = b.GetPolygonPoints()
                    ' The array has pts.Count + 1 rows. The last row wraps to point 0 through Mod,
                    ' closing the outline. Example: 6 hexagon points give 7 rows, and row 6
                    ' repeats point 0.
                    Dim vertices(pts.Count, 1) As Single
                    For i As Integer = 0 To pts.Count
                        vertices(i, 0) = (pts(i Mod pts.Count).X - originX) * pt
                        vertices(i, 1) = (pts(i Mod pts.Count).Y - originY) * pt
                    Next
                    shp = slide.Shapes.AddPolyline(vertices)
                Else
                    ' Any shape type without a case here, including a plain rectangle, becomes a
                    ' PowerPoint rectangle.
                    Dim msoType = msoShapeRectangle
                    Select Case b.Shape
                        Case ShapeType.Circle : msoType = msoShapeOval
                        Case ShapeType.Diamond : msoType = msoShapeDiamond
                        Case ShapeType.RoundedRectangle : msoType = msoShapeRoundedRectangle
                    End Select
                    shp = slide.Shapes.AddShape(msoType, left, top, width, height)
                End If
                ' ToOle gives the integer colour form that the COM RGB property takes. A
                ' transparent box colour loses its alpha in that form.
                shp.Fill.ForeColor.RGB = ColorTranslator.ToOle(b.Color)
                shp.TextFrame.TextRange.Text = b.Text
            Next

            For Each c In connections
                ' Each connector becomes a straight line between the two box edges facing each
                ' other, whatever its style. Curved and orthogonal routes are not reproduced.
                Dim src = GraphicsHelper.GetBoxEdgePoint(c.From, c.To.GetCenter())
                Dim dst = GraphicsHelper.GetBoxEdgePoint(c.To, c.From.GetCenter())
                Dim ln = slide.Shapes.AddLine((src.X - originX) * pt, (src.Y - originY) * pt, (dst.X - originX) * pt, (dst.Y - originY) * pt)
                ln.Line.ForeColor.RGB = ColorTranslator.ToOle(c.Color)
                ' Thickness is given to the line weight unchanged, so it is read as points, not
                ' converted with pt.
                ln.Line.Weight = c.Thickness
                ' Every style except StraightNoArrow gets an arrowhead at the target end.
                If c.Style <> ConnectorStyle.StraightNoArrow Then ln.Line.EndArrowheadStyle = msoArrowheadTriangle
            Next

            For Each l In labels
                Dim r = l.Bounds.Value
                Dim tb = slide.Shapes.AddTextbox(msoTextOrientationHorizontal, (r.X - originX) * pt, (r.Y - originY) * pt, r.Width * pt, r.Height * pt)
                tb.TextFrame.TextRange.Text = l.Text
                ' FontSize is given to PowerPoint unchanged, not scaled by pt like positions and
                ' sizes.
                tb.TextFrame.TextRange.Font.Size = l.FontSize
            Next
        Catch ex As Exception
            ' Any failure after PowerPoint opens is reported here. Shapes already added stay on
            ' the slide, and the application stays visible.
            MessageBox.Show(ex.Message, "Send to Power Point", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
