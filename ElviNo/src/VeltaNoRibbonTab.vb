Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports WW.Cad.Model.Entities

Public Class VeltaNoRibbonTab
#Region "Fields"
    Private _Name As String
    Private _Sections As New List(Of VeltaNoRibbonTabSection)
    Private _ParentRibbonTemplate As VeltaNoMenuAndRibbonTemplate
    Private _Font As Font = Nothing
    Private _Left As Integer
    Private _Top As Integer
    Private _Width As Integer
    Private _Height As Integer
    Private _DisplayedArea As Rectangle
    Private _ContourPen As New Pen(Color.FromArgb(255, 182, 186, 191), 1)
    Private _BorderPath As GraphicsPath
    Private Shared _StandardTextBrush As SolidBrush
    Private Shared _DarkModeTextBrush As SolidBrush
    Private _OneItemHasMouseOver As Boolean
    Private _ItemsTrayOffSet As Integer
    Private _ItemsTrayCapture As Boolean
    Private _ItemsTrayDelta As Integer
    Private _LeftExtraItems As New Rectangle
    Private _MouseOver As Boolean = False
    Private _MouseOverBackColor As Color = Color.FromArgb(255, 195, 195, 195)
    Private _Displayed As Boolean = True
    Private _MaxLargeItemsPerColumn As Integer = 4
#End Region

#Region "Constructors"
    Sub New()
        'default constructor
    End Sub

    Sub New(ByVal TabName As String)
        _Name = TabName
    End Sub

    Sub New(ByVal TabName As String, ByVal Parent As VeltaNoMenuAndRibbonTemplate)
        _Name = TabName
        _ParentRibbonTemplate = Parent
        Dim StringSize As Size = TextRenderer.MeasureText(TabName, Font)
        ' The measured text is padded by 6 pixels in width and 2 in height to give the tab header.
        _Width = StringSize.Width + 6
        _Height = StringSize.Height + 2
        Dim TabsCount As Integer = ParentRibbonTemplate.Tabs.Count
        If TabsCount > 0 Then
            _Left = ParentRibbonTemplate.Tabs(TabsCount - 1).DisplayedArea.Right
        End If
        _Left += 5
        _Top = 2

        _BorderPath = GetTabBorderPath(DisplayedArea, 4)

        'add new Tab to ParentRibon
        Parent.Tabs.Add(Me)
    End Sub
#End Region

