' Drawing-side properties and painting routines for a connection line. Most stored settings (hide
' flags, width, text offset, line style, thresholds) follow one pattern: the getter looks up the
' class property definition once and keeps both definition and converted value in fields. The
' setter writes the new string through the class and clears the definition field, so the next get
' rereads storage. Pens are built once from those settings, with only their width refreshed per
' call. Draw, the two sleeving passes and the accessory pass share the same clone, scale, rotate,
' translate and offset pipeline on the connection path.
Imports Rectangle = System.Drawing.Rectangle
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Math
Partial Public Class VeltaNoConnection
	Inherits VeltaNoGraphicalBlock
	Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier

#Region "Properties"
	'********************************************************************************
	' HideCablingInfo custom accessors to overcome performance issues whitin large drawings
	' and crossing loops
	'********************************************************************************
	Public Property HideCablingInfo As Boolean
		Get
			' The cached definition field doubles as the "value is loaded" flag. While it is set,
			' _CashedHideCablingInfo is returned without touching storage. Any stored string other
			' than cstVeltaNoTRUE, including an empty one, reads as False.
			If Me._CashedHideCablingInfoPropertyDefinition Is Nothing Then
				Me._CashedHideCablingInfoPropertyDefinition = Me.Class("Hide cabling info", True)
				Dim cablingInfoHidden As String = Me._CashedHideCablingInfoPropertyDefinition.GetValue(Me, True)
				If cablingInfoHidden = cstVeltaNoTRUE Then
					Me._CashedHideCablingInfo = True
				Else
					Me._CashedHideCablingInfo = False
				End If
			End If

			Return Me._CashedHideCablingInfo
		End Get
		Set(ByVal Value As Boolean)
			Select Case Value
				Case True
					' The write goes through a freshly fetched definition; clearing the cached
					' definition afterwards is what makes the next get reread the stored value
					' instead of returning the stale cached Boolean.
					Me.Class("Hide cabling info", True).SetValue(Me, cstVeltaNoTRUE, True, False)
				Case Else
					Me.Class("Hide cabling info", True).SetValue(Me, cstVeltaNoFALSE, True, False)
			End Select
			Me._CashedHideCablingInfoPropertyDefinition = Nothing
		End Set
	End Property

	Public Property TextOffSet As Integer
		Get
			If Me._CashedTextOffSetPropertyDefinition Is Nothing Then
				Me._CashedTextOffSetPropertyDefinition = Me.Class("Text offset", True)
				' CInt converts the stored string directly; a non-numeric value throws here,
				' whereas MinimalLenghtToShowNumber catches that case.
				Me._CashedTextOffSet = CInt(Me._CashedTextOffSetPropertyDefinition.GetValue(Me, True))
			End If

			Return Me._CashedTextOffSet
		End Get
		Set(ByVal Value As Integer)
			' Negative offsets are clamped, so setting -5 stores "0".
			If Value < 0 Then Value = 0
			Me.Class("Text offset", True).SetValue(Me, Value.ToString, True, False)
			Me._CashedTextOffSetPropertyDefinition = Nothing
		End Set
	End Property

	Public Shared Property ConnectionThumbnailInsertionInProgress As Boolean
#End Region

#Region "Methods"

	''' <summary>
	''' Returns this connection's own ConnectionPoints dictionary as its whole set of sub connection
	''' points.
	''' </summary>
	Public Overrides ReadOnly Property AllSubConnectionPoints As VeltaNoDictionary Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.AllSubConnectionPoints
		Get
			Return Me.ConnectionPoints
		End Get
	End Property

	Public ReadOnly Property ParentConnectionPointCarrier As VeltaNoInterfaces.IVeltaNoConnectionPointCarrier Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.ParentConnectionPointCarrier
		Get
			' TryCast yields Nothing when the parent does not implement the carrier interface, so
			' callers get Nothing rather than an exception.
			Return TryCast(Me.Parent(False), VeltaNoInterfaces.IVeltaNoConnectionPointCarrier)
		End Get
	End Property

#End Region

