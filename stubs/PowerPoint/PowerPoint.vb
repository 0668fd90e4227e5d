' STAND-IN for Microsoft PowerPoint's automation object, for machines without PowerPoint.
' FloThot's Send to Power Point calls CreateObject("PowerPoint.Application"); under Mono that
' makes this class when PowerPoint.dll lies beside FloThot.exe. It holds only the members the
' export calls, keeps what it is given and prints one line per shape and per text, colour or
' line setting, so a run shows what the program sent. It draws nothing.
Imports System.Runtime.InteropServices

<ProgId("PowerPoint.Application")>
Public Class Application
    Private shown As Integer

    ''' <summary>
    ''' PowerPoint raises an error when its application window is hidden by setting Visible to
    ''' false; this stub stores and prints any value.
    ''' </summary>
    Public Property Visible As Integer
        Get
            Return shown
        End Get
        Set(value As Integer)
            shown = value
            Console.WriteLine("Visible = " & value)
        End Set
    End Property

    Public ReadOnly Property Presentations As New Presentations()
End Class

Public Class Presentations
    Public ReadOnly Items As New List(Of Presentation)()

    ''' <summary>
    ''' PowerPoint's Presentations.Add takes an optional WithWindow argument; this stub takes none,
    ''' so a call passing one fails here.
    ''' </summary>
    Public Function Add() As Presentation
        Dim p As New Presentation()
        Items.Add(p)
        Console.WriteLine("Presentations.Add")
        Return p
    End Function
End Class

Public Class Presentation
    Public ReadOnly Property Slides As New Slides()
End Class

Public Class Slides
    Public ReadOnly Items As New List(Of Slide)()

    Public Function Add(index As Integer, layout As Integer) As Slide
        Dim s As New Slide()
        Items.Insert(index - 1, s)
        Console.WriteLine("Slides.Add index=" & index & " layout=" & layout)
        Return s
    End Function
End Class

Public Class Slide
    Public ReadOnly Property Shapes As New Shapes()
End Class

Public Class Shapes
    Public ReadOnly Items As New List(Of Shape)()

    Private Function Keep(kind As String, details As String) As Shape
        Dim s As New Shape(kind & " " & (Items.Count + 1))
        Items.Add(s)
        Console.WriteLine(s.Name & ": " & details)
        Return s
    End Function

    Public Function AddShape(type As Integer, left As Single, top As Single, width As Single, height As Single) As Shape
        Return Keep("AddShape", $"type={type} left={left} top={top} width={width} height={height}")
    End Function

    Public Function AddLine(beginX As Single, beginY As Single, endX As Single, endY As Single) As Shape
        Return Keep("AddLine", $"from={beginX},{beginY} to={endX},{endY}")
    End Function

    Public Function AddTextbox(orientation As Integer, left As Single, top As Single, width As Single, height As Single) As Shape
        Return Keep("AddTextbox", $"orientation={orientation} left={left} top={top} width={width} height={height}")
    End Function

    Public Function AddPolyline(points As Single(,)) As Shape
        Dim pts As New List(Of String)()
        For i As Integer = 0 To points.GetLength(0) - 1
            pts.Add(points(i, 0) & "," & points(i, 1))
        Next
        Return Keep("AddPolyline", "points=" & String.Join(" ", pts))
    End Function

    ''' <summary>
    ''' linkToFile and saveWithDocument are ignored and the file is never opened, so a missing or
    ''' unreadable picture is only printed here, where PowerPoint would raise an error.
    ''' </summary>
    Public Function AddPicture(fileName As String, linkToFile As Integer, saveWithDocument As Integer, left As Single, top As Single, width As Single, height As Single) As Shape
        Return Keep("AddPicture", $"file={fileName} left={left} top={top} width={width} height={height}")
    End Function
End Class

Public Class Shape
    Public ReadOnly Name As String
    Public ReadOnly Property TextFrame As TextFrame
    Public ReadOnly Property Fill As FillFormat
    Public ReadOnly Property Line As LineFormat

    Public Sub New(name As String)
        Me.Name = name
        TextFrame = New TextFrame(name)
        Fill = New FillFormat(name)
        Line = New LineFormat(name)
    End Sub
End Class

Public Class TextFrame
    Public ReadOnly Property TextRange As TextRange

    Public Sub New(owner As String)
        TextRange = New TextRange(owner)
    End Sub
End Class

Public Class TextRange
    Private ReadOnly owner As String
    Private value As String
    Public ReadOnly Property Font As Font

    Public Sub New(owner As String)
        Me.owner = owner
        Font = New Font(owner)
    End Sub

    Public Property Text As String
        Get
            Return value
        End Get
        Set(v As String)
            value = v
            Console.WriteLine(owner & " text: " & v)
        End Set
    End Property
End Class

Public Class Font
    Private ReadOnly owner As String
    Private points As Single

    Public Sub New(owner As String)
        Me.owner = owner
    End Sub

    Public Property Size As Single
        Get
            Return points
        End Get
        Set(v As Single)
            points = v
            Console.WriteLine(owner & " font size: " & v)
        End Set
    End Property
End Class

Public Class FillFormat
    Public ReadOnly Property ForeColor As ColorFormat

    Public Sub New(owner As String)
        ForeColor = New ColorFormat(owner & " fill")
    End Sub
End Class

Public Class LineFormat
    Private ReadOnly owner As String
    Private lineWeight As Single
    Private arrowhead As Integer
    Public ReadOnly Property ForeColor As ColorFormat

    Public Sub New(owner As String)
        Me.owner = owner
        ForeColor = New ColorFormat(owner & " line")
    End Sub

    Public Property Weight As Single
        Get
            Return lineWeight
        End Get
        Set(v As Single)
            lineWeight = v
            Console.WriteLine(owner & " line weight: " & v)
        End Set
    End Property

    Public Property EndArrowheadStyle As Integer
        Get
            Return arrowhead
        End Get
        Set(v As Integer)
            arrowhead = v
            Console.WriteLine(owner & " end arrowhead: " & v)
        End Set
    End Property
End Class

Public Class ColorFormat
    Private ReadOnly owner As String
    Private bgr As Integer

    Public Sub New(owner As String)
        Me.owner = owner
    End Sub

    ' PowerPoint's colour value: red + green * 256 + blue * 65536.
    Public Property RGB As Integer
        Get
            Return bgr
        End Get
        Set(v As Integer)
            bgr = v
            Console.WriteLine(owner & " colour: " & v)
        End Set
    End Property
End Class
