' Reads PLC I/O definitions from the first worksheet of an Excel workbook and creates a
' VeltaNoPLCIO in the work object for each row whose type names a known class and that
' GetExistingIO does not already find. ImportIOsFromFile picks the reader by file extension.
' ImportFromExcel finds the fixed header columns through GetExcelColumnIndexFromColumnName, which
' records each matched letter in a shared list. GetIOPropertiesToImport then treats every other
' labelled header as a class property to set, so every fixed-column lookup must run before it.
' CountIosToImport sizes the progress bar before any row is read, and the workbook is closed in a
' Finally block.
Imports ElviNo.VeltaNoExcelApplication
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.VisualBasic.Strings

Public Class VeltaNoIOIImporter

    ''' <summary>
    ''' Returns the number of I/Os created. A missing path, a missing file or an unsupported
    ''' extension yields 0, because Return Nothing in an Integer function gives 0.
    ''' </summary>
    Public Shared Function ImportIOsFromFile(ByVal CurrentWorkObject As VeltaNoWorkObject, ByVal CurrentLibrary As VeltaNoLibrary, ByVal FilePath As String, ByVal IOThreadingProcess As VeltaNoThreadingProcess) As Integer
        If FilePath Is Nothing OrElse IO.File.Exists(FilePath) = False Then Return 0
        ' GetExtension keeps the dot, and ToUpper makes the match case-insensitive. For example,
        ' "C:\io\list.Xlsx" becomes ".XLSX" and is sent to the Excel reader.
        Dim fExt As String = IO.Path.GetExtension(FilePath).Trim.ToUpper()
        Select Case fExt
            Case ".XLS", ".XLSX"
                Return ImportFromExcel(CurrentWorkObject, CurrentLibrary, FilePath, IOThreadingProcess)
            Case Else
                Return Nothing
        End Select
    End Function

