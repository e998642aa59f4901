' Imports catalogue parts from the first worksheet of an Excel workbook, and the constructor does
' the whole import, so ImportedPartsCount is final once New returns. ImportCatalogueParts opens
' the workbook and first has CheckIfClassesExist list every class name in column A that the
' environment cannot resolve, so no part is written if any class is unknown. For each remaining
' row, GetOrCreateCataloguePart loads the part's existing file or creates a new work object. The
' part is then filled from the row, saved and removed from the session.
Imports Microsoft.Office.Interop

Public Class VeltaNoCatalogueImportFromExcel

    Public Sub New(ByVal FilePath As String, ByVal Environment As VeltaNoEnvironment)
        ' This assignment must come before the import call, because every helper reads Environment
        ' and ImportCatalogueParts returns at once while it is Nothing.
        _Environment = Environment
        ImportCatalogueParts(FilePath)
    End Sub

    ''' <summary>
    ''' The number of catalogue parts created or updated by the import.
    ''' </summary>
    Public ReadOnly Property ImportedPartsCount As Integer

    Private ReadOnly Property Environment() As VeltaNoEnvironment


    ''' <summary>
    ''' Returns the unresolved names joined by CRLF, or an empty string when every name resolves.
    ''' Each row is checked on its own, so an unknown name used on two rows appears twice. Example:
    ''' rows Pump, Foo, Foo with only Pump known give "Foo" CRLF "Foo".
    ''' </summary>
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
                ' In VB, a Nothing cell value compares equal to "", so the first blank cell in
                ' column A ends the scan.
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
                ' After a read error the names collected so far are still returned, so an empty
                ' result lets the import go on.
                Environment.Session.ShowMessage("An error occured trying to read parts to import.", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                Exit Do
            End Try
        Loop

        Return ReturnString

    End Function


    ''' <summary>
    ''' The file path is the class catalogue folder, a separator, the ID and ".VeltaNoFile". An
    ''' existing file yields its first loaded object, and a missing file yields a new work object of
    ''' the class. If the file exists but loads no work object, the result is Nothing.
    ''' </summary>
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

    ''' <summary>
    ''' Reads the first worksheet: row 1 holds the headers, column A the class of each part,
    ''' column B its catalogue ID and each further column a property of the class, named by its
    ''' header. Parts are read from row 2 down to the first row without a class; each is created
    ''' in, or loaded from, its class catalogue, given the values, saved and closed. Nothing is
    ''' imported when a class of the sheet does not exist in the environment.
    ''' </summary>
    Private Sub ImportCatalogueParts(ByVal FilePath As String)
        ' On this early exit no message is shown and ImportedPartsCount stays 0.
        If Environment Is Nothing OrElse FilePath Is Nothing OrElse Not IO.File.Exists(FilePath) Then Exit Sub
        Dim CurrentWorkBook As Excel.Workbook = Nothing
        Try
            CurrentWorkBook = VeltaNoExcelApplication.OpenNewWorkBook(FilePath, True)
            Dim MissingClasses As String = CheckIfClassesExist(CurrentWorkBook)
            If MissingClasses <> "" Then
                Environment.Session.ShowMessage("The following classes do not exist in the environment:" & vbCrLf & vbCrLf & MissingClasses & vbCrLf & vbCrLf & "Nothing was imported.", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
                ' The Finally block still closes the workbook on this exit.
                Exit Sub
            End If
            Dim CurrentWorkSheet As Excel.Worksheet = CurrentWorkBook.Worksheets.Item(1)
            ' Property columns start at C; the first empty header ends them.
            Dim PropertyColumns As New Dictionary(Of String, String)
            ' Columns are named by single characters counted up from code 67, so the first column
            ' is C and the next is D.
            Dim CurrentCharCode As Integer = Convert.ToInt32("C"c)
            While True
                Dim CurrentColumn As String = ChrW(CurrentCharCode)
                ' Appending "" turns a Nothing cell into an empty string, so Trim can be called on
                ' it.
                Dim Header As String = CStr(CurrentWorkSheet.Range(CurrentColumn & "1").Value) & ""
                If Header.Trim = "" Then Exit While
                PropertyColumns.Add(CurrentColumn, Header.Trim)
                CurrentCharCode += 1
            End While
            Dim CurrentRowIndex As Integer = 2
            While True
                Dim ClassName As String = CStr(CurrentWorkSheet.Range("A" & CurrentRowIndex.ToString).Value) & ""
                If ClassName.Trim = "" Then Exit While
                Dim PartID As String = CStr(CurrentWorkSheet.Range("B" & CurrentRowIndex.ToString).Value) & ""
                Dim CurrentClass As VeltaNoClass = Environment.GetClassByName(ClassName.Trim)
                ' Rows with a blank ID, an unknown class or a class without a catalogue are
                ' skipped, but the row index still advances past them.
                If PartID.Trim <> "" AndAlso CurrentClass IsNot Nothing AndAlso CurrentClass.Catalogue IsNot Nothing Then
                    Dim Part As VeltaNoWorkObject = GetOrCreateCataloguePart(CurrentClass, PartID.Trim)
                    If Part IsNot Nothing Then
                        ' The ID from column B is set on both new and loaded parts.
                        If Part.CatalogueIDProperty IsNot Nothing Then Part.CatalogueIDProperty.SetValue(Part, PartID.Trim, True)
                        For Each PropertyColumn As KeyValuePair(Of String, String) In PropertyColumns
                            ' Each header is looked up on this row's class, so a column is ignored
                            ' only for parts whose class has no such property.
                            Dim Definition As VeltaNoPropertyDefinition = CurrentClass(PropertyColumn.Value, True)
                            If Definition Is Nothing Then Continue For
                            Dim Value As String = CStr(CurrentWorkSheet.Range(PropertyColumn.Key & CurrentRowIndex.ToString).Value) & ""
                            ' Every value is passed as text, and a blank cell is passed as an
                            ' empty string.
                            Definition.SetValue(Part, Value, True, False)
                        Next
                        ' Only parts whose Save returns True are counted.
                        If Part.Save(True, True, False, False, False) Then _ImportedPartsCount += 1
                        ' The part is removed from the session whether or not the save succeeded.
                        Environment.Session.RemoveChild(Part, True)
                    End If
                End If
                CurrentRowIndex += 1
            End While
            Environment.Session.ShowMessage(ImportedPartsCount.ToString & " catalogue part(s) imported.", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
        Catch ex As Exception
            Environment.Session.ShowMessage("An error occured trying to import the catalogue parts." & vbCrLf & "Error detail: " & ex.Message, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
        Finally
            ' Runs after success, after an error and after the missing-class exit alike.
            If CurrentWorkBook IsNot Nothing Then CurrentWorkBook.Close()
        End Try
    End Sub

End Class
