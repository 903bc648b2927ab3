Imports System.IO
Imports System.Text

''' <summary>Folders, copies of the files in data/ (written by shapelib) and hand-made tables.</summary>
Friend Module TestFiles
    Function NewFolder() As String
        NewFolder = Path.Combine(Path.GetTempPath(), "shapetests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(NewFolder)
    End Function

    ''' <summary>Copies data/Name.* into a new folder and returns the path of its .shp.</summary>
    Function CopyOf(Name As String) As String
        Dim Folder = NewFolder()
        For Each f In Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "data"), Name & ".*")
            File.Copy(f, Path.Combine(Folder, Path.GetFileName(f)))
        Next
        CopyOf = Path.Combine(Folder, Name & ".shp")
    End Function

    ''' <summary>
    ''' Writes a dBase III table beside ShapeFile. Fields are "NAME C 10 0"; a row is the record's
    ''' text, deletion flag first, in windows-1252 (Latin-1 for these letters).
    ''' </summary>
    Sub WriteDbf(ShapeFile As String, Language As Byte, Fields As String(), ParamArray Rows As String())
        Dim Header(32 * Fields.Length + 32) As Byte
        Dim RecordLength = 1
        Header(0) = 3
        BitConverter.GetBytes(Rows.Length).CopyTo(Header, 4)
        For i = 0 To Fields.Length - 1
            Dim Parts = Fields(i).Split(" "c)
            Encoding.ASCII.GetBytes(Parts(0)).CopyTo(Header, 32 * (i + 1))
            Header(32 * (i + 1) + 11) = AscW(Parts(1))
            Header(32 * (i + 1) + 16) = CByte(Parts(2))
            Header(32 * (i + 1) + 17) = CByte(Parts(3))
            RecordLength += CInt(Parts(2))
        Next
        BitConverter.GetBytes(CShort(Header.Length)).CopyTo(Header, 8)
        BitConverter.GetBytes(CShort(RecordLength)).CopyTo(Header, 10)
        Header(29) = Language
        Header(Header.Length - 1) = 13
        Dim Table As New List(Of Byte)(Header)
        For Each Row In Rows
            Table.AddRange(Encoding.Latin1.GetBytes(Row.PadRight(RecordLength)))
        Next
        File.WriteAllBytes(Path.ChangeExtension(ShapeFile, "dbf"), Table.ToArray())
    End Sub
End Module
