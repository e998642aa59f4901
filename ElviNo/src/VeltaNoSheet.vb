' Represents a drawing sheet: a graphical container that owns a construction point, an optional
' title block and the work blocks and connections placed on it, and that draws, hit-tests, prints
' and exports them. The main constructor creates the construction point, may ask the user for
' dimensions, pastes default title blocks and only then tells the parent. Width and Height are
' read from the class property definitions and cached, and the cache is invalidated by their
' setters, by ResetCashedValues and by UpdateCashedProperty; any value change then clamps both to
' at least 10. Ribbon items built here call back into ExecuteFunctionCall, which routes to
' printing, test data import or export and sheet resizing, while EvaluateQuery answers
' sheet-specific queries such as folder, neighbouring sheets and inserted instruments.
Imports System.Windows.Forms

Partial Public Class VeltaNoSheet
    Inherits VeltaNoGraphicalObject

#Region "Constructors"
    ''' <summary>
    ''' Blank-creation path: it only hands the flag to the base, so no construction point or title
    ''' block is created and no child-added event is raised.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' The base always gets True as its last argument, whatever FromDerivedClass holds; this
    ''' constructor raises the parent's child-added event itself at its very end, and only when
    ''' FromDerivedClass is False, which leaves that event to the derived constructor otherwise.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, _
                   Optional ByVal SheetSizeName As String = "", _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, SheetSizeName, IsSystem, [ReadOnly], True)
        'create construction point
        Dim pt As New VeltaNoConstructionPoint(Me, "Construction Point")
        'edit Width and height
        If SheetSizeName = "Sheet" Then
            ' Only the exact size name "Sheet" gets this interactive step: a message, then an
            ' explorer opened on this new sheet so the user can type its width and height.
            Session.ShowMessage(Session.Messages.GetMessage("VeltaNoSheet_New1"))
            Session.ActiveUI.ShowExplorer(Me, 0, 1)
            ' Or evaluates both reads, so both cached dimensions are loaded; if either is zero or
            ' negative the whole creation is undone and construction stops before the title block
            ' is added and before the parent is notified.
            If Width <= 0 Or Height <= 0 Then
                Session.ShowMessage(Session.Messages.GetMessage("VeltaNoSheet_New2"))
                Session.Undo()
                Exit Sub
            End If
        End If
        ' Runs after the construction point exists and after any dimension editing, because the
        ' title block placement reads DisplayedArea width and height.
        AddDefaultTitleBlock()
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Gets an object's parent folder if any
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ParentFolder() As VeltaNoFolder
        Get
            ' Nothing when the parent is not a folder, e.g. when the sheet sits directly under a
            ' work object.
            Return TryCast(Me.Parent, VeltaNoFolder)
        End Get
    End Property

#Region "Position and orientation management"

    ''' <summary>
    ''' Holds the first construction point found among the children; ResetCashedValues here leaves
    ''' it untouched, unlike the width, height and title block caches.
    ''' </summary>
    Private WithEvents _CashedPosition As VeltaNoConstructionPoint

    ''' <summary>
    ''' Gets an object's contruction point
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Position() As VeltaNoConstructionPoint
        Get
            ' Lazy lookup: the first VeltaNoConstructionPoint in Children.List is kept; if none
            ' exists the field stays Nothing and every later read scans the children again.
            If _CashedPosition Is Nothing Then
                For Each xObj As VeltaNoObject In Me.Children.List
                    Dim xConstructionPoint As VeltaNoConstructionPoint = TryCast(xObj, VeltaNoConstructionPoint)
                    If xConstructionPoint IsNot Nothing Then
                        _CashedPosition = xConstructionPoint
                        Exit For
                    End If
                Next
            End If
            Return _CashedPosition
        End Get
    End Property

#End Region

#Region "Specific properties"
    ''' <summary>
    ''' Title has no local cache: every read and write goes through the class property definition
    ''' named "Title".
    ''' </summary>
    Public Property Title() As String
        Get
            Return Me.Class("Title").GetValue(Me)
        End Get
        Set(ByVal value As String)
            Me.Class("Title").SetValue(Me, value)
        End Set
    End Property

    ''' <summary>
    ''' Number is read uncached as well; GetNormalisedSheetNumber relies on it being a string.
    ''' </summary>
    Public Property Number() As String
        Get
            Return Me.Class("Number").GetValue(Me)
        End Get
        Set(ByVal value As String)
            Me.Class("Number").SetValue(Me, value)
        End Set
    End Property

    ''' <summary>
    ''' The definition field doubles as the validity flag for _CashedWidth: while it is Nothing the
    ''' cached integer is considered stale.
    ''' </summary>
    Private _CashedWidth As Integer
    Private _CashedWidthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Public Property Width() As Integer
        Get
            ' First read after an invalidation fetches the "Width" definition once and converts
            ' its value with CInt; later reads return the stored integer without touching the
            ' class.
            If _CashedWidthPropertyDefinition Is Nothing Then
                _CashedWidthPropertyDefinition = Me.Class("Width")
                _CashedWidth = CInt(_CashedWidthPropertyDefinition.GetValue(Me))
            End If
            Return _CashedWidth
        End Get
        Set(ByVal value As Integer)
            ' Stored as text, e.g. Width = 420 writes "420"; clearing the definition makes the
            ' next read parse it back to 420 instead of returning the old cached number.
            Me.Class("Width").SetValue(Me, value.ToString)
            _CashedWidthPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Same scheme as width: the definition field being Nothing marks _CashedHeight as stale.
    ''' </summary>
    Private _CashedHeight As Integer
    Private _CashedHeightPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Public Property Height() As Integer
        Get
            If _CashedHeightPropertyDefinition Is Nothing Then
                _CashedHeightPropertyDefinition = Me.Class("Height")
                ' Converted with CInt once per invalidation; the value only changes through the
                ' setter, ResetCashedValues or UpdateCashedProperty.
                _CashedHeight = CInt(_CashedHeightPropertyDefinition.GetValue(Me))
            End If
            Return _CashedHeight
        End Get
        Set(ByVal value As Integer)
            ' Written as text through the class and the cache dropped, so
            ' CheckForMinimalDimensions and GetDisplayedArea see the new height on their next
            ' read.
            Me.Class("Height").SetValue(Me, value.ToString)
            _CashedHeightPropertyDefinition = Nothing
        End Set
    End Property
#End Region


#Region "Defines the text shown in the treeview"
    'Displayed label depends on :
    '   -SHEET ID if no parent work object
    '   -WORK ID and TITLE if a parent work object
    Public Overloads Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            ' Under a work object the label is "WorkID - Title", e.g. "A12 - Wiring"; otherwise it
            ' is the CatalogueIDProperty value, or "" when that property is Nothing; any exception
            ' while building it yields "".
            Try
                Dim xReturnString As String = ""
                If (VeltaNoTypeTest(MyBase.Parent, GetType(VeltaNoWorkObject))) Then
                    xReturnString = WorkIDProperty.GetValue(Me) & " - " & Title
                Else
                    Dim xProperty As VeltaNoInterfaces.IVeltaNoValueHolder = CatalogueIDProperty
                    If xProperty IsNot Nothing Then xReturnString = xProperty.GetValue(Me)
                End If
                ' With UseExtendedLabel and a folder parent, the folder's own label is prefixed
                ' with a slash, e.g. "Folder1/A12 - Wiring"; without a folder parent the flag
                ' changes nothing.
                If Me.ParentFolder IsNot Nothing And UseExtendedLabel Then xReturnString = Me.ParentFolder.DisplayedLabel() & "/" & xReturnString
                Return xReturnString
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
#End Region

#Region "Defines the icon shown in the treeview"
    'Icon shown depends on the class
    Public Overrides ReadOnly Property IconImage() As System.Drawing.Image
        Get
            Dim xReturnImage As System.Drawing.Image = Nothing
            ' Looks up the "Sheet" entry in the session's system icon dictionary and falls back to
            ' the session icon when that key is missing.
            Session.SystemIcons.TryGetValue("Sheet", xReturnImage)
            If xReturnImage IsNot Nothing Then
                Return xReturnImage
            Else
                Return Session.IconImage
            End If
        End Get
    End Property
#End Region

#Region "Hit test"
    Public Overrides Function HitTest( _
                               ByRef Context As VeltaNoDictionary, _
                               ByVal AbsoluteMousePosition As System.Drawing.Point, _
                               ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                               ByVal ZoomRatio As Single, _
                               ByVal SelectedObjects As VeltaNoSelectedUIItemList, _
                               Optional ByVal ConsiderScale As Boolean = True, _
                               Optional ByVal SurfaceTest As Boolean = False, _
                               Optional ByVal SourceScale As Single = 1, _
                               Optional ByVal ShowEmptyAttributeNames As Boolean = False, _
                               Optional ByVal SourcePosition As System.Drawing.Point = Nothing, _
                               Optional ByVal MarginOffSet As System.Drawing.Point = Nothing) As VeltaNoGraphicalElement
        Dim xResultObject As VeltaNoGraphicalElement = Nothing
        ' Walks the graphical children from the end of the list backwards, so a later child wins
        ' over an earlier one at the same spot; each child is tested with a copy of the context
        ' extended by itself.
        For xIndex As Integer = ChildrenGraphicalObjects.Count - 1 To 0 Step -1
            Dim xObject As VeltaNoGraphicalElement = ChildrenGraphicalObjects.List(xIndex)
            Dim xNewContext As New VeltaNoDictionary(Context)
            xNewContext.Add(xObject, "")
            xResultObject = xObject.HitTest(xNewContext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
            If xResultObject IsNot Nothing Then
                ' On a hit the ByRef context is replaced by the extended copy, giving the caller
                ' the full path down to the hit element.
                Context = xNewContext
                Return xResultObject
            End If
        Next
        ' Nothing among the children was hit, so the sheet itself is the result and the caller's
        ' context stays as it was.
        Return Me
    End Function
#End Region

#Region "Object path"
    Public Overrides ReadOnly Property ObjectPath(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As System.Drawing.Drawing2D.GraphicsPath
        Get
            ' The sheet contributes no outline path of its own; only its children have shapes.
            Return Nothing
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Title block cache, filled by TitleBlock, AddObjectToChildrenCashes and cleared by
    ''' ResetCashedValues or removal of that block.
    ''' </summary>
    Private WithEvents _CashedTitleBlock As VeltaNoTitleBlock
    Public ReadOnly Property TitleBlock() As VeltaNoTitleBlock
        Get
            ' Rebuilt when empty or when the cached block reports it is no longer valid; if the
            ' sheet has no title block GetTitleBlock returns Nothing and each access rescans the
            ' children.
            If _CashedTitleBlock Is Nothing OrElse Not _CashedTitleBlock.IsValid Then
                _CashedTitleBlock = GetTitleBlock()
            End If
            Return _CashedTitleBlock
        End Get
    End Property

    ''' <summary>
    ''' The sheet reports itself as not navigational whatever its contents.
    ''' </summary>
    Public Overrides ReadOnly Property IsNavigationalObject() As Boolean
        Get
            Return False
        End Get
    End Property


