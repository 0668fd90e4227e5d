' Lets the user build a polygon on a gridded canvas by clicking or dragging, then copies it to the
' clipboard as JSON text. The mouse handlers add points to a shared list. Clicks go through a
' snapping routine that lines the new point up with the previous one, while drags add raw
' positions. Every change invalidates the form, so the paint handler redraws the grid, the closed
' outline and a dashed preview to the snapped position. Enter runs the export, which stops drawing
' until Q clears the list and turns drawing back on.
Imports System.Text
Public Class Form2

    ''' <summary>
    ''' The list order is the outline order, and both painting and export follow it.
    ''' </summary>
    Dim PolygonPoints As New List(Of Point)
    Dim PolygonColor As Color = Color.Yellow
    Dim PolygonText As String = "Custom drawing"
    Dim PolygonShape As Integer = ShapeType.Polygon
    Dim CornerRadius As Integer = 10
    Dim IsDrawing As Boolean = True
    Dim IsMouseDown As Boolean = False
    ''' <summary>
    ''' Measured in pixels: an offset from the last point that is smaller than this on one axis is
    ''' pinned to that point's coordinate.
    ''' </summary>
    Dim SnapThreshold As Integer = 10
    Dim CurrentMousePos As Point = Point.Empty
    ''' <summary>
    ''' This is Nothing while dragging and after a finish or reset, and the preview is painted only
    ''' when it holds a value.
    ''' </summary>
    Dim SnappedPoint As Point? = Nothing
    Dim GridSpacing As Integer = 25
    Dim GridColor As Color = Color.FromArgb(30, Color.Gray)
    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Polygon creator - click to create lines or drag mouse on canvas to draw, press Enter to copy, Q to erase."
        ' Double buffering keeps the form from flickering, since every mouse move repaints the
        ' whole form.
        Me.DoubleBuffered = True
        ' KeyPreview lets the form's KeyDown see Enter and Q even when a child control has focus.
        Me.KeyPreview = True
        MaximizeBox = False
    End Sub

    Private Sub Form2_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown
        If e.Button = MouseButtons.Left AndAlso IsDrawing Then
            IsMouseDown = True
            ' Only clicks are snapped, and GetSnappedPoint also updates SnappedPoint as a side
            ' effect.
            PolygonPoints.Add(GetSnappedPoint(e.Location))
            Me.Invalidate()
        End If
    End Sub

    Private Sub Form2_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
        CurrentMousePos = e.Location
        ToolStripStatusLabel1.Text = $"X: {e.X}, Y: {e.Y}"

        If IsDrawing AndAlso IsMouseDown Then
            ' Dragging adds the raw position on each move event, so a freehand stroke yields many
            ' closely spaced points, and the preview marker is hidden.
            PolygonPoints.Add(e.Location)
            SnappedPoint = Nothing
            Me.Invalidate()
        ElseIf IsDrawing Then
            ' Hovering only moves the preview, and no point is added until a click.
            SnappedPoint = GetSnappedPoint(e.Location)
            Me.Invalidate()
        End If
    End Sub

    Private Sub Form2_MouseUp(sender As Object, e As MouseEventArgs) Handles MyBase.MouseUp
        If e.Button = MouseButtons.Left Then
            IsMouseDown = False
        End If
    End Sub

    Private Function GetSnappedPoint(raw As Point) As Point
        ' With no earlier point, or with Shift held, the raw position is used unchanged.
        If PolygonPoints.Count = 0 OrElse My.Computer.Keyboard.ShiftKeyDown Then
            SnappedPoint = raw
            Return raw
        End If

        Dim last = PolygonPoints.Last()
        Dim dx = raw.X - last.X
        Dim dy = raw.Y - last.Y
        Dim snapped = raw

        ' Example: last (100,100) and raw (105,160) give |dx| = 5 < 10, so X becomes 100 and the
        ' result (100,160) is vertical; the X test wins when both offsets are small.
        If Math.Abs(dx) < SnapThreshold Then
            snapped.X = last.X
        ElseIf Math.Abs(dy) < SnapThreshold Then
            snapped.Y = last.Y
        Else
            Dim angle = Math.Atan2(dy, dx) * 180.0 / Math.PI
            ' Abs folds the negative angles from Atan2 onto 0 to 180, and Mod 90 puts each
            ' diagonal at 45. Within 10 degrees of a diagonal, the point goes onto that 45 degree
            ' line from the last point; nearly level or upright directions are left as they are.
            If Math.Abs(Math.Abs(angle) Mod 90 - 45) < 10 Then
                ' Example: last (0,0) and raw (50,40) give an angle near 38.7, which is 6.3 from
                ' 45, so the distance 64.03 divided by the square root of 2 gives 45.28, CInt
                ' makes 45, and the point becomes (45,45).
                Dim distance = Math.Sqrt(dx * dx + dy * dy)
                snapped.X = last.X + CInt(distance / Math.Sqrt(2)) * Math.Sign(dx)
                snapped.Y = last.Y + CInt(distance / Math.Sqrt(2)) * Math.Sign(dy)
            End If
        End If

        ' When the previous segment is mostly horizontal and both offsets are under the threshold,
        ' this pass also pins Y, so the result lands on the last point itself.
        If PolygonPoints.Count > 1 Then
            Dim prev = PolygonPoints(PolygonPoints.Count - 2)
            Dim prevDx = last.X - prev.X
            Dim prevDy = last.Y - prev.Y
            If Math.Abs(prevDx) > Math.Abs(prevDy) Then
                If Math.Abs(dy) < SnapThreshold Then snapped.Y = last.Y
            Else
                If Math.Abs(dx) < SnapThreshold Then snapped.X = last.X
            End If
        End If

        SnappedPoint = snapped
        Return snapped
    End Function

    Private Sub Form2_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Using gridPen As New Pen(GridColor, 1)
            ' The grid is drawn without antialiasing so the 1-pixel lines stay crisp, and
            ' smoothing is turned back on for the outline.
            g.SmoothingMode = Drawing2D.SmoothingMode.None
            For x = 0 To Me.ClientSize.Width Step GridSpacing
                g.DrawLine(gridPen, x, 0, x, Me.ClientSize.Height)
            Next
            For y = 0 To Me.ClientSize.Height Step GridSpacing
                g.DrawLine(gridPen, 0, y, Me.ClientSize.Width, y)
            Next
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        End Using

        If PolygonPoints.Count > 0 Then
            Using linePen As New Pen(Color.Black, 3)
                If PolygonPoints.Count > 1 Then
                    g.DrawLines(linePen, PolygonPoints.ToArray())
                    ' The closing segment makes the shape look closed while it is being drawn;
                    ' with two points it retraces the same segment.
                    g.DrawLine(linePen, PolygonPoints(PolygonPoints.Count - 1), PolygonPoints(0))
                Else
                    Dim pt = PolygonPoints(0)
                    g.FillEllipse(Brushes.Black, pt.X - 2, pt.Y - 2, 4, 4)
                End If
            End Using
        End If

        If IsDrawing AndAlso SnappedPoint.HasValue Then
            Using p As New Pen(Color.Gray, 1)
                p.DashStyle = Drawing2D.DashStyle.Dash
                If PolygonPoints.Count > 0 Then
                    ' The dashed line runs from the last committed point to the candidate, and the
                    ' red dot is centred on the candidate.
                    g.DrawLine(p, PolygonPoints.Last(), SnappedPoint.Value)
                End If
                g.FillEllipse(Brushes.Red, SnappedPoint.Value.X - 3, SnappedPoint.Value.Y - 3, 6, 6)
            End Using
        End If
    End Sub


    Private Sub Form2_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' Enter works only while drawing, so pressing it again after an export does nothing until
        ' Q is pressed.
        If e.KeyCode = Keys.Enter AndAlso IsDrawing Then
            FinishPolygon()
            e.Handled = True
        End If

        If e.KeyCode = Keys.Q Then
            ' Q resets all drawing state whether or not an export has happened.
            PolygonPoints.Clear()
            IsDrawing = True
            IsMouseDown = False
            SnappedPoint = Nothing
            CurrentMousePos = Point.Empty
            Me.Invalidate()
        End If
    End Sub

    Private Sub FinishPolygon()
        ' With fewer than three points the state is left unchanged, so the user can keep adding
        ' points.
        If PolygonPoints.Count < 3 Then
            MessageBox.Show("Polygon must have at least 3 points.")
            Exit Sub
        End If

        IsDrawing = False
        SnappedPoint = Nothing
        IsMouseDown = False
        CurrentMousePos = Point.Empty

        Dim minX = PolygonPoints.Min(Function(p) p.X)
        Dim minY = PolygonPoints.Min(Function(p) p.Y)
        Dim maxX = PolygonPoints.Max(Function(p) p.X)
        Dim maxY = PolygonPoints.Max(Function(p) p.Y)
        ' Example: points spanning (10,20) to (60,90) give Position 10, 20 and Size 50, 70.
        Dim width = maxX - minX
        Dim height = maxY - minY

        Dim sb As New StringBuilder()
        sb.AppendLine("{")
        sb.AppendLine("  ""Boxes"": [")
        sb.AppendLine("  {")
        sb.AppendLine($"    ""Position"": ""{minX}, {minY}"",")
        sb.AppendLine($"    ""Size"": ""{width}, {height}"",")
        sb.AppendLine($"    ""Text"": ""{PolygonText}"",")
        sb.AppendLine($"    ""Color"": ""{PolygonColor.Name}"",")
        sb.AppendLine("    ""TextAlign"": 1,")
        sb.AppendLine($"    ""Shape"": {PolygonShape},")
        sb.AppendLine($"    ""CornerRadius"": {CornerRadius},")
        sb.AppendLine("    ""PolygonPoints"": [")
        ' Points are written in absolute form coordinates, not relative to Position.
        For i = 0 To PolygonPoints.Count - 1
            Dim p = PolygonPoints(i)
            Dim comma = If(i < PolygonPoints.Count - 1, ",", "")
            sb.AppendLine($"      ""{p.X}, {p.Y}""{comma}")
        Next
        ' The first point is appended after the array has been written, so this changes only the
        ' on-screen list and not the copied text.
        If PolygonPoints(0) <> PolygonPoints(PolygonPoints.Count - 1) Then
            PolygonPoints.Add(PolygonPoints(0))
        End If
        sb.AppendLine("    ],")
        sb.AppendLine("    ""ImageData"": null,")
        sb.AppendLine($"    ""Rect"": ""{minX}, {minY}, {width}, {height}""")
        sb.AppendLine("  }],")
        sb.AppendLine("  ""Labels"": [],")
        sb.AppendLine("  ""Connections"": []")
        sb.AppendLine("}")

        Clipboard.SetText(sb.ToString())
        ' With drawing off and SnappedPoint cleared, this repaint shows the outline without the
        ' preview.
        Me.Invalidate()
    End Sub
End Class
