' Searches the records of a shapefile-backed table, either by a text query on the dbf attributes
' or by a point on the geometry, and recomputes the overall bounding extents stored in the .shp
' and .shx headers. FindFirst reads each dbf record line through ReadShapeDBFRecord and tests it
' with FindFromQuery, which cuts the query into sections and has ResolveSQLFromText resolve each
' against the record text. FindbyCoord loads each record with MoveTo and tests the point with
' IsPointOnLine and FindCrossover. Whichever search ran last stores its query or its point and
' sets mvarFindXY, so FindFirst or FindbyCoord must run before FindNext, which repeats that same
' search from the record after the current one. The encoding helpers turn record bytes into text
' using the code page chosen by mvarLanguage.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class ShapeFiles

    ''' <summary>
    ''' FindFirst and FindNext clear both flags to False before they search.
    ''' </summary>
    Dim mvarBOF As Boolean
    Dim mvarEOF As Boolean

    'Find X, Y
    Dim mvarFindQuery As String
    ''' <summary>
    ''' These hold the point of the last FindbyCoord, and mvarFindQuery above holds the last
    ''' FindFirst text; FindNext picks one of them according to mvarFindXY.
    ''' </summary>
    Dim mvarFindX As Double
    Dim mvarFindY As Double

    ''' <summary>
    ''' Scans records from 1 in order and moves to the first whose dbf line satisfies the query. If
    ''' none does, mvarNoMatch stays True and the current record is left where it was. A query
    ''' naming a field that is not in the table raises an error from ResolveSQLFromText as soon as
    ''' the first record that is not flagged as deleted is tested.
    ''' </summary>
    Public Sub FindFirst(ByVal QueryString As String)

        Dim iRecord As Integer
        Dim sLine As String

        mvarEOF = False
        mvarBOF = False

        mvarNoMatch = True

        ' Kept so that FindNext can run the same query from the record after the current one.
        mvarFindQuery = QueryString

        ' Clearing the flag makes a later FindNext repeat this text query instead of a coordinate
        ' search.
        mvarFindXY = False

        For iRecord = 1 To mvarShapeCount

            ' A record whose flag byte is not a blank comes back as vbNullString, and
            ' FindFromQuery treats that as no match.
            sLine = ReadShapeDBFRecord(iRecord)

            If FindFromQuery(QueryString, sLine) Then

                MoveTo(iRecord)
                mvarNoMatch = False

                Exit For

            End If

        Next

    End Sub

    ''' <summary>
    ''' Continues the last search from the record after the current one. A text query is tested
    ''' record by record up to the end. For a point, the remaining range is handed to FindbyCoord in
    ''' a single call. If the current record is already the last, the loop does not run and NoMatch
    ''' stays True.
    ''' </summary>
    Public Sub FindNext()

        Dim iRecord As Integer
        Dim sLine As String

        mvarNoMatch = True

        mvarEOF = False
        mvarBOF = False

        ' After a FindbyCoord that found nothing and had no record current before it,
        ' mvarCurrentRecord is 0, so the search starts again at record 1.
        For iRecord = mvarCurrentRecord + 1 To mvarShapeCount

            If Not mvarFindXY Then

                sLine = ReadShapeDBFRecord(iRecord)

                If FindFromQuery(mvarFindQuery, sLine) Then

                    MoveTo(iRecord)
                    mvarNoMatch = False

                    Exit For

                End If

            Else

                ' FindbyCoord walks from iRecord to the end by itself, so this loop only supplies
                ' the start record and then exits after the single call.
                FindbyCoord(mvarFindX, mvarFindY, iRecord)
                Exit For

            End If

        Next

    End Sub

    ''' <summary>
    ''' From StartRecord on, moves to the first record whose shape holds the point: a point or
    ''' multipoint vertex equal to it, a polyline segment it lies on, or a polygon that contains
    ''' it or whose boundary it lies on. FindNext goes on with the same point. If none holds it,
    ''' NoMatch is True and the current record is left unchanged.
    ''' </summary>
    Public Sub FindbyCoord(ByVal X As Double, ByVal Y As Double, Optional ByVal StartRecord As Integer = 1)

        Dim iRecord As Integer
        Dim iCurrent As Integer
        Dim iPart As Integer
        Dim iVertice As Integer
        Dim iCrossovers As Integer

        ' Stored so that FindNext can resume the same point search.
        mvarFindX = X
        mvarFindY = Y
        mvarFindXY = True
        mvarNoMatch = True
        ' Kept because MoveTo below changes the current record for every record tested, and the
        ' start position is restored when nothing matches.
        iCurrent = mvarCurrentRecord

        For iRecord = StartRecord To mvarShapeCount

            ' Loads each record in turn, and the tests below read mvarRecordShapeType, mvarParts
            ' and mvarVertices as set for it.
            MoveTo(iRecord)
            ' The count is per record, so crossings found in one shape never carry over to the
            ' next.
            iCrossovers = 0

            Select Case mvarRecordShapeType

                Case eShapeType.shpPolyLine, eShapeType.shpPolyLineM, eShapeType.shpPolyLineZ, eShapeType.shpPolygon, eShapeType.shpPolygonM, eShapeType.shpPolygonZ

                    ' Over all rings, so that a point in a hole crosses an even number of times.
                    For iPart = 1 To mvarParts.Count
                        ' Vertices are paired as (previous, current) only between Begins and Ends
                        ' of one part, so no segment joins the last vertex of one ring to the
                        ' first vertex of the next.
                        For iVertice = mvarParts(iPart).Begins + 1 To mvarParts(iPart).Ends
                            With mvarVertices(iVertice - 1)
                                ' Lying on any segment is a match for lines and polygons alike,
                                ' and with a tolerance of 0 inside IsPointOnLine the point has to
                                ' lie exactly on the segment.
                                If IsPointOnLine(X, Y, .X_Cord, .Y_Cord, mvarVertices(iVertice).X_Cord, mvarVertices(iVertice).Y_Cord) Then mvarNoMatch = False
                                If FindCrossover(X, Y, .X_Cord, .Y_Cord, mvarVertices(iVertice).X_Cord, mvarVertices(iVertice).Y_Cord) Then iCrossovers = iCrossovers + 1
                            End With
                        Next
                    Next

                    ' An odd count means the point is inside under the even-odd rule, and it is
                    ' applied only to polygon types because a polyline encloses nothing. For
                    ' example, a point inside a square crosses its right edge once, and 1 Mod 2 =
                    ' 1 gives a match. Inside a hole it also crosses the hole's right edge, giving
                    ' 2 and no match unless it lies on a boundary.
                    If iCrossovers Mod 2 = 1 And mvarRecordShapeType <> eShapeType.shpPolyLine And mvarRecordShapeType <> eShapeType.shpPolyLineM And mvarRecordShapeType <> eShapeType.shpPolyLineZ Then mvarNoMatch = False

                Case Else

                    ' Points, multipoints and every other type match only when a vertex equals the
                    ' point exactly, with no tolerance.
                    For iVertice = 1 To mvarVertices.Count
                        If mvarVertices(iVertice).X_Cord = X And mvarVertices(iVertice).Y_Cord = Y Then mvarNoMatch = False
                    Next

            End Select

            ' Stops at the first record that matches and leaves it current.
            If Not mvarNoMatch Then Exit Sub

        Next

        ' With no match, goes back to the record that was current at the start, or to no record
        ' (0) if there was none.
        If iCurrent > 0 Then MoveTo(iCurrent) Else mvarCurrentRecord = 0

    End Sub

    ''' <summary>
    ''' Evaluates a query against one dbf record line. The query is cut into sections at " AND ", "
    ''' OR ", "(" and ")". Each section is resolved to True or False at once, and the results are
    ''' folded left to right with no precedence between AND and OR. Each bracketed run is first
    ''' folded on its own and then merged into the running result.
    ''' </summary>
    Private Function FindFromQuery(ByVal Query As String, ByVal InputLine As String) As Boolean

        Dim sSectionStr As String
        Dim sQuery As String
        Dim iOperator As Short
        Dim iParanthes As Short
        Dim bTotFind As Boolean
        Dim bGrupFind As Boolean
        Dim iParanthePrev As Short
        Dim iCount As Short
        Dim bQueryFind() As Boolean
        Dim iSearchOp() As Short
        Dim iSearchPar() As Short
        Dim iTotQs As Short
        Dim sOrQuery As String
        Dim sQueryNew As String = Nothing

        sQuery = Nothing
        sSectionStr = Nothing

        iCount = 0
        ReDim bQueryFind(0)
        ReDim iSearchOp(0)
        ReDim iSearchPar(0)

        bTotFind = False
        bGrupFind = False

        ' A deleted or empty record never matches: the function exits with its default value of
        ' False.
        If InputLine = Nothing Then Exit Function

        ' From here on, every quoted literal is delimited by single quotes.
        sQueryNew = Replace(Query, Chr(34), Chr(39)) 'double quotes become single quotes

        ' Without quotes the whole query is uppercased. With quotes, only the text outside them is
        ' uppercased, so field names and keywords match in any case while literals keep their
        ' case.
        If InStr(sQueryNew, Chr(39)) = 0 Then

            sOrQuery = UCase(sQueryNew)

        Else

            sQuery = sQueryNew

            Do Until InStr(sQuery, Chr(39)) = 0

                ' Each pass appends the text up to and including an opening quote in upper case,
                ' then the literal up to and including its closing quote unchanged. For example,
                ' name = 'Oslo' and x = 1 becomes NAME = 'Oslo' AND X = 1.
                sOrQuery = sOrQuery & UCase(Left(sQuery, InStr(sQuery, Chr(39))))
                sQuery = Right(sQuery, Len(sQuery) - InStr(sQuery, Chr(39)))
                sOrQuery = sOrQuery & Left(sQuery, InStr(sQuery, Chr(39)))
                sQuery = Right(sQuery, Len(sQuery) - InStr(sQuery, Chr(39)))

            Loop

            sOrQuery = sOrQuery & UCase(sQuery)

        End If

        iParanthes = 1
        iTotQs = 0
        sQuery = sOrQuery

        ' iParanthes numbers the runs of sections, starting at 1: each "(" and each ")" starts a
        ' new run, so that each bracketed group and the sections after it are runs of their own.
        Do While Len(Trim(sQuery)) > 0
            sSectionStr = Nothing

            ' Collects characters up to the next separator. AND and OR only separate when there
            ' are blanks on both sides, so "A=1 AND B=2" splits into two sections but "A=1AND B=2"
            ' does not.
            Do While Not Left(sQuery, 5) = " AND " And Not Left(sQuery, 4) = " OR " _
                                               And Not Left(sQuery, 1) = "(" _
                                               And Not Left(sQuery, 1) = ")" _
                                               And Len(sQuery) > 0
                sSectionStr = sSectionStr & Left(sQuery, 1)
                sQuery = Right(sQuery, Len(sQuery) - 1)

            Loop

            ' For an IN list, the parenthesised values are kept inside the section up to and
            ' including ")", so those brackets do not start a run. For example, CITY IN
            ' ('A','B') stays one section.
            If Right(sSectionStr, 4) = " IN " Then

                ' This is reached only when there is a blank between IN and "(". For CITY IN('A'),
                ' the section ends in "Y IN", so the "(" is read as a group bracket instead.
                Do Until Left(sQuery, 1) = ")"

                    sSectionStr = sSectionStr & Left(sQuery, 1)
                    sQuery = Right(sQuery, Len(sQuery) - 1)

                Loop

                sSectionStr = sSectionStr & Left(sQuery, 1)
                sQuery = Right(sQuery, Len(sQuery) - 1)

            End If

            '1. Get SQLstring
            If Len(sSectionStr) > 0 Then

                ' The arrays are indexed by section number starting at 1; index 0 stays unused
                ' unless the query begins with an operator.
                iTotQs = iTotQs + 1
                ReDim Preserve bQueryFind(iTotQs)
                ReDim Preserve iSearchOp(iTotQs)
                ReDim Preserve iSearchPar(iTotQs)

                ' Each section is resolved as soon as it is cut off, so an unknown field raises
                ' before the rest of the query is parsed.
                bQueryFind(iTotQs) = ResolveSQLFromText(sSectionStr, InputLine)
                iSearchPar(iTotQs) = iParanthes

            End If

            ' The operator after section i is stored at index i (1 = AND, 2 = OR).
            If Left(sQuery, 5) = " AND " Then

                sQuery = Right(sQuery, Len(sQuery) - 5)
                iSearchOp(iTotQs) = 1

            ElseIf Left(sQuery, 4) = " OR " Then

                sQuery = Right(sQuery, Len(sQuery) - 4)
                iSearchOp(iTotQs) = 2

            ElseIf Left(sQuery, 1) = "(" Then

                sQuery = Right(sQuery, Len(sQuery) - 1)
                ' Each "(" starts a new run number, so the sections inside the bracket form a run
                ' of their own.
                iParanthes = iParanthes + 1

            ElseIf Left(sQuery, 1) = ")" Then

                sQuery = Right(sQuery, Len(sQuery) - 1)
                ' A ")" also raises iParanthes, so the sections after a bracket form a new run
                ' instead of rejoining the run before the "(". Brackets therefore give flat,
                ' successive runs rather than nesting.
                iParanthes = iParanthes + 1

            End If

        Loop

        ' The first section seeds the result. With an empty query iTotQs is 0, the loop below does
        ' not run, and bQueryFind(0) is False, so nothing matches.
        bTotFind = bQueryFind(1)

        ' Sections of the same run fold into bTotFind one by one, using the operator that
        ' follows the previous section.
        For iCount = 2 To iTotQs

            ' The current section belongs to the same run as the one before it, so it is folded
            ' straight into bTotFind.
            If iSearchPar(iCount) = iSearchPar(iCount - 1) Then

                If bTotFind Then

                    If Not bQueryFind(iCount) Then

                        ' AND with a False section turns True into False, while a True section
                        ' leaves the result as it is.
                        If iSearchOp(iCount - 1) = 1 Then bTotFind = False

                    End If

                ElseIf bQueryFind(iCount) Then

                    ' OR with a True section lifts False to True, while AND leaves False as it is.
                    If iSearchOp(iCount - 1) = 2 Then bTotFind = True

                End If

                iOperator = iSearchOp(iCount - 1)

            Else

                ' A new run of sections is first folded into bGrupFind on its own, then merged
                ' into bTotFind through iOperator, the operator before it.
                iOperator = iSearchOp(iCount - 1)
                ' The group is seeded with its first section and then extended for as long as the
                ' run number stays the same.
                bGrupFind = bQueryFind(iCount)
                iParanthePrev = iSearchPar(iCount)
                iCount = iCount + 1

                Do Until iCount > iTotQs

                    If iSearchPar(iCount) = iParanthePrev Then

                        If bGrupFind Then

                            If Not bQueryFind(iCount) Then

                                If iSearchOp(iCount - 1) = 1 Then bGrupFind = False

                            End If

                        ElseIf bQueryFind(iCount) Then

                            If iSearchOp(iCount - 1) = 2 Then bGrupFind = True

                        End If

                    Else
                        ' The next run has begun, so the group is complete.
                        Exit Do

                    End If

                    iCount = iCount + 1

                Loop
                ' Steps back by one so that the For loop's own increment lands on the first
                ' section of the next run and does not skip it.
                iCount = iCount - 1

                ' The group is merged into bTotFind: False OR True gives True, True AND x gives x,
                ' and False AND x or True OR x leave bTotFind unchanged. For A=1 AND (B=2 OR C=3)
                ' with A True, B False and C True, the group is True and the result is True AND
                ' True, which is True.
                If Not bTotFind Then

                    If bGrupFind Then

                        If iOperator = 2 Then bTotFind = True

                    End If

                ElseIf iOperator = 1 Then

                    bTotFind = bGrupFind

                End If

            End If

        Next

        ' The function returns the value left after every section has been folded in.
        FindFromQuery = bTotFind

    End Function

    ''' <summary>
    ''' Resolves one section, "FIELD op value" with op one of =, <>, <, >, <=, >=, or "FIELD IN
    ''' (value, ...)", against the record line. A value is 'quoted text' or a number; numeric and
    ''' float fields compare as numbers, the others as text.
    ''' </summary>
    Private Function ResolveSQLFromText(ByVal Section As String, ByVal InputLine As String) As Boolean

        Dim sField As String
        Dim sOperator As String
        Dim sValues() As String
        Dim sValue As String
        Dim sContent As String
        Dim iPos As Integer
        Dim iField As Short
        Dim iCompare As Integer
        Dim bNumeric As Boolean

        ' The field name runs up to the first blank or comparison sign.
        Section = Trim(Section)
        ' The section arrives already uppercased outside its quotes, so sField can be compared
        ' with the uppercased field names below.
        iPos = 1
        Do While iPos <= Len(Section) AndAlso InStr(" =<>", Mid(Section, iPos, 1)) = 0
            iPos = iPos + 1
        Loop
        sField = Left(Section, iPos - 1)
        Section = Trim(Mid(Section, iPos))

        ' IN is handled as "=" against each listed value, and the section holds when any one of
        ' them is equal.
        If Left(Section, 3) = "IN " Or Left(Section, 3) = "IN(" Then
            sOperator = "="
            Section = Trim(Mid(Section, 3))
            ' Strips the outer brackets and then splits at commas, so ('A','B') gives the two
            ' values 'A' and 'B'.
            sValues = Split(Mid(Section, 2, Len(Section) - 2), ",")
        Else
            iPos = 1
            ' The operator is the run of "=", "<" and ">" characters after the field name. For POP
            ' >= 5 this gives the operator ">=" and the value " 5", which is trimmed later. An
            ' operator outside the six cases below leaves the result False.
            Do While iPos <= Len(Section) AndAlso InStr("=<>", Mid(Section, iPos, 1)) > 0
                iPos = iPos + 1
            Loop
            sOperator = Left(Section, iPos - 1)
            sValues = New String() {Mid(Section, iPos)}
        End If

        ' The field's text starts after the sizes of the fields before it.
        iPos = 1
        ' Fields lie back to back in the record line, and ReadShapeDBFRecord has already removed
        ' the flag byte, so position 1 is the first character of the first field. With fields of
        ' sizes 10 and 5, the second field starts at 11.
        For iField = 1 To mvarFieldCount
            If UCase(mvarShapeFields.Item(iField).FieldName) = sField Then Exit For
            iPos = iPos + mvarShapeFields.Item(iField).FieldSize
        Next
        ' When the loop ends without Exit For, iField is mvarFieldCount + 1.
        If iField > mvarFieldCount Then
            Err.Raise(-2147219484, , "Invalid Query: the field " + sField + " is not in the table")
        End If

        With mvarShapeFields.Item(iField)
            ' Leading and trailing blanks of the padded field are removed before the comparison.
            sContent = Trim(Mid(InputLine, iPos, .FieldSize))
            bNumeric = .FieldType = eFieldType.shpNumeric Or .FieldType = eFieldType.shpFloat
        End With

        For Each sValue In sValues
            sValue = Trim(sValue)
            ' A quoted value loses its first and last characters, which are the quotes.
            If Left(sValue, 1) = Chr(39) Then sValue = Mid(sValue, 2, Len(sValue) - 2)

            If bNumeric Then
                ' Val reads the leading numeric part of each string. For field text 12.5 against
                ' the value 3, the difference is 9.5 and the sign is 1.
                iCompare = Math.Sign(Val(sContent) - Val(sValue))
            Else
                ' A binary comparison is case-sensitive and ordinal, so 'oslo' does not equal
                ' 'Oslo'.
                iCompare = StrComp(sContent, sValue, CompareMethod.Binary)
            End If

            Select Case sOperator
                Case "=" : ResolveSQLFromText = iCompare = 0
                Case "<>" : ResolveSQLFromText = iCompare <> 0
                Case "<" : ResolveSQLFromText = iCompare < 0
                Case ">" : ResolveSQLFromText = iCompare > 0
                Case "<=" : ResolveSQLFromText = iCompare <= 0
                Case ">=" : ResolveSQLFromText = iCompare >= 0
            End Select

            ' The loop stops at the first value that satisfies the operator, which is what makes
            ' an IN list match on any of its entries.
            If ResolveSQLFromText Then Exit For
        Next

    End Function

    ''' <summary>
    ''' Reads one fixed-length record from the dbf file and decodes it with the table's code page.
    ''' It returns the record without its leading flag byte, or vbNullString when that flag is not a
    ''' blank.
    ''' </summary>
    Private Function ReadShapeDBFRecord(ByVal RecordNumber As Int32) As String

        ' The file is opened and closed again on every call, so a scan opens it once per record.
        Dim fs As System.IO.FileStream = System.IO.File.Open(mvarShapeDBF, System.IO.FileMode.Open, System.IO.FileAccess.Read)

        Dim RecordPos As Integer
        Dim StBytes() As Byte

        Dim sLine As String, fChar As String

        ' For example, with a header length of 65 and a record length of 20, record 3 starts at 65
        ' + 40 = 105.
        RecordPos = dbfHeaderLength + dbfRecordlength * (RecordNumber - 1)
        fs.Seek(RecordPos, IO.SeekOrigin.Begin)
        'get needed Bytes from stream

        ReDim StBytes(dbfRecordlength - 1)

        ' If fewer bytes are read near the end of the file, the remaining bytes stay zero and are
        ' cut off by ByteArrayToString.
        fs.Read(StBytes, 0, dbfRecordlength)

        'Convert bytes to string
        sLine = ByteArrayToString(StBytes)
        fChar = Left(sLine, 1)
        ' The first character is the record's flag, and only a blank there lets the record
        ' through.
        If Not fChar = Chr(32) Then

            ReadShapeDBFRecord = vbNullString

        Else

            ReadShapeDBFRecord = Mid(sLine, 2)

        End If

        fs.Close()

    End Function

    ''' <summary>
    ''' Decodes the bytes with the encoding chosen by mvarLanguage and cuts the text at the first
    ''' NUL character, so any zero padding is dropped.
    ''' </summary>
    Private Function ByteArrayToString(ByRef ByteArray() As Byte) As String

        ' Convert byte array to string
        Dim iPos As Integer

        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(GetCodePageName(mvarLanguage))
        Dim str As String = enc.GetString(ByteArray)

        iPos = InStr(str, vbNullChar)

        If iPos > 0 Then str = Left(str, iPos - 1)

        ByteArrayToString = str

    End Function

    ''' <summary>
    ''' Maps the code page to a single separator character, which is ".", "," or a blank, and falls
    ''' back to LocaleInfo(14) for any other language.
    ''' </summary>
    Private Function SetDelimiter(ByVal CodePage As eLanguage) As String

        Select Case CodePage

            Case eLanguage.Codepage_437_US_MSDOS '"Western European (DOS)"
                SetDelimiter = "."

            Case eLanguage.Codepage_737_Greek_MSDOS, _
                eLanguage.Codepage_852_EasernEuropean_MSDOS, _
                eLanguage.Codepage_1253_Greek_Windows, _
                eLanguage.Codepage_857_Turkish_MSDOS, _
                eLanguage.Codepage_861_Icelandic_MSDOS, _
                eLanguage.Codepage_865_Nordic_MSDOS, _
                eLanguage.Codepage_866_Russian_MSDOS, _
                eLanguage.Codepage_1250_Eastern_European_Windows, _
                eLanguage.Codepage_1254_Turkish_Windows
                SetDelimiter = ","

            Case eLanguage.Codepage_932_Japanese_Windows, _
                eLanguage.Codepage_936_Chinese_Windows, _
                eLanguage.Codepage_950_Chinese_Windows
                SetDelimiter = "."

            Case eLanguage.Codepage_1252_Windows_ANSI, _
               eLanguage.Codepage_1255_Hebrew_Windows, _
               eLanguage.Codepage_850_International_MSDOS, _
               eLanguage.Codepage_1256_Arabic_Windows
                SetDelimiter = "."

            Case eLanguage.Codepage_1251_Russian_Windows
                SetDelimiter = " "

            Case Else
                SetDelimiter = LocaleInfo(14)
        End Select

    End Function

    ''' <summary>
    ''' Returns the encoding name that Encoding.GetEncoding expects for each supported code page, or
    ''' the header name of the system's default encoding for any other value.
    ''' </summary>
    Private Function GetCodePageName(ByVal Language As eLanguage) As String

        'Encoding names of the code pages

        Select Case Language

            Case eLanguage.Codepage_437_US_MSDOS
                GetCodePageName = "IBM437"

            Case eLanguage.Codepage_737_Greek_MSDOS
                GetCodePageName = "ibm737"

            Case eLanguage.Codepage_850_International_MSDOS 'IBM multilingual Code Page 850
                GetCodePageName = "ibm850"

            Case eLanguage.Codepage_852_EasernEuropean_MSDOS
                GetCodePageName = "ibm852"

            Case eLanguage.Codepage_857_Turkish_MSDOS
                GetCodePageName = "ibm857"

            Case eLanguage.Codepage_861_Icelandic_MSDOS
                GetCodePageName = "ibm861"

            Case eLanguage.Codepage_865_Nordic_MSDOS
                GetCodePageName = "IBM865"

            Case eLanguage.Codepage_866_Russian_MSDOS
                GetCodePageName = "cp866"

            Case eLanguage.Codepage_932_Japanese_Windows
                GetCodePageName = "shift_jis"

            Case eLanguage.Codepage_936_Chinese_Windows
                GetCodePageName = "gb2312"

            Case eLanguage.Codepage_950_Chinese_Windows
                GetCodePageName = "big5"

            Case eLanguage.Codepage_1250_Eastern_European_Windows
                GetCodePageName = "windows-1250"

            Case eLanguage.Codepage_1251_Russian_Windows
                GetCodePageName = "windows-1251"

            Case eLanguage.Codepage_1252_Windows_ANSI
                GetCodePageName = "windows-1252"

            Case eLanguage.Codepage_1253_Greek_Windows
                GetCodePageName = "windows-1253"

            Case eLanguage.Codepage_1254_Turkish_Windows
                GetCodePageName = "windows-1254"

            Case eLanguage.Codepage_1255_Hebrew_Windows
                GetCodePageName = "windows-1255"

            Case eLanguage.Codepage_1256_Arabic_Windows
                GetCodePageName = "windows-1256"

            Case Else 'default system language

                GetCodePageName = System.Text.Encoding.Default.HeaderName

        End Select

    End Function

    ''' <summary>
    ''' Encodes text with the same encoding that ByteArrayToString decodes with, so text converted
    ''' one way can be converted back.
    ''' </summary>
    Private Function StrToByteArray(ByVal str As String) As Byte()

        ' Convert string to Byte array

        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(GetCodePageName(mvarLanguage))

        StrToByteArray = enc.GetBytes(str)

    End Function

    ''' <summary>
    ''' Walks the .shx index to find each record in the .shp file and reads that record's type and
    ''' box, plus its Z and M ranges where the type has them. It then writes the combined Xmin,
    ''' Ymin, Xmax, Ymax, Zmin, Zmax, Mmin and Mmax at byte 36 of both file headers. Both files are
    ''' opened for writing.
    ''' </summary>
    Private Sub CalcMBRofShape(ByVal ShapeFileName As String)

        Dim i As Integer
        Dim RecordOffset As Integer

        Dim BytesW1() As Byte

        Dim stream As System.IO.FileStream
        Dim stream2 As System.IO.FileStream
        Dim StBytes() As Byte

        Dim iNumRecords As Integer
        Dim dXMin As Double
        Dim dXMax As Double
        Dim dYMin As Double
        Dim dYMax As Double
        Dim dZMin As Double
        Dim dZMax As Double
        ' M extents are held as Object so that DBNull can stand for "no M data", as distinct from
        ' an M value of 0.
        Dim dMMin As Object
        Dim dMMax As Object

        Dim iShxFileLength As Integer

        Dim iNPoints As Integer
        Dim iNParts As Integer

        Dim iShpRecLen As Integer = 0
        Dim iShpRecOffset As Integer = 0

        Dim dXMin_Temp As Double
        Dim dXMax_Temp As Double
        Dim dYMin_Temp As Double
        Dim dYMax_Temp As Double
        Dim dZMin_Temp As Double
        Dim dZMax_Temp As Double
        Dim dMMin_Temp As Object
        Dim dMMax_Temp As Object

        Dim bytesA() As Byte
        Dim bExtents As Boolean

        iNumRecords = 0
        RecordOffset = 0

        ReDim BytesW1(3)
        ReDim bytesA(7)

        iNParts = 0
        iNPoints = 0

        dXMin_Temp = 0
        dYMin_Temp = 0
        dXMax_Temp = 0
        dYMax_Temp = 0
        dZMin_Temp = 0
        dZMax_Temp = 0
        dMMin_Temp = DBNull.Value
        dMMax_Temp = DBNull.Value

        dXMin = 0
        dYMin = 0
        dXMax = 0
        dYMax = 0
        dZMin = 0
        dZMax = 0
        dMMin = DBNull.Value
        dMMax = DBNull.Value

        iShxFileLength = 0

        'Open shape file
        stream = System.IO.File.Open(ShapeFileName, IO.FileMode.Open, IO.FileAccess.ReadWrite)
        'Open index file (shx) of the shape file
        stream2 = System.IO.File.Open(Left(ShapeFileName, Len(ShapeFileName) - 1) & "x", IO.FileMode.Open, IO.FileAccess.ReadWrite)

        iShxFileLength = stream2.Length

        ' A file of only its 100-byte header has no records, so nothing is written.
        If iShxFileLength <= 100 Then 'header length

            stream.Close()
            stream2.Close()
            Exit Sub

        Else

            ' Each index entry is 8 bytes long, so an index of 140 bytes holds 5 records.
            iNumRecords = (iShxFileLength - 100) / 8
            ReDim StBytes(31)

        End If

        For i = 1 To iNumRecords

            ' The first 4 bytes of each entry hold the record's offset.
            RecordOffset = 100 + (i - 1) * 8

            stream2.Seek(RecordOffset, IO.SeekOrigin.Begin)
            stream2.Read(BytesW1, 0, 4)

            Array.Reverse(BytesW1)  'big endian, offset in 16-bit words
            ' Offsets are stored in 16-bit words, so a stored 50 means byte 100.
            iShpRecOffset = System.BitConverter.ToInt32(BytesW1, 0) * 2

            ' The +4 skips the record number and reaches the content length.
            stream.Seek(iShpRecOffset + 4, IO.SeekOrigin.Begin)
            stream.Read(BytesW1, 0, 4)

            Array.Reverse(BytesW1)
            iShpRecLen = System.BitConverter.ToInt32(BytesW1, 0) * 2 'big endian, length in 16-bit words

            ' Record content starts after the 8-byte record header, and every later Seek is
            ' measured from this point.
            iShpRecOffset = iShpRecOffset + 8

            stream.Read(BytesW1, 0, 4)

            ' The shape type is little-endian, so unlike the two header integers above it is not
            ' reversed.
            mvarRecordShapeType = System.BitConverter.ToInt32(BytesW1, 0)

            ' These are reset for every record so that a record without Z or M does not inherit
            ' the values of the record before it.
            dZMin_Temp = 0
            dZMax_Temp = 0
            dMMin_Temp = DBNull.Value
            dMMax_Temp = DBNull.Value

            Select Case mvarRecordShapeType

                Case eShapeType.shpNull

                    dXMin_Temp = 0
                    dXMax_Temp = 0
                    dYMin_Temp = 0
                    dYMax_Temp = 0

                Case eShapeType.shpPoint, eShapeType.shpPointZ, eShapeType.shpPointM

                    ' The content after the type is X and Y, followed by Z and/or M depending on
                    ' the type, so X lies at 0 and Y at 8.
                    stream.Read(StBytes, 0, 32) 'X, Y and optional Z and M

                    dXMin_Temp = System.BitConverter.ToDouble(StBytes, 0)
                    dYMin_Temp = System.BitConverter.ToDouble(StBytes, 8)
                    dXMax_Temp = dXMin_Temp
                    dYMax_Temp = dYMin_Temp

                    Select Case mvarRecordShapeType

                        Case eShapeType.shpPointM

                            dMMin_Temp = System.BitConverter.ToDouble(StBytes, 16)
                            dMMax_Temp = dMMin_Temp

                        Case eShapeType.shpPointZ

                            dZMin_Temp = System.BitConverter.ToDouble(StBytes, 16)
                            ' A PointZ content of type, X, Y and Z is 28 bytes long, so any longer
                            ' content also carries M.
                            If iShpRecLen > 28 Then dMMin_Temp = System.BitConverter.ToDouble(StBytes, 16 + 8)
                            dZMax_Temp = dZMin_Temp
                            dMMax_Temp = dMMin_Temp

                    End Select

                Case Else

                    ' For every other type, the content after the shape type begins with the box.
                    stream.Read(StBytes, 0, 32) 'Bounding Box: four doubles -> xMin, yMin, xMax, yMax

                    dXMin_Temp = System.BitConverter.ToDouble(StBytes, 0)
                    dYMin_Temp = System.BitConverter.ToDouble(StBytes, 8)

                    dXMax_Temp = System.BitConverter.ToDouble(StBytes, 16)
                    dYMax_Temp = System.BitConverter.ToDouble(StBytes, 24)

                    Select Case mvarRecordShapeType

                        Case eShapeType.shpMultiPointM

                            'MultiPointM: Box, NumPoints, Points, M range, M values

                            stream.Seek(iShpRecOffset + 36, IO.SeekOrigin.Begin)
                            stream.Read(BytesW1, 0, 4)

                            iNPoints = System.BitConverter.ToInt32(BytesW1, 0)

                            ' M values start after NumPoints and the points, at 40 + 16 ×
                            ' NumPoints, and are present only when the content is longer than
                            ' that; with 3 points the M range is at 88.
                            If iShpRecLen > 40 + iNPoints * 16 Then

                                'Position of the M range
                                stream.Seek(iShpRecOffset + 40 + iNPoints * 16, IO.SeekOrigin.Begin)

                                stream.Read(bytesA, 0, 8)
                                dMMin_Temp = System.BitConverter.ToDouble(bytesA, 0)

                                stream.Read(bytesA, 0, 8)
                                dMMax_Temp = System.BitConverter.ToDouble(bytesA, 0)

                            End If

                        Case eShapeType.shpPolyLineM, eShapeType.shpPolygonM

                            'PolyLineM / PolygonM: Box, NumParts, NumPoints, Parts, Points, M range, M values

                            '1. NumParts Position 36 Bytes
                            stream.Seek(iShpRecOffset + 36, IO.SeekOrigin.Begin)
                            stream.Read(BytesW1, 0, 4)

                            iNParts = System.BitConverter.ToInt32(BytesW1, 0)

                            '2. NumPoints Position 40 Bytes
                            stream.Read(BytesW1, 0, 4)
                            iNPoints = System.BitConverter.ToInt32(BytesW1, 0)

                            ' With 1 part and 4 points, the M range would start at 44 + 4 + 64 =
                            ' 112.
                            If iShpRecLen > 44 + iNParts * 4 + iNPoints * 16 Then

                                '3. M Min Position
                                stream.Seek(iShpRecOffset + 44 + iNParts * 4 + iNPoints * 16, IO.SeekOrigin.Begin)

                                stream.Read(bytesA, 0, 8)
                                dMMin_Temp = System.BitConverter.ToDouble(bytesA, 0)

                                stream.Read(bytesA, 0, 8)
                                dMMax_Temp = System.BitConverter.ToDouble(bytesA, 0)

                            End If

                        Case eShapeType.shpMultiPointZ

                            'MultiPointZ: Box, NumPoints, Points, Z range, Z values, M range, M values

                            stream.Seek(iShpRecOffset + 36, IO.SeekOrigin.Begin)
                            stream.Read(BytesW1, 0, 4)
                            iNPoints = System.BitConverter.ToInt32(BytesW1, 0)

                            'Z range
                            stream.Seek(iShpRecOffset + 40 + iNPoints * 16, IO.SeekOrigin.Begin)

                            stream.Read(bytesA, 0, 8)
                            dZMin_Temp = System.BitConverter.ToDouble(bytesA, 0)

                            stream.Read(bytesA, 0, 8)
                            dZMax_Temp = System.BitConverter.ToDouble(bytesA, 0)

                            'M range exists if the record is long enough

                            If iShpRecLen > 56 + iNPoints * 24 Then

                                stream.Seek(iShpRecOffset + 56 + iNPoints * 24, IO.SeekOrigin.Begin)
                                stream.Read(bytesA, 0, 8)
                                dMMin_Temp = System.BitConverter.ToDouble(bytesA, 0)

                                stream.Read(bytesA, 0, 8)
                                dMMax_Temp = System.BitConverter.ToDouble(bytesA, 0)

                            End If

                        Case eShapeType.shpPolyLineZ, eShapeType.shpPolygonZ

                            'PolyLineZ / PolygonZ: Box, NumParts, NumPoints, Parts, Points, Z range, Z values, M range, M values

                            '1. NumParts Position 36 Bytes
                            stream.Seek(iShpRecOffset + 36, IO.SeekOrigin.Begin)
                            stream.Read(BytesW1, 0, 4)
                            iNParts = System.BitConverter.ToInt32(BytesW1, 0)

                            '2. NumPoints Position 40 Bytes
                            stream.Read(BytesW1, 0, 4)
                            iNPoints = System.BitConverter.ToInt32(BytesW1, 0)

                            '3. Z range
                            stream.Seek(iShpRecOffset + 44 + iNParts * 4 + iNPoints * 16, IO.SeekOrigin.Begin)
                            stream.Read(bytesA, 0, 8)
                            dZMin_Temp = System.BitConverter.ToDouble(bytesA, 0)

                            stream.Read(bytesA, 0, 8)
                            dZMax_Temp = System.BitConverter.ToDouble(bytesA, 0)

                            ' M follows the 16-byte Z range and 8 bytes of Z for each point, which
                            ' gives 60 + 24 per point + 4 per part.
                            If iShpRecLen > 60 + iNPoints * 24 + iNParts * 4 Then

                                stream.Seek(iShpRecOffset + 60 + iNPoints * 24 + iNParts * 4, IO.SeekOrigin.Begin)
                                stream.Read(bytesA, 0, 8)
                                dMMin_Temp = System.BitConverter.ToDouble(bytesA, 0)

                                stream.Read(bytesA, 0, 8)
                                dMMax_Temp = System.BitConverter.ToDouble(bytesA, 0)

                            End If

                        Case eShapeType.shpMultiPatch

                            'MultiPatch: Box, NumParts, NumPoints, Parts, PartTypes, Points, Z range, Z values, M range, M values

                            '1. NumParts Position 36 Bytes
                            stream.Seek(iShpRecOffset + 36, IO.SeekOrigin.Begin)
                            stream.Read(BytesW1, 0, 4)

                            iNParts = System.BitConverter.ToInt32(BytesW1, 0)

                            '2. NumPoints Position 40 Bytes
                            stream.Read(BytesW1, 0, 4)

                            iNPoints = System.BitConverter.ToInt32(BytesW1, 0)

                            '3. Z range
                            stream.Seek(iShpRecOffset + 44 + iNParts * 8 + iNPoints * 16, IO.SeekOrigin.Begin)
                            stream.Read(bytesA, 0, 8)
                            dZMin_Temp = System.BitConverter.ToDouble(bytesA, 0)

                            stream.Read(bytesA, 0, 8)
                            dZMax_Temp = System.BitConverter.ToDouble(bytesA, 0)

                            If iShpRecLen > 60 + iNPoints * 24 + iNParts * 8 Then

                                stream.Seek(iShpRecOffset + 60 + iNPoints * 24 + iNParts * 8, IO.SeekOrigin.Begin)
                                stream.Read(bytesA, 0, 8)
                                dMMin_Temp = System.BitConverter.ToDouble(bytesA, 0)

                                stream.Read(bytesA, 0, 8)
                                dMMax_Temp = System.BitConverter.ToDouble(bytesA, 0)

                            End If

                    End Select

            End Select

            'Calculate min max values of all shapes
            'M values below -1E+38 mean "no data"

            If Not IsDBNull(dMMin_Temp) Then

                ' Such values are turned into DBNull so that they take no part in the M range.
                If dMMin_Temp < -1.0E+38 Then dMMin_Temp = DBNull.Value

            End If

            If Not IsDBNull(dMMax_Temp) Then

                If dMMax_Temp < -1.0E+38 Then dMMax_Temp = DBNull.Value

            End If

            ' The running extents are replaced rather than merged until the first record that is
            ' not a null shape is taken.
            If Not bExtents Then

                dXMin = dXMin_Temp
                dXMax = dXMax_Temp
                dYMin = dYMin_Temp
                dYMax = dYMax_Temp
                dZMin = dZMin_Temp
                dZMax = dZMax_Temp
                dMMin = dMMin_Temp
                dMMax = dMMax_Temp
                ' Extents count as taken only after a non-null shape, so a null record at the
                ' start never pins the box at zero.
                bExtents = mvarRecordShapeType <> eShapeType.shpNull

            Else

                If Not mvarRecordShapeType = eShapeType.shpNull Then

                    dXMin = Min(dXMin_Temp, dXMin)
                    dXMax = Max(dXMax_Temp, dXMax)
                    dYMin = Min(dYMin_Temp, dYMin)
                    dYMax = Max(dYMax_Temp, dYMax)
                    dZMin = Min(dZMin_Temp, dZMin)
                    dZMax = Max(dZMax_Temp, dZMax)
                    ' A missing M is skipped, and the first real M replaces a DBNull extent
                    ' instead of being compared with it.
                    If Not IsDBNull(dMMin_Temp) Then dMMin = If(IsDBNull(dMMin), dMMin_Temp, Min(dMMin_Temp, dMMin))
                    If Not IsDBNull(dMMax_Temp) Then dMMax = If(IsDBNull(dMMax), dMMax_Temp, Max(dMMax_Temp, dMMax))

                End If

            End If

        Next

        'Now the extents are written into the file headers
        stream.Seek(36, IO.SeekOrigin.Begin)
        ' Byte 36 is where the header bounding box starts, and both files share the same header
        ' layout.
        stream2.Seek(36, IO.SeekOrigin.Begin)

        'Each value is written as a double
        bytesA = System.BitConverter.GetBytes(dXMin)
        stream.Write(bytesA, 0, 8)
        stream2.Write(bytesA, 0, 8)

        bytesA = System.BitConverter.GetBytes(dYMin)
        stream.Write(bytesA, 0, 8)
        stream2.Write(bytesA, 0, 8)

        bytesA = System.BitConverter.GetBytes(dXMax)
        stream.Write(bytesA, 0, 8)
        stream2.Write(bytesA, 0, 8)

        bytesA = System.BitConverter.GetBytes(dYMax)
        stream.Write(bytesA, 0, 8)
        stream2.Write(bytesA, 0, 8)

        bytesA = System.BitConverter.GetBytes(dZMin)
        stream.Write(bytesA, 0, 8)
        stream2.Write(bytesA, 0, 8)

        bytesA = System.BitConverter.GetBytes(dZMax)
        stream.Write(bytesA, 0, 8)
        stream2.Write(bytesA, 0, 8)

        ' With no M data in any record, 0 is written for the M extent.
        If IsDBNull(dMMin) Or IsNothing(dMMin) Then
            bytesA = System.BitConverter.GetBytes(0.0)
        Else
            bytesA = System.BitConverter.GetBytes(CDbl(dMMin))
        End If

        stream.Write(bytesA, 0, 8)
        stream2.Write(bytesA, 0, 8)

        If IsDBNull(dMMax) Or IsNothing(dMMax) Then
            bytesA = System.BitConverter.GetBytes(0.0)
        Else
            bytesA = System.BitConverter.GetBytes(CDbl(dMMax))
        End If

        stream.Write(bytesA, 0, 8)
        stream2.Write(bytesA, 0, 8)

        stream.Close()
        stream2.Close()

    End Sub

    ''' <summary>
    ''' Tests whether the point lies on the segment. It first rejects points outside the segment's
    ''' box, then handles vertical and horizontal segments directly. Otherwise it compares the
    ''' line's y at Px, and then its x at PY, with the point.
    ''' </summary>
    Private Function IsPointOnLine(ByVal Px As Double, ByVal PY As Double, _
                                   ByVal X1 As Double, ByVal Y1 As Double, _
                                   ByVal X2 As Double, ByVal Y2 As Double) As Boolean

        Dim deltaX As Double
        Dim deltaY As Double
        Dim intersectX As Double
        Dim intersectY As Double
        Dim M As Double
        Dim B As Double
        Dim xTolerance As Double

        'Snapping tolerance in Mapunits
        xTolerance = 0

        B = 0
        M = 0
        intersectY = 0
        intersectX = 0
        deltaX = 0
        deltaY = 0

        IsPointOnLine = False

        ' Y-Ranges

        If Y1 < Y2 Then

            ' The point must lie within the segment's Y range, whichever end is lower.
            If PY < Y1 - xTolerance Or PY > Y2 + xTolerance Then Exit Function

        Else
            If PY > Y1 + xTolerance Or PY < Y2 - xTolerance Then Exit Function

        End If

        ' X-Ranges

        If X1 < X2 Then
            If Px < X1 - xTolerance Or Px > X2 + xTolerance Then Exit Function

        Else

            If Px > X1 + xTolerance Or Px < X2 - xTolerance Then Exit Function

        End If

        ' A vertical segment is handled on its own because the slope below would divide by zero.
        If X2 - X1 = 0 Then

            If Math.Abs(Px - X1) <= xTolerance Then

                If Y1 < Y2 Then
                    If PY >= Y1 - xTolerance AndAlso PY <= Y2 + xTolerance Then IsPointOnLine = True

                Else
                    If PY >= Y2 - xTolerance AndAlso PY <= Y1 + xTolerance Then IsPointOnLine = True

                End If

            End If

        ElseIf Y2 - Y1 = 0 Then

            If Math.Abs(PY - Y1) <= xTolerance Then
                If X1 < X2 Then
                    If Px >= X1 - xTolerance AndAlso Px <= X2 + xTolerance Then IsPointOnLine = True

                Else
                    If Px >= X2 - xTolerance AndAlso Px <= X1 + xTolerance Then IsPointOnLine = True

                End If

            End If

        Else

            'find the functions M and B such that y = Mx + B
            M = (Y2 - Y1) / (X2 - X1)
            ' For the segment (0,0)-(4,2), M is 0.5 and B is 0, so the point (2,1) gives 0.5 × 2 +
            ' 0 = 1, which equals PY and so lies on the line.
            B = Y1 - M * X1

            'find the intersection of the lines
            intersectY = M * Px + B
            If Math.Abs(intersectY - PY) <= xTolerance Then

                IsPointOnLine = True

            Else
                ' M is never 0 at this point because horizontal segments were handled above.
                intersectX = (PY - B) / M

                If Math.Abs(intersectX - Px) <= xTolerance Then
                    IsPointOnLine = True

                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Tests whether the ray from (Px, Py) towards +X crosses the segment from (X1, Y1) to
    ''' (X2, Y2). A segment counts when one end lies above the ray and the other on or below it,
    ''' so a vertex on the ray is counted once. With xTolerance, a crossing up to that far left
    ''' of the point counts too.
    ''' </summary>
    Private Function FindCrossover(ByVal Px As Double, ByVal PY As Double, _
                                   ByVal X1 As Double, ByVal Y1 As Double, _
                                   ByVal X2 As Double, ByVal Y2 As Double, _
                                   Optional ByVal xTolerance As Double = 0) As Boolean

        ' When both ends lie on the same side of the ray there is no crossing, and this also
        ' guarantees Y2 <> Y1 for the division below.
        If (Y1 > PY) = (Y2 > PY) Then Exit Function

        ' The X of the crossing is found by linear interpolation. For the segment (0,0)-(2,4) and
        ' PY = 2, the crossing X is 0 + 2 × 2 / 4 = 1, which counts when it is greater than Px.
        FindCrossover = X1 + (PY - Y1) * (X2 - X1) / (Y2 - Y1) > Px - xTolerance

    End Function

End Class
