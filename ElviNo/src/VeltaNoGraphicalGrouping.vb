' Gathers graphical objects into a grouping drawn as a tab plus a frame around them, which moves,
' selects, deletes or dissolves its children as one unit. Building a grouping copies the given
' objects, pastes clones into it, then remaps their locations, connectors and terminal strips onto
' objects the grouping owns. Dissolving cuts the children and pastes them into the parent, shifted
' so they keep their absolute place. Drawing, hit tests and selection pass a context dictionary
' whose first entry is the root graphical element and which gains one entry per level. Pens,
' brushes and paths are built lazily and disposed by the reset methods.
Option Explicit On
Option Strict On

Imports System.IO

Partial Public Class VeltaNoGraphicalGrouping
    Inherits VeltaNoGraphicalObject


    ''' <summary>
    ''' Creates a bare grouping with no children and no positioning, for callers that fill in its
    ''' state afterwards.
    ''' </summary>
    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub


    ''' <summary>
    ''' Builds a grouping from existing objects: the objects are cloned into it, not moved, and
    ''' ReferencePoint is subtracted from each clone's relative position. FromDerivedClass
    ''' suppresses the child-added event so a derived constructor can raise it once its own setup is
    ''' done.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ReferencePoint As Point = Nothing)
        MyBase.New(Parent, "Graphical grouping", IsSystem, [ReadOnly], True, Nothing)
        ' A grouping needs at least one object; on Nothing or an empty list the object is flagged
        ' with _CreationError and left without children or a renumber.
        If SubObjects Is Nothing OrElse SubObjects.Count = 0 Then
            _CreationError = True
            Exit Sub
        End If

        ' Renumbering comes after the children are in place; RenumberForGrouping is used because
        ' the Renumber override in this class returns an empty string and does nothing.
        AddSubObjects(SubObjects, ReferencePoint)
        RenumberForGrouping()
        ' The parent is told about the new child only after cloning and renumbering, so listeners
        ' see a complete grouping.
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub


    ''' <summary>
    ''' Creates an empty grouping under Parent, positioned at the origin; its displayed area then
    ''' falls back to the fixed square used for a grouping with no children.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject)
        MyBase.New(Parent, "Graphical grouping", False, False, False, Nothing)
        SetPosition(Nothing, False) 'must have a position based on (0,0)
        RenumberForGrouping()
    End Sub

    ''' <summary>
    ''' Clones SubObjects into this grouping through the session clipboard. Every object is copied
    ''' into one clipboard batch, pasted into the grouping, shifted by ReferencePosition, and then
    ''' the clones' locations, connectors and terminal strips are remapped. Any failure sets
    ''' _CreationError and leaves the grouping without the objects.
    ''' </summary>
    Private Sub AddSubObjects(ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ReferencePosition As Point)
        ' The grouping sits at the origin before pasting, so the clones' relative positions start
        ' out equal to those of their sources.
        SetPosition(Nothing, False) 'must have a position based on (0,0)

        Dim CurrentTopparent As VeltaNoGraphicalElement = Nothing

        'first copy/paste to create a cutsom clipboard
        Session.ClipBoard.Clear()

        ' Each Copy call passes ForceCTRLPressed True, so the objects pile up in the one clipboard
        ' batch cleared just above instead of replacing each other.
        For Each CurrentObject In SubObjects
            'copy all objects (and children:
            CType(CurrentObject, VeltaNoWorkObject).Copy(False, True)
            ' The first object that has a top-level graphical element decides whether pasting can
            ' go ahead; Nothing items are skipped by the null-conditional access.
            If CurrentTopparent Is Nothing Then
                CurrentTopparent = CurrentObject?.TopLevelParentGraphicalElement
            End If
        Next

        ' If no object had a top-level element there is nothing valid to paste, so creation fails
        ' here before the clipboard is pasted.
        If CurrentTopparent Is Nothing Then
            'canot paste, the top parent system was not defined because there were no valid children
            _CreationError = True
            Exit Sub
        End If

        'now we are ready to paste:
        Dim CopiedSourceObjects = New List(Of VeltaNoObject)(Session.ClipBoard.CopiedObjets.CopiedSourceObjects)
        ' Pastes the clipboard batch into this grouping; the returned list holds the created
        ' clones.
        Dim CreatedObjects As List(Of VeltaNoObject) = Paste(True, False, False, Nothing)
        If CreatedObjects Is Nothing OrElse CreatedObjects.Count = 0 Then
            'cant paste, the created objects were invalidated
            _CreationError = True
        Else
            ' Clones are shifted by ReferencePosition: with ReferencePosition (200,100), a clone
            ' at relative (350,400) ends at (150,300).
            SetSubObjectsPosition(CreatedObjects, ReferencePosition)
            'transfert working objects:
            Dim MappedWorkObjects As VeltaNoCloningDictionary = New VeltaNoCloningDictionary(VeltaNoClipBoard.LastMappedObjectsList)
            ' Locations are mapped first because MapTerminalStrips needs the location map to know
            ' where to create missing terminal strips.
            Dim MappedLocations As Dictionary(Of VeltaNoLocation, VeltaNoLocation) = MapLocations(CopiedSourceObjects, MappedWorkObjects)
            MapConnectors(CopiedSourceObjects, MappedWorkObjects)
            MapTerminalStrips(CopiedSourceObjects, MappedWorkObjects, MappedLocations)
        End If
    End Sub

    ''' <summary>
    ''' Margin added on every side of the children's bounds in GetDisplayedArea; being Shared, one
    ''' value applies to all groupings.
    ''' </summary>
    Private Shared _DisplayValueOffset As New Point(100, 100)
    Public Shared ReadOnly Property DisplayValueOffset As Point
        Get
            Return _DisplayValueOffset
        End Get
    End Property


    Private _CashedTabPath As Drawing2D.GraphicsPath
    ''' <summary>
    ''' Rebuilds the tab path on every read from the current displayed area; the field keeps the
    ''' last result so ResetCashedValues can dispose it.
    ''' </summary>
    Private ReadOnly Property TabPath(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As Drawing2D.GraphicsPath
        Get
            _CashedTabPath = GetTabPath(RootGraphicalElement)
            Return _CashedTabPath
        End Get
    End Property

    Private _CashedIndirectSelectionPen As Pen
    ''' <summary>
    ''' Dotted pen in the inverted back color at half alpha (128), used when a child is selected. It
    ''' is built from the first BackColor it receives and reused for later colors until
    ''' ResetCashedValues disposes it.
    ''' </summary>
    Private ReadOnly Property IndirectSelectionPen(ByVal BackColor As Color) As Pen
        Get
            If _CashedIndirectSelectionPen Is Nothing Then
                Dim InvColor As Color = GetInvertedColor(BackColor)
                _CashedIndirectSelectionPen = New Pen(Color.FromArgb(128, InvColor.R, InvColor.G, InvColor.B))
                ' A custom dash pattern is in multiples of the pen width; at width 1 this gives
                ' 2-pixel dashes with 2-pixel gaps and round caps.
                _CashedIndirectSelectionPen.DashPattern = {2, 2}
                _CashedIndirectSelectionPen.DashStyle = Drawing2D.DashStyle.Custom
                _CashedIndirectSelectionPen.DashCap = Drawing2D.DashCap.Round
            End If

            Return _CashedIndirectSelectionPen
        End Get
    End Property

    Private _CashedDirectSelectionSolidPen As Pen
    ''' <summary>
    ''' Opaque inverted-color pen for a grouping that is itself selected; DrawSelected draws it
    ''' first and the dashed back-color pen over it, producing an alternating line. Like the other
    ''' pens it keeps its first color until reset.
    ''' </summary>
    Private ReadOnly Property DirectSelectionSolidPen(ByVal BackColor As Color) As Pen
        Get
            If _CashedDirectSelectionSolidPen Is Nothing Then
                Dim InvColor As Color = GetInvertedColor(BackColor)
                _CashedDirectSelectionSolidPen = New Pen(Color.FromArgb(255, InvColor.R, InvColor.G, InvColor.B))
            End If

            Return _CashedDirectSelectionSolidPen
        End Get
    End Property

    Private _CashedDirectSelectionDashPen As Pen
    ''' <summary>
    ''' One-pixel pen in the back color with 4-on, 4-off dashes, drawn over the solid pen so the
    ''' solid color shows only in the gaps.
    ''' </summary>
    Private ReadOnly Property DirectSelectionDashPen(ByVal BackColor As Color) As Pen
        Get
            If _CashedDirectSelectionDashPen Is Nothing Then
                _CashedDirectSelectionDashPen = New Pen(BackColor, 1)
                _CashedDirectSelectionDashPen.DashPattern = {4, 4}
                _CashedDirectSelectionDashPen.DashStyle = Drawing2D.DashStyle.Custom
                _CashedDirectSelectionDashPen.DashCap = Drawing2D.DashCap.Round
            End If
            Return _CashedDirectSelectionDashPen
        End Get
    End Property


    ''' <summary>
    ''' Semi-transparent brush that fills the tab shape in DrawGrouping; it does not depend on the
    ''' back color.
    ''' </summary>
    Private _FillBrush As SolidBrush
    Private ReadOnly Property FillBrush() As SolidBrush
        Get
            If _FillBrush Is Nothing Then
                _FillBrush = New SolidBrush(Color.FromArgb(128, 255, 210, 0))
            End If

            Return _FillBrush
        End Get
    End Property

    Private _GroupingRectanglePath As Drawing2D.GraphicsPath
    ''' <summary>
    ''' Rectangle path built from DisplayedArea on first use and reused until ResetCashedValues or
    ''' ResetGraphicalCashes disposes it. ObjectPath returns this same instance, so callers that
    ''' transform it clone it first, as GetDisplayedArea and DrawGrouping do.
    ''' </summary>
    Private ReadOnly Property GroupingRectanglePath(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As Drawing2D.GraphicsPath
        Get
            If _GroupingRectanglePath Is Nothing Then
                _GroupingRectanglePath = New Drawing2D.GraphicsPath
                Dim RectBounds As Rectangle = DisplayedArea(RootGraphicalElement)
                ' The frame is never narrower than 2350 units; a narrower area keeps its X and
                ' grows to the right, so a 1000-wide area becomes 2350 wide while its height is
                ' unchanged.
                If RectBounds.Width < 2350 Then RectBounds.Width = 2350
                _GroupingRectanglePath.AddRectangle(RectBounds)
            End If

            Return _GroupingRectanglePath
        End Get
    End Property

    Private _CashedHighlightedPen As Pen
    ''' <summary>
    ''' Thick rounded pen for mouse-over. Color and caps are fixed on first use, but the width is
    ''' set on every read from the indirect pen's width (1) plus 2, times the zoom.
    ''' </summary>
    Protected ReadOnly Property HighlightedPen(ByVal BackColor As Color, Optional ByVal ZoomRatio As Single = 1) As Pen
        Get
            If _CashedHighlightedPen Is Nothing Then
                Dim LocColor As Color = Color.FromArgb(128, IndirectSelectionPen(BackColor).Color.R, IndirectSelectionPen(Nothing).Color.G, IndirectSelectionPen(Nothing).Color.B)
                _CashedHighlightedPen = New Pen(LocColor)
                _CashedHighlightedPen.EndCap = Drawing2D.LineCap.Round
                _CashedHighlightedPen.StartCap = Drawing2D.LineCap.Round
            End If
            Dim LocColor2 As Color = IndirectSelectionPen(Nothing).Color
            ' CInt rounds half to even: zoom 2 gives width 6, zoom 0.5 gives 1.5, which rounds to
            ' 2, and zoom 0.1 gives 0.3, which rounds to 0.
            _CashedHighlightedPen.Width = CInt((IndirectSelectionPen(Nothing).Width + 2) * ZoomRatio)

            Return _CashedHighlightedPen
        End Get
    End Property


    ''' <summary>
    ''' Returns the grouping itself when the mouse is over its tab and the grouping, one of its
    ''' direct children or its parent grouping is selected. Otherwise it asks each child in list
    ''' order with the context extended by that child, and on the first hit replaces the ByRef
    ''' Context with the child's context so the caller gets the full path to the hit object. Returns
    ''' Nothing when nothing is hit.
    ''' </summary>
    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, ByVal AbsoluteMousePosition As Drawing.Point, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal SelectedObjects As VeltaNoSelectedUIItemList, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SurfaceTest As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement
        'first tests subgraphical groupings:
        Dim RootGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
        Dim TestResult As VeltaNoGraphicalElement = Nothing
        Dim SourceAngle As Integer = GetContextAngle(Context, False, False)
        Dim ScaleX As Single
        Dim ScaleY As Single
        ' Scales come from the parent element combined with the zoom only when scaling is
        ' requested and a parent exists; otherwise the zoom alone is used for both axes.
        If ParentGraphicalElement IsNot Nothing And ConsiderScale Then
            ScaleX = ParentGraphicalElement.GetCombinedScalesEx(False) * ZoomRatio
            ScaleY = ParentGraphicalElement.GetCombinedScalesEx(True) * ZoomRatio
        Else
            ScaleX = ZoomRatio
            ScaleY = ZoomRatio
        End If
        ' The tab is placed at the grouping's position in this context and turned by the context
        ' angle, then shifted for the margin using the zoom times the root element's scale.
        Dim ContextPosition As Point = CType(Me, VeltaNoGraphicalObject).GetContextPosition(Context, False, 0)
        Dim CurrentPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(TabPath(RootGraphicalElement), ScaleX, ScaleY, SourceAngle, ContextPosition, Nothing)
        CurrentPath = GetPathOffSetted(CurrentPath, ZoomRatio * RootGraphicalElement.Scale(1), MarginOffSet)
        ' Only the tab is hit-tested for the grouping itself; clicks inside the frame but outside
        ' the tab fall through to the children.
        If CurrentPath.IsVisible(AbsoluteMousePosition) Then
            If IsMeOrChildOrParentSelected(SelectedObjects) Then
                TestResult = Me
            End If
        End If

        CurrentPath.Dispose()
        ' Children are tried only when the tab was not hit, so the tab takes priority over any
        ' child lying under it.
        If TestResult Is Nothing Then
            For Each CurrentObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
                Dim LocContext As New VeltaNoDictionary(Context)
                LocContext.Add(CurrentObject, "")
                TestResult = CurrentObject.HitTest(LocContext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
                If TestResult IsNot Nothing Then
                    ' Context is replaced only on a hit; a miss leaves the caller's context
                    ' unchanged.
                    Context = LocContext
                    Return TestResult
                End If
            Next
        End If
        Return TestResult
    End Function

    ''' <summary>
    ''' The area is computed once and then served from _CashedDisplayedArea until that field is
    ''' empty again, so the RootGraphicalElement of the first call fixes the result. An area with
    ''' every field zero counts as empty and is recomputed on each read.
    ''' </summary>
    Public Overloads ReadOnly Property DisplayedArea(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As Rectangle
        Get
            If _CashedDisplayedArea.IsEmpty Then
                _CashedDisplayedArea = GetDisplayedArea(RootGraphicalElement)
            End If
            Return _CashedDisplayedArea
        End Get
    End Property

    ''' <summary>
    ''' Returns the shared frame path instance, not a copy.
    ''' </summary>
    Public Overrides ReadOnly Property ObjectPath(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As Drawing2D.GraphicsPath
        Get
            Return GroupingRectanglePath(RootGraphicalElement)
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the name through the "Name" attribute of the object's class. Any exception
    ''' is swallowed: reading gives an empty string and writing is silently skipped.
    ''' </summary>
    Public Shadows Property Name() As String
        Get
            Try
                Return CType([Class]("Name", True).GetValue(Me, True), String)
            Catch ex As Exception
                'name not set
                Return ""
            End Try
        End Get
        Set(value As String)
            Try
                [Class]("Name", True).SetValue(Me, value, True, False)
            Catch ex As Exception
                'name not set
            End Try
        End Set
    End Property

    Public Overrides ReadOnly Property IsNavigationalObject As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Walks up the Parent(False) chain through any number of folders and returns the first system
    ''' found. The walk stops with Nothing at the first parent that is neither a system nor a
    ''' folder, including a missing parent. For example, a grouping in a folder inside a folder
    ''' inside a system returns that system.
    ''' </summary>
    Public Overrides ReadOnly Property ParentSystem() As VeltaNoSystem
        Get
            Dim FatherObject As VeltaNoObject = CType(Me, VeltaNoObject).Parent(False)
            While True
                Dim LocSystem As VeltaNoSystem = TryCast(FatherObject, VeltaNoSystem)
                If LocSystem IsNot Nothing Then
                    Return LocSystem
                Else
                    Dim LocFolder As VeltaNoFolder = TryCast(FatherObject, VeltaNoFolder)
                    If LocFolder IsNot Nothing Then
                        FatherObject = CType(LocFolder, VeltaNoObject).Parent(False)
                    Else
                        Exit While
                    End If
                End If
            End While
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return Name()
        End Get
    End Property

    ''' <summary>
    ''' The scale always reads 1 and assignments are ignored, so combined-scale calculations pass
    ''' through a grouping unchanged.
    ''' </summary>
    Public Overrides Property Scale(Optional ByVal InputZoom As Single = 1) As Single
        Get
            Return 1
        End Get
        Set(value As Single)
            'nothing to do because graphical groupings are only a visual aid and do not need scaling
        End Set
    End Property

    ''' <summary>
    ''' Same folder-skipping walk as ParentSystem, but following AbsoluteParent. When that chain
    ''' yields no system, the stored _SystemOwner is returned instead, which is how an implemented
    ''' copy keeps its link to the system it came from.
    ''' </summary>
    Public Overrides ReadOnly Property SystemOwner As VeltaNoSystem
        Get
            Dim TopParent As VeltaNoObject = Me.AbsoluteParent
            While True
                Dim LocSystem As VeltaNoSystem = TryCast(TopParent, VeltaNoSystem)
                If LocSystem IsNot Nothing Then
                    Return LocSystem
                Else
                    Dim LocFolder As VeltaNoFolder = TryCast(TopParent, VeltaNoFolder)
                    If LocFolder IsNot Nothing Then
                        TopParent = LocFolder.AbsoluteParent
                    Else
                        Exit While
                    End If
                End If
            End While
            ' Reached when the absolute parent chain hits something that is neither a system nor a
            ' folder.
            Return _SystemOwner
        End Get
    End Property

    ''' <summary>
    ''' The root gives Nothing. Otherwise the grouping's own child configuration tools win, unless
    ''' the call started from this grouping, then the system owner's tools, and only without a
    ''' system owner the parent's tools.
    ''' </summary>
    Public Overrides ReadOnly Property ConfigurationTools(Optional ByVal InitialCallerObject As VeltaNoBaseObject = Nothing, Optional ByVal FullConf As Boolean = False) As VeltaNoConfigurationTools
        Get
            If CType(Me, VeltaNoObject).Parent(FullConf) Is Nothing Then 'NOT [THIS] THIS IS THE ROOT
                Return Nothing
            Else
                If Not InitialCallerObject Is Me Then
                    If ChildConfigurationTools IsNot Nothing Then
                        Return ChildConfigurationTools
                    End If
                End If
                If SystemOwner IsNot Nothing Then
                    Return CType(SystemOwner, VeltaNoObject).ConfigurationTools(InitialCallerObject, FullConf)
                Else
                    Return CType(Me, VeltaNoObject).Parent(FullConf).ConfigurationTools(InitialCallerObject, FullConf)
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Shared flag set to True for the duration of ImplementOnGraphicalObject, visible to every
    ''' grouping and to other code that reads it during the cloning.
    ''' </summary>
    Private Shared _IsImplementing As Boolean = False
    Public Shared Property IsImplementing() As Boolean
        Get
            Return _IsImplementing
        End Get
        Set(value As Boolean)
            _IsImplementing = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the tab as a closed four-sided shape at the top-left corner of the displayed area: a
    ''' vertical left edge of the tab height, a bottom edge that stops half a height short of the
    ''' tab width, and a slanted right edge reaching half a height past it at the top. With width
    ''' 400 and height 100 at (0,0) the corners are (0,0), (0,100), (350,100) and (450,0).
    ''' </summary>
    Private Function GetTabPath(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As Drawing2D.GraphicsPath
        'defines a path for the tab of the grouping:
        Dim CurrentPath As New Drawing2D.GraphicsPath
        Dim CurrentRectangle As New Rectangle
        CurrentRectangle.X = DisplayedArea(RootGraphicalElement).X
        CurrentRectangle.Y = DisplayedArea(RootGraphicalElement).Y
        CurrentRectangle.Width = cstGroupingTabWidth
        CurrentRectangle.Height = cstGroupingTabHeight
        Dim TopLeft As New Point(CurrentRectangle.X, CurrentRectangle.Y)
        Dim BottomLeft As New Point(CurrentRectangle.X, CurrentRectangle.Bottom)
        ' CInt rounds half to even, so an odd height such as 25 gives an offset of 12 rather than
        ' 13.
        Dim BottomRight As New Point(CurrentRectangle.Right - CInt(CurrentRectangle.Height / 2), CurrentRectangle.Bottom)
        Dim TopRight As New Point(CurrentRectangle.Right + CInt(CurrentRectangle.Height / 2), CurrentRectangle.Y)
        CurrentPath.AddLine(TopLeft, BottomLeft)
        CurrentPath.AddLine(BottomLeft, BottomRight)
        CurrentPath.AddLine(BottomRight, TopRight)
        CurrentPath.CloseFigure()
        Return CurrentPath
    End Function


    ''' <summary>
    ''' The parameterless form measures against the grouping's own top-level element.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As Rectangle
        Return GetDisplayedArea(TopLevelParentGraphicalElement)
    End Function

    ''' <summary>
    ''' Returns the union of the children's bounding boxes widened by DisplayValueOffset on every
    ''' side. Each child's path is cloned, stretched horizontally by its combined X scale, left
    ''' unstretched vertically, not rotated, and moved to its position; its bounds are rounded to
    ''' integers. Children spanning x 0 to 500 and y 0 to 300 give X -100, Y -100, width 700 and
    ''' height 500.
    ''' </summary>
    Protected Overloads Function GetDisplayedArea(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As Rectangle
        Dim MinX, MaxX, MinY, MaxY As Integer
        Dim PositionSet As Boolean = False
        For Each CurrentObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            'all units are absolute here
            Dim CurrentPosition As Point
            ' The child's position comes from its default indexed property, with this grouping
            ' passed as the reference element.
            CurrentPosition = CurrentObject(Me, False, True, 0)
            Dim CurrentAngle As Integer
            CurrentAngle = 0

            Dim ScaleX As Single
            Dim ScaleY As Single
            ScaleX = CurrentObject.GetCombinedScalesEx(False)
            If CurrentObject.ParentGraphicalElement IsNot Nothing Then
                ScaleY = CurrentObject.ParentGraphicalElement.GetCombinedScalesEx(True)
            Else
                ScaleY = 1
            End If
            ' The child's ObjectPath is cloned before transforming so the child's cached path is
            ' not altered or disposed here.
            Dim PositionedPath As Drawing2D.GraphicsPath = CurrentObject.GetScaledAndTranslatedPath(CType(CurrentObject.ObjectPath(Me).Clone, Drawing2D.GraphicsPath), ScaleX, 1, CurrentAngle, CurrentPosition, Nothing)

            Dim PathBounds As RectangleF = PositionedPath.GetBounds
            PositionedPath.Dispose()
            Dim TopLeft As New Point(CInt(PathBounds.X), CInt(PathBounds.Y))
            Dim BottomRight As New Point(CInt(PathBounds.Right), CInt(PathBounds.Bottom))
            ' PositionSet forces the first child to seed all four bounds; without it the
            ' zero-initialised minimums and maximums would wrongly include the origin.
            If MinX > TopLeft.X Or Not PositionSet Then
                MinX = TopLeft.X
            End If
            If MaxX < BottomRight.X Or Not PositionSet Then
                MaxX = BottomRight.X
            End If
            If MinY > TopLeft.Y Or Not PositionSet Then
                MinY = TopLeft.Y
            End If
            If MaxY < BottomRight.Y Or Not PositionSet Then
                MaxY = BottomRight.Y
            End If
            PositionSet = True
        Next
        ' The margin is applied after the loop, so it is added once around the whole group rather
        ' than around each child.
        MinX -= DisplayValueOffset.X
        MinY -= DisplayValueOffset.Y
        MaxX += DisplayValueOffset.X
        MaxY += DisplayValueOffset.Y

        Dim NewRectangle As New Rectangle
        NewRectangle.X = MinX
        NewRectangle.Y = MinY
        NewRectangle.Width = MaxX - MinX
        NewRectangle.Height = MaxY - MinY
        'in case the grouping is empty, we add a dimension:

        If ChildrenGraphicalObjects.Count = 0 Then
            ' With no children the loop leaves the bounds at zero, so the rectangle would be 200
            ' square around the origin; it is replaced by a 10000 by 10000 square with its corner
            ' at (-100,-100).
            NewRectangle.Width = 10000
            NewRectangle.Height = NewRectangle.Width
        End If


        Return NewRectangle
    End Function

    ''' <summary>
    ''' The grouping has no path of its own to position, so the request is only passed on to each
    ''' child element.
    ''' </summary>
    Public Overrides Sub SetPositionedGraphicsPath(ByVal Purpose As VeltaNoPhantomDrawingObjects.Purposes)
        For Each CurrentObject As VeltaNoGraphicalElement In ChildrenGraphicalElements.List
            CurrentObject.SetPositionedGraphicsPath(Purpose)
        Next
    End Sub

    ''' <summary>
    ''' A nested grouping draws its base layer first and then its children in list order. A
    ''' top-level grouping draws sleeving, then the first title block found, then all connections,
    ''' then every other child, and finally its own base layer on top. Children at top level are
    ''' always drawn with ConsiderScale True.
    ''' </summary>
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        ' Having a parent graphical object marks a nested grouping; the layered order below is
        ' kept for the top-level one only.
        If Not ParentGraphicalObject Is Nothing Then 'sub level:
            MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
            For Each CurrentObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
                Dim LocContext As New VeltaNoDictionary(Context)
                LocContext.Add(CurrentObject, "")
                CurrentObject.Draw(LocContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
            Next
        Else
            'always draw Printables objects only at print time:
            If Not Printable AndAlso VeltaNoGlobalStuff.DrawForPrint Then
                ' During print drawing a non-printable top-level grouping draws nothing at all,
                ' children included.
                Exit Sub
            End If
            'top level object:
            Dim ChildrenConnections As New VeltaNoDictionary
            Dim ChildrenObjects As New VeltaNoDictionary
            Dim TitleBlock As VeltaNoTitleBlock = Nothing
            ' Sleeving is drawn before any child so children paint over it.
            DrawHarnessSleeving(GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, True, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
            For Each CurrentObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
                ' Only the first title block is kept; a second one stays in ChildrenObjects and is
                ' drawn with the other objects.
                If TitleBlock Is Nothing Then
                    TitleBlock = TryCast(CurrentObject, VeltaNoTitleBlock)
                End If
                Dim CurrentConnection As VeltaNoConnection = TryCast(CurrentObject, VeltaNoConnection)
                If CurrentConnection IsNot Nothing Then
                    ChildrenConnections.Add(CurrentConnection, "")
                Else
                    ChildrenObjects.Add(CurrentObject, "")
                End If
            Next
            'draw the titleblock or objects with no format (like formula fields):
            If TitleBlock IsNot Nothing Then
                Dim LocContext2 As New VeltaNoDictionary(Context)
                LocContext2.Add(TitleBlock, "")
                TitleBlock.Draw(LocContext2, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, True, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
            End If

            'draw connection objects first (to make sure that the last object with no formating never kill the others)
            For Each CurrentConnection As VeltaNoGraphicalObject In ChildrenConnections.List
                Dim LocContext2 As New VeltaNoDictionary(Context)
                LocContext2.Add(CurrentConnection, "")
                CurrentConnection.Draw(LocContext2, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, True, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
            Next

            'then draw other objects:

            For Each CurrentObject As VeltaNoGraphicalObject In ChildrenObjects.List
                If Not CurrentObject Is TitleBlock Then
                    Dim LocContext2 As New VeltaNoDictionary(Context)
                    LocContext2.Add(CurrentObject, "")
                    CurrentObject.Draw(LocContext2, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, True, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
                End If
            Next
            ' The grouping's own base drawing comes last at top level, after all children, unlike
            ' the nested case.
            MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        End If
    End Sub

    ''' <summary>
    ''' Draws the tab and frame with the thick highlight pen, then lets each child draw its own
    ''' mouse-over state with ConsiderScale True.
    ''' </summary>
    Public Overrides Sub DrawMouseOver(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal BrushForHighlight As System.Drawing.SolidBrush = Nothing, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        DrawGrouping(Context, GraphicalDisplayGraphics, ZoomRatio, HighlightedPen(BackColor, ZoomRatio), DrawingAreaOffSet, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        For Each CurrentObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            Dim LocContext As VeltaNoDictionary = New VeltaNoDictionary(Context)
            LocContext.Add(CurrentObject, "")
            CurrentObject.DrawMouseOver(LocContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, True, DrawingAreaOffSet, BrushForHighlight, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        Next
    End Sub

    Private Shadows _CashedHighlightedBrush As SolidBrush
    ''' <summary>
    ''' Fill used by DrawHighlighted when no brush is supplied: the inverted back color at alpha 64,
    ''' fixed by the first BackColor until ResetCashedValues disposes it.
    ''' </summary>
    Protected Shadows ReadOnly Property HighlightedBrush(ByVal BackColor As Color) As SolidBrush
        Get
            If _CashedHighlightedBrush Is Nothing Then
                Dim InvColor As System.Drawing.Color
                InvColor = GetInvertedColor(BackColor)
                Dim LocColor As Color = Color.FromArgb(64, InvColor.R, InvColor.G, InvColor.B)
                _CashedHighlightedBrush = New SolidBrush(LocColor)
            End If
            Return _CashedHighlightedBrush
        End Get
    End Property

    ''' <summary>
    ''' Fills the displayed area with a translucent brush when the grouping is displayed. It returns
    ''' early when ShouldDrawHightlighted is True. The rectangle is scaled by the zoom, turned by
    ''' the context angle, placed at the context position plus the drawing offset, then shifted for
    ''' the margin.
    ''' </summary>
    Public Overrides Sub DrawHighlighted(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal BrushForHighlight As SolidBrush = Nothing, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        If Not CType(Me, VeltaNoGraphicalObject).Displayed Then Exit Sub
        Dim RootGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        'When resising, the object is not disoplayed until the changes are accepted....
        If ShouldDrawHightlighted Then
            Exit Sub
        End If

        'new syntax for drawing paths:
        GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        Dim TempPath As New Drawing2D.GraphicsPath
        TempPath.AddRectangle(DisplayedArea)
        Dim ScaleX As Single
        Dim ScaleY As Single
        If ParentGraphicalElement IsNot Nothing And ConsiderScale Then
            ScaleX = GetCombinedScalesEx(False) * ZoomRatio
            ScaleY = ParentGraphicalElement.GetCombinedScalesEx(False) * ZoomRatio
        Else
            ScaleX = ZoomRatio
            ScaleY = ZoomRatio
        End If
        ScaleX *= SourceScale
        ScaleY *= SourceScale
        Dim SourceAngle2 As Integer = GetContextAngle(Context, False, False)
        ' The screen offset is divided by the zoom to get model units: an offset of (50,20) at
        ' zoom 2 becomes (25,10).
        Dim CurrentOffSet As New Point(CInt(DrawingAreaOffSet.X / ZoomRatio), CInt(DrawingAreaOffSet.Y / ZoomRatio))
        Dim ContextPosition As Point = CType(Me, VeltaNoGraphicalObject).GetContextPosition(Context, False, 0)
        Dim TempPath2 As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(TempPath, ZoomRatio, ZoomRatio, SourceAngle2, ContextPosition, CurrentOffSet)
        TempPath2 = GetPathOffSetted(TempPath2, ZoomRatio * RootGraphicalElement.Scale(1), MarginOffSet)
        Dim LocBrush As SolidBrush
        ' A brush passed in by the caller overrides the cached highlight brush and is not disposed
        ' here.
        If BrushForHighlight Is Nothing Then
            LocBrush = HighlightedBrush(BackColor)
        Else
            LocBrush = BrushForHighlight
        End If

        GraphicalDisplayGraphics.FillPath(LocBrush, TempPath2)

        TempPath.Dispose()
    End Sub


    ''' <summary>
    ''' Draws the base selection, then the frame twice, solid and then dashed, for a two-tone line,
    ''' and finally lets each child draw its selected state. Children get DrawParentGrouping and
    ''' DrawConstructionPoints False so they do not redraw this frame or show their construction
    ''' points.
    ''' </summary>
    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

        MyBase.DrawSelected(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        'draw the irregular path indicating what child objects are part of the grouping: 
        DrawGrouping(Context, GraphicalDisplayGraphics, ZoomRatio, DirectSelectionSolidPen(BackColor), DrawingAreaOffSet, ConsiderScale, , , , MarginOffSet)
        ' Angle, scale and position are left at their defaults here, so DrawGrouping takes the
        ' angle from the context alone.
        DrawGrouping(Context, GraphicalDisplayGraphics, ZoomRatio, DirectSelectionDashPen(BackColor), DrawingAreaOffSet, ConsiderScale, , , , MarginOffSet)

        'then call its children so that they draw if they are displayed from
        For Each CurrentObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            Dim LocContext As VeltaNoDictionary = New VeltaNoDictionary(Context)
            LocContext.Add(CurrentObject, "")
            CurrentObject.DrawSelected(LocContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, False, False, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        Next
    End Sub


    ''' <summary>
    ''' Draws the frame with the dotted indirect pen when one of the children is selected rather
    ''' than the grouping itself.
    ''' </summary>
    Public Sub DrawFromSelectedChild(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal DrawingAreaOffSet As Point, Optional ByVal ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        'only draw the graphical grouping path if will not be drawn from a selected child:
        If VeltaNoGlobalStuff.MouseDelta.IsEmpty = False And IsSubElementSelected() Then
            Exit Sub
        End If
        'draw the irregular path indicating what child objects are part of the grouping: 
        DrawGrouping(Context, GraphicalDisplayGraphics, ZoomRatio, IndirectSelectionPen(BackColor), DrawingAreaOffSet, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
    End Sub

    ''' <summary>
    ''' True when any item selected in the active UI is a graphical editor item whose source
    ''' object's ID is among this grouping's sub-objects; False when there is no active UI.
    ''' </summary>
    Private Function IsSubElementSelected() As Boolean
        'returns true only if a child object of this grouping is selected:
        If VeltaNoGlobalStuff.Session.ActiveUI Is Nothing Then Return False
        Dim ChildrenObjectsCollection As VeltaNoDictionary = GetSubVeltaNoObjectsCollection(Nothing, False, False)
        For Each TestedItem As VeltaNoInterfaces.IVeltaNoUIItem In VeltaNoGlobalStuff.Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
            Dim CurrentVeltaNoEditedObject As VeltaNoInterfaces.IVeltaNoGraphicalEditorItem = TryCast(TestedItem, VeltaNoInterfaces.IVeltaNoGraphicalEditorItem)
            If CurrentVeltaNoEditedObject IsNot Nothing Then
                ' The match is by ID key in the collection of sub-objects, not by object
                ' reference.
                If ChildrenObjectsCollection.ContainsKey(CurrentVeltaNoEditedObject.SourceVeltaNoObject.ID) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Draws the tab, outlined with CurrentPen and filled with FillBrush, and then the frame
    ''' rectangle outlined with CurrentPen. Both are scaled by the parent scales and zoom, turned by
    ''' the combined context angle and shifted by MouseDelta converted to model units.
    ''' </summary>
    Private Sub DrawGrouping(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal CurrentPen As Pen, Optional ByVal MouseDelta As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
        ' A grouping that is its own top-level object draws no tab or frame.
        If TopLevelParentGraphicalObject Is Me Then Exit Sub

        Dim CurrentPosition As Point
        CurrentPosition = CType(Me, VeltaNoGraphicalObject)(CurrentGraphicalElement, False, True, 0)
        GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        'new syntax for drawing paths:

        Dim ScaleX As Single
        Dim ScaleY As Single
        If ParentGraphicalElement IsNot Nothing And ConsiderScale Then
            ScaleX = ParentGraphicalElement.GetCombinedScalesEx(False) * ZoomRatio
            ScaleY = ParentGraphicalElement.GetCombinedScalesEx(True) * ZoomRatio
        Else
            ScaleX = ZoomRatio
            ScaleY = ZoomRatio
        End If
        ' A drag of (30,-10) pixels at zoom 0.5 moves the drawing by (60,-20) model units.
        Dim CurrentOffSet As New Point(CInt(MouseDelta.X / ZoomRatio), CInt(MouseDelta.Y / ZoomRatio))
        Dim CurrentPath As Drawing2D.GraphicsPath = TabPath(CurrentGraphicalElement)
        Dim CurrentAngle As Integer = GetCombinedAngles(Context, False)
        Dim PositionedPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(CurrentPath, ScaleX, ScaleY, CurrentAngle, CurrentPosition, CurrentOffSet)
        PositionedPath = GetPathOffSetted(PositionedPath, ZoomRatio * CurrentGraphicalElement.Scale(1), MarginOffSet)
        GraphicalDisplayGraphics.DrawPath(CurrentPen, PositionedPath)
        ' The fill goes after the outline, so the semi-transparent brush partly covers the
        ' outline's inner half.
        GraphicalDisplayGraphics.FillPath(FillBrush, PositionedPath)
        PositionedPath.Dispose()
        ' The cached frame path is cloned because the transform helpers produce a path that is
        ' disposed below; the cached instance itself must survive.
        CurrentPath = CType(GroupingRectanglePath(CurrentGraphicalElement).Clone, Drawing2D.GraphicsPath)
        PositionedPath = GetScaledAndTranslatedPath(CurrentPath, ScaleX, ScaleY, CurrentAngle, CurrentPosition, CurrentOffSet)
        ' The frame's margin shift uses the zoom alone, while the tab's uses the zoom times the
        ' root element's scale.
        PositionedPath = GetPathOffSetted(PositionedPath, ZoomRatio, MarginOffSet)
        GraphicalDisplayGraphics.DrawPath(CurrentPen, PositionedPath)
        PositionedPath.Dispose()
    End Sub

    ''' <summary>
    ''' Depth-first search that returns every context path from this grouping down to
    ''' SourceGraphicalElement. The grouping is pushed onto CurrentContext on entry and removed on
    ''' exit, so the caller's dictionary is left as it was. When the target is reachable by several
    ''' routes, one context per route is added.
    ''' </summary>
    Public Overrides Function GetGraphicalContextForObject(ByVal SourceGraphicalElement As VeltaNoGraphicalElement, Optional ByVal CurrentContext As VeltaNoDictionary = Nothing, Optional ByVal ExistingContexts As List(Of VeltaNoDictionary) = Nothing) As List(Of VeltaNoDictionary)
        If ExistingContexts Is Nothing Then
            ExistingContexts = New List(Of VeltaNoDictionary)
        End If
        If CurrentContext Is Nothing Then
            CurrentContext = New VeltaNoDictionary
        End If
        CurrentContext.Add(Me, "")
        If SourceGraphicalElement Is Me Then
            ' A copy is stored because CurrentContext keeps changing as the search goes on.
            ExistingContexts.Add(New VeltaNoDictionary(CurrentContext))
        Else
            For Each CurrentGraphicalElement As VeltaNoGraphicalElement In ChildrenGraphicalElements.List
                ExistingContexts = CurrentGraphicalElement.GetGraphicalContextForObject(SourceGraphicalElement, CurrentContext, ExistingContexts)
            Next
        End If
        CurrentContext.Remove(Me)
        Return ExistingContexts
    End Function


    ''' <summary>
    ''' True when the first selected items include this grouping, its parent grouping or one of its
    ''' direct children; deeper descendants are not checked.
    ''' </summary>
    Private Function IsMeOrChildOrParentSelected(ByVal SelectedObjects As VeltaNoSelectedUIItemList) As Boolean
        For Each CurrentObject In SelectedObjects.InnerList
            Dim CurrentUIElement As VeltaNoInterfaces.IVeltaNoGraphicalEditorItem = TryCast(CurrentObject, VeltaNoInterfaces.IVeltaNoGraphicalEditorItem)
            ' The loop stops at the first item that is not a graphical editor item, so any
            ' selected items after it are never examined.
            If CurrentUIElement Is Nothing Then
                'in read mode all the object are selected and the array of selected item is empty
                Exit For
            End If
            If CurrentUIElement.SourceVeltaNoObject Is Me Then
                Return True

            ElseIf CurrentObject.SourceVeltaNoObject Is ParentGraphicalGrouping Then
                Return True

            ElseIf ChildrenGraphicalObjects.List.Contains(CType(CurrentUIElement.SourceVeltaNoObject, VeltaNoBaseObject)) Then
                'one of the child graphical object is selected
                Return True

            End If
        Next

        ' Also reached with an empty selection list.
        Return False
    End Function


    ''' <summary>
    ''' For a grouping that is not top-level, all four corners of its turned displayed area inside
    ''' the selection mean the whole grouping is selected: its context is recorded and Complete
    ''' returned without checking children. Otherwise each child is tested and records its own hits
    ''' in AlreadySelectedGraphicalContexts, and the grouping itself reports None.
    ''' </summary>
    Public Overrides Function SelectionAreaHitTest(ByVal GraphicalContext As VeltaNoDictionary, ByVal SelectionArea As Rectangle, ByVal ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As VeltaNoGraphicalObject.SelectionAreaResults
        'returns Complete if this object is entirely inside the selection area
        Dim RootGraphicalElement As VeltaNoGraphicalElement = CType(GraphicalContext.List(0), VeltaNoGraphicalElement)

        If AlreadySelectedGraphicalContexts Is Nothing Then
            AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList
        End If
        ' A top-level grouping can never be selected as a whole by an area; only its children can.
        If Not TopLevelParentGraphicalObject Is Me Then
            Dim PointCount As Integer
            For Each CurrentPoint As Point In GetDisplayedAreaCornersPointList(GraphicalContext, CType(Me, VeltaNoGraphicalObject)(RootGraphicalElement, False, True, 0))
                If IsPointWithinSelectionArea(CurrentPoint, SelectionArea) Then
                    PointCount += 1
                End If
            Next
            ' The corner list has four points only when building it succeeded; on failure it is
            ' empty and the count stays 0.
            If PointCount = 4 Then
                'means that ALL the item is selected. So we can immediately add it to the AlreadySelectedContext List
                AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                Return SelectionAreaResults.Complete
            End If
        End If

        'the children are checked themselves:
        For Each ChildObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            ' Each child gets its own copy of the context extended by that child, so siblings do
            ' not see each other's entries.
            Dim ChildContext As New VeltaNoDictionary(GraphicalContext)
            ChildContext.Add(ChildObject, "")
            ChildObject.SelectionAreaHitTest(ChildContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
        Next
        ' Returned even when some children were found inside the area; callers read those results
        ' from the context list.
        Return SelectionAreaResults.None

    End Function

    ''' <summary>
    ''' Returns the four corners of the displayed area in path order, turned about the origin by the
    ''' context angle and then offset by Position. Any exception yields an empty list.
    ''' </summary>
    Protected Function GetDisplayedAreaCornersPointList(ByVal CurrentContect As VeltaNoDictionary, Optional Position As Point = Nothing) As List(Of Point)
        Dim ReturnList As New List(Of Point)
        Try


            Dim CurrentGraphicalElement As VeltaNoGraphicalElement = CType(CurrentContect.List(0), VeltaNoGraphicalElement)
            Using TempPath As New Drawing2D.GraphicsPath
                TempPath.AddRectangle(DisplayedArea(CurrentGraphicalElement))
                Using NewMatrix As New Drawing2D.Matrix
                    ' Matrix.Rotate turns about the origin in degrees, so the rotation happens
                    ' before the Position offset is applied.
                    NewMatrix.Rotate(CType(GetContextAngle(CurrentContect, False, False), Single))
                    TempPath.Transform(NewMatrix)
                    For Each CurrentPathPoint In TempPath.PathPoints
                        ' CType rounds each coordinate to the nearest integer, with halves going
                        ' to the even value.
                        Dim CurrentPoint As New Point(CType(CurrentPathPoint.X, Integer), CType(CurrentPathPoint.Y, Integer))
                        CurrentPoint.Offset(Position)
                        ReturnList.Add(CurrentPoint)
                    Next
                End Using
            End Using
        Catch ex As Exception
            ' Failures give an empty list rather than a partial one.
            ReturnList = New List(Of Point)
        End Try
        Return ReturnList
    End Function


    ''' <summary>
    ''' After the base reset succeeds, disposes and clears every pen, brush and path this grouping
    ''' caches, so the next access rebuilds them from the current back color and bounds. A False
    ''' from the base stops here and leaves these caches as they are.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean

        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        If _CashedTabPath IsNot Nothing Then _CashedTabPath.Dispose()
        _CashedTabPath = Nothing
        If _CashedIndirectSelectionPen IsNot Nothing Then _CashedIndirectSelectionPen.Dispose()
        _CashedIndirectSelectionPen = Nothing
        If _FillBrush IsNot Nothing Then _FillBrush.Dispose()
        _FillBrush = Nothing
        If _GroupingRectanglePath IsNot Nothing Then _GroupingRectanglePath.Dispose()
        _GroupingRectanglePath = Nothing

        If _CashedHighlightedPen IsNot Nothing Then _CashedHighlightedPen.Dispose()
        _CashedHighlightedPen = Nothing

        If _CashedDirectSelectionSolidPen IsNot Nothing Then _CashedDirectSelectionSolidPen.Dispose()
        _CashedDirectSelectionSolidPen = Nothing

        If _CashedDirectSelectionDashPen IsNot Nothing Then _CashedDirectSelectionDashPen.Dispose()
        _CashedDirectSelectionDashPen = Nothing

        If _CashedHighlightedBrush IsNot Nothing Then _CashedHighlightedBrush.Dispose()
        _CashedHighlightedBrush = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Graphical-only reset: after the base succeeds, only the frame path is dropped so it is
    ''' rebuilt from fresh bounds; pens and brushes are kept.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean

        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then Return False
        If _GroupingRectanglePath IsNot Nothing Then _GroupingRectanglePath.Dispose()
        _GroupingRectanglePath = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Removes the child and, when no graphical children remain, deletes the grouping itself.
    ''' </summary>
    Public Overrides Function RemoveChild(ByVal Child As VeltaNoObject, Optional ByVal MustRaiseRefresh As Boolean = True) As Boolean
        ' The base removal always raises a refresh, whatever MustRaiseRefresh says; that flag only
        ' reaches the self-delete below.
        Dim LocResult As Boolean = MyBase.RemoveChild(Child, True)
        If ChildrenGraphicalObjects.Count = 0 Then
            'last object in grouping:
            DeleteObject(MustRaiseRefresh, True, False, False)
        End If
        Return LocResult
    End Function

    ''' <summary>
    ''' Adds a "Remove graphical grouping" item to the Edition section of the Drawing tab, unless
    ''' the grouping is in a library. A new template is created when none is passed, and the base
    ''' class fills it first.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        End If
        MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        If Not IsInLibrary Then
            Dim LocTab As VeltaNoRibbonTab
            Dim LocSection As VeltaNoRibbonTabSection
            Dim LocItem As VeltaNoRibbonItem
            LocTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Drawing")
            LocSection = LocTab.GetOrCreateSection("Edition", "")
            LocItem = LocSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, cstRemoveGrouping, VeltaNoRibbonItem.Sizes.Medium, "Remove graphical grouping", CType(Me, VeltaNoInterfaces.IVeltaNoMenuCaller), cstRemoveGrouping, True, False, Nothing, False, "")
        End If
        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Handles the remove-grouping call and passes every other call to the base class, always with
    ''' MultiItems False.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Dim FunctionCall As String = RibbonItem.FunctionCall
        Select Case FunctionCall
            Case cstRemoveGrouping
                ' A grouping inside a package is read-only, so removal is refused with a message.
                If CType(Me, VeltaNoObject).RootObject IsNot Nothing AndAlso CType(Me, VeltaNoObject).RootObject(True).IsPackage Then
                    VeltaNoGlobalStuff.Session.ShowMessage(CType(Me, VeltaNoObject).RootObject.DisplayedLabel(False) & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
                ' A locked revision also blocks removal.
                If IsObjectRevisionLocked(Nothing, False) = VeltaNoBaseObject.RevisionLockStatuses.Locked Then
                    VeltaNoGlobalStuff.Session.ShowMessage("The current item revision is locked.  Can't create new option.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
                RemoveGraphicalGrouping()
                Exit Sub
        End Select
        MyBase.ExecuteFunctionCall(RibbonItem, False)
    End Sub

    ''' <summary>
    ''' Takes every graphical child out of the grouping, from the last to the first.
    ''' </summary>
    Private Sub RemoveGraphicalGrouping()
        'remove all children from the graphical grouping:
        For Index As Integer = ChildrenGraphicalObjects.Count - 1 To 0 Step -1
            ' One removal can shrink the list by more than one item, so the index is checked
            ' against the current count before each access.
            If Index < ChildrenGraphicalObjects.Count Then
                Dim CurrentGraphicalObject As VeltaNoGraphicalObject = CType(ChildrenGraphicalObjects.List.Item(Index), VeltaNoGraphicalObject)
                CurrentGraphicalObject.RemoveFromGraphicalGrouping()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Snaps through the standard method when there is no parent graphical element, and otherwise
    ''' lets the parent element snap the point.
    ''' </summary>
    Public Overrides Function GetPointSnappedToGrid(ByVal SourcePosition As System.Drawing.Point, ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, ByVal GraphicalContext As VeltaNoDictionary, ByVal MouseOffSetWithMovedObjectPosition As System.Drawing.Point, Optional ByVal SkipExtendedAxisSnap As Boolean = False, Optional ByRef WasSnappedToExtendedAxis As Boolean = False) As System.Drawing.Point
        'inherited:
        'IN CASE OF DETACHABLE GROUPING: return the position snapped to the parent grouping:
        Dim UseNewCode As Boolean = True
        ' With UseNewCode True, this condition holds exactly when ParentGraphicalElement is
        ' Nothing.
        If UseNewCode = (ParentGraphicalElement Is Nothing) Then
            'detachable graphical grouping: use stardard method:
            Return MyBase.GetPointSnappedToGrid(SourcePosition, SnapStatus, GraphicalContext, MouseOffSetWithMovedObjectPosition, SkipExtendedAxisSnap, WasSnappedToExtendedAxis)
        Else
            Return ParentGraphicalElement.GetPointSnappedToGrid(SourcePosition, SnapStatus, GraphicalContext, MouseOffSetWithMovedObjectPosition, SkipExtendedAxisSnap, WasSnappedToExtendedAxis)
        End If
    End Function

    ''' <summary>
    ''' After a paste outside a library, a grouping placed under a system moves its work objects
    ''' into that system while keeping the grouping. In a library the method returns at once,
    ''' without calling the base class.
    ''' </summary>
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As System.Collections.Generic.List(Of ElviNo.VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional FromCut As Boolean = False)
        If IsInLibrary Then
            Exit Sub
        End If
        If ParentSystem IsNot Nothing Then
            TransferGroupingOnNewParent(True)
        End If
        MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
    End Sub

    ''' <summary>
    ''' After insertion the grouping is dissolved into its parent unless Shift is held at that
    ''' moment; My.Computer.Keyboard reads the live key state.
    ''' </summary>
    Public Overrides Sub JustGotInserted()
        MyBase.JustGotInserted()
        'if the shift key is pressed, keep the graphical grouping
        If Not My.Computer.Keyboard.ShiftKeyDown Then TransferGroupingOnNewParent(False)
    End Sub


    ''' <summary>
    ''' Moves the children whose class descends from "Work field classes" from this grouping into
    ''' the parent system, cutting and pasting each one in turn.
    ''' </summary>
    Private Sub ProcessPastedOnSystem()
        Dim SystemOwner As VeltaNoWorkObject = ParentSystem
        If SystemOwner Is Nothing Then Exit Sub
        'delete a deplace all work objects in system owernr:
        Dim LocWorkObject As VeltaNoWorkObject
        Dim ChildrenWorkObjectsToDelete As New VeltaNoDictionary
        For Index As Integer = ChildrenWorkObjects.Count - 1 To 0 Step -1
            LocWorkObject = TryCast(ChildrenWorkObjects.List.Item(Index), VeltaNoWorkObject)
            ' Collected first and moved afterwards so the cut and paste do not disturb the list
            ' being scanned.
            If LocWorkObject.Class.IsSubClassOf("Work field classes", True) Then
                ChildrenWorkObjectsToDelete.Add(LocWorkObject, "")
            End If
        Next
        For Each CurrentObject As VeltaNoWorkObject In ChildrenWorkObjectsToDelete.List
            CurrentObject.Cut(False, False, True)
            SystemOwner.Paste(True, False, True, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Moves the grouping's work objects into its parent. Locations are matched first, then the
    ''' other children are relocated, cut and pasted in one synchronous batch. Unless KeepGrouping
    ''' is set, the pasted objects are shifted to keep their absolute place and the grouping is
    ''' deleted. Returns the pasted objects, or Nothing when there is no parent system and no parent
    ''' graphical object, or no root work object.
    ''' </summary>
    Public Function TransferGroupingOnNewParent(Optional ByVal KeepGrouping As Boolean = False) As List(Of VeltaNoObject)
        Dim RelativeShift As System.Drawing.Point
        Dim ParentSystem As VeltaNoWorkObject = Me.ParentSystem
        'when pasteas into another system the relative position of subobject 
        'change by the same amount as the graphical grouping relative to the parent system.
        'thus this new position must be set as a negative offset to all subobject decendant

        If ParentSystem Is Nothing AndAlso [ParentGraphicalObject] Is Nothing Then
            ' Nothing to transfer into.
            Return Nothing
        End If
        ' A grouping without a root work object is treated as top-level and left alone.
        If RootWorkObject Is Nothing Then
            'top level group.
            Return Nothing
        Else
            ' The shift is the grouping's position negated: a grouping at (300,200) gives
            ' (-300,-200). SetSubObjectsPosition subtracts it, so a child at relative (10,20) ends
            ' at (310,220), its absolute place before the transfer.
            RelativeShift = CType(Me, VeltaNoGraphicalObject)(TopLevelParentGraphicalElement, False, True, 0)
            RelativeShift = New System.Drawing.Point(0 - RelativeShift.X, 0 - RelativeShift.Y)
        End If
        'by default the GetOrCreateLocationOnExplode destorys the sourceworkobjects after transfert but keeps the locations
        'when Keepgrouping flag is Set to TRUE, graphical objects are not cut.

        Dim ConvertedLocationsCollection As Dictionary(Of VeltaNoLocation, VeltaNoLocation) = GetOrCreateLocationOnExplode()
        'keep the work objects into the clipboard 
        Session.ClipBoard.Clear()
        ' Locations and construction points are skipped here; locations were already handled by
        ' GetOrCreateLocationOnExplode.
        For Each CurrentChild As VeltaNoWorkObject In ChildrenWorkObjects.List
            Dim LocationObject As VeltaNoConstructionPoint = TryCast(CurrentChild, VeltaNoConstructionPoint)
            Dim MovedLocation As VeltaNoLocation = TryCast(CurrentChild, VeltaNoLocation)
            ' Each child is first pointed at the matching location in the target, so it pastes
            ' into the right place.
            If LocationObject Is Nothing AndAlso MovedLocation Is Nothing Then
                If CurrentChild.LocatedIn(False) IsNot Nothing Then
                    'change location into target system:
                    If ConvertedLocationsCollection.ContainsKey(CurrentChild.LocatedIn(False)) Then
                        CurrentChild.Locate(ConvertedLocationsCollection(CurrentChild.LocatedIn(False)))
                    End If
                End If
                ' With KeepGrouping, graphical children stay in the grouping while non-graphical
                ' ones are still cut and moved.
                If TypeOf CurrentChild Is VeltaNoGraphicalObject AndAlso KeepGrouping Then
                    'keep graphical objects:
                Else
                    CurrentChild.Cut(False, True, False)
                End If
                ' Non-graphical work objects go into the clipboard's secondary objects so they are
                ' pasted with the batch.
                If Not TypeOf CurrentChild Is VeltaNoGraphicalObject Then
                    Session.ClipBoard.SecondaryObjects.Add(CurrentChild)
                End If
            End If
        Next
        ' The paste is made synchronous so its results exist before the positions are corrected
        ' below.
        Session.ClipBoard.NoneAsynchronusPaste = True
        ' The batch is pasted into the grouping's direct parent.
        Dim PastedObjects As List(Of VeltaNoObject) = CType(Me, VeltaNoObject).Parent(False).Paste(False, False, True, Nothing)
        'now all objects are in the SystemOwner, the GraphicalGrouping relative coordonate must be changed
        'so that absolute coordonates do not move.
        If Not KeepGrouping Then
            ' Without pasted objects there is nothing to shift, but the grouping is still deleted.
            If PastedObjects IsNot Nothing AndAlso PastedObjects.Count > 0 Then
                SetSubObjectsPosition(PastedObjects, RelativeShift)
            End If

            Dim LocRootObject As VeltaNoObject = CType(Me, VeltaNoObject).RootObject
            LocRootObject.ResetCashedValues(False)
            ' Deleted as part of a cut, so DeleteObject skips deleting the nested groupings, work
            ' blocks and connections, which have already been moved out.
            DeleteObject(True, False, False, True)
        End If
        Return PastedObjects
    End Function
    ''' <summary>
    ''' Maps each location in this grouping to a location of the same name in the root object,
    ''' creating it when none exists, then moves each source location's terminal strips across. A
    ''' strip is merged into an existing one at the destination when possible, and otherwise cut and
    ''' pasted there. Returns the source-to-destination map.
    ''' </summary>
    Private Function GetOrCreateLocationOnExplode() As Dictionary(Of VeltaNoLocation, VeltaNoLocation)
        'return the list of new locatiions at the parent system
        Dim ReturnDictionary As New Dictionary(Of VeltaNoLocation, VeltaNoLocation)
        Dim ChidrenLocationsCollection As New VeltaNoDictionary 'both locations in root object and locations in this grouping 
        'first istantionate all non existing locations:
        For Each CurrentWorkObject As VeltaNoWorkObject In CType(Me, VeltaNoObject).RootObject.ChildrenWorkObjects.List
            ' Root locations are indexed by name, and for duplicate names only the first one found
            ' is kept.
            Dim CurrentLocation As VeltaNoLocation = TryCast(CurrentWorkObject, VeltaNoLocation)
            If CurrentLocation IsNot Nothing Then
                If Not ChidrenLocationsCollection.ContainsKey(CurrentLocation.Name) Then
                    ChidrenLocationsCollection.Add(CurrentLocation, CurrentLocation.Name)
                End If
            End If
        Next

        ' Runs backward over the grouping's children, but nothing is removed here; the order only
        ' decides which map entry is added first.
        For Index As Integer = ChildrenWorkObjects.Count - 1 To 0 Step -1
            Dim CurrentLocation As VeltaNoLocation = TryCast(ChildrenWorkObjects.List.Item(Index), VeltaNoLocation)
            If CurrentLocation IsNot Nothing Then
                'change location into target system:
                If Not ChidrenLocationsCollection.ContainsKey(CurrentLocation.Name) Then
                    ' The new location is created in the root object and takes the grouping
                    ' location's name, so a second location with the same name maps to it as well.
                    Dim NewLocation As VeltaNoLocation = TryCast(VeltaNoWorkObject.CreateNewWorkObject(CType(Me, VeltaNoObject).RootObject, "Location", Nothing, False), VeltaNoLocation)
                    NewLocation.Name = CurrentLocation.Name
                    ChidrenLocationsCollection.Add(NewLocation, NewLocation.Name)
                End If
                If Not ReturnDictionary.ContainsKey(CurrentLocation) Then
                    ' Each source location is mapped once, to whichever root location holds its
                    ' name.
                    ReturnDictionary.Add(CurrentLocation, CType(ChidrenLocationsCollection(CurrentLocation.Name, -1), VeltaNoLocation))
                End If
            End If
        Next
        'the easiest is to cut and paste terminal strips
        'in a destination location

        Session.ClipBoard.Clear()
        ' The clipboard is cleared once, before any strip of any location is cut.
        For Each CurrentItem As KeyValuePair(Of VeltaNoLocation, VeltaNoLocation) In ReturnDictionary
            Dim SourceLocation As VeltaNoLocation = CurrentItem.Key
            Dim DestinationLocation As VeltaNoLocation = CurrentItem.Value
            For Index As Integer = SourceLocation.ChildrenTerminalStrips.Count - 1 To 0 Step -1
                Dim SourceTerminalStrip As VeltaNoTerminalStrip = TryCast(SourceLocation.ChildrenTerminalStrips.List.Item(Index), VeltaNoTerminalStrip)
                If SourceTerminalStrip IsNot Nothing Then
                    ' A strip that merged into one at the destination is not cut.
                    If Not SourceTerminalStrip.MergeWithExistingTermialStrip(DestinationLocation) Then
                        SourceTerminalStrip.Cut(False, True, False)
                    End If
                End If
            Next
            ' Pastes the cut strips into the destination location.
            DestinationLocation.Paste(False, False, True, Nothing)
        Next
        Return ReturnDictionary
    End Function


    ''' <summary>
    ''' Clones this grouping into a sheet or another grouping at CurrentPosition, links the clone to
    ''' the current parent system and deletes the original, whose work objects are kept. Returns the
    ''' cloned objects, or Nothing after a message when the target is of another kind, or when
    ''' cloning produced no grouping.
    ''' </summary>
    Public Overrides Function ImplementOnGraphicalObject(ByVal GraphcalObjectToImplementInto As VeltaNoGraphicalObject, ByVal CurrentPosition As Point) As List(Of VeltaNoObject)
        Dim DestinationSheet As VeltaNoSheet = TryCast(GraphcalObjectToImplementInto, VeltaNoSheet)
        Dim DestinationGrouping As VeltaNoGraphicalGrouping = TryCast(GraphcalObjectToImplementInto, VeltaNoGraphicalGrouping)
        ' Sheets and groupings are the only targets accepted.
        If DestinationSheet Is Nothing AndAlso DestinationGrouping Is Nothing Then
            VeltaNoGlobalStuff.Session.ShowMessage("Graphical groupings can only be implemented within a sheet or another graphical grouping.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End If

        ' Each path out of the method below resets this flag before returning.
        IsImplementing = True
        Dim CurrentSystem As VeltaNoSystem = ParentSystem
        Dim NewObject As List(Of VeltaNoObject) = Nothing
        Dim SourceList As New List(Of VeltaNoObject) From {Me}
        Dim NewCloningDictionary As New VeltaNoCloningDictionary
        ' The copy process clones this grouping into the target; the first cloned object is
        ' expected to be the grouping.
        Dim CloningObject As New VeltaNoCopyThreadingProcess(GraphcalObjectToImplementInto, SourceList, NewCloningDictionary, True, True)
        NewObject = CloningObject.ClonedObjects
        'we know the immplemented object is an uniquue ObjectWithLinkedGraphicalObjects
        If NewObject Is Nothing OrElse NewObject.Count = 0 Then
            IsImplementing = False
            Return Nothing
        End If

        ' Anything other than a grouping first in the list aborts the implementation.
        Dim ImplementedObject As VeltaNoGraphicalGrouping = TryCast(NewObject(0), VeltaNoGraphicalGrouping)
        If ImplementedObject Is Nothing Then
            IsImplementing = False
            Return Nothing
        End If

        'VERY IMPORTANT: : 
        ImplementedObject._SystemOwner = CurrentSystem
        ' The system owner is set before the clone is attached, so any code run by attaching it
        ' already sees the owning system.
        GraphcalObjectToImplementInto.AddClonedObjectAsChild(ImplementedObject, Nothing, Nothing, True)
        ImplementedObject.SetPosition(CurrentPosition, False)
        ' The clone is linked to the system by a "GroupedIn" link as well as through _SystemOwner.
        ImplementedObject.LinkWith(CurrentSystem, "GroupedIn", Nothing, True)
        'delete the original object, keep all workobjects:
        DeleteObject(True, True, False, False)
        IsImplementing = False
        Return NewObject
    End Function


    ''' <summary>
    ''' Moves one object into this grouping by copying it, pasting the copy here with a relative
    ''' position that keeps it in place, and deleting the original. If the paste yields no graphical
    ''' object, the method stops and the original is left where it was.
    ''' </summary>
    Public Sub AddSubObject(ByVal SubObject As VeltaNoGraphicalObject, ByVal ContextGraphicalElement As VeltaNoGraphicalElement)
        SubObject.ResetCashedValues(True)
        ' The offset is the object's relative position minus the grouping's position in
        ' ContextGraphicalElement: an object at (500,400) and a grouping at (200,100) give
        ' (300,300).
        Dim DeltaX As Integer = SubObject.Position.RelativeX(1, False) - CType(Me, VeltaNoGraphicalObject)(ContextGraphicalElement, False, True, 0).X
        Dim DeltaY As Integer = SubObject.Position.RelativeY(1, False) - CType(Me, VeltaNoGraphicalObject)(ContextGraphicalElement, False, True, 0).Y

        'If a free dimension line has no sourec and destinaiton connector points, it must be converted to a 
        'Workblock object so that when cut and paste, the format of the FreeDimension line can be maitnained (because the object type in the library is Workblock!)
        Dim ConvertToWorkBlock As VeltaNoWorkBlock = TryCast(SubObject, VeltaNoWorkBlock)
        ' Work blocks are copied through CopyForGroupingCreation; every other object is copied as
        ' a work object with the clipboard list cleared.
        If ConvertToWorkBlock IsNot Nothing Then
            ConvertToWorkBlock.CopyForGroupingCreation()
        Else
            CType(SubObject, VeltaNoWorkObject).Copy(True, False)
        End If
        ' Only the first pasted object gets its position fixed.
        Dim PastedObjects As List(Of VeltaNoObject) = Paste(True, False, False, Nothing)
        If PastedObjects Is Nothing OrElse PastedObjects.Count = 0 Then Exit Sub
        Dim NewGraphicalObject As VeltaNoGraphicalObject = TryCast(PastedObjects.Item(0), VeltaNoGraphicalObject)
        If NewGraphicalObject Is Nothing Then Exit Sub
        NewGraphicalObject.Position.RelativeX(1, False) = DeltaX
        NewGraphicalObject.Position.RelativeY(1, False) = DeltaY
        ' The original is removed only after the copy has been pasted and positioned.
        SubObject.DeleteObject(False, True, False, False)
        Session.RefreshUIsSelectedObjects()

    End Sub

    ''' <summary>
    ''' Unless the delete comes from a cut, nested groupings, work blocks and connections inside are
    ''' deleted first, each list walked backward because deletion removes items from it. The base
    ''' delete then runs without a confirmation prompt, and the root object's caches are reset with
    ''' their children.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        ' On a cut the children have already left, or will be pasted elsewhere, so they are not
        ' deleted.
        If Not DeleteFromCutOperation Then
            For Index As Integer = ChildrenGraphicalObjects.Count - 1 To 0 Step -1
                Dim LocGrouping As VeltaNoGraphicalGrouping = TryCast(ChildrenGraphicalObjects.List.Item(Index), VeltaNoGraphicalGrouping)
                If LocGrouping IsNot Nothing Then
                    LocGrouping.DeleteObject(RaiseRefresh, True, False, False)
                End If
            Next


            For Index As Integer = ChildrenWorkBlocks.Count - 1 To 0 Step -1
                Dim CurrentWorkBlock As VeltaNoWorkBlock
                CurrentWorkBlock = CType(ChildrenWorkBlocks.List.Item(Index), VeltaNoWorkBlock)
                CurrentWorkBlock.DeleteObject(RaiseRefresh, False, OverrideSystemObject, DeleteFromCutOperation)
            Next

            For Index As Integer = ChildrenConnections.Count - 1 To 0 Step -1
                Dim CurrentConnection As VeltaNoConnection = CType(ChildrenConnections.List.Item(Index), VeltaNoConnection)
                CurrentConnection.DeleteObject(RaiseRefresh, False, OverrideSystemObject, DeleteFromCutOperation)
            Next
        End If
        ' ConfirmationMessage is always passed as False to the base class, whatever the caller
        ' asked for.
        MyBase.DeleteObject(RaiseRefresh, False, OverrideSystemObject, DeleteFromCutOperation)
        ' The root object's cached values include this grouping's area, so they are reset after
        ' the delete.
        If CType(Me, VeltaNoObject).RootObject IsNot Nothing Then
            CType(Me, VeltaNoObject).RootObject.ResetCashedValues(True)
        End If
    End Sub


    ''' <summary>
    ''' Subtracts SourcePosition from the relative position of every graphical object in the list;
    ''' other objects are ignored. With SourcePosition (-300,-200), a child at (10,20) moves to
    ''' (310,220).
    ''' </summary>
    Private Sub SetSubObjectsPosition(ByVal SubObjects As List(Of VeltaNoObject), ByVal SourcePosition As Point)
        'copy the complete grouping inside the parent system
        For Each CurrentObject As VeltaNoObject In SubObjects
            Dim RefreshedClonedObject As VeltaNoGraphicalObject = TryCast(CurrentObject, VeltaNoGraphicalObject)
            If RefreshedClonedObject IsNot Nothing Then
                ' The object's RefreshObject is what gets moved; when it is not a graphical object
                ' the entry is skipped.
                RefreshedClonedObject = TryCast(RefreshedClonedObject.RefreshObject, VeltaNoGraphicalObject)
                If RefreshedClonedObject IsNot Nothing Then
                    'cloned object space position:
                    RefreshedClonedObject.ResetCashedValues(True)
                    ' Cached values are reset first so the position is read fresh.
                    Dim LocDeltaX As Integer = RefreshedClonedObject.Position.RelativeX(1, False) - SourcePosition.X
                    Dim LocDeltaY As Integer = RefreshedClonedObject.Position.RelativeY(1, False) - SourcePosition.Y
                    RefreshedClonedObject.Position.RelativeX(1, False) = LocDeltaX
                    RefreshedClonedObject.Position.RelativeY(1, False) = LocDeltaY

                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears the work ID of every child work object whose ID is not frozen, so the IDs can be
    ''' given out again; frozen IDs are kept.
    ''' </summary>
    Private Sub ResetSubWorkObjectsID()
        'when transfering the graphical object is a new system, all ID must be reset
        For Each CurrentWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            'do not change the ID of already pasted objects:
            If CurrentWorkObject.WorkIDProperty IsNot Nothing AndAlso Not CurrentWorkObject.WorkIDFrozen Then
                ' Setting the ID to an empty string is what clears it.
                CurrentWorkObject.WorkIDProperty.SetValue(CurrentWorkObject, "", True, False)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Format painting onto a grouping is ignored.
    ''' </summary>
    Public Overrides Sub FormatPainterPaste(ByVal SourceGraphicalObject As VeltaNoGraphicalObject)
        'do not allow painting for grouping:
    End Sub

    ''' <summary>
    ''' Overridden as a no-op because a grouping has no linked work block.
    ''' </summary>
    Public Overrides Sub DeleteLinkedWorkBlocks(Optional ByVal RaiseRefresh As Boolean = True)
        'does nothing, a graphical grouping does nto have a workblock.
    End Sub


    ''' <summary>
    ''' Rebuilds locations for the clones made in AddSubObjects. A copied location maps to its own
    ''' clone. For any other copied work object, its top-most location that was not copied gets a
    ''' new location with the same name inside this grouping. Each clone is then located in its
    ''' source's mapped location. Returns the source-to-destination map, which MapTerminalStrips
    ''' uses.
    ''' </summary>
    Private Function MapLocations(ByVal ExtendedObjectsToAdd As List(Of VeltaNoObject), ByVal MappedCopiedObjects As VeltaNoCloningDictionary) As Dictionary(Of VeltaNoLocation, VeltaNoLocation)
        Dim ReturnValue As New Dictionary(Of VeltaNoLocation, VeltaNoLocation)
        If MappedCopiedObjects Is Nothing Then
            Return ReturnValue
        End If
        Dim NewLocationsCollection As New VeltaNoDictionary
        'first into all new objects and fin cross refence to new locations:
        For Index As Integer = ExtendedObjectsToAdd.Count - 1 To 0 Step -1
            ' An object that is a location is handled as a location only, because the first true
            ' case wins in Select Case True.
            Dim LocWorkObject As VeltaNoWorkObject = TryCast(ExtendedObjectsToAdd.Item(Index), VeltaNoWorkObject)
            Dim LocLocation As VeltaNoLocation = TryCast(ExtendedObjectsToAdd.Item(Index), VeltaNoLocation)
            Select Case True
                Case LocLocation IsNot Nothing
                    Dim NewLocation As VeltaNoLocation = TryCast(MappedCopiedObjects.ItemByObject(LocLocation), VeltaNoLocation)
                    If NewLocation IsNot Nothing Then 'it should never be Nothing
                        If Not ReturnValue.ContainsKey(LocLocation) Then
                            'may be n ot set if the terminla strip was orphan so we have it twice
                            ReturnValue.Add(LocLocation, NewLocation)
                        End If
                    End If


                Case LocWorkObject IsNot Nothing
                    NewLocationsCollection.Add(LocWorkObject.TopMostLocation, "")

            End Select
        Next
        ' Each location gets at most one new location, since locations already in the map are
        ' skipped.
        For Each CurrentLocation As VeltaNoLocation In NewLocationsCollection.List
            If ReturnValue.ContainsKey(CurrentLocation) Then Continue For
            ' New locations are created under this grouping, not the root object, so the clones
            ' stay inside it.
            Dim NewLocation As VeltaNoLocation = CType(VeltaNoWorkObject.CreateNewWorkObject(Me, "Location", Nothing, False), VeltaNoLocation)
            'keep the same ID:
            NewLocation.Name = CurrentLocation.Name
            ReturnValue.Add(CurrentLocation, NewLocation)
        Next
        'check all the work objects in the new created objects: the locations should be relocated:
        'check all decendant:
        For Index2 As Integer = 0 To ExtendedObjectsToAdd.Count - 1
            ' Each copied work object whose top-most location is in the map has its clone located
            ' in the destination location.
            Dim CurrentWorkObject As VeltaNoWorkObject = TryCast(ExtendedObjectsToAdd.Item(Index2), VeltaNoWorkObject)
            If CurrentWorkObject IsNot Nothing AndAlso CurrentWorkObject.TopMostLocation IsNot Nothing AndAlso ReturnValue.ContainsKey(CurrentWorkObject.TopMostLocation) Then
                Dim DestinationLocation As VeltaNoLocation = ReturnValue.Item(CurrentWorkObject.TopMostLocation)
                If DestinationLocation IsNot Nothing Then
                    Dim NewWorkObject As VeltaNoWorkObject = TryCast(MappedCopiedObjects.ItemByObject(CurrentWorkObject), VeltaNoWorkObject)
                    If NewWorkObject IsNot Nothing Then
                        NewWorkObject.Locate(DestinationLocation)
                    End If
                End If
            End If
        Next
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Does for connectors what MapLocations does for locations. Copied connectors map to their
    ''' clones, missing parent connectors of copied pins are copied into this grouping with the same
    ''' work ID, and each pin clone is assigned to its mapped connector at the pin index its source
    ''' had.
    ''' </summary>
    Private Function MapConnectors(ByVal ExtendedObjectsToAdd As List(Of VeltaNoObject), ByVal MappedCopiedObjects As VeltaNoCloningDictionary) As Dictionary(Of VeltaNoConnector, VeltaNoConnector)
        Dim ReturnValue As New Dictionary(Of VeltaNoConnector, VeltaNoConnector)
        If ExtendedObjectsToAdd Is Nothing Then Return ReturnValue
        If MappedCopiedObjects Is Nothing Then Return ReturnValue
        Dim NewConnectorsCollection As New VeltaNoDictionary
        'first into all new objects and fin cross refence to new connectors:
        For Index As Integer = 0 To ExtendedObjectsToAdd.Count - 1
            ' An object that is a connector is handled as a connector only; the first true case
            ' wins.
            Dim LocWorkObject As VeltaNoConnectorPin = TryCast(ExtendedObjectsToAdd.Item(Index), VeltaNoConnectorPin)
            Dim LocConnector As VeltaNoConnector = TryCast(ExtendedObjectsToAdd.Item(Index), VeltaNoConnector)
            Select Case True
                Case LocConnector IsNot Nothing
                    Dim NewConector As VeltaNoConnector = TryCast(MappedCopiedObjects.ItemByObject(LocConnector), VeltaNoConnector)
                    If NewConector IsNot Nothing Then 'it should never be Nothing
                        If Not ReturnValue.ContainsKey(LocConnector) Then
                            ReturnValue.Add(LocConnector, NewConector)
                        End If
                    End If


                Case LocWorkObject IsNot Nothing
                    NewConnectorsCollection.Add(LocWorkObject.ParentConnector, "")

            End Select
        Next
        ' Each missing connector is copied and pasted on its own, the clipboard cleared each time,
        ' so the first pasted object is that connector.
        For Each CurrentConnector As VeltaNoConnector In NewConnectorsCollection.List
            If ReturnValue.ContainsKey(CurrentConnector) Then Continue For
            Session.ClipBoard.Clear()
            CType(CurrentConnector, VeltaNoWorkObject).Copy(False, True)
            Dim CopiedObjects As List(Of VeltaNoObject) = Paste(False, False, True, Nothing)
            'cerated only one connector
            If CopiedObjects IsNot Nothing AndAlso CopiedObjects.Count > 0 Then
                Dim NewConnector As VeltaNoConnector = TryCast(CopiedObjects.Item(0), VeltaNoConnector)
                If NewConnector IsNot Nothing Then
                    'connector got the same ID:
                    If NewConnector.WorkIDProperty IsNot Nothing AndAlso CurrentConnector.WorkIDProperty IsNot Nothing Then
                        ' The copy takes the source connector's work ID so it keeps the same
                        ' identity in the grouping.
                        NewConnector.WorkIDProperty.SetValue(NewConnector, CurrentConnector.WorkIDProperty.GetValue(CurrentConnector, True), True, False)

                    End If
                    ReturnValue.Add(CurrentConnector, NewConnector)
                End If
            End If
        Next
        'check all the connector pins in the new created objects: they should be reassigned:
        For Index As Integer = 0 To ExtendedObjectsToAdd.Count - 1
            Dim CurrentWorkObject As VeltaNoConnectorPin = TryCast(ExtendedObjectsToAdd.Item(Index), VeltaNoConnectorPin)
            If CurrentWorkObject IsNot Nothing AndAlso CurrentWorkObject.ParentConnector IsNot Nothing AndAlso ReturnValue.ContainsKey(CurrentWorkObject.ParentConnector) Then
                Dim DestinationConnector As VeltaNoConnector = ReturnValue.Item(CurrentWorkObject.ParentConnector)
                If DestinationConnector IsNot Nothing Then
                    Dim NewConnectorPin As VeltaNoConnectorPin = TryCast(MappedCopiedObjects.ItemByObject(CurrentWorkObject), VeltaNoConnectorPin)
                    If NewConnectorPin IsNot Nothing Then
                        ' The pin keeps the index it had on its source connector.
                        Dim ConnectorPinIndex As Integer = CurrentWorkObject.PinIndex(-1)
                        DestinationConnector.AssignConnectorPin(NewConnectorPin, ConnectorPinIndex)
                    End If
                End If
            End If
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Does for terminal strips what MapConnectors does for connectors. A missing strip is created
    ''' inside the location mapped from its top-most location and takes the source strip's work ID.
    ''' Each terminal clone is then cut and pasted into its mapped strip. Strips whose location was
    ''' not mapped are not created, and their terminals are left where they were pasted.
    ''' </summary>
    Private Function MapTerminalStrips(ByVal ExtendedObjectsToAdd As List(Of VeltaNoObject), ByVal MappedCopiedObjects As VeltaNoCloningDictionary, ByVal MappedLocations As Dictionary(Of VeltaNoLocation, VeltaNoLocation)) As Dictionary(Of VeltaNoTerminalStrip, VeltaNoTerminalStrip)
        Dim ReturnValue As New Dictionary(Of VeltaNoTerminalStrip, VeltaNoTerminalStrip)
        If ExtendedObjectsToAdd Is Nothing Then Return ReturnValue
        If MappedCopiedObjects Is Nothing Then Return ReturnValue
        If MappedLocations Is Nothing Then Return ReturnValue
        Dim NewTerminalStripsCollection As New VeltaNoDictionary
        'first into all new objects and fin cross refence to new terminal strips:
        For Index As Integer = 0 To ExtendedObjectsToAdd.Count - 1
            Dim LocWorkObject As VeltaNoTerminal = TryCast(ExtendedObjectsToAdd.Item(Index), VeltaNoTerminal)
            Dim LocTerminalStrip As VeltaNoTerminalStrip = TryCast(ExtendedObjectsToAdd.Item(Index), VeltaNoTerminalStrip)
            Select Case True
                Case LocTerminalStrip IsNot Nothing
                    Dim NewTerminalStrip As VeltaNoTerminalStrip = TryCast(MappedCopiedObjects.ItemByObject(LocTerminalStrip), VeltaNoTerminalStrip)
                    If NewTerminalStrip IsNot Nothing Then 'it should never be Nothing
                        If Not ReturnValue.ContainsKey(LocTerminalStrip) Then
                            ReturnValue.Add(LocTerminalStrip, NewTerminalStrip)
                        End If
                    End If


                Case LocWorkObject IsNot Nothing
                    NewTerminalStripsCollection.Add(LocWorkObject.ParentTerminalStrip, "")

            End Select
        Next
        ' MappedLocations must already hold the strip's top-most location, so this runs after
        ' MapLocations.
        For Each CurrentTerminalStrip As VeltaNoTerminalStrip In NewTerminalStripsCollection.List
            If ReturnValue.ContainsKey(CurrentTerminalStrip) Then Continue For
            If MappedLocations.ContainsKey(CurrentTerminalStrip.TopMostLocation) Then
                Dim DestinationworkObject As VeltaNoLocation = MappedLocations.Item(CurrentTerminalStrip.TopMostLocation)
                'Locations are not automatically copied, only terminals are copied after the location is instanciated
                Dim NewTerminalStrip As VeltaNoTerminalStrip = CType(VeltaNoWorkObject.CreateNewWorkObject(DestinationworkObject, "Terminal strip", Nothing, False), VeltaNoTerminalStrip)
                'terminal got the same ID:
                If NewTerminalStrip.WorkIDProperty IsNot Nothing AndAlso CurrentTerminalStrip.WorkIDProperty IsNot Nothing Then
                    ' Copies the work ID only when both strips have a work ID property.
                    NewTerminalStrip.WorkIDProperty.SetValue(NewTerminalStrip, CurrentTerminalStrip.WorkIDProperty.GetValue(CurrentTerminalStrip, True), True, False)
                End If

                ReturnValue.Add(CurrentTerminalStrip, NewTerminalStrip)
            End If
        Next


        'check all the terminals in the new created objects: they should be moved to the new terminal strips:
        For Index As Integer = 0 To ExtendedObjectsToAdd.Count - 1
            ' Terminals are moved one by one, each cut and pasted straight into its destination
            ' strip.
            Dim CurrentTerminal As VeltaNoTerminal = TryCast(ExtendedObjectsToAdd.Item(Index), VeltaNoTerminal)
            If CurrentTerminal IsNot Nothing AndAlso CurrentTerminal.ParentTerminalStrip IsNot Nothing AndAlso
                ReturnValue.ContainsKey(CurrentTerminal.ParentTerminalStrip) Then
                Dim DestinationTerminalStrip As VeltaNoTerminalStrip = ReturnValue.Item(CurrentTerminal.ParentTerminalStrip)
                If DestinationTerminalStrip IsNot Nothing Then
                    Dim NewTerminal As VeltaNoTerminal = TryCast(MappedCopiedObjects.ItemByObject(CurrentTerminal), VeltaNoTerminal)
                    If NewTerminal IsNot Nothing Then
                        NewTerminal.Cut(True, False, False)
                        DestinationTerminalStrip.Paste(False, False, True, Nothing)

                    End If
                End If
            End If
        Next

        Return ReturnValue
    End Function

    ''' <summary>
    ''' After the base data, writes the owning system's ID, or an empty string when there is none;
    ''' LoadFromStream reads it back at the same position.
    ''' </summary>
    Public Overrides Function SaveToFile(ByRef Writer As System.IO.BinaryWriter) As Boolean
        Dim ReturnValue As Boolean = MyBase.SaveToFile(Writer)
        If _SystemOwner IsNot Nothing Then
            _SystemOwnerID = _SystemOwner.ID
        Else
            _SystemOwnerID = ""
        End If

        ' The string is always written, so every saved grouping carries this field.
        Writer.Write(_SystemOwnerID)
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Reads the owning system's ID after the base data, but only for file versions above 6; older
    ''' files leave the ID as it was.
    ''' </summary>
    Public Overrides Function LoadFromStream(ByVal FileVersion As Integer, ByRef Reader As BinaryReader, ByVal CurrentInstanceID As String) As VeltaNoIO.VeltaNoLoadedObjectStatuses
        Dim ReturnValue As VeltaNoIO.VeltaNoLoadedObjectStatuses = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)
        'read the object ID of the system owner
        If FileVersion > 6 Then
            ' Only the ID is read here; ProcessReferencesAfterLoad turns it into an object once
            ' all objects are loaded.
            _SystemOwnerID = Reader.ReadString
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' After the base references are resolved, looks up the saved ID among the loaded objects to
    ''' restore _SystemOwner, leaving it Nothing when the ID is not found, then clears the ID.
    ''' </summary>
    Public Overrides Function ProcessReferencesAfterLoad(ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary, ByVal ParentObject As VeltaNoObject, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing) As Boolean
        If Not MyBase.ProcessReferencesAfterLoad(LoadedVeltaNoBaseObjects, ParentObject, CurrentEnvironment) Then Return False
        'find the system owner object
        If LoadedVeltaNoBaseObjects.ContainsKey(_SystemOwnerID) Then
            ' The ID must be in the loaded set; an owner outside it is not restored.
            _SystemOwner = CType(LoadedVeltaNoBaseObjects(_SystemOwnerID, -1), VeltaNoSystem)
        Else
            _SystemOwner = Nothing
        End If

        'dispose the ID string (After the load) so that it is not resaved in the new file 
        _SystemOwnerID = Nothing

        Return True
    End Function

    ''' <summary>
    ''' When a grouping is copied together with its owning system, points _SystemOwner at the copy
    ''' of that system; otherwise the reference taken from the source is left unchanged.
    ''' </summary>
    Public Overrides Function ProcessReferencesAfterReadBasicValues(ByVal ParentLogicalPath As VeltaNoDictionary, ByVal SourceObject As VeltaNoBaseObject, ByVal CopiedSourceObject As VeltaNoObject, ByVal CopiedObjectsCollection As VeltaNoCloningDictionary, ByVal ExternalObjectsCollection As VeltaNoDictionary, ByVal WithOptions As Boolean) As Boolean
        If Not MyBase.ProcessReferencesAfterReadBasicValues(ParentLogicalPath, SourceObject, CopiedSourceObject, CopiedObjectsCollection, ExternalObjectsCollection, WithOptions) Then
            Return False
        End If

        Dim LocSourceObject As VeltaNoGraphicalGrouping = CType(SourceObject, VeltaNoGraphicalGrouping)
        'load refernce to system owner:
        If _SystemOwner IsNot Nothing Then
            ' The lookup uses the source grouping's owner, which is the key in the cloning map.
            If CopiedObjectsCollection.ContainsKeyAsObject(LocSourceObject._SystemOwner) Then
                _SystemOwner = CType(CopiedObjectsCollection.ItemByObject(LocSourceObject._SystemOwner), VeltaNoSystem)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds one entry after the base snapshot: the ID string when saving or copying, and otherwise
    ''' the system object itself.
    ''' </summary>
    Public Overrides Function MakeObjectSnapShot(Optional ByVal ObjectSnapShot As VeltaNoSnapShot = Nothing, Optional ByVal ForSaveOrCopy As Boolean = False, Optional ByVal VeltaNoMagic As Boolean = False) As VeltaNoSnapShot
        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, VeltaNoMagic)
        Dim LocSystemOwner As VeltaNoSystem
        ' The ID string is current only after SaveToFile or LoadFromStream has set it.
        If ForSaveOrCopy Then
            ObjectSnapShot.Add(_SystemOwnerID)
        Else
            LocSystemOwner = _SystemOwner
            ObjectSnapShot.Add(LocSystemOwner)
        End If
        Return ObjectSnapShot
    End Function

    ''' <summary>
    ''' Reads the single entry MakeObjectSnapShot added after the base data.
    ''' </summary>
    Public Overrides Function ReadObjectSnapShot(ByVal ObjectSnapShot As VeltaNoSnapShot, ByVal VeltaNoMagic As Boolean, Optional ByVal ForLoadOrCopy As Boolean = False, Optional ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, Optional ByVal ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot
        Dim ReturnValue As VeltaNoSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)
        ' TryCast leaves _SystemOwner Nothing whenever the entry read is not a system.
        _SystemOwner = TryCast(ObjectSnapShot.ReadItem, VeltaNoSystem)

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Copies the source grouping's system owner reference after the base values; the source must
    ''' be a grouping or the CType fails.
    ''' </summary>
    Public Overrides Function ReadBasicValuesFromObject(ByVal SourceObject As VeltaNoBaseObject) As Boolean
        Dim ReturnValue As Boolean = MyBase.ReadBasicValuesFromObject(SourceObject)
        If Not ReturnValue Then Return False
        Dim LocSourceObject As VeltaNoGraphicalGrouping = CType(SourceObject, VeltaNoGraphicalGrouping)
        _SystemOwner = LocSourceObject._SystemOwner
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Copies the grouping and then every child work object, each with ForceCTRLPressed True so
    ''' they join the same clipboard batch and are pasted with the grouping.
    ''' </summary>
    Public Overrides Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)
        ' The clipboard is cleared only when clearing was requested and Ctrl is not being forced,
        ' so a forced copy adds to what is already there.
        If Not ForceCTRLPressed AndAlso ClearCopiedObjectList Then
            Session.ClipBoard.Clear()
        End If
        MyBase.Copy(ClearCopiedObjectList, ForceCTRLPressed)
        'forces the copy of all workobject with the new object in the clipboard. Even is not pressing the CTRL key and cick an object to select it.
        'this because labels and other generated objects an attached to another object and must be copied with it.
        For Each CurrentWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            CurrentWorkObject.Copy(False, True)
        Next
    End Sub

    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        Return DisplayedLabel(False)
    End Function


    ''' <summary>
    ''' Answers the "SYSTEMOWNER" query with the parent system and passes every other query to the
    ''' base class.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ChildList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            ' Select Case compares strings exactly, so the query must already be upper case to
            ' match.
            Case "SystemOwner".ToUpper
                QueryResult.ResultList = GetSystemOwner()

            Case Else
                'any query string: = object class: return all object from the ObjectOwner of this object:
                Return MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select

        Return QueryResult
    End Function

    ''' <summary>
    ''' Returns a list holding the parent system found through folders, or an empty list when there
    ''' is none; the stored _SystemOwner is not consulted.
    ''' </summary>
    Private Function GetSystemOwner() As List(Of VeltaNoObject)
        Dim ChildList As New List(Of VeltaNoObject)
        If ParentSystem IsNot Nothing Then
            ChildList.Add(ParentSystem)
        End If
        Return ChildList
    End Function

    ''' <summary>
    ''' General renumbering gives a grouping nothing and returns an empty string.
    ''' </summary>
    Public Overrides Function Renumber(Optional ByVal ReferenceObject As VeltaNoWorkObject = Nothing, Optional ByVal CurrentNumberingFormat As ElviNo.VeltaNoNumberingFormat = Nothing) As String
        Return ""
    End Function


    ''' <summary>
    ''' Runs the base numbering that the Renumber override blocks; the constructors call it once the
    ''' grouping is built.
    ''' </summary>
    Public Function RenumberForGrouping(Optional ByVal ReferenceObject As VeltaNoWorkObject = Nothing, Optional ByVal CurrentNumberingFormat As ElviNo.VeltaNoNumberingFormat = Nothing) As String
        'ReferenceObject: = system owner if the same class or the child graphical grouping. 
        Return MyBase.Renumber(ReferenceObject, CurrentNumberingFormat)
    End Function

    ''' <summary>
    ''' Gathers configuration tools from this grouping upward into ConfigurationToolsFoundSoFar. The
    ''' grouping's own child tools come first; then, when the system owner has tools, the search
    ''' continues from that system alone; otherwise each composition link parent adds its own.
    ''' </summary>
    Public Overrides Function GetHigherLevelConfigurationTools(Optional ByVal ConfigurationToolsFoundSoFar As VeltaNoDictionary = Nothing, Optional TopMostClonedObject As VeltaNoObject = Nothing) As VeltaNoDictionary
        If ConfigurationToolsFoundSoFar Is Nothing Then
            ConfigurationToolsFoundSoFar = New VeltaNoDictionary
        End If
        ' A grouping without parents is the root and adds nothing.
        If Me._Parents.Count = 0 Then 'in this case we are at the root
            Return ConfigurationToolsFoundSoFar
        End If
        If ChildConfigurationTools IsNot Nothing Then
            ConfigurationToolsFoundSoFar.Add(ChildConfigurationTools, "")
        End If
        ' The system owner takes priority over the composition parents, which are skipped when it
        ' has tools.
        If SystemOwner IsNot Nothing AndAlso CType(SystemOwner, VeltaNoObject).ConfigurationTools(Nothing, False) IsNot Nothing Then
            Return CType(SystemOwner, VeltaNoObject).GetHigherLevelConfigurationTools(ConfigurationToolsFoundSoFar, TopMostClonedObject)
        End If
        For Each CurrentCompositionLink As VeltaNoCompositionLink In _Parents.List
            ConfigurationToolsFoundSoFar = CurrentCompositionLink.GetHigherLevelConfigurationTools(ConfigurationToolsFoundSoFar, TopMostClonedObject)
        Next
        Return ConfigurationToolsFoundSoFar
    End Function

    ''' <summary>
    ''' True whenever the grouping has a system owner, whatever NewParentObject is.
    ''' </summary>
    Public Overrides Function WillObjectShareSameParentSystemAfterCopy(ByVal NewParentObject As VeltaNoBaseObject) As Boolean
        'used for implementation: if the system share the same parent system, it permits that the system owner for the newly created object will be then the parent system
        If SystemOwner Is Nothing = True Then
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Before the base move, stretches the connections attached to the grouping's connection
    ''' points, then updates the top-level object's connections. All connections in the grouping are
    ''' added to a copy of the moved set so stretching treats them as moving with it. Stretching is
    ''' skipped during a copy and right after a thumbnail insert.
    ''' </summary>
    Public Overrides Sub Move(ByVal Context As VeltaNoDictionary, ByVal InputRelativeDelta As Point, ByVal ZoomRatio As Single, ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, Optional ByVal ParentMove As Boolean = False, Optional ByVal MustRaiserefresh As Boolean = True)
        'execute the STRETCH command for all connection points in this object
        Dim NewMovedObjects As New VeltaNoDictionary(MovedObjects)
        'not moved object considered for strech: all connection object that should normally move as they are part of the grouping or its subgrouping but they stay because they are hierachically connected to a non moving connectionpoint.
        'the strech should apply to these objects to obey the pulling strength rule:
        'if we stretch a connection correctly it recalculpath for the next pasted connection so we add all connection into the non moying parts:
        For Each CurrentConnection As VeltaNoConnection In GetAllConnections(Nothing).List
            ' The added connections go into a copy; the base Move still receives the caller's
            ' MovedObjects.
            NewMovedObjects.Add(CurrentConnection, "")
        Next

        ' Stretching during a copy or a thumbnail insert would hold back the connections inside
        ' the pasted content.
        If Not VeltaNoGraphicalObject.CopyInProcess Then
            If Not TopLevelParentGraphicalObject.MoveAfterThumbnailInsert Then
                'when pasting a new thumbnail, the move() is called to determine the new position. if whe VeltaNo is in stretch mode, then
                'the move of connection inside th thumbnails is choked==> we must avoid this happening:
                For Each CurrentSubConnectionPoint As VeltaNoConnectionPoint In AllSubConnectionPoints.List
                    ' Connection points that are the grouping's own position are not stretched
                    ' from.
                    If Not CurrentSubConnectionPoint.IsPosition(Me) Then
                        For Each CurrentPair As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In CurrentSubConnectionPoint.GetConnectedConnections(True)
                            Dim SrcConnection As VeltaNoConnection = CurrentPair.Value
                            Dim SourceConnectionPoint As VeltaNoConnectionPoint = CurrentPair.Key
                            'Stretch connection:
                            SrcConnection.StretchIfRequired(Context, NewMovedObjects, SourceConnectionPoint, InputRelativeDelta)
                        Next
                    End If
                Next
            End If

        End If
        ' The base move runs after the stretches have been computed.
        MyBase.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)
        ' Connections are updated at once only when no user action is in progress or there is no
        ' active UI.
        If Session.ActiveUI Is Nothing OrElse Not Session.ActiveUI.UserActionInProcess Then
            TopLevelParentGraphicalObject.UpdateConnections()
        End If

    End Sub


    ''' <summary>
    ''' Collects the connection points of all children, going down through nested groupings and
    ''' asking any other child that carries connection points for its own. Children of neither kind
    ''' add nothing. The dictionary is rebuilt on each read.
    ''' </summary>
    Public Overrides ReadOnly Property AllSubConnectionPoints() As VeltaNoDictionary
        Get
            'return all connection points. Used in the stretch function: All connections are candidate for a strecth operation.
            'NOT efficient to cache the property because the sime connectionpoints are called many times.
            Dim ReturnValue As New VeltaNoDictionary
            For Each CurrentObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
                Dim ConnectionPointCarrier As VeltaNoInterfaces.IVeltaNoConnectionPointCarrier = TryCast(CurrentObject, VeltaNoInterfaces.IVeltaNoConnectionPointCarrier)

                Dim LocGrouping As VeltaNoGraphicalGrouping = TryCast(CurrentObject, VeltaNoGraphicalGrouping)
                ' The grouping check comes first, so a nested grouping is always recursed into
                ' through this same property.
                Select Case True
                    Case LocGrouping IsNot Nothing
                        For Each CurrentConnectionPoint As VeltaNoConnectionPoint In LocGrouping.AllSubConnectionPoints.List
                            ReturnValue.Add(CurrentConnectionPoint, "")
                        Next
                    Case ConnectionPointCarrier IsNot Nothing
                        For Each CurrentConnectionPoint As VeltaNoConnectionPoint In ConnectionPointCarrier.AllSubConnectionPoints.List
                            ReturnValue.Add(CurrentConnectionPoint, "")
                        Next

                End Select
            Next
            Return ReturnValue
        End Get
    End Property

End Class
