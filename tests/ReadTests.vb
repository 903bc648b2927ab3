Imports System.Globalization
Imports System.IO

''' <summary>Opening shapefiles written by shapelib and reading their records.</summary>
Public Class ReadTests
    ''' <summary>
    ''' TestForHole and ReadMode are set before OpenShape so that they apply to the reads it makes.
    ''' Each call copies the data files afresh.
    ''' </summary>
    Private Shared Function Open(Name As String, Optional TestForHole As Boolean = False, Optional ReadMode As ShapeFiles.eReadMode = ShapeFiles.eReadMode.FullRead) As ShapeFiles
        Open = New ShapeFiles
        Open.TestForHole = TestForHole
        Open.ReadMode = ReadMode
        Open.OpenShape(CopyOf(Name))
    End Function

    <Fact>
    Public Sub WalksTheRecordsOfAnotherWritersFile()
        Dim sf = Open("points")
        Assert.Equal(ShapeFiles.eShapeType.shpPoint, sf.ShapeType)
        Assert.Equal(3, sf.ShapeCount)
        ' Until the first move, no record is current.
        Assert.Equal(0, sf.CurrentRecord)

        Dim Seen As New List(Of Object)
        sf.MoveFirst()
        Do Until sf.EOF
            Seen.Add({sf.CurrentRecord, sf.Vertices(1).X_Cord, sf.Vertices(1).Y_Cord, sf.ShapeFields("NAME").Value, sf.ShapeFields("POP").Value})
            sf.MoveNext()
        Loop
        ' POP comes back as a Double, even for the whole numbers of a numeric field.
        Assert.Equal(New Object() {New Object() {1, 1.0, 2.0, "Berlin", 3645000.0}, New Object() {2, 3.0, 4.0, "Paris", 2161000.0}, New Object() {3, 1.0, 2.0, "Berlin", 42.0}}, Seen)
        ' MoveNext past the last record sets EOF but leaves record 3 current.
        Assert.Equal(3, sf.CurrentRecord)

        sf.MoveTo(2)
        Assert.Equal(3.0, sf.Vertices(1).X_Cord)
        sf.MovePrevious()
        Assert.Equal(1, sf.CurrentRecord)
        sf.MovePrevious()
        ' Stepping before the first record sets BOF and keeps record 1 current.
        Assert.True(sf.BOF)
        Assert.Equal(1, sf.CurrentRecord)
    End Sub

    <Fact>
    Public Sub ReadsThePartsAndBoxOfAPolyline()
        Dim sf = Open("lines")
        sf.MoveFirst()
        Assert.Equal(ShapeFiles.eShapeType.shpPolyLine, sf.ShapeType)
        Assert.Equal(5, sf.Vertices.Count)
        ' Begins and Ends are inclusive vertex numbers counted over the whole shape. Part 1 spans
        ' vertices 1-2 and part 2 spans 3-5, so vertex 3 carries PartNo 2.
        Assert.Equal({1, 2, 3, 5}, {sf.Parts(1).Begins, sf.Parts(1).Ends, sf.Parts(2).Begins, sf.Parts(2).Ends})
        Assert.Equal({0.0, 0.0, 40.0, 30.0}, {sf.Vertices.xMin, sf.Vertices.yMin, sf.Vertices.xMax, sf.Vertices.yMax})
        Assert.Equal({20.0, 20.0, 2.0}, {sf.Vertices(3).X_Cord, sf.Vertices(3).Y_Cord, CDbl(sf.Vertices(3).PartNo)})
        ' A polyline has no area, so ShapeArea is DBNull.
        Assert.True(IsDBNull(sf.ShapeArea))
        sf.MoveLast()
        Assert.Equal(2, sf.CurrentRecord)
        Assert.Equal(60.0, sf.Vertices(2).X_Cord)
    End Sub

    <Fact>
    Public Sub ReadsZAndMeasures()
        Dim sf = Open("linesz")
        sf.MoveFirst()
        Assert.Equal({1.0, 2.0, 3.0, 4.0}, Enumerable.Range(1, 4).Select(Function(i) sf.Vertices(i).Z_Cord))
        Assert.Equal({10.0, 20.0, 30.0, 40.0}, Enumerable.Range(1, 4).Select(Function(i) CDbl(sf.Vertices(i).Measure)))
        ' The measure range covers the record's vertices: 10 to 40 here.
        Assert.Equal({10.0, 40.0}, {CDbl(sf.Vertices.mMin), CDbl(sf.Vertices.mMax)})

        sf = Open("linesm")
        sf.MoveFirst()
        Assert.Equal({1.0, 2.0, 3.0, 4.0}, Enumerable.Range(1, 4).Select(Function(i) CDbl(sf.Vertices(i).Measure)))

        sf = Open("pointz")
        sf.MoveLast()
        With sf.Vertices(1)
            Assert.Equal({5.0, 6.0, 7.0, 8.0}, {.X_Cord, .Y_Cord, .Z_Cord, CDbl(.Measure)})
        End With

        ' A Z record may end before its measures.
        sf = Open("pointzonly")
        sf.MoveLast()
        With sf.Vertices(1)
            Assert.Equal({4.0, 5.0, 6.0}, {.X_Cord, .Y_Cord, .Z_Cord})
            Assert.True(IsDBNull(.Measure))
        End With
    End Sub

    <Theory>
    <InlineData("linesz")>
    <InlineData("linesm")>
    <InlineData("pointz")>
    <InlineData("rings")>
    <InlineData("pointzonly")>
    <InlineData("multipointzonly")>
    <InlineData("lineszonly")>
    Public Sub FastReadGivesWhatFullReadGives(Name As String)
        ' Each record is compared vertex by vertex, including DBNull measures, which compare equal
        ' to each other.
        Dim Full = Open(Name)
        Dim Fast = Open(Name, ReadMode:=ShapeFiles.eReadMode.FastRead)
        For Record = 1 To Full.ShapeCount
            Full.MoveTo(Record)
            Fast.MoveTo(Record)
            Assert.Equal(Full.Vertices.Count, Fast.Vertices.Count)
            For i = 1 To Full.Vertices.Count
                Assert.Equal({Full.Vertices(i).X_Cord, Full.Vertices(i).Y_Cord, Full.Vertices(i).Z_Cord}, {Fast.Vertices(i).X_Cord, Fast.Vertices(i).Y_Cord, Fast.Vertices(i).Z_Cord})
                Assert.Equal(Full.Vertices(i).Measure, Fast.Vertices(i).Measure)
            Next
        Next
    End Sub

    <Fact>
    Public Sub AMultiPatchKeepsItsPartTypes()
        Dim Shp = Path.Combine(NewFolder(), "patch.shp")
        Dim sf As New ShapeFiles
        sf.OpenShape(Shp, ShapeFiles.eNew.shpCreate, ShapeFiles.eShapeType.shpMultiPatch)
        For k = 0 To 5
            ' k \ 3 + 1 puts vertices 0-2 in part 1 (a triangle fan) and vertices 3-5 in part 2
            ' (an outer ring). Both read modes must report those part types.
            sf.Vertices.AddVertice(k, k Mod 2, k \ 3 + 1, Nothing, k, If(k < 3, Vertices.crpPartType.shpTriangleFan, Vertices.crpPartType.shpOuterRing))
        Next
        sf.CreateShape()
        For Each Mode In {ShapeFiles.eReadMode.FullRead, ShapeFiles.eReadMode.FastRead}
            sf.ReadMode = Mode
            sf.OpenShape(Shp)
            sf.MoveFirst()
            Assert.Equal({CShort(ShapeFiles.ePartType.shpTriangleFan), CShort(ShapeFiles.ePartType.shpOuterRing)}, {sf.Parts(1).PartType, sf.Parts(2).PartType})
        Next
    End Sub

    <Fact>
    Public Sub AClockwiseSquareHasItsAreaCentroidAndPerimeter()
        Dim sf = Open("rings")
        sf.MoveTo(1)
        ' A 10 by 10 square: area 10 × 10 = 100, centroid at its middle (5,5), perimeter 4 × 10 =
        ' 40.
        Assert.Equal({100.0, 5.0, 5.0, 40.0}, {CDbl(sf.ShapeArea), CDbl(sf.CentroidX), CDbl(sf.CentroidY), CDbl(sf.Perimeter)})
        Assert.Equal(ShapeFiles.eDirection.Clockwise, sf.Parts(1).Direction)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub AHoleIsTakenOffTheArea(TestForHole As Boolean)
        Dim sf = Open("rings", TestForHole)
        sf.MoveTo(2)
        ' The hole runs from 2 to 7, so 5 × 5 = 25 comes off the square's 100, leaving 75
        ' whichever TestForHole says.
        Assert.Equal(75.0, CDbl(sf.ShapeArea))
        Assert.Equal({False, True}, {sf.Parts(1).IsHole, sf.Parts(2).IsHole})
    End Sub

    <Fact>
    Public Sub TestForHoleLooksAtTheOuterRing()
        Dim sf = Open("rings", True)
        ' An anticlockwise ring outside the square is no hole.
        sf.MoveTo(3)
        ' The second ring lies outside the square, so despite running anticlockwise it is not
        ' taken as a hole.
        Assert.False(sf.Parts(2).IsHole)
        ' A hole listed before the square stays a hole.
        sf.MoveTo(4)
        Assert.Equal({True, False}, {sf.Parts(1).IsHole, sf.Parts(2).IsHole})
        ' The area is 75 even though the hole comes before the square.
        Assert.Equal(75.0, CDbl(sf.ShapeArea))
    End Sub

    <Theory>
    <InlineData("en-US", 0)>
    <InlineData("de-DE", 0)>
    <InlineData("de-DE", 3)>
    Public Sub ReadsEachFieldType(Culture As String, Language As Byte)
        ' A locale whose decimal separator is a comma reads the same numbers, whatever the
        ' table's code page.
        Dim Before = CultureInfo.CurrentCulture
        ' The culture is swapped for this test only, and the Finally restores it even when an
        ' assertion fails.
        CultureInfo.CurrentCulture = New CultureInfo(Culture)
        Try
            Dim Shp = CopyOf("points")
            ' Each row starts with its deletion flag: ' ' for a live row, '*' for a deleted one.
            ' The third row is only a flag padded with spaces, so all five of its fields read as
            ' DBNull.
            WriteDbf(Shp, Language, {"NAME C 8 0", "POP N 9 2", "RATE F 10 0", "FOUNDED D 8 0", "CAPITAL L 1 0"},
                     " " & "Berlin".PadRight(8) & "1234.50".PadLeft(9) & "1.5E+03".PadLeft(10) & "20240315T",
                     "*" & "Paris".PadRight(8) & "1.00".PadLeft(9) & "1".PadLeft(10) & "20000101F",
                     " ")
            Dim sf As New ShapeFiles
            sf.OpenShape(Shp)
            sf.MoveFirst()
            ' "1234.50" in N 9 2 reads as 1234.5, "1.5E+03" in the F field as 1500, "20240315" as
            ' a date and "T" as True.
            Assert.Equal(New Object() {"Berlin", 1234.5, 1500.0, #3/15/2024#, True}, Enumerable.Range(1, 5).Select(Function(i) sf.ShapeFields(i).Value))
            Assert.Equal(ShapeFiles.eFieldType.shpFloat, sf.ShapeFields("RATE").FieldType)
            Assert.False(sf.ShapeFields.isDeleted)
            sf.MoveNext()
            Assert.True(sf.ShapeFields.isDeleted)
            ' A deleted row is still read in full; "F" gives False.
            Assert.False(sf.ShapeFields("CAPITAL").Value)
            sf.MoveNext()
            Assert.All(Enumerable.Range(1, 5), Sub(i) Assert.True(IsDBNull(sf.ShapeFields(i).Value)))
        Finally
            CultureInfo.CurrentCulture = Before
        End Try
    End Sub

    <Fact>
    Public Sub ReadsTextInTheTablesCodePage()
        Dim Shp = CopyOf("points")
        ' é and ë have the same byte in Latin-1 and windows-1252, so language byte 3 must map to
        ' code page 1252 for "Café" to come back.
        WriteDbf(Shp, 3, {"NAME C 8 0"}, " Café", " Zoë", " ")
        Dim sf As New ShapeFiles
        sf.OpenShape(Shp)
        sf.MoveFirst()
        Assert.Equal(ShapeFiles.eLanguage.Codepage_1252_Windows_ANSI, sf.Language)
        Assert.Equal("Café", CStr(sf.ShapeFields("NAME").Value))
    End Sub
End Class
