' Draws one tab in a view tab tray and ties it to the VeltaNoView it shows, from creation to
' removal. The constructor puts the tab at the front of the tray's Tabs list, builds and hosts its
' view, and caches two pixel widths. Layout is derived on every read: a tab's Left comes from the
' previous tab's DisplayedArea, so positions chain from tab 0 across the tray. Drawing, hit
' testing and the close button all use that geometry, and Remove either closes the root object's
' file or detaches and disposes the view and hands activation to another tab.
Imports System.Drawing.Drawing2D
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

Public Class VeltaNoViewTab

    Public Sub New(ByVal ParentTabTray As VeltaNoViewTabTray,
                   ByVal RootObject As VeltaNoObject,
                   Optional ByVal ViewTray As VeltaNoViewTray = Nothing,
                   Optional ByVal InitialViewSetup As VeltaNoViewSetups = Nothing,
                   Optional ByVal InitialQuery As VeltaNoExplorerQuery = Nothing,
                   Optional ByVal SkipRootSelection As Boolean = False)

        _ParentTabTray = ParentTabTray
        ' Inserting at 0 makes the new tab the leftmost one and shifts the index of every other
        ' tab by one; Index and Left depend on this list.
        ParentTabTray.Tabs.Insert(0, Me)
        _RootObject = RootObject
        ' The view must exist before SetWidth, because DisplayedLabel reads the view's tree root
        ' row to build the text that is measured.
        _View = New VeltaNoView(RootObject, InitialViewSetup, ViewTray, Orientation.Vertical, InitialQuery, Me, False)
        Me.ParentTabTray.ParentTray.ViewContainer.Controls.Add(_View)
        ' Width is cached last, after the view is hosted and the root row selected, so the
        ' measured label reflects the view's final state.
        InitialiseNewTab()
        SetWidth()
    End Sub

    ''' <summary>
    ''' For a graphical root the tree panel is collapsed so only the graphical display shows. For
    ''' any root the tree's root row is selected and the display zoomed to fit.
    ''' </summary>
    Private Sub InitialiseNewTab()
        Dim WE As VeltaNoGraphicalElement = TryCast(RootObject, VeltaNoGraphicalElement)
        If WE IsNot Nothing Then
            View.Panel1Collapsed = True
            View.Panel2Collapsed = False
            View.GraphicalDisplayContainer.ZoomAll(False)
        End If
        View.TreeView.RootRow.Selected = True
        View.GraphicalDisplayContainer.ZoomAll(False)
    End Sub


    ''' <summary>
    ''' Declared WithEvents so _RootObject_ObjectValueChanged follows whichever object is assigned
    ''' here; assigning Nothing in Remove stops those events.
    ''' </summary>
    Private WithEvents _RootObject As VeltaNoObject
    Public ReadOnly Property RootObject As VeltaNoObject
        Get
            Return _RootObject
        End Get
    End Property

    Private _View As VeltaNoView
    Public ReadOnly Property View As VeltaNoView
        Get
            Return _View
        End Get
    End Property

    Private _ParentTabTray As VeltaNoViewTabTray
    Public ReadOnly Property ParentTabTray As VeltaNoViewTabTray
        Get
            Return _ParentTabTray
        End Get
    End Property

    Public ReadOnly Property Index As Integer
        Get
            If ParentTabTray IsNot Nothing Then
                Return ParentTabTray.Tabs.IndexOf(Me)
            Else
                Return -1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Recursive through the tray: tab n asks tab n-1 for its DisplayedArea, which reads that tab's
    ''' Left, down to tab 0. Example: ItemsTrayDelta 0, TabOffSet 2, tab 0 width 100 gives tab 0
    ''' Left 2 and Right 102, so tab 1 Left is 104. Any exception returns Nothing, which for Integer
    ''' is 0.
    ''' </summary>
    Public ReadOnly Property Left As Integer
        Get
            Try
                Dim _Left As Integer
                Select Case Index
                    Case 0
                        _Left = ParentTabTray.ItemsTrayDelta
                    Case Else
                        _Left = ParentTabTray.Tabs(Index - 1).DisplayedArea.Right
                End Select
                _Left += ParentTabTray.TabOffSet
                Return _Left
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Private _SimpleValueWidth As Integer
    Private _ExtendedValueWidth As Integer
    ''' <summary>
    ''' Two widths are kept because the label can carry a root object prefix; Extended picks the
    ''' prefixed measurement. Both are filled only by SetWidth.
    ''' </summary>
    Public ReadOnly Property Width(Optional ByVal Extended As Boolean = False) As Integer
        Get
            Select Case Extended
                Case True
                    Return _ExtendedValueWidth
                Case Else
                    Return _SimpleValueWidth
            End Select
        End Get
    End Property

    Public ReadOnly Property DisplayedArea As Rectangle
        Get
            Dim Rect As New Rectangle
            If ParentTabTray Is Nothing Then Return Rect
            Rect.X = Left
            Rect.Y = ParentTabTray.TabsTopValue
            ' The width chosen here matches the label form drawn by DrawDisplayedLabel, so the
            ' measured box fits the text actually shown.
            Rect.Width = Width(AreMultipleRootObjectsOpen())
            Rect.Height = ParentTabTray.TabsHeightValue
            Return Rect
        End Get
    End Property
    ''' <summary>
    ''' A square whose side is the tab height minus 4, placed 5 px inside the tab. Y is a fixed 12
    ''' rather than relative to the tab top. Example: height 24 gives a 20 by 20 icon.
    ''' </summary>
    Private ReadOnly Property IconArea As Rectangle
        Get
            Dim Rect As New Rectangle
            Rect.X = Left + 5
            Rect.Y = 12
            Rect.Width = DisplayedArea.Height - 4
            Rect.Height = Rect.Width
            Return Rect
        End Get
    End Property
    Private _TabPath As Drawing2D.GraphicsPath
    ''' <summary>
    ''' A new path is built on each read, so callers dispose it with Using.
    ''' </summary>
    Private ReadOnly Property TabPath As Drawing2D.GraphicsPath
        Get
            Return GetTabBorderPath()
        End Get
    End Property
    Private ReadOnly Property TextOrigin As Point
        Get
            ' The icon starts at Left + 5, so adding its width plus 10 leaves a 5 px gap between
            ' icon and text.
            Return New Point(Left + IconArea.Width + 10, DisplayedArea.Top + 2)
        End Get
    End Property
    Public ReadOnly Property IsActiveTab As Boolean
        Get
            Return Me Is ParentTabTray.ActiveTab
        End Get
    End Property
    Private ReadOnly Property CloseButtonArea As Rectangle
        Get
            Dim CA As Rectangle = DisplayedArea
            Dim Rect As New Rectangle
            ' Example: height 24 gives 1.35 * 24 = 32.4, rounded to 32, so the button starts 32 px
            ' left of the tab's right edge. With side 24 - 6 = 18, its right edge sits 14 px
            ' inside the tab.
            Rect.X = CA.Right - CInt(1.35 * CA.Height)
            Rect.Y = CA.Top + 3
            Rect.Width = CA.Height - 6
            Rect.Height = Rect.Width
            Return Rect
        End Get
    End Property
    Private ReadOnly Property CloseButtonDotPath As GraphicsPath
        Get
            Dim Path As New GraphicsPath
            Path.AddEllipse(CloseButtonArea)
            Return Path
        End Get
    End Property
    Private ReadOnly Property CloseButtonXPath As GraphicsPath
        Get
            Dim Offset As Integer = 3
            Dim Rect As Rectangle = CloseButtonArea
            Dim p1 As Point = New Point(Rect.Left + Offset, Rect.Top + Offset)
            Dim p2 As Point = New Point(Rect.Right - Offset, Rect.Bottom - Offset)
            Dim p3 As Point = New Point(Rect.Right - Offset, Rect.Top + Offset)
            Dim p4 As Point = New Point(Rect.Left + Offset, Rect.Bottom - Offset)
            Dim GP As New GraphicsPath
            GP.AddLine(p1, p2)
            ' StartFigure keeps the second stroke separate, so the two diagonals form an X instead
            ' of a joined zigzag.
            GP.StartFigure()
            GP.AddLine(p3, p4)
            Return GP
        End Get
    End Property
    Public ReadOnly Property MouseOverTab As Boolean
        Get
            If ParentTabTray.MouseOverTab Is Me Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Private _MouseOverCloseButton As Boolean
    Public Property MouseOverCloseButton As Boolean
        Get
            Return _MouseOverCloseButton
        End Get
        Set(ByVal value As Boolean)
            ' Repainting only on an actual change keeps repeated mouse-move hit tests from
            ' invalidating the whole tray each time.
            If _MouseOverCloseButton = value Then Exit Property
            _MouseOverCloseButton = value
            If ParentTabTray IsNot Nothing Then
                ParentTabTray.Invalidate()
            End If
        End Set
    End Property
    Public ReadOnly Property ViewTray As VeltaNoViewTray
        Get
            If ParentTabTray IsNot Nothing Then
                If ParentTabTray.ParentTray IsNot Nothing Then
                    Return ParentTabTray.ParentTray
                End If
            End If
            Return Nothing
        End Get
    End Property
    Private _DisplayedLabel As String
    ''' <summary>
    ''' Returns the cached label after its first build until RefreshTab clears it. A failed build
    ''' caches an empty string, which is then not rebuilt because only Nothing triggers a rebuild.
    ''' The graphical branch is taken only once ParentTabTray is Nothing. Otherwise the tree root
    ''' row's label gets " (QueryName)" for exactly one executed query or " (...)" for more, but
    ''' only while the tree view is shown.
    ''' </summary>
    Public ReadOnly Property DisplayedLabel(Optional ByVal Extended As Boolean? = Nothing) As String
        Get
            Try
                If _DisplayedLabel Is Nothing Then

                    Select Case (View.GraphicalDisplay.RootGraphicalEditorItem IsNot Nothing AndAlso ParentTabTray Is Nothing)

                        Case True
                            View.GraphicalDisplay.RootGraphicalEditorItem.Refresh(False)
                            _DisplayedLabel = View.GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoObject.DisplayedLabelV2(Nothing, True, "/")

                        Case Else
                            _DisplayedLabel = View.TreeView.RootRow.SourceVeltaNoObject.DisplayedLabelV2(Nothing, True, "/")
                            If View.TreeViewShown Then
                                Select Case True
                                    Case View.TreeView.RootRow.ExecutedQueries.Count = 1
                                        _DisplayedLabel &= " (" & View.TreeView.RootRow.ExecutedQueries(0).SourceQuery.Name & ")"
                                    Case View.TreeView.RootRow.ExecutedQueries.Count > 1
                                        _DisplayedLabel &= " (...)"
                                End Select
                            End If
                    End Select
                End If
            Catch ex As Exception
                _DisplayedLabel = ""
            End Try

            ' The root object prefix is not cached and is recomputed on every call. Without an
            ' argument it is added while several root objects are open.
            If If(Extended, AreMultipleRootObjectsOpen()) Then
                If Not View.TreeView.RootRow.SourceVeltaNoObject.IsRootObject Then
                    If View.TreeView.RootRow.SourceVeltaNoObject.RootWorkObject IsNot Nothing Then
                        Return View.TreeView.RootRow.SourceVeltaNoObject.RootObject.DisplayedLabel(False) & " - " & _DisplayedLabel
                    End If
                End If
            End If
            Return _DisplayedLabel
        End Get
    End Property
    ''' <summary>
    ''' Shared across all tabs. Activate overwrites it just before assigning ActiveTab, each time it
    ''' gets past its early exits.
    ''' </summary>
    Public Shared Property SkipRootSelection As Boolean = False

    Public Function GetTabBorderPath() As GraphicsPath
        Dim Path As New GraphicsPath
        Dim Rect As Rectangle = DisplayedArea
        Dim Depth As Integer = 5
        ' Delta is the diameter of every corner arc. Each AddArc is joined to the previous one by
        ' a straight line.
        Dim Delta As Integer = 2 * Depth
        'Left Bottom Corner...
        Path.AddArc(Rect.Left - Delta, Rect.Bottom - Delta, Delta, Delta, 90, -90)
        'Left Top Corner...
        Path.AddArc(Rect.Left, Rect.Top, Delta, Delta, 180, 90)
        'Right Top Corner...
        Path.AddArc(Rect.Right - Delta - 1 - CInt((Rect.Height / 2)), Rect.Top, Delta, Delta, 270, 45)
        'Right Bottom Corner...
        Path.AddArc(Rect.Right - 1, Rect.Bottom - Delta, Delta, Delta, 135, -55)
        ' CloseFigure draws the bottom edge back to the first arc, so the path can be both filled
        ' and outlined.
        Path.CloseFigure()

        Return Path
    End Function
    Public Function HitTest(ByVal MousePosition As Point) As Boolean
        If ParentTabTray Is Nothing Then
            Return False
        End If
        ' Tests the bounding rectangle, not the slanted TabPath, so the areas just outside the
        ' flared corners still count as inside the tab.
        If VeltaNoCommonControlTools.HitTest(MousePosition, DisplayedArea) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns False when the point is on the close button (round area, not its square) or when an
    ''' exception occurs, and True otherwise. Only MouseDown acts: on the button it removes the tab,
    ''' elsewhere it activates it.
    ''' </summary>
    Public Function SubHitTest(ByVal MousePosition As Point, ByVal MouseAction As VeltaNoViewTabTray.MouseActions) As Boolean
        Try

            If CloseButtonDotPath.IsVisible(MousePosition) Then
                MouseOverCloseButton = True
                If MouseAction = VeltaNoViewTabTray.MouseActions.MouseDown Then Remove(False)
                Return False
            End If

            'Add Commands (i.e: Activate)...
            If MouseAction = VeltaNoViewTabTray.MouseActions.MouseDown Then
                Activate(False)
                ParentTabTray.Invalidate()
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub Draw(ByVal ViewTrayGraphics As Graphics)
        ' Drawing is skipped while the tray suspends drawing, or when the view is gone after
        ' Remove.
        If ParentTabTray.SuspendDraw Then Exit Sub
        If View Is Nothing Then Exit Sub

        ' Back to front: background, then contour (DrawTabContour itself draws only for the active
        ' tab), then icon, then label and close button on top in every case.
        Select Case True
            Case IsActiveTab
                DrawBackGround(ViewTrayGraphics)
                DrawTabContour(ViewTrayGraphics)
                DrawIcon(ViewTrayGraphics)

            Case MouseOverTab
                DrawBackGround(ViewTrayGraphics)
                DrawTabContour(ViewTrayGraphics)
                DrawIcon(ViewTrayGraphics)

            Case Else
                DrawBackGround(ViewTrayGraphics)
                DrawIcon(ViewTrayGraphics)
        End Select

        DrawDisplayedLabel(ViewTrayGraphics)
        DrawCloseButton(ViewTrayGraphics)
    End Sub
    Private Sub DrawDisplayedLabel(ByVal ViewTrayGraphics As Graphics)
        Dim DisplayedTextFont As Font
        If IsActiveTab Then
            ' The active tab uses the tray's selected font, while widths are always measured with
            ' ParentTabTray.Font.
            DisplayedTextFont = ParentTabTray.FontTabSelected
        Else
            DisplayedTextFont = ParentTabTray.Font
        End If
        ViewTrayGraphics.DrawString(DisplayedLabel(AreMultipleRootObjectsOpen()), DisplayedTextFont, ParentTabTray.FontBrush, TextOrigin)
    End Sub
    Private Sub DrawTabContour(ByVal ViewTrayGraphics As Graphics)
        If Not IsActiveTab Then Exit Sub
        Using ContourPath As GraphicsPath = TabPath
            ViewTrayGraphics.DrawPath(ParentTabTray.ContourPen, ContourPath)
        End Using
    End Sub
    Private Sub DrawIcon(ByVal ViewTrayGraphics As Graphics)
        Dim Rect As Rectangle = IconArea
        ViewTrayGraphics.DrawImage(View.TreeView.RootRow.SourceVeltaNoObject.IconImage, Rect)
    End Sub
    Private Sub DrawBackGround(ByVal ViewTrayGraphics As Graphics)
        Dim TabBackgroundColour As Color
        ' Dark mode uses opaque greys, lightest for the active tab. Light mode lowers alpha to 200
        ' when hovered and 120 when inactive, so the tray background shows through those tabs.
        Select Case True
            Case IsActiveTab

                If VeltaNoGlobalStuff.Session.DarkMode Then
                    TabBackgroundColour = Color.FromArgb(255, 150, 150, 150)
                Else
                    TabBackgroundColour = Color.FromArgb(255, 180, 180, 180)
                End If
            Case MouseOverTab

                If VeltaNoGlobalStuff.Session.DarkMode Then
                    TabBackgroundColour = Color.FromArgb(255, 135, 135, 135)
                Else
                    TabBackgroundColour = Color.FromArgb(200, 180, 180, 180)
                End If
            Case Else

                If VeltaNoGlobalStuff.Session.DarkMode Then
                    TabBackgroundColour = Color.FromArgb(255, 110, 110, 110)
                Else
                    TabBackgroundColour = Color.FromArgb(120, 200, 200, 200)
                End If
        End Select
        Dim Brush As New Drawing.SolidBrush(TabBackgroundColour)
        Using BackgroundPath As GraphicsPath = TabPath
            ViewTrayGraphics.FillPath(Brush, BackgroundPath)
        End Using
        Brush.Dispose()
    End Sub
    Private Sub DrawCloseButton(ByVal ViewTrayGraphics As Graphics)
        ' The filled dot appears only while hovered. The X is always drawn, with a different pen
        ' when hovered.
        If MouseOverCloseButton Then
            ViewTrayGraphics.FillPath(ParentTabTray.CloseButtonFillBrush, CloseButtonDotPath)
        End If
        Dim Pen As Pen
        If MouseOverCloseButton Then
            Pen = ParentTabTray.TabMouseOverCloseXPen
        Else
            Pen = ParentTabTray.TabCloseXPen
        End If
        Using XPath As GraphicsPath = CloseButtonXPath
            ViewTrayGraphics.DrawPath(Pen, XPath)
        End Using
    End Sub
    ''' <summary>
    ''' Order matters here: grid statuses are saved while the view still exists, and the fallback
    ''' tab is recorded before this tab leaves the next and previous stacks. The tray reference is
    ''' copied to TT because _ParentTabTray is cleared later but still needed to invalidate.
    ''' NoInvalidate lets a caller removing several tabs repaint once.
    ''' </summary>
    Public Sub Remove(Optional ByVal NoInvalidate As Boolean = False)
        Dim TT As VeltaNoViewTabTray
        If View IsNot Nothing Then
            View.SaveGridStatuses()
        End If

        If ParentTabTray IsNot Nothing Then
            If ParentTabTray.PreviouslyDisplayedTab Is Nothing Then ParentTabTray.PreviouslyDisplayedTab = ParentTabTray.GetPreviousTab(False)
            ParentTabTray.RemoveTabFromNextAndPreviousStacks(Me)
        End If

        TT = _ParentTabTray

        'If this is the last tab remaining for the Project file, Close it...
        If CloseRootObjectFileIfLastView() Then
            TT.Refresh()
        Else

            ParentTabTray.ViewTabMovingPosition.Reset()
            If View IsNot Nothing Then
                View.ClearFromSelectedObjects()
            End If
            ' Resets the tray's tab scroll offset, because tab 0's Left starts from ItemsTrayDelta
            ' and the row has just lost a tab.
            ParentTabTray.ItemsTrayDelta = 0
            ParentTabTray.Tabs.Remove(Me)

            Dim ES As VeltaNoEditorForm = Nothing

            If View IsNot Nothing Then
                ' The editor form is read before the view is removed from its parent control.
                ES = View.ParentVeltaNoEditorForm
                View.Parent.Controls.Remove(View)
            End If


            ' IsActiveTab is still True here because ActiveTab has not changed yet. Activation
            ' moves to the recorded previous tab or else to tab 0. With no tabs left, the editor
            ' form's main view root row is selected.
            If IsActiveTab Then
                If ES IsNot Nothing Then
                    If ParentTabTray.Tabs.Count > 0 Then
                        If ParentTabTray.PreviouslyDisplayedTab Is Nothing Then
                            ParentTabTray.Tabs(0).Activate(False)
                        Else
                            ParentTabTray.PreviouslyDisplayedTab.Activate(False)
                        End If
                    Else
                        ParentTabTray.ActiveTab = Nothing
                        ES.MainView.TreeView.RootRow.Selected = True
                    End If
                    ParentTabTray.PreviouslyDisplayedTab = Nothing
                End If
            End If

            ' The RemovingInvalidObjects check prevents starting another cleanup while one is
            ' already in progress.
            If Not ViewTray.RemovingInvalidObjects Then ViewTray.ClearInvalidObjects()

            If View IsNot Nothing Then
                View.Dispose()
            End If

            Dim RO As VeltaNoObject = _RootObject

            ' Clearing the WithEvents field detaches the value-changed handler. Clearing the tray
            ' makes Index return -1 and HitTest return False for this instance.
            _RootObject = Nothing
            _ParentTabTray = Nothing

            If NoInvalidate = False Then TT.Invalidate()
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when it actually closes the root row. It declines for invalid roots and
    ''' for Project, System or Library work objects, since those stay open. It also declines for a
    ''' missing view, tree, root row or tray, and for the session's current library or an object in
    ''' a class catalogue. It declines if any other tab shares the same RootWorkObject. Exceptions
    ''' fall through to False.
    ''' </summary>
    Private Function CloseRootObjectFileIfLastView() As Boolean
        Try
            Dim RO As VeltaNoObject = View.RootObject

            If RO Is Nothing OrElse Not RO.IsValid(False, False) Then GoTo EndPoint

            If RO.RootWorkObject IsNot Nothing Then
                If RO.RootWorkObject.Class IsNot Nothing Then
                    ' Or rather than OrElse evaluates all three IsSubClassOf calls even when the
                    ' first matches.
                    If RO.RootWorkObject.Class.IsSubClassOf("Project", True) Or
                        RO.RootWorkObject.Class.IsSubClassOf("System", True) Or
                        RO.RootWorkObject.Class.IsSubClassOf("Library", True) Then
                        GoTo EndPoint
                    End If
                End If
            End If

            If View Is Nothing OrElse View.TreeView Is Nothing OrElse View.TreeView.RootRow Is Nothing OrElse ParentTabTray Is Nothing Then GoTo EndPoint
            If View.TreeView.RootRow.SourceVeltaNoWorkObject Is Nothing Then GoTo EndPoint
            If View.TreeView.RootRow.SourceVeltaNoWorkObject Is RO.Session.CurrentLibrary Then GoTo EndPoint
            If View.TreeView.RootRow.SourceVeltaNoWorkObject.ParentClassCatalogue IsNot Nothing Then GoTo EndPoint

            'Is this tab the last tab associated with the RootObject...
            Dim LastTabAssociatedWithRoot As Boolean = True
            For Each Tab As VeltaNoViewTab In ParentTabTray.Tabs
                If Tab Is Me Then Continue For
                If Tab.RootObject Is Nothing Then Continue For
                If Tab.RootObject.RootWorkObject Is RO.RootWorkObject Then
                    LastTabAssociatedWithRoot = False
                    Exit For
                End If
            Next

            If LastTabAssociatedWithRoot Then
                View.TreeView.RootRow.Close()
                Return True
            End If

        Catch ex As Exception
        End Try
