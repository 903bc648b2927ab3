Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO

Partial Public Class ShapeFiles

    ''' <summary>
    ''' Set to 0 whenever ReadShapeRecord rejects a record through CloseFiles; nothing else in this
    ''' file changes it.
    ''' </summary>
    Private mvarCurrentRecord As Integer
    ''' <summary>
    ''' The system's decimal separator; numeric fields from the table are rewritten only when it is
    ''' not '.'.
    ''' </summary>
    Private mvarsysDelimiter As String
    ''' <summary>
    ''' When True, date fields are read as yyyymmdd; when False, as ddmmyyyy, with the day in
    ''' characters 1-2, the month in 3-4 and the year in the last 4.
    ''' </summary>
    Private mvarYYYYMMDD As Boolean

    ''' <summary>
    ''' Held as Object so each can be DBNull.Value when a record has no such value, for example a
    ''' point or null shape.
    ''' </summary>
    Private mvarShapeArea As Object
    Private mvarCentroidX As Object
    Private mvarCentroidY As Object
    Private mvarPerimeter As Object
    ''' <summary>
    ''' Scratch bounds for the part being read; the hole test reuses them for the box around all
    ''' parts.
    ''' </summary>
    Private mvarPartXMin As Double
    Private mvarPartXMax As Double
    Private mvarPartYMin As Double
    Private mvarPartYMax As Double
    ''' <summary>
    ''' Shape bounds; ReadShapeRecord resets them to 0 before each read, so a rejected or null
    ''' record leaves zeros.
    ''' </summary>
    Private mvarShapeXMin As Double
    Private mvarShapeXMax As Double
    Private mvarShapeYMin As Double
    Private mvarShapeYMax As Double
    Private mvarShapeZMin As Double
    Private mvarShapeZMax As Double
    ''' <summary>
    ''' Object, so that DBNull.Value can mark a record without measures.
    ''' </summary>
    Private mvarShapeMMin As Object
    Private mvarShapeMMax As Object

    ''' <summary>
    ''' Receives the vertices read by ReadShapeRecord unless the read mode is FastRead; the shape's
    ''' counts and bounds are copied into it at the end of each read.
    ''' </summary>
    Private WithEvents mvarVertices As Vertices

    ''' <summary>
    ''' Reads the 1-based record Record of the .shp file into mvarVertices and mvarParts and
    ''' computes bounds, area, perimeter and centroids. The index gives the record's offset in
    ''' 16-bit words, big-endian, while offsets inside the content are little-endian and relative to
    ''' mvarVerticeData(0), where the shape type sits. A malformed record jumps to CloseFiles; a
    ''' null shape returns once the outputs are reset.
    ''' </summary>
    Private Sub ReadShapeRecord(ByVal Record As Integer)

        Dim ShapeFileStream As FileStream
        Dim ShapeIndexStream As FileStream
        Dim FilePosition As Integer
        Dim VerticeContent As Integer
        Dim ContentLength As Integer
        Dim xOld As Double
        Dim yOld As Double
        Dim xCord1 As Double
        Dim yCord1 As Double
        Dim xCord2 As Double
        Dim yCord2 As Double
        Dim Area As Double
        Dim Index As Integer
        Dim bytes(3) As Byte
        Dim M As Double
        Dim aPart As Part
        Dim PartIndex As Integer
        Dim PartCounter As Short

        ShapeFileStream = File.Open(mvarShapeFile, FileMode.Open, FileAccess.Read)
        ShapeIndexStream = File.Open(mvarShapeIndex, FileMode.Open, FileAccess.Read)

        ' Every output is reset first, so a rejected or null record reports no area, centroid,
        ' perimeter or measure, and zero counts and bounds.
        mvarShapeArea = System.DBNull.Value
        mvarCentroidX = System.DBNull.Value
        mvarCentroidY = System.DBNull.Value
        mvarPerimeter = System.DBNull.Value
        mvarNoOfParts = 0
        mvarNoOfPoints = 0
        mvarShapeXMin = 0
        mvarShapeYMin = 0
        mvarShapeXMax = 0
        mvarShapeYMax = 0
        mvarShapeZMin = 0
        mvarShapeZMax = 0
        mvarShapeMMin = System.DBNull.Value
        mvarShapeMMax = System.DBNull.Value

        ' Each index entry is 8 bytes after the 100-byte header, its first 4 bytes the big-endian
        ' offset in words. Doubling gives bytes, and +4 skips the record number to reach the
        ' content length. Example: Record 3 is read at 116, and an offset of 150 words gives 304.
        ' Record 1 always starts at 100, so 104 needs no index.
        If Record > 1 Then
            PartIndex = 100 + ((Record - 1) * 8)
            ShapeIndexStream.Seek(PartIndex, SeekOrigin.Begin)
            ShapeIndexStream.Read(bytes, 0, 4)
            Array.Reverse(bytes)
            FilePosition = (BitConverter.ToInt32(bytes, 0) * 2) + 4
        Else
            FilePosition = 104
        End If
        ShapeIndexStream.Close()
        VerticeContent = ShapeFileStream.Seek(FilePosition, SeekOrigin.Begin)
        If VerticeContent = 0 Then
            GoTo CloseFiles
        End If
        ShapeFileStream.Read(bytes, 0, 4)
        Array.Reverse(bytes)
        ' The length is big-endian, hence the reverse. It counts 16-bit words of content only,
        ' without the 8-byte record header.
        ContentLength = BitConverter.ToInt32(bytes, 0)

        If ContentLength = 0 Then GoTo CloseFiles
        ' The product is widened to Long so a huge length cannot overflow; a negative length or
        ' one reaching past the end of the file drops the record.
        If ContentLength < 0 OrElse CLng(ContentLength) * 2 > ShapeFileStream.Length - ShapeFileStream.Position Then GoTo CloseFiles
        ' The whole content is loaded once, and every later offset indexes this buffer, with the
        ' shape type at 0.
        ReDim mvarVerticeData(ContentLength * 2 - 1)

        ShapeFileStream.Read(mvarVerticeData, 0, (ContentLength * 2))
        mvarRecordShapeType = BitConverter.ToInt32(mvarVerticeData, 0)

        ShapeFileStream.Close()

        ' A null shape keeps the reset outputs and returns without updating mvarVertices or the
        ' part data.
        If mvarRecordShapeType = eShapeType.shpNull Then Exit Sub

        ' FastRead is passed on to mvarVertices; no vertices are added in that mode, but bounds,
        ' counts, areas and centroids are still computed.
        If mvarReadmode = eReadMode.FastRead Then mvarVertices.ReadMode = eReadMode.FastRead

        ' For points these two doubles are the coordinates themselves; for every other type they
        ' are the box minimum.
        mvarShapeXMin = BitConverter.ToDouble(mvarVerticeData, 4)
        mvarShapeYMin = BitConverter.ToDouble(mvarVerticeData, 12)

        Select Case mvarRecordShapeType

            ' Point content is the type, then X at 4 and Y at 12; PointM adds M at 20, and PointZ
            ' adds Z at 20 and M at 28.
            Case eShapeType.shpPoint

                mvarShapeXMax = mvarShapeXMin
                mvarShapeYMax = mvarShapeYMin

                If mvarReadmode <> eReadMode.FastRead Then
                    mvarVertices.AddVertice(mvarShapeXMax, mvarShapeYMax, 0, Nothing, Nothing, ArcViewShapeFileDLL.Vertices.crpPartType.shpTriangleStrip, Nothing)
                End If

                mvarNoOfPoints = 1

            Case eShapeType.shpPointM

                mvarShapeMMin = BitConverter.ToDouble(mvarVerticeData, 20)
                mvarShapeXMax = mvarShapeXMin
                mvarShapeYMax = mvarShapeYMin
                mvarShapeMMax = mvarShapeMMin

                If mvarReadmode <> eReadMode.FastRead Then
                    ' In the shapefile format, measures at or below -1e38 here mean no data, so
                    ' Nothing is passed instead.
                    mvarVertices.AddVertice(mvarShapeXMax, mvarShapeYMax, 0, If(mvarShapeMMin > -1.0E+38, mvarShapeMMin, Nothing), Nothing, ArcViewShapeFileDLL.Vertices.crpPartType.shpTriangleStrip, Nothing)
                End If

                mvarNoOfPoints = 1

            Case eShapeType.shpPointZ

                mvarShapeZMin = BitConverter.ToDouble(mvarVerticeData, 20)
                ' A PointZ record may end after Z; its measure is then no data.
                mvarShapeMMin = If(ContentLength * 2 > 28, BitConverter.ToDouble(mvarVerticeData, 28), -1.1E+38)
                mvarShapeXMax = mvarShapeXMin
                mvarShapeYMax = mvarShapeYMin
                mvarShapeMMax = mvarShapeMMin
                mvarShapeZMax = mvarShapeZMin

                If mvarReadmode <> eReadMode.FastRead Then
                    mvarVertices.AddVertice(mvarShapeXMin, mvarShapeYMin, 0, If(mvarShapeMMin > -1.0E+38, mvarShapeMMin, Nothing), mvarShapeZMin, ArcViewShapeFileDLL.Vertices.crpPartType.shpTriangleStrip, Nothing)
                End If

                mvarNoOfPoints = 1

            ' MultiPoint content is the type, the box up to 36, the point count at 36, and 16-byte
            ' X,Y pairs from 40. The optional Z and M blocks follow, each a min, a max and one
            ' double per point.
            Case eShapeType.shpMultiPoint, eShapeType.shpMultiPointZ, eShapeType.shpMultiPointM

                mvarShapeXMax = BitConverter.ToDouble(mvarVerticeData, 20)
                mvarShapeYMax = BitConverter.ToDouble(mvarVerticeData, 28)
                mvarNoOfPoints = BitConverter.ToInt32(mvarVerticeData, 36)

                ' The count must fit the content, at 16 bytes a point after the 40-byte prefix.
                ' Example: 56 content bytes allow (56 - 40) / 16 = 1 point, so a count of 2 is
                ' rejected.
                If mvarNoOfPoints < 0 OrElse CLng(mvarNoOfPoints) * 16 > CLng(ContentLength) * 2 - 40 Then
                    mvarNoOfPoints = 0
                    GoTo CloseFiles
                End If

                VerticeContent = 40

                ' FilePosition is reused as the 1-based point number, the same number the Z and M
                ' loops pass to mvarVertices.Item.
                For FilePosition = 1 To mvarNoOfPoints
                    xCord2 = BitConverter.ToDouble(mvarVerticeData, VerticeContent)
                    yCord2 = BitConverter.ToDouble(mvarVerticeData, VerticeContent + 8)
                    If mvarReadmode <> eReadMode.FastRead Then
                        mvarVertices.AddVertice(xCord2, yCord2, FilePosition, Nothing, Nothing, ArcViewShapeFileDLL.Vertices.crpPartType.shpTriangleStrip, Nothing)
                    End If
                    VerticeContent = VerticeContent + 16
                Next

                If mvarShapeType = eShapeType.shpMultiPointZ Then

                    mvarShapeZMin = BitConverter.ToDouble(mvarVerticeData, VerticeContent)
                    mvarShapeZMax = BitConverter.ToDouble(mvarVerticeData, VerticeContent + 8)
                    VerticeContent = VerticeContent + 16

                    If mvarReadmode <> eReadMode.FastRead Then
                        For FilePosition = 1 To mvarNoOfPoints
                            M = BitConverter.ToDouble(mvarVerticeData, VerticeContent)
                            mvarVertices.Item(FilePosition).Z_Cord = M
                            VerticeContent = VerticeContent + 8
                        Next
                    Else
                        ' In FastRead the Z values are skipped by moving the offset one double per
                        ' point, which keeps it aligned for the M block.
                        VerticeContent = VerticeContent + (mvarNoOfPoints * 8)
                    End If

                End If

                If mvarShapeType = eShapeType.shpMultiPointZ Or mvarShapeType = eShapeType.shpMultiPointM Then

                    ' The M block is optional, so it is read only when bytes remain after the
                    ' points and any Z block.
                    If (ContentLength * 2) > VerticeContent Then

                        mvarShapeMMin = BitConverter.ToDouble(mvarVerticeData, VerticeContent)
                        mvarShapeMMax = BitConverter.ToDouble(mvarVerticeData, VerticeContent + 8)
                        VerticeContent = VerticeContent + 16

                        If mvarReadmode <> eReadMode.FastRead Then
                            For FilePosition = 1 To mvarNoOfPoints
                                M = BitConverter.ToDouble(mvarVerticeData, VerticeContent)
                                If M > -1.0E+38 Then
                                    mvarVertices.Item(FilePosition).Measure = M
                                End If
                                VerticeContent = VerticeContent + 8
                            Next
                        Else
                            VerticeContent = VerticeContent + (mvarNoOfPoints * 8)
                        End If

                    End If
                End If

            ' Poly and MultiPatch content is the type, the box up to 36, the part count at 36 and
            ' the point count at 40. One Int32 start index per part follows from 44, then the
            ' MultiPatch part types, then the points, then the optional Z and M blocks.
            Case eShapeType.shpPolyLine, eShapeType.shpPolygon, eShapeType.shpPolyLineZ, eShapeType.shpPolygonZ, eShapeType.shpPolyLineM, eShapeType.shpPolygonM, eShapeType.shpMultiPatch

                mvarShapeXMax = BitConverter.ToDouble(mvarVerticeData, 20)
                mvarShapeYMax = BitConverter.ToDouble(mvarVerticeData, 28)

                mvarNoOfParts = BitConverter.ToInt32(mvarVerticeData, 36)
                mvarNoOfPoints = BitConverter.ToInt32(mvarVerticeData, 40)

                ' Each part needs 4 bytes and each point 16 after the 44-byte prefix, summed as
                ' Long so large counts cannot overflow. A negative count or one too large for the
                ' content drops the record.
                If mvarNoOfParts < 0 OrElse mvarNoOfPoints < 0 OrElse CLng(mvarNoOfParts) * 4 + CLng(mvarNoOfPoints) * 16 > CLng(ContentLength) * 2 - 44 Then
                    mvarNoOfParts = 0
                    mvarNoOfPoints = 0
                    GoTo CloseFiles
                End If

                VerticeContent = 44

                For PartIndex = 1 To mvarNoOfParts
                    ' Part starts are 0-based. Index + 1 is the 1-based number of this part's
                    ' first vertex, and Index itself is the 1-based number of the previous part's
                    ' last vertex. Example: starts 0 and 5 with 9 points give parts 1-5 and 6-9.
                    Index = BitConverter.ToInt32(mvarVerticeData, VerticeContent)
                    aPart = mvarParts.Add(Index + 1)
                    If PartIndex > 1 Then
                        mvarParts.Item(PartIndex - 1).Ends = Index
                    End If
                    VerticeContent = VerticeContent + 4
                Next

                ' After the loop PartIndex is one past the last part, so this closes the last part
                ' at the point count.
                mvarParts.Item(PartIndex - 1).Ends = mvarNoOfPoints

                ' MultiPatch stores one Int32 part type per part right after the start indices,
                ' and these must be consumed before the points.
                If mvarShapeType = eShapeType.shpMultiPatch Then

                    For PartIndex = 1 To mvarNoOfParts
                        Index = BitConverter.ToInt32(mvarVerticeData, VerticeContent)
                        VerticeContent = VerticeContent + 4
                        mvarParts.Item(PartIndex).PartType = Index
                    Next
                End If

                ' Sized 0 to mvarNoOfParts so parts index from 1; element 0 stays unused.
                Dim Area2(mvarNoOfParts) As Double
                Dim Ymean2(mvarNoOfParts) As Double
                Dim Xmean2(mvarNoOfParts) As Double
                Dim Distance(mvarNoOfParts) As Double
                Dim TempXMean As Double
                Dim TempYMean As Double
                Dim TempTotalArea As Double

                TempXMean = 0
                TempYMean = 0
                TempTotalArea = 0
                ' Starts at 0 rather than DBNull so the CDbl sum below works.
                mvarPerimeter = 0

                For PartIndex = 1 To mvarNoOfParts

                    ' A part's first vertex opens its bounding box and starts its first edge.
                    xOld = BitConverter.ToDouble(mvarVerticeData, VerticeContent)
                    yOld = BitConverter.ToDouble(mvarVerticeData, VerticeContent + 8)
                    VerticeContent = VerticeContent + 16

                    mvarPartXMin = xOld
                    mvarPartXMax = xOld
                    mvarPartYMin = yOld
                    mvarPartYMax = yOld
                    If mvarReadmode <> eReadMode.FastRead Then
                        mvarVertices.AddVertice(xOld, yOld, CShort(PartIndex), Nothing, Nothing, mvarParts.Item(PartIndex).PartType, Nothing)
                    End If
                    aPart = mvarParts.Item(PartIndex)

                    If mvarShapeType = eShapeType.shpMultiPatch Then
                        mvarVertices.Item(aPart.Begins).PartType = aPart.PartType
                    End If

                    Area2(PartIndex) = 0

                    ' Vertices are stored part after part, so the running offset always points at
                    ' vertex Index. Each pass adds one edge from (xOld, yOld).
                    For Index = aPart.Begins + 1 To aPart.Ends
                        xCord2 = BitConverter.ToDouble(mvarVerticeData, VerticeContent)
                        yCord2 = BitConverter.ToDouble(mvarVerticeData, VerticeContent + 8)
                        If mvarReadmode <> eReadMode.FastRead Then
                            mvarVertices.AddVertice(xCord2, yCord2, CShort(PartIndex), Nothing, Nothing, mvarParts.Item(PartIndex).PartType, Nothing)
                        End If
                        VerticeContent = VerticeContent + 16

                        mvarPartXMin = Min(mvarPartXMin, xCord2)
                        mvarPartYMin = Min(mvarPartYMin, yCord2)
                        mvarPartXMax = Max(mvarPartXMax, xCord2)
                        mvarPartYMax = Max(mvarPartYMax, yCord2)

                        ' Shoelace term, the cross product of consecutive vertices. Summed over a
                        ' closed ring it gives twice the signed area, positive for anticlockwise
                        ' order.
                        Area = (xOld * yCord2) - (xCord2 * yOld)

                        Area2(PartIndex) = Area2(PartIndex) + Area

                        ' Centroid sums, each divided later by 6 times the signed area.
                        Xmean2(PartIndex) = Xmean2(PartIndex) + ((xOld + xCord2) * Area)
                        Ymean2(PartIndex) = Ymean2(PartIndex) + ((yOld + yCord2) * Area)

                        TempXMean = TempXMean + ((xOld + xCord2) * Area)
                        TempYMean = TempYMean + ((yOld + yCord2) * Area)

                        TempTotalArea = TempTotalArea + (Area)

                        ' Edge length, kept per part in Distance and over all parts in
                        ' mvarPerimeter.
                        Distance(PartIndex) = Distance(PartIndex) + (Math.Sqrt((xOld - xCord2) ^ 2 + (yCord2 - yOld) ^ 2))

                        mvarPerimeter = CDbl(mvarPerimeter) + (Math.Sqrt((xOld - xCord2) ^ 2 + (yCord2 - yOld) ^ 2))
                        xOld = xCord2
                        yOld = yCord2

                        If mvarShapeType = eShapeType.shpMultiPatch Then
                            If mvarReadmode <> eReadMode.FastRead Then
                                mvarVertices.Item(Index).PartType = aPart.PartType
                            End If
                        End If

                    Next Index
                    aPart.MBRXMax = mvarPartXMax
                    aPart.MBRXMin = mvarPartXMin
                    aPart.MBRYMax = mvarPartYMax
                    aPart.MBRYMin = mvarPartYMin
                    ' Negated so clockwise rings, which the shapefile format uses for outer rings,
                    ' get a positive area and anticlockwise holes a negative one. Example: the
                    ' square (0,0),(0,1),(1,1),(1,0),(0,0) sums to -2, so its Area is 1, and its
                    ' centroid sums of -3 give -3 / (6 * -1) = 0.5 for both X and Y.
                    aPart.Area = Area2(PartIndex) * 0.5 * -1
                    ' Signed part areas add up, so a hole's negative area is taken off the shape's
                    ' area.
                    If IsDBNull(mvarShapeArea) Then
                        mvarShapeArea = Area2(PartIndex) * 0.5 * -1
                    Else
                        mvarShapeArea = mvarShapeArea + (Area2(PartIndex) * 0.5 * -1)
                    End If
                    ' A ring with zero signed area, such as a line walked out and back, would
                    ' divide by zero, so its centroid is left unset.
                    If Area2(PartIndex) <> 0 Then
                        aPart.CentroidX = Xmean2(PartIndex) / (6 * (Area2(PartIndex) * 0.5))
                        aPart.CentroidY = Ymean2(PartIndex) / (6 * (Area2(PartIndex) * 0.5))
                    End If
                    aPart.Perimeter = Distance(PartIndex)
                    ' A positive sum means anticlockwise order, which is taken as a hole.
                    If Area2(PartIndex) > 0 Then
                        aPart.Direction = eDirection.ANTICLOCKWISE
                        aPart.IsHole = True
                    Else
                        aPart.Direction = eDirection.Clockwise
                        aPart.IsHole = False
                    End If

                    ' A lone part is never a hole, whatever its direction.
                    If mvarNoOfParts = 1 Then
                        aPart.IsHole = False
                    End If
                    aPart = Nothing

                Next PartIndex

                ' TempTotalArea becomes the signed area of all parts together, and the shape
                ' centroid is the area-weighted mean over all edges.
                TempTotalArea = TempTotalArea / 2
                ' The shape centroid is set only when all three sums are nonzero, so a shape
                ' centred exactly on an axis keeps DBNull.
                If TempXMean <> 0 And TempTotalArea <> 0 And TempYMean <> 0 Then
                    mvarCentroidX = TempXMean / (6 * TempTotalArea)
                    mvarCentroidY = TempYMean / (6 * TempTotalArea)
                End If

                ' Polylines report their length through mvarPerimeter but no area.
                If mvarRecordShapeType = eShapeType.shpPolyLine Or mvarRecordShapeType = eShapeType.shpPolyLineM Or mvarRecordShapeType = eShapeType.shpPolyLineZ Then
                    mvarShapeArea = System.DBNull.Value
                End If

                ' The Z block is Z min, Z max, then one double per point. xOld and yOld are reused
                ' here as each part's running Z min and max.
                If mvarRecordShapeType = eShapeType.shpPolyLineZ Or mvarRecordShapeType = eShapeType.shpPolygonZ Or mvarRecordShapeType = eShapeType.shpMultiPatch Then
                    mvarShapeZMin = BitConverter.ToDouble(mvarVerticeData, VerticeContent)
                    mvarShapeZMax = BitConverter.ToDouble(mvarVerticeData, VerticeContent + 8)
                    VerticeContent = VerticeContent + 16
                    ' PartCounter tracks the part that owns vertex Index and moves on when Index
                    ' reaches that part's Ends.
                    PartCounter = 1
                    For Index = 1 To mvarNoOfPoints
                        M = BitConverter.ToDouble(mvarVerticeData, VerticeContent)

                        If mvarReadmode <> eReadMode.FastRead Then
                            mvarVertices.Item(Index).Z_Cord = M
                        End If

                        VerticeContent = VerticeContent + 8

                        aPart = mvarParts.Item(PartCounter)
                        If aPart.Begins = Index Then
                            xOld = M
                            yOld = M
                        Else

                            xOld = Min(xOld, M)
                            yOld = Max(yOld, M)
                        End If

                        If aPart.Ends = Index Then
                            aPart.zMin = xOld
                            aPart.zMax = yOld
                            PartCounter = PartCounter + 1
                        End If
                        aPart = Nothing
                    Next
                End If

                ' M values are optional even for Z types, so they are read only when bytes remain
                ' in the content.
                If VerticeContent < (ContentLength * 2) Then
                    If mvarRecordShapeType = eShapeType.shpPolyLineM Or mvarRecordShapeType = eShapeType.shpPolygonM Or mvarRecordShapeType = eShapeType.shpPolyLineZ Or mvarRecordShapeType = eShapeType.shpPolygonZ Or mvarRecordShapeType = eShapeType.shpMultiPatch Then

                        mvarShapeMMin = BitConverter.ToDouble(mvarVerticeData, VerticeContent)
                        mvarShapeMMax = BitConverter.ToDouble(mvarVerticeData, VerticeContent + 8)
                        VerticeContent = VerticeContent + 16
                        PartCounter = 1

                        For Index = 1 To mvarNoOfPoints

                            M = BitConverter.ToDouble(mvarVerticeData, VerticeContent)

                            If mvarReadmode <> eReadMode.FastRead Then
                                If M > -1.0E+38 Then
                                    mvarVertices.Item(Index).Measure = M

                                End If
                            End If

                            VerticeContent = VerticeContent + 8

                            aPart = mvarParts.Item(PartCounter)

                            If aPart.Begins = Index Then
                                xOld = M
                                yOld = M
                            Else
                                xOld = Min(xOld, M)
                                yOld = Max(yOld, M)
                            End If

                            If aPart.Ends = Index Then
                                ' A part whose range is no data keeps its measure bounds unset.
                                If xOld > -1.0E+38 Then aPart.MeasureMin = xOld
                                If yOld > -1.0E+38 Then aPart.MeasureMax = yOld
                                PartCounter = PartCounter + 1
                            End If
                            aPart = Nothing
                        Next
                    End If

                End If

        End Select

        ' The vertex collection gets the shape's counts and bounds. An M bound that means no data
        ' becomes DBNull, and a DBNull bound leaves the earlier .mMin or .mMax as it was.
        With mvarVertices
            .NoOfPoints = mvarNoOfPoints
            .NoOfParts = CShort(mvarNoOfParts)
            .xMin = mvarShapeXMin
            .yMin = mvarShapeYMin
            .zMin = mvarShapeZMin
            If Not IsDBNull(mvarShapeMMin) Then
                If mvarShapeMMin > -1.0E+38 Then
                    .mMin = mvarShapeMMin

                Else
                    .mMin = System.DBNull.Value
                End If

            End If

            .xMax = mvarShapeXMax
            .yMax = mvarShapeYMax
            .zMax = mvarShapeZMax
            If Not IsDBNull(mvarShapeMMax) Then
                If mvarShapeMMax > -1.0E+38 Then
                    .mMax = mvarShapeMMax
                Else
                    .mMax = System.DBNull.Value
                End If

            End If

        End With

        ' With exactly one part, that part's box and its Z and M ranges are copied from the
        ' shape's values.
        If mvarParts.Count = 1 Then

            aPart = mvarParts.Item(1)

            With aPart
                .Ends = mvarNoOfPoints
                .MBRXMin = mvarVertices.xMin
                .MBRXMax = mvarVertices.xMax
                .MBRYMin = mvarVertices.yMin
                .MBRYMax = mvarVertices.yMax
                .zMin = mvarVertices.zMin
                .zMax = mvarVertices.zMax
                .MeasureMin = mvarVertices.mMin
                .MeasureMax = mvarVertices.mMax
            End With


            aPart = Nothing

        End If


        ' The hole test runs only when mvarTestForHole is set and there are several parts. It
        ' first picks the part to test against, then checks whether each part flagged as a hole
        ' lies inside it.
        If (mvarTestForHole = True) AndAlso (mvarNoOfParts > 1) Then

            Dim sCrossovers As Double

            aPart = mvarParts.Item(1)

            mvarPartXMin = aPart.MBRXMin
            mvarPartXMax = aPart.MBRXMax
            mvarPartYMin = aPart.MBRYMin
            mvarPartYMax = aPart.MBRYMax
            ' PartCounter ends as the last part that widened the combined box on any side.
            ' Example: if part 1 spans X 0 to 10 and part 2 spans X -1 to 5, part 2 is picked.
            PartCounter = 1

            For PartIndex = 2 To mvarNoOfParts
                aPart = mvarParts.Item(PartIndex)

                If mvarPartXMin > aPart.MBRXMin Then

                    mvarPartXMin = aPart.MBRXMin
                    PartCounter = CShort(PartIndex)

                End If

                If mvarPartYMin > aPart.MBRYMin Then

                    mvarPartYMin = aPart.MBRYMin
                    PartCounter = CShort(PartIndex)

                End If

                If mvarPartXMax < aPart.MBRXMax Then

                    mvarPartXMax = aPart.MBRXMax
                    PartCounter = CShort(PartIndex)

                End If

                If mvarPartYMax < aPart.MBRYMax Then

                    mvarPartYMax = aPart.MBRYMax
                    PartCounter = CShort(PartIndex)

                End If

            Next PartIndex

            aPart = Nothing

            For PartIndex = 1 To mvarNoOfParts
                sCrossovers = 0
                aPart = mvarParts.Item(PartIndex)

                'Test each part to see that any point around it's boundary does not lie outside the outer
                'boundaries set by other parts - the simplest means of doing this is to draw a line
                'from the point to any point outside the boundary of the shape
                'and check to see how many times our line crosses a line from the outer feature.
                'If it crosses an even number of boundaries it is in fact outside the outer feature
                'This alogorithm does not deal with situations where, eg an inner part is a small spear shape, one
                'point on the boundary of which touches the outer part, with the rest of the inner part outside

                If aPart.IsHole Then

                    ' The test point is the first vertex on the right side of the part's box. The
                    ' exact comparison works because MBRXMax was taken from these same
                    ' coordinates.
                    For Index = aPart.Begins To aPart.Ends

                        If mvarVertices.Item(Index).X_Cord = aPart.MBRXMax Then
                            xCord1 = mvarVertices.Item(Index).X_Cord
                            yCord1 = mvarVertices.Item(Index).Y_Cord
                            Exit For
                        End If
                    Next Index

                    ' The walk follows each edge of the chosen part, starting from its first
                    ' vertex.
                    xOld = mvarVertices.Item(mvarParts.Item(PartCounter).Begins).X_Cord
                    yOld = mvarVertices.Item(mvarParts.Item(PartCounter).Begins).Y_Cord

                    For Index = mvarParts.Item(PartCounter).Begins + 1 To mvarParts.Item(PartCounter).Ends
                        With mvarVertices.Item(Index)
                            xCord2 = .X_Cord
                            yCord2 = .Y_Cord
                        End With
                        ' Edges whose end vertex shares X or Y with the test point are passed
                        ' over, and zero-length edges are not tested; both still move the edge
                        ' start on.
                        If xCord1 = xCord2 Then GoTo DoNothing
                        If yCord1 = yCord2 Then GoTo DoNothing
                        If (xOld <> xCord2) Or (yOld <> yCord2) Then
                            ' FindCrossover's result decides whether this edge counts as one
                            ' crossing.
                            If FindCrossover(xCord1, yCord1, xOld, yOld, xCord2, yCord2, Nothing) Then sCrossovers = sCrossovers + 1
                        End If
