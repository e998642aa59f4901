' Holds one named group of items on a ribbon tab. It finds or creates items by their function call
' string, arranges the displayed items into columns, computes its own rectangle, and draws a
' separator and its items. Its horizontal position comes from the previous displayed section on
' the parent tab, so sections are laid out left to right in the order of the tab's Sections list.
' Width sums the columns' widths, so the section has no width until Columns holds entries.
Imports ElviNo.VeltaNoRibbonItem

Public Class VeltaNoRibbonTabSection

#Region "Fields"
    Private _Name As String
    Private _RibbonItems As New List(Of VeltaNoRibbonItem)
    Private _ParentRibbonTab As VeltaNoRibbonTab
    Private _Left As Integer
    Private _Top As Integer
    Private _Height As Integer
    Private _DisplayedArea As Rectangle
    ''' <summary>
    ''' Gap in pixels kept before every section except the first. Left adds the same 20 after the
    ''' previous section, and Draw places the separator inside this gap.
    ''' </summary>
    Private _SectionSpacing As Integer = 20
    Private _Description As String = ""
    Private _Font As Font = Nothing
    Private _TextBrush As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
    ''' <summary>
    ''' -1 marks the two cached text measurements as not yet taken; the properties below fill them
    ''' on first read.
    ''' </summary>
    Private _DescriptionMidPoint As Integer = -1
    Private _DescriptionWidth As Integer = -1
    Private _Columns As New List(Of VeltaNoRibbonTabSectionColumn)
    ''' <summary>
    ''' Zero means the section has no limit of its own, so MaxLargeItemsPerColumn falls back to the
    ''' parent tab or to 4.
    ''' </summary>
    Private _MaxLargeItemsPerColumn As Integer = 0
#End Region