#Region "Properties"
    'Name
    ''' <summary>
    ''' Name to display for the Ribbon Tab
    ''' </summary>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    'Sections
    ''' <summary>
    ''' Returns a List of VeltaNoRibbonTabSection included in this VeltaNoRibbonTab
    ''' (VeltaNoRibbonTabSection are containers for VeltaNoRibbonButtons or other VeltaNoRibbonItems).
    ''' For new Ribbon Window , those VeltaNoRibbonTabSection are automatically generated from VeltaNo.rbbn definition file,
    ''' so they don't need to be created by the user.
    ''' To retrieve a specific VeltaNoRibbonTabSection by SectionName , the user can use the GetOrCreateSection method.
    ''' </summary>
    Public ReadOnly Property Sections() As List(Of VeltaNoRibbonTabSection)
        Get
            Return _Sections
        End Get
    End Property

    'ParentRibonTemplate
    ''' <summary>
    ''' The VeltaNoMenuAndRibbonTemplate where this VeltaNoRibbonTab is defined.
    ''' </summary>
    Public ReadOnly Property ParentRibbonTemplate() As VeltaNoMenuAndRibbonTemplate
        Get
            Return _ParentRibbonTemplate
        End Get
    End Property

    'Font
    Public ReadOnly Property Font() As Font
        Get
            If _Font Is Nothing Then
                ' This uses the first loaded private font family at size 11. It needs at least one
                ' private font loaded in the session, because Families(0) throws on an empty
                ' array.
                _Font = New Font(VeltaNoGlobalStuff.Session.PrivateFonts.Families(0), 11)
            End If
            Return _Font
        End Get
    End Property

    'Left
    ''' <summary>
    ''' Left location of this VeltaNoRibbonTab within the Visible part of the Ribbon, in pixel (from left to right).
    ''' </summary>
    Public ReadOnly Property Left() As Integer
        Get
            Dim CurrentTabIndex As Integer = ParentRibbonTemplate.Tabs.IndexOf(Me)
            If CurrentTabIndex = -1 Then Return 0
            Select Case CurrentTabIndex
                Case 0 : Return 5
                ' Each call rebuilds the position from the previous tab's right edge plus 5, so
                ' tabs line up as a chain. For example, a first tab at 5 that is 60 wide puts the
                ' next tab at 70. A hidden tab has width 0 and takes up only its 5-pixel gap. A
                ' tab that is not in its parent's list is placed at 0.
                Case Else : Return ParentRibbonTemplate.Tabs(CurrentTabIndex - 1).DisplayedArea.Right + 5
            End Select
        End Get
    End Property

    'Top
    ''' <summary>
    ''' Top location of this VeltaNoRibbonTab within the Visible part of the Ribbon, in pixel (from top to bottom).
    ''' </summary>
    ''' <remarks>Set to 2. The top of Tabs can't be changed, according to Windows 7 standards...</remarks>
    Public ReadOnly Property Top() As Integer
        Get
            Return _Top
        End Get
    End Property

    'Width
    ''' <summary>
    ''' Width of the area occupied by  the visible part of this VeltaNoRibbonTab, in pixel.
    ''' </summary>
    Public ReadOnly Property Width() As Integer
        Get
            If Not Displayed Then Return 0
            Return _Width
        End Get
    End Property

    'Height
    ''' <summary>
    ''' Height of the area occupied by the visible part of this VeltaNoRibbonTab, in pixel.
    ''' </summary>
    Public ReadOnly Property Height() As Integer
        Get
            Return _Height
        End Get
    End Property

    'DisplayedArea
    Public ReadOnly Property DisplayedArea() As Rectangle
        Get
            Return New Rectangle With {.X = Left, .Y = Top, .Width = Width, .Height = Height}
        End Get
    End Property

    Public ReadOnly Property ContourPen() As Pen
        Get
            Return _ContourPen
        End Get
    End Property

    'BorderPath 
    Private ReadOnly Property BorderPath() As GraphicsPath
        Get
            Return GetTabBorderPath(DisplayedArea, 4)
        End Get
    End Property


    'TextBrush
    Private ReadOnly Property TextBrush() As SolidBrush
        Get
            Dim DefaultColorSchemeIsDark As Boolean = True
            Dim myGlobals As VeltaNoSession = VeltaNoGlobalStuff.Session
            ' The brushes are shared by all tabs and created once, on first use.
            If _StandardTextBrush Is Nothing OrElse _DarkModeTextBrush Is Nothing Then
                _StandardTextBrush = New SolidBrush(Color.FromArgb(255, 78, 78, 78))
                _DarkModeTextBrush = New SolidBrush(Color.FromArgb(255, 230, 230, 230))
            End If
            ' The dark text brush is returned when DarkMode is True, and the standard brush
            ' otherwise.
            Select Case myGlobals.DarkMode = DefaultColorSchemeIsDark
                Case True : Return _DarkModeTextBrush
                Case Else : Return _StandardTextBrush
            End Select

        End Get
    End Property

    'RibbonTemplate 

    ''' <summary>
    ''' The VeltaNoMenuAndRibbonTemplate where this VeltaNoRibbonTab is defined.
    ''' </summary>
    Public ReadOnly Property RibbonTemplate() As VeltaNoMenuAndRibbonTemplate
        Get
            Return ParentRibbonTemplate
        End Get
    End Property

    'OneItemHasMouseOver
    ''' <summary>
    ''' Returns True is one item of this VeltaNoRibbonTab is MouseOver
    ''' </summary>
    Public Property OneItemHasMouseOver() As Boolean
        Get
            Return _OneItemHasMouseOver
        End Get
        Set(ByVal value As Boolean)
            _OneItemHasMouseOver = value
        End Set
    End Property

    'ItemsTrayOffSet
    Public ReadOnly Property ItemsTrayOffSet As Integer
        Get
            Return _ItemsTrayOffSet + ItemsTrayDelta
        End Get
    End Property

    'ItemsTrayDisplayArea
    Public ReadOnly Property ItemsTrayDisplayArea As Rectangle
        Get
            ' This needs at least one section, because an empty Sections list throws here. The
            ' width runs from the current offset to the right edge of the last section.
            Return New Rectangle With {.X = ItemsTrayOffSet,
                                       .Y = DisplayedArea.Bottom,
                                       .Width = Sections(Sections.Count - 1).DisplayedArea.Right - ItemsTrayOffSet,
                                       .Height = Sections(0).DisplayedArea.Height}
            'We take Height for First Section , because Height is the same for all Sections in a Tab
        End Get
    End Property

    'ItemsTrayCapture
    Public Property ItemsTrayCapture As Boolean
        Get
            Return _ItemsTrayCapture
        End Get
        Set(value As Boolean)
            ' Releasing the capture commits the drag. The delta is added to the stored offset and
            ' then reset, so the next drag starts from the new position. For example, offset -100
            ' with delta -50 becomes offset -150 with delta 0.
            _ItemsTrayCapture = value
            If Not ItemsTrayCapture Then
                _ItemsTrayOffSet += ItemsTrayDelta
                _ItemsTrayDelta = 0
            End If
        End Set
    End Property
    
    'ItemsTrayDelta
    Private Property ItemsTrayDelta As Integer
        Get
            Return _ItemsTrayDelta
        End Get
        Set(value As Integer)

            'If ItemsTrayDisplayArea entirely visible within Ribbon => exit
            If ItemsTrayDisplayArea.Width <= ParentRibbonTemplate.ParentRibbon.RibbonWidth Then
                _ItemsTrayDelta = 0
                Exit Property
            End If
            'Else...

            Dim PreviousDeltaValue As Integer = _ItemsTrayDelta
            If _ItemsTrayDelta <> value Then 'value changed...

                'Assign new value to _ItemsTrayDelta
                _ItemsTrayDelta = value

                'Then check ItemsTrayDelta against MinLeft and MaxLeft
                Select Case True
                    ' A drag to the right that would move the tray's left edge past 0 is cancelled
                    ' by resetting the delta to 0.
                    Case ItemsTrayDelta > 0      'case1: left border of Item Tray has reached LeftBorder (0) 
                        If ItemsTrayDisplayArea.Left > 0 Then
                            _ItemsTrayDelta = 0
                        Else
                            ParentRibbonTemplate.ParentRibbon.RibbonInvalidate()
                        End If
                        ParentRibbonTemplate.ParentRibbon.RibbonInvalidate()
                    Case ItemsTrayDelta < 0      'case2: right border of Item Tray has reached RightBorder (RibbonWidth)
                        ' A drag to the left is stopped so that the tray's right edge stays 10
                        ' pixels inside the ribbon. With RibbonWidth 800 and a tray width of 1000,
                        ' the delta becomes 800 - 10 - 1000 = -210.
                        If ItemsTrayDisplayArea.Right <= ParentRibbonTemplate.ParentRibbon.RibbonWidth - 10 Then '(10 pixels margin)
                            _ItemsTrayDelta = ParentRibbonTemplate.ParentRibbon.RibbonWidth - 10 - ItemsTrayDisplayArea.Width
                        End If
                        ParentRibbonTemplate.ParentRibbon.RibbonInvalidate()
                End Select

            End If '_ItemsTrayDelta <> value => End ...

        End Set
    End Property

    'LeftExtraItems
    ''' <summary>
    ''' The displayed area of Left extra items icons.
    ''' Default setting is from (5 , 30) to (54 , 40)
    ''' </summary>
    Public ReadOnly Property LeftExtraItems() As Rectangle
        Get
            If _LeftExtraItems.IsEmpty Then
                _LeftExtraItems.X = 5
                _LeftExtraItems.Y = 30
                _LeftExtraItems.Width = 50
                _LeftExtraItems.Height = 10
            End If
            Return _LeftExtraItems
        End Get
    End Property

    'RightExtraItems
    ''' <summary>
    ''' The displayed area of Right extra items icons.
    ''' </summary>
    Public ReadOnly Property RightExtraItems() As Rectangle
        Get
            Return New Rectangle With {.X = ParentRibbonTemplate.ParentRibbon.RibbonWidth - 25,
                                       .Y = 21,
                                       .Width = 15,
                                       .Height = 6}
        End Get
    End Property

    'MouseOver
    ''' <summary>
    ''' True if Mouse Over this VeltaNoRibbonTab
    ''' </summary>
    Public Property MouseOver() As Boolean
        Get
            Return _MouseOver
        End Get
        Set(ByVal value As Boolean)
            ' Work and repaint happen only when the state actually changes, so repeated MouseMove
            ' events over the same tab do not invalidate the ribbon each time.
            If value <> _MouseOver Then
                ' The ClearingMouseOver check stops this setter from starting another
                ' ClearMouseOverItems pass while the template is already clearing.
                If Not RibbonTemplate.ClearingMouseOver Then
                    RibbonTemplate.ClearMouseOverItems()
                End If
                _MouseOver = value
                InvalidateRibbon()
            End If
        End Set
    End Property

    'MouseOverBackColor
    ''' <summary>
    ''' BackColor of Tab when MouseOver (Alpha Value of this Color is meaningless )
    ''' </summary>
    ''' <remarks>Defaut value is FromArgb(255, 195, 195, 195) </remarks>
    Public Property MouseOverBackColor() As Color
        Get
            Return _MouseOverBackColor
        End Get
        Set(ByVal value As Color)
            _MouseOverBackColor = value
        End Set
    End Property

    'MouseOverPath
    Private ReadOnly Property MouseOverPath() As GraphicsPath
        Get
            Dim AdjustedRectangle As Rectangle = DisplayedArea
            AdjustedRectangle.X += 1
            AdjustedRectangle.Y += 1
            ' The rectangle is inset 1 pixel at left and top and shrunk by 3, so the fill stays
            ' inside the contour. A 60x20 area at (5,2) becomes 57x17 at (6,3).
            AdjustedRectangle.Width -= 3
            AdjustedRectangle.Height -= 3
            Return VeltaNoCommonControlTools.GetRoundedRectangleGraphicsPath(AdjustedRectangle, 4)
        End Get
    End Property

    'Displayed
    ''' <summary>
    ''' Indicates if this VeltaNoRibbonTab is Displayed. 
    ''' If not then Draw() , HitTest() , SubItemsHitTest() and DrawText() methods will reply False.
    ''' By default Displayed is set to True (visible).
    ''' </summary>
    ''' <remarks>VeltaNoRibbonTab Displayed is linked to VeltaNoRibbonTabSection Displayed property, 
    ''' as if Displayed=True but none of the VeltaNoRibbonTabSection is Displayed , it will return False</remarks>
    Public Property Displayed() As Boolean
        Get
            ' A tab with no displayed sections counts as hidden even when _Displayed is True. This
            ' also makes Width return 0.
            If Not _Displayed Then Return False
            For Each Section As VeltaNoRibbonTabSection In Sections
                If Section.Displayed Then Return True
            Next
            Return False
        End Get
        Set(ByVal value As Boolean)
            _Displayed = value
        End Set
    End Property
    ''' <summary>
    ''' Maximum number of large items per column (limited to 4)
    ''' </summary>
    Public Property MaxLargeItemsPerColumn() As Integer
        Get
            Return _MaxLargeItemsPerColumn
        End Get
        Set(ByVal value As Integer)
            ' Only the upper bound of 4 is enforced, and larger values are stored as 4.
            If value > 4 Then value = 4
            _MaxLargeItemsPerColumn = value
        End Set
    End Property
