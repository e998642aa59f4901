''' <summary>
''' This class is used to store custom ribbon items (see user manual).
''' </summary>
Public Class SkyCadCustomRibbonItem
    Inherits SkyCadObject

    ''' <summary>
    ''' Blank-creation path: only the flag reaches the base, so no parent is set and no child-added
    ''' event is raised here.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As SkyCadBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Parent must not be Nothing when FromDerivedClass is False, because the child-added event is
    ''' raised on it at the end.
    ''' </summary>
    Public Sub New(ByVal Parent As SkyCadObject,
                   Optional ByVal Name As String = "",
                   Optional ByVal IsSystem As Boolean = False,
                   Optional ByVal [ReadOnly] As Boolean = False,
                   Optional ByVal FromDerivedClass As Boolean = False)

        MyBase.New(Parent,
                       IsSystem,
                       [ReadOnly],
                       FromDerivedClass)

        ' The Name setter writes into the "Name" setting, so this assignment has to come after the
        ' base constructor.
        Me.Name = Name

        ' A derived class passes True and raises the event itself once its own setup is done, so
        ' the parent is told about the child only once.
        If Not FromDerivedClass Then
            'Raise the object constructed event.
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub

    ''' <summary>
    ''' The setting names given here are the keys the properties below look up; renaming one here
    ''' without changing the matching property makes GetSettingByName miss it.
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()

        MyBase.DefineSystemSettings()

        'Add the settings specific to custom ribbon items here.
        AddSetting("Name", SkyCadSetting.Types.Text, "", False, False, True, False)
        AddSetting("Function call", SkyCadSetting.Types.Text, "", False, False, True, False)
        AddSetting("Icon", SkyCadSetting.Types.Text, SkyCadSetting.ListTypes.Forced, "<r:GetEnvironment.GetIconList>", "TerminalStripSmall", False, False, True, False)
        AddSetting("Displayed text", SkyCadSetting.Types.[Text], "", False, False, True, False)
        AddSetting("Description", SkyCadSetting.Types.Text, "", False, False, True, False)
        AddSetting("Ribbon tab", SkyCadSetting.Types.Text, "", False, False, True, False)
        AddSetting("Ribbon tab section", SkyCadSetting.Types.[Text], "", False, False, True, False)
        ' Size is stored only as cstSmall or cstLarge, chosen from cstSizeList.
        AddSetting("Size", SkyCadSetting.Types.[Text], SkyCadSetting.ListTypes.Forced, cstSizeList, cstLarge, False, False, True, False)
        AddSetting("AllowMultiSelect", SkyCadSetting.Types.Boolean, cstSkyCadFALSE, False, True, True, False)
        AddSetting("Item short text", SkyCadSetting.Types.Text, "", False, True, True, False)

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
            ' Blank or whitespace-only text falls back to Name, so storing "   " here displays the
            ' Name.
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
            ' An empty or whitespace tab name puts the item on the "Custom items" tab.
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
            ' A blank section name also becomes "Custom items".
            If Result.Trim = "" Then Result = "Custom items"
            Return Result
        End Get
        Set(ByVal value As String)
            GetSettingByName("Ribbon tab section").RawList = value
        End Set
    End Property

    Public Property Size As SkyCadRibbonItem.Sizes
        Get
            ' Only two stored values exist: cstSmall reads back as Medium, and anything else,
            ' including unrecognised text, reads back as Large.
            Select Case GetSettingByName("Size").RawList
                Case cstSmall
                    Return SkyCadRibbonItem.Sizes.Medium
                Case Else
                    Return SkyCadRibbonItem.Sizes.Large
            End Select
        End Get
        Set(ByVal value As SkyCadRibbonItem.Sizes)
            Select Case value
                ' Small and Medium both store cstSmall, so setting Small reads back as Medium.
                Case SkyCadRibbonItem.Sizes.Small, SkyCadRibbonItem.Sizes.Medium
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
            ' cstSkyCadTRUE.
            Dim Setting = GetSettingByName("AllowMultiSelect")
            If Setting Is Nothing Then
                Return False
            Else
                Select Case Setting.RawList
                    Case cstSkyCadTRUE
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        End Get
        Set(ByVal value As Boolean)
            Dim Setting = GetSettingByName("AllowMultiSelect")
            ' The setting is recreated on demand, so the write below finds it as long as
            ' AddSetting succeeds.
            If Setting Is Nothing Then
                AddSetting("AllowMultiSelect", SkyCadSetting.Types.Boolean, cstSkyCadFALSE, False, True, True, False)
            End If
            Select Case value
                Case True
                    GetSettingByName("AllowMultiSelect").RawList = cstSkyCadTRUE
                Case Else
                    GetSettingByName("AllowMultiSelect").RawList = cstSkyCadFALSE
            End Select
        End Set
    End Property

    ''' <summary>
    ''' This property gets/set the ItemShortText.
    ''' </summary>
    Public Property ItemShortText() As String
        Get
            ' A missing setting reads as an empty string; the text is trimmed both when read and
            ' when written.
            Dim Setting = GetSettingByName("Item short text")
            If Setting Is Nothing Then
                Return ""
            Else
                Return Setting.RawList.Trim
            End If
        End Get
        Set(ByVal value As String)
            Dim Setting = GetSettingByName("Item short text")
            If Setting Is Nothing Then
                Setting = AddSetting("Item short text", SkyCadSetting.Types.Text, "", False, True, True, False)
            End If
            ' If the setting still cannot be created, the new value is dropped without notice.
            If Setting Is Nothing Then
                'Setting not found.
            Else
                Setting.RawList = value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' Adds this item as a button to the given template, or to a new one when Nothing is passed,
    ''' and returns the template so several items can be added to it in turn. Tab and section are
    ''' fetched or created by name, so items naming the same tab and section share them.
    ''' </summary>
    Public Function AddToMenuAndRibbonTemplate(ByVal CallerObject As SkyCadInterfaces.ISkyCadMenuCaller, Optional ByVal UIMenuAndRibbonTemplate As SkyCadMenuAndRibbonTemplate = Nothing) As SkyCadMenuAndRibbonTemplate

        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New SkyCadMenuAndRibbonTemplate
        End If

        'First check if we have already a tab/section/item with this ribbon tab, etc.
        Dim RibbonTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab(Me.RibbonTab)
        Dim RibbonTabSection As SkyCadRibbonTabSection = RibbonTab.GetOrCreateSection(Me.RibbonTabSection, "")
        ' Multiple callers stay disallowed unless AllowMultiSelect is True.
        Dim MultipleCallersStatus As SkyCadRibbonItem.MulipleCallersStatuses = SkyCadRibbonItem.MulipleCallersStatuses.Disallowed
        If Me.AllowMultiSelect Then
            MultipleCallersStatus = SkyCadRibbonItem.MulipleCallersStatuses.Allowed
        End If
        ' CallerObject and FunctionCall are handed to the ribbon item together with the resolved
        ' icon, size, text and short text.
        RibbonTabSection.GetorCreateRibbonItem(MultipleCallersStatus, False, Me.IconName, Me.Size, Me.DisplayedText, CallerObject, Me.FunctionCall, False, False, Nothing, False, Me.ItemShortText)

        Return UIMenuAndRibbonTemplate

    End Function

End Class