#Region "Connection properties"

	Public Property HideArrow As Boolean
		Get
			' Same load-once pattern as HideCablingInfo: the definition field marks the cache as
			' filled and any value other than cstVeltaNoTRUE means False.
			If Me._CashedHideArrowPropertyDefinition Is Nothing Then
				Me._CashedHideArrowPropertyDefinition = Me.Class("Hide arrow", True)
				Dim arrowHidden As String = Me._CashedHideArrowPropertyDefinition.GetValue(Me, True)
				If arrowHidden = cstVeltaNoTRUE Then
					Me._CashedHideArrow = True
				Else
					Me._CashedHideArrow = False
				End If
			End If

			Return Me._CashedHideArrow
		End Get
		Set(ByVal Value As Boolean)
			Select Case Value
				Case True
					Me.Class("Hide arrow", True).SetValue(Me, cstVeltaNoTRUE, True, False)
				Case Else
					Me.Class("Hide arrow", True).SetValue(Me, cstVeltaNoFALSE, True, False)
			End Select
			Me._CashedHideArrowPropertyDefinition = Nothing
		End Set
	End Property

	Public Property MinimalLenghtToShowNumber As Integer
		Get
			If Me._CashedMinimalLenghtToShowNumberPropertyDefinition Is Nothing Then
				Me._CashedMinimalLenghtToShowNumberPropertyDefinition = Me.Class("Minimal length to show number", True)
				' If the stored value cannot be converted (for example an empty string), the
				' threshold falls back to 1000 and that fallback is cached until the next set.
				Try
					Me._CashedMinimalLenghtToShowNumber = CInt(Me._CashedMinimalLenghtToShowNumberPropertyDefinition.GetValue(Me, True))
				Catch ex As Exception
					Me._CashedMinimalLenghtToShowNumber = 1000
				End Try
			End If

			Return Me._CashedMinimalLenghtToShowNumber
		End Get
		Set(ByVal Value As Integer)
			' Comparing against the getter may load the cache first; an unchanged value skips the
			' write entirely.
			If Value = Me.MinimalLenghtToShowNumber Then Return
			Me.Class("Minimal length to show number", True).SetValue(Me, Value.ToString, True, False)
			Me._CashedMinimalLenghtToShowNumberPropertyDefinition = Nothing
		End Set
	End Property

	Public Property ShowDottedWhenExternal As Boolean
		Get
			If Me._CashedShowDottedWhenExternalPropertyDefinition Is Nothing Then
				Me._CashedShowDottedWhenExternalPropertyDefinition = Me.Class("Show dotted when external", True)
				Dim dottedWhenExternal As String = Me._CashedShowDottedWhenExternalPropertyDefinition.GetValue(Me, True)
				If dottedWhenExternal = cstVeltaNoTRUE Then
					Me._CashedShowDottedWhenExternal = True
				Else
					Me._CashedShowDottedWhenExternal = False
				End If
			End If

			Return Me._CashedShowDottedWhenExternal
		End Get
		Set(ByVal Value As Boolean)
			' An unchanged value returns early, so no write happens and the cached definition
			' stays valid.
			If Value = Me.ShowDottedWhenExternal Then Return
			Select Case Value
				Case True
					Me.Class("Show dotted when external", True).SetValue(Me, cstVeltaNoTRUE, True, False)
				Case Else
					Me.Class("Show dotted when external", True).SetValue(Me, cstVeltaNoFALSE, True, False)
			End Select
			Me._CashedShowDottedWhenExternalPropertyDefinition = Nothing
		End Set
	End Property

	Public Property Width As Integer
		Get
			If Me._CashedWidthPropertyDefinition Is Nothing Then
				Me._CashedWidthPropertyDefinition = Me.Class("Width", True)
				Me._CashedWidth = CInt(Me._CashedWidthPropertyDefinition.GetValue(Me, True))
			End If

			Return Me._CashedWidth
		End Get
		Set(ByVal Value As Integer)
			' Only negative values are replaced, and by 1 rather than 0: setting -3 stores "1"
			' while setting 0 stores "0".
			If Value < 0 Then Value = 1
			If Value = Me.Width Then Return
			Me.Class("Width", True).SetValue(Me, Value.ToString, True, False)
			Me._CashedWidthPropertyDefinition = Nothing
		End Set
	End Property

	Public Overrides ReadOnly Property CanScale As Boolean
		Get
			Return False
		End Get
	End Property

	Public ReadOnly Property IsCableConnection As Boolean
		Get
			' The value is recomputed whenever _IsCableConnectionCashed is False, and the result
			' is kept in _CashedIsCableConnection.
			If Not Me._IsCableConnectionCashed Then
				Select Case True
					' Select Case True takes the first matching branch, so the Nothing check must
					' stay first; the next branch dereferences EquipotentialClass.
					Case Me.EquipotentialClass Is Nothing
						Me._CashedIsCableConnection = False
					' A connection counts as a cable connection only when the environment defines
					' a cable class and the equipotential class derives from it by name.
					Case Me.Environment(True).CableClass IsNot Nothing AndAlso Me.EquipotentialClass.IsSubClassOf(Me.Environment(True).CableClass.Name, True)
						Me._CashedIsCableConnection = True
					Case Else
						Me._CashedIsCableConnection = False
				End Select
			End If

			Return Me._CashedIsCableConnection
		End Get
	End Property

	Public ReadOnly Property IsPoint1Connected As Boolean
		Get
			' A connection that is its own top-level object has no container list to look in, so
			' it is reported as unconnected.
			If Me.TopLevelParentGraphicalObject Is Me Then
				Return False
			Else
				If Me.Point1 Is Nothing Then
					Return False
				Else
					' Looks up Point1's index in the top-level object's position list. The point
					' counts as connected only when at least two entries share that position; a
					' single entry gives False.
					If Me.TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Me.Point1.Index(Me.TopLevelParentGraphicalObject)) Then
						Dim connectionsAtPoint As VeltaNoDictionary = Me.TopLevelParentGraphicalObject.ConnectionPointPositionList.Item(Me.Point1.Index(Me.TopLevelParentGraphicalObject))
						If connectionsAtPoint.Count > 1 Then Return True
					End If
					Return False
				End If
			End If
		End Get
	End Property

	Public ReadOnly Property IsOrientedForRotation As Boolean
		Get
			If Me.CurrentLibrary Is Nothing Then
				Return False
			Else
				' Exact angle comparison: under IEC only 90 or 270 qualify, under any other
				' standard only 0 or 180. An angle such as 45 gives False under both.
				Select Case Me.CurrentLibrary.SymbolStandard
					Case VeltaNoLibrary.SymbolStandards.IEC
						If Me.ConnectionAngle(False) = 90 Or Me.ConnectionAngle(False) = 270 Then Return True
					Case Else
						If Me.ConnectionAngle(False) = 0 Or Me.ConnectionAngle(False) = 180 Then Return True
				End Select
				Return False
			End If
		End Get
	End Property

	Public Property LineStyle As VeltaNoDrawingObject.LineStyles
		Get
			If Me._CashedLineStylePropertyDefinition Is Nothing Then
				' Any failure while reading the definition, or any string other than "Dotted" or
				' "Axis", yields Plain.
				Try
					Me._CashedLineStylePropertyDefinition = Me.Class("Line Style", True)
					Select Case Me._CashedLineStylePropertyDefinition.GetValue(Me, True)
						Case "Dotted"
							Me._CashedLineStyle = VeltaNoDrawingObject.LineStyles.Dotted
						Case "Axis"
							Me._CashedLineStyle = VeltaNoDrawingObject.LineStyles.Axis
						Case Else
							Me._CashedLineStyle = VeltaNoDrawingObject.LineStyles.Plain
					End Select
				Catch ex As Exception
					Me._CashedLineStyle = VeltaNoDrawingObject.LineStyles.Plain
				End Try
			End If

			Return Me._CashedLineStyle
		End Get
		Set(ByVal Value As VeltaNoDrawingObject.LineStyles)
			' Every value other than Dotted and Axis is written as "Plain".
			Select Case Value
				Case VeltaNoDrawingObject.LineStyles.Dotted
					Me.Class("Line Style", True).SetValue(Me, "Dotted", True, False)
				Case VeltaNoDrawingObject.LineStyles.Axis
					Me.Class("Line Style", True).SetValue(Me, "Axis", True, False)
				Case Else
					Me.Class("Line Style", True).SetValue(Me, "Plain", True, False)
			End Select
			Me._CashedLineStylePropertyDefinition = Nothing
		End Set
	End Property

	Public ReadOnly Property ConnectionPen(Optional ByVal ZoomRatio As Single = 1) As Pen
		Get
			' The pen is built once; colour, dash pattern and caps are fixed at that moment. Later
			' calls reuse the same Pen instance and only overwrite its width.
			If Me._CashedConnectionPen Is Nothing Then
				Me._CashedConnectionPen = New Pen(Me.DrawingColor, Me.Width)
				Select Case Me.LineStyle
					Case VeltaNoDrawingObject.LineStyles.Axis
						' GDI+ dash pattern entries are multiples of the pen width: a 12-long
						' dash, 2 gap, 4 dash, 2 gap gives a centre-line look, and {4, 2} below
						' gives short dots.
						Me._CashedConnectionPen.DashPattern = New Single() {12, 2, 4, 2}
						Me._CashedConnectionPen.DashStyle = DashStyle.Custom
						Me._CashedConnectionPen.DashCap = DashCap.Round
					Case VeltaNoDrawingObject.LineStyles.Dotted
						Me._CashedConnectionPen.DashPattern = New Single() {4, 2}
						Me._CashedConnectionPen.DashStyle = DashStyle.Custom
						Me._CashedConnectionPen.DashCap = DashCap.Round
					Case Else
						Me._CashedConnectionPen.DashStyle = DashStyle.Solid
				End Select
				Me._CashedConnectionPen.StartCap = LineCap.Round
				Me._CashedConnectionPen.EndCap = LineCap.Round
			End If

			' The width is recomputed on every call from Width, the combined scales and the zoom.
			' CInt rounds half to even, so Width 2, scale 1, zoom 1.25 gives 2.5, which becomes 2,
			' while zoom 1.5 gives 3.
			Dim combinedScale As Single = Me.GetCombinedScales(False)
			Me._CashedConnectionPen.Width = CInt(Me.Width * combinedScale * ZoomRatio)
			Return Me._CashedConnectionPen
		End Get
	End Property

	Public ReadOnly Property HighlightedPen(Optional ByVal ZoomRatio As Single = 1) As Pen
		Get
			If Me._CashedHighlightedPen Is Nothing Then
				' Alpha 128 gives a half-transparent version of the drawing colour; like the main
				' pen, the colour is captured only at first creation.
				Dim highlightColor As Color = Color.FromArgb(128, Me.DrawingColor.R, Me.DrawingColor.G, Me.DrawingColor.B)
				Me._CashedHighlightedPen = New Pen(highlightColor)
				Me._CashedHighlightedPen.EndCap = LineCap.Round
				Me._CashedHighlightedPen.StartCap = LineCap.Round
			End If

			' Only the width is refreshed per call, delegating to the shared helper with the
			' connection width and zoom.
			Me._CashedHighlightedPen.Width = VeltaNoDrawingObject.GetHighlightedPenWidth(Me.Width, ZoomRatio)
			Return Me._CashedHighlightedPen
		End Get
	End Property

	Public Overrides Property UseDrawingColor As Boolean
		Get
			' Connections always paint in their drawing colour; the setter accepts and discards
			' any value.
			Return True
		End Get
		Set(ByVal Value As Boolean)
		End Set
	End Property

	Public ReadOnly Property AssociatedWires(Optional ByVal ReferenceCable As VeltaNoCable = Nothing) As VeltaNoDictionary
		Get
			' A new dictionary is created on every call, so the field only ever holds the latest
			' unfiltered result. Library objects and invalid connections get it empty.
			Me._CashedAssociatedWires = New VeltaNoDictionary
			Dim parentGroup As VeltaNoConnectionGroup
			Dim subGroup As VeltaNoConnectionSubGroup
			Dim filteredWires As VeltaNoDictionary

			If Me.IsInLibrary Then
				Return Me._CashedAssociatedWires
			Else
				If Not Me.IsValid(False, False) Then
					Return Me._CashedAssociatedWires
				Else
					' Wires are found through the connection's group and then its sub-group. If
					' either lookup returns Nothing, the result stays empty.
					parentGroup = VeltaNoConnectionGroup.GetConnectionGroup(Me, False, False)
					If parentGroup IsNot Nothing Then
						subGroup = parentGroup.GetConnectionSubGroupForConnection(Me)
						If subGroup IsNot Nothing Then Me._CashedAssociatedWires = New VeltaNoDictionary(subGroup.GetWiresAssociatedToConnection(Me))
					End If

					Select Case True
						Case ReferenceCable Is Nothing
							Return Me._CashedAssociatedWires
						Case Else
							filteredWires = New VeltaNoDictionary
							' With a reference cable, only wires whose parent cable is a sub cable
							' of it are kept, in a separate dictionary, leaving the stored
							' unfiltered list untouched.
							For Each wire As VeltaNoWire In Me._CashedAssociatedWires.List
								If wire.ParentCable.IsSubCableOf(ReferenceCable) Then filteredWires.Add(wire, "")
							Next
							Return filteredWires
					End Select
				End If
			End If
		End Get
	End Property

	Public ReadOnly Property LinkedWire As VeltaNoWire
		Get
			' Returns the first object linked in the FROM direction by a "WiredWith" link that is
			' a wire; non-wire links are skipped and Nothing means none was found.
			For Each linkedObject As VeltaNoObject In Me.LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "WiredWith").List
				Dim wire As VeltaNoWire = TryCast(linkedObject, VeltaNoWire)
				If wire IsNot Nothing Then Return wire
			Next
			Return Nothing
		End Get
	End Property

	Public ReadOnly Property LinkedWires As VeltaNoDictionary
		Get
			' Collects all "WiredWith" wires once; the dictionary is then reused until
			' _CashedLinkedWires is set back to Nothing.
			If Me._CashedLinkedWires Is Nothing Then
				Me._CashedLinkedWires = New VeltaNoDictionary
				For Each linkedObject As VeltaNoObject In Me.LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "WiredWith").List
					Dim wire As VeltaNoWire = TryCast(linkedObject, VeltaNoWire)
					If wire IsNot Nothing Then Me._CashedLinkedWires.Add(wire, "")
				Next
			End If

			Return Me._CashedLinkedWires
		End Get
	End Property

	Public ReadOnly Property RepresentedCable As VeltaNoCable
		Get
			' Nothing when the associated equipotential is absent or is not a cable.
			Return TryCast(Me.AssociatedEquipotential, VeltaNoCable)
		End Get
	End Property

	Public Property UnderCableRepresentationBlock As VeltaNoCableIndicator

	Public Overrides ReadOnly Property NavigationObjects As VeltaNoDictionary
		Get
			' Without a represented cable, a fresh empty dictionary is returned, so callers may
			' change it freely.
			If Me.RepresentedCable IsNot Nothing Then
				Return Me.RepresentedCable.NavigationObjects
			Else
				Return New VeltaNoDictionary
			End If
		End Get
	End Property

	''' <summary>
	''' Shared flag: one value for every connection instance.
	''' </summary>
	Public Shared Property ReplacingConnectionType As Boolean

	Public ReadOnly Property IsHarness As Boolean
		Get
			' Harness status depends only on the net branch class deriving from "Harness branch";
			' no class at all gives False.
			If Me.NetBranchClass IsNot Nothing AndAlso Me.NetBranchClass.IsSubClassOf("Harness branch", True) Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	Public ReadOnly Property IsShield As Boolean
		Get
			If Me.EquipotentialClass IsNot Nothing AndAlso Me.EquipotentialClass.IsSubClassOf("Cable shield", True) Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	Private ReadOnly Property HarnessBranchHasSleeving As Boolean
		Get
			If Not Me.IsHarness Then
				Return False
			Else
				' True as soon as any associated net branch is a harness branch with sleeving;
				' branches of other types are ignored.
				For Each netBranch As VeltaNoNetBranch In Me.AssociatedNetBranches.List
					Dim harnessBranch As VeltaNoHarnessBranch = TryCast(netBranch, VeltaNoHarnessBranch)
					If harnessBranch IsNot Nothing AndAlso harnessBranch.HasSleeving Then Return True
				Next
				Return False
			End If
		End Get
	End Property

	Public Property DefaultPartNumber As String
		Get
			' The definition may be Nothing when the class lacks this property. The getter then
			' returns "" and the setter does nothing. The value itself is read fresh on each get.
			If Me._CashedDefaultPartNumberPropertyDefinition Is Nothing Then Me._CashedDefaultPartNumberPropertyDefinition = Me.Class("Default part number", True)
			If Me._CashedDefaultPartNumberPropertyDefinition IsNot Nothing Then
				Return Me._CashedDefaultPartNumberPropertyDefinition.GetValue(Me, True)
			Else
				Return ""
			End If
		End Get
		Set(ByVal Value As String)
			If Me._CashedDefaultPartNumberPropertyDefinition Is Nothing Then Me._CashedDefaultPartNumberPropertyDefinition = Me.Class("Default part number", True)
			If Me._CashedDefaultPartNumberPropertyDefinition IsNot Nothing Then Me._CashedDefaultPartNumberPropertyDefinition.SetValue(Me, Value, True, False)
		End Set
	End Property

	Public Property PriorityConnection As Boolean
		Get
			If Me._CashedPriorityConnectionPropertyDefinition Is Nothing Then Me._CashedPriorityConnectionPropertyDefinition = Me.Class("Priority connection", True)
			' Unlike the other flags, only the definition is cached here: the stored value is
			' reread on every get. When the definition is missing, the last cached Boolean
			' (initially False) is returned.
			If Me._CashedPriorityConnectionPropertyDefinition IsNot Nothing Then
				Dim priorityValue As String = Me._CashedPriorityConnectionPropertyDefinition.GetValue(Me, True)
				If priorityValue = cstVeltaNoTRUE Then
					Me._CashedPriorityConnection = True
				Else
					Me._CashedPriorityConnection = False
				End If
			End If

			Return Me._CashedPriorityConnection
		End Get
		Set(ByVal Value As Boolean)
			If Me._CashedPriorityConnectionPropertyDefinition Is Nothing Then Me._CashedPriorityConnectionPropertyDefinition = Me.Class("Priority connection", True)
			If Me._CashedPriorityConnectionPropertyDefinition IsNot Nothing Then
				Select Case Value
					Case True
						Me._CashedPriorityConnectionPropertyDefinition.SetValue(Me, cstVeltaNoTRUE, True, False)
					Case Else
						Me._CashedPriorityConnectionPropertyDefinition.SetValue(Me, cstVeltaNoFALSE, True, False)
				End Select
			End If
			Me._CashedPriorityConnectionPropertyDefinition = Nothing
		End Set
	End Property

	Private ReadOnly Property CrossedConnections As SortedList(Of Integer, VeltaNoConnection)
		Get
			Dim lineStart, lineEnd As Point
			Dim crossedConnection As VeltaNoConnection
			Dim crossingPoint As Point

			' Built once and kept; nothing here clears _CrossedConnections, so geometry changes
			' are not reflected until the field is reset.
			If Me._CrossedConnections Is Nothing Then
				Me._CrossedConnections = New SortedList(Of Integer, VeltaNoConnection)
				If Me.ShouldEvaluateCrossingLoops Then
					' Both ends are taken in the top-level object's coordinates so that they
					' compare directly with the other connections' ends.
					lineStart = Me.Position(Me.TopLevelParentGraphicalObject, False, True, 0)
					lineEnd = Me.Point1(Me.TopLevelParentGraphicalObject, False, True, 0)
					For Each otherConnection As VeltaNoConnection In Me.TopLevelParentGraphicalObject.ConnectionList
						If Me.ShouldCrossingBeListed(otherConnection) Then
							crossedConnection = otherConnection
							If VeltaNoGraphicalElement.FindLinesIntersection(lineStart, lineEnd, otherConnection.Position(Me.TopLevelParentGraphicalObject, False, True, 0), otherConnection.Point1(Me.TopLevelParentGraphicalObject, False, True, 0), crossingPoint) Then
								' Crossings that fall on either connection's end point are joints
								' rather than crossings, so they are excluded.
								If Not Me.IsOnConnectionExtremity(crossingPoint) AndAlso Not otherConnection.IsOnConnectionExtremity(crossingPoint) Then
									' The key is the rounded distance from this line's start, so
									' the sorted list orders crossings along the line. For a start
									' of (0,0) and crossings at (0,40) and (0,15), the keys are 15
									' then 40. Two crossings rounding to the same distance keep
									' only the first found.
									Dim crossingDistance As Integer = CInt(VeltaNoGraphicalObject.GetDistanceBetweenPoints(lineStart, crossingPoint))
									If Not Me._CrossedConnections.ContainsKey(crossingDistance) Then Me._CrossedConnections.Add(crossingDistance, crossedConnection)
								End If
							End If
						End If
					Next
				End If
			End If

			Return Me._CrossedConnections
		End Get
	End Property

	Private ReadOnly Property ShouldEvaluateCrossingLoops As Boolean
		Get
			' The result is computed once and guarded by a separate flag. With Standard crossing
			' display or no library, it stays False.
			If Not Me._ShouldEvaluateCrossingLoopsCached Then
				Me._CachedShouldEvaluateCrossingLoops = False
				If Me.Environment(True).WireCrossingDisplay <> VeltaNoEnvironment.WireCrossingDisplayTypes.Standard AndAlso Me.CurrentLibrary IsNot Nothing Then
					Dim objectOrientation As Single = Me.Orientation(Me.TopLevelParentGraphicalElement, Nothing)
					Select Case Me.CurrentLibrary.SymbolStandard
						Case VeltaNoLibrary.SymbolStandards.IEC
							' The orientations here are the opposite pairs to
							' IsOrientedForRotation: under IEC, 0 or 180 qualify, otherwise 90 or
							' 270. The comparison is exact, so 89.5 does not qualify.
							If objectOrientation = 0 OrElse objectOrientation = 180 Then Me._CachedShouldEvaluateCrossingLoops = True
						Case Else
							If objectOrientation = 90 OrElse objectOrientation = 270 Then Me._CachedShouldEvaluateCrossingLoops = True
					End Select
				End If
				Me._ShouldEvaluateCrossingLoopsCached = True
			End If

			Return Me._CachedShouldEvaluateCrossingLoops
		End Get
	End Property

	Public Overrides ReadOnly Property TopLeftPosition As VeltaNoConstructionPoint
		Get
			Return Me.MostTopLeftPoint
		End Get
	End Property

#End Region

#Region "Drawing"

	Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
		' Context must hold at least one item, and the first must be a VeltaNoGraphicalElement. It
		' is read before the InCreation check, so this applies even when nothing is drawn.
		Dim contextElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
		If Me.InCreation Then Return

		GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
		' The path from ConnectionPath is cloned so that the scaling and translation below work on
		' a copy, not on the returned path.
		Dim sourcePath As GraphicsPath = CType(Me.ConnectionPath(1).Clone, GraphicsPath)
		Dim contextAngle As Integer = Me.GetContextAngle(Context, False, False)
		Dim contextPosition As Point = Me.GetContextPosition(Context, False, 0)
		Dim scaleFactor As Single
		Me.GetScaleFactors(Context, ZoomRatio, scaleFactor, ConsiderScale)
		' The screen offset is divided by the zoom to bring it into unzoomed units: an offset of
		' 300 at zoom 1.5 becomes 200.
		Dim offSetX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
		Dim offSetY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
		GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
		Dim areaOffSet As New Point(offSetX, offSetY)
		Dim drawnPath As GraphicsPath = Me.GetScaledAndTranslatedPath(sourcePath, scaleFactor, ZoomRatio, contextAngle, contextPosition, areaOffSet)
		' The margin offset is applied using the zoom multiplied by the scale of the first context
		' element.
		drawnPath = Me.GetPathOffSetted(drawnPath, ZoomRatio * contextElement.Scale(1), MarginOffSet)

		Dim drawingPen As Pen = Me.ConnectionPen(ZoomRatio)
		' The external-wire pen replaces the normal one only when the wire is external, this
		' connection asks for dotted display and the session shows external wires.
		If Me.IsExtrenalWire AndAlso Me.ShowDottedWhenExternal AndAlso Session.ShowExternalWires Then drawingPen = Me.ExternalWireLinePen(ZoomRatio)
		GraphicalDisplayGraphics.DrawPath(drawingPen, drawnPath)
		' Only the transformed path is disposed here; the pen is cached on the connection (or
		' supplied by ExternalWireLinePen), so it is not disposed.
		drawnPath.Dispose()

		' Texts and then the arrow are painted after the line, so they appear on top of it.
		Me.DrawText(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, MarginOffSet)
		Me.DrawWireText(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, MarginOffSet)
		Me.DrawArrow(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, 0, 1, Nothing, MarginOffSet)
	End Sub

	Public Sub DrawInnerHarnessBranchSleeving(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
		Dim contextElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
		If Me.InCreation Then Return
		If Me.ParentGraphicalObject Is Nothing Then Return
		' Sleeving is drawn only for harness connections whose branch has sleeving and that have a
		' parent graphical object.
		If Not Me.IsHarness OrElse Not Me.HarnessBranchHasSleeving Then Return

		GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
		Dim sourcePath As GraphicsPath = CType(Me.ConnectionPath(1).Clone, GraphicsPath)
		Dim contextAngle As Integer = Me.GetContextAngle(Context, False, False)
		Dim contextPosition As Point = Me.GetContextPosition(Context, False, 0)
		Dim scaleFactor As Single
		Me.GetScaleFactors(Context, ZoomRatio, scaleFactor, ConsiderScale)
		Dim offSetX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
		Dim offSetY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
		GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
		Dim areaOffSet As New Point(offSetX, offSetY)
		Dim drawnPath As GraphicsPath = Me.GetScaledAndTranslatedPath(sourcePath, scaleFactor, ZoomRatio, contextAngle, contextPosition, areaOffSet)
		drawnPath = Me.GetPathOffSetted(drawnPath, ZoomRatio * contextElement.Scale(1), MarginOffSet)

		' A background-coloured band 1.8 times the connection pen width. Painted over the 2x band
		' from DrawOuterHarnessBranchSleeving, it leaves a rim of 0.1 pen width on each side: a
		' 10-wide pen gives 20 and 18, so a 1-unit outline.
		Dim sleevingWidth As Single = CSng(Me.ConnectionPen(ZoomRatio).Width * 1.8)
		Using sleevingPen As New Pen(BackColor, sleevingWidth)
			sleevingPen.StartCap = LineCap.Round
			sleevingPen.EndCap = LineCap.Round
			GraphicalDisplayGraphics.DrawPath(sleevingPen, drawnPath)
		End Using
		drawnPath.Dispose()
	End Sub

	Public Sub DrawOuterHarnessBranchSleeving(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
		Dim contextElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
		If Me.InCreation Then Return
		If Me.ParentGraphicalObject Is Nothing Then Return
		If Not Me.IsHarness OrElse Not Me.HarnessBranchHasSleeving Then Return

		GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
		Dim sourcePath As GraphicsPath = CType(Me.ConnectionPath(1).Clone, GraphicsPath)
		Dim contextAngle As Integer = Me.GetContextAngle(Context, False, False)
		Dim contextPosition As Point = Me.GetContextPosition(Context, False, 0)
		Dim scaleFactor As Single
		Me.GetScaleFactors(Context, ZoomRatio, scaleFactor, ConsiderScale)
		Dim offSetX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
		Dim offSetY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
		GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
		Dim areaOffSet As New Point(offSetX, offSetY)
		Dim drawnPath As GraphicsPath = Me.GetScaledAndTranslatedPath(sourcePath, scaleFactor, ZoomRatio, contextAngle, contextPosition, areaOffSet)
		drawnPath = Me.GetPathOffSetted(drawnPath, ZoomRatio * contextElement.Scale(1), MarginOffSet)

		' The width is read from the zoomed pen before ConnectionPen(1) is called next. That call
		' resets the shared pen's width, so swapping the two reads would change the result.
		Dim sleevingWidth As Single = CSng(Me.ConnectionPen(ZoomRatio).Width * 2)
		' The band uses the connection pen's colour; this pen is created per call and disposed by
		' Using, unlike the cached connection pen.
		Using sleevingPen As New Pen(Me.ConnectionPen(1).Color, sleevingWidth)
			sleevingPen.StartCap = LineCap.Round
			sleevingPen.EndCap = LineCap.Round
			GraphicalDisplayGraphics.DrawPath(sleevingPen, drawnPath)
		End Using
		drawnPath.Dispose()
	End Sub

	Public Sub DrawHarnessAccessoryBlocks(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
		Dim contextElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
		If Me.InCreation Then Return

		For Each accessoryBlock As VeltaNoWorkBlock In Me.ChildrenWorkBlocks.List
			' Each accessory gets its own copy of the context with itself appended, so siblings do
			' not see each other in the chain and the caller's context is left unchanged.
			Dim accessoryContext As New VeltaNoDictionary(Context)
			accessoryContext.Add(accessoryBlock, "")
			' The source scale is forced to 1 and the source position to Nothing instead of
			' passing the caller's values through.
			accessoryBlock.Draw(accessoryContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, 1, Nothing, MarginOffSet)
		Next
	End Sub

#End Region
End Class
