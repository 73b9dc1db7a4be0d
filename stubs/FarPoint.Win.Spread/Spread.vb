' Stand-in for the FarPoint Spread component, which no registry serves: only the members that
' ValetSharedStructures calls. Workbooks are read through ExcelDataReader; cells live in memory.

Public Class FpSpread
    Implements System.ComponentModel.ISupportInitialize

    Public ReadOnly Property Sheets As New SheetViewCollection

    Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
    End Sub
    Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
    End Sub

    ''' <summary>
    ''' Replaces the sheets in Sheets with a new SheetView for each sheet of an .xls or .xlsx
    ''' workbook, named after it. Throws on a file it can't read.
    ''' </summary>
    Public Function OpenExcel(ByVal fileName As String) As Boolean
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        Using stream = IO.File.OpenRead(fileName), reader = ExcelDataReader.ExcelReaderFactory.CreateReader(stream)
            Sheets.Clear()
            Do
                Dim sheet As New SheetView With {.SheetName = reader.Name}
                Sheets.Add(sheet)
                Do While reader.Read()
                    Dim row As New List(Of Object)
                    For c = 0 To reader.FieldCount - 1
                        row.Add(reader.GetValue(c))
                    Next
                    sheet.Cells.Add(row)
                Loop
                sheet.RowCount = sheet.Cells.Count
                sheet.ColumnCount = reader.FieldCount
            Loop While reader.NextResult()
        End Using
        Return True
    End Function
End Class

Public Class SheetViewCollection
    Inherits List(Of SheetView)
End Class

Public Class SheetView
    Implements System.ComponentModel.ISupportInitialize

    ''' <summary>Rows of cells; a missing cell is empty.</summary>
    Friend ReadOnly Cells As New List(Of List(Of Object))

    Public Property AutoCalculation As Boolean
    Public Property SheetName As String
    Public Property ColumnCount As Integer
    Public Property RowCount As Integer
    Public ReadOnly Property Columns As New Columns(Me)
    Public ReadOnly Property Rows As New Rows(Me)

    Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
    End Sub
    Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
    End Sub

    Private Shared Function HasValue(ByVal value As Object) As Boolean
        Return value IsNot Nothing AndAlso value.ToString <> String.Empty
    End Function

    ''' <summary>Rows up to the last one holding a value.</summary>
    Public ReadOnly Property NonEmptyRowCount As Integer
        Get
            For r = Cells.Count - 1 To 0 Step -1
                If Cells(r).Exists(AddressOf HasValue) Then Return r + 1
            Next
            Return 0
        End Get
    End Property

    ''' <summary>Columns up to the last one holding a value in any row.</summary>
    Public ReadOnly Property NonEmptyColumnCount As Integer
        Get
            Dim count As Integer = 0
            For Each row In Cells
                For c = row.Count - 1 To count Step -1
                    If HasValue(row(c)) Then
                        count = c + 1
                        Exit For
                    End If
                Next
            Next
            Return count
        End Get
    End Property

    Public Function GetValue(ByVal row As Integer, ByVal column As Integer) As Object
        If row < Cells.Count AndAlso column < Cells(row).Count Then Return Cells(row)(column)
        Return Nothing
    End Function

    Public Function GetText(ByVal row As Integer, ByVal column As Integer) As String
        Dim value As Object = GetValue(row, column)
        If value Is Nothing Then Return String.Empty
        Return value.ToString
    End Function

    Public Sub SetText(ByVal row As Integer, ByVal column As Integer, ByVal value As String)
        Do While Cells.Count <= row
            Cells.Add(New List(Of Object))
        Loop
        Do While Cells(row).Count <= column
            Cells(row).Add(Nothing)
        Loop
        Cells(row)(column) = value
    End Sub
End Class

Public Class Columns
    Private ReadOnly Sheet As SheetView

    Friend Sub New(ByVal sheet As SheetView)
        Me.Sheet = sheet
    End Sub

    ''' <summary>Inserts count empty columns at index, moving the cells from there right.</summary>
    Public Sub Add(ByVal index As Integer, ByVal count As Integer)
        For Each row In Sheet.Cells
            If row.Count > index Then row.InsertRange(index, New Object(count - 1) {})
        Next
        Sheet.ColumnCount += count
    End Sub
End Class

Public Class Rows
    Private ReadOnly Sheet As SheetView

    Friend Sub New(ByVal sheet As SheetView)
        Me.Sheet = sheet
    End Sub

    ''' <summary>Removes count rows from index, moving the rows below up.</summary>
    Public Sub Remove(ByVal index As Integer, ByVal count As Integer)
        If index < Sheet.Cells.Count Then Sheet.Cells.RemoveRange(index, Math.Min(count, Sheet.Cells.Count - index))
        Sheet.RowCount -= count
    End Sub
End Class
