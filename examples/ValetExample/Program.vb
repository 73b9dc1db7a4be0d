' Prints what the library guesses of each column of a text file or Excel workbook.
' Usage: ValetExample <file> [encoding, utf-8 by default]
Module Program
    Sub Main(args As String())
        Dim fileName = Path.GetFullPath(args(0))
        Dim encoding = If(args.Length > 1, args(1), "utf-8")

        ValetDateNamesLoad()

        ' A workbook is turned into tab-separated UTF-8 text first.
        If Path.GetExtension(fileName).ToLower.Contains(".xls") Then
            Dim textFile = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(fileName) & ".txt")
            If ValetXLStoCSVfile(fileName, textFile, False) Is Nothing Then
                Console.WriteLine("Cannot read the workbook " & args(0))
                Return
            End If
            fileName = textFile
            encoding = "utf-8"
        End If

        Dim sample As Dictionary(Of Integer, String()) = Nothing
        Dim valet = VLTSetValet(args(0), Path.GetFileNameWithoutExtension(args(0)), fileName, False, sample, False, False, False, False, encoding)
        If valet Is Nothing Then
            Console.WriteLine("Cannot read " & args(0))
            Return
        End If

        For Each col In valet.Params.ColsParams
            Console.WriteLine($"{col.BoardName}: numeric {col.ColSeemsNumeric}, date {col.ColSeemsDate}, time {col.ColSeemsTime} (name: {ColBoardNameIsTime(col.BoardName)}), " &
                              $"values {col.MinValueSampled} to {col.MaxValueSampled}, years {col.MinYearSampled} to {col.MaxYearSampled}")
        Next
        Console.WriteLine($"Rows: {valet.Params.Rmax + 1}")
    End Sub
End Module
