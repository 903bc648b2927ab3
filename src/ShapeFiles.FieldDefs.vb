Option Strict On
Imports System.IO
Partial Public Class ShapeFiles

#Region "iShapeFiles declarations"
    Private mvarShapeFields As ShapeFields
    Private mvarEditMode As Short

    Private mvarShapeFile As String
    Private mvarShapeIndex As String
    Private mvarShapeDBF As String

    Private mvarShapeCount As Integer
    Private mvarFieldCount As Short
    Private mvarMemoFound As Boolean
    Private mvarStartEmpty As Boolean

    Private mvarLanguage As eLanguage
    Private dbfHeaderLength As Short
    Private dbfRecordlength As Short
#End Region

#Region "Field Definitions"

    ''' <summary>
    ''' Create Field definitions in a DBF 
    ''' that are the same as in the DBF of the given shapefile.
    ''' </summary>
    ''' <remarks>The Shapefile nust have a DBF, but 
    ''' this DBF should not have any records.</remarks>
    Public Sub CreateFieldDefsFrom(ByVal ShapeFileName As String)
        Dim buffer(31) As Byte
        Dim DBFdata() As Byte
        Dim DBFStream As FileStream
        Dim DBFName As String

        ' This assumes a three-character extension, e.g. "roads.shp" becomes "roads.dbf".
        DBFName = Strings.Left(ShapeFileName, Len(ShapeFileName) - 3) + "dbf"
        If Dir(DBFName) <> vbNullString Then
            ' Read the dBase Header, to get the field definitions
            DBFStream = File.Open(DBFName, FileMode.Open, FileAccess.Read)
            DBFStream.Read(buffer, 0, 32)
            dbfHeaderLength = BitConverter.ToInt16(buffer, 8)
            DBFStream.Seek(0, SeekOrigin.Begin)
            ReDim DBFdata(0 To dbfHeaderLength - 1)
            DBFStream.Read(DBFdata, 0, dbfHeaderLength)
            DBFStream.Close()

            'Now write a new DBF file with only the field definitions
            DBFdata(4) = 0
            DBFdata(5) = 0
            DBFdata(6) = 0
            DBFdata(7) = 0
            ' Bytes 4-7, just zeroed, hold the record count, so the copied header describes an
            ' empty table.
            DBFStream = File.Open(mvarShapeDBF, FileMode.Create, FileAccess.ReadWrite)
            DBFStream.Write(DBFdata, 0, dbfHeaderLength)
            DBFStream.Close()
            'The new DBF has no records : Put ths shapefile in create mode

            ReadDBFHeader()
            AddNullShape()
            mvarShapeCount = 0
        Else
            Err.Raise(-2147219494, , "The Database file for " + ShapeFileName + " is missing ")
        End If

    End Sub

    Public Sub AppendFieldDefs()
        Dim linecount As Integer, fieldNo As Short
        Dim test() As Byte, DBFStream As FileStream
        Dim shapeStream As FileStream, indexStream As FileStream
        Dim locBytes() As Byte
        Dim shapeData() As Byte
        Dim nextFieldLocation As Short, DBFdata() As Byte

        linecount = 0

        If mvarEditMode <> eEditNone.enNew Then
            ' If enOther then we will append fields to the dbf only.
            ' No dbf is applicable for a multipoint shape
            Err.Raise(-2147219488, , "Invalid Operation: " + " Field Definitions can only be applied in a new Shape File")
            Exit Sub
        End If

        ' The header is 32 bytes, plus 32 per field, plus a terminator byte. Three fields give
        ' (3+1)*32+1 = 129 bytes.
        mvarFieldCount = CShort(mvarShapeFields.Count)

        ' Create the header structure followed by the data structure
        dbfHeaderLength = CShort((mvarFieldCount + 1) * 32 + 1)
        ' Each record starts with a one-byte deletion flag, so fields of size 10 and 8 give 19.
        dbfRecordlength = 1

        For fieldNo = 1 To mvarFieldCount
            dbfRecordlength = CShort(dbfRecordlength + mvarShapeFields.Item(fieldNo).FieldSize)
        Next
        ' The array has one spare byte. Only dbfHeaderLength bytes are written.
        ReDim DBFdata(0 To dbfHeaderLength)

        DBFdata(0) = 3
        ' Version information
        DBFdata(1) = CByte(Year(Now) - 1900)
        ' Modified date
        DBFdata(2) = CByte(Month(Now))
        ' Modified Date
        DBFdata(3) = CByte(Day(Now))
        ' Modified date

        locBytes = BitConverter.GetBytes(dbfHeaderLength)
        Buffer.BlockCopy(locBytes, 0, DBFdata, 8, 2)
        ' Put is the header length
        locBytes = BitConverter.GetBytes(dbfRecordlength)

        Buffer.BlockCopy(locBytes, 0, DBFdata, 10, 2)
        DBFdata(29) = CByte(mvarLanguage)
        ' Language

        nextFieldLocation = 31
        ' If option base is one, then we have to leave an extra space at 
        ' the start of each record.  

        For fieldNo = 1 To mvarFieldCount
            ' Field n's descriptor starts at byte 32*n. Its name is at +0, type at +11, size at
            ' +16 and decimals at +17, so the first field uses bytes 32, 43, 48 and 49.
            Dim tmpField As ShapeField
            tmpField = mvarShapeFields.Item(fieldNo)
            ' The name slot is 11 bytes, so longer names would spill into the type byte. Unused
            ' bytes stay zero from the ReDim of DBFdata.
            locBytes = StrToByteArray(tmpField.FieldName)
            Buffer.BlockCopy(locBytes, 0, DBFdata, nextFieldLocation + 1, locBytes.Length)

            Select Case tmpField.FieldType
                Case eFieldType.shpText
                    DBFdata(nextFieldLocation + 12) = CByte(Asc("C"))
                Case eFieldType.shpInteger, eFieldType.shpLong, eFieldType.shpSingle, eFieldType.shpDouble, eFieldType.shpNumeric
                    DBFdata(nextFieldLocation + 12) = CByte(Asc("N"))
                Case eFieldType.shpFloat
                    DBFdata(nextFieldLocation + 12) = CByte(Asc("F"))
                Case eFieldType.shpDate
                    DBFdata(nextFieldLocation + 12) = CByte(Asc("D"))
                Case eFieldType.shpBoolean
                    DBFdata(nextFieldLocation + 12) = CByte(Asc("L"))
                Case eFieldType.shpMemo
                    ' Memo Field
                    DBFdata(nextFieldLocation + 12) = CByte(Asc("M"))
                    mvarMemoFound = True
            End Select

            ' CByte throws an OverflowException for sizes or decimal counts over 255.
            DBFdata(nextFieldLocation + 17) = CByte(tmpField.FieldSize)
            DBFdata(nextFieldLocation + 18) = CByte(tmpField.FieldDecimal)
            nextFieldLocation = CShort(nextFieldLocation + 32)

            tmpField.Status = Nothing
            tmpField = Nothing
        Next fieldNo

        ' The 0x0D byte ends the field descriptors.
        DBFdata(dbfHeaderLength - 1) = 13

        ' FileMode.Create truncates any existing table.
        DBFStream = File.Open(mvarShapeDBF, FileMode.Create, FileAccess.ReadWrite)

        DBFStream.Write(DBFdata, 0, dbfHeaderLength)
        DBFStream.Close()

        ' Both files must already exist; FileMode.Open does not create them.
        shapeStream = File.Open(mvarShapeFile, FileMode.Open, FileAccess.ReadWrite)
        indexStream = File.Open(mvarShapeIndex, FileMode.Open, FileAccess.ReadWrite)

        If Not mvarStartEmpty Then
            ' Means we already have records in the file.
            ' Get the length of the file : If 100 then we are empty
            ' else we need to write records too.
            linecount = 46  ' 46 + 4 = 50 words: the offset of record 1, at byte 100

            indexStream.Seek(100, SeekOrigin.Begin)
            ' The Index file begins with a 100 byte header : Same format as shape file : 
            '  -- So 28 bytes into the header we find the bytelength of the file (index is an offset file,
            '  -- With records of only 2 longs (ie. 8 bytes) in length : So the file should begin
            '  -- 50 d'words into the file).
            '  -- the 8 bytes of the Record is made up of 4 bytes of offset and 4 bytes of content len.
            test = BitConverter.GetBytes(linecount + 4)
            '  -- We write the file in Big-Endian order, so the byte array is reversed from the 
            '  -- Little endian order that VB uses natively.
            Array.Reverse(test)
            ' Offsets in the index are in 16-bit words, so 50 points to byte 100, where the first
            ' shape record starts.
            indexStream.Write(test, 0, 4)
            shapeData = New Byte(11) {}
            ' A content length of 2 words covers only the 4-byte shape type of a null shape.
            test = BitConverter.GetBytes(2)
            Array.Reverse(test)
            indexStream.Write(test, 0, 4)
            Buffer.BlockCopy(test, 0, shapeData, 4, 4)
            test = BitConverter.GetBytes(1)
            Array.Reverse(test)
            Buffer.BlockCopy(test, 0, shapeData, 0, 4)
            test = BitConverter.GetBytes(0)
            ' Shape type 0 marks a null shape. It is little-endian, so it is not reversed.
            Buffer.BlockCopy(test, 0, shapeData, 8, 4)

            shapeStream.Seek(100, SeekOrigin.Begin)

            shapeStream.Write(shapeData, 0, 12)

            ' The file length at offset 24 is a big-endian count of 16-bit words: 56 words = 112
            ' bytes, the 100-byte header plus the 12-byte null record. The index holds the header
            ' and one 8-byte entry: 54 words = 108 bytes.
            test = BitConverter.GetBytes(56)
            Array.Reverse(test)
            shapeStream.Seek(24, SeekOrigin.Begin)
            indexStream.Seek(24, SeekOrigin.Begin)
            shapeStream.Write(test, 0, 4)
            test = BitConverter.GetBytes(54)
            Array.Reverse(test)
            indexStream.Write(test, 0, 4)
        Else
            ' With no records, both files are just their header: 50 words = 100 bytes.
            test = BitConverter.GetBytes(50)
            Array.Reverse(test)
            shapeStream.Seek(24, SeekOrigin.Begin)
            indexStream.Seek(24, SeekOrigin.Begin)
            shapeStream.Write(test, 0, 4)
            indexStream.Write(test, 0, 4)
        End If

        shapeStream.Close()
        indexStream.Close()
        mvarShapeCount = 0
    End Sub

    ''' <summary>
    ''' Writes the null shape that AppendFieldDefs writes as record 1 of the .shp and .shx; the
    ''' first shape appended takes its place.
    ''' </summary>
    Private Sub AddNullShape()
        ' .shp: record number 1, content length 2 words and shape type 0, for 56 words in all.
        ' .shx: offset 50 and content length 2, for 54 words.
        Dim shapeStream As FileStream = File.Open(mvarShapeFile, FileMode.Open, FileAccess.ReadWrite)
        Dim indexStream As FileStream = File.Open(mvarShapeIndex, FileMode.Open, FileAccess.ReadWrite)

        shapeStream.Seek(100, SeekOrigin.Begin)
        shapeStream.Write(New Byte() {0, 0, 0, 1, 0, 0, 0, 2, 0, 0, 0, 0}, 0, 12)
        shapeStream.Seek(24, SeekOrigin.Begin)
        shapeStream.Write(New Byte() {0, 0, 0, 56}, 0, 4)
        indexStream.Seek(100, SeekOrigin.Begin)
        indexStream.Write(New Byte() {0, 0, 0, 50, 0, 0, 0, 2}, 0, 8)
        indexStream.Seek(24, SeekOrigin.Begin)
        indexStream.Write(New Byte() {0, 0, 0, 54}, 0, 4)

        shapeStream.Close()
        indexStream.Close()
    End Sub

#End Region

End Class
