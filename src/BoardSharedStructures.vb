Namespace Global.BoardSharedStructures
Public Enum BoardErrorCodes
    VLT_Internal_Error
End Enum
Public Class BoardServerException
    Inherits Exception
    Public ReadOnly ErrorCode As BoardErrorCodes

    Public Sub New(ByVal code As BoardErrorCodes)
        MyBase.New(code.ToString)
        ErrorCode = code
    End Sub
End Class
''' <summary>
''' Reads a text file in the encoding named as Encoding.GetEncoding takes it, code pages such as
''' windows-1252 included.
''' </summary>
Public Class BoardEncodedStreamReader
    Inherits IO.StreamReader

    Shared Sub New()
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub
    Public Sub New(ByVal fileName As String, ByVal encoding As String)
        MyBase.New(fileName, System.Text.Encoding.GetEncoding(encoding))
    End Sub
End Class
End Namespace

Namespace Global.BoardUtilities
Public Module Utils
    ''' <summary>
    ''' Splits on the delimiter except inside double-quoted text. The qualifying quotes are
    ''' removed, and a doubled quote inside quoted text stands for one quote.
    ''' </summary>
    Public Function SplitCSVQuoted(ByVal line As String, ByVal delimiter As Char) As String()
        Dim fields As New List(Of String)
        Dim field As New System.Text.StringBuilder
        Dim inQuotes As Boolean = False
        Dim i As Integer = 0
        Do While i < line.Length
            Dim ch As Char = line(i)
            If ch = """"c AndAlso inQuotes AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                field.Append(ch)
                i += 1
            ElseIf ch = """"c Then
                inQuotes = Not inQuotes
            ElseIf ch = delimiter AndAlso Not inQuotes Then
                fields.Add(field.ToString)
                field.Clear()
            Else
                field.Append(ch)
            End If
            i += 1
        Loop
        fields.Add(field.ToString)
        Return fields.ToArray
    End Function
End Module
End Namespace
