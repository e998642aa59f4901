' Models a straight line segment as a drawing object built from two construction points: the
' object's Position and a second point read through Point1. A segment can be built finished from a
' position and an end point, created empty from a blank flag, or started for interactive creation
' with no end point yet. GetDrawingPath turns the two points into a single-line path, which the
' bounds and export code read back through DrawingPath. The Point1 cache is cleared whenever
' construction points are added or removed, or cached values are reset.
Imports System.Drawing.Drawing2D

Public Class VeltaNoLineSegmentObject
	Inherits VeltaNoDrawingObject


	' ------------
	' Construction
	' ------------

	Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
		' Passes the blank flag straight to the base; no construction point, colour or style is
		' set here.
		MyBase.New(BlankCreationFlag)
	End Sub


	Public Sub New(Parent As VeltaNoObject, _
									Position As Point, _
									Point1 As Point, _
									Optional SegmentColor As Color = Nothing, _
									Optional LineStyle As VeltaNoDrawingObject.LineStyles = VeltaNoDrawingObject.LineStyles.Plain, _
									Optional Width As Integer = -1, _
									Optional IsSystem As Boolean = False, _
									Optional [ReadOnly] As Boolean = False, _
									Optional FromDerivedClass As Boolean = False)

		MyBase.New(Parent, "Line Segment", IsSystem, [ReadOnly])

		Me.SetPosition(Position)

		' Created with Me as its parent and not used again locally; Point1 later finds it at index
		' 1 of ConstructionPoints.
		Dim NewConstructionPoint As New VeltaNoConstructionPoint(Me, "Construction Point", Point1.X, Point1.Y)

		' An omitted SegmentColor is Nothing, which is Color.Empty, so the inherited line colour
		' is kept unless a colour is actually passed.
		If SegmentColor.IsEmpty = False Then
			Me.DrawingLineColor = SegmentColor
		End If
		Me.LineStyle = LineStyle
		' Parsed as (Width = -1) = False: the default -1 keeps the inherited width, while any
		' other value, e.g. 3, sets LineWidth to 3.
		If Width = -1 = False Then
			Me.LineWidth = Width
		End If
		' Derived classes pass True so that this parent notification is not raised from here.
		If FromDerivedClass = False Then
			Parent.RaiseEvent_ObjectChildAdded(Me)
		End If

	End Sub


	' --------
	' Creation
	' --------

	Public Sub New(Parent As VeltaNoObject)

		MyBase.New(Parent, "Line Segment")

		' Marks the object as being drawn interactively; with no end point yet, GetDrawingPath
		' returns Nothing until a second construction point exists.
		Me._InCreation = True

	End Sub


	' ----------
	' Properties
	' ----------


	Private _CashedPoint1 As VeltaNoConstructionPoint
	''' <summary>
	''' Lazily reads the second construction point (index 1) and caches it; returns Nothing while
	''' fewer than two points exist, and is looked up again after any cache reset below.
	''' </summary>
	Public ReadOnly Property Point1 As VeltaNoConstructionPoint
		Get
			If Me._CashedPoint1 Is Nothing Then
				If Me.ConstructionPoints.Count > 1 Then
					Me._CashedPoint1 = DirectCast(Me.ConstructionPoints.List(1), VeltaNoConstructionPoint)
				End If
			End If
			Return Me._CashedPoint1
		End Get
	End Property


	' -------------
	' Public methods
	' -------------

	Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean

		' A False from the base stops here and is passed on, leaving the Point1 cache untouched.
		If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
		Me._CashedPoint1 = Nothing
		Return True
	End Function

	''' <summary>
	''' Adding a construction point may change which point sits at index 1, so the Point1 cache is
	''' dropped; other child kinds leave it intact.
	''' </summary>
	Public Overrides Sub AddObjectToChildrenCashes(AddedObject As VeltaNoObject)
		MyBase.AddObjectToChildrenCashes(AddedObject)
		Dim CP As VeltaNoConstructionPoint
		CP = TryCast(AddedObject, VeltaNoConstructionPoint)
		If CP Is Nothing = False Then
			Me._CashedPoint1 = Nothing
		End If
	End Sub

	''' <summary>
	''' Same invalidation as on add, so a removed point is never returned by Point1.
	''' </summary>
	Public Overrides Sub RemoveObjectFromChildrenCashes(RemovedObject As VeltaNoObject)
		MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
		Dim CP As VeltaNoConstructionPoint
		CP = TryCast(RemovedObject, VeltaNoConstructionPoint)
		If CP Is Nothing = False Then
			Me._CashedPoint1 = Nothing
		End If
	End Sub


	''' <summary>
	''' A vertical or horizontal segment has zero-width or zero-height bounds, e.g. (10,5)-(10,40)
	''' gives width 0, which is widened to 1 so the rectangle is never empty.
	''' </summary>
	Protected Overrides Function GetDisplayedArea() As Rectangle
		Dim BoundsRec As RectangleF
		BoundsRec = Me.DrawingPath.GetBounds
		' Prevent 0 width which leads to exception further
		If BoundsRec.Width = 0 Then
			BoundsRec.Width = 1
		End If
		If BoundsRec.Height = 0 Then
			BoundsRec.Height = 1
		End If
		GetDisplayedArea = New Rectangle(CInt(BoundsRec.Location.X), CInt(BoundsRec.Location.Y), CInt(BoundsRec.Width), CInt(BoundsRec.Height))
	End Function

	''' <summary>
	''' The start is the origin moved only by Position's mouse offset, while the end adds Point1's
	''' stored position to its own offset, so the path is local to Position; e.g. StoredPosition
	''' (30,10) with no offsets gives the line (0,0)-(30,10).
	''' </summary>
	Protected Overrides Function GetDrawingPath(Optional ZoomRatio As Single = 1) As GraphicsPath

		' With fewer than two construction points yet, callers get no path.
		If Me.ConstructionPoints.Count < 2 Then
			Return Nothing
		End If

		Dim NewDrawingPath As New System.Drawing.Drawing2D.GraphicsPath
		Dim PTemp As Point

		PTemp = New Point
		PTemp.Offset(Me.Position.GetMouseOffSetPoint(ZoomRatio))
		Dim Point0 As Point
		Point0 = PTemp

		PTemp = Me.Point1.StoredPosition
		PTemp.Offset(Me.Point1.GetMouseOffSetPoint(ZoomRatio))
		Dim EndPoint As Point
		EndPoint = PTemp

		' On line uniquement
		NewDrawingPath.AddLine(Point0, EndPoint)


		GetDrawingPath = NewDrawingPath

	End Function


	Protected Overrides Sub Dispose(disposing As Boolean)
		MyBase.Dispose(disposing)
	End Sub


	''' <summary>
	''' Context0, the first element of the context, is passed to each point's indexed default member
	''' to get its location. A negative selection width marks a point click, so the first hit
	''' returns Partial; a rectangle needs both points inside for Complete, and one hit gives None.
	''' A new list is created when Nothing so a ByRef caller gets it back.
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

		If TotalHit = 2 Then
			' All construction points are hit ==> Return Complete
			AlreadySelectedGraphicalContexts.Add(GraphicalContext)
			Return SelectionAreaResults.Complete
		Else
			' No need to test line: A segment cannot have 2 point in the selection area and the line not being hit
			Return SelectionAreaResults.None
		End If

	End Function

	''' <summary>
	''' Runs after the base has added its own exports. The path is cloned, rotated, scaled at zoom 1
	''' and placed at the context position, then exported as an open, unfilled polyline whose pen
	''' width is multiplied by ScaleFactor, e.g. 2 × 1.5 = 3.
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
		' Line has to be empty because it is not a closed path
		Dim NewPolyline As VeltaNoExportedPolyLineObject
		NewPolyline = New VeltaNoExportedPolyLineObject(PolylinePoints, Me(1, Nothing).Color, Me(1, Nothing).Width * ScaleFactor, Me.LineStyle, False, False, Color.Transparent)
		AlreadyExportedObjects.Add(NewPolyline)

		Return AlreadyExportedObjects

	End Function


End Class
