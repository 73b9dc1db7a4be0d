''' <summary>
''' Checks the text-file side of the library against small files written to temp folders: column
''' naming and type guessing in VLTSetValet, row reading in VLTSetValetValues, quoted splitting, and
''' the flat-mode rewrites that add record ids. The tests write each file with WriteTemp and read it
''' through SetValet, which passes the same source names and UTF-8 each time and hands the sample
''' dictionary by reference, so the tests can see what VLTSetValet stores there. The time-name test
''' loads the name lists with ValetDateNamesLoad before calling ColBoardNameIsTime, as the example
''' program also does.
''' </summary>
Public Class TextJobsTests

    ''' <summary>Writes the lines to a new file in a folder of its own and returns its path.</summary>
    Friend Shared Function WriteTemp(ByVal name As String, ByVal text As String, Optional ByVal encoding As Text.Encoding = Nothing) As String
        Dim dir = Directory.CreateTempSubdirectory("valet").FullName
        Dim fileName = Path.Combine(dir, name)
        ' The default is UTF-8 without a byte-order mark, so the first header name starts with no
        ' extra character. Latin1 can be passed to test code-page reading.
        File.WriteAllText(fileName, text, If(encoding, New Text.UTF8Encoding(False)))
        Return fileName
    End Function

    Private Shared Function SetValet(ByVal fileName As String, ByVal isShared As Boolean, ByRef sample As Dictionary(Of Integer, String())) As TYPES_VLT.ValetClass
        Return VLTSetValet("source.txt", "Source", fileName, False, sample, isShared, False, False, False, "utf-8")
    End Function

    <Fact>
    Public Sub TimeNamesAreFoundTrimmedAndInAnyCase()
        ValetDateNamesLoad()
        ' Expects a French month name and a German year name with spaces around it to be found,
        ' but not "Quarter".
        Assert.Equal(TYPES_VLT.ColTypeTimeEnum.Month, ColBoardNameIsTime("mois"))
        Assert.Equal(TYPES_VLT.ColTypeTimeEnum.Year, ColBoardNameIsTime("  Jahr "))
        Assert.Equal(TYPES_VLT.ColTypeTimeEnum.None, ColBoardNameIsTime("Quarter"))
        Assert.Equal(TYPES_VLT.ColTypeTimeEnum.None, ColBoardNameIsTime("Amount"))

        ' Cmax 1 gives two column entries, and the overload reads the name of column 1 from the
        ' parameters.
        Dim params As New TYPES_VLT.ValetParamsClass(0, 1, False, False, False)
        params.ColsParams(1).BoardName = "Día"
        Assert.Equal(TYPES_VLT.ColTypeTimeEnum.Day, ColBoardNameIsTime(params, 1))
    End Sub

    <Fact>
    Public Sub SetValetTellsColumnTypesApart()
        ' There are seven columns, and the last two names differ only in case.
        Dim fileName = WriteTemp("data.txt",
            "Name" & vbTab & "Amount" & vbTab & "When" & vbTab & "Code" & vbTab & "Year" & vbTab & "Qty" & vbTab & "qty" & vbLf &
            "a" & vbTab & "12.5" & vbTab & "2024-01-15" & vbTab & "007" & vbTab & "2019" & vbTab & "1" & vbTab & "2" & vbLf &
            "b" & vbTab & "3" & vbTab & "2023-06-30" & vbTab & "008" & vbTab & "2020" & vbTab & "22" & vbTab & "3" & vbLf &
            "c" & vbTab & "100" & vbTab & "2022-12-01" & vbTab & "009" & vbTab & "2021" & vbTab & "333" & vbTab & "4" & vbLf)
        Dim sample As Dictionary(Of Integer, String()) = Nothing

        Dim valet = SetValet(fileName, False, sample)

        Assert.Equal(vbTab, valet.ColsSeparator)
        Assert.False(valet.HasTextQualifier)
        ' There are three data rows, so the last row index is 2, and the final line feed adds no
        ' row.
        Assert.Equal(2, valet.Params.Rmax)
        Dim cols = valet.Params.ColsParams
        ' The duplicate name is matched without regard to case and gets " (2)".
        Assert.Equal({"Name", "Amount", "When", "Code", "Year", "Qty", "qty (2)"}, cols.Select(Function(p) p.BoardName))
        Assert.True(cols(0).ColAllowDownwardReplication)

        Assert.True(cols(1).ColSeemsNumeric)
        ' The minimum is 3, not 100, so the values are compared as numbers; as text, "100" would
        ' sort first.
        Assert.Equal(3.0, cols(1).MinValueSampled)
        Assert.Equal(100.0, cols(1).MaxValueSampled)

        Assert.True(cols(2).ColSeemsDate)
        Assert.False(cols(2).ColSeemsNumeric)
        Assert.Equal(2022S, cols(2).MinYearSampled)
        Assert.Equal(2024S, cols(2).MaxYearSampled)

        ' With its leading zeros, Code is expected to be neither numeric, date nor time.
        Assert.False(cols(3).ColSeemsNumeric)
        Assert.False(cols(3).ColSeemsDate)
        Assert.False(cols(3).ColSeemsTime)

        Assert.False(cols(4).ColSeemsNumeric)
        ' The values 2019 to 2021 under "Year" are expected to count as time rather than numeric.
        Assert.True(cols(4).ColSeemsTime)

        Assert.True(cols(5).ColSeemsNumeric)
        Assert.Equal({"a", "b", "c"}, valet.Values(0))
        ' Values stay text exactly as read, so the leading zeros survive.
        Assert.Equal({"007", "008", "009"}, valet.Values(3))
        ' Same instance: the dictionary handed back through sample is the Values dictionary
        ' itself, not a copy.
        Assert.Same(valet.Values, sample)
        Assert.Equal(2, valet.Params.RmaxSample)
    End Sub

    <Fact>
    Public Sub SetValetReadsQuotedCommaFiles()
        ' A row without the separator and a blank last line are skipped.
        Dim fileName = WriteTemp("quoted.csv", "Name,Note" & vbLf & """Smith, J"",x" & vbLf & "lonely" & vbLf & "Doe,""say """"hi""""""" & vbLf & vbLf)

        Dim valet = SetValet(fileName, False, Nothing)

        Assert.Equal(",", valet.ColsSeparator)
        Assert.True(valet.HasTextQualifier)
        ' Only two records are kept, so Rmax is 1.
        Assert.Equal(1, valet.Params.Rmax)
        ' The arrays are expected to keep four slots while only the first two are filled; the
        ' quotes are removed and a doubled quote becomes one.
        Assert.Equal({"Smith, J", "Doe", Nothing, Nothing}, valet.Values(0))
        Assert.Equal({"x", "say ""hi""", Nothing, Nothing}, valet.Values(1))
    End Sub

    <Fact>
    Public Sub SetValetReadsOneColumnAndEmptyLastFields()
        ' A file with no separator at all still reads as a single column.
        Dim valet = SetValet(WriteTemp("one.txt", "Name" & vbLf & "a" & vbLf & "b" & vbLf), False, Nothing)
        Assert.Equal("Name", valet.Params.ColsParams(0).BoardName)
        Assert.Equal({"a", "b"}, valet.Values(0))

        valet = SetValet(WriteTemp("tabs.txt", "Name" & vbTab & "Note" & vbLf & "a" & vbTab & vbLf & "b" & vbTab & vbLf), False, Nothing)
        ' A trailing tab leaves an empty last field, and the rows are still kept.
        Assert.Equal(1, valet.Params.Rmax)
        Assert.Equal({"a", "b"}, valet.Values(0))
        Assert.False(valet.Params.ColsParams(0).ColSeemsNumeric)
    End Sub

    <Fact>
    Public Sub SetValetGivesNothingForAnEmptyFirstLine()
        ' An empty header line is expected to give Nothing.
        Assert.Null(SetValet(WriteTemp("empty.txt", vbLf & "a" & vbTab & "b" & vbLf), False, Nothing))
    End Sub

    <Fact>
    Public Sub SharedSourcesAreCappedAndLargeFilesSampled()
        ' There are two rows more than the cap, and each Id is its row number.
        Dim rows = VLT_RMAX_MAX + 2
        Dim text As New Text.StringBuilder("Id" & vbTab & "V" & vbLf)
        For r = 0 To rows - 1
            text.Append(r).Append(vbTab).Append("x").Append(vbLf)
        Next
        Dim fileName = WriteTemp("big.txt", text.ToString)
        Dim sample As Dictionary(Of Integer, String()) = Nothing

        Dim direct = SetValet(fileName, False, sample)
        Assert.Equal(rows, direct.Values(0).Length)
        Assert.Equal(VLT_SAMPLE_RECS_NR, direct.Params.RmaxSample)
        ' The second sampled Id is "10000", so the sample is not simply the first rows.
        Assert.Equal("10000", sample(0)(1))

        Dim sharedValet = SetValet(fileName, True, sample)
        ' A shared source is cut to VLT_RMAX_MAX + 1 rows, while the direct read keeps them all.
        Assert.Equal(VLT_RMAX_MAX + 1, sharedValet.Values(0).Length)
        Assert.Equal(VLT_RMAX_MAX, sharedValet.Params.Rmax)
    End Sub

    <Fact>
    Public Sub SetValetValuesSkipsShortRecords()
        Dim rmax = 2
        ' Trace: Cmax 2, rmax 2, data rows "1;2;3", "4;5" and "7;8;9". The short "4;5" is dropped
        ' and rmax falls to 1, so column 0 holds "1" and "7", and its third slot stays Nothing.
        Dim values = VLTSetValetValues(WriteTemp("short.txt", "a;b;c" & vbLf & "1;2;3" & vbLf & "4;5" & vbLf & "7;8;9"), 2, rmax, ";", False, True, "utf-8")
        Assert.Equal(1, rmax)
        Assert.Equal({"1", "7", Nothing}, values(0))

        ' A short record at the end shrinks Rmax too.
        rmax = 3
        ' With a blank line added as well, rmax 3 falls to 1, and "9" moves up to row 1.
        values = VLTSetValetValues(WriteTemp("blank.txt", "a;b;c" & vbLf & "1;2;3" & vbLf & "4;5" & vbLf & "7;8;9" & vbLf & vbLf), 2, rmax, ";", False, True, "utf-8")
        Assert.Equal(1, rmax)
        Assert.Equal("9", values(2)(1))

        rmax = 5
        ' Asking for rows 0 to 5 when only two data rows exist is expected to throw.
        Assert.Throws(Of BoardSharedStructures.BoardServerException)(
            Sub() VLTSetValetValues(WriteTemp("few.txt", "a;b" & vbLf & "1;2" & vbLf & "3;4"), 1, rmax, ";", False, True, "utf-8"))
    End Sub

    <Fact>
    Public Sub SplitKeepsQuotedSeparators()
        ' A separator inside quotes stays in the field, and the quotes are removed.
        Assert.Equal({"x", "a;b", "c"}, SplitEvenWithQualifiers("x;""a;b"";c", ";"))
        Assert.Equal({"x", "y"}, SplitEvenWithQualifiers("x;y", ";"))
        Assert.Equal({"no separator"}, SplitEvenWithQualifiers("no separator", ";"))
    End Sub

    <Fact>
    Public Sub FlatModeAddsRecordIdsAndCounter()
        ' The file is written in Latin1 and read as windows-1252, so "Année" must come out
        ' unchanged.
        Dim source = WriteTemp("source.txt", "Année;Value" & vbLf & "x;1" & vbLf & "y;2" & vbLf, Text.Encoding.Latin1)
        Dim target = Path.Combine(Path.GetDirectoryName(source), "flat.txt")

        ValetTXTtoCSVfileFlatMode(source, target, "windows-1252")

        Assert.Equal({"REC_ID;Année;Value;ID_Counter", "ID 0000000001;x;1;1", "ID 0000000002;y;2;1"}, File.ReadAllLines(target))

        ' A shorter result replaces the whole file, and an empty last field stays in its column.
        File.WriteAllText(source, "A" & vbTab & "B" & vbLf & "x" & vbTab & vbLf)
        ValetTXTtoCSVfileFlatMode(source, target, "utf-8")
        Assert.Equal({"REC_ID" & vbTab & "A" & vbTab & "B" & vbTab & "ID_Counter", "ID 0000000001" & vbTab & "x" & vbTab & vbTab & "1"}, File.ReadAllLines(target))
    End Sub

    <Fact>
    Public Sub FlatIncrementalModeRenumbersInPlace()
        Dim fileName = WriteTemp("flat.txt", "REC_ID" & vbTab & "A" & vbLf & "ID 0000000001" & vbTab & "x" & vbLf & "ID 0000000002" & vbTab & "y" & vbLf)

        ' Numbering restarts from the given start: the first record becomes 500 + 1. The header is
        ' kept and only the REC_ID values change.
        ValetTXTtoCSVfileFlatIncrementalMode(fileName, 500, "utf-8")

        Assert.Equal({"REC_ID" & vbTab & "A", "ID 0000000501" & vbTab & "x", "ID 0000000502" & vbTab & "y"}, File.ReadAllLines(fileName))
    End Sub

End Class
