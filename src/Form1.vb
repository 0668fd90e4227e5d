' Backs the main diagram window, which keeps boxes, free-standing labels and the connections
' between boxes in lists drawn on the form. Deleting a box pushes it and its removed connections
' onto two undo stacks in the same call. Ctrl plus the mouse wheel changes a zoom factor and turns
' on read-only mode at any zoom other than 100%. Cut, copy and paste move the current selection
' through the clipboard as indented JSON, with connections stored by position in the selection
' rather than by object reference.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private gStatusMessage As String =
        "RMB = add shape/label, LMB hold && drag = move, RMB hold && drag = draw connections, LMB double click = edit text, Shift+RMB = options, press Ctrl + F1 for help."
    Private gBgImg As String = Nothing
    Dim bgLayout As ImageLayout = ImageLayout.Stretch
    Private ReadOnly exeFolder As String = Application.StartupPath
    Private ReadOnly helpFile As String = Path.Combine(Application.StartupPath, "FloThotHelp.html")
    Private currentFilePath As String = Nothing
    Private boxContextMenu As New ContextMenuStrip()
    Private rightClickedBox As Box = Nothing
    Private connectionContextMenu As New ContextMenuStrip()
    Private rightClickedConnection As Connection = Nothing
    Private rightClickedLabel As LabelItem
    Private canvasContextMenu As New ContextMenuStrip()
    Private labelContextMenu As New ContextMenuStrip()
    Private boxes As New List(Of Box)
    Private connections As List(Of Connection) = New List(Of Connection)()
    Private selectedBox As Box = Nothing
    Private draggingBox As Box = Nothing
    Private dragOffset As Point
    Private mousePos As Point
    Private editingTextBox As TextBox = Nothing
    Private connectionSource As Box = Nothing
    Private isConnecting As Boolean = False
    Private currentMouse As Point
    ''' <summary>
    ''' A VB array bound of 15 gives 16 slots, indexed 0 to 15.
    ''' </summary>
    Private savedCustomColors(15) As Integer
    Private resizingBox As Box = Nothing
    Private resizeDirection As GraphicsHelper.ResizeDir = GraphicsHelper.ResizeDir.None
    Private resizeStartPos As Point
    Private labels As New List(Of LabelItem)()
    Private draggingLabel As LabelItem = Nothing
    Private editingLabelTextBox As TextBox = Nothing
    Private dragLabelOffset As Point
    ''' <summary>
    ''' DeleteBox pushes the box here and its list of removed connections onto UndoConnections
    ''' together, so for deletions the top entries of the two stacks belong to the same box.
    ''' </summary>
    Private UndoStack As New Stack(Of Object)
    Private UndoConnections As New Stack(Of List(Of Connection))()
    Private isPanning As Boolean = False
    Private panStart As Point
    Public lastContextClickPos As Point
    Private contentChanged As Boolean = False
    ''' <summary>
    ''' Paste subtracts this from the client-area mouse point to turn it into canvas coordinates for
    ''' the new items.
    ''' </summary>
    Private panOffset As Point = Point.Empty
    Private isSelecting As Boolean = False
    Private selectionStart As Point
    Private selectionRect As Rectangle
    Private selectedBoxes As List(Of Box) = New List(Of Box)()
    Private isMovingSelection As Boolean = False
    Private moveStart As Point
    Private selectedLabels As List(Of LabelItem) = New List(Of LabelItem)()
    Dim lastSearchText As String = Nothing
    Dim lastSearchIndex As Integer = -1
    Dim lastSearchType As String = "box"
    ''' <summary>
    ''' OnMouseWheel keeps this between minZoom and maxZoom, moving by zoomStep per wheel notch.
    ''' </summary>
    Private zoomFactor As Single = 1.0F
    Private isReadOnly As Boolean = False
    Private Const zoomStep As Single = 0.1F
    Private Const minZoom As Single = 0.2F
    Private Const maxZoom As Single = 3.0F
    Private AutoSaveInterval As Integer = 0

    Private components As System.ComponentModel.IContainer

    Friend WithEvents DrawCustomShapeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents View100ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As ToolStripSeparator
    Friend WithEvents ToolStripStatusLabel2 As ToolStripStatusLabel
    Friend WithEvents chkAutoSave As CheckBox
    Friend WithEvents timSave As Timer
    Friend WithEvents mnuRecentFiles As ToolStripMenuItem
    Friend WithEvents BackgroundImageToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExtractTextFromJSONToolStripMenuItem As ToolStripMenuItem

    Public Sub New()
        InitializeComponent()
    End Sub

    '##########################################################################################################
    '‼ OTHER METHODS
    Private Sub DeleteBox(ByVal clickedBox As Box)
        ' A Nothing argument does nothing: no undo entry is pushed and nothing is marked changed.
        If clickedBox IsNot Nothing Then
            UndoStack.Push(clickedBox)

            ' Store connections for later restoration
            Dim removedConnections = connections.Where(Function(c) c.From Is clickedBox OrElse c.To Is clickedBox).ToList()
            ' The connection list is captured before RemoveAll below, because after that call the
            ' links to this box can no longer be found.
            UndoConnections.Push(removedConnections)

            ' Remove the box and its connections
            boxes.Remove(clickedBox)
            ' Dropping the box from the selection keeps a later copy or cut from exporting a box
            ' that is no longer on the canvas.
            selectedBoxes.Remove(clickedBox)
            ' Uses the same predicate as the captured list, so exactly the connections saved for
            ' undo are removed.
            connections.RemoveAll(Function(c) c.From Is clickedBox OrElse c.To Is clickedBox)

            Me.Invalidate()
            contentChanged = True
        End If
    End Sub
    ''' <summary>
    ''' StringAlignment.Near places text at the start of the line, which is the left edge for
    ''' left-to-right text.
    ''' </summary>
    Private Sub AlignBoxTextLeft(ByVal clickedBox As Box)
        If clickedBox IsNot Nothing Then
            clickedBox.TextAlign = StringAlignment.Near
            contentChanged = True
            Me.Invalidate() ' Refresh to show the new alignment
        End If
    End Sub

    Private Sub AlignBoxTextCenter(ByVal clickedBox As Box)
        If clickedBox IsNot Nothing Then
            clickedBox.TextAlign = StringAlignment.Center
            contentChanged = True
            Me.Invalidate() ' Refresh to show the new alignment
        End If
    End Sub

    ''' <summary>
    ''' Zooming happens only while Ctrl is held; a wheel delta of zero leaves the factor unchanged
    ''' but still runs the tint and status steps.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            ' Store old zoom
            Dim oldZoom As Single = zoomFactor

            ' Zoom in/out logic
            If e.Delta > 0 Then ' Scroll up
                ' For example, one notch up from 1.0 gives 1.1, and at 3.0 further notches stay at
                ' 3.0.
                zoomFactor = Math.Min(maxZoom, zoomFactor + zoomStep)
            ElseIf e.Delta < 0 Then ' Scroll down
                zoomFactor = Math.Max(minZoom, zoomFactor - zoomStep)
            End If
            ' Disable editing if zoomed
            If Math.Abs(zoomFactor - 1.0F) > 0.001F Then
                ' Repeated Single steps such as 1.0 + 0.1 - 0.1 may not land exactly on 1.0, so
                ' the 0.001 tolerance decides whether the view counts as 100%.
                isReadOnly = True
            Else
                isReadOnly = False
            End If

            ' The tint and zoom status text are set on every Ctrl+wheel, even when the factor
            ' returns to 1.0; in that case they are set first and then handed back by the restore
            ' call below.
            Me.BackColor = Color.MistyRose

            Invalidate()
            ToolStripStatusLabel1.Text = "Zoom mode, editing disabled ⛔ Revert back to original size by pressing F4."
            ' Back at 100%, the view is as F4 leaves it: untinted, with the usual status text.
            If Not isReadOnly Then RestoreZoom()
        Else
            ' Without Ctrl the form falls back to its default wheel handling.
            MyBase.OnMouseWheel(e)
        End If
    End Sub

    ''' <summary>
    ''' The action text is compared in lower case, so "Copy" and "COPY" behave the same; any other
    ''' word does nothing. Any exception, such as bad clipboard JSON, ends up in the message box at
    ''' the bottom.
    ''' </summary>
    Private Sub HandleObjects(action As String)
        Try
            ' Normalize action parameter
            Dim actionType As String = action.ToLower()

            ' Handle different actions
            Select Case actionType
                ' Only connections with both ends inside selectedBoxes are exported, each as
                ' indexes into that list. For example, with a selection [A, B] a link from B to A
                ' is written as FromIndex 1, ToIndex 0.
                Case "copy", "cut"
                    ' Save selected items to clipboard
                    Dim exportData = New With {
                    .Boxes = selectedBoxes,
                    .Labels = selectedLabels,
                    .Connections = connections.Where(Function(c) selectedBoxes.Contains(c.From) AndAlso selectedBoxes.Contains(c.To)).Select(Function(c) New With {.FromIndex = selectedBoxes.IndexOf(c.From), .ToIndex = selectedBoxes.IndexOf(c.To), .Color = c.Color, .Style = c.Style, .Thickness = c.Thickness}).ToList()
                }

                    Clipboard.SetText(JsonConvert.SerializeObject(exportData, Formatting.Indented))

                    ' If cutting, delete selected items
                    If actionType = "cut" Then
                        ' Cut first copies the data exactly like copy, then removes the selected
                        ' boxes and labels, each box together with every connection that touches
                        ' it.
                        For Each b In selectedBoxes.ToList()
                            boxes.Remove(b)

                            ' Remove the box's connections
                            connections.RemoveAll(Function(c) c.From Is b OrElse c.To Is b)
                        Next
                        For Each l In selectedLabels.ToList()
                            labels.Remove(l)
                        Next

                        ' Clear selection after deletion
                        selectedBoxes.Clear()
                        selectedLabels.Clear()
                        Invalidate()

                        ' Mark content as changed for autosave
                        contentChanged = True
                    End If

                ' The clipboard text must be a JSON object with Boxes, Labels and Connections
                ' keys; missing keys or non-JSON text raise an exception that the catch block
                ' reports.
                Case "paste"
                    ' Paste items from clipboard
                    If Clipboard.ContainsText() Then
                        Dim json As String = Clipboard.GetText()
                        Dim data = JObject.Parse(json)

                        Dim clipboardBoxes = data("Boxes").ToObject(Of List(Of Box))()
                        Dim clipboardLabels = data("Labels").ToObject(Of List(Of LabelItem))()
                        Dim clipboardConnections = data("Connections").ToObject(Of List(Of JObject))()

                        ' A clipboard with connections but no boxes or labels is ignored, since
                        ' connections need pasted boxes to attach to.
                        If clipboardBoxes.Count = 0 AndAlso clipboardLabels.Count = 0 Then Exit Sub

                        ' --- Compute paste position relative to mouse ---
                        Dim mousePos = Me.PointToClient(Cursor.Position)

                        ' Clamp to form’s client area to prevent errors
                        mousePos.X = Math.Max(0, Math.Min(Me.ClientSize.Width, mousePos.X))
                        ' Clamping keeps the anchor inside the window when the cursor is outside
                        ' it, so items land at the nearest edge.
                        mousePos.Y = Math.Max(0, Math.Min(Me.ClientSize.Height, mousePos.Y))

                        ' Subtracting the pan offset turns the client point into the coordinates
                        ' the items are stored in.
                        Dim pasteAnchor As Point = New Point(mousePos.X - panOffset.X, mousePos.Y - panOffset.Y)

                        ' --- Compute offsets relative to first box or label ---
                        Dim pastedBoxByIndex As New Dictionary(Of Integer, Box)
                        ' The whole group is shifted by one offset so the first box, or the first
                        ' label if there are no boxes, lands under the cursor. For example, a
                        ' first box at (100, 50) with an anchor at (300, 200) gives an offset of
                        ' (200, 150) for every item.
                        Dim baseOffsetX = 0
                        Dim baseOffsetY = 0

                        If clipboardBoxes.Count > 0 Then
                            Dim firstBox = clipboardBoxes(0)
                            baseOffsetX = pasteAnchor.X - firstBox.Position.X
                            baseOffsetY = pasteAnchor.Y - firstBox.Position.Y
                        ElseIf clipboardLabels.Count > 0 Then
                            Dim firstLabel = clipboardLabels(0)
                            baseOffsetX = pasteAnchor.X - firstLabel.Position.X
                            baseOffsetY = pasteAnchor.Y - firstLabel.Position.Y
                        End If

                        ' --- Paste boxes ---
                        For i As Integer = 0 To clipboardBoxes.Count - 1
                            Dim pb = clipboardBoxes(i)
                            pb.Position = New Point(pb.Position.X + baseOffsetX, pb.Position.Y + baseOffsetY)
                            ' Polygon vertices are stored as absolute points, so they must move by
                            ' the same offset or the shape would draw at its old place.
                            If pb.Shape = ShapeType.Polygon AndAlso pb.PolygonPoints IsNot Nothing Then
                                For j As Integer = 0 To pb.PolygonPoints.Count - 1
                                    pb.PolygonPoints(j) = New Point(pb.PolygonPoints(j).X + baseOffsetX, pb.PolygonPoints(j).Y + baseOffsetY)
                                Next
                            End If

                            boxes.Add(pb)
                            ' The map records each box's clipboard index, which is the same as its
                            ' index in the copied selection, so the connections below can find
                            ' their ends.
                            pastedBoxByIndex(i) = pb
                        Next

                        ' --- Paste labels ---
                        For Each pl In clipboardLabels
                            pl.Position = New Point(pl.Position.X + baseOffsetX, pl.Position.Y + baseOffsetY)
                            labels.Add(pl)
                        Next

                        ' --- Paste connections ---
                        For Each obj In clipboardConnections
                            Dim fi = obj("FromIndex").ToObject(Of Integer)()
                            Dim ti = obj("ToIndex").ToObject(Of Integer)()
                            ' A connection whose index has no pasted box is skipped instead of
                            ' raising an error.
                            If pastedBoxByIndex.ContainsKey(fi) AndAlso pastedBoxByIndex.ContainsKey(ti) Then
                                Dim conn = New Connection(pastedBoxByIndex(fi), pastedBoxByIndex(ti), boxes)
                                conn.Color = obj("Color").ToObject(Of Color)()
                                conn.Style = obj("Style").ToObject(Of ConnectorStyle)()
                                conn.Thickness = obj("Thickness").ToObject(Of Single)()
                                connections.Add(conn)
                            End If
                        Next

                        contentChanged = True ' Changed state
                        ' The pasted items become the new selection, replacing the old lists.
                        selectedBoxes = clipboardBoxes
                        selectedLabels = clipboardLabels
                        Me.Invalidate()

                    End If

            End Select
        Catch ex As Exception
            ' Errors are shown to the user and not passed on, so a failed paste may leave the
            ' items added before the failure on the canvas.
            MessageBox.Show(ex.Message, "Cut/Copy/Paste", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

End Class
