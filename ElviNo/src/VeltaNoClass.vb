''' <summary>
''' Models one class in a tree of classes rooted under an environment. Each class holds its own
''' settings, property definitions, explorer and custom queries, composition rules, text templates,
''' query documentations and a catalogue as children. Most lookups merge these up the parent chain,
''' so a nearer class overrides an ancestor. Merged views are built lazily into the cache fields and
''' cleared by ResetCashedValues, by the child add and remove hooks, and by the change events.
''' Ribbon commands run through ExecuteFunctionCall to prompt for and create new children. Package,
''' ImportToEnvironment and MergeClass move a class and its definitions, icons and catalogue files
''' between environments, handling a parent class before its sub-classes.
''' </summary>
<Serializable()> Public Class VeltaNoClass
    Inherits VeltaNoObject

#Region "Constructors"

    ''' <summary>
    ''' Passes the blank-creation flag straight to the base constructor. Unlike the other
    ''' constructor, it defines no system settings, creates no catalogue, sets no name and raises no
    ''' child-added event, so callers must fill in whatever they need.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal Name As String = "", Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ObjectID As String = "")
        ' ObjectID is forwarded so that an imported, packaged or merged class can keep the
        ' identifier of its source. The optional arguments that are skipped take the base
        ' defaults.
        MyBase.New(Parent, IsSystem, [ReadOnly], True, , , ObjectID)
        ' System settings must exist before the Name assignment below. The Name setter writes
        ' through GetSettingByName("Name") with no check and would fail on a missing setting.
        DefineSystemSettings()
        Me.Name = Name
        ' Each class gets its own catalogue child. Catalogue finds it later by scanning the
        ' children, and renaming, merging and import all use it without creating one.
        Dim NewCatalogue As New VeltaNoClassCatalogue(Me, True)
        If Not Session Is Nothing Then Session.LastCreatedObject = Me
        ' Relies on the TreeViewColumnOrderAndDisplay setting that DefineSystemSettings just
        ' created, because SetTreeViewColumnOrderAndDisplay writes only to this class's own copy.
        SetTreeViewColumnOrderAndDisplay("Displayed Property Definitions", cstCatalogueToolsPropertyDefinitionsColumnDisplay)
        ' When FromDerivedClass is True, the parent is not told about the new child here, and that
        ' notification is left to the caller.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Runs whenever this class's children change, for example after MovePropertyDefinition. Every
    ''' open UI redraws its property display for this class. The environment's own caches are reset
    ''' without cascading to children, so environment-wide class data is rebuilt on next use.
    ''' </summary>
    Private Sub VeltaNoClass_ObjectChildrenChanged(ByVal SourceObject As VeltaNoObject) Handles MyBase.ObjectChildrenChanged
        For Each CurrentUI In Session.OpenedUIs
            CurrentUI.UpdateAllWorkObjectPropertyDisplay(Me)
        Next
        If Not Me.Environment Is Nothing Then Me.Environment.ResetCashedValues(False)
    End Sub

    ''' <summary>
    ''' Reacts only to edits of this class's own settings. Other value holders, and settings other
    ''' than Icon and Name, are ignored.
    ''' </summary>
    Private Sub VeltaNoClass_ObjectValueChanged(ByVal SourceObject As VeltaNoObject, ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder) Handles MyBase.ObjectValueChanged
        If ValueHolder Is Nothing Then Exit Sub
        Dim CurrentSetting As VeltaNoSetting = TryCast(ValueHolder, VeltaNoSetting)
        If CurrentSetting Is Nothing Then Exit Sub
        ' Setting names are compared trimmed and upper-cased, so a setting named " name " still
        ' counts as Name.
        Select Case CurrentSetting.Name.Trim.ToUpper
            Case "Icon".ToUpper
                Session.RefreshGUIs()
            Case "Name".ToUpper
                ' A rejected name is rolled back with an undo. AndAlso binds tighter than OrElse,
                ' so the checks run left to right and stop at the first failure. First CanRename
                ' refuses system classes unless the structure is being validated. Next, if a
                ' catalogue exists, its folder rename must succeed. Last, NameAlreadyExist checks
                ' the new value. The folder rename is therefore attempted before the
                ' duplicate-name check.
                If Not CanRename() OrElse Not Catalogue Is Nothing AndAlso Not Catalogue.RenameCorrespondingFolder OrElse Me.NameAlreadyExist(CurrentSetting.Value(True)) Then Session.Undo(True)
        End Select
    End Sub
#End Region

#Region "Object values specific to object types"

    ''' <summary>
    ''' Adds the settings that every class owns locally. The base settings come first, then Name,
    ''' Description and the column-layout text read and written by the TreeViewColumnOrderAndDisplay
    ''' methods.
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()
        AddSetting("Name", VeltaNoSetting.Types.Text, "", False, False, True, False)
        AddSetting("Description", VeltaNoSetting.Types.Text, "", False, False, True, False)
        AddSetting("TreeViewColumnOrderAndDisplay", VeltaNoSetting.Types.Text, "", False, False, False, False)
    End Sub

    ''' <summary>
    ''' Returns the property definition with this name defined directly on this class, creating it
    ''' when absent. The lookup ignores inherited definitions. A name that exists only on an
    ''' ancestor therefore gets a new local definition, which replaces the ancestor's entry in
    ''' AllPropertyDefinitions. For an existing local definition only the default value can change,
    ''' and only when Update is True. Its type, flags and ID are left as they are.
    ''' </summary>
    Public Function AddPropertyDefinition(ByVal Name As String, ByVal Type As VeltaNoSetting.Types, Optional ByVal DefaultValue As String = "", _
                                          Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, _
                                          Optional ByVal Update As Boolean = False, Optional ByVal PropertyDefObjectID As String = "") As VeltaNoPropertyDefinition
        ' IncludeInheritedProperties is False here, so only this class's own definitions count as
        ' existing.
        Dim NewPropertyDef As VeltaNoPropertyDefinition = GetPropertyDefinitionByName(Name, False)
        If NewPropertyDef Is Nothing Then
            NewPropertyDef = New VeltaNoPropertyDefinition(Me, IsSystem, [ReadOnly], False, PropertyDefObjectID)
            ' A definition that fails construction yields Nothing rather than a half-built object.
            If NewPropertyDef Is Nothing OrElse Not NewPropertyDef.IsValid Then Return Nothing
            NewPropertyDef.Name = Name
            NewPropertyDef.PropertyDefaultValue(True) = DefaultValue
            NewPropertyDef.PropertyType = Type
        Else
            If Update Then
                NewPropertyDef.PropertyDefaultValue(True) = DefaultValue
            End If
        End If
        Return (NewPropertyDef)
    End Function

    ''' <summary>
    ''' Does what the other overload does, then sets the list type and raw list. These two are
    ''' applied to any definition that comes back, including an existing one returned with Update
    ''' False.
    ''' </summary>
    Public Function AddPropertyDefinition(ByVal Name As String, ByVal Type As VeltaNoSetting.Types, ByVal ListType As VeltaNoSetting.ListTypes, ByVal RawList As String, _
                                        Optional ByVal DefaultValue As String = "", Optional ByVal IsSystem As Boolean = False, _
                                        Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal Update As Boolean = False, Optional ByVal PropertyDefObjectID As String = "") As VeltaNoPropertyDefinition
        Dim NewPropertyDef As VeltaNoPropertyDefinition = AddPropertyDefinition(Name, Type, DefaultValue, IsSystem, [ReadOnly], Update, PropertyDefObjectID)
        If NewPropertyDef Is Nothing Then Return Nothing
        NewPropertyDef.PropertyListType = ListType
        ' The raw list is stored through the definition's default property with the arguments
        ' False and Nothing.
        NewPropertyDef(False, Nothing) = RawList
        Return (NewPropertyDef)
    End Function

    ''' <summary>
    ''' Default indexer: class("Name") looks a definition up by its name with spaces removed. For
    ''' example "Part Number" becomes the key "PartNumber", which must equal the CleanName under
    ''' which definitions are stored. With IncludeInheritedProperties False only this class's own
    ''' definitions are searched. An unknown name returns Nothing.
    ''' </summary>
    Default Public ReadOnly Property GetPropertyDefinitionByName(ByVal Name As String, Optional ByVal IncludeInheritedProperties As Boolean = True) As VeltaNoPropertyDefinition
        Get
            Dim AllPropertyDefinitions As VeltaNoDictionary = Nothing
            Select Case IncludeInheritedProperties
                Case False : AllPropertyDefinitions = Me.SpecificPropertyDefinitions
                Case True : AllPropertyDefinitions = Me.AllPropertyDefinitions
            End Select
            Dim CleanPropertyDefinitionName As String = Name.Replace(" ", "")
            If AllPropertyDefinitions.ContainsKey(CleanPropertyDefinitionName) Then
                Return AllPropertyDefinitions(CleanPropertyDefinitionName)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter reads this class's own Name setting, and any failure while reading, such as a
    ''' missing setting, yields an empty string. The setter has no such guard.
    ''' </summary>
    Public Property Name() As String
        Get
            Dim Result As String
            Try
                Result = GetSettingByName("Name").Value(True)
            Catch ex As Exception
                Result = ""
            End Try
            Return (Result)
        End Get
        Set(ByVal value As String)
            Me.GetSettingByName("Name").Value(True) = value
        End Set
    End Property

    ''' <summary>
    ''' Merges setting objects by name from this class up to the class directly under the
    ''' environment. This class's settings are added first and an existing key is never overwritten,
    ''' so the nearest class wins. If both this class and its parent define Icon, the entry comes
    ''' from this class. The same dictionary is passed upward through the recursive call.
    ''' </summary>
    Public Overloads ReadOnly Property AllClassSettings(Optional ByVal TmpList As Dictionary(Of String, VeltaNoSetting) = Nothing) As Dictionary(Of String, VeltaNoSetting)
        Get
            If TmpList Is Nothing Then TmpList = New Dictionary(Of String, VeltaNoSetting)
            For Each CurrentChildObject As VeltaNoBaseObject In Me.Settings.List
                Dim CurrentSetting As VeltaNoSetting = CurrentChildObject
                If Not TmpList.ContainsKey(CurrentSetting.Name) Then
                    TmpList.Add(CurrentSetting.Name, CurrentSetting)
                End If
            Next
            Dim CurrentParent As VeltaNoObject = Me.Parent
            ' The walk stops at the environment. Any other parent is cast to VeltaNoClass, so
            ' every class is expected to sit under another class or under the environment.
            If Not VeltaNoObject.VeltaNoTypeTest(CurrentParent, GetType(VeltaNoEnvironment)) Then
                TmpList = CType(CurrentParent, VeltaNoClass).AllClassSettings(TmpList)
            End If
            Return (TmpList)
        End Get
    End Property

    ''' <summary>
    ''' Walks up the parent chain to the nearest class flagged IsSystem, returning this class if it
    ''' is one. Each parent is cast to VeltaNoClass, so the method requires a system class somewhere
    ''' above. Reaching the environment first ends in a cast exception.
    ''' </summary>
    Public ReadOnly Property GetCorrespondingSystemClass() As VeltaNoClass
        Get
            Dim Result As VeltaNoClass
            If Me.IsSystem Then
                Result = Me
            Else
                Dim ParentClassObject As VeltaNoClass = CType(Me.Parent, VeltaNoClass)
                Result = ParentClassObject.GetCorrespondingSystemClass
            End If
            Return (Result)
        End Get
    End Property

    ''' <summary>
    ''' Picks the root text by symbol standard. With no current library, or an IEEE library, the
    ''' Root setting is used. Otherwise IEC Root is used when it exists and is not blank, and Root
    ''' is used when IEC Root is missing or blank and Root exists. Example with an IEC library: IEC
    ''' Root blank and Root "K" gives "K". IEC Root blank and no Root gives the blank IEC value.
    ''' With neither setting the result is "".
    ''' </summary>
    Public ReadOnly Property Root() As String
        Get
            Dim Result As String = ""
            ' Both settings are looked up through the inheritance chain, so an ancestor's value
            ' applies when this class sets none.
            Dim RootSetting As VeltaNoSetting = GetOverloadedSettingByName("Root")
            Select Case Session.CurrentLibrary Is Nothing OrElse Session.CurrentLibrary.SymbolStandard = VeltaNoLibrary.SymbolStandards.IEEE
                Case True
                    If Not RootSetting Is Nothing Then Result = RootSetting.Value(True)
                Case False
                    Dim IECRootSetting As VeltaNoSetting = GetOverloadedSettingByName("IEC Root")
                    Select Case (IECRootSetting Is Nothing OrElse IECRootSetting.Value(True).Trim = "") AndAlso Not RootSetting Is Nothing
                        Case True : Result = RootSetting.Value(True)
                        Case False
                            Select Case Not IECRootSetting Is Nothing
                                Case True
                                    Result = IECRootSetting.Value(True)
                            End Select
                    End Select
            End Select
            Return (Result)
        End Get
    End Property

    ''' <summary>
    ''' Lazily collects the property definitions that are direct children of this class, keyed by
    ''' CleanName. The cache is dropped by ResetCashedValues, including when a definition is added
    ''' as a child.
    ''' </summary>
    Public ReadOnly Property SpecificPropertyDefinitions() As VeltaNoDictionary
        Get
            If _CashedSpecificPropertyDefinitions Is Nothing Then
                _CashedSpecificPropertyDefinitions = New VeltaNoDictionary
                For Each CurrentObject As VeltaNoObject In Me.Children.List
                    Dim NewProp As VeltaNoPropertyDefinition = TryCast(CurrentObject, VeltaNoPropertyDefinition)
                    ' Definitions are keyed by CleanName, which both GetPropertyDefinitionByName
                    ' and GetInheritedPropertyDefinitions rely on.
                    If Not NewProp Is Nothing Then _CashedSpecificPropertyDefinitions.Add(CurrentObject, NewProp.CleanName)
                Next
            End If
            Return _CashedSpecificPropertyDefinitions
        End Get
    End Property

    ''' <summary>
    ''' Full property-definition list for this class, built once and cached.
    ''' GetAllPropertyDefinitions gathers ancestors first, and a local override replaces the
    ''' inherited entry with the same clean name. If a PropertyDefinitions sequence object exists,
    ''' its order is applied.
    ''' </summary>
    Public ReadOnly Property AllPropertyDefinitions() As VeltaNoDictionary
        Get
            If _CashedPropertyDefinitions Is Nothing Then
                _CashedPropertyDefinitions = GetAllPropertyDefinitions()
                Dim SequencingObject As VeltaNoSequence = GetSequencingObjectIfItExists(VeltaNoSequence.Types.PropertyDefinitions)
                If Not SequencingObject Is Nothing Then
                    ' GetOrder is applied to the merged list, so the stored sequence decides the
                    ' final order of inherited and local definitions alike.
                    _CashedPropertyDefinitions = SequencingObject.GetOrder(_CashedPropertyDefinitions)
                    ' Rebuilding after reordering keys every entry by CleanName again, so name
                    ' lookups keep working on the ordered list.
                    _CashedPropertyDefinitions = ResetPropertyDefIDs(_CashedPropertyDefinitions)
                End If
            End If
            Return (_CashedPropertyDefinitions)
        End Get
    End Property

    ''' <summary>
    ''' Not cached; rebuilt on every read. Custom query children are keyed by their Name. A child
    ''' that passes VeltaNoTypeTest for VeltaNoCustomQuery but fails the TryCast is still added,
    ''' keyed by the value of its Name setting.
    ''' </summary>
    Public ReadOnly Property SpecificCustomQueries() As VeltaNoDictionary
        Get
            Dim Result As New VeltaNoDictionary
            For Each CurrentChildObject As VeltaNoBaseObject In Me.Children.List
                Dim CustomQuery As VeltaNoCustomQuery = TryCast(CurrentChildObject, VeltaNoCustomQuery)
                If Not CustomQuery Is Nothing Then Result.Add(CustomQuery, CustomQuery.Name)
                If CustomQuery Is Nothing AndAlso VeltaNoObject.VeltaNoTypeTest(CurrentChildObject, GetType(VeltaNoCustomQuery)) Then
                    Dim BaseObject As VeltaNoObject = CurrentChildObject
                    Result.Add(BaseObject, BaseObject.GetSettingByName("Name").Value(True))
                End If
            Next
            Return (Result)
        End Get
    End Property

    ''' <summary>
    ''' Cached merge of custom queries from the whole ancestor chain, filled by GetAllCustomQueries.
    ''' It is cleared by ResetCashedValues, which also runs when a custom query child is added or
    ''' removed.
    ''' </summary>
    Public ReadOnly Property AllCustomQueries() As VeltaNoDictionary
        Get
            If _CashedCustomQueries Is Nothing Then
                _CashedCustomQueries = GetAllCustomQueries()
            End If
            Return (_CashedCustomQueries)
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt on each read. Each rule is keyed by the ClassName it refers to, which
    ''' GetOrCreateCompositionRule and ImportToEnvironment use for their existence checks.
    ''' </summary>
    Public ReadOnly Property SpecificCompositionRules() As VeltaNoDictionary
        Get
            Dim Result As New VeltaNoDictionary
            For Each CurrentChildObject As VeltaNoBaseObject In Me.Children.List
                Dim CurrentRule As VeltaNoCompositionRule = TryCast(CurrentChildObject, VeltaNoCompositionRule)
                If Not CurrentRule Is Nothing Then Result.Add(CurrentRule, CurrentRule.ClassName)
            Next
            Return (Result)
        End Get
    End Property

    ''' <summary>
    ''' Collects composition rules from this class upward. Each class inserts its rules at the
    ''' front, skipping class names already present. A nearer class's rule therefore wins a name
    ''' clash, while ancestors' rules end up earlier in the list. Example: this class has rules a
    ''' then b and its parent has c; the list grows as [a], then [b, a], then [c, b, a].
    ''' AllowAsChild tests rules in this order.
    ''' </summary>
    Public Overloads ReadOnly Property AllCompositionRules(Optional ByVal TmpList As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        Get
            If TmpList Is Nothing Then TmpList = New VeltaNoDictionary
            For Each CurrentCompositionRule As VeltaNoCompositionRule In Me.SpecificCompositionRules.List
                ' A name already taken by a nearer class is skipped here, so an ancestor cannot
                ' replace a descendant's rule.
                If Not TmpList.ContainsKey(CurrentCompositionRule.ClassName) Then
                    TmpList.Insert(0, CurrentCompositionRule, CurrentCompositionRule.ClassName)
                End If
            Next
            Dim CurrentParent As VeltaNoObject = Me.Parent
            If Not VeltaNoObject.VeltaNoTypeTest(CurrentParent, GetType(VeltaNoEnvironment)) Then
                TmpList = CType(CurrentParent, VeltaNoClass).AllCompositionRules(TmpList)
            End If
            Return (TmpList)
        End Get
    End Property

    ''' <summary>
    ''' Uses this class's own Icon setting. When it is missing or blank, the parent's IconName is
    ''' returned, so the icon is inherited down the tree. A class directly under the environment
    ''' falls back to "Default".
    ''' </summary>
    Public Overloads Overrides ReadOnly Property IconName() As String
        Get
            Dim IconSetting As VeltaNoSetting = GetSettingByName("Icon")
            Dim Result As String = If(IconSetting Is Nothing, "", IconSetting.Value(True))
            If Result.Trim = "" Then
                If VeltaNoObject.VeltaNoTypeTest(Me.Parent, GetType(VeltaNoEnvironment)) Then
                    Return ("Default")
                Else
                    Return (Me.Parent.IconName)
                End If
            Else
                Return (Result)
            End If
        End Get
    End Property

    ''' <summary>
    ''' A "Catalogue Index Property" setting defined on this class with a blank value switches the
    ''' index property off here. Otherwise the nearest setting in the chain is read. A blank value
    ''' found on an ancestor passes the question to the parent class, which applies the same rules.
    ''' A class directly under the environment returns "".
    ''' </summary>
    Public ReadOnly Property CatalogueIndexPropertyName() As String
        Get
            Dim CatalogueIndexProperty As VeltaNoSetting = GetSettingByName("Catalogue Index Property")
            If Not CatalogueIndexProperty Is Nothing AndAlso CatalogueIndexProperty.Value(True).Trim = "" Then Return ("")
            ' At this point a local setting, if any, is non-blank, so the overloaded lookup
            ' returns it or else the nearest ancestor's setting.
            CatalogueIndexProperty = GetOverloadedSettingByName("Catalogue Index Property")
            If CatalogueIndexProperty Is Nothing Then Return ("")
            Dim Result As String = CatalogueIndexProperty.Value(True)
            If Result.Trim = "" Then
                If VeltaNoObject.VeltaNoTypeTest(Me.Parent, GetType(VeltaNoEnvironment)) Then
                    Return ("")
                Else
                    Return (CType(Me.Parent, VeltaNoClass).CatalogueIndexPropertyName)
                End If
            Else
                Return (Result)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Name of the property that serves as the work ID, taken from the nearest "ID Property"
    ''' setting up the chain, or "" when no class defines one. WorkIDPropertyExists checks this name
    ''' against the definitions.
    ''' </summary>
    Public ReadOnly Property WorkIDPropertyName() As String
        Get
            Dim IDPropertySetting As VeltaNoSetting = GetOverloadedSettingByName("ID Property")
            If IDPropertySetting Is Nothing Then Return ("")
            Dim Result As String = IDPropertySetting.Value(True)
            Return (Result)
        End Get
    End Property

    ''' <summary>
    ''' Always returns the class Name; UseExtendedLabel has no effect here.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return (Me.Name)
        End Get
    End Property

    ''' <summary>
    ''' Explorer queries that are direct children, keyed by Name. When two share a name the first
    ''' child wins. The dictionary is rebuilt on each read.
    ''' </summary>
    Public ReadOnly Property SpecificClassQueries() As Dictionary(Of String, VeltaNoExplorerQuery)
        Get
            Dim Result As New Dictionary(Of String, VeltaNoExplorerQuery)
            For Each CurrentObject As VeltaNoObject In Me.Children.List
                If VeltaNoObject.VeltaNoTypeTest(CurrentObject, GetType(VeltaNoExplorerQuery)) Then
                    Dim CurrentClass As VeltaNoExplorerQuery = CurrentObject
                    If Not Result.ContainsKey(CurrentClass.Name) Then Result.Add(CurrentClass.Name, CurrentClass)
                End If
            Next
            Return (Result)
        End Get
    End Property

    ''' <summary>
    ''' Merges explorer queries by name from this class up the chain. The first entry seen for a
    ''' name is kept, so a nearer class's query hides an ancestor's query of the same name.
    ''' </summary>
    Public Overloads ReadOnly Property AllClassQueries(Optional ByVal TmpList As Dictionary(Of String, VeltaNoExplorerQuery) = Nothing) As Dictionary(Of String, VeltaNoExplorerQuery)
        Get
            If TmpList Is Nothing Then TmpList = New Dictionary(Of String, VeltaNoExplorerQuery)
            For Each CurrentQueryEntry In Me.SpecificClassQueries
                Dim CurrentQuery As VeltaNoExplorerQuery = CurrentQueryEntry.Value
                If Not TmpList.ContainsKey(CurrentQuery.Name) Then TmpList.Add(CurrentQuery.Name, CurrentQuery)
            Next
            Dim CurrentParent As VeltaNoObject = Me.Parent
            If Not VeltaNoObject.VeltaNoTypeTest(CurrentParent, GetType(VeltaNoEnvironment)) Then
                TmpList = CType(CurrentParent, VeltaNoClass).AllClassQueries(TmpList)
            End If
            Return (TmpList)
        End Get
    End Property

    ''' <summary>
    ''' The getter takes a query name from the nearest "Default Query" setting and resolves it
    ''' against AllClassQueries, so an inherited query can be the default. An unknown name or a
    ''' missing setting gives Nothing. The setter always writes this class's own setting, creating
    ''' it if needed, with the query's name, or "" for Nothing.
    ''' </summary>
    Public Property ClassInstanceDefaultQuery() As VeltaNoExplorerQuery
        Get
            Dim Result As VeltaNoExplorerQuery = Nothing
            Dim OverloadedSetting As VeltaNoSetting = GetOverloadedSettingByName("Default Query")
            If Not OverloadedSetting Is Nothing Then
                Dim InstanceDefaultQueryName As String = OverloadedSetting.Value(True)
                Dim AllClassQueries As Dictionary(Of String, VeltaNoExplorerQuery) = Me.AllClassQueries
                If AllClassQueries.ContainsKey(InstanceDefaultQueryName) Then Result = AllClassQueries(InstanceDefaultQueryName)
            End If
            Return (Result)
        End Get
        Set(ByVal value As VeltaNoExplorerQuery)
            Dim NewValue As String = ""
            If Not value Is Nothing Then NewValue = value.Name
            Dim SettingName As VeltaNoSetting = Me.GetSettingByName("Default Query")
            If SettingName Is Nothing Then
                SettingName = Me.AddSetting("Default Query", VeltaNoSetting.Types.Text, "", True, False, True, False)
                SettingName.Value(True) = NewValue
            Else
                SettingName.Value(True) = NewValue
            End If
        End Set
    End Property

    ''' <summary>
    ''' Delegates to the environment's system query folder for this class. It does not use
    ''' ClassInstanceDefaultQuery.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultQuery() As VeltaNoExplorerQuery
        Get
            Return (Me.Environment.GetSystemQueryFolderForObject(Me).DefaultQuery)
        End Get
    End Property

    ''' <summary>
    ''' Exact, case-sensitive key lookup in the merged AllClassQueries dictionary, so inherited
    ''' queries are found too.
    ''' </summary>
    Public Function GetExplorerQueryByName(ByVal ExplorerQueryName As String) As VeltaNoExplorerQuery
        Dim AllClassQueries As Dictionary(Of String, VeltaNoExplorerQuery) = Me.AllClassQueries
        If AllClassQueries.ContainsKey(ExplorerQueryName) Then Return (AllClassQueries(ExplorerQueryName))
        Return (Nothing)
    End Function

    ''' <summary>
    ''' Finds a merged query whose query text equals Query, with both sides trimmed and upper-cased.
    ''' With ShowAsGridOnly True, a text match that is not shown as a grid is skipped and the search
    ''' continues. If nothing qualifies, the result is Nothing.
    ''' </summary>
    Public Function GetExplorerQueryByQuery(ByVal Query As String, Optional ByVal ShowAsGridOnly As Boolean = False) As VeltaNoExplorerQuery
        Dim AllClassQueries As Dictionary(Of String, VeltaNoExplorerQuery) = Me.AllClassQueries
        For Each CurrentData In AllClassQueries
            Dim CurrentQuery As VeltaNoExplorerQuery = CurrentData.Value
            If CurrentQuery.Query.Trim.ToUpper = Query.Trim.ToUpper Then
                If ShowAsGridOnly = False OrElse ShowAsGridOnly AndAlso CurrentQuery.ShowAsGrid Then Return CurrentQuery
            End If
        Next
        Return (Nothing)
    End Function

    ''' <summary>
    ''' Asks the environment for native queries for this class and then for each ancestor class in
    ''' turn, passing the same dictionary through every call. The loop ends after the class whose
    ''' parent is not a class.
    ''' </summary>
    Public Overrides ReadOnly Property ExplorerQueries(Optional ByVal QueriesSoFar As Dictionary(Of String, VeltaNoExplorerQuery) = Nothing) As Dictionary(Of String, VeltaNoExplorerQuery)
        Get
            If QueriesSoFar Is Nothing Then QueriesSoFar = New Dictionary(Of String, VeltaNoExplorerQuery)
            Dim CurrentClass As VeltaNoClass = Me
            While True
                QueriesSoFar = CurrentClass.Environment.GetNativeQueryForObjet(CurrentClass, QueriesSoFar)
                If CurrentClass.ParentClass Is Nothing Then Exit While
                CurrentClass = CurrentClass.ParentClass
            End While
            Return (QueriesSoFar)
        End Get
    End Property

    ''' <summary>
    ''' Scans the children on every call and returns the first VeltaNoClassCatalogue, or Nothing if
    ''' there is none.
    ''' </summary>
    Public ReadOnly Property Catalogue() As VeltaNoClassCatalogue
        Get
            Dim Result As VeltaNoClassCatalogue = Nothing
            For Each CurrentChildObject As VeltaNoObject In Me.Children.List
                Result = TryCast(CurrentChildObject, VeltaNoClassCatalogue)
                If Not Result Is Nothing Then Return (Result)
            Next
            Return (Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Walks from this class upward and returns the first object linked FROM the class with
    ''' "ProcessRenumberingWith". ReferenceClass reports which class carries the link. With
    ''' SpecificOnly True only this class is checked. If no class up to the environment has such a
    ''' link, the result is Nothing and ReferenceClass is left unchanged.
    ''' </summary>
    Public Function GetNumberingFormat(Optional ByRef ReferenceClass As VeltaNoClass = Nothing, Optional ByVal SpecificOnly As Boolean = False) As VeltaNoNumberingFormat
        Dim Result As VeltaNoNumberingFormat
        Dim CurrentClass As VeltaNoClass = Me
        While True
            Dim NumberingObjects As List(Of VeltaNoObject) = CurrentClass.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "ProcessRenumberingWith")
            If NumberingObjects.Count > 0 Then
                ReferenceClass = CurrentClass
                ' Only the first linked object is used when several exist, and it is converted
                ' implicitly to VeltaNoNumberingFormat.
                Result = NumberingObjects(0)
                Return (Result)
            End If
            If SpecificOnly = True Then Return (Nothing)
            CurrentClass = TryCast(CurrentClass.Parent, VeltaNoClass)
            If CurrentClass Is Nothing Then Exit While
        End While
        Return (Nothing)
    End Function

    ''' <summary>
    ''' Direct sub-classes, cached. The AllowManualCreate argument filters only while the cache is
    ''' being filled. Later calls return that same cached set whatever argument they pass, until
    ''' ResetCashedValues clears it.
    ''' </summary>
    Public ReadOnly Property SubClasses(Optional ByVal AllowManualCreate As Boolean = True) As VeltaNoDictionary
        Get
            If _CashedSubClasses Is Nothing Then
                _CashedSubClasses = New VeltaNoDictionary
                For Each CurrentChildObject As VeltaNoObject In Me.Children.List
                    Dim NewSubClass As VeltaNoClass = TryCast(CurrentChildObject, VeltaNoClass)
                    If Not NewSubClass Is Nothing AndAlso NewSubClass.AllowManualCreate = AllowManualCreate Then _CashedSubClasses.Add(NewSubClass, "")
                Next
            End If
            Return (_CashedSubClasses)
        End Get
    End Property

    ''' <summary>
    ''' Flattens every descendant class into one list, keyed and sorted by class name, by recursing
    ''' into each sub-class's own SubClassList.
    ''' </summary>
    Public ReadOnly Property SubClassList() As SortedList(Of String, VeltaNoClass)
        Get
            Dim Result As New SortedList(Of String, VeltaNoClass)
            For Each SubClass As VeltaNoClass In Me.SubClasses().List
                If Not Result.ContainsKey(SubClass.Name) Then Result.Add(SubClass.Name, SubClass)
                For Each CurrentSubSubClass As KeyValuePair(Of String, VeltaNoClass) In SubClass.SubClassList
                    Result.Add(CurrentSubSubClass.Key, CurrentSubSubClass.Value)
                Next
            Next
            Return (Result)
        End Get
    End Property

    ''' <summary>
    ''' Depth-first: each sub-class is added, then its own descendants, all into the same
    ''' dictionary. Any exception ends the walk and returns what was gathered so far. It reads
    ''' SubClasses(True), so the cached-set rule of SubClasses applies.
    ''' </summary>
    Public Function AllSubClasses(Optional ByVal AlreadyListedClasses As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyListedClasses Is Nothing Then AlreadyListedClasses = New VeltaNoDictionary
        Try
            For Each SubClass As VeltaNoClass In Me.SubClasses(True).List
                AlreadyListedClasses.Add(SubClass, "")
                AlreadyListedClasses = SubClass.AllSubClasses(AlreadyListedClasses)
            Next
        Catch ex As Exception

        End Try
        Return (AlreadyListedClasses)
    End Function

    ''' <summary>
    ''' Converts the nearest "Required points for creation" value with CInt, and a missing setting
    ''' gives 0. CInt rounds halves to even, so "2.5" gives 2 and "3.5" gives 4. Text that is not
    ''' numeric throws.
    ''' </summary>
    Public ReadOnly Property RequiredPointsForCreation() As Integer
        Get
            Dim Setting As VeltaNoSetting = GetOverloadedSettingByName("Required points for creation")
            If Setting Is Nothing Then Return 0
            Return CInt(Setting.Value(True))
        End Get
    End Property

    ''' <summary>
    ''' False unless the nearest setting equals cstVeltaNoTRUE exactly.
    ''' </summary>
    Public ReadOnly Property AllowSelectFromCatalogue() As Boolean
        Get
            Dim Setting As VeltaNoSetting = GetOverloadedSettingByName("Allow select from catalogue")
            Select Case Setting Is Nothing
                Case True : Return (False)
            End Select
            Select Case Setting.Value(True) = VeltaNoObject.cstVeltaNoTRUE
                Case True : Return (True)
                Case False : Return (False)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' True when this class is, or inherits from, Component, Terminal Strip or Accessory, matched
    ''' by name through an inclusive IsSubClassOf.
    ''' </summary>
    Public ReadOnly Property CanBeLocated() As Boolean
        Get
            Select Case True
                Case Me.IsSubClassOf("Component", True)
                    Return (True)
                Case Me.IsSubClassOf("Terminal Strip", True)
                    Return (True)
                Case Me.IsSubClassOf("Accessory", True)
                    Return (True)
            End Select
            Return (False)
        End Get
    End Property

    ''' <summary>
    ''' Same test as CanBeLocated but without Terminal Strip, so a terminal strip class can be
    ''' located yet not unlocated.
    ''' </summary>
    Public ReadOnly Property CanBeUnlocated() As Boolean
        Get
            Select Case True
                Case Me.IsSubClassOf("Component", True)
                    Return (True)
                Case Me.IsSubClassOf("Accessory", True)
                    Return (True)
            End Select
            Return (False)
        End Get
    End Property

    ''' <summary>
    ''' False unless the nearest setting equals cstVeltaNoTRUE exactly, and False when the setting
    ''' is missing.
    ''' </summary>
    Public ReadOnly Property AllowSave() As Boolean
        Get
            Dim Setting As VeltaNoSetting = GetOverloadedSettingByName("Allow save")
            Select Case Setting Is Nothing
                Case True : Return (False)
            End Select
            Select Case Setting.Value(True) = VeltaNoObject.cstVeltaNoTRUE
                Case True : Return (True)
                Case False : Return (False)
            End Select
        End Get
    End Property

    Public ReadOnly Property OpenNewTabOnCreation() As Boolean
        Get
            ' The setting must exist somewhere in the chain. Any value other than cstVeltaNoTRUE
            ' means False.
            Dim OpenTabs As String = GetOverloadedSettingByName("Open new tab on creation").Value(True)
            ' For example, a blank or lower-case value does not match the constant and gives
            ' False.
            Select Case OpenTabs
                Case VeltaNoObject.cstVeltaNoTRUE : Return (True)
                Case Else : Return (False)
            End Select
        End Get
    End Property

    Public Property ControlUniqueness() As Boolean
        Get
            ' Reads the nearest setting, which must exist in the chain. Any value other than
            ' cstVeltaNoTRUE means False.
            Dim ControlUniquenessSetting As String = GetOverloadedSettingByName("Control uniqueness").Value(True)
            Select Case ControlUniquenessSetting
                Case VeltaNoObject.cstVeltaNoTRUE : Return (True)
                Case Else : Return (False)
            End Select
        End Get
        Set(ByVal value As Boolean)
            ' The setter writes only this class's own setting. If missing, it is created as a
            ' Boolean defaulting to cstVeltaNoFALSE. A local setting overrides any inherited value
            ' and makes GetUniquenessControlClass stop at this class.
            Dim ControlUniquenessSetting As VeltaNoSetting = GetSettingByName("Control uniqueness")
            If ControlUniquenessSetting Is Nothing Then
                ControlUniquenessSetting = AddSetting("Control uniqueness", VeltaNoSetting.Types.Boolean, VeltaNoObject.cstVeltaNoFALSE, False, False, True, False)
            End If
            Select Case value
                Case True : ControlUniquenessSetting.Value(True) = VeltaNoObject.cstVeltaNoTRUE
                Case Else : ControlUniquenessSetting.Value(True) = VeltaNoObject.cstVeltaNoFALSE
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Nothing when the parent is the environment or any other object that is not a class. The
    ''' upward loops in this class use that as their stop condition.
    ''' </summary>
    Public ReadOnly Property ParentClass() As VeltaNoClass
        Get
            Return (TryCast(Me.Parent, VeltaNoClass))
        End Get
    End Property

    ''' <summary>
    ''' Counts the class ancestors. A class directly under the environment is level 0. For
    ''' environment, A, B and C nested in that order, C is level 2. The result is cached behind its
    ''' own flag.
    ''' </summary>
    Public ReadOnly Property HierarchyLevel() As Integer
        Get
            If Not _HierarchyLevelCashed Then
                _CashedHierarchyLevel = 0
                Dim CurrentClass As VeltaNoClass = Me
                While True
                    If CurrentClass.ParentClass Is Nothing Then Exit While
                    _CashedHierarchyLevel += 1
                    CurrentClass = CurrentClass.ParentClass
                End While
                _HierarchyLevelCashed = True
            End If
            Return (_CashedHierarchyLevel)
        End Get
    End Property

    ''' <summary>
    ''' Nearest "Block selection query" text up the chain, or "" when no class defines it.
    ''' </summary>
    Public ReadOnly Property BlockSelectionQuery() As String
        Get
            Dim Setting As VeltaNoSetting = GetOverloadedSettingByName("Block selection query")
            If Setting Is Nothing Then Return ("")
            Return (Setting.Value(True))
        End Get
    End Property

    ''' <summary>
    ''' Text template children keyed by Name(True), rebuilt on each read.
    ''' </summary>
    Public ReadOnly Property SpecificTextTemplates() As VeltaNoDictionary
        Get
            Dim Result As New VeltaNoDictionary
            For Each CurrentObject As VeltaNoObject In Me.Children.List
                Dim CurrentTextTemplate As VeltaNoTextTemplate = TryCast(CurrentObject, VeltaNoTextTemplate)
                If Not CurrentTextTemplate Is Nothing Then Result.Add(CurrentTextTemplate, CurrentTextTemplate.Name(True))
            Next
            Return (Result)
        End Get
    End Property

    ''' <summary>
    ''' Collects text templates ancestor-first: the parent chain is gathered before this class. A
    ''' local template with the same Name(True) replaces the inherited one, so the nearest class
    ''' wins.
    ''' </summary>
    Public ReadOnly Property GetAllTextTemplates(Optional ByVal TmpList As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        Get
            If TmpList Is Nothing Then TmpList = New VeltaNoDictionary
            Dim CurrentParent As VeltaNoObject = Me.Parent
            If Not VeltaNoObject.VeltaNoTypeTest(CurrentParent, GetType(VeltaNoEnvironment)) Then
                TmpList = CType(CurrentParent, VeltaNoClass).GetAllTextTemplates(TmpList)
            End If
            For Each CurrentTextTemplate As VeltaNoTextTemplate In Me.SpecificTextTemplates().List
                If Not TmpList.ContainsKey(CurrentTextTemplate.Name(True)) Then
                    TmpList.Add(CurrentTextTemplate, CurrentTextTemplate.Name(True))
                Else
                    TmpList.Replace(CurrentTextTemplate, CurrentTextTemplate.Name(True))
                End If
            Next
            Return (TmpList)
        End Get
    End Property

    ''' <summary>
    ''' Cached view of GetAllTextTemplates, sorted by name and keyed by Name(True). It is cleared by
    ''' ResetCashedValues, which also runs when a template child is added or removed.
    ''' </summary>
    Public ReadOnly Property AllTextTemplates() As SortedList(Of String, VeltaNoTextTemplate)
        Get
            If _CashedTextTemplates Is Nothing Then
                _CashedTextTemplates = New SortedList(Of String, VeltaNoTextTemplate)
                For Each CurrentTextTemplate As VeltaNoTextTemplate In Me.GetAllTextTemplates().List
                    _CashedTextTemplates.Add(CurrentTextTemplate.Name(True), CurrentTextTemplate)
                Next
            End If
            Return (_CashedTextTemplates)
        End Get
    End Property

    ''' <summary>
    ''' The displayed label followed by " class", for example "Motor class".
    ''' </summary>
    Public Overrides ReadOnly Property ClassLabel() As String
        Get
            Return (Me.DisplayedLabel(False) & " class")
        End Get
    End Property

    Public ReadOnly Property HasTextTemplates() As Boolean
        Get
            If Me.AllTextTemplates.Count > 0 Then Return (True)
            Return (False)
        End Get
    End Property

    ''' <summary>
    ''' First cross-reference block among this class's child work objects. It is cached behind a
    ''' flag, so a missing block (Nothing) is also remembered until ResetCashedValues.
    ''' </summary>
    Public ReadOnly Property CrossReferenceBlock() As VeltaNoCrossReferenceBlock
        Get
            If Not _CrossReferenceBlockCashed Then
                _CashedCrossReferenceBlock = Nothing
                For Each CurrentData As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
                    Dim CurrentCrossReferenceBlock As VeltaNoCrossReferenceBlock = TryCast(CurrentData, VeltaNoCrossReferenceBlock)
                    If Not CurrentCrossReferenceBlock Is Nothing Then
                        _CashedCrossReferenceBlock = CurrentCrossReferenceBlock
                        Exit For
                    End If
                Next
                _CrossReferenceBlockCashed = True
            End If
            Return _CashedCrossReferenceBlock
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as CrossReferenceBlock, applied to the first VeltaNoGraphicalIO child work
    ''' object.
    ''' </summary>
    Public ReadOnly Property GraphicalIOBlock() As VeltaNoGraphicalIO
        Get
            If Not _GraphicalIOBlockCashed Then
                _CashedGraphicalIOBlock = Nothing
                For Each CurrentData As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
                    Dim CurrentGraphicalIOBlock As VeltaNoGraphicalIO = TryCast(CurrentData, VeltaNoGraphicalIO)
                    If Not CurrentGraphicalIOBlock Is Nothing Then
                        _CashedGraphicalIOBlock = CurrentGraphicalIOBlock
                        Exit For
                    End If
                Next
                _GraphicalIOBlockCashed = True
            End If
            Return _CashedGraphicalIOBlock
        End Get
    End Property

    ''' <summary>
    ''' No setting means True, and any value other than cstVeltaNoFALSE also means True. Cached
    ''' until ResetCashedValues.
    ''' </summary>
    Public ReadOnly Property AllowManualCreate() As Boolean
        Get
            If Not _AllowManualCreateCashed Then
                Dim Setting As VeltaNoSetting = GetOverloadedSettingByName("Allow manual create")
                Select Case Setting Is Nothing
                    Case True : _CashedAllowManualCreate = True
                    Case False
                        Select Case Setting.Value(True) <> VeltaNoObject.cstVeltaNoFALSE
                            Case True : _CashedAllowManualCreate = True
                            Case False : _CashedAllowManualCreate = False
                        End Select
                End Select
                _AllowManualCreateCashed = True
            End If
            Return _CashedAllowManualCreate
        End Get
    End Property

    ''' <summary>
    ''' The setting object itself marks the cache as filled. When no "Channel side" setting exists
    ''' anywhere, the lookup is repeated on each call and SideA is returned. Only the exact value
    ''' "Side A" maps to SideA; any other text, blank included, gives SideB.
    ''' </summary>
    Public ReadOnly Property ChannelSide() As VeltaNoGraphicalIO.ChannelSides
        Get
            If _CashedChannelSideSetting Is Nothing Then
                _CashedChannelSideSetting = Me.GetOverloadedSettingByName("Channel side")
                If _CashedChannelSideSetting Is Nothing Then
                    _CashedChannelSide = VeltaNoGraphicalIO.ChannelSides.SideA
                Else
                    Select Case _CashedChannelSideSetting.Value(True)
                        Case "Side A" : _CashedChannelSide = VeltaNoGraphicalIO.ChannelSides.SideA
                        Case Else : _CashedChannelSide = VeltaNoGraphicalIO.ChannelSides.SideB
                    End Select
                End If
            End If
            Return _CashedChannelSide
        End Get
    End Property

    ''' <summary>
    ''' True whenever an "Assembly" property definition exists on this class or an ancestor. Its
    ''' value is not consulted.
    ''' </summary>
    Public Overrides ReadOnly Property AllowAssembly() As Boolean
        Get
            Dim AssemblyPropertyDefinition As VeltaNoPropertyDefinition = Me.GetPropertyDefinitionByName("Assembly", True)
            If Not AssemblyPropertyDefinition Is Nothing Then Return (True)
            Return (False)
        End Get
    End Property

    ''' <summary>
    ''' Query documentation children, collected once and cached. CreateQueryDocumentation reads this
    ''' list to update an existing entry instead of adding another.
    ''' </summary>
    Public ReadOnly Property ChildrenQueryDocumentations() As VeltaNoDictionary
        Get
            If _ChildrenQueryDocumentations Is Nothing Then
                _ChildrenQueryDocumentations = New VeltaNoDictionary
                For Each CurrentObject As VeltaNoObject In Me.Children.List
                    Dim CurrentQueryDoc As VeltaNoQueryDocumentation = TryCast(CurrentObject, VeltaNoQueryDocumentation)
                    If Not CurrentQueryDoc Is Nothing Then _ChildrenQueryDocumentations.Add(CurrentQueryDoc, "")
                Next
            End If
            Return _ChildrenQueryDocumentations
        End Get
    End Property

    ''' <summary>
    ''' Resolves the nearest "Quantity property" setting to a property definition by name, inherited
    ''' ones included. Caching is flag-based, so an unresolved name stays Nothing until the flag is
    ''' cleared.
    ''' </summary>
    Public ReadOnly Property QuantityPropertyDefinition() As VeltaNoPropertyDefinition
        Get
            If Not _QuantityPropertyDefinitionCashed Then
                Dim Setting As VeltaNoSetting = GetOverloadedSettingByName("Quantity property")
                If Not Setting Is Nothing Then _CashedQuantityPropertyDefinition = Me.GetPropertyDefinitionByName(Setting.Value(True), True)
                _QuantityPropertyDefinitionCashed = True
            End If
            Return _CashedQuantityPropertyDefinition
        End Get
    End Property

    ''' <summary>
    ''' Uses the same caching scheme as ChannelSide. Only an existing setting whose value equals
    ''' cstVeltaNoTRUE gives True. A missing setting is looked up again on each call and gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property ShowOnChildrenDisplayedLabel() As Boolean
        Get
            If _CashedShowOnChildrenDisplayedLabelSetting Is Nothing Then
                _CashedShowOnChildrenDisplayedLabelSetting = GetOverloadedSettingByName("Show on children displayed label")
                Select Case _CashedShowOnChildrenDisplayedLabelSetting Is Nothing
                    Case True : _CashedShowOnChildrenDisplayedLabel = False
                    Case Else
                        Select Case _CashedShowOnChildrenDisplayedLabelSetting.Value(True)
                            Case VeltaNoObject.cstVeltaNoTRUE : _CashedShowOnChildrenDisplayedLabel = True
                            Case Else : _CashedShowOnChildrenDisplayedLabel = False
                        End Select
                End Select
            End If
            Return _CashedShowOnChildrenDisplayedLabel
        End Get
    End Property

    ''' <summary>
    ''' Reads the nearest "Displayed Label value" setting with Value(False), unlike the Value(True)
    ''' reads elsewhere in this class. A missing setting gives "" and is looked up again on each
    ''' call.
    ''' </summary>
    Public ReadOnly Property DisplayedLabelValue() As String
        Get
            If _CashedDisplayedLabelValueSetting Is Nothing Then
                _CashedDisplayedLabelValueSetting = GetOverloadedSettingByName("Displayed Label value")
                Select Case _CashedDisplayedLabelValueSetting Is Nothing
                    Case True : _CashedDisplayedLabelValue = ""
                    Case Else : _CashedDisplayedLabelValue = _CashedDisplayedLabelValueSetting.Value(False)
                End Select
            End If
            Return _CashedDisplayedLabelValue
        End Get
    End Property

    ''' <summary>
    ''' The getter is True only when the nearest setting equals cstVeltaNoTRUE; a missing setting
    ''' means False.
    ''' </summary>
    Public Property CanCarryIOs() As Boolean
        Get
            Dim Setting As VeltaNoSetting = GetOverloadedSettingByName("Can carry I/Os")
            Select Case Setting Is Nothing
                Case True : Return (False)
            End Select
            Select Case Setting.Value(True) = VeltaNoObject.cstVeltaNoTRUE
                Case True : Return (True)
                Case False : Return (False)
            End Select
        End Get
        Set(ByVal value As Boolean)
            ' The setter acts only when the requested value differs from the current effective
            ' one. It then calls AddSetting on this class with the matching TRUE or FALSE
            ' constant.
            If Not value = CanCarryIOs Then
                Dim CorrespondingSetting As String = ""
                Select Case value
                    Case True : CorrespondingSetting = VeltaNoObject.cstVeltaNoTRUE
                    Case Else : CorrespondingSetting = VeltaNoObject.cstVeltaNoFALSE
                End Select
                Dim Setting As VeltaNoSetting = AddSetting("Can carry I/Os", VeltaNoSetting.Types.Boolean, CorrespondingSetting, False, True, True, False)
            End If
        End Set
    End Property


#End Region

#Region "Advanced object properties"

    ''' <summary>
    ''' Cache fields, all cleared in ResetCashedValues. Where Nothing, False or 0 can be a real
    ''' cached result, a paired flag records whether the value was computed. The public ones can
    ''' also be cleared from outside this class.
    ''' </summary>
    Public _CashedSpecificPropertyDefinitions As VeltaNoDictionary = Nothing
    Public _CashedSubClasses As VeltaNoDictionary
    ''' <summary>
    ''' Separate flag, because a cached level of 0 is a valid result.
    ''' </summary>
    Private _HierarchyLevelCashed As Boolean = False
    Public _CashedHierarchyLevel As Integer
    Private _CashedTextTemplates As SortedList(Of String, VeltaNoTextTemplate)
    Private _CashedCustomQueries As VeltaNoDictionary
    Private _CashedCrossReferenceBlock As VeltaNoCrossReferenceBlock = Nothing
    Private _CrossReferenceBlockCashed As Boolean = False
    Private _CashedGraphicalIOBlock As VeltaNoGraphicalIO = Nothing
    Private _GraphicalIOBlockCashed As Boolean = False
    Private _AllowManualCreateCashed As Boolean = False
    Private _CashedAllowManualCreate As Boolean
    Private _CashedChannelSideSetting As VeltaNoSetting = Nothing
    Private _CashedChannelSide As VeltaNoGraphicalIO.ChannelSides
    ''' <summary>
    ''' Paired with _WorkIDPropertyExistsCashed; WorkIDPropertyExists fills both.
    ''' </summary>
    Private _CashedWorkIDPropertyExists As Boolean

    Public _ChildrenQueryDocumentations As VeltaNoDictionary = Nothing

    Private _CashedQuantityPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _QuantityPropertyDefinitionCashed As Boolean = False

    Private _CashedShowOnChildrenDisplayedLabelSetting As VeltaNoSetting = Nothing
    Private _CashedShowOnChildrenDisplayedLabel As Boolean

    Private _CashedDisplayedLabelValueSetting As VeltaNoSetting = Nothing
    Private _CashedDisplayedLabelValue As String
    Private _WorkIDPropertyExistsCashed As Boolean = False

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Answers class-level query keywords. BaseQuery is compared as given, so callers pass the
    ''' upper-case keyword. Results go either into ResultList as objects or into Value(True) as
    ''' text. Unknown keywords are passed to the base class with the same parameters.
    ''' </summary>
    Public Overloads Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ResultList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "GETPROPERTYDEFINITIONS" : QueryResult.ResultList = Me.GetPropertyDefinitions
            Case "GETSPECIFICPROPERTYDEFINITIONS" : QueryResult.ResultList = Me.GetSpecificPropertyDefinitions
            Case "GETINHERITEDPROPERTYDEFINITIONS" : QueryResult.ResultList = Me.GetInheritedPropertyDefinitions
            Case "GETCLASSES" : QueryResult.ResultList = Me.GetClasses
            Case "GETCATALOGUECONTENT" : QueryResult.ResultList = Me.GetCatalogueContent
            Case "GETCOMPOSITIONRULES" : QueryResult.ResultList = Me.GetCompositionRules
            Case "GETEXPLORERQUERIES" : QueryResult.ResultList = Me.GetExplorerQueries
            Case "GETROOT" : QueryResult.Value(True) = Me.Root
            ' Both keywords share one handler.
            Case "GETUSERQUERIES", "GETCUSTOMQUERIES" : QueryResult.ResultList = Me.GetCustomQueries
            Case "GETTEXTTEMPLATES" : QueryResult.ResultList = Me.GetTextTemplates
            ' Fills ResultList with every descendant class and also appends their labels, one per
            ' line, to Value.
            Case "GETSUBCLASSLIST"
                QueryResult.ResultList = Me.GetClassList
                GetListOfClassNames(QueryResult)
            Case "GETOVERLOADABLESETTINGS" : QueryResult.ResultList = Me.GetOverloadableSettings()
            Case "GETASSIGNEDNUMBERINGFORMAT" : QueryResult.ResultList = Me.GetAssignedNumberingFormat()
            Case "GETCOMPATIBLECLASSES" : QueryResult.ResultList = Me.GetCompatibleClasses()
            Case "GETCROSSREFERENCEBLOCK" : QueryResult.ResultList = Me.GetCrossReferenceBlock()
            Case "GETGRAPHICALBLOCKS" : QueryResult.ResultList = Me.GetGraphicalBlocks()
            Case "ISSUBCLASSOF" : QueryResult.Value(True) = GetIsSubClassOf(QueryParameters)
            Case "GETSHEETSIZE" : QueryResult.Value(True) = Me.GetSheetSize
            Case "GetClassQueries".ToUpper : QueryResult.ResultList = Me.GetClassQueries()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return (QueryResult)
    End Function

    ''' <summary>
    ''' Returns every query documentation of this class and its ancestors as a flat list.
    ''' </summary>
    Private Function GetClassQueries() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        For Each CurrentQueryDoc As VeltaNoQueryDocumentation In Me.GetAllQueryDocumentations.List
            Result.Add(CurrentQueryDoc)
        Next
        Return (Result)
    End Function

    ''' <summary>
    ''' This class's own documentations come first, keyed by the clean form of their query.
    ''' Ancestors add theirs afterwards only for keys not yet present, so a nearer class's
    ''' documentation of a query hides the inherited one.
    ''' </summary>
    Public Function GetAllQueryDocumentations(Optional ByVal AlreadyListedQueryDocumentations As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyListedQueryDocumentations Is Nothing Then AlreadyListedQueryDocumentations = New VeltaNoDictionary
        For Each CurrentChildObject As VeltaNoBaseObject In Me.ChildrenQueryDocumentations.List
            Dim CurrentQueryDoc As VeltaNoQueryDocumentation = CurrentChildObject
            Dim CleanQueryName As String = VeltaNoSetting.GetCleanName(CurrentQueryDoc.Query)
            If Not AlreadyListedQueryDocumentations.ContainsKey(CleanQueryName) Then AlreadyListedQueryDocumentations.Add(CurrentQueryDoc, CleanQueryName)
        Next
        If Not Me.ParentClass Is Nothing Then AlreadyListedQueryDocumentations = Me.ParentClass.GetAllQueryDocumentations(AlreadyListedQueryDocumentations)
        Return (AlreadyListedQueryDocumentations)
    End Function

    ''' <summary>
    ''' Only Sheet classes have a size; any other class gets "". The Width and Height definitions
    ''' must exist on the class or an ancestor. Their initial values are formatted through
    ''' GetDisplayedValue and joined as "&lt;width&gt; x &lt;height&gt;".
    ''' </summary>
    Private Function GetSheetSize() As String
        Dim Result As String = ""
        If Not Me.IsSubClassOf("Sheet") Then Return ("")
        Dim WidthPropDef As VeltaNoPropertyDefinition = Me.GetPropertyDefinitionByName("Width", True)
        Dim HeightPropDef As VeltaNoPropertyDefinition = Me.GetPropertyDefinitionByName("Height", True)
        Return VeltaNoSetting.GetDisplayedValue(WidthPropDef.InitialValue, WidthPropDef.ValueType, Nothing, True) & " x " & VeltaNoSetting.GetDisplayedValue(HeightPropDef.InitialValue, HeightPropDef.ValueType, Nothing, True)
    End Function

    ''' <summary>
    ''' Child work objects that are graphical blocks, in child order.
    ''' </summary>
    Private Function GetGraphicalBlocks() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        For Each CurrentData As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
            Dim GraphicalBlock As VeltaNoGraphicalBlock = TryCast(CurrentData, VeltaNoGraphicalBlock)
            If Not GraphicalBlock Is Nothing Then Result.Add(GraphicalBlock)
        Next
        Return (Result)
    End Function

    ''' <summary>
    ''' Turns the inclusive IsSubClassOf test on the Class parameter into cstVeltaNoTRUE or
    ''' cstVeltaNoFALSE for text query results.
    ''' </summary>
    Private Function GetIsSubClassOf(ByVal QueryParameters As VeltaNoQueryParameters) As String
        Select Case Me.IsSubClassOf(QueryParameters.Class) = True
            Case True : Return VeltaNoObject.cstVeltaNoTRUE
            Case Else : Return VeltaNoObject.cstVeltaNoFALSE
        End Select
    End Function

    ''' <summary>
    ''' Returns a list with zero or one item, built from the cached CrossReferenceBlock.
    ''' </summary>
    Private Function GetCrossReferenceBlock() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        If Not Me.CrossReferenceBlock Is Nothing Then Result.Add(Me.CrossReferenceBlock)
        Return (Result)
    End Function

    ''' <summary>
    ''' Resolves each composition rule's class name in the environment. Only classes that exist and
    ''' fall under "Work field classes" are returned, in AllCompositionRules order.
    ''' </summary>
    Private Function GetCompatibleClasses() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        For Each CurrentCompositionRule As VeltaNoCompositionRule In Me.AllCompositionRules().List
            Dim CurrentClass As VeltaNoClass = Me.Environment.GetClassByName(CurrentCompositionRule.ClassName)
            If Not CurrentClass Is Nothing AndAlso CurrentClass.IsSubClassOf("Work field classes") Then Result.Add(CurrentClass)
        Next
        Return (Result)
    End Function

    ''' <summary>
    ''' Like GetNumberingFormat but with link direction NONE. It returns a one-item list holding the
    ''' first linked numbering object found on this class or the nearest ancestor, or an empty list.
    ''' </summary>
    Private Function GetAssignedNumberingFormat() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        Dim CurrentClass As VeltaNoClass = Me
        While True
            Dim NumberingObjects As List(Of VeltaNoObject) = CurrentClass.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "ProcessRenumberingWith")
            Select Case NumberingObjects.Count > 0
                Case True : Result.Add(NumberingObjects(0)) : Exit While
            End Select
            CurrentClass = CurrentClass.ParentClass
            If CurrentClass Is Nothing Then Exit While
        End While
        Return (Result)
    End Function

    ''' <summary>
    ''' Lists the settings an ancestor defines, which this class could override. Collection starts
    ''' at the parent, so this class's own settings are never included. Walking upward, the first
    ''' setting met for a name is kept, and the sorted list returns them in name order.
    ''' </summary>
    Private Function GetOverloadableSettings() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        Dim CurrentClass As VeltaNoClass = Me
        Dim AllSettings As SortedList(Of String, VeltaNoSetting) = New SortedList(Of String, VeltaNoSetting)
        While True
            Select Case Not CurrentClass.ParentClass Is Nothing
                Case True
                    For Each CurrentChildObject As VeltaNoBaseObject In CurrentClass.ParentClass.Settings.List
                        Dim CurrentSetting As VeltaNoSetting = CurrentChildObject
                        If Not AllSettings.ContainsKey(CurrentSetting.Name) Then AllSettings.Add(CurrentSetting.Name, CurrentSetting)
                    Next
                    CurrentClass = CurrentClass.ParentClass
                Case False : Exit While
            End Select
        End While
        For Each CurrentKeyValuePair As KeyValuePair(Of String, VeltaNoSetting) In AllSettings
            Result.Add(CurrentKeyValuePair.Value)
        Next
        Return (Result)
    End Function

    ''' <summary>
    ''' Returns all text templates in name order, except that the one named "&lt;Selected
    ''' property&gt;", if present, is moved to the front.
    ''' </summary>
    Public Function GetTextTemplates() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        Dim SelectedPropertyTemplate As VeltaNoTextTemplate = Nothing
        For Each CurrentData As KeyValuePair(Of String, VeltaNoTextTemplate) In Me.AllTextTemplates
            Select Case CurrentData.Value.Name(True) = "<Selected property>"
                Case True : SelectedPropertyTemplate = CurrentData.Value
                Case False : Result.Add(CurrentData.Value)
            End Select
        Next
        Select Case SelectedPropertyTemplate Is Nothing
            Case False : Result.Insert(0, SelectedPropertyTemplate)
        End Select
        Return (Result)
    End Function

    Public Function GetCustomQueries() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        For Each CurrentData As VeltaNoCustomQuery In Me.AllCustomQueries.List
            Result.Add(CurrentData)
        Next
        Return (Result)
    End Function

    ''' <summary>
    ''' Compares names trimmed and case-insensitively. Inclusive only decides whether this class's
    ''' own name counts; each ancestor is tested inclusively through the recursion. For C under B
    ''' under A, C.IsSubClassOf("a", False) is True and C.IsSubClassOf("C", False) is False. Any
    ''' exception, such as a parent that is neither environment nor class, gives False.
    ''' </summary>
    Public Overloads Function IsSubClassOf(ByVal ClassName As String, Optional ByVal Inclusive As Boolean = True) As Boolean
        Try
            If Inclusive = True Then If Me.Name.Trim.ToUpper = ClassName.Trim.ToUpper Then Return (True)
            Dim CurrentParent As VeltaNoObject = Me.Parent
            If VeltaNoTypeTest(CurrentParent, GetType(VeltaNoEnvironment)) Then Return (False)
            Dim Result As Boolean = CType(CurrentParent, VeltaNoClass).IsSubClassOf(ClassName, True)
            Return (Result)
        Catch ex As Exception
            Return (False)
        End Try
    End Function

    Public Function GetClasses() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        For Each SubClass As VeltaNoClass In Me.SubClasses.List
            Result.Add(SubClass)
        Next
        Return (Result)
    End Function

    Public Function GetClassList() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        For Each SubClass As KeyValuePair(Of String, VeltaNoClass) In Me.SubClassList
            Result.Add(SubClass.Value)
        Next
        Return (Result)
    End Function

    ''' <summary>
    ''' Appends each class's DisplayedLabel to Value(True), one per line. A value that is blank on
    ''' entry is replaced by the first label rather than extended. Items that are not classes are
    ''' skipped.
    ''' </summary>
    Private Sub GetListOfClassNames(ByVal QueryResult As VeltaNoQueryResult)
        For Each CurrentObject As VeltaNoObject In QueryResult.ResultList
            Dim CurrentClass As VeltaNoClass = TryCast(CurrentObject, VeltaNoClass)
            If CurrentClass Is Nothing Then Continue For
            If QueryResult.Value(True).Trim = "" Then
                QueryResult.Value(True) = CurrentClass.DisplayedLabel(False)
            Else
                QueryResult.Value(True) &= vbNewLine & CurrentClass.DisplayedLabel(False)
            End If
        Next
    End Sub

    Public Function GetPropertyDefinitions() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        For Each CurrentChildObject As VeltaNoBaseObject In Me.AllPropertyDefinitions.List
            Dim CurrentPropertyDefinition As VeltaNoPropertyDefinition = CurrentChildObject
            Result.Add(CurrentPropertyDefinition)
        Next
        Return (Result)
    End Function

    Public Function GetSpecificPropertyDefinitions() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        For Each CurrentChildObject As VeltaNoBaseObject In Me.SpecificPropertyDefinitions.List
            Dim CurrentPropertyDefinition As VeltaNoPropertyDefinition = CurrentChildObject
            Result.Add(CurrentPropertyDefinition)
        Next
        Return (Result)
    End Function

    ''' <summary>
    ''' Returns the entries of AllPropertyDefinitions whose CleanName is not defined directly on
    ''' this class, so an ancestor definition that this class overrides is not listed as inherited.
    ''' </summary>
    Public Function GetInheritedPropertyDefinitions() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        Dim SpecificPropDef As VeltaNoDictionary = Me.SpecificPropertyDefinitions
        For Each CurrentChildObject As VeltaNoBaseObject In Me.AllPropertyDefinitions.List
            Dim CurrentPropertyDefinition As VeltaNoPropertyDefinition = CurrentChildObject
            If Not SpecificPropDef.ContainsKey(CurrentPropertyDefinition.CleanName) Then Result.Add(CurrentPropertyDefinition)
        Next
        Return (Result)
    End Function

    ''' <summary>
    ''' Work objects stored in this class's catalogue, in child order. The catalogue child must
    ''' exist.
    ''' </summary>
    Public Function GetCatalogueContent() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        For Each CurrentData As VeltaNoBaseObject In Me.Catalogue.Children.List
            Dim CurrentWorkObject As VeltaNoWorkObject = TryCast(CurrentData, VeltaNoWorkObject)
            If Not CurrentWorkObject Is Nothing Then Result.Add(CurrentWorkObject)
        Next
        Return (Result)
    End Function

    ''' <summary>
    ''' Unlike SpecificCompositionRules, returns this class's own rule children as a plain list in
    ''' child order, with no keying by class name.
    ''' </summary>
    Public Function GetCompositionRules() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        For Each CurrentChildObject As VeltaNoBaseObject In Me.Children.List
            Dim CurrentCompositionRule As VeltaNoCompositionRule = TryCast(CurrentChildObject, VeltaNoCompositionRule)
            If Not CurrentCompositionRule Is Nothing Then Result.Add(CurrentChildObject)
        Next
        Return (Result)
    End Function

    ''' <summary>
    ''' Only this class's own explorer query children are returned; inherited ones are not included.
    ''' </summary>
    Public Function GetExplorerQueries() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        For Each CurrentChildObject As VeltaNoObject In Me.Children.List
            Dim CurrentQuery As VeltaNoExplorerQuery = TryCast(CurrentChildObject, VeltaNoExplorerQuery)
            If Not CurrentQuery Is Nothing Then Result.Add(CurrentChildObject)
        Next
        Return (Result)
    End Function

    ''' <summary>
    ''' Updates the explorer query of that name defined directly on this class, or creates one. When
    ''' updating, ShowAsGrid and ObjectID are left as they are and Icon goes into the query's Icon
    ''' setting. All other arguments overwrite the existing values.
    ''' </summary>
    Public Function AddExplorerQuery(ByVal Name As String, ByVal Query As String, Optional ByVal Description As String = "", Optional ByVal Icon As String = "", Optional ByVal ShowAsGrid As Boolean = False, _
                                     Optional ByVal RibbonTab As String = "Show", Optional ByVal RibbonTabSection As String = "General", Optional ByVal IsSystem As Boolean = False, _
                                     Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal SecondaryQueryName As String = "", Optional ByVal ObjectID As String = "") As VeltaNoExplorerQuery
        Dim NewExplorerQuery As VeltaNoExplorerQuery = Nothing
        If Me.SpecificClassQueries.ContainsKey(Name) Then NewExplorerQuery = Me.SpecificClassQueries(Name)
        If Not NewExplorerQuery Is Nothing Then
            NewExplorerQuery.Query = Query
            NewExplorerQuery.Description = Description
            NewExplorerQuery.RibbonTab = RibbonTab
            NewExplorerQuery.RibbonTabSection = RibbonTabSection
            NewExplorerQuery.IsSystem = IsSystem
            NewExplorerQuery.ReadOnly = [ReadOnly]
            NewExplorerQuery.SecondaryQueryName = SecondaryQueryName
            NewExplorerQuery.GetSettingByName("Icon").Value(True) = Icon
        Else
            NewExplorerQuery = New VeltaNoExplorerQuery(Me, Name, Query, Description, Icon, ShowAsGrid, RibbonTab, RibbonTabSection, IsSystem, [ReadOnly], False, "", False, ObjectID)
        End If
        Return NewExplorerQuery
    End Function

    ''' <summary>
    ''' Returns the nearest setting by name, checking this class first and then each ancestor class
    ''' in turn. The walk stops when the parent is the environment and returns Nothing, so
    ''' environment settings are never consulted. Example: if only the grandparent defines "Allow
    ''' save", a grandchild's lookup returns that setting.
    ''' </summary>
    Public Overloads ReadOnly Property GetOverloadedSettingByName(ByVal Name As String) As VeltaNoSetting
        Get
            Dim Result As VeltaNoSetting = MyBase.GetSettingByName(Name)
            Select Case Not Result Is Nothing
                Case True : Return Result
            End Select
            Select Case Me.Parent Is Me.Environment
                Case True : Return Nothing
            End Select
            Return (CType(Me.Parent, VeltaNoClass).GetOverloadedSettingByName(Name))
        End Get
    End Property

    ''' <summary>
    ''' Clears every lazily built value of this class so that it is rebuilt on next read. When the
    ''' base call returns False, nothing here is cleared. AlreadyResetObjects is passed to the base
    ''' by reference.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedSubClasses = Nothing
        _HierarchyLevelCashed = False
        _CashedPropertyDefinitions = Nothing
        _CashedCustomQueries = Nothing
        _CashedTextTemplates = Nothing
        _CrossReferenceBlockCashed = False
        _AllowManualCreateCashed = False
        _GraphicalIOBlockCashed = False
        _CashedChannelSideSetting = Nothing
        'Now reset specific settings in-case different values exist down the branch through inheritance.
        _CashedSpecificPropertyDefinitions = Nothing
        _CashedPropertyDefinitions = Nothing
        _WorkIDPropertyExistsCashed = False
        _ChildrenQueryDocumentations = Nothing
        _QuantityPropertyDefinitionCashed = False
        _CashedShowOnChildrenDisplayedLabelSetting = Nothing
        _CashedDisplayedLabelValueSetting = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Keeps the caches in step with a new child. A new sub-class is added to the cached sub-class
    ''' set without a rebuild. A new property definition, custom query or text template instead
    ''' clears all caches through ResetCashedValues(True), but only when the matching cache had been
    ''' built.
    ''' </summary>
    Public Overloads Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        'First add object in immediate children cash.
        MyBase.AddObjectToChildrenCashes(AddedObject)

        If Not _CashedSubClasses Is Nothing Then
            Dim NewClass As VeltaNoClass = TryCast(AddedObject, VeltaNoClass)
            If Not NewClass Is Nothing AndAlso Not _CashedSubClasses.ContainsKey(NewClass.ID) Then _CashedSubClasses.Add(NewClass, "")
        End If
        ' Either property-definition cache being built is enough to trigger the reset, since both
        ' include direct child definitions.
        If Not _CashedPropertyDefinitions Is Nothing OrElse Not _CashedSpecificPropertyDefinitions Is Nothing Then
            Dim NewPropDef As VeltaNoPropertyDefinition = TryCast(AddedObject, VeltaNoPropertyDefinition)
            If Not NewPropDef Is Nothing Then Me.ResetCashedValues(True)
        End If
        If Not _CashedCustomQueries Is Nothing Then
            Dim NewQuery As VeltaNoCustomQuery = TryCast(AddedObject, VeltaNoCustomQuery)
            If Not NewQuery Is Nothing Then Me.ResetCashedValues(True)
        End If
        If Not _CashedTextTemplates Is Nothing Then
            Dim NewTextTemplate As VeltaNoTextTemplate = TryCast(AddedObject, VeltaNoTextTemplate)
            If Not NewTextTemplate Is Nothing Then Me.ResetCashedValues(True)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the add hook for a removed child. A removed sub-class leaves the cached set
    ''' directly. A removed property definition, custom query or text template clears the caches
    ''' when the matching cache exists.
    ''' </summary>
    Public Overloads Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        'First remove object from immediate children cash.
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)

        If Not _CashedSubClasses Is Nothing Then
            Dim NewClass As VeltaNoClass = TryCast(RemovedObject, VeltaNoClass)
            If Not NewClass Is Nothing AndAlso _CashedSubClasses.ContainsKey(NewClass.ID) Then _CashedSubClasses.Remove(NewClass)
        End If

        If Not _CashedPropertyDefinitions Is Nothing Then
            Dim NewPropDef As VeltaNoPropertyDefinition = TryCast(RemovedObject, VeltaNoPropertyDefinition)
            If Not NewPropDef Is Nothing Then Me.ResetCashedValues(True)
        End If
        If Not _CashedCustomQueries Is Nothing Then
            Dim NewQuery As VeltaNoCustomQuery = TryCast(RemovedObject, VeltaNoCustomQuery)
            If Not NewQuery Is Nothing Then Me.ResetCashedValues(True)
        End If
        If Not _CashedTextTemplates Is Nothing Then
            Dim NewTextTemplate As VeltaNoTextTemplate = TryCast(RemovedObject, VeltaNoTextTemplate)
            If Not NewTextTemplate Is Nothing Then Me.ResetCashedValues(True)
        End If
    End Sub

    ''' <summary>
    ''' Decides whether instances of ChildObjectClass may be added under instances of this class.
    ''' The first rule in AllCompositionRules order whose ClassName the child class is, or inherits
    ''' from, settles it. The result is Disallow if that rule has DisallowAsChild and Allow
    ''' otherwise. No matching rule gives Undefined.
    ''' </summary>
    Public Function AllowAsChild(ByVal ChildObjectClass As VeltaNoClass) As VeltaNoObject.AllowAsChildStatuses
        For Each CurrentCompositionRule As VeltaNoCompositionRule In Me.AllCompositionRules.List
            If ChildObjectClass.IsSubClassOf(CurrentCompositionRule.ClassName) = True Then
                Select Case CurrentCompositionRule.DisallowAsChild
                    Case True : Return (AllowAsChildStatuses.Disallow)
                    Case Else : Return (AllowAsChildStatuses.Allow)
                End Select
            End If
        Next
        Return (AllowAsChildStatuses.Undefined)
    End Function

    ''' <summary>
    ''' Reuses a rule defined directly on this class for ClassName, or creates a new one; inherited
    ''' rules are not checked. IsSystem and AllowUserCreate apply only when a rule is created.
    ''' </summary>
    Public Function GetOrCreateCompositionRule(ByVal ClassName As String, ByVal IsSystem As Boolean, Optional ByVal AllowUserCreate As Boolean = True) As VeltaNoCompositionRule
        Dim Result As VeltaNoCompositionRule = Nothing
        Dim SpecificClasses As VeltaNoDictionary = Me.SpecificCompositionRules
        If SpecificClasses.ContainsKey(ClassName) Then
            Return (SpecificClasses(ClassName))
        End If
        Result = New VeltaNoCompositionRule(Me, IsSystem, False, False)
        Result.ClassName = ClassName
        Result.AllowUserCreate = AllowUserCreate
        Return Result
    End Function

    ''' <summary>
    ''' True when either class is the other or inherits from it, compared by name.
    ''' </summary>
    Public Function AreRelated(ByVal SourceClass As VeltaNoClass) As Boolean
        Select Case True
            Case Me.IsSubClassOf(SourceClass.Name, True) = True : Return (True)
            Case SourceClass.IsSubClassOf(Me.Name, True) = True : Return (True)
        End Select
        Return (False)
    End Function

    ''' <summary>
    ''' Returns the nearest class, starting with this one, that defines its own "Control uniqueness"
    ''' setting, whatever its value. If no class up to the one below the environment has it, the
    ''' result is Nothing.
    ''' </summary>
    Public Function GetUniquenessControlClass() As VeltaNoClass
        Dim CurrentClass As VeltaNoClass = Me
        While True
            Dim UniqueControlSetting As VeltaNoSetting = CurrentClass.GetSettingByName("Control uniqueness")
            Select Case UniqueControlSetting Is Nothing
                Case True
                    CurrentClass = CurrentClass.ParentClass
                    If CurrentClass Is Nothing Then Return Nothing
                Case Else : Return CurrentClass
            End Select
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Moves a definition within this class's ordering and returns False when the definition is not
    ''' in AllPropertyDefinitions. On first use the sequence object is created and seeded with the
    ''' current list.
    ''' </summary>
    Public Function MovePropertyDefinition(ByVal PropertyDefToMove As VeltaNoPropertyDefinition, ByVal PropertyDefAtRequestedPosition As VeltaNoPropertyDefinition, _
                                           Optional ByVal RefreshUI As Boolean = True) As Boolean
        If Me.AllPropertyDefinitions.ContainsKey(PropertyDefToMove.CleanName) = False Then Return (False)
        Dim LinkPositionsObject As VeltaNoSequence = Me.GetOrCreateLinkPositions(VeltaNoSequence.Types.PropertyDefinitions)
        LinkPositionsObject.SetOrder(PropertyDefToMove, PropertyDefAtRequestedPosition, RefreshUI)
        Me.SetObjectHasChanged()
        ' Only the full-list cache is cleared, so the next read of AllPropertyDefinitions applies
        ' the new order from the sequence.
        _CashedPropertyDefinitions = Nothing
        ' The children-changed event refreshes open UIs and resets environment caches through this
        ' class's handler.
        Me.RaiseEvent_ObjectChildrenChanged()
        Return (True)
    End Function

    ''' <summary>
    ''' Any sequence that already exists is returned as is. A new property-definition sequence is
    ''' created here, seeded with the full current definition list. Other sequence types are created
    ''' by the base class.
    ''' </summary>
    Protected Overrides Function GetOrCreateLinkPositions(ByVal LinkPositionType As VeltaNoSequence.Types) As VeltaNoSequence
        Dim Result As VeltaNoSequence = Me.GetSequencingObjectIfItExists(LinkPositionType)
        If Not Result Is Nothing Then Return (Result)
        Dim PropDefToOrder As VeltaNoDictionary = Nothing
        Select Case LinkPositionType
            Case VeltaNoSequence.Types.PropertyDefinitions : PropDefToOrder = Me.AllPropertyDefinitions
        End Select
        If PropDefToOrder Is Nothing Then Return (MyBase.GetOrCreateLinkPositions(LinkPositionType))
        Result = New VeltaNoSequence(Me, LinkPositionType, PropDefToOrder)
        Return Result
    End Function

    ''' <summary>
    ''' Recursive builder behind AllPropertyDefinitions. The parent chain is gathered before this
    ''' class, so ancestors' definitions come first and a local definition with the same CleanName
    ''' replaces the inherited entry. An exception stops the walk and returns whatever was gathered,
    ''' or an empty dictionary.
    ''' </summary>
    Public Function GetAllPropertyDefinitions(Optional ByVal TmpList As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        Try
            If TmpList Is Nothing Then TmpList = New VeltaNoDictionary
            Dim CurrentParent As VeltaNoObject = Me.Parent
            If Not VeltaNoObject.VeltaNoTypeTest(CurrentParent, GetType(VeltaNoEnvironment)) Then
                TmpList = CType(CurrentParent, VeltaNoClass).GetAllPropertyDefinitions(TmpList)
            End If
            For Each CurrentPropertyDefinition As VeltaNoPropertyDefinition In Me.SpecificPropertyDefinitions.List
                If Not TmpList.ContainsKey(CurrentPropertyDefinition.CleanName) Then
                    TmpList.Add(CurrentPropertyDefinition, CurrentPropertyDefinition.CleanName)
                Else
                    TmpList.Replace(CurrentPropertyDefinition, CurrentPropertyDefinition.CleanName)
                End If
            Next
        Catch ex As Exception
            If TmpList Is Nothing Then TmpList = New VeltaNoDictionary
        End Try
        Return (TmpList)
    End Function

    ''' <summary>
    ''' Applies the same ancestor-first merge to custom queries, keyed by the name upper-cased with
    ''' spaces removed: "My Query" becomes "MYQUERY". AddCustomQuery builds its lookup key the same
    ''' way and also trims.
    ''' </summary>
    Public Function GetAllCustomQueries(Optional ByVal TmpList As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If TmpList Is Nothing Then TmpList = New VeltaNoDictionary
        Dim CurrentParent As VeltaNoObject = Me.Parent
        If Not VeltaNoObject.VeltaNoTypeTest(CurrentParent, GetType(VeltaNoEnvironment)) Then
            TmpList = CType(CurrentParent, VeltaNoClass).GetAllCustomQueries(TmpList)
        End If
        For Each CurrentQuery As VeltaNoCustomQuery In Me.SpecificCustomQueries().List
            Dim CleanCustomQueryName As String = CurrentQuery.Name.ToUpper.Replace(" ", "")
            If Not TmpList.ContainsKey(CleanCustomQueryName) Then
                TmpList.Add(CurrentQuery, CleanCustomQueryName)
            Else
                TmpList.Replace(CurrentQuery, CleanCustomQueryName)
            End If
        Next
        Return (TmpList)
    End Function

    ''' <summary>
    ''' Copies the dictionary in its current order, keying each definition by CleanName again.
    ''' </summary>
    Private Function ResetPropertyDefIDs(ByVal PropertyDefinitions As VeltaNoDictionary) As VeltaNoDictionary
        Dim Result As New VeltaNoDictionary
        For Each CurrentPropertyDefinition As VeltaNoPropertyDefinition In PropertyDefinitions.List
            Result.Add(CurrentPropertyDefinition, CurrentPropertyDefinition.CleanName)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Extends the base ribbon with class commands. On Create/Add, one column of large buttons
    ''' creates sub-classes, treeview queries, property definitions, custom queries and composition
    ''' rules, then offers Add setting. A text-template button appears only for classes under
    ''' Graphical block, Connection point or Connection port. Home gets Set numbering format.
    ''' ExecuteFunctionCall dispatches each function call.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        Dim CreateAddRibbonTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
        CreateAddRibbonTab.MaxLargeItemsPerColumn = 1
        Dim CreateRibbonTabSection As VeltaNoRibbonTabSection = CreateAddRibbonTab.GetOrCreateSection("Create", "")
        Dim CurrentRibbonItem As VeltaNoRibbonItem = CreateRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "CreateClassLarge", VeltaNoRibbonItem.Sizes.Large, "Create sub-class", _
                                                                                                            Me, VeltaNoClass.cstCreateClass, True, False, Nothing, False, "")
        CurrentRibbonItem.AssociatedQueryName = "Classes"
        CurrentRibbonItem = CreateRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "CreateTreeViewQueryLarge", VeltaNoRibbonItem.Sizes.Large, "Create treeview query", _
                                                                                                            Me, VeltaNoClass.cstCreateTreeViewQuery, True, False, Nothing, False, "")
        CurrentRibbonItem.AssociatedQueryName = "Explorer queries"
        CurrentRibbonItem = CreateRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, VeltaNoClass.cstCreatePropertyDefinition, VeltaNoRibbonItem.Sizes.Large, "Create property definition", _
                                                                                                            Me, VeltaNoClass.cstCreatePropertyDefinition, True, False, Nothing, False, "")
        CurrentRibbonItem.AssociatedQueryName = "Properety Definitions"

        CurrentRibbonItem = CreateRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "CreateCustomQueries", VeltaNoRibbonItem.Sizes.Large, "Create custom query", _
                                                                                                            Me, VeltaNoClass.cstCreateCustomQuery, True, False, Nothing, False, "")
        CurrentRibbonItem.AssociatedQueryName = "Custom Queries"

        CurrentRibbonItem = CreateRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "CreateCompositionRules", VeltaNoRibbonItem.Sizes.Large, "Create Composition rule", _
                                                                                                            Me, VeltaNoClass.cstCreateCompositionRule, True, False, Nothing, False, "")
        CurrentRibbonItem.AssociatedQueryName = "Composition rules"
        Dim ShowCreateTextTemplate As Boolean = False
        Select Case True
            Case Me.IsSubClassOf("Graphical block", True) : ShowCreateTextTemplate = True
            Case Me.IsSubClassOf("Connection point", True) : ShowCreateTextTemplate = True
            Case Me.IsSubClassOf("Connection port", True) : ShowCreateTextTemplate = True
        End Select
        If ShowCreateTextTemplate Then
            CurrentRibbonItem = CreateRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, VeltaNoClass.cstCreateTextTemplate, VeltaNoRibbonItem.Sizes.Large, "Create text template", _
                                                                                                            Me, VeltaNoClass.cstCreateTextTemplate, True, False, Nothing, False, "")
            CurrentRibbonItem.AssociatedQueryName = "Text templates"
        End If
        ' Calls the inherited overload command, dispatched to OverloadSetting.
        CurrentRibbonItem = CreateRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "AddSetting", VeltaNoRibbonItem.Sizes.Large, "Add setting", _
                                                                                                            Me, VeltaNoObject.cstOverloadSetting, True, False, Nothing, False, "")

        Dim HomeRibbonTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim SetNumberingFormatRibbonTabSection As VeltaNoRibbonTabSection = HomeRibbonTab.GetOrCreateSection("Set numbering format", "")
        CurrentRibbonItem = SetNumberingFormatRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, False, VeltaNoClass.cstSetNumberingFormat, VeltaNoRibbonItem.Sizes.Large, "Set numbering  format", _
                                                                                     Me, VeltaNoClass.cstSetNumberingFormat, False, False, Nothing, False, "")

        Return (UIMenuAndRibbonTemplate)
    End Function

    ''' <summary>
    ''' Runs a ribbon command. Each known command is wrapped between InitialiseUserFunctionCall and
    ''' CloseUserFunctionCall, and unknown commands go to the base class.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstCreateClass
                InitialiseUserFunctionCall(cstCreateClass, False)
                CreateSubClass(RibbonItem)
                CloseUserFunctionCall(cstCreateClass, True)
            Case cstCreateTreeViewQuery
                InitialiseUserFunctionCall(cstCreateTreeViewQuery, False)
                CreateTreeViewQuery(RibbonItem)
                CloseUserFunctionCall(cstCreateTreeViewQuery, True)
            Case cstCreatePropertyDefinition
                InitialiseUserFunctionCall(cstCreatePropertyDefinition, False)
                CreatePropertyDefinition(RibbonItem)
                CloseUserFunctionCall(cstCreatePropertyDefinition, True)
            Case cstCreateCustomQuery
                InitialiseUserFunctionCall(cstCreateCustomQuery, False)
                CreateCustomQuery(RibbonItem)
                CloseUserFunctionCall(cstCreateCustomQuery, True)
            Case cstCreateTextTemplate
                InitialiseUserFunctionCall(cstCreateTextTemplate, False)
                CreateTextTemplate(RibbonItem)
                CloseUserFunctionCall(cstCreateTextTemplate, True)
            Case cstOverloadSetting
                InitialiseUserFunctionCall(cstOverloadSetting, True)
                OverloadSetting()
                CloseUserFunctionCall(cstOverloadSetting, False)
            Case cstSetNumberingFormat
                InitialiseUserFunctionCall(cstSetNumberingFormat, False)
                SetNumberingFormat(Nothing, True)
                CloseUserFunctionCall(cstSetNumberingFormat, True)
            Case cstCreateCompositionRule
                InitialiseUserFunctionCall(cstCreateCompositionRule, False)
                CreateCompositionRule(RibbonItem)
                CloseUserFunctionCall(cstCreateCompositionRule, True)
            Case cstDefineIcon
                InitialiseUserFunctionCall(cstDefineIcon, True)
                DefineClassIcon()
                CloseUserFunctionCall(cstDefineIcon, True)
            Case cstMergeClasses
                InitialiseUserFunctionCall(cstDefineIcon, True)
                MergeClass(Nothing, True)
                CloseUserFunctionCall(cstDefineIcon, True)
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub

    ''' <summary>
    ''' Lets the user pick an image file, copies it into the environment's icon folder and stores
    ''' the returned path in this class's Icon setting. The setting uses a forced list filled by
    ''' GetIconList. The method does nothing without an active UI, on cancel, or when the copy
    ''' returns no path. A file that is not an image shows a message and stops.
    ''' </summary>
    Private Sub DefineClassIcon()
        If Session.ActiveUI Is Nothing Then Exit Sub
        Dim InitialPath As String = Me.Environment.IconsPath
        Dim IconFile As String = Session.ActiveUI.ShowOpenFileDialog(InitialPath, "", "")
        If IconFile Is Nothing OrElse IconFile.Trim = "" Then Exit Sub
        If VeltaNoImageObject.IsImageFile(IconFile) = False Then
            Session.ActiveUI.ShowMessage(Session.Messages.GetMessage("VeltaNoClass_DefineClassIcon"))
            Exit Sub
        End If
        Dim NewImagePath As String = Me.Environment.CopyIconFileToEnvironment(IconFile, False)
        If NewImagePath Is Nothing OrElse NewImagePath.Trim = "" Then Exit Sub
        Dim NewSetting As VeltaNoSetting = AddSetting("Icon", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, "<r:GetEnvironment.GetIconList>", "", True, True, False, False)
        NewSetting.Value(True) = NewImagePath
    End Sub

    ''' <summary>
    ''' Overrides an inherited setting on this class. The user picks one setting through the
    ''' "Overloadable settings" explorer query.
    ''' </summary>
    Private Sub OverloadSetting()
        Dim CurrentExplorerQuery As VeltaNoExplorerQuery = Me.ExplorerQueries(Nothing)("Overloadable settings")
        Dim SelectedData As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(Me, VeltaNoInterfaces.VeltaNoViewSetups.Classic, VeltaNoInterfaces.TreeViewSetups.SingleSelect, "", CurrentExplorerQuery, True, "", False, True, False, False)
        If SelectedData Is Nothing OrElse SelectedData.Count = 0 Then Exit Sub
        Dim CurrentSetting As VeltaNoSetting = TryCast(SelectedData(0), VeltaNoSetting)
        If CurrentSetting Is Nothing Then
            Session.ShowMessage("Incorrect selection.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' If this class already has its own setting of that name, nothing happens.
        Dim CloneSetting As VeltaNoSetting = Me.GetSettingByName(CurrentSetting.Name)
        If Not CloneSetting Is Nothing Then Exit Sub
        ' The shared DoNotAddToUI flag follows whether the source setting is displayed, and is set
        ' before the copy and paste below.
        Select Case CurrentSetting.Displayed = False
            Case True : VeltaNoSetting.DoNotAddToUI = True
            Case Else : VeltaNoSetting.DoNotAddToUI = False
        End Select
        ' The setting is copied to the clipboard and pasted onto this class through this class's
        ' Paste, which creates the local copy.
        CurrentSetting.Copy(False, False)
        Me.Paste(False, False, True, Nothing)
    End Sub

    ''' <summary>
    ''' Asks for a name until it is unused in the environment's class list, or until the user enters
    ''' nothing. The new class's constructor attaches it under this class and notifies the parent.
    ''' </summary>
    Private Sub CreateSubClass(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim NewName As String = ""
TryAgain:
        NewName = Session.GetUserInput_OLD("Enter name for new class:", NewName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        If String.IsNullOrWhiteSpace(NewName) Then Exit Sub
        If Me.Environment.ClassList.ContainsKey(NewName) Then
            Session.ShowMessage("A class named '" & NewName & "' already exists.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            GoTo TryAgain
        End If
        Dim NewClass As New VeltaNoClass(Me, NewName, False, False, False, "")
    End Sub

    Private Sub CreateTreeViewQuery(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim NewName As String = ""
TryAgain:
        NewName = Session.GetUserInput_OLD("Enter name for new treeview query:", NewName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        If String.IsNullOrWhiteSpace(NewName) Then Exit Sub
        ' Only this class's own explorer queries are checked, so a name used by an inherited query
        ' is accepted.
        If Me.SpecificClassQueries.ContainsKey(NewName) Then
            Session.ShowMessage("A treeview query named '" & NewName & "' already exists.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            GoTo TryAgain
        End If
        Dim NewQuery As New VeltaNoExplorerQuery(Me, NewName, "", "", "", False, "Show", "General", False, False, False, "", False, "")
    End Sub

    Private Sub CreatePropertyDefinition(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim NewName As String = ""
TryAgain:
        NewName = Session.GetUserInput_OLD("Enter name for new property definition:", NewName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        If String.IsNullOrWhiteSpace(NewName) Then Exit Sub
        ' The duplicate check strips spaces and looks only among this class's own definitions, so
        ' an inherited name is allowed and becomes an override.
        If Me.SpecificPropertyDefinitions.ContainsKey(NewName.Replace(" ", "")) Then
            Session.ShowMessage("A property definition named '" & NewName & "' already exists.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            GoTo TryAgain
        End If
        Dim NewPropertyDef As New VeltaNoPropertyDefinition(Me, NewName, False, "")
    End Sub

    Private Sub CreateCustomQuery(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim NewName As String = ""
TryAgain:
        NewName = Session.GetUserInput_OLD("Enter name for new custom query:", NewName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        If String.IsNullOrWhiteSpace(NewName) Then Exit Sub
        ' The duplicate check looks at this class's own custom queries, keyed by their Name as
        ' entered.
        If Me.SpecificCustomQueries.ContainsKey(NewName) Then
            Session.ShowMessage("A custom query named '" & NewName & "' already exists.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            GoTo TryAgain
        End If
        Dim NewQuery As New VeltaNoCustomQuery(Me, NewName, "", False)
    End Sub

    ''' <summary>
    ''' The user picks a class from the environment's "Work field class list" query. A class already
    ''' named by one of this class's own rules is refused with a message, while a rule inherited
    ''' from an ancestor does not block it.
    ''' </summary>
    Private Sub CreateCompositionRule(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim CurrentQuery As VeltaNoExplorerQuery = Me.Environment.ExplorerQueries(Nothing)("Work field class list")
        Dim SelectedData As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(Me.Environment, VeltaNoInterfaces.VeltaNoViewSetups.Classic, VeltaNoInterfaces.TreeViewSetups.SingleSelect, "", CurrentQuery, True, "", False, False, False, False)
        If SelectedData Is Nothing OrElse SelectedData.Count = 0 Then Exit Sub
        Dim CurrentClass As VeltaNoClass = TryCast(SelectedData(0), VeltaNoClass)
        If CurrentClass Is Nothing Then
            Exit Sub
        Else
            For Each CurrentChildObject As VeltaNoObject In Me.Children.List
                Dim CurrentCompositionRule As VeltaNoCompositionRule = TryCast(CurrentChildObject, VeltaNoCompositionRule)
                If Not CurrentCompositionRule Is Nothing AndAlso CurrentCompositionRule.ClassName = CurrentClass.Name Then
                    Session.ShowMessage("The selected class is already specified as a composition rule", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            Next
        End If
        Dim NewCompositionRule As New VeltaNoCompositionRule(Me, False, False, False)
        NewCompositionRule.ClassName = CurrentClass.Name
    End Sub

    Private Sub CreateTextTemplate(ByVal RibbonItem As VeltaNoRibbonItem)
        ' Creates a text template under this class with an empty name and no prompt.
        Dim NewTextTemplate As New VeltaNoTextTemplate(Me, "", "Text template")
    End Sub

    ''' <summary>
    ''' Returns the custom query with this name from this class or any ancestor, matching names
    ''' trimmed, upper-cased and without spaces. A new query is created on this class only when none
    ''' exists.
    ''' </summary>
    Public Function AddCustomQuery(ByVal Name As String, ByVal Query As String) As VeltaNoCustomQuery
        Dim Result As VeltaNoCustomQuery = Nothing
        Dim CustomQueryName As String = Name.Trim.ToUpper.Replace(" ", "")
        If Not Me.AllCustomQueries.ContainsKey(CustomQueryName) Then
            Result = New VeltaNoCustomQuery(Me, Name, Query, False)
        Else
            Result = CType(Me.AllCustomQueries(CustomQueryName), VeltaNoCustomQuery)
        End If
        Return Result
    End Function

    Public Function AddTextTemplate(ByVal Name As String) As VeltaNoTextTemplate
        Dim Result As VeltaNoTextTemplate = Nothing
        ' The name is looked up exactly in the sorted merged list, so an existing inherited
        ' template is returned rather than overridden.
        If Not Me.AllTextTemplates.ContainsKey(Name) Then
            Result = New VeltaNoTextTemplate(Me, Name, "Text template")
        Else
            Result = Me.AllTextTemplates(Name)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' True when the catalogue index property name is not blank and a property definition, local or
    ''' inherited, has that name, compared trimmed and case-insensitively. Not cached.
    ''' </summary>
    Public Function CatalogueIDPropertyExists() As Boolean
        If Me.CatalogueIndexPropertyName.Trim = "" Then Return (False)
        For Each CurrentPropertyDefinition As VeltaNoPropertyDefinition In Me.GetPropertyDefinitions
            If CurrentPropertyDefinition.Name.Trim.ToUpper = Me.CatalogueIndexPropertyName.Trim.ToUpper Then Return (True)
        Next
        Return (False)
    End Function

    ''' <summary>
    ''' Cached version of the same check for the work ID property. A blank name returns False before
    ''' the flag is set, so that case is checked again on each call.
    ''' </summary>
    Public Function WorkIDPropertyExists() As Boolean
        If Not _WorkIDPropertyExistsCashed Then
            _CashedWorkIDPropertyExists = False
            If Me.WorkIDPropertyName.Trim = "" Then _CashedWorkIDPropertyExists = False : Return (False)
            For Each CurrentPropertyDefinition As VeltaNoPropertyDefinition In Me.GetPropertyDefinitions
                If CurrentPropertyDefinition.Name.Trim.ToUpper = Me.WorkIDPropertyName.Trim.ToUpper Then _CashedWorkIDPropertyExists = True : Exit For
            Next
        End If
        Return (_CashedWorkIDPropertyExists)
    End Function

    ''' <summary>
    ''' Links this class to a numbering format, asking the user to pick one from the environment
    ''' when none is passed. Without Force, an existing link to a numbering format blocks the new
    ''' link. With Force, the link is made.
    ''' </summary>
    Public Sub SetNumberingFormat(Optional ByVal NumberingFormat As VeltaNoNumberingFormat = Nothing, Optional ByVal Force As Boolean = False)
        If NumberingFormat Is Nothing Then
            If Session.ActiveUI Is Nothing Then Exit Sub
            Dim CurrentQuery As VeltaNoExplorerQuery = Me.Environment.GetNativeQueryForObjet(Me.Environment, Nothing)("Numbering Formats")
            Dim SelectedData As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(Me.Environment, VeltaNoInterfaces.VeltaNoViewSetups.Classic, VeltaNoInterfaces.TreeViewSetups.SingleSelect, "", CurrentQuery, True, "", False, False, False, False)
            If SelectedData Is Nothing OrElse SelectedData.Count = 0 Then Exit Sub
            NumberingFormat = TryCast(SelectedData(0), VeltaNoNumberingFormat)
            If NumberingFormat Is Nothing Then Exit Sub
        End If
        Dim DoLinkWith As Boolean = True
        Dim CurrentNumberingFormat As VeltaNoNumberingFormat = Nothing
        ' Only the first existing "ProcessRenumberingWith" link is examined. A link to an object
        ' that is not a numbering format does not block a new link.
        Dim NumberingFormatlinks As List(Of VeltaNoObject) = Me.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "ProcessRenumberingWith")
        If NumberingFormatlinks.Count > 0 Then
            CurrentNumberingFormat = TryCast(NumberingFormatlinks(0), VeltaNoNumberingFormat)
            Select Case Force
                Case True : If CurrentNumberingFormat Is NumberingFormat Then DoLinkWith = True
                Case Else
                    Select Case CurrentNumberingFormat Is Nothing
                        Case True : DoLinkWith = True
                        Case False : DoLinkWith = False
                    End Select
            End Select
        End If
        If DoLinkWith = True Then Me.LinkWith(NumberingFormat, "ProcessRenumberingWith", Nothing, True)
        ' During class structure validation the library is left untouched. Otherwise, with Force
        ' set, the current library's class folder for this class takes the new format, but only
        ' when that folder already has one.
        If Me.Environment.ValidatingClassStructure = False Then
            Dim CurrentLibrary As VeltaNoLibrary = Session.CurrentLibrary
            If Not CurrentLibrary Is Nothing Then
                Dim CurrentLibraryFolder As VeltaNoLibraryClassFolder = CurrentLibrary.GetLibraryClassFolderForClass(Me, False)
                If Not CurrentLibraryFolder Is Nothing Then
                    If Not CurrentLibraryFolder.NumberingFormat Is Nothing Then
                        Select Case Force = True
                            Case True : CurrentLibraryFolder.NumberingFormat = NumberingFormat
                        End Select
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' True when SubPartClass is, or inherits from, the class named by any composition rule of this
    ''' class or its ancestors. Unlike AllowAsChild, DisallowAsChild is not consulted.
    ''' </summary>
    Public Function IsCompatibleForSubPart(ByVal SubPartClass As VeltaNoClass) As Boolean
        For Each CurrentCompositionRule As VeltaNoCompositionRule In Me.AllCompositionRules().List
            If SubPartClass.IsSubClassOf(CurrentCompositionRule.ClassName) = True Then Return (True)
        Next
        Return (False)
    End Function

    ''' <summary>
    ''' Any class is accepted as a paste target; other targets follow the base rules.
    ''' </summary>
    Public Overloads Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As VeltaNoObject.AllowAsChildStatuses
        Dim ProspectivePaste As VeltaNoClass = TryCast(ObjectToPasteOn, VeltaNoClass)
        Select Case Not ProspectivePaste Is Nothing
            Case True : Return (AllowAsChildStatuses.Allow)
        End Select
        Return MyBase.CanPasteOn(ObjectToPasteOn)
    End Function

    ''' <summary>
    ''' Makes sure classes loaded from older files have the hidden column-layout setting.
    ''' </summary>
    Public Overrides Sub Upgrade()
        MyBase.Upgrade()

        Dim TreeViewColumnOrderAndDisplaySetting As VeltaNoSetting = Me.AddSetting("TreeViewColumnOrderAndDisplay", VeltaNoSetting.Types.Text, "", False, False, False, False)
        TreeViewColumnOrderAndDisplaySetting.Displayed = False

        ' For environments that need these upgrades, classes under Work field classes get their
        ' column layout reset to the catalogue tools default.
        If Me.Environment.ShouldUpgrade("1.0.72") Then
            Select Case Me.IsSubClassOf("Work field classes", True)
                Case True : Me.SetTreeViewColumnOrderAndDisplay("Displayed Property Definitions", cstCatalogueToolsPropertyDefinitionsColumnDisplay)
            End Select
        End If

        If Me.Environment.ShouldUpgrade("1.0.81") Then
            Select Case Me.IsSubClassOf("Work field classes", True)
                Case True : Me.SetTreeViewColumnOrderAndDisplay("Displayed Property Definitions", cstCatalogueToolsPropertyDefinitionsColumnDisplay)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Reads the layout for ExplorerQueryName from this class's setting. When it yields blank, the
    ''' search moves to the parent class and repeats, and it returns "" after the top class. A class
    ''' with no such setting anywhere in its chain fails here, because the setting value is read
    ''' without a check.
    ''' </summary>
    Public Overrides Function GetTreeViewColumnOrderAndDisplay(ByVal ExplorerQueryName As String) As String
        Dim CurrentClass As VeltaNoClass = Me
        Dim Result As String = ""
ReadSetting:
        Dim CurrentSetting As VeltaNoSetting = CurrentClass.GetOverloadedSettingByName("TreeViewColumnOrderAndDisplay")
        Dim CurrentSettingValue As String = CurrentSetting.Value(True)
        Result = VeltaNoObject.GenericGetTreeViewColumnOrderAndDisplay(CurrentSettingValue, ExplorerQueryName)
        Select Case Result.Trim = ""
            Case True
                CurrentClass = CurrentClass.ParentClass
                If CurrentClass Is Nothing Then Return ("")
                GoTo ReadSetting
            Case Else : Return (Result)
        End Select
    End Function

    ''' <summary>
    ''' Writes only this class's own setting, which must exist.
    ''' GenericSetTreeViewColumnOrderAndDisplay stores the value for the given explorer query name
    ''' inside that setting.
    ''' </summary>
    Public Overrides Sub SetTreeViewColumnOrderAndDisplay(ByVal ExplorerQueryName As String, ByVal Value As String)
        Dim TreeViewColumnOrderAndDisplaySetting As VeltaNoSetting = Me.GetSettingByName("TreeViewColumnOrderAndDisplay")
        VeltaNoObject.GenericSetTreeViewColumnOrderAndDisplay(TreeViewColumnOrderAndDisplaySetting, ExplorerQueryName, Value)
    End Sub

    Public Overrides Function ReadObjectSnapShot(ByVal ObjectSnapShot As VeltaNoSnapShot, ByVal VeltaNoMagic As Boolean, Optional ByVal ForLoadOrCopy As Boolean = False, Optional ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, Optional ByVal ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot
        Return (MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection))
    End Function

    ''' <summary>
    ''' While the class structure is being validated, renaming is always allowed. Otherwise system
    ''' classes are refused with a message.
    ''' </summary>
    Public Function CanRename() As Boolean
        If Me.Environment.ValidatingClassStructure Then Return (True)
        If Me.IsSystem Then
            Session.ShowMessage("The class you are attempting to rename is a system class, thus can not be renamed.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return (False)
        End If
        Return (True)
    End Function

#Region "Function execution"

    ''' <summary>
    ''' Classes on the clipboard are handled specially. A copied class stops the paste with a
    ''' message. A cut class needs confirmation, and afterwards the undo stacks are cleared and the
    ''' environment is saved.
    ''' </summary>
    Public Overrides Function Paste(Optional ByVal WithOptions As Boolean = False, Optional ByVal InternalCopy As Boolean = False, Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing) As List(Of VeltaNoObject)
        Dim CurrentData As VeltaNoObject
        Dim EnvironmentSave As Boolean = False
        For Each CurrentData In Session.ClipBoard.CopiedObjets.CopiedSourceObjects
            If TypeOf CurrentData Is VeltaNoClass Then
                Select Case Session.ClipBoard.ForCut
                    Case True
                        ' Cancel aborts the whole paste before anything is pasted.
                        Select Case Session.ShowMessage("This operation can not be undone, and will trigger a save of the environment file.<br><br>Do you wish to continue?", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation)
                            Case DialogResult.Cancel : Return (Nothing)
                            Case Else : EnvironmentSave = True
                        End Select
                    Case Else
                        Session.ShowMessage("You cannot copy and paste classes.<br><br>Use the 'Create/Add' tab to create new classes.", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation)
                        Return (Nothing)
                End Select
            End If
        Next
        ' After the base paste, every descendant class with a catalogue asks it to rename its
        ' corresponding folder.
        Dim CreatedObjects As List(Of VeltaNoObject) = MyBase.Paste(WithOptions, InternalCopy, RaiseRefresh, GraphicalContext)
        'Rename the catalogue folders of the sub-classes
        For Each CurrentClassEntry In Me.SubClassList
            Dim CurrentClass As VeltaNoClass = CurrentClassEntry.Value
            If Not CurrentClass.Catalogue Is Nothing Then CurrentClass.Catalogue.RenameCorrespondingFolder()
        Next

        ' Undo stacks are cleared before the save, matching the warning that this paste cannot be
        ' undone.
        If EnvironmentSave Then
            Session.ResetUndoStacks()
            Me.Environment.Save()
        End If
        Return (CreatedObjects)
    End Function

    ''' <summary>
    ''' Replaces the identifier directly. GetOrCreateClass uses it to align an existing class with a
    ''' requested ObjectID.
    ''' </summary>
    Public Sub OverwriteObjectID(ByVal NewObjectID As String)
        Me._ObjectID = NewObjectID
    End Sub

#End Region

#End Region

#Region "Object represented"

#Region "Object deletion"

    ''' <summary>
    ''' Asks for confirmation only when requested, when a UI is active and when the delete is not
    ''' part of a cut; declining cancels. Otherwise the base deletion runs with the same arguments.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        Dim DeleteItem As Boolean = True
        If ConfirmationMessage AndAlso Not Session.ActiveUI Is Nothing AndAlso DeleteFromCutOperation = False Then
            If Not Session.ShowMessage("<p>Are you sure you wish to delete the class <strong>" & DisplayedLabel(False) & "</strong>.", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.Yes Then DeleteItem = False
        End If
        If DeleteItem Then MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
    End Sub

    Public Overrides Sub RaiseEvent_ObjectDeleted(ByVal ParentObject As VeltaNoObject)
        ' Environment caches are reset, without cascading, before the base deletion event is
        ' raised.
        Me.Environment.ResetCashedValues(False)
        MyBase.RaiseEvent_ObjectDeleted(ParentObject)
    End Sub

#End Region

    ''' <summary>
    ''' Searches all descendants by name, not only direct sub-classes. A found class has ObjectID
    ''' written onto it when a non-blank ID is given and differs. Otherwise a new class is created
    ''' directly under this one.
    ''' </summary>
    Public Function GetOrCreateClass(ByVal ClassName As String, Optional ByVal IsSystem As Boolean = False, Optional ByVal ObjectID As String = "") As VeltaNoClass
        Dim ListOfSubClasses As SortedList(Of String, VeltaNoClass) = Me.SubClassList()
        If ListOfSubClasses.ContainsKey(ClassName) Then
            If ObjectID.Trim <> "" Then
                Dim NewClass As VeltaNoClass = ListOfSubClasses(ClassName)
                If NewClass.ObjectID <> ObjectID Then NewClass.OverwriteObjectID(ObjectID)
                Return NewClass
            Else
                Return ListOfSubClasses(ClassName)
            End If
        End If
        Dim AddedClass As New VeltaNoClass(Me, ClassName, IsSystem, False, False, ObjectID)
        Return (AddedClass)
    End Function

    ''' <summary>
    ''' True only when at least two classes in the environment have this name, compared trimmed and
    ''' case-insensitively, and a message is shown on the second match. A single match is accepted,
    ''' which covers this class itself already carrying the new name when called after a rename.
    ''' </summary>
    Private Function NameAlreadyExist(ByVal Name As String) As Boolean
        Dim AlreadyExist As Boolean = False
        Dim AlreadyListedObjects As VeltaNoDictionary = Me.Environment.GetSubObjectsCollection(Me.Environment, Nothing, False, False, False)
        For Each CurrentData As VeltaNoBaseObject In AlreadyListedObjects.List
            Dim CurrentClass As VeltaNoClass = TryCast(CurrentData, VeltaNoClass)
            If Not CurrentClass Is Nothing AndAlso CurrentClass.Name.Trim.ToUpper = Name.Trim.ToUpper Then
                If AlreadyExist Then
                    Session.ShowMessage("A class named <strong>" & Name & "</strong> already exists.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return (True)
                End If
                AlreadyExist = True
            End If
        Next
        Return (False)
    End Function

#Region "Exporting/Importing options"

    ''' <summary>
    ''' Pakages VeltaNoClass objects for export.
    ''' </summary>
    ''' <param name="SourceObjectToPackage">The object that initially triggered the export.  This could be a elected class or library.</param>
    ''' <param name="PackagedObjects"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Package(ByVal SourceObjectToPackage As VeltaNoWorkObject, Optional ByVal PackagedObjects As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        ' Builds copies of this class, its ancestors and their settings in the packaging target,
        ' collecting them in PackagedObjects.
        If PackagedObjects Is Nothing Then PackagedObjects = New VeltaNoDictionary

        ' A class already in the collection, by ID, is returned at once, so shared ancestors are
        ' packaged once.
        If PackagedObjects.ContainsKey(Me.ID) Then Return (PackagedObjects)

        'First, verify it's parent is packaged, if not package it.
        Dim PackagedParent As VeltaNoObject = Nothing
        ' Ancestors are packaged first through recursion, and the packaged parent is looked up by
        ' the parent's ID. A class directly under the environment packages the environment and
        ' uses the first collected object as its parent.
        If Not Me.ParentClass Is Nothing Then
            PackagedObjects = Me.ParentClass.Package(SourceObjectToPackage, PackagedObjects)
            If PackagedObjects Is Nothing Then Return (Nothing)
            PackagedParent = TryCast(PackagedObjects(Me.ParentClass.ID), VeltaNoObject)
        ElseIf Me.Parent Is Me.Environment Then
            PackagedObjects = Me.Environment.Package(SourceObjectToPackage, PackagedObjects)
            PackagedParent = TryCast(PackagedObjects.List(0), VeltaNoObject)
        End If
        ' Without a packaged parent, or when creation fails below, the whole packaging returns
        ' Nothing.
        If PackagedParent Is Nothing Then Return (Nothing)
        ' The copy keeps Name, ReadOnly and ObjectID but is never marked as a system class.
        Dim PackagedClass As New VeltaNoClass(PackagedParent, Me.Name, False, Me.ReadOnly, False, Me.ObjectID)
        If PackagedClass Is Nothing OrElse PackagedClass.CreationError Then Return Nothing
        PackagedObjects.Add(PackagedClass, "")
        'Now add the secondary settings
        'First settings
        For Each CurrentChildObject As VeltaNoBaseObject In Me.Settings.List
            Dim CurrentSetting As VeltaNoSetting = CurrentChildObject
            ' Every setting of this class is added again on the copy with its type, value,
            ' read-only and displayed flags.
            Dim NewSetting As VeltaNoSetting = PackagedClass.AddSetting(CurrentSetting.Name, CurrentSetting.ValueType, CurrentSetting.Value(True), CurrentSetting.ReadOnly, True, CurrentSetting.Displayed, False)
            PackagedObjects.Add(NewSetting, "")
        Next
        'Next, the icon file, if it exists.
        Dim SourceIconFile As String = Me.Environment.IconsPath & System.IO.Path.DirectorySeparatorChar & Me.IconName
        ' The icon is copied only when its file exists in this environment's icon folder, and copy
        ' failures are ignored.
        If System.IO.File.Exists(SourceIconFile) Then
            Try
                Dim IconFileName As String = PackagedClass.Environment.CopyIconFileToEnvironment(SourceIconFile, True)
            Catch ex As Exception

            End Try
        End If
        'Next, the property definitions, which will be added if displayed in the catalogue, or system property definitions.
        For Each CurrentChildObject As VeltaNoBaseObject In Me.SpecificPropertyDefinitions.List
            Dim CurrentPropertyDefinition As VeltaNoPropertyDefinition = CurrentChildObject
            ' A property definition is cloned onto the copy when secondary settings are exported
            ' or when it is a system definition.
            If Me.ShouldExportSecondarySettings(SourceObjectToPackage) OrElse CurrentPropertyDefinition.IsSystem Then
                Dim ExportPropertyDef As VeltaNoPropertyDefinition = CurrentPropertyDefinition.GetClonedPropertyDefinition(PackagedClass)
            End If
        Next
        'Finally, the explorer queries and composition rules, which will only be added if appropriate.
        If Me.ShouldExportSecondarySettings(SourceObjectToPackage) Then
            ' Explorer queries and composition rules package themselves into the same collection.
            For Each CurrentChildObject As VeltaNoExplorerQuery In Me.SpecificClassQueries.Values
                CurrentChildObject.Package(SourceObjectToPackage, PackagedObjects)
            Next
            For Each CurrentChildObject As VeltaNoBaseObject In Me.SpecificCompositionRules.List
                Dim CurrentCompositionRule As VeltaNoCompositionRule = CurrentChildObject
                CurrentCompositionRule.Package(SourceObjectToPackage, PackagedObjects)
            Next
        End If
        Return (PackagedObjects)
    End Function

    ''' <summary>
    ''' Secondary settings are exported when this class is a Library class, when the source's class
    ''' is under Project or System, or when the source is an instance of this exact class. A source
    ''' with no class exports none.
    ''' </summary>
    Private Function ShouldExportSecondarySettings(ByVal SourceObjectToPackage As VeltaNoWorkObject) As Boolean
        If SourceObjectToPackage Is Nothing Then Return (False)
        If SourceObjectToPackage.Class Is Nothing Then Return (False)
        If Me.IsSubClassOf("Library") Then Return True
        If SourceObjectToPackage.Class.IsSubClassOf("Project") OrElse SourceObjectToPackage.Class.IsSubClassOf("System") Then Return (True)
        If SourceObjectToPackage.Class Is Me Then Return (True)
        Return (False)
    End Function

    ''' <summary>
    ''' Copies this class and its sub-classes into another environment. A class whose ID is already
    ''' there is reused, and only missing content is added to it. Otherwise the parent must already
    ''' exist there by ID. The new class then gets a unique name, this class's ObjectID, its
    ''' settings and its icon.
    ''' </summary>
    Public Function ImportToEnvironment(ByVal EnvironmentToImportInto As VeltaNoEnvironment, ByVal ImportedEnvironmentElements As VeltaNoDictionary) As VeltaNoDictionary
        ' Or evaluates both tests; either argument missing returns Nothing.
        If EnvironmentToImportInto Is Nothing Or ImportedEnvironmentElements Is Nothing Then Return (Nothing)
        Dim AlreadyVeltaNoBaseObjects As VeltaNoDictionary = EnvironmentToImportInto.GetSubObjectsCollection(EnvironmentToImportInto, Nothing, False, False, False)
        Dim NewClass As VeltaNoClass = Nothing
        If AlreadyVeltaNoBaseObjects.ContainsKey(Me.ID) Then
            NewClass = TryCast(AlreadyVeltaNoBaseObjects(Me.ID), VeltaNoClass)
            If NewClass Is Nothing Then Return (Nothing)
        Else
            ' The parent is found by ID among the target's objects. The sub-class recursion at the
            ' end makes sure parents are imported before their children.
            Dim ParentObject As VeltaNoObject = TryCast(AlreadyVeltaNoBaseObjects(Me.Parent.ID), VeltaNoObject)
            If ParentObject Is Nothing Then Return (Nothing)
            ' A clashing name gets a numbered suffix. The renamed class may be merged into the
            ' same-named class at the end.
            Dim ValidClassName As String = VeltaNoClass.GetValidClassNewClassName(EnvironmentToImportInto, Me.Name)
            NewClass = New VeltaNoClass(ParentObject, ValidClassName, False, False, False, Me.ObjectID)
            If NewClass Is Nothing OrElse NewClass.CreationError Then Return (Nothing)
            ImportedEnvironmentElements.Add(NewClass, "")
            'First add all secondary settings.
            For Each CurrentSetting As VeltaNoSetting In Me.Settings.List
                ' Only settings the new class lacks are added, so settings created by its
                ' constructor keep their values.
                If Not NewClass.Settings.ContainsKey(CurrentSetting.Name) Then
                    Dim NewSetting As VeltaNoSetting = NewClass.AddSetting(CurrentSetting.Name, CurrentSetting.ValueType, CurrentSetting.Value(True), CurrentSetting.ReadOnly, True, CurrentSetting.Displayed, False)
                    ImportedEnvironmentElements.Add(NewSetting, "")
                End If
            Next
            'Next, the icon file, if it exists.
            Dim SourceIconFile As String = Me.Environment.IconsPath & System.IO.Path.DirectorySeparatorChar & Me.IconName
            If System.IO.File.Exists(SourceIconFile) Then
                Try
                    Dim IconFileName As String = NewClass.Environment.CopyIconFileToEnvironment(SourceIconFile, True)
                Catch ex As Exception

                End Try
            End If
        End If
        If NewClass Is Nothing Then Return (Nothing)
        'Now import property definitions
        For Each CurrentPropertyDefinition As VeltaNoPropertyDefinition In Me.SpecificPropertyDefinitions.List
            ' Each local definition missing from the new class's own definitions by CleanName is
            ' added with its type, default, system flag and ObjectID, and then receives its list
            ' type and raw list.
            If Not NewClass.SpecificPropertyDefinitions.ContainsKey(CurrentPropertyDefinition.CleanName) Then
                Dim NewPropertyDefinition As VeltaNoPropertyDefinition = NewClass.AddPropertyDefinition(CurrentPropertyDefinition.Name, CurrentPropertyDefinition.PropertyType, CurrentPropertyDefinition.PropertyDefaultValue(False), CurrentPropertyDefinition.IsSystem, False, True, CurrentPropertyDefinition.ObjectID)
                If Not NewPropertyDefinition Is Nothing Then
                    NewPropertyDefinition.ListType = CurrentPropertyDefinition.ListType
                    NewPropertyDefinition.RawList(True) = CurrentPropertyDefinition.RawList(False)
                    ' A definition that already existed in the target, by ID, is not listed as
                    ' imported.
                    If Not AlreadyVeltaNoBaseObjects.ContainsKey(NewPropertyDefinition.ID) Then ImportedEnvironmentElements.Add(NewPropertyDefinition, "")
                End If
            End If
        Next
        'Next, we import the explorer queries, custom queries and composition rules, but only the ones non-existant in the new system.
        For Each CurrentQuery As VeltaNoExplorerQuery In Me.SpecificClassQueries.Values
            ' Only queries whose name is not in the target's explorer query list are added. Each
            ' is added as non-system and not read-only, and keeps its Hidden flag and icon file.
            If Not NewClass.ExplorerQueries(Nothing).ContainsKey(CurrentQuery.Name) Then
                Dim NewQuery As VeltaNoExplorerQuery = NewClass.AddExplorerQuery(CurrentQuery.Name, CurrentQuery.Query, CurrentQuery.Description, CurrentQuery.IconName, CurrentQuery.ShowAsGrid, CurrentQuery.RibbonTab, CurrentQuery.RibbonTabSection, False, False, CurrentQuery.SecondaryQueryName, "")
                NewQuery.Hidden = CurrentQuery.Hidden
                If Not AlreadyVeltaNoBaseObjects.ContainsKey(NewQuery.ID) Then ImportedEnvironmentElements.Add(NewQuery, "")
                Dim SourceIconFile As String = Me.Environment.IconsPath & System.IO.Path.DirectorySeparatorChar & CurrentQuery.IconName
                If System.IO.File.Exists(SourceIconFile) Then
                    Try
                        Dim IconFileName As String = NewClass.Environment.CopyIconFileToEnvironment(SourceIconFile, True)
                    Catch ex As Exception

                    End Try
                End If
            End If
        Next
        For Each CurrentCompositionRuleBaseObject As VeltaNoCompositionRule In Me.SpecificCompositionRules.List
            ' Missing composition rules are recreated with the source rule's icon, editor query
            ' and Hidden flag, and the icon file is copied when present.
            If Not NewClass.SpecificCompositionRules.ContainsKey(CurrentCompositionRuleBaseObject.ClassName) Then
                Dim NewCompositionRule As VeltaNoCompositionRule = NewClass.GetOrCreateCompositionRule(CurrentCompositionRuleBaseObject.ClassName, False, CurrentCompositionRuleBaseObject.AllowUserCreate)
                NewCompositionRule.GetSettingByName("Icon").Value(True) = CurrentCompositionRuleBaseObject.IconName
                NewCompositionRule.GetSettingByName("Editor query").Value(True) = CurrentCompositionRuleBaseObject.GetSettingByName("Editor query").Value(True)
                NewCompositionRule.Hidden = CurrentCompositionRuleBaseObject.Hidden
                ImportedEnvironmentElements.Add(NewCompositionRule, "")
                Dim SourceIconFile As String = Me.Environment.IconsPath & System.IO.Path.DirectorySeparatorChar & CurrentCompositionRuleBaseObject.IconName
                If System.IO.File.Exists(SourceIconFile) Then
                    Try
                        Dim IconFileName As String = NewClass.Environment.CopyIconFileToEnvironment(SourceIconFile, True)
                    Catch ex As Exception

                    End Try
                End If
            End If
        Next
        'Next, Custom queries
        For Each CurrentCustomQuery As VeltaNoCustomQuery In Me.SpecificCustomQueries.List
            ' Custom queries missing by name are rebuilt setting by setting. A failed creation
            ' ends the whole import here and returns the elements gathered so far, skipping the
            ' later steps and the sub-classes.
            If Not NewClass.SpecificCustomQueries.ContainsKey(CurrentCustomQuery.Name) Then
                Dim NewCustomQuery As New VeltaNoCustomQuery(NewClass, False, Me.ReadOnly, False)
                If NewCustomQuery Is Nothing OrElse NewCustomQuery.CreationError Then Return (ImportedEnvironmentElements)
                ImportedEnvironmentElements.Add(NewCustomQuery, "")
                For Each CurrentSetting As VeltaNoSetting In CurrentCustomQuery.Settings.List
                    Dim NewSetting As VeltaNoSetting = NewCustomQuery.AddSetting(CurrentSetting.Name, CurrentSetting.ValueType, CurrentSetting.Value(True), CurrentSetting.ReadOnly, True, CurrentSetting.Displayed, False)
                    ImportedEnvironmentElements.Add(NewSetting, "")
                Next
                Dim SourceIconFile As String = Me.Environment.IconsPath & System.IO.Path.DirectorySeparatorChar & NewCustomQuery.IconName
                If System.IO.File.Exists(SourceIconFile) Then
                    Try
                        Dim IconFileName As String = NewClass.Environment.CopyIconFileToEnvironment(SourceIconFile, True)
                    Catch ex As Exception

                    End Try
                End If
            End If
        Next
        'Finally, the catalogue files.
        If Not Me.IsSubClassOf("Library") Then
            ' Catalogue files are copied only for classes outside Library whose catalogue folder
            ' exists. The target catalogue's loaded content is reset afterwards so it reads the
            ' new files.
            If System.IO.Directory.Exists(Me.Catalogue.Path) Then
                Dim AllSourceCatalogueFiles() As String = System.IO.Directory.GetFiles(Me.Catalogue.Path)
                For Each SourceCatalogueFile As String In AllSourceCatalogueFiles
                    ' Each file keeps its base name but takes cstVeltaNoFileExtension. A
                    ' destination file that already exists is never overwritten, so the target's
                    ' catalogue entries win.
                    Dim DestinationFile As String = NewClass.Catalogue.Path & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileNameWithoutExtension(SourceCatalogueFile) & cstVeltaNoFileExtension
                    If Not System.IO.File.Exists(DestinationFile) Then
                        Try
                            ' The folder is created before each copy; CreateDirectory does nothing
                            ' when the folder already exists.
                            System.IO.Directory.CreateDirectory(NewClass.Catalogue.Path)
                            System.IO.File.Copy(SourceCatalogueFile, DestinationFile, True)
                        Catch ex As Exception
                            ' A failed copy reports the file and the error, then the loop
                            ' continues with the next file.
                            Session.ShowMessage("The file <strong>" & SourceCatalogueFile & "</strong> could not get imported into your environment." & _
                                                "<br><br>Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                Next
                NewClass.Catalogue.ResetContentLoaded()
            End If
        End If
        'Finally, we redo the process for all sub-classes.
        For Each CurrentClass As VeltaNoClass In Me.SubClasses.List
            ' Each sub-class imports into the same environment and collection and finds this class
            ' there by ID as its parent.
            CurrentClass.ImportToEnvironment(EnvironmentToImportInto, ImportedEnvironmentElements)
        Next
        ' The names differ when a suffix was added, or when a class reused by ID has another name.
        ' A target class bearing this class's name, if any, then absorbs the imported class
        ' through MergeClass without messages.
        If NewClass.Name.Trim.ToUpper <> Me.Name.Trim.ToUpper Then
            Dim ExistingClass As VeltaNoClass = NewClass.Environment.GetClassByName(Me.Name)
            If Not ExistingClass Is Nothing Then ExistingClass.MergeClass(NewClass, False)
        End If
        Return (ImportedEnvironmentElements)
    End Function

    ''' <summary>
    ''' Returns a potential non-existant class name, based on the name submitted, by adding an integer in brakets to it, incrementing until it is unique.
    ''' </summary>
    ''' <param name="Environment"></param>
    ''' <param name="RootName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetValidClassNewClassName(ByVal Environment As VeltaNoEnvironment, ByVal RootName As String) As String
        ' Example: if "Motor" and "Motor (1)" exist, the result is "Motor (2)". An unused RootName
        ' is returned unchanged. The loop ends only when a free name is found.
        Dim Result As String = RootName
        Dim ExistingClass As VeltaNoClass = Environment.GetClassByName(Result)
        If ExistingClass Is Nothing Then
            Return (Result)
        Else
            Dim IterationCount As Integer = 1
            While True
                Result = RootName & " (" & IterationCount.ToString & ")"
                ExistingClass = Environment.GetClassByName(Result)
                If ExistingClass Is Nothing Then Return (Result)
                IterationCount += 1
            End While
        End If
        Return (Result)
    End Function

#End Region

    ''' <summary>
    ''' Updates or inserts a documentation entry. An existing entry with the same query text,
    ''' compared trimmed and case-insensitively, gets the new result type and description. Otherwise
    ''' a new documentation child is created.
    ''' </summary>
    Public Sub CreateQueryDocumentation(ByVal Query As String, ByVal ResultType As VeltaNoQueryDocumentation.ResultTypes, ByVal Description As String)
        For Each CurrentQueryDoc As VeltaNoQueryDocumentation In Me.ChildrenQueryDocumentations.List
            If CurrentQueryDoc.Query.Trim.ToUpper = Query.Trim.ToUpper Then
                CurrentQueryDoc.ResultType = ResultType
                CurrentQueryDoc.Description = Description
                Exit Sub
            End If
        Next
        Dim NewQueryDocumentation As New VeltaNoQueryDocumentation(Me, Query, ResultType, Description, False)
    End Sub

    ''' <summary>
    ''' Seeds query documentation for built-in classes, chosen by this class's name compared trimmed
    ''' and case-insensitively; other names get nothing. A query already listed in
    ''' ChildrenQueryDocumentations is updated rather than added.
    ''' </summary>
    Public Sub UpdateQueryDocumentations()
        Select Case Me.Name.Trim.ToUpper
            ' Entries on Root class reach its sub-classes through GetAllQueryDocumentations, where
            ' a nearer class's entry for the same query takes precedence.
            Case "Root class".ToUpper
                CreateQueryDocumentation("GetParent", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the parent owner object.")
                CreateQueryDocumentation("GetEnvironment", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the environment object associated to the object.")
                CreateQueryDocumentation("GetSession", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Return the current VeltaNo session object.")
                CreateQueryDocumentation("GetLinkedObjects", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Return objects in direct association to this one.")
                CreateQueryDocumentation("GetRootObject", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the top most object from the current data structure hierarchy, meaning the top most object directly under the VeltaNo session.")
                CreateQueryDocumentation("GetRevisions", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of all existing revisions for the object.")
                CreateQueryDocumentation("CurrentRevision", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the object's current revision.")
                CreateQueryDocumentation("DisplayedLabel", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the reference ID of the object, exactly as it is displayed when the object is listed in the tree view.")
                CreateQueryDocumentation("IF", VeltaNoQueryDocumentation.ResultTypes.ListOfObjectsANDTextValue, _
                                         "Allows for branching ability using query.  Depending on the value of a an expression supplied by the 'Test' parameter, one query will be executed if the test is TRUE, and a different one if the test is FALSE." & vbNewLine & vbNewLine & _
                                         "NOTE: The result type corresponding to the final executed version.")
                CreateQueryDocumentation("Today", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns today's date, formated in the standard date format corresponding to your geographical location.")
                CreateQueryDocumentation("GetNumberedItem", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Used solely in a numbering format value query." & vbNewLine & "Returns the object currently being numbered.")
                CreateQueryDocumentation("GetClass", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the class object associated to the object.")
                CreateQueryDocumentation("GetWorkObjects", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns all children objects of an object.")
                CreateQueryDocumentation("GetAllWorkObjects", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns all childrenobjects, grand children objects (and so on...) of an object.")
                CreateQueryDocumentation("LocatedIn", VeltaNoQueryDocumentation.ResultTypes.ListOfObjectsANDTextValue, _
                                         "Returns the location (and location displayed label) the current object is located in.")
                CreateQueryDocumentation("GetNets", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the net(s) associated to the current object.")
                CreateQueryDocumentation("GetWorkBlocks", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the workblocks (graphical symbols) associated to the current object.")
                CreateQueryDocumentation("GetConnectionPorts", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connection ports which belong to the current object.")
                CreateQueryDocumentation("GetUsedParts", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns a list of parts used in the current project/system.")
                CreateQueryDocumentation("GetQuantity", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the quantity value of a given part.  (The sum of all occurance of the same part number in the project/system.)" & vbNewLine & vbNewLine & _
                                         "NOTE: For items for which their quantity property is a measurement (rails, wire ducts, cables,...), the quantity tallies the total length used.")
                CreateQueryDocumentation("GetCatalogueIDValue", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the catalogue ID value ('Part number' in most cases.) of the object.")
                CreateQueryDocumentation("GetWorkIDValue", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the work ID value ('Tag' in most cases.) of the object.")
                CreateQueryDocumentation("GetOptions", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the options associated to the object.")
                CreateQueryDocumentation("GetAllTerminalStrips", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns all existing terminal strip in the current project.")
                CreateQueryDocumentation("GetPartsList", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                          "Returns the list of all element that can carry a part number.")
                CreateQueryDocumentation("GetOrderNumber", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the last order number that was assigned to the WorkID of an object the last time it was renumbered.")
                CreateQueryDocumentation("GetFoldersAndSheets", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns folders and sheets which are direct children of a project/System.")
                CreateQueryDocumentation("GetAllSheets", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns all sheets of a project/system, including ones belonging to folders/sub-systems.")
                CreateQueryDocumentation("GetFolders", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns all sheets of a project/system, including ones belonging to folders/sub-systems.")
                CreateQueryDocumentation("GetFolders", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns all sheets of a project/system, including ones belonging to folders/sub-systems.")
                CreateQueryDocumentation("GetSingleWires", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns all single wires of a project/system.")


            Case "Connection point group".ToUpper
                CreateQueryDocumentation("GetConnectionPortGroup", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns associated connection port group.")

            Case "Connection port".ToUpper
                CreateQueryDocumentation("GroupedIn", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the connection port group associated to the connection port if there is one.")
                CreateQueryDocumentation("GetNet", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the Net associated to connections connected to the connection port." & vbNewLine & vbNewLine & _
                                         "NOTE: If the connection port is associated to a 'Flow through' connection port group, the query will return the next connected to any other connection port associated to that same connection port group.")
                CreateQueryDocumentation("GetLabeledParent", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the first parent/grand-parent that has a WorkID property defined." & vbNewLine & vbNewLine & _
                                         "NOTE: If the connection port is associated to a 'Flow through' connection port group, the query will return the next connected to any other connection port associated to that same connection port group.")
                CreateQueryDocumentation("GetConnectionPoint", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns associated connection point if there is one.")
                CreateQueryDocumentation("GetConnectedThroughWires", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connection ports connected to this one through a wire.")

            Case "Connection port group".ToUpper
                CreateQueryDocumentation("GetGroupedPorts", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the connection ports  associated to this connection port group.")
                CreateQueryDocumentation("GetTypeClass", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the Connection point group class that defined the 'Type' of the connection port group.")
                CreateQueryDocumentation("GetDisplayedType", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the 'Type' value to be displayed, taking into consideration if the current library is using IEEE or IEC symbol standard." & vbNewLine & vbNewLine & _
                                         "'(Left)' and '(Right)' used for channels in IEEE are converted to '(Bottom)' and '(Top)' in IEC.")

            Case "Graphical Element".ToUpper
                CreateQueryDocumentation("GetSheetPosition", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the textual information corresponding to the object's position on the sheet, formated according to the 'Cross-reference format' property of the sheet's title block.")

            Case "Connection Point".ToUpper
                CreateQueryDocumentation("GetConnections", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connections connected to the connection point." & vbNewLine & vbNewLine & _
                                         "Note: The list will comprise connections having one of their extremities overlapping the connection point.")
                CreateQueryDocumentation("GetConnectionPort", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the connection port associated to the connection point if there is one.")
                CreateQueryDocumentation("GetTexts", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns texts objects belonging to the connection point." & vbNewLine & vbNewLine & _
                                         "Note: 'GetTexts' is a shortcut to the equivalent query 'GetworkObjects(Class:Text)'.")
                CreateQueryDocumentation("GetNetBranches", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns Net branches associated to connections connections connected to the connection point.")
                CreateQueryDocumentation("GetWorkBlocksConnectedOnPoint", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns work blocks having one of their connection points overlapping this connection point.")
                CreateQueryDocumentation("GetOpposedConnectionPoint", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the connection point on the otherside of the block, aligned with the connection connected to that connection point.")

            Case "Graphical Object".ToUpper
                CreateQueryDocumentation("GetPosition", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the first construction point of the graphical object, which correpsonds to the 'Position' construction point." & vbNewLine & vbNewLine & _
                                         "Note: The return object for some graphical objects, such as connections, will be a 'connection point', which is a specialised construction point.")
                CreateQueryDocumentation("GetSheetNumber", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the sheet number of the sheet where the graphical object is inserted.")
                CreateQueryDocumentation("GetRowNumber", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the row number of the sheet row where the graphical object is inserted." & vbNewLine & vbNewLine & _
                                         "NOTE: The sheet must contain a title block for the row value to be evaluated.")
                CreateQueryDocumentation("GetColumnNumber", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the column number of the sheet column where the graphical object is inserted." & vbNewLine & vbNewLine & _
                                         "NOTE: The sheet must contain a title block for the column value to be evaluated.")

            Case "Library".ToUpper
                CreateQueryDocumentation("GetFolders", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of library folders the library has.")
                CreateQueryDocumentation("GetClassFolders", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of library Class folders the library has.")

            Case "Library Class Folder".ToUpper
                CreateQueryDocumentation("GetGraphicalBlocks", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of graphical blocks associated to the library class folder.")
                CreateQueryDocumentation("GetGraphicalBlocks", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of graphical blocks associated to the library class folder.")

            Case "PLC".ToUpper
                CreateQueryDocumentation("GetAllIOs", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of all IO channels from the PLC, including IOs belonging to PLC modules.")
                CreateQueryDocumentation("GetModules", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of all PLC modules from the PLC.")

            Case "Terminal Strip".ToUpper
                CreateQueryDocumentation("GetSideALabel", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the value defined in the 'Side A label' property.")
                CreateQueryDocumentation("GetSideBLabel", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the value defined in the 'Side B label' property.")
                CreateQueryDocumentation("GetJunctions", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of all junctions that belong to the terminal strip.  This included all junctions belonging to all terminals of the terminal strip.")

            Case "Net branch".ToUpper
                CreateQueryDocumentation("GetAssociatedConnections", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connections associated to the Net branch.")

            Case "PLC Module".ToUpper
                CreateQueryDocumentation("GetConnectionPortsPerChannels", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connection ports sorted by which channels they belong to.")

            Case "Terminal".ToUpper
                CreateQueryDocumentation("GetJunctions", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns all junctions belonging to the terminal.")
                CreateQueryDocumentation("GetTerminalIndex", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the position of the terminal within the list of terminals belonging to the same terminal strip.  (First position being '1'.)")
                CreateQueryDocumentation("IsFused", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns 'TRUE' if the terminal has a fuse definded as an accessory, and 'FALSE' if not.")

            Case "Location".ToUpper
                CreateQueryDocumentation("GetTerminalStrips", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of terminal strips that belong to the location.")
                CreateQueryDocumentation("GetElementsWithNoLayout", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of elements assigned to that location but that do not carry a layout view.")
                CreateQueryDocumentation("GetLocatedElements", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of elements assigned to that location.")

            Case "Cable".ToUpper
                CreateQueryDocumentation("GetWires", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of wires belonging to the cable.")

            Case "Terminal junction".ToUpper
                CreateQueryDocumentation("GetSideAPort", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the connection port corresponding to 'Side A'.")
                CreateQueryDocumentation("GetSideBPort", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the connection port corresponding to 'Side B'.")
                CreateQueryDocumentation("GetBridgedWith", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of terminal junctions bridged with this one." & vbNewLine & vbNewLine & _
                                         "NOTE: The list excludes this terminal junction.")
                CreateQueryDocumentation("GetJunctionIndex", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the junction index/value." & vbNewLine & vbNewLine & _
                                         "NOTE: For single level terminals, the junction index is the same as the terminal index.  But for stacked terminals, the junction index will be either '(T)' fot top, '(M)' for middle and '(B)' for bottom.")
                CreateQueryDocumentation("GetAvailableSideA", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connection ports belonging to other elements, although connected to the same net, that could get wired to the Side A connection port.")
                CreateQueryDocumentation("GetAvailableSideB", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connection ports belonging to other elements, although connected to the same net, that could get wired to the Side B connection port.")
                CreateQueryDocumentation("GetSideAConnectedTo", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connection ports belonging to other elements that are wired to the Side A connection port.")
                CreateQueryDocumentation("GetSideBConnectedTo", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connection ports belonging to other elements that are wired to the Side B connection port.")
                CreateQueryDocumentation("GetTerminalStrip", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the terminal strip the terminal junction belongs to.")
                CreateQueryDocumentation("GetNets", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of Nets connected to the terminal junction.")
                CreateQueryDocumentation("GetConnectedNetForSideA", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the Net connected to the Side A port of the terminal junction.")
                CreateQueryDocumentation("GetConnectedNetForSideB", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the Net connected to the Side B port of the terminal junction.")
                CreateQueryDocumentation("GetLabelForSideA", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the value of the 'Label' property of the Side A connection port.")
                CreateQueryDocumentation("GetLabelForSideB", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the value of the 'Label' property of the Side B connection port.")

            Case "I-O".ToUpper
                CreateQueryDocumentation("GetParentModule", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the PLC module the I-O channel belongs to.")
                CreateQueryDocumentation("GetPrefix", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the numbering prefix defined in the class corresponding to the 'PLC IO' sub-class associated to the 'Type' property of the IO channel.")
                CreateQueryDocumentation("GetConnectedElements", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of elements connected to this IO." & vbNewLine & vbNewLine & _
                                         "NOTE: The 'FlowThrough' parameter (set to 'TRUE' or 'FALSE').  If set to 'False', the query process will stop at the first element it finds.  If set to 'TRUE', the query process will search beyond flow through elements, such as connector pins and terminals.")
                CreateQueryDocumentation("GetThroughTerminalStrip", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of terminal strips the signal associated to this IO channel goes through.")

            Case "Layout block".ToUpper
                CreateQueryDocumentation("GetElementsToLayout", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of elements that need to be layed-out on this particular layout block." & vbNewLine & vbNewLine & _
                                         "NOTE: The list exclude elements that are already layed-out.  It will comprises any sub-element carrying a layout view itself.  When the layout block belongs to a location, the list will also comprise elements located in that location, or any sub-location.")
                CreateQueryDocumentation("GetExtrernalElements", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Works in the case the layout block belongs to a location.  Returns the list of elements not yet layed-out, and that are assigne to a different location.")
                CreateQueryDocumentation("GetParentWorkObject", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the parent work object the layout block belongs to.")
                CreateQueryDocumentation("GetRails", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the rails inserted on that layout block.")
                CreateQueryDocumentation("GetWireDucts", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the wire ducts inserted on that layout block.")

            Case "Connection".ToUpper
                CreateQueryDocumentation("GetNet", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the Net associated to the connection.")
                CreateQueryDocumentation("GetNetBranches", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of Net branches associated to the connection.")
                CreateQueryDocumentation("GetConnectedElements", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connection ports connected to either extremity of the connection.")
                CreateQueryDocumentation("GetDisplayedNumber", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the text value displayed on the connection.")
                CreateQueryDocumentation("GetAssociatedWires", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of cable wires associated to the connection.")

            Case "OPR".ToUpper
                CreateQueryDocumentation("GetNet", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the Net associated to the connection connected on the OPR.")
                CreateQueryDocumentation("GetLinkedOPRs", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns all OPRs linked to this one.")

            Case "List block".ToUpper
                CreateQueryDocumentation("GetColumns", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of columns defined for that list block.")

            Case "Graphical terminal junction".ToUpper
                CreateQueryDocumentation("GetRepresentedTerminalInfo", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the information about the specific terminal junction the graphical terminal junction represents.")

            Case "Dimension".ToUpper
                CreateQueryDocumentation("GetMeasuredLength", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns text value corresponding to the dimension's measurement.")

            Case "Work block".ToUpper
                CreateQueryDocumentation("GetWorkObject", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the work object the work block represents.")
                CreateQueryDocumentation("GetConnectionPoints", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connection points that belong to the work block.")
                CreateQueryDocumentation("GetRepresentationIndex", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the index of the block in the list of work blocks that represent a same work object.  This is useful in the case of showing values such as '(1 of 3)', '(2 of 3)', etc." & vbNewLine & vbNewLine & _
                                         "NOTE: The first element starts at '1'.")

            Case "Association block".ToUpper
                CreateQueryDocumentation("GetWorkObject", VeltaNoQueryDocumentation.ResultTypes.TextValue, _
                                         "Returns the work object represented by the association block.")
                CreateQueryDocumentation("GetWorkObjectClass", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the work object class defined by the 'Work object class' property of the association block.")

            Case "Sheet".ToUpper
                CreateQueryDocumentation("GetParentFolder", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the folder to which the sheet belongs to.")
                CreateQueryDocumentation("GetPreviousSheet", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the sheet positioned before this one in the list of sheets.")
                CreateQueryDocumentation("GetNextSheet", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the sheet positioned after this one in the list of sheets.")

            Case "Connector pin".ToUpper
                CreateQueryDocumentation("GetConnectedWire", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the cable wires connected to the connector pin.")

            Case "Single wire".ToUpper
                CreateQueryDocumentation("GetConnectedPorts", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connection ports belonging to connected elementes located at each end of the wire.")
                CreateQueryDocumentation("GetSourceConnectedPort", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the connected port belonging to the source connected element connected by the wire.")
                CreateQueryDocumentation("GetDestinationConnectedPort", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the connected port belonging to the destination connected element connected by the wire.")

            Case "Option".ToUpper
                CreateQueryDocumentation("GetSubOptions", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns list of sub-options belonging to that option.")

            Case "Net".ToUpper
                CreateQueryDocumentation("GetConnectedPorts", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connection ports belonging to connected elementes, which all share this Net.")
                CreateQueryDocumentation("GetFirstConnection", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the first connection in the project associated to that Net.")
                CreateQueryDocumentation("GetConnectedTerminals", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of terminals which all share that Net.")
                CreateQueryDocumentation("GetNetBranches", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of Net branches belonging to the Net.")


            Case "GetSource".ToUpper
                CreateQueryDocumentation("GetSource", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the connected port belonging to the source connected element connected by the wire.")
                CreateQueryDocumentation("GetDestination", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the connected port belonging to the destination connected element connected by the wire.")
                CreateQueryDocumentation("GetCable", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the cable the wire belongs to.")
                CreateQueryDocumentation("GetNet", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the Net associated to the wire.")
                CreateQueryDocumentation("GetAssociatedConnections", VeltaNoQueryDocumentation.ResultTypes.ListOfObjects, _
                                         "Returns the list of connections associated to the wire.")
        End Select


    End Sub

    ''' <summary>
    ''' Absorbs ClassToMerge into this class. ID correspondences map its object IDs to this class's,
    ''' missing property definitions are copied over, its catalogue is merged into this one, and it
    ''' is deleted. With no class given, the user picks one, but only when messages are on and a UI
    ''' is active.
    ''' </summary>
    Public Sub MergeClass(Optional ByVal ClassToMerge As VeltaNoClass = Nothing, Optional ByVal DisplayMessages As Boolean = True)
        If ClassToMerge Is Nothing Then
            If Not DisplayMessages Then Exit Sub
            If Session.ActiveUI Is Nothing Then Exit Sub
TryAgain:
            Dim CurretnExplorerQuery As VeltaNoExplorerQuery = Me.Environment.ExplorerQueries(Nothing)("ClassList")
            Dim SelectedData As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(Me.Environment, VeltaNoInterfaces.VeltaNoViewSetups.Classic, VeltaNoInterfaces.TreeViewSetups.SingleSelect, "", CurretnExplorerQuery, True, "", False, False, False, False)
            ' Cancelling the picker exits; selecting something other than a class shows a message
            ' and reopens the picker.
            If SelectedData Is Nothing OrElse SelectedData.Count = 0 Then Exit Sub
            ClassToMerge = TryCast(SelectedData(0), VeltaNoClass)
            If ClassToMerge Is Nothing Then
                Session.ShowMessage("You must select a Class object.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                GoTo TryAgain
            End If
        End If
        ' System classes are refused. With messages on, the user must also confirm, because the
        ' merge cannot be undone.
        If ClassToMerge.IsSystem Then
            If DisplayMessages Then Session.ShowMessage("The class <Strong>" & ClassToMerge.Name & "</Strong> is a system object." & vbNewLine & vbNewLine & _
                           "This class can't be merged with another one.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        Else
            If DisplayMessages Then
                If Not Session.ShowMessage("This operation cannot be undone." & vbNewLine & vbNewLine & _
                            "Do you wish to continue?", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then Exit Sub
            End If
        End If
        ' Both classes must have a catalogue ID property, and ClassToMerge must have no
        ' sub-classes. Each failed check exits, with a message only when DisplayMessages is set.
        If Not Me.CatalogueIDPropertyExists OrElse Not ClassToMerge.CatalogueIDPropertyExists Then
            If DisplayMessages Then Session.ShowMessage("You can only merge classes that can have catalogue files associated to them.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        If ClassToMerge.SubClasses.Count > 0 Then
            If DisplayMessages Then Session.ShowMessage("You can only merge classes that has sub-classes.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' Registers with the environment a correspondence from ClassToMerge's ObjectID to this
        ' class's ObjectID.
        Me.Environment.AddIDCorrespondency(ClassToMerge.ObjectID, Me.ObjectID)
        'Re-create missing property definitions.
        For Each CurrentData As VeltaNoBaseObject In ClassToMerge.SpecificPropertyDefinitions.List
            Dim CurrentPropertyDefinition As VeltaNoPropertyDefinition = CurrentData
            ' A definition already present here by CleanName is only mapped. A missing one is
            ' copied through the clipboard, pasted onto this class, and then mapped to the new
            ' definition found again by CleanName.
            If Me.SpecificPropertyDefinitions.ContainsKey(CurrentPropertyDefinition.CleanName) Then
                Dim ExistingPropertyDefinition As VeltaNoPropertyDefinition = TryCast(Me.SpecificPropertyDefinitions(CurrentPropertyDefinition.CleanName), VeltaNoPropertyDefinition)
                If Not ExistingPropertyDefinition Is Nothing Then
                    Me.Environment.AddIDCorrespondency(CurrentPropertyDefinition.ObjectID, ExistingPropertyDefinition.ObjectID)
                End If
            Else
                'Create new property definition.
                Session.ClipBoard.Clear()
                CurrentPropertyDefinition.Copy(False, False)
                Me.Paste(False, False, True, Nothing)
                Me.Environment.AddIDCorrespondency(CurrentPropertyDefinition.ObjectID, Me.SpecificPropertyDefinitions(CurrentPropertyDefinition.CleanName).ObjectID)
            End If
        Next
        'Merge the catalogue of the merged class into this one.
        Me.Catalogue.MergeWithClassCatalogue(ClassToMerge.Catalogue, True)
        'Delete the merged class
        ClassToMerge.DeleteObject(True, False, False, False)
        ' Clearing the clipboard afterwards drops the last copied definition. The environment is
        ' then saved only when messages are on.
        Session.ClipBoard.Clear()
        'Save
        If DisplayMessages Then Me.Environment.Save()
    End Sub

#End Region

End Class
