' Models an open or closed polyline whose first vertex is the object's Position and whose other
' vertices are child construction points. GetDrawingPath joins those points into a GraphicsPath.
' Draw, DrawSelected, DrawMouseOver and GetExportedObjects each clone or rebuild that path, then
' rotate, scale and translate it for the given context. The drawing methods stroke the result
' through DrawScaledPolylinePath, while GetExportedObjects turns it into an exported polyline.
' Closed holds when the base flag is set or when the first and last points coincide, and Upgrade
' deletes loaded polylines whose later points are all empty.
Imports System.Drawing.Drawing2D
Imports System.Collections.Generic

Public Class VeltaNoPolylineObject
	Inherits VeltaNoClosedDrawingObject

	' -------------
	' Constructions
	' -------------

	Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
		MyBase.New(BlankCreationFlag)
	End Sub


	''' <summary>
	''' Points(0) becomes Position and each later point a new construction point owned by Me, so
	''' three points give Position plus two construction points. With Points left as Nothing, the
	''' object starts in interactive creation instead.
	''' </summary>
	Public Sub New(Parent As VeltaNoObject, _
				Optional ClassName As String = "Polyline", _
				Optional ByVal Points As List(Of Point) = Nothing, _
				Optional SegmentColor As Color = Nothing, _
				Optional LineStyle As VeltaNoDrawingObject.LineStyles = VeltaNoDrawingObject.LineStyles.Plain, _
				Optional Width As Integer = 1, _
				Optional IsSystem As Boolean = False, _
				Optional [ReadOnly] As Boolean = False, _
				Optional FromDerivedClass As Boolean = False)

		MyBase.New(Parent, ClassName, IsSystem, [ReadOnly])

		If Points Is Nothing = False Then
			If Points.Count > 0 Then
				' First point
				Me.SetPosition(Points(0))
				' Other points
				For PointsIndex As Integer = 1 To Points.Count - 1
					Dim Point As Point
					Point = Points(PointsIndex)
					Dim NewPoint As New VeltaNoConstructionPoint(Me, "Construction Point", Point.X, Point.Y)
				Next
			End If
		Else
			Me._InCreation = True
		End If

		' An omitted colour is Color.Empty and keeps the inherited line colour.
		If SegmentColor.IsEmpty = False Then
			Me.DrawingLineColor = SegmentColor
		End If
		Me.LineStyle = LineStyle
		' Derived classes pass True so that this parent notification is not raised from here.
		If FromDerivedClass = False Then
			Parent.RaiseEvent_ObjectChildAdded(Me)
		End If
	End Sub

	' ----------
	' Properties
	' ----------


	Private _ClosedCashed As Boolean = False
	''' <summary>
	''' The base flag wins. Otherwise at least three points are needed, and the first and last
	''' stored positions must be equal: (0,0),(20,0),(0,0) is closed, while two coincident points
	''' alone are not. The setter only writes the base flag, so setting False does not reopen a
	''' polyline whose end points coincide.
	''' </summary>
	Public Overrides Property Closed As Boolean
		Get
			If MyBase.Closed = True Then
				Return True
			End If

			If Me.ConstructionPoints.Count < 3 Then
				Return False
			End If

			Dim FirstPoint As VeltaNoConstructionPoint
			Dim LastPoint As VeltaNoConstructionPoint
			FirstPoint = DirectCast(Me.ConstructionPoints.List(0), VeltaNoConstructionPoint)
			LastPoint = DirectCast(Me.ConstructionPoints.List(Me.ConstructionPoints.Count - 1), VeltaNoConstructionPoint)

			If FirstPoint.StoredPosition.Equals(LastPoint.StoredPosition) = True Then
				Return True
			Else
				Return False
			End If

		End Get
		Set(value As Boolean)
			MyBase.Closed = value
		End Set
	End Property


	''' <summary>
	''' CInt rounds the float bounds to whole pixels, with halves going to the even integer, e.g.
	''' 2.5 becomes 2 and 3.5 becomes 4.
	''' </summary>
	Protected Overrides Function GetDisplayedArea() As Rectangle
		Dim BoundsRec As RectangleF
		BoundsRec = Me.DrawingPath.GetBounds
		GetDisplayedArea = New Rectangle(CInt(BoundsRec.Location.X), CInt(BoundsRec.Location.Y), CInt(BoundsRec.Width), CInt(BoundsRec.Height))
	End Function

	''' <summary>
	''' Returns Nothing with no points. Element 0 is the origin moved only by Position's mouse
	''' offset, while each later element adds a construction point's stored position to its own
	''' mouse offset, so all vertices are local to Position.
	''' </summary>
	Protected Overrides Function GetDrawingPath(Optional ZoomRatio As Single = 1) As GraphicsPath

		If Me.ConstructionPoints.Count = 0 Then
			Return Nothing
		End If

		Dim NewDrawingPath As New System.Drawing.Drawing2D.GraphicsPath
		Dim PointsCount As Integer
		PointsCount = Me.ConstructionPoints.Count - 1
		Dim Points(0 To PointsCount) As Point
		Dim PTemp As Point

		PTemp = New Point
		PTemp.Offset(Me.Position.GetMouseOffSetPoint(ZoomRatio))
		Points(0) = PTemp

		' Other points
		For PointsIndex As Integer = 1 To Points.GetUpperBound(0)
			Dim ConstructionPoint As VeltaNoConstructionPoint
			ConstructionPoint = DirectCast(Me.ConstructionPoints.List(PointsIndex), VeltaNoConstructionPoint)
			PTemp = ConstructionPoint.StoredPosition
			PTemp.Offset(ConstructionPoint.GetMouseOffSetPoint(ZoomRatio))
			Points(PointsIndex) = PTemp
		Next

		' On line
		NewDrawingPath.AddLines(Points)

		' CloseFigure marks the last vertex as joined back to the first, which fills and bounds
		' then take into account.
		If Me.Closed = True Then
			NewDrawingPath.CloseFigure()
		End If

		GetDrawingPath = NewDrawingPath

	End Function


	Protected Overrides Sub Dispose(disposing As Boolean)
		MyBase.Dispose(disposing)
	End Sub

	''' <summary>
	''' Same logic as the segment hit test, but Complete needs every construction point inside the
	''' rectangle. A point click (negative width) still returns Partial on the first hit.
	''' </summary>
	Public Overrides Function SelectionAreaHitTest(GraphicalContext As VeltaNoDictionary, SelectionArea As Rectangle, ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As SelectionAreaResults
		' Manage context
		Dim Context0 As VeltaNoGraphicalElement
		Context0 = DirectCast(GraphicalContext.List(0), VeltaNoGraphicalElement)

		If AlreadySelectedGraphicalContexts Is Nothing Then
			AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList
		End If

		Dim TotalHit As Integer

		' Test if the construction point is in the selection area
		For Each ConstPoint As VeltaNoConstructionPoint In Me.ConstructionPoints.List
			' Test only if it is not hidden
			If IsPointWithinSelectionArea(ConstPoint(Context0, False, True, 0), SelectionArea) Then
				TotalHit += 1
				' For a point selection, only first hit
				If SelectionArea.Width < 0 Then
					AlreadySelectedGraphicalContexts.Add(GraphicalContext)
					Return SelectionAreaResults.Partial
				End If
			End If
		Next

		If TotalHit = Me.ConstructionPoints.Count Then
			AlreadySelectedGraphicalContexts.Add(GraphicalContext)
			Return SelectionAreaResults.Complete
		Else
			' No need to test line: A Polyline cannot have all points in the selection area and line not being hit
			' In the future: Could also check this for faster processing
			Return SelectionAreaResults.None
		End If

	End Function

	''' <summary>
	''' With three points, any point other than Position can be deleted, leaving two; with two
	''' points, nothing can be deleted.
	''' </summary>
	Public Overrides Function CanDeleteConstructionPoint(ChildConstructionPoint As VeltaNoConstructionPoint) As Boolean

		If True = (Me.Position Is ChildConstructionPoint) Then
			' Position point cannot be deleted
			Return False
		End If
		If True = (Me.ConstructionPoints.Count < 3) Then
			' At least 2 points must remain
			Return False
		End If

		' Any other points can be deleted
		Return True

	End Function

	''' <summary>
	''' Nothing is drawn when hidden, non-printable during a print pass, or still in creation. The
	''' cloned path is rotated, scaled and placed at the context position shifted by SourcePosition.
	''' The drawing-area offset is first divided by the zoom, e.g. 100 pixels at zoom 2 becomes 50.
	''' GetPathOffSetted then applies the margin at ZoomRatio times the context scale.
	''' </summary>
	Public Overrides Sub Draw(Context As VeltaNoDictionary, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, ShowGrid As Boolean, BackColor As Color, Optional DrawingAreaOffSet As Point = Nothing, Optional ConsiderScale As Boolean = True, Optional ForThumbnail As Boolean = False, Optional ShowEmptyAttributeNames As Boolean = False, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)

		' Manage context
		Dim Context0 As VeltaNoGraphicalElement
		Context0 = DirectCast(Context.List(0), VeltaNoGraphicalElement)

		' ---------
		' Draw nonedited object
		' ---------

		If Me.Displayed = False Then
			Return
		End If
		If Me.Printable = False AndAlso VeltaNoGlobalStuff.DrawForPrint Then
			Return
		End If
		If Me.InCreation Then
			Return
		End If

		' Ask for high quality draw
		GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

		' Translate
		' ----------------
		Dim ContextPath As GraphicsPath
		ContextPath = DirectCast(Me.DrawingPath.Clone, GraphicsPath)

		Dim AngleToUse As Integer
		AngleToUse = Me.GetContextAngle(Context)

		Dim ContextPosition As Point
		ContextPosition = Me.GetContextPosition(Context)
		ContextPosition.Offset(SourcePosition)

		Dim ScaleFactor As Single
		Me.GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)

		' Context each
		Dim XOffSet As Integer
		XOffSet = CInt(DrawingAreaOffSet.X / ZoomRatio)
		Dim YOffSet As Integer
		YOffSet = CInt(DrawingAreaOffSet.Y / ZoomRatio)

		' Reduce drawing area movement
		Dim DrawingAreaRedux As New Point(XOffSet, YOffSet)

		Dim ScaledPath As GraphicsPath
		ScaledPath = Me.GetScaledAndTranslatedPath(ContextPath, ScaleFactor, ZoomRatio, AngleToUse, ContextPosition, DrawingAreaRedux)
		ScaledPath = GetPathOffSetted(ScaledPath, ZoomRatio * Context0.Scale, MarginOffSet)

		' Fill is painted before the stroke so the line stays visible on top of it.
		If Me.Fill = True Then
			Dim MyBrush As New SolidBrush(Me.FillColor)
			GraphicalDisplayGraphics.FillPath(MyBrush, ScaledPath)
			MyBrush.Dispose()
		End If

		If Me.DrawLine = True Then
			Me.DrawScaledPolylinePath(GraphicalDisplayGraphics, ScaledPath, Me(ZoomRatio, Context))
		End If
		' The transformed path is created by this method and is disposed once both the fill and
		' stroke passes have used it.
		ScaledPath.Dispose()
		ScaledPath = Nothing

	End Sub

	''' <summary>
	''' Returns early with no points, while in creation outside the active view, or when hidden. The
	''' base draws first; the path is then rebuilt and transformed with SourceAngle added to the
	''' context angle. The stroke is drawn twice, first with the normal pen and then dashed in
	''' BackColor, so the line shows as alternating segments.
	''' </summary>
	Public Overrides Sub DrawSelected(Context As VeltaNoDictionary, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, BackColor As System.Drawing.Color, ForActiveView As Boolean, Optional DrawingAreaOffSet As Point = Nothing, Optional DrawParentGrouping As Boolean = True, Optional DrawConstructionPoints As Boolean = True, Optional ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)

		' Manage context
		Dim Context0 As VeltaNoGraphicalElement
		Context0 = DirectCast(Context.List(0), VeltaNoGraphicalElement)

		' ---------
		' If no points are defined
		' ---------

		If Me.ConstructionPoints.Count = 0 Then
			Return
		End If

		' ---------
		' Draw when during created
		' ---------
		If Me.InCreation And Not ForActiveView Then
			Return
		End If

		If Me.Displayed = False Then
			Return
		End If

		' Draw construction point
		MyBase.DrawSelected(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

		Dim AngleToUse As Integer
		AngleToUse = Me.GetContextAngle(Context) + SourceAngle

		Dim ContextPosition As Point
		ContextPosition = Me.GetContextPosition(Context, False, SourceAngle)

		Dim ScaleFactor As Single
		Me.GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)

		' Context each
		Dim XOffSet As Integer
		XOffSet = CInt(DrawingAreaOffSet.X / ZoomRatio)
		Dim YOffSet As Integer
		YOffSet = CInt(DrawingAreaOffSet.Y / ZoomRatio)

		' Reduce drawing area movement
		Dim DrawingAreaRedux As New Point(XOffSet, YOffSet)

		' Draw background
		GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

		Dim ScaledPath As GraphicsPath
		' Uses a fresh path from GetDrawingPath at the default zoom rather than a clone of
		' DrawingPath.
		ScaledPath = Me.GetScaledAndTranslatedPath(Me.GetDrawingPath, ScaleFactor, ZoomRatio, AngleToUse, ContextPosition, DrawingAreaRedux)
		ScaledPath = GetPathOffSetted(ScaledPath, ZoomRatio * Context0.Scale, MarginOffSet)

		' Draw background in selected color + fill in color because fill may be hide by grid
		If Me.Fill = True Then
			Dim SemiTransparentColor As Color
			' Alpha 128 of 255 paints the fill colour's own RGB at about half opacity.
			SemiTransparentColor = Color.FromArgb(128, CInt(Me.FillColor.R), CInt(Me.FillColor.G), CInt(Me.FillColor.B))
			Dim MyBrush As New SolidBrush(SemiTransparentColor)
			GraphicalDisplayGraphics.FillPath(MyBrush, ScaledPath)
			MyBrush.Dispose()
		End If
		' Draw on line
		Me.DrawScaledPolylinePath(GraphicalDisplayGraphics, ScaledPath, Me(ZoomRatio, Nothing))

		' Draw background with back color
		' Brush a plat
		Dim MyPen As New Pen(BackColor, CInt(Me.LineWidth * ZoomRatio))
		' Tiret 
		MyPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
		' DashPattern lengths are multiples of the pen width, whose width is CInt(LineWidth ×
		' ZoomRatio). For example, 2 × 1.5 gives width 3, so back-colour dashes are 12 pixels long
		' with 6-pixel gaps showing the line beneath.
		MyPen.DashPattern = New Single() {4, 2}
		MyPen.DashCap = System.Drawing.Drawing2D.DashCap.Round

		Me.DrawScaledPolylinePath(GraphicalDisplayGraphics, ScaledPath, MyPen)
		MyPen.Dispose()

		ScaledPath.Dispose()
		ScaledPath = Nothing

		' Context each

		If VeltaNoConstructionPoint.DrawObjectFromMovedConstructionPoint = False Then
			' Construction points are drawn only when no point is being dragged and this object
			' sits directly in Context0. Each point gets its own copy of Context with itself
			' appended, so no two points share one context dictionary.
			If Me.ParentGraphicalElement Is Context0 Then
				' Draw constructionPoints only and not Children of Popppups

				For Each ConstPoint As VeltaNoConstructionPoint In Me.ConstructionPoints.List

					' Create a new dictionary for every child
					Dim ConstPointContext As New VeltaNoDictionary(Context)
					ConstPointContext.Add(ConstPoint, "")

					' Context each
					ConstPoint.DrawSelected(ConstPointContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, True, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

				Next
			End If
		End If

	End Sub

	''' <summary>
	''' Uses the same transform as Draw. When no highlight brush is given, the pen comes from
	''' HighlightedPen and is not disposed here. A pen built from BrushForHighlight belongs to this
	''' method and is disposed after drawing.
	''' </summary>
	Public Overrides Sub DrawMouseOver(Context As VeltaNoDictionary, GraphicalDisplayGraphics As System.Drawing.Graphics, ZoomRatio As Single, BackColor As System.Drawing.Color, Optional ConsiderScale As Boolean = True, Optional DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional BrushForHighlight As System.Drawing.SolidBrush = Nothing, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)

		' Manage context
		Dim Context0 As VeltaNoGraphicalElement
		Context0 = DirectCast(Context.List(0), VeltaNoGraphicalElement)

		' Ask for high quality draw
		GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

		' Translate
		' ----------------
		Dim ContextPath As GraphicsPath
		ContextPath = DirectCast(Me.DrawingPath.Clone, GraphicsPath)

		Dim AngleToUse As Integer
		AngleToUse = Me.GetContextAngle(Context)

		Dim ContextPosition As Point
		ContextPosition = Me.GetContextPosition(Context)

		Dim ScaleFactor As Single
		Me.GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)

		' Context each
		Dim XOffSet As Integer
		XOffSet = CInt(DrawingAreaOffSet.X / ZoomRatio)
		Dim YOffSet As Integer
		YOffSet = CInt(DrawingAreaOffSet.Y / ZoomRatio)

		' Reduce drawing area movement
		Dim DrawingAreaRedux As New Point(XOffSet, YOffSet)

		GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

		Dim ScaledPath As GraphicsPath
		ScaledPath = Me.GetScaledAndTranslatedPath(ContextPath, ScaleFactor, ZoomRatio, AngleToUse, ContextPosition, DrawingAreaRedux)
		ScaledPath = GetPathOffSetted(ScaledPath, ZoomRatio * Context0.Scale, MarginOffSet)

		Dim MyPen As Pen
		If BrushForHighlight Is Nothing Then
			MyPen = Me.HighlightedPen(ZoomRatio)
		Else
			MyPen = New System.Drawing.Pen(BrushForHighlight, GetHighlightedPenWidth(Me.LineWidth, ZoomRatio))
		End If

		' On line
		Me.DrawScaledPolylinePath(GraphicalDisplayGraphics, ScaledPath, MyPen)
		If BrushForHighlight Is Nothing = False Then
			MyPen.Dispose()
			MyPen = Nothing
		End If

		ScaledPath.Dispose()
		ScaledPath = Nothing
	End Sub

	''' <summary>
	''' Strokes each pair of consecutive path points after rounding them to whole pixels, then adds
	''' a closing edge when Closed; e.g. A, B, C closed gives AB, BC and CA. An empty path draws
	''' nothing. The normal stroke and the dashed overlay both go through here, so they follow the
	''' same rounded vertices.
	''' </summary>
	Public Sub DrawScaledPolylinePath(GraphicalDisplayGraphics As Graphics, PolylinePath As GraphicsPath, LinePen As Pen)

		If PolylinePath.PathPoints.Count = 0 Then
			Return
		End If

		Dim FirstPoint As PointF
		FirstPoint = PolylinePath.PathPoints(0)
		Dim RoundedFirstPoint As Point
		RoundedFirstPoint = RoundPointFToPoint(FirstPoint)

		Dim PreviousPoint As Point
		Dim FirstDrawDone As Boolean = False

		For Each MyPoint As PointF In PolylinePath.PathData.Points

			Dim RoundedPoint As Point
			RoundedPoint = RoundPointFToPoint(MyPoint)

			If FirstDrawDone = True Then
				GraphicalDisplayGraphics.DrawLine(LinePen, PreviousPoint, RoundedPoint)
			End If
			PreviousPoint = RoundedPoint
			FirstDrawDone = True

		Next

		' CloseFigure does not repeat the first point in the path's point data, so the closing
		' edge back to the first point is drawn explicitly here.
		If Me.Closed = True Then
			GraphicalDisplayGraphics.DrawLine(LinePen, PreviousPoint, RoundedFirstPoint)
		End If

	End Sub


	''' <summary>
	''' A False from the base is passed on without clearing the flag.
	''' </summary>
	Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
		If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
		Me._ClosedCashed = False
		Return True
	End Function

	''' <summary>
	''' Runs after the base exports and skips non-printable polylines. The path is transformed at
	''' zoom 1 with scale considered, then flattened to points. The export also carries Closed, Fill
	''' and FillColor, and takes the width from Me(1, Nothing) as it is.
	''' </summary>
	Public Overrides Function GetExportedObjects(GraphicalContext As VeltaNoDictionary, Optional AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)

		AlreadyExportedObjects = MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)

		If Me.Printable = False Then
			Return AlreadyExportedObjects
		End If

		Dim ScaledPath As System.Drawing.Drawing2D.GraphicsPath

		' Translate
		' ----------------
		Dim ContextPath As GraphicsPath
		ContextPath = DirectCast(Me.DrawingPath.Clone, GraphicsPath)

		Dim AngleToUse As Integer
		AngleToUse = Me.GetContextAngle(GraphicalContext)

		Dim ContextPosition As Point
		ContextPosition = Me.GetContextPosition(GraphicalContext)

		Dim ScaleFactor As Single
		Me.GetScaleFactors(GraphicalContext, 1, ScaleFactor, True)

		' Context each
		ScaledPath = Me.GetScaledAndTranslatedPath(ContextPath, ScaleFactor, 1, AngleToUse, ContextPosition)
		' ----------------

		' Convert path to Polyline
		Dim PolylinePoints As List(Of Point)
		PolylinePoints = VeltaNoGraphicalObject.GetPointListFromGraphicsPath(ScaledPath)

		' Store in ExportedObjects
		Dim NewPolyline As VeltaNoExportedPolyLineObject
		NewPolyline = New VeltaNoExportedPolyLineObject(PolylinePoints, Me(1, Nothing).Color, Me(1, Nothing).Width, Me.LineStyle, Me.Closed, Me.Fill, Me.FillColor)
		AlreadyExportedObjects.Add(NewPolyline)

		Return AlreadyExportedObjects

	End Function

	''' <summary>
	''' After the base upgrade, a valid polyline is kept, and the method returns, as soon as any
	''' point after the first has a non-empty stored position. If every later point is (0,0),
	''' including when there is only one point, DeleteFromLoad removes the object. For example,
	''' (5,5),(0,0),(0,0) is deleted while (5,5),(0,3) is kept.
	''' </summary>
	Public Overrides Sub Upgrade()
		MyBase.Upgrade()

		If Me.IsValid() = True Then
			Dim AllPointAreBlank As Boolean
			AllPointAreBlank = True

			Dim ZeroPoint As New Point

			Dim FirstPointFound As Boolean
			FirstPointFound = False

			For Each MyObj As VeltaNoConstructionPoint In Me.ConstructionPoints.List
				If FirstPointFound = False Then
					FirstPointFound = True
				Else
					If MyObj.StoredPosition.IsEmpty = False Then
						AllPointAreBlank = False
						Return
					End If
				End If
			Next
			' Delete if needed
			If AllPointAreBlank = True Then
				Me.DeleteFromLoad()
			End If
		End If

	End Sub


End Class
