Option Strict Off
Option Explicit On
''' <summary>
''' The vertices of the current shape, numbered from 1, with the shape's box and part count.
''' </summary>
Public Class Vertices
    ''' <summary>
    ''' Vertex n, counting from 1, is stored at index n-1. Item and Count read this list only when
    ''' ReadMode is not fast read.
    ''' </summary>
    Private mCol As New List(Of Vertice)

    ''' <summary>
    ''' Raised only when PartNo is 1 or more. InsertBefore arrives as DBNull for an appended vertex;
    ''' otherwise it is the number the new vertex now has.
    ''' </summary>
    Public Event VerticeAdded(ByVal PartNo As Short, ByVal PartType As Short, ByVal VerticeNo As Short, ByVal InsertBefore As Object)
    ''' <summary>
    ''' OutVertice is ByRef so that a handler can fill, or replace, the blank vertex that Item
    ''' passes in.
    ''' </summary>
    Public Event VerticeRead(ByVal VerticeNumber As Integer, ByRef OutVertice As Vertice)

    Public Enum crpPartType As Integer
        shpTriangleStrip = ShapeFiles.ePartType.shpTriangleStrip
        shpTriangleFan = ShapeFiles.ePartType.shpTriangleFan
        shpOuterRing = ShapeFiles.ePartType.shpOuterRing
        shpInnerRing = ShapeFiles.ePartType.shpInnerRing
        shpFirstRing = ShapeFiles.ePartType.shpFirstRing
        shpRing = ShapeFiles.ePartType.shpRing
    End Enum

    ''' <summary>
    ''' Adds a vertex to part PartNo (parts from 1, in order; 0 for a point). A missing Measure is
    ''' DBNull, a missing Z is 0; InsertBefore, a vertex number, puts it before that vertex.
    ''' </summary>
    Public Function AddVertice(ByVal X As Double, ByVal Y As Double, Optional ByVal PartNo As Short = 1, Optional ByVal Measure As Object = Nothing, Optional ByVal Z As Double = 0, Optional ByVal PartType As crpPartType = crpPartType.shpTriangleStrip, Optional ByVal InsertBefore As Object = Nothing) As Vertice
        Dim NewVertice As New Vertice
        Dim VerticeNo As Integer

        NewVertice.X_Cord = X
        NewVertice.Y_Cord = Y
        NewVertice.Z_Cord = Z
        ' Without a Measure, the vertex keeps its default measure, which the measure-range update
        ' below tests with IsDBNull.
        If Measure IsNot Nothing Then NewVertice.Measure = Measure
        NewVertice.PartNo = PartNo
        NewVertice.PartType = PartType

        ' The first vertex seeds the box and later ones widen it. A vertex given no Z counts as Z
        ' 0, so 2D vertices pull zMin and zMax towards 0. Example: (3,5) then (1,7) gives x 1..3
        ' and y 5..7.
        If mCol.Count = 0 Then
            xMin = X : xMax = X
            yMin = Y : yMax = Y
            zMin = Z : zMax = Z
        Else
            xMin = Min(xMin, X) : xMax = Max(xMax, X)
            yMin = Min(yMin, Y) : yMax = Max(yMax, Y)
            zMin = Min(zMin, Z) : zMax = Max(zMax, Z)
        End If
        ' mMin and mMax stay DBNull until a measured vertex arrives. Measures 5 then 3 give mMin 3
        ' and mMax 5, and unmeasured vertices leave both alone.
        If Not IsDBNull(NewVertice.Measure) Then
            mMin = If(IsDBNull(mMin), Measure, Min(mMin, Measure))
            mMax = If(IsDBNull(mMax), Measure, Max(mMax, Measure))
        End If
        ' NoOfParts is the highest part number seen, not a count of distinct parts. Point vertices
        ' (PartNo 0) never raise it.
        If PartNo > NoOfParts Then NoOfParts = PartNo

        If InsertBefore Is Nothing Then
            mCol.Add(NewVertice)
            VerticeNo = mCol.Count
            InsertBefore = System.DBNull.Value
        Else
            ' InsertBefore must lie from 1 to Count+1. With 3 vertices and InsertBefore 2, the new
            ' vertex becomes number 2, and the old vertices 2 and 3 become 3 and 4.
            VerticeNo = InsertBefore
            mCol.Insert(VerticeNo - 1, NewVertice)
        End If

        If PartNo >= 1 Then RaiseEvent VerticeAdded(PartNo, PartType, VerticeNo, InsertBefore)
        AddVertice = NewVertice
    End Function

    ''' <summary>
    ''' In fast read the vertex is decoded on request through VerticeRead.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Vertice
        Get
            ' Each read builds a fresh Vertice that only a VerticeRead handler fills. Changes to
            ' it are not kept, and with no handler it stays blank.
            If ReadMode = ShapeFiles.eReadMode.FastRead Then
                Item = New Vertice
                RaiseEvent VerticeRead(Index, Item)
            Else
                Item = mCol(Index - 1)
            End If
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            If ReadMode = ShapeFiles.eReadMode.FastRead Then
                Count = NoOfPoints
            Else
                Count = mCol.Count
            End If
        End Get
    End Property

    Public Property ReadMode As Integer
    Public Property NoOfPoints As Integer
    Public Property NoOfParts As Short
    Public Property xMin As Double
    Public Property xMax As Double
    Public Property yMin As Double
    Public Property yMax As Double
    Public Property zMin As Double
    Public Property zMax As Double
    ''' <summary>
    ''' An Object, so that DBNull can mean that no vertex has a measure yet.
    ''' </summary>
    Public Property mMin As Object = System.DBNull.Value
    Public Property mMax As Object = System.DBNull.Value
End Class
