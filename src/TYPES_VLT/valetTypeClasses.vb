Namespace TYPES_VLT
''' <summary>
''' One text source being prepared for import: where it comes from, how it is split, its
''' parameters and its values, one array per column indexed by row.
''' </summary>
Public Class ValetClass
    Public SourceFileName As String
    Public DataSourceName As String
    Public FinalFileName As String
    Public IsSharedSource As Boolean
    Public Params As ValetParamsClass
    Public Values As Dictionary(Of Integer, String())
    Public HasTextQualifier As Boolean
    Public ColsSeparator As String
    Public Encoding As String

    Public Sub New(ByVal SourceFileName As String, ByVal DataSourceName As String, ByVal FinalFileName As String, ByVal IsSharedSource As Boolean)
        Me.SourceFileName = SourceFileName
        Me.DataSourceName = DataSourceName
        Me.FinalFileName = FinalFileName
        Me.IsSharedSource = IsSharedSource
    End Sub
End Class
''' <summary>
''' Rmax is the last data row index; ColsParams holds one entry per column, 0 To Cmax.
''' CodeDescMode and BigData are taken but nothing reads them yet.
''' </summary>
Public Class ValetParamsClass
    Public Rmax As Integer
    Public RmaxSample As Integer
    Public ColsParams() As ValetColParamsClass
    Public ValetDtbStandardParams As New ValetDtbStandardParamsClass

    Public Sub New(ByVal Rmax As Integer, ByVal Cmax As Integer, ByVal FlatMode As Boolean, ByVal CodeDescMode As Boolean, ByVal BigData As Boolean)
        Me.Rmax = Rmax
        ValetDtbStandardParams.FlatMode = FlatMode
        ReDim ColsParams(0 To Cmax)
        For c = 0 To Cmax
            ColsParams(c) = New ValetColParamsClass
        Next
    End Sub
End Class
Public Class ValetDtbStandardParamsClass
    Public FlatMode As Boolean
End Class
''' <summary>
''' What sampling found for one column. Year bounds are set only for columns that seem dates;
''' value bounds are 0 when no number was seen.
''' </summary>
Public Class ValetColParamsClass
    Public ColIgnore As Boolean
    Public SourceName As String
    Public BoardName As String
    Public ColID As Integer
    Public ColSeemsNumeric As Boolean
    Public ColSeemsNumeric2 As Boolean
    Public ColSeemsDate As Boolean
    Public ColSeemsTime As Boolean
    Public ColIsNumeric As Boolean
    Public MinYearSampled As Short
    Public MaxYearSampled As Short
    Public MinValueSampled As Double
    Public MaxValueSampled As Double
    Public FieldMinLenghtSampled As Short
    Public FieldMaxLenghtSampled As Short
    Public ColAllowDownwardReplication As Boolean
    Public SameSourceNameOf As Integer
End Class
End Namespace
