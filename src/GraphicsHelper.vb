Option Strict On
Option Explicit On

Imports System.IO
Imports System.Configuration

Module GraphicsHelper

    ''' <summary>
    ''' Both settings are read once, when the module is first touched.
    ''' </summary>
    Public ReadOnly AppFontFamily As String = ConfigurationManager.AppSettings("MainFont")
    Public AppFontSize As Single = CSng(ConfigurationManager.AppSettings("FontSize"))
    Public DefaultColor As Color
    Public iconCache As New Dictionary(Of String, Image)

    ''' <summary>
    ''' Sets DefaultColor as a side effect. A missing, blank or unknown colour name gives LightBlue.
    ''' </summary>
    Function LoadDefaultColor() As Color
        Dim s As String = ConfigurationManager.AppSettings("DefaultColor")
        If Not String.IsNullOrWhiteSpace(s) Then
            DefaultColor = Color.FromName(s)
            If Not DefaultColor.IsKnownColor Then
                DefaultColor = Color.LightBlue
            End If
        Else
            DefaultColor = Color.LightBlue
        End If
        Return DefaultColor
    End Function

    ''' <summary>
    ''' Draws a connector between points, honoring style, dash and arrow.
    ''' </summary>
    Public Sub DrawConnector(
    g As Graphics,
    fromPoint As Point,
    toPoint As Point,
    style As ConnectorStyle,
    Optional color As Color = Nothing,
    Optional dashed As Boolean = False,
    Optional arrowed As Boolean = True,
    Optional thickness As Single = 2.0F,
    Optional zoomFactor As Single = 1.0F)

        ' An omitted color arrives as Color.Empty, so it becomes black.
        If color = Nothing Then color = Color.Black

        ' Compensate thickness when zoomed
        Dim effectiveThickness As Single = thickness / Math.Max(zoomFactor, 0.0001F)
        Using mainPen As New Pen(color, effectiveThickness)
            If dashed Then mainPen.DashStyle = Drawing2D.DashStyle.Dash

            If arrowed AndAlso style <> ConnectorStyle.StraightNoArrow Then
                ' The head scales with zoom and is clamped to 2..120. Zoom 0.1 gives 0.7, raised
                ' to 2, and zoom 20 gives 140, lowered to 120. Cap sizes are multiples of the pen
                ' width.
                Dim headW As Single = 7.0F * zoomFactor
                If headW < 2.0F Then headW = 2.0F
                If headW > 120.0F Then headW = 120.0F
                mainPen.CustomEndCap = New Drawing2D.AdjustableArrowCap(headW, headW, True)
            End If

            Select Case style
                Case ConnectorStyle.Straight
                    g.DrawLine(mainPen, fromPoint, toPoint)

                Case ConnectorStyle.Curved
                    Dim ctrl1 As Point = Point.Empty, ctrl2 As Point = Point.Empty
                    ComputeArcControlPoints(fromPoint, toPoint, ctrl1, ctrl2)
                    g.DrawBezier(mainPen, fromPoint, ctrl1, ctrl2, toPoint)

                Case ConnectorStyle.Orthogonal
                    ' Stepped path through the horizontal midpoint
                    Dim midX As Integer = (fromPoint.X + toPoint.X) \ 2
                    ' These two segments use a capless pen so the arrowhead appears only at the
                    ' final segment. That last segment gets a cap when the connector is arrowed.
                    Dim p1 As New Point(midX, fromPoint.Y)
                    Dim p2 As New Point(midX, toPoint.Y)
                    Using p As New Pen(color, effectiveThickness)
                        If dashed Then p.DashStyle = Drawing2D.DashStyle.Dash
                        g.DrawLine(p, fromPoint, p1)
                        g.DrawLine(p, p1, p2)
                    End Using
                    ' Reuse same pen config for last segment, with the arrow when arrowed
                    Using p2Pen As New Pen(color, effectiveThickness)
                        If dashed Then p2Pen.DashStyle = Drawing2D.DashStyle.Dash
                        Dim headW2 As Single = 7.0F * zoomFactor
                        If headW2 < 2.0F Then headW2 = 2.0F
                        If headW2 > 120.0F Then headW2 = 120.0F
                        If arrowed Then p2Pen.CustomEndCap = New Drawing2D.AdjustableArrowCap(headW2, headW2, True)
                        g.DrawLine(p2Pen, p2, toPoint)
                    End Using

                Case ConnectorStyle.ArrowOnly
                    ' Short tip arrow
                    ' Direction
                    Dim dx As Integer = toPoint.X - fromPoint.X
                    Dim dy As Integer = toPoint.Y - fromPoint.Y
                    Dim segLen As Double = Math.Sqrt(dx * dx + dy * dy)
                    If segLen = 0 Then Exit Sub
                    ' Tip length: 40% of length but capped
                    Dim tipLen As Double = Math.Min(20.0, segLen * 0.4)
                    ' Point back along the line
                    Dim tail As New Point(CInt(toPoint.X - dx * (tipLen / segLen)), CInt(toPoint.Y - dy * (tipLen / segLen)))
                    g.DrawLine(mainPen, tail, toPoint)

                Case ConnectorStyle.StraightNoArrow
                    Using p As New Pen(color, effectiveThickness)
                        If dashed Then p.DashStyle = Drawing2D.DashStyle.Dash
                        g.DrawLine(p, fromPoint, toPoint)
                    End Using
            End Select
        End Using
    End Sub

    Public Sub DrawArrow(g As Graphics, fromPoint As Point, toPoint As Point, Optional color As Color = Nothing, Optional dashed As Boolean = False, Optional curved As Boolean = False)
        ' Legacy API: delegate to unified drawer to ensure arrowheads always render
        Dim style As ConnectorStyle = If(curved, ConnectorStyle.Curved, ConnectorStyle.Straight)
        ' This call always uses thickness 2 and zoom 1.
        DrawConnector(g, fromPoint, toPoint, style, color, dashed, True, 2.0F, 1.0F)
    End Sub


    Public Enum ResizeDir
        None
        TopLeft
        TopRight
        BottomLeft
        BottomRight
    End Enum

    ''' <summary>
    ''' Returns intersection of line from box center to target point with box border.
    ''' </summary>
    Public Function GetBoxEdgePoint(box As Box, target As Point) As Point
        Try
            Dim r As Rectangle = box.Rect
            Dim C As Point = box.GetCenter()

            Dim dx As Integer = target.X - C.X
            Dim dy As Integer = target.Y - C.Y
            ' f scales the centre-to-target vector until its larger axis ratio reaches half the
            ' box. For example, a 100x50 box centred at (50,25) with target (150,25) gives f =
            ' 0.5/1 and the point (100,25). A target on the centre gives no direction, and the
            ' centre itself is returned.
            If dx = 0 AndAlso dy = 0 Then Return C
            Dim f As Double = 0.5 / Math.Max(Math.Abs(dx) / r.Width, Math.Abs(dy) / r.Height)
            Dim edgeX As Integer = CInt(C.X + dx * f)
            Dim edgeY As Integer = CInt(C.Y + dy * f)

            Return New Point(edgeX, edgeY)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "GetBoxEdgePoint", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    ''' <summary>
    ''' Returns the direction of resizing handle under the mouse click position (if any).
    ''' </summary>
    ''' <param name="box"></param>
    ''' <param name="mouse"></param>
    ''' <returns>ResizeDir value, if any</returns>
    Public Function GetResizeDirection(box As Box, mouse As Point) As ResizeDir
        Dim r As Rectangle = box.Rect
        ' A circle's handles sit on the corners of its bounding square, within 10 px of each
        ' corner point, rather than on the outline.
        If box.Shape = ShapeType.Circle Then
            ' For a circle, expect the selection box to be the bounding square
            Dim center As Point = New Point(r.Left + r.Width \ 2, r.Top + r.Height \ 2)
            ' Only the width is used, so a non-square rect places the lower handles by width, not
            ' by height.
            Dim radius As Double = r.Width / 2
            Dim tl As Point = New Point(CInt(center.X - radius), CInt(center.Y - radius))
            Dim tr As Point = New Point(CInt(center.X + radius), CInt(center.Y - radius))
            Dim bl As Point = New Point(CInt(center.X - radius), CInt(center.Y + radius))
            Dim br As Point = New Point(CInt(center.X + radius), CInt(center.Y + radius))
            Dim tol As Integer = 10
            Dim dist As Func(Of Point, Double) = Function(p) Math.Sqrt((mouse.X - p.X) ^ 2 + (mouse.Y - p.Y) ^ 2)
            If dist(tl) <= tol Then Return ResizeDir.TopLeft
            If dist(tr) <= tol Then Return ResizeDir.TopRight
            If dist(bl) <= tol Then Return ResizeDir.BottomLeft
            If dist(br) <= tol Then Return ResizeDir.BottomRight
            Return ResizeDir.None
        Else
            ' For other shapes, use a simple axis-aligned bounding box approach on the corners.
            Dim hRect As Rectangle
            hRect = New Rectangle(r.Left, r.Top, 10, 10)
            If hRect.Contains(mouse) Then Return ResizeDir.TopLeft
            hRect = New Rectangle(r.Right - 10, r.Top, 10, 10)
            If hRect.Contains(mouse) Then Return ResizeDir.TopRight
            hRect = New Rectangle(r.Left, r.Bottom - 10, 10, 10)
            If hRect.Contains(mouse) Then Return ResizeDir.BottomLeft
            hRect = New Rectangle(r.Right - 10, r.Bottom - 10, 10, 10)
            If hRect.Contains(mouse) Then Return ResizeDir.BottomRight
            Return ResizeDir.None
        End If
    End Function

    ' Helper, not exposed: checks if pt is within tolerance of cubic Bezier defined by p0,p1,p2,p3.
    Private Function IsPointNearBezier(pt As Point, p0 As Point, p1 As Point, p2 As Point, p3 As Point, Optional tolerance As Integer = 10) As Boolean
        ' The curve is sampled at 51 points, 0.02 apart in t, and squared distances are compared.
        ' Samples spaced wider than twice the tolerance can miss points between them.
        For i = 0 To 50
            Dim t As Double = i / 50.0
            Dim x = (1 - t) ^ 3 * p0.X + 3 * (1 - t) ^ 2 * t * p1.X + 3 * (1 - t) * t ^ 2 * p2.X + t ^ 3 * p3.X
            Dim y = (1 - t) ^ 3 * p0.Y + 3 * (1 - t) ^ 2 * t * p1.Y + 3 * (1 - t) * t ^ 2 * p2.Y + t ^ 3 * p3.Y
            If (pt.X - x) ^ 2 + (pt.Y - y) ^ 2 <= tolerance ^ 2 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns true if point p lies within <paramref name="tolerance"/> from segment p1-p2.
    ''' </summary>
    ''' <param name="p">Point to check</param>
    ''' <param name="p1">Segment first endpoint</param>
    ''' <param name="p2">Segment second endpoint</param>
    ''' <param name="tolerance">Largest distance that still counts as near</param>
    Public Function IsPointNearLine(p As Point, p1 As Point, p2 As Point, Optional tolerance As Integer = 5) As Boolean
        ' Vector math clamp projection
        Dim dx = p2.X - p1.X
        Dim dy = p2.Y - p1.Y
        Dim len2 = dx * dx + dy * dy
        ' A zero-length segment never reports a hit, even when p is on it.
        If len2 = 0 Then Return False
        Dim t = ((p.X - p1.X) * dx + (p.Y - p1.Y) * dy) / len2
        ' Points past either end are rejected even within tolerance, so there is no rounded cap
        ' around the endpoints.
        If t < 0 OrElse t > 1 Then Return False
        Dim projx = p1.X + t * dx
        Dim projy = p1.Y + t * dy
        Return Math.Sqrt((p.X - projx) ^ 2 + (p.Y - projy) ^ 2) <= tolerance
    End Function

    ''' <summary>
    ''' Returns true when mouse point is over the given connection with style-aware hit tolerance.
    ''' </summary>
    Public Function IsPointNearConnection(conn As Connection, pt As Point, fromPt As Point, toPt As Point) As Boolean
        ' This geometry must match DrawConnector: the same control points and the same midX split.
        ' Otherwise clicks miss the drawn line.
        Select Case conn.Style
            Case ConnectorStyle.Curved
                Dim ctrl1 As Point = Point.Empty, ctrl2 As Point = Point.Empty
                ComputeArcControlPoints(fromPt, toPt, ctrl1, ctrl2)
                Return IsPointNearBezier(pt, fromPt, ctrl1, ctrl2, toPt, 12)
            Case ConnectorStyle.Straight, ConnectorStyle.ArrowOnly, ConnectorStyle.StraightNoArrow
                Return IsPointNearLine(pt, fromPt, toPt, 8)
            Case ConnectorStyle.Orthogonal
                Dim midX As Integer = (fromPt.X + toPt.X) \ 2
                Dim p1 As New Point(midX, fromPt.Y)
                Dim p2 As New Point(midX, toPt.Y)
                Return IsPointNearLine(pt, fromPt, p1, 8) OrElse
                       IsPointNearLine(pt, p1, p2, 8) OrElse
                       IsPointNearLine(pt, p2, toPt, 8)
            Case Else
                Return False
        End Select
    End Function

    Public Function LoadIcon(fileName As String) As Image

        Dim iconPath As String = Path.Combine(Path.Combine(Application.StartupPath, "Icons"), fileName)

        If File.Exists(iconPath) Then
            ' The cache is keyed by full path and is never evicted. Cached images are shared
            ' between callers. A missing file returns Nothing and is not cached.
            If Not iconCache.ContainsKey(iconPath) Then
                Using iconObj As New Icon(iconPath)
                    ' ToBitmap copies the icon into a Bitmap, so the cached image stays usable
                    ' after iconObj is disposed.
                    iconCache(iconPath) = Icon.FromHandle(iconObj.Handle).ToBitmap()
                End Using
            End If
            Return iconCache(iconPath)
        End If

        Return Nothing

    End Function

    '===========================================================
    '  Smooth
    '===========================================================

    Public Function GetRoundedRectPath(rect As Rectangle, radius As Integer) As Drawing2D.GraphicsPath
        Dim roundedPath As New Drawing2D.GraphicsPath()

        ' The radius is limited to half the shorter side. For example, a 40x20 rect with radius 15
        ' uses 10.
        Dim r As Integer = Math.Min(radius, Math.Min(rect.Width, rect.Height) \ 2)
        ' A radius of 0, or a rect under 2 px thick, leaves no arc to draw: the corners are square.
        If r < 1 Then
            roundedPath.AddRectangle(rect)
            Return roundedPath
        End If

        ' The arcs run clockwise from top-left, so the figure closes correctly.
        roundedPath.AddArc(rect.Left, rect.Top, r * 2, r * 2, 180, 90)
        roundedPath.AddArc(rect.Right - r * 2, rect.Top, r * 2, r * 2, 270, 90)
        roundedPath.AddArc(rect.Right - r * 2, rect.Bottom - r * 2, r * 2, r * 2, 0, 90)
        roundedPath.AddArc(rect.Left, rect.Bottom - r * 2, r * 2, r * 2, 90, 90)
        roundedPath.CloseFigure()

        Return roundedPath
    End Function

    Public Sub ComputeArcControlPoints(fromPoint As Point, toPoint As Point, ByRef ctrl1 As Point, ByRef ctrl2 As Point)
        Dim dx As Integer = toPoint.X - fromPoint.X
        Dim dy As Integer = toPoint.Y - fromPoint.Y

        ' Midpoint
        Dim midX As Integer = (fromPoint.X + toPoint.X) \ 2
        Dim midY As Integer = (fromPoint.Y + toPoint.Y) \ 2

        ' Perpendicular direction (normalized approximately)
        Dim perpX As Integer = -dy
        ' (-dy, dx) bends the curve toward +Y when going left to right, so swapping the endpoints
        ' flips the bulge side.
        Dim perpY As Integer = dx
        Dim length As Double = Math.Sqrt(perpX * perpX + perpY * perpY)
        If length <> 0 Then
            perpX = CInt(perpX / length)
            perpY = CInt(perpY / length)
        End If

        ' Controls offset for a gentle drop (as percentage of total distance)
        Dim offset As Integer = CInt(Math.Sqrt(dx * dx + dy * dy) * 0.25) ' 25% of straight-line length

        ' Shift both control points outward from the midpoint to create the arc
        ctrl1 = New Point(midX + perpX * offset, midY + perpY * offset)
        ' Both control points are equal, so the curve peaks at 75% of the offset. A 100 px chord
        ' has a 25 px offset and bulges about 19 px.
        ctrl2 = ctrl1
    End Sub

    Public Sub OpenSelectedFile(dgv As DataGridView)
        If dgv.CurrentRow IsNot Nothing Then
            ' The grid must have a column named FullPath.
            Dim filePath As String = dgv.CurrentRow.Cells("FullPath").Value.ToString()
            Try
                Dim startInfo As New ProcessStartInfo(filePath)
                startInfo.UseShellExecute = True ' Let Windows choose default program
                Process.Start(startInfo)
            Catch ex As Exception
                MessageBox.Show("Unable to open file: " & ex.Message, "OpenSelectedFile Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Try
        End If
    End Sub

    Public Function HasStandardMouse() As Boolean
        If Not SystemInformation.MousePresent Then Return False
        Dim buttons As Integer = SystemInformation.MouseButtons
        Dim wheel As Boolean = SystemInformation.MouseWheelPresent
        ' Minimum: left, right, middle + wheel
        If buttons > 2 AndAlso wheel Then
            Return True
        Else
            Return False
        End If
    End Function

End Module
