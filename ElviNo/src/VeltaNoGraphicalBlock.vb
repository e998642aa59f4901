' Groups child graphical objects into one block that is drawn, highlighted, hit-tested and
' selected as a single rectangle. That rectangle is the bounding box of its measurable children,
' optionally stretched toward a connection point, and it is cached until a reset clears it. Each
' render or test builds a path from the rectangle and transforms it by the angle and position
' taken from a context dictionary, whose first entry is the root element; each call into a child
' copies the context and appends that child. Property getters read class property definitions
' lazily and cache both the definition and the parsed value, and the reset methods clear those
' caches and dispose pens and brushes so the next getter rebuilds them. Construction positions the
' block first and then copy-pastes each sub-object into it. CreateBlock picks the concrete block
' type from the class hierarchy.
Imports WW.Math
Imports WW.Math.Point2D
Imports System.Drawing.Drawing2D


Public Class VeltaNoGraphicalBlock
    Inherits VeltaNoGraphicalObject

    ''' <summary>
    ''' Blank construction passes the flag straight to the base, so no sub-objects are added, no
    ''' text objects are created from templates and the parent is not notified.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Order matters here: the base constructor attaches the block to Parent before AddSubObjects
    ''' resolves positions against it, and text objects are created only after the sub-objects are
    ''' in place. When FromDerivedClass is True the parent's child-added event is not raised here
    ''' and is left to the caller.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "Graphical Block", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ReferencePoint As Point = Nothing)
        MyBase.New(Parent, GraphicalBlockClassName, IsSystem, [ReadOnly], True, Nothing)
        AddSubObjects(SubObjects, ContextGraphicalElement, ReferencePoint)
        CreateTextObjectsFromTemplates()
        If FromDerivedClass = False Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    Public Overridable Sub AddSubObjects(ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, ByVal RefrencePosition As Point)
        ' A reference point of (0,0) counts as IsEmpty, so an explicit origin is replaced as well.
        ' In that case the first sub-object's position in ParentGraphicalElement becomes the block
        ' position.
        If RefrencePosition.IsEmpty AndAlso SubObjects IsNot Nothing AndAlso SubObjects(0) IsNot Nothing Then RefrencePosition = SubObjects(0).Position(ParentGraphicalElement, False, True, 0)
        ' The block is positioned before any child is added, because AddSubObject measures each
        ' child's offset from this position.
        SetPosition(RefrencePosition, False)
        ' Clears the top-level element's caches so that positions read while the children are
        ' added reflect the block's new position rather than stale cached values.
        If TopLevelParentGraphicalElement IsNot Nothing Then TopLevelParentGraphicalElement.ResetCashedValues(True)
        If SubObjects IsNot Nothing Then
            For Each LocalGraphicalObject As VeltaNoGraphicalObject In SubObjects
                AddSubObject(LocalGraphicalObject, ContextGraphicalElement)
            Next
        End If
    End Sub

    Private _CashedDirectSelectionSolidPen As Pen
    ''' <summary>
    ''' Built once from the BackColor of the first call: the inverted colour, forced fully opaque
    ''' with alpha 255. Later calls with another BackColor return the same pen until
    ''' ResetCashedValues or ResetGraphicalCashes disposes it.
    ''' </summary>
    Public ReadOnly Property DirectSelectionSolidPen(ByVal BackColor As Color) As Pen
        Get
            If _CashedDirectSelectionSolidPen Is Nothing Then
                Dim CurrentColor As Color = GetInvertedColor(BackColor)
                _CashedDirectSelectionSolidPen = New Pen(Color.FromArgb(255, CurrentColor.R, CurrentColor.G, CurrentColor.B))
            End If

            Return _CashedDirectSelectionSolidPen
        End Get
    End Property

    Private _CashedDirectSelectionDashPen As Pen
    ''' <summary>
    ''' A one-unit pen drawn in BackColor itself, not inverted. The dash pattern 4,4 is in multiples
    ''' of the pen width, so at width 1 it gives 4-pixel dashes separated by 4-pixel gaps.
    ''' </summary>
    Public ReadOnly Property DirectSelectionDashPen(ByVal BackColor As Color) As Pen
        Get
            If _CashedDirectSelectionDashPen Is Nothing Then
                _CashedDirectSelectionDashPen = New Pen(BackColor, 1.0F)
                _CashedDirectSelectionDashPen.DashPattern = New Single() {4, 4}
                _CashedDirectSelectionDashPen.DashStyle = Drawing2D.DashStyle.Custom
                _CashedDirectSelectionDashPen.DashCap = Drawing2D.DashCap.Round
            End If

            Return _CashedDirectSelectionDashPen
        End Get
    End Property

    Private _BlockPath As GraphicsPath
    ''' <summary>
    ''' The untransformed rectangle of DisplayedArea, cached until a reset. ObjectPath returns it,
    ''' so a parent block measuring this block in GetDisplayedArea sees this rectangle.
    ''' </summary>
    Private ReadOnly Property BlockPath(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As GraphicsPath
        Get
            If _BlockPath Is Nothing Then
                _BlockPath = New GraphicsPath
                _BlockPath.AddRectangle(DisplayedArea(RootGraphicalElement))
            End If

            Return _BlockPath
        End Get
    End Property

    Private _CashedHighlightedBrush As SolidBrush
    ''' <summary>
    ''' Inverted background colour at alpha 64 of 255, roughly a quarter opaque, so drawing under
    ''' the highlight stays visible. Like the pens, the brush keeps the colour of its first request
    ''' until a reset disposes it.
    ''' </summary>
    Public ReadOnly Property HighlightedBrush(ByVal BackColor As Color) As SolidBrush
        Get
            If _CashedHighlightedBrush Is Nothing Then
                Dim CurrentColor As Color = GetInvertedColor(BackColor)
                Dim NewColor As Color = color.FromArgb(64, CurrentColor.R, CurrentColor.G, CurrentColor.B)
                _CashedHighlightedBrush = New SolidBrush(NewColor)
            End If

            Return _CashedHighlightedBrush

        End Get
    End Property

    Public Overrides ReadOnly Property ObjectPath(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As System.Drawing.Drawing2D.GraphicsPath
        Get
            Return BlockPath(RootGraphicalElement)
        End Get
    End Property

    ''' <summary>
    ''' RootGraphicalElement does not affect the result. GetDisplayedArea replaces a zero width or
    ''' height with 100, so its result is never IsEmpty, and recomputation happens only after
    ''' something clears _CashedDisplayedArea.
    ''' </summary>
    Public Overloads ReadOnly Property DisplayedArea(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As Rectangle
        Get
            If _CashedDisplayedArea.IsEmpty Then _CashedDisplayedArea = GetDisplayedArea()

            Return _CashedDisplayedArea
        End Get
    End Property

    Public Property Name() As String
        Get
            ' Unlike Description, a failure to read or write the "Name" class property is not
            ' caught here and reaches the caller.
            Return Me.Class("Name", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            Me.Class("Name", True).SetValue(Me, value, True, False)
        End Set
    End Property

    Public Property Description() As String
        Get
            ' Any failure while reading the "Description" property yields an empty string, and a
            ' failed write is silently ignored.
            Try
                Return Me.Class("Description", True).GetValue(Me, True)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                Me.Class("Description", True).SetValue(Me, value, True, False)
            Catch ex As Exception

            End Try
        End Set
    End Property

    Private _CashedDrawingColorPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedDrawingColor As Color
    ''' <summary>
    ''' The colour is stored as the decimal text of a signed ARGB integer; Color.Red, for example,
    ''' is stored as "-65536". The getter parses the value once and caches it until the definition
    ''' cache is cleared.
    ''' </summary>
    Public Property DrawingColor() As Color
        Get
            If _CashedDrawingColorPropertyDefinition Is Nothing Then
                _CashedDrawingColorPropertyDefinition = Me.Class("Drawing color", True)
                Try
                    ' CInt parses the stored text. Text that is not a number, or a missing
                    ' definition, drops into the Catch block and the cached colour becomes White.
                    Dim RetreivedColor As Color = Color.FromArgb(CInt(_CashedDrawingColorPropertyDefinition.GetValue(Me, True)))
                    ' The dark-mode mapping is applied when the value is cached, not on each call.
                    ' Switching dark mode therefore shows no effect until the definition cache is
                    ' cleared.
                    If Not Session.IsPrinting AndAlso Session.DarkMode Then
                        RetreivedColor = VeltaNoCommonControlTools.GetDarkModeColor(RetreivedColor, False, False)
                    End If

                    _CashedDrawingColor = RetreivedColor
                Catch ex As Exception
                    _CashedDrawingColor = Color.White
                End Try
            End If

            ' Checked on every call and outside the cache, so monochrome printing returns black
            ' without disturbing the cached screen colour.
            If Session.IsPrinting AndAlso Session.PrintToMonochrome Then
                Return Color.FromArgb(0, 0, 0)
            Else
                Return _CashedDrawingColor
            End If

        End Get
        Set(value As Color)
            ' Clearing the definition cache after the write makes the next get re-read and
            ' re-parse the stored value, including the dark-mode conversion.
            Me.Class("Drawing color", True).SetValue(Me, value.ToArgb.ToString, True, False)
            _CashedDrawingColorPropertyDefinition = Nothing
        End Set
    End Property

    Private _CashedUseDrawingColorPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedUseDrawingColor As Boolean
    Public Overridable Property UseDrawingColor() As Boolean
        Get
            If _CashedUseDrawingColorPropertyDefinition Is Nothing Then
                _CashedUseDrawingColorPropertyDefinition = Me.Class("Use drawing color", True)
                ' The raw string is compared with cstVeltaNoTRUE, without trimming or case
                ' folding; any other value, including an empty one, reads as False.
                Dim RetreivedValue As String = _CashedUseDrawingColorPropertyDefinition.GetValue(Me, True)
                If RetreivedValue = cstVeltaNoTRUE Then
                    _CashedUseDrawingColor = True
                Else
                    _CashedUseDrawingColor = False
                End If
            End If

            Return _CashedUseDrawingColor
        End Get
        Set(value As Boolean)
            ' Returns early when the value is unchanged, so no write is made to the class property
            ' and no change is triggered.
            If value = Me.UseDrawingColor Then Exit Property
            Select Case value
                Case True
                    Me.Class("Use drawing color", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case Else
                    Me.Class("Use drawing color", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select

            _CashedUseDrawingColorPropertyDefinition = Nothing
        End Set

    End Property

    Protected ReadOnly Property RootLibrary() As VeltaNoLibrary
        Get
            ' Returns Nothing when the root object is not a library.
            Return TryCast(Me.RootObject, VeltaNoLibrary)
        End Get

    End Property

    Public Overrides ReadOnly Property IsNavigationalObject() As Boolean
        Get
            Return False
        End Get
    End Property

    Private _CashedChildrenConnectionPointCarrier As VeltaNoDictionary
    ''' <summary>
    ''' Built once from the direct children only, and only from those implementing
    ''' IVeltaNoConnectionPointCarrier. Each carrier is a key with an empty value. ResetCashedValues
    ''' clears the dictionary, while ResetGraphicalCashes leaves it in place.
    ''' </summary>
    Public ReadOnly Property ChildrenConnectionPointCarrier() As VeltaNoDictionary
        Get
            If _CashedChildrenConnectionPointCarrier Is Nothing Then
                _CashedChildrenConnectionPointCarrier = New VeltaNoDictionary
                For Each LocalObject As VeltaNoObject In Me.Children.List
                    If TypeOf (LocalObject) Is IVeltaNoConnectionPointCarrier Then
                        _CashedChildrenConnectionPointCarrier.Add(LocalObject, "")
                    End If
                Next

            End If

            Return _CashedChildrenConnectionPointCarrier
        End Get
    End Property

    Private _CashedDrawContourPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedDrawContour As Boolean
    Public Property DrawContour() As Boolean
        Get
            If _CashedDrawContourPropertyDefinition Is Nothing Then
                _CashedDrawContourPropertyDefinition = Me.Class("Draw contour", True)
                ' The stored text is trimmed and upper-cased before it is compared with
                ' cstVeltaNoTRUE, unlike UseDrawingColor, which compares the raw string.
                Dim RetreivedValue As String = _CashedDrawContourPropertyDefinition.GetValue(Me, True).Trim.ToUpper
                If RetreivedValue = cstVeltaNoTRUE Then
                    _CashedDrawContour = True
                Else
                    _CashedDrawContour = False
                End If
            End If

            Return _CashedDrawContour
        End Get
        Set(value As Boolean)
            Select Case value
                Case True
                    Me.Class("Draw contour", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case Else
                    Me.Class("Draw contour", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select

        End Set
    End Property

    Private _CashedContourColor As Color = Nothing
    Private _CashedContourColorPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Reads the "Contour color" property. It follows the same caching, dark-mode and
    ''' White-on-failure rules as DrawingColor, but has no monochrome override when printing.
    ''' </summary>
    Public Overridable Property DrawingLineColor() As Color
        Get
            If _CashedContourColorPropertyDefinition Is Nothing Then
                _CashedContourColorPropertyDefinition = Me.Class("Contour color", True)
                Try
                    Dim RetreivedColor As Color = Color.FromArgb(CInt(_CashedContourColorPropertyDefinition.GetValue(Me, True)))
                    If Not Session.IsPrinting AndAlso Session.DarkMode Then
                        RetreivedColor = VeltaNoCommonControlTools.GetDarkModeColor(RetreivedColor, False, False)
                    End If

                    _CashedContourColor = RetreivedColor
                Catch ex As Exception
                    _CashedContourColor = Color.White
                End Try
            End If

            Return _CashedContourColor
        End Get
        Set(value As Color)
            Me.Class("Contour color", True).SetValue(Me, value.ToArgb.ToString, True, False)
            _CashedContourColorPropertyDefinition = Nothing
        End Set
    End Property

    Private _CashedContourLineStylePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedContourLineStyle As VeltaNoDrawingObject.LineStyles
    Public Property ContourLineStyle() As VeltaNoDrawingObject.LineStyles
        Get
            If _CashedContourLineStylePropertyDefinition Is Nothing Then
                _CashedContourLineStylePropertyDefinition = Me.Class("Contour line Style", True)
                Dim RetreivedValue As String = _CashedContourLineStylePropertyDefinition.GetValue(Me, True)
                ' Only the exact texts "Dotted" and "Axis" select those styles. Any other text,
                ' including an empty or differently cased value, becomes Plain.
                Select Case RetreivedValue
                    Case "Dotted"
                        _CashedContourLineStyle = VeltaNoDrawingObject.LineStyles.Dotted
                    Case "Axis"
                        _CashedContourLineStyle = VeltaNoDrawingObject.LineStyles.Axis
                    Case Else
                        _CashedContourLineStyle = VeltaNoDrawingObject.LineStyles.Plain
                End Select
            End If

            Return _CashedContourLineStyle
        End Get
        Set(value As VeltaNoDrawingObject.LineStyles)
            ' Any enum value other than Dotted or Axis is written as "Plain", which matches how
            ' the getter reads unknown text back.
            Select Case value
                Case VeltaNoDrawingObject.LineStyles.Dotted
                    Me.Class("Contour line Style", True).SetValue(Me, "Dotted", True, False)
                Case VeltaNoDrawingObject.LineStyles.Axis
                    Me.Class("Contour line Style", True).SetValue(Me, "Axis", True, False)
                Case Else
                    Me.Class("Contour line Style", True).SetValue(Me, "Plain", True, False)
            End Select

            _CashedContourLineStylePropertyDefinition = Nothing
        End Set

    End Property

    Private _CashedContourLineWidthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedContourLineWidth As Integer
    Public Property ContourLineWidth() As Integer
        Get
            If _CashedContourLineWidthPropertyDefinition Is Nothing Then
                _CashedContourLineWidthPropertyDefinition = Me.Class("Contour width", True)
                ' The stored width is multiplied by Scale(1), and the Single result is rounded
                ' into an Integer. Width 3 at scale 1.5 gives 4.5, which rounds to 4 under
                ' banker's rounding. Width 1 at scale 0.4 gives 0, which the next line raises to
                ' 1.
                _CashedContourLineWidth = CInt(_CashedContourLineWidthPropertyDefinition.GetValue(Me, True)) * Scale(1)
                If _CashedContourLineWidth < 1 Then _CashedContourLineWidth = 1
            End If

            Return _CashedContourLineWidth
        End Get
        Set(value As Integer)
            Me.Class("Contour width", True).SetValue(Me, value.ToString, True, False)
            ' The unscaled value assigned here does not last: clearing the definition means the
            ' next get re-reads the property and applies Scale(1) again.
            _CashedContourLineWidth = value
            _CashedContourLineWidthPropertyDefinition = Nothing
        End Set
    End Property

    Protected _CashedContourPen As Pen
    ''' <summary>
    ''' Colour, dash style and caps are fixed when the pen is first built, while the width is
    ''' recomputed on every call. Callers all share one Pen object, which carries the width of the
    ''' most recent request.
    ''' </summary>
    Public ReadOnly Property ContourPen(Optional ByVal ZoomRatio As Single = 1, Optional ByVal Context As VeltaNoDictionary = Nothing) As Pen
        Get
            If _CashedContourPen Is Nothing Then
                _CashedContourPen = New Pen(DrawingLineColor, ContourLineWidth)
                Select Case ContourLineStyle
                    Case VeltaNoDrawingObject.LineStyles.Axis
                        ' Dash, gap, dash, gap lengths of 12, 2, 4 and 2, in multiples of the pen
                        ' width, give a long-short dashed line. Dotted uses a plain 4-on, 2-off
                        ' pattern.
                        _CashedContourPen.DashPattern = New Single() {12, 2, 4, 2}
                        _CashedContourPen.DashStyle = Drawing2D.DashStyle.Custom
                        _CashedContourPen.DashCap = Drawing2D.DashCap.Round
                    Case VeltaNoDrawingObject.LineStyles.Dotted
                        _CashedContourPen.DashPattern = New Single() {4, 2}
                        _CashedContourPen.DashStyle = Drawing2D.DashStyle.Custom
                        _CashedContourPen.DashCap = Drawing2D.DashCap.Round
                    Case Else
                        _CashedContourPen.DashStyle = Drawing2D.DashStyle.Solid
                End Select

                _CashedContourPen.StartCap = Drawing2D.LineCap.Round
                _CashedContourPen.EndCap = Drawing2D.LineCap.Round
            End If

            ' Without a context, no grouping scale is applied.
            Dim GroupingScale As Single = 1

            If Context IsNot Nothing Then
                GroupingScale = GetContextScale(Context, False)
            End If

            ' Width becomes ContourLineWidth × context scale × zoom, rounded by CInt. For example,
            ' 2 × 0.5 × 1.5 = 1.5, which rounds to 2. A result of 0, such as 1 × 1 × 0.4, is
            ' raised to 1 so the contour never disappears.
            _CashedContourPen.Width = CInt((ContourLineWidth * GroupingScale) * ZoomRatio)
            If _CashedContourPen.Width = 0 Then _CashedContourPen.Width = 1
            Return _CashedContourPen
        End Get
    End Property

    Protected _CashedSelectedContourPen As Pen
    ''' <summary>
    ''' Dashes drawn in BackColor with a 4-on, 2-off pattern. DrawSelected lays this pen over the
    ''' normal contour. Its width comes from GetCombinedScales instead of the context and has no
    ''' lower bound of 1, unlike ContourPen.
    ''' </summary>
    Public ReadOnly Property SelectedContourPen(ByVal BackColor As Color, Optional ByVal ZoomRatio As Single = 1) As Pen
        Get
            If _CashedSelectedContourPen Is Nothing Then
                _CashedSelectedContourPen = New Pen(BackColor, ContourLineWidth)
                _CashedSelectedContourPen.DashPattern = New Single() {4, 2}
                _CashedSelectedContourPen.DashStyle = Drawing2D.DashStyle.Custom
                _CashedSelectedContourPen.DashCap = Drawing2D.DashCap.Round
                _CashedSelectedContourPen.StartCap = Drawing2D.LineCap.Round
                _CashedSelectedContourPen.EndCap = Drawing2D.LineCap.Round
            End If

            Dim FinalScale As Single

            FinalScale = GetCombinedScales(False)

            _CashedSelectedContourPen.Width = CInt((ContourLineWidth * FinalScale) * ZoomRatio)

            Return _CashedSelectedContourPen
        End Get
    End Property

    Protected Shared _BackGroundBrush As SolidBrush
    Protected Shared _BackGroundBrushForPrint As SolidBrush
    ''' <summary>
    ''' Shared by every block. The colour comes from the first call after the brush was last
    ''' cleared, and later colours are ignored. The white print brush is recreated together with it,
    ''' and IsPrinting decides which of the two is returned.
    ''' </summary>
    Protected Shared ReadOnly Property BackGroundBrush(ByVal BackGroundColor As Color) As SolidBrush
        Get
            If _BackGroundBrush Is Nothing Then
                _BackGroundBrush = New SolidBrush(BackGroundColor)
                If _BackGroundBrushForPrint IsNot Nothing Then _BackGroundBrushForPrint.Dispose()
                _BackGroundBrushForPrint = New SolidBrush(Color.White)
            End If

            If VeltaNoGlobalStuff.Session.IsPrinting Then
                Return _BackGroundBrushForPrint
            Else
                Return _BackGroundBrush
            End If

        End Get
    End Property

    Protected Shared _ReferencePointPen As Pen
    ''' <summary>
    ''' Shared by every block and built once from the inverted colour at alpha 200. Nothing in this
    ''' class resets it, so the first background colour persists.
    ''' </summary>
    Public Shared ReadOnly Property ReferencePointPen(ByVal BackGroundColor As Color) As Pen
        Get
            If _ReferencePointPen Is Nothing Then
                Dim CurrentColor As Color = GetInvertedColor(BackGroundColor)
                _ReferencePointPen = New Pen(Color.FromArgb(200, CurrentColor.R, CurrentColor.G, CurrentColor.B), 1)
            End If

            Return _ReferencePointPen
        End Get
    End Property

    Private Shared _ReferencePointCrossGraphics As GraphicsPath
    ''' <summary>
    ''' A plus sign centred on the origin with arms of 5 units in each direction. StartFigure keeps
    ''' the two strokes separate, so no segment joins (5,0) to (0,-5).
    ''' </summary>
    Private Shared ReadOnly Property ReferencePointCrossGraphics() As GraphicsPath
        Get
            If _ReferencePointCrossGraphics Is Nothing Then
                Dim Radius As Integer = 5
                Dim pt1 As New Point(-Radius, 0)
                Dim pt2 As New Point(Radius, 0)
                Dim pt3 As New Point(0, -Radius)
                Dim pt4 As New Point(0, Radius)
                _ReferencePointCrossGraphics = New GraphicsPath
                _ReferencePointCrossGraphics.AddLine(pt1, pt2)
                _ReferencePointCrossGraphics.StartFigure()
                _ReferencePointCrossGraphics.AddLine(pt3, pt4)
            End If
            Return _ReferencePointCrossGraphics
        End Get
    End Property

    Public Overrides ReadOnly Property CanScale() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property CanAddConnectionPoint() As Boolean
        Get
            Return False
        End Get

    End Property


    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            ' For a catalogued library item, the label is the trimmed Description, or the
            ' catalogue ID when the description is blank. Every other block uses the base label.
            If Me.IsInLibrary AndAlso Me.CatalogueIDProperty IsNot Nothing Then
                Dim RetreivedDescriptionForLibrary As String = ""
                Dim DescriptionProperty As VeltaNoPropertyDefinition = Me.Class("Description", True)
                If DescriptionProperty IsNot Nothing Then RetreivedDescriptionForLibrary = DescriptionProperty.GetValue(Me, True).Trim
                If RetreivedDescriptionForLibrary = "" Then
                    RetreivedDescriptionForLibrary = Me.CatalogueIDProperty.GetValue(Me, True)
                End If

                Return RetreivedDescriptionForLibrary
            Else
                Return MyBase.DisplayedLabel(UseExtendedLabel)
            End If
        End Get
    End Property

    Private _CashedContourOffSetPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedContourOffSet As Integer
    Public Property ContourOffSet() As Integer
        Get
            If _CashedContourOffSetPropertyDefinition Is Nothing Then
                _CashedContourOffSetPropertyDefinition = Me.Class("Contour offset", True)
                ' A negative stored offset is treated as 0, so
                ' AdjustDisplayedAreaAccordingToConnectionPoints can only push the edge outward
                ' past the connection point.
                _CashedContourOffSet = _CashedContourOffSetPropertyDefinition.GetValue(Me, True)
                If _CashedContourOffSet < 0 Then _CashedContourOffSet = 0
            End If

            Return _CashedContourOffSet
        End Get
        Set(value As Integer)
            ' An unchanged value skips the write. Otherwise the value is written and the
            ' definition cache is cleared, so the next get re-reads the property and re-clamps it.
            If value = Me.ContourOffSet Then Exit Property
            Me.Class("Contour offset", True).SetValue(Me, value.ToString, True, False)
            _CashedContourOffSet = value
            _CashedContourOffSetPropertyDefinition = Nothing
        End Set

    End Property

    Protected Overrides Function GetDisplayedArea() As Rectangle
        ' The bounding box of the children is computed first, and the connection-point adjustment
        ' is then applied on top of it.
        Return AdjustDisplayedAreaAccordingToConnectionPoints(GetDisplayedArea(Me))
    End Function

    ''' <summary>
    ''' Builds the union of the bounds of the children, each transformed the same way as when it is
    ''' displayed. Text, dimension and background objects are left out, so labels and dimensions do
    ''' not enlarge the block.
    ''' </summary>
    Protected Overridable Overloads Function GetDisplayedArea(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As Rectangle
        Dim MinX As Integer
        Dim MaxX As Integer
        Dim MinY As Integer
        Dim MaxY As Integer
        Dim firt As Boolean = False
        For Each LocalGraphicalObject As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
            Dim CurrentTextObject As VeltaNoTextObject = TryCast(LocalGraphicalObject, VeltaNoTextObject)
            Dim CurrentDimensionObject As VeltaNoDimensionObject = TryCast(LocalGraphicalObject, VeltaNoDimensionObject)
            If CurrentTextObject Is Nothing AndAlso
               LocalGraphicalObject.IsBackgroundObject = False AndAlso
               CurrentDimensionObject Is Nothing Then

                Dim CurrentContext As VeltaNoDictionary = LocalGraphicalObject.GetNaturalGraphicalContext(Me, Nothing)

                Dim ContextPosition As Point = LocalGraphicalObject.GetContextPosition(CurrentContext, True, 0)
                Dim FakeContext As New VeltaNoDictionary()
                FakeContext.Add(Me, "")
                Dim CurrentAngle As Integer = LocalGraphicalObject.GetContextAngle(CurrentContext, True, False)
                Dim CurrentScale As Single = LocalGraphicalObject.GetCombinedScalesEx(False)
                ' The child's cached ObjectPath is cloned before scaling, rotation and
                ' translation, so the shared path is not altered. The clone is disposed as soon as
                ' its bounds are read.
                Dim CurrentPath As GraphicsPath = LocalGraphicalObject.GetScaledAndTranslatedPath(LocalGraphicalObject.ObjectPath(Me).Clone, CurrentScale, 1, CurrentAngle, ContextPosition)
                Dim CurrentRectangleF As RectangleF = CurrentPath.GetBounds
                CurrentPath.Dispose()
                ' Assigning Single coordinates to Point rounds them to whole units.
                Dim TempMin As New Point(CurrentRectangleF.X, CurrentRectangleF.Y)
                Dim TempMax As New Point(CurrentRectangleF.Right, CurrentRectangleF.Bottom)

                ' The first measured child seeds all four extremes through firt, and later
                ' children only widen them. For example, child bounds (0,0)-(10,20) and
                ' (-5,5)-(8,30) give X -5, Y 0, width 15 and height 30.
                If MinX > TempMin.X Or firt = False Then MinX = TempMin.X
                If MaxX < TempMax.X Or firt = False Then MaxX = TempMax.X
                If MinY > TempMin.Y Or firt = False Then MinY = TempMin.Y
                If MaxY < TempMax.Y Or firt = False Then MaxY = TempMax.Y

                firt = True
            End If
        Next

        Dim ResRectangle As New Rectangle

        ResRectangle.X = MinX
        ResRectangle.Y = MinY
        ResRectangle.Width = MaxX - MinX
        ResRectangle.Height = MaxY - MinY

        ' A zero height, either from a flat child or from no measured child at all, becomes 100
        ' units centred on the original Y. With no measured child, both fallbacks together yield
        ' (-50,-50,100,100).
        If ResRectangle.Height = 0 Then
            ResRectangle.Height = 100
            ResRectangle.Y -= 50
        End If
        If ResRectangle.Width = 0 Then
            ResRectangle.Width = 100
            ResRectangle.X -= 50
        End If

        Return ResRectangle

    End Function

    ''' <summary>
    ''' Runs only when a contour is drawn and only ever enlarges the area. With no library, or an
    ''' IEEE symbol standard, the top edge (smallest Y) moves toward the connection point with the
    ''' smallest Y while the bottom stays. Under any other standard the right edge moves toward the
    ''' connection point with the largest X.
    ''' </summary>
    Protected Overridable Function AdjustDisplayedAreaAccordingToConnectionPoints(ByVal SourceDisplayedArea As Rectangle) As Rectangle
        If DrawContour Then
            If (CurrentLibrary Is Nothing) = True OrElse (CurrentLibrary.SymbolStandard = VeltaNoLibrary.SymbolStandards.IEEE) = True Then
                'Horizontal block with vertical connection points
                Dim LowestConnectionPoint As VeltaNoConnectionPoint = GetLowestConnectionPoint()
                If LowestConnectionPoint IsNot Nothing Then
                    ' For example, an area with Y 10 and height 40 (bottom 50), a point at Y 0 and
                    ' an offset of 5 gives -5, which is less than 10. Y becomes -5 and the height
                    ' becomes 55, keeping the bottom at 50.
                    If LowestConnectionPoint.Position(Me, False, True, 0).Y - ContourOffSet < SourceDisplayedArea.Y Then
                        Dim Bottom As Integer = SourceDisplayedArea.Bottom
                        SourceDisplayedArea.Y = LowestConnectionPoint.Position(Me, False, True, 0).Y - ContourOffSet
                        SourceDisplayedArea.Height = Bottom - SourceDisplayedArea.Y
                    End If
                End If
            Else
                'Vertical block with horizontal connection points
                Dim FarthestRightConnectionPoint As VeltaNoConnectionPoint = GetFarthestRightConnectionPoint()
                If FarthestRightConnectionPoint IsNot Nothing Then
                    ' For example, an area with X 0 and width 20, a point at X 30 and an offset of
                    ' 5 gives 35, which exceeds 20, so the width becomes 35 and X stays at 0.
                    If FarthestRightConnectionPoint.Position(Me, False, True, 0).X + ContourOffSet > SourceDisplayedArea.Right Then
                        Dim Right As Integer = SourceDisplayedArea.Right
                        SourceDisplayedArea.Width = FarthestRightConnectionPoint.Position(Me, False, True, 0).X + ContourOffSet - SourceDisplayedArea.X
                    End If
                End If
            End If
        End If

        Return SourceDisplayedArea
    End Function

    ''' <summary>
    ''' Returns the sub connection point with the smallest Y in the block's frame, or Nothing when
    ''' there are none. The strict comparison keeps the earliest point on ties.
    ''' </summary>
    Private Function GetLowestConnectionPoint() As VeltaNoConnectionPoint
        Dim LowestConnectionPoint As VeltaNoConnectionPoint = Nothing
        For Each CurrentConnectionPoint As VeltaNoConnectionPoint In Me.AllSubConnectionPoints.List
            If LowestConnectionPoint Is Nothing Then
                LowestConnectionPoint = CurrentConnectionPoint
            Else
                If CurrentConnectionPoint.Position(Me, False, True, 0).Y < LowestConnectionPoint.Position(Me, False, True, 0).Y Then LowestConnectionPoint = CurrentConnectionPoint
            End If

        Next

        Return LowestConnectionPoint
    End Function

    ''' <summary>
    ''' Returns the sub connection point with the largest X in the block's frame, or Nothing when
    ''' there are none. Ties keep the earliest point.
    ''' </summary>
    Private Function GetFarthestRightConnectionPoint() As VeltaNoConnectionPoint
        Dim FarthestRightConnectionPoint As VeltaNoConnectionPoint = Nothing
        For Each CurrentConnectionPoint As VeltaNoConnectionPoint In Me.AllSubConnectionPoints.List
            If FarthestRightConnectionPoint Is Nothing Then
                FarthestRightConnectionPoint = CurrentConnectionPoint
            Else
                If CurrentConnectionPoint.Position(Me, False, True, 0).X > FarthestRightConnectionPoint.Position(Me, False, True, 0).X Then FarthestRightConnectionPoint = CurrentConnectionPoint
            End If

        Next

        Return FarthestRightConnectionPoint
    End Function

    ''' <summary>
    ''' The block contributes no path of its own here. Each child element builds its positioned path
    ''' for the given purpose.
    ''' </summary>
    Public Overrides Sub SetPositionedGraphicsPath(ByVal Purpose As VeltaNoPhantomDrawingObjects.Purposes)
        For Each LocalGraphicalElement As VeltaNoGraphicalElement In Me.ChildrenGraphicalElements.List
            LocalGraphicalElement.SetPositionedGraphicsPath(Purpose)
        Next


    End Sub

    ''' <summary>
    ''' The contour is drawn before the children, so the children paint over it. Each child gets a
    ''' fresh copy of the context with itself appended, so siblings never appear in one another's
    ''' chain.
    ''' </summary>
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)
        If Not Me.Displayed Then Exit Sub

        If Me.DrawContour Then DrawBlockContour(Context, GraphicalDisplayGraphics, ZoomRatio, ContourPen(ZoomRatio, Context), DrawingAreaOffSet, ConsiderScale, MarginOffSet)

        For Each LocalGraphicalObject As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
            Dim FakeContext As New VeltaNoDictionary(Context)
            FakeContext.Add(LocalGraphicalObject, "")
            LocalGraphicalObject.Draw(FakeContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        Next

    End Sub

    ''' <summary>
    ''' The highlight fills the block rectangle after it has been zoomed, rotated by the context
    ''' angle, moved to the context position plus the drawing offset, and shifted by the margin at
    ''' zoom × root scale. Context must hold the root as its first entry.
    ''' </summary>
    Public Overrides Sub DrawMouseOver(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal BrushForHighlight As System.Drawing.SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)
        Dim RootGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim path As New GraphicsPath()
        path.AddRectangle(Me.DisplayedArea)

        Dim ScaleY As Single
        GetScaleFactors(Context, ZoomRatio, ScaleY, ConsiderScale)

        Dim CurrentAngle As Integer = GetContextAngle(Context, False, False)
        ' The screen offset is divided by the zoom and rounded; for example, an offset of 30 at
        ' zoom 2 becomes 15.
        Dim DeltaX As Integer = DrawingAreaOffSet.X / ZoomRatio
        Dim DeltaY As Integer = DrawingAreaOffSet.Y / ZoomRatio
        Dim DrawOffSet As Point = New Point(DeltaX, DeltaY)
        Dim ContextPosition As Point = GetContextPosition(Context, False, 0)
        Dim path2 As GraphicsPath = GetScaledAndTranslatedPath(path, ZoomRatio, ZoomRatio, CurrentAngle, ContextPosition, DrawOffSet)
        path2 = GetPathOffSetted(path2, ZoomRatio * RootGraphicalElement.Scale(1), MarginOffSet)
        Dim HighLightBrush As SolidBrush

        ' A brush supplied by the caller takes precedence over the cached highlight brush.
        If BrushForHighlight Is Nothing Then
            HighLightBrush = Me.HighlightedBrush(BackColor)
        Else
            HighLightBrush = BrushForHighlight
        End If

        GraphicalDisplayGraphics.FillPath(HighLightBrush, path2)

        path.Dispose()

    End Sub

    Public Overrides Sub DrawHighlighted(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal BrushForHighlight As System.Drawing.SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)
        If Displayed = False Then Exit Sub
        ' Hidden blocks draw nothing, and a visible block is filled only when
        ' ShouldDrawHightlighted is True.
        If Me.ShouldDrawHightlighted = True Then Me.DrawMouseOver(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ConsiderScale, DrawingAreaOffSet, BrushForHighlight, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

    End Sub

    ''' <summary>
    ''' The base selection is drawn first, followed by each non-text child. Children get False for
    ''' DrawParentGrouping and DrawConstructionPoints, so they do not repeat the block's grouping
    ''' frame or their own construction points.
    ''' </summary>
    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)
        If Not Me.Displayed Then Exit Sub
        MyBase.DrawSelected(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        For Each LocalGraphicalObject As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
            Dim CurrentTextObject As VeltaNoTextObject = TryCast(LocalGraphicalObject, VeltaNoTextObject)
            If CurrentTextObject IsNot Nothing Then Continue For
            Dim CurrentContext As New VeltaNoDictionary(Context)
            CurrentContext.Add(LocalGraphicalObject, "")
            LocalGraphicalObject.DrawSelected(CurrentContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, False, False, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        Next
        ' The block's position marker is skipped while a construction point is being dragged.
        If Not VeltaNoConstructionPoint.DrawObjectFromMovedConstructionPoint Then
            Dim PositionContext As New VeltaNoDictionary(Context)
            PositionContext.Add(Me.Position, "")
            Me.Position.DrawSelected(PositionContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, True, True, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        End If

        If Not Me.DrawContour Then Exit Sub

        ' The contour is drawn twice: first with the normal contour pen, then with the
        ' background-coloured dashed pen on top. The result is a selected contour whose dashes
        ' alternate between the contour colour and the background.
        Me.DrawBlockContour(Context, GraphicalDisplayGraphics, ZoomRatio, ContourPen(ZoomRatio, Context), DrawingAreaOffSet, ConsiderScale, MarginOffSet)
        Me.DrawBlockContour(Context, GraphicalDisplayGraphics, ZoomRatio, SelectedContourPen(BackColor, ZoomRatio), DrawingAreaOffSet, ConsiderScale, MarginOffSet)


    End Sub

    ''' <summary>
    ''' Applies the same transform as DrawMouseOver but strokes the rectangle instead of filling it.
    ''' An empty MouseDelta is replaced by (0,0) so that no offset is applied.
    ''' </summary>
    Protected Sub DrawBlockContour(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal CurrentPen As Pen, Optional ByVal MouseDelta As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)
        Dim RootGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        If MouseDelta.IsEmpty Then MouseDelta = New Point(0, 0)
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim path As New GraphicsPath()
        path.AddRectangle(Me.DisplayedArea)

        Dim ScaleY As Single
        GetScaleFactors(Context, ZoomRatio, ScaleY, ConsiderScale)

        Dim CurrentAngle As Integer = GetContextAngle(Context, False, False)
        Dim DeltaX As Integer = MouseDelta.X / ZoomRatio
        Dim DeltaY As Integer = MouseDelta.Y / ZoomRatio
        Dim DrawOffSet As Point = New Point(DeltaX, DeltaY)
        Dim ContextPosition As Point = GetContextPosition(Context, False, 0)
        Dim path2 As GraphicsPath = GetScaledAndTranslatedPath(path, ZoomRatio, ZoomRatio, CurrentAngle, ContextPosition, DrawOffSet)
        path2 = GetPathOffSetted(path2, ZoomRatio * RootGraphicalElement.Scale(1), MarginOffSet)
        GraphicalDisplayGraphics.DrawPath(CurrentPen, path2)

        path2.Dispose()

    End Sub

    ''' <summary>
    ''' Depth-first search for every chain of elements leading from this block to
    ''' SourceGraphicalElement. CurrentContext acts as a shared stack: the block is pushed, its
    ''' children are searched, and it is popped on the way out. An element reachable along several
    ''' paths yields several contexts.
    ''' </summary>
    Public Overrides Function GetGraphicalContextForObject(ByVal SourceGraphicalElement As VeltaNoGraphicalElement, Optional ByVal CurrentContext As VeltaNoDictionary = Nothing, Optional ByVal ExistingContexts As List(Of VeltaNoDictionary) = Nothing) As List(Of VeltaNoDictionary)
        If ExistingContexts Is Nothing Then ExistingContexts = New List(Of VeltaNoDictionary)
        If CurrentContext Is Nothing Then CurrentContext = New VeltaNoDictionary
        CurrentContext.Add(Me, "")
        If SourceGraphicalElement Is Me Then
            ' A copy is stored because CurrentContext keeps changing as the search goes on.
            ExistingContexts.Add(New VeltaNoDictionary(CurrentContext))
        Else
            For Each LocalChildrenGraphicalElement As VeltaNoGraphicalElement In Me.ChildrenGraphicalElements.List
                ExistingContexts = LocalChildrenGraphicalElement.GetGraphicalContextForObject(SourceGraphicalElement, CurrentContext, ExistingContexts)
            Next

        End If

        ' Popping the block here keeps the shared dictionary correct for the next sibling searched
        ' by the caller.
        CurrentContext.Remove(Me)
        Return ExistingContexts
    End Function


    Private Function IsMeOrChildOrParentSelected(ByVal SelectedObjects As List(Of IVeltaNoUIItem)) As Boolean
        For Each LocalUIItem As IVeltaNoUIItem In SelectedObjects
            Dim CurrentGraphicalEditorItem As IVeltaNoGraphicalEditorItem = TryCast(LocalUIItem, IVeltaNoGraphicalEditorItem)
            ' The loop stops with False at the first item that is not a graphical editor item,
            ' even if a later item would have matched.
            If CurrentGraphicalEditorItem Is Nothing Then Return False

            If CurrentGraphicalEditorItem.SourceVeltaNoObject Is Me Then Return True
            If LocalUIItem.SourceVeltaNoObject Is Me.ParentGraphicalGrouping Then Return True

            ' Only direct graphical children are checked, not deeper descendants.
            If ChildrenGraphicalObjects.List.Contains(CurrentGraphicalEditorItem.SourceVeltaNoObject) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' A top-level block is never selected itself: the test is forwarded to each child and None is
    ''' returned. A nested block is tested by the four corners of its rotated rectangle.
    ''' </summary>
    Public Overrides Function SelectionAreaHitTest(ByVal GraphicalContext As VeltaNoDictionary, ByVal SelectionArea As Rectangle, ByVal ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As SelectionAreaResults
        Dim RootGraphicalElement As VeltaNoGraphicalElement = GraphicalContext.List(0)
        If AlreadySelectedGraphicalContexts Is Nothing Then AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList

        Select Case Me.TopLevelParentGraphicalElement Is Me
            Case True
                For Each CurrentGraphicalObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
                    Dim CurrentContext As New VeltaNoDictionary(GraphicalContext)
                    CurrentContext.Add(CurrentGraphicalObject, "")
                    CurrentGraphicalObject.SelectionAreaHitTest(CurrentContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
                Next

                Return SelectionAreaResults.None
            Case Else
                Dim PointsInSelectionArea As Integer
                For Each LocalPoint As Point In Me.GetDisplayedAreaCornersPointList(GraphicalContext, Me.Position(RootGraphicalElement, False, True, 0))
                    If Me.IsPointWithinSelectionArea(LocalPoint, SelectionArea) = True Then
                        PointsInSelectionArea += 1
                        ' With a negative selection width, a single corner inside the area is
                        ' enough to record the block and return Partial.
                        If SelectionArea.Width < 0 Then
                            AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                            Return SelectionAreaResults.Partial
                        End If
                    End If
                Next

                ' AddRectangle yields exactly four path points, so a count of 4 means every corner
                ' is inside and the block is fully enclosed.
                If PointsInSelectionArea = 4 Then
                    AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                    Return SelectionAreaResults.Complete
                Else

                    ' When the block is not fully enclosed, its children may still be caught
                    ' individually, but the block itself reports None.
                    Me.SelectionAreaHitTestForChildren(GraphicalContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
                    Return SelectionAreaResults.None
                End If

        End Select
    End Function

    ''' <summary>
    ''' Only sub-selectable children are visited. Text objects are tested directly, while nested
    ''' blocks and connection point blocks are searched through their own children rather than as
    ''' wholes. Any exception ends the walk, and contexts added before it stay in the list.
    ''' </summary>
    Public Overridable Sub SelectionAreaHitTestForChildren(ByVal GraphicalContext As VeltaNoDictionary, ByVal SelectionArea As Rectangle, ByVal ShowEmptyAttributeNames As Boolean, ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList)
        If AlreadySelectedGraphicalContexts Is Nothing Then AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList

        Try


            For Each CurrentGraphicalObject As VeltaNoGraphicalObject In Me.ChildrenGraphicalObjects.List
                If CurrentGraphicalObject.SubSelectable Then
                    Dim CurrentContext As New VeltaNoDictionary(GraphicalContext)
                    CurrentContext.Add(CurrentGraphicalObject, "")
                    Dim CurrentTextObject As VeltaNoTextObject = TryCast(CurrentGraphicalObject, VeltaNoTextObject)
                    Dim CurrentGraphicalBlock As VeltaNoGraphicalBlock = TryCast(CurrentGraphicalObject, VeltaNoGraphicalBlock)
                    Dim CurrentConnectionPointBlock As VeltaNoConnectionPointBlock = TryCast(CurrentGraphicalObject, VeltaNoConnectionPointBlock)
                    Select Case True
                        Case CurrentTextObject IsNot Nothing
                            CurrentTextObject.SelectionAreaHitTest(CurrentContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
                        Case CurrentGraphicalBlock IsNot Nothing
                            CurrentGraphicalBlock.SelectionAreaHitTestForChildren(CurrentContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
                        Case CurrentConnectionPointBlock IsNot Nothing
                            CurrentConnectionPointBlock.SelectionAreaHitTestForChildren(CurrentContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
                    End Select

                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The rectangle is rotated about the origin by the context angle, and each corner is then
    ''' shifted by Position, which defaults to (0,0). On any failure the list is empty, so the
    ''' caller counts no corners inside the area.
    ''' </summary>
    Protected Function GetDisplayedAreaCornersPointList(ByVal CurrentContect As VeltaNoDictionary, Optional ByVal Position As Point = Nothing) As List(Of Point)
        Dim ResultList As New List(Of Point)

        Try


            Dim RootGraphicalElement As VeltaNoGraphicalElement = CurrentContect.List(0)
            Using TempGraphicPath As New GraphicsPath
                TempGraphicPath.AddRectangle(Me.DisplayedArea(RootGraphicalElement))

                Using TempMatrix As New Matrix
                    TempMatrix.Rotate(Me.GetContextAngle(CurrentContect, False, False))
                    TempGraphicPath.Transform(TempMatrix)
                    For Each LocalPointF As PointF In TempGraphicPath.PathPoints
                        ' Corner coordinates are rounded to whole units before being offset.
                        Dim LocalPoint As New Point(LocalPointF.X, LocalPointF.Y)
                        LocalPoint.Offset(Position)
                        ResultList.Add(LocalPoint)
                    Next
                End Using

            End Using
        Catch ex As Exception
            ResultList = New List(Of Point)
        End Try

        Return ResultList

    End Function


    ''' <summary>
    ''' Nothing here is cleared when the base returns False, and False propagates. Otherwise all
    ''' drawing resources are disposed and every property-definition cache is cleared, so each
    ''' getter re-reads its class property on its next call.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False

        If _BlockPath IsNot Nothing Then _BlockPath.Dispose()
        _BlockPath = Nothing
        If _CashedHighlightedBrush IsNot Nothing Then _CashedHighlightedBrush.Dispose()
        _CashedHighlightedBrush = Nothing
        If _CashedDirectSelectionSolidPen IsNot Nothing Then _CashedDirectSelectionSolidPen.Dispose()
        _CashedDirectSelectionSolidPen = Nothing

        If _CashedDirectSelectionDashPen IsNot Nothing Then _CashedDirectSelectionDashPen.Dispose()
        _CashedDirectSelectionDashPen = Nothing

        _CashedDrawingColorPropertyDefinition = Nothing
        _CashedUseDrawingColorPropertyDefinition = Nothing
        _CashedChildrenConnectionPointCarrier = Nothing

        _CashedDrawContourPropertyDefinition = Nothing
        _CashedContourColorPropertyDefinition = Nothing
        _CashedContourLineStylePropertyDefinition = Nothing
        _CashedContourLineWidthPropertyDefinition = Nothing

        If _CashedContourPen IsNot Nothing Then
            _CashedContourPen.Dispose()
            _CashedContourPen = Nothing
        End If

        If _CashedSelectedContourPen IsNot Nothing Then
            _CashedSelectedContourPen.Dispose()
            _CashedSelectedContourPen = Nothing
        End If

        _CashedContourOffSetPropertyDefinition = Nothing

        ' The background brush is shared, so a reset of any block disposes it for all blocks, and
        ' the next request recreates it.
        If Not _BackGroundBrush Is Nothing Then _BackGroundBrush.Dispose()
        _BackGroundBrush = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Matching is by reference against the cached definitions. A change to the drawing colour or
    ''' its switch clears that cache and the graphical resources only, while a change to a contour
    ''' property triggers a full reset. A Nothing argument matches the first of these caches that is
    ''' still Nothing.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        Select Case True
            Case ReferencePropertyDefinition Is _CashedDrawingColorPropertyDefinition
                _CashedDrawingColorPropertyDefinition = Nothing
                ResetGraphicalCashes(False)
            Case ReferencePropertyDefinition Is _CashedUseDrawingColorPropertyDefinition
                _CashedUseDrawingColorPropertyDefinition = Nothing
                ResetGraphicalCashes(False)
            Case Else
                If ReferencePropertyDefinition Is _CashedDrawContourPropertyDefinition Then ResetCashedValues(False)
                If ReferencePropertyDefinition Is _CashedContourColorPropertyDefinition Then ResetCashedValues(False)
                If ReferencePropertyDefinition Is _CashedContourLineStylePropertyDefinition Then ResetCashedValues(False)
                If ReferencePropertyDefinition Is _CashedContourLineWidthPropertyDefinition Then ResetCashedValues(False)
                If ReferencePropertyDefinition Is _CashedContourOffSetPropertyDefinition Then ResetCashedValues(False)
        End Select

    End Sub

    ''' <summary>
    ''' Lighter than ResetCashedValues: the paths, pens and brushes are disposed, but the
    ''' property-definition caches, the carrier dictionary and the shared background brush are left
    ''' untouched.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then Return False
        If _BlockPath IsNot Nothing Then _BlockPath.Dispose()
        _BlockPath = Nothing
        If _CashedHighlightedBrush IsNot Nothing Then _CashedHighlightedBrush.Dispose()
        _CashedHighlightedBrush = Nothing
        If _CashedDirectSelectionSolidPen IsNot Nothing Then _CashedDirectSelectionSolidPen.Dispose()
        _CashedDirectSelectionSolidPen = Nothing

        If _CashedDirectSelectionDashPen IsNot Nothing Then _CashedDirectSelectionDashPen.Dispose()
        _CashedDirectSelectionDashPen = Nothing

        If _CashedSelectedContourPen IsNot Nothing Then
            _CashedSelectedContourPen.Dispose()
            _CashedSelectedContourPen = Nothing
        End If

        If _CashedContourPen IsNot Nothing Then
            _CashedContourPen.Dispose()
            _CashedContourPen = Nothing
        End If

        Return True

    End Function

    Public Overrides Function RemoveChild(ByVal Child As VeltaNoObject, Optional ByVal MustRaiseRefresh As Boolean = True) As Boolean
        ' True is always passed to the base, whatever MustRaiseRefresh says. Removing the last
        ' graphical child then deletes the block itself, and the caller's flag governs that
        ' refresh.
        Dim BaseFunctionResult As Boolean = MyBase.RemoveChild(Child, True)
        If Me.ChildrenGraphicalObjects.Count = 0 Then Me.DeleteObject(MustRaiseRefresh, True, False, False)

        Return BaseFunctionResult
    End Function



    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate

        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        ' Explode is offered only outside a library, for a block that is not the root and has a
        ' graphical parent.
        If Not Me.IsInLibrary AndAlso Not Me.IsRootObject AndAlso Me.ParentGraphicalObject IsNot Nothing Then
            Dim InsertTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Drawing")
            Dim InsertSection As VeltaNoRibbonTabSection = InsertTab.GetOrCreateSection("Edition", "")
            With InsertSection
                Dim MyItem As VeltaNoRibbonItem = .GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, False, cstExplodeBlock, VeltaNoRibbonItem.Sizes.Medium, "Explode graphical block", Me, cstExplodeBlock, True, False, Nothing, False, "")

            End With
        End If

        ' The rotate commands appear only when the session allows test data export and only on a
        ' top-level block.
        If Session.TestDataExportAllowed AndAlso TopLevelParentGraphicalObject Is Me Then
            Dim InsertTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Drawing")
            Dim InsertSection As VeltaNoRibbonTabSection = InsertTab.GetOrCreateSection("Edition", "")
            With InsertSection
                Dim MyItem As VeltaNoRibbonItem = .GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "Flip90Left", VeltaNoRibbonItem.Sizes.Medium, "Rotate 90 Left", Me, cstRotate90Left, True, False, Nothing, False, "")
                MyItem = .GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "Flip90Right", VeltaNoRibbonItem.Sizes.Medium, "Rotate 90 Right", Me, cstRotate90Right, True, False, Nothing, False, "")

            End With
        End If


        Return UIMenuAndRibbonTemplate
    End Function

    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        ' Each command is bracketed by a matching initialise and close call using the same
        ' identifier. Rotate left passes +90 and rotate right passes -90.
        Select Case RibbonItem.FunctionCall
            Case cstExplodeBlock
                InitialiseUserFunctionCall(cstExplodeBlock, True)
                ExplodeBlock()
                CloseUserFunctionCall(cstExplodeBlock, True)
            Case cstRotate90Left
                InitialiseUserFunctionCall(cstRotate90Left, True)
                RotateSubObjects(90)
                CloseUserFunctionCall(cstRotate90Left, True)
            Case cstRotate90Right
                InitialiseUserFunctionCall(cstRotate90Right, True)
                RotateSubObjects(-90)
                CloseUserFunctionCall(cstRotate90Right, True)
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, False)
        End Select
    End Sub

    Protected Overridable Sub ExplodeBlock()

        ' Walking the indices downward keeps the loop valid if RemoveFromBlock takes the child out
        ' of ChildrenGraphicalObjects.
        For i As Integer = Me.ChildrenGraphicalObjects.Count - 1 To 0 Step -1
            Dim LocalGraphicalObject As VeltaNoGraphicalObject = Me.ChildrenGraphicalObjects.List(i)
            LocalGraphicalObject.RemoveFromBlock()
        Next

        ' DeleteForReplace is a shared flag that is raised only for the duration of this deletion.
        VeltaNoWorkBlock.DeleteForReplace = True
        Me.DeleteObject(True, True, False, False)
        VeltaNoWorkBlock.DeleteForReplace = False
    End Sub

    ''' <summary>
    ''' The block moves by +P and each child moves by -P, so children positioned relative to the
    ''' block keep their absolute place. For example, with the block at (100,50), a child at (20,0)
    ''' and P = (10,5), the block goes to (110,55) and the child to (10,-5), and the child stays at
    ''' 120,50.
    ''' </summary>
    Public Sub ResetInsertionPoint(ByVal NewInsertionPoint As Point)
        Dim tempPos As Point = StoredPosition
        tempPos.Offset(NewInsertionPoint)
        StoredPosition = tempPos

        Dim NewNegativeInsertionPoint As New Point(-NewInsertionPoint.X, -NewInsertionPoint.Y)
        For Each LocalGraphicalobject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            Dim LocalPosition As Point = LocalGraphicalobject.StoredPosition
            LocalPosition.Offset(NewNegativeInsertionPoint)
            LocalGraphicalobject.StoredPosition = LocalPosition
        Next
        ResetCashedValues(True)
    End Sub

    ''' <summary>
    ''' Parent is cast to a graphical element, giving Nothing if the cast fails, for every subtype.
    ''' The first case whose class test succeeds wins, so the order of the cases matters for classes
    ''' that derive from several listed names. A few cases pass a fixed class name instead of
    ''' GraphicalBlockClass.Name.
    ''' </summary>
    Public Shared Function CreateBlock(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClass As VeltaNoClass = Nothing, Optional ByVal ReferencePoint As Point = Nothing) As VeltaNoGraphicalBlock
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = TryCast(Parent, VeltaNoGraphicalElement)

        ' With no class supplied, the environment's "Graphical Block" class is used, which
        ' normally falls through to the plain block below.
        If GraphicalBlockClass Is Nothing Then GraphicalBlockClass = Parent.Environment(True).GetClassByName("Graphical Block")
        Select Case True
            Case GraphicalBlockClass.IsSubClassOf("Harness block", True)
                Return New VeltaNoHarnessBlock(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, "", ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("Harness boot block", True)
                Return New VeltaNoHarnessBootBlock(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("Graphical lug", True)
                Return New VeltaNoGraphicalLug(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("Harness Accessory block", True)
                Return New VeltaNoHarnessAccessoryBlock(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("List block", True)
                Return New VeltaNoListBlock(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("Graphical connector pin", True)
                Return New VeltaNoGraphicalConnectorPin(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("Multicore cable junction", True)
                Return New VeltaNoMultiCoreCableJunction(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("Connection point block", True)
                Return New VeltaNoConnectionPointBlock(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, "Connection point block", False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("Cross-reference block", True)
                Return New VeltaNoCrossReferenceBlock(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, "Cross-reference block", False, False, False, ReferencePoint, Nothing)
            Case GraphicalBlockClass.IsSubClassOf("CABLE INDICATOR", True)
                Return New VeltaNoCableIndicator(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, "Cable indicator", False, False, False)
            Case GraphicalBlockClass.IsSubClassOf("TERMINAL LIST ITEM", True)
                Return New VeltaNoTerminalListItem(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("TERMINAL STRIP LIST HEADER", True)
                Return New VeltaNoTerminalStripListHeader(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("TITLE BLOCK", True)
                Dim ACreatedTitleBlock As VeltaNoTitleBlock = New VeltaNoTitleBlock(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False)
                ' A new title block is moved to the origin of the context element at scale 1
                ' without grid snapping.
                ACreatedTitleBlock.Move(ContextGraphicalElement, New Point(0, 0), 1, VeltaNoGraphicalElement.GridSnapStatuses.None, Nothing, False, True)
                Return ACreatedTitleBlock
            Case GraphicalBlockClass.IsSubClassOf("GRAPHICAL PLC MODULE", True)
                Return New VeltaNoGraphicalPLCModule(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("GRAPHICAL I-O", True)
                Return New VeltaNoGraphicalIO(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("GRAPHICAL TERMINAL JUNCTION", True)
                Return New VeltaNoGraphicalTerminalJunction(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("WORK BLOCK", True)
                Return New VeltaNoWorkBlock(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, "", ReferencePoint, Nothing)
            Case GraphicalBlockClass.IsSubClassOf("LIST HEADER", True)
                Return New VeltaNoListHeader(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("LIST ITEM", True)
                Return New VeltaNoListItem(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("CONNECTION", True)
                Return New VeltaNoConnection(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False)
            Case GraphicalBlockClass.IsSubClassOf("OPR", True)
                Return New VeltaNoOPR(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
            Case GraphicalBlockClass.IsSubClassOf("ASSOCIATION BLOCK", True)
                Return New VeltaNoAssociationBlock(CurrentGraphicalElement, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False)
            Case Else
                Return New VeltaNoGraphicalBlock(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClass.Name, False, False, False, ReferencePoint)
        End Select

    End Function

    ''' <summary>
    ''' Does nothing here; it is overridable.
    ''' </summary>
    Public Overridable Sub LinkWithGraphicalBlock(GraphicalBlockBlockToLinkWith As VeltaNoGraphicalBlock)

    End Sub


    ''' <summary>
    ''' The sub-object's offset is measured from the block before anything changes. For example,
    ''' with the object at (120,80) and the block at (100,50), the offset is (20,30). The object is
    ''' copied, pasted into the block and given that offset as its relative position. The caller
    ''' receives the pasted copy, not SubObject.
    ''' </summary>
    Public Function AddSubObject(ByVal SubObject As VeltaNoGraphicalObject, ByVal ContextGraphicalElement As VeltaNoGraphicalElement) As VeltaNoGraphicalObject
        Dim DeltaX As Integer = SubObject.Position(SubObject.TopLevelParentGraphicalElement, False, True, 0).X - Me.Position(ContextGraphicalElement, False, True, 0).X
        Dim DeltaY As Integer = SubObject.Position(SubObject.TopLevelParentGraphicalElement, False, True, 0).Y - Me.Position(ContextGraphicalElement, False, True, 0).Y


        SubObject.InternalCopy()
        Dim pastedObjects As List(Of VeltaNoObject) = Me.Paste(True, True, True, Nothing)
        ' When the paste produces nothing, the original sub-object is left where it was and
        ' Nothing is returned.
        If pastedObjects Is Nothing OrElse pastedObjects.Count = 0 Then Return Nothing
        Dim CurrentGraphicalObject As VeltaNoGraphicalObject = TryCast(pastedObjects(0), VeltaNoGraphicalObject)
        If CurrentGraphicalObject Is Nothing Then Return Nothing

        CurrentGraphicalObject.Position.RelativeX(1, False) = DeltaX
        CurrentGraphicalObject.Position.RelativeY(1, False) = DeltaY

        ' The original is deleted only after its copy is positioned.
        SubObject.DeleteObject(False, True, False, False)
        Session.RefreshUIsSelectedObjects()
        Return CurrentGraphicalObject


    End Function

    ''' <summary>
    ''' Left empty, so the format painter makes no change to a block.
    ''' </summary>
    Public Overrides Sub FormatPainterPaste(ByVal SourceGraphicalObject As VeltaNoGraphicalObject)

    End Sub


    Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As VeltaNoObject.AllowAsChildStatuses

        ' Pasting onto a class or a library class folder is always allowed; every other target is
        ' left to the base rule.
        If TypeOf (ObjectToPasteOn) Is VeltaNoClass Then Return AllowAsChildStatuses.Allow
        If TypeOf (ObjectToPasteOn) Is VeltaNoLibraryClassFolder Then Return AllowAsChildStatuses.Allow

        Return MyBase.CanPasteOn(ObjectToPasteOn)


    End Function


    Public Overridable Function GetAlignedConnectionPoint(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal ConnectedConnection As VeltaNoConnection, ByVal WorkBlockConnectionPoint As VeltaNoConnectionPoint, ByRef ConnectedConnectionConnectionPoint As VeltaNoConnectionPoint) As VeltaNoConnectionPoint

        ' Returns Nothing here; it is overridable.
        Return Nothing

    End Function

    ''' <summary>
    ''' The search runs in priority order: construction points first, then children from the last to
    ''' the first (the most recently drawn first), then the block's own rectangle. Context is passed
    ''' ByRef and is replaced by the chain leading to whichever element was hit.
    ''' </summary>
    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, ByVal AbsoluteMousePosition As Point, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal SelectedObjects As VeltaNoSelectedUIItemList, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SurfaceTest As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing) As VeltaNoGraphicalElement
        Dim RootGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        If Not Me.Displayed Then Return Nothing
        Dim ResultingGraphicalElement As VeltaNoGraphicalElement = Nothing
        ' Construction points are tested only when connection points are displayed and this is not
        ' a surface test. They are tested at scale 1 with no source position.
        If SurfaceTest = False AndAlso Session.ConnectionPointsDisplay Then
            For Each LocalConstructionPoint As VeltaNoConstructionPoint In ConstructionPoints.List
                Dim CurrentContext As New VeltaNoDictionary(Context)
                CurrentContext.Add(LocalConstructionPoint, "")
                ResultingGraphicalElement = LocalConstructionPoint.HitTest(CurrentContext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, False, 1, ShowEmptyAttributeNames, Nothing, MarginOffSet)
                If ResultingGraphicalElement IsNot Nothing Then
                    Context = CurrentContext
                    Return ResultingGraphicalElement
                End If
            Next

        End If

        ' The root block tests all of its children. A nested block tests only sub-selectable
        ' children, and none at all during a surface test.
        Select Case RootGraphicalElement Is Me
            Case True
                For i As Integer = ChildrenGraphicalObjects.Count - 1 To 0 Step -1
                    Dim LocalChildrenGraphicalElement As VeltaNoGraphicalElement = ChildrenGraphicalObjects.List(i)
                    Dim CurrentContext As New VeltaNoDictionary(Context)
                    CurrentContext.Add(LocalChildrenGraphicalElement, "")
                    ResultingGraphicalElement = LocalChildrenGraphicalElement.HitTest(CurrentContext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
                    If Not ResultingGraphicalElement Is Nothing Then
                        Context = CurrentContext
                        Exit For
                    End If
                Next
            Case Else
                If SurfaceTest = False Then
                    For i As Integer = ChildrenGraphicalObjects.Count - 1 To 0 Step -1
                        Dim LocalChildrenGraphicalObject As VeltaNoGraphicalObject = ChildrenGraphicalObjects.List(i)
                        If LocalChildrenGraphicalObject.SubSelectable Then
                            Dim CurrentContext As New VeltaNoDictionary(Context)
                            CurrentContext.Add(LocalChildrenGraphicalObject, "")
                            ResultingGraphicalElement = LocalChildrenGraphicalObject.HitTest(CurrentContext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
                            If Not ResultingGraphicalElement Is Nothing Then
                                Context = CurrentContext
                                Exit For
                            End If
                        End If
                    Next
                End If
        End Select

        If ResultingGraphicalElement IsNot Nothing Then
            Return ResultingGraphicalElement
        End If

        ' The fallback is the block rectangle, transformed like the highlight but without a
        ' drawing offset. A point inside it returns the block itself.
        Dim path As New GraphicsPath()
        path.AddRectangle(Me.DisplayedArea)

        Dim CurrentAngle As Integer = GetContextAngle(Context, False, False)
        Dim ContextPosition As Point = GetContextPosition(Context, False, 0)

        Dim ScaleY As Single
        GetScaleFactors(Context, ZoomRatio, ScaleY, ConsiderScale)
        Dim path2 As GraphicsPath = GetScaledAndTranslatedPath(path, ZoomRatio, ZoomRatio, CurrentAngle, ContextPosition)
        path2 = GetPathOffSetted(path2, ZoomRatio * RootGraphicalElement.Scale(1), MarginOffSet)
        If path2.IsVisible(AbsoluteMousePosition) Then ResultingGraphicalElement = Me
        path2.Dispose()
        Return ResultingGraphicalElement

    End Function

    ''' <summary>
    ''' Moves every child by the negated point and returns that same shift, leaving the block's own
    ''' stored position unchanged.
    ''' </summary>
    Public Overridable Function SetInsertionPoint(ByVal RelativePoint As Point) As Point

        For Each LocalGraphicalElement As VeltaNoGraphicalElement In ChildrenGraphicalElements.List
            LocalGraphicalElement.Move(GetNaturalGraphicalContext(Nothing, Nothing), New Point(-RelativePoint.X, -RelativePoint.Y), 1, VeltaNoGraphicalElement.GridSnapStatuses.None, Nothing, False, True)
        Next

        Return New Point(-RelativePoint.X, -RelativePoint.Y)

    End Function

    ''' <summary>
    ''' Only a top-level block rotates. The Position construction point is rotated in the block's
    ''' frame and the other construction points in their own child's frame. Adding the difference
    ''' back onto Position makes the new stored position equal to the rotated point.
    ''' </summary>
    Protected Overridable Sub RotateSubObjects(ByVal Angle As Integer)
        If Not TopLevelParentGraphicalObject Is Me Then Exit Sub

        For Each LocalchildrenConstructionPoint As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            For Each LocalConstructionPoint As VeltaNoConstructionPoint In LocalchildrenConstructionPoint.ConstructionPoints.List
                Dim TargetGraphicalElement As VeltaNoGraphicalElement = Nothing
                If LocalConstructionPoint.IsPosition(Nothing) Then
                    TargetGraphicalElement = Me
                Else
                    TargetGraphicalElement = LocalchildrenConstructionPoint
                End If
                Dim Position As Point = LocalConstructionPoint.Position(TargetGraphicalElement, False, True, 0)
                Dim rotatedPoint As Point = GetRotatedPoint(Position, Angle)
                Dim NewPoint As New Point(rotatedPoint.X - Position.X, rotatedPoint.Y - Position.Y)

                Position.Offset(NewPoint)
                LocalConstructionPoint.StoredPosition = Position
            Next
        Next
        ' A full reset with children follows, so the displayed area and paths are rebuilt from the
        ' rotated points.
        ResetCashedValues(True)

    End Sub

    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        Return DisplayedLabel(False)
    End Function

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        ' Changes to the listed drawing and contour properties clear all cached values, including
        ' the children's, before the base handles the event, so anything reacting to it reads
        ' rebuilt values.
        If ValueHolder IsNot Nothing Then
            Select Case ValueHolder.Name
                Case "Use drawing color", "Drawing color", "Draw contour", "Contour color", "Contour width", "Contour line Style"
                    ResetCashedValues(True)
            End Select
        End If

        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
    End Sub

End Class
