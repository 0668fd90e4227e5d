' Defines the data model of a flowchart: boxes, connections between boxes, free-text labels,
' document metadata and a SaveState bundle, with JsonIgnore keeping computed members out of
' Newtonsoft JSON. A connection keeps both direct box references and the boxes' list indices.
' After loading, RestoreReferences uses those indices to rebind the references, so the box list
' must keep the order it had when each connection was built. Images are held as Base64 strings and
' decoded into a fresh Image on every read.
Imports System.Drawing
Public Class FlowchartData
    Public Property Meta As Metadata
    Public Property Boxes As List(Of Box)
    Public Property Connections As List(Of Connection)
    Public Property Labels As List(Of LabelItem)
End Class

Public Class Metadata
    Public Property Comment As String
    Public Property Version As String
    Public Property BgImg As String
    Public Property LastPanX As Integer
    Public Property LastPanY As Integer
    Public Property Fwidth As Integer
    Public Property Fheight As Integer
End Class

Public Class Box
    Property Position As Point
    Property Size As Size
    Property Text As String
    Property Color As Color
    Property TextAlign As StringAlignment = StringAlignment.Center
    Property Shape As ShapeType = ShapeType.Rectangle
    Property CornerRadius As Integer = 10
    ''' <summary>
    ''' Nothing or an empty list means GetPolygonPoints falls back to a hexagon derived from the
    ''' box's bounds.
    ''' </summary>
    Property PolygonPoints As List(Of Point) = Nothing
    Property ImageData As String
    <Newtonsoft.Json.JsonIgnore>
    ReadOnly Property HasImage As Boolean
        Get
            Return Not String.IsNullOrEmpty(ImageData)
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore>
    ReadOnly Property Image As Image
        Get
            If Not HasImage Then
                Return Nothing
            End If
            ' Invalid Base64 throws here. Each read returns a new Image, which the caller owns and
            ' must dispose.
            Dim bytes As Byte() = Convert.FromBase64String(ImageData)
            ' The image reads from its stream for as long as it lives, so the stream stays open.
            Return System.Drawing.Image.FromStream(New System.IO.MemoryStream(bytes))
        End Get
    End Property
    ' Parameterless constructor for deserialization
    Sub New()
    End Sub

    Public Sub New(pos As Point, txt As String, Optional clr As Color = Nothing)
        Position = pos
        ' New boxes start at 100x60 regardless of text length.
        Size = New Size(100, 60)
        Text = txt
        ' An omitted color arrives as the default Color value, which selects the shared default
        ' color.
        If clr = Nothing Then
            Color = GraphicsHelper.DefaultColor
        Else
            Color = clr
        End If
    End Sub

    Sub New(pos As Point, size As Size, [text] As String, shape As ShapeType)
        Me.Position = pos
        Me.Size = size
        Me.Text = [text]
        Me.Shape = shape
        Me.Color = GraphicsHelper.DefaultColor
    End Sub
    Public ReadOnly Property Rect As Rectangle
        Get
            Return New Rectangle(Position, Size)
        End Get
    End Property
    Public Function Contains(pt As Point) As Boolean
        Return Rect.Contains(pt)
    End Function
    ' Returns the center of the box
    Public Function GetCenter() As Point
        ' Uses integer division, so odd sizes round down. For example, Position (10,20) with Size
        ' (101,60) gives (60,50).
        Return New Point(Position.X + Size.Width \ 2, Position.Y + Size.Height \ 2)
    End Function
    Public Function GetPolygonPoints() As List(Of Point)
        ' Returns the stored list itself rather than a copy, so edits by callers change the box.
        If PolygonPoints IsNot Nothing AndAlso PolygonPoints.Count > 0 Then
            Return PolygonPoints
        End If

        Dim rect As Rectangle = Me.Rect
        Dim centerX As Integer = rect.Left + rect.Width \ 2
        Dim centerY As Integer = rect.Top + rect.Height \ 2
        ' The radius uses the smaller side, so the hexagon fits the shorter dimension. For a
        ' 100x60 box at (0,0), the center is (50,30) and the radius is 30. At i=0 the angle is
        ' -30°, which gives the vertex (76,15).
        Dim radius As Integer = Math.Min(rect.Width, rect.Height) \ 2

        Dim points As New List(Of Point)

        For i As Integer = 0 To 5
            ' The angles step by 60° starting at -30°, putting the vertices at 90° and 270°
            ' straight below and above the center.
            Dim angle As Double = (Math.PI / 3 * i) - (Math.PI / 6)
            Dim x As Integer = CInt(centerX + radius * Math.Cos(angle))
            Dim y As Integer = CInt(centerY + radius * Math.Sin(angle))
            points.Add(New Point(x, y))
        Next

        Return points
    End Function
    ''' <summary>
    ''' Only the stored points move. Position is left unchanged, so the caller must shift it too or
    ''' the outline drifts from the bounds.
    ''' </summary>
    Public Sub OffsetPolygon(dx As Integer, dy As Integer)
        If PolygonPoints Is Nothing OrElse PolygonPoints.Count = 0 Then
            Return
        End If

        For i As Integer = 0 To PolygonPoints.Count - 1
            PolygonPoints(i) = New Point(PolygonPoints(i).X + dx, PolygonPoints(i).Y + dy)
        Next
    End Sub
    Public Sub ScalePolygon(newRect As Rectangle)
        If PolygonPoints Is Nothing OrElse PolygonPoints.Count = 0 Then
            Return
        End If

        Dim oldRect As Rectangle = Me.Rect
        ' Returns early on a zero-size box to avoid dividing by zero.
        If oldRect.Width = 0 OrElse oldRect.Height = 0 Then
            Return
        End If

        ' Step 1: Compute scale factors
        Dim scaleX As Double = newRect.Width / oldRect.Width
        Dim scaleY As Double = newRect.Height / oldRect.Height

        ' Step 2: Compute old and new centers
        Dim oldCenter As Point = Me.GetCenter()
        ' Each point keeps its offset from the center, scaled per axis. For example, old bounds
        ' (0,0,100,60) resized to (0,0,200,60) give scaleX 2, so point (76,15) has offset (26,-15)
        ' and moves to (152,15).
        Dim newCenter As New Point(newRect.Left + newRect.Width \ 2, newRect.Top + newRect.Height \ 2)

        ' Step 3: Recalculate each polygon point
        For i As Integer = 0 To PolygonPoints.Count - 1
            Dim relX As Double = PolygonPoints(i).X - oldCenter.X
            Dim relY As Double = PolygonPoints(i).Y - oldCenter.Y

            PolygonPoints(i) = New Point(
                CInt(newCenter.X + relX * scaleX),
                CInt(newCenter.Y + relY * scaleY)
            )
        Next

        ' Step 4: Update bounds
        Me.Position = newRect.Location
        ' The bounds change only after the loop because GetCenter reads them. Updating them first
        ' would make the old center equal the new one.
        Me.Size = newRect.Size
    End Sub

