''' <summary>
''' Represents one command button on a ribbon: it stores the label, icon name, size class, on/off
''' status, a function-call string and the list of objects that carry out that call. SetSize first
''' clears the cached geometry, then picks a width and height from the text-display setting, the
''' size class, the item's column and the screen text-scaling ratio. The position properties then
''' work out Top, icon, text and active rectangles relative to the column, cache them, and shift
''' each returned copy by the tab's ItemsTrayOffSet. Drawing uses those rectangles to paint an
''' optional hover fill or active border, then the icon, then the text. HitTest feeds mouse events
''' in, and a MouseUp on the item that last saw MouseDown runs IconOrMenuClicked, which updates
''' toggle or idle status and passes the call to each caller.
''' </summary>
Public Class VeltaNoRibbonItem


#Region "Declarations"
    ''' <summary>
    ''' Shared by every item and keyed by source image; in this class it is only reached through the
    ''' ScaledIcons property.
    ''' </summary>
    Private Shared _ScaledIcons As New Dictionary(Of Image, Image)
    ''' <summary>
    ''' Corner radii before scaling; SetSizeWithoutTextDisplay multiplies them by the text-scaling
    ''' ratio, so a ratio of 1.5 turns 4 into 6.
    ''' </summary>
    Private Enum BorderRadiusValues
        ForSmallAndMedium = 3
        ForLarge = 4
    End Enum

    ''' <summary>
    ''' Plain-text item: the caller supplies the label and an optional description, which is stored
    ''' before the shared initialiser runs.
    ''' </summary>
    Sub New(ByVal ParentSection As VeltaNoRibbonTabSection, ByVal MultipleCallerStatus As MulipleCallersStatuses,
            ByVal ExecuteOnce As Boolean, ByVal IconName As String, ByVal ItemSize As Sizes,
            ByVal ItemText As String, CallerObject As IVeltaNoMenuCaller, ByVal FunctionCall As String,
            ByVal InContextualMenu As Boolean, Optional ByVal ShortCutKeys As HashSet(Of Keys) = Nothing,
            Optional ByVal CanToggle As Boolean = False, Optional ByVal ItemDescription As String = "")

        _ItemDescription = ItemDescription
        InitialiseRibbonItem(ParentSection, MultipleCallerStatus, ExecuteOnce, IconName, ItemSize,
                             ItemText, CallerObject, FunctionCall, InContextualMenu, ShortCutKeys, CanToggle)
    End Sub

    'called beacause the caller is a composed instruction
    Sub New(ByVal ParentSection As VeltaNoRibbonTabSection, ByVal MultipleCallerStatus As MulipleCallersStatuses,
            ByVal ExecuteOnce As Boolean, ByVal IconName As String, ByVal ItemSize As Sizes,
            CompositionRule As VeltaNoCompositionRule, CallerObject As IVeltaNoMenuCaller, ByVal FunctionCall As String,
            ByVal InContextualMenu As Boolean, ByVal ShortCutKeys As HashSet(Of Keys),
            Optional ByVal CanToggle As Boolean = False)

        ' The rule is stored first because the initialiser call below reads the label back through
        ' Me.CompositionRule; IconOrMenuClicked later uses the rule to pick a query to run.
        _CompositionRule = CompositionRule
        _ItemDescription = CompositionRule.Description
        InitialiseRibbonItem(ParentSection, MultipleCallerStatus, ExecuteOnce, IconName, ItemSize,
                             Me.CompositionRule.DisplayedLabel, CallerObject, FunctionCall, InContextualMenu,
                             ShortCutKeys, CanToggle)
    End Sub

    ''' <summary>
    ''' Query-backed item: the query's Name becomes the label and its Description the item
    ''' description, so the query must be assigned before InitialiseRibbonItem runs.
    ''' </summary>
    Sub New(ByVal ParentSection As VeltaNoRibbonTabSection, ByVal MultipleCallerStatus As MulipleCallersStatuses,
            ByVal ExecuteOnce As Boolean, ByVal IconName As String, ByVal ItemSize As Sizes,
            ExplorerQuery As VeltaNoExplorerQuery, CallerObject As IVeltaNoMenuCaller, ByVal FunctionCall As String,
            ByVal InContextualMenu As Boolean, ByVal ShortCutKeys As HashSet(Of Keys),
            Optional ByVal CanToggle As Boolean = False)

        _ExplorerQuery = ExplorerQuery
        _ItemDescription = Me.ExplorerQuery.Description
        InitialiseRibbonItem(ParentSection, MultipleCallerStatus, ExecuteOnce, IconName, ItemSize,
                             Me.ExplorerQuery.Name, CallerObject, FunctionCall, InContextualMenu, ShortCutKeys, CanToggle)
    End Sub

    ''' <summary>
    ''' Shared by all three constructors; it copies the arguments into fields and registers the item
    ''' with its section.
    ''' </summary>
    Private Sub InitialiseRibbonItem(ByVal ParentSection As VeltaNoRibbonTabSection, ByVal MultipleCallerStatus As MulipleCallersStatuses,
                                     ByVal ExecuteOnce As Boolean, ByVal IconName As String, ByVal ItemSize As Sizes,
                                     ByVal ItemText As String, CallerControl As IVeltaNoMenuCaller, ByVal FunctionCall As String,
                                     ByVal InContextualMenu As Boolean, ByVal ShortCutKeys As HashSet(Of Keys), ByVal CanToggle As Boolean)

        _FunctionCall = FunctionCall
        ' Registration runs before the other fields are set, so at that point the section sees an
        ' item with only FunctionCall filled; a Nothing section skips registration entirely.
        If ParentSection IsNot Nothing Then ParentSection.AddToRibbonItems(Me)
        _MultipleCallerStatus = MultipleCallerStatus
        _ExecuteOnce = ExecuteOnce
        _IconName = IconName
        _ItemText = ItemText
        _ItemSize = ItemSize
        ' The first caller is added without a duplicate check, and it may be Nothing;
        ' IconOrMenuClicked skips Nothing entries. AddCallerObject adds later callers.
        _CallerObjects.Add(CallerControl)
        _InContextualMenu = InContextualMenu
        _CanToggle = CanToggle
    End Sub

    ''' <summary>
    ''' Only three distinct values exist (15, 25, 40), and every other name is an alias, so a Select
    ''' on Small, Medium and Large covers all members.
    ''' </summary>
    Enum Sizes
        [Small] = 15
        [Medium] = 25
        [Large] = 40
        Normal = Medium
        LargeTextAndIcon = Large
        LargeIcon = Large
        One = Small
        ButtonOnly = Small
    End Enum

    ''' <summary>
    ''' Every member equals either Active or Inactive, so the item is really two-state; a comparison
    ''' with any alias behaves the same as one with its base value.
    ''' </summary>
    Enum Statuses
        Inactive
        Active
        Checked = Active
        Selected = Active
        Locked = Active
        Clicked = Active
        Toggled = Active
        Activated = Active
        Pressed = Active
        DownState = Active
        ContainedDown = Active
        ItemClicked = Active
        ActiveShortcut = Active
        RibbonButtonChecked = Active
        Enabled = Active
        AwaitingExecution = Active
        Unchecked = Inactive
        NotChecked = Inactive
        Unselected = Inactive
        Unlocked = Inactive
        Normal = Inactive
        Idle = Inactive
        Disable = Inactive
        NotEnabled = Inactive
        InactiveShortcut = Inactive
        RibbonButtonNotChecked = Inactive
        Deactivated = Inactive
        ItemNotClicked = Inactive
        NotContainedNoIcon = Inactive
        Updated = Inactive
        None = Inactive
    End Enum

    ''' <summary>
    ''' -1 means not yet computed; ResetCashedValues puts it back to -1.
    ''' </summary>
    Private _Top As Integer = -1
    Public ReadOnly Property Top As Integer
        Get
            If _Top = -1 Then
                ' Starts just below the tab's displayed area plus a 5-pixel gap scaled by the text
                ' ratio. For example, with a bottom of 100, a ratio of 1 and two earlier items of
                ' height 20 each, the third item gets 100 + 5 + 40 = 145.
                _Top = ParentRibbonTabSection.ParentRibbonTab.DisplayedArea.Bottom + _
                       CInt(5 * GetWindowsTextScalingRatio())

                ' Stacks this item under every item listed before it in its column; the loop stops
                ' at this item, so heights of later items never count.
                For Each R In ReferenceColumn.RibbonItems
                    If R IsNot Me Then
                        _Top += R.Height
                    Else
                        Exit For
                    End If
                Next

                ' A lone item in its column is pushed down a little more: 8 scaled pixels when
                ' texts are shown, 4 when they are not.
                If IsSingleItemInColumn Then
                    If Session.ShowRibbonItemTexts Then
                        _Top += CInt(8 * GetWindowsTextScalingRatio())
                    Else
                        _Top += CInt(4 * GetWindowsTextScalingRatio())
                    End If
                End If
            End If

            Return _Top
        End Get
    End Property


    Public ReadOnly Property Left As Integer
        Get
            ' Returning Nothing from an Integer property yields 0 for items not yet placed in a
            ' column.
            If ReferenceColumn Is Nothing Then Return Nothing
            Return ReferenceColumn.Left
        End Get
    End Property

    Private _Width As Integer
    Public Property Width() As Integer
        Get
            ' A hidden item reports zero width, so layouts that add up widths leave no gap for it,
            ' while the stored width is kept for when it shows again.
            Select Case Displayed
                Case True
                    Return _Width
            End Select
            Return 0
        End Get
        Set(ByVal value As Integer)
            _Width = value
        End Set
    End Property

    Private _Height As Integer
    Public Property Height() As Integer
        Get
            Return _Height
        End Get
        Set(ByVal value As Integer)
            _Height = value
        End Set
    End Property

    Private _Enabled As Boolean = True
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change repaints the ribbon.
            If _Enabled = value Then Exit Property
            _Enabled = value
            InvalidateRibbon()
        End Set
    End Property

    Private _ItemText As String
    ''' <summary>
    ''' With the default True, the shortcut label is appended after a space, so "Save" with
    ''' ControlKey and S gives "Save (CTRL + S)". With no shortcut, the result is the text followed
    ''' by one trailing space.
    ''' </summary>
    Public Property ItemText(Optional ByVal WithShortCutKeys As Boolean = True) As String
        Get
            Select Case WithShortCutKeys
                Case Is = False
                    Return _ItemText
            End Select

            Return _ItemText & " " & GetShortCutLabel()
        End Get
        Set(ByVal value As String)
            _ItemText = value
        End Set
    End Property

    Private _ItemShortText As String = ""
    Public Property ItemShortText() As String
        Get
            ' An empty or whitespace-only short text falls back to the full text without shortcut
            ' keys, which is what layout and drawing then measure.
            If _ItemShortText.Trim = "" Then
                Return ItemText(False)
            End If
            Return _ItemShortText
        End Get
        Set(ByVal value As String)
            _ItemShortText = value
        End Set
    End Property

    Private _ItemDescription As String = ""
    Public Property ItemDescription() As String
        Get
            Return _ItemDescription
        End Get
        Set(ByVal value As String)
            _ItemDescription = value
        End Set
    End Property

    Private _ItemSize As Sizes
    Public Property ItemSize() As Sizes
        Get
            Return _ItemSize
        End Get
        Set(ByVal value As Sizes)
            _ItemSize = value
        End Set
    End Property

    Private _Status As Statuses = VeltaNoRibbonItem.Statuses.Inactive
    Public Overridable Property Status() As Statuses
        Get
            Return _Status
        End Get
        Set(ByVal value As Statuses)
            ' As with Enabled, only a real change triggers a ribbon repaint.
            If _Status = value Then Exit Property
            _Status = value
            InvalidateRibbon()
        End Set
    End Property

    Private _CanToggle As Boolean
    Public Property CanToggle() As Boolean
        Get
            Return _CanToggle
        End Get
        Set(ByVal value As Boolean)
            _CanToggle = value
        End Set
    End Property

    ''' <summary>
    ''' Only Allowed, Disallowed and Compulsory are distinct; Displayed shows Allowed items always,
    ''' Compulsory items only with more than one caller, and Disallowed items only with exactly one.
    ''' </summary>
    Enum MulipleCallersStatuses
        Allowed
        Disallowed
        Compulsory
        Specific = Disallowed
        NonSpecific = Allowed
        OnlyOneCaller = Disallowed
        SingleMenuCaller = Disallowed
        SingleCaller = Disallowed
        SingleCall = Disallowed
        OneCaller = Disallowed
        MultipleControlClass = Allowed
        None = Allowed
        MultipleMenuCallers = Allowed
        SingleItemOfManyAllowed = Allowed
        AnySelection = Allowed
        Multiple = Allowed
        MultiItemsAllowed = Allowed
        allow_one_or_more_callers = Allowed
        MultiSelectionsOnly = Compulsory
        allow_two_or_more_callers = Compulsory
    End Enum

    Private _MultipleCallerStatus As MulipleCallersStatuses = MulipleCallersStatuses.Disallowed
    Public ReadOnly Property MultipleCallerStatus() As MulipleCallersStatuses
        Get
            Return _MultipleCallerStatus
        End Get
    End Property

    Private _ExecuteOnce As Boolean = False
    Public Property ExecuteOnce() As Boolean
        Get
            Return _ExecuteOnce
        End Get
        Set(ByVal value As Boolean)
            _ExecuteOnce = value
        End Set
    End Property

    Private _MouseOver As Boolean = False
    Public Property MouseOver() As Boolean
        Get
            Return _MouseOver
        End Get
        Set(ByVal value As Boolean)
            If value = _MouseOver Then
                Exit Property
            End If

            ' Setting any item's hover state first clears hover on the other items, so at most one
            ' item shows it; the check skips the clear while the template reports that it is
            ' already clearing.
            If Not RibbonTemplate.ClearingMouseOver Then
                RibbonTemplate.ClearMouseOverItems()
            End If
            _MouseOver = value
            ' A disabled item never keeps mouse-over, even when asked to set it, though the ribbon
            ' is still repainted.
            If Not Enabled Then
                _MouseOver = False
            End If
            If _MouseOver Then
                ' The tab's flag is only raised here, never lowered.
                ParentRibbonTabSection.ParentRibbonTab.OneItemHasMouseOver = True
            End If
            InvalidateRibbon()
        End Set
    End Property

    ''' <summary>
    ''' Default corner radius; the SetSize paths overwrite it with a scaled value before drawing
    ''' uses it.
    ''' </summary>
    Private _BorderRadius As Integer = 3
    Private Property BorderRadius() As Integer
        Get
            Return _BorderRadius
        End Get
        Set(ByVal value As Integer)
            _BorderRadius = value
        End Set
    End Property

    ''' <summary>
    ''' One item can serve several callers; IconOrMenuClicked runs the function call on each of
    ''' them, and Displayed counts them against MultipleCallerStatus.
    ''' </summary>
    Private _CallerObjects As New List(Of IVeltaNoMenuCaller)
    Public ReadOnly Property CallerObjects() As List(Of IVeltaNoMenuCaller)
        Get
            Return _CallerObjects
        End Get
    End Property

    Private _FunctionCall As String
    Public Property FunctionCall() As String
        Get
            Return _FunctionCall
        End Get
        Set(ByVal value As String)
            _FunctionCall = value
        End Set
    End Property

    Private _ExplorerQuery As VeltaNoExplorerQuery
    Public ReadOnly Property ExplorerQuery As VeltaNoExplorerQuery
        Get
            Return _ExplorerQuery
        End Get
    End Property

    Private _CompositionRule As VeltaNoCompositionRule
    Public ReadOnly Property CompositionRule As VeltaNoCompositionRule
        Get
            Return _CompositionRule
        End Get
    End Property

    Private _MouseDownOnIcon As Boolean
    Private Property MouseDownOnIcon As Boolean
        Get
            Return _MouseDownOnIcon
        End Get
        Set(value As Boolean)
            _MouseDownOnIcon = value
        End Set
    End Property

    Private _InContextualMenu As Boolean
    Public ReadOnly Property InContextualMenu As Boolean
        Get
            Return _InContextualMenu
        End Get
    End Property

#End Region

#Region "Props"


    Private _CountourLineColor As Color = Color.FromArgb(255, 155, 216, 0)
    Public Property CountourLineColor As Color
        Get
            Return _CountourLineColor
        End Get
        Set(value As Color)
            _CountourLineColor = value
        End Set
    End Property

    ''' <summary>
    ''' Alpha 32 out of 255 makes the active background a faint translucent gray over whatever lies
    ''' behind it.
    ''' </summary>
    Private _ActiveBackColor As Color = Color.FromArgb(32, 120, 120, 120)
    Public Property ActiveBackColor As Color
        Get
            Return _ActiveBackColor
        End Get
        Set(value As Color)
            _ActiveBackColor = value
        End Set
    End Property


    Private Shared _StandardMouseOverBackColor As Color
    Private Shared _DarkModeMouseOverBackColor As Color
    Public ReadOnly Property MouseOverBackColor As Color
        Get
            ' The shared colours are filled in on the first read, because shared Color fields
            ' start out empty.
            If _StandardMouseOverBackColor.IsEmpty OrElse _DarkModeMouseOverBackColor.IsEmpty Then
                _StandardMouseOverBackColor = Color.FromArgb(255, 195, 195, 195)
                _DarkModeMouseOverBackColor = Color.FromArgb(255, 135, 135, 135)
            End If
            Select Case Session.DarkMode
                Case True
                    Return _DarkModeMouseOverBackColor
            End Select

            Return _StandardMouseOverBackColor
        End Get
    End Property

    Private _IconName As String = ""
    Public Property IconName() As String
        Get
            Return _IconName
        End Get
        Set(ByVal value As String)
            _IconName = value
        End Set
    End Property

    ''' <summary>
    ''' Lookup order is the system set, then the environment icons, then the "VeltaNoIcon" fallback,
    ''' so a system icon shadows an environment icon of the same name.
    ''' </summary>
    Public ReadOnly Property StandardModeIconImage As Image
        Get
            Select Case True
                Case Session.StandardModeSystemIcons.ContainsKey(IconName)
                    Return Session.StandardModeSystemIcons(IconName)
                Case Session.Environment.Icons.ContainsKey(IconName)
                    Return Session.Environment.Icons(IconName)
                Case Else
                    Return Session.StandardModeSystemIcons("VeltaNoIcon")
            End Select
        End Get
    End Property


#Region "Icon image Size and Locations"

    ''' <summary>
    ''' Same three-step lookup as StandardModeIconImage, but it uses Session.SystemIcons for the
    ''' first and fallback steps; this is the image actually drawn.
    ''' </summary>
    Public ReadOnly Property IconImage() As Image
        Get
            Select Case True
                Case Session.SystemIcons.ContainsKey(IconName)
                    Return Session.SystemIcons(IconName)
                Case Session.Environment.Icons.ContainsKey(IconName)
                    Return Session.Environment.Icons(IconName)
                Case Else
                    Return Session.SystemIcons("VeltaNoIcon")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Cached in column coordinates, without the tray offset; each read returns a shifted copy, so
    ''' the cache is never offset twice.
    ''' </summary>
    Private _DisplayedArea As Rectangle
    Public ReadOnly Property DisplayedArea() As Rectangle
        Get
            ' Rectangle.IsEmpty is true only when X, Y, Width and Height are all zero, so setting
            ' Width first is enough to stop the DisplayedActiveArea call below from recursing back
            ' into this block.
            If _DisplayedArea.IsEmpty Then
                _DisplayedArea.Width = ReferenceColumn.Width
                _DisplayedArea.Height = Height
                _DisplayedArea.X = Left
                _DisplayedArea.Y = Top

                ' Read only for its side effect of filling the active-area cache while the column
                ' geometry is current.
                Dim NothingVar = Me.DisplayedActiveArea

            End If

            Dim Results = New Rectangle(_DisplayedArea.Location, _DisplayedArea.Size)
            Results.X += ParentRibbonTabSection.ParentRibbonTab.ItemsTrayOffSet

            Return Results
        End Get
    End Property

    Private ReadOnly Property IconImageSize() As Size
        Get
            Dim S As Size
            If _IconImageSize.IsEmpty Then
                Dim IconSize As Integer
                If Session.ShowRibbonItemTexts AndAlso _
                    ItemSize = Sizes.Large AndAlso _
                    IsSingleItemInColumn Then
                    ' A large lone item that shows text gets a fixed 30-pixel icon scaled by the
                    ' text ratio (37.5 rounds to 38 at 1.25). Other items take 60 percent of their
                    ' height, so a height of 25 gives 15 and 40 gives 24.
                    IconSize = 30 * GetWindowsTextScalingRatio()
                Else
                    IconSize = Height * (0.6)
                End If

                ' The size is recomputed on each read from the current Height, which is why
                ' SetSizeAccordingToColumnItemsWithTexts sets Height before it reads this.
                S = New Size(IconSize, IconSize)
            End If
            Return S
        End Get
    End Property

    Private _IconImageSize As Size
    Private _DisplayedIconArea As Rectangle
    Public ReadOnly Property DisplayedIconArea() As Rectangle
        Get
            If _DisplayedIconArea.IsEmpty Then
                ' The icon sits one spacer below Top. A large lone item with text is centred
                ' horizontally, for example Width 60 and icon 30 give Left + 15; any other item is
                ' inset one spacer from the left.
                _DisplayedIconArea.Y = Top + ItemTextSpacer
                _DisplayedIconArea.Size = IconImageSize

                If Session.ShowRibbonItemTexts AndAlso _
                   ItemSize = Sizes.Large AndAlso _
                   IsSingleItemInColumn Then
                    _DisplayedIconArea.X = Left + CInt(Width / 2 - _
                                                   _DisplayedIconArea.Width / 2)
                Else
                    _DisplayedIconArea.X = Left + ItemTextSpacer
                End If

            End If

            Dim Results = New Rectangle(_DisplayedIconArea.Location, _DisplayedIconArea.Size)
            Results.X += ParentRibbonTabSection.ParentRibbonTab.ItemsTrayOffSet
            Return Results
        End Get
    End Property


    Private _DisplayedActiveArea As Rectangle
    Public ReadOnly Property DisplayedActiveArea() As Rectangle
        Get
            If _DisplayedActiveArea.IsEmpty Then
                ' A 2-pixel inset on every side keeps the 2-pixel border pen and the rounded fill
                ' inside the item's area.
                _DisplayedActiveArea.X = Left + 2
                _DisplayedActiveArea.Y = Top + 2
                _DisplayedActiveArea.Width = DisplayedArea.Width - 4
                _DisplayedActiveArea.Height = DisplayedArea.Height - 4
            End If

            Dim Results As New Rectangle(_DisplayedActiveArea.Location,
                                         _DisplayedActiveArea.Size)
            Results.X += ParentRibbonTabSection.ParentRibbonTab.ItemsTrayOffSet
            Return Results
        End Get
    End Property

    Private _DisplayedTextArea As Rectangle
    Public ReadOnly Property DisplayedTextArea() As Rectangle
        Get
            If _DisplayedTextArea.IsEmpty Then

                Dim TextSize As Size = MeasureText(ItemShortText, ItemFont)
                ' DisplayedIconArea.Right already includes the tray offset, so it is subtracted
                ' here to keep the cache in column coordinates; the offset is added back once when
                ' the value is returned.
                _DisplayedTextArea.X = DisplayedIconArea.Right - ParentRibbonTabSection.ParentRibbonTab.ItemsTrayOffSet + ItemTextSpacer
                ' Centres the text vertically: with Height 20 and a text height of 14, Y is Top +
                ' 10 - 7 = Top + 3.
                _DisplayedTextArea.Y = Top + (CInt(Height / 2) - CInt(TextSize.Height / 2))
                _DisplayedTextArea.Width = ItemTextSpacer + TextSize.Width + ItemTextSpacer
                _DisplayedTextArea.Height = TextSize.Height
                ' Large lone items place the text under the icon, centred on the item width,
                ' rather than to the right of it.
                If ItemSize = Sizes.Large AndAlso
                   IsSingleItemInColumn Then
                    _DisplayedTextArea.Y = DisplayedIconArea.Bottom + ItemTextSpacer
                    _DisplayedTextArea.X = Left + (CInt(Width / 2) - CInt(TextSize.Width / 2))
                End If

            End If

            Dim Results As New Rectangle(_DisplayedTextArea.Location,
                                         _DisplayedTextArea.Size)
            Results.X += ParentRibbonTabSection.ParentRibbonTab.ItemsTrayOffSet

            Return Results
        End Get
    End Property

#End Region

    Private _ParentRibbonTabSection As VeltaNoRibbonTabSection
    Public Property ParentRibbonTabSection() As VeltaNoRibbonTabSection
        Get
            Return _ParentRibbonTabSection
        End Get
        Set(ByVal value As VeltaNoRibbonTabSection)
            _ParentRibbonTabSection = value
        End Set
    End Property

    Public ReadOnly Property RibbonTemplate() As VeltaNoMenuAndRibbonTemplate
        Get
            If ParentRibbonTabSection IsNot Nothing Then
                Return ParentRibbonTabSection.RibbonTemplate
            End If
            Return Nothing
        End Get
    End Property

    Private _Displayed As Boolean = True
    Public Property Displayed() As Boolean
        Get
            ' An item hidden explicitly stays hidden whatever its caller count.
            If Not _Displayed Then
                Return False
            End If

            Select Case MultipleCallerStatus
                Case MulipleCallersStatuses.Allowed
                    Return True
                Case MulipleCallersStatuses.Compulsory
                    ' Compulsory needs at least two callers, so a single selection hides the item.
                    If CallerObjects.Count > 1 Then
                        Return True
                    End If
                Case MulipleCallersStatuses.Disallowed
                    If CallerObjects.Count = 1 Then
                        Return True
                    End If
            End Select

            Return False
        End Get
        Set(ByVal value As Boolean)
            _Displayed = value
        End Set
    End Property


    Public ReadOnly Property ShortCutKeys() As HashSet(Of Keys)
        Get
            Dim ResultSet As HashSet(Of Keys)
            Try
                ' Any failure along the parent chain, such as an item not yet attached to a form,
                ' yields Nothing, which GetShortCutLabel treats as no shortcut.
                ResultSet = ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.ParentRibbon.ParentVeltaNoForm.GetKeyBoardShortCutForFunctionCall(FunctionCall)
            Catch ex As Exception
                ResultSet = Nothing
            End Try
            Return ResultSet
        End Get
    End Property


    Private _AssociatedQueryName As String = ""
    Public Property AssociatedQueryName() As String
        Get
            Return _AssociatedQueryName
        End Get
        Set(ByVal value As String)
            _AssociatedQueryName = value

        End Set
    End Property

    Public ReadOnly Property IsIdleItem As Boolean
        Get
            ' Only the ribbon is checked for Nothing; the section, tab and template before it in
            ' the chain are assumed to be present.
            If ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.ParentRibbon IsNot Nothing Then
                Return ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.ParentRibbon.IsIdleItem(Me)
            End If
            Return False
        End Get
    End Property

#End Region

    Private Shared ReadOnly Property ScaledIcons As Dictionary(Of Image, Image)
        Get
            Return _ScaledIcons
        End Get
    End Property

    Private Shared _ItemFont As Font = Nothing
    Private ReadOnly Property ItemFont As Font
        Get
            ' One Arial 9 font is created lazily and shared by all items; it is used both to
            ' measure and to draw text.
            If _ItemFont Is Nothing Then
                _ItemFont = New Font("Arial", 9)
            End If
            Return _ItemFont
        End Get
    End Property

    Private Shared _ItemTextSpacer As Integer = -1
    Private ReadOnly Property ItemTextSpacer() As Integer
        Get
            ' Computed once from the text-scaling ratio and then shared, so a ratio that changes
            ' later is not picked up. A ratio of 1.25 gives 6.25, stored as 6.
            If _ItemTextSpacer < 0 Then
                _ItemTextSpacer = 5 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio
            End If
            Return _ItemTextSpacer
        End Get
    End Property

    Private _ReferenceColumn As VeltaNoRibbonTabSectionColumn
    Public Property ReferenceColumn() As VeltaNoRibbonTabSectionColumn
        Get
            Return _ReferenceColumn
        End Get
        Set(ByVal value As VeltaNoRibbonTabSectionColumn)
            _ReferenceColumn = value
        End Set
    End Property

    Private Shared _StandardEnabledItemTextBrush As New SolidBrush(Color.FromArgb(255, 0, 0, 0))
    Private Shared _DarkModeEnabledItemTextBrush As New SolidBrush(Color.FromArgb(255, 240, 240, 240))
    Private Shared _DisabledItemTextBrush As New SolidBrush(Color.FromArgb(255, 140, 140, 140))
    Private ReadOnly Property ItemTextBrush As SolidBrush
        Get
            ' Disabled items always use the gray brush, whatever the dark-mode setting.
            Select Case True
                Case Enabled
                    Select Case Session.DarkMode
                        Case True
                            Return _DarkModeEnabledItemTextBrush
                    End Select

                    Return _StandardEnabledItemTextBrush
                Case Else
                    Return _DisabledItemTextBrush
            End Select
        End Get
    End Property

    Public ReadOnly Property IsSingleItemInColumn As Boolean
        Get
            Select Case True
                ' Lone means the column holds only this item and either the sizing reference
                ' column allows one item per column or the section has exactly one column of large
                ' items.
                Case ReferenceColumn Is Nothing
                    Return False
                Case (ReferenceColumn.RibbonItems.Count = 1 AndAlso
                      (ParentRibbonTabSection.GetSizingReferenceColumn(Me).MaxItemsPerColumn = 1 OrElse
                       ParentRibbonTabSection.NumberOfColumnsOfLargeItems = 1))
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Private Sub InvalidateRibbon()
        ' Silently does nothing for items not yet attached to a template and ribbon.
        If RibbonTemplate Is Nothing Then Exit Sub
        If RibbonTemplate.ParentRibbon Is Nothing Then Exit Sub
        RibbonTemplate.ParentRibbon.RibbonInvalidate()
    End Sub

    Public Function GetElementaryFunctionCall() As String
        ' Function calls may carry a suffix after "|". "ExecuteQuery|Sales" gives "ExecuteQuery",
        ' and a string with no "|" comes back whole.
        Dim ItemCallComposition() As String = FunctionCall.Split("|")
        Return ItemCallComposition.First
    End Function

    Public Shared Function GetComplexeFunctionCall(ElementaryFunctionCall As String, FunctionCallSpecificity As String) As String
        ' Builds the composite form that GetElementaryFunctionCall splits, for example
        ' "ExecuteQuery" and "Sales" give "ExecuteQuery|Sales".
        Return ElementaryFunctionCall & "|" & FunctionCallSpecificity
    End Function

    ''' <summary>
    ''' True exactly when the caller also implements IVeltaNoUI.
    ''' </summary>
    Public Shared Function IsCallerObjectVeltaNoForm(ByVal CallerObject As IVeltaNoMenuCaller) As Boolean
        Dim US As IVeltaNoUI = TryCast(CallerObject, IVeltaNoUI)
        If US IsNot Nothing Then Return True
        Return False
    End Function


    Private Sub ResetIdleFunctions()
        ' Passes the reset to the owning form; IconOrMenuClicked calls this before it activates an
        ' idle item.
        With ParentRibbonTabSection.ParentRibbonTab
            .ParentRibbonTemplate.ParentRibbon.ParentVeltaNoForm.ResetIdleFunctions()
        End With
    End Sub


    Public Function GetShortCutLabel(Optional ByVal WithoutParenthesis As Boolean = False) As String
        ' Each mention of ShortCutKeys runs the lookup through the form again, and a missing or
        ' empty set gives an empty label.
        If ShortCutKeys Is Nothing Then Return ""
        If ShortCutKeys.Count = 0 Then Return ""

        Dim ResultString As String = ""
        ' Keys are joined with " + " in the set's enumeration order. For example, {ControlKey, S}
        ' becomes "CTRL + S", which is wrapped as "(CTRL + S)" unless WithoutParenthesis is True.
        For Each CurrentKey As Keys In ShortCutKeys
            If ResultString <> "" Then ResultString &= " + "
            ResultString &= GetGenericKeyLabel([Enum].GetName(GetType(Keys), CurrentKey))
        Next CurrentKey

        Dim Results = ResultString
        If WithoutParenthesis = False Then
            Results = "(" & ResultString & ")"
        End If
        Return Results
    End Function

    Private Function GetGenericKeyLabel(CurrentName As String) As String

        ' Only ControlKey and Delete are shortened; every other key keeps its enum name.
        Select Case CurrentName
            Case "ControlKey"
                Return "CTRL"
            Case "Delete"
                Return "DEL"
            Case Else
                Return CurrentName
        End Select
    End Function