#Region "Constructors"
    Public Sub New()

    End Sub

    Public Sub New(Name As String)
        _Name = Name
    End Sub

    ''' <summary>
    ''' Adds itself to the parent's Sections, which Index and Left rely on, and takes Top and Height
    ''' from the parent. For example, a ribbon 120 high with a tab bottom of 25 gives Top 25 and
    ''' Height 95.
    ''' </summary>
    Public Sub New(SectionName As String, Parent As VeltaNoRibbonTab, SectionDescription As String)
        _Name = SectionName
        _Description = SectionDescription
        _ParentRibbonTab = Parent
        _Top = Parent.DisplayedArea.Bottom
        Parent.Sections.Add(Me)
        _Height = ParentRibbonTab.ParentRibbonTemplate.ParentRibbon.RibbonHeight - ParentRibbonTab.DisplayedArea.Bottom
    End Sub
#End Region

#Region "Properties"
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public ReadOnly Property RibbonItems As List(Of VeltaNoRibbonItem)
        Get
            ' A fresh list of displayed items is built on every read, so changing the returned
            ' list leaves the section unchanged. Displayed, SectionSpacing, Draw and HitTest all
            ' see only these items.
            Dim displayedItems As New List(Of VeltaNoRibbonItem)
            For Each Item As VeltaNoRibbonItem In _RibbonItems
                If Item.Displayed Then displayedItems.Add(Item)
            Next
            Return displayedItems
        End Get
    End Property

    Public ReadOnly Property ParentRibbonTab As VeltaNoRibbonTab
        Get
            Return _ParentRibbonTab
        End Get
    End Property

    Public ReadOnly Property Left As Integer
        Get
            Dim ind As Integer = Index
            Select Case ind
                Case 0
                    ' The first section starts 5 pixels after the tab's items tray offset.
                    Return ParentRibbonTab.ItemsTrayOffSet + 5
                Case Else
                    ' Each call walks back through the previous displayed sections' DisplayedArea,
                    ' so the cost grows with the section's position. With no previous displayed
                    ' section, the section starts where the first section would.
                    Dim section As VeltaNoRibbonTabSection = ParentRibbonTab.PreviousDisplayedSection(ind)
                    ' For example, a previous section ending at Right 300 puts this one at Left
                    ' 320.
                    If section IsNot Nothing Then Return ParentRibbonTab.PreviousDisplayedSection(ind).DisplayedArea.Right + 20 _
                    Else Return ParentRibbonTab.ItemsTrayOffSet + 5
            End Select
        End Get
    End Property

    Public ReadOnly Property Top As Integer
        Get
            Return _Top
        End Get
    End Property

    Public ReadOnly Property Width As Integer
        Get
            ' Sums the columns' widths, so the width stays zero while Columns is empty.
            Dim myWidth As Integer = 0
            For Each Column As VeltaNoRibbonTabSectionColumn In Columns
                myWidth += Column.Width
            Next
            Return myWidth
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return _Height
        End Get
    End Property

    Public ReadOnly Property DisplayedArea As Rectangle
        Get
            ' Rebuilt on each read rather than cached, so it follows any change in earlier
            ' sections or in the columns.
            Return New Rectangle() With {.X = Left, .Y = Top, .Width = Width, .Height = Height}
        End Get
    End Property


    Private ReadOnly Property Index As Integer
        Get
            ' Position in the parent's Sections list, counting hidden sections too; the value is
            ' -1 if the section was never added there.
            Return ParentRibbonTab.Sections.IndexOf(Me)
        End Get
    End Property

    Public ReadOnly Property SectionSeparator As Image
        Get
            Return VeltaNoGlobalStuff.Session.StandardModeSystemIcons.Item("SeparateurSectionVeltaNoRibbon")
        End Get
    End Property

    Public ReadOnly Property TopMostPossibleItemPosition As Integer
        Get
            ' Items may start 6 pixels below the tab header and must end 10 pixels above the
            ' section's bottom edge.
            Return ParentRibbonTab.DisplayedArea.Bottom + 6
        End Get
    End Property

    Public ReadOnly Property BottomMostPossibleItemPosition As Integer
        Get
            Return DisplayedArea.Bottom - 10
        End Get
    End Property

    Public ReadOnly Property SectionSpacing As Integer
        Get
            ' A section with no displayed items takes no gap.
            If RibbonItems.Count = 0 Then Return 0 Else Return _SectionSpacing
        End Get
    End Property

    Public ReadOnly Property RibbonTemplate As VeltaNoMenuAndRibbonTemplate
        Get
            If ParentRibbonTab IsNot Nothing Then Return ParentRibbonTab.RibbonTemplate Else Return Nothing
        End Get
    End Property

    Public ReadOnly Property Displayed As Boolean
        Get
            ' Hidden items count as absent, so a section whose items are all hidden is neither
            ' drawn nor spaced.
            If RibbonItems.Count = 0 Then Return False Else Return True
        End Get
    End Property

    Private ReadOnly Property Description As String
        Get
            ' The description text is the section's Name.
            Return Name
        End Get
    End Property

    Public ReadOnly Property Font As Font
        Get
            ' Created on first read from the first loaded private font family at size 10, then
            ' kept for the life of the section.
            If _Font Is Nothing Then _Font = New Font(VeltaNoGlobalStuff.Session.PrivateFonts.Families(0), 10)
            Return _Font
        End Get
    End Property

    Private Property TextBrush As SolidBrush
        Get
            Return _TextBrush
        End Get
        Set(value As SolidBrush)
            _TextBrush = value
        End Set
    End Property

    Private ReadOnly Property DescriptionMidPoint As Integer
        Get
            If _DescriptionMidPoint = -1 Then
                Dim txtwidth As Integer = TextRenderer.MeasureText(Description, Font).Width
                ' Half the measured width minus 3. CInt rounds half to even, so a width of 81
                ' gives 40 - 3 = 37.
                _DescriptionMidPoint = CInt(txtwidth / 2) - 3
            End If
            Return _DescriptionMidPoint
        End Get
    End Property

    Private ReadOnly Property DescriptionWidth As Integer
        Get
            If _DescriptionWidth = -1 Then _DescriptionWidth = TextRenderer.MeasureText(Description, Font).Width
            Return _DescriptionWidth
        End Get
    End Property

    Public ReadOnly Property Columns As List(Of VeltaNoRibbonTabSectionColumn)
        Get
            Return _Columns
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the maximum large item that should be on any column in the section. the default is the parent RibbonTab MaxLargeItemPerColumn property.
    ''' </summary>
    ''' <value>An integer value</value>
    ''' <returns>An integer value</returns>
    Public Property MaxLargeItemsPerColumn As Integer
        Get
            ' The checks run in order. With item texts hidden, every column holds one large item;
            ' otherwise the section's own positive value wins, then the parent tab's value, then
            ' 4.
            Select Case True
                Case VeltaNoGlobalStuff.Session.ShowRibbonItemTexts = False
                    Return 1
                Case _MaxLargeItemsPerColumn > 0
                    Return _MaxLargeItemsPerColumn
                Case ParentRibbonTab IsNot Nothing
                    Return ParentRibbonTab.MaxLargeItemsPerColumn
                Case Else
                    Return 4
            End Select
        End Get
        Set(value As Integer)
            ' Values above 4 are clamped to 4. Zero or a negative value is stored as given, and
            ' the getter then falls back past it.
            If value > 4 Then value = 4
            _MaxLargeItemsPerColumn = value
        End Set
    End Property

    Public ReadOnly Property NumberOfColumnsOfLargeItems As Integer
        Get
            Dim returnValue As Integer = 0
            For Each col As VeltaNoRibbonTabSectionColumn In Columns
                ' Counts the columns whose reference size is Large, not the items in them.
                If col.ReferenceSize = Sizes.Large Then returnValue += 1
            Next
            Return returnValue
        End Get
    End Property

    Private Shared _StandardSeparatorBrush As SolidBrush
    Private Shared _DarkModeSeparatorBrush As SolidBrush
    Private ReadOnly Property SeparatorBrush As SolidBrush
        Get
            ' The two brushes are shared by all sections and are created once, the first time any
            ' section needs one. Because they are shared, no single section should dispose them.
            If _StandardSeparatorBrush Is Nothing OrElse _DarkModeSeparatorBrush Is Nothing Then
                _StandardSeparatorBrush = New SolidBrush(Color.FromArgb(255, 100, 100, 100))
                _DarkModeSeparatorBrush = New SolidBrush(Color.FromArgb(255, 200, 200, 200))
            End If
            Select Case True
                ' The brush is chosen on every read, so a change to DarkMode takes effect at the
                ' next draw without rebuilding anything.
                Case VeltaNoGlobalStuff.Session.DarkMode = False
                    Return _StandardSeparatorBrush
                Case Else
                    Return _DarkModeSeparatorBrush
            End Select
        End Get
    End Property