DoNothing:
                        xOld = xCord2
                        yOld = yCord2
                    Next Index


                    ' An even count, zero included, means the part lies outside the chosen part,
                    ' so it stops being a hole. Its negative area is then taken back out of the
                    ' shape area: a 10 outer ring with a -2 hole gave 8, and 8 - (-2) gives 10.
                    If sCrossovers Mod 2 = 0 Or sCrossovers = 0 Then

                        If aPart.IsHole Then mvarShapeArea = mvarShapeArea - aPart.Area
                        aPart.IsHole = False
                    Else
                        If aPart.IsHole = False Then mvarShapeArea = mvarShapeArea + aPart.Area
                    End If

                End If

                aPart = Nothing
            Next

        End If

        If mvarReadmode = eReadMode.FastRead Then
            mvarVertices.NoOfPoints = mvarNoOfPoints
        End If
        ' Marks the loaded vertices as matching the file.
        mvarVerticeChange = False

        Exit Sub

' Every rejected record ends here, where the shape stream is closed and mvarCurrentRecord is set
' to 0.
CloseFiles:
        ShapeFileStream.Close()
        mvarCurrentRecord = 0
    End Sub

    ''' <summary>
    ''' Loads the 1-based record RecordNumber of the .dbf table into mvarShapeFields, converting
    ''' each fixed-width text field by its type. ReadDBFHeader must have set the lengths and fields
    ''' first.
    ''' </summary>
    Private Sub ReadDBFRecord(ByVal RecordNumber As Integer)

        Dim FilePosition As Integer
        Dim dbfStream As FileStream
        Dim InstanceWord As String
        Dim FieldIndex As Short
        Dim TempContent As String
        Dim TestDate As Short
        Dim year As String
        Dim bytes() As Byte

        ' Records follow the header back to back. Example: a 97-byte header with 21-byte records
        ' puts record 3 at 97 + 21 * 2 = 139.
        FilePosition = dbfHeaderLength + (dbfRecordlength * (RecordNumber - 1))

        dbfStream = File.Open(mvarShapeDBF, FileMode.Open, FileAccess.Read)

        ReDim bytes(dbfRecordlength - 1)

        dbfStream.Seek(FilePosition, SeekOrigin.Begin)
        dbfStream.Read(bytes, 0, dbfRecordlength)
        dbfStream.Close()
        ' All-blank fields below are not assigned, so they keep what Clear left.
        mvarShapeFields.Clear()

        ' Byte 0 is the deletion flag, '*' for a deleted record.
        If bytes(0) = 42 Then
            mvarShapeFields.isDeleted = True
        Else
            mvarShapeFields.isDeleted = False
        End If

        ' Field data starts after the flag byte, and each field takes exactly FieldSize bytes, in
        ' header order.
        FilePosition = 1
        For FieldIndex = 1 To mvarFieldCount

            With mvarShapeFields.Item(FieldIndex)
                Dim tempBytes(.FieldSize - 1) As Byte
                Buffer.BlockCopy(bytes, FilePosition, tempBytes, 0, .FieldSize)

                TempContent = ByteArrayToString(tempBytes)

                If VB.Trim(TempContent) <> vbNullString Then

                    Select Case .FieldType

                        Case eFieldType.shpText

                            ' Text keeps its leading spaces and loses only the trailing padding.
                            .Value = VB.RTrim(TempContent)

                        ' Val reads only '.', so the locale's separator goes back to '.' for it.
                        Case eFieldType.shpNumeric

                            ' The table's delimiter is swapped for the system one, which the next
                            ' line turns into '.'. With ',' for both, "3,5" becomes "3.5".
                            If mvarsysDelimiter <> "." Then TempContent = VB.Replace(TempContent, mvardbfDelimiter, mvarsysDelimiter)
                            .Value = Val(VB.Replace(TempContent, mvarsysDelimiter, "."))

                        Case eFieldType.shpFloat

                            If mvarsysDelimiter <> "." Then TempContent = VB.Replace(TempContent, mvardbfDelimiter, mvarsysDelimiter)
                            If InStr(UCase$(TempContent), "E") > 0 Then
                                ' The exponent is split off and applied separately: "1.5E+03"
                                ' gives TestDate 3 and a mantissa of 1.5, so 1500.
                                TestDate = CShort(Val(VB.Right$(TempContent, Len(TempContent) - InStr(UCase$(TempContent), "E"))))
                                TempContent = VB.Left$(TempContent, InStr(UCase$(TempContent), "E") - 1)
                                If mvarsysDelimiter <> "." Then TempContent = VB.Replace(TempContent, mvardbfDelimiter, mvarsysDelimiter)
                                .Value = Val(VB.Replace(TempContent, mvarsysDelimiter, ".")) * (10 ^ TestDate)
                            Else
                                .Value = Val(VB.Replace(TempContent, mvarsysDelimiter, "."))
                            End If

                        Case eFieldType.shpBoolean

                            ' InStr looks for the field text inside "YyTt", so a one-character Y,
                            ' y, T or t gives True.
                            If VB.InStr("YyTt", TempContent) > 0 Then
                                .Value = True
                            Else
                                .Value = False
                            End If

                        Case eFieldType.shpDate 'Dates are almost universally stored in the DBF file as yyyymmdd

                            ' Both layouts are rebuilt as "day Month year" text before CDate; for
                            ' example, 19730415 read as yyyymmdd gives "15 April 1973". A month
                            ' outside 1 to 12 leaves the raw digits for CDate.
                            If Val(TempContent) > 0 Then
                                If Not mvarYYYYMMDD Then
                                    InstanceWord = VB.Left$(TempContent, 2) & " "
                                    TestDate = CShort(Val(Mid$(TempContent, 3, 2)))
                                    year = VB.Right$(TempContent, 4)
                                Else
                                    InstanceWord = VB.Right$(TempContent, 2) & " "
                                    TestDate = CShort(Val(Mid$(TempContent, 5, 2)))
                                    year = VB.Left$(TempContent, 4)
                                End If

                                Select Case TestDate
                                    Case 1 : TempContent = InstanceWord & "January " & year
                                    Case 2 : TempContent = InstanceWord & "February " & year
                                    Case 3 : TempContent = InstanceWord & "March " & year
                                    Case 4 : TempContent = InstanceWord & "April " & year
                                    Case 5 : TempContent = InstanceWord & "May " & year
                                    Case 6 : TempContent = InstanceWord & "June " & year
                                    Case 7 : TempContent = InstanceWord & "July " & year
                                    Case 8 : TempContent = InstanceWord & "August " & year
                                    Case 9 : TempContent = InstanceWord & "September " & year
                                    Case 10 : TempContent = InstanceWord & "October " & year
                                    Case 11 : TempContent = InstanceWord & "November " & year
                                    Case 12 : TempContent = InstanceWord & "December " & year
                                End Select
                                'This seems like an extra conversion, but if just put into CDate, 1973 is used as the date - don't know
                                'where  - or more interesting question, how to find out where, it gets it from

                                .Value = CDate(TempContent)
                            End If

                        Case eFieldType.shpMemo

                            ' The memo field's number is stored as a number; no memo text is read
                            ' here.
                            .Value = Val(TempContent)

                        Case Else

                            ' Other types, including unknown letters that ReadDBFHeader maps to 0,
                            ' keep the raw padded text.
                            .Value = TempContent

                    End Select

                End If
                FilePosition = FilePosition + .FieldSize
            End With
        Next
        ' Marks the loaded values as matching the file.
        mvarFieldChange = False

    End Sub

    ''' <summary>
    ''' Writes the values of mvarShapeFields as record RecordNumber of the table and raises the
    ''' header's record count to it. An empty value is written as blanks.
    ''' </summary>
    Private Sub WriteDBFRecord(ByVal RecordNumber As Integer)

        Dim dbfStream As FileStream
        Dim FieldIndex As Short
        Dim FilePosition As Integer
        Dim TempContent As String
        Dim bytes() As Byte
        Dim tempBytes() As Byte

        ReDim bytes(dbfRecordlength - 1)
        ' The deletion flag and every unused byte are blanks.
        Array.Fill(bytes, CByte(32))

        FilePosition = 1
        For FieldIndex = 1 To mvarFieldCount
            With mvarShapeFields.Item(FieldIndex)
                ' Null or missing values are written as blanks, which ReadDBFRecord reads back as
                ' empty.
                If IsDBNull(.Value) Or IsNothing(.Value) Then
                    TempContent = ""
                Else
                    Select Case .FieldType
                        Case eFieldType.shpDate
                            ' Dates are always written as yyyyMMdd, whatever mvarYYYYMMDD says for
                            ' reading.
                            TempContent = Format(CDate(.Value), "yyyyMMdd")
                        Case eFieldType.shpBoolean
                            TempContent = IIf(CBool(.Value), "T", "F")
                        Case eFieldType.shpNumeric, eFieldType.shpFloat, eFieldType.shpInteger, eFieldType.shpLong, eFieldType.shpSingle, eFieldType.shpDouble
                            ' Right-aligned, with FieldDecimal decimals after a '.'.
                            TempContent = CDbl(.Value).ToString("F" & .FieldDecimal, System.Globalization.CultureInfo.InvariantCulture)
                            ' Example: 3.14159 with FieldDecimal 2 and FieldSize 8 becomes "
                            ' 3.14".
                            TempContent = Space(.FieldSize - Len(TempContent)) & TempContent
                        Case Else
                            TempContent = .Value
                    End Select
                End If
                tempBytes = StrToByteArray(TempContent)
                ' Values longer than the field are cut at FieldSize, and shorter text keeps the
                ' blank fill on its right.
                Buffer.BlockCopy(tempBytes, 0, bytes, FilePosition, Min(tempBytes.Length, .FieldSize))
                FilePosition = FilePosition + .FieldSize
            End With
        Next

        ' The record offset is the same as in ReadDBFRecord, and the file is opened for this call
        ' only.
        dbfStream = File.Open(mvarShapeDBF, FileMode.Open, FileAccess.ReadWrite)
        dbfStream.Seek(dbfHeaderLength + (dbfRecordlength * (RecordNumber - 1)), SeekOrigin.Begin)
        dbfStream.Write(bytes, 0, dbfRecordlength)
        ' Header bytes 4 to 7 hold the record count, written in BitConverter's byte order.
        dbfStream.Seek(4, SeekOrigin.Begin)
        dbfStream.Write(BitConverter.GetBytes(RecordNumber), 0, 4)
        dbfStream.Close()

    End Sub

    ''' <summary>
    ''' Reads the table's header: its header and record lengths, its language byte and its field
    ''' definitions, into mvarShapeFields.
    ''' </summary>
    Private Sub ReadDBFHeader()

        Dim dbfStream As FileStream
        Dim bytes() As Byte
        Dim FilePosition As Integer
        Dim FieldName(10) As Byte
        Dim FieldType As eFieldType

        dbfStream = File.Open(mvarShapeDBF, FileMode.Open, FileAccess.Read)
        ReDim bytes(31)
        dbfStream.Read(bytes, 0, 32)
        ' The header and record lengths are 16-bit values at bytes 8 and 10, and byte 29 is the
        ' language driver id.
        dbfHeaderLength = BitConverter.ToInt16(bytes, 8)
        dbfRecordlength = BitConverter.ToInt16(bytes, 10)
        mvarLanguage = bytes(29)

        ' The whole header is read again so the field descriptors can be indexed by absolute
        ' offset.
        ReDim bytes(dbfHeaderLength - 1)
        dbfStream.Seek(0, SeekOrigin.Begin)
        dbfStream.Read(bytes, 0, dbfHeaderLength)
        dbfStream.Close()

        ' A 32-byte descriptor a field from byte 32 on, up to the 0x0D byte: the name in 11 bytes,
        ' the type letter at +11, the size at +16 and the decimals at +17.
        mvarShapeFields = New ShapeFields
        ' Stopping at dbfHeaderLength - 32 keeps each 32-byte descriptor inside the buffer.
        For FilePosition = 32 To dbfHeaderLength - 32 Step 32
            If bytes(FilePosition) = 13 Then Exit For
            ' FieldName is reused, with all 11 bytes overwritten on each pass.
            Buffer.BlockCopy(bytes, FilePosition, FieldName, 0, 11)
            Select Case Chr(bytes(FilePosition + 11))
                Case "C" : FieldType = eFieldType.shpText
                Case "N" : FieldType = eFieldType.shpNumeric
                Case "F" : FieldType = eFieldType.shpFloat
                Case "D" : FieldType = eFieldType.shpDate
                Case "L" : FieldType = eFieldType.shpBoolean
                Case "M" : FieldType = eFieldType.shpMemo
                Case Else : FieldType = 0
            End Select
            ' Size and decimals are single bytes, so a field is at most 255 bytes wide here.
            mvarShapeFields.Add(ByteArrayToString(FieldName), FieldType, bytes(FilePosition + 16), bytes(FilePosition + 17))
        Next
        ' mvarFieldCount bounds the field loops in ReadDBFRecord and WriteDBFRecord.
        mvarFieldCount = mvarShapeFields.Count
        ' The delimiter found for the language driver is what ReadDBFRecord swaps for
        ' mvarsysDelimiter in numbers.
        mvardbfDelimiter = SetDelimiter(mvarLanguage)

    End Sub

End Class
