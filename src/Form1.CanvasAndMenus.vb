' Draws the flowchart canvas and turns mouse, keyboard, wheel and menu input into changes to the
' form's shared state: the boxes, connections and labels lists, the two selection lists, panOffset
' and zoomFactor. Paint draws each item at its logical position plus panOffset and then scales
' everything by zoomFactor. The mouse handlers first convert client pixels to logical points with
' ToLogical and then hit-test. MouseDown chooses one interaction mode by setting a flag or a
' dragging or resizing reference, MouseMove acts on the mode that is set and repaints, and MouseUp
' clears every mode while committing rubber-band selections and new connections. Edits set
' contentChanged, which New, Open and form closing check before discarding work.
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Paint order decides what covers what: each box is followed by its connections, then come the
    ''' live connector preview, the free labels, the selection outlines, and last the rubber band,
    ''' which therefore sits above everything.
    ''' </summary>
    Private Sub Form1_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' The scale applies to every later call on g, pen widths included, so the 2 px dashed
        ' selection pens below appear 2 × zoomFactor pixels wide on screen.
        g.ScaleTransform(zoomFactor, zoomFactor)

        ' keep everything crisp on the bigger canvas
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit


        ' ------------------------------------------------------------------------
        ' Draw connections / boxes
        ' ------------------------------------------------------------------------
        ' First, draw all boxes.
        For Each b In boxes
            ' Rectangle is a structure, so r is a copy; offsetting it moves only what is drawn and
            ' never the box's stored bounds.
            Dim r = b.Rect
            r.Offset(panOffset)

            ' Image boxes get neither the shape fill and outline nor any text; the picture is
            ' stretched to fill the pan-shifted bounds.
            If b.HasImage Then
                ' For images (whether from pasted bitmap or a loaded file),
                ' simply draw the image scaled to the box rectangle.
                Using img = b.Image
                    g.DrawImage(img, r)
                End Using
            Else
                Using br As New SolidBrush(b.Color)
                    ' Each shape is filled first and then outlined in black, so the outline stays
                    ' visible on top of the fill.
                    Select Case b.Shape
                        Case ShapeType.Circle
                            g.FillEllipse(br, r)
                            g.DrawEllipse(Pens.Black, r)
                        Case ShapeType.Rectangle
                            g.FillRectangle(br, r)
                            g.DrawRectangle(Pens.Black, r)
                        Case ShapeType.RoundedRectangle
                            ' The rounded path is built from the pan-shifted rectangle and the
                            ' box's own corner radius, and it is disposed once both fill and
                            ' outline are done.
                            Using path = GraphicsHelper.GetRoundedRectPath(r, b.CornerRadius)
                                g.FillPath(br, path)
                                g.DrawPath(Pens.Black, path)
                            End Using
                        Case ShapeType.Diamond
                            ' Corners are the midpoints of the four sides, found with integer
                            ' division; for r = (10, 20, 100 × 60) they are (60,20), (110,50),
                            ' (60,80) and (10,50).
                            Dim pts = {
                                New Point(r.Left + r.Width \ 2, r.Top),
                                New Point(r.Right, r.Top + r.Height \ 2),
                                New Point(r.Left + r.Width \ 2, r.Bottom),
                                New Point(r.Left, r.Top + r.Height \ 2)}
                            g.FillPolygon(br, pts)
                            g.DrawPolygon(Pens.Black, pts)

                        ' Polygon boxes ignore r and draw from their stored corner points, which
                        ' is why MouseMove shifts those points whenever a polygon box is moved.
                        Case ShapeType.Polygon
                            ' Fetch the polygon’s corners in canvas coordinates
                            Dim logicalPts As List(Of Point) = b.GetPolygonPoints()

                            ' Translate by the current pan offset for drawing
                            Dim screenPts(logicalPts.Count - 1) As Point
                            ' Points are copied one by one into an array because the fill and
                            ' outline calls need an array and the pan offset must be added to each
                            ' point.
                            For i As Integer = 0 To logicalPts.Count - 1
                                screenPts(i) = New Point(
            logicalPts(i).X + panOffset.X,
            logicalPts(i).Y + panOffset.Y)
                            Next

                            ' Draw fill and outline
                            g.FillPolygon(br, screenPts)
                            g.DrawPolygon(Pens.Black, screenPts)

                    End Select
                End Using

                ' Draw box text.
                Using sf As New StringFormat() With {.Alignment = b.TextAlign, .LineAlignment = StringAlignment.Center},
                      f As New Font(GraphicsHelper.AppFontFamily, GraphicsHelper.AppFontSize)
                    ' Text is laid out inside the pan-shifted box bounds, centred vertically, with
                    ' the box's own horizontal alignment.
                    g.DrawString(b.Text, f, Brushes.Black, r, sf)
                End Using
            End If

            ' Draw connections.
            For Each c In connections
                ' A connection is drawn whenever either of its ends is the current box, so it is
                ' painted once after each of its two boxes; the later pass keeps the line above
                ' both boxes.
                If c.From Is b OrElse c.To Is b Then
                    Dim src = GraphicsHelper.GetBoxEdgePoint(c.From, c.To.GetCenter()) ' from edge of boxA to boxB’s center
                    Dim dst = GraphicsHelper.GetBoxEdgePoint(c.To, c.From.GetCenter()) ' from edge of boxB toward boxA
                    src.Offset(panOffset)
                    dst.Offset(panOffset)
                    ' The edge points are in logical units, shifted by pan like the boxes; the
                    ' line thickness is multiplied by zoomFactor, and zoomFactor is also passed on
                    ' to the helper.
                    GraphicsHelper.DrawConnector(g, src, dst, c.Style, c.Color, False, True, c.Thickness * zoomFactor, zoomFactor)
                End If
            Next
        Next

        ' Preview live connector drag.
        If isConnecting AndAlso connectionSource IsNot Nothing Then
            ' Both ends are canvas points plus the pan, as the transform above expects; the mouse
            ' position stored by MouseMove is in client pixels and is converted first.
            Dim src = connectionSource.GetCenter()
            src.Offset(panOffset)
            Dim dst = ToLogical(currentMouse)
            dst.Offset(panOffset)
            ' The gray preview arrow runs from the source box's centre to the pointer and is drawn
            ' only while a right-drag connection is in progress.
            GraphicsHelper.DrawArrow(g, src, dst, Color.Gray, True, False)
        End If

        ' ------------------------------------------------------------------------
        ' Draw free-floating labels.
        ' ------------------------------------------------------------------------
        For Each lbl In labels
            ' Casting panOffset to Size allows Point + Size addition; the result is the top-left
            ' corner where the label text starts.
            Dim p = lbl.Position + CType(panOffset, Size)
            ' A font is created at each label's own size on every paint and disposed straight
            ' after its text is drawn.
            Using f As New Font(GraphicsHelper.AppFontFamily, lbl.FontSize)
                g.DrawString(lbl.Text, f, Brushes.Black, p)
            End Using
        Next

        ' ------------------------------------------------------------------------
        ' Draw selection outlines: blue for boxes, dark green for labels.
        ' ------------------------------------------------------------------------
        For Each b In selectedBoxes
            ' The outline follows the box's bounding rectangle, so circles, diamonds and polygons
            ' get a rectangular dashed frame rather than one that follows their shape.
            Dim r = b.Rect
            r.Offset(panOffset)

            Using pen As New Pen(Color.Blue, 2)
                pen.DashStyle = DashStyle.Dash
                g.DrawRectangle(pen, r)
            End Using
        Next

        For Each lbl In selectedLabels
            ' Label bounds come from measuring the text with this Graphics, so the frame matches
            ' the font and size drawn above.
            Dim r = lbl.GetRect(e.Graphics)
            r.Offset(panOffset)

            Using pen As New Pen(Color.DarkGreen, 2)
                pen.DashStyle = DashStyle.Dash
                g.DrawRectangle(pen, r)
            End Using
        Next

        ' ------------------------------------------------------------------------
        ' Draw rubber-band selection rectangle if actively selecting.
        ' ------------------------------------------------------------------------
        If isSelecting Then
            ' selectionRect is kept in logical coordinates by MouseMove and shifted here like
            ' every other item.
            Dim r = selectionRect
            r.Offset(panOffset)

            Using pen As New Pen(Color.Black)
                pen.DashStyle = DashStyle.Dot
                g.DrawRectangle(pen, r)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Only the first active mode runs on each event, in this order: pan, rubber band, selection
    ''' move, resize, single-box drag, connector preview, label drag. With no mode active, only the
    ''' cursor shape is updated. In read-only mode nothing happens, not even the coordinate display.
    ''' </summary>
    Private Sub Form1_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If Not isReadOnly Then
            ' Update the location display on the toolstrip
            DisplayCanvasCoords(e.Location)
            ' mousePos keeps the raw client-pixel position, unlike logical below.
            mousePos = e.Location

            Dim logical = ToLogical(e.Location)         ' current position on canvas
            Dim overHandle As Boolean

            ' ────────────────────────────────────────────────────────────────────────
            ' 1) PAN ONLY:
            ' ────────────────────────────────────────────────────────────────────────
            If isPanning Then
                ' panStart moves to the current point on every event, so each call adds only the
                ' step since the previous event; with panStart at (100,100) and the mouse at
                ' (110,95), panOffset grows by (10,−5).
                Dim deltaX As Integer = e.X - panStart.X
                Dim deltaY As Integer = e.Y - panStart.Y
                panOffset = New Point(panOffset.X + deltaX, panOffset.Y + deltaY)
                panStart = e.Location
                Me.Invalidate()
                Exit Sub
            End If

            ' ────────────────────────────────────────────────────────────────────────
            ' 2) SELECTION RECTANGLE ONLY:
            ' ────────────────────────────────────────────────────────────────────────
            If isSelecting Then
                ' Taking the min and max of both corners keeps the width and height positive when
                ' dragging up or left; a start of (200,150) with the mouse at (120,180) gives
                ' (120,150)–(200,180), which is 80 × 30.
                selectionRect = Rectangle.FromLTRB(
        Math.Min(selectionStart.X, logical.X),
        Math.Min(selectionStart.Y, logical.Y),
        Math.Max(selectionStart.X, logical.X),
        Math.Max(selectionStart.Y, logical.Y))
                Me.Invalidate()
                Exit Sub
            End If

            ' ────────────────────────────────────────────────────────────────────────
            ' 3) MOVING SELECTED BOXES AND LABELS ONLY:
            ' ────────────────────────────────────────────────────────────────────────
            If isMovingSelection Then
                ' Deltas are measured from moveStart, which is reset to the current point below,
                ' so each event moves the selection only by the step since the last event; from
                ' (50,50) to (57,48) everything shifts by (7,−2).
                Dim dx As Integer = logical.X - moveStart.X
                Dim dy As Integer = logical.Y - moveStart.Y

                ' Move all selected Box objects
                For Each b As Box In selectedBoxes
                    ' For a polygon, moving Position alone does not move the shape, because Paint
                    ' draws from the stored corner points; those points get the same delta.
                    b.Position = New Point(b.Position.X + dx, b.Position.Y + dy)
                    If b.Shape = ShapeType.Polygon Then
                        b.OffsetPolygon(dx, dy)
                    End If
                Next

                ' Move all selected LabelItem objects
                For Each lbl As LabelItem In selectedLabels
                    ' Labels in the selection move by the same delta as the boxes, so a mixed
                    ' selection keeps its layout.
                    lbl.Position = New Point(lbl.Position.X + dx, lbl.Position.Y + dy)
                Next

                moveStart = logical
                ' The document is marked changed on every move event, even one with a zero delta.
                contentChanged = True
                Me.Invalidate()
                Exit Sub
            End If

            ' ────────────────────────────────────────────────────────────────────────
            ' 4) RESIZE / DRAG SINGLE BOX OR LABEL:
            ' ────────────────────────────────────────────────────────────────────────
            If resizingBox IsNot Nothing AndAlso resizeDirection <> GraphicsHelper.ResizeDir.None Then

                ' The new edges come from the logical point, as in the other branches. Every side
                ' is held to at least 20 px, and a dragged left or top edge stops 20 px short of
                ' the opposite edge, which stays where it is.
                Dim r As Rectangle = resizingBox.Rect
                ' Only the four corner directions are handled; any other direction value leaves r
                ' as it was read, and that rectangle is written back unchanged.
                Select Case resizeDirection
                    Case GraphicsHelper.ResizeDir.BottomRight
                        ' The left and top edges stay fixed: with Left at 100 and the mouse at
                        ' 160, Width becomes 60; with the mouse at 110, it stays at the 20 px
                        ' minimum.
                        r.Width = Math.Max(20, logical.X - r.Left)
                        r.Height = Math.Max(20, logical.Y - r.Top)
                    Case GraphicsHelper.ResizeDir.BottomLeft
                        ' The right edge is saved before X moves so that it stays fixed. With
                        ' Right at 200 and the mouse at 150, X becomes 150 and Width becomes 50.
                        ' With the mouse at 190, X stops at 180 and the width is 20.
                        Dim right As Integer = r.Right
                        r.X = Math.Min(logical.X, right - 20)
                        r.Width = Math.Max(20, right - r.X)
                        r.Height = Math.Max(20, logical.Y - r.Top)
                    Case GraphicsHelper.ResizeDir.TopRight
                        ' The bottom edge is saved first so that it stays fixed; with Bottom at
                        ' 300 and the mouse at 250, Y becomes 250 and Height becomes 50.
                        Dim bottom As Integer = r.Bottom
                        r.Y = Math.Min(logical.Y, bottom - 20)
                        r.Height = Math.Max(20, bottom - r.Y)
                        r.Width = Math.Max(20, logical.X - r.Left)
                    Case GraphicsHelper.ResizeDir.TopLeft
                        ' Both the right and bottom edges are saved before X and Y move, so this
                        ' corner moves while the opposite corner stays where it is.
                        Dim right As Integer = r.Right
                        Dim bottom As Integer = r.Bottom
                        r.X = Math.Min(logical.X, right - 20)
                        r.Y = Math.Min(logical.Y, bottom - 20)
                        r.Width = Math.Max(20, right - r.X)
                        r.Height = Math.Max(20, bottom - r.Y)
                End Select

                If resizingBox.Shape = ShapeType.Polygon Then
                    ' Polygons need their points scaled rather than
                    ' Rect alone; ScalePolygon does that and calls
                    ' RecalculatePolyBounds internally.
                    resizingBox.ScalePolygon(r)
                Else
                    ' Rectangular/ellipse/diamond use the Rect
                    ' property, which sets Position/Size.
                    resizingBox.Position = r.Location
                    resizingBox.Size = r.Size
                End If

                ' Each resize step marks the document as changed and repaints with the new bounds.
                contentChanged = True
                Me.Invalidate()
                Exit Sub
            End If


            ' dragOffset, set in MouseDown, keeps the grabbed point under the pointer. A box at
            ' (100,100) grabbed at (130,110) has an offset of (30,10); with the mouse at
            ' (200,150), newPos is (170,140), and dx, dy are (70,40).
            If draggingBox IsNot Nothing Then
                Dim origPos = draggingBox.Position
                Dim newPos = New Point(logical.X - dragOffset.X, logical.Y - dragOffset.Y)
                Dim dx As Integer = newPos.X - origPos.X
                Dim dy As Integer = newPos.Y - origPos.Y

                ' dx and dy are taken from the old position before it is overwritten, because a
                ' polygon's corner points must follow by exactly that amount.
                draggingBox.Position = newPos              ' always translate

                If draggingBox.Shape = ShapeType.Polygon Then
                    draggingBox.OffsetPolygon(dx, dy)       ' translate polygon points
                End If

                contentChanged = True
                Me.Invalidate()
                Exit Sub
            End If

            If isConnecting AndAlso connectionSource IsNot Nothing Then
                ' currentMouse is stored in client pixels; Paint converts it with ToLogical when
                ' it draws the preview arrow.
                currentMouse = e.Location
                Me.Invalidate()
                Exit Sub
            End If

            If draggingLabel IsNot Nothing Then
                ' The label keeps the offset from its top-left corner to the point where it was
                ' grabbed, the same way a single box does.
                draggingLabel.Position = New Point(logical.X - dragLabelOffset.X, logical.Y - dragLabelOffset.Y)
                contentChanged = True
                Me.Invalidate()
                Exit Sub
            End If

            ' Show a resize cursor when hovering over a resize handle
            overHandle = False
            ' Boxes are scanned in list order, and the first box with a handle under the pointer
            ' sets the cursor: diagonal NW–SE for the top-left and bottom-right corners, NE–SW for
            ' the other two.
            For Each bx As Box In boxes
                Select Case GraphicsHelper.GetResizeDirection(bx, logical)
                    Case GraphicsHelper.ResizeDir.TopLeft, GraphicsHelper.ResizeDir.BottomRight
                        Me.Cursor = Cursors.SizeNWSE
                        overHandle = True
                        Exit For
                    Case GraphicsHelper.ResizeDir.TopRight, GraphicsHelper.ResizeDir.BottomLeft
                        Me.Cursor = Cursors.SizeNESW
                        overHandle = True
                        Exit For
                End Select
            Next
            ' The cursor is reset whenever no handle is hit, so the resize arrow does not linger
            ' after the pointer leaves a corner.
            If Not overHandle Then
                Me.Cursor = Cursors.Default
            End If
        End If
    End Sub


    ''' <summary>
    ''' Sets up the mode that MouseMove and MouseUp act on. Left button: resize handle, then topmost
    ''' box, then label, then empty canvas. Middle button: pan. Right with Shift: context menus.
    ''' Right without Shift: start a connection or show the canvas menu. Read-only mode ignores
    ''' every click.
    ''' </summary>
    Private Sub Form1_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If Not isReadOnly Then
            ' Convert to logical coordinates for hit-testing
            Dim logicalPt = ToLogical(e.Location)

            ' ─────────────────────────────────────────────────────────────────────────────────
            ' 1) LEFT MOUSE BUTTON:
            ' ─────────────────────────────────────────────────────────────────────────────────
            If e.Button = MouseButtons.Left Then
                ' 1a) Check if clicking on any resize handle first
                For Each bx In boxes
                    ' Handles are tested before box bodies, so pressing near a corner resizes
                    ' instead of dragging; boxes are scanned in list order and the first match
                    ' wins.
                    Dim dir = GraphicsHelper.GetResizeDirection(bx, logicalPt)
                    If dir <> GraphicsHelper.ResizeDir.None Then
                        resizingBox = bx
                        resizeDirection = dir
                        resizeStartPos = logicalPt
                        Exit Sub
                    End If
                Next

                ' LastOrDefault picks the last box in the list that contains the point, which is
                ' the one Paint drew last and so the one on top where boxes overlap.
                Dim clickedBox = Aggregate bx In boxes
                                 Where bx.Contains(logicalPt)
                                 Into LastOrDefault()

                If clickedBox IsNot Nothing Then
                    ' 1c.i) If the clicked box is currently selected, begin moving selection
                    If selectedBoxes.Contains(clickedBox) Then
                        isMovingSelection = True
                        moveStart = logicalPt
                        Exit Sub
                    End If

                    ' 1c.ii) Otherwise, start dragging only this single box
                    draggingBox = clickedBox
                    ' The grab point is stored relative to the box's top-left corner so that
                    ' MouseMove can keep the box under the pointer.
                    dragOffset = New Point(
        logicalPt.X - draggingBox.Position.X,
        logicalPt.Y - draggingBox.Position.Y)

                    isConnecting = False
                    selectedBoxes.Clear()
                    ' The box selection becomes just this box, so it gets the blue outline while
                    ' it is dragged; selectedLabels is left as it was.
                    selectedBoxes.Add(clickedBox)
                    Exit Sub
                End If

                ' 1d) Check whether clicking on any label
                draggingLabel = Aggregate lbl In labels
                                Where lbl.Contains(logicalPt)
                                Into FirstOrDefault()

                ' Labels are matched with FirstOrDefault, so the earliest label in the list wins,
                ' unlike boxes; a label drag does not change either selection list.
                If draggingLabel IsNot Nothing Then
                    ' Begin dragging a single label
                    dragLabelOffset = New Point(
        logicalPt.X - draggingLabel.Position.X,
        logicalPt.Y - draggingLabel.Position.Y)
                    Exit Sub
                End If


                ' 1e) Nothing under cursor: start rubber-band selection or cancel other drags
                draggingBox = Nothing
                resizingBox = Nothing
                resizeDirection = GraphicsHelper.ResizeDir.None
                isConnecting = False
                connectionSource = Nothing

                isSelecting = True
                selectionStart = logicalPt
                ' The band starts as an empty rectangle at the click point; the box selection is
                ' cleared now, and both selection lists are replaced on MouseUp.
                selectionRect = New Rectangle(logicalPt, Size.Empty)
                selectedBoxes.Clear()
                Exit Sub
            End If

            ' Middle button: pan the view while it is held (MouseMove, MouseUp).
            If e.Button = MouseButtons.Middle Then
                ' panStart is in client pixels, matching e.X and e.Y in MouseMove.
                isPanning = True
                panStart = e.Location
                Exit Sub
            End If

            ' ─────────────────────────────────────────────────────────────────────────────────
            ' 2) RIGHT MOUSE BUTTON:
            ' ─────────────────────────────────────────────────────────────────────────────────
            If e.Button = MouseButtons.Right AndAlso
 My.Computer.Keyboard.ShiftKeyDown Then


                ' Check boxes first
                rightClickedBox = Aggregate bx In boxes
                                  Where bx.Contains(logicalPt)
                                  Into LastOrDefault()

                ' Shift+right-click checks boxes first, then connections, then labels. The item
                ' that is hit is kept in a rightClicked field so the matching menu's handlers know
                ' what to act on.
                If rightClickedBox IsNot Nothing Then
                    boxContextMenu.Show(Me, e.Location)
                    Exit Sub
                End If

                ' Then check connections
                For Each conn As Connection In connections
                    ' Connection endpoints are recomputed the way Paint computes them, but without
                    ' panOffset, so they are compared in the same logical space as logicalPt.
                    If GraphicsHelper.IsPointNearConnection(conn, logicalPt, GraphicsHelper.GetBoxEdgePoint(conn.From, conn.To.GetCenter()), GraphicsHelper.GetBoxEdgePoint(conn.To, conn.From.GetCenter())) Then
                        rightClickedConnection = conn
                        connectionContextMenu.Show(Me, e.Location)
                        Exit Sub
                    End If
                Next

                ' Then check labels
                Using g As Graphics = Me.CreateGraphics()
                    For Each lbl As LabelItem In labels
                        Dim r = lbl.GetRect(g)
                        If r.Contains(logicalPt) Then
                            rightClickedLabel = lbl
                            labelContextMenu.Show(Me, e.Location)
                            Exit Sub
                        End If
                    Next
                    ' A Shift+right-click that hits nothing shows no menu and ends handling here.
                    Exit Sub
                End Using
            End If

            If e.Button = MouseButtons.Right AndAlso Not My.Computer.Keyboard.ShiftKeyDown Then


                ' Check whether right-click is on any box
                Dim clickedOnBox As Box = Aggregate bx In boxes
                                          Where bx.Contains(logicalPt)
                                          Into LastOrDefault()

                ' A right press on a box starts a connection from it; the preview follows the
                ' pointer, and MouseUp completes the connection over another box.
                If clickedOnBox IsNot Nothing Then
                    connectionSource = clickedOnBox
                    isConnecting = True
                    currentMouse = e.Location
                    Exit Sub
                End If

                ' Check whether right-click is on any label
                Dim clickedOnLabel As LabelItem = Aggregate lbl In labels
                                                  Where lbl.Contains(logicalPt)
                                                  Into FirstOrDefault()

                ' Only empty canvas opens the canvas menu; a plain right-click on a label does
                ' nothing. The logical click point is stored for the menu's handlers.
                If clickedOnBox Is Nothing AndAlso clickedOnLabel Is Nothing Then
                    lastContextClickPos = logicalPt
                    canvasContextMenu.Show(Me, e.Location)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every button release clears drag, selection-move and resize state, whatever started them. A
    ''' rubber band or connection in progress is then finished, and panning ends only on a
    ''' middle-button release.
    ''' </summary>
    Private Sub Form1_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp

        If Not isReadOnly Then
            Dim logicalPt = ToLogical(e.Location)

            ' ─────────────────── Any ends of drag or resize operations ───────────────────
            draggingLabel = Nothing
            draggingBox = Nothing

            isMovingSelection = False
            resizingBox = Nothing
            resizeDirection = GraphicsHelper.ResizeDir.None


            ' ─────────────────── 1) Finish rubber-band selection ───────────────────
            If isSelecting Then
                ' Boxes are selected when they merely overlap the band, not only when fully
                ' enclosed; both lists are replaced, not added to.
                selectedBoxes = boxes.Where(Function(b) selectionRect.IntersectsWith(b.Rect)).ToList()

                Using g As Graphics = Me.CreateGraphics()
                    ' Label bounds are measured with a temporary Graphics, as Paint does, so
                    ' selection matches what is drawn.
                    selectedLabels = labels.Where(Function(lbl) selectionRect.IntersectsWith(lbl.GetRect(g))).ToList()
                End Using

                isSelecting = False
                selectionRect = Rectangle.Empty
                Me.Invalidate()
            End If

            ' ─────────────────── Any end of new connection drag ───────────────────
            If isConnecting AndAlso connectionSource IsNot Nothing Then
                ' The target is the topmost box under the release point, using the same
                ' LastOrDefault rule as clicks.
                Dim targetBox As Box = Aggregate bx In boxes
                                       Where bx.Contains(logicalPt)
                                       Into LastOrDefault()
                ' Releasing on empty canvas or back on the source box creates nothing; the
                ' connection state is still cleared below either way.
                If targetBox IsNot Nothing AndAlso targetBox IsNot connectionSource Then
                    connections.Add(New Connection(connectionSource, targetBox, boxes))
                    contentChanged = True
                End If
                isConnecting = False
                connectionSource = Nothing
                Me.Invalidate()
            End If

            ' End any panning (MButton)
            If e.Button = MouseButtons.Middle Then
                isPanning = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Keys that act on an item use the pointer position, since key events carry no location. F1,
    ''' Insert, Delete and Scroll Lock are blocked in read-only mode; F2 is not. The Ctrl shortcuts
    ''' are checked after that chain on every key press.
    ''' </summary>
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        If e.KeyCode = Keys.F1 Then
            If Not isReadOnly Then
                ' Insert a new rectangular box under the cursor
                Dim logicalPt As Point = ToLogical(Me.PointToClient(Cursor.Position))
                AddBoxAtMouse(logicalPt)
                e.Handled = True
            End If
        ElseIf e.KeyCode = Keys.F2 Then
            Dim logicalPt As Point = ToLogical(Me.PointToClient(Cursor.Position))
            ' Start editing whatever is under the mouse
            StartEditingAtPoint(logicalPt)
            e.Handled = True
        ElseIf e.KeyCode = Keys.Insert AndAlso Not e.Control Then
            If Not isReadOnly Then
                ' While the inline editor has focus, the key is left to the TextBox and e.Handled
                ' stays False.
                If Me.ActiveControl Is editingTextBox AndAlso editingTextBox.Focused Then
                    ' If editing is in progress, let the TextBox handle the Insert key
                Else
                    ' Insert a new circular box under the cursor
                    Dim logicalPt As Point = ToLogical(Me.PointToClient(Cursor.Position))
                    AddCircleAtMouse(logicalPt)
                    e.Handled = True
                End If
            End If
        ElseIf e.KeyCode = Keys.Delete Then
            If Not isReadOnly Then
                If Me.ActiveControl Is editingTextBox AndAlso editingTextBox.Focused Then
                    ' If editing is in progress, let the TextBox handle the Delete key
                Else
                    ' Delete the box under the cursor
                    Dim logicalPt As Point = ToLogical(Me.PointToClient(Cursor.Position))
                    Dim box = Aggregate bx In boxes
                              Where bx.Contains(logicalPt)
                              Into LastOrDefault()
                    DeleteBox(box)
                    e.Handled = True
                End If
            End If
        ElseIf e.KeyCode = Keys.Scroll Then
            If Not isReadOnly Then
                If Me.ActiveControl Is editingTextBox AndAlso editingTextBox.Focused Then
                    ' If editing is in progress, let the TextBox handle the key
                Else
                    ' Left-align the text of the box under the cursor
                    Dim logicalPt As Point = ToLogical(Me.PointToClient(Cursor.Position))
                    Dim box = Aggregate bx In boxes
                              Where bx.Contains(logicalPt)
                              Into LastOrDefault()
                    AlignBoxTextLeft(box)
                    e.Handled = True
                End If
            End If
        End If


        ' ─────────────────── Restore most recent deletion (Ctrl+Z) ───────────────────
        If e.Control AndAlso e.KeyCode = Keys.Z Then
            ' Ctrl+Z is not blocked by read-only mode and returns before the other Ctrl shortcuts
            ' are checked.
            UndoDelete()
            Return
        End If
        ' ─────────────────── Jump to top-left canvas origin ───────────────────
        If e.Control AndAlso e.KeyCode = Keys.Home Then
            ' Zero pan puts logical (0,0) at the top-left corner of the client area.
            panOffset = New Point(0, 0)      ' origin back on-screen
            Invalidate()
            e.Handled = True
            Return
        End If

        ' ─────────────────── Jump to bottom-right content bounds ───────────────────
        If e.Control AndAlso e.KeyCode = Keys.End Then
            ' The extents start at 0 and take each box's right and bottom edges. With a client
            ' area of 800 × 600 and content reaching (1000,900), panOffset becomes (−200,−300),
            ' which puts that corner at the bottom-right of the window.
            Dim maxLogX = 0, maxLogY = 0
            For Each b In boxes
                maxLogX = Math.Max(maxLogX, b.Position.X + b.Size.Width)
                maxLogY = Math.Max(maxLogY, b.Position.Y + b.Size.Height)
            Next
            For Each c In connections
                maxLogX = Math.Max(maxLogX, Math.Max(c.From.Position.X, c.To.Position.X))
                maxLogY = Math.Max(maxLogY, Math.Max(c.From.Position.Y, c.To.Position.Y))
            Next
            panOffset = New Point(ClientSize.Width - maxLogX, ClientSize.Height - maxLogY)
            Invalidate()
            e.Handled = True
        End If


    End Sub

    Private Sub QuitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles QuitToolStripMenuItem.Click
        Close()
    End Sub

    ''' <summary>
    ''' Answering Yes returns without opening anything so the user can save first; No carries on and
    ''' the unsaved content is replaced by the loaded file.
    ''' </summary>
    Private Sub OpenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenToolStripMenuItem.Click
        ' stop if the user wants to save unsaved changes first
        If contentChanged Then
            Dim result = MessageBox.Show("Content not saved. Save first?", "Unsaved Changes", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If result = DialogResult.Yes Then Exit Sub
        End If

        ' exit if cancel
        Using ofd As New OpenFileDialog()
            ofd.Filter = "FloThot JSON|*.fjson"
            ofd.Title = "Open Flowchart"
            ofd.DefaultExt = "json"
            ' Cancelling the dialog leaves the current flowchart untouched.
            If ofd.ShowDialog() <> DialogResult.OK Then Exit Sub
            LoadFlowchart(ofd.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' As with Open, Yes stops here so the user can save; No clears the canvas without saving.
    ''' </summary>
    Private Sub NewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NewToolStripMenuItem.Click
        ' stop if the user wants to save unsaved changes first
        If contentChanged Then
            Dim result = MessageBox.Show("Content not saved. Save first?", "Unsaved Changes", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If result = DialogResult.Yes Then Exit Sub
        End If

        ' After clearing, the file path, change flag and window title are reset so the window
        ' holds an untitled, unchanged document.
        ClearCanvas()
        currentFilePath = Nothing
        contentChanged = False
        Text = "FloThot []"
    End Sub


    Private Sub HowToUseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HowToUseToolStripMenuItem.Click
        Try
            ' UseShellExecute lets the operating system open the help file with its associated
            ' program; any failure is shown instead of being thrown.
            Process.Start(New ProcessStartInfo(helpFile) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show("Could not open help file: " & ex.Message)
        End Try
    End Sub


    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        frmAbout.Show()
    End Sub

    ''' <summary>
    ''' With auto-save checked and a known file path, changes are saved without asking. Otherwise,
    ''' Yes cancels the close so the user can save, and No lets the window close without saving.
    ''' </summary>
    Private Sub Form1_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If contentChanged Then
            If chkAutoSave.Checked And currentFilePath IsNot Nothing Then
                SaveFlowchart(currentFilePath)
            Else
                Dim result = MessageBox.Show("You have unsaved changes." & vbCrLf &
                "Do you want to save before exiting?",
                "Unsaved Changes",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Exclamation)

                If result = DialogResult.Yes Then
                    e.Cancel = True
                End If
            End If
        End If
    End Sub

    Private Sub CopyToClipboardToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyToClipboardToolStripMenuItem.Click
        CopyFlowchartToClipboard()
    End Sub

    Private Sub ListToBoxesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ListToBoxesToolStripMenuItem.Click
        If Not isReadOnly Then
            ListToBoxes()
        End If
    End Sub

    Private Sub ExportAsPPTXToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExportAsPPTXToolStripMenuItem.Click
        ExportToPowerPointLateBinding()
    End Sub

    Private Sub CopyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyToolStripMenuItem.Click
        HandleObjects("copy")
    End Sub

    Private Sub PasteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PasteToolStripMenuItem.Click
        HandleObjects("paste")
    End Sub

    Private Sub CutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CutToolStripMenuItem.Click
        HandleObjects("cut")
    End Sub

    Private Sub UpdateColorOfSelectedObjectsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateColorOfSelectedObjectsToolStripMenuItem.Click
        ChangeSelectedBoxesColor(sender, e)
    End Sub

    Private Sub EraseAllToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EraseAllToolStripMenuItem.Click
        ClearCanvas()
        currentFilePath = Nothing
        contentChanged = False
        Text = "FloThot []"
    End Sub


    ''' <summary>
    ''' Only the sign of Delta is used, so each wheel event moves the view 40 units whatever the
    ''' wheel amount. Wheel up raises the offset, which moves the content down, or right when Shift
    ''' is held.
    ''' </summary>
    Private Sub Form1_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        ' Determine scroll direction & amount.
        ' 120 = 1 wheel detent in Windows, but users sometimes want finer control!
        ' To move one box at a time, nudge 40 px per scroll detent.
        If My.Computer.Keyboard.ShiftKeyDown Then
            ' Shift pressed → horizontal scroll
            panOffset.X += If(e.Delta > 0, +40, -40)
        Else
            ' No modifier   → vertical scroll
            panOffset.Y += If(e.Delta > 0, +40, -40)
        End If
        Invalidate()
    End Sub


    ''' <summary>
    ''' The entered text is kept in lastSearchText so that Find Next can continue the same search.
    ''' </summary>
    Private Sub FindToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FindToolStripMenuItem.Click
        ' Prompt user for search text
        lastSearchText = InputBox("Enter text to search: ", "Find what")
        ' Call search helper (false = do not continue from last match)
        FindText(lastSearchText, False)
    End Sub

    Private Sub FindNextToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FindNextToolStripMenuItem.Click
        ' Continue from last match; uses lastSearchText from previous Find
        FindText(Nothing, True)
    End Sub

    ''' <summary>
    ''' The arrange commands act on the selected boxes, or on all boxes when none are selected;
    ''' labels are never passed in. Here 20 is the grid spacing.
    ''' </summary>
    Private Sub SnapToGridToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SnapToGridToolStripMenuItem.Click
        ' helper to snap selected (or all) boxes to a grid
        Dim targets = If(selectedBoxes IsNot Nothing AndAlso selectedBoxes.Count > 0,
                        selectedBoxes,
                        boxes)
        Arrange.SnapToGrid(targets, 20)
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub DistributeHorizontallyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DistributeHorizontallyToolStripMenuItem.Click
        ' helper to distribute selected objects horizontally
        Dim targets = If(selectedBoxes IsNot Nothing AndAlso selectedBoxes.Count > 0,
                        selectedBoxes,
                        boxes)
        ' Each arrange command marks the document as changed and repaints, whether or not any box
        ' actually moved.
        Arrange.DistributeHorizontally(targets)
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub DistributeVerticallyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DistributeVerticallyToolStripMenuItem.Click
        ' helper to distribute selected objects vertically
        Dim targets = If(selectedBoxes IsNot Nothing AndAlso selectedBoxes.Count > 0,
                        selectedBoxes,
                        boxes)
        Arrange.DistributeVertically(targets)
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub AlignTopToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AlignTopToolStripMenuItem.Click
        ' helper to align selected objects to their tops
        Dim targets = If(selectedBoxes IsNot Nothing AndAlso selectedBoxes.Count > 0,
                        selectedBoxes,
                        boxes)
        Arrange.AlignTop(targets)
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub AlignCenterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AlignCenterToolStripMenuItem.Click
        ' helper to align selected objects to their centers
        Dim targets = If(selectedBoxes IsNot Nothing AndAlso selectedBoxes.Count > 0,
                        selectedBoxes,
                        boxes)
        Arrange.AlignMiddle(targets)
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub AutoArrangeHierarchyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AutoArrangeHierarchyToolStripMenuItem.Click
        ' build a full hierarchy of all boxes and their children and perform an auto "organising" based on the connections
        Dim hierarchy As Dictionary(Of Box, List(Of Box)) = New Dictionary(Of Box, List(Of Box))
        ' Each connection adds its target to its source's child list, so a box with several
        ' outgoing connections gets several children. Boxes with no outgoing connections get no
        ' entry at all, and a pair connected twice is listed twice.
        For Each c As Connection In connections
            If Not hierarchy.ContainsKey(c.From) Then
                hierarchy(c.From) = New List(Of Box)()
            End If
            hierarchy(c.From).Add(c.To)
        Next
        ' The whole box list and the child map go to the arranger together with the current client
        ' size and two fixed values.
        Arrange.AutoArrangeHierarchical(boxes,
                              hierarchy,
                              Me.ClientSize.Width,
                              Me.ClientSize.Height,
                              50,
                              80)
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub UndoArrangeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UndoArrangeToolStripMenuItem.Click
        ' The previous layout is restored by Arrange itself; the form only marks the document as
        ' changed and repaints.
        Arrange.UndoAutoArrange()
        contentChanged = True
        Me.Invalidate()
    End Sub

    Private Sub AlignLeftToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AlignLeftToolStripMenuItem.Click
        ' helper to align selected objects to their lefts
        Dim targets = If(selectedBoxes IsNot Nothing AndAlso selectedBoxes.Count > 0,
                        selectedBoxes,
                        boxes)
        ' Same pattern as the other alignment commands: the selection if there is one, otherwise
        ' every box.
        Arrange.AlignLeft(targets)
        contentChanged = True
        Invalidate()
    End Sub

End Class
