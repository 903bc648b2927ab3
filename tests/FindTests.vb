Imports System.IO

''' <summary>Finding records by an attribute query and by a coordinate.</summary>
Public Class FindTests
    ''' <summary>
    ''' Both arrays are indexed by record number less one. Berlin sits at records 1, 4 and 7, and
    ''' the populations are chosen so that the range queries below cut between them.
    ''' </summary>
    Private Shared ReadOnly Names As String() = {"Berlin", "Paris", "Rome", "Berlin", "Oslo", "Madrid", "Berlin", "Lisbon"}
    Private Shared ReadOnly Pops As Integer() = {3645000, 2161000, 2873000, 1200, 700, 4500, 5000, 1000}

    ''' <summary>
    ''' Eight points with NAME and POP, and text fields A, B and C that hold T or F as the bits of
    ''' the record number less one, so that together they take every combination.
    ''' </summary>
    Private Shared Function Cities() As ShapeFiles
        ' Each call gets a new folder, so the file is always created from nothing.
        Dim Shp = Path.Combine(NewFolder(), "cities.shp")
        Cities = New ShapeFiles
        Cities.OpenShape(Shp, ShapeFiles.eNew.shpCreate, ShapeFiles.eShapeType.shpPoint)
        Cities.ShapeFields.Add("NAME", ShapeFiles.eFieldType.shpText, 10, 0)
        Cities.ShapeFields.Add("POP", ShapeFiles.eFieldType.shpNumeric, 8, 0)
        For Each Letter In {"A", "B", "C"}
            Cities.ShapeFields.Add(Letter, ShapeFiles.eFieldType.shpText, 1, 0)
        Next
        ' The fields must be defined and appended before the first shape is created.
        Cities.AppendFieldDefs()
        For i = 0 To 7
            ' PartNo 0 makes each record a single point, and record n lies at (n,n); that is why
            ' record 7 reads back X 7.
            Cities.Vertices.AddVertice(i + 1, i + 1, 0)
            Cities.ShapeFields("NAME").Value = Names(i)
            Cities.ShapeFields("POP").Value = Pops(i)
            For Bit = 0 To 2
                ' The shift binds tighter than And, so this tests bit Bit of i. Example: i = 5
                ' (binary 101) gives A = T, B = F and C = T for record 6.
                Cities.ShapeFields(3 + Bit).Value = If((i >> Bit And 1) = 1, "T", "F")
            Next
            Cities.CreateShape()
        Next
        ' Reopening without the create flag switches the object from writing to reading the
        ' finished file.
        Cities.OpenShape(Shp)
    End Function

    ''' <summary>The records FindFirst and then FindNext make current, until NoMatch.</summary>
    Private Shared Function Matches(sf As ShapeFiles, Query As String) As List(Of Integer)
        Matches = New List(Of Integer)
        sf.FindFirst(Query)
        Do Until sf.NoMatch
            Matches.Add(sf.CurrentRecord)
            sf.FindNext()
        Loop
    End Function

    <Fact>
    Public Sub FindFirstAndFindNextStepThroughTheMatches()
        Dim sf = Cities()
        sf.FindFirst("NAME = 'Berlin'")
        Assert.False(sf.NoMatch)
        Assert.Equal(1, sf.CurrentRecord)
        Assert.Equal(3645000.0, sf.ShapeFields("POP").Value)
        sf.FindNext()
        Assert.Equal(4, sf.CurrentRecord)
        sf.FindNext()
        Assert.Equal(7, sf.CurrentRecord)
        sf.FindNext()
        ' Once no further record matches, NoMatch turns true, but the last match (record 7) stays
        ' current with its vertices loaded.
        Assert.True(sf.NoMatch)
        Assert.Equal(7, sf.CurrentRecord)
        Assert.Equal(7.0, sf.Vertices(1).X_Cord)
    End Sub

    ''' <summary>
    ''' Worked cases: POP 1000 (record 8) fails "&gt; 1000" and POP 5000 (record 7) passes "&lt;=
    ''' 5000". Field names and keywords match in any case, strings may use double quotes, and &gt;=
    ''' compares text, so only Paris and Rome reach 'Paris'.
    ''' </summary>
    <Theory>
    <InlineData("POP > 1000 AND POP <= 5000", "4 6 7")>
    <InlineData("NAME IN ('Rome', 'Oslo')", "3 5")>
    <InlineData("NAME = 'Paris' OR POP < 1000", "2 5")>
    <InlineData("name = 'Berlin' and pop <> 1200", "1 7")>
    <InlineData("NAME = ""Lisbon""", "8")>
    <InlineData("NAME >= 'Paris'", "2 3")>
    Public Sub QueriesSelectTheirRecords(Query As String, Records As String)
        Assert.Equal(Records, String.Join(" ", Matches(Cities(), Query)))
    End Sub

    <Fact>
    Public Sub AParenthesisedGroupJoinsByTheOperatorBeforeIt()
        Dim sf = Cities()
        Dim Cases As New Dictionary(Of String, Func(Of Boolean, Boolean, Boolean, Boolean)) From {
            {"(A = 'T' OR B = 'T') AND C = 'T'", Function(a, b, c) (a Or b) And c},
            {"C = 'T' AND (A = 'T' OR B = 'T')", Function(a, b, c) c And (a Or b)},
            {"A = 'T' AND (B = 'T' OR C = 'T')", Function(a, b, c) a And (b Or c)},
            {"C = 'T' OR (A = 'T' AND B = 'T')", Function(a, b, c) c Or (a And b)},
            {"A = 'T' AND (B = 'T' OR C = 'T') AND C = 'F'", Function(a, b, c) a And (b Or c) And Not c},
            {"(A = 'T' OR B = 'T') AND (B = 'F' OR C = 'T')", Function(a, b, c) (a Or b) And (Not b Or c)}}
        For Each Query In Cases
            ' Under late binding, each masked Integer turns into a Boolean, nonzero meaning True.
            ' Example: i = 5 calls the lambda with True, False, True, and a match gives record 6.
            Dim Expected = Enumerable.Range(0, 8).Where(Function(i) Query.Value(i And 1, i And 2, i And 4)).Select(Function(i) i + 1)
            Assert.True(Expected.SequenceEqual(Matches(sf, Query.Key)), Query.Key)
        Next
    End Sub

    <Fact>
    Public Sub ADeletedRecordNeverMatches()
        Dim Shp = CopyOf("points")
        Dim Table = File.ReadAllBytes(Path.ChangeExtension(Shp, "dbf"))
        ' The Int16 at byte 8 of a dBase header is where the first record begins, and that
        ' record's first byte is its deletion flag. A '*' deletes record 1, which leaves only
        ' record 3 of the two Berlins.
        Table(BitConverter.ToInt16(Table, 8)) = AscW("*")
        File.WriteAllBytes(Path.ChangeExtension(Shp, "dbf"), Table)
        Dim sf As New ShapeFiles
        sf.OpenShape(Shp)
        Assert.Equal({3}, Matches(sf, "NAME = 'Berlin'"))
    End Sub

    <Fact>
    Public Sub AFieldTheTableLacksRaisesAnError()
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Cities().FindFirst("TOWN = 'Berlin'"))
        ' The error message names the unknown field.
        Assert.Contains("TOWN", ex.Message)
    End Sub

    <Fact>
    Public Sub FindbyCoordFindsTheShapesThatHoldThePoint()
        Dim sf As New ShapeFiles
        ' Record 1 a square, 2 the square with a hole from 2 to 7, 3 with a ring outside, 4 with the hole first.
        sf.OpenShape(CopyOf("rings"))
        ' (1,1) lies inside records 1 and 2, so FindNext steps from one to the other.
        sf.FindbyCoord(1, 1)
        Assert.Equal(1, sf.CurrentRecord)
        sf.FindNext()
        Assert.Equal(2, sf.CurrentRecord)
        ' In the hole: records 2 and 4 do not hold it; on the hole's edge they do.
        sf.FindbyCoord(5, 5, 2)
        Assert.Equal(3, sf.CurrentRecord)
        sf.FindNext()
        Assert.True(sf.NoMatch)
        sf.FindbyCoord(7, 5, 2)
        Assert.Equal(2, sf.CurrentRecord)
        sf.FindbyCoord(100, 100)
        Assert.True(sf.NoMatch)
        ' A failed search keeps record 2 current with its 10 vertices still loaded.
        Assert.Equal(2, sf.CurrentRecord)
        Assert.Equal(10, sf.Vertices.Count)

        ' Polyline records: 1 (0,0)-(10,0) and (20,20)-(30,30)-(40,20); 2 (50,50)-(60,60).
        sf.OpenShape(CopyOf("lines"))
        ' (25,25) lies on the segment (20,20)-(30,30) of record 1's second part; (25,24) lies on
        ' no segment, so it finds nothing.
        sf.FindbyCoord(25, 25)
        Assert.Equal(1, sf.CurrentRecord)
        sf.FindbyCoord(55, 55)
        Assert.Equal(2, sf.CurrentRecord)
        sf.FindbyCoord(25, 24)
        Assert.True(sf.NoMatch)

        ' Points (1,2), (3,4), (1,2).
        sf.OpenShape(CopyOf("points"))
        ' A point matches only on its exact coordinate. Records 1 and 3 share (1,2), and (3,3)
        ' matches neither.
        sf.FindbyCoord(1, 2)
        Assert.Equal(1, sf.CurrentRecord)
        sf.FindNext()
        Assert.Equal(3, sf.CurrentRecord)
        sf.FindbyCoord(3, 3)
        Assert.True(sf.NoMatch)
    End Sub
End Class