End Class
''' <summary>
''' From and To are public fields alongside the index fields, which let the references be rebuilt
''' after reloading.
''' </summary>
Public Class Connection
    Public From As Box
    Public [To] As Box
    Property Color As Color = Color.Black
    Property Style As ConnectorStyle = ConnectorStyle.Straight
    Property Thickness As Single = 2
    Public FromIndex As Integer
    Public ToIndex As Integer
    Public Sub New()
    End Sub
    Public Sub New(f As Box, t As Box, boxList As List(Of Box))
        From = f
        [To] = t
        ' IndexOf returns -1 when the box is not in the list.
        FromIndex = boxList.IndexOf(f)
        ToIndex = boxList.IndexOf(t)
    End Sub
    ''' <summary>
    ''' Indices outside the list, including -1, leave From or To unchanged, which after
    ''' deserialization may still be Nothing.
    ''' </summary>
    Public Sub RestoreReferences(boxList As List(Of Box))
        ' Called after loading to restore object references
        If FromIndex >= 0 AndAlso FromIndex < boxList.Count Then
            From = boxList(FromIndex)
        End If

        If ToIndex >= 0 AndAlso ToIndex < boxList.Count Then
            [To] = boxList(ToIndex)
        End If
    End Sub
End Class
Public Class LabelItem
    Property Position As Point
    Property Text As String
    Property FontSize As Single = 12
    Sub New()
    End Sub

    Public Sub New(pos As Point, txt As String)
        Position = pos
        Text = txt
    End Sub
    ' Optional helper
    Public Function GetRect(g As Graphics) As Rectangle
        ' A font is created and disposed on every measurement, sized by FontSize in points.
        Using f As New Font("Segoe UI Emoji", FontSize)
            Dim sz = g.MeasureString(Me.Text, f)
            Return New Rectangle(Me.Position, sz.ToSize())
        End Using
    End Function
    Public Function ContainsPoint(pt As Point, g As Graphics) As Boolean
        Return GetRect(g).Contains(pt)
    End Function
    ''' <summary>
    ''' The label's rectangle on the canvas, measured without a form's Graphics.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property Bounds As Rectangle?
        Get
            ' A throwaway 1x1 bitmap supplies a Graphics to measure with. Each read allocates and
            ' disposes one.
            Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
                Return GetRect(g)
            End Using
        End Get
    End Property
    Public Function Contains(pt As Point) As Boolean
        ' Bounds always returns a value, so reading Value cannot fail on an empty nullable.
        Return Bounds.Value.Contains(pt)
    End Function

End Class
Public Class SaveState
    Property Boxes As List(Of Box)
    Property Connections As List(Of Connection)
    Property Labels As List(Of LabelItem)
    Property ImageData As String
    Sub New()
    End Sub

    ''' <summary>
    ''' Stores the given lists directly, not copies, so later edits to those lists show up in this
    ''' state.
    ''' </summary>
    Sub New(b As List(Of Box),
            c As List(Of Connection),
            l As List(Of LabelItem))
        Boxes = b : Connections = c : Labels = l
    End Sub
    <Newtonsoft.Json.JsonIgnore>
    ReadOnly Property HasImage As Boolean
        Get
            Return Not String.IsNullOrEmpty(ImageData)
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore>
    ReadOnly Property Image As Image
        Get
            ' Works like Box.Image: every read decodes a new Image that the caller must dispose.
            If Not HasImage Then
                Return Nothing
            End If
            Dim bytes As Byte() = Convert.FromBase64String(ImageData)
            ' The image reads from its stream for as long as it lives, so the stream stays open.
            Return System.Drawing.Image.FromStream(New System.IO.MemoryStream(bytes))
        End Get
    End Property
End Class
