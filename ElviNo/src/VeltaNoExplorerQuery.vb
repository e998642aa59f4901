' Models a named query that lives under a parent object and keeps almost all of its state in named
' settings, which the properties read and write as text. Boolean flags are stored as
' cstVeltaNoTRUE or cstVeltaNoFALSE. Several flags, the secondary query name and the child
' query-cell dictionary are cached in private fields. ResetCashedValues clears those caches, and
' RaiseEvent_ObjectValueChanged runs it after each reported value change. The query also adds
' itself to ribbon templates, creates export formats and query cells on command, and works out
' column layouts from a text format. Package copies it, with its icon file and its cells, under
' the packaged copy of its parent class.
Imports System.Windows.Forms

''' <summary>
''' The properties translate between typed values and the settings declared in DefineSystemSettings.
''' A few settings that are not declared there are created on first use by their own accessors.
''' </summary>
Public Class VeltaNoExplorerQuery
    Inherits VeltaNoObject

    ''' <summary>
    ''' Hands the blank-creation flag to the base constructor and writes no settings.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Each argument goes through its property setter, so it lands in the matching setting. Icon is
    ''' the exception: IconName has no setter, so it is written into its setting directly. RibbonTab
    ''' and RibbonTabSection default to "Show" and "General", and AddToRibbonTemplate later uses
    ''' them as the tab and section names.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal Name As String, ByVal Query As String, Optional ByVal Description As String = "",
                   Optional ByVal Icon As String = "", Optional ShowAsGrid As Boolean = False,
                   Optional ByVal RibbonTab As String = "Show", Optional ByVal RibbonTabSection As String = "General",
                   Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False,
                   Optional FromDerivedClass As Boolean = False, Optional ByVal RowMovingFunction As String = "",
                   Optional ByVal Hidden As Boolean = False, Optional ByVal ObjectID As String = "")

        MyBase.New(Parent, IsSystem, [ReadOnly], True,, False, ObjectID)
        Me.Name = Name
        Me.Query = Query
        Me.Description = Description
        Me.GetSettingByName("Icon")(True) = Icon
        Me.ShowAsGrid = ShowAsGrid
        Me.RibbonTab = RibbonTab
        Me.RibbonTabSection = RibbonTabSection
        Me.RowMovingFunction = RowMovingFunction
        Me.Hidden = Hidden
        ' Session can be Nothing here. The last created object is only recorded when a session
        ' exists.
        If Session IsNot Nothing Then
            Session.LastCreatedObject = Me
        End If
        ' With FromDerivedClass True, the parent is not told about the new child here, and that
        ' notice is left to the caller.
        If FromDerivedClass = False Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    ''' <summary>
    ''' The accessors below find settings by these names, so renaming a setting here needs the same
    ''' change in its accessor. "Expand tree", "Allow column sort" and "Skip Selected Row Sorting"
    ''' are not declared here.
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()

        MyBase.DefineSystemSettings()

        Dim ColumnHeaderText As VeltaNoSetting = AddSetting("Name", VeltaNoSetting.Types.Text, "", False, False, True)
        Dim EnformatText As VeltaNoSetting = AddSetting("Description", VeltaNoSetting.Types.Text, "", False, False, True)

        Dim CellContentTypes As VeltaNoSetting = AddSetting("Query", VeltaNoSetting.Types.Text, "", False, False, True)

        ' Unlike the plain text settings, Icon uses a forced list whose choices come from the
        ' given list expression, and it starts as "Default".
        Dim Icons As VeltaNoSetting = AddSetting("Icon", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, "<r:GetEnvironment.GetIconList>", "Default")

        Dim RibbonTab As VeltaNoSetting = AddSetting("Ribbon Tab", VeltaNoSetting.Types.Text, "", False, False, True)
        Dim RibbonTabSection As VeltaNoSetting = AddSetting("Ribbon Tab Section", VeltaNoSetting.Types.Text, "", False, False, True)

        Dim ShowAsGrid As VeltaNoSetting = AddSetting("Show As Grid", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True)
        Dim ColumnOrderAndDisplay As VeltaNoSetting = AddSetting("Column order and display", VeltaNoSetting.Types.Text, "", False, False, True)
        ' This setting and the ones below it are stored but kept out of the setting display.
        ' Upgrade hides the same settings on objects that already exist.
        ColumnOrderAndDisplay.Displayed = False
        Dim SortingColumn As VeltaNoSetting = AddSetting("Sorting column", VeltaNoSetting.Types.Text, "", False, False, True)
        SortingColumn.Displayed = False

        Dim RowMovingFunction As VeltaNoSetting = AddSetting("Row moving function", VeltaNoSetting.Types.Text, "", False,
                                                            False, False)
        RowMovingFunction.Displayed = False

        Dim SecondaryQuery As VeltaNoSetting = AddSetting("Secondary query name", VeltaNoSetting.Types.Text, "", False, False, True)
        SecondaryQuery.Displayed = False

        Dim ShowIndexAsRowValue As VeltaNoSetting = AddSetting("Show index as row value", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True)
        ' This is the one setting in the group that is displayed on creation. Upgrade later sets
        ' it to hidden as well.
        ShowIndexAsRowValue.Displayed = True

        Dim Hidden As VeltaNoSetting = AddSetting("Hidden", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True)
        Hidden.Displayed = False

        Dim ShowSubColumnHeaders As VeltaNoSetting = AddSetting("ShowSubColumnHeaders", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, False)
        ShowSubColumnHeaders.Displayed = False

        Dim UseExtendedLabel As VeltaNoSetting = AddSetting("Use extended label", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True)
        UseExtendedLabel.Displayed = False

    End Sub

    ''' <summary>
    ''' Besides serving as the label, Name is the key under which GetColumnOrderAndDisplay and
    ''' SetColumnOrderAndDisplay store a per-source column layout.
    ''' </summary>
    Public Property Name As String
        Get
            Return GetSettingByName("Name")(True)
        End Get
        Set(value As String)
            GetSettingByName("Name")(True) = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return GetSettingByName("Description")(True)
        End Get
        Set(value As String)
            GetSettingByName("Description")(True) = value
        End Set
    End Property

    Public Property Query As String
        Get
            Return GetSettingByName("Query")(True)
        End Get
        Set(value As String)
            GetSettingByName("Query")(True) = value
        End Set
    End Property

    Public Overrides ReadOnly Property IconName As String
        Get
            Return GetSettingByName("Icon")(True)
        End Get
    End Property

    Public Property RibbonTab As String
        Get
            Return GetSettingByName("Ribbon Tab")(True)
        End Get
        Set(value As String)
            GetSettingByName("Ribbon Tab")(True) = value
        End Set
    End Property

    Public Property RibbonTabSection As String
        Get
            Return GetSettingByName("Ribbon Tab Section")(True)
        End Get
        Set(value As String)
            GetSettingByName("Ribbon Tab Section")(True) = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Name whatever UseExtendedLabel is passed.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Not cached: each read goes back to the setting.
    ''' </summary>
    Public Property ShowAsGrid As Boolean
        Get
            Dim CashedShowAsGrid As String
            CashedShowAsGrid = GetSettingByName("Show As Grid")(True)
            ' A stored value that is neither cstVeltaNoTRUE nor cstVeltaNoFALSE matches no case, and
            ' the getter returns the Boolean default, False.
            Select Case CashedShowAsGrid
                Case cstVeltaNoTRUE
                    Return True
                Case cstVeltaNoFALSE
                    Return False
            End Select

        End Get
        Set(value As Boolean)
            ' Only the two canonical strings are written, so a value set here always matches one
            ' of the getter's cases.
            Select Case value
                Case True
                    GetSettingByName("Show As Grid")(True) = cstVeltaNoTRUE
                Case False
                    GetSettingByName("Show As Grid")(True) = cstVeltaNoFALSE
            End Select
        End Set
    End Property

    Public Property SortingColumn As String
        Get
            Return GetSettingByName("Sorting column")(True)
        End Get
        Set(value As String)
            GetSettingByName("Sorting column")(True) = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a fresh list on every call by filtering Children for VeltaNoDocumentExport objects.
    ''' An export created a moment ago therefore shows up at once, and EvaluateQuery's
    ''' GETEXPORTFORMATS returns this list.
    ''' </summary>
    Public ReadOnly Property ExportFormats As List(Of VeltaNoDocumentExport)
        Get
            Dim List As New List(Of VeltaNoDocumentExport)
            For Each [Object] As VeltaNoObject In Children.List
                Dim ExportFormat As VeltaNoDocumentExport = TryCast([Object], VeltaNoDocumentExport)
                If ExportFormat IsNot Nothing Then
                    List.Add(ExportFormat)
                End If
            Next
            Return List
        End Get
    End Property

    Public Property RowMovingFunction As String
        Get
            Return GetSettingByName("Row moving function")(True)
        End Get
        Set(value As String)
            GetSettingByName("Row moving function")(True) = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing means the dictionary has not been built yet. QueryCells fills it from Children on
    ''' first read, and ResetCashedValues or the removal of a cell puts it back to Nothing.
    ''' </summary>
    Private _CashedQueryCells As VeltaNoDictionary
    Public ReadOnly Property QueryCells As VeltaNoDictionary
        Get
            If _CashedQueryCells Is Nothing Then
                _CashedQueryCells = New VeltaNoDictionary
                ' Children that are not query cells are skipped, and cells are added in Children
                ' order, which GetQueryCells and GetQueryCellByName then follow.
                For Each [Object] As VeltaNoObject In Children.List
                    Dim QueryCell As VeltaNoExplorerQueryCell = TryCast([Object], VeltaNoExplorerQueryCell)
                    If QueryCell IsNot Nothing Then
                        _CashedQueryCells.Add(QueryCell, QueryCell.Name)
                    End If
                Next
            End If
            Return _CashedQueryCells
        End Get
    End Property

    ''' <summary>
    ''' The two fields work as a pair: the first says whether the second holds a value read from the
    ''' setting. A Boolean has no Nothing state, so a separate flag is needed. The same pattern is
    ''' used for ExpandTree, Hidden, UseExtendedLabel and AllowColumnSort.
    ''' </summary>
    Private _ShowIndexAsRowValueCashed As Boolean
    Private _CashedShowIndexAsRowValue As Boolean
    Public Property ShowIndexAsRowValue As Boolean
        Get
            If _ShowIndexAsRowValueCashed = False Then
                Dim ShowIndexAsRowValueSetting As VeltaNoSetting = GetSettingByName("Show index as row value")
                ' An object may not carry this setting, so it is added on demand with a False
                ' default before being read.
                If ShowIndexAsRowValueSetting Is Nothing Then
                    ShowIndexAsRowValueSetting = AddSetting("Show index as row value", VeltaNoSetting.Types.Text, cstVeltaNoFALSE, False, False, True)
                End If
                ' Any stored text other than cstVeltaNoTRUE, empty text included, reads as False.
                Select Case ShowIndexAsRowValueSetting(True)
                    Case cstVeltaNoTRUE
                        _CashedShowIndexAsRowValue = True
                    Case Else
                        _CashedShowIndexAsRowValue = False
                End Select
                _ShowIndexAsRowValueCashed = True
            End If
            Return _CashedShowIndexAsRowValue
        End Get
        Set(value As Boolean)
            Dim ShowIndexAsRowValue As VeltaNoSetting = GetSettingByName("Show index as row value")
            If ShowIndexAsRowValue Is Nothing Then
                ShowIndexAsRowValue = AddSetting("Show index as row value", VeltaNoSetting.Types.Text, cstVeltaNoFALSE, False, False, True)
            End If
            Select Case value
                Case True
                    ShowIndexAsRowValue(True) = cstVeltaNoTRUE
                Case Else
                    ShowIndexAsRowValue(True) = cstVeltaNoFALSE
            End Select
            ' The value-changed event resets the caches through RaiseEvent_ObjectValueChanged, so
            ' the next get reads the setting again.
            RaiseEvent_ObjectValueChanged(ShowIndexAsRowValue)
        End Set
    End Property

    Private _ExpandTreeCashed As Boolean = False
    Private _CashedExpandTree As Boolean
    ''' <summary>
    ''' "Expand tree" is not declared in DefineSystemSettings. Both accessors create it on first use
    ''' with a False default.
    ''' </summary>
    Public Property ExpandTree As Boolean
        Get
            If _ExpandTreeCashed = False Then
                Dim ExpandTreeSetting As VeltaNoSetting = GetSettingByName("Expand tree")
                If ExpandTreeSetting Is Nothing Then
                    ExpandTreeSetting = AddSetting("Expand tree", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True)
                End If
                Select Case ExpandTreeSetting(True)
                    Case cstVeltaNoTRUE
                        _CashedExpandTree = True
                    Case Else
                        _CashedExpandTree = False
                End Select
                _ExpandTreeCashed = True
            End If
            Return _CashedExpandTree
        End Get
        Set(value As Boolean)
            Dim ExpandTree As VeltaNoSetting = GetSettingByName("Expand tree")
            If ExpandTree Is Nothing Then
                ExpandTree = AddSetting("Expand tree", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True)
            End If
            Select Case value
                Case True
                    ExpandTree(True) = cstVeltaNoTRUE
                Case Else
                    ExpandTree(True) = cstVeltaNoFALSE
            End Select
            RaiseEvent_ObjectValueChanged(ExpandTree)
        End Set
    End Property

    Private _CashedSecondaryQueryName As String
    Public Property SecondaryQueryName As String
        Get
            ' Nothing marks an empty cache. If the setting itself yields Nothing, the cache stays
            ' empty and the setting is read again on the next call.
            If _CashedSecondaryQueryName Is Nothing Then
                Dim SecondaryQueryNameSetting As VeltaNoSetting = GetSettingByName("Secondary query name")
                _CashedSecondaryQueryName = SecondaryQueryNameSetting(True)
            End If
            Return _CashedSecondaryQueryName
        End Get
        Set(value As String)
            Dim SecondaryQueryName As VeltaNoSetting = GetSettingByName("Secondary query name")
            SecondaryQueryName(True) = value
            RaiseEvent_ObjectValueChanged(SecondaryQueryName)
        End Set
    End Property

    Private _HiddenCashed As Boolean = False
    Private _CashedHidden As Boolean
    Public Property Hidden As Boolean
        Get
            If _HiddenCashed = False Then
                Dim HiddenSetting As VeltaNoSetting = GetSettingByName("Hidden")
                Select Case HiddenSetting(True)
                    Case cstVeltaNoTRUE
                        _CashedHidden = True
                    Case Else
                        _CashedHidden = False
                End Select
                _HiddenCashed = True
            End If
            Return _CashedHidden
        End Get
        Set(value As Boolean)
            ' Unlike the setter of the same name used by the ShowIndexAsRowValue pattern, no
            ' value-changed event is raised here. Clearing the cache flag below is what makes the
            ' getter read the new value.
            Dim Hidden As VeltaNoSetting = GetSettingByName("Hidden")
            Select Case value
                Case True
                    Hidden(True) = cstVeltaNoTRUE
                Case Else
                    Hidden(True) = cstVeltaNoFALSE
            End Select
            _HiddenCashed = False
        End Set
    End Property

    Private _ShowSubColumnHeadersCashed As Boolean = False
    Private _CashedShowSubColumnHeaders As Boolean
    Public Property ShowSubColumnHeaders As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Held in a plain field rather than a setting, so Package does not copy it, ResetCashedValues
    ''' leaves it alone and each instance starts at False.
    ''' </summary>
    Private _ShowTerminalLevelBridge As Boolean = False

    ''' <summary>
    ''' Show the first line bridge the global search
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ShowTerminalLevelBridge As Boolean
        Get
            Return _ShowTerminalLevelBridge
        End Get
        Set(value As Boolean)
            _ShowTerminalLevelBridge = value
        End Set
    End Property

    Private _UseExtendedLabelCashed As Boolean = False
    Private _CashedUseExtendedLabel As Boolean
    Public Property UseExtendedLabel As Boolean
        Get
            ' Same cache pattern as Hidden: the setter clears the flag and the getter reads the
            ' setting again.
            If _UseExtendedLabelCashed = False Then
                Dim UseExtendedLabelSetting As VeltaNoSetting = GetSettingByName("Use extended label")
                Select Case UseExtendedLabelSetting(True)
                    Case cstVeltaNoTRUE
                        _CashedUseExtendedLabel = True
                    Case Else
                        _CashedUseExtendedLabel = False
                End Select
                _UseExtendedLabelCashed = True
            End If
            Return _CashedUseExtendedLabel
        End Get
        Set(value As Boolean)
            Dim UseExtendedLabel As VeltaNoSetting = GetSettingByName("Use extended label")
            Select Case value
                Case True
                    UseExtendedLabel(True) = cstVeltaNoTRUE
                Case Else
                    UseExtendedLabel(True) = cstVeltaNoFALSE
            End Select
            _UseExtendedLabelCashed = False
        End Set
    End Property

    Private _AllowColumnSortCashed As Boolean = False
    Private _CashedAllowColumnSort As Boolean
    Public Property AllowColumnSort As Boolean
        Get
            If _AllowColumnSortCashed = False Then
                Dim AllowColumnSortSetting As VeltaNoSetting = GetSettingByName("Allow column sort")
                ' A missing setting means sorting is allowed. Here absence reads as True, while
                ' the other flags in this class read absence as False.
                Select Case True
                    Case AllowColumnSortSetting Is Nothing
                        _CashedAllowColumnSort = True
                    Case AllowColumnSortSetting(True) = cstVeltaNoTRUE
                        _CashedAllowColumnSort = True
                    Case Else
                        _CashedAllowColumnSort = False
                End Select
                _AllowColumnSortCashed = True
            End If
            Return _CashedAllowColumnSort
        End Get
        Set(value As Boolean)
            Dim AllowColumnSort As VeltaNoSetting = AddSetting("Allow column sort", VeltaNoSetting.Types.Boolean, cstVeltaNoTRUE, False, False, True)

            Select Case value
                Case True
                    AllowColumnSort(True) = cstVeltaNoTRUE
                Case Else
                    AllowColumnSort(True) = cstVeltaNoFALSE
            End Select
            _AllowColumnSortCashed = False
        End Set
    End Property

    Public Property SkipSelectedRowSorting As Boolean
        Get
            ' Not cached: each read looks the setting up again. A missing setting reads as False,
            ' and the setter creates it on demand.
            Dim SkipSelectedRowSortingSetting = GetSettingByName("Skip Selected Row Sorting")
            Select Case True
                Case SkipSelectedRowSortingSetting Is Nothing
                    Return False
                Case SkipSelectedRowSortingSetting(True) = cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select
        End Get
        Set(value As Boolean)
            Dim SkipSelectedRowSorting = GetSettingByName("Skip Selected Row Sorting")
            If SkipSelectedRowSorting Is Nothing Then
                SkipSelectedRowSorting = AddSetting("Skip Selected Row Sorting", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, True, True, False)
            End If
            Select Case value
                Case True
                    SkipSelectedRowSorting(True) = cstVeltaNoTRUE
                Case Else
                    SkipSelectedRowSorting(True) = cstVeltaNoFALSE
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Add the query to the environnement menu
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddToRibbonTemplate(ByVal MenuCaller As VeltaNoInterfaces.IVeltaNoMenuCaller,
                                        Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoRibbonItem

        ' When no template is passed, a new one is built, and the returned item belongs only to
        ' that new template. The tab and the section are looked up by the RibbonTab and
        ' RibbonTabSection settings and created if absent.
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        Dim Tab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab(RibbonTab)
        Dim Section As VeltaNoRibbonTabSection = Tab.GetOrCreateSection(RibbonTabSection, "")
        ' The function call embeds the query Name, so renaming the query changes the command that
        ' the ribbon item runs. The item toggles: a click shows the query's rows, the next one
        ' removes them (VeltaNoGridRow.ExecuteQuery reads the status).
        Dim FunctionCall As String = VeltaNoRibbonItem.GetComplexeFunctionCall(cstExecuteQuery, Name)

        ' The item is large and uses the query's icon, whatever its variable name suggests.
        Dim ExportToExcelItem As VeltaNoRibbonItem = Section.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed,
                                                                                       False, IconName, VeltaNoRibbonItem.Sizes.Large,
                                                                                       Me, MenuCaller, FunctionCall, False, True)
        ' A Hidden query still gets its item in the template, but the item is not displayed.
        If Hidden = True Then
            ExportToExcelItem.Displayed = False
        End If
        Return ExportToExcelItem
    End Function

    ''' <summary>
    ''' The layout text has one line per column, split on CRLF, each in the form
    ''' Name:x;Index:n;Hidden:b. Hidden columns are dropped and the rest are ordered by Index. For
    ''' example, "Name:Price;Index:2;Hidden:False", "Name:Code;Index:1;Hidden:False" and
    ''' "Name:Tax;Index:3;Hidden:True" give Code, Price.
    ''' </summary>
    Public Function GetDisplayedColumnList(SoureObject As VeltaNoObject) As List(Of String)
        Dim [List] As New List(Of String)
        ' Trimming first means a layout made only of whitespace yields an empty list rather than a
        ' parse of blank lines.
        Dim ColumnOrderAndDisplay As String = GetColumnOrderAndDisplay(SoureObject).Trim
        If ColumnOrderAndDisplay = "" Then
            Return [List]
        End If
        Dim Splitted As String() = ColumnOrderAndDisplay.Split({vbCrLf}, StringSplitOptions.None)
        Dim OrderedLines As New SortedList(Of Integer, String)
        For Each Line In Splitted
            Dim Datas() As String = Line.Split(";"c)
            Dim Name As String = Datas(0).Replace("Name:", "")
            ' CInt and CBool throw on text that is not a number or a Boolean, and a line with
            ' fewer than three fields throws on indexing. Any malformed line therefore aborts the
            ' whole call.
            Dim Index As Integer = CInt(Datas(1).Replace("Index:", ""))
            Dim Hidden As Boolean = CBool(Datas(2).Replace("Hidden:", ""))
            If Hidden Then
                Continue For
            End If
            ' Indices act as unique keys: a later column that reuses an index already taken is
            ' dropped, and the first one wins.
            If OrderedLines.ContainsKey(Index) = False Then
                OrderedLines.Add(Index, Name)
            End If
        Next
        For Each Line In OrderedLines.Values
            [List].Add(Line)
        Next
        Return [List]
    End Function

    ''' <summary>
    ''' ExcelFile and CSVFile share the values of Excel and CSV, so either name selects the same
    ''' case in CreateExportFormat.
    ''' </summary>
    Public Enum ExportTypes
        CSV
        Excel
        ExcelFile = Excel
        CSVFile = CSV
    End Enum


    ''' <summary>
    ''' The export is constructed with this query as its first argument. The query keeps no
    ''' reference to it of its own, and ExportFormats finds it only by scanning Children. An
    ''' unmatched ExportType returns Nothing.
    ''' </summary>
    Public Function CreateExportFormat(ExportType As ExportTypes) As VeltaNoDocumentExport
        Dim CreatedExportFormat As VeltaNoDocumentExport = Nothing
        Select Case ExportType
            Case ExportTypes.Excel
                CreatedExportFormat = New VeltaNoExcelExport(Me, False, False, False)
            Case ExportTypes.CSV
                CreatedExportFormat = New VeltaNoCSVExport(Me, False, False, False)
        End Select
        Return CreatedExportFormat
    End Function

    ''' <summary>
    ''' Two keywords are handled here, and any other query text goes to the base class.
    ''' GETEXPORTFORMATS appends to whatever ResultList already holds, while GETQUERYCELLS replaces
    ''' ResultList with a new list.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters,
                                            ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult

        Dim AlreadyDoneObjects As List(Of VeltaNoObject) = New List(Of VeltaNoObject)()
        Select Case BaseQuery
            Case "GETEXPORTFORMATS"
                QueryResult.ResultList.AddRange(ExportFormats)
            Case "GETQUERYCELLS"
                QueryResult.ResultList = GetQueryCells()

            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    Private Function GetQueryCells() As List(Of VeltaNoObject)
        Dim [List] As New List(Of VeltaNoObject)
        ' The cells are copied into a new list, so changes the caller makes to the result do not
        ' touch the cached dictionary.
        For Each QueryCell As VeltaNoExplorerQueryCell In QueryCells.List
            [List].Add(QueryCell)
        Next
        Return [List]
    End Function
    ''' <summary>
    ''' The match ignores case and surrounding spaces, so " price " finds a cell named "Price". It
    ''' is a linear scan in which the first match wins. Trim is called on both names, so neither
    ''' QueryCellName nor a cell's Name may be Nothing.
    ''' </summary>
    Public Function GetQueryCellByName(ByVal QueryCellName As String) As VeltaNoExplorerQueryCell
        For Each QueryCell As VeltaNoExplorerQueryCell In QueryCells.List
            If QueryCell.Name.Trim.ToUpper = QueryCellName.Trim.ToUpper Then
                Return QueryCell
            End If
        Next
        Return Nothing
    End Function
    Private Sub CreateQueryCell(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim NewQueryCellName As String = ""
        ' The prompt repeats until the user enters an unused name or leaves the input blank. After
        ' a duplicate warning, the rejected name is offered again as the default.
        Do
            NewQueryCellName = Session.GetUserInput_OLD("Enter name for new Query cell:",
                                                        NewQueryCellName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
            ' Blank or whitespace input ends the command without creating anything.
            If String.IsNullOrWhiteSpace(NewQueryCellName) Then
                Exit Sub
            End If
            If QueryCells.ContainsKey(NewQueryCellName) Then
                Session.ShowMessage("A query cell named '" & NewQueryCellName & "' already exists.",
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                Exit Do
            End If
        Loop
        ' The new cell starts with an empty query and header. AddQueryCell would reuse a cell that
        ' matches by name rather than add a second one.
        AddQueryCell(NewQueryCellName, "", "")
    End Sub

    ''' <summary>
    ''' Works as an upsert: a cell that matches by name, compared as in GetQueryCellByName, gets its
    ''' query and header overwritten, otherwise a new cell is built under this query. Leaving
    ''' ColumnHeaderText out on an existing cell sets its header to empty.
    ''' </summary>
    Public Function AddQueryCell(ByVal Name As String, ByVal Query As String,
                                 Optional ByVal ColumnHeaderText As String = "") As VeltaNoExplorerQueryCell
        Dim QueryCell As VeltaNoExplorerQueryCell = GetQueryCellByName(Name)
        If QueryCell Is Nothing Then
            QueryCell = New VeltaNoExplorerQueryCell(Me, Name, Query, False, ColumnHeaderText, False)
        Else
            QueryCell.Query = Query
            QueryCell.ColumnHeaderText = ColumnHeaderText
        End If
        Return QueryCell
    End Function

    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' When the base call returns False, this class's caches are left as they are and False is
        ' returned. Otherwise they are cleared and the method returns True.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        ' Only these cached values are cleared here. The Hidden flag is refreshed through its own
        ' setter.
        _CashedQueryCells = Nothing
        _CashedSecondaryQueryName = Nothing

        _ExpandTreeCashed = False
        _ShowIndexAsRowValueCashed = False
        _UseExtendedLabelCashed = False
        _ShowSubColumnHeadersCashed = False
        _AllowColumnSortCashed = False

        Return True
    End Function
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)

        ' The dictionary is only updated if it has already been built. While it is Nothing, the
        ' next QueryCells read picks the new cell up from Children anyway.
        Dim AddedQueryCell As VeltaNoExplorerQueryCell = TryCast(AddedObject, VeltaNoExplorerQueryCell)
        If _CashedQueryCells IsNot Nothing Then
            If AddedQueryCell IsNot Nothing Then
                If _CashedQueryCells.ContainsKey(AddedQueryCell.ID) = False Then
                    _CashedQueryCells.Add(AddedQueryCell, "")
                End If
            End If
        End If
    End Sub

    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)

        Dim RemovedQueryCell As VeltaNoExplorerQueryCell = TryCast(RemovedObject, VeltaNoExplorerQueryCell)
        If _CashedQueryCells IsNot Nothing Then
            If RemovedQueryCell IsNot Nothing Then
                ' Any removed cell drops the whole dictionary instead of one entry, and QueryCells
                ' rebuilds it from Children on the next read.
                _CashedQueryCells = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds two creation items to the base template, in the General section of the tab named by the
    ''' "CreateAddRibbonTabName" prompt. Their function-call constants are what ExecuteFunctionCall
    ''' switches on.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(
        Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate

        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        Dim AddTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab(VeltaNoGlobalStuff.Session.Prompts.GetPrompt("CreateAddRibbonTabName"))
        Dim GeneralSection As VeltaNoRibbonTabSection = AddTab.GetOrCreateSection("General", "")

        Dim CreateExcelExportSettings As VeltaNoRibbonItem = GeneralSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed,
                                                                                       True, cstCreateExcelExportSettings, VeltaNoRibbonItem.Sizes.Large,
                                                                                       "Create Excel export settings", Me, cstCreateExcelExportSettings)

        Dim CreateQueryCell As VeltaNoRibbonItem = GeneralSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed,
                                                                                       True, "CreateExcelCellValueSetting", VeltaNoRibbonItem.Sizes.Large,
                                                                                       "Create query cell", Me, cstCreateQueryCell)
        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Function calls not handled here go to the base class, always with MultiItems passed as
    ''' False.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstCreateExcelExportSettings
                CreateExportFormat(ExportTypes.Excel)
            Case cstCreateQueryCell
                CreateQueryCell(RibbonItem)
            Case cstShowOrHideSubColumnsHeaders
                ShowOrHideColumnHeaders()
            Case Else

                MyBase.ExecuteFunctionCall(RibbonItem, False)
        End Select
    End Sub

    ''' <summary>
    ''' Flips the flag, then refreshes the active UI and rebuilds its ribbon so the change is shown.
    ''' </summary>
    Private Sub ShowOrHideColumnHeaders()
        ShowSubColumnHeaders = Not ShowSubColumnHeaders
        Session.ActiveUI.Refresh()
        Session.ActiveUI.SetRibbon()
    End Sub

    ''' <summary>
    ''' A layout stored on the source object under this query's Name wins. Only a missing or blank
    ''' one falls back to the query-wide setting.
    ''' </summary>
    Public Function GetColumnOrderAndDisplay(ByVal SourceObject As VeltaNoObject) As String
        Dim ColumnOrderAndDisplay As String = SourceObject.GetTreeViewColumnOrderAndDisplay(Name)
        If ColumnOrderAndDisplay Is Nothing OrElse ColumnOrderAndDisplay.Trim = "" Then
            ColumnOrderAndDisplay = GetSettingByName("Column Order And Display")(True)
        End If
        Return ColumnOrderAndDisplay
    End Function

    ''' <summary>
    ''' Writes to the place GetColumnOrderAndDisplay reads from, with one difference: a per-source
    ''' value that is blank but not Nothing still sends the write to the source object, while the
    ''' reader would fall back to the setting.
    ''' </summary>
    Public Sub SetColumnOrderAndDisplay(ByVal SourceObject As VeltaNoObject, ByVal Value As String)
        Dim ColumnOrderAndDisplay As String = SourceObject.GetTreeViewColumnOrderAndDisplay(Name)
        If ColumnOrderAndDisplay IsNot Nothing Then
            SourceObject.SetTreeViewColumnOrderAndDisplay(Name, Value)
        Else
            GetSettingByName("Column Order And Display")(True) = Value
        End If
    End Sub

    Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses
        Dim PasteOnClass As VeltaNoClass = TryCast(ObjectToPasteOn, VeltaNoClass)
        ' Pasting is allowed onto any VeltaNoClass. For other targets the base class decides.
        If PasteOnClass IsNot Nothing Then
            Return AllowAsChildStatuses.Allow
        End If
        Return MyBase.CanPasteOn(ObjectToPasteOn)
    End Function

    ''' <summary>
    ''' Sets Displayed to False on the internal settings, each only if it is present, so this can
    ''' run on objects that lack some of them.
    ''' </summary>
    Public Overrides Sub Upgrade()
        MyBase.Upgrade()

        Dim ColumnOrderAndDisplaySetting As VeltaNoSetting = GetSettingByName("Column Order And Display")
        If ColumnOrderAndDisplaySetting IsNot Nothing Then
            ColumnOrderAndDisplaySetting.Displayed = False
        End If

        Dim SortingColumnSetting As VeltaNoSetting = GetSettingByName("Sorting column")
        If SortingColumnSetting IsNot Nothing Then
            SortingColumnSetting.Displayed = False
        End If

        Dim RowMovingFunctionSetting As VeltaNoSetting = GetSettingByName("Row moving function")
        If RowMovingFunctionSetting IsNot Nothing Then
            RowMovingFunctionSetting.Displayed = False
        End If

        Dim SecondaryQuerySetting As VeltaNoSetting = GetSettingByName("Secondary query name")
        If SecondaryQuerySetting IsNot Nothing Then
            SecondaryQuerySetting.Displayed = False
        End If

        Dim ShowIndexAsRowValueSetting As VeltaNoSetting = GetSettingByName("Show index as row value")
        If ShowIndexAsRowValueSetting IsNot Nothing Then
            ShowIndexAsRowValueSetting.Displayed = False
        End If

        Dim HiddenSetting As VeltaNoSetting = GetSettingByName("Hidden")
        If HiddenSetting IsNot Nothing Then
            HiddenSetting.Displayed = False
        End If

        Dim ShowSubColumnHeadersSetting As VeltaNoSetting = GetSettingByName("ShowSubColumnHeaders")
        If ShowSubColumnHeadersSetting IsNot Nothing Then
            ShowSubColumnHeadersSetting.Displayed = False
        End If

        Dim UseExtendedLabelSetting As VeltaNoSetting = GetSettingByName("Use extended label")
        If UseExtendedLabelSetting IsNot Nothing Then
            UseExtendedLabelSetting.Displayed = False
        End If

    End Sub

    Public Overrides Function Package(ByVal SourceObjectToPackage As VeltaNoWorkObject,
                                      Optional ByVal PackagedObjects As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        PackagedObjects = MyBase.Package(SourceObjectToPackage, PackagedObjects)
        ' If this query's ID is already present after the base call, nothing more is done, so
        ' packaging the same query twice never adds a second copy.
        If PackagedObjects.ContainsKey(ID) Then Return PackagedObjects
        Dim ParentVeltaNoClass As VeltaNoClass = TryCast(Parent, VeltaNoClass)
        If ParentVeltaNoClass Is Nothing Then Return PackagedObjects
        ' The parent class is packaged first so that its copy can be looked up by the original
        ' parent's ID just below. A query whose parent is not a VeltaNoClass is never copied.
        PackagedObjects = ParentVeltaNoClass.Package(SourceObjectToPackage, PackagedObjects)
        ' If no copy of the parent is found under the parent's ID, packaging stops there.
        Dim PackagedParentVeltaNoClass As VeltaNoClass = TryCast(PackagedObjects(ParentVeltaNoClass.ID), VeltaNoClass)
        If PackagedParentVeltaNoClass Is Nothing Then Return PackagedObjects
        ' The settings are copied through AddExplorerQuery, with IsSystem passed as False and the
        ' original ObjectID reused. Hidden is carried over separately just below.
        Dim PackagedVeltaNoExplorerQuery As VeltaNoExplorerQuery = PackagedParentVeltaNoClass.AddExplorerQuery(Name,
                                                                           Query, Description, IconName, ShowAsGrid, RibbonTab,
                                                                           RibbonTabSection, False, [ReadOnly],
                                                                           SecondaryQueryName, ObjectID)
        If PackagedVeltaNoExplorerQuery Is Nothing Then
            Return PackagedObjects
        End If
        PackagedVeltaNoExplorerQuery.Hidden = Hidden
        PackagedObjects.Add(PackagedVeltaNoExplorerQuery)

        'Copy icons
        Dim IconFile As String = Me(True).IconsPath & IO.Path.DirectorySeparatorChar & PackagedVeltaNoExplorerQuery.IconName
        ' The icon path joins IconsPath with the copy's IconName. A missing file is skipped, and a
        ' failed copy is ignored, so packaging goes on without the icon.
        If IO.File.Exists(IconFile) Then
            Try
                PackagedParentVeltaNoClass.Environment(True).CopyIconFileToEnvironment(IconFile, True)
            Catch ex As Exception

            End Try
        End If
        'Package the query cells
        For Each UIQueryCell As VeltaNoExplorerQueryCell In QueryCells.List
            ' Cells are packaged into the same dictionary only after the query copy has been added
            ' to it.
            UIQueryCell.Package(SourceObjectToPackage, PackagedObjects)
        Next
        Return PackagedObjects

    End Function
    ''' <summary>
    ''' Every value change also runs ResetCashedValues with False for ResetChildrenCash, which
    ''' clears this query's own caches.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
        Me.ResetCashedValues(False)
    End Sub

End Class
