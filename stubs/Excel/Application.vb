' Stand-in for Microsoft.Office.Interop.Excel.Application (Excel is a host program).
' Only the members the program calls. There is no COM here: the ProgId lets Visual Basic's
' CreateObject("Excel.Application") find this class.
Imports System.Runtime.InteropServices

<ProgId("Excel.Application")>
Public Class Application

    Public Sub New()
        _Workbooks = New Workbooks(Me)
    End Sub

    Private ReadOnly _Workbooks As Workbooks
    Public ReadOnly Property Workbooks As Workbooks
        Get
            Return _Workbooks
        End Get
    End Property

    ''' <summary>
    ''' The workbook added or opened last that is still open.
    ''' </summary>
    Public ReadOnly Property ActiveWorkbook As Workbook
        Get
            Return _Workbooks.List.LastOrDefault()
        End Get
    End Property

    ''' <summary>
    ''' The stand-in has no prompts to show; kept for the callers that set it.
    ''' </summary>
    Public Property DisplayAlerts As Boolean = True

    Private _Visible As Boolean
    ''' <summary>
    ''' The stand-in has no window. Showing it gives the user each open workbook that has no file
    ''' yet as a real .xlsx file in the Documents folder (Workbook.FullName then tells where).
    ''' </summary>
    Public Property Visible As Boolean
        Get
            Return _Visible
        End Get
        Set(value As Boolean)
            _Visible = value
            If value = False Then Exit Property
            For Each OpenWorkbook As Workbook In _Workbooks.List
                If OpenWorkbook.FilePath = "" Then OpenWorkbook.SaveInDocuments()
            Next
        End Set
    End Property

    ''' <summary>
    ''' Closes every open workbook without saving it.
    ''' </summary>
    Public Sub Quit()
        For Each OpenWorkbook As Workbook In _Workbooks.List.ToList()
            OpenWorkbook.Close(False)
        Next
    End Sub

End Class