#End Region

#Region "Methods"
    Public Sub InitialiseRibbonTabSectionDisplay()
        ' First pass: each displayed item joins the rightmost column of its own size while that
        ' column has room; otherwise it starts a new column.
        For Each Item As VeltaNoRibbonItem In RibbonItems
            Dim col As VeltaNoRibbonTabSectionColumn = GetOrAddColumn(Item)
            col.AddToColumn(Item)
        Next

        ' Sizing runs as a separate second pass, so every displayed item already has its column
        ' before any item is sized.
        For Each Item As VeltaNoRibbonItem In RibbonItems
            Item.SetSize()
        Next
    End Sub

    Public Sub Draw(RibbonGraphics As Graphics)
        ' A section with no displayed items draws nothing, not even a separator.
        If Displayed = False Then Exit Sub
        'Draw separator
        If Index > 0 And RibbonItems.Count > 0 Then
            ' The separator sits in the gap before the section. For example, Left 320 gives X =
            ' 320 - 20 + 3 = 303, and DrawSeparator puts the line at 311.
            Dim separatorLocation As Point = New Point(DisplayedArea.Left - SectionSpacing + 3, 0)
            DrawSeparator(RibbonGraphics, separatorLocation)
        End If

        'Draw RibbonItems
        For Each rib As VeltaNoRibbonItem In RibbonItems
            rib.Draw(RibbonGraphics)
        Next
    End Sub

    Private Sub DrawSeparator(RibbonGraphics As Graphics, SeperatorLocation As Point)
        Dim extraLength As Integer
        Select Case VeltaNoGlobalStuff.Session.ShowRibbonItemTexts
            Case True
                ' The line is shortened at both ends by 20 pixels, or by 15 when item texts are
                ' hidden, scaled by the Windows text scaling ratio. A ratio of 1.5 with texts
                ' shown gives 30.
                extraLength = CInt(20 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio)
            Case Else
                extraLength = CInt(15 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio)
        End Select

        ' The vertical line runs from the tab header's height plus the margin down to the ribbon's
        ' height minus the margin, 8 pixels right of the given point.
        Dim p1 As New Point(SeperatorLocation.X + 8, ParentRibbonTab.Height + extraLength)
        Dim p2 As New Point(SeperatorLocation.X + 8, RibbonTemplate.ParentRibbon.RibbonHeight - extraLength)
        Using sectionSeparatorPen As New Pen(SeparatorBrush, 1)
            RibbonGraphics.DrawLine(sectionSeparatorPen, p1, p2)
        End Using
    End Sub

    Private Sub DrawDescription(RibbonGraphics As Graphics)
        ' Nothing is drawn for blank text or for text wider than the section, so the description
        ' never overflows its columns.
        If Description.Trim = "" Then Exit Sub
        If DescriptionWidth > Width Then Exit Sub
        ' Centred on the section and drawn 72 pixels below Top. For example, Left 320, Width 100
        ' and a midpoint of 37 give X = 320 + 50 - 37 = 333.
        RibbonGraphics.DrawString(Description, Font, TextBrush,
                        New Point(Left + CInt(Width / 2) - DescriptionMidPoint, Top + 72))
    End Sub

    Public Function HitTest(MousePosition As Point, MouseAction As VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions) As Boolean
        ' The first item that reports a hit ends the search, so overlapping items resolve in list
        ' order.
        For Each ribbonitem In RibbonItems
            If ribbonitem.HitTest(MousePosition, MouseAction) Then
                If MouseAction = VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions.MouseHover Then
                    ' Only a hover updates the tooltip and records the item on the ribbon. Any
                    ' other hit just returns True for the caller to act on.
                    ribbonitem.RibbonTemplate.ParentRibbon.SetToolTipText(ribbonitem(True), ribbonitem.ItemDescription, MousePosition)
                    ribbonitem.RibbonTemplate.ParentRibbon.PreviousItemHit = ribbonitem
                End If
                Return True
            End If
        Next
        Return False
    End Function

    '************************************** Add and get Items ****************************************

    '**************************  Create or Get Methods ****************************

    ''' <summary>
    ''' Gets, or creates a VeltaNoRibbonItem.
    ''' </summary>
    ''' <param name="MultipleCallerStatus">The way multiple invocators of the function obect are handled(See <see cref="MulipleCallersStatuses">MulipleCallersStatuses</see> for details).</param>
    ''' <param name="ExecuteOnce">A boolean value. </param>
    ''' <param name="IconName">The icon name to be displayed for the RibbonItem.</param>
    ''' <param name="ItemSize">The desired size item.</param>
    ''' <param name="ItemText">The text to display for the RibbonItem</param>
    ''' <param name="CallerObject">The caller object executing the function.</param>
    ''' <param name="FunctionCall">The function to be called when the RibbonItem is pressed</param>
    ''' <param name="InContextualMenu">A boolean value telling if the command should be in a contextual menu.</param>
    ''' <param name="CanToggle">True if the RibbonItem or the ContextualMenuItem can Toggle, false if not</param>
    ''' <param name="ShortCutKeys">The shortcut keys.</param>
    ''' <returns>A VeltaNoRibbonItem</returns>
    Public Function GetorCreateRibbonItem(Optional MultipleCallerStatus As MulipleCallersStatuses = MulipleCallersStatuses.Disallowed, Optional ExecuteOnce As Boolean = False,
                                          Optional IconName As String = "", Optional ItemSize As Sizes = Sizes.Large,
                                          Optional ItemText As String = "", Optional CallerObject As VeltaNoInterfaces.IVeltaNoMenuCaller = Nothing,
                                          Optional FunctionCall As String = "", Optional InContextualMenu As Boolean = False,
                                          Optional CanToggle As Boolean = False,
                                          Optional ShortCutKeys As HashSet(Of System.Windows.Forms.Keys) = Nothing,
                                          Optional IsIdleFunction As Boolean = False,
                                          Optional DefaultImageTextName As String = "") As VeltaNoRibbonItem
        Dim returnItem As VeltaNoRibbonItem = Nothing
        ' An idle function must be owned by the parent form, otherwise an exception is thrown. An
        ' idle item the ribbon already knows is reused before this section is searched.
        If IsIdleFunction Then
            If IsCallerObjectVeltaNoForm(CallerObject) = False Then _
            Throw New Exception("A RibbonItem set as an IdleFunction does not have the parent Form as a callerObject." & vbCrLf & "Function call: " & FunctionCall)
            returnItem = ParentRibbonTab.ParentRibbonTemplate.ParentRibbon.GetIdleItemByFunctionCall(FunctionCall)
        End If

        If returnItem Is Nothing Then
            returnItem = GetRibbonItemByFunctionCall(FunctionCall)
            If returnItem Is Nothing Then
                returnItem = New VeltaNoRibbonItem(Me, MultipleCallerStatus, ExecuteOnce, IconName,
                                                  ItemSize, ItemText, CallerObject, FunctionCall,
                                                  InContextualMenu, ShortCutKeys, CanToggle, "")
            Else
                ' An existing item with the same function call gets the new caller, and the item
                ' returned by AddCallerObject replaces the one found.
                returnItem = returnItem.AddCallerObject(CallerObject)
            End If
        Else
            ' A reused idle item has its text reset and is placed in this section.
            ' AddToRibbonItems ignores it if the section already holds that function call.
            returnItem.ResetItem(ItemText)
            AddToRibbonItems(returnItem)
        End If


        ' Idle items, whether reused or new, are passed to the ribbon's idle list on every call.
        If IsIdleFunction And IsCallerObjectVeltaNoForm(CallerObject) Then _
        ParentRibbonTab.ParentRibbonTemplate.ParentRibbon.AddToIdleItems(returnItem)
        ' ItemShortText is overwritten on every call, including for existing items, so leaving out
        ' DefaultImageTextName replaces any earlier text with the default.
        returnItem.ItemShortText = DefaultImageTextName
        Return returnItem
    End Function

    Public Function GetorCreateRibbonItem(MultipleCallerStatus As MulipleCallersStatuses, ExecuteOnce As Boolean,
                                          IconName As String, ItemSize As Sizes, CompositionRule As VeltaNoCompositionRule,
                                          CallerObject As VeltaNoInterfaces.IVeltaNoMenuCaller,
                                          FunctionCall As String, Optional InContextualMenu As Boolean = False,
                                          Optional CanToggle As Boolean = False,
                                          Optional ShortCutKeys As HashSet(Of System.Windows.Forms.Keys) = Nothing,
                                          Optional IsIdleFunction As Boolean = False) _
            As VeltaNoRibbonItem
        ' Searches only this section by function call and builds a new item from a composition
        ' rule instead of a text.
        Dim returnItem As VeltaNoRibbonItem = GetRibbonItemByFunctionCall(FunctionCall)
        If returnItem Is Nothing Then
            returnItem = New VeltaNoRibbonItem(Me, MultipleCallerStatus, ExecuteOnce, IconName,
                                              ItemSize, CompositionRule, CallerObject, FunctionCall,
                                              InContextualMenu, ShortCutKeys, CanToggle)
        Else
            returnItem = returnItem.AddCallerObject(CallerObject)
        End If
        Return returnItem
    End Function


    Public Function GetorCreateRibbonItem(MultipleCallerStatus As MulipleCallersStatuses, ExecuteOnce As Boolean,
                                          IconName As String, ItemSize As Sizes, ExplorerQuery As VeltaNoExplorerQuery,
                                          CallerObject As VeltaNoInterfaces.IVeltaNoMenuCaller,
                                          FunctionCall As String, Optional InContextualMenu As Boolean = False,
                                          Optional CanToggle As Boolean = False,
                                          Optional ShortCutKeys As HashSet(Of System.Windows.Forms.Keys) = Nothing,
                                          Optional IsIdleFunction As Boolean = False) _
            As VeltaNoRibbonItem
        ' Same flow as the overload above, with an explorer query passed to the new item.
        Dim returnItem As VeltaNoRibbonItem = GetRibbonItemByFunctionCall(FunctionCall)
        If returnItem Is Nothing Then
            returnItem = New VeltaNoRibbonItem(Me, MultipleCallerStatus, ExecuteOnce, IconName,
                                              ItemSize, ExplorerQuery, CallerObject, FunctionCall,
                                              InContextualMenu, ShortCutKeys, CanToggle)
        Else
            returnItem = returnItem.AddCallerObject(CallerObject)
        End If
        Return returnItem
    End Function

    Public Function GetorCreateRibbonItem(MultipleCallerStatus As MulipleCallersStatuses, ExecuteOnce As Boolean,
                                          IconName As String, ItemSize As Sizes,
                                          ItemText As String, CallerObject As VeltaNoInterfaces.IVeltaNoMenuCaller,
                                          FunctionCall As String, InContextualMenu As Boolean,
                                          ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder,
                                          ValueHolderReferenceParent As VeltaNoObject,
                                          Optional CanToggle As Boolean = False,
                                          Optional ShortCutKeys As HashSet(Of System.Windows.Forms.Keys) = Nothing,
                                          Optional IsIdleFunction As Boolean = False,
                                          Optional ItemShortText As String = "") As VeltaNoRibbonItem
        Dim returnItem As VeltaNoRibbonItem = Nothing

        ' Same idle rules as the first overload, except that a reused idle item keeps its text:
        ' only AddToRibbonItems is applied to it.
        If IsIdleFunction Then
            If IsCallerObjectVeltaNoForm(CallerObject) = False Then _
            Throw New Exception("A RibbonItem set as an IdleFunction does not have the parent Form as a callerObject." & vbCrLf & "Function call: " & FunctionCall)
            returnItem = ParentRibbonTab.ParentRibbonTemplate.ParentRibbon.GetIdleItemByFunctionCall(FunctionCall)
        End If

        If returnItem Is Nothing Then
            returnItem = GetRibbonItemByFunctionCall(FunctionCall)
            If returnItem Is Nothing Then
                ' New items here are value-holder items bound to ValueHolder and its reference
                ' parent.
                returnItem = New VeltaNoValueHolderRibbonItem(Me, MultipleCallerStatus, ExecuteOnce, IconName,
                                                             ItemSize, ItemText, CallerObject, FunctionCall,
                                                             InContextualMenu, ShortCutKeys, ValueHolder,
                                                             ValueHolderReferenceParent,
                                                             CanToggle)
            Else
                returnItem = returnItem.AddCallerObject(CallerObject)
            End If
        Else
            AddToRibbonItems(returnItem)
        End If
        If IsIdleFunction And IsCallerObjectVeltaNoForm(CallerObject) Then _
        ParentRibbonTab.ParentRibbonTemplate.ParentRibbon.AddToIdleItems(returnItem)
        ' As in the first overload, ItemShortText is overwritten on every call.
        returnItem.ItemShortText = ItemShortText
        Return returnItem
    End Function

    Public Sub ReplaceRibbonItem(SourceRibbonItem As VeltaNoRibbonItem)
        ' Only the first item with the same function call is swapped, and it keeps its position.
        ' The loop ends right after the list changes, because continuing a For Each over a
        ' modified List would throw.
        For Each itm As VeltaNoRibbonItem In _RibbonItems
            If itm.FunctionCall = SourceRibbonItem.FunctionCall Then
                _RibbonItems.Insert(_RibbonItems.IndexOf(itm), SourceRibbonItem)
                _RibbonItems.Remove(itm)
                ' The new item is told its owning section. When nothing matches, the call does
                ' nothing.
                SourceRibbonItem.ParentRibbonTabSection = Me
                Exit Sub
            End If
        Next
    End Sub

    Public Sub AddToRibbonItems(RibbonItem As VeltaNoRibbonItem)
        If RibbonItem Is Nothing Then Exit Sub
        ' Duplicates are judged by function call across all items, hidden ones included, so a
        ' second item for the same call is silently ignored.
        If GetRibbonItemByFunctionCall(RibbonItem.FunctionCall) IsNot Nothing Then Exit Sub
        _RibbonItems.Add(RibbonItem)
        RibbonItem.ParentRibbonTabSection = Me
        ' The template-wide dictionary keeps the first item registered for each function call
        ' across all sections; later items for that call are not added to it.
        If ParentRibbonTab.ParentRibbonTemplate.AllRibbonItemsByFunctionCall.ContainsKey(RibbonItem.FunctionCall) Then Exit Sub _
        Else _
  ParentRibbonTab.ParentRibbonTemplate.AllRibbonItemsByFunctionCall.Add(RibbonItem.FunctionCall, RibbonItem)
    End Sub


    ''' <summary>
    ''' Gets the last RibbonItem with the corresponding <paramref name="FunctionCall"></paramref>FunctionCall</summary>
    ''' <param name="FunctionCall">A string variable(can be a fully qualified method name or
    ''' a classname.methodname(samplecase used for the methods dictionary of the module VeltaNoGetSetMethodsAndSuchStuff)</param>
    ''' <returns>returns a RibbonItem object or nothing(null)</returns>
    Public Function GetRibbonItemByFunctionCall(FunctionCall As String) As VeltaNoRibbonItem
        ' Searches from the end and includes hidden items, so the most recently added match wins.
        For i As Integer = _RibbonItems.Count - 1 To 0 Step -1
            Dim Item As VeltaNoRibbonItem = _RibbonItems(i)
            If Item.FunctionCall = FunctionCall Then Return Item
        Next
        Return Nothing
    End Function

    Public Sub RemoveRibbonItemByFunctionCall(FunctionCall As String)
        ' Only the last matching item is removed; the columns and the template dictionary are left
        ' as they are.
        For i As Integer = _RibbonItems.Count - 1 To 0 Step -1
            Dim Item As VeltaNoRibbonItem = _RibbonItems(i)
            If Item.FunctionCall = FunctionCall Then
                _RibbonItems.Remove(Item)
                Exit For
            End If
        Next
    End Sub

    Private Function GetOrAddColumn(ReferenceRibbonItem As VeltaNoRibbonItem) As VeltaNoRibbonTabSectionColumn
        ' For example, with MaxItemsPerColumn 3, a fourth small item finds the rightmost small
        ' column full and starts a new column. A large item never joins a small column.
        If ReferenceRibbonItem Is Nothing Then Return Nothing
        Dim FarthestRigtColumnOfReferenceSize As VeltaNoRibbonTabSectionColumn =
                GetFarthestRightColumOfReferenceSize(ReferenceRibbonItem.ItemSize)
        If FarthestRigtColumnOfReferenceSize Is Nothing Then
            Return New VeltaNoRibbonTabSectionColumn(ReferenceRibbonItem)
        End If
        If FarthestRigtColumnOfReferenceSize.RibbonItems.Count < FarthestRigtColumnOfReferenceSize.MaxItemsPerColumn Then
            Return FarthestRigtColumnOfReferenceSize
        Else
            Return New VeltaNoRibbonTabSectionColumn(ReferenceRibbonItem)
        End If
    End Function

    Private Function GetFarthestRightColumOfReferenceSize(ItemSize As Sizes) As VeltaNoRibbonTabSectionColumn
        ' Scans from the right, so the newest column of that size is the one reused.
        For i As Integer = Columns.Count - 1 To 0 Step -1
            Dim Column As VeltaNoRibbonTabSectionColumn = Columns.Item(i)
            If Column.ReferenceSize = ItemSize Then Return Column
        Next
        Return Nothing
    End Function

    Private Sub SetItemSizeForSingleItemColumnWithText()
        ' Does nothing when item texts are hidden; otherwise it visits every item of every column
        ' in column order.
        If VeltaNoGlobalStuff.Session.ShowRibbonItemTexts = False Then Exit Sub
        For Each clmn As VeltaNoRibbonTabSectionColumn In Columns
            For Each rbnmItm As VeltaNoRibbonItem In clmn.RibbonItems
                rbnmItm.SetSizeAccordingToColumnItemsWithTexts()
            Next
        Next
    End Sub

    Public Function GetSizingReferenceColumn(ReferenceItem As VeltaNoRibbonItem) As VeltaNoRibbonTabSectionColumn
        ' Returns the leftmost column whose reference size equals the item's size. When no column
        ' matches, the item's own ReferenceColumn is returned.
        For Each item As VeltaNoRibbonTabSectionColumn In Columns
            If item.ReferenceSize = ReferenceItem.ItemSize Then Return item
        Next
        For i As Integer = Columns.Count - 1 To 0 Step -1
            Dim column As VeltaNoRibbonTabSectionColumn = Columns(i)
            If column.ReferenceSize = ReferenceItem.ItemSize Then Return column
        Next
        Return ReferenceItem.ReferenceColumn
    End Function

#End Region


End Class
