' Shape kinds for boxes and drawing styles for connectors between them.
Option Strict On
Option Explicit On

Public Enum ShapeType
    Rectangle
    Circle
    Diamond
    RoundedRectangle
    Polygon
End Enum

Public Enum ConnectorStyle
    Straight
    Curved
    Orthogonal
    ArrowOnly
    StraightNoArrow
End Enum
