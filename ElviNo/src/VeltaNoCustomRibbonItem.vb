''' <summary>
''' This class is used to store custom ribbon items (see user manual).
''' </summary>
Public Class VeltaNoCustomRibbonItem
    Inherits VeltaNoObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Creates a named custom ribbon item under Parent; FromDerivedClass is forwarded to the base
    ''' and, when True, stops the child-added event here so a derived constructor can raise it after
    ''' its own setup.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject,
                   Optional ByVal Name As String = "",
                   Optional ByVal IsSystem As Boolean = False,
                   Optional ByVal [ReadOnly] As Boolean = False,
                   Optional ByVal FromDerivedClass As Boolean = False)

        MyBase.New(Parent,
                       IsSystem,
                       [ReadOnly],
                       FromDerivedClass)

        ' Name has no backing field: it lives in the "Name" setting and is read and written
        ' through GetSettingByName, like the other properties below.
        Me.Name = Name

        If Not FromDerivedClass Then
            'Raise the object constructed event.
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub

    ''' <summary>
    ''' Base settings are defined first, then the ten item settings; the accessors below look them
    ''' up by these exact names, so renaming one here breaks its property.
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()

        MyBase.DefineSystemSettings()

        'Add the settings specific to custom ribbon items here.
        AddSetting("Name", VeltaNoSetting.Types.Text, "", False, False, True, False)
        AddSetting("Function call", VeltaNoSetting.Types.Text, "", False, False, True, False)
        ' The icon is restricted (Forced) to the list given by the
        ' "<r:GetEnvironment.GetIconList>" expression and starts as "TerminalStripSmall".
        AddSetting("Icon", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, "<r:GetEnvironment.GetIconList>", "TerminalStripSmall", False, False, True, False)
        AddSetting("Displayed text", VeltaNoSetting.Types.[Text], "", False, False, True, False)
        AddSetting("Description", VeltaNoSetting.Types.Text, "", False, False, True, False)
        AddSetting("Ribbon tab", VeltaNoSetting.Types.Text, "", False, False, True, False)
        AddSetting("Ribbon tab section", VeltaNoSetting.Types.[Text], "", False, False, True, False)
        ' Size accepts only entries of cstSizeList and starts as cstLarge; the Size property maps
        ' the stored text to ribbon sizes.
        AddSetting("Size", VeltaNoSetting.Types.[Text], VeltaNoSetting.ListTypes.Forced, cstSizeList, cstLarge, False, False, True, False)
        ' Booleans are stored as the text constants cstVeltaNoTRUE and cstVeltaNoFALSE, starting
        ' as false.
        AddSetting("AllowMultiSelect", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, True, True, False)
        AddSetting("Item short text", VeltaNoSetting.Types.Text, "", False, True, True, False)

    End Sub

    Public Property Name As String
        Get
            Return GetSettingByName("Name").RawList
        End Get
        Set(ByVal value As String)
            GetSettingByName("Name").RawList = value
        End Set
    End Property

    Public Property FunctionCall As String
        Get
            Return GetSettingByName("Function call").RawList
        End Get
        Set(ByVal value As String)
            GetSettingByName("Function call").RawList = value
        End Set
    End Property

    Public Overrides ReadOnly Property IconName As String
        Get
            Return GetSettingByName("Icon").RawList
        End Get
    End Property

    Public Property DisplayedText As String
        Get
            Dim Result = GetSettingByName("Displayed text").RawList
            ' Empty or whitespace-only displayed text falls back to Name, e.g. Name "Export" with
            ' displayed text " " shows "Export".
            If Result.Trim = "" Then Result = Name
            Return Result
        End Get
        Set(ByVal value As String)
            GetSettingByName("Displayed text").RawList = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return GetSettingByName("Description").RawList
        End Get
        Set(ByVal value As String)
            GetSettingByName("Description").RawList = value
        End Set
    End Property

    Public Property RibbonTab As String
        Get
            Dim Result = GetSettingByName("Ribbon tab").RawList
            ' A blank tab name becomes "Custom items", so every item without a tab shares that one
            ' tab.
            If Result.Trim = "" Then Result = "Custom items"
            Return Result
        End Get
        Set(ByVal value As String)
            GetSettingByName("Ribbon tab").RawList = value
        End Set
    End Property

    Public Property RibbonTabSection As String
        Get
            Dim Result = GetSettingByName("Ribbon tab section").RawList
            ' Same fallback for the section: with both blank, an item lands in the "Custom items"
            ' section of the "Custom items" tab.
            If Result.Trim = "" Then Result = "Custom items"
            Return Result
        End Get
        Set(ByVal value As String)
            GetSettingByName("Ribbon tab section").RawList = value
        End Set
    End Property

    Public Property Size As VeltaNoRibbonItem.Sizes
        Get
            ' Only the stored cstSmall reads as Medium; cstLarge and any other stored text read as
            ' Large.
            Select Case GetSettingByName("Size").RawList
                Case cstSmall
                    Return VeltaNoRibbonItem.Sizes.Medium
                Case Else
                    Return VeltaNoRibbonItem.Sizes.Large
            End Select
        End Get
        Set(ByVal value As VeltaNoRibbonItem.Sizes)
            Select Case value
                ' Small and Medium are both stored as cstSmall, so setting Small reads back as
                ' Medium; Large and any other value are stored as cstLarge.
                Case VeltaNoRibbonItem.Sizes.Small, VeltaNoRibbonItem.Sizes.Medium
                    GetSettingByName("Size").RawList = cstSmall
                Case Else
                    GetSettingByName("Size").RawList = cstLarge
            End Select
        End Set
    End Property

    ''' <summary>
    ''' This property gets/set the AllowMultiSelect.
    ''' </summary>
    Public Property AllowMultiSelect() As Boolean
        Get
            ' A missing setting reads as False, and so does any stored value other than
            ' cstVeltaNoTRUE.
            Dim Setting = GetSettingByName("AllowMultiSelect")
            If Setting Is Nothing Then
                Return False
            Else
                Select Case Setting.RawList
                    Case cstVeltaNoTRUE
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        End Get
        Set(ByVal value As Boolean)
            Dim Setting = GetSettingByName("AllowMultiSelect")
            ' If the setting has been removed, it is recreated with its false default before
            ' writing, so the lookups below can find it.
            If Setting Is Nothing Then
                AddSetting("AllowMultiSelect", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, True, True, False)
            End If
            Select Case value
                Case True
                    GetSettingByName("AllowMultiSelect").RawList = cstVeltaNoTRUE
                Case Else
                    GetSettingByName("AllowMultiSelect").RawList = cstVeltaNoFALSE
            End Select
        End Set
    End Property

    ''' <summary>
    ''' This property gets/set the ItemShortText.
    ''' </summary>
    Public Property ItemShortText() As String
        Get
            Dim Setting = GetSettingByName("Item short text")
            If Setting Is Nothing Then
                Return ""
            Else
                ' The stored text is trimmed on read, and a missing setting reads as an empty
                ' string.
                Return Setting.RawList.Trim
            End If
        End Get
        Set(ByVal value As String)
            Dim Setting = GetSettingByName("Item short text")
            ' As with AllowMultiSelect, a missing setting is recreated first; the trimmed value is
            ' stored only when a setting is then available.
            If Setting Is Nothing Then
                Setting = AddSetting("Item short text", VeltaNoSetting.Types.Text, "", False, True, True, False)
            End If
            If Setting Is Nothing Then
                'Setting not found.
            Else
                Setting.RawList = value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' Places this item into a menu and ribbon template, creating a new template when none is
    ''' passed, and returns it so several custom items can be added to the same template in turn.
    ''' </summary>
    Public Function AddToMenuAndRibbonTemplate(ByVal CallerObject As VeltaNoInterfaces.IVeltaNoMenuCaller, Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate

        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        End If

        'First check if we have already a tab/section/item with this ribbon tab, etc.
        Dim RibbonTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab(Me.RibbonTab)
        Dim RibbonTabSection As VeltaNoRibbonTabSection = RibbonTab.GetOrCreateSection(Me.RibbonTabSection, "")
        ' Multiple selection stays disallowed unless AllowMultiSelect reads True, which needs the
        ' stored value cstVeltaNoTRUE.
        Dim MultipleCallersStatus As VeltaNoRibbonItem.MulipleCallersStatuses = VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed
        If Me.AllowMultiSelect Then
            MultipleCallersStatus = VeltaNoRibbonItem.MulipleCallersStatuses.Allowed
        End If
        ' CallerObject and this item's FunctionCall text are handed to the ribbon item together
        ' with its icon, size, displayed text and short text.
        RibbonTabSection.GetorCreateRibbonItem(MultipleCallersStatus, False, Me.IconName, Me.Size, Me.DisplayedText, CallerObject, Me.FunctionCall, False, False, Nothing, False, Me.ItemShortText)

        Return UIMenuAndRibbonTemplate

    End Function

End Class
