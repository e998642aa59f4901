' Keeps a form's ribbon tabs and handles mouse hit-testing, choice of the active tab, tab
' ordering, and item lookup by function call, by shortcut keys or by double-click. Tabs must be
' added first, then InitialiseRibbonDisplay runs: it initialises each tab, restores the active tab
' from the name the parent ribbon remembers, and orders the tabs. Setting ActiveTab writes the
' tab's name back to ParentRibbon and asks it to redraw, so ParentRibbon must be assigned before
' then. GetContextualMenu mirrors the tabs as a context menu through AddMenuTab, AddMenuSection
' and AddMenuItem, which share the MenuIncrement counter to keep separators from leading a menu.
' Menu clicks return through MenuClicked to the ribbon item stored in each menu item's Tag.
Imports System.Windows.Forms
Imports System.Drawing

Public Class VeltaNoMenuAndRibbonTemplate

    ''' <summary>
    ''' The aliases share values: Click is MouseDown, MouseOver is MouseMove and ShowTooltip is
    ''' MouseHover, so code that receives an action cannot tell an alias from the member it equals.
    ''' </summary>
    Public Enum VeltaNoRibbonMouseActions
        MouseUp
        MouseMove
        MouseHover
        MouseDown
        Click = MouseDown
        MouseOver = MouseMove
        ShowTooltip = MouseHover
    End Enum

    ''' <summary>
    ''' The list order is the display order, which OrderTabs and PositionTabLast rearrange. The
    ''' property returns this same list, so changes a caller makes to it change the ribbon's tabs.
    ''' </summary>
    Private _Tabs As New List(Of VeltaNoRibbonTab)
    Public ReadOnly Property Tabs() As List(Of VeltaNoRibbonTab)
        Get
            Return _Tabs
        End Get
    End Property


    ''' <summary>
    ''' Counts the items placed under the current tab's menu owner since AddMenuTab last reset it.
    ''' AddMenuItem reads it to drop a separator that would come first.
    ''' </summary>
    Private _MenuIncrement As Integer
    Private Property MenuIncrement() As Integer
        Get
            Return _MenuIncrement
        End Get
        Set(ByVal value As Integer)
            _MenuIncrement = value
        End Set
    End Property

    Private _ParentRibbon As IVeltaNoRibbon
    Public Property ParentRibbon() As IVeltaNoRibbon
        Get
            Return _ParentRibbon
        End Get
        Set(ByVal value As IVeltaNoRibbon)
            _ParentRibbon = value
        End Set
    End Property


    Private _ActiveTab As VeltaNoRibbonTab
    Public Property ActiveTab() As VeltaNoRibbonTab
        Get
            Return _ActiveTab
        End Get
        Set(ByVal value As VeltaNoRibbonTab)
            _ActiveTab = value
            ' A tab that is not displayed is replaced by the first displayed tab in Tabs order. If
            ' no tab is displayed, the requested tab stays.
            If _ActiveTab IsNot Nothing AndAlso _ActiveTab.Displayed = False Then
                For Each RibbonTab In Tabs
                    If RibbonTab.Displayed = True Then
                        _ActiveTab = RibbonTab
                        Exit For
                    End If
                Next
            End If
            ' Dereferences ParentRibbon, so it must be set before any assignment to ActiveTab.
            ParentRibbon.PreviousActiveTabName = ActiveTab.Name
            ParentRibbon.RibbonInvalidate()
        End Set
    End Property


    Private _ClearingMouseOver As Boolean
    Public ReadOnly Property ClearingMouseOver() As Boolean
        Get
            Return _ClearingMouseOver
        End Get
    End Property


    ''' <summary>
    ''' This item is shown in bold in the context menu and is the one ExecuteDoubleClick runs when
    ''' the form is not modal.
    ''' </summary>
    Private _RibbonItemToCallForDoubleClick As VeltaNoRibbonItem
    Public Property RibbonItemToCallForDoubleClick() As VeltaNoRibbonItem
        Get
            Return _RibbonItemToCallForDoubleClick
        End Get
        Set(ByVal value As VeltaNoRibbonItem)
            _RibbonItemToCallForDoubleClick = value
        End Set
    End Property

    Private _AllRibbonItemsByFunctionCall As New Dictionary(Of String, VeltaNoRibbonItem)
    Public ReadOnly Property AllRibbonItemsByFunctionCall() As Dictionary(Of String, VeltaNoRibbonItem)
        Get
            Return _AllRibbonItemsByFunctionCall
        End Get
    End Property

    Public Function HitTest(ByVal MousePosition As Point, ByVal MouseAction As VeltaNoRibbonMouseActions) As Boolean
        Try

            'Test the tabs
            For Each Tab As VeltaNoRibbonTab In Tabs
                ' Tabs are tested only for MouseUp and MouseMove. MouseDown and MouseHover, and so
                ' also Click and ShowTooltip, go straight to the active tab's sections.
                If MouseAction = VeltaNoRibbonMouseActions.MouseUp Or MouseAction = VeltaNoRibbonMouseActions.MouseMove Then
                    If Tab.HitTest(MousePosition, MouseAction) = True Then
                        If MouseAction = VeltaNoRibbonMouseActions.MouseUp Then
                            ActiveTab = Tab
                        End If
                        Return True
                    End If
                End If

            Next

        Catch ex As Exception

        End Try

        ' Reached when no tab was hit, and also after an exception in the tab loop, which the
        ' empty Catch swallows.
        If ActiveTab IsNot Nothing Then
            'Proceed with the sections
            Return ActiveTab.SubItemsHitTest(MousePosition, MouseAction)
        End If

        Return False
    End Function


    Public Sub InitialiseRibbonDisplay()

        'Initialise the tabs
        For Each Tab As VeltaNoRibbonTab In _Tabs
            ' Every tab is initialised before the active tab is chosen, because that choice
            ' depends on each tab's Sections count.
            Tab.InitialiseRibbonTabDisplay()
        Next


        'Define activeTab, needs to be done after initialise
        If _Tabs.Count > 0 Then

            ActiveTab = GetRibbonTabByName(ParentRibbon.PreviousActiveTabName)
            If ActiveTab Is Nothing AndAlso _Tabs.Count > 0 Then
                ActiveTab = _Tabs(0)
            End If

            'Remove the active tab if it is not displayed
            If ActiveTab IsNot Nothing Then
                ' A remembered tab with no sections is replaced by the first tab, even if the
                ' first tab has no sections either.
                If ActiveTab.Sections.Count = 0 Then
                    ActiveTab = _Tabs(0)
                End If
            End If

        End If

        ' Ordering comes after the active tab is chosen. ActiveTab holds a reference, so moving
        ' tabs does not change which tab is active.
        OrderTabs()

    End Sub

    Public Function GetRibbonTabByName(ByVal TabName As String, Optional ByVal AllowNone As Boolean = False) As VeltaNoRibbonTab
        For Each Tab As VeltaNoRibbonTab In Tabs
            ' The match ignores case and surrounding spaces, and it skips tabs that have no
            ' sections. For example, " home " matches a tab named "Home" only if that tab has at
            ' least one section.
            If Tab.Name.Trim.ToUpper = TabName.Trim.ToUpper AndAlso Tab.Sections.Count > 0 Then
                Return Tab
            End If
        Next

        ' Without AllowNone, an unmatched name returns the first tab. Nothing is returned only
        ' when AllowNone is set or Tabs is empty.
        If AllowNone = False AndAlso Tabs.Count > 0 Then
            Return Tabs(0)
        Else
            Return Nothing
        End If

    End Function


    Public Function GetContextualMenu() As ContextMenuStrip

        Dim ContextualMenu As New ContextMenuStrip

        'Proceed with tabs
        For Each Tab As VeltaNoRibbonTab In Tabs
            AddMenuTab(Tab, ContextualMenu, Tabs.IndexOf(Tab))
        Next

        Return ContextualMenu
    End Function

    Private Sub AddMenuTab(ByVal MenuTabTemplate As VeltaNoRibbonTab, ByVal ContextualMenu As ContextMenuStrip, ByVal TabIndex As Integer)

        Dim MenuTab As Object
        MenuIncrement = 0

        ' The first tab's sections go straight onto the top level of the menu. Each later tab
        ' becomes a submenu named after it.
        If TabIndex = 0 Then
            MenuTab = ContextualMenu
        Else
            MenuTab = ContextualMenu.Items.Add(MenuTabTemplate.Name)

        End If

        'Proceed with sections
        For Each Section In MenuTabTemplate.Sections
            AddMenuSection(Section, MenuTab, MenuTabTemplate.Sections.IndexOf(Section))
        Next

        'Add tab separator
        If TabIndex = 0 And Tabs.Count > 1 Then
            AddMenuItem(New VeltaNoMenuSectionSeparator, MenuTab).Visible = True

        End If

    End Sub


    ''' <summary>
    ''' For example, take sections A (one item shown in the menu), B (one item with InContextualMenu
    ''' off) and C (one item shown). The result is A's item, then B's separator, added but hidden
    ''' because no item of B was added, then C's separator and C's item.
    ''' </summary>
    Private Sub AddMenuSection(ByVal MenuSectionTemplate As VeltaNoRibbonTabSection, ByVal OwnerItem As Object, ByVal SectionIndex As Integer)

        Dim SectionSeparator As ToolStripItem = Nothing

        'Add section separator
        If SectionIndex > 0 And MenuSectionTemplate.RibbonItems.Count > 0 Then
            SectionSeparator = AddMenuItem(New VeltaNoMenuSectionSeparator, OwnerItem)
        End If

        'Proceed with ribbon items
        Dim MenuItem As ToolStripItem = Nothing
        Dim AtLeastOneItemVisible As Boolean = False
        For Each RibbonItem In MenuSectionTemplate.RibbonItems
            MenuItem = AddMenuItem(RibbonItem, OwnerItem)
            ' A non-Nothing result counts as visible. For ribbon items, Nothing means the item is
            ' excluded from the context menu or the owner is of an unhandled type.
            If MenuItem IsNot Nothing Then AtLeastOneItemVisible = True
        Next


        'Enable or disable the separator
        If AtLeastOneItemVisible = True And SectionSeparator IsNot Nothing Then
            SectionSeparator.Visible = True
        Else
            If SectionSeparator IsNot Nothing Then
                SectionSeparator.Visible = False
            End If
        End If

    End Sub

    Private Function AddMenuItem(ByVal ItemTemplate As Object, ByVal OwnerItem As Object) As ToolStripItem

        'Create then menu item
        Dim MenuItem As ToolStripItem = Nothing

        ' Select Case on GetType matches exact types only, so subclasses of VeltaNoRibbonItem or
        ' VeltaNoMenuSectionSeparator fall to Case Else and are left out.
        Select Case ItemTemplate.GetType

            Case GetType(VeltaNoMenuSectionSeparator)
                MenuItem = New ToolStripSeparator


            Case GetType(VeltaNoRibbonItem)

                Dim RibbonItem As VeltaNoRibbonItem = CType(ItemTemplate, VeltaNoRibbonItem)
                If RibbonItem.InContextualMenu = False Then Return Nothing

                Dim RibbonMenuItem As ToolStripMenuItem
                Select Case RibbonItem.Enabled
                    Case True
                        ' Only enabled items carry their StandardModeIconImage. Disabled items
                        ' show text only.
                        MenuItem = New ToolStripMenuItem(RibbonItem.Text, RibbonItem.StandardModeIconImage)
                    Case Else
                        MenuItem = New ToolStripMenuItem(RibbonItem.Text)
                End Select

                If RibbonItem Is RibbonItemToCallForDoubleClick Then
                    MenuItem.Font = New Font(MenuItem.Font, FontStyle.Bold)
                End If

                ' MenuClicked reads the template back from Tag to run the item.
                MenuItem.Tag = ItemTemplate
                RibbonMenuItem = CType(MenuItem, ToolStripMenuItem)

                'Selected status ?
                If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active Then
                    RibbonMenuItem.Checked = True
                End If

                'Enabled ?
                RibbonMenuItem.Enabled = RibbonItem.Enabled

                AddHandler MenuItem.Click, AddressOf MenuClicked


            Case Else
                Return Nothing
        End Select


        'Add it if allowed
        If MenuIncrement = 0 And MenuItem.GetType = GetType(ToolStripSeparator) Then
            'No separator allowed at the beginning
        Else
            ' The owner type must be exactly ContextMenuStrip or ToolStripMenuItem. Any other
            ' owner makes the method return Nothing after the menu item is created.
            Select Case OwnerItem.GetType
                Case GetType(ContextMenuStrip)
                    Dim Owner As ContextMenuStrip = CType(OwnerItem, ContextMenuStrip)
                    Owner.Items.Add(MenuItem)

                Case GetType(ToolStripMenuItem)
                    Dim Owner As ToolStripMenuItem = CType(OwnerItem, ToolStripMenuItem)
                    Owner.DropDownItems.Add(MenuItem)

                Case Else
                    Return Nothing
            End Select

            ' Separators and menu items both advance the counter, so after any item has been
            ' placed a separator is allowed.
            MenuIncrement += 1
        End If
        ' The item is returned even when it was skipped as a leading separator, so a non-Nothing
        ' result does not prove that it was inserted.
        Return MenuItem
    End Function

    Public Function GetOrCreateTab(ByVal TabName As String) As VeltaNoRibbonTab
        For Each Tab As VeltaNoRibbonTab In Tabs
            ' Unlike GetRibbonTabByName, this match accepts tabs that have no sections.
            If Tab.Name.Trim.ToUpper = TabName.Trim.ToUpper Then
                Return Tab
            End If
        Next

        ' This method does not add the new tab to Tabs. The tab only receives this template
        ' through its constructor.
        Return New VeltaNoRibbonTab(TabName, Me)

    End Function

    Public Function GetRibbonItemByFunctionCall(ByVal FunctionCall As String) As VeltaNoRibbonItem

        ' Guards the key because Dictionary throws on a null key. Lookups use the default
        ' comparer, so they are case-sensitive.
        If FunctionCall IsNot Nothing Then
            If AllRibbonItemsByFunctionCall.ContainsKey(FunctionCall) Then
                Return AllRibbonItemsByFunctionCall(FunctionCall)
            End If
        End If

        Return Nothing
    End Function

    Public Sub ClearMouseOverItems()
        Try
            ' ClearingMouseOver reads True while the items are reset. It goes back to False
            ' afterwards even if an exception occurs, because the Catch swallows it.
            _ClearingMouseOver = True
            For Each Tab As VeltaNoRibbonTab In Tabs
                For Each Section In Tab.Sections
                    For Each RibbonItem In Section.RibbonItems
                        RibbonItem.MouseOver = False
                    Next
                Next
            Next

        Catch ex As Exception

        End Try
        _ClearingMouseOver = False
    End Sub

    Public Function DoesAnItemHasMouseOver() As Boolean
        ' Checks every tab, not only the active one.
        For Each Tab As VeltaNoRibbonTab In Tabs
            For Each Section In Tab.Sections
                For Each RibbonItem In Section.RibbonItems
                    If RibbonItem.MouseOver = True Then
                        Return True
                    End If
                Next
            Next
        Next

        Return False
    End Function

    Public Sub RemovePasteItem()

        For Each Tab As VeltaNoRibbonTab In Tabs
            For Each Section In Tab.Sections
                ' Applies to every section of every tab, so any item with the function call
                ' "Paste" is removed wherever it is.
                Section.RemoveRibbonItemByFunctionCall("Paste")
            Next
        Next
    End Sub

    Public Function GetRibbonItemByKeysPressed(ByVal PressedKeys As HashSet(Of Integer)) As VeltaNoRibbonItem
        Try
            For Each Tab As VeltaNoRibbonTab In Tabs
                For Each Section In Tab.Sections
                    For Each RibbonItem In Section.RibbonItems
                        If RibbonItem.ShortCutKeys IsNot Nothing Then
                            Dim NbMatch As Integer = 0
                            For Each Key As Windows.Forms.Keys In PressedKeys
                                If RibbonItem.ShortCutKeys.Contains(Key) Then
                                    NbMatch = NbMatch + 1
                                End If
                            Next
                            ' An item matches only when every pressed key is among its shortcut
                            ' keys and the counts agree. For example, a shortcut of {Control, S}
                            ' matches pressed {Control, S}: the match count, the shortcut count
                            ' and the pressed count are all 2. Pressed {Control, Shift, S} gives 2
                            ' matches out of 3 keys and fails. The first match in tab, section and
                            ' item order wins. An empty pressed set matches an item whose shortcut
                            ' collection is empty but not Nothing.
                            If NbMatch = RibbonItem.ShortCutKeys.Count AndAlso PressedKeys.Count = NbMatch Then
                                Return RibbonItem
                            End If
                        End If
                    Next
                Next
            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function


    Public Sub ExecuteDoubleClick()

        ' A modal form's double-click runs the "ValidateSelection" item unless the form's
        ' CancelSelectOnDoubleClick is set.
        Select Case ParentRibbon.ParentFormIsModal
            Case True
                'Modal mode: validate the selection

                If ParentRibbon.ParentVeltaNoForm.CancelSelectOnDoubleClick = False Then
                    Dim RI As VeltaNoRibbonItem = GetRibbonItemByFunctionCall("ValidateSelection")
                    RI.IconOrMenuClicked()
                End If


            Case False

                Select Case RibbonItemToCallForDoubleClick Is Nothing
                    Case True
                        'Nothing to do
                    Case False
                        ' An item that disallows multiple callers runs only when exactly one UI
                        ' item is selected. Otherwise the session shows a message instead.
                        If RibbonItemToCallForDoubleClick.MultipleCallerStatus = VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed Then
                            If ParentRibbon.ParentVeltaNoForm.SelectedVeltaNoUIItems.Count = 1 Then
                                RibbonItemToCallForDoubleClick.IconOrMenuClicked()
                            Else
                                VeltaNoGlobalStuff.Session.ShowMessage(VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoMenuAndRibbonTemplate_ExecuteDoubleClick"))
                            End If
                        Else
                            RibbonItemToCallForDoubleClick.IconOrMenuClicked()
                        End If

                End Select
        End Select
    End Sub

    Public Sub PositionTabLast(ByVal TabName As String)
        Dim Tab As VeltaNoRibbonTab
        ' An unmatched name finds no tab, and nothing is moved.
        Tab = GetRibbonTabByName(TabName, True)
        If Tab Is Nothing Then Exit Sub
        ' A tab that is already last stays where it is.
        If Tabs.IndexOf(Tab) = Tabs.Count - 1 Then Exit Sub
        Tabs.Remove(Tab)
        Tabs.Add(Tab)
    End Sub

    ''' <summary>
    ''' Each phase walks its list backwards and inserts at index 0, so the phase that runs last ends
    ''' up first. The final order is FirstTabs, then MidTabs in session order, then the tabs in
    ''' neither list in their previous relative order, then LastTabs, then "Keyboard shortcuts". For
    ''' example, [Tutorials/Support, X, Show, Home, Y, Z] with session order "Z" becomes [Home,
    ''' Show, Z, X, Y, Tutorials/Support]. An exception stops the ordering part-way, because the
    ''' empty Catch swallows it.
    ''' </summary>
    Private Sub OrderTabs()

        Try
            'First tabs
            'First: the home tab
            'Home, show, drawing, print and renumbering process tabs are first

            'Last tabs
            'tools and new tabs: block generator, Catalogue tools, import/export, configueration management, tutorials are last

            'Others: mids
            Dim TabNames As New List(Of String)
            Dim MidTabs As List(Of String)
            'Last tabs
            For LastTabIndex = LastTabs.Count - 1 To 0 Step -1
                Dim TabName As String = LastTabs(LastTabIndex)
                ' An unmatched name resolves to Tabs(0) through GetRibbonTabByName's fallback.
                ' Moving index 0 to index 0 leaves the order unchanged, but the name is still
                ' recorded in TabNames.
                Dim Tab As VeltaNoRibbonTab = GetRibbonTabByName(TabName)
                If Tab IsNot Nothing Then
                    Tabs.Remove(Tab)
                    Tabs.Insert(0, Tab)
                    TabNames.Add(TabName)
                End If
            Next

            'MidTabs
            MidTabs = Me.MidTabs
            ' A snapshot is needed because Tabs changes inside the loop. MidTabs was read before
            ' this phase, so names added with AddToRibbonOrder during this pass do not affect it.
            Dim TabsBeforeMidOrdering As New List(Of VeltaNoRibbonTab)(Tabs)
            For TabIndex = TabsBeforeMidOrdering.Count - 1 To 0 Step -1
                Dim Tab As VeltaNoRibbonTab = TabsBeforeMidOrdering(TabIndex)
                ' Contains is case-sensitive here, while GetRibbonTabByName ignores case.
                If Not TabNames.Contains(Tab.Name) AndAlso Not MidTabs.Contains(Tab.Name) AndAlso Not FirstTabs.Contains(Tab.Name) Then
                    Tabs.Remove(Tab)
                    Tabs.Insert(0, Tab)

                    VeltaNoGlobalStuff.Session.AddToRibbonOrder(Tab.Name)

                    TabNames.Add(Tab.Name)
                End If
            Next


            'Defined here mids
            For MidIndex = MidTabs.Count - 1 To 0 Step -1
                Dim TabName As String = MidTabs(MidIndex)
                Dim Tab As VeltaNoRibbonTab = GetRibbonTabByName(TabName)
                If Tab IsNot Nothing Then
                    ' Skips a mid name that was already placed among the last tabs.
                    If TabNames.Contains(TabName) = False Then
                        Tabs.Remove(Tab)
                        Tabs.Insert(0, Tab)
                        TabNames.Add(TabName)
                    End If
                End If
            Next

            'First tabs last
            For TabNameIndex = FirstTabs.Count - 1 To 0 Step -1
                Dim TabName As String = FirstTabs(TabNameIndex)
                Dim Tab As VeltaNoRibbonTab = GetRibbonTabByName(TabName)
                If Tab IsNot Nothing Then
                    Tabs.Remove(Tab)
                    Tabs.Insert(0, Tab)
                    TabNames.Add(TabName)
                End If
            Next

            'Finally, the keyboard shortcut
            Dim KeyboardShortcutTab As VeltaNoRibbonTab = GetRibbonTabByName("Keyboard shortcuts", True)
            ' Uses AllowNone, so when this tab is missing no other tab is moved to the end.
            If KeyboardShortcutTab IsNot Nothing Then
                Tabs.Remove(KeyboardShortcutTab)
                Tabs.Add(KeyboardShortcutTab)
            End If


        Catch ex As Exception

        End Try

    End Sub


    Private Function GetMidRibbonTabOrders() As List(Of String)
        Dim Result As List(Of String) = FirstTabs 'first are first
        Try
            Dim MidTabs As List(Of String) = VeltaNoGlobalStuff.Session.RibbonTabOrder.Split(",").ToList
            If MidTabs.Count > 0 Then Result.AddRange(MidTabs)
        Catch ex As Exception

        End Try
        Result.AddRange(LastTabs)
        Return Result
    End Function

    Private _ClickedItem As VeltaNoRibbonItem = Nothing
    Public Property ClickedItem() As VeltaNoRibbonItem
        Get
            Return _ClickedItem
        End Get
        Set(ByVal value As VeltaNoRibbonItem)
            _ClickedItem = value
        End Set
    End Property

    Private _FirstTabs As List(Of String)
    ''' <summary>
    ''' Built once and cached in _FirstTabs, so every read returns the same list.
    ''' </summary>
    Private ReadOnly Property FirstTabs() As List(Of String)
        Get
            If _FirstTabs Is Nothing Then
                _FirstTabs = New List(Of String)
                _FirstTabs.Add("Home")
                _FirstTabs.Add("Show")
                _FirstTabs.Add("Drawing")
                _FirstTabs.Add("Create/Add")
                _FirstTabs.Add("Print")
                _FirstTabs.Add("Renumbering process")
            End If
            Return _FirstTabs
        End Get
    End Property

    Private _LastTabs As List(Of String)
    Private ReadOnly Property LastTabs() As List(Of String)
        Get
            If _LastTabs Is Nothing Then
                _LastTabs = New List(Of String)
                _LastTabs.Add("Import/Export")
                _LastTabs.Add("Block generator")
                _LastTabs.Add("Catalogue tools")
                _LastTabs.Add("Configuration Management")
                _LastTabs.Add("Tutorials/Support")
            End If
            Return _LastTabs
        End Get
    End Property


    ''' <summary>
    ''' Splits the session's RibbonTabOrder on commas into a new list on every read, without
    ''' trimming the entries. A failure returns an empty list.
    ''' </summary>
    Private ReadOnly Property MidTabs() As List(Of String)
        Get
            Dim Result As New List(Of String)

            Try
                'Midtabs
                Result = VeltaNoGlobalStuff.Session.RibbonTabOrder.Split(",").ToList
            Catch ex As Exception

            End Try

            Return Result
        End Get
    End Property

    Private Sub MenuClicked(ByVal sender As Object, ByVal e As EventArgs)

        'Control
        If sender.GetType <> GetType(ToolStripMenuItem) Then Exit Sub
        Dim MenuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        If MenuItem.Tag Is Nothing Then Exit Sub

        Select Case MenuItem.Tag.GetType
            Case GetType(VeltaNoRibbonItem)
                Dim RI As VeltaNoRibbonItem = CType(MenuItem.Tag, VeltaNoRibbonItem)
                RI.IconOrMenuClicked()

        End Select
    End Sub

    ''' <summary>
    ''' True when any selected item's source is a VeltaNoOption, VeltaNoConfigurationTools or
    ''' VeltaNoOptionsTreeViewRootObject; a failure gives False.
    ''' </summary>
    Public Function IsSelectedObjectConfigurationObjects() As Boolean
        Try
            For Each VeltaNoUIItem In ParentRibbon.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList

                ' Select Case True runs the first Case whose TypeOf test holds. TypeOf also
                ' matches subclasses, unlike the exact GetType comparisons used elsewhere in this
                ' class.
                Select Case True
                    Case TypeOf VeltaNoUIItem.SourceVeltaNoObject Is VeltaNoOption
                        Return True
                    Case TypeOf VeltaNoUIItem.SourceVeltaNoObject Is VeltaNoConfigurationTools
                        Return True
                    Case TypeOf VeltaNoUIItem.SourceVeltaNoObject Is VeltaNoOptionsTreeViewRootObject
                        Return True
                End Select
            Next

        Catch ex As Exception

        End Try

        Return False
    End Function
End Class
