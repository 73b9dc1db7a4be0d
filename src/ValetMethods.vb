' Turns a delimited text file or an Excel workbook into the column store that a Valet object
' holds, and guesses a type for each column along the way. VLTSetValet reads the header and up to
' 100,000 lines to guess numeric, date and time-period columns. It counts the data rows in a
' second pass, calls VLTSetValetValues for a third pass that fills one string array per column,
' and then builds a thinned preview sample. The file routines write tab-separated UTF-8 text,
' optionally with a numbered record-ID column and a counter column that the incremental routine
' renumbers. ValetDateNamesLoad must run before either ColBoardNameIsTime overload, since both
' read the dictionary it fills.
Imports System.IO

Imports FarPoint.Win.Spread
Imports FarPoint.Win.Spread.Model

Imports BoardSharedStructures
Imports BoardSharedStructures.BoardServerException
Imports BoardSharedStructures.BoardErrorCodes
Imports BoardUtilities.Utils


Public Module ValetMethods

    ''' <summary>
    ''' Target number of preview rows once a large load is thinned: for 1,000 rows the step is 10,
    ''' giving rows 0, 10, … 1000.
    ''' </summary>
    Public Const VLT_SAMPLE_RECS_NR As Integer = 100
    Public Const VLT_CD_RATIO As Single = 0.85
    Public Const VLT_TEXT_QUALIFIER As String = """"
    ''' <summary>
    ''' Row cap for loads from shared sources and for the preview sampling range.
    ''' </summary>
    Public Const VLT_RMAX_MAX As Integer = 1000000
    ''' <summary>
    ''' Number of data lines after the header that are read for type guessing.
    ''' </summary>
    Public Const VLT_SAMPLE_RECS As Integer = 100000

    Public Const VLT_FLAT_REC_ID_HEADER As String = "REC_ID"
    Public Const VLT_FLAT_REC_ID_PREFIX As String = "ID "
    Public Const VLT_FLAT_REC_ID_FORMAT As String = "0000000000"
    ''' <summary>
    ''' Length of a formatted record ID: the 3-character prefix plus 10 digits, for example "ID
    ''' 0000000007". The incremental renumbering cuts exactly this many leading characters, so the
    ''' prefix and format must stay in step with it.
    ''' </summary>
    Public Const VLT_FLAT_REC_ID_LENGTH As Integer = 13
    Public Const VLT_FLAT_COUNTER_HEADER As String = "ID_Counter"

    Public ServerSharedFilesFullPathName As Dictionary(Of String, String)

    Public ValetTimeNames As Dictionary(Of String, TYPES_VLT.ColTypeTimeEnum)
    ''' <summary>
    ''' Fills the lookup of period names in several languages, keyed in upper case so lookups can
    ''' ignore case. Only month, year and day names map to a real period; bimonth, quarter and week
    ''' names map to None. Calling it again replaces the dictionary, so repeated calls do not hit
    ''' duplicate keys.
    ''' </summary>
    Public Sub ValetDateNamesLoad()

        ValetTimeNames = New Dictionary(Of String, TYPES_VLT.ColTypeTimeEnum)
        ValetTimeNames.Add("Month".ToUpper, TYPES_VLT.ColTypeTimeEnum.Month)
        ValetTimeNames.Add("Bimonth".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)
        ValetTimeNames.Add("Quarter".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)
        ValetTimeNames.Add("Year".ToUpper, TYPES_VLT.ColTypeTimeEnum.Year)
        ValetTimeNames.Add("Day".ToUpper, TYPES_VLT.ColTypeTimeEnum.Day)
        ValetTimeNames.Add("Week".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)
        ValetTimeNames.Add("Mois".ToUpper, TYPES_VLT.ColTypeTimeEnum.Month)
        ValetTimeNames.Add("Bimestre".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)
        ValetTimeNames.Add("Trimestre".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)
        ValetTimeNames.Add("Année".ToUpper, TYPES_VLT.ColTypeTimeEnum.Year)
        ValetTimeNames.Add("Jour".ToUpper, TYPES_VLT.ColTypeTimeEnum.Day)
        ValetTimeNames.Add("Sémaine".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)
        ValetTimeNames.Add("Monat".ToUpper, TYPES_VLT.ColTypeTimeEnum.Month)
        ValetTimeNames.Add("ZweiMonate".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)
        ValetTimeNames.Add("Quartal".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)
        ValetTimeNames.Add("Jahr".ToUpper, TYPES_VLT.ColTypeTimeEnum.Year)
        ValetTimeNames.Add("Tag".ToUpper, TYPES_VLT.ColTypeTimeEnum.Day)
        ValetTimeNames.Add("Woche".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)
        ValetTimeNames.Add("Mese".ToUpper, TYPES_VLT.ColTypeTimeEnum.Month)
        ValetTimeNames.Add("Anno".ToUpper, TYPES_VLT.ColTypeTimeEnum.Year)
        ValetTimeNames.Add("Giorno".ToUpper, TYPES_VLT.ColTypeTimeEnum.Day)
        ValetTimeNames.Add("Settimana".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)
        ValetTimeNames.Add("Mês".ToUpper, TYPES_VLT.ColTypeTimeEnum.Month)
        ValetTimeNames.Add("Ano".ToUpper, TYPES_VLT.ColTypeTimeEnum.Year)
        ValetTimeNames.Add("Dia".ToUpper, TYPES_VLT.ColTypeTimeEnum.Day)
        ValetTimeNames.Add("Semana".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)
        ValetTimeNames.Add("Mes".ToUpper, TYPES_VLT.ColTypeTimeEnum.Month)
        ValetTimeNames.Add("Año".ToUpper, TYPES_VLT.ColTypeTimeEnum.Year)
        ValetTimeNames.Add("Día".ToUpper, TYPES_VLT.ColTypeTimeEnum.Day)
        ValetTimeNames.Add("Månad".ToUpper, TYPES_VLT.ColTypeTimeEnum.Month)
        ValetTimeNames.Add("Tvåmonader".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)
        ValetTimeNames.Add("Kvartal".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)
        ValetTimeNames.Add("År".ToUpper, TYPES_VLT.ColTypeTimeEnum.Year)
        ValetTimeNames.Add("Dag".ToUpper, TYPES_VLT.ColTypeTimeEnum.Day)
        ValetTimeNames.Add("Vecka".ToUpper, TYPES_VLT.ColTypeTimeEnum.None)

    End Sub
    ''' <summary>
    ''' Looks up column c's board name, trimmed and upper-cased in the same way as the keys, so "
    ''' jahr " yields Year. A name that is not listed yields None, and so does a listed name such as
    ''' "Quarter".
    ''' </summary>
    Public Function ColBoardNameIsTime(ByVal VltParams As TYPES_VLT.ValetParamsClass, ByVal c As Integer) As TYPES_VLT.ColTypeTimeEnum

        If ValetTimeNames.Keys.Contains(VltParams.ColsParams(c).BoardName.Trim.ToUpper) Then _
            Return ValetTimeNames(VltParams.ColsParams(c).BoardName.Trim.ToUpper)

        Return TYPES_VLT.ColTypeTimeEnum.None

    End Function
    ''' <summary>
    ''' Same lookup as the other overload, applied to a free string; a null argument fails on Trim.
    ''' </summary>
    Public Function ColBoardNameIsTime(ByVal DateStringMaybe As String) As TYPES_VLT.ColTypeTimeEnum

        If ValetTimeNames.Keys.Contains(DateStringMaybe.Trim.ToUpper) Then _
            Return ValetTimeNames(DateStringMaybe.Trim.ToUpper)

        Return TYPES_VLT.ColTypeTimeEnum.None

    End Function
    ''' <summary>
    ''' Returns the four-digit year of any string Date.TryParse accepts under the current culture
    ''' ("2021-03-15" gives 2021), or 0 when parsing fails. Callers treat 0 as "not a date".
    ''' </summary>
    Private Function VLTtryParseTimeGetYear(ByVal fieldIn As String) As Short

        Dim dt As Date

        If Date.TryParse(fieldIn, dt) Then _
            Return Val(dt.ToString("yyyy"))

        Return 0

    End Function

    '''<summary>Set Valet from Txt source file</summary>
    '''<param name="FinalFileName">Full File Name of the Txt file</param>
    '''<param name="IsSharedSource">Set to TRUE if shared file is used instead of direct user upload</param>
    Public Function VLTSetValet(ByVal SourceFileName As String, ByVal DataSourceName As String, ByVal FinalFileName As String, ByVal RowsShowAll As Boolean,
                                ByRef ValuesSample As Dictionary(Of Integer, String()), ByVal IsSharedSource As Boolean,
                                ByVal FlatMode As Boolean, ByVal CodeDescMode As Boolean, ByVal BigData As Boolean,
                                ByVal Encoding As String) As TYPES_VLT.ValetClass

        ' Index of the last column taken from the header, or -1 until the header has been split.
        Dim CC As Integer

        ' Every column starts in both candidate sets and is removed as soon as a sampled value
        ' contradicts it.
        Dim colNr_seemsNumeric As New HashSet(Of Integer)
        Dim colNr_seemsDate As New HashSet(Of Integer)
        Dim col_NumericMin As New Dictionary(Of Integer, Double)
        Dim col_NumericMax As New Dictionary(Of Integer, Double)
        Dim col_DateMin As New Dictionary(Of Integer, Short)
        Dim col_DateMax As New Dictionary(Of Integer, Short)

        Dim col_ValetFieldMinLength As New Dictionary(Of Integer, Short)
        Dim col_ValetNotBlankFieldMinLength As New Dictionary(Of Integer, Short)
        Dim col_ValetFieldMaxLength As New Dictionary(Of Integer, Short)

        Dim Reca As String()
        Dim Via As String
        Dim IsQualifiers As Boolean
        Dim SampleValues0 As New Dictionary(Of Integer, String())
        Dim ColsSeparator As String = vbTab
        IsQualifiers = False
        Dim ret As TYPES_VLT.ValetClass

        CC = -1
        Try
            Dim R As Integer
            Dim Rmax As Integer

            Using FR As New BoardSharedStructures.BoardEncodedStreamReader(FinalFileName, Encoding)

                R = -1

                ' Only spaces are trimmed from lines, so an empty last field of a tab-separated line
                ' stays.
                Via = FR.ReadLine().TrimEnd(" "c)

                ' A missing or blank header means nothing can be loaded.
                If String.IsNullOrEmpty(Via) Then Return Nothing

                ' The separator is picked by precedence, tab then semicolon then comma, with tab
                ' as the default. A header "a;b,c" therefore splits on ";".
                If Via.Contains(vbTab) Then ColsSeparator = vbTab Else If Via.Contains(";") Then ColsSeparator = ";" Else If Via.Contains(",") Then ColsSeparator = ","

                Reca = SplitEvenWithQualifiers(Via, ColsSeparator)

                ' The header decides the column count. Sampled rows with a different field count
                ' are ignored by the statistics below.
                CC = Reca.Count - 1

                ' Sampling stops at the first blank line, at end of stream, or after
                ' VLT_SAMPLE_RECS lines, so R ends as the index of the last sampled row.
                For sampleNr = 1 To VLT_SAMPLE_RECS

                    Via = FR.ReadLine().TrimEnd(" "c)

                    If String.IsNullOrEmpty(Via) Then Exit For

                    R = R + 1

                    ' A quote anywhere in a sampled data line switches the whole later load to
                    ' qualifier-aware splitting.
                    If Not IsQualifiers AndAlso Via.Contains(VLT_TEXT_QUALIFIER) Then _
                        IsQualifiers = True

                    SampleValues0(R) = SplitEvenWithQualifiers(Via, ColsSeparator)

                    If FR.EndOfStream Then Exit For

                Next

            End Using

            ' CC stays -1 only when the header split yields no fields.
            If CC = -1 Then Return Nothing

            For c = 0 To CC

                ' Sentinel start values. Later tests compare against Single.MaxValue and
                ' Single.MinValue to tell whether any numeric value was recorded, so the sentinels
                ' and those tests must match.
                col_NumericMin(c) = Single.MaxValue
                col_NumericMax(c) = Single.MinValue
                col_DateMin(c) = Short.MaxValue
                col_DateMax(c) = Short.MinValue
                col_ValetFieldMinLength(c) = Short.MaxValue
                col_ValetNotBlankFieldMinLength(c) = Short.MaxValue
                col_ValetFieldMaxLength(c) = Short.MinValue

                colNr_seemsNumeric.Add(c)
                colNr_seemsDate.Add(c)

            Next

            ' For each column this gathers min and max lengths (blank and non-blank) and the
            ' numeric and year ranges seen so far, and drops the column from a candidate set on
            ' the first contradicting value.
            For rowNr = 0 To R

                If SampleValues0.Item(rowNr).Count - 1 <> CC Then Continue For

                For c = 0 To CC

                    Via = SampleValues0.Item(rowNr)(c)
                    col_ValetFieldMinLength(c) = Math.Min(col_ValetFieldMinLength(c), Via.Length)
                    If Not String.IsNullOrEmpty(Via) Then col_ValetNotBlankFieldMinLength(c) = Math.Min(col_ValetNotBlankFieldMinLength(c), Via.Length)
                    col_ValetFieldMaxLength(c) = Math.Max(col_ValetFieldMaxLength(c), Via.Length)

                    If colNr_seemsNumeric.Contains(c) AndAlso
                        Not String.IsNullOrEmpty(Via) Then

                        If IsNumeric(Via) Then

                            ' An integer with a leading zero, such as "0042", is treated as a
                            ' code, not a number, so the column stops being numeric.
                            If Via.Length > 1 AndAlso Via.StartsWith("0") AndAlso
                                Not Via.Contains(".") AndAlso Not Via.Contains(",") Then

                                colNr_seemsNumeric.Remove(c)

                            Else

                                ' Runs only on the last sampled row, and only when every sampled
                                ' value so far had the same length of at least 3 with no decimal
                                ' mark. A year-like range for length 4, 6 or 8 drops the numeric
                                ' flag; any other fixed length does as well. Example: values
                                ' 202301 through 202312 give length 6 and a range inside
                                ' 190000–210000, so the column is not numeric. In this branch the
                                ' last row's value is not added to the range.
                                If rowNr = R AndAlso col_ValetFieldMinLength(c) = col_ValetFieldMaxLength(c) AndAlso Via.Length >= 3 AndAlso
                                    Not Via.Contains(".") AndAlso Not Via.Contains(",") Then

                                    Select Case col_ValetFieldMinLength(c)

                                        Case 4

                                            If col_NumericMin(c) > 1900 AndAlso col_NumericMax(c) < 2100 Then
                                                colNr_seemsNumeric.Remove(c)
                                            End If

                                        Case 6 ' YYYYMM
                                            If col_NumericMin(c) > 190000 AndAlso col_NumericMax(c) < 210000 Then
                                                colNr_seemsNumeric.Remove(c)
                                            End If

                                        Case 8 ' YYYYMMDD
                                            If col_NumericMin(c) > 19000000 AndAlso col_NumericMax(c) < 21000000 Then
                                                colNr_seemsNumeric.Remove(c)
                                            End If

                                        Case Else
                                            colNr_seemsNumeric.Remove(c)

                                    End Select

                                Else

                                    ' Val reads the leading number of the string; the running min
                                    ' and max later feed the sampled range and the time-column
                                    ' test.
                                    col_NumericMin(c) = Math.Min(col_NumericMin(c), Val(Via))
                                    col_NumericMax(c) = Math.Max(col_NumericMax(c), Val(Via))

                                End If

                            End If

                        Else

                            colNr_seemsNumeric.Remove(c)

                        End If

                    End If

                    If colNr_seemsDate.Contains(c) AndAlso
                        Not String.IsNullOrEmpty(Via) Then

                        Dim TestValue = Via
                        Dim YearValue As Short

                        ' An 8-character value in a column whose numeric range so far fits
                        ' YYYYMMDD is rewritten with dashes before parsing, so "20230415" is tried
                        ' as "2023-04-15".
                        If Via.Length = 8 AndAlso col_NumericMin(c) < Single.MaxValue AndAlso col_NumericMax(c) > Single.MinValue AndAlso
                            col_NumericMin(c) > 19000000 AndAlso col_NumericMax(c) < 21000000 Then

                            TestValue = Via.Substring(0, 4) & "-" & Via.Substring(4, 2) & "-" & Via.Substring(6, 2)

                        End If

                        YearValue = VLTtryParseTimeGetYear(TestValue)

                        If YearValue = 0 Then

                            colNr_seemsDate.Remove(c)

                        Else

                            col_DateMin(c) = Math.Min(col_DateMin(c), YearValue)
                            col_DateMax(c) = Math.Max(col_DateMax(c), YearValue)

                        End If

                    End If

                Next

            Next

            ' After sampling, a column whose non-blank values all have one length above 3 (such as
            ' fixed-width IDs) is not numeric. A column that was blank in every sampled row is
            ' neither numeric nor date.
            For c = 0 To CC

                If col_ValetNotBlankFieldMinLength(c) = col_ValetFieldMaxLength(c) AndAlso
                    col_ValetFieldMaxLength(c) > 3 Then

                    If colNr_seemsNumeric.Contains(c) Then colNr_seemsNumeric.Remove(c)

                ElseIf col_ValetFieldMaxLength(c) = 0 Then ' Empty Field

                    If colNr_seemsNumeric.Contains(c) Then colNr_seemsNumeric.Remove(c)
                    If colNr_seemsDate.Contains(c) Then colNr_seemsDate.Remove(c)

                End If

            Next

            ' Starts at -2 so that the header brings the count to -1 and each data line adds one:
            ' a header plus 3 lines ends at 2, the index of the last data row. Below 0 means no
            ' data rows.
            Rmax = -2

            Using FR As New BoardSharedStructures.BoardEncodedStreamReader(FinalFileName, Encoding)

                Do While Not FR.EndOfStream

                    Via = FR.ReadLine().TrimEnd()
                    Rmax = Rmax + 1

                    If FR.EndOfStream Then Exit Do

                Loop

            End Using

            If Rmax < 0 Then Return Nothing

            ret = New TYPES_VLT.ValetClass(SourceFileName, DataSourceName, FinalFileName, IsSharedSource)
            ret.Params = New TYPES_VLT.ValetParamsClass(Rmax, CC, FlatMode, CodeDescMode, BigData)

            ret.HasTextQualifier = IsQualifiers
            ret.ColsSeparator = ColsSeparator
            ret.Params.ValetDtbStandardParams.FlatMode = FlatMode
            ret.Encoding = Encoding

            ' Makes repeated header names unique, comparing them trimmed and upper-cased. For
            ' headers A, a, A the later ones become "a (2)" and "A (3)", and the first keeps its
            ' name.
            For c = 0 To CC - 1

                Dim colnameUp As String = Reca(c).ToUpper.Trim
                Dim counter As Integer = 1

                For cc2 = c + 1 To CC

                    Dim colnameUp2 As String = Reca(cc2).ToUpper.Trim

                    If colnameUp = colnameUp2 Then

                        counter = counter + 1
                        Reca(cc2) &= " (" & counter.ToString & ")"

                    End If

                Next

            Next

            For c = 0 To CC

                ret.Params.ColsParams(c).ColIgnore = False
                ret.Params.ColsParams(c).SourceName = Reca(c).Trim
                ret.Params.ColsParams(c).BoardName = ret.Params.ColsParams(c).SourceName
                ret.Params.ColsParams(c).ColID = c
                ret.Params.ColsParams(c).ColSeemsNumeric = colNr_seemsNumeric.Contains(c)
                ' True when any sampled value reached the numeric range, even if the column was
                ' later dropped from the numeric candidates.
                ret.Params.ColsParams(c).ColSeemsNumeric2 = col_NumericMin(c) < Single.MaxValue AndAlso col_NumericMax(c) > Single.MinValue
                ret.Params.ColsParams(c).ColSeemsDate = colNr_seemsDate.Contains(c)

                If ret.Params.ColsParams(c).ColSeemsDate Then
                    ret.Params.ColsParams(c).MinYearSampled = col_DateMin(c)
                    ret.Params.ColsParams(c).MaxYearSampled = col_DateMax(c)
                End If

                ret.Params.ColsParams(c).ColIsNumeric = False

                If col_NumericMin(c) < Single.MaxValue AndAlso col_NumericMax(c) > Single.MinValue Then
                    ret.Params.ColsParams(c).MinValueSampled = col_NumericMin(c)
                    ret.Params.ColsParams(c).MaxValueSampled = col_NumericMax(c)
                Else
                    ret.Params.ColsParams(c).MinValueSampled = 0
                    ret.Params.ColsParams(c).MaxValueSampled = 0
                End If

                ret.Params.ColsParams(c).FieldMinLenghtSampled = col_ValetFieldMinLength(c)
                ret.Params.ColsParams(c).FieldMaxLenghtSampled = col_ValetFieldMaxLength(c)

                ret.Params.ColsParams(c).ColAllowDownwardReplication = False

                ' Links columns whose trimmed source names are equal, in both directions. When
                ' more than two columns match, the link from the last match wins.
                For c2 = 0 To CC

                    If c2 <> c Then

                        If ret.Params.ColsParams(c).SourceName = ret.Params.ColsParams(c2).SourceName Then

                            ret.Params.ColsParams(c).SameSourceNameOf = c2

                            ret.Params.ColsParams(c2).SameSourceNameOf = c

                        End If

                    End If

                Next

                ' A fixed-length numeric column whose minimum falls in a year, YYYYMM or YYYYMMDD
                ' range is flagged as a time column. The YYYYMMDD case also makes it a date
                ' column, even if year parsing had rejected it.
                If ret.Params.ColsParams(c).ColSeemsNumeric2 Then

                    If ret.Params.ColsParams(c).FieldMinLenghtSampled = ret.Params.ColsParams(c).FieldMaxLenghtSampled Then

                        Select Case ret.Params.ColsParams(c).FieldMinLenghtSampled

                            Case 4 ' YYYY

                                If ret.Params.ColsParams(c).MinValueSampled >= 1900 AndAlso
                                    ret.Params.ColsParams(c).MinValueSampled <= 2100 Then
                                    ret.Params.ColsParams(c).ColSeemsTime = True
                                End If

                            Case 6 ' YYYYMM

                                If ret.Params.ColsParams(c).MinValueSampled >= 190000 AndAlso
                                    ret.Params.ColsParams(c).MinValueSampled <= 210000 Then
                                    ret.Params.ColsParams(c).ColSeemsTime = True
                                End If

                            Case 8 ' YYYYMMDD

                                If ret.Params.ColsParams(c).MinValueSampled >= 19000000 AndAlso
                                    ret.Params.ColsParams(c).MinValueSampled <= 21000000 Then

                                    ret.Params.ColsParams(c).ColSeemsTime = True
                                    ret.Params.ColsParams(c).ColSeemsDate = True

                                    If Not colNr_seemsDate.Contains(c) Then colNr_seemsDate.Add(c)

                                End If

                        End Select

                    End If

                End If

            Next

            ' Only the first column allows downward replication by default.
            ret.Params.ColsParams(0).ColAllowDownwardReplication = True

            ' Direct uploads load every row, while shared sources are capped at VLT_RMAX_MAX. Rmax
            ' is passed by reference and shrinks to the cap, or when short records are skipped.
            ret.Values = VLTSetValetValues(FinalFileName, CC, Rmax, ColsSeparator, IsQualifiers, Not IsSharedSource, ret.Encoding)

            If ret.Params.Rmax > Rmax Then _
                ret.Params.Rmax = Rmax

            Dim rmaxTmp As Integer = Math.Min(Rmax, VLT_RMAX_MAX)

            ' Small loads, or loads where every row is shown, share the full value store itself as
            ' the sample, not a copy.
            If RowsShowAll OrElse Rmax < 200 Then

                ValuesSample = ret.Values
                ret.Params.RmaxSample = Rmax

            Else

                ValuesSample = New Dictionary(Of Integer, String())

                ' Step so that about VLT_SAMPLE_RECS_NR rows are kept. With Rmax at least 200 the
                ' step is at least 2.
                Dim step1 = CInt(rmaxTmp / VLT_SAMPLE_RECS_NR)
                Dim R2 As Integer = -1
                ' This first loop only counts iterations to size the arrays. For rmaxTmp = 1000
                ' and step 10 it leaves R2 at 99, so each array gets indices 0..100. The second
                ' loop starts at 0 and takes 101 rows, 0 to 1000, which fills index 100 exactly.
                For sampleRow = 1 To rmaxTmp Step step1
                    R2 = R2 + 1
                Next

                For c = 0 To CC
                    Reca = New String(R2 + 1) {}
                    ValuesSample.Add(c, Reca)
                Next

                R2 = -1
                For sampleRow = 0 To rmaxTmp Step step1
                    R2 = R2 + 1
                    For c = 0 To CC
                        ValuesSample(c)(R2) = ret.Values(c)(sampleRow)
                    Next
                Next

                ret.Params.RmaxSample = R2

            End If

            Return ret

        Catch ex As Exception

            ' Any failure while reading or inferring types, including reading past the end of a
            ' short file, yields Nothing instead of an exception.
            Return Nothing

        End Try

    End Function

    ''' <param name="FinalFileName">Full File Name of the Txt file</param>
    Public Function VLTSetValetValues(ByVal FinalFileName As String, ByVal Cmax As Integer, ByRef Rmax As Integer,
                                      ByVal ColsSeparator As String, ByVal HasTextQualifier As Boolean, ByVal ForceAllRows As Boolean,
                                      ByVal encoding As String) As Dictionary(Of Integer, String())

        ' Column-major store: one array per column index, each sized RmaxImported + 1, filled by
        ' data row index.
        Dim VltValues As New Dictionary(Of Integer, String())
        Dim RmaxImported As Integer

        ' Only when ForceAllRows is false is the count capped at VLT_RMAX_MAX, and the caller's
        ' Rmax is cut to match.
        If ForceAllRows Then

            RmaxImported = Rmax

        Else

            RmaxImported = Math.Min(Rmax, VLT_RMAX_MAX)
            Rmax = RmaxImported

        End If

        For c = 0 To Cmax

            Dim Reca(0 To RmaxImported) As String

            VltValues.Add(c, Reca)

        Next

        Using FR As New BoardSharedStructures.BoardEncodedStreamReader(FinalFileName, encoding)

            Dim R As Integer = -1
            Dim Reca As String()

            Dim Via = FR.ReadLine().TrimEnd()

            ' The header is read only to skip it; a blank header leaves every array empty.
            If String.IsNullOrEmpty(Via) Then Return VltValues

            Dim FoundShortRecord As Boolean = False

            Do While Not FR.EndOfStream

                Via = FR.ReadLine().TrimEnd(" "c)

                If HasTextQualifier Then
                    Reca = SplitEvenWithQualifiers(Via, ColsSeparator)
                Else
                    Reca = Via.Split(ColsSeparator)
                End If

                ' Records with fewer fields than the header are skipped and not counted; fields
                ' past Cmax are dropped. A short last record also shrinks Rmax to the rows kept.
                If Reca.Count - 1 < Cmax Then

                    FoundShortRecord = True

                    ' When the skipped short record is the last line, the kept row count becomes
                    ' the new Rmax.
                    If FR.EndOfStream Then Rmax = R

                    Continue Do

                End If

                R = R + 1

                For c = 0 To Cmax
                    VltValues(c)(R) = Reca(c)
                Next

                ' Reaching the end with fewer rows than counted is accepted only when short
                ' records explain the gap; otherwise the two passes disagree and an internal error
                ' is raised. Example: Rmax 5 with one short line ends with R = 4, so Rmax becomes
                ' 4.
                If FR.EndOfStream AndAlso R < RmaxImported Then

                    If FoundShortRecord Then

                        Rmax = R

                    Else

                        Throw New BoardServerException(BoardErrorCodes.VLT_Internal_Error)

                    End If

                End If

                ' Stops once the capped number of rows is filled, so lines past the cap are never
                ' read.
                If R = RmaxImported Then Exit Do

                If FR.EndOfStream Then Exit Do

            Loop

        End Using

        Return VltValues

    End Function

    ''' <summary>
    ''' Splits one line into fields. The quote-aware splitter is used only when the line has no
    ''' delimiter or contains the text qualifier; otherwise a plain split is used. CChar keeps only
    ''' the first character of the delimiter.
    ''' </summary>
    Public Function SplitEvenWithQualifiers(expression As String, delimiter As String) As String()
        ' A line without the delimiter yields one field.
        If Not expression.Contains(delimiter) Then Return BoardUtilities.Utils.SplitCSVQuoted(expression, CChar(delimiter))
        If Not expression.Contains(VLT_TEXT_QUALIFIER) Then Return expression.Split(delimiter)
        Return BoardUtilities.Utils.SplitCSVQuoted(expression, CChar(delimiter))
    End Function

#Region "File management"

    ''' <summary>
    ''' Copies a delimited text file to UTF-8 without a byte-order mark and adds a leading REC_ID
    ''' column and a trailing ID_Counter column. Data line n gets ID n, for example "ID 0000000003",
    ''' and a counter of 1. The separator is detected the same way as in VLTSetValet.
    ''' </summary>
    Public Sub ValetTXTtoCSVfileFlatMode(ByVal SourceFileName As String, ByVal FinalFileName As String, ByVal Encoding As String)

        Dim ColsSeparator As String = vbTab
        Dim Vi As String
        Dim RecordCounter As Integer = 0

        Using ValueFriendlyReader As New BoardSharedStructures.BoardEncodedStreamReader(SourceFileName, Encoding)

            Using ValueWriter As New StreamWriter(File.Create(FinalFileName), New System.Text.UTF8Encoding(False))

                Vi = ValueFriendlyReader.ReadLine().TrimEnd(" "c)

                If String.IsNullOrEmpty(Vi) Then Return

                If Vi.Contains(vbTab) Then ColsSeparator = vbTab Else If Vi.Contains(";") Then ColsSeparator = ";" Else If Vi.Contains(",") Then ColsSeparator = ","

                Vi = VLT_FLAT_REC_ID_HEADER & ColsSeparator & Vi & ColsSeparator & VLT_FLAT_COUNTER_HEADER

                ValueWriter.WriteLine(Vi)

                Do While Not ValueFriendlyReader.EndOfStream

                    RecordCounter = RecordCounter + 1

                    Vi = ValueFriendlyReader.ReadLine().TrimEnd(" "c)
                    Vi = RecordCounter.ToString(VLT_FLAT_REC_ID_FORMAT).Insert(0, VLT_FLAT_REC_ID_PREFIX) & ColsSeparator & Vi & ColsSeparator & "1"

                    ValueWriter.WriteLine(Vi)

                    If ValueFriendlyReader.EndOfStream Then Exit Do

                Loop

            End Using

        End Using

    End Sub
    ''' <summary>
    ''' Renumbers the record IDs of a flat file so the first data line gets CurrentItemNr + 1. It
    ''' cuts the first VLT_FLAT_REC_ID_LENGTH characters of each line, so every line must start with
    ''' a full ID. The output goes to a "~" file, which then replaces the original by delete and
    ''' rename.
    ''' </summary>
    Public Sub ValetTXTtoCSVfileFlatIncrementalMode(ByVal FileName As String, ByVal CurrentItemNr As Integer, ByVal Encoding As String)

        Dim V, FieldsS As String
        Dim RecordCounter As Integer = CurrentItemNr
        Dim Finfo As FileInfo

        Using fr As New BoardSharedStructures.BoardEncodedStreamReader(FileName, Encoding)

            Using fw As New StreamWriter(File.Create(FileName & "~"), New System.Text.UTF8Encoding(False))

                V = fr.ReadLine().TrimEnd()

                If String.IsNullOrEmpty(V) Then Return

                fw.WriteLine(V)

                Do While Not fr.EndOfStream

                    RecordCounter = RecordCounter + 1

                    V = fr.ReadLine().TrimEnd
                    ' A line shorter than 13 characters makes Substring throw.
                    FieldsS = V.Substring(VLT_FLAT_REC_ID_LENGTH)
                    V = RecordCounter.ToString(VLT_FLAT_REC_ID_FORMAT).Insert(0, VLT_FLAT_REC_ID_PREFIX) & FieldsS

                    fw.WriteLine(V)

                    If fr.EndOfStream Then Exit Do

                Loop

            End Using

        End Using

        Finfo = New FileInfo(FileName)

        Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(FileName)
        Microsoft.VisualBasic.FileIO.FileSystem.RenameFile(FileName & "~", Finfo.Name)

    End Sub

    ''' <summary>
    ''' Converts an Excel workbook to tab-separated text and returns the sheet that was written
    ''' first, or Nothing when the extension lacks ".xls" or anything fails. Only sheets whose
    ''' header row matches sheet 0's headers are merged.
    ''' </summary>
    Public Function ValetXLStoCSVfile(ByVal ExcelFileName As String, ByVal FinalFileName As String, ByVal FlatMode As Boolean) As SheetView

        Try

            Dim fiExcel As New FileInfo(ExcelFileName)

            ' The match is a substring test, so .xls, .xlsx and .xlsm all pass.
            If Not fiExcel.Extension.ToLower.Contains(".xls") Then Return Nothing

            Dim SS As New FpSpread
            Dim SSver As New SheetView
            Dim FirstSheet As SheetView

            CType(SS, System.ComponentModel.ISupportInitialize).BeginInit()
            CType(SSver, System.ComponentModel.ISupportInitialize).BeginInit()
            SS.Sheets.AddRange(New SheetView() {SSver})
            SSver.AutoCalculation = False
            SS.OpenExcel(ExcelFileName)

            Dim LastSheetNr As Integer = SS.Sheets.Count - 1

            ' A workbook with a single sheet is written as it is, trimmed to its non-empty area.
            If LastSheetNr = 0 Then

                SSver = SS.Sheets(0)
                SSver.ColumnCount = SSver.NonEmptyColumnCount
                SSver.RowCount = SSver.NonEmptyRowCount
                SSver.AutoCalculation = False

                SS_SaveTextFile(SSver, FinalFileName, FlatMode)

                Return SSver

            End If

            Dim ValidSheetsIndex As New List(Of Integer)()
            ValidSheetsIndex.Add(0)

            Dim ValidFieldCount As Integer = SS.Sheets(0).NonEmptyColumnCount - 1
            Dim ValidFieldName(ValidFieldCount) As String

            For ir = 0 To ValidFieldCount

                ValidFieldName(ir) = SS.Sheets(0).GetText(0, ir)

            Next

            ' Another sheet qualifies only when it has at least as many non-empty columns as sheet
            ' 0 and the same text in each of sheet 0's header cells. Extra columns beyond those
            ' are not compared.
            For ia As Int16 = 1 To LastSheetNr

                If SS.Sheets(ia).NonEmptyColumnCount - 1 < ValidFieldCount Then Continue For

                Dim Valid As Boolean = True

                For ir = 0 To ValidFieldCount

                    If ValidFieldName(ir) <> SS.Sheets(ia).GetText(0, ir) Then

                        Valid = False
                        Exit For

                    End If

                Next

                If Valid Then

                    ValidSheetsIndex.Add(ia)

                End If

            Next

            If ValidSheetsIndex.Count = 1 Then

                SSver = SS.Sheets(0)
                SSver.ColumnCount = SSver.NonEmptyColumnCount
                SSver.RowCount = SSver.NonEmptyRowCount
                SSver.AutoCalculation = False

                SS_SaveTextFile(SSver, FinalFileName, FlatMode)

                Return SSver

            End If

            Dim TempFileName(LastSheetNr) As String

            For Each sheetIndex In ValidSheetsIndex

                SSver = SS.Sheets(sheetIndex)

                ' The new first column holds the sheet name on each data row. Sheet 0's header
                ' cell there gets the workbook name without extension. Later sheets drop their
                ' header row, or in flat mode their header line when appended, so the merged text
                ' has one header.
                SSver.Columns.Add(0, 1)

                If sheetIndex = 0 Then SSver.SetText(0, 0, fiExcel.Name.Replace(fiExcel.Extension, String.Empty))

                ' Row 0 is skipped because it is the header row.
                For iy As Int32 = 1 To SS.Sheets(sheetIndex).NonEmptyRowCount - 1

                    SSver.SetText(iy, 0, SSver.SheetName)

                Next

                If sheetIndex > 0 AndAlso Not FlatMode Then _
                    SSver.Rows.Remove(0, 1)

                SSver.ColumnCount = SSver.NonEmptyColumnCount
                SSver.RowCount = SSver.NonEmptyRowCount
                SSver.AutoCalculation = False

                ' Each qualifying sheet goes to its own temporary file, which is appended to the
                ' final file in sheet order and then deleted.
                TempFileName(sheetIndex) = Path.GetTempFileName()
                SS_SaveTextFile(SSver, TempFileName(sheetIndex), FlatMode)

                If sheetIndex = 0 Then FirstSheet = SSver

            Next

            If File.Exists(FinalFileName) Then File.Delete(FinalFileName)

            For Each sheetIndex In ValidSheetsIndex

                If File.Exists(TempFileName(sheetIndex)) Then

                    Dim PartText As String = File.ReadAllText(TempFileName(sheetIndex))
                    ' Cuts everything up to and including the first line feed. Because lines end
                    ' with CR LF, this drops exactly the repeated header line.
                    If FlatMode AndAlso sheetIndex > 0 Then PartText = PartText.Substring(PartText.IndexOf(vbLf) + 1)
                    File.AppendAllText(FinalFileName, PartText, New System.Text.UTF8Encoding(False))
                    File.Delete(TempFileName(sheetIndex))

                End If

            Next

            ' Each flat part numbers its records from 1, so the merged records are numbered again.
            If FlatMode Then ValetTXTtoCSVfileFlatIncrementalMode(FinalFileName, 0, "utf-8")

            Return FirstSheet

        Catch ex As Exception

            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Writes the sheet's non-empty area as tab-separated UTF-8 without a byte-order mark. Dates
    ''' are written as yyyy-MM-dd, other values are trimmed at the end, and every row ends with CR
    ''' LF. The separator is always a tab, whatever the source used.
    ''' </summary>
    Public Sub SS_SaveTextFile(ByVal SS As SheetView, ByVal FileName As String, ByVal FlatMode As Boolean)

        Dim fiText As New IO.FileInfo(FileName)
        Dim ccMax As Integer
        Dim rrMax As Integer
        Dim cc As Integer
        Dim rr As Integer
        Dim V As Object

        If fiText.Exists Then fiText.Delete()

        ccMax = SS.NonEmptyColumnCount - 1
        rrMax = SS.NonEmptyRowCount - 1

        Using output As New StreamWriter(FileName, False, New System.Text.UTF8Encoding(False))

            For rr = 0 To rrMax

                ' In flat mode, row rr gets ID rr, so the first data row is "ID 0000000001",
                ' matching the numbering of the text conversion.
                If FlatMode Then
                    If rr = 0 Then
                        output.Write(VLT_FLAT_REC_ID_HEADER)
                    Else
                        output.Write(rr.ToString(VLT_FLAT_REC_ID_FORMAT).Insert(0, VLT_FLAT_REC_ID_PREFIX))
                    End If
                    output.Write(vbTab)
                End If

                For cc = 0 To ccMax - 1
                    V = SS.GetValue(rr, cc)
                    If TypeOf V Is Date Then
                        output.Write(CDate(V).ToString("yyyy-MM-dd"))
                    Else
                        If V Is Nothing Then
                            output.Write(String.Empty)
                        Else
                            output.Write(V.ToString.TrimEnd)
                        End If
                    End If
                    output.Write(vbTab)
                Next

                ' The last column is written outside the loop so that no tab trails the final
                ' field.
                V = SS.GetValue(rr, ccMax)
                If TypeOf V Is Date Then
                    output.Write(CDate(V).ToString("yyyy-MM-dd"))
                Else
                    If V Is Nothing Then
                        output.Write(String.Empty)
                    Else
                        output.Write(V.ToString.TrimEnd)
                    End If
                End If

                If FlatMode Then
                    output.Write(vbTab)
                    If rr = 0 Then output.Write(VLT_FLAT_COUNTER_HEADER) Else output.Write("1")
                End If

                output.Write(vbNewLine)

            Next

        End Using

    End Sub


#End Region

#Region "ETC"
    ''' <summary>
    ''' Unpacks a zip archive into a fixed temporary folder, which is wiped first. It copies the
    ''' largest .xls or .xlsx file found at any depth next to the archive, overwriting a file with
    ''' the same name, and returns that copy's path.
    ''' </summary>
    Public Function TWBXextractXLSXs(ByVal FInfo As FileInfo) As String

        Dim xlsx As String = String.Empty
        Dim tempBaseDirectory As String = Path.Combine(Path.GetTempPath(), "board_ftk")
        If Directory.Exists(tempBaseDirectory) Then Directory.Delete(tempBaseDirectory, True)
        System.IO.Compression.ZipFile.ExtractToDirectory(FInfo.FullName, tempBaseDirectory)
        ' The "?" wildcard matches zero or one character here, so both .xls and .xlsx names match.
        Dim allXlsFiles As String() = Directory.GetFileSystemEntries(tempBaseDirectory, "*.xls?", SearchOption.AllDirectories)
        Dim maxLen As Long = 0
        Dim maxLenFullPath As String = String.Empty
        For Each fullPath In allXlsFiles
            Dim tmpInfo As New FileInfo(fullPath)
            If tmpInfo.Length > maxLen Then
                maxLenFullPath = fullPath
                maxLen = tmpInfo.Length
            End If
        Next

        Dim maxInfo As New FileInfo(maxLenFullPath)
        xlsx = Path.Combine(FInfo.DirectoryName, maxInfo.Name)
        File.Copy(maxLenFullPath, xlsx, True)
        ' Errors while removing the temporary folder are ignored, so the copy's path is still
        ' returned.
        Try
            Directory.Delete(tempBaseDirectory, True)
        Catch ex As Exception
        End Try

        Return xlsx
    End Function
#End Region

End Module
