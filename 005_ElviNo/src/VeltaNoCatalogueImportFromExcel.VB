Imports Microsoft.Office.Interop

Public Class VeltaNoCatalogueImportFromExcel

    Public Sub New(ByVal FilePath As String, ByVal Environment As VeltaNoEnvironment)
        _Environment = Environment
    End Sub

    Private ReadOnly Property Environment() As VeltaNoEnvironment


    Private Function CheckIfClassesExist(ByVal CurrentWorkBook As Excel.Workbook) As String

        Dim ReturnString As String = ""
        Dim StartingRowCount As Integer = 2
        Dim CurrentWorkSheet As Excel.Worksheet = CurrentWorkBook.Worksheets.Item(1)
        Dim CurrentColumnLetter As String
        CurrentColumnLetter = "A"

        Dim CurrentRowIndex As Integer = 2

        Do While True
            Try
                Dim Value As String = CType(CurrentWorkSheet.Range(CurrentColumnLetter & CurrentRowIndex.ToString).Value, String)
                If Value = "" Then
                    Exit Do
                End If
                CurrentRowIndex += 1
                Dim CheckedClass As VeltaNoClass = Environment.GetClassByName(Value)
                If CheckedClass Is Nothing Then
                    If ReturnString <> "" Then
                        ReturnString &= vbCrLf
                    End If
                    ReturnString &= Value
                End If
            Catch ex As Exception
                Environment.Session.ShowMessage("An error occured trying to read parts to import.", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                Exit Do
            End Try
        Loop

        Return ReturnString

    End Function


    Private Function GetOrCreateCataloguePart(ByVal CurrentClass As VeltaNoClass, ByVal PartID As String) As VeltaNoWorkObject
        GetOrCreateCataloguePart = Nothing
        Dim Path As String = CurrentClass.GetFullFilePath(CurrentClass.Catalogue.Path & IO.Path.DirectorySeparatorChar & PartID & ".VeltaNoFile")
        If IO.File.Exists(Path) Then
            Dim ReturnList As List(Of VeltaNoObject) = Environment.Session.LoadWorkObject(Path, True, Nothing)
            If ReturnList IsNot Nothing AndAlso ReturnList.Count > 0 Then
                GetOrCreateCataloguePart = TryCast(ReturnList(0), VeltaNoWorkObject)
                If GetOrCreateCataloguePart IsNot Nothing Then
                    Exit Function
                End If
            End If
        Else
            GetOrCreateCataloguePart = VeltaNoWorkObject.CreateNewWorkObject(Environment.Session, CurrentClass.Name, Nothing, True)
        End If
    End Function

End Class