#Region "Zoom scale got by pressing the 0 key"
    ''' <summary>
    ''' Fixed at 1 for any InputZoom, and assignments are discarded, so the sheet is always shown at
    ''' its own unit scale.
    ''' </summary>
    Public Overrides Property Scale(Optional ByVal InputZoom As Single = 1) As Single
        Get
            Return 1
        End Get
        Set(ByVal Value As Single)
            'do nothing
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Gets the value defining the area that is going to be displayed
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetDisplayedArea() As System.Drawing.Rectangle
        ' The area runs from the origin over the full sheet size, e.g. a 420 by 297 sheet gives
        ' the rectangle (0, 0, 420, 297).
        Return New Rectangle() With {.X = 0, .Y = 0, .Width = Width, .Height = Height}
    End Function

    ''' <summary>
    ''' Sets the physical path for this object
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub SetPositionedGraphicsPath(ByVal Purpose As VeltaNoPhantomDrawingObjects.Purposes)
        ' The sheet has no path of its own, so it only forwards the purpose to each graphical
        ' child in list order.
        For Each xObject As VeltaNoGraphicalElement In ChildrenGraphicalElements.List
            'define scaled graphics path 
            xObject.SetPositionedGraphicsPath(Purpose)
        Next
    End Sub

#Region "Drawing management"

    Public Overrides Sub Print(ByVal PrinterGraphics As System.Drawing.Graphics, _
                  ByVal PrintableArea As System.Drawing.RectangleF, _
                  ByVal PageBounds As Rectangle)
        ' Non-printable sheets produce nothing on the page.
        If Not Me.Printable Then Exit Sub
        'define scale at which the selected area will be displayed
        Dim xDisplayWidthRatio As Double
        Dim xDisplayHeightRatio As Double
        ' The smaller of the two page-to-area ratios is kept so the whole extended area fits
        ' without distortion; e.g. a printable area of 1000 by 800 and an extended area of 500 by
        ' 350 give ratios 2 and about 2.29, so the scale is 2.
        xDisplayWidthRatio = PrintableArea.Width / ExtendedDisplayedArea.Width
        xDisplayHeightRatio = PrintableArea.Height / ExtendedDisplayedArea.Height
        Dim xScale As Double
        If True = (xDisplayWidthRatio < xDisplayHeightRatio) Then
            xScale = xDisplayWidthRatio
        Else
            xScale = xDisplayHeightRatio
        End If
        'get scaled width and height
        Dim xDrawingWidth As Double = Width * xScale
        ' Scaled sheet size, e.g. a 420 by 297 sheet at scale 2 becomes 840 by 594.
        Dim xDrawingHeight As Double = Height * xScale
        ' Centres the scaled sheet: with the numbers above and printable X at 0, left is (1000 -
        ' 840 - 0) / 2 = 80 and top is (800 - 594) / 2 = 103.
        Dim xLeft As Integer = CInt((PrintableArea.Width - xDrawingWidth - PrintableArea.X) / 2)
        Dim xTop As Integer = CInt((PrintableArea.Height - xDrawingHeight) / 2)
        Dim xDrawingAreaOffSet As New System.Drawing.Point(xLeft, xTop)
        ' The drawing context starts with the sheet alone, as the root of every child's path.
        Dim xContext As New VeltaNoDictionary
        xContext.Add(Me)
        ' Cached values are reset on both sides of the draw so values built at printer scale are
        ' not reused by the screen afterwards.
        Me.ResetCashedValues(True)
        ' Printed without grid, on white, with ConsiderScale True and the centring offset computed
        ' above.
        Draw(xContext, PrinterGraphics, xScale, False, Color.White, xDrawingAreaOffSet, True)
        Me.ResetCashedValues(True)
    End Sub

    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, _
                              ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                              ByVal ZoomRatio As Single, _
                              ByVal ShowGrid As Boolean, _
                              ByVal BackColor As System.Drawing.Color, _
                              Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, _
                              Optional ByVal ConsiderScale As Boolean = True, _
                              Optional ByVal ForThumbnail As Boolean = False, _
                              Optional ByVal ShowEmptyAttributeNames As Boolean = False, _
                              Optional ByVal SourceScale As Single = 1, _
                              Optional ByVal SourcePosition As System.Drawing.Point = Nothing, _
                              Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)
        ' Only a non-printable sheet during a print run is skipped; on screen it is always drawn.
        If Not Me.Printable AndAlso VeltaNoGlobalStuff.DrawForPrint Then Exit Sub

        Dim xConnectionsToDraw As New VeltaNoDictionary
        Dim xObjectsToDraw As New VeltaNoDictionary
        Dim xTitleBlock As VeltaNoTitleBlock = Nothing
        ' Harness sleeving is drawn before any child, so everything else is painted over it.
        DrawHarnessSleeving(GraphicalDisplayGraphics, ZoomRatio, _
                    ShowGrid, BackColor, DrawingAreaOffSet, True, ForThumbnail, ShowEmptyAttributeNames, _
          SourceScale, SourcePosition, MarginOffSet)

        ' One pass sorts the children: the first title block met is remembered, connections go to
        ' their own list and every other object, the title block included, goes to the general
        ' list.
        For Each xItemToDraw As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            If xTitleBlock Is Nothing Then
                xTitleBlock = TryCast(xItemToDraw, VeltaNoTitleBlock)
            End If
            Dim xConnection As VeltaNoConnection = TryCast(xItemToDraw, VeltaNoConnection)
            If xConnection IsNot Nothing Then
                xConnectionsToDraw.Add(xConnection)
            Else
                xObjectsToDraw.Add(xItemToDraw)
            End If
        Next
        ' The title block is drawn before connections and other objects, so those appear on top of
        ' it.
        If xTitleBlock IsNot Nothing Then
            Dim xNewContext As New VeltaNoDictionary(Context)
            xNewContext.Add(xTitleBlock, "")
            xTitleBlock.Draw(xNewContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, True, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        End If
        'first draw connections so that it can highlight connections just below cable faces
        For Each xConnectionToDraw As VeltaNoGraphicalObject In xConnectionsToDraw.List
            ' Each connection gets its own copy of the caller's context extended by itself, and
            ' the caller's context is never modified.
            Dim xNewContext As New VeltaNoDictionary(Context)
            xNewContext.Add(xConnectionToDraw, "")
            xConnectionToDraw.Draw(xNewContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, True, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        Next
        'Then draw all other objects, title block excepted
        For Each xObjectToDraw As VeltaNoGraphicalObject In xObjectsToDraw.List
            ' The title block was already drawn above, so it is skipped here to avoid painting it
            ' twice over the other objects.
            If xObjectToDraw Is xTitleBlock Then Continue For
            Dim xNewContext As New VeltaNoDictionary(Context)
            xNewContext.Add(xObjectToDraw, "")
            ' Children are always drawn with ConsiderScale True; only the base call below receives
            ' the caller's value.
            xObjectToDraw.Draw(xNewContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, True, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        Next

        'call base class
        MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)

    End Sub

    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, _
                                      ByVal BackColor As System.Drawing.Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, _
                                      Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)
        'do NOT DO ANYTHING
    End Sub

    Public Overrides Sub DrawMouseOver(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                                       ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, _
                                       Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, _
                                       Optional ByVal BrushForHighlight As System.Drawing.SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)
        'do NOT DO ANYTHING
    End Sub

    ''' <summary>
    ''' Draws the current object with highlight to represent the results of a search
    ''' assumes that the result run until this object was not successfull
    ''' </summary>
    ''' <param name="GraphicalDisplayGraphics"></param>
    ''' <param name="ZoomRatio"></param>
    ''' <param name="BackColor"></param>
    ''' <param name="ConsiderScale"></param>
    ''' <remarks></remarks>
    Public Overrides Sub DrawHighlighted(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                                         ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, _
                                         Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, _
                                         Optional ByVal BrushForHighlight As System.Drawing.SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)
        'do NOT DO ANYTHING
    End Sub

    ''' <summary>
    ''' Depth-first search that collects every context path leading to SourceGraphicalElement; the
    ''' result list is threaded through the recursion and returned.
    ''' </summary>
    Public Overrides Function GetGraphicalContextForObject(ByVal SourceGraphicalElement As VeltaNoGraphicalElement, _
                                                           Optional ByVal CurrentContext As VeltaNoDictionary = Nothing, _
                                                           Optional ByVal ExistingContexts As List(Of VeltaNoDictionary) = Nothing) As List(Of VeltaNoDictionary)
        ' Defaults let a top-level call pass only the element: a fresh result list and an empty
        ' path are created.
        If ExistingContexts Is Nothing Then ExistingContexts = New List(Of VeltaNoDictionary)
        If CurrentContext Is Nothing Then CurrentContext = New VeltaNoDictionary()
        ' The shared path dictionary is extended with this sheet before searching and shrunk again
        ' afterwards, so the caller's dictionary is left as it was received.
        CurrentContext.Add(Me)
        If Me Is SourceGraphicalElement Then
            ' A copy is stored because CurrentContext keeps changing during the rest of the
            ' search; once the sheet itself matches, its children are not searched.
            ExistingContexts.Add(New VeltaNoDictionary(CurrentContext))
        Else
            For Each xChildGraphicalElement As VeltaNoGraphicalElement In Me.ChildrenGraphicalElements.List
                ExistingContexts = xChildGraphicalElement.GetGraphicalContextForObject(SourceGraphicalElement, CurrentContext, ExistingContexts)
            Next
        End If
        ' Undoes the Add above so sibling branches in the caller see the path without this sheet.
        CurrentContext.Remove(Me)
        Return ExistingContexts
    End Function

#End Region

#Region "Cashed data management"


    ''' <summary>
    ''' Resets cashed values in all the children cashes (properties, links, etc..)
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        'check if already reset this object
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        ' Only reached when the base did not report this object as already reset, so each object
        ' clears its caches at most once per reset pass.
        _CashedWidthPropertyDefinition = Nothing
        _CashedHeightPropertyDefinition = Nothing
        ' Clearing the title block cache makes the next TitleBlock read rescan the children; the
        ' construction point cache is kept.
        _CashedTitleBlock = Nothing
        Return True
    End Function

    ''' <summary>
    ''' The base runs first; the comparisons below are by reference, so only the exact definition
    ''' instance cached by the Width or Height getter triggers invalidation.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        'width
        If ReferencePropertyDefinition Is _CashedWidthPropertyDefinition Then
            ' A change to the cached width definition drops the cached integer and the graphical
            ' caches that depend on the sheet size.
            _CashedWidthPropertyDefinition = Nothing
            Me.ResetGraphicalCashes()
        End If
        'height
        If ReferencePropertyDefinition Is _CashedHeightPropertyDefinition Then
            ' Same for height: the next Height read fetches the new value from the class.
            _CashedHeightPropertyDefinition = Nothing
            Me.ResetGraphicalCashes()
        End If
    End Sub


#Region "Children cashes management"
    ''' <summary>
    ''' After the base updates its lists, the title block cache is filled only when empty, so a
    ''' second title block added later does not replace the first.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        If _CashedTitleBlock Is Nothing Then
            'is a title block?
            Dim xTitleBlock As VeltaNoTitleBlock = TryCast(AddedObject, VeltaNoTitleBlock)
            If xTitleBlock IsNot Nothing Then _CashedTitleBlock = xTitleBlock
        End If
    End Sub

    ''' <summary>
    ''' After the base removes the object, the title block cache is cleared only when the removed
    ''' object is the cached block itself; the next TitleBlock read then rescans.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)

        If _CashedTitleBlock IsNot Nothing Then
            'is a title block?
            Dim xTitleBlock As VeltaNoTitleBlock = TryCast(RemovedObject, VeltaNoTitleBlock)
            If xTitleBlock Is _CashedTitleBlock Then _CashedTitleBlock = Nothing
        End If
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Clamps each dimension to at least 10, e.g. a width of 4 becomes 10 and a height of 297 is
    ''' left as is; the assignment goes through the setter and so writes the class value.
    ''' </summary>
    Private Sub CheckForMinimalDimensions()
        If Width < 10 Then Width = 10
        If Height < 10 Then Height = 10
    End Sub

