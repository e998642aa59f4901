''' <summary>
''' Setting-backed rule on a class for creating a ClassName item from the ribbon. Boolean settings
''' hold cstVeltaNoTRUE or cstVeltaNoFALSE, and any other text reads as False.
''' </summary>
Public Class VeltaNoCompositionRule
    Inherits VeltaNoObject

    ''' <summary>
    ''' Passes the blank-creation flag straight to the base. Unlike the other constructor, it
    ''' neither records the object on the session nor raises a child-added event.
    ''' </summary>
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' Records the new rule as the session's last created object when a session exists. It then
    ''' raises the child-added event on Parent unless FromDerivedClass is True, so Parent must be
    ''' non-null in the default case.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject,
                   Optional ByVal IsSystem As Boolean = False,
                   Optional [ReadOnly] As Boolean = False,
                   Optional FromDerivedClass As Boolean = False)
        MyBase.New(Parent, IsSystem, [ReadOnly])
        If Not Session Is Nothing Then
            Session.LastCreatedObject = Me
        End If
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub
    ''' <summary>
    ''' Base settings are defined first, then this rule's. The three Boolean settings default to
    ''' cstVeltaNoFALSE, so a new rule disallows user creation, is allowed as a child and is not
    ''' hidden. Class Name and Icon are forced lists whose choices come from the quoted reference
    ''' expressions.
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()
        AddSetting("Class Name", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, "<r:GetEnvironment.ClassList>")
        AddSetting("Description", VeltaNoSetting.Types.Text, "Creates a new <r:Parent.ClassName>.")
        AddSetting("Editor query", VeltaNoSetting.Types.Text, "")
        AddSetting("Icon", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, "<r:GetEnvironment.GetIconList>")
        AddSetting("Allow user creation", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE)
        AddSetting("Ribbon Tab", VeltaNoSetting.Types.Text, "Create/Add")
        AddSetting("Ribbon Tab Section", VeltaNoSetting.Types.Text, "Item creation")
        AddSetting("Disallow as child", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE)
        AddSetting("Hidden", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE)
    End Sub
    ''' <summary>
    ''' Kept only in the Class Name setting; reads and writes go through the setting's ToString
    ''' property, with no caching.
    ''' </summary>
    Public Property ClassName As String
        Get
            Return GetSettingByName("Class Name").ToString
        End Get
        Set(value As String)
            GetSettingByName("Class Name").ToString = value
        End Set
    End Property
    Public Overrides ReadOnly Property IconName As String
        Get
            Return GetSettingByName("Icon").ToString
        End Get
    End Property
    ''' <summary>
    ''' Default property indexed by a ribbon item. The Editor query setting is split on ';' without
    ''' trimming. Each entry is looked up in the ribbon template, reached through the item's section
    ''' and tab, as function call ExecuteQuery|entry. If any such ribbon item is Active, an empty
    ''' string is returned; otherwise the first entry is. Example: "A;B" gives "A" when neither is
    ''' active and "" when B's item is active.
    ''' </summary>
    Default Public ReadOnly Property EditorQueryToCall(RibbonItem As VeltaNoRibbonItem) As String
        Get
            Dim _EditorQuery As String = GetSettingByName("Editor query").ToString
            ' A blank or whitespace-only setting returns before the ribbon item's parent chain is
            ' touched; in every other case RibbonItem and its parents must be non-null.
            If _EditorQuery.Trim = "" Then Return ""
            Dim _EditorQueryStringTable As String() = _EditorQuery.Split(";"c)
            For Each _Query As String In _EditorQueryStringTable
                Dim _RibbonItem As VeltaNoRibbonItem = RibbonItem.ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|" & _Query)
                If Not _RibbonItem Is Nothing Then
                    If _RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active Then
                        Return ""
                    End If
                End If
            Next
            Return _EditorQueryStringTable(0)
        End Get
    End Property
    ''' <summary>
    ''' The label is always "New " followed by ClassName, e.g. "New Task" for Class Name "Task";
    ''' UseExtendedLabel does not change it.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Dim _DisplayedLabel As String = ""
            If _DisplayedLabel = "" Then
                _DisplayedLabel = "New " & ClassName
            End If
            Return _DisplayedLabel
        End Get
    End Property
    ''' <summary>
    ''' _CashedAllowUserCreate holds the parsed setting and _AllowUserCreateCashed says whether it
    ''' is current. Writes made straight to the setting, rather than through this property, stay
    ''' unseen until ResetCashedValues clears the flag.
    ''' </summary>
    Private _CashedAllowUserCreate As Boolean
    Private _AllowUserCreateCashed As Boolean = False
    Public Property AllowUserCreate As Boolean
        Get
            If Not _AllowUserCreateCashed Then
                Select Case GetSettingByName("Allow user creation").ToString
                    Case cstVeltaNoTRUE
                        _CashedAllowUserCreate = True
                    Case Else
                        _CashedAllowUserCreate = False
                End Select
                _AllowUserCreateCashed = True
            End If
            Return _CashedAllowUserCreate
        End Get
        Set(value As Boolean)
            ' Comparing with the getter fills the cache first. The setting is written only when
            ' the value changes, and the flag is then cleared so the next get rereads the stored
            ' text.
            If value <> AllowUserCreate Then
                Select Case value
                    Case True
                        GetSettingByName("Allow user creation").ToString = cstVeltaNoTRUE
                    Case Else
                        GetSettingByName("Allow user creation").ToString = cstVeltaNoFALSE
                End Select
                _AllowUserCreateCashed = False
            End If
        End Set
    End Property
    Public Property RibbonTab As String
        Get
            Return GetSettingByName("Ribbon Tab").ToString
        End Get
        Set(value As String)
            GetSettingByName("Ribbon Tab").ToString = value
        End Set
    End Property
    Public Property RibbonTabSection As String
        Get
            Return GetSettingByName("Ribbon Tab Section").ToString
        End Get
        Set(value As String)
            GetSettingByName("Ribbon Tab Section").ToString = value
        End Set
    End Property
    Public Property Description As String
        Get
            Return GetSettingByName("Description").ToString
        End Get
        Set(value As String)
            GetSettingByName("Description").ToString = value
        End Set
    End Property
    ''' <summary>
    ''' Read from the setting on every get, unlike AllowUserCreate, and written on every set even
    ''' when unchanged; Hidden below works the same way.
    ''' </summary>
    Public Property DisallowAsChild As Boolean
        Get
            Select Case GetSettingByName("Disallow as child").ToString
                Case cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select
        End Get
        Set(value As Boolean)
            Select Case value
                Case True
                    GetSettingByName("Disallow as child").ToString = cstVeltaNoTRUE
                Case Else
                    GetSettingByName("Disallow as child").ToString = cstVeltaNoFALSE
            End Select
        End Set
    End Property
    Public Property Hidden As Boolean
        Get
            Select Case GetSettingByName("Hidden").ToString
                Case cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select
        End Get
        Set(value As Boolean)
            Select Case value
                Case True
                    GetSettingByName("Hidden").ToString = cstVeltaNoTRUE
                Case Else
                    GetSettingByName("Hidden").ToString = cstVeltaNoFALSE
            End Select
        End Set
    End Property
    ''' <summary>
    ''' When the base reset returns False, False is passed on and the AllowUserCreate cache is left
    ''' as it is. Otherwise the flag is cleared so the next read reparses the setting.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _AllowUserCreateCashed = False
        Return True
    End Function
    ''' <summary>
    ''' Pasting onto a VeltaNoClass for which IsSubClassOf reports "Work field classes" is always
    ''' allowed; every other target, class or not, gets the base class's answer.
    ''' </summary>
    Public Overrides Function CanPasteOn(ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses
        Dim _VeltaNoClass As VeltaNoClass = TryCast(ObjectToPasteOn, VeltaNoClass)
        Select Case True
            Case _VeltaNoClass IsNot Nothing
                If _VeltaNoClass.IsSubClassOf("Work field classes", True) Then
                    Return AllowAsChildStatuses.Allow
                Else
                    Return MyBase.CanPasteOn(ObjectToPasteOn)
                End If
            Case Else
                Return MyBase.CanPasteOn(ObjectToPasteOn)
        End Select
    End Function
    ''' <summary>
    ''' Packages the owning class into the same dictionary, then gives the packaged class a matching
    ''' rule through GetOrCreateCompositionRule with this ClassName and AllowUserCreate. Icon,
    ''' Editor query and Hidden are copied; Description, ribbon tab, section and Disallow as child
    ''' are not. Each early return hands back the dictionary as built so far, e.g. when this ID is
    ''' already present or the parent is not a class.
    ''' </summary>
    Public Overrides Function Package(SourceObjectToPackage As VeltaNoWorkObject, Optional PackagedObjects As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        PackagedObjects = MyBase.Package(SourceObjectToPackage, PackagedObjects)
        If PackagedObjects.ContainsKey(ID) Then Return PackagedObjects
        Dim _CurrentClass As VeltaNoClass = TryCast(Parent, VeltaNoClass)
        If _CurrentClass Is Nothing Then Return PackagedObjects
        PackagedObjects = _CurrentClass.Package(SourceObjectToPackage, PackagedObjects)
        Dim _PackagedClass As VeltaNoClass = TryCast(PackagedObjects(_CurrentClass.ID, -1), VeltaNoClass)
        If _PackagedClass Is Nothing Then Return PackagedObjects
        Dim _PackagedCompositionRule As VeltaNoCompositionRule = _PackagedClass.GetOrCreateCompositionRule(ClassName, False, AllowUserCreate)
        If _PackagedCompositionRule Is Nothing Then Return PackagedObjects
        _PackagedCompositionRule.GetSettingByName("Icon").ToString = IconName
        _PackagedCompositionRule.GetSettingByName("Editor query").ToString = GetSettingByName("Editor query").ToString
        _PackagedCompositionRule.Hidden = Hidden
        PackagedObjects.Add(_PackagedCompositionRule, "")
        ' The icon file is sought in the source environment's icons folder under the copied icon
        ' name. A missing file is skipped and a failed copy is ignored, so packaging still returns
        ' normally.
        Dim _SourceIconFilePath As String = _CurrentClass.Environment(True).IconsPath & IO.Path.DirectorySeparatorChar & _PackagedCompositionRule.IconName
        If IO.File.Exists(_SourceIconFilePath) Then
            Try
                _PackagedClass.Environment(True).CopyIconFileToEnvironment(_SourceIconFilePath, True)
            Catch ex As Exception
            End Try
        End If
        Return PackagedObjects
    End Function
End Class