#Region "Excel"

    ''' <summary>
    ''' Row 1 of sheet 1 holds the headers, and data starts at row 2. Returns the count of created
    ''' I/Os. It returns 0 when a required header is missing, when no rows are found, or when the
    ''' workbook cannot be read.
    ''' </summary>
    Private Shared Function ImportFromExcel(ByVal CurrentWorkObject As VeltaNoWorkObject, ByVal CurrentLibrary As VeltaNoLibrary, ByVal FilePath As String, ByVal IOThreadingProcess As VeltaNoThreadingProcess) As Integer
        Dim xlWorkbook As Workbook = Nothing
        Dim ImportedCount As Integer = 0
        Try
            xlWorkbook = VeltaNoExcelApplication.OpenNewWorkBook(FilePath, True)
            ' Collects the letter of each fixed header that is found. GetIOPropertiesToImport uses
            ' it to exclude those columns, so it has to be complete by the time that function is
            ' called.
            Dim UsedSystemColumnIndexes As New List(Of String)
            Dim IOListWorkSheet As Worksheet = xlWorkbook.Worksheets.Item(1)

            ' I/O Type is mandatory: it decides the class of each row and, when blank, ends the
            ' row loop.
            Dim TypeColumn As String = GetExcelColumnIndexFromColumnName(IOListWorkSheet, "I/O Type", UsedSystemColumnIndexes)
            If TypeColumn Is Nothing Then
                VeltaNoGlobalStuff.Session.ShowMessage("An error occured trying to read I/O list." & vbCrLf &
                                  "Error detail: No I/O Type column define.",
                                  MessageBoxButtons.OK,
                                  MessageBoxIcon.Error)
                Return Nothing
            End If
            Dim CommentColumn As String = GetExcelColumnIndexFromColumnName(IOListWorkSheet, "Description", UsedSystemColumnIndexes)
            If CommentColumn Is Nothing Then
                VeltaNoGlobalStuff.Session.ShowMessage("An error occured trying to read I/O list." & vbCrLf &
                                  "Error detail: No I/O Description column define.",
                                  MessageBoxButtons.OK,
                                  MessageBoxIcon.Error)
                Return Nothing
            End If

            ' Counts rows down to the first blank Description cell. The result only sets the
            ' progress maximum; the loop below stops on a blank I/O Type cell instead.
            Dim ItemCount As Integer = CountIosToImport(IOListWorkSheet, CommentColumn)
            If ItemCount = 0 Then
                VeltaNoGlobalStuff.Session.ShowMessage("The selected file does not contain any I/O information to import.",
                                  MessageBoxButtons.OK,
                                  MessageBoxIcon.Error)
                xlWorkbook.Close()
                xlWorkbook = Nothing
                Return Nothing
            End If
            IOThreadingProcess.MaxProgressValue = ItemCount
            ' The remaining fixed columns are optional. A header that is absent leaves its
            ' variable as Nothing, and the row loop checks for that before reading the cell.
            Dim ModuleBlockColumn As String = GetExcelColumnIndexFromColumnName(IOListWorkSheet, "Module block", UsedSystemColumnIndexes)
            Dim ConnectedToColumn As String = GetExcelColumnIndexFromColumnName(IOListWorkSheet, "Connected To", UsedSystemColumnIndexes)
            Dim RequiredItemTagColumn As String = GetExcelColumnIndexFromColumnName(IOListWorkSheet, "Required Item Tag", UsedSystemColumnIndexes)
            Dim RequiredWireNumbersColumn As String = GetExcelColumnIndexFromColumnName(IOListWorkSheet, "Required Wire Numbers", UsedSystemColumnIndexes)
            Dim RequiredLocationColumn As String = GetExcelColumnIndexFromColumnName(IOListWorkSheet, "Required Location", UsedSystemColumnIndexes)
            Dim RequiredOwnerPLCColumn As String = GetExcelColumnIndexFromColumnName(IOListWorkSheet, "Required Owner PLC", UsedSystemColumnIndexes)
            Dim RequiredChannelNameColumn As String = GetExcelColumnIndexFromColumnName(IOListWorkSheet, "Required Channel name", UsedSystemColumnIndexes)
            Dim RequiredModuleColumn As String = GetExcelColumnIndexFromColumnName(IOListWorkSheet, "Required Module", UsedSystemColumnIndexes)
            Dim RequiredJunctionBoxColumn As String = GetExcelColumnIndexFromColumnName(IOListWorkSheet, "Required Junction Box", UsedSystemColumnIndexes)
            Dim RequiredTerminalsColumn As String = GetExcelColumnIndexFromColumnName(IOListWorkSheet, "Required Terminals", UsedSystemColumnIndexes)
            Dim RequiredLocationForConnectedItemColumn As String = GetExcelColumnIndexFromColumnName(IOListWorkSheet, "Required location for connected item", UsedSystemColumnIndexes)
            ' Every other non-blank header up to the first empty header cell becomes a property
            ' column. For example, with headers "I/O Type", "Description" and "Voltage", the
            ' Voltage property is read from column C.
            Dim PropertiesToImport As List(Of VeltaNoStoredIOImporterColumnIndex) = GetIOPropertiesToImport(IOListWorkSheet, UsedSystemColumnIndexes)


            ' Cell addresses are the column letter joined to the row number, so "B" & 2 gives
            ' "B2".
            Dim i As Integer = 2
            ' Holds the ID of each I/O created in this run and is passed to GetExistingIO with
            ' every lookup.
            Dim ExistingTags As New HashSet(Of String)

            While True

                Try
                    ' An empty cell gives Nothing. Appending "" turns it into an empty string, so
                    ' the Trim below cannot fail.
                    Dim IOType As String = CStr(IOListWorkSheet(TypeColumn & i.ToString).Value) & ""
                    ' The first row with a blank type ends the import, even if rows further down
                    ' contain data.
                    If IOType.Trim = "" Then Exit While
                    Dim IOComment As String = CStr(IOListWorkSheet(CommentColumn & i.ToString).Value) & ""
                    ' Concatenating Nothing onto "" leaves "", so each optional field stays a
                    ' non-null string whether the column is absent or the cell is blank.
                    Dim IOModuleBlock As String = ""
                    If ModuleBlockColumn IsNot Nothing Then
                        IOModuleBlock += CStr(IOListWorkSheet(ModuleBlockColumn & i.ToString).Value)
                    End If
                    Dim IOConnectedTo As String = ""
                    If ConnectedToColumn IsNot Nothing Then
                        IOConnectedTo += CStr(IOListWorkSheet(ConnectedToColumn & i.ToString).Value)
                    End If
                    Dim IORequiredItemTag As String = ""
                    If RequiredItemTagColumn IsNot Nothing Then
                        IORequiredItemTag += CStr(IOListWorkSheet(RequiredItemTagColumn & i.ToString).Value)
                    End If
                    Dim IORequiredWireNumbers As String = ""
                    If RequiredWireNumbersColumn IsNot Nothing Then
                        IORequiredWireNumbers += CStr(IOListWorkSheet(RequiredWireNumbersColumn & i.ToString).Value)
                    End If
                    Dim IORequiredLocation As String = ""
                    If RequiredLocationColumn IsNot Nothing Then
                        IORequiredLocation += CStr(IOListWorkSheet(RequiredLocationColumn & i.ToString).Value)
                    End If
                    Dim IORequiredOwnerPLC As String = ""
                    If RequiredOwnerPLCColumn IsNot Nothing Then
                        IORequiredOwnerPLC += CStr(IOListWorkSheet(RequiredOwnerPLCColumn & i.ToString).Value)
                    End If
                    Dim IORequiredChannelName As String = ""
                    If RequiredChannelNameColumn IsNot Nothing Then
                        IORequiredChannelName += CStr(IOListWorkSheet(RequiredChannelNameColumn & i.ToString).Value)
                    End If
                    Dim IORequiredModule As String = ""
                    If RequiredModuleColumn IsNot Nothing Then
                        IORequiredModule += CStr(IOListWorkSheet(RequiredModuleColumn & i.ToString).Value)
                    End If
                    Dim IORequiredJunctionBox As String = ""
                    If RequiredJunctionBoxColumn IsNot Nothing Then
                        IORequiredJunctionBox += CStr(IOListWorkSheet(RequiredJunctionBoxColumn & i.ToString).Value)
                    End If
                    Dim IORequiredTerminals As String = ""
                    If RequiredTerminalsColumn IsNot Nothing Then
                        IORequiredTerminals += CStr(IOListWorkSheet(RequiredTerminalsColumn & i.ToString).Value)
                    End If
                    Dim IORequiredLocationForConnectedItem As String = ""
                    If RequiredLocationForConnectedItemColumn IsNot Nothing Then
                        IORequiredLocationForConnectedItem += CStr(IOListWorkSheet(RequiredLocationForConnectedItemColumn & i.ToString).Value)
                    End If
                    ' A row is skipped unless its type names a class in the environment and
                    ' GetExistingIO returns Nothing for its description and type. Skipped rows are
                    ' not counted but still advance the progress bar.
                    Dim IOClass As VeltaNoClass = CurrentWorkObject.Environment(True).GetClassByName(IOType)
                    If IOClass Is Nothing = False AndAlso CurrentWorkObject.GetExistingIO(IOComment, IOType, ExistingTags) Is Nothing Then

                        ImportedCount += 1
                        Dim NewIO As New VeltaNoPLCIO(CurrentWorkObject, "I-O", False, False, False, False, Nothing)
                        ' The new ID goes into ExistingTags at once, so lookups for the following
                        ' rows receive it.
                        ExistingTags.Add(NewIO.ID)
                        NewIO.Type = IOType
                        NewIO.Tag(True) = IOComment
                        ' Module block and Connected To are resolved by name in the library. An
                        ' unknown name, or a library passed as Nothing, leaves the property unset
                        ' without any message.
                        If IOModuleBlock.Trim <> "" AndAlso CurrentLibrary Is Nothing = False Then
                            Dim CurrentModuleBlock As VeltaNoGraphicalObject = CurrentLibrary.GetGraphicalObjectByName(IOModuleBlock)
                            If CurrentModuleBlock Is Nothing = False Then
                                NewIO.ModuleBlock = CurrentModuleBlock
                            End If
                        End If
                        If IOConnectedTo.Trim <> "" AndAlso CurrentLibrary Is Nothing = False Then
                            Dim CurrentConnectedTo As VeltaNoGraphicalObject = CurrentLibrary.GetGraphicalObjectByName(IOConnectedTo)
                            If CurrentConnectedTo Is Nothing = False Then
                                NewIO.ConnectedTo = CurrentConnectedTo
                            End If
                        End If
                        ' The remaining text fields are copied as read. They are empty when the
                        ' column is absent or the cell is blank.
                        NewIO.RequiredItemTag = IORequiredItemTag
                        NewIO.RequiredWireNumbers = IORequiredWireNumbers
                        NewIO.RequiredLocation = IORequiredLocation
                        NewIO.RequiredOwnerPLC = IORequiredOwnerPLC
                        NewIO.ChannelName = IORequiredChannelName
                        NewIO.RequiredModuleName = IORequiredModule
                        NewIO.RequiredJunctionBoxName = IORequiredJunctionBox
                        NewIO.RequiredTerminals = IORequiredTerminals
                        NewIO.RequiredLocationForConnectedItem = IORequiredLocationForConnectedItem


                        ' Only headers whose CleanColumnName is a key in the class's
                        ' AllPropertyDefinitions are applied; other extra columns are ignored for
                        ' this row. The value always comes from the same row i.
                        For Each PropertyToImport As VeltaNoStoredIOImporterColumnIndex In PropertiesToImport
                            If NewIO.Class.AllPropertyDefinitions.ContainsKey(PropertyToImport.CleanColumnName) Then
                                NewIO.Class(PropertyToImport.CleanColumnName, True).SetValue(NewIO, CStr(IOListWorkSheet(PropertyToImport.ColumnIndex & i.ToString).Value), False, False)
                            End If
                        Next

                    End If
                    ' The row index advances inside the Try. An exception exits the loop, so a
                    ' failing row cannot repeat forever.
                    i += 1

                Catch ex As Exception
                    ' One failing row stops the whole import. I/Os already created stay in the
                    ' work object, and their count is still returned.
                    VeltaNoGlobalStuff.Session.ShowMessage("An error occured trying to read IO list.",
                                                    MessageBoxButtons.OK,
                                                    MessageBoxIcon.Error)
                    Exit While
                End Try
                ' Runs once for every row handled, whether an I/O was created or the row was
                ' skipped.
                IOThreadingProcess.CurrentProgressValue += 1
            End While

        Catch ex As Exception
            ' Errors outside the row loop, such as failing to open the workbook, show the
            ' exception message and return 0.
            VeltaNoGlobalStuff.Session.ShowMessage("An error occured trying to read the excel document." & vbCrLf &
                                                    "Error detail: " & ex.Message,
                                                    MessageBoxButtons.OK,
                                                    MessageBoxIcon.Error)
            Return Nothing
        Finally
            ' Close(False) discards any changes. This runs on every exit path, including the early
            ' returns above.
            If xlWorkbook Is Nothing = False Then
                xlWorkbook.Close(False)
            End If
        End Try
        Return ImportedCount
    End Function


    ''' <summary>
    ''' Scans row 1 from A to Z and compares trimmed, upper-cased labels, so " i/o type" matches
    ''' "I/O Type". The scan stops at the first empty header cell, so headers after a gap or beyond
    ''' column Z are never found. On a match it records the letter and returns it; otherwise it
    ''' returns Nothing.
    ''' </summary>
    Private Shared Function GetExcelColumnIndexFromColumnName(ByVal WorkSheet As Worksheet, ByVal SearchedColumnName As String, ByRef UsedSystemColumnIndexes As List(Of String)) As String
        ' ByRef lets a list created here flow back to the caller when Nothing was passed in.
        If UsedSystemColumnIndexes Is Nothing Then UsedSystemColumnIndexes = New List(Of String)
        Dim CurrentCharCode As Integer = Convert.ToInt32("A"c)
        While CurrentCharCode <= Convert.ToInt32("Z"c)
            Dim CurrentColumn As Char = ChrW(CurrentCharCode)
            Dim lbl As String = CStr(WorkSheet(CurrentColumn & "1").Value)
            If lbl Is Nothing Then Exit While
            If lbl.Trim.ToUpper = SearchedColumnName.Trim.ToUpper Then
                UsedSystemColumnIndexes.Add(CurrentColumn)
                Return CurrentColumn
            End If
            CurrentCharCode += 1
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Repeats the A to Z header scan and keeps each non-blank header whose letter was not claimed
    ''' by a fixed column. The raw label is passed to VeltaNoStoredIOImporterColumnIndex together
    ''' with the letter.
    ''' </summary>
    Private Shared Function GetIOPropertiesToImport(ByVal WorkSheet As Worksheet, ByVal UsedSystemColumnIndexes As List(Of String)) As List(Of VeltaNoStoredIOImporterColumnIndex)
        Dim Result As New List(Of VeltaNoStoredIOImporterColumnIndex)
        ' With no fixed columns recorded, no property columns are returned.
        If UsedSystemColumnIndexes Is Nothing OrElse UsedSystemColumnIndexes.Count = 0 Then Return Result
        Dim CurrentCharCode As Integer = Convert.ToInt32("A"c)
        While CurrentCharCode <= Convert.ToInt32("Z"c)
            Dim CurrentColumn As Char = ChrW(CurrentCharCode)
            Dim lbl As String = CStr(WorkSheet(CurrentColumn & "1").Value)
            If lbl Is Nothing Then Exit While
            ' CurrentColumn is a Char and is widened to a String for Contains, matching the
            ' letters stored by GetExcelColumnIndexFromColumnName.
            If lbl.Trim.ToUpper <> "" AndAlso UsedSystemColumnIndexes.Contains(CurrentColumn) = False Then
                Result.Add(New VeltaNoStoredIOImporterColumnIndex(CurrentColumn, lbl))
            End If
            CurrentCharCode += 1
        End While
        Return Result
    End Function

