' Exports explorer query results to Excel. VeltaNoDocumentExport sits under an explorer query,
' runs that query for a source object, and builds a string grid with a header row and one row per
' result. VeltaNoExcelExport writes that grid into a new workbook, created from an optional
' template, starting at a configured cell. Its VeltaNoExcelCellValue children each hold a cell
' address and a query, and each query's result is written to its single cell after the grid. A
' ribbon button on the export creates these children, and the GETCELLVALUES query lists them.
Imports WW.Cad.Model
Imports RalraRia
Imports System.IO
Imports WW.Cad.IO


Public Class VeltaNoExcelCellValue
    Inherits VeltaNoObject

#Region "Constructors"

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' The base is told it is built from a derived class, so it skips its own child-added event.
    ''' This class raises that event once, unless it is itself the base of a further class.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, IsSystem, [ReadOnly], True)
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    ''' <summary>
    ''' These setting names must match the exact strings that the property accessors below look up.
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()

        AddSetting("Name", VeltaNoSetting.Types.Text)
        AddSetting("Cell address", VeltaNoSetting.Types.Text)
        AddSetting("Cell value", VeltaNoSetting.Types.Text)
    End Sub


#End Region


#Region "Properties"

    Public Property CellAddress As String
        Get
            Return GetSettingByName("Cell address").Value
        End Get
        Set(value As String)
            GetSettingByName("Cell address").Value = value
        End Set
    End Property

    Public Property CellValue As String
        Get
            Return GetSettingByName("Cell value").Value
        End Get
        Set(value As String)
            GetSettingByName("Cell value").Value = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return GetSettingByName("Name").Value
        End Get
        Set(value As String)
            GetSettingByName("Name").Value = value
        End Set
    End Property
#End Region

    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return Name
        End Get
    End Property

    Public Overrides ReadOnly Property IconImage As System.Drawing.Image
        Get
            Return Session.SystemIcons("ExcelCellValueSettingSmall")
        End Get
    End Property

    ''' <summary>
    ''' Adds no queries of its own; every query is passed to the base.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult

        Dim RL As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

End Class

Public MustInherit Class VeltaNoDocumentExport
    Inherits VeltaNoObject


#Region "Constructors"

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' Registers itself as the session's last created object when a session exists.
    ''' </summary>
    Public Sub New(ByVal AssociatedExplorerQuery As VeltaNoExplorerQuery, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(AssociatedExplorerQuery, IsSystem, [ReadOnly], True)

        If Session IsNot Nothing Then
            Session.LastCreatedObject = Me
        End If

        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub

    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()
    End Sub


#End Region

    ''' <summary>
    ''' Writes the document of the parent query's results for SourceObject (CSV file, Excel sheet).
    ''' </summary>
    Public MustOverride Sub GenerateExportDocument(ByVal SourceObject As VeltaNoObject)

    ''' <summary>
    ''' Relies on ParentQuery, so the parent is expected to be an explorer query.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return ParentQuery.Name
        End Get
    End Property

#Region "Properties"
    ''' <summary>
    ''' Matches only children whose type is exactly VeltaNoExplorerQuery, not subclasses of it, and
    ''' returns the first one found.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultQuery As VeltaNoExplorerQuery
        Get
            For Each BO As VeltaNoObject In Children.List
                If BO.GetType Is GetType(VeltaNoExplorerQuery) Then
                    Return BO
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParentQuery As VeltaNoExplorerQuery
        Get
            Return TryCast(Parent, VeltaNoExplorerQuery)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The export-document call is accepted but does nothing at this level; every other call goes
    ''' to the base.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case VeltaNoObject.cstGenerateExportDocument

            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem)
        End Select

    End Sub

    ''' <summary>
    ''' Returns Nothing when the query finds no results. Otherwise row 0 holds the column headers
    ''' and row i+1 holds result i. For example, 3 results and 2 columns give bounds (0 To 3, 0 To
    ''' 1).
    ''' </summary>
    Protected Function GetGridArray(ByVal SourceObject As VeltaNoObject) As String(,)
        Dim GridArray As String(,)

        Dim QResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult
        QResult.Owner = SourceObject
        QResult = SourceObject.ExecuteQuery(ParentQuery.Query, QResult)

        Dim SortCriteria As String = ""
        ' SortingColumn is expected as criterion, colon, direction. For example, Name:Ascending
        ' sorts by Name ascending, and any direction text other than Ascending sorts descending.
        If ParentQuery.SortingColumn.Trim <> "" Then
            Dim Elements() As String = ParentQuery.SortingColumn.Split(CChar(":"))
            SortCriteria = Elements(0)
            QResult.SortingQuery = SortCriteria
            Select Case Elements(1)
                Case "Ascending"
                    QResult.SortAscending = True
                Case Else
                    QResult.SortAscending = False
            End Select
        End If

        ' Runs even when no sorting column is set, in which case the criterion is empty.
        QResult.SortResultList(SortCriteria, True)

        ' The result object is released before returning Nothing, just as it is on the normal
        ' path.
        If QResult.ResultList.Count = 0 Then
            QResult.Remove()
            Return Nothing
        End If


        Dim DisplayedColumnList As List(Of String) = ParentQuery.GetDisplayedColumnList(SourceObject)
        ' With no columns set on the query, the list is built up from each result in turn, and
        ' each call receives the list gathered so far.
        If DisplayedColumnList.Count = 0 Then
            Dim CurrentObject As VeltaNoObject
            For Each CurrentObject In QResult.ResultList
                DisplayedColumnList = CurrentObject.GetDisplayedColumnNames(DisplayedColumnList)
            Next
        End If


        Dim StartingRow As Integer = 0
        ' Row 0 is kept for headers, so data rows are offset by one.
        StartingRow = 1


        ReDim GridArray(0 To (QResult.ResultList.Count), 0 To (DisplayedColumnList.Count - 1))
        Dim ColIndex As Integer
        For ColIndex = 0 To DisplayedColumnList.Count - 1
            GridArray(0, ColIndex) = DisplayedColumnList(ColIndex)
        Next ColIndex

        For ObjectIndex As Integer = 0 To QResult.ResultList.Count - 1
            Dim CurrentObject As VeltaNoObject = QResult.ResultList(ObjectIndex)
            For ColIndex = 0 To DisplayedColumnList.Count - 1
                Dim SingleQResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult
                SingleQResult.Owner = CurrentObject

                Dim DisplayText As String = DisplayedColumnList(ColIndex)
                Dim Query = ""
                ' A column with a matching query cell uses that cell's query; otherwise the header
                ' text itself is run as the query.
                If ParentQuery.QueryCells.ContainsKey(DisplayText) = True Then
                    Dim CurrentCell As VeltaNoExplorerQueryCell = ParentQuery.QueryCells(DisplayText)
                    Query = CurrentCell.Query
                Else
                    Query = DisplayText
                End If

                SingleQResult = CurrentObject.ExecuteQuery(Query, SingleQResult)
                ' A missing query leaves the grid cell Nothing. Other results lose the
                ' no-such-query marker when it follows a line break.
                If SingleQResult.DisplayedString <> cstNoSuchQueryError Then


                    GridArray(ObjectIndex + StartingRow, ColIndex) = SingleQResult.DisplayedString.Replace(ControlChars.NewLine & "#ERROR: No Such Query", "")
                End If

                ' Each per-cell result is released as soon as its text is copied.
                SingleQResult.Remove()
            Next
        Next ObjectIndex

        QResult.Remove()

        Return GridArray

    End Function


End Class

Public Class VeltaNoExcelExport
    Inherits VeltaNoDocumentExport


#Region "Constructors"

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    Public Sub New(ByVal AssociatedExplorerQuery As VeltaNoExplorerQuery, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(AssociatedExplorerQuery, IsSystem, [ReadOnly], True)
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()

        AddSetting("Start Cell", VeltaNoSetting.Types.Text)
        AddSetting("Template file", VeltaNoSetting.Types.File)

    End Sub


#End Region

#Region "Properties"

    Public Property StartCell As String
        Get
            Return GetSettingByName("Start Cell").Value
        End Get
        Set(value As String)
            GetSettingByName("Start Cell").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Reading joins the stored value to the environment path and returns that path when the file
    ''' exists there; otherwise the stored value, such as an absolute path, is returned as it is.
    ''' Writing passes the value through TruncateImageEnvPathFromFilePath, so a path inside the
    ''' environment is stored relative.
    ''' </summary>
    Public Property TemplateFile As String
        Get
            Dim FileWithoutEnv As String = GetSettingByName("Template file").Value
            If IO.File.Exists(Me(True).EnvironmentPath & IO.Path.DirectorySeparatorChar & FileWithoutEnv) = True Then
                Return Me(True).EnvironmentPath & IO.Path.DirectorySeparatorChar & FileWithoutEnv
            Else
                Return GetSettingByName("Template file").Value

            End If
        End Get
        Set(value As String)
            Dim Setting As VeltaNoSetting = GetSettingByName("Template file")
            Setting.Value = Me(True).TruncateImageEnvPathFromFilePath(value)
        End Set
    End Property

#End Region

    Public Overrides ReadOnly Property IconImage As System.Drawing.Image
        Get
            Return Session.SystemIcons("ExportExcelIcon")
        End Get
    End Property

    ''' <summary>
    ''' Narrows the base rule: a query child of the exact type must also be named Associated Query.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultQuery As VeltaNoExplorerQuery
        Get
            For Each BO As VeltaNoObject In Children.List
                If BO.GetType Is GetType(VeltaNoExplorerQuery) Then
                    Dim EQuery As VeltaNoExplorerQuery = BO

                    If EQuery.Name = "Associated Query" Then Return EQuery

                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult

        Dim RL As New List(Of VeltaNoObject)
        Select Case BaseQuery
            ' Lists this export's cell value children as the query result.
            Case "GETCELLVALUES"
                QueryResult.ResultList = GetCellValues()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' Collects children that are VeltaNoExcelCellValue or derived from it, in child order.
    ''' </summary>
    Public Function GetCellValues() As List(Of VeltaNoObject)
        Dim ReturnedRes As New List(Of VeltaNoObject)

        For Each Obj As VeltaNoObject In Children.List

            Dim CellValue As VeltaNoExcelCellValue = TryCast(Obj, VeltaNoExcelCellValue)
            If CellValue IsNot Nothing Then
                ReturnedRes.Add(Obj)
            End If

        Next
        Return ReturnedRes
    End Function

    ''' GenerateExportDocument launch the processing of the export document

    Public Overrides Sub GenerateExportDocument(ByVal SourceObject As VeltaNoObject)
        Dim GridArray As String(,)
        ' The grid is built before Excel is checked, so the queries run even when the export is
        ' then cancelled.
        GridArray = GetGridArray(SourceObject)

        ' The shared application is reused. Creation is tried only when none exists, and a failed
        ' attempt ends the export with an error box.
        If VeltaNoExcelApplication.ExcelApplication Is Nothing Then
            VeltaNoExcelApplication.GetOrCreateExcelApplication()
            If VeltaNoExcelApplication.ExcelApplication Is Nothing Then
                MessageBox.Show("Excel could not be found or created." & vbNewLine & vbNewLine & "Excel export cancelled.", "VeltaNo", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If

        Dim TemplateFilePath As String = TemplateFile
        Dim Wbk As Object = Nothing
        ' An empty template setting gives a blank workbook directly; a set path is used only if
        ' that file exists.
        If TemplateFilePath.Trim <> "" Then
            If IO.File.Exists(TemplateFilePath) = True Then
                Wbk = VeltaNoExcelApplication.ExcelApplication.Workbooks.Add(TemplateFilePath)
            End If
        Else
            Wbk = VeltaNoExcelApplication.ExcelApplication.Workbooks.Add
        End If
        ' A template file that is no longer there gives a blank workbook, as no template does.
        If Wbk Is Nothing Then Wbk = VeltaNoExcelApplication.ExcelApplication.Workbooks.Add

        Dim Strt_Cell As String = StartCell
        If Strt_Cell.Trim = "" Then Strt_Cell = "A1"

        ' A query with no results gives no grid (Nothing), and no grid is written.
        Dim End_Cell As String = If(GridArray Is Nothing, "", GetEndCellbasedOnArrayToExport(Strt_Cell, GridArray))

        ' The new workbook's active sheet receives both the grid and the single-cell values.
        Dim MySheet = Wbk.ActiveSheet

        ' The whole grid is written in one assignment to a range of exactly its size, from the
        ' start cell to the computed end cell.
        If GridArray IsNot Nothing Then DirectCast(MySheet.Range(Strt_Cell, End_Cell), Object).Value = GridArray

        'Per cell value object, write the result of its value query at its cell address
        For Each Obj As VeltaNoObject In Children.List

            Dim CellValue As VeltaNoExcelCellValue = TryCast(Obj, VeltaNoExcelCellValue)
            If CellValue IsNot Nothing Then
                Dim QResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult
                QResult.Owner = SourceObject
                ' Each cell value's query runs on SourceObject, not on the cell value object. Its
                ' text overwrites anything the grid already placed at that address.
                QResult = SourceObject.ExecuteQuery(CellValue.CellValue, QResult)
                If QResult.DisplayedString <> cstNoSuchQueryError Then


                    MySheet.Range(CellValue.CellAddress).Value = QResult.DisplayedString.Replace(cstNoSuchQueryError, "")
                End If

                QResult.Remove()
            End If

        Next

        ' Excel is shown only at the end, with the workbook left open; nothing here saves it.
        VeltaNoExcelApplication.ExcelApplication.Visible = True

    End Sub

    ''' <summary>
    ''' Adds the grid's upper bounds to the start column and row. For start B3 and bounds (0 To 3, 0
    ''' To 1), column 2+1=3 gives C and row 3+3=6, so B3:C6 spans 4 rows by 2 columns. It reads the
    ''' application's active workbook, which exists because GenerateExportDocument adds one before
    ''' calling this.
    ''' </summary>
    Private Function GetEndCellbasedOnArrayToExport(ByVal StartCell As String, ByVal Values(,) As String) As String
        Dim MyExcel = VeltaNoExcelApplication.ExcelApplication
        Dim MySheet As Microsoft.Office.Interop.Excel.Worksheet = MyExcel.ActiveWorkbook.ActiveSheet


        Dim ColumnName As String = GetColumnNameFromCellAddress(StartCell)
        Dim ColumnStartNumber As Integer = GetColumnNumberFromCellAdress(StartCell)

        Dim ColumnNumber As Integer = ColumnStartNumber + Values.GetUpperBound(1)
        Dim ColumnName_CELL As String = GetColumnNameFromNumber(ColumnNumber)


        ' Removing the column letters leaves the row digits; for example, AB12 gives 12.
        Dim StartRow As Integer = CInt(StartCell.Replace(ColumnName, ""))
        Dim EndRow As Integer = StartRow + Values.GetUpperBound(0)

        Return ColumnName_CELL + EndRow.ToString
    End Function

    ''' <summary>
    ''' Converts a 1-based column number to letters in bijective base 26, where 65 is the ASCII code
    ''' of A. For 28, (27 Mod 26)=1 gives B, and (28-1)/26 rounds to 1, which gives A, so the result
    ''' is AB. Zero or less gives an empty string.
    ''' </summary>
    Private Function GetColumnNameFromNumber(ByVal colNum As Integer) As String
        Dim dividend As Integer = colNum
        Dim modulo As Integer

        Dim colName As String = ""

        Do While dividend > 0
            modulo = (dividend - 1) Mod 26
            colName = Chr(65 + modulo) & colName
            ' Here dividend minus modulo is always 26 times k plus 1, so the division yields k
            ' plus 1/26 and CInt rounds it down to k.
            dividend = CInt((dividend - modulo) / 26)
        Loop

        Return colName
    End Function

    ''' <summary>
    ''' Takes characters up to the first digit (ASCII 48 to 57); for example, AB12 gives AB. An
    ''' address with no digits is returned whole.
    ''' </summary>
    Private Function GetColumnNameFromCellAddress(ByVal CellAddress As String) As String
        Dim sRef As String = ""
        Dim sChar As String
        For iChar As Integer = 0 To Len(CellAddress) - 1
            sChar = CellAddress.Substring(iChar, 1)
            If Asc(sChar) > 47 And Asc(sChar) < 58 Then
                Exit For
            End If
            sRef &= sChar
        Next iChar
        Return sRef
    End Function

    ''' <summary>
    ''' Receives a whole cell address. Letters are upper-cased and folded as base 26 with A=1, and
    ''' the first digit, whose code minus 64 is negative, ends the loop. For example, AB12 gives
    ''' 1*26+2=28.
    ''' </summary>
    Private Function GetColumnNumberFromCellAdress(ByVal ColumnLetters As String) As Integer
        Dim iCol As Integer = 0
        Dim iChar As Integer
        Dim ichVal As Integer
        For iChar = 0 To Len(ColumnLetters) - 1
            ichVal = Asc(UCase(ColumnLetters.Substring(iChar, 1))) - 64
            If ichVal < 0 Or ichVal > 64 Then Exit For
            iCol = (iCol * 26) + ichVal
        Next
        Return iCol
    End Function


#Region "UI Methods"


    ''' <summary>
    ''' Adds a large button to the Cell values section of the Create/Add tab. The button is bound to
    ''' this export and issues cstCreateCellValue, which ExecuteFunctionCall handles.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate

        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        Dim MainTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
        Dim NewSection As VeltaNoRibbonTabSection = MainTab.GetOrCreateSection("Cell values")

        Const cstBtnCreateCellValueSetting As String = "CreateExcelCellValueSetting"
        Dim CreateCellValueSettingItem As VeltaNoRibbonItem = NewSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True,
                                                                                         cstBtnCreateCellValueSetting, VeltaNoRibbonItem.Sizes.Large,
                                                                                         "Create cell export value",
                                                                                         Me, cstCreateCellValue, True)

        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' The new child's constructor raises the child-added event on this export.
    ''' </summary>
    Public Function CreateCellValue() As VeltaNoExcelCellValue
        Return New VeltaNoExcelCellValue(Me)
    End Function

#End Region


    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional MultiItems As Boolean = False)

        Select Case RibbonItem.FunctionCall
            ' The call issued by the ribbon button from GetRibbonTemplate.
            Case cstCreateCellValue
                CreateCellValue()
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem)
        End Select
    End Sub

End Class