#Region "Methods"

    Public Sub ResetItem(ByVal Itemtext As String)
        ' Writes the raw text straight into the field; the cached text rectangle keeps its old
        ' size until ResetCashedValues or SetSize runs.
        _ItemText = Itemtext
    End Sub


    Private Shared Function GetScaledIcon(RibbonItem As VeltaNoRibbonItem) As Image
        If RibbonItem Is Nothing OrElse RibbonItem.IconImage Is Nothing Then Return Nothing

        Dim BaseImage As Image = RibbonItem.IconImage
        Dim WindowsTextScalingRatio As Double = VeltaNoCommonControlTools.GetWindowsTextScalingRatio

        ' At a scaling ratio of 1 the source image is returned as is; otherwise it is redrawn into
        ' a new bitmap the size of the current icon area.
        If WindowsTextScalingRatio = 1 Then Return BaseImage

        Dim ResultBitMap = New Bitmap(RibbonItem.DisplayedIconArea.Width, RibbonItem.DisplayedIconArea.Height)
        Dim Gr As Graphics = Graphics.FromImage(ResultBitMap)
        Dim DisplayArea As Rectangle
        ' Setting the rectangle to Nothing zeroes its position, so the image fills the bitmap from
        ' the top-left corner.
        DisplayArea = Nothing
        DisplayArea.Size = ResultBitMap.Size
        Gr.DrawImage(BaseImage, DisplayArea)
        Gr.Dispose()

        Return ResultBitMap
    End Function

    Private Sub DrawText(RibbonGraphics As Graphics)
        ' Hidden items and ribbons with texts turned off draw no label.
        If Not Displayed Then Exit Sub
        If Not Session.ShowRibbonItemTexts Then Exit Sub

        RibbonGraphics.DrawString(ItemShortText, ItemFont, ItemTextBrush,
                                  New Point(DisplayedTextArea.Left, DisplayedTextArea.Top))
    End Sub

    Public Sub ResetCashedValues()
        ' Clears every geometry cache so that the next read recomputes it from the current sizes
        ' and column; anything that moves or resizes the item must call this first.
        _DisplayedArea = Nothing
        _DisplayedIconArea = Nothing
        _DisplayedTextArea = Nothing
        _DisplayedActiveArea = Nothing
        _Top = -1
    End Sub

    Public Sub SetSize()
        ' The caches are cleared before resizing because Top and the rectangles depend on Height,
        ' Width and the column.
        ResetCashedValues()

        Select Case True
            Case Session.ShowRibbonItemTexts
                SetSizeWithTextDisplay()
            Case Else
                SetSizeWithoutTextDisplay()
        End Select
    End Sub

    Private Sub SetSizeWithTextDisplay()
        ' Sizing with text needs the column, since both lone-item detection and column-based
        ' heights use it; without a column the size stays as it was.
        If ReferenceColumn Is Nothing Then Exit Sub

        Select Case ItemSize
            Case Is = Sizes.Large
                SetSizeAccordingToColumnItemsWithTexts()
            Case Else
                SetSizeForSmallOrMediumItemsWithText()
        End Select
    End Sub

    Private Sub SetSizeForSmallOrMediumItemsWithText()
        ' A fixed scaled square plus the text width, for example at ratio 1 with a spacer of 5 and
        ' a text width of 60: height 20 and width 20 + 5 + 60 + 5 = 90.
        Dim ItemSize As Integer = 20 * GetWindowsTextScalingRatio
        Height = ItemSize
        Width = ItemSize
        Dim TextActualSize As Size = MeasureText(ItemShortText, ItemFont)
        Width += ItemTextSpacer + TextActualSize.Width + ItemTextSpacer
    End Sub

    Private Sub SetSizeForSingleItemColumnWithText()
        If Not Session.ShowRibbonItemTexts Then Exit Sub
        If Not IsSingleItemInColumn Then Exit Sub
        If ItemSize <> VeltaNoRibbonItem.Sizes.Large Then Exit Sub

        ' Height holds the scaled 40-pixel icon zone plus the text line with a spacer on each
        ' side, so a 15-pixel text gives 40 + 5 + 15 + 5 = 65; the width follows the text alone.
        Dim ItemHeight As Integer = 40 * GetWindowsTextScalingRatio
        Height = ItemHeight
        Dim TextActualSize As Size = MeasureText(ItemShortText, ItemFont)
        Height += ItemTextSpacer + TextActualSize.Height + ItemTextSpacer
        Width = ItemTextSpacer + TextActualSize.Width + ItemTextSpacer
    End Sub

    Public Sub SetSizeAccordingToColumnItemsWithTexts()
        If Not Session.ShowRibbonItemTexts Then Exit Sub
        If ItemSize <> VeltaNoRibbonItem.Sizes.Large Then Exit Sub
        If ReferenceColumn Is Nothing Then Exit Sub

        If IsSingleItemInColumn Then
            SetSizeForSingleItemColumnWithText()
        Else
            Dim Column As VeltaNoRibbonTabSectionColumn = _
                ParentRibbonTabSection.GetSizingReferenceColumn(Me)

            Dim ColHeight As Integer
            ' Item height depends on how many items share the sizing reference column: 2 items
            ' give 40, 3 give 27, and 1 or 4 or more give 20, each scaled by the text ratio, with
            ' a matching corner radius.
            Select Case Column.RibbonItems.Count
                Case Is = 2
                    ColHeight = 40 * GetWindowsTextScalingRatio
                    BorderRadius = 4 * GetWindowsTextScalingRatio

                Case Is = 3
                    ColHeight = 27 * GetWindowsTextScalingRatio
                    BorderRadius = 3 * GetWindowsTextScalingRatio

                Case Else
                    ColHeight = 20 * GetWindowsTextScalingRatio
                    BorderRadius = 3 * GetWindowsTextScalingRatio
            End Select

            ' Height must be set before the width is computed, because IconImageSize is derived
            ' from it.
            Height = ColHeight

            Dim TextActualSize As Size = MeasureText(ItemShortText, ItemFont)

            ' For example, 3 items at ratio 1 with a text width of 50 give an icon of 16 (27 ×
            ' 0.6) and a width of 5 + 16 + 5 + 50 + 5 = 81.
            Width = ItemTextSpacer + IconImageSize.Width + ItemTextSpacer +
                    TextActualSize.Width + ItemTextSpacer

        End If
    End Sub

    Private Sub SetSizeWithoutTextDisplay()
        Dim ItemWidth As Integer
        Dim ItemHeight As Integer
        ' Without texts, Small and Medium items become the same 25-pixel scaled square, while
        ' Large items are 40 wide by 48 high; these three cases cover every Sizes value.
        Select Case ItemSize
            Case Is = Sizes.Small, VeltaNoRibbonItem.Sizes.Medium
                ItemWidth = 25 * GetWindowsTextScalingRatio
                ItemHeight = ItemWidth
                BorderRadius = _
                    VeltaNoRibbonItem.BorderRadiusValues.ForSmallAndMedium * GetWindowsTextScalingRatio

            Case Is = VeltaNoRibbonItem.Sizes.Large
                ItemWidth = 40 * GetWindowsTextScalingRatio
                ItemHeight = 48 * GetWindowsTextScalingRatio
                BorderRadius = _
                    VeltaNoRibbonItem.BorderRadiusValues.ForLarge * GetWindowsTextScalingRatio
        End Select

        Width = ItemWidth
        Height = ItemHeight

    End Sub

    Public Sub DrawMouseOver(RibbonGraphics As System.Drawing.Graphics)
        ' The hover fill is painted first so that the border, icon and text are drawn over it.
        FillMouseOverBackground(RibbonGraphics)
        DrawIcon_V2(RibbonGraphics)
    End Sub

    Public Sub Draw(RibbonGraphics As System.Drawing.Graphics)
        ' A hovered item is drawn through the hover path, which adds the background fill and then
        ' does the same icon drawing as below.
        Select Case MouseOver
            Case True
                DrawMouseOver(RibbonGraphics)
                Exit Sub
        End Select

        DrawIcon_V2(RibbonGraphics)
    End Sub

    Private Sub DrawIcon_V2(RibbonGraphics As System.Drawing.Graphics)
        Try
            ' Active items get their border and background before the icon so the icon stays
            ' visible on top.
            Select Case Status
                Case Is = Statuses.Active
                    DrawBorderAndBackGround(RibbonGraphics)
            End Select

            ' A failure while drawing the border or icon is swallowed, so the text below is still
            ' drawn.
            RibbonGraphics.DrawImage(IconImage, DisplayedIconArea)
        Catch ex As Exception

        End Try

        DrawText(RibbonGraphics)
    End Sub

    Private Sub DrawBorderAndBackGround(RibbonGraphics As System.Drawing.Graphics)

        Dim BackColorBrush As New SolidBrush(ActiveBackColor)
        ' The 2-pixel pen matches the 2-pixel inset of DisplayedActiveArea, so the stroke stays
        ' inside the item.
        Dim BorderPen As New Pen(CountourLineColor, 2)
        Dim BorderPath As System.Drawing.Drawing2D.GraphicsPath = _
            GetRoundedRectangleGraphicsPath(DisplayedActiveArea, BorderRadius)
        BorderPath.CloseFigure()

        RibbonGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' The fill goes on first so that the outline stays sharp on top, and the brush, pen and
        ' path are always disposed even if painting throws.
        Try
            RibbonGraphics.FillPath(BackColorBrush, BorderPath)
            RibbonGraphics.DrawPath(BorderPen, BorderPath)
        Catch ex As Exception
        Finally
            BorderPen.Dispose()
            BackColorBrush.Dispose()
            BorderPath.Dispose()
        End Try

    End Sub

    Private Sub FillMouseOverBackground(RibbonGraphics As System.Drawing.Graphics)
        Dim MouseOvercolorBrush As New SolidBrush(MouseOverBackColor)
        Dim BorderPath As System.Drawing.Drawing2D.GraphicsPath = _
            GetRoundedRectangleGraphicsPath(DisplayedActiveArea, BorderRadius)
        BorderPath.CloseFigure()

        RibbonGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Try
            ' The hover fill uses the same rounded active area as the active border, so the two
            ' shapes line up.
            RibbonGraphics.FillPath(MouseOvercolorBrush, BorderPath)
        Catch ex As Exception
        Finally
            MouseOvercolorBrush.Dispose()
            BorderPath.Dispose()
        End Try

    End Sub

    Private Function GetBackGroundimageLocation() As Point
        Dim ImgXPos As Integer
        If Session.ShowRibbonItemTexts Then
            ' With texts shown, the icon sits one spacer from the left; otherwise it is centred.
            ' For example, Width 40 and an icon 24 wide give an X of 8.
            ImgXPos = ItemTextSpacer
        Else
            ImgXPos = (Width - IconImage.Width) / 2
        End If

        Dim ImgYPos As Integer = (Height - IconImage.Height) / 2

        Dim Results As New Point(ImgXPos, ImgYPos)
        Return Results
    End Function


    Public Sub IconOrMenuClicked()
        Try
            ' While the item bound to "DefineKeyBoardShortCut" is active, clicking any other item
            ' does not run that item: the form shows a message about it and the
            ' shortcut-definition item is clicked again instead.
            Dim StoppingRibbonItem As VeltaNoRibbonItem = _
                ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.GetRibbonItemByFunctionCall("DefineKeyBoardShortCut")

            If StoppingRibbonItem IsNot Nothing AndAlso
               StoppingRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active AndAlso
               StoppingRibbonItem IsNot Me Then
                ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.ParentRibbon.ParentVeltaNoForm.ShowMessage(Me)
                StoppingRibbonItem.IconOrMenuClicked()
                Exit Sub
            End If

            If Not Enabled Then Exit Sub

            ' Before anything runs, the form reloads its current library and the undo and redo
            ' flags are cleared, so only an Undo or Redo click sets its own flag again.
            ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.ParentRibbon.ParentVeltaNoForm.ReloadCurrentLibrary()

            Session.ResetUndoAndRedoClickedFlags()

            Select Case FunctionCall
                Case "Undo"
                    Session.UndoClicked = True
                Case "Redo"
                    Session.RedoClicked = True
            End Select

            ' Clicks that arrive while a threaded process runs stop here, after the library reload
            ' and the flag updates but before any status change or caller execution.
            If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub
            MouseDownOnIcon = False
            If IsIdleItem Then

                Dim AlreadyDown As Boolean = False
                ' The name aside, the flag records that the item was inactive; after the idle
                ' functions are reset, only a previously inactive idle item is switched on, and
                ' the form remembers it as the last idle function.
                If Status = Statuses.Inactive Then AlreadyDown = True
                ResetIdleFunctions()
                If AlreadyDown Then
                    Status = Statuses.Active
                End If
                ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.ParentRibbon.
                                      ParentVeltaNoForm.SetLastIdleFunction(FunctionCall)

            Else
                ' Non-toggling items always end up Inactive after a click; toggling items flip
                ' between Active and Inactive.
                If Not CanToggle Then
                    Status = Statuses.Inactive
                Else

                    Select Case Status
                        Case Is = Statuses.Active
                            Status = Statuses.Inactive
                        Case Is = Statuses.Inactive
                            Status = Statuses.Active
                    End Select
                End If

            End If

            ' Callers are run from the last added to the first, so with ExecuteOnce only the most
            ' recently added caller runs.
            For I As Integer = CallerObjects.Count - 1 To 0 Step -1
                Dim CurrentCaller = CallerObjects(I)

                If CurrentCaller IsNot Nothing Then
                    ' After each caller runs, a query may be chained: a composition rule supplies
                    ' the query name by indexing the rule with this item, otherwise a non-empty
                    ' AssociatedQueryName is used.
                    CurrentCaller.ExecuteFunctionCall(Me, True)
                    Dim StartWithQueryName As String = ""

                    Select Case True
                        Case CompositionRule IsNot Nothing
                            ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.ParentRibbon.ResetIdleFunctions()
                            StartWithQueryName = CompositionRule(Me)

                        Case AssociatedQueryName <> ""
                            StartWithQueryName = AssociatedQueryName

                    End Select

                    If StartWithQueryName <> "" Then
                        Dim CurrentQueryItem As VeltaNoRibbonItem = _
                            ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|" & StartWithQueryName)
                        If CurrentQueryItem IsNot Nothing AndAlso _
                            CurrentQueryItem.Status = Statuses.Inactive Then
                            CurrentQueryItem.IconOrMenuClicked()
                        End If
                    End If

                End If

                If ExecuteOnce Then Exit For
            Next

        Catch ex As Exception
        End Try
    End Sub

    Public Function HitTest(ByVal MousePosition As Point,
                            MouseAction As VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions) As Boolean

        Dim ItemHitTest As Boolean
        ' The point is tested against the displayed area, which includes the tray offset, so
        ' MousePosition must use the same ribbon coordinates.
        If DisplayedArea.Contains(MousePosition) Then
            ItemHitTest = True
        End If

        Select Case MouseAction
            Case VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions.MouseDown

                ' Every MouseDown call records this item as the clicked item, hit or not, and
                ' returns whether the point hit it.
                ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.ClickedItem = Me
                Return ItemHitTest

            Case VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions.MouseUp

                If ItemHitTest Then
                    If Enabled Then
                        ' A click runs only when the MouseUp lands on an enabled item that was
                        ' also the item most recently given a MouseDown.
                        If ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.ClickedItem Is Me Then
                            IconOrMenuClicked()
                        End If
                    End If
                End If
                Return ItemHitTest

            Case VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions.MouseMove
                ' A hit on MouseMove turns hover on; a miss returns False and leaves MouseOver
                ' unchanged for ClearMouseOverItems to handle.
                If ItemHitTest Then
                    MouseOver = True
                    Return True
                End If

            Case Else
                Return ItemHitTest

        End Select
        Return False
    End Function

    Public Function AddCallerObject(CallerObject As IVeltaNoMenuCaller) As VeltaNoRibbonItem
        ' Duplicate callers are ignored, and the item is returned either way so that calls can be
        ' chained.
        If _CallerObjects.Contains(CallerObject) Then Return Me

        _CallerObjects.Add(CallerObject)


        Return Me
    End Function

#End Region

End Class