#End Region

#Region "CSV"

    ''' <summary>
    ''' Reads semicolon-delimited text, taking field 0 as the type and field 1 as the description.
    ''' It creates an I/O for each record whose type names a known class, with no duplicate check
    ''' and no progress updates. It returns True, or False through Return Nothing when reading
    ''' fails.
    ''' </summary>
    Private Shared Function ImportFromCSV(ByVal CurrentWorkObject As VeltaNoWorkObject, ByVal FilePath As String) As Boolean
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(FilePath)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(";")
            Try
                ' IsFirstLine starts False and becomes True after the first record. That first
                ' record is skipped as a header, and every later record is imported.
                Dim IsFirstLine As Boolean = False
                While MyReader.EndOfData = False
                    Try
                        Dim DatasRow As String() = MyReader.ReadFields
                        If IsFirstLine Then

                            ' A record with fewer than two fields throws here, which ends reading
                            ' through the inner Catch.
                            Dim IOName As String = DatasRow(0)
                            Dim IOComment As String = DatasRow(1)


                            Dim IOClass As VeltaNoClass = CurrentWorkObject.Environment(True).GetClassByName(IOName)
                            If IOClass Is Nothing = False Then
                                Dim NewIO As New VeltaNoPLCIO(CurrentWorkObject, "I-O", False, False, False, False, Nothing)
                                NewIO.Type = IOName
                                NewIO.Tag(True) = IOComment
                            End If

                        Else
                            IsFirstLine = True
                        End If
                    Catch ex As Exception
                        VeltaNoGlobalStuff.Session.ShowMessage("An error occured trying to read IO list.",
                                                MessageBoxButtons.OK,
                                                MessageBoxIcon.Error)
                        Exit While
                    End Try
                End While
            Catch ex As Exception
                VeltaNoGlobalStuff.Session.ShowMessage("An error occured trying to read the excel document." & vbCrLf &
                                                "Error detail: " & ex.Message,
                                                MessageBoxButtons.OK,
                                                MessageBoxIcon.Error)
                Return Nothing
            Finally
                If MyReader Is Nothing = False Then
                    MyReader.Close()
                End If
            End Try
        End Using
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Returns the number of consecutive non-blank Description cells from row 2. For example, with
    ''' text in rows 2 to 4 and row 5 empty, the loop exits at i = 5 and returns 5 - 2 = 3.
    ''' </summary>
    Private Shared Function CountIosToImport(ByVal IOListWorkSheet As Worksheet, ByVal IOCommentColumn As String) As Integer
        Dim i As Integer = 2
        While True

            ' Appending "" turns an empty cell into "", so the Trim test below works on blank
            ' cells.
            Dim IOComment As String = CStr(IOListWorkSheet(IOCommentColumn & i.ToString).Value) & ""
            If IOComment.Trim = "" Then Exit While
            i += 1
        End While
        Return i - 2
    End Function

End Class