#Region "Grid drawing"
    ''' <summary>
    ''' The sheet draws no grid on screen whatever ShowGrid says.
    ''' </summary>
    Public Overrides Sub DrawGrid(ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                                  ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, _
                                  ByVal BackColor As Color, _
                                  ByVal SubGridOn As Boolean, ByVal ViewableArea As Rectangle)
        'do nothing
    End Sub

    ''' <summary>
    ''' Builds the main grid as one path of small square markers, one per grid step, covering the
    ''' viewable area plus a margin, and fills it.
    ''' </summary>
    Private Sub DrawMainGrid(ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                              ByVal ZoomRatio As Single, _
                              ByVal BackColor As Color, _
                              ByVal SubGridOn As Boolean, _
                              ByVal ViewableArea As Rectangle)

        ' Nothing is drawn when one grid step is under 6 pixels on screen, e.g. a grid step of 10
        ' at zoom 0.5 gives 5.
        If Environment.GridStep * ZoomRatio < 6 Then
            Exit Sub
        End If
        'get Cross path
        Dim xCrossPath As New System.Drawing.Drawing2D.GraphicsPath
        ' Each marker is a 1 by 1 square at the origin; it is moved into place by transforms
        ' rather than rebuilt.
        Dim xMarginRectangle As New Rectangle(0, 0, 1, 1)
        xCrossPath.AddRectangle(xMarginRectangle)
        If SubGridOn Then
            ' When the sub-grid is itself visible the marker is scaled to 3 by 3 and shifted by
            ' -1, -1, so it spans from -1 to 2 around the grid point and covers a sub-grid dot at
            ' the same place.
            If (Environment.GridStep / Environment.SubGridDevider) * ZoomRatio > 6 Then
                'should overpaint subgrid points
                Dim xTransform As New System.Drawing.Drawing2D.Matrix()
                xTransform.Scale(3, 3)
                xCrossPath.Transform(xTransform)
                xTransform.Reset()
                xTransform.Translate(-1, -1)
                xCrossPath.Transform(xTransform)
                xTransform.Dispose()
            End If
        End If
        'get parameters for transform
        Dim xStep As Single = Environment.GridStep * ZoomRatio
        ' Start points sit three steps before the scaled origin of the adjusted area so markers
        ' just outside the view edge are included.
        Dim xAdjustedViewableArea As RectangleF = GetAdjustedViewableArea(ViewableArea, Environment.GridStep, ZoomRatio)
        Dim xDisplayWidth As Single = (xAdjustedViewableArea.Width * ZoomRatio)
        Dim xDisplayHeight As Single = (xAdjustedViewableArea.Height * ZoomRatio)
        Dim xOffSet As Point = GetCurrentOffset()
        Dim xXStart As Single = xAdjustedViewableArea.X * ZoomRatio - 3 * xStep
        Dim xYStart As Single = xAdjustedViewableArea.Y * ZoomRatio - 3 * xStep
        Dim xXEnd As Single = xXStart + xDisplayWidth + 6 * xStep
        Dim xYEnd As Single = xYStart + xDisplayHeight + 3 * xStep

        Dim xGridPath As New System.Drawing.Drawing2D.GraphicsPath

        Dim xYTransform As New System.Drawing.Drawing2D.Matrix()
        Dim xXTransform As New System.Drawing.Drawing2D.Matrix()

        ' The marker is moved once to the rounded start corner; the loop below then shifts it one
        ' step at a time.
        xXTransform.Translate(CInt(xXStart), CInt(xYStart))
        xCrossPath.Transform(xXTransform)
        Dim xXPos As Single
        ' Each AddPath copies the marker at its current spot, then the matrix is reset and set to
        ' a single step so every Transform moves it by exactly one step, building one row.
        For xXPos = xXStart To xXEnd Step xStep
            xGridPath.AddPath(xCrossPath, False)
            'move one step right
            xXTransform.Reset()
            xXTransform.Translate(xStep, 0)
            xCrossPath.Transform(xXTransform)
        Next

        Dim xFinalGrid As New System.Drawing.Drawing2D.GraphicsPath
        Dim xYPos As Single
        ' The finished row is copied once per vertical step and shifted down by one step each
        ' time, giving the full field of markers.
        For xYPos = xYStart To xYEnd Step xStep
            xFinalGrid.AddPath(xGridPath, False)
            'move one step down
            xYTransform.Reset()
            xYTransform.Translate(0, xStep)
            xGridPath.Transform(xYTransform)
        Next

        'draw the grid
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.Default
        Dim xBackBrush As New SolidBrush(BackColor)
        ' Markers are first filled with the background colour and then with the grid brush for
        ' that colour.
        GraphicalDisplayGraphics.FillPath(xBackBrush, xFinalGrid)
        xBackBrush.Dispose()
        GraphicalDisplayGraphics.FillPath(GridBrush(BackColor), xFinalGrid)
        xXTransform.Dispose()
        xYTransform.Dispose()
        xGridPath.Dispose()
        xCrossPath.Dispose()
    End Sub

    ''' <summary>
    ''' Same marker technique as the main grid, at the sub-grid spacing and with plain 1 by 1
    ''' markers.
    ''' </summary>
    Private Sub DrawSubGrid(ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                            ByVal ZoomRatio As Single, _
                              ByVal BackColor As Color, _
                              ByVal ViewableArea As Rectangle)

        Dim xStep As Single
        Dim xGridSubStep As Double
        xGridSubStep = Environment.GridStep / Environment.SubGridDevider
        ' Sub-step in screen units, e.g. a grid step of 10 divided by 5 at zoom 2 gives 4, which
        ' is under 6, so nothing is drawn.
        xStep = xGridSubStep * ZoomRatio

        If xStep < 6 Then
            Exit Sub
        End If

        'get Cross path
        Dim xCrossPath As New System.Drawing.Drawing2D.GraphicsPath
        Dim xMarginRectangle As New Rectangle(0, 0, 1, 1)
        xCrossPath.AddRectangle(xMarginRectangle)

        'get parameters for transform
        Dim xAdjustedViewableArea As RectangleF = GetAdjustedViewableArea(ViewableArea, Environment.GridStep, ZoomRatio)
        Dim xDisplayWidth As Single = (xAdjustedViewableArea.Width * ZoomRatio)
        Dim xDisplayHeight As Single = (xAdjustedViewableArea.Height * ZoomRatio)
        Dim xOffSet As Point = GetCurrentOffset()
        ' The margin is three main grid steps, written as three times the divider in sub-steps, on
        ' each side of the adjusted area.
        Dim xXStart As Single = xAdjustedViewableArea.X * ZoomRatio _
                              - 3 * Environment.SubGridDevider * xStep
        Dim xYStart As Single = xAdjustedViewableArea.Y * ZoomRatio _
                              - 3 * Environment.SubGridDevider * xStep
        Dim xXEnd As Single = xXStart + xDisplayWidth _
                            + 6 * Environment.SubGridDevider * xStep
        Dim xYEnd As Single = xYStart + xDisplayHeight _
                            + 6 * Environment.SubGridDevider * xStep

        Dim xGridPath As New System.Drawing.Drawing2D.GraphicsPath

        Dim xYTransform As New System.Drawing.Drawing2D.Matrix()
        Dim xXTransform As New System.Drawing.Drawing2D.Matrix()

        ' Marker placed at the rounded start corner, then copied step by step across and down
        ' exactly as in DrawMainGrid.
        xXTransform.Translate(CInt(xXStart), CInt(xYStart))
        xCrossPath.Transform(xXTransform)
        Dim xXPos As Single
        For xXPos = xXStart To xXEnd Step xStep
            xGridPath.AddPath(xCrossPath, False)
            'move one step right
            xXTransform.Reset()
            xXTransform.Translate(xStep, 0)
            xCrossPath.Transform(xXTransform)
        Next

        Dim xFinalGrid As New System.Drawing.Drawing2D.GraphicsPath
        Dim xYPos As Single
        For xYPos = xYStart To xYEnd Step xStep
            xFinalGrid.AddPath(xGridPath, False)
            'move one step down
            xYTransform.Reset()
            xYTransform.Translate(0, xStep)
            xGridPath.Transform(xYTransform)
        Next

        'draw the subgrid
        Dim xBackBrush As New SolidBrush(BackColor)
        ' Background fill first, then the sub-grid brush, over the same marker path.
        GraphicalDisplayGraphics.FillPath(xBackBrush, xFinalGrid)
        xBackBrush.Dispose()
        GraphicalDisplayGraphics.FillPath(SubGridBrush(BackColor), xFinalGrid)
        xXTransform.Dispose()
        xYTransform.Dispose()
        xGridPath.Dispose()
        xCrossPath.Dispose()
    End Sub

#End Region

#Region "Selected area hit test"
    Public Overrides Function SelectionAreaHitTest( _
               ByVal GraphicalContext As VeltaNoDictionary, _
               ByVal SelectionArea As System.Drawing.Rectangle, _
               ByVal ShowEmptyAttributeNames As Boolean, _
               Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As VeltaNoGraphicalObject.SelectionAreaResults
        ' The ByRef list is created when missing and shared with every child, so the children add
        ' their selections into one collection the caller receives.
        If AlreadySelectedGraphicalContexts Is Nothing Then AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList
        For Each xGraphicalElement As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            Dim xGraphicalContext As New VeltaNoDictionary(GraphicalContext)
            xGraphicalContext.Add(xGraphicalElement)
            ' Each child is tested with a copy of the context extended by itself; the child's own
            ' return value is ignored.
            xGraphicalElement.SelectionAreaHitTest(xGraphicalContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
        Next
        ' The sheet itself is never selected by area.
        Return VeltaNoGraphicalObject.SelectionAreaResults.None
    End Function
#End Region

#Region "Get the title block object"
    ''' <summary>
    ''' Returns the first title block in child order, or Nothing when the sheet has none.
    ''' </summary>
    Private Function GetTitleBlock() As VeltaNoTitleBlock
        ' Children, not ChildrenGraphicalObjects: that scan deletes a child still in its constructor.
        For Each xObject As VeltaNoObject In Children.List
            Dim xTitleBlockObject As VeltaNoTitleBlock = TryCast(xObject, VeltaNoTitleBlock)
            If xTitleBlockObject IsNot Nothing Then Return xTitleBlockObject
        Next
        Return Nothing
    End Function
