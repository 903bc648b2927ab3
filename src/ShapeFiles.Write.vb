' Serializes the current shape (its type, the vertex collection mvarVertices and the part
' collection mvarParts) into one shapefile record, writes it into the main file right after the
' previous record, fills the matching 8-byte entry of the index file, and then rewrites the length
' and bounding box in both file headers. CalcContentLength sizes the record in 16-bit words.
' WriteShapeRecord uses that one number to allocate the byte buffer, to fill the length in the
' record header and to fill the index entry, so every per-type layout in its Select Case must
' match the formula in CalcContentLength byte for byte. The file-wide box fields build up across
' calls and are written to both headers on every call. Both files must already exist with a
' 100-byte header, and records go in number order, because each offset is derived from the
' previous record's index entry.
Imports System.IO
Imports System.Math
Imports System.Text
Partial Public Class ShapeFiles
#Region "Write Routines"
    ' The box of the whole file, written into both headers.
    Private mvarShapeFileXMin As Double
    Private mvarShapeFileXMax As Double
    Private mvarShapeFileYMin As Double
    Private mvarShapeFileYMax As Double
    Private mvarShapeFileZMin As Double
    Private mvarShapeFileZMax As Double
    ''' <summary>
    ''' Object rather than Double so it can be Nothing before any measure has been seen, DBNull when
    ''' only no-data measures have been seen, or a Double; the header writer turns the first two
    ''' into 0.0.
    ''' </summary>
    Private mvarShapeFileMMin As Object
    Private mvarShapeFileMMax As Object

    ''' <summary>
    ''' Writes record RecordNumber (1-based) for the shape currently held in mvarVertices, mvarParts
    ''' and mvarShapeType. For RecordNumber above 1, the index entry of RecordNumber-1 must already
    ''' be in the index file, because the new record's position is computed from it. Afterwards the
    ''' index file is opened again to update its own header. Clears mvarVerticeChange at the end.
    ''' </summary>
    Private Sub WriteShapeRecord(ByVal RecordNumber As Integer)
        'Write the Vertice record to the Shapefile and the Index File
        Dim ShpFile As FileStream
        Dim IdxFile As FileStream
        Dim i As Integer
        Dim b(3) As Byte
        Dim ContentLength As Integer
        Dim d(7) As Byte
        Dim FileLength As Integer, RoundedLength As Integer
        Dim ShapeFileHeaderRecordBuffer() As Byte
        Dim byteOffest As Integer

        ' The index file stays open for the whole call, because its header length and box are
        ' rewritten after the main file has been written.
        IdxFile = File.Open(mvarShapeIndex, FileMode.Open, FileAccess.ReadWrite)
        ' Offsets in the index are counted in 16-bit words. The first record starts right after
        ' the 100-byte header, at word 50, so RoundedLength is set to 46, which the +4 below turns
        ' into 50.
        If RecordNumber = 1 Then
            RoundedLength = 46
            IdxFile.Seek(100, SeekOrigin.Begin)
        Else
            'not the first record has to read the current file to get the length of the el. before
            RoundedLength = 100 + (RecordNumber - 1) * 8 - 8
            ' Byte position of the previous record's index entry: 100 + (RecordNumber-2)*8. For
            ' example, record 3 reads the entry at byte 108.
            IdxFile.Seek(RoundedLength, SeekOrigin.Begin)
            ' Reads the previous record's offset and then its content length, both big-endian.
            ' After these two 4-byte reads the stream sits at 100 + (RecordNumber-1)*8, which is
            ' exactly where the new entry is written next.
            IdxFile.Read(b, 0, 4)
            Array.Reverse(b)
            RoundedLength = BitConverter.ToInt32(b, 0)
            IdxFile.Read(b, 0, 4)
            Array.Reverse(b)
            ' Previous offset plus previous content length points to the end of that record minus
            ' its 4-word header. Example: record 1 has offset 50 and length 10 (a point), so this
            ' is 60, and adding 4 gives 64 words, which is byte 128, where record 1's 8 + 20 bytes
            ' end.
            RoundedLength = RoundedLength + BitConverter.ToInt32(b, 0)
        End If
        ' The new record's offset in words, stored big-endian as the first half of its index
        ' entry. RoundedLength itself keeps the value without the +4 and is used again later to
        ' seek in the main file.
        b = BitConverter.GetBytes(RoundedLength + 4)
        Array.Reverse(b)
        'Write new Offset
        IdxFile.Write(b, 0, 4)
        ' Length in words of everything after the 8-byte record header, so the buffer below holds
        ' ContentLength*2 + 8 bytes. For example, a point gives 10 words and a 28-byte buffer.
        ContentLength = CalcContentLength()
        ' ReDim takes an upper bound, so +7 gives ContentLength*2 + 8 elements.
        ReDim ShapeFileHeaderRecordBuffer(ContentLength * 2 + 7)

        'Content Lenght Long Integer in 16 size words (1 word = 2 bytes)
        b = BitConverter.GetBytes(ContentLength)
        'put "big-endian" order
        Array.Reverse(b)
        ' Second half of the index entry, so the entry is written before the record itself exists
        ' in the main file.
        IdxFile.Write(b, 0, 4)
        'Write and save for later to the shapebuffer
        Buffer.BlockCopy((b), 0, (ShapeFileHeaderRecordBuffer), 4, 4)

        'Record Number
        b = BitConverter.GetBytes(RecordNumber)
        'put "big-endian" order
        Array.Reverse(b)
        'write to the current empty byte array at pos 0
        Buffer.BlockCopy(b, 0, ShapeFileHeaderRecordBuffer, 0, 4)

        'Shape Type "little-endian order"
        b = BitConverter.GetBytes(CInt(mvarShapeType))
        ' The record header is big-endian (number at byte 0, length at byte 4), while the shape
        ' type and all geometry that follow are little-endian, as BitConverter gives them on the
        ' usual platforms. Shape types with no case below (null shapes) end here, after the 4-byte
        ' type, matching the 4 bytes from CalcContentLength's Case Else.
        Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, 8, 4)
        ' Geometry always starts at byte 12 of the buffer: 8 header bytes plus the 4-byte type.
        byteOffest = 12
        Select Case mvarShapeType
            Case eShapeType.shpPoint 'has just on vertice and that one is the shape rec.
                ' A point record carries only the first vertex (the collection is 1-based), X at
                ' byte 12 and Y at byte 20. Any further vertices are ignored.
                With mvarVertices(1)
                    d = BitConverter.GetBytes(.X_Cord)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    d = BitConverter.GetBytes(.Y_Cord)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                End With

            Case eShapeType.shpPointM 'just one too
                With mvarVertices(1)
                    d = BitConverter.GetBytes(.X_Cord)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    d = BitConverter.GetBytes(.Y_Cord)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    ' A DBNull measure is stored as -1.1E+38. That is below the -1.0E+38 threshold
                    ' that the bounding-box code further down treats as no measure, so sentinels
                    ' never widen the file's M range.
                    If Not IsDBNull(.Measure) Then
                        d = BitConverter.GetBytes(CDbl(.Measure))
                    Else
                        d = BitConverter.GetBytes(-1.1E+38)
                    End If
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 16, 8)
                End With


            Case eShapeType.shpPointZ 'just one too
                With mvarVertices(1)
                    d = BitConverter.GetBytes(.X_Cord)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    d = BitConverter.GetBytes(.Y_Cord)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    ' Z at byte 28 and M at byte 36, giving the 36 content bytes CalcContentLength
                    ' reserves for this type.
                    d = BitConverter.GetBytes(.Z_Cord)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 16, 8)
                    If Not IsDBNull(.Measure) Then
                        d = BitConverter.GetBytes(CDbl(.Measure))
                    Else
                        d = BitConverter.GetBytes(-1.1E+38)
                    End If
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 24, 8)
                End With

            Case eShapeType.shpMultiPoint
                With mvarVertices
                    ' The multi-point layout is the box (xMin, yMin, xMax, yMax) at bytes 12–43,
                    ' the point count at 44, and then 16 bytes of X and Y per point from byte 48.
                    d = BitConverter.GetBytes(.xMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    d = BitConverter.GetBytes(.yMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    d = BitConverter.GetBytes(.xMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 16, 8)
                    d = BitConverter.GetBytes(.yMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 24, 8)
                    ' The count written here is the vertex count, which is also the number of
                    ' points CalcContentLength reserves space for.
                    b = BitConverter.GetBytes(.Count)
                    Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest + 32, 4)
                    ' 12 + 36 = 48, the first point's position. The M and Z variants below set 48
                    ' directly.
                    byteOffest = byteOffest + 36
                    For i = 1 To .Count
                        With mvarVertices(i)
                            d = BitConverter.GetBytes(.X_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            d = BitConverter.GetBytes(.Y_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                            byteOffest = byteOffest + 16
                        End With
                    Next i
                End With


            Case eShapeType.shpMultiPointM
                With mvarVertices
                    d = BitConverter.GetBytes(.xMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    d = BitConverter.GetBytes(.yMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    d = BitConverter.GetBytes(.xMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 16, 8)
                    d = BitConverter.GetBytes(.yMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 24, 8)
                    b = BitConverter.GetBytes(.Count)
                    Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest + 32, 4)
                    ' Set absolutely, not relative to the 12 above; the value is the same either
                    ' way.
                    byteOffest = 48

                    For i = 1 To .Count
                        With mvarVertices(i)
                            d = BitConverter.GetBytes(.X_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            d = BitConverter.GetBytes(.Y_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                            byteOffest = byteOffest + 16
                        End With
                    Next i

                    ' After the points, at 48 + 16n, come the M range and then one measure per
                    ' point. Example with 2 points: range at 80, measures at 96 and 104, ending at
                    ' 112, which equals 8 + (56 + 2*24) bytes.
                    If Not IsDBNull(.mMin) Then
                        d = BitConverter.GetBytes(CDbl(.mMin))
                    Else
                        d = BitConverter.GetBytes(-1.1E+38)
                    End If
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    If Not IsDBNull(.mMax) Then
                        d = BitConverter.GetBytes(CDbl(.mMax))
                    Else
                        d = BitConverter.GetBytes(-1.1E+38)
                    End If
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    ' The measures follow the M range directly, in the same order as the points.
                    byteOffest = byteOffest + 16 'now the measure for all points

                    For i = 1 To .Count
                        With mvarVertices(i)
                            If Not IsDBNull(.Measure) Then
                                d = BitConverter.GetBytes(CDbl(.Measure))
                            Else
                                d = BitConverter.GetBytes(-1.1E+38)
                            End If
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            byteOffest = byteOffest + 8
                        End With
                    Next i
                End With


            Case eShapeType.shpMultiPointZ
                With mvarVertices
                    d = BitConverter.GetBytes(.xMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    d = BitConverter.GetBytes(.yMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    d = BitConverter.GetBytes(.xMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 16, 8)
                    d = BitConverter.GetBytes(.yMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 24, 8)
                    b = BitConverter.GetBytes(.Count)
                    Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest + 32, 4)
                    ' The Z variant adds a Z range and one Z per point between the XY block and
                    ' the M block, which is the extra 16 + 8n bytes in CalcContentLength.
                    byteOffest = 48

                    For i = 1 To .Count
                        With mvarVertices(i)
                            d = BitConverter.GetBytes(.X_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            d = BitConverter.GetBytes(.Y_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                            byteOffest = byteOffest + 16
                        End With
                    Next i

                    ' Unlike the M range, zMin and zMax are written as plain doubles with no
                    ' DBNull check.
                    d = BitConverter.GetBytes(.zMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    d = BitConverter.GetBytes(.zMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    byteOffest = byteOffest + 16

                    ' One Z value per point, in vertex order, 8 bytes each.
                    For i = 1 To .Count
                        With mvarVertices(i)
                            d = BitConverter.GetBytes(.Z_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            byteOffest = byteOffest + 8
                        End With
                    Next i

                    ' Same M-range and per-point measure block as in the M variant, now starting
                    ' after the Z values.
                    If Not IsDBNull(.mMin) Then
                        d = BitConverter.GetBytes(CDbl(.mMin))
                    Else
                        d = BitConverter.GetBytes(-1.1E+38)
                    End If
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)

                    If Not IsDBNull(.mMax) Then
                        d = BitConverter.GetBytes(CDbl(.mMax))
                    Else
                        d = BitConverter.GetBytes(-1.1E+38)
                    End If
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    byteOffest = byteOffest + 16  'now the measure for all points

                    For i = 1 To .Count
                        With mvarVertices(i)
                            If Not IsDBNull(.Measure) Then
                                d = BitConverter.GetBytes(CDbl(.Measure))
                            Else
                                d = BitConverter.GetBytes(-1.1E+38)
                            End If
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            byteOffest = byteOffest + 8
                        End With
                    Next i
                End With

            ' The layout is the box at 12–43, the part count at 44, the point count at 48, then
            ' one 4-byte start index per part, then 16 bytes of X and Y per point.
            Case eShapeType.shpPolygon, eShapeType.shpPolyLine
                With mvarVertices

                    d = BitConverter.GetBytes(.xMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    d = BitConverter.GetBytes(.yMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    d = BitConverter.GetBytes(.xMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 16, 8)
                    d = BitConverter.GetBytes(.yMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 24, 8)
                    ' The loop below writes one start index per member of mvarParts, and
                    ' CalcContentLength reserves 4 bytes per member, so NoOfParts must equal
                    ' mvarParts.Count for readers to find the points where this code puts them.
                    b = BitConverter.GetBytes(CInt(.NoOfParts))
                    Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest + 32, 4)
                    b = BitConverter.GetBytes(.Count)
                    Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest + 36, 4)
                    byteOffest = byteOffest + 40

                    'Write the parts index array to bytearray ShapeFileHeaderRecordBuffer
                    For i = 1 To mvarParts.Count
                        With mvarParts(i)
                            'Write them zerobased!! (done with the -1)
                            b = BitConverter.GetBytes(.Begins - 1)
                            ' Begins is a 1-based vertex position. A part that starts at the first
                            ' vertex is stored as 0, and one starting at vertex 5 is stored as 4.
                            Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest, 4)
                            'add a 4 byte "step" counter
                            byteOffest = byteOffest + 4
                        End With
                    Next i

                    'Write the points to bytearray ShapeFileHeaderRecordBuffer
                    For i = 1 To .Count
                        With mvarVertices(i)

                            ' Points follow the part array at 52 + 4p, 16 bytes each, in
                            ' collection order, so each part's start index refers to this order.
                            d = BitConverter.GetBytes(.X_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            d = BitConverter.GetBytes(.Y_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                            'add another 16 byte "step" counter
                            byteOffest = byteOffest + 16
                        End With
                    Next i
                End With

            ' Same as the plain polygon layout, followed by the M range and one measure per point,
            ' which is the extra 16 + 8n bytes.
            Case eShapeType.shpPolygonM, eShapeType.shpPolyLineM
                With mvarVertices

                    d = BitConverter.GetBytes(.xMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    d = BitConverter.GetBytes(.yMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    d = BitConverter.GetBytes(.xMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 16, 8)
                    d = BitConverter.GetBytes(.yMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 24, 8)
                    b = BitConverter.GetBytes(CInt(.NoOfParts))
                    Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest + 32, 4)
                    b = BitConverter.GetBytes(.Count)
                    Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest + 36, 4)
                    byteOffest = byteOffest + 40

                    'Write the parts index array to bytearray ShapeFileHeaderRecordBuffer
                    For i = 1 To mvarParts.Count
                        With mvarParts(i)
                            'Write them zerobased!! (done with the -1)
                            b = BitConverter.GetBytes(.Begins - 1)
                            Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest, 4)
                            'add a 4 byte "step" counter
                            byteOffest = byteOffest + 4
                        End With
                    Next i

                    'Write the points to bytearray ShapeFileHeaderRecordBuffer
                    For i = 1 To .Count
                        With mvarVertices(i)

                            d = BitConverter.GetBytes(.X_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            d = BitConverter.GetBytes(.Y_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                            'add another 16 byte "step" counter
                            byteOffest = byteOffest + 16
                        End With
                    Next i

                    ' The M range sits right after the last point. DBNull ends are written as the
                    ' -1.1E+38 sentinel, just like missing per-point measures.
                    If Not IsDBNull(.mMin) Then
                        d = BitConverter.GetBytes(CDbl(.mMin))
                    Else
                        d = BitConverter.GetBytes(-1.1E+38)
                    End If
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)

                    If Not IsDBNull(.mMax) Then
                        d = BitConverter.GetBytes(CDbl(.mMax))
                    Else
                        d = BitConverter.GetBytes(-1.1E+38)
                    End If
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    byteOffest = byteOffest + 16  'now the measure for all points

                    For i = 1 To .Count
                        With mvarVertices(i)
                            If Not IsDBNull(.Measure) Then
                                d = BitConverter.GetBytes(CDbl(.Measure))
                            Else
                                d = BitConverter.GetBytes(-1.1E+38)
                            End If
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            byteOffest = byteOffest + 8
                        End With
                    Next i
                End With

            ' The Z variant orders its data as XY points, then the Z range, then Z values, then
            ' the M range, then measures. This is the 76 + 4p + 32n bytes of CalcContentLength.
            Case eShapeType.shpPolygonZ, eShapeType.shpPolyLineZ
                With mvarVertices

                    d = BitConverter.GetBytes(.xMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    d = BitConverter.GetBytes(.yMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    d = BitConverter.GetBytes(.xMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 16, 8)
                    d = BitConverter.GetBytes(.yMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 24, 8)
                    b = BitConverter.GetBytes(CInt(.NoOfParts))
                    Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest + 32, 4)
                    b = BitConverter.GetBytes(.Count)
                    Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest + 36, 4)
                    byteOffest = byteOffest + 40

                    'Write the parts index array to bytearray ShapeFileHeaderRecordBuffer
                    For i = 1 To mvarParts.Count
                        With mvarParts(i)
                            'Write them zerobased!! (done with the -1)
                            b = BitConverter.GetBytes(.Begins - 1)
                            Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest, 4)
                            'add a 4 byte "step" counter
                            byteOffest = byteOffest + 4
                        End With
                    Next i

                    'Write the points to bytearray ShapeFileHeaderRecordBuffer
                    For i = 1 To .Count
                        With mvarVertices(i)

                            d = BitConverter.GetBytes(.X_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            d = BitConverter.GetBytes(.Y_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                            'add another 16 byte "step" counter
                            byteOffest = byteOffest + 16
                        End With
                    Next i

                    ' The Z range is placed after all XY pairs, so its offset depends on the point
                    ' count: 52 + 4p + 16n.
                    d = BitConverter.GetBytes(.zMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    d = BitConverter.GetBytes(.zMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    byteOffest = byteOffest + 16

                    For i = 1 To .Count
                        With mvarVertices(i)
                            d = BitConverter.GetBytes(.Z_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            byteOffest = byteOffest + 8
                        End With
                    Next i

                    If Not IsDBNull(.mMin) Then
                        d = BitConverter.GetBytes(CDbl(.mMin))
                    Else
                        d = BitConverter.GetBytes(-1.1E+38)
                    End If
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    If Not IsDBNull(.mMax) Then
                        d = BitConverter.GetBytes(CDbl(.mMax))
                    Else
                        d = BitConverter.GetBytes(-1.1E+38)
                    End If
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    byteOffest = byteOffest + 16  'now the measure for all points

                    For i = 1 To .Count
                        With mvarVertices(i)
                            If Not IsDBNull(.Measure) Then
                                d = BitConverter.GetBytes(CDbl(.Measure))
                            Else
                                d = BitConverter.GetBytes(-1.1E+38)
                            End If
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            byteOffest = byteOffest + 8
                        End With
                    Next i
                End With


            ' A multi-patch record has the same header as a polygon but adds a second per-part
            ' array of part types after the start indices. That is why CalcContentLength counts 8
            ' bytes per part here.
            Case eShapeType.shpMultiPatch
                With mvarVertices
                    d = BitConverter.GetBytes(.xMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    d = BitConverter.GetBytes(.yMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    d = BitConverter.GetBytes(.xMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 16, 8)
                    d = BitConverter.GetBytes(.yMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 24, 8)
                    b = BitConverter.GetBytes(CInt(.NoOfParts))
                    Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest + 32, 4)
                    b = BitConverter.GetBytes(.Count)
                    Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest + 36, 4)
                    byteOffest = byteOffest + 40


                    'Write the parts index array to bytearray ShapeFileHeaderRecordBuffer
                    For i = 1 To mvarParts.Count
                        With mvarParts(i)
                            'Write them zerobased!! (done with the -1)
                            b = BitConverter.GetBytes(.Begins - 1)
                            Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest, 4)
                            'add a 4 byte "step" counter
                            byteOffest = byteOffest + 4
                        End With
                    Next i
                    'Write the types of parts to bytearray ShapeFileHeaderRecordBuffer
                    For i = 1 To mvarParts.Count
                        With mvarParts(i)
                            ' The part-type array is parallel to the start array above: the i-th
                            ' type belongs to the part whose start was the i-th entry.
                            b = BitConverter.GetBytes(CInt(.PartType))
                            Buffer.BlockCopy((b), 0, ShapeFileHeaderRecordBuffer, byteOffest, 4)
                            'add a 4 byte "step" counter
                            byteOffest = byteOffest + 4
                        End With
                    Next i

                    'Write the points to bytearray ShapeFileHeaderRecordBuffer
                    For i = 1 To .Count
                        With mvarVertices(i)

                            d = BitConverter.GetBytes(.X_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            d = BitConverter.GetBytes(.Y_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                            'add another 16 byte "step" counter
                            byteOffest = byteOffest + 16
                        End With
                    Next i

                    ' From here on the layout matches the polygon Z variant: Z range, Z values, M
                    ' range, measures.
                    d = BitConverter.GetBytes(.zMin)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    d = BitConverter.GetBytes(.zMax)
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    byteOffest = byteOffest + 16

                    For i = 1 To .Count
                        With mvarVertices(i)
                            d = BitConverter.GetBytes(.Z_Cord)
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            byteOffest = byteOffest + 8
                        End With
                    Next i

                    If Not IsDBNull(.mMin) Then
                        d = BitConverter.GetBytes(CDbl(.mMin))
                    Else
                        d = BitConverter.GetBytes(-1.1E+38)
                    End If
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                    If Not IsDBNull(.mMax) Then
                        d = BitConverter.GetBytes(CDbl(.mMax))
                    Else
                        d = BitConverter.GetBytes(-1.1E+38)
                    End If
                    Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest + 8, 8)
                    byteOffest = byteOffest + 16  'now the measure for all points

                    For i = 1 To .Count
                        With mvarVertices(i)
                            If Not IsDBNull(.Measure) Then
                                d = BitConverter.GetBytes(CDbl(.Measure))
                            Else
                                d = BitConverter.GetBytes(-1.1E+38)
                            End If
                            Buffer.BlockCopy((d), 0, ShapeFileHeaderRecordBuffer, byteOffest, 8)
                            byteOffest = byteOffest + 8
                        End With
                    Next i
                End With


        End Select


        'now update the ShapeFile's global Bounding Box
        With mvarVertices
            'testing the bounding box to zero is a very quick way
            'of testing entire bounding box. All should be filled...
            If mvarShapeFileXMin + mvarShapeFileXMax + _
                mvarShapeFileYMin + mvarShapeFileYMax = 0 Then
                'First Shape with data is loaded reset the bounding box
                mvarShapeFileXMin = .xMin
                ' The box fields start at zero, so the first written shape lands here and its box,
                ' including Z, is taken as is. M ends at or below -1.0E+38 are the no-data
                ' sentinel and make the file-wide value DBNull. A DBNull M end leaves the field
                ' unchanged.
                mvarShapeFileXMax = .xMax
                mvarShapeFileYMin = .yMin
                mvarShapeFileYMax = .yMax
                mvarShapeFileZMin = .zMin
                mvarShapeFileZMax = .zMax
                If Not IsDBNull(.mMin) Then
                    ' For example, an mMin of -1.1E+38 (the value written for a missing measure)
                    ' gives DBNull, while an mMin of 3.5 is stored as 3.5.
                    If .mMin < -1.0E+38 Then
                        mvarShapeFileMMin = System.DBNull.Value
                    Else
                        mvarShapeFileMMin = .mMin
                    End If
                End If
                If Not IsDBNull(.mMax) Then
                    If .mMax < -1.0E+38 Then
                        mvarShapeFileMMax = System.DBNull.Value
                    Else
                        mvarShapeFileMMax = .mMax
                    End If
                End If
            Else
                ' Null shapes do not widen the file box. Other shapes take the element-wise min
                ' and max with the box built so far.
                If Not mvarShapeType = eShapeType.shpNull Then
                    mvarShapeFileXMin = Min(.xMin, mvarShapeFileXMin)
                    mvarShapeFileXMax = Max(.xMax, mvarShapeFileXMax)
                    mvarShapeFileYMin = Min(.yMin, mvarShapeFileYMin)
                    mvarShapeFileYMax = Max(.yMax, mvarShapeFileYMax)
                    mvarShapeFileZMin = Min(.zMin, mvarShapeFileZMin)
                    mvarShapeFileZMax = Max(.zMax, mvarShapeFileZMax)
                    If Not IsDBNull(.mMin) Then
                        ' Only real measures count. The first real one replaces a DBNull file
                        ' value outright, and later ones take the min or max.
                        If .mMin > -1.0E+38 Then _
                            mvarShapeFileMMin = If(IsDBNull(mvarShapeFileMMin), .mMin, Min(.mMin, mvarShapeFileMMin))
                    End If
                    If Not IsDBNull(.mMax) Then
                        If .mMax > -1.0E+38 Then _
                            mvarShapeFileMMax = If(IsDBNull(mvarShapeFileMMax), .mMax, Max(.mMax, mvarShapeFileMMax))
                    End If
                End If
            End If
        End With

        'Make binary file changes
        ShpFile = File.Open(mvarShapeFile, FileMode.Open, FileAccess.ReadWrite)

        'Update new pointer
        ShpFile.Seek((RoundedLength + 4) * 2, SeekOrigin.Begin)

        'write the created new array to the file from 0 to nwlength of the array.
        ShpFile.Write(ShapeFileHeaderRecordBuffer, 0, ContentLength * 2 + 8)

        'Update the file header with the new length
        'data is in 16 bit words
        FileLength = CInt(ShpFile.Length)
        ' The file length in bytes is measured after the record was written and halved into words,
        ' then stored big-endian at byte 24. For example, a 128-byte file stores 64.
        b = BitConverter.GetBytes(CInt(FileLength / 2))
        'needs to go at the biggEND
        Array.Reverse(b)
        ShpFile.Seek(24, SeekOrigin.Begin)
        ShpFile.Write(b, 0, 4)
        ' The index entry was written earlier in this call, so this length already includes it.
        ' For example, two records give 100 + 16 = 116 bytes, which is 58 words.
        FileLength = CInt(IdxFile.Length)
        b = BitConverter.GetBytes(CInt(FileLength / 2))
        Array.Reverse(b)
        IdxFile.Seek(24, SeekOrigin.Begin)
        IdxFile.Write(b, 0, 4)

        'and then write those in LITTLEND
        'Write to the SHP file and Saving the new sizes (BigEND..)
        ShpFile.Seek(36, SeekOrigin.Begin)
        ' Both headers use the same layout from byte 36: Xmin, Ymin, Xmax, Ymax, Zmin, Zmax, Mmin,
        ' Mmax as little-endian doubles. Each value is therefore written to both streams in this
        ' order.
        IdxFile.Seek(36, SeekOrigin.Begin)

        ' X and Y are written interleaved (XMin, YMin, then XMax, YMax), not as an X range
        ' followed by a Y range.
        d = BitConverter.GetBytes(mvarShapeFileXMin)
        ShpFile.Write(d, 0, 8)
        IdxFile.Write(d, 0, 8)
        d = BitConverter.GetBytes(mvarShapeFileYMin)
        ShpFile.Write(d, 0, 8)
        IdxFile.Write(d, 0, 8)

        d = BitConverter.GetBytes(mvarShapeFileXMax)
        ShpFile.Write(d, 0, 8)
        IdxFile.Write(d, 0, 8)
        d = BitConverter.GetBytes(mvarShapeFileYMax)
        ShpFile.Write(d, 0, 8)
        IdxFile.Write(d, 0, 8)

        d = BitConverter.GetBytes(mvarShapeFileZMin)
        ShpFile.Write(d, 0, 8)
        IdxFile.Write(d, 0, 8)
        d = BitConverter.GetBytes(mvarShapeFileZMax)
        ShpFile.Write(d, 0, 8)
        IdxFile.Write(d, 0, 8)

        ' Nothing means no record has set an M bound yet, and DBNull means only sentinel measures
        ' were seen. Both are written as 0.0.
        If IsDBNull(mvarShapeFileMMin) Or IsNothing(mvarShapeFileMMin) Then
            d = BitConverter.GetBytes(0.0)
        Else
            d = BitConverter.GetBytes(CDbl(mvarShapeFileMMin))
        End If
        ShpFile.Write(d, 0, 8)
        IdxFile.Write(d, 0, 8)

        If IsDBNull(mvarShapeFileMMax) Or IsNothing(mvarShapeFileMMax) Then
            d = BitConverter.GetBytes(0.0)
        Else
            d = BitConverter.GetBytes(CDbl(mvarShapeFileMMax))
        End If
        ShpFile.Write(d, 0, 8)
        IdxFile.Write(d, 0, 8)

        'Close the files
        ShpFile.Close()
        ' Both files are closed on every call, so each record write reopens them and no handle is
        ' held between calls.
        IdxFile.Close()
        'close the Vertice true write to memory.
        mvarVerticeChange = False

    End Sub

    ''' <summary>
    ''' The content length, in 16-bit words, of the record WriteShapeRecord writes for the current
    ''' shape: the bytes after the 8-byte record header.
    ''' </summary>
    Private Function CalcContentLength() As Integer
        ' Vertex and part counts drive the variable-length part of every layout. Point types
        ' ignore both counts.
        Dim Points As Integer = mvarVertices.Count
        Dim PartCount As Integer = mvarParts.Count

        ' Each case gives the content size in bytes, including the 4-byte shape type, and the last
        ' line halves it. Example: a polyline with 2 parts and 5 points gives 44 + 8 + 80 = 132
        ' bytes, which is 66 words.
        Select Case mvarShapeType
            Case eShapeType.shpPoint
                CalcContentLength = 20
            Case eShapeType.shpPointM
                CalcContentLength = 28
            Case eShapeType.shpPointZ
                CalcContentLength = 36
            Case eShapeType.shpMultiPoint
                ' 4 bytes of type, 32 of box, 4 of count, then 16 bytes of X and Y per point.
                CalcContentLength = 40 + Points * 16
            Case eShapeType.shpMultiPointM
                ' The M variant adds a 16-byte M range and 8 bytes per point, and the Z variant
                ' adds the same again for Z, which gives 72 + 32n.
                CalcContentLength = 56 + Points * 24
            Case eShapeType.shpMultiPointZ
                CalcContentLength = 72 + Points * 32
            Case eShapeType.shpPolygon, eShapeType.shpPolyLine
                CalcContentLength = 44 + PartCount * 4 + Points * 16
            Case eShapeType.shpPolygonM, eShapeType.shpPolyLineM
                CalcContentLength = 60 + PartCount * 4 + Points * 24
            Case eShapeType.shpPolygonZ, eShapeType.shpPolyLineZ
                CalcContentLength = 76 + PartCount * 4 + Points * 32
            Case eShapeType.shpMultiPatch
                ' 8 bytes per part because multi-patch stores both a start index and a part type
                ' for each part.
                CalcContentLength = 76 + PartCount * 8 + Points * 32
            Case Else
                ' The null shape and any type without a case: only the 4-byte type, which is 2
                ' words. WriteShapeRecord writes nothing after the type for these.
                CalcContentLength = 4
        End Select

        ' Integer division. Every byte count above is even, so nothing is lost in the halving.
        CalcContentLength = CalcContentLength \ 2
    End Function

#End Region
End Class
