Option Strict Off
Option Explicit On
''' <summary>
''' Holds one part of a shape: Begins and Ends are the numbers of its first and last vertex, since
''' FindbyCoord walks the segments between them. The part also keeps its extents, its measure range
''' (DBNull until set), area, centroid, perimeter, direction and hole flag.
''' </summary>
Public Class Part
    Public Property Begins As Integer
    Public Property Ends As Integer
    Public Property PartType As Short
    Public Property MBRXMin As Double
    Public Property MBRXMax As Double
    Public Property MBRYMin As Double
    Public Property MBRYMax As Double
    Public Property zMin As Double
    Public Property zMax As Double
    Public Property MeasureMin As Object = System.DBNull.Value
    Public Property MeasureMax As Object = System.DBNull.Value
    Public Property Area As Double
    Public Property CentroidX As Double
    Public Property CentroidY As Double
    Public Property Perimeter As Double
    Public Property Direction As ShapeFiles.eDirection
    Public Property IsHole As Boolean
End Class
