' Exposes the environment's settings-backed properties and answers the environment's named
' queries. Most getters read a VeltaNoSetting via GetSettingByName, pass its value through
' Setting(True), and keep the outcome in a private field, falling back to a fixed default when the
' setting is missing or cannot be converted. ResetCashedValues clears these cache fields, so later
' reads go back to the settings. EvaluateQuery maps each upper-case query name to a private helper
' that fills a VeltaNoQueryResult's ResultList and/or its newline-separated Result text, and
' passes unknown names to the base class. Delete and GetNextEnvName work on the environment's
' folder on disk.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Partial Public Class VeltaNoEnvironment : Inherits VeltaNoObject

    Public ReadOnly Property BackColor As Color
        Get
            ' The cache is keyed on the setting object, not on the colour. If the setting does not
            ' exist, the field stays Nothing and this whole block runs again on every read.
            If _CachedBackColorSetting Is Nothing Then
                _CachedBackColorSetting = GetSettingByName("BackColor")
                ' Select Case True picks the first branch whose condition holds. Dark mode is
                ' tested first, so it overrides any stored colour.
                Select Case True 'Default color is RGB(245,245,245), which is very light gray
                    Case Session.DarkMode
                        _CashedBackColor = Color.FromArgb(255, 60, 60, 60)
                    Case _CachedBackColorSetting Is Nothing
                        _CashedBackColor = Color.FromArgb(255, 245, 245, 245)
                    Case Else
                        Try
                            ' Color.FromArgb(Integer) reads the value as one packed 32-bit ARGB
                            ' number. A value that cannot be converted to Integer falls to the
                            ' Catch and gives the default light gray.
                            _CashedBackColor = Color.FromArgb(_CachedBackColorSetting(True))
                        Catch ex As Exception
                            _CashedBackColor = Color.FromArgb(255, 245, 245, 245)
                        End Try
                End Select
            End If
            Return _CashedBackColor
        End Get
    End Property

    Private _CachedBackColorSetting As VeltaNoSetting
    Private _CashedBackColor As Color


    Private ReadOnly Property ChildrenQueryFolders As VeltaNoDictionary
        Get
            ' Built once from the direct children. Only children that are VeltaNoSystemQueryFolder
            ' are kept, keyed by their ClassName.
            If _ChildrenQueryFolders Is Nothing Then
                _ChildrenQueryFolders = New VeltaNoDictionary
                For Each child As VeltaNoObject In Children.List
                    Dim childQF = TryCast(child, VeltaNoSystemQueryFolder)
                    If childQF Is Nothing = False Then _ChildrenQueryFolders.Add(childQF, childQF.ClassName)
                Next
            End If
            Return _ChildrenQueryFolders
        End Get

    End Property
    Private ReadOnly Property CashedNativeQueries() As Dictionary(Of String, Dictionary(Of String, VeltaNoExplorerQuery))
        Get
            Return _CashedNativeQueries
        End Get
    End Property


    ReadOnly Property RootWorkFieldClass As VeltaNoClass
        Get
            ' The lookup is by class name. A Nothing result is not remembered, so a missing class
            ' is looked up again on each read.
            If _CashedRootWorkFieldClass Is Nothing Then _CashedRootWorkFieldClass = Me.GetClassByName("Work field Classes")
            Return _CashedRootWorkFieldClass
        End Get
    End Property
    Private _CashedPhantomObjectsColor As Color
    Private _PhantomObjectsColorCashed As Boolean
    ReadOnly Property PhantomObjectsColor As Color
        Get
            ' The flag, not the colour, marks the cache as filled, because a Color structure
            ' cannot be Nothing. ResetCashedValues clears the flag.
            If _PhantomObjectsColorCashed = False Then
                _CashedPhantomObjectsColor = Nothing
                _CashedPhantomObjectsColor = Color.FromArgb(Me.GetSettingByName("Phantom objects color")(True))
                _PhantomObjectsColorCashed = True
            End If
            Return _CashedPhantomObjectsColor
        End Get
    End Property

    ''' <summary>
    ''' Shared, so one value serves every VeltaNoEnvironment instance.
    ''' </summary>
    Public Shared Property EnvironmentLoading As Boolean
        Get
            Return _EnvironmentLoading
        End Get
        Set(value As Boolean)
            _EnvironmentLoading = value
        End Set
    End Property
    Public Property ValidatingClassStructure() As Boolean
        Get
            Return _ValidatingClassStructure
        End Get
        Set(value As Boolean)
            _ValidatingClassStructure = value
        End Set
    End Property

    Public Property CompanyName As String
        Get
            ' Unlike the cached properties, each of these contact properties looks up its setting
            ' on every get and set, so a change to the setting shows at once.
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("Company name")
            Return Setting(True)
        End Get
        Set(value As String)
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("Company name")
            Setting(True) = value
        End Set
    End Property

    Public Property StreetAddress As String
        Get
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("Street address")
            Return Setting(True)
        End Get
        Set(value As String)
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("Street address")
            Setting(True) = value
        End Set
    End Property

    Public Property PhoneNumber As String
        Get
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("Phone number")
            Return Setting(True)
        End Get
        Set(value As String)
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("Phone number")
            Setting(True) = value
        End Set
    End Property

    Public Property EmailAddress As String
        Get
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("Email address")
            Return Setting(True)
        End Get
        Set(value As String)
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("Email address")
            Setting(True) = value
        End Set
    End Property

    Public Property City As String
        Get
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("City")
            Return Setting(True)
        End Get
        Set(value As String)
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("City")
            Setting(True) = value
        End Set
    End Property
    Private _CashedCableClass As VeltaNoClass
    ReadOnly Property CableClass As VeltaNoClass
        Get
            If _CashedCableClass Is Nothing Then _CashedCableClass = Me.GetClassByName("Cable")
            Return _CashedCableClass
        End Get
    End Property


    ''' <summary>
    ''' Gets or Sets the default library name in the settings. Gets/sets are case sensitive
    ''' </summary>
    Public Property DefaultLibraryName() As String
        Get
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("Default library name")
            ' Reads come back in upper case, but the setter stores the value unchanged. For
            ' example, writing "Lib1" stores "Lib1", and the next read returns "LIB1".
            Return Setting(True).ToUpper    'The default must always be in upper case.  If someone changes the name of the library, he should fix the setting by converting the library name to upper case
        End Get
        Set(ByVal value As String)
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("Default library name")
            Setting(True) = value
        End Set
    End Property

    Public Overrides Property CurrentLibrary() As VeltaNoLibrary
        Get
            ' Goes through Environment(True).GetDefaultLibrary rather than a field, so the result
            ' follows the current "Default library name" setting.
            Return Me.Environment(True).GetDefaultLibrary()
        End Get
        Set(ByVal value As VeltaNoLibrary)
            ' Only the library's name is stored, through DefaultLibraryName. Assigning Nothing
            ' does nothing.
            If value Is Nothing = False Then DefaultLibraryName = value.Name
        End Set
    End Property
    Public Enum NumberingOrientationsPerPage
        TopDownThenLeftToRight
        LeftToRightThenTopDown
    End Enum

    ReadOnly Property NumberingOrientationInSheets As NumberingOrientationsPerPage
        Get
            ' A missing setting, or any value other than cstLeftRightThenTopDownOrientation, gives
            ' TopDownThenLeftToRight.
            If _NumberingOrientationInSheetsCashed = False Then
                Dim Setting As VeltaNoSetting = Me.GetSettingByName("Numbering orientation in sheets")
                If Setting Is Nothing Then
                    _CashedNumberingOrientationInSheets = NumberingOrientationsPerPage.TopDownThenLeftToRight
                Else
                    Select Case Setting(True)
                        Case cstLeftRightThenTopDownOrientation
                            _CashedNumberingOrientationInSheets = NumberingOrientationsPerPage.LeftToRightThenTopDown
                        Case Else
                            _CashedNumberingOrientationInSheets = NumberingOrientationsPerPage.TopDownThenLeftToRight
                    End Select
                End If
            End If
            Return _CashedNumberingOrientationInSheets
        End Get
    End Property

    Private _TimeMachine As VeltaNoTimeMachine
    ReadOnly Property TimeMachine As VeltaNoTimeMachine
        Get
            ' Created on first use with this environment as its argument. Later reads return the
            ' same instance.
            If _TimeMachine Is Nothing Then _TimeMachine = New VeltaNoTimeMachine(Me)
            Return _TimeMachine
        End Get
    End Property

    Public Overridable ReadOnly Property IsPackage As Boolean
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property IDCorrepdondencies As Dictionary(Of String, String)
        Get
            ' Parses the setting as ";"-separated pairs of "key,value". Blank entries, entries
            ' without exactly one comma, and entries with a blank key or value are skipped. The
            ' first occurrence of a key wins. Example: "A,B; ;C,D,E;A,X" gives only A→B, because
            ' "C,D,E" splits into three parts and the second A is a duplicate.
            If _IDCorrepdondencies Is Nothing Then
                _IDCorrepdondencies = New Dictionary(Of String, String)
                Dim CorrespondencySetting As VeltaNoSetting = Me.GetSettingByName("IDCorrepdondencies")
                If CorrespondencySetting Is Nothing = False Then
                    Dim CorrespondencyArray() As String = CorrespondencySetting(True).Split(";")
                    For Each Correspondency As String In CorrespondencyArray
                        If Correspondency.Trim = "" Then Continue For
                        Dim CorrespondencyArray2() As String = Correspondency.Split(",")
                        ' GetUpperBound(0) = 1 means exactly two parts.
                        If CorrespondencyArray2.GetUpperBound(0) = 1 Then
                            If CorrespondencyArray2(0).Trim = "" = False AndAlso
                               CorrespondencyArray2(1).Trim = "" = False AndAlso
                               _IDCorrepdondencies.ContainsKey(CorrespondencyArray2(0).Trim) = False Then
                                _IDCorrepdondencies.Add(CorrespondencyArray2(0).Trim, CorrespondencyArray2(1).Trim)
                            End If
                        End If
                    Next
                End If
            End If
            Return _IDCorrepdondencies
        End Get
    End Property
    Private _TextSizeAdjustmentSetting As VeltaNoSetting
    Private _CashedTextSizeAdjustment As Double
    Public Property TextSizeAdjustment As Double
        Get
            ' Same cache-by-setting pattern as BackColor. The default is 1, used when the setting
            ' is missing or its value fails CDbl.
            If _TextSizeAdjustmentSetting Is Nothing Then
                _TextSizeAdjustmentSetting = GetSettingByName("Text Size Adjustment")
                _CashedTextSizeAdjustment = 1
                If _TextSizeAdjustmentSetting Is Nothing = False Then
                    Try
                        _CashedTextSizeAdjustment = CDbl(_TextSizeAdjustmentSetting(True))
                    Catch ex As Exception
                        _CashedTextSizeAdjustment = 1
                    End Try
                End If
            End If
            Return _CashedTextSizeAdjustment
        End Get
        Set(value As Double)
            ' Reading TextSizeAdjustment here fills the cache before the comparison, so writing
            ' the current value changes nothing.
            If TextSizeAdjustment = value Then Exit Property
            _TextSizeAdjustmentSetting = GetSettingByName("Text Size Adjustment")

            ' Both the stored setting and the cache are updated, so later reads need no new
            ' lookup.
            _TextSizeAdjustmentSetting(True) = value.ToString()
            _CashedTextSizeAdjustment = value
        End Set
    End Property

    Private _InitialRevisionClass As VeltaNoClass
    Property InitialRevisionClass As VeltaNoClass
        Get
            ' The setting holds a hierarchical path. If it is missing or does not resolve to a
            ' VeltaNoClass, the class named "Revision" is used.
            If _InitialRevisionClass Is Nothing Then
                Dim Setting As VeltaNoSetting = Me.GetSettingByName("Initial revision class")
                ' TryCast yields Nothing when the path resolves to some other kind of object,
                ' which leads to the fallback below.
                If Setting IsNot Nothing Then _InitialRevisionClass = TryCast(Session.GetObjectByHierarchicalPath(Setting(True)), VeltaNoClass)

                If _InitialRevisionClass Is Nothing Then _InitialRevisionClass = Me.GetClassByName("Revision")
            End If
            Return _InitialRevisionClass
        End Get
        Set(value As VeltaNoClass)
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("Initial revision class")
            ' Nothing is stored as an empty path. Clearing the cache makes the next get resolve
            ' the stored path again, including the fallback to "Revision".
            If value IsNot Nothing Then Setting(True) = value.HierarchicalPathByString Else Setting(True) = ""
            _InitialRevisionClass = Nothing
        End Set
    End Property

    Enum WireCrossingDisplayTypes
        Standard    'Shows wires as lines when cross (no break, no loop)
        ShowLoop    'Show a loop when wires cross
        ShowBreak   'show a break when wires cross
        ''' <summary>
        ''' Linear is another name for Standard and shares its underlying value, 0.
        ''' </summary>
        Linear = Standard
    End Enum
    Private _CachedWireCrossingLoopSetting As VeltaNoSetting
    Private _CachedWireCrossingLoops As WireCrossingDisplayTypes
    ReadOnly Property WireCrossingDisplay As WireCrossingDisplayTypes
        Get
            If _CachedWireCrossingLoopSetting Is Nothing Then
                _CachedWireCrossingLoopSetting = GetSettingByName("Wire crossing display")
                ' When the setting is missing, Standard is returned without setting the cache, so
                ' the lookup repeats on the next read.
                If _CachedWireCrossingLoopSetting Is Nothing Then Return WireCrossingDisplayTypes.Standard
                ' Any value other than the two named constants gives Standard.
                Select Case _CachedWireCrossingLoopSetting(True)

                    Case cstWireCrossingShowBreak : _CachedWireCrossingLoops = WireCrossingDisplayTypes.ShowBreak
                    Case cstWireCrossingShowLoop : _CachedWireCrossingLoops = WireCrossingDisplayTypes.ShowLoop
                    Case Else
                        _CachedWireCrossingLoops = WireCrossingDisplayTypes.Standard
                End Select
            End If
            Return _CachedWireCrossingLoops
        End Get
    End Property
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim Result As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        'I HAVE TO REIMPLEMENT NAME BECAUSE THE DEFAULT IS CHANGE NAME DIALOG, WHICH WOULD BE HORRIBLE IF IT WERE THE ROOT OBJECT
        'Same for PARENT which should not query model explorer
        Select Case BaseQuery
            Case "NAME"
                QueryResult.ResultList.Add(Me)
                QueryResult.Result = Me.Name
            Case "PATH", "EnvironmentPath".ToUpper, "GetEnvironmentPath".ToUpper
                QueryResult.ResultList.Add(Me)
                QueryResult.Result = EnvironmentPath
            Case "CLASSLIST", "GETCLASSLIST"
                ' The class list replaces ResultList. GetListOfClassNames then adds each class's
                ' DisplayedLabel to the text Result.
                QueryResult.ResultList = GetClassList()
                GetListOfClassNames(QueryResult)
            Case "GETICONLIST" : QueryResult.Result = GetIconList()
            Case "GETCLASSES" : QueryResult.ResultList = GetClasses()
            Case "GETCLASS" : QueryResult.ResultList = GetClass(QueryParameters.Name)
            Case "GETNUMBERINGFORMATS" : QueryResult.ResultList = GetNumberingFormats()
            Case "GETLISTOFVALUES" : QueryResult.ResultList = GetListOfValues(QueryParameters)
            Case "GETCARDINALITYRULES" : QueryResult.ResultList = GetCardinalityRules()
            Case "GETCLASSESCATALOGUES" : QueryResult.ResultList = GetClassCatalogues()
            ' These two helpers add to the incoming QueryResult rather than replacing ResultList,
            ' so earlier entries are kept.
            Case "GETCONNECTIONPORTGROUPTYPES" : QueryResult = GetConnectionPortGroupTypes(QueryResult, QueryParameters.Recurse)
            Case "GETIOTYPES" : QueryResult = GetIOTypes(QueryResult)
            Case "GETWORKFIELDCLASSLIST"
                QueryResult.ResultList = GetWorkFieldClassList()
                GetListOfClassNames(QueryResult)
            Case "GETSHEETSIZES" : QueryResult.ResultList = GetSheetSizes()
            Case "GetTimeMachine".ToUpper() : QueryResult.ResultList = GetTimeMachine()
            Case "GetCataloguePartClassList".ToUpper() : QueryResult.ResultList = GetCataloguePartClassList()
            Case Else
                ' Every name not handled here is passed to the base class, with the same
                ' parameters and result object.
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult

    End Function

    Private Function GetTimeMachine() As List(Of VeltaNoObject)
        Dim result As New List(Of VeltaNoObject)
        ' The TimeMachine getter creates the instance when it is absent, so this list always holds
        ' exactly one element.
        If TimeMachine Is Nothing = False Then result.Add(TimeMachine)
        Return result
    End Function
    Private Function GetSheetSizes() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        Dim SheetClass = Me.GetClassByName("Sheet")
        If SheetClass Is Nothing Then Return Result
        ' Only direct children of "Sheet" that are classes count as sheet sizes. With no "Sheet"
        ' class the list is empty.
        For Each childSheetSize As VeltaNoObject In SheetClass.Children.List
            Dim CHildSheetSizeClass = TryCast(childSheetSize, VeltaNoClass)
            If CHildSheetSizeClass Is Nothing = False Then Result.Add(CHildSheetSizeClass)
        Next
        Return Result
    End Function
    Private Function GetIOTypes(ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim PLCIOClass As VeltaNoClass = Me.GetClassByName("PLC IO")
        If PLCIOClass Is Nothing Then Return QueryResult
        ' Every subclass must be a VeltaNoClass, or the typed For Each throws InvalidCastException.
        ' Unlike port groups, IO types always include the next level of classes.
        For Each child As VeltaNoClass In PLCIOClass.SubClasses(True).List
            ' Only first-level subclasses go into ResultList, while their own classes appear only
            ' as names in the text. Example: PLC IO → A → A1 gives ResultList [A] and Result "A"
            ' newline "A1".
            QueryResult.ResultList.Add(child)
            ' The separator is added only when the text already holds something, so no newline
            ' comes before the first name.
            If QueryResult.Result <> "" Then QueryResult.Result &= vbNewLine
            QueryResult.Result &= child.Name
            Dim SubClasses = child.GetClassList
            For Each subsubclass As VeltaNoClass In SubClasses
                If QueryResult.Result <> "" Then QueryResult.Result &= vbNewLine
                QueryResult.Result &= subsubclass.Name
            Next
        Next
        Return QueryResult
    End Function
    Private Function GetClass(ClassName As String) As List(Of VeltaNoObject)
        Dim Result As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        Dim SubClass As VeltaNoClass = Me.GetClassByName(ClassName)
        If SubClass Is Nothing = False Then Result.Add(SubClass)
        Return Result
    End Function
    Private Function GetConnectionPortGroupTypes(ByVal QueryResult As VeltaNoQueryResult, Optional ByVal Recurse As Boolean = False) As VeltaNoQueryResult
        Dim ConnectionPortGroupClass As VeltaNoClass = Me.GetClassByName("Connection point group")
        If ConnectionPortGroupClass Is Nothing Then Return QueryResult
        ' Same shape as GetIOTypes, except that names of the next level are added only when
        ' Recurse is True.
        For Each child As VeltaNoClass In ConnectionPortGroupClass.SubClasses(True).List
            QueryResult.ResultList.Add(child)
            If QueryResult.Result <> "" Then QueryResult.Result &= vbNewLine
            QueryResult.Result &= child.Name
            If Recurse = True Then
                Dim SubClasses = child.GetClassList
                For Each subsubclass As VeltaNoClass In SubClasses
                    If QueryResult.Result <> "" Then QueryResult.Result &= vbNewLine
                    QueryResult.Result &= subsubclass.Name
                Next
            End If
        Next
        Return QueryResult

    End Function
    Private Function GetClassCatalogues() As List(Of VeltaNoObject)
        Dim Result As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        Dim ClassList As List(Of VeltaNoObject) = GetClassList()
        ' The typed loop casts each entry to VeltaNoClass. The catalogue object is returned, not
        ' the class.
        For Each child As VeltaNoClass In ClassList
            If child.AllowSelectFromCatalogue = True Then Result.Add(child.Catalogue)
        Next

        Return Result
    End Function

    Private Sub GetListOfClassNames(ByVal QueryResult As VeltaNoQueryResult)
        For Each child As VeltaNoObject In QueryResult.ResultList
            Dim cl As VeltaNoClass = TryCast(child, VeltaNoClass)
            If cl Is Nothing = False Then
                ' Trim makes a Result that holds only whitespace count as empty, so it gets
                ' replaced rather than appended to.
                If QueryResult.Result.Trim = "" Then
                    QueryResult.Result = cl.DisplayedLabel()
                Else : QueryResult.Result &= vbNewLine & cl.DisplayedLabel()
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns a list of all classes in the class list (regardless of ancestor)
    ''' </summary>
    Public Function GetClassList() As List(Of VeltaNoObject)
        Dim Result As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        ' Copies the values of ClassList in the dictionary's enumeration order, whatever their
        ' ancestor.
        For Each ClassEntry As KeyValuePair(Of String, VeltaNoClass) In ClassList
            Result.Add(ClassEntry.Value)
        Next
        Return Result
    End Function
    ''' <summary>
    ''' This includes all work field classes, such as doors and windows
    ''' </summary>
    Public Function GetWorkFieldClassList() As List(Of VeltaNoObject)
        Dim Result As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        ' Without the root "Work field Classes" class, no class is tested and the list is empty.
        If RootWorkFieldClass Is Nothing = True Then Return Result
        For Each ClassEntry As KeyValuePair(Of String, VeltaNoClass) In ClassList
            Dim CurrentClass As VeltaNoClass = ClassEntry.Value
            ' The subclass test is by ancestor name, not against the cached RootWorkFieldClass
            ' object.
            If CurrentClass.IsSubClassOf("Work field Classes") = True Then
                Result.Add(CurrentClass)
            End If
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Returns all classes that are potential cataloguepart classes (with their someProperties)
    ''' </summary>
    Public Function GetCataloguePartClassList() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        ' A class qualifies only if it has both a catalogue ID property and a quantity property
        ' definition.
        For Each child In ClassList.Values
            If child.CatalogueIDPropertyExists = True AndAlso
               child.QuantityPropertyDefinition Is Nothing = False Then
                Result.Add(child)
            End If
        Next
        Return Result
    End Function
    Public Function GetClasses() As List(Of VeltaNoObject)
        Dim Result As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        For Each Child As VeltaNoObject In Me.Children.List
            ' Only direct children of the environment are checked, so classes nested deeper are
            ' not included.
            If VeltaNoTypeTest(Child, GetType(VeltaNoClass)) = True Then Result.Add(Child)
        Next
        Return Result
    End Function
    Private _IconList As String
    Private Function GetIconList() As String
        ' Built once and kept until ResetCashedValues clears it. Icons from the active UI are
        ' therefore captured as they were on the first call.
        If _IconList Is Nothing Then
            _IconList = ""
            ' The SortedList both removes duplicates and sorts the names by key, so the three
            ' sources merge into one ordered list.
            Dim AllIcons As New SortedList(Of String, String)
            For Each keyvalpair In Icons
                AllIcons.Add(keyvalpair.Key, keyvalpair.Key)
            Next
            'I have to make sure the system icons AND the UI specific icons are also added to the list
            For Each keyvalpair In Session.SystemIcons
                If AllIcons.ContainsKey(keyvalpair.Key) = False Then AllIcons.Add(keyvalpair.Key, keyvalpair.Key)
            Next
            ' The UI's icons are added only when an active UI exists.
            If Session.ActiveUI Is Nothing = False Then
                For Each keyvalpair In Session.ActiveUI.VeltaNoResourcesIcons
                    If AllIcons.ContainsKey(keyvalpair.Key) = False Then AllIcons.Add(keyvalpair.Key, keyvalpair.Key)
                Next
            End If
            _IconList = ""
            For Each keyvalpair In AllIcons
                ' Joined with newlines, giving one icon name per line.
                If _IconList = "" Then _IconList = keyvalpair.Key Else _IconList &= vbNewLine & keyvalpair.Key
            Next
        End If

        Return _IconList
    End Function
    Private Function GetNumberingFormats() As List(Of VeltaNoObject)
        Dim Result As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        For Each keyvalpair In NumberingFormats
            Result.Add(keyvalpair.Value)
        Next
        Return Result
    End Function

    Private Function GetListOfValues(ByVal QueryParameters As VeltaNoQueryParameters) As List(Of VeltaNoObject)
        Dim LOVNAME As String = VeltaNoObject.RetrieveParsedQuotedValue(QueryParameters.Name)
        Dim Result As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        For Each keyvalpair In ListOfValues
            Dim CurrentListOfValues As VeltaNoListOfValues = keyvalpair.Value
            ' Names are compared after trimming and upper-casing. A blank requested name matches
            ' every list of values, so all of them are returned.
            If CurrentListOfValues.Name.Trim.ToUpper = LOVNAME.Trim.ToUpper Or LOVNAME.Trim = "" Then Result.Add(keyvalpair.Value)
        Next
        Return Result
    End Function
    Private Function GetCardinalityRules() As List(Of VeltaNoObject)
        Dim Result As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        For Each keyvalpair In CardinalityRules
            Result.Add(keyvalpair.Value)
        Next
        Return Result
    End Function


    Public Function Delete(Optional ByVal Confirm As Boolean = False) As Boolean
        ' With Confirm set, answering No returns False before anything is removed.
        If Confirm = True Then
            Dim msg As String = "Are you sure you wish to delete the environment " & Name & "?"
            Dim result As DialogResult = MessageBox.Show(msg, "VeltaNo", MessageBoxButtons.YesNo)

            If result = DialogResult.No Then Return False
        End If
        Dim DeletedSuccessfully As Boolean = False
        Try
            ' The folder is deleted recursively before the environment is removed from the
            ' session. If the deletion throws, the removal is skipped and False is returned after
            ' the error message.
            If Directory.Exists(EnvironmentPath) = True Then Directory.Delete(EnvironmentPath, True)
            VeltaNoGlobalStuff.Session.RemoveChild(Me, True)
            DeletedSuccessfully = True
        Catch ex As Exception
            MessageBox.Show("Error deleting environment: " & Name & ".  Error: " & ex.Message, "VeltaNo", MessageBoxButtons.OK, MessageBoxIcon.Error)
            DeletedSuccessfully = False
        End Try
        Return DeletedSuccessfully
    End Function
    Private Function GetNextEnvName(ByVal BaseName As String) As String
        Dim Index As Integer
        ' Index starts at 0 and goes up until no folder exists at the candidate path. Example: if
        ' "Env (0)" and "Env (1)" exist, the result is the full path ending in "Env (2)".
        Dim EnvPath As String = Session.CurrentEnvironmentsPath
        Dim NextPath As String
        Do
            NextPath = EnvPath & Path.DirectorySeparatorChar & BaseName & " (" & Index.ToString & ")"
            If Directory.Exists(NextPath) Then
                Index += 1
            Else : Exit Do
            End If
        Loop


        Return NextPath
    End Function

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' The base call runs first. If it returns False, these fields are left untouched and False
        ' is passed on.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        ' Setting these fields to Nothing or False makes each property above read its setting or
        ' class again on its next access.
        _IconList = Nothing
        _GridStepCashed = False
        _CashedRootWorkFieldClass = Nothing
        _PhantomObjectsColorCashed = False
        _CashedCableClass = Nothing
        _CashedClassList = Nothing
        _NumberingOrientationInSheetsCashed = False
        _CashedCardinalityRules = Nothing
        _TextSizeAdjustmentSetting = Nothing
        _EnvironmentElementsByID = Nothing
        _InitialRevisionClass = Nothing
        _CachedBackColorSetting = Nothing
        _CachedWireCrossingLoopSetting = Nothing
        Return True
    End Function

End Class