#End Region

#Region "Delete management"
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, _
                                      Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        ' During a cut the confirmation and the child deletions below are skipped and only the
        ' base deletion runs.
        If Not DeleteFromCutOperation Then
            ' With a UI present and confirmation requested, the sheet label is passed as the
            ' SheetID prompt variable, and any answer other than "Yes" cancels the whole deletion.
            If Session.ActiveUI IsNot Nothing And ConfirmationMessage Then
                'gets the message
                Session.Prompts.Variables.Clear()
                Session.Prompts.Variables.Add("SheetID", Me.DisplayedLabel())
                Dim xResult As String = Session.ShowMessage( _
                    VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoSheet_DeleteObject"))
                If xResult <> "Yes" Then Exit Sub
            End If
            'Deletion of all work blocks
            For xIndex As Integer = ChildrenWorkBlocks.Count - 1 To 0 Step -1
                Dim xObject As VeltaNoWorkBlock = ChildrenWorkBlocks.List(xIndex)
                xObject.DeleteObject(RaiseRefresh, True)
            Next
            'Deletion of all connections
            For xIndex As Integer = ChildrenConnections.Count - 1 To 0 Step -1
                Dim xObject As VeltaNoConnection = ChildrenConnections.List(xIndex)
                xObject.DeleteObject(RaiseRefresh, True)
            Next
        End If
        'perform general operations
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
    End Sub
#End Region
    ''' <summary>
    ''' Performs required operations when the object has been pasted
    ''' </summary>
    ''' <param name="PastedObjects">All objects that have been pasted with it including itself</param>
    ''' <remarks></remarks>
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As System.Collections.Generic.List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        'renumerate the objects to make sure there are no double numbers
        Renumber()
        'call base function
        MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
    End Sub

#Region "Title block management"
    Private Sub AddDefaultTitleBlock()
        ' The active UI, indexed by this sheet's class, supplies the template title blocks to copy
        ' onto the sheet.
        Dim xIterator As VeltaNoDictionary = Session.ActiveUI(Me.Class)
        For Each xTitleBlock As VeltaNoTitleBlock In xIterator.List
            ' Each template is copied internally and then pasted onto this sheet; an empty paste
            ' result ends the whole method, so later templates are not added.
            xTitleBlock.InternalCopy()
            Dim xPastedObjects As List(Of VeltaNoObject) = Paste(False, True, True)
            If xPastedObjects.Count = 0 Then Exit Sub
            ' The first pasted object is taken as the new title block; DirectCast raises an
            ' exception if it is of another type.
            Dim xPastedItem As VeltaNoTitleBlock = DirectCast(xPastedObjects(0), VeltaNoTitleBlock)
            With xTitleBlock
                ' Placement follows the template's default position, with Y = 0 as the lower edge:
                ' on a 420 by 297 sheet LowerRight moves it to (420, 0) and TopLeft to (0, 297);
                ' any other value leaves it where the paste put it.
                Select Case .DefaultTitleBlockPosition
                    Case VeltaNoTitleBlock.DefaultTitleBlockPositions.LowerRight
                        xPastedItem.Move(Me, New Point(DisplayedArea.Width, 0))
                    Case VeltaNoTitleBlock.DefaultTitleBlockPositions.LowerLeft
                        xPastedItem.Move(Me, New Point(0, 0))
                    Case VeltaNoTitleBlock.DefaultTitleBlockPositions.TopRight
                        xPastedItem.Move(Me, New Point(DisplayedArea.Width, DisplayedArea.Height))
                    Case VeltaNoTitleBlock.DefaultTitleBlockPositions.TopLeft
                        xPastedItem.Move(Me, New Point(0, DisplayedArea.Height))
                End Select
            End With
        Next
    End Sub

#End Region


#Region "Ribbon management"

    ''' <summary>
    ''' Sets items specific to sheets
    ''' </summary>
    ''' <param name="UIMenuAndRibbonTemplate"></param>
    ''' <remarks></remarks>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As ElviNo.VeltaNoMenuAndRibbonTemplate = Nothing) As ElviNo.VeltaNoMenuAndRibbonTemplate
        ' The base fills the template first; sheet items are then added to the tabs it returns,
        ' with the sheet as target so clicks come back to ExecuteFunctionCall.
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        'specific tab for import/export in case test data management is on
        If Session.TestDataExportAllowed Then
            With UIMenuAndRibbonTemplate.GetOrCreateTab("Import/Export")
                .MaxLargeItemsPerColumn = 1
                With .GetOrCreateSection("Test data export")
                    .GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, VeltaNoSheet.cstTestDataExport, VeltaNoRibbonItem.Sizes.Large, _
                            "Export content to test data format", Me, VeltaNoSheet.cstTestDataExport, False, False)
                    .GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, VeltaNoSheet.cstTestDataImport, VeltaNoRibbonItem.Sizes.Large, _
                            "Import content to test data format", Me, VeltaNoSheet.cstTestDataImport, False, False)
                End With
            End With
        End If
        Dim xRibbonTab As VeltaNoRibbonTab
        xRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        With xRibbonTab.GetOrCreateSection("Sheet size tools")
            ' The sheet size item is always added to the Home tab and is handled by the
            ' cstChangeSheetSize branch of ExecuteFunctionCall.
            .GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "SheetSizes", VeltaNoRibbonItem.Sizes.Large, "Change sheet size", Me, cstChangeSheetSize, True, False, Nothing, False, "")
        End With
        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Sets the print ribbon items
    ''' </summary>
    ''' <param name="UIMenuAndRibbonTemplate"></param>
    ''' <remarks></remarks>
    Public Overrides Function SetPrintRibbonItems(ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate) As VeltaNoMenuAndRibbonTemplate
        ' Printer setup and monochrome items target the session, while preview and page printing
        ' target the sheet.
        With UIMenuAndRibbonTemplate.GetOrCreateTab("Print")
            .MaxLargeItemsPerColumn = 1
            With .GetOrCreateSection("Printer settings")

                .GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "SetPrinter", VeltaNoRibbonItem.Sizes.Large, "Set printer", Session, "SetPrinter")
                Dim xRibbonItem As VeltaNoRibbonItem = .GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "MonochromePrinting", VeltaNoRibbonItem.Sizes.Large, "Print to monochrome", Session, "PrintToMonochrome", True, True)
                ' The monochrome toggle item is handed to the session right after creation.
                Session.SetPrintToMonochromeStatus(xRibbonItem)
            End With
            With .GetOrCreateSection("Print")
                'print preview
                .GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, VeltaNoSheet.cstPrintPreview, VeltaNoRibbonItem.Sizes.Large, "Print preview", Me, VeltaNoSheet.cstPrintPreview)
                'print page
                .GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, VeltaNoSheet.cstPrintPage, VeltaNoRibbonItem.Sizes.Large, "Print current sheet", Me, VeltaNoSheet.cstPrintPage)
                'print whole document
                If RootWorkObject IsNot Nothing Then .GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, VeltaNoWorkObject.cstPrintDocument, VeltaNoRibbonItem.Sizes.Large, "Print document", RootWorkObject, VeltaNoWorkObject.cstPrintDocument)
            End With
        End With
        Return UIMenuAndRibbonTemplate
    End Function

    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        ' Sheet-specific function calls are handled here and every other value goes to the base.
        Select Case RibbonItem.FunctionCall
            Case cstPrintPage
                PrintPage()
            Case cstPrintPreview
                PrintPreview()
            Case cstTestDataExport
                TestDataExport()
            Case cstTestDataImport
                TestDataImport()
            Case cstChangeSheetSize
                ' Resizing is wrapped between initialise and close calls for the same function
                ' name, so ChangeSheetSize always runs between that pair.
                InitialiseUserFunctionCall(cstChangeSheetSize)
                ChangeSheetSize()
                CloseUserFunctionCall(cstChangeSheetSize)
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select

    End Sub
#End Region

#Region "User procedures"
    Private Sub ChangeSheetSize()

        ' Needs an active UI because the choice is made in an explorer.
        If Session.ActiveUI Is Nothing Then Exit Sub
        Dim xQuery As VeltaNoExplorerQuery = Me.Environment.ExplorerQueries()("Sheet sizes")
        Dim xActiveUI As VeltaNoInterfaces.IVeltaNoUI = Session.ActiveUI
        ' The user picks from the environment's "Sheet sizes" query; only the first chosen entry
        ' is used, and a cancel or empty choice ends the method.
        Dim xSheetSizes As List(Of VeltaNoObject) = xActiveUI.ShowExplorer(Me.Environment, 0, 2, , xQuery)
        If xSheetSizes Is Nothing OrElse xSheetSizes.Count = 0 Then Exit Sub
        Dim xClass As VeltaNoClass = TryCast(xSheetSizes(0), VeltaNoClass)
        If xClass Is Nothing Then Exit Sub
        ' The chosen entry must be a class derived from "Sheet", otherwise nothing changes.
        If Not xClass.IsSubClassOf("Sheet") Then Exit Sub
        ' The new class is applied to every sheet in the current UI selection, not only to this
        ' sheet; other selected objects are ignored.
        For Each xUIItem As VeltaNoInterfaces.IVeltaNoUIItem In Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
            Dim xSheet As VeltaNoSheet = TryCast(xUIItem.SourceVeltaNoObject, VeltaNoSheet)
            If xSheet IsNot Nothing Then
                xSheet.AssignClass(xClass.Name)
                ' Caches are reset after the class change so Width and Height are read from the
                ' new class before the title block is moved to its corner.
                xSheet.ResetCashedValues(True)
                If xSheet.TitleBlock IsNot Nothing Then xSheet.TitleBlock.MoveToProperCornerIfNeeded()
            End If
        Next
    End Sub
#End Region

#Region "Import/Export management"
    Private Sub TestDataImport()
        If Session.ActiveUI Is Nothing Then Exit Sub
        Dim xPath As String = Session.ActiveUI.ShowOpenFileDialog("", "", "Text Files (*.txt)|*.txt")
        ' Nothing means the dialog was cancelled.
        If xPath Is Nothing Then Exit Sub
        Dim xStreamReader As IO.StreamReader = Nothing
        Dim xExportedObjects As New List(Of VeltaNoExportedObject)
        Try
            xStreamReader = New IO.StreamReader(xPath)
            ' Each GetObjectFromStream call consumes the next object from the reader until the
            ' stream ends; any exception reports the error in a message box.
            Do Until xStreamReader.EndOfStream
                Dim xObject As VeltaNoExportedObject = VeltaNoExportedObject.GetObjectFromStream(xStreamReader)
                xExportedObjects.Add(xObject)
            Loop
            MessageBox.Show("Export file loaded!")
        Catch ex As Exception
            MessageBox.Show("Error loading exported objects from file." & vbNewLine & "Error detail: " & ex.Message)
        Finally
            ' The reader is closed in every case, including after a load error.
            If xStreamReader IsNot Nothing Then xStreamReader.Close()
        End Try

    End Sub
    Private Sub TestDataExport()
        If Session.ActiveUI Is Nothing Then Exit Sub
        ' The sheet label is offered as the default file name; Nothing means cancelled.
        Dim xPath As String = Session.ActiveUI.ShowSaveAsFileDialog("", Me.DisplayedLabel(), "Text Files (*.txt)|*.txt")
        If xPath Is Nothing Then Exit Sub
        Dim xStreamWriter As IO.StreamWriter = Nothing
        Try
            xStreamWriter = New IO.StreamWriter(xPath)
            ' The export context holds only the sheet, as the root path for GetExportedObjects.
            Dim xContaxt As New VeltaNoDictionary
            xContaxt.Add(Me)
            Dim xExportedObjects As List(Of VeltaNoExportedObject) = Me.GetExportedObjects(xContaxt)
            ' Objects are written to the file in the order GetExportedObjects returned them.
            For Each xExportedObject As VeltaNoExportedObject In xExportedObjects
                xExportedObject.SaveToFile(xStreamWriter)
            Next
            MessageBox.Show("Export file saved!")
        Catch ex As Exception
            MessageBox.Show("Error saving exported objects to file." & vbNewLine & "Error detail: " & ex.Message)
        Finally
            ' The writer is closed even after an error, which flushes what was written so far.
            If xStreamWriter IsNot Nothing Then xStreamWriter.Close()
        End Try
    End Sub
#End Region

#Region "Printing"
    Public Sub PrintPreview()
        ' The print list is set to this sheet alone and the session is told a preview is under
        ' way.
        Session.ObjectsToPrint.Clear()
        Session.ObjectsToPrint.Add(Me)
        Session.PrintForPrintPreview = True
        Dim PrintPreviewDialog1 As New PrintPreviewDialog()


        PrintPreviewDialog1.ClientSize = New System.Drawing.Size(400, 300)
        PrintPreviewDialog1.Location = New System.Drawing.Point(29, 29)
        PrintPreviewDialog1.Name = "PrintPreviewDialog1"
        PrintPreviewDialog1.MinimumSize = New System.Drawing.Size(375, 250)
        PrintPreviewDialog1.UseAntiAlias = True
        PrintPreviewDialog1.Document = Session.CurrentPrintDocument
        ' Orientation follows the sheet shape: wider than tall gives landscape, and a square sheet
        ' prints portrait.
        If Me.Width > Me.Height Then
            Session.CurrentPrintDocument.DefaultPageSettings.Landscape = True
        Else
            Session.CurrentPrintDocument.DefaultPageSettings.Landscape = False
        End If

        ' Mono's preview leaves its own print controller on the document: the printer's is put back.
        Dim PrinterController As System.Drawing.Printing.PrintController = Session.CurrentPrintDocument.PrintController
        Try
            PrintPreviewDialog1.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("Error showing print preview." & vbNewLine & "Error detail: " & ex.Message)
        Finally
            PrintPreviewDialog1.Dispose()
        End Try
        ' Restored after the dialog closes, whether or not showing it raised an error, and the
        ' print list is emptied.
        Session.CurrentPrintDocument.PrintController = PrinterController
        Session.ObjectsToPrint.Clear()
    End Sub

    Private Sub PrintPage()
        ' Same preparation as the preview: this sheet alone in the print list and orientation from
        ' its shape.
        Session.ObjectsToPrint.Clear()
        Session.ObjectsToPrint.Add(Me)
        If Me.Width > Me.Height Then
            Session.CurrentPrintDocument.DefaultPageSettings.Landscape = True
        Else
            Session.CurrentPrintDocument.DefaultPageSettings.Landscape = False
        End If
        Session.CurrentPrintDocument.DocumentName = "1"
        ' The document name is set to "1" before printing starts on the session's print document.
        Session.CurrentPrintDocument.Print()
    End Sub
#End Region

    Public Function GetNormalisedSheetNumber(ByVal NormalisingCharacter As String) As String
        Dim xNormalisedSheetNumber As String = Number
        ' Only a single-character number is padded, once: "7" with "0" becomes "07", while "12"
        ' and "" are returned unchanged.
        If xNormalisedSheetNumber.Length = 1 Then xNormalisedSheetNumber = NormalisingCharacter & xNormalisedSheetNumber
        Return xNormalisedSheetNumber
    End Function

    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim xResultList As New List(Of VeltaNoObject)
        ' Keys are written in upper case, three names map to the folder query, and each handled
        ' key fills the ResultList of the passed result.
        Select Case BaseQuery
            Case "GETFOLDER", "PARENTFOLDER", "GetParentFolder".ToUpper
                QueryResult.ResultList = GetFolder()
            Case "INSERTEDINSTRUMENTS"
                QueryResult.ResultList = GetInsertedInstruments()
            Case "GetPreviousSheet".ToUpper
                QueryResult.ResultList = GetPreviousSheet()
            Case "GetNextSheet".ToUpper
                QueryResult.ResultList = GetNextSheet()
            Case Else
                ' Unhandled queries are left to the base, whose returned result replaces the one
                ' passed in.
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    Private Function GetPreviousSheet() As List(Of VeltaNoObject)
        Dim xResultList As New List(Of VeltaNoObject)
        Try
            If Me.RootWorkObject IsNot Nothing Then
                ' Sheets come from the root work object in the order GetAllSheets returns them;
                ' without a root work object the result is empty.
                Dim xAllSheets As List(Of VeltaNoObject) = Me.RootWorkObject.GetAllSheets(True)
                Dim xPosition As Integer = xAllSheets.IndexOf(Me)
                ' The first sheet and a sheet not found in the list both give an empty result; any
                ' exception also yields an empty list.
                If xPosition > 0 Then xResultList.Add(xAllSheets(xPosition - 1))
            End If
        Catch ex As Exception
            Return New List(Of VeltaNoObject)
        End Try
        Return xResultList

    End Function

    Private Function GetNextSheet() As List(Of VeltaNoObject)
        Dim xResultList As New List(Of VeltaNoObject)
        Try
            If Me.RootWorkObject IsNot Nothing Then
                ' The next sheet in the root work object's list is returned; the last sheet gives
                ' an empty result.
                Dim xAllSheets As List(Of VeltaNoObject) = Me.RootWorkObject.GetAllSheets(True)
                Dim xPosition As Integer = xAllSheets.IndexOf(Me)
                ' Any exception while reading the sheet list yields an empty list instead of
                ' propagating.
                If xPosition < xAllSheets.Count - 1 Then xResultList.Add(xAllSheets(xPosition + 1))
            End If
        Catch ex As Exception
            Return New List(Of VeltaNoObject)
        End Try
        Return xResultList
    End Function

    Private Function GetInsertedInstruments() As List(Of VeltaNoObject)
        Dim xResultList As New List(Of VeltaNoObject)
        ' Collects the work objects represented by the sheet's work blocks, in block order; a work
        ' object shown by two blocks is added twice.
        For Each xList As VeltaNoObject In ChildrenWorkBlocks.List
            Dim xWorkBlock As VeltaNoWorkBlock = TryCast(xList, VeltaNoWorkBlock)
            ' Blocks with no represented object are skipped, as are PLC modules and terminal
            ' junctions, including their subclasses.
            If xWorkBlock IsNot Nothing AndAlso xWorkBlock.RepresentedWorkObject IsNot Nothing _
                AndAlso Not (TypeOf (xWorkBlock.RepresentedWorkObject) Is VeltaNoPLCModule) _
            AndAlso TryCast(xWorkBlock.RepresentedWorkObject, VeltaNoTerminalJunction) Is Nothing Then
                xResultList.Add(xWorkBlock.RepresentedWorkObject)
            End If
        Next
        Return xResultList
    End Function

    Private Function GetFolder() As List(Of VeltaNoObject)
        Dim xResultList As New List(Of VeltaNoObject)
        ' Zero or one element: the parent folder when the sheet sits in a folder, otherwise empty.
        Dim xFolder As VeltaNoFolder = TryCast(Me.Parent, VeltaNoFolder)
        If xFolder IsNot Nothing Then xResultList.Add(xFolder)
        Return xResultList
    End Function

    Public Overrides Sub FormatPainterPaste(SourceGraphicalObject As ElviNo.VeltaNoGraphicalObject)
        'do nothing
    End Sub

    Public Overrides Sub Copy(Optional ClearCopiedObjectList As Boolean = False, Optional ForceCTRLPressed As Boolean = False)
        ' The clipboard is cleared only when clearing is requested and CTRL is not forced.
        If Not ForceCTRLPressed AndAlso ClearCopiedObjectList Then Session.ClipBoard.Clear()
        MyBase.Copy(ClearCopiedObjectList, ForceCTRLPressed)
        'Then copy the children work objects
        For Each xWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            ' Child work objects are copied with CTRL forced, so each is added to the clipboard
            ' next to the sheet instead of clearing it.
            xWorkObject.Copy(False, True)
        Next
    End Sub

    ''' <summary>
    ''' tells if the sheet can be pasted on the given object
    ''' </summary>
    ''' <param name="ObjectToPasteOn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As VeltaNoObject.AllowAsChildStatuses
        ' Base results other than Allow and Undefined are returned unchanged; those two are
        ' replaced by the rule below.
        Dim xResult As VeltaNoObject.AllowAsChildStatuses = MyBase.CanPasteOn(ObjectToPasteOn)
        If xResult = AllowAsChildStatuses.Allow Or xResult = AllowAsChildStatuses.Undefined Then
            'only allow on a root work object if project or folder type or on system
            Dim xRootWorkObject As VeltaNoWorkObject = TryCast(ObjectToPasteOn, VeltaNoWorkObject)
            'allow only if it is a work object
            Select Case True
                ' Pasting is only allowed onto a work object whose class derives from Project,
                ' Folder or System; anything else, including a non-work object, is refused.
                Case xRootWorkObject Is Nothing
                    Return VeltaNoObject.AllowAsChildStatuses.Disallow
                Case xRootWorkObject.Class.IsSubClassOf("Project"), xRootWorkObject.Class.IsSubClassOf("Folder"), _
                     xRootWorkObject.Class.IsSubClassOf("System")
                    Return AllowAsChildStatuses.Allow
                Case Else
                    Return AllowAsChildStatuses.Disallow
            End Select
        Else
            Return xResult
        End If
    End Function

    ''' <summary>
    ''' defined the text shown in the treeview
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        ' Root sheets and sheets without a class use DisplayedLabel directly.
        If Not Me.IsRootObject AndAlso Me.Class IsNot Nothing Then
            Dim xExtendedLabel As String = Me.Class.DisplayedLabelValue
            If xExtendedLabel.Trim <> "" Then
                Dim xTempString As String = ""
                ' The class's label template is run through the query processor into xTempString;
                ' a blank template or a blank result falls back to DisplayedLabel.
                VeltaNoSetting.SharedProcessQueriesForValue(Me, xExtendedLabel, xTempString, False)
                If xTempString.Trim <> "" Then Return xTempString
            End If
        End If
        Return Me.DisplayedLabel()
    End Function

    Private Sub VeltaNoSheet_ObjectValueChanged(ByVal SourceObject As VeltaNoObject, _
                                               ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder) Handles Me.ObjectValueChanged
        ' Any value change on the sheet re-applies the 10-unit minimum to both dimensions.
        CheckForMinimalDimensions()
    End Sub
End Class
