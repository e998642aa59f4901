' Stand-in for Microsoft.Office.Interop.Excel.Sheets (Excel is a host program): the worksheets of
' a workbook.
Public Class Sheets

    Private ReadOnly _Workbook As Workbook

    Friend Sub New(ByVal Workbook As Workbook)
        _Workbook = Workbook
    End Sub

    ''' <summary>
    ''' A worksheet by its position (from 1) or by its name.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
        Get
            If TypeOf Index Is String Then Return New Worksheet(_Workbook.Content.Worksheet(CStr(Index)))
            Return New Worksheet(_Workbook.Content.Worksheet(CInt(Index)))
        End Get
    End Property

End Class
