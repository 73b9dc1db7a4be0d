Imports ClosedXML.Excel

''' <summary>
''' Each test writes its workbook with ClosedXML into a fresh temp folder, so no test reads
''' another's files, and then checks the text or file the library produces from it.
''' </summary>
Public Class ExcelJobsTests

    ''' <summary>Writes a workbook with one sheet per entry, each filled from its rows.</summary>
    Private Shared Function WriteWorkbook(ByVal fileName As String, ParamArray sheets As (Name As String, Rows As Object()())()) As String
        Using book As New XLWorkbook()
            For Each sheet In sheets
                Dim ws = book.Worksheets.Add(sheet.Name)
                For r = 0 To sheet.Rows.Length - 1
                    For c = 0 To sheet.Rows(r).Length - 1
                        ' ClosedXML numbers cells from 1, so row 0, column 0 of the arrays lands
                        ' in A1. FromObject keeps the value's type, so a Date becomes a date cell
                        ' rather than text.
                        ws.Cell(r + 1, c + 1).Value = XLCellValue.FromObject(sheet.Rows(r)(c))
                    Next
                Next
            Next
            book.SaveAs(fileName)
        End Using
        ' The path is returned so that a caller can write the workbook and keep its name in one
        ' statement.
        Return fileName
    End Function

    Private Shared Function NewFolder() As String
        Return Directory.CreateTempSubdirectory("valet").FullName
    End Function

    <Fact>
    Public Sub OneSheetBecomesTabText()
        Dim dir = NewFolder()
        ' The second data row's "b " has a trailing space on purpose.
        Dim book = WriteWorkbook(Path.Combine(dir, "Sales.xlsx"),
            ("Data", {New Object() {"Name", "Amount", "When"}, New Object() {"a", 1.5, New Date(2024, 1, 15)}, New Object() {"b ", 2, New Date(2023, 6, 30)}}))
        Dim target = Path.Combine(dir, "sales.txt")

        Dim sheet = ValetXLStoCSVfile(book, target, False)

        Assert.NotNull(sheet)
        ' Expects the trailing space trimmed, 1.5 written as "1.5", the whole number 2 as "2",
        ' dates as yyyy-MM-dd and tabs between fields.
        Assert.Equal({"Name" & vbTab & "Amount" & vbTab & "When", "a" & vbTab & "1.5" & vbTab & "2024-01-15", "b" & vbTab & "2" & vbTab & "2023-06-30"}, File.ReadAllLines(target))

        Dim flat = Path.Combine(dir, "flat.txt")
        ' The sheet returned by the conversion is saved again in flat mode. A REC_ID column of "ID
        ' " plus ten digits, counted from 1, is expected in front, and an ID_Counter column of 1
        ' at the end.
        SS_SaveTextFile(sheet, flat, True)
        Assert.Equal({"REC_ID" & vbTab & "Name" & vbTab & "Amount" & vbTab & "When" & vbTab & "ID_Counter",
                      "ID 0000000001" & vbTab & "a" & vbTab & "1.5" & vbTab & "2024-01-15" & vbTab & "1",
                      "ID 0000000002" & vbTab & "b" & vbTab & "2" & vbTab & "2023-06-30" & vbTab & "1"}, File.ReadAllLines(flat))
    End Sub

    <Fact>
    Public Sub SheetsWithTheSameHeaderAreMerged()
        Dim dir = NewFolder()
        ' North and South share the header Name, Qty, but Other starts with Code, so only some
        ' sheets match.
        Dim book = WriteWorkbook(Path.Combine(dir, "Regions.xlsx"),
            ("North", {New Object() {"Name", "Qty"}, New Object() {"a", 1}, New Object() {"b", 2}}),
            ("Other", {New Object() {"Code", "Qty"}, New Object() {"z", 9}}),
            ("South", {New Object() {"Name", "Qty"}, New Object() {"c", 3}}))
        Dim target = Path.Combine(dir, "regions.txt")

        Assert.NotNull(ValetXLStoCSVfile(book, target, False))

        ' Expects the matching sheets stacked under one header, led by a column named after the
        ' workbook file that holds each row's sheet name. Other's row does not appear.
        Assert.Equal({"Regions" & vbTab & "Name" & vbTab & "Qty", "North" & vbTab & "a" & vbTab & "1", "North" & vbTab & "b" & vbTab & "2", "South" & vbTab & "c" & vbTab & "3"},
                     File.ReadAllLines(target))

        ' In flat mode the records are numbered through all merged sheets.
        Assert.NotNull(ValetXLStoCSVfile(book, target, True))
        ' The same target is written twice, and only the flat lines are expected, so the second
        ' call replaces the file rather than appending to it.
        Assert.Equal({"REC_ID" & vbTab & "Regions" & vbTab & "Name" & vbTab & "Qty" & vbTab & "ID_Counter",
                      "ID 0000000001" & vbTab & "North" & vbTab & "a" & vbTab & "1" & vbTab & "1",
                      "ID 0000000002" & vbTab & "North" & vbTab & "b" & vbTab & "2" & vbTab & "1",
                      "ID 0000000003" & vbTab & "South" & vbTab & "c" & vbTab & "3" & vbTab & "1"}, File.ReadAllLines(target))
    End Sub

    <Fact>
    Public Sub UnreadableWorkbooksGiveNothing()
        Dim dir = NewFolder()
        Dim notExcel = Path.Combine(dir, "data.csv")
        File.WriteAllText(notExcel, "a,b")
        Dim broken = Path.Combine(dir, "broken.xlsx")
        File.WriteAllText(broken, "not a workbook")

        ' Both a file without an Excel extension and an .xlsx that is not a workbook are expected
        ' to give Nothing, not an exception.
        Assert.Null(ValetXLStoCSVfile(notExcel, Path.Combine(dir, "1.txt"), False))
        Assert.Null(ValetXLStoCSVfile(broken, Path.Combine(dir, "2.txt"), False))
    End Sub

    <Fact>
    Public Sub TwbxGivesItsLargestWorkbook()
        Dim dir = NewFolder()
        Dim content = Path.Combine(dir, "content")
        Directory.CreateDirectory(Path.Combine(content, "Data", "Extracts"))
        WriteWorkbook(Path.Combine(content, "Data", "small.xlsx"), ("S", {New Object() {"a"}}))
        Dim big = WriteWorkbook(Path.Combine(content, "Data", "Extracts", "big.xlsx"),
            ("B", Enumerable.Range(1, 200).Select(Function(i) New Object() {"row " & i, i}).ToArray))
        Dim archive = Path.Combine(dir, "report.twbx")
        ' CreateFromDirectory stores the folder's contents, not the folder itself, so the entries
        ' are Data/small.xlsx and Data/Extracts/big.xlsx.
        IO.Compression.ZipFile.CreateFromDirectory(content, archive)

        Dim extracted = TWBXextractXLSXs(New FileInfo(archive))

        ' Expects the 200-row workbook, which is the larger file, to be written next to the
        ' archive under its own name with its bytes unchanged.
        Assert.Equal(Path.Combine(dir, "big.xlsx"), extracted)
        Assert.Equal(File.ReadAllBytes(big), File.ReadAllBytes(extracted))
    End Sub

End Class
