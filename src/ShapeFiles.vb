Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class ShapeFiles
    ''' <summary>
    ''' Raw bytes of the current record's content. Offset 0 holds the 4-byte shape type, and
    ''' VerticeRead computes every coordinate offset from this start.
    ''' </summary>
    Private mvarVerticeData() As Byte 'local copy
    Private mvarParts As Parts 'local copy
    Private mvarShapeType As eShapeType 'local copy
    ''' <summary>
    ''' Type read from the current record. VerticeRead picks the byte layout by this value, while
    ''' the Z and M reads test mvarShapeType, the file's type.
    ''' </summary>
    Private mvarRecordShapeType As eShapeType 'local copy
    Private mvarTestForHole As Boolean 'local copy
    Private mvarRetainData As Boolean 'local copy
    Private mvarInternationalData As Boolean 'local copy
    Private mvarReadmode As eReadMode 'local copy
    Private mvardbfDelimiter As String 'local copy
    ''' <summary>
    ''' Part and point counts of the current record. Every offset in VerticeRead past the part index
    ''' array depends on them, so they must describe the bytes now in mvarVerticeData.
    ''' </summary>
    Private mvarNoOfParts As Integer
    Private mvarNoOfPoints As Integer

    Private mvarNoMatch As Boolean

    Private mvarFindXY As Boolean

    ''' <summary>
    ''' Keeps Parts in step with Vertices as each vertex is added. A part number past the current
    ''' count adds a new part and passes it the vertex number; that part's Ends and PartType are
    ''' then updated from the event.
    ''' </summary>
    Private Sub mvarVertices_VerticeAdded(ByVal PartNo As Short, ByVal PartType As Short, ByVal VerticeNo As Short, ByVal InsertBefore As Object) Handles mvarVertices.VerticeAdded
        If PartNo > mvarParts.Count Then
            mvarParts.Add(VerticeNo)
        End If

        ' Ends only grows. A zero Ends counts as unset and takes VerticeNo; otherwise a larger
        ' vertex number extends the part, so adding vertices 1, 2 and 3 to part 1 leaves Ends at
        ' 3.
        If mvarParts.Item(PartNo).Ends > 0 Then
            If mvarParts.Item(PartNo).Ends < VerticeNo Then
                mvarParts.Item(PartNo).Ends = VerticeNo
            End If
        Else
            mvarParts.Item(PartNo).Ends = VerticeNo
        End If
        mvarParts.Item(PartNo).PartType = PartType

        ' A non-DBNull InsertBefore means the vertex went into the middle of the list. This part
        ' grows by one, and each later part shifts both bounds by one, so a part 2 spanning 5 to 8
        ' becomes 6 to 9.
        If Not IsDBNull(InsertBefore) Then
            mvarParts.Item(PartNo).Ends = mvarParts.Item(PartNo).Ends + 1
            Dim intLoop2 As Short
            For intLoop2 = PartNo + 1 To mvarParts.Count
                mvarParts.Item(intLoop2).Begins = mvarParts.Item(intLoop2).Begins + 1
                mvarParts.Item(intLoop2).Ends = mvarParts.Item(intLoop2).Ends + 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Answers a request from Vertices for one 1-based vertex by decoding it from mvarVerticeData
    ''' at offsets worked out from the record layout. When the layout gives nothing, coordinates
    ''' stay 0, the measure DBNull, the part 1 and the part type triangle strip.
    ''' </summary>
    Private Sub mvarVertices_VerticeRead(ByVal VerticeNumber As Integer, ByRef OutVertice As ArcViewShapeFileDLL.Vertice) Handles mvarVertices.VerticeRead
        Dim intStartByte As Integer
        Dim intLoop As Short
        Dim dblMeasure As Double
        Dim objMeasure As Object
        Dim intPartType As ePartType
        Dim intPartNo As Short
        Dim dblX_Cord As Double
        Dim dblY_Cord As Double
        Dim dblZ_Cord As Double


        dblX_Cord = 0
        dblY_Cord = 0
        dblZ_Cord = 0

        objMeasure = System.DBNull.Value
        dblMeasure = 0

        intPartType = ePartType.shpTriangleStrip

        intPartNo = 1

        Select Case mvarRecordShapeType
            Case eShapeType.shpPoint, eShapeType.shpPointM, eShapeType.shpPointZ

                ' Point content is the type at bytes 0 to 3, X at 4 and Y at 12, then Z or M at
                ' 20, and for PointZ an M at 28. VerticeNumber plays no part here.
                intStartByte = 4

                dblX_Cord = BitConverter.ToDouble(mvarVerticeData, intStartByte)
                dblY_Cord = BitConverter.ToDouble(mvarVerticeData, intStartByte + 8)

                If mvarShapeType = eShapeType.shpPointZ Then
                    dblZ_Cord = BitConverter.ToDouble(mvarVerticeData, 20)

                    ' The M of a PointZ is optional. When the array does not reach past byte 28,
                    ' the no-data value -1.1E+38 is used instead, and any measure at or below
                    ' -1E+38 is reported as DBNull.
                    objMeasure = If(UBound(mvarVerticeData) > 28, BitConverter.ToDouble(mvarVerticeData, 28), -1.1E+38)
                    If objMeasure <= -1.0E+38 Then
                        objMeasure = System.DBNull.Value
                    End If
                End If

                If mvarShapeType = eShapeType.shpPointM Then
                    dblMeasure = BitConverter.ToDouble(mvarVerticeData, 20)
                    If dblMeasure <= -1.0E+38 Then
                        objMeasure = System.DBNull.Value
                    Else
                        objMeasure = dblMeasure
                    End If
                End If

            Case eShapeType.shpMultiPoint, eShapeType.shpMultiPointM, eShapeType.shpMultiPointZ

                ' Multipoint content has the type, a 32-byte box and the point count before the
                ' points, so points start at 40 with 16 bytes each. Vertex 3 reads X at 72 and Y
                ' at 80.
                intStartByte = 40 + ((VerticeNumber - 1) * 16)

                dblX_Cord = BitConverter.ToDouble(mvarVerticeData, intStartByte)
                dblY_Cord = BitConverter.ToDouble(mvarVerticeData, intStartByte + 8)

                If mvarShapeType = eShapeType.shpMultiPointZ Then
                    ' Z values follow the points and a 16-byte Z range; M values follow those and
                    ' a 16-byte M range. With 5 points, vertex 2 has Z at 56 + 80 + 8 = 144 and M
                    ' at 72 + 120 + 8 = 200.
                    intStartByte = 56 + (mvarNoOfPoints * 16) + ((VerticeNumber - 1) * 8)
                    dblZ_Cord = BitConverter.ToDouble(mvarVerticeData, intStartByte)
                    intStartByte = 72 + (mvarNoOfPoints * 24) + ((VerticeNumber - 1) * 8)
                    dblMeasure = If(intStartByte < UBound(mvarVerticeData), BitConverter.ToDouble(mvarVerticeData, intStartByte), -1.1E+38)
                    If dblMeasure <= -1.0E+38 Then
                        objMeasure = System.DBNull.Value
                    Else
                        objMeasure = dblMeasure
                    End If
                End If

                If mvarShapeType = eShapeType.shpMultiPointM Then
                    intStartByte = 56 + (mvarNoOfPoints * 16) + ((VerticeNumber - 1) * 8)
                    ' The M block is optional, so the measure is read only when its offset lies
                    ' inside the array; otherwise it stays DBNull.
                    If intStartByte < UBound(mvarVerticeData) Then
                        dblMeasure = BitConverter.ToDouble(mvarVerticeData, intStartByte)
                        If dblMeasure <= -1.0E+38 Then
                            objMeasure = System.DBNull.Value
                        Else
                            objMeasure = dblMeasure
                        End If
                    End If
                End If

            Case eShapeType.shpPolygon, eShapeType.shpPolyLine, eShapeType.shpPolygonM, eShapeType.shpPolyLineM, eShapeType.shpPolygonZ, eShapeType.shpPolyLineZ

                ' Polyline and polygon content adds a part count and a 4-byte start index per part
                ' before the points. With 2 parts and 10 points, vertex 3 is at 44 + 8 + 32 = 84,
                ' its Z at 60 + 8 + 160 + 16 = 244 and its M at 76 + 8 + 240 + 16 = 340.
                intStartByte = 44 + (mvarNoOfParts * 4) + ((VerticeNumber - 1) * 16)

                dblX_Cord = BitConverter.ToDouble(mvarVerticeData, intStartByte)
                dblY_Cord = BitConverter.ToDouble(mvarVerticeData, intStartByte + 8)

                If mvarShapeType = eShapeType.shpPolyLineZ Or mvarShapeType = eShapeType.shpPolygonZ Then

                    intStartByte = 60 + (mvarNoOfParts * 4) + (mvarNoOfPoints * 16) + ((VerticeNumber - 1) * 8)
                    dblZ_Cord = BitConverter.ToDouble(mvarVerticeData, intStartByte)

                    intStartByte = 76 + (mvarNoOfParts * 4) + (mvarNoOfPoints * 24) + ((VerticeNumber - 1) * 8)
                    dblMeasure = If(intStartByte < UBound(mvarVerticeData), BitConverter.ToDouble(mvarVerticeData, intStartByte), -1.1E+38)
                    If dblMeasure <= -1.0E+38 Then
                        objMeasure = System.DBNull.Value
                    Else
                        objMeasure = dblMeasure
                    End If

                End If

                If mvarShapeType = eShapeType.shpPolyLineM Or mvarShapeType = eShapeType.shpPolygonM Then

                    ' M-only records have no Z block, so the M array begins right after the points
                    ' and the 16-byte M range.
                    intStartByte = 60 + (mvarNoOfParts * 4) + (mvarNoOfPoints * 16) + ((VerticeNumber - 1) * 8)
                    If intStartByte < UBound(mvarVerticeData) Then
                        dblMeasure = BitConverter.ToDouble(mvarVerticeData, intStartByte)
                        If dblMeasure <= -1.0E+38 Then
                            objMeasure = System.DBNull.Value
                        Else
                            objMeasure = dblMeasure
                        End If
                    End If
                End If

                ' The part is the first one whose Begins-to-Ends range holds the vertex; a vertex
                ' outside every range keeps part 1.
                For intLoop = 1 To mvarParts.Count
                    With mvarParts.Item(intLoop)
                        If VerticeNumber >= .Begins AndAlso VerticeNumber <= .Ends Then
                            intPartNo = intLoop
                            Exit For
                        End If
                    End With
                Next

            Case eShapeType.shpMultiPatch

                ' Multipatch stores a part index and a part type for each part, 8 bytes per part,
                ' so every offset shifts by 8 per part instead of 4. Z is read for every
                ' multipatch vertex.
                intStartByte = 44 + (mvarNoOfParts * 8) + ((VerticeNumber - 1) * 16)
                dblX_Cord = BitConverter.ToDouble(mvarVerticeData, intStartByte)
                dblY_Cord = BitConverter.ToDouble(mvarVerticeData, intStartByte + 8)


                intStartByte = 60 + (mvarNoOfParts * 8) + (mvarNoOfPoints * 16) + ((VerticeNumber - 1) * 8)
                dblZ_Cord = BitConverter.ToDouble(mvarVerticeData, intStartByte)

                intStartByte = 76 + (mvarNoOfParts * 8) + (mvarNoOfPoints * 24) + ((VerticeNumber - 1) * 8)
                If intStartByte < UBound(mvarVerticeData) Then
                    dblMeasure = BitConverter.ToDouble(mvarVerticeData, intStartByte)
                    If dblMeasure <= -1.0E+38 Then
                        objMeasure = System.DBNull.Value
                    Else
                        objMeasure = dblMeasure
                    End If
                End If


                For intLoop = 1 To mvarParts.Count
                    With mvarParts.Item(intLoop)
                        If VerticeNumber >= .Begins AndAlso VerticeNumber <= .Ends Then
                            intPartNo = intLoop
                            ' Only multipatch parts carry a type into the vertex; other shapes
                            ' keep the triangle strip default.
                            intPartType = .PartType
                            Exit For
                        End If
                    End With
                Next
        End Select


        ' OutVertice is ByRef, so the caller's vertex receives these values.
        With OutVertice
            .X_Cord = dblX_Cord
            .Y_Cord = dblY_Cord
            .PartNo = intPartNo
            .Measure = objMeasure
            .Z_Cord = dblZ_Cord
            .PartType = intPartType
        End With

        ' Clears the module-level change flag once the vertex has been loaded from the record
        ' bytes.
        mdlShapeFiles.mvarVerticeChange = False
    End Sub

    Public Sub New()
        MyBase.New()
        mvarNoMatch = False
        mvarFindXY = False

        mvarTestForHole = False
        mvarRetainData = False
        mvarInternationalData = False
        ' Defaults until a table is read: a period as the .dbf delimiter, the OEM code page, full
        ' reading and dates as yyyymmdd.
        mvardbfDelimiter = "."
        mvarLanguage = eLanguage.OEM
        mvarReadmode = eReadMode.FullRead
        mvarsysDelimiter = LocaleInfo(14)
        mvarYYYYMMDD = True
    End Sub

    Shared Sub New()
        ' The dBase code pages of GetCodePageName, such as IBM437 and windows-1252.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub

    Public Delegate Sub ShapeCreatedEventHandler(ByVal RecordNumber As Integer)
    Public Delegate Sub ShapeDeletedEventHandler(ByVal RecordNumber As Integer)
    Public Delegate Sub ShapeModifiedEventHandler(ByVal RecordNumber As Integer, ByVal ChangeCollection As String)
    Public Delegate Sub ShapeOpenedEventHandler(ByVal FileName As String)
    Public Delegate Sub ShapePackedEventHandler()

    Public Event ShapeOpened As ShapeOpenedEventHandler
    Public Event ShapeCreated As ShapeCreatedEventHandler

    ''' <summary>
    ''' Opens a shapefile, with its .shx and .dbf beside it, or with shpCreate starts a new one of
    ''' the given ShapeType. No record is current yet.
    ''' </summary>
    Public Sub OpenShape(ByVal ShapeFileName As String, Optional ByVal OpenMode As eNew = eNew.shpOpen, Optional ByVal ShapeType As eShapeType = eShapeType.shpNull)
        Dim Header(99) As Byte

        mvarShapeFile = ShapeFileName
        ' The sibling file names come from cutting the end of the name. roads.shp gives roads.shx
        ' by swapping the last character and roads.dbf by swapping the last three, so the name
        ' needs a three-letter extension.
        mvarShapeIndex = VB.Left(ShapeFileName, Len(ShapeFileName) - 1) & "x"
        mvarShapeDBF = VB.Left(ShapeFileName, Len(ShapeFileName) - 3) & "dbf"
        mvarVertices = New Vertices
        mvarParts = New Parts
        mvarShapeFields = New ShapeFields
        mvarFieldCount = 0
        mvarCurrentRecord = 0
        ' Bounds go back to zero and the M bounds to DBNull, since no shape has been read yet.
        mvarShapeFileXMin = 0 : mvarShapeFileXMax = 0 : mvarShapeFileYMin = 0 : mvarShapeFileYMax = 0
        mvarShapeFileZMin = 0 : mvarShapeFileZMax = 0
        mvarShapeFileMMin = System.DBNull.Value : mvarShapeFileMMax = System.DBNull.Value

        If OpenMode = eNew.shpCreate Then
            ' A 100-byte header: file code 9994 and length 50 words big-endian, version 1000 and
            ' the shape type little-endian, and a zero box.
            Header(2) = &H27 : Header(3) = &HA
            Header(27) = 50
            Buffer.BlockCopy(BitConverter.GetBytes(1000), 0, Header, 28, 4)
            Buffer.BlockCopy(BitConverter.GetBytes(CInt(ShapeType)), 0, Header, 32, 4)
            ' The index gets the same header. With no records it is exactly 100 bytes, so
            ' reopening it yields a count of 0.
            System.IO.File.WriteAllBytes(mvarShapeFile, Header)
            System.IO.File.WriteAllBytes(mvarShapeIndex, Header)
            mvarShapeType = ShapeType
            mvarEditMode = eEditNone.enNew
            mvarShapeCount = 0
        Else
            Using ShapeStream As System.IO.FileStream = System.IO.File.OpenRead(mvarShapeFile)
                ' Only the 100-byte header is read here; MoveTo reads the records later, one at a
                ' time.
                ShapeStream.Read(Header, 0, 100)
            End Using
            ' The shape type is the little-endian integer at byte 32.
            mvarShapeType = BitConverter.ToInt32(Header, 32)
            mvarEditMode = eEditNone.enNone
            ' Each index record is 8 bytes after the 100-byte header, so a 180-byte .shx holds
            ' (180 - 100) \ 8 = 10 shapes.
            mvarShapeCount = (FileLen(mvarShapeIndex) - 100) \ 8
            ' Without a .dbf the field count stays 0, so MoveTo and CreateShape skip every
            ' attribute read and write.
            If System.IO.File.Exists(mvarShapeDBF) Then ReadDBFHeader()
        End If

        RaiseEvent ShapeOpened(ShapeFileName)
    End Sub

    ''' <summary>
    ''' Makes record 1 to ShapeCount current and reads its shape and attributes. Below 1 sets BOF,
    ''' above ShapeCount sets EOF, and reads nothing.
    ''' </summary>
    Public Sub MoveTo(ByVal Record As Integer)
        ' Both flags are recomputed on each call, so a valid move clears them, while an invalid
        ' one leaves the current record and its shape untouched. In an empty file MoveFirst sets
        ' EOF, and MoveLast, through MoveTo(0), sets BOF.
        mvarBOF = Record < 1
        mvarEOF = Record > mvarShapeCount
        If mvarBOF Or mvarEOF Then Exit Sub

        mvarCurrentRecord = Record
        ' Fresh collections replace the previous record's vertices and parts before the new record
        ' is read.
        mvarVertices = New Vertices
        mvarParts = New Parts
        ReadShapeRecord(Record)
        If mvarFieldCount > 0 Then ReadDBFRecord(Record)
    End Sub

    Public Sub MoveFirst()
        MoveTo(1)
    End Sub

    Public Sub MoveNext()
        ' From the last record this sets EOF, and CurrentRecord stays on that record.
        MoveTo(mvarCurrentRecord + 1)
    End Sub

    Public Sub MovePrevious()
        MoveTo(mvarCurrentRecord - 1)
    End Sub

    Public Sub MoveLast()
        MoveTo(mvarShapeCount)
    End Sub

    ''' <summary>
    ''' Appends the shape built with Vertices.AddVertice, and the values set on ShapeFields, as
    ''' the next record; then starts an empty shape.
    ''' </summary>
    Public Sub CreateShape()
        ' The new record's number is ShapeCount + 1 for both the shape write and the attribute
        ' write. The count only rises after the writes and the bounds recalculation, so
        ' ShapeCreated gets the number of the record just added.
        WriteShapeRecord(mvarShapeCount + 1)
        If mvarFieldCount > 0 Then WriteDBFRecord(mvarShapeCount + 1)
        CalcMBRofShape(mvarShapeFile)
        mvarShapeCount = mvarShapeCount + 1
        RaiseEvent ShapeCreated(mvarShapeCount)

        ' Resetting the collections and clearing the field values leaves the object ready to build
        ' the next shape.
        mvarVertices = New Vertices
        mvarParts = New Parts
        mvarShapeFields.Clear()
    End Sub

    Public ReadOnly Property ShapeType() As eShapeType
        Get
            ShapeType = mvarShapeType
        End Get
    End Property

    Public ReadOnly Property ShapeCount() As Integer
        Get
            ShapeCount = mvarShapeCount
        End Get
    End Property

    Public ReadOnly Property CurrentRecord() As Integer
        Get
            CurrentRecord = mvarCurrentRecord
        End Get
    End Property

    Public ReadOnly Property BOF() As Boolean
        Get
            BOF = mvarBOF
        End Get
    End Property

    Public ReadOnly Property EOF() As Boolean
        Get
            EOF = mvarEOF
        End Get
    End Property

    Public ReadOnly Property NoMatch() As Boolean
        Get
            NoMatch = mvarNoMatch
        End Get
    End Property

    Public ReadOnly Property Vertices() As Vertices
        Get
            Vertices = mvarVertices
        End Get
    End Property

    Public ReadOnly Property Parts() As Parts
        Get
            Parts = mvarParts
        End Get
    End Property

    Public ReadOnly Property ShapeFields() As ShapeFields
        Get
            ShapeFields = mvarShapeFields
        End Get
    End Property

    ''' <summary>DBNull for shapes without an area, such as points and polylines.</summary>
    Public ReadOnly Property ShapeArea() As Object
        Get
            ShapeArea = mvarShapeArea
        End Get
    End Property

    Public ReadOnly Property CentroidX() As Object
        Get
            CentroidX = mvarCentroidX
        End Get
    End Property

    Public ReadOnly Property CentroidY() As Object
        Get
            CentroidY = mvarCentroidY
        End Get
    End Property

    Public ReadOnly Property Perimeter() As Object
        Get
            Perimeter = mvarPerimeter
        End Get
    End Property

    ''' <summary>Whether reading a polygon tests each anticlockwise ring against the outer one.</summary>
    Public Property TestForHole() As Boolean
        Get
            TestForHole = mvarTestForHole
        End Get
        Set(ByVal Value As Boolean)
            mvarTestForHole = Value
        End Set
    End Property

    Public Property ReadMode() As eReadMode
        Get
            ReadMode = mvarReadmode
        End Get
        Set(ByVal Value As eReadMode)
            mvarReadmode = Value
        End Set
    End Property

    ''' <summary>The .dbf code page: read from the table, written by AppendFieldDefs.</summary>
    Public Property Language() As eLanguage
        Get
            Language = mvarLanguage
        End Get
        Set(ByVal Value As eLanguage)
            mvarLanguage = Value
        End Set
    End Property

    ''' <summary>True (the default) for dates stored as yyyymmdd, False for ddmmyyyy.</summary>
    Public Property YYYYMMDD() As Boolean
        Get
            YYYYMMDD = mvarYYYYMMDD
        End Get
        Set(ByVal Value As Boolean)
            mvarYYYYMMDD = Value
        End Set
    End Property

    Public Enum eDirection As Integer
        Clockwise = 0
        ANTICLOCKWISE = 1
    End Enum

    Public Enum eFieldType As Integer
        shpNumeric = 19
        shpDate = 8
        shpText = 10
        shpBoolean = 1
        shpMemo = 12
        shpDouble = 7
        shpLong = 4
        shpInteger = 3
        shpSingle = 6
        shpFloat = 20
    End Enum

    ''' <summary>
    ''' Values are the dBase language driver byte codes in decimal, for example 3 for Windows code
    ''' page 1252 and 87 for ANSI.
    ''' </summary>
    Public Enum eLanguage As Integer
        OEM = 0
        Codepage_437_US_MSDOS = 1
        Codepage_850_International_MSDOS = 2
        Codepage_1252_Windows_ANSI = 3
        ANSI = 87
        Codepage_737_Greek_MSDOS = 106
        Codepage_852_EasernEuropean_MSDOS = 100
        Codepage_857_Turkish_MSDOS = 107
        Codepage_861_Icelandic_MSDOS = 103
        Codepage_865_Nordic_MSDOS = 102
        Codepage_866_Russian_MSDOS = 101
        Codepage_950_Chinese_Windows = 120
        Codepage_936_Chinese_Windows = 122
        Codepage_932_Japanese_Windows = 123
        Codepage_1255_Hebrew_Windows = 125
        Codepage_1256_Arabic_Windows = 126
        Codepage_1250_Eastern_European_Windows = 200
        Codepage_1251_Russian_Windows = 201
        Codepage_1254_Turkish_Windows = 202
        Codepage_1253_Greek_Windows = 203
    End Enum

    Public Enum eNew As Integer
        shpCreate = 1
        shpOpen = 0
    End Enum

    ''' <summary>
    ''' Multipatch part types, numbered as in the shapefile format; VerticeRead copies them into
    ''' each vertex.
    ''' </summary>
    Public Enum ePartType As Integer
        shpTriangleStrip = 0
        shpTriangleFan = 1
        shpOuterRing = 2
        shpInnerRing = 3
        shpFirstRing = 4
        shpRing = 5
    End Enum

    Public Enum eReadMode As Integer
        FullRead = -1
        HeaderOnly = 0
        FastRead = 1
    End Enum

    ''' <summary>
    ''' Shape type codes as stored at byte 32 of the file header and at byte 0 of each record's
    ''' content.
    ''' </summary>
    Public Enum eShapeType As Integer
        shpNull = 0
        shpPoint = 1
        shpPolyLine = 3
        shpPolygon = 5
        shpMultiPoint = 8
        shpPointZ = 11
        shpPolyLineZ = 13
        shpPolygonZ = 15
        shpMultiPointZ = 18
        shpPointM = 21
        shpPolyLineM = 23
        shpPolygonM = 25
        shpMultiPointM = 28
        shpMultiPatch = 31
    End Enum
End Class
