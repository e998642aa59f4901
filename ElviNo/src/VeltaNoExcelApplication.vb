Imports Microsoft.Office.Interop.Excel

Public Class VeltaNoExcelApplication

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Shared, so the whole application uses one Excel instance.
    ''' </summary>
    Private Shared _ExcelApplication As Object
    Public Shared ReadOnly Property ExcelApplication() As Object
        Get
            Return _ExcelApplication
        End Get
    End Property

    ''' <summary>
    ''' GetOrCreateExcelApplication sets this only when it starts a new Excel. A running Excel that
    ''' was merely attached to is therefore not quit by MakeSureCreatedExcelIsClosed.
    ''' </summary>
    Public Shared _CreatedExcelApplication As Object
    Public Shared Property CreatedExcelApplication() As Object
        Get
            Return _CreatedExcelApplication
        End Get
        Set(ByVal value As Object)
            _CreatedExcelApplication = value
        End Set
    End Property


    Public Shared Sub MakeSureCreatedExcelIsClosed()
        Try
            ' Errors from Quit are swallowed. The reference is not cleared afterwards, so a later
            ' call tries Quit again on the same object.
            If CreatedExcelApplication IsNot Nothing Then CreatedExcelApplication.Quit()
        Catch ex As Exception
            'Nothing to do. This is not our created Excel.
        End Try
    End Sub

    ''' <summary>
    ''' Attaches to a running Excel first. Only if none is found does it start a new one. If both
    ''' attempts fail, ExcelApplication keeps its previous value.
    ''' </summary>
    Public Shared Sub GetOrCreateExcelApplication()
        'We try to get a running Excel instance
        Try
            _ExcelApplication = CType(Runtime.InteropServices.Marshal.GetActiveObject("Excel.Application"), Microsoft.Office.Interop.Excel.Application)

            'Excel was found, we're done
            Exit Sub
        Catch ex As Exception
            'No running Excel instance
        End Try

        'If no instance of Excel was found, we create a new one.        
        Try
            _ExcelApplication = CType(CreateObject("Excel.Application"),  _
            Microsoft.Office.Interop.Excel.Application)

            CreatedExcelApplication = _ExcelApplication

            ' The started instance stays hidden and shows no prompts.
            _ExcelApplication.Visible = False
            _ExcelApplication.DisplayAlerts = False
        Catch ex As Exception
            'creation failed
        End Try

    End Sub

    ''' <summary>
    ''' Only checks that the Excel application class can be found. It does not start Excel.
    ''' </summary>
    Public Shared Function IsExcelInstalled() As Boolean
        Dim ExcelType As Type = Type.GetType("Microsoft.Office.Interop.Excel.Application, Microsoft.Office.Interop.Excel")
        If ExcelType Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when Excel cannot be reached or the file does not exist. An open error is
    ''' shown to the user and also gives Nothing.
    ''' </summary>
    Public Shared Function OpenNewWorkBook(ByVal FileName As String, Optional ByVal ReadOnlyMode As Boolean = False) As Workbook
        'If we don't have an Excel instance, we create one.
        GetOrCreateExcelApplication()

        If ExcelApplication Is Nothing Then Return Nothing

        'Making sure the file exists
        If Not IO.File.Exists(FileName) Then Return Nothing

        Dim NewWorkBook As Workbook = Nothing

        Try
            Dim Current As Microsoft.Office.Interop.Excel.Application = CType(ExcelApplication, Microsoft.Office.Interop.Excel.Application)

            'Because of the ambiguity of the name, we'll have to fully declare the method.
            NewWorkBook = Current.Workbooks.Open(FileName, , ReadOnlyMode, , , , , , , , , , , , )

        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("There was a problem opening the file: " & ControlChars.NewLine & FileName & ControlChars.NewLine & _
            "Error detail: " & ex.Message & ControlChars.NewLine & "Operation canceled.", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Return NewWorkBook
    End Function


End Class
