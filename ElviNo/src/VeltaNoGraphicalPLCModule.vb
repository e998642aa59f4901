' Keeps a sheet block that stands for a PLC module work object and, when the block is pasted,
' attaches it to the PLC tree. The paste logic first guesses the owning PLC from nearby PLCs or
' asks the user through an explorer query. It then either links to a PLC module the user picked or
' creates a new one under the current PLC, and deletes the block when no PLC is found. Orientation
' and AutoDraw Connection are stored as string values of class property definitions. Drawing adds
' a rectangle contour, transformed from the displayed area, around whatever the base draws.
' Selection first hit-tests the graphical IO work objects and falls back to the base only when
' none is hit.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Windows.Input

Partial Public Class VeltaNoGraphicalPLCModule
    Inherits VeltaNoWorkBlock
    ''' <summary>
    ''' Blank-creation constructor; unlike the main constructor it only forwards the flag and never
    ''' notifies a parent.
    ''' </summary>
    Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
        
    End Sub


    ''' <summary>
    ''' Always passes the fixed name "PLC Module" and True to the base, whatever the caller supplies
    ''' for the other options.
    ''' </summary>
    Sub New(Parent As VeltaNoObject, SubObjects As List(Of VeltaNoGraphicalObject), ContextGraphicalElement As VeltaNoGraphicalElement, Optional GraphicalBlockClassName As String = "List header", Optional IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional FromDerivedClass As Boolean = False, Optional ReferencePoint As Point = Nothing)
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, "PLC Module", ReferencePoint, Nothing)
        ' A derived-class caller gets no ObjectChildAdded notification from here, so raising it is
        ' left to that caller.
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    Public Property Orientation As Orientations
        Get
            ' The value lives as a string on the class property definition, not in a field, so
            ' every read goes through the definition lookup.
            Dim myPropertyDefinition As VeltaNoPropertyDefinition = [Class]("Orientation", True)
            Dim myPropertyValue As String = myPropertyDefinition.GetValue(Me, True)
            ' Anything other than the vertical constant, including an empty or unknown string,
            ' reads back as Horizontal.
            Select Case myPropertyValue
                Case cstVerticalOrientation
                    Return Orientations.Vertical
                Case Else
                    Return Orientations.Horizontal
            End Select
        End Get
        Set(value As Orientations)
            ' Every enum value other than Vertical is written as the horizontal constant, matching
            ' the getter's fallback so values round-trip.
            Select Case value
                Case Orientations.Vertical
                    [Class]("Orientation", True).SetValue(Me, cstVerticalOrientation, True, False)
                Case Else
                    [Class]("Orientation", True).SetValue(Me, cstHorizontalOrientation, True, False)
            End Select
            
        End Set
    End Property

    Public Property AutoDrawConnection As Boolean
        Get
            Dim myPropertyDefinition As VeltaNoPropertyDefinition = [Class]("AutoDraw Connection", True)
            Dim myPropertyValue As String = myPropertyDefinition.GetValue(Me, True)
            ' Only an exact match with cstVeltaNoTRUE yields True; any other stored string, empty
            ' included, reads as False.
            If myPropertyValue = cstVeltaNoTRUE Then
                Return True
            Else
                Return False
            End If

        End Get
        Set(value As Boolean)
            Select Case value
                Case True
                    [Class]("AutoDraw Connection", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case Else
                    [Class]("AutoDraw Connection", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select
        End Set
    End Property


    ''' <summary>
    ''' Shared by all instances rather than held per block; the property below reads and writes it
    ''' with no extra logic.
    ''' </summary>
    Private Shared _PLCTerminalSymbolAutomaticInsertionInProgress As Boolean = False
    Public Shared Property PLCTerminalSymbolAutomaticInsertionInProgress As Boolean
        Get
            Return _PLCTerminalSymbolAutomaticInsertionInProgress
        End Get
        Set(value As Boolean)
            _PLCTerminalSymbolAutomaticInsertionInProgress = value
        End Set
    End Property

    Public Overrides Sub JustGotPasted(PastedObjects As List(Of VeltaNoObject), Optional Instanciated As Boolean = False, Optional FromCut As Boolean = False)
        ' The guards below run in order, and each one returns before any PLC lookup, query or
        ' deletion can happen.
        If IsInLibrary Then
            Return
        End If
        If ParentGraphicalGrouping IsNot Nothing Then
            If ParentGraphicalGrouping.IsRootObject Then
                'Cannot change the parent of a PLC representation without impacting the PLC Tree modification
                Return
            End If
        End If
        If TypeOf Parent(False) Is VeltaNoClass Then
            'if created from class, do not create new PLC or IO objects
            Return
        End If
        If TypeOf Parent(False) Is VeltaNoLibraryClassFolder Then
            'if created in design, do not attach to PLC tree
            Return
        End If
        If Parent(False) Is Session.SavingFolder Then
            'if created in design, do not attach to PLC tree
            Return
        End If
        ' Blocks whose work object class is neither a PLC Module nor a PLC Coupler subclass get
        ' the base paste behaviour, always with FromCut passed as False.
        If WorkObjectClass Is Nothing OrElse (Not WorkObjectClass.IsSubClassOf("PLC Module", True) AndAlso Not WorkObjectClass.IsSubClassOf("PLC Coupler", True)) Then
            MyBase.JustGotPasted(PastedObjects, Instanciated, False)
        Else
            'Look if PLC Module cannot be derived from PLC Ghost:
            If RepresentedPLCModule IsNot Nothing Then
                ' A block already representing a PLC module keeps that link; no query is shown and
                ' no new module is created.
                Return
            End If
            ' Without a root work object there is no PLC tree to search or attach to, so the block
            ' is left as is.
            If RootWorkObject Is Nothing Then
                Return
            End If
            If RootWorkObject.CurrentPLC Is Nothing Then
                'try to guess the best CurrentPLC:
                Dim myNextHigherUpPLCs As List(Of VeltaNoPLC) = GetNextHigherUpPLCs()
                ' Only an unambiguous result is adopted: with zero PLCs, or with two or more (say
                ' a rack holding PLCs A and B), CurrentPLC stays Nothing and the user query below
                ' opens.
                Select Case myNextHigherUpPLCs.Count
                    Case 0
                        'Will let user explicitly select the PLC with the query
                    Case 1
                        RootWorkObject.CurrentPLC = myNextHigherUpPLCs(0)
                        CurrentPLC = RootWorkObject.CurrentPLC
                End Select

            End If
            ' Holding Shift while pasting forces the query even when a current PLC is already
            ' known, and the explanatory message is skipped.
            Dim ForceQuery As Boolean = My.Computer.Keyboard.ShiftKeyDown
            Dim myFoundPLCModule As VeltaNoPLCModule = Nothing
            If RootWorkObject.CurrentPLC Is Nothing Or ForceQuery Then
                If Not ForceQuery Then
                    Session.ShowMessage(Session.Messages.GetMessage("VeltaNoGraphicalPLCModule_JustGotPasted"))
                End If
                ' The explorer starts from the class's "All PLCs" query when the root class
                ' defines one; otherwise it opens with no starting query.
                Dim myQueries As Dictionary(Of String, VeltaNoExplorerQuery) = RootWorkObject.Class.AllClassQueries(Nothing)
                Dim myStartingQuery As VeltaNoExplorerQuery = Nothing
                If myQueries.ContainsKey("All PLCs") Then
                    myStartingQuery = myQueries("All PLCs")
                End If
                Dim myResults As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(RootWorkObject, VeltaNoViewSetups.Classes, TreeViewSetups.NamesOnly, "", myStartingQuery, True, "", False, False, False, False)
                ' Cancelling the explorer or returning no selection removes this block, so no
                ' unattached PLC module representation remains.
                If myResults Is Nothing OrElse myResults.Count = 0 Then
                    DeleteObject(True, True, False, False)
                    Return
                End If
                ' Only the first result is used, and it may be either a PLC or an existing PLC
                ' module; anything else also deletes the block.
                Dim myPLC As VeltaNoPLC = TryCast(myResults(0), VeltaNoPLC)
                myFoundPLCModule = TryCast(myResults(0), VeltaNoPLCModule)
                If myPLC Is Nothing And myFoundPLCModule Is Nothing Then
                    DeleteObject(True, True, False, False)
                    Return
                End If
                ' Picking a module sets the current PLC to that module's parent PLC and also marks
                ' the module for linking below.
                If myPLC Is Nothing Then
                    RootWorkObject.CurrentPLC = myFoundPLCModule.ParentPLC
                Else
                    RootWorkObject.CurrentPLC = myPLC
                End If
            End If
            ' Select Case True runs the first true case, so a module picked by the user takes
            ' precedence over creating a new one under the current PLC.
            Select Case True
                Case myFoundPLCModule IsNot Nothing
                    LinkWithPLCModule(myFoundPLCModule)
                Case RootWorkObject.CurrentPLC IsNot Nothing
                    ' Creates a new "PLC Module" work object under the current PLC, passing this
                    ' block to the creation call.
                    Dim myNewPLCModule As VeltaNoWorkObject = VeltaNoWorkObject.CreateNewWorkObject(RootWorkObject.CurrentPLC, "PLC Module", Me, False)
                    ' A catalog part is assigned only when the paste comes from instantiation.
                    If Instanciated Then
                        AutoAssignCatalogPartIfRequired()
                    End If
                ' Reached when neither a module nor a current PLC was resolved, so the block is
                ' deleted.
                Case Else
                    DeleteObject(True, True, False, False)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Collects only the direct children of the root work object that are PLCs; nested PLCs are not
    ''' searched, and with no root the list is empty.
    ''' </summary>
    Private Function GetRootObjectPLCs() As List(Of VeltaNoPLC)
        Dim myPLCs As New List(Of VeltaNoPLC)
        If RootWorkObject Is Nothing Then
            Return myPLCs
        End If
        For Each myWorkObject As VeltaNoWorkObject In RootWorkObject.ChildrenWorkObjects.List
            Dim myPLC As VeltaNoPLC = TryCast(myWorkObject, VeltaNoPLC)
            If myPLC IsNot Nothing Then
                myPLCs.Add(myPLC)
            End If
        Next
        Return myPLCs
    End Function

    ''' <summary>
    ''' Walks up the chain of parent work objects and stops at the first level that has any PLC
    ''' child. Example: the parent rack has none and the grandparent holds two, so those two are
    ''' returned and the search ends there.
    ''' </summary>
    Private Function GetNextHigherUpPLCs() As List(Of VeltaNoPLC)
        Dim myPLCs As New List(Of VeltaNoPLC)
        'will go up first parent Work Object containing PLCs
        Dim myParentRackWorkObject As VeltaNoWorkObject = ParentWorkObject
        While myParentRackWorkObject IsNot Nothing
            For Each myWorkObject As VeltaNoWorkObject In myParentRackWorkObject.ChildrenWorkObjects.List
                Dim myPLC As VeltaNoPLC = TryCast(myWorkObject, VeltaNoPLC)
                If myPLC IsNot Nothing Then
                    myPLCs.Add(myPLC)
                End If
            Next
            If myPLCs.Count > 0 Then
                Exit While
            End If
            myParentRackWorkObject = myParentRackWorkObject.ParentWorkObject
        End While
        Return myPLCs
    End Function

    ''' <summary>
    ''' For PLC Module subclasses, runs the paste logic with an empty list and returns whatever is
    ''' represented afterwards, which is Nothing if the user cancelled and the block was deleted.
    ''' Unlike JustGotPasted, a PLC Coupler class takes the base path here.
    ''' </summary>
    Public Overrides Function CreateWorkObjectIfNeeded(ParentWorkObject As VeltaNoWorkObject, Optional ResetLinkToWorkObject As Boolean = False) As VeltaNoWorkObject
        If WorkObjectClass Is Nothing OrElse Not WorkObjectClass.IsSubClassOf("PLC Module", True) Then
            Return MyBase.CreateWorkObjectIfNeeded(ParentWorkObject, ResetLinkToWorkObject)
        End If
        
        JustGotPasted(New List(Of VeltaNoObject), False, False)
        Return RepresentedWorkObject
        
    End Function

    Private Sub LinkWithPLCModule(PLCModule As VeltaNoPLCModule)
        ' Links the block to the module before asking the module to assign its existing IOs.
        LinkWithWorkObject(PLCModule, True, False, False)
        PLCModule.AssignExistingIOs(Nothing)
    End Sub

    ''' <summary>
    ''' Returns the first rectangle among the direct graphical children in list order, or Nothing
    ''' when there is none.
    ''' </summary>
    Public Function GetFirstRectangleObject() As VeltaNoRectangleObject
        Dim myFirstRectangle As VeltaNoRectangleObject = Nothing
        For Each myGraphical As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            myFirstRectangle = TryCast(myGraphical, VeltaNoRectangleObject)
            If myFirstRectangle IsNot Nothing Then
                Exit For
            End If
        Next
        Return myFirstRectangle
    End Function

    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' When the base reports that no reset happened, the cached pens are left untouched and
        ' False is passed on.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then
            Return False
        End If
        If _CashedContourPen IsNot Nothing Then
            ' Pens hold GDI resources, so they are disposed before the cache reference is cleared.
            _CashedContourPen.Dispose()
            _CashedContourPen = Nothing
        End If

        If _CashedSelectedContourPen IsNot Nothing Then
            _CashedSelectedContourPen.Dispose()
            _CashedSelectedContourPen = Nothing
        End If
        Return True
    End Function

    Public Overrides Function CanPasteOn(ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses
        ' Sheets, work blocks, library folders, thumbnail-size folders and graphical groupings
        ' always accept the block; any other target is decided by the base.
        Select Case True
            Case TypeOf ObjectToPasteOn Is VeltaNoSheet
                Return AllowAsChildStatuses.Allow
            Case TypeOf ObjectToPasteOn Is VeltaNoWorkBlock
                Return AllowAsChildStatuses.Allow
            Case TypeOf ObjectToPasteOn Is VeltaNoLibraryFolder
                Return AllowAsChildStatuses.Allow
            Case TypeOf ObjectToPasteOn Is VeltaNoLibraryThumnailSizeFolder
                Return AllowAsChildStatuses.Allow
            Case TypeOf ObjectToPasteOn Is VeltaNoGraphicalGrouping
                Return AllowAsChildStatuses.Allow
            Case Else
                Return MyBase.CanPasteOn(ObjectToPasteOn)
        End Select
    End Function

    ''' <summary>
    ''' Keeps the connection point with the smallest Y from the default-item call. On equal Y the
    ''' earlier point stays, because the comparison is strict. With no connection points the result
    ''' is Nothing.
    ''' </summary>
    Private Function GetLowestConnectionPoint() As VeltaNoConnectionPoint
        Dim myLowestConnectionPoint As VeltaNoConnectionPoint = Nothing
        For Each myConnectionPoint As VeltaNoConnectionPoint In AllSubConnectionPoints.List
            If myLowestConnectionPoint Is Nothing Then
                myLowestConnectionPoint = myConnectionPoint
            Else
                If myConnectionPoint(Me, False, True, 0).Y < myLowestConnectionPoint(Me, False, True, 0).Y Then
                    myLowestConnectionPoint = myConnectionPoint
                End If
            End If
        Next
        Return myLowestConnectionPoint
    End Function

    Public Overrides Sub Draw(Context As VeltaNoDictionary, GraphicalDisplayGraphics As System.Drawing.Graphics, ZoomRatio As Single, ShowGrid As Boolean, BackColor As System.Drawing.Color, Optional DrawingAreaOffSet As Point = Nothing, Optional ConsiderScale As Boolean = True, Optional ForThumbnail As Boolean = False, Optional ShowEmptyAttributeNames As Boolean = False, Optional SourceScale As Single = 1, Optional SourcePosition As System.Drawing.Point = Nothing, Optional MarginOffSet As System.Drawing.Point = Nothing)
        ' The base draws first, so the contour below is painted on top of the block's content.
        MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        Dim myContextGraphicalElement As VeltaNoGraphicalElement = DirectCast(Context.List.Item(0), VeltaNoGraphicalElement)
        ' A non-printable block still draws on screen but skips its contour while drawing for
        ' print.
        If Not [Printable] Then
            If VeltaNoGlobalStuff.DrawForPrint Then
                Return
            End If
        End If

        'Rectangle may be resized on change of width or names
        If DrawContour Then
            Dim myGraphicsPath As New GraphicsPath
            Dim myRibbonRectangle As Rectangle = DisplayedArea
            myGraphicsPath.AddRectangle(myRibbonRectangle)
            Dim myContextAngle As Integer = GetContextAngle(Context, False, False)
            Dim myContextPosition As Point = GetContextPosition(Context, False, 0)
            Dim myScaleFactor As Single
            GetScaleFactors(Context, ZoomRatio, myScaleFactor, ConsiderScale)
            ' The drawing offset is converted to unzoomed units before the path transform.
            ' Example: offset X 150 at zoom 1.5 gives 100. CInt rounds halves to even, so 2.5
            ' gives 2.
            Dim myRibbonRectangleNewX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
            Dim myRibbonRectangleNewY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
            Dim myDrawingAreaOffset As New Point(myRibbonRectangleNewX, myRibbonRectangleNewY)
            GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
            Dim myScaledAndTranslatedPath As GraphicsPath = GetScaledAndTranslatedPath(myGraphicsPath, myScaleFactor, ZoomRatio, myContextAngle, myContextPosition, myDrawingAreaOffset)
            ' The margin offset is applied after the transform, scaled by zoom times the context
            ' element's scale.
            myScaledAndTranslatedPath = GetPathOffSetted(myScaledAndTranslatedPath, ZoomRatio * myContextGraphicalElement.Scale(1.0F), MarginOffSet)
            'Draw Contour
            GraphicalDisplayGraphics.DrawPath(ContourPen(ZoomRatio, Nothing), myScaledAndTranslatedPath)
            ' The transformed path is a new object each draw, so it is disposed here once drawn.
            myScaledAndTranslatedPath.Dispose()
        End If
    End Sub

    Public Overrides Sub DrawSelected(Context As VeltaNoDictionary, GraphicalDisplayGraphics As System.Drawing.Graphics, ZoomRatio As Single, BackColor As System.Drawing.Color, ForActiveView As Boolean, Optional DrawingAreaOffSet As Point = Nothing, Optional DrawParentGrouping As Boolean = True, Optional DrawConstructionPoints As Boolean = True, Optional ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        ' Builds the same transformed rectangle as Draw, then strokes it twice, first with the
        ' contour pen and then with the selection pen.
        MyBase.DrawSelected(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        Dim myContextGraphicalElement As VeltaNoGraphicalElement = DirectCast(Context.List.Item(0), VeltaNoGraphicalElement)
        'Rectangle may be resized on change of width or names
        If DrawContour Then
            Dim myGraphicsPath As New GraphicsPath
            Dim myRibbonRectangle As Rectangle = DisplayedArea
            myGraphicsPath.AddRectangle(myRibbonRectangle)
            Dim myContextAngle As Integer = GetContextAngle(Context, False, False)
            Dim myContextPosition As Point = GetContextPosition(Context, False, 0)
            Dim myScaleFactor As Single
            GetScaleFactors(Context, ZoomRatio, myScaleFactor, ConsiderScale)
            Dim myRibbonRectangleNewX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
            Dim myRibbonRectangleNewY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
            Dim myDrawingAreaOffset As New Point(myRibbonRectangleNewX, myRibbonRectangleNewY)
            GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
            Dim myScaledAndTranslatedPath As GraphicsPath = GetScaledAndTranslatedPath(myGraphicsPath, myScaleFactor, ZoomRatio, myContextAngle, myContextPosition, myDrawingAreaOffset)
            myScaledAndTranslatedPath = GetPathOffSetted(myScaledAndTranslatedPath, ZoomRatio * myContextGraphicalElement.Scale(1.0F), MarginOffSet)
            'Draw Contour
            GraphicalDisplayGraphics.DrawPath(ContourPen(ZoomRatio, Nothing), myScaledAndTranslatedPath)
            'Draw Selection
            GraphicalDisplayGraphics.DrawPath(SelectedContourPen(BackColor, ZoomRatio), myScaledAndTranslatedPath)
            myScaledAndTranslatedPath.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Hit-tests each graphical IO work object with the context extended by that IO; the base child
    ''' hit test runs only when none of them is hit.
    ''' </summary>
    Public Overrides Sub SelectionAreaHitTestForChildren(GraphicalContext As VeltaNoDictionary, SelectionArea As Rectangle, ShowEmptyAttributeNames As Boolean, ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList)
    Try
        Dim IsHit As Boolean = False
            ' AllWorkObjects is filtered to VeltaNoGraphicalIO instances; other work objects are
            ' ignored in this pass.
            For Each myWorkObject As VeltaNoWorkObject In AllWorkObjects(Nothing, False, False).List
                Dim myGraphicalIO As VeltaNoGraphicalIO = TryCast(myWorkObject, VeltaNoGraphicalIO)
                If myGraphicalIO IsNot Nothing Then
                    Dim myGraphicalContext As New VeltaNoDictionary(GraphicalContext)
                    myGraphicalContext.Add(myGraphicalIO, "")
                    Dim IsSelected As VeltaNoGraphicalObject.SelectionAreaResults = myGraphicalIO.SelectionAreaHitTest(myGraphicalContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
                    If IsSelected <> VeltaNoGraphicalObject.SelectionAreaResults.None Then
                        IsHit = True
                    End If
                End If
            Next
            If Not IsHit Then
            MyBase.SelectionAreaHitTestForChildren(GraphicalContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        ' A missing template is created here, so the method always returns a template to the
        ' caller.
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        End If

        If RepresentedPLCModule IsNot Nothing Then
            ' The "Assign to PLC" item appears only when the represented module exists and has a
            ' parent PLC; the module itself is passed to the item.
            If RepresentedPLCModule.ParentPLC IsNot Nothing Then
                Dim myHomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                Dim mySection As VeltaNoRibbonTabSection = myHomeTab.GetOrCreateSection("PLC section", "")

                mySection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "AssignToPLC", VeltaNoRibbonItem.Sizes.Large, "Assign to PLC", RepresentedPLCModule, "AssignToPLC", True, False, Nothing, False, "")

            End If
        End If

        ' The base is called after the PLC item is added, so it extends the same template instead
        ' of starting a new one.
        Return MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
    End Function

End Class
