' Stand-in for Microsoft.Office.Interop.Excel.Range (Excel is a host program): a block of cells of
' a ClosedXML worksheet, read and written through Value.
Public Class Range

    Private ReadOnly _Cells As IXLRange

    Friend Sub New(ByVal Cells As IXLRange)
        _Cells = Cells
    End Sub

    ''' <summary>
    ''' One cell gives its value: Nothing when empty, else a String, Double, Boolean or Date.
    ''' A block gives an Object(,) array numbered from 1, as Excel does. Setting a two-dimensional
    ''' array writes it from the block's top-left cell, as far as both reach; any other value is
    ''' written to every cell. Nothing or "" empties a cell.
    ''' </summary>
    Public Property Value As Object
        Get
            If _Cells.RowCount() = 1 AndAlso _Cells.ColumnCount() = 1 Then Return ReadCell(_Cells.FirstCell())
            Dim Values As Array = Array.CreateInstance(GetType(Object), New Integer() {_Cells.RowCount(), _Cells.ColumnCount()}, New Integer() {1, 1})
            For Row As Integer = 1 To _Cells.RowCount()
                For Column As Integer = 1 To _Cells.ColumnCount()
                    Values.SetValue(ReadCell(_Cells.Cell(Row, Column)), Row, Column)
                Next
            Next
            Return Values
        End Get
        Set(value As Object)
            Dim Values As Array = TryCast(value, Array)
            If Values IsNot Nothing AndAlso Values.Rank = 2 Then
                For Row As Integer = 0 To Math.Min(Values.GetLength(0), _Cells.RowCount()) - 1
                    For Column As Integer = 0 To Math.Min(Values.GetLength(1), _Cells.ColumnCount()) - 1
                        WriteCell(_Cells.Cell(Row + 1, Column + 1), Values.GetValue(Values.GetLowerBound(0) + Row, Values.GetLowerBound(1) + Column))
                    Next
                Next
            Else
                For Each Cell As IXLCell In _Cells.Cells(False)
                    WriteCell(Cell, value)
                Next
            End If
        End Set
    End Property

    Private Shared Function ReadCell(ByVal Cell As IXLCell) As Object
        Dim CellValue As XLCellValue = Cell.Value
        Select Case CellValue.Type
            Case XLDataType.Blank : Return Nothing
            Case XLDataType.Text : Return CellValue.GetText()
            Case XLDataType.Number : Return CellValue.GetNumber()
            Case XLDataType.Boolean : Return CellValue.GetBoolean()
            Case XLDataType.DateTime : Return CellValue.GetDateTime()
            Case XLDataType.TimeSpan : Return CellValue.GetTimeSpan().TotalDays
            Case Else : Return CellValue.ToString()
        End Select
    End Function

    Friend Shared Sub WriteCell(ByVal Cell As IXLCell, ByVal NewValue As Object)
        If NewValue Is Nothing OrElse (TypeOf NewValue Is String AndAlso CStr(NewValue) = "") Then
            Cell.Clear(XLClearOptions.Contents)
        Else
            Cell.Value = XLCellValue.FromObject(NewValue)
        End If
    End Sub

End Class