#End Region

#Region "Public Subs and Functions"

    ''' <summary>
    ''' Sub called by MouseMove or MouseDrag event in Ribbon Canvas
    ''' </summary>
    Public Sub MoveItemsTray(ByRef PreviousMousePosition As Point, ByVal NewMousePosition As Point)
        ' The delta is the whole distance from PreviousMousePosition, and it replaces the previous
        ' delta rather than adding to it. A drag from X 100 to X 140 gives 40, however many moves
        ' came in between.
        Dim NewDelta As Integer = NewMousePosition.X - PreviousMousePosition.X
        ItemsTrayDelta = NewDelta
    End Sub

    Public Sub ScrollItemsTray(ByVal Delta As Integer)
        Try
            ' Only the sign of Delta is used, so each wheel event moves the tray 20 pixels. A
            ' Delta of -120 gives -20. A Delta of 0 gives 0/0 = NaN, CInt throws, and the catch
            ' turns that into no scroll.
            ItemsTrayDelta += CInt(Delta / Math.Abs(Delta)) * 20
        Catch ex As Exception
        End Try
    End Sub

    Public Function ItemsTrayHitTest(ByVal MousePosition As Point) As Boolean
        With ItemsTrayDisplayArea
            ' Strict comparisons are used, so a point exactly on the tray's border is not a hit.
            If MousePosition.X > .Left And
               MousePosition.X < .Right And
               MousePosition.Y > .Top And
               MousePosition.Y < .Bottom Then
                Return True
            End If
            Return False
        End With
    End Function

    ''' <summary>
    ''' Initialise Parent Ribbon's Sections ready for display and interaction
    ''' </summary>
    ''' <remarks>Initialises all 2 types of layouts (small icons/large icons)
    ''' for those pages which have 'ShowTabImage =true' </remarks>
    Public Sub InitialiseRibbonTabDisplay()
        For Each Section In Sections
            Section.InitialiseRibbonTabSectionDisplay()
        Next
    End Sub

    ''' <summary>
    '''  If found then return the VeltaNoRibbonTabSection which as the SectionName argument
    '''  Else create a new VeltaNoRibbonTabSection and add it to the Sections VeltaNoCollection.
    ''' </summary>
    ''' <remarks>Typical call : GetOrCreateSection("3D Views")</remarks>
    Public Function GetOrCreateSection(ByVal SectionName As String, Optional ByVal SectionDescription As String = "") As VeltaNoRibbonTabSection
        Dim TmpSection As VeltaNoRibbonTabSection

        TmpSection = GetSectionByName(SectionName)
        ' A new section is made only when no name match exists, so repeated calls with the same
        ' name return the same section.
        If TmpSection Is Nothing Then TmpSection = New VeltaNoRibbonTabSection(SectionName, Me, SectionDescription)
        Return TmpSection
    End Function

    ''' <summary>
    ''' Returns the VeltaNoRibbonTabSection whose Name matches SectionName (ignoring case and surrounding spaces),
    ''' or Nothing if no such Section exists in this Tab.
    ''' </summary>
    Public Function GetSectionByName(ByVal SectionName As String) As VeltaNoRibbonTabSection
        For Each Section As VeltaNoRibbonTabSection In Sections
            ' Names match regardless of case and surrounding spaces, so " 3d views" finds "3D
            ' Views".
            If Section.Name.Trim.ToUpper = SectionName.Trim.ToUpper Then
                Return Section
            End If
        Next
        Return Nothing 'Section Not found
    End Function

    Public Sub Draw(ByVal RibbonGraphics As Graphics, ByVal RibbonWidth As Integer)

        ' The contour and bottom lines are drawn first, and then the sections over them.
        If Not Displayed Then Exit Sub
        'Draw Contour
        DrawTabContour(RibbonGraphics)
        'Draw Bottom of Ribbon crossroads
        DrawBottomThroughLines(RibbonGraphics, RibbonWidth)

        For Each Section As VeltaNoRibbonTabSection In Sections
            Section.Draw(RibbonGraphics)
        Next
    End Sub

    Public Sub DrawTabContour(ByVal RibbonGraphics As Graphics)
        If Not Displayed Then Exit Sub
        Using ContourPath As GraphicsPath = BorderPath
            RibbonGraphics.DrawPath(ContourPen, ContourPath)
        End Using
    End Sub

    Private Sub DrawBottomThroughLines(ByVal RibbonGraphics As Graphics, ByVal RibbonWidth As Integer)
        ' The bottom line is drawn from 0 to the tab's left edge and from its right edge to
        ' RibbonWidth. This leaves a gap under the active tab.
        Dim BottomLineYPos = DisplayedArea.Bottom - 1
        Dim leftPt1 As New Point(0, BottomLineYPos)
        Dim leftPt2 As New Point(Left, BottomLineYPos)
        Dim rightPt1 As New Point(RibbonWidth, BottomLineYPos)
        Dim rightPt2 As New Point(DisplayedArea.Right - 1, BottomLineYPos)
        RibbonGraphics.DrawLine(ContourPen, leftPt1, leftPt2)
        RibbonGraphics.DrawLine(ContourPen, rightPt1, rightPt2)
    End Sub

    Public Shared Function GetTabBorderPath(ByVal area As Rectangle, ByVal radius As Integer) As GraphicsPath
        Dim gp As New GraphicsPath()
        ' This is an open path: up the left side, across two rounded top corners, and down the
        ' right side. It has no bottom edge, so the tab stays open towards its sections.
        gp.AddLine(area.Left, area.Bottom - 1, area.Left, area.Top + radius)
        gp.AddArc(area.Left, area.Top, radius * 2, radius * 2, 180, 90)
        ' The right side uses Right - 1 so the outline stays inside the tab's own width.
        gp.AddArc(area.Right - (radius * 2) - 1, area.Top, radius * 2, radius * 2, 270, 90)
        gp.AddLine(area.Right - 1, area.Top + radius, area.Right - 1, area.Bottom - 1)
        Return gp
    End Function

    ''' <summary>
    ''' Tab Border Selected true only in MouseHover
    ''' </summary>
    Public Function HitTest(ByVal MousePosition As Point, ByVal MouseAction As VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions) As Boolean
        Dim Selected As Boolean

        If DisplayedArea.Contains(MousePosition) Then Selected = True
        ' On MouseUp this only reports containment and leaves MouseOver untouched. On MouseMove it
        ' also updates MouseOver. Every other action returns False.
        Select Case MouseAction
            Case VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions.MouseUp
                Return Selected

            Case VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions.MouseMove
                If Selected Then
                    MouseOver = True
                    Return True
                Else
                    MouseOver = False
                End If

        End Select
        Return False
    End Function

    Public Function SubItemsHitTest(ByVal MousePosition As Point, ByVal MouseAction As VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions) As Boolean
        ' The first section that reports a hit wins, and later sections are not tested.
        For Each Section As VeltaNoRibbonTabSection In Sections
            If Section.HitTest(MousePosition, MouseAction) Then
                Return True
            End If
        Next
        ' When no section is hit, mouse-over state is cleared across the whole template.
        OneItemHasMouseOver = False
        'ClearMouseOverItems
        RibbonTemplate.ClearMouseOverItems()
        Return False
    End Function


    ''' <summary>
    ''' Sub to Draw Text of the Tab , called by VeltaNoRibbonPage.Draw()
    ''' </summary>
    Public Sub DrawText(ByVal RibbonGraphics As Graphics)
        If Not Displayed Then Exit Sub
        'fill MouseOverMode
        If MouseOver Then FillMouseOverBackground(RibbonGraphics)
        'Draw String
        'we add 1 pixel to top , to make the text look more centered in font with no descending base 
        RibbonGraphics.DrawString(Name, Font, TextBrush, New Point(Left + 5, Top + 1))
    End Sub

    Private Sub FillMouseOverBackground(ByVal RibbonGraphics As Graphics)
        Dim SolidBrush As New SolidBrush(MouseOverBackColor)
        ' This changes SmoothingMode on the caller's Graphics, and it stays changed after this
        ' method returns.
        RibbonGraphics.SmoothingMode = SmoothingMode.AntiAlias
        Try
            Dim GraphicsPath = MouseOverPath
            RibbonGraphics.FillPath(SolidBrush, GraphicsPath)
            GraphicsPath.Dispose()
        Catch ex As Exception
            'Exceptions are raised when width or height is zero
        Finally
            SolidBrush.Dispose()
        End Try
    End Sub

    Private Sub DrawRightArrow(ByVal RibbonGraphics As Graphics)

        Dim ThisBrush As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
        Dim ThisPen As New Pen(ThisBrush, 1)
        Dim Area As Rectangle = RightExtraItems
        RibbonGraphics.DrawString("...", Font, ThisBrush, Area.Left, Area.Top - 9)

        Dim pt1 = New System.Drawing.Point(Area.Right - 5, Area.Top)
        ' The lines form a 5-pixel-wide chevron whose tip is at mid-height of the right edge. With
        ' a height of 6, the tip is 3 pixels above the bottom.
        Dim pt2 = New System.Drawing.Point(Area.Right, Area.Bottom - (Area.Height / 2))
        Dim pt3 = New System.Drawing.Point(Area.Right - 5, Area.Bottom)
        RibbonGraphics.DrawLine(ThisPen, pt1, pt2)
        RibbonGraphics.DrawLine(ThisPen, pt2, pt3)
        ThisBrush.Dispose()
        ThisPen.Dispose()
    End Sub

    Private Sub InvalidateRibbon()
        ' The null checks let a tab made with a parameterless constructor, which has no parent,
        ' change MouseOver without throwing.
        If RibbonTemplate IsNot Nothing Then
            If RibbonTemplate.ParentRibbon IsNot Nothing Then
                RibbonTemplate.ParentRibbon.RibbonInvalidate()
            End If

        End If
    End Sub

    'MoveSection
    ''' <summary>
    ''' Change Section index before display
    ''' </summary>
    Public Sub MoveSection(ByVal Section As VeltaNoRibbonTabSection, ByVal NewIndex As Integer)
        Dim CurrentSectionIndex As Integer = Sections.IndexOf(Section)
        ' Only sections that already belong to this tab can be reordered. Any other section raises
        ' an exception.
        If CurrentSectionIndex = -1 Then Throw New Exception("VeltaNoRibbonTab.MoveSection error:" & vbCrLf & "Section to move is not a child of current Tab (" & Name & ")")
        If NewIndex = CurrentSectionIndex Then Exit Sub
        ' Removing the section shifts the later items left by one, so a forward move is reduced by
        ' one. NewIndex therefore refers to positions before the removal. Moving A from 0 to 2 in
        ' A,B,C,D gives B,A,C,D, and NewIndex = Count puts the section last.
        If NewIndex > CurrentSectionIndex Then NewIndex -= 1
        _Sections.Remove(Section)
        _Sections.Insert(NewIndex, Section)
    End Sub

    Public Function PreviousDisplayedSection(ByVal CurrentIndex As Integer) As VeltaNoRibbonTabSection
        ' The search goes backwards from the index before CurrentIndex. It returns Nothing when no
        ' earlier section is displayed or when CurrentIndex is 0 or less.
        For PreviousIndex As Integer = CurrentIndex - 1 To 0 Step -1
            Dim Section As VeltaNoRibbonTabSection = Sections(PreviousIndex)
            If Section.Displayed Then Return Section 'Exits the loop if succesfull
        Next
        Return Nothing
    End Function

#End Region

End Class
