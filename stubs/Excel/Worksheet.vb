' Stand-in for Microsoft.Office.Interop.Excel.Worksheet (Excel is a host program): a sheet of a
' ClosedXML workbook, reached by cell addresses such as "B7" or "A1:C4".
Public Class Worksheet

    Friend ReadOnly Sheet As IXLWorksheet

    Friend Sub New(ByVal Sheet As IXLWorksheet)
        Me.Sheet = Sheet
    End Sub

    ''' <summary>
    ''' The cells at an address, as in Sheet("B7").Value.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Address As Object) As Range
        Get
            Return Range(Address)
        End Get
    End Property

    ''' <summary>
    ''' The cells at Cell1 ("B7" or "A1:C4"), or, with Cell2, the smallest block that holds both.
    ''' </summary>
    Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
        Get
            Dim First As IXLRangeAddress = Sheet.Range(CStr(Cell1)).RangeAddress
            If Cell2 Is Nothing Then Return New Range(Sheet.Range(First))
            Dim Second As IXLRangeAddress = Sheet.Range(CStr(Cell2)).RangeAddress
            Return New Range(Sheet.Range(Math.Min(First.FirstAddress.RowNumber, Second.FirstAddress.RowNumber),
                                         Math.Min(First.FirstAddress.ColumnNumber, Second.FirstAddress.ColumnNumber),
                                         Math.Max(First.LastAddress.RowNumber, Second.LastAddress.RowNumber),
                                         Math.Max(First.LastAddress.ColumnNumber, Second.LastAddress.ColumnNumber)))
        End Get
    End Property

End Class