EndPoint:
        Return False
    End Function

    Private Sub SetWidth()
        ' Width is measured text plus four icon widths plus the tray offset, which leaves room for
        ' the icon, gaps and close button. Example: text 80 px, tab height 24 (icon 20), TabOffSet
        ' 2 gives 80 + 80 + 2 = 162.
        _SimpleValueWidth = ParentTabTray.ParentTray.ParentEditorForm.MeasureText(DisplayedLabel(False), ParentTabTray.Font).Width + 4 * IconArea.Width + ParentTabTray.TabOffSet
        ' Measured with Extended True, so it includes the root object prefix whenever
        ' DisplayedLabel would add one.
        _ExtendedValueWidth = ParentTabTray.ParentTray.ParentEditorForm.MeasureText(DisplayedLabel(True), ParentTabTray.Font).Width + 4 * IconArea.Width + ParentTabTray.TabOffSet
    End Sub
    Private Function AreMultipleRootObjectsOpen() As Boolean
        ' More than one opened work object in the session is what switches tabs to extended labels
        ' and widths.
        If VeltaNoGlobalStuff.Session.OpenedWorkObjects(Nothing).Count > 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The parameter has the same name as the shared property, so the property is written with its
    ''' class-qualified name. Re-activating the active tab only pushes it onto the activated stack
    ''' again, without a ribbon update or view refresh. Exceptions are swallowed, so a failure can
    ''' leave ActiveTab set without the refresh.
    ''' </summary>
    Public Sub Activate(Optional ByVal SkipRootSelection As Boolean = False)
        Try
            If ParentTabTray Is Nothing OrElse View Is Nothing Then Return
            If View.ParentVeltaNoForm Is Nothing Then Exit Sub
            If ParentTabTray.ActiveTab Is Me Then
                ParentTabTray.AddToActivatedTabStack(Me)
                Exit Sub
            End If
            VeltaNoViewTab.SkipRootSelection = SkipRootSelection
            ParentTabTray.ActiveTab = Me
            View.ParentVeltaNoForm.SetRibbon()
            VeltaNoSession.LastFunctionCallTime = Now
            ParentTabTray.AddToActivatedTabStack(Me)

            View.Refresh()

        Catch ex As Exception
        End Try
    End Sub
    Public Sub RefreshTab()
        Try
            ' RefreshObject's result replaces the root object, and the WithEvents field then
            ' listens to the returned object. The cached label is cleared so DisplayedLabel
            ' rebuilds before SetWidth measures it.
            _RootObject = _RootObject.RefreshObject()
            _DisplayedLabel = Nothing
            SetWidth()
            If ParentTabTray IsNot Nothing Then
                ParentTabTray.Invalidate()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub _RootObject_ObjectValueChanged(SourceObject As VeltaNoObject, ValueHolder As IVeltaNoValueHolder) Handles _RootObject.ObjectValueChanged
        ' No refresh happens while a threading process runs or the session suspends refreshes.
        ' Both conditions are evaluated every time because And does not short-circuit.
        If Not VeltaNoThreadingProcess.ThreadingInProcess And Not VeltaNoGlobalStuff.Session.SuspendRefresh Then RefreshTab()
    End Sub
End Class
