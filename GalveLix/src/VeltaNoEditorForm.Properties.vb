' Builds the main editor window and holds the state that editing commands share while an action is
' in progress. The constructor docks the separator, status bar and padding around MainContainer
' and creates the editor container. It then selects and expands the tree root, runs the "Work
' Objects" query through its ribbon item and, on first startup, applies the quick setup results.
' Most of the properties are plain slots that other code fills while inserting, linking or laying
' out objects. The others are derived on each read from ribbon item states or from the current
' selection.
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Partial Public Class VeltaNoEditorForm
    Inherits VeltaNoForm
    Implements IVeltaNoMainEditor

    Private _MainEditorContainer As VeltaNoMainEditorContainer
    Public Sub New(CurrentSession As VeltaNoSession)
        MyBase.New(CurrentSession)
        ' The caption is rebuilt from the session's version and licence label, so it reflects the
        ' session passed in rather than any global one.
        Text = "VeltaNo Electrical (Version " & CurrentSession.StarterAppVersion & " - " & CurrentSession.CurrentView.LicenceDisplayedLabel & " license)"
        BackColor = Color.White
        WindowState = FormWindowState.Maximized

        Dim TitleBarSeparator As New PictureBox
        TitleBarSeparator.Height = 1
        TitleBarSeparator.BackColor = Color.FromArgb(255, 78, 78, 78)
        ' The separator is added before it is docked, then brought to the front so it lies just
        ' under the title bar inside MainContainer.
        MainContainer.Controls.Add(TitleBarSeparator)
        TitleBarSeparator.Dock = DockStyle.Top
        TitleBarSeparator.BringToFront()

        ' The container is created here, so MainEditorContainer and LibraryEditor return Nothing
        ' until this point; the steps below rely on it existing.
        _MainEditorContainer = New VeltaNoMainEditorContainer(CurrentSession, MainContainer)

        Controls.Add(Statusbar)
        Statusbar.Dock = DockStyle.Bottom
        Statusbar.Height = 20

        ' Removing and re-adding moves these controls to the end of the Controls collection, which
        ' changes their WinForms docking order against the status bar and the editor container.
        Controls.Remove(BottomPadding)
        Controls.Remove(TitleBar)

        Controls.Add(BottomPadding)
        Controls.Add(TitleBar)
        _MainEditorContainer.BringToFront()

        Controls.Remove(LeftPadding)
        Controls.Remove(RightPadding)

        Controls.Add(LeftPadding)
        Controls.Add(RightPadding)

        LeftPadding.BringToFront()
        RightPadding.BringToFront()

        ' The root row is selected before MainView is assigned, so the form's view starts with a
        ' current selection.
        _MainEditorContainer.MainView.TreeView.RootRow.Selected = True
        MainView = _MainEditorContainer.MainView
        Me.MinimumSize = New System.Drawing.Size(1000, 600)

        ' The query is found by name in the session's explorer queries, and its ribbon item is
        ' found by the "ExecuteQuery|" function-call string. Clicking that item runs the query as
        ' if the user had chosen it; nothing happens if no ribbon item matches.
        Dim qr As VeltaNoExplorerQuery = CType(VeltaNoGlobalStuff.Session, VeltaNoObject).ExplorerQueries(Nothing).Item("Work Objects")
        Dim ri As VeltaNoRibbonItem = Me.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|" & qr.Name)
        If ri IsNot Nothing Then ri.IconOrMenuClicked()

        _MainEditorContainer.MainView.TreeView.RootRow.SubRowsExpanded = True

        ' On first startup the quick setup dialog is shown modally, and its results are applied
        ' only when the user did not cancel it.
        If VeltaNoGlobalStuff.Session.FirstStartUp Then
            Dim qsf As New VeltaNoQuickSetupForm
            qsf.ShowDialog()
            If Not qsf.Cancelled Then
                ApplyQuickSetupResults(qsf.SetupResult, True)
            End If
        End If

        DarkScreen.Text = "Select the button or library symbol for which you want a keyboard shortcut." & vbCrLf & vbCrLf &
            "Alternatively, to learn about an existing keyboard shortcut, press it now."

        ' Cleared last, after any modal dialog has closed, so the form counts as initialising for
        ' the whole constructor.
        _Initialising = False
    End Sub
    Public ReadOnly Property MainEditorContainer As VeltaNoMainEditorContainer
        Get
            Return _MainEditorContainer
        End Get
    End Property
    ''' <summary>
    ''' Uses the open library's title blocks for the sheet class; with no library open, the result
    ''' is a new empty dictionary rather than Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultTitleBlocks(SheetClass As ElviNo.VeltaNoClass) As ElviNo.VeltaNoDictionary
        Get
            Dim res As New ElviNo.VeltaNoDictionary
            If MainEditorContainer.LibraryEditor.CurrentLibrary IsNot Nothing Then
                res = MainEditorContainer.LibraryEditor.CurrentLibrary.DefaultTitleBlocks(SheetClass)
            End If
            Return res
        End Get
    End Property

    Public Property GraphicalDisplaySnapOrUnsnapToGridRibbonItem As ElviNo.VeltaNoRibbonItem

    Public Property GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem As VeltaNoRibbonItem

    Public Property GraphicalDisplayCreateGroupingItem As VeltaNoRibbonItem


    ''' <summary>
    ''' Returns the function-call constant of the first creation tool whose ribbon item is checked,
    ''' so the order of the cases sets the priority. For example, with both rectangle and arc
    ''' checked, cstCreateRectangle is returned. The result is Nothing when the line segment item is
    ''' missing or no listed item is checked.
    ''' </summary>
    Public ReadOnly Property DrawingObjectCreationPending As String
        Get
            Dim ri As VeltaNoRibbonItem = FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(VeltaNoObject.cstCreateLineSegment)
            If ri Is Nothing Then
                Return Nothing
            Else
                Select Case True
                    Case ri.Status = VeltaNoRibbonItem.Statuses.Checked
                        Return cstCreateLineSegment
                    Case FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(VeltaNoObject.cstCreateRectangle).Status = VeltaNoRibbonItem.Statuses.Checked
                        Return cstCreateRectangle
                    Case FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(VeltaNoObject.cstCreateCircleDiameter).Status = VeltaNoRibbonItem.Statuses.Checked
                        Return cstCreateCircleDiameter
                    Case FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(VeltaNoObject.cstCreateCircleRadius).Status = VeltaNoRibbonItem.Statuses.Checked
                        Return cstCreateCircleRadius
                    Case FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(VeltaNoObject.cstCreatePolyline).Status = VeltaNoRibbonItem.Statuses.Checked
                        Return cstCreatePolyline
                    Case FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(VeltaNoObject.cstCreateSpline).Status = VeltaNoRibbonItem.Statuses.Checked
                        Return cstCreateSpline
                    Case FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(VeltaNoObject.cstCreateArc).Status = VeltaNoRibbonItem.Statuses.Checked
                        Return cstCreateArc
                    Case FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(VeltaNoObject.cstCreateEllipse).Status = VeltaNoRibbonItem.Statuses.Checked
                        Return cstCreateEllipse
                    Case FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(VeltaNoObject.cstCreateText).Status = VeltaNoRibbonItem.Statuses.Checked
                        Return cstCreateText
                    Case FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(VeltaNoObject.cstCreateImage).Status = VeltaNoRibbonItem.Statuses.Checked
                        Return cstCreateImage
                    Case FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(VeltaNoObject.cstCreateLayoutRepresentation).Status = VeltaNoRibbonItem.Statuses.Checked
                        Return cstCreateLayoutRepresentation
                    Case FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(VeltaNoObject.cstCreateDimension).Status = VeltaNoRibbonItem.Statuses.Checked
                        Return cstCreateDimension
                    Case FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(VeltaNoObject.cstCreateRevisionCloud).Status = VeltaNoRibbonItem.Statuses.Checked
                        Return cstCreateRevisionCloud
                    Case Else
                        Return Nothing
                End Select

            End If
        End Get
    End Property
    ''' <summary>
    ''' Both accessors pass straight through to the base class, so the override adds no behaviour of
    ''' its own.
    ''' </summary>
    Public Overrides Property UserActionInProcess As Boolean
        Get
            Return MyBase.UserActionInProcess
        End Get
        Set(value As Boolean)
            MyBase.UserActionInProcess = value
        End Set
    End Property

    Public Property GraphicalBlockToLink As VeltaNoDictionary
    Public Property TextObjectToLink As VeltaNoDictionary

    Public Property LayoutInstancesToLink As VeltaNoDictionary

    Public Property OPRInsertionProcessItem As ElviNo.VeltaNoRibbonItem

    Public Property SourceOPRForInsertionProcess As ElviNo.VeltaNoOPR

    Public Property OrientedConnectionsProcessItem As ElviNo.VeltaNoRibbonItem Implements VeltaNoInterfaces.IVeltaNoMainEditor.OrientedConnectionsProcessItem

    Public Property CableIndicatorInsertionItem As ElviNo.VeltaNoRibbonItem Implements VeltaNoInterfaces.IVeltaNoMainEditor.CableIndicatorInsertionItem

    Public ReadOnly Property SymbolsOnAxisItem As VeltaNoRibbonItem

    ''' <summary>
    ''' Created once with the form and never replaced; callers change its contents, not the
    ''' reference.
    ''' </summary>
    Private ReadOnly Property LastSelectedLibraryObjectCells As New List(Of VeltaNoLibraryObjectGridCell)

    Public Property SourceFormatPainterGraphicalObject As ElviNo.VeltaNoGraphicalObject

    ''' <summary>
    ''' Read-only reference with an auto-created dictionary, so every user shares one instance for
    ''' the form's lifetime.
    ''' </summary>
    Public ReadOnly Property GraphicalObjectsToImplement As New ElviNo.VeltaNoDictionary

    ''' <summary>
    ''' Read live from the ribbon on each access, never cached.
    ''' </summary>
    Public ReadOnly Property ActiveIdleFunction As String
        Get
            Return FormRibbon.GetCurrentIdleFunction()
        End Get
    End Property

    Public Property LayoutBeingInserted As VeltaNoLayoutBlock

    ''' <summary>
    ''' Starts as Nothing, and TerminalStripLayoutBeingInserted starts as False, so no insertion is
    ''' pending when the form opens.
    ''' </summary>
    Public Property RailBeingInserted As ElviNo.VeltaNoRail = Nothing

    Public Property TerminalStripLayoutBeingInserted As Boolean = False

    ''' <summary>
    ''' A new list is built on each read by keeping only the selected items that cast to
    ''' VeltaNoGraphicalEditorItem. Other UI items are skipped, and an empty selection gives an
    ''' empty list.
    ''' </summary>
    Public ReadOnly Property SelectedGraphicaObjects As List(Of VeltaNoGraphicalEditorItem)
        Get
            Dim res As New List(Of VeltaNoGraphicalEditorItem)
            For Each item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                Dim g As VeltaNoGraphicalEditorItem = TryCast(item, VeltaNoGraphicalEditorItem)
                If g IsNot Nothing Then res.Add(g)
            Next
            Return res
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing while MainEditorContainer is unset rather than throwing, which covers reads
    ''' made before the constructor creates the container.
    ''' </summary>
    Public Overrides ReadOnly Property LibraryEditor As IVeltaNoLibraryEditor Implements IVeltaNoMainEditor.LibraryEditor
        Get
            If MainEditorContainer IsNot Nothing Then
                Return MainEditorContainer.LibraryEditor
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Property ElementsToLayout As ElviNo.VeltaNoDictionary Implements VeltaNoInterfaces.IVeltaNoMainEditor.ElementsToLayout

    Public Property ListBlockToSplit As ElviNo.VeltaNoWorkBlock Implements VeltaNoInterfaces.IVeltaNoMainEditor.ListBlockToSplit

    ''' <summary>
    ''' The generator is built with this form as its argument and kept as a single instance for the
    ''' form.
    ''' </summary>
    Private ReadOnly Property PLCEditorRibbonGenerator As New VeltaNoPLCEditorRibbonTemplateGenerator(Me)

    ''' <summary>
    ''' Defaults to False; other code sets it to mark that views are being opened automatically.
    ''' </summary>
    Public Property IsAutomaticallyOpeningViews As Boolean = False Implements IVeltaNoMainEditor.IsAutomaticallyOpeningViews


End Class
