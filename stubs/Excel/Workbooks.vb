' Stand-in for Microsoft.Office.Interop.Excel.Workbooks (Excel is a host program): the open
' workbooks of an Application. Opening a file is handed on to ClosedXML (.xlsx) or, for the binary
' .xls format, to ExcelDataReader.
Public Class Workbooks

    Private ReadOnly _Application As Application
    Friend ReadOnly List As New List(Of Workbook)

    Friend Sub New(ByVal Application As Application)
        _Application = Application
    End Sub

    ''' <summary>
    ''' Opens a workbook file. Only the file name is used: the stand-in has no links, passwords,
    ''' converters or recent-file list, and saves a workbook only when asked to.
    ''' </summary>
    Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing,
                         Optional ByVal Format As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing,
                         Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, Optional ByVal Origin As Object = Nothing, Optional ByVal Delimiter As Object = Nothing,
                         Optional ByVal Editable As Object = Nothing, Optional ByVal Notify As Object = Nothing, Optional ByVal Converter As Object = Nothing,
                         Optional ByVal AddToMru As Object = Nothing, Optional ByVal Local As Object = Nothing, Optional ByVal CorruptLoad As Object = Nothing) As Workbook
        Dim FullPath As String = IO.Path.GetFullPath(Filename)
        Dim Opened As New Workbook(Me, ReadWorkbookFile(FullPath), IO.Path.GetFileNameWithoutExtension(FullPath), FullPath)
        List.Add(Opened)
        Return Opened
    End Function

    ''' <summary>
    ''' Adds a new workbook: a blank one with one sheet, or a copy of the template file given, named
    ''' like Excel names them (Book1, or the template's name followed by a number) until it is saved.
    ''' </summary>
    Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
        Dim Content As XLWorkbook
        Dim BaseName As String
        If Template Is Nothing Then
            Content = New XLWorkbook()
            Content.Worksheets.Add("Sheet1")
            BaseName = "Book"
        Else
            Content = ReadWorkbookFile(IO.Path.GetFullPath(CStr(Template)))
            BaseName = IO.Path.GetFileNameWithoutExtension(CStr(Template))
        End If
        Dim Number As Integer = 1
        While List.Any(Function(W) W.Name = BaseName & Number.ToString)
            Number += 1
        End While
        Dim Added As New Workbook(Me, Content, BaseName & Number.ToString, "")
        List.Add(Added)
        Return Added
    End Function

    ''' <summary>
    ''' Reads .xlsx (and the other Open XML workbook files) with ClosedXML. A binary .xls file (an OLE
    ''' compound file) is read with ExcelDataReader, and its cell values copied into a new workbook.
    ''' </summary>
    Private Shared Function ReadWorkbookFile(ByVal FullPath As String) As XLWorkbook
        ' ClosedXML reads from the stream again when saving, so it gets a copy of the file that it keeps.
        Dim FileBytes As Byte() = File.ReadAllBytes(FullPath)
        If Not FileBytes.Take(4).SequenceEqual(New Byte() {&HD0, &HCF, &H11, &HE0}) Then Return New XLWorkbook(New MemoryStream(FileBytes))
        Using Stream As New MemoryStream(FileBytes)
            Dim Content As New XLWorkbook()
            Using Reader As ExcelDataReader.IExcelDataReader = ExcelDataReader.ExcelReaderFactory.CreateBinaryReader(Stream)
                Do
                    Dim Sheet As IXLWorksheet = Content.Worksheets.Add(Reader.Name)
                    Dim Row As Integer = 0
                    While Reader.Read()
                        Row += 1
                        For Column As Integer = 0 To Reader.FieldCount - 1
                            Dim CellValue As Object = Reader.GetValue(Column)
                            If CellValue IsNot Nothing Then Range.WriteCell(Sheet.Cell(Row, Column + 1), CellValue)
                        Next
                    End While
                Loop While Reader.NextResult()
            End Using
            If Content.Worksheets.Count = 0 Then Content.Worksheets.Add("Sheet1")
            Return Content
        End Using
    End Function

End Class
