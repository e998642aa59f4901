' Models a connection as a straight wire from the block's Position to a second construction point,
' Point1, whose StoredPosition acts as an offset from Position (Length, angles and text positions
' are all computed from it alone). Almost every property computes its value once and keeps it in a
' backing field, guarded either by a Boolean flag (which also keeps a Nothing result) or by a
' Nothing check (which retries until something is found). Values read from the block's class
' property definitions are cached the same way; setters write the new text back through the
' definition and clear the cached definition so the next read parses it again. Creating a
' connection from drawn sub-objects copies the first line segment's end into Point1 and then
' deletes that segment.
Imports WW
Imports WW.Cad.Drawing
Imports WW.Cad.Geometry
Imports WW.Cad.Model
Imports WW.Cad.Model.Tables
Imports WW.Cad.Model.Entities
Imports WW.Math
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Brush
Imports System.Drawing.Imaging

Partial Public Class VeltaNoConnection
    Inherits VeltaNoGraphicalBlock
    Implements IVeltaNoConnectionPointCarrier

    ''' <summary>
    ''' Passes the flag straight to the base and creates no Point1, so Point1 is later resolved from
    ''' ConstructionPoints.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.new(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Builds a connection from user-drawn sub-objects; at least one of them must be a
    ''' VeltaNoLineSegmentObject or the instance is only flagged with a creation error.
    ''' </summary>
    Public Sub New(ByVal ParentGraphicalElement As VeltaNoGraphicalElement, ByVal SubObjects As System.Collections.Generic.List(Of VeltaNoGraphicalObject), _
                    ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "Connection", _
                    Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, _
                    Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(ParentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, Nothing)
        If Not AreCreationSubObjectsCompatibleWithConnection(SubObjects) Then
            _CreationError = True
        Else
            ' PrimaryLineSegment searches this block's children, not the SubObjects argument, and
            ' caches the first segment it finds.
            Dim LineSegment As VeltaNoLineSegmentObject = PrimaryLineSegment
            ' The segment's end, in relative coordinates, becomes Point1, so the drawn geometry
            ' survives as the connection's second end.
            _CashedPoint1 = New VeltaNoConnectionPoint(Me, LineSegment.Point1.RelativeX(1, False), LineSegment.Point1.RelativeY(1, False), True, False, False, True)
            SetEquipotentialClassAfterCreation("")
            ' The segment is deleted only after its end has been copied into Point1; reversing
            ' these steps would lose the coordinates.
            LineSegment.DeleteObject(True, False, True, False)
            ' The change event is raised on the top-level parent only when FromDerivedClass is
            ' False.
            If Not FromDerivedClass Then
                ParentGraphicalElement.TopLevelParentGraphicalElement.RaiseEvent_ObjectValueChanged(Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only needs one line segment anywhere in the list; an empty list or one without segments
    ''' shows an error message and returns False.
    ''' </summary>
    Private Function AreCreationSubObjectsCompatibleWithConnection(ByVal SubObjects As System.Collections.Generic.List(Of VeltaNoGraphicalObject) _
                                                                   ) As Boolean
        Dim LineSegment As VeltaNoLineSegmentObject = Nothing
        For Each SubObject As VeltaNoGraphicalObject In SubObjects
            LineSegment = TryCast(SubObject, VeltaNoLineSegmentObject)
            If Not LineSegment Is Nothing Then Exit For
        Next
        If LineSegment Is Nothing Then
            VeltaNoGlobalStuff.Session.ShowMessage("One line segment must be used to create a connecton." & vbCrLf & vbCrLf & "Connection creation cancelled.", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Default connection: width 40, placed at the origin, with Point1 created at (3000, 0), which
    ''' describes a horizontal wire 3000 units long.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject)
        MyBase.New(Parent, Nothing, Nothing, "Connection", False, False, False, Nothing)
        Me.Width = 40
        Me.SetPosition(New System.Drawing.Point(0, 0), False)
        _CashedPoint1 = New VeltaNoConnectionPoint(Me, 3000, 0, True, False, False, True)
        DrawingColor = System.Drawing.Color.FromArgb(255, 78, 78, 78)
    End Sub

    ''' <summary>
    ''' Cached through a Nothing check, so while no line segment child exists, every read scans the
    ''' children again.
    ''' </summary>
    Private _CashedPrimaryLineSegment As VeltaNoLineSegmentObject
    Public ReadOnly Property PrimaryLineSegment() As VeltaNoLineSegmentObject
        Get
            Dim ChildGraphicalObject As VeltaNoGraphicalObject
            If _CashedPrimaryLineSegment Is Nothing Then
                For Each ChildGraphicalBaseObject As VeltaNoBaseObject In ChildrenGraphicalObjects.List
                    ChildGraphicalObject = CType(ChildGraphicalBaseObject, VeltaNoGraphicalObject)
                    _CashedPrimaryLineSegment = TryCast(ChildGraphicalObject, VeltaNoLineSegmentObject)
                    If Not _CashedPrimaryLineSegment Is Nothing Then Exit For
                Next
            End If
            Return _CashedPrimaryLineSegment
        End Get
    End Property

    Private _CashedExternalWireLinePen As System.Drawing.Pen
    ''' <summary>
    ''' The pen's colour and dash style come from ConnectionPen(1.0) the first time only. Its width
    ''' is rewritten on every read as CInt(Width * ZoomRatio); for example, Width 40 at zoom 0.25
    ''' gives 10. Because a single pen object is shared, any caller holding it sees the width from
    ''' the most recent read.
    ''' </summary>
    Public ReadOnly Property ExternalWireLinePen(Optional ByVal ZoomRatio As Single = 1.0) As Pen
        Get
            If _CashedExternalWireLinePen Is Nothing Then
                _CashedExternalWireLinePen = New Pen(Me.ConnectionPen(1.0).Color, Me.ConnectionPen(1.0).Width)
                ' A dash of 4 followed by a gap of 2, both in multiples of the pen width, with
                ' round caps on every dash.
                _CashedExternalWireLinePen.DashPattern = New Single() {4, 2}
                _CashedExternalWireLinePen.DashStyle = System.Drawing.Drawing2D.DashStyle.Custom
                _CashedExternalWireLinePen.DashCap = System.Drawing.Drawing2D.DashCap.Round
                _CashedExternalWireLinePen.StartCap = Drawing2D.LineCap.Round
                _CashedExternalWireLinePen.EndCap = Drawing2D.LineCap.Round
            End If
            _CashedExternalWireLinePen.Width = CInt(Me.Width * ZoomRatio)
            Return _CashedExternalWireLinePen
        End Get

    End Property

    ''' <summary>
    ''' A flag guards this cache, so a missing polyline is remembered as Nothing and the children
    ''' are not scanned again.
    ''' </summary>
    Private _ArrowPolylineCashed As Boolean = False
    Private _CashedArrowPolyline As VeltaNoPolylineObject
    Public ReadOnly Property ArrowPolyline() As VeltaNoPolylineObject
        Get
            Dim ChildGraphicalObject As VeltaNoGraphicalObject
            If Not _ArrowPolylineCashed Then
                For Each ChildGraphicalBaseObject As VeltaNoBaseObject In ChildrenGraphicalObjects.List
                    ChildGraphicalObject = CType(ChildGraphicalBaseObject, VeltaNoGraphicalObject)
                    Dim tempArrowPolyline As VeltaNoPolylineObject = TryCast(ChildGraphicalObject, VeltaNoPolylineObject)
                    If Not tempArrowPolyline Is Nothing Then
                        _CashedArrowPolyline = tempArrowPolyline
                        Exit For
                    End If
                Next
                _ArrowPolylineCashed = True
            End If
            Return _CashedArrowPolyline
        End Get
    End Property

    Private _CashedPoint1 As VeltaNoConstructionPoint
    ''' <summary>
    ''' When no constructor set Point1, it falls back to the item at index 1 of ConstructionPoints,
    ''' which needs at least two points; otherwise the result is Nothing.
    ''' </summary>
    Public ReadOnly Property Point1() As VeltaNoConstructionPoint
        Get
            If _CashedPoint1 Is Nothing Then
                If ConstructionPoints.Count > 1 Then
                    _CashedPoint1 = CType(ConstructionPoints.List(1), VeltaNoConstructionPoint)
                End If
            End If
            Return _CashedPoint1
        End Get
    End Property

    Private _CashedConnectionPath As System.Drawing.Drawing2D.GraphicsPath
    ''' <summary>
    ''' ZoomRatio only matters when the path is first built; later reads return that same path
    ''' whatever ratio they pass.
    ''' </summary>
    Private ReadOnly Property ConnectionPath(Optional ByVal ZoomRatio As Single = 1.0) As System.Drawing.Drawing2D.GraphicsPath
        Get
            If _CashedConnectionPath Is Nothing Then
                _CashedConnectionPath = GetConnectionPath(ZoomRatio)
            End If
            Return _CashedConnectionPath
        End Get
    End Property

    Private _CashedSleevingPath As System.Drawing.Drawing2D.GraphicsPath
    Private ReadOnly Property SleevingPath() As System.Drawing.Drawing2D.GraphicsPath
        Get
            If _CashedSleevingPath Is Nothing Then
                _CashedSleevingPath = GetSleevingPath()
            End If
            Return _CashedSleevingPath
        End Get
    End Property

    Private _CashedOrthogonalPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedOrthogonal As OrthogonalModes
    ''' <summary>
    ''' The stored text may be either a boolean constant or a mode constant: TRUE and the full
    ''' constant map to Full, the partial constant maps to Partial, and anything else maps to None.
    ''' When the class or its definition is missing, None is returned and nothing is cached.
    ''' </summary>
    Public Overloads Property Orthogonal() As OrthogonalModes
        Get
            If _CashedOrthogonalPropertyDefinition Is Nothing Then
                If Me.Class Is Nothing Then
                    Return OrthogonalModes.None
                End If
                _CashedOrthogonalPropertyDefinition = Me.Class("Orthogonal", True)
                If _CashedOrthogonalPropertyDefinition Is Nothing Then
                    Return OrthogonalModes.None
                End If
                Dim result As String = _CashedOrthogonalPropertyDefinition.GetValue(Me, True)
                If result = cstVeltaNoTRUE Then
                    _CashedOrthogonal = OrthogonalModes.Full
                ElseIf result = cstVeltaNoFALSE Then
                    _CashedOrthogonal = OrthogonalModes.None
                ElseIf result = cstOrthogonalFull Then
                    _CashedOrthogonal = OrthogonalModes.Full
                ElseIf result = cstOrthogonalPartial Then
                    _CashedOrthogonal = OrthogonalModes.Partial
                Else
                    _CashedOrthogonal = OrthogonalModes.None
                End If
            End If
            Return _CashedOrthogonal
        End Get
        Set(ByVal Value As OrthogonalModes)
            ' Does nothing when the mode is unchanged. After writing, it drops the cached
            ' definition so the next read re-parses the stored text.
            If Value = Me.Orthogonal Then Exit Property
            If Me.Class Is Nothing Then Exit Property
            _CashedOrthogonalPropertyDefinition = Me.Class("Orthogonal", True)
            If _CashedOrthogonalPropertyDefinition Is Nothing Then Exit Property
            Select Case Value
                Case OrthogonalModes.Full
                    _CashedOrthogonalPropertyDefinition.SetValue(Me, cstOrthogonalFull, True, False)
                Case OrthogonalModes.Partial
                    _CashedOrthogonalPropertyDefinition.SetValue(Me, cstOrthogonalPartial, True, False)
                Case OrthogonalModes.None
                    _CashedOrthogonalPropertyDefinition.SetValue(Me, cstOrthogonalNone, True, False)
            End Select
            _CashedOrthogonalPropertyDefinition = Nothing
        End Set
    End Property

    Private _CashedConnectionPoints As VeltaNoDictionary
    ''' <summary>
    ''' Keys are the two end points, Position and Point1. If Point1 is Nothing on the first read, it
    ''' stays out of the cached dictionary.
    ''' </summary>
    Public ReadOnly Property ConnectionPoints() As VeltaNoDictionary Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.ConnectionPoints
        Get
            If _CashedConnectionPoints Is Nothing Then
                _CashedConnectionPoints = New VeltaNoDictionary
                _CashedConnectionPoints.Add(Me.Position, "")
                If Me.Point1 IsNot Nothing Then
                    _CashedConnectionPoints.Add(Me.Point1, "")
                End If
            End If
            Return _CashedConnectionPoints
        End Get
    End Property

    Private _OrientationCashed As Boolean = False

    Private _CashedOrientation As Single

    ''' <summary>
    ''' Measures the angle from a reference line running 1000 units right of Position to the line
    ''' from Position to Point1, using displayed positions rounded for RootGraphicalElement. The
    ''' result is cached after the first successful read, whatever root is passed later.
    ''' </summary>
    Public Overloads ReadOnly Property Orientation(ByVal RootGraphicalElement As VeltaNoGraphicalElement, Optional ByVal ReferenceConnectionPoint As VeltaNoConnectionPoint = Nothing) As Single
        Get
            Try
                If Not _OrientationCashed Then
                    Dim sourcepoint As New System.Drawing.Point(Me.Position.RoundDisplayedPosition(RootGraphicalElement, True).X + 1000, Me.Position.RoundDisplayedPosition(RootGraphicalElement, True).Y)
                    _CashedOrientation = VeltaNoGraphicalObject.GetAngleBetweenLines(sourcepoint, Me.Position.RoundDisplayedPosition(RootGraphicalElement, True), Me.Point1.RoundDisplayedPosition(RootGraphicalElement, True), False)
                    _OrientationCashed = True
                End If
            Catch ex As Exception
                ' On failure the flag stays False, so the next read tries the computation again.
                _CashedOrientation = 0
            End Try
            Orientation = _CashedOrientation
            ' Seen from Point1, the wire points the opposite way: a cached 270 becomes 450, which
            ' wraps to 90.
            If ReferenceConnectionPoint Is Point1 Then
                Orientation = _CashedOrientation + 180
                If Orientation >= 360 Then
                    Orientation = Orientation Mod 360
                End If
            End If

        End Get
    End Property

    Private _ConnectionTextCashed As Boolean = False
    Private _CashedConnectionText As VeltaNoTextObject
    ''' <summary>
    ''' Returns the first child text element not named "Wire text"; the flag also caches a Nothing
    ''' result.
    ''' </summary>
    Public ReadOnly Property ConnectionText() As VeltaNoTextObject
        Get
            Dim ChildGraphicalElement As VeltaNoGraphicalElement
            If Not _ConnectionTextCashed Then
                _CashedConnectionText = Nothing
                For Each ChildGraphicalBaseElement As VeltaNoBaseObject In ChildrenGraphicalElements.List
                    ChildGraphicalElement = CType(ChildGraphicalBaseElement, VeltaNoGraphicalElement)
                    Dim tempConnectionText As VeltaNoTextObject = TryCast(ChildGraphicalElement, VeltaNoTextObject)
                    If Not tempConnectionText Is Nothing Then
                        If tempConnectionText.Name(True) <> "Wire text" Then
                            _CashedConnectionText = tempConnectionText
                            Exit For
                        End If
                    End If
                Next
                _ConnectionTextCashed = True
            End If
            Return _CashedConnectionText
        End Get
    End Property

    Private _CashedConnectionTextPositionPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedConnectionTextPosition As System.Drawing.Point
    ''' <summary>
    ''' Expects both the "Text position" class property and ConnectionText to exist. The property is
    ''' a percentage along the wire: 50 with Point1 at (2000, 0) gives (1000, 0).
    ''' </summary>
    Private ReadOnly Property ConnectionTextPosition() As System.Drawing.Point
        Get
            If _CashedConnectionTextPositionPropertyDefinition Is Nothing Then
                _CashedConnectionTextPositionPropertyDefinition = Me.Class("Text position", True)
                Dim txtPosition As Single = CType(_CashedConnectionTextPositionPropertyDefinition.GetValue(Me, True), Single) / 100
                Dim xText As Integer = CInt(Point1.StoredPosition.X * txtPosition)
                Dim yText As Integer = CInt(Point1.StoredPosition.Y * txtPosition)
                ' Rectangle is a value type, so changing TextDisplayedArea.Y below does not move
                ' the text itself.
                Dim TextDisplayedArea As System.Drawing.Rectangle = ConnectionText.DisplayedArea
                Dim LastYOrigin As Integer = TextDisplayedArea.Y
                TextDisplayedArea.Y = -CInt(TextDisplayedArea.Height / 2)
                ' The offset is the distance from the text's current top to a vertically centred
                ' top (-Height/2).
                Dim HeigthInDrawingUnit As Integer = TextDisplayedArea.Y - LastYOrigin
                Dim TextAngleFiltered As Single = Me.TextAngle
                ' Converts degrees to radians.
                Dim TextAngleRadian As Double = TextAngleFiltered / 57.2958
                Dim XOffSet As Integer = CInt(Math.Cos(TextAngleRadian) * HeigthInDrawingUnit)
                Dim YOffSet As Integer = CInt(Math.Sin(TextAngleRadian) * HeigthInDrawingUnit)
                ' The vector (cos, sin) * offset is rotated by 90 degrees to push the text
                ' perpendicular to the wire. At angle 0 with an offset of -50, the point (1000, 0)
                ' becomes (1000, -50).
                _CashedConnectionTextPosition = New System.Drawing.Point(xText - YOffSet, yText + XOffSet)
            End If
            Return _CashedConnectionTextPosition
        End Get
    End Property

    Private _WireTextCashed As Boolean = False
    Private _CashedWireText As VeltaNoTextObject
    ''' <summary>
    ''' Looks for a child text named "Wire text". If none exists but ConnectionText does, it clones
    ''' ConnectionText under that name, with a fixed value template stored as-is and left alignment.
    ''' </summary>
    Public ReadOnly Property WireText() As VeltaNoTextObject
        Get
            Dim ChildGraphicalElement As VeltaNoGraphicalElement
            If Not _WireTextCashed Then
                _CashedWireText = Nothing
                For Each ChildGraphicalBaseElement As VeltaNoBaseObject In ChildrenGraphicalElements.List
                    ChildGraphicalElement = CType(ChildGraphicalBaseElement, VeltaNoGraphicalElement)
                    Dim tempWireText As VeltaNoTextObject = TryCast(ChildGraphicalElement, VeltaNoTextObject)
                    If Not tempWireText Is Nothing Then
                        If tempWireText.Name(True) = "Wire text" Then
                            _CashedWireText = tempWireText
                            Exit For
                        End If
                    End If
                Next
                If _CashedWireText Is Nothing AndAlso Not Me.ConnectionText Is Nothing Then
                    _CashedWireText = New VeltaNoTextObject(Me, Me.ConnectionText)
                    _CashedWireText.Name(True) = "Wire text"
                    _CashedWireText.Value(True) = "<r:Parent.GetCableIndicatorWire.Number/Color>"
                    _CashedWireText.Alignment = VeltaNoTextObject.TextAlignments.Left
                    ' The flag is set only after ResetCashedValues returns, so the text found or
                    ' created here is what later reads return.
                    Me.ResetCashedValues(False, Nothing)
                End If
                _WireTextCashed = True
            End If
            Return _CashedWireText
        End Get
    End Property

    Private _CashedireTextPositionPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedWireTextPosition As System.Drawing.Point
    ''' <summary>
    ''' Uses the same percentage interpolation as the connection text but adds no perpendicular
    ''' offset: 25 with Point1 at (0, 4000) gives (0, 1000).
    ''' </summary>
    Private ReadOnly Property WireTextPosition() As System.Drawing.Point
        Get
            If _CashedireTextPositionPropertyDefinition Is Nothing Then
                Me._CashedireTextPositionPropertyDefinition = Me.Class("Wire text position", True)
                Dim WireTxtPosition As Single = CType(Me._CashedireTextPositionPropertyDefinition.GetValue(Me, True), Single) / 100
                Dim xWireText As Integer = CInt(Point1.StoredPosition.X * WireTxtPosition)
                Dim yWireText As Integer = CInt(Point1.StoredPosition.Y * WireTxtPosition)
                _CashedWireTextPosition = New System.Drawing.Point(xWireText, yWireText)
            End If
            Return _CashedWireTextPosition
        End Get
    End Property

    Private _CashedBackGroundColor As System.Drawing.Color
    ''' <summary>
    ''' The first non-empty colour passed is kept, and later arguments are ignored; an unset Color
    ''' field reports IsEmpty.
    ''' </summary>
    Private ReadOnly Property BackGroundColor(ByVal BackColor As Color) As System.Drawing.Color
        Get
            If _CashedBackGroundColor.IsEmpty Then
                _CashedBackGroundColor = BackColor
            End If
            Return _CashedBackGroundColor
        End Get
    End Property

    Private _CashedBackGroundBrush As System.Drawing.SolidBrush
    ''' <summary>
    ''' Built once from the colour kept by BackGroundColor, so a different BackColor on later reads
    ''' changes neither the brush nor the colour.
    ''' </summary>
    Private ReadOnly Property BackGroundBrush(ByVal BackColor As System.Drawing.Color) As System.Drawing.SolidBrush
        Get
            If _CashedBackGroundBrush Is Nothing Then
                _CashedBackGroundBrush = New Drawing.SolidBrush(BackGroundColor(BackColor))
            End If
            Return _CashedBackGroundBrush
        End Get
    End Property

    Private _LengthCashed As Boolean = False
    Private _CashedLength As Double
    ''' <summary>
    ''' Euclidean length of Point1's offset from Position: (3000, 4000) gives 5000. Failures give 0,
    ''' and that value is cached as well.
    ''' </summary>
    Public ReadOnly Property Length() As Double
        Get
            If Not _LengthCashed Then
                Try
                    _CashedLength = Math.Sqrt(Math.Pow(Me.Point1.StoredPosition.X, 2) + Math.Pow(Me.Point1.StoredPosition.Y, 2))
                Catch ex As Exception
                    _CashedLength = 0
                End Try
                _LengthCashed = True
            End If
            Return _CashedLength
        End Get
    End Property

    Private _ConnectionAngleCashed As Boolean = False
    Private _CashedConnectionAngle As Single
    ''' <summary>
    ''' Angle of Point1 from the positive X axis in stored coordinates. Unless AbsoluteAngle is set,
    ''' it is folded into the range below 180 by subtracting 180 once (225 becomes 45). Only the
    ''' argument of the first read matters, since the result is cached.
    ''' </summary>
    Private ReadOnly Property ConnectionAngle(Optional ByVal AbsoluteAngle As Boolean = False) As Single
        Get
            If Not _ConnectionAngleCashed Then
                Dim RefPoint = New System.Drawing.Point(1000, 0)
                _CashedConnectionAngle = VeltaNoGraphicalObject.GetAngleBetweenLines(RefPoint, New System.Drawing.Point(0, 0), Me.Point1.StoredPosition, False)
                If Not AbsoluteAngle Then
                    If _CashedConnectionAngle >= 180 Then
                        _CashedConnectionAngle -= 180
                    End If
                End If
                _ConnectionAngleCashed = True
            End If
            Return _CashedConnectionAngle
        End Get
    End Property

    Private _TextAngleCashed As Boolean = False
    Private _CashedTextAngle As Single
    ''' <summary>
    ''' A folded wire angle above 95 gets 180 added, so 120 becomes 300; angles from 90 to 95 are
    ''' kept as they are.
    ''' </summary>
    Public ReadOnly Property TextAngle() As Single
        Get
            If Not _TextAngleCashed Then
                _CashedTextAngle = Me.ConnectionAngle(False)
                If _CashedTextAngle > 95 Then
                    _CashedTextAngle += 180
                End If
                _TextAngleCashed = True
            End If
            Return _CashedTextAngle
        End Get
    End Property

    Private _CashedConnectionDotSizePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedConnectionDotSize As Integer
    ''' <summary>
    ''' The class property text is converted with CInt; the setter stores the value as a string and
    ''' drops the cached definition so the next read picks it up.
    ''' </summary>
    Public Property ConnectionDotSize() As Integer
        Get
            If _CashedConnectionDotSizePropertyDefinition Is Nothing Then
                _CashedConnectionDotSizePropertyDefinition = Me.Class("Connection dot size", True)
                _CashedConnectionDotSize = CInt(_CashedConnectionDotSizePropertyDefinition.GetValue(Me, True))
            End If
            Return _CashedConnectionDotSize
        End Get
        Set(ByVal Value As Integer)
            Dim propertyDefinition As VeltaNoPropertyDefinition = Me.Class("Connection dot size", True)
            propertyDefinition.SetValue(Me, Value.ToString, True, False)
            _CashedConnectionDotSizePropertyDefinition = Nothing
        End Set
    End Property

    Private _AssociatedEquipotentialCashed As Boolean = False
    Private _CashedAssociatedEquipotential As VeltaNoEquipotential
    ''' <summary>
    ''' Picks the first VeltaNoEquipotential among objects linked FROM this one under
    ''' "ImplementedBy"; a Nothing result is cached too.
    ''' </summary>
    Public Property AssociatedEquipotential() As VeltaNoEquipotential
        Get
            Dim AssociatedEquipotentialLinks As System.Collections.Generic.List(Of VeltaNoObject)
            If Not _AssociatedEquipotentialCashed Then
                _CashedAssociatedEquipotential = Nothing
                AssociatedEquipotentialLinks = Me.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "ImplementedBy")
                If AssociatedEquipotentialLinks.Count > 0 Then
                    For Each ImplementedByLinkedObject As VeltaNoObject In AssociatedEquipotentialLinks
                        Dim tempEquipotential As VeltaNoEquipotential = TryCast(ImplementedByLinkedObject, VeltaNoEquipotential)
                        If Not tempEquipotential Is Nothing Then
                            _CashedAssociatedEquipotential = tempEquipotential
                            Exit For
                        End If
                    Next
                End If
                _AssociatedEquipotentialCashed = True
            End If
            Return _CashedAssociatedEquipotential
        End Get
        Set(ByVal Value As VeltaNoEquipotential)
            If Not Value Is AssociatedEquipotential Then
                ' Setting Nothing only removes the current link. Any other value first unlinks the
                ' current equipotential and then links the new one under "ImplementedBy".
                Select Case Value Is Nothing
                    Case True
                        If Not Me.AssociatedEquipotential Is Nothing Then
                            Me.UnlinkFrom(Me.AssociatedEquipotential, VeltaNoRelationalLink.LinkDirections.NONE, "", True)
                        End If
                    Case False
                        Me.UnlinkFrom(Me.AssociatedEquipotential, VeltaNoRelationalLink.LinkDirections.NONE, "", True)
                        Me.LinkWith(Value, "ImplementedBy", Nothing, True)
                End Select
            End If
        End Set
    End Property

    Private _CashedAssociatedNetBranches As VeltaNoDictionary = Nothing
    ''' <summary>
    ''' Uses the same "ImplementedBy" links as AssociatedEquipotential but keeps every
    ''' VeltaNoNetBranch among them; the dictionary is built once.
    ''' </summary>
    Public ReadOnly Property AssociatedNetBranches() As VeltaNoDictionary
        Get
            If _CashedAssociatedNetBranches Is Nothing Then
                _CashedAssociatedNetBranches = New VeltaNoDictionary
                Dim ConnectionLinks As System.Collections.Generic.List(Of VeltaNoObject) = Me.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "ImplementedBy")
                For Each ConnectionLink As VeltaNoObject In ConnectionLinks
                    Dim NetBranch As VeltaNoNetBranch = TryCast(ConnectionLink, VeltaNoNetBranch)
                    If Not NetBranch Is Nothing Then
                        _CashedAssociatedNetBranches.Add(NetBranch, "")
                    End If
                Next
            End If
            Return _CashedAssociatedNetBranches
        End Get
    End Property

    Private WithEvents _CashedEquipotentialClassPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    Private _CashedEquipotentialClass As VeltaNoClass
    Public Property EquipotentialClass() As VeltaNoClass
        Get
            ' Resolution is repeated on every read while the class path does not resolve to a
            ' VeltaNoClass.
            If _CashedEquipotentialClassPropertyDefinition Is Nothing Or _CashedEquipotentialClass Is Nothing Then
                _CashedEquipotentialClassPropertyDefinition = Me.Class("Net class", True)
                _CashedEquipotentialClass = TryCast(Session.GetObjectByHierarchicalPath(_CashedEquipotentialClassPropertyDefinition.GetValue(Me, True)), VeltaNoClass)
            End If
            Return _CashedEquipotentialClass
        End Get
        Set(ByVal Value As VeltaNoClass)
            If Value Is _CashedEquipotentialClass Then Exit Property
            Select Case Value Is Nothing
                Case True
                    Me.Class("Net class", True).SetValue(Me, "", True, False)
                Case False
                    Me.Class("Net class", True).SetValue(Me, Value.HierarchicalPathByString, True, False)
            End Select
            _CashedEquipotentialClass = Nothing
            Me.ResetCashedValues(False, Nothing)
        End Set
    End Property

    Private WithEvents _CashedNetBranchClassPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedNetBranchClass As VeltaNoClass

    ''' <summary>
    ''' Works exactly like EquipotentialClass but reads and writes the "Net branch class" property.
    ''' </summary>
    Public Property NetBranchClass() As VeltaNoClass
        Get
            If _CashedNetBranchClassPropertyDefinition Is Nothing Or _CashedNetBranchClass Is Nothing Then
                _CashedNetBranchClassPropertyDefinition = Me.Class("Net branch class", True)
                _CashedNetBranchClass = TryCast(Session.GetObjectByHierarchicalPath(_CashedNetBranchClassPropertyDefinition.GetValue(Me, True)), VeltaNoClass)
            End If
            Return _CashedNetBranchClass
        End Get
        Set(ByVal Value As VeltaNoClass)
            If Value Is _CashedNetBranchClass Then Exit Property
            Select Case Value Is Nothing
                Case True
                    Me.Class("Net branch class", True).SetValue(Me, "", True, False)
                Case False
                    Me.Class("Net branch class", True).SetValue(Me, Value.HierarchicalPathByString, True, False)
            End Select
            _CashedNetBranchClass = Nothing
            Me.ResetCashedValues(False, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Not cached: every read resolves the "Work object class" path through the session again.
    ''' </summary>
    Public ReadOnly Property WorkObjectClass() As VeltaNoClass
        Get
            Return TryCast(Session.GetObjectByHierarchicalPath(Me.Class("Work object class", True).GetValue(Me, True)), VeltaNoClass)
        End Get
    End Property

    ''' <summary>
    ''' Compares the two end points' Index values within the top-level element; a tie returns
    ''' Point1.
    ''' </summary>
    Public ReadOnly Property MostTopLeftPoint() As VeltaNoConstructionPoint
        Get
            If Me.Position.Index(Me.TopLevelParentGraphicalElement) < Me.Point1.Index(Me.TopLevelParentGraphicalElement) Then
                Return Me.Position
            Else
                Return Me.Point1
            End If
        End Get
    End Property

    ''' <summary>
    ''' A vertical wire (X offset 0) returns Point1 only when its Y offset is positive. Otherwise
    ''' Point1 is returned only when its X offset is positive, so (0, -500) and (-300, 200) both
    ''' return Position.
    ''' </summary>
    Public ReadOnly Property MostTopRightPoint() As VeltaNoConstructionPoint
        Get
            Select Case True
                Case Me.Point1.StoredPosition.X = 0
                    If Me.Point1.StoredPosition.Y > 0 Then
                        Return Me.Point1
                    Else
                        Return Me.Position
                    End If
                Case Me.Point1.StoredPosition.Y = 0
                    If Me.Point1.StoredPosition.X > 0 Then
                        Return Me.Point1
                    Else
                        Return Me.Position
                    End If
                Case Else
                    If Me.Point1.StoredPosition.X > 0 Then
                        Return Me.Point1
                    Else
                        Return Me.Position
                    End If
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The region is built for the root given on the first read and reused for every later root.
    ''' </summary>
    Public ReadOnly Property SelectionArea(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As System.Drawing.Drawing2D.GraphicsPath
        Get
            If _CashedSelectionArea Is Nothing Then
                _CashedSelectionArea = GetConnectionRegion(RootGraphicalElement)
            End If
            Return _CashedSelectionArea
        End Get
    End Property

    ''' <summary>
    ''' A hit test that uses GraphicsPath.IsVisible on the cached selection region.
    ''' </summary>
    Public ReadOnly Property Overlaps(ByVal SourcePoint As System.Drawing.Point, ByVal RootGraphicalElement As VeltaNoGraphicalElement) As Boolean
        Get
            If Me.SelectionArea(RootGraphicalElement).IsVisible(SourcePoint) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Needs an exact match, so an orientation of 89.9 is not orthogonal.
    ''' </summary>
    Public ReadOnly Property IsOrthogonal() As Boolean
        Get
            Select Case Me.Orientation(Me.TopLevelParentGraphicalElement, Nothing)
                Case 0, 90, 180, 270
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Private _ExtrenalWireCashed As Boolean = False
    Private _CashedExtrenalWire As Boolean
    ''' <summary>
    ''' The wire check is cached, but the session's ShowExternalWires switch is read on every call,
    ''' so toggling the display takes effect without clearing the cache.
    ''' </summary>
    Public ReadOnly Property IsExtrenalWire() As Boolean
        Get
            If Not _ExtrenalWireCashed Then
                _CashedExtrenalWire = Me.CheckIfIsExternalWire()
                _ExtrenalWireCashed = True
            End If
            Return _CashedExtrenalWire And Me.Session.ShowExternalWires
        End Get
    End Property

    Private _CashedHideConnectionNumberPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedHideConnectionNumber As Boolean

    ''' <summary>
    ''' The cached result is True when the wire is shorter than MinimalLenghtToShowNumber, when the
    ''' stored property equals the TRUE constant, or when ConnectionText exists but is not
    ''' displayed.
    ''' </summary>
    Public Property HideConnectionNumber() As Boolean
        Get
            If _CashedHideConnectionNumberPropertyDefinition Is Nothing Then
                _CashedHideConnectionNumberPropertyDefinition = Me.Class("Hide number", True)
                If Me.Length < Me.MinimalLenghtToShowNumber Then
                    _CashedHideConnectionNumber = True
                Else
                    Select Case _CashedHideConnectionNumberPropertyDefinition.GetValue(Me, True)
                        Case Is = cstVeltaNoTRUE
                            _CashedHideConnectionNumber = True
                        Case Else
                            _CashedHideConnectionNumber = False
                    End Select
                End If
                If Not Me.ConnectionText Is Nothing Then
                    If Not Me.ConnectionText.Displayed Then
                        _CashedHideConnectionNumber = True
                    End If
                End If
            End If

            ' Checked on every read and never cached: when printing, a visible number is hidden if
            ' its text is not printable.
            If Not _CashedHideConnectionNumber Then
                If Not Me.ConnectionText Is Nothing Then
                    If Me.ConnectionText.Displayed Then
                        If VeltaNoGlobalStuff.DrawForPrint Then
                            Return Not Me.ConnectionText.Printable
                        End If
                    End If
                End If
            End If

            Return _CashedHideConnectionNumber
        End Get
        Set(ByVal Value As Boolean)
            ' Stores the TRUE or FALSE constant and drops the cached definition, so the next read
            ' recomputes everything, including the length rule.
            Select Case Value
                Case True
                    Me.Class("Hide number", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class("Hide number", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select
            _CashedHideConnectionNumberPropertyDefinition = Nothing
        End Set
    End Property
End Class
