Imports System.IO

''' <summary>Creating shapefiles, defining their fields and appending shapes.</summary>
Public Class WriteTests
    ' Three shapes as "X Y part Z M" vertices: two parts; one smaller part that carries the
    ' extreme measures; one without measures ("-").
    Private Shared ReadOnly Shapes As String()() = {
        New String() {"1 1 1 1 5", "10 1 1 2 6", "10 10 1 3 7", "1 1 1 4 8", "2 2 2 5 9", "3 2 2 6 10", "2 3 2 7 11"},
        New String() {"-5 20 1 -2 -20", "4 30 1 9 50", "-5 20 1 0 0"},
        New String() {"7 -8 1 0 -", "8 -8 1 0 -"}}

    <Theory>
    <InlineData(ShapeFiles.eShapeType.shpPoint)>
    <InlineData(ShapeFiles.eShapeType.shpPointM)>
    <InlineData(ShapeFiles.eShapeType.shpPointZ)>
    <InlineData(ShapeFiles.eShapeType.shpMultiPoint)>
    <InlineData(ShapeFiles.eShapeType.shpMultiPointM)>
    <InlineData(ShapeFiles.eShapeType.shpMultiPointZ)>
    <InlineData(ShapeFiles.eShapeType.shpPolyLine)>
    <InlineData(ShapeFiles.eShapeType.shpPolygon)>
    <InlineData(ShapeFiles.eShapeType.shpPolyLineM)>
    <InlineData(ShapeFiles.eShapeType.shpPolygonZ)>
    Public Sub ShapesReadBackAsWrittenWithTheFilesBox(ShapeType As ShapeFiles.eShapeType)
        ' Z types also carry measures, hence HasM includes HasZ. The name test for IsPoint passes
        ' shpPoint, shpPointM and shpPointZ but not shpPolyLine or shpPolygon.
        Dim HasZ = ShapeType.ToString().EndsWith("Z")
        Dim HasM = HasZ Or ShapeType.ToString().EndsWith("M")
        Dim IsPoint = ShapeType.ToString().StartsWith("shpPoint")
        Dim Shp = Path.Combine(NewFolder(), "out.shp")
        Dim Written As New List(Of Double())

        Dim sf As New ShapeFiles
        sf.OpenShape(Shp, ShapeFiles.eNew.shpCreate, ShapeType)
        For Each Shape In Shapes
            ' Point types take only each shape's first vertex, written with PartNo 0.
            For Each Vertex In If(IsPoint, Shape.Take(1), Shape)
                Dim v = Vertex.Split(" "c)
                Dim Measure As Object = If(v(4) = "-", Nothing, CObj(CDbl(v(4))))
                sf.Vertices.AddVertice(CDbl(v(0)), CDbl(v(1)), If(IsPoint, 0, CShort(v(2))), Measure, If(HasZ, CDbl(v(3)), 0))
                ' The expected row holds Z 0 where the type lacks Z, and NaN where the type lacks
                ' M or the vertex has no measure ("-"). Double equality treats two NaNs as equal,
                ' so such rows still match.
                Written.Add({CDbl(v(0)), CDbl(v(1)), If(HasZ, CDbl(v(3)), 0), If(HasM And v(4) <> "-", CDbl(v(4)), Double.NaN)})
            Next
            sf.CreateShape()
        Next

        Dim Read As New List(Of Double())
        sf.OpenShape(Shp)
        Assert.Equal(ShapeType, sf.ShapeType)
        Assert.Equal(3, sf.ShapeCount)
        sf.MoveFirst()
        Do Until sf.EOF
            For i = 1 To sf.Vertices.Count
                With sf.Vertices(i)
                    ' A DBNull measure maps to the same NaN the expected row holds.
                    Read.Add({ .X_Cord, .Y_Cord, .Z_Cord, If(IsDBNull(.Measure), Double.NaN, CDbl(.Measure))})
                End With
            Next
            sf.MoveNext()
        Loop
        Assert.Equal(Written, Read)
        If ShapeType = ShapeFiles.eShapeType.shpPolygon Then
            sf.MoveFirst()
            ' Shape 1 has 7 vertices: part 1 covers vertices 1-4 and part 2 covers 5-7.
            Assert.Equal({1, 4, 5, 7}, {sf.Parts(1).Begins, sf.Parts(1).Ends, sf.Parts(2).Begins, sf.Parts(2).Ends})
        End If

        ' Both headers hold the box of all shapes: X, Y, then Z and M where the type has them.
        Dim Measures = Written.Select(Function(w) w(3)).Where(Function(m) Not Double.IsNaN(m))
        ' The header box at byte 36 holds, in order, Xmin, Ymin, Xmax, Ymax, Zmin, Zmax, Mmin and
        ' Mmax, with 0 for axes the type lacks. Example for shpPolyLineM: measures run from -20 to
        ' 50, both from shape 2, and shape 3 adds none.
        Dim Box = {Written.Min(Function(w) w(0)), Written.Min(Function(w) w(1)), Written.Max(Function(w) w(0)), Written.Max(Function(w) w(1)),
                   If(HasZ, Written.Min(Function(w) w(2)), 0), If(HasZ, Written.Max(Function(w) w(2)), 0),
                   If(HasM, Measures.Min(), 0), If(HasM, Measures.Max(), 0)}
        For Each HeaderOf In {Shp, Path.ChangeExtension(Shp, "shx")}
            Dim Header = File.ReadAllBytes(HeaderOf)
            Assert.Equal(Box, Enumerable.Range(0, 8).Select(Function(i) BitConverter.ToDouble(Header, 36 + 8 * i)))
        Next
    End Sub

    <Fact>
    Public Sub FieldValuesReadBackAsWritten()
        Dim Shp = Path.Combine(NewFolder(), "cities.shp")
        Dim sf As New ShapeFiles
        sf.OpenShape(Shp, ShapeFiles.eNew.shpCreate, ShapeFiles.eShapeType.shpPoint)
        sf.ShapeFields.Add("NAME", ShapeFiles.eFieldType.shpText, 12, 0)
        sf.ShapeFields.Add("POP", ShapeFiles.eFieldType.shpNumeric, 10, 2)
        sf.ShapeFields.Add("RATE", ShapeFiles.eFieldType.shpFloat, 12, 4)
        sf.ShapeFields.Add("FOUNDED", ShapeFiles.eFieldType.shpDate, 8, 0)
        sf.ShapeFields.Add("CAPITAL", ShapeFiles.eFieldType.shpBoolean, 1, 0)
        sf.AppendFieldDefs()
        ' The null record: 12 bytes in the .shp, one 8-byte entry in the .shx, and the header
        ' lengths (in 16-bit words) to match.
        Dim Index = File.ReadAllBytes(Path.ChangeExtension(Shp, "shx"))
        ' The .shx is a 100-byte header plus one 8-byte entry, 108 bytes, which is 54 words. The
        ' .shp is 100 + 12 = 112 bytes, which is 56 words. Byte 103 is the low byte of the
        ' big-endian record number 1.
        Assert.Equal({108, 54, 56, 1}, {Index.Length, Index(27), File.ReadAllBytes(Shp)(27), File.ReadAllBytes(Shp)(103)})
        Dim Values As New List(Of Object()) From {
            New Object() {"Berlin", 1234.5, -0.0015, #1/28/1237#, True},
            New Object() {"Paris", 7.0, 2.25, #12/31/2001#, False}}
        For Each Row In Values
            sf.Vertices.AddVertice(1, 2, 0)
            For i = 1 To 5
                sf.ShapeFields(i).Value = Row(i - 1)
            Next
            sf.CreateShape()
        Next
        ' A shape whose values are left empty.
        sf.Vertices.AddVertice(3, 4, 0)
        sf.CreateShape()

        sf.OpenShape(Shp)
        ' Field descriptors start at byte 32, each 32 bytes long, with the type letter at offset
        ' 11; hence byte 43 + 32 × i.
        Assert.Equal({"C", "N", "F", "D", "L"}, Enumerable.Range(0, 5).Select(Function(i) Chr(File.ReadAllBytes(Path.ChangeExtension(Shp, "dbf"))(43 + 32 * i)).ToString()))
        For Record = 1 To 2
            sf.MoveTo(Record)
            Assert.Equal(Values(Record - 1), Enumerable.Range(1, 5).Select(Function(i) sf.ShapeFields(i).Value))
        Next
        sf.MoveTo(3)
        ' A shape whose values were never set reads back DBNull in every field.
        Assert.All(Enumerable.Range(1, 5), Sub(i) Assert.True(IsDBNull(sf.ShapeFields(i).Value)))
    End Sub

    <Fact>
    Public Sub AValueSetToNothingCanBeSetAgain()
        Dim Shp = Path.Combine(NewFolder(), "measure.shp")
        Dim sf As New ShapeFiles
        sf.OpenShape(Shp, ShapeFiles.eNew.shpCreate, ShapeFiles.eShapeType.shpPointM)
        sf.ShapeFields.Add("NAME", ShapeFiles.eFieldType.shpText, 8, 0)
        sf.AppendFieldDefs()
        With sf.Vertices.AddVertice(1, 2, 0, 4.0)
            .Measure = Nothing
            ' Only the last value set before CreateShape is written.
            .Measure = 3.0
        End With
        sf.ShapeFields("NAME").Value = Nothing
        sf.ShapeFields("NAME").Value = "Oslo"
        sf.CreateShape()

        sf.OpenShape(Shp)
        sf.MoveFirst()
        Assert.Equal(New Object() {3.0, "Oslo"}, {sf.Vertices(1).Measure, sf.ShapeFields("NAME").Value})
    End Sub

    <Fact>
    Public Sub CreateFieldDefsFromCopiesAnotherFilesFields()
        Dim Shp = Path.Combine(NewFolder(), "copy.shp")
        Dim sf As New ShapeFiles
        sf.OpenShape(Shp, ShapeFiles.eNew.shpCreate, ShapeFiles.eShapeType.shpPoint)
        ' The new table takes the field definitions of the points file: NAME 10 and POP 8.
        sf.CreateFieldDefsFrom(CopyOf("points"))
        For Each Name In {"Rome", "Oslo"}
            sf.Vertices.AddVertice(5, 5, 0)
            sf.ShapeFields("NAME").Value = Name
            ' An Integer is written here, yet the numeric field reads it back as the Double 4.0.
            sf.ShapeFields("POP").Value = Name.Length
            sf.CreateShape()
        Next

        sf.OpenShape(Shp)
        Assert.Equal(2, sf.ShapeCount)
        Assert.Equal({"NAME", "POP"}, {sf.ShapeFields(1).FieldName, sf.ShapeFields(2).FieldName})
        Assert.Equal({10, 8}, {sf.ShapeFields(1).FieldSize, sf.ShapeFields(2).FieldSize})
        sf.MoveLast()
        Assert.Equal(New Object() {"Oslo", 4.0}, {sf.ShapeFields("NAME").Value, sf.ShapeFields("POP").Value})
    End Sub

    <Fact>
    Public Sub CreateFieldDefsFromNeedsTheOtherFilesTable()
        Dim sf As New ShapeFiles
        sf.OpenShape(Path.Combine(NewFolder(), "copy.shp"), ShapeFiles.eNew.shpCreate, ShapeFiles.eShapeType.shpPoint)
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() sf.CreateFieldDefsFrom(Path.Combine(NewFolder(), "none.shp")))
        ' The message names the table file that could not be found.
        Assert.Contains("none.shp is missing", ex.Message)
    End Sub

    <Fact>
    Public Sub FieldsCanOnlyBeDefinedInANewFile()
        Dim sf As New ShapeFiles
        sf.OpenShape(CopyOf("points"))
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() sf.AppendFieldDefs())
        ' AppendFieldDefs is refused on a file that was opened, not created.
        Assert.StartsWith("Invalid Operation", ex.Message)
    End Sub

    <Fact>
    Public Sub AppendsToAnExistingFile()
        Dim Shp = CopyOf("points")
        Dim sf As New ShapeFiles
        sf.OpenShape(Shp)
        sf.Vertices.AddVertice(-3, 9, 0)
        sf.ShapeFields("NAME").Value = "Rome"
        sf.CreateShape()

        sf.OpenShape(Shp)
        Assert.Equal(4, sf.ShapeCount)
        sf.MoveTo(2)
        Assert.Equal(New Object() {3.0, 4.0, "Paris"}, {sf.Vertices(1).X_Cord, sf.Vertices(1).Y_Cord, sf.ShapeFields("NAME").Value})
        sf.MoveLast()
        Assert.Equal(New Object() {-3.0, 9.0, "Rome"}, {sf.Vertices(1).X_Cord, sf.Vertices(1).Y_Cord, sf.ShapeFields("NAME").Value})
        Dim Header = File.ReadAllBytes(Shp)
        ' The new point (-3,9) widens the box of (1,2) to (3,4): x runs -3 to 3 and y runs 2 to 9.
        Assert.Equal({-3.0, 2.0, 3.0, 9.0}, Enumerable.Range(0, 4).Select(Function(i) BitConverter.ToDouble(Header, 36 + 8 * i)))

        ' PointZ records without measures leave the header's M range to the new shape's.
        Shp = CopyOf("pointzonly")
        sf.OpenShape(Shp)
        sf.Vertices.AddVertice(7, 8, 0, 5.0, 9)
        sf.CreateShape()
        Header = File.ReadAllBytes(Shp)
        ' Bytes 84 and 92 hold Mmin and Mmax. The existing records carry no measures, so both
        ' become the new point's measure, 5.
        Assert.Equal({5.0, 5.0}, {BitConverter.ToDouble(Header, 84), BitConverter.ToDouble(Header, 92)})
    End Sub

    <Fact>
    Public Sub RaisesShapeOpenedAndShapeCreated()
        Dim Shp = Path.Combine(NewFolder(), "events.shp")
        Dim Heard As New List(Of Object)
        Dim sf As New ShapeFiles
        AddHandler sf.ShapeOpened, Sub(FileName) Heard.Add(FileName)
        AddHandler sf.ShapeCreated, Sub(RecordNumber) Heard.Add(RecordNumber)
        sf.OpenShape(Shp, ShapeFiles.eNew.shpCreate, ShapeFiles.eShapeType.shpPoint)
        sf.Vertices.AddVertice(1, 1, 0)
        sf.CreateShape()
        sf.Vertices.AddVertice(2, 2, 0)
        sf.CreateShape()
        ' ShapeOpened passes the file name on create, and ShapeCreated passes each new record's
        ' number, in order.
        Assert.Equal(New Object() {Shp, 1, 2}, Heard)
    End Sub
End Class
