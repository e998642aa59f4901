' Stand-in for Microsoft.Office.Interop.Excel.Workbook (Excel is a host program): a workbook held
' in memory as a ClosedXML workbook, written to a real .xlsx file when it is saved.
Public Class Workbook

    Private ReadOnly _Workbooks As Workbooks
    Friend ReadOnly Content As XLWorkbook
    ''' <summary>
    ''' The file the workbook was opened from or saved to; "" while it has none.
    ''' </summary>
    Friend FilePath As String

    Friend Sub New(ByVal Workbooks As Workbooks, ByVal Content As XLWorkbook, ByVal Name As String, ByVal FilePath As String)
        _Workbooks = Workbooks
        Me.Content = Content
        _Name = Name
        Me.FilePath = FilePath
        _Worksheets = New Sheets(Me)
    End Sub

    Private _Name As String
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' The full path of the workbook's file, or its name while it has no file.
    ''' </summary>
    Public ReadOnly Property FullName As String
        Get
            If FilePath = "" Then Return _Name
            Return FilePath
        End Get
    End Property

    Private ReadOnly _Worksheets As Sheets
    Public ReadOnly Property Worksheets As Sheets
        Get
            Return _Worksheets
        End Get
    End Property

    ''' <summary>
    ''' The sheet that was active when the file was saved, otherwise the first sheet.
    ''' </summary>
    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            Dim Active As IXLWorksheet = Content.Worksheets.FirstOrDefault(Function(S) S.TabActive)
            If Active Is Nothing Then Active = Content.Worksheet(1)
            Return New Worksheet(Active)
        End Get
    End Property

    ''' <summary>
    ''' Closes the workbook. With SaveChanges True it is saved first (a workbook without a file
    ''' goes to the Documents folder); otherwise changes are dropped.
    ''' </summary>
    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
        If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then
            If FilePath = "" Then SaveInDocuments() Else Content.SaveAs(FilePath)
        End If
        _Workbooks.List.Remove(Me)
        Content.Dispose()
    End Sub

    ''' <summary>
    ''' Saves a workbook that has no file yet as NameN.xlsx in the user's Documents folder, with
    ''' the first number N that names no existing file, and keeps that file as its own.
    ''' </summary>
    Friend Sub SaveInDocuments()
        Dim Folder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Dim BaseName As String = _Name.TrimEnd("0123456789".ToCharArray())
        Dim Number As Integer = 1
        Dim Target As String = IO.Path.Combine(Folder, _Name & ".xlsx")
        While IO.File.Exists(Target)
            Number += 1
            Target = IO.Path.Combine(Folder, BaseName & Number.ToString & ".xlsx")
        End While
        Directory.CreateDirectory(Folder)
        Content.SaveAs(Target)
        FilePath = Target
        _Name = IO.Path.GetFileNameWithoutExtension(Target)
    End Sub

End Class
