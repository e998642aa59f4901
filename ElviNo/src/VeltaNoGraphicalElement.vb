' Base for drawable elements that lazily cache values read from their class property definitions
' (angle, scale, printable, priority block, sheet position), and the geometry built from them
' (displayed area, extended area, corner frame path, snap axes, grid brushes). A graphical context
' is a VeltaNoDictionary of elements ordered from the topmost ancestor at index 0 down to the
' element itself. The scale and angle helpers multiply or sum along such a context, and
' GetScaledAndTranslatedPath applies the result to a path. Caches are invalidated through
' ResetCashedValues, ResetGraphicalCashes and UpdateCashedProperty, and must be cleared whenever a
' property they mirror changes. Cached GDI objects are released on reset and in Dispose.
Imports WW.Cad.Base
Imports WW.Cad.Drawing
Imports System.ComponentModel
Imports WW.Drawing
Imports System.Reflection
Imports System.Drawing

Partial Public MustInherit Class VeltaNoGraphicalElement
    Inherits VeltaNoWorkObject
    Implements IDisposable

    ''' <summary>
    ''' Blank constructor: forwards the creation flag to the base only, so no sheet position is
    ''' computed and no parent is notified.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Main constructor: the base builds the object under Parent. Then the sheet-position cache is
    ''' filled and, unless a subclass asks to postpone it, the parent is told a child was added.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, _
                   Optional ByVal GraphicalClassName As String = "", _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False, _
                   Optional GraphicalContext As VeltaNoDictionary = Nothing)

        MyBase.New(Parent, GraphicalClassName, , IsSystem, [ReadOnly], True, GraphicalContext)

        ' Runs once the base has attached the object, because the sheet position is looked up
        ' through the parent chain and may write the "Sheet position" property.
        ResetSheetPositionValue()

        ' A derived constructor passes True so the child-added notification is raised only after
        ' its own setup has finished.
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub


    ''' <summary>
    ''' Context positions keyed by a string. Both reset methods clear it, and it never holds stale
    ''' entries across a reset.
    ''' </summary>
    Protected _CashedContextPosition As New Dictionary(Of String, Point)
    ''' <summary>
    ''' Set by DisplayedArea once GetDisplayedArea has been evaluated. Cleared by both reset methods
    ''' so the next read recomputes.
    ''' </summary>
    Protected _DisplayedAreaCashed As Boolean = False
    Protected _CashedDisplayedArea As Rectangle = Nothing

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Does return the area the graphicalelement occupies
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property DisplayedAreaCashed() As Boolean
        Get
            Return _DisplayedAreaCashed
        End Get
    End Property

    ''' <summary>
    ''' Lazily computes the element's area via GetDisplayedArea and keeps it until a reset clears
    ''' _DisplayedAreaCashed. Overrides that bypass the cache must still honour the resets.
    ''' </summary>
    Public Overridable ReadOnly Property DisplayedArea() As Rectangle
        Get
            If Not DisplayedAreaCashed Then
                _CashedDisplayedArea = GetDisplayedArea()
                _DisplayedAreaCashed = True
            End If

            Return _CashedDisplayedArea
        End Get
    End Property

    ''' <summary>
    ''' Bounding box of the displayed area after rotation by Angle, shifted by the point that the
    ''' default indexer returns for the top-level element. The temporary path and matrix are
    ''' disposed before returning.
    ''' </summary>
    Public ReadOnly Property DisplayedAreaWithRotation() As Rectangle
        Get
            Dim TempPath As New Drawing2D.GraphicsPath

            TempPath.AddRectangle(Me.DisplayedArea)

            Dim RotationMatrix As New Drawing2D.Matrix()

            ' Matrix.Rotate turns about the origin, not the rectangle's centre. A 10x20 area at
            ' (0,0) rotated by 90 has bounds from x=-20 to 0 and y=0 to 10.
            RotationMatrix.Rotate(Me.Angle)

            TempPath.Transform(RotationMatrix)

            Dim TempRectangleF As RectangleF = TempPath.GetBounds()

            TempPath.Dispose()
            RotationMatrix.Dispose()

            Dim TempRectangle As New Rectangle()

            ' The float bounds are converted to integers by rounding to the nearest value, so
            ' fractional edges produced by rotation can shift by up to half a unit.
            TempRectangle.X = TempRectangleF.Location.X
            TempRectangle.Y = TempRectangleF.Location.Y
            TempRectangle.Width = TempRectangleF.Width
            TempRectangle.Height = TempRectangleF.Height

            Dim CurrentLocation As Point = TempRectangle.Location
            ' Moves the rotated box from element-local coordinates into the space of the top-level
            ' element.
            CurrentLocation.Offset(Me(TopLevelParentGraphicalElement))

            TempRectangle.Location = CurrentLocation

            Return TempRectangle
        End Get
    End Property

    ''' <summary>
    ''' Tests whether a screen point lies inside the displayed area after scaling it by ZoomRatio
    ''' and adding the top-level offset. With area (10,10,100,50), zoom 2 and offset (5,5), the
    ''' accepted box runs from (25,25) to (225,125), both ends excluded.
    ''' </summary>
    Public Shared Function DisplayedAreaHitTest(ByVal GraphicalElement As VeltaNoGraphicalElement, ByVal AbsoluteMousePosition As Point, ByVal ZoomRatio As Single) As Boolean
        Dim CurrentOffset As Point = GraphicalElement.GetCurrentOffset(ZoomRatio)

        Dim X1 As Integer = (GraphicalElement.DisplayedArea.X * ZoomRatio) + CurrentOffset.X
        Dim Y1 As Integer = (GraphicalElement.DisplayedArea.Y * ZoomRatio) + CurrentOffset.Y

        Dim X2 As Integer = (GraphicalElement.DisplayedArea.Right * ZoomRatio) + CurrentOffset.X
        Dim Y2 As Integer = (GraphicalElement.DisplayedArea.Bottom * ZoomRatio) + CurrentOffset.Y

        ' Comparisons are strict, so a point exactly on an edge counts as outside.
        If AbsoluteMousePosition.X > X1 And _
           AbsoluteMousePosition.Y > Y1 And _
           AbsoluteMousePosition.X < X2 And _
           AbsoluteMousePosition.Y < Y2 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Get / Set the angle of the graphicalelement
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    ''bug 674
    Protected _CashedAngle As Integer = 361

    ''' <summary>
    ''' Definition read when the angle cache is filled. UpdateCashedProperty compares against it by
    ''' reference to know when the angle changed.
    ''' </summary>
    Protected _CashedAnglePropertyDefinition As VeltaNoPropertyDefinition = Nothing

    ''' <summary>
    ''' Angle in degrees. The getter serves _CashedAngle, where any value above 360 (the initial
    ''' 361) means not yet loaded. The setter normalises the value and writes it through the class
    ''' property definition.
    ''' </summary>
    Public Overridable Property Angle(Optional ByVal ChildConnectionPoint As VeltaNoConnectionPoint = Nothing) As Integer
        Get
            Try
                ' Loading happens only while the sentinel is in place. Every reset puts 361 back,
                ' so the next read reloads from the definition.
                If _CashedAngle > 360 Then
                    _CashedAnglePropertyDefinition = Me.Class("Angle", True)
                    SetCashedAngle()
                End If


                Return _CashedAngle
            Catch ex As Exception
                ' On any exception 0 is returned and the sentinel stays, so the next read tries
                ' again.
                Return 0
            End Try
        End Get
        Set(ByVal value As Integer)
            ' Mod keeps the sign of the dividend. 370 becomes 10 and -400 becomes -40, so stored
            ' values stay within -359..359; 360 itself becomes 0.
            If value > 359 Then
                value = value Mod 360
            End If

            If value < -359 Then
                value = value Mod -360
            End If

            ' Without a class or an "Angle" definition the assignment is silently dropped.
            If [Class] Is Nothing Then Exit Property

            Dim TempPropertyDefinition As VeltaNoPropertyDefinition = [Class]("Angle", True)

            If TempPropertyDefinition Is Nothing Then Exit Property

            TempPropertyDefinition.SetValue(Me, value.ToString())
        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Get the closest parentgraphicalelement
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property ParentGraphicalElement() As VeltaNoGraphicalElement
        Get
            Return TryCast(Parent, VeltaNoGraphicalElement)
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Get / Set the scale of the graphicalelement 0.5 -> 50%	
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected _CashedScale As Single = -1
    ''' <summary>
    ''' Doubles as the cache flag for _CashedScale: while it is Nothing, the next Scale read reloads
    ''' the value. _CashedScale starts at -1 until then.
    ''' </summary>
    Protected _CashedScalePropertyDefinition As VeltaNoPropertyDefinition = Nothing

    ''' <summary>
    ''' Scale factor of the element, where 0.5 means 50 percent. The getter returns InputZoom times
    ''' the cached factor. The setter writes through the "Scale" definition and resets all caches.
    ''' </summary>
    Public Overridable Property Scale(Optional ByVal InputZoom As Single = 1) As Single
        Get
            Try
                'check if nothing and if so set using property definition
                'then set according cashed value
                If _CashedScalePropertyDefinition Is Nothing Then
                    _CashedScalePropertyDefinition = [Class]("Scale", True)
                    SetCashedScale()
                End If
            Catch ex As Exception
                ' If loading throws, the factor falls back to 1.
                _CashedScale = 1
            End Try

            ' For example, InputZoom 2 with a stored scale of 0.5 returns 1.
            Return InputZoom * _CashedScale
        End Get
        Set(ByVal value As Single)
            ' Reading Scale here may load the cache. Assigning the current value does nothing and
            ' triggers no reset.
            If value = Scale Then Exit Property

            ' Values below 0.01 are ignored, which also rejects zero and negative scales.
            If value < 0.01 Then
                ''no scale lower than 1%
                Exit Property
            End If

            ' The value is stored as text through the class definition. SetCashedScale reads it
            ' back with CSng, so both sides use the same culture formatting.
            [Class]("Scale", True).SetValue(Me, value.ToString())

            'mark as invalid
            ResetCashedValues(True)
        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Dim _CashedExtendedDisplayedArea As Rectangle

    ''' <summary>
    ''' Growth factor for ExtendedDisplayedArea: 1.5 percent wider and taller than the displayed
    ''' area.
    ''' </summary>
    Private _ExtendedAreaMultiplier As Single = 1.015F
    ''' <summary>
    ''' Fraction of the width or height used for each arm of the corner brackets drawn by
    ''' FrameGraphicsPath.
    ''' </summary>
    Private _FrameLineLenghtRatio As Single = 0.2F

    ''' <summary>
    ''' Builds the displayed area enlarged by ExtendedAreaMultiplier and centred on the original. As
    ''' a side effect it stores _WidthOffSet and _HeightOffSet, so WidthOffSet, HeightOffSet,
    ''' GetCurrentOffset and GetContextOffset report what the last read computed.
    ''' </summary>
    Public ReadOnly Property ExtendedDisplayedArea() As Rectangle
        Get
            _CashedExtendedDisplayedArea = New Rectangle(DisplayedArea.X, DisplayedArea.Y, DisplayedArea.Width, DisplayedArea.Height)
            ' A 200x100 area becomes 203x101.5 before the integer conversion, growing by 3 and 1.5
            ' units in total.
            _CashedExtendedDisplayedArea.Width *= ExtendedAreaMultiplier
            _CashedExtendedDisplayedArea.Height *= ExtendedAreaMultiplier

            ' Each offset is half of the growth, so the enlarged box overhangs the original
            ' equally on both sides.
            _WidthOffSet = ((_CashedExtendedDisplayedArea.Width - DisplayedArea.Width) / 2)
            _HeightOffSet = ((_CashedExtendedDisplayedArea.Height - DisplayedArea.Height) / 2)

            ' For a top-level element that is not a library thumbnail, the area origin is also
            ' subtracted. The offsets then carry the shift needed to bring the area's corner to
            ' the drawing origin.
            If TopLevelParentGraphicalElement Is Me And Not IsThumbnail Then
                _WidthOffSet -= DisplayedArea.X
                _HeightOffSet -= DisplayedArea.Y
            End If

            ' Shifts the enlarged box back by the offsets through the rounded integer properties.
            _CashedExtendedDisplayedArea.X -= WidthOffSet
            _CashedExtendedDisplayedArea.Y -= HeightOffSet

            Return _CashedExtendedDisplayedArea
        End Get
    End Property

    Private ReadOnly Property ExtendedAreaMultiplier() As Single
        Get
            Return _ExtendedAreaMultiplier
        End Get
    End Property
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' 
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property HeightOffSet(Optional ByVal ZoomRatio As Single = 1) As Integer
        Get
            ' Scales the stored offset by ZoomRatio and converts it to an integer by rounding.
            ' With an offset of 1.5 and zoom 2 it returns 3.
            Return _HeightOffSet * ZoomRatio
        End Get
    End Property

    Public ReadOnly Property WidthOffSet(Optional ByVal ZoomRatio As Single = 1) As Integer
        Get
            Return _WidthOffSet * ZoomRatio
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Default drawing pen for framing
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property FramePen() As Pen
        Get
            ' Both pens are created together on first use and kept for the element's lifetime. The
            ' session's dark-mode flag picks between the dark grey and the light grey pen on every
            ' call.
            If _StandardFramePen Is Nothing OrElse _DarkModeFramePen Is Nothing Then
                _StandardFramePen = New Pen(Color.FromArgb(255, 78, 78, 78), 1)
                _DarkModeFramePen = New Pen(Color.FromArgb(255, 204, 204, 204), 1)
            End If

            If Session.DarkMode Then
                Return _DarkModeFramePen
            Else
                Return _StandardFramePen
            End If
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property FrameLineLenghtRatio() As Single
        Get
            Return _FrameLineLenghtRatio
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected _CashedFrameGraphicsPath As System.Drawing.Drawing2D.GraphicsPath = Nothing

    ''' <summary>
    ''' Cached outline made of four corner brackets, each an L-shaped figure, placed over the
    ''' displayed area. It is disposed and rebuilt after either reset method runs.
    ''' </summary>
    Public Overridable ReadOnly Property FrameGraphicsPath() As System.Drawing.Drawing2D.GraphicsPath
        Get
            If _CashedFrameGraphicsPath Is Nothing Then
                Dim X1 As Integer = 0
                ' With a 100x50 area and ratio 0.2: X2=20, X3=80, Y2=10, Y3=40. The first figure
                ' runs (0,10)-(0,0)-(20,0), the top-left corner; the others mirror it at the other
                ' three corners.
                Dim X2 As Integer = DisplayedArea.Width * FrameLineLenghtRatio
                Dim X3 As Integer = DisplayedArea.Width * 4 * FrameLineLenghtRatio
                Dim X4 As Integer = DisplayedArea.Width

                Dim Y1 As Integer = 0
                Dim Y2 As Integer = DisplayedArea.Height * FrameLineLenghtRatio
                Dim Y3 As Integer = DisplayedArea.Height * 4 * FrameLineLenghtRatio
                Dim Y4 As Integer = DisplayedArea.Height

                _CashedFrameGraphicsPath = New System.Drawing.Drawing2D.GraphicsPath()
                'X=0 bloc
                _CashedFrameGraphicsPath.AddLine(New Point(X1, Y2), New Point(X1, Y1))
                _CashedFrameGraphicsPath.AddLine(New Point(X1, Y1), New Point(X2, Y1))

                ' StartFigure keeps each bracket separate so GDI+ draws no connecting line between
                ' corners.
                _CashedFrameGraphicsPath.StartFigure()
                'Y=0 bloc
                _CashedFrameGraphicsPath.AddLine(New Point(X3, Y1), New Point(X4, Y1))
                _CashedFrameGraphicsPath.AddLine(New Point(X4, Y1), New Point(X4, Y2))

                _CashedFrameGraphicsPath.StartFigure()
                'X max Bloc
                _CashedFrameGraphicsPath.AddLine(New Point(X4, Y3), New Point(X4, Y4))
                _CashedFrameGraphicsPath.AddLine(New Point(X4, Y4), New Point(X3, Y4))

                _CashedFrameGraphicsPath.StartFigure()
                'Y max bloc
                _CashedFrameGraphicsPath.AddLine(New Point(X2, Y4), New Point(X1, Y4))
                _CashedFrameGraphicsPath.AddLine(New Point(X1, Y4), New Point(X1, Y3))

                ' The brackets are built at the origin and then moved to the displayed area's
                ' location.
                Dim TempMatrix As New System.Drawing.Drawing2D.Matrix
                TempMatrix.Translate(DisplayedArea.X, DisplayedArea.Y)
                _CashedFrameGraphicsPath.Transform(TempMatrix)
                TempMatrix.Dispose()
            End If

            Return _CashedFrameGraphicsPath
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' The brush to use for grid drawing, 50% background inverted color
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected _CashedGridBrush As SolidBrush = Nothing
    ''' <summary>
    ''' Grid brush from the inverted back colour. It is built from the BackColor of the first call
    ''' and returned unchanged afterwards, until Dispose releases it.
    ''' </summary>
    Public ReadOnly Property GridBrush(ByVal BackColor As Color) As SolidBrush
        Get
            If _CashedGridBrush Is Nothing Then

                Dim TempColor As Color = GetInvertedColor(BackColor)

                ' Alpha 128 makes the inverted colour half transparent, so the grid blends with
                ' the background.
                _CashedGridBrush = New SolidBrush(Color.FromArgb(128, TempColor.R, TempColor.G, TempColor.B))
            End If

            Return _CashedGridBrush
        End Get
    End Property

    Protected _CashedSubGridBrush As SolidBrush = Nothing
    ''' <summary>
    ''' Sub-grid brush built the same way as GridBrush. Unlike GridBrush, it is also dropped by both
    ''' reset methods, so a new BackColor takes effect after a reset.
    ''' </summary>
    Public ReadOnly Property SubGridBrush(ByVal BackColor As Color) As SolidBrush
        Get
            If _CashedSubGridBrush Is Nothing Then

                Dim TempColor As Color = GetInvertedColor(BackColor)

                _CashedSubGridBrush = New SolidBrush(Color.FromArgb(128, TempColor.R, TempColor.G, TempColor.B))
            End If

            Return _CashedSubGridBrush
        End Get
    End Property


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Overridable Function GetDisplayedAreaCornersPointList(ByVal GraphicalContext As VeltaNoDictionary) As List(Of Point)

        ' Returns the displayed area's four corners after rotation by the context angle and
        ' translation to the context position, with no scaling. Any exception leaves the list with
        ' whatever points were added so far.
        Dim TempExplodedPointList As New List(Of Point)()

        Try
            Using TempPath As New Drawing2D.GraphicsPath()
                TempPath.AddRectangle(DisplayedArea)

                Dim TempPosition As Point = GetContextPosition(GraphicalContext)
                Dim Angle As Integer = GetContextAngle(GraphicalContext)

                ' GetScaledAndTranslatedPath transforms the given path in place and returns that
                ' same instance, so the Using block disposes it.
                Dim TempGraphicPath As System.Drawing.Drawing2D.GraphicsPath = _
                GetScaledAndTranslatedPath(TempPath, _
                                           1, 1, _
                                           Angle, _
                                           TempPosition)

                ' PathPoints are floats; each is rounded into an integer Point.
                For Each TempPointF As PointF In TempGraphicPath.PathPoints
                    TempExplodedPointList.Add(New Point(TempPointF.X, TempPointF.Y))
                Next
            End Using
        Catch ex As Exception

        End Try

        Return TempExplodedPointList
    End Function

    Protected _ForcedToGridCashed As Boolean = False
    Protected _InCreation As Boolean = False

    ''' <summary>
    ''' Indicates that the element is forced to the working grid
    ''' </summary>
    Public Overridable ReadOnly Property ForcedToGrid() As Boolean
        Get
            ' Filled once and kept until a reset. An element counts as forced when its overloaded
            ' "Forced to grid" setting equals cstVeltaNoTRUE, or when any graphical child, checked
            ' recursively, is forced.
            Try
                If Not _ForcedToGridCashed Then
                    ''some main inherited elements (glass primitive container) are not forced 
                    ''to grid and for those we mut check the children
                    Dim TempForcedToGrid As String = [Class].GetOverloadedSettingByName("Forced to grid")(True)

                    ' Only the exact cstVeltaNoTRUE text counts; any other setting value means not
                    ' forced.
                    If TempForcedToGrid = VeltaNoObject.cstVeltaNoTRUE Then
                        _CashedForcedToGrid = True
                    Else
                        _CashedForcedToGrid = False
                    End If

                    ''if it is not forced to grid look through the children
                    If Not _CashedForcedToGrid Then
                        ' The loop stops at the first forced child, so later children are not
                        ' evaluated or cached here.
                        For Each TempObject As VeltaNoObject In Children.List
                            Dim TempGraphicalElement As VeltaNoGraphicalElement = TryCast(TempObject, VeltaNoGraphicalElement)

                            If TempGraphicalElement IsNot Nothing Then
                                If TempGraphicalElement.ForcedToGrid Then
                                    _CashedForcedToGrid = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    _ForcedToGridCashed = True
                End If

                Return _CashedForcedToGrid
            Catch ex As Exception
                ' On error True is returned and nothing is cached, so the next read retries.
                Return True
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Indicates the element is under creation
    ''' </summary>
    Public Overridable Property InCreation() As Boolean
        Get
            Return _InCreation
        End Get
        Set(ByVal value As Boolean)
            _InCreation = value
        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property ParentGraphicalObject() As VeltaNoGraphicalObject
        Get
            Return TryCast(Parent, VeltaNoGraphicalObject)
        End Get
    End Property
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property ParentImageObject() As VeltaNoImageObject
        Get
            Return TryCast(Parent, VeltaNoImageObject)
        End Get
    End Property
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property SecondOrFirstLevelGraphicalObject() As VeltaNoGraphicalObject
        Get
            ' Walks up through graphical-object parents and returns the ancestor that sits
            ' directly under the top-level object. For Top > A > B > Me it returns A. Returns
            ' Nothing when there is no graphical-object parent.
            If ParentGraphicalObject Is Nothing Then
                Return Nothing
            Else
                Dim TempParentGraphicalElement As VeltaNoGraphicalElement = ParentGraphicalObject.ParentGraphicalObject

                If TempParentGraphicalElement Is Nothing Then
                    ''Me is a firstlevelgraphicalobject
                    Return TryCast(Me, VeltaNoGraphicalObject)
                Else
                    Return ParentGraphicalObject.SecondOrFirstLevelGraphicalObject
                End If

            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns a VeltaNoDictionary of children that are graphical element children
    ''' </summary>
    Protected ReadOnly Property ChildrenGraphicalElements() As VeltaNoDictionary
        Get
            ' Built once from Children by keeping only graphical elements, each added with an
            ' empty value. AddObjectToChildrenCashes and RemoveObjectFromChildrenCashes keep it
            ' current, and ResetCashedValues drops it.
            If _CashedChildrenGraphicalElements Is Nothing Then

                _CashedChildrenGraphicalElements = New VeltaNoDictionary()

                For Each TempObject As VeltaNoObject In Me.Children.List
                    Dim TempChildAsGraphicalElement As VeltaNoGraphicalElement = _
                    TryCast(TempObject, VeltaNoGraphicalElement)

                    If Not TempChildAsGraphicalElement Is Nothing Then
                        _CashedChildrenGraphicalElements.Add(TempChildAsGraphicalElement, "")
                    End If
                Next
            End If

            Return _CashedChildrenGraphicalElements
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable ReadOnly Property TopLevelParentGraphicalObject() As VeltaNoGraphicalObject
        Get
            ' Cached walk up ParentGraphicalObject. The element with no graphical-object parent is
            ' the top, and it returns itself cast (Nothing if it is not a graphical object).
            If _CashedTopLevelParentGraphicalObject Is Nothing Then
                If ParentGraphicalObject Is Nothing Then
                    _CashedTopLevelParentGraphicalObject = TryCast(Me, VeltaNoGraphicalObject)
                Else
                    _CashedTopLevelParentGraphicalObject = ParentGraphicalObject.TopLevelParentGraphicalObject
                End If

            End If

            Return _CashedTopLevelParentGraphicalObject
        End Get
    End Property

    Public Overridable ReadOnly Property TopLevelParentGraphicalElement() As VeltaNoGraphicalElement
        Get
            ' Same walk over ParentGraphicalElement. ResetCashedValues clears this cache, so
            ' re-parenting needs a reset before the new top is seen.
            If _CashedTopLevelParentGraphicalElement Is Nothing Then
                If ParentGraphicalElement Is Nothing Then
                    _CashedTopLevelParentGraphicalElement = Me
                Else
                    _CashedTopLevelParentGraphicalElement = ParentGraphicalElement.TopLevelParentGraphicalElement
                End If
            End If

            Return _CashedTopLevelParentGraphicalElement
        End Get
    End Property
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property UnvalidatedTopLevelParentGraphicalElement() As VeltaNoGraphicalElement
        Get

            ' Uncached walk over the raw parent links. At each level the first link that resolves
            ' to a graphical element is followed; an element with none returns itself.
            For Each TempParent As VeltaNoCompositionLink In _Parents.List
                Dim TempParentGraphicalElement As VeltaNoGraphicalElement = TryCast(TempParent(False), VeltaNoGraphicalElement)
                If TempParentGraphicalElement IsNot Nothing Then
                    Return TempParentGraphicalElement.UnvalidatedTopLevelParentGraphicalElement
                End If
            Next

            Return Me
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property IsThumbnail() As Boolean
        Get
            ' A thumbnail is an element whose direct parent is a library or a library folder.
            ' ExtendedDisplayedArea skips its origin shift for such elements.
            Select Case True
                Case VeltaNoObject.VeltaNoTypeTest(Parent, GetType(VeltaNoLibrary))
                    Return True
                Case VeltaNoObject.VeltaNoTypeTest(Parent, GetType(VeltaNoLibraryFolder))
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable Property Ratio() As Double
        Get
            ' Base value -1 with an ignoring setter. Subclasses with a meaningful ratio override
            ' both.
            Return -1
        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' 
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable ReadOnly Property ShowTextName() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Created per instance together with the element and handed the element as owner.
    ''' </summary>
    Private _WatermarkDrawingObjects As New VeltaNoPhantomDrawingObjects(Me)

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property WatermarkDrawingObjects() As VeltaNoPhantomDrawingObjects
        Get
            Return _WatermarkDrawingObjects
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Indicates to skip that step in creation to allow template creation.
    '' WARNING: The flag must be turned back to False after usage!
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Shared Property SkipTextCreationFromTemplate() As Boolean
        Get
            ' Shared by all instances. While True, CreateTextObjectsFromTemplates exits for every
            ' element, so callers must set it back to False.
            Return _SkipTextCreationFromTemplate
        End Get
        Set(ByVal value As Boolean)
            _SkipTextCreationFromTemplate = value
        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Finds the parent listheader if in a pickliste
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property ParentListHeader() As VeltaNoListHeader
        Get
            Return TryCast(Parent, VeltaNoListHeader)
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Finds the parent listitem if in a pickliste
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property ParentListItem() As VeltaNoListItem
        Get
            Return TryCast(Parent, VeltaNoListItem)
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Indicates that HighLightTrigger was done
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Overridable ReadOnly Property ShouldDrawHightlighted() As Boolean
        Get
            ' Elements inside a pick-list header or item are never drawn highlighted; all others
            ' are.
            Select Case True
                Case ParentListHeader IsNot Nothing
                    Return False
                Case ParentListItem IsNot Nothing
                    Return False
                Case Else
                    Return True
            End Select
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overloads Overrides ReadOnly Property GraphicalObjectsPath(Optional ByVal CurrentPath As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        Get
            ' The base result comes first, then this element, then the parent chain upward through
            ' each parent's own override. Entries therefore run from this element outward after
            ' whatever the base contributed.
            CurrentPath = MyBase.GraphicalObjectsPath(CurrentPath)

            CurrentPath.Add(Me, "")

            If ParentGraphicalElement IsNot Nothing Then
                CurrentPath = ParentGraphicalElement.GraphicalObjectsPath(CurrentPath)
            End If

            Return CurrentPath
        End Get
    End Property


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Indicates the active diemnsionarea
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable ReadOnly Property ActiveLayoutLayer() As VeltaNoLayoutBlock.Layers
        Get
            ' Base elements report no layer; GetContextActiveLayer skips Undefined and keeps
            ' looking.
            Return VeltaNoLayoutBlock.Layers.Undefined
        End Get
    End Property

    '' Indicates the absolute position of a graphical element is snapped to the grid
    Public ReadOnly Property IsSnapped(ByVal SnapStatus As GridSnapStatuses) As Boolean
        Get
            ' Checks whether the element's position relative to the top-level element lies within
            ' 10 units past a grid line. With grid step 100, a position of (205,1003) leaves
            ' remainders 5 and 3 and counts as snapped.
            Select Case SnapStatus
                Case GridSnapStatuses.SnapToMainGrid
                    '' Check if the position is aligned to the X grid
                    '' and Y grid
                    If Me(TopLevelParentGraphicalElement).X Mod Environment(True).GridStep < 10 _
                      AndAlso Me(TopLevelParentGraphicalElement).Y Mod Environment(True).GridStep < 10 Then
                        Return True
                    End If
                Case GridSnapStatuses.SnapToSubGrid
                    ' Sub-grid step is the grid step divided by the divider, rounded. For example
                    ' 100 / 4 = 25 and 100 / 3 = 33.
                    Dim TempSubGridStep As Integer = Environment(True).GridStep / Environment(True).SubGridDevider

                    '' Check if the position is aligned to the X sub - grid
                    '' and Y sub - grid
                    If Me(TopLevelParentGraphicalElement).X Mod TempSubGridStep < 10 _
                    AndAlso Me(TopLevelParentGraphicalElement).Y Mod TempSubGridStep < 10 Then
                        Return True
                    End If
                Case Else
                    ' Any other status, such as None, counts as snapped.
                    Return True
            End Select

            Return False
        End Get
    End Property

    Public ReadOnly Property IsSnappedTo() As GridSnapStatuses
        Get
            ' Classifies the current position, trying the main grid first and then the sub-grid
            ' with the same 10-unit tolerance. A main-grid match therefore wins even though it
            ' also fits the sub-grid.
            Try
                Dim SubGridStep As Integer = Environment(True).GridStep / Environment(True).SubGridDevider

                Select Case True
                    Case Me(TopLevelParentGraphicalElement).X Mod Environment(True).GridStep < 10 _
                    AndAlso Me(TopLevelParentGraphicalElement).Y Mod Environment(True).GridStep < 10  ' Check if the position is aligned to the X grid and Y grid
                        Return GridSnapStatuses.SnapToMainGrid
                    Case Me(TopLevelParentGraphicalElement).X Mod SubGridStep < 10 _
                    AndAlso Me(TopLevelParentGraphicalElement).Y Mod SubGridStep < 10
                        Return GridSnapStatuses.SnapToSubGrid
                End Select

            Catch ex As Exception

            End Try

            ' Reached when neither grid fits or when reading the environment throws.
            Return GridSnapStatuses.None
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' indicates if it is allowed to call scale on an MGE
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable ReadOnly Property CanScale() As Boolean
        Get
            Return False
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' List of available snap axis for mouse manipulation
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected _CashedOwnedSnapAxis As New Dictionary(Of String, List(Of VeltaNoSnapAxis))

    Public ReadOnly Property OwnedSnapAxis(ByVal GraphicalContext As VeltaNoDictionary) As List(Of VeltaNoSnapAxis)
        Get
            ' Snap axes are cached per context signature, so the same element in different
            ' contexts keeps separate lists. Both reset methods clear the cache.
            If Not _CashedOwnedSnapAxis.ContainsKey(GraphicalContext.Signature) Then
                Dim TempSnapAxis As List(Of VeltaNoSnapAxis) = SetSnapAxis(GraphicalContext)
                _CashedOwnedSnapAxis.Add(GraphicalContext.Signature, TempSnapAxis)
            End If

            Return _CashedOwnedSnapAxis(GraphicalContext.Signature)
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Generates a collection of all non geometrical object snap - axis
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected _CashedSnapAxisCollector As VeltaNoSnapAxisCollector = Nothing


    Public ReadOnly Property SnapAxisCollector() As VeltaNoSnapAxisCollector
        Get
            ' Built once, with a context holding only this element, and reused until a reset.
            If _CashedSnapAxisCollector Is Nothing Then
                _CashedSnapAxisCollector = New VeltaNoSnapAxisCollector()

                Dim TempContext As New VeltaNoDictionary()
                TempContext.Add(Me, "")

                CollectSnapAxis(_CashedSnapAxisCollector, TempContext)
            End If

            Return _CashedSnapAxisCollector
        End Get
    End Property


    Protected _CashedSheetPositionPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Protected _SheetPositionValueBeingFilled As Boolean = False
    Protected _CashedSheetPosition As String

    Public Overridable ReadOnly Property SheetPosition() As String
        Get
            ' Recomputed only while the definition cache is Nothing. The title block's
            ' cross-reference format is written into "Sheet position", then read back. Without a
            ' sheet or title block it returns "" and stays uncached, so the next read tries again.
            If _CashedSheetPositionPropertyDefinition Is Nothing Then

                _CashedSheetPosition = ""

                Dim TempSheet As VeltaNoSheet = ParentSheet(True)

                If Not TempSheet Is Nothing Then
                    Dim TempTitleBlock As VeltaNoTitleBlock = TempSheet.TitleBlock
                    If Not TempTitleBlock Is Nothing Then
                        Dim CrossReferenceFormat As String = TempTitleBlock.CrossReferenceFormat

                        ' Guards against re-entry: writing the property can raise events that call
                        ' ResetSheetPositionValue and read this property again. The inner read
                        ' then skips and returns the "" set just above.
                        If Not _SheetPositionValueBeingFilled Then
                            _SheetPositionValueBeingFilled = True

                            ' Revision-locked objects keep their stored value; only the read-back
                            ' happens.
                            If Not IsObjectRevisionLocked(Me.ConfigurationTools()) = RevisionLockStatuses.Locked Then
                                Me.Class("Sheet position", True).SetValue(Me, CrossReferenceFormat)
                            End If

                            _SheetPositionValueBeingFilled = False

                            ' Setting the definition only now marks the cache as filled, after the
                            ' write has finished.
                            _CashedSheetPositionPropertyDefinition = Me.Class("Sheet position", True)

                            _CashedSheetPosition = _CashedSheetPositionPropertyDefinition.GetValue(Me)

                        End If
                    End If
                End If
            End If

            Return _CashedSheetPosition
        End Get
    End Property


    Protected _CashedPrintablePropertyDefinition As VeltaNoPropertyDefinition
    Protected _CashedPrintable As Boolean = False

    ''' <summary>
    ''' The definition field doubles as the cache flag. Only the exact cstVeltaNoTRUE text counts as
    ''' True.
    ''' </summary>
    Public Property Printable() As Boolean
        Get
            If _CashedPrintablePropertyDefinition Is Nothing Then
                _CashedPrintablePropertyDefinition = [Class]("Printable", True)

                Dim TempString As String = _CashedPrintablePropertyDefinition.GetValue(Me)

                If TempString = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedPrintable = True
                Else
                    _CashedPrintable = False
                End If
            End If

            Return _CashedPrintable
        End Get
        Set(ByVal value As Boolean)
            ' Skips the write only when the value is unchanged and the cache is loaded. A setter
            ' call made before any read always writes.
            If _CashedPrintable = value AndAlso Not _CashedPrintablePropertyDefinition Is Nothing Then
                Exit Property
            End If

            Select Case value
                Case False
                    [Class]("Printable", True).SetValue(Me, VeltaNoObject.cstVeltaNoFALSE)
                Case True
                    [Class]("Printable", True).SetValue(Me, VeltaNoObject.cstVeltaNoTRUE)
            End Select

            ' Clearing the definition forces the next read to load the stored text again rather
            ' than trust the requested value.
            _CashedPrintablePropertyDefinition = Nothing
        End Set
    End Property

    Protected _PriorityBlockCashed As Boolean = False
    Protected _CashedPriorityBlock As Boolean
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property PriorityBlock() As Boolean
        Get
            ' Cached once and kept until ResetCashedValues clears the flag. True only when a
            ' "Priority block" definition exists and its value is exactly cstVeltaNoTRUE.
            If Not _PriorityBlockCashed Then
                ' Without a class, False is returned and nothing is cached.
                If [Class] Is Nothing Then Return False
                Dim TempPriorityBlockDefinition As VeltaNoPropertyDefinition = [Class]("Priority block", True)

                Select Case True
                    Case TempPriorityBlockDefinition Is Nothing
                        _CashedPriorityBlock = False
                    Case TempPriorityBlockDefinition.GetValue(Me) = VeltaNoObject.cstVeltaNoTRUE
                        _CashedPriorityBlock = True
                    Case Else
                        _CashedPriorityBlock = False
                End Select

                _PriorityBlockCashed = True
            End If

            Return _CashedPriorityBlock
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' generates a graphical context from a selected 
    '' object upon a generated initial one
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Overridable Function GetGraphicalContextForObject(ByVal SourceGraphicalElement As VeltaNoGraphicalElement, _
                                                      Optional ByVal CurrentContext As VeltaNoDictionary = Nothing, _
                                                      Optional ByVal ExistingContexts As List(Of VeltaNoDictionary) = Nothing) As List(Of VeltaNoDictionary)

        ' Depth-first search from this element for SourceGraphicalElement. Each path found yields
        ' a copy of the context, ordered from this element at index 0 down to the source. An
        ' element reached through several parents produces several contexts.
        If ExistingContexts Is Nothing Then
            ExistingContexts = New List(Of VeltaNoDictionary)()
        End If

        If CurrentContext Is Nothing Then
            CurrentContext = New VeltaNoDictionary()
        End If

        ' At the source, the finished path is copied, so later removals on the shared
        ' CurrentContext do not change the stored context.
        If SourceGraphicalElement Is Me Then
            CurrentContext.Add(Me, "")
            ExistingContexts.Add(New VeltaNoDictionary(CurrentContext))
            CurrentContext.Remove(Me)
        Else
            ' Me is added before and removed after each child's search, so CurrentContext is
            ' restored on return. Without the removal, Me would still be in the dictionary when
            ' the next sibling adds it again.
            For Each TempChild As VeltaNoGraphicalElement In ChildrenGraphicalElements.List
                CurrentContext.Add(Me, "")
                ExistingContexts = TempChild.GetGraphicalContextForObject(SourceGraphicalElement, CurrentContext, ExistingContexts)
                CurrentContext.Remove(Me)
            Next
        End If

        Return ExistingContexts
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable Function GetScaledAndTranslatedPath(ByVal SourceGraphicsPath As System.Drawing.Drawing2D.GraphicsPath, _
                                                          ByVal CurrentGraphicsScale As Single, _
                                                          ByVal CurrentPositionningScale As Single, _
                                                          ByVal Angle As Integer, _
                                                          ByVal Position As Point, _
                                                          Optional ByVal MouseDelta As Point = Nothing) As System.Drawing.Drawing2D.GraphicsPath

        ' Rotates about the origin, then scales by CurrentGraphicsScale, then translates by
        ' (Position + MouseDelta) times CurrentPositionningScale. The source path is modified in
        ' place and returned. A Nothing MouseDelta is treated as (0,0).
        If MouseDelta = Nothing Then MouseDelta = New Point()

        Dim TempGraphicsPath As System.Drawing.Drawing2D.GraphicsPath = SourceGraphicsPath

        ''first apply rotation 
        Dim MyRotationMatix As New System.Drawing.Drawing2D.Matrix()

        ' Rotation must come before translation so that it turns the shape about its own origin,
        ' not about the drawing origin.
        MyRotationMatix.Rotate(Angle)
        TempGraphicsPath.Transform(MyRotationMatix)
        MyRotationMatix.Dispose()

        ''then apply scale
        Dim MyScallingMatrix As New System.Drawing.Drawing2D.Matrix()
        MyScallingMatrix.Scale(CurrentGraphicsScale, CurrentGraphicsScale)
        TempGraphicsPath.Transform(MyScallingMatrix)

        ''finally apply translation
        Dim TotalOffSetX As Single = (Position.X + MouseDelta.X) * CurrentPositionningScale
        Dim TotalOffSetY As Single = (Position.Y + MouseDelta.Y) * CurrentPositionningScale

        ' Worked example: point (10,0), angle 90, scale 2, position (100,50), no delta,
        ' positioning scale 1. Rotation gives (0,10), scaling gives (0,20), translation gives
        ' (100,70).
        Dim MyTranlationMatrix As New System.Drawing.Drawing2D.Matrix
        MyTranlationMatrix.Translate(TotalOffSetX, TotalOffSetY)
        TempGraphicsPath.Transform(MyTranlationMatrix)
        MyTranlationMatrix.Dispose()
        MyScallingMatrix.Dispose()

        Return TempGraphicsPath
    End Function


    Protected _CashedCombinedScale As Single = -1

    Public Function GetCombinedScales(Optional ByVal IsPosition As Boolean = False) As Single
        ' Cached product of the scales of all graphical ancestors and, unless IsPosition is set,
        ' this element's own scale. With grandparent 0.5, parent 2 and own 3 it gives 3. The value
        ' cached by the first call is returned regardless of later IsPosition values until a
        ' reset.
        If _CashedCombinedScale = -1 Then
            _CashedCombinedScale = 1

            If ParentGraphicalElement IsNot Nothing Then
                ' The parent is always asked for its full combined scale, including its own
                ' factor.
                _CashedCombinedScale = ParentGraphicalElement.GetCombinedScales()
            End If

            If Not IsPosition Then
                _CashedCombinedScale *= Scale()
            End If
        End If

        Return _CashedCombinedScale
    End Function


    Public Function GetCombinedScalesEx(Optional ByVal SkipItSelf As Boolean = False) As Single
        ' Uncached version of GetCombinedScales. SkipItSelf only drops this element's factor; all
        ' ancestors contribute fully.
        Dim ScaleIndex As Single = 1
        If ParentGraphicalElement IsNot Nothing Then
            ScaleIndex = ParentGraphicalElement.GetCombinedScalesEx()
        End If

        If Not SkipItSelf Then
            ScaleIndex *= Scale()
        End If

        Return ScaleIndex
    End Function

    Public Function GetContextScale(ByVal Context As VeltaNoDictionary, _
  Optional ByVal SkipItself As Boolean = False) As Single
        Dim ScaleIndex As Single = 1

        Dim TempSkipSkipItSelfValue As Integer = 0
        If SkipItself Then TempSkipSkipItSelfValue = 1

        ' Multiplies the scales of the context entries from the last down to index 0. SkipItself
        ' drops the entry at index 0, the topmost one. With scales [2, 3, 0.5] it returns 3, or
        ' 1.5 when skipping. An empty context gives 1.
        For Index As Integer = Context.Count - 1 To TempSkipSkipItSelfValue Step -1
            Dim TempGraphicalElement As VeltaNoGraphicalElement = Context.List.Item(Index)
            ScaleIndex *= TempGraphicalElement.Scale()
        Next

        Return ScaleIndex
    End Function


    Public Function GetCombinedAngles(ByVal Context As VeltaNoDictionary, ByVal SkipItself As Boolean) As Integer
        Dim AngleValue As Integer = 0

        ''AA-V1-1737
        Dim TempSkipSkipItSelfValue As Integer = 0
        ' Sums the angles of the context entries. Here SkipItself drops the last entry (index
        ' Count-1), unlike GetContextScale. With angles [90, 45, 30] it returns 165, or 135 when
        ' skipping.
        Dim UpperLimit As Integer = Context.Count - 1
        If SkipItself Then
            UpperLimit = UpperLimit - 1
        End If

        For Index As Integer = UpperLimit To TempSkipSkipItSelfValue Step -1
            Dim TempGraphicalElement As VeltaNoGraphicalElement = Context.List.Item(Index)
            AngleValue += TempGraphicalElement.Angle()
        Next

        Return AngleValue
    End Function


    Public Function GetContextAngle(ByVal Context As VeltaNoDictionary, _
 Optional ByVal SkipItself As Boolean = False, _
 Optional ByVal SkipFirstAngle As Boolean = False) As Integer
        Dim AngleValue As Integer = 0

        Dim TempSkipSkipItSelfValue As Integer = 0
        If SkipItself Then TempSkipSkipItSelfValue = 1

        Dim TempStartPos As Integer

        ' Sums angles over the context. SkipFirstAngle drops the last entry and SkipItself drops
        ' index 0.
        If SkipFirstAngle Then
            TempStartPos = Context.Count - 2
        Else
            TempStartPos = Context.Count - 1
        End If

        For Index As Integer = TempStartPos To TempSkipSkipItSelfValue Step -1

            Dim TempGraphicalElement As VeltaNoGraphicalElement = Context.List.Item(Index)
            AngleValue += TempGraphicalElement.Angle()

            Dim TempLayOutInstance As VeltaNoStretchableLayoutInstance = Nothing
            ' The entry just above (index-1) is examined, but never beyond the lower bound of the
            ' loop.
            If Index > TempSkipSkipItSelfValue Then
                TempLayOutInstance = TryCast(Context.List(Index - 1), VeltaNoStretchableLayoutInstance)
            End If

            Dim TempLayOut As VeltaNoLayoutBlock = TryCast(TempGraphicalElement, VeltaNoLayoutBlock)

            ' A layout block sitting inside a stretchable layout instance also gets the instance's
            ' induced angle. With a block at 10 degrees inside an instance inducing 90, that level
            ' adds 100.
            If Not TempLayOut Is Nothing AndAlso Not TempLayOutInstance Is Nothing Then
                AngleValue += TempLayOutInstance.InducedAngle
            End If
        Next

        Return AngleValue
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable Sub GetScaleFactors(ByVal GraphicalContext As VeltaNoDictionary, _
ByVal ZoomRatio As Single, _
ByRef Scale As Single, _
Optional ByVal ConsiderScale As Boolean = True)

        ' The result is the context scale multiplied by the zoom. ConsiderScale has no effect in
        ' this implementation.
        Scale = GetContextScale(GraphicalContext) * ZoomRatio
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function GetPathOffSetted(ByVal SourceGraphicsPath As System.Drawing.Drawing2D.GraphicsPath, _
                                     Optional ByVal ZoomRatio As Single = 1, _
                                     Optional ByVal CurrentOffSet As Point = Nothing) As System.Drawing.Drawing2D.GraphicsPath

        Dim TempGraphicsPath As System.Drawing.Drawing2D.GraphicsPath = SourceGraphicsPath

        ' Point.IsEmpty is true only for (0,0), so a zero or omitted offset leaves the path
        ' untouched. Otherwise the path is translated in place and returned.
        If Not CurrentOffSet.IsEmpty Then
            Dim MyMatix As New System.Drawing.Drawing2D.Matrix()

            MyMatix.Translate(CurrentOffSet.X, CurrentOffSet.Y)
            TempGraphicsPath.Transform(MyMatix)
            MyMatix.Dispose()
        End If

        Return TempGraphicsPath
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' explores the element structure and determines if in graphical context
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function GetCurrentOffset(Optional ByVal ZoomRatio As Single = 1, _
                                     Optional ByVal MouseDelta As Point = Nothing) As Point
        ' Climbs to the topmost graphical element and returns its width and height offsets at the
        ' given zoom plus MouseDelta. These offsets are the values last stored by that element's
        ' ExtendedDisplayedArea.
        Dim currentObject As VeltaNoGraphicalElement = Me

        While True
            If currentObject.ParentGraphicalElement Is Nothing Then
                Return New Point(currentObject.WidthOffSet(ZoomRatio) + MouseDelta.X, currentObject.HeightOffSet(ZoomRatio) + MouseDelta.Y)
            End If
            currentObject = currentObject.ParentGraphicalElement
        End While
    End Function

    Public Function GetContextOffset(ByVal GraphicalContext As VeltaNoDictionary) As Point
        '' @description returns the first element offset, meaning the topmost graphicalelement
        Dim FirstGraphicalElement As VeltaNoGraphicalElement = GraphicalContext.List.Item(0)

        ' Offsets of the context's index-0 entry at zoom 1. The context must contain at least one
        ' graphical element.
        Dim MatrixOffSet As New Point(FirstGraphicalElement.WidthOffSet(), FirstGraphicalElement.HeightOffSet())

        Return MatrixOffSet
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Overloads Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean

        ' A False from the base means the object was already handled in this reset pass, so
        ' nothing is cleared twice.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then
            Return False
        End If

        ' Each cache is returned to its 'not loaded' state (Nothing, False, 361 or -1), so the
        ' next read of each property reloads from the class definitions.
        _CashedScalePropertyDefinition = Nothing
        _CashedExtendedDisplayedArea = New Rectangle()
        _DisplayedAreaCashed = False

        'bug 674
        _CashedAngle = 361

        ' The cached path and sub-grid brush hold GDI resources, so they are disposed before the
        ' references are dropped.
        If _CashedFrameGraphicsPath IsNot Nothing Then _CashedFrameGraphicsPath.Dispose()
        _CashedFrameGraphicsPath = Nothing
        If _CashedSubGridBrush IsNot Nothing Then _CashedSubGridBrush.Dispose()
        _CashedSubGridBrush = Nothing

        _ForcedToGridCashed = False

        _CashedChildrenGraphicalElements = Nothing

        _CashedTopLevelParentGraphicalElement = Nothing

        _CashedCombinedScale = -1

        If _CashedContextPosition IsNot Nothing Then
            _CashedContextPosition.Clear()
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '' reset snap axis
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        _CashedSnapAxisCollector = Nothing

        If _CashedOwnedSnapAxis IsNot Nothing Then
            _CashedOwnedSnapAxis.Clear()
        End If

        _CashedSheetPositionPropertyDefinition = Nothing

        _CashedPrintablePropertyDefinition = Nothing
        _PriorityBlockCashed = False

        Return True
    End Function


    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)

        ' References are compared by identity. A changed scale definition reloads the factor at
        ' once and clears the graphical caches of this element and its parents.
        If Object.ReferenceEquals(_CashedScalePropertyDefinition, ReferencePropertyDefinition) Then
            _CashedScalePropertyDefinition = Nothing
            SetCashedScale()
            ResetGraphicalCashes()
        End If

        ' A changed angle triggers a full reset, which restores the 361 sentinel so the next Angle
        ' read reloads.
        If Object.ReferenceEquals(_CashedAnglePropertyDefinition, ReferencePropertyDefinition) Then
            _CashedAnglePropertyDefinition = Nothing
            ResetGraphicalCashes()
            ResetCashedValues(True)
        End If

        If Object.ReferenceEquals(ReferencePropertyDefinition, _CashedSheetPositionPropertyDefinition) Then
            _CashedSheetPositionPropertyDefinition = Nothing
        End If

        If Object.ReferenceEquals(ReferencePropertyDefinition, _CashedPrintablePropertyDefinition) Then
            _CashedPrintablePropertyDefinition = Nothing
        End If

        ' Always cleared, since a change on any definition may come from an ancestor's scale.
        _CashedCombinedScale = -1  'cause a change here impacts children so we must cascade to children

    End Sub


    Public Overridable Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, _
                                                     Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean

        ' AlreadyResetObjects is shared across the recursion, so the caller can see which objects
        ' were visited.
        If AlreadyResetObjects Is Nothing Then AlreadyResetObjects = New HashSet(Of String)()

        ' An object already visited in this pass returns False and does nothing.
        If AlreadyResetObjects.Contains(ObjectUndoID) Then
            Return False
        End If

        _DisplayedAreaCashed = False

        If _CashedFrameGraphicsPath IsNot Nothing Then
            _CashedFrameGraphicsPath.Dispose()
        End If

        _CashedFrameGraphicsPath = Nothing

        If _CashedSubGridBrush IsNot Nothing Then _CashedSubGridBrush.Dispose()
        _CashedSubGridBrush = Nothing

        ' Parent links are followed upward first, because a parent's area and frame depend on its
        ' children. ChildObject-level caches are not cleared here.
        If Not SkipParentReset Then
            For Each TempParentLink As VeltaNoCompositionLink In ParentLinks
                Dim TempParentGraphicalElement As VeltaNoGraphicalElement = TryCast(TempParentLink(False), VeltaNoGraphicalElement)

                If TempParentGraphicalElement IsNot Nothing Then
                    TempParentGraphicalElement.ResetGraphicalCashes(False, AlreadyResetObjects)
                End If
            Next
        End If

        ' This object's ID is recorded only after the parent walk has finished.
        AlreadyResetObjects.Add(ObjectUndoID)


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        _CashedCombinedScale = -1


        If _CashedContextPosition IsNot Nothing Then
            _CashedContextPosition.Clear()
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '' reset snap axis
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        _CashedSnapAxisCollector = Nothing

        If _CashedOwnedSnapAxis IsNot Nothing Then
            _CashedOwnedSnapAxis.Clear()
        End If

        _CashedSheetPositionPropertyDefinition = Nothing


        Return True
    End Function


    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)

        ' The filtered cache is updated only if it already exists; otherwise it is built fresh on
        ' the next read. Entries are keyed by ID, so an object added twice is stored once.
        If _CashedChildrenGraphicalElements IsNot Nothing Then
            Dim TempGraphicalElement As VeltaNoGraphicalElement = TryCast(AddedObject, VeltaNoGraphicalElement)

            If TempGraphicalElement IsNot Nothing Then
                If Not _CashedChildrenGraphicalElements.ContainsKey(TempGraphicalElement.ID) Then
                    _CashedChildrenGraphicalElements.Add(TempGraphicalElement, "")
                End If
            End If
        End If
    End Sub


    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)

        If _CashedChildrenGraphicalElements IsNot Nothing Then
            Dim TempGraphicalElement As VeltaNoGraphicalElement = TryCast(RemovedObject, VeltaNoGraphicalElement)

            If TempGraphicalElement IsNot Nothing Then
                ' Removal is checked by ID, so removing an unknown object has no effect.
                If _CashedChildrenGraphicalElements.ContainsKey(TempGraphicalElement.ID) Then
                    _CashedChildrenGraphicalElements.Remove(TempGraphicalElement)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each RGB channel is replaced by 255 minus its value and alpha is kept. (255,30,200,0)
    ''' becomes (255,225,55,255).
    ''' </summary>
    Public Shared Function GetInvertedColor(ByVal SourceColor As Color) As Color

        Dim TempValue As Integer = SourceColor.R And SourceColor.G And SourceColor.B

        'return the opposite color 
        Return Color.FromArgb(SourceColor.A, _
                              255 - SourceColor.R, _
                              255 - SourceColor.G, _
                              255 - SourceColor.B)

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' fakes grid with background
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable Sub DrawGrid(ByVal GraphicalDisplayGraphics As Graphics, _
                                    ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, _
                                    ByVal BackColor As Color, _
                                    ByVal SubGridOn As Boolean, _
                                    ByVal ViewableArea As Rectangle)

    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable Function GetPointSnappedToGrid(ByVal SourcePosition As Point, _
[SnapStatus] As GridSnapStatuses, _
GraphicalContext As VeltaNoDictionary, _
MouseOffSetWithMovedObjectPosition As Point, _
Optional SkipExtendedAxisSnap As Boolean = False, Optional ByRef WasSnappedToExtendedAxis As Boolean = False) As Point

        Dim SnappedPosition As Point

        Try
            ' Only the extension-axis snap is done here, and only when the session enables it and
            ' the caller does not skip it. The snapped point and the flag come from the snap-axis
            ' collector.
            If Session.ExtensionAxisSnap AndAlso Not SkipExtendedAxisSnap Then
                WasSnappedToExtendedAxis = SnapAxisCollector.GetPointToAxis(SourcePosition, GraphicalContext, MouseOffSetWithMovedObjectPosition, SnappedPosition)

                Return SnappedPosition
            End If

            ' Without extension-axis snapping, or after any exception, the input point is returned
            ' unchanged.
            Return SourcePosition

        Catch ex As Exception
            Return SourcePosition
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''add optional parameter to skip reset for new object which have no
    ''current pointer - use case undo (In fact the object wich triggers this was deleted but isn't properly 
    ''focused)
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable Sub ResetInCreation(Optional UI As IVeltaNoUI = Nothing)
        ' Only the flag is cleared here; the UI parameter is for overrides.
        _InCreation = False
    End Sub
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Sub NormalisePairOfPoints(ByRef Point1 As Point, ByRef Point2 As Point)

        ''To normalise 2 given points for the rectangle generation 2de setup

        Dim X1 As Integer, X2 As Integer, Y1 As Integer, Y2 As Integer

        ' Orders the coordinates so Point1 becomes the top-left and Point2 the bottom-right
        ' corner. (50,10) and (20,40) become (20,10) and (50,40).
        If Point1.X < Point2.X Then
            X1 = Point1.X
            X2 = Point2.X
        Else
            X1 = Point2.X
            X2 = Point1.X
        End If

        If Point1.Y < Point2.Y Then
            Y1 = Point1.Y
            Y2 = Point2.Y
        Else
            Y1 = Point2.Y
            Y2 = Point1.Y
        End If

        Point1 = New Point(X1, Y1)
        Point2 = New Point(X2, Y2)

    End Sub

    ''''''''''''''''''''''''''''''''''''''''
    ' Recalculate the real Viewable Area
    Protected Function GetAdjustedViewableArea(ByVal InitialViewableArea As Rectangle, _
                                               ByVal AbsoluteGridStep As Integer, _
                                               ByVal ZoomRatio As Single) _
                                               As RectangleF

        Dim AdjustedViewableArea As RectangleF
        Dim TempGridStep As Single = AbsoluteGridStep * ZoomRatio
        ' The offset is read at zoom 1, whatever ZoomRatio is passed.
        Dim VpOffset As Point = GetCurrentOffset()

        ' The first corner is shifted by the offset before snapping; the second corner is snapped
        ' as given. Both use the main-grid status and no context.
        Dim VpBottomLeft As Point = GetPointSnappedToGrid(New Point(InitialViewableArea.X + VpOffset.X, InitialViewableArea.Y + VpOffset.Y), GridSnapStatuses.SnapToMainGrid, Nothing, Nothing)
        Dim VpTopRight As Point = GetPointSnappedToGrid(New Point(InitialViewableArea.Right, InitialViewableArea.Bottom), GridSnapStatuses.SnapToMainGrid, Nothing, Nothing)

        Dim AdjustedX As Single = VpBottomLeft.X
        Dim AdjustedY As Single = VpBottomLeft.Y

        Dim AdjustedWidht As Single = VpTopRight.X - AdjustedX
        Dim AdjustedHeight As Single = VpTopRight.Y - AdjustedY

        ' The offset is added to the snapped origin again, while width and height come from the
        ' snapped corners.
        AdjustedViewableArea = New RectangleF(AdjustedX + VpOffset.X, AdjustedY + VpOffset.Y, AdjustedWidht, AdjustedHeight)

        Return AdjustedViewableArea

    End Function
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' A mirror copie of the method in VeltaNoUI to avoid inherance issues
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Function GetRotatedPointEx(ByVal ReferencePoint As Point, _
                                    ByVal SourcePoint As PointF, _
                                    ByVal Angle As Integer) As Point

        Dim RetargetedPoint As Point

        ' A zero angle skips the trigonometry and only rounds the source point.
        If Angle = 0 Then
            RetargetedPoint = New Point(SourcePoint.X, SourcePoint.Y)
        Else

            ' Rotates about ReferencePoint using the standard 2D rotation. Reference (10,10),
            ' source (20,10) and 90 degrees give relative (10,0), rotated (0,10), result (10,20).
            Dim RelativePoint As New PointF(SourcePoint.X - ReferencePoint.X, _
                                            SourcePoint.Y - ReferencePoint.Y)

            Dim AngleRad As Double = Angle * Math.PI / 180.0
            Dim Cos As Double = System.Math.Cos(AngleRad)
            Dim Sin As Double = System.Math.Sin(AngleRad)

            Dim RotatedPoint As New PointF(CSng(RelativePoint.X * Cos - RelativePoint.Y * Sin), _
                     CSng(RelativePoint.X * Sin + RelativePoint.Y * Cos))

            RetargetedPoint = New Point(ReferencePoint.X + RotatedPoint.X, _
                                        ReferencePoint.Y + RotatedPoint.Y)
        End If

        Return RetargetedPoint
    End Function
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overloads Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), _
                                                 Optional ByVal Instanciated As Boolean = False, _
                                                 Optional ByVal FromCut As Boolean = False)

    End Sub
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Enum FlipOrientations
        ''' <summary>
        ''' Vertical and Horizontal carry the values; the Flipped names are aliases for the same
        ''' numbers.
        ''' </summary>
        Vertical = 1
        Horizontal = 0
        FlippedHorizontally = Horizontal
        FlippedVertically = Vertical
    End Enum


    Public Overridable Sub Flip(ByVal ReferenceGraphicalElement As VeltaNoGraphicalElement, ByVal FlipOrientation As FlipOrientations, Optional ByVal ReferenceDisplayedArea As Rectangle = Nothing)

        ' An omitted area is an all-zero rectangle and is replaced by this element's rotated
        ' displayed area.
        If ReferenceDisplayedArea.IsEmpty Then
            ReferenceDisplayedArea = Me.DisplayedAreaWithRotation
        End If

        Dim NewPositionValue As Integer, NewAxisLenght As Integer, NewAxisOffset As Integer
        ' Horizontal works on X and width; Vertical (Case Else) works on Y and height.
        Select Case FlipOrientation
            Case FlipOrientations.Horizontal
                NewPositionValue = StoredPosition.X
                NewAxisLenght = ReferenceDisplayedArea.Width
                NewAxisOffset = ReferenceDisplayedArea.X - NewPositionValue
            Case Else
                NewPositionValue = StoredPosition.Y
                NewAxisLenght = ReferenceDisplayedArea.Height
                NewAxisOffset = ReferenceDisplayedArea.Y - NewPositionValue

        End Select

        ' When the reference is the direct parent, the position is mirrored inside the reference
        ' area. With X=30, area X=40 and width 100, the offset is 10 and the new X is
        ' 30+20+100=150. For any other reference the coordinate is simply negated.
        If ReferenceGraphicalElement Is Parent Then
            NewPositionValue += 2 * NewAxisOffset + NewAxisLenght
        Else
            NewPositionValue = NewPositionValue * -1
        End If

        Select Case FlipOrientation
            Case FlipOrientations.Horizontal
                StoredPosition = New Point(NewPositionValue, StoredPosition.Y)
            Case Else
                StoredPosition = New Point(StoredPosition.X, NewPositionValue)
        End Select


        ' Horizontal flips use 360 minus the angle, so 90 becomes 270 and 0 becomes 360, which the
        ' setter turns into 0. Vertical flips negate the angle.
        Select Case FlipOrientation
            Case FlipOrientations.Horizontal
                Angle = (360 - Angle)
            Case Else
                Angle = -Angle
        End Select

        ' Children are flipped against the same reference but without an area, so each uses its
        ' own rotated displayed area. Since their parent is this element, they take the negation
        ' branch unless the reference is this element.
        For Each TempChildGraphicalElement As VeltaNoGraphicalElement In Me.ChildrenGraphicalElements.List
            TempChildGraphicalElement.Flip(ReferenceGraphicalElement, FlipOrientation)
        Next
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Overridable Sub CreateTextObjectsFromTemplates()

        ' Honours the shared skip flag set during template creation.
        If SkipTextCreationFromTemplate Then Exit Sub

        For Each TempKeyValue As KeyValuePair(Of String, VeltaNoTextTemplate) In [Class].AllTextTemplates

            Dim TempTextTemplate As VeltaNoTextTemplate = TempKeyValue.Value

            ' Only templates flagged AddAtCreation get a text object built for this element.
            If TempTextTemplate.AddAtCreation Then
                Dim TempTextObject As VeltaNoTextObject = TempTextTemplate.GetTextObject(Me)
            End If
        Next

    End Sub

    Private Sub SetCashedScale()
        ' Loads the definition if needed; CSng converts the stored text using the current culture.
        If _CashedScalePropertyDefinition Is Nothing Then
            _CashedScalePropertyDefinition = Me.Class("Scale", True)
        End If

        If _CashedScalePropertyDefinition IsNot Nothing Then
            _CashedScale = CSng(_CashedScalePropertyDefinition.GetValue(Me))
        End If
    End Sub

    Private Sub SetCashedAngle()
        ' Without an angle definition the angle is cached as 0, which also clears the 361
        ' sentinel.
        If _CashedAnglePropertyDefinition Is Nothing Then
            _CashedAngle = 0
        Else
            ' The stored text is converted as an angle setting and reduced with Mod 360, keeping
            ' its sign.
            _CashedAngle = VeltaNoSetting.GetDisplayedValue(_CashedAnglePropertyDefinition.GetValue(Me), VeltaNoSetting.Types.Angle)
            _CashedAngle = _CashedAngle Mod 360
        End If
    End Sub

    Public Overridable ReadOnly Property ParentSheet(Optional ByVal Recurse As Boolean = True) As VeltaNoSheet
        Get
            ' Walks up ParentGraphicalObject until a sheet is found. With Recurse False only the
            ' direct parent is tested, and Nothing is returned if it is not a sheet.
            Dim TempParent As VeltaNoGraphicalObject = ParentGraphicalObject

            While True
                If TempParent Is Nothing Then
                    Return Nothing
                End If

                Dim TempSheet As VeltaNoSheet = TryCast(TempParent, VeltaNoSheet)

                If TempSheet IsNot Nothing OrElse Not Recurse Then
                    Return TempSheet
                End If

                TempParent = TempParent.ParentGraphicalObject
            End While
        End Get
    End Property

    Public Overrides Function GetSheetNumber(ByVal QueryParameters As VeltaNoQueryParameters) As String
        Dim TempValue As String = ""

        Dim TempSheet As VeltaNoSheet = ParentSheet(True)

        ' An element outside any sheet yields an empty string.
        If TempSheet Is Nothing Then Return TempValue

        TempValue = TempSheet.Number

        ' ShortValue strips the leading character through the text-object helper.
        If QueryParameters.ShortValue Then
            TempValue = VeltaNoTextObject.RemoveLeadingCharacter(TempValue)
        End If

        Return TempValue
    End Function


    Public Overrides Function GetRowNumber(ByVal QueryParameters As VeltaNoQueryParameters) As String

        Dim TempValue As String = ""

        Dim TempSheet As VeltaNoSheet = ParentSheet(True)

        If TempSheet Is Nothing Then Return TempValue

        Dim TempTitleBlock As VeltaNoTitleBlock = TempSheet.TitleBlock

        If TempTitleBlock Is Nothing Then Return TempValue


        ' The position used is the one the default indexer returns for the sheet. Rows use the
        ' whole point; columns use only its X.
        Dim TempPoint As Point = Me(TempSheet)
        TempValue = TempTitleBlock.GetRowNumberValue(TempPoint, -1)
        If QueryParameters.ShortValue Then
            TempValue = VeltaNoTextObject.RemoveLeadingCharacter(TempValue)
        End If

        Return TempValue

    End Function

    Public Overrides Function GetColumnNumber(ByVal QueryParameters As VeltaNoQueryParameters) As String


        Dim TempValue As String = ""

        Dim TempSheet As VeltaNoSheet = ParentSheet(True)

        If TempSheet Is Nothing Then Return TempValue

        Dim TempTitleBlock As VeltaNoTitleBlock = TempSheet.TitleBlock

        If TempTitleBlock Is Nothing Then Return TempValue

        Dim TempPoint As Point = Me(TempSheet)
        TempValue = TempTitleBlock.GetColumnNumberValue(TempPoint.X, -1)
        If QueryParameters.ShortValue Then
            TempValue = VeltaNoTextObject.RemoveLeadingCharacter(TempValue)
        End If

        Return TempValue

    End Function

    Public Shared Function FindLinesIntersection(ByVal Point1Line1 As Point, ByVal Point2Line1 As Point, _
                                                 ByVal Point1Line2 As Point, ByVal Point2Line2 As Point, _
                             ByRef IntersectionPoint As Point) As Boolean
        '' @description
        ''the method to find the intersection point between 2 lines

        Try

            ' Each segment is written as P + t*(A,B), with A and B as its X and Y deltas. The
            ' parameters Val1 and Val2 locate the crossing along each segment.
            Dim A1 As Single = Point2Line1.X - Point1Line1.X
            Dim B1 As Single = Point2Line1.Y - Point1Line1.Y
            Dim A2 As Single = Point2Line2.X - Point1Line2.X
            Dim B2 As Single = Point2Line2.Y - Point1Line2.Y

            ' Parallel segments give a zero denominator. The division then yields infinity and
            ' returns False, or NaN for collinear ones, which throws when converted to a Point and
            ' also ends in False.
            Dim Den As Single = (B1 * A2) - (A1 * B2)
            Dim Val1 As Single = (((Point1Line1.X - Point1Line2.X) * B2) + ((Point1Line2.Y - Point1Line1.Y) * A2)) / Den
            If Double.IsPositiveInfinity(Val1) Or Double.IsNegativeInfinity(Val1) Then
                Return False
            End If
            Dim Val2 As Single = (((Point1Line2.X - Point1Line1.X) * B1) + ((Point1Line1.Y - Point1Line2.Y) * A1)) / -Den

            ' The crossing point of the infinite lines is written out even when it falls outside
            ' the segments. For (0,0)-(10,10) and (0,10)-(10,0), both parameters are 0.5 and the
            ' point is (5,5).
            IntersectionPoint = New Point(Point1Line1.X + (A1 * Val1), Point1Line1.Y + (B1 * Val1))

            ' True only if the crossing lies within both segments, ends included (parameters from
            ' 0 to 1).
            If (Val1 < 0 Or Val1 > 1) Or (Val2 < 0 Or Val2 > 1) Then
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Generates the natural graphical context for a given object starting from
    '' top level parent down to StopperObject
    '' 
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function GetNaturalGraphicalContext(Optional StopperObject As VeltaNoGraphicalElement = Nothing, _
                                               Optional CurrentReferencedTopMostObject As VeltaNoGraphicalObject = Nothing) As VeltaNoDictionary

        ' Builds the context from this element upward by inserting each parent at index 0, so the
        ' topmost ancestor ends first. The stopper is included and ends the walk; if it is not an
        ' ancestor, the walk reaches the top.
        Dim TempDictionary As New VeltaNoDictionary()

        'the Addition to a dictionary assumes that the element is unique
        TempDictionary.Add(Me, "")
        Dim TempParent As VeltaNoGraphicalElement = ParentGraphicalElement


        While Not TempParent Is Nothing
            TempDictionary.Insert(0, TempParent, "")

            If TempParent Is StopperObject Then
                Exit While
            Else
                TempParent = TempParent.ParentGraphicalElement
            End If
        End While

        Return TempDictionary

    End Function

    Protected Function GetContextActiveLayer(ByVal GraphicalContext As VeltaNoDictionary) As VeltaNoLayoutBlock.Layers
        Try
            ' The first entry, from the topmost down, that reports one of the three concrete
            ' layers decides. Entries reporting Undefined are passed over.
            For Each TempGraphicalElement As VeltaNoGraphicalElement In GraphicalContext.List
                Select Case TempGraphicalElement.ActiveLayoutLayer
                    Case VeltaNoLayoutBlock.Layers.BackGround
                        Return VeltaNoLayoutBlock.Layers.BackGround
                    Case VeltaNoLayoutBlock.Layers.DrillHolePattern
                        Return VeltaNoLayoutBlock.Layers.DrillHolePattern
                    Case VeltaNoLayoutBlock.Layers.MainView
                        Return VeltaNoLayoutBlock.Layers.MainView
                End Select
            Next
        Catch ex As Exception
        End Try

        ' Falls back to the main view when no entry names a layer or when iteration fails.
        Return VeltaNoLayoutBlock.Layers.MainView
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Rotates a given point according to another given point
    ''Rotates a point over a another point by a given angle center and angle
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Shared Function RotatePoint(ByVal SourcePoint As Point, ByVal Angle As Single) As Point
        Dim RotatedPoint As Point

        ' Rotates about the origin and rounds each coordinate with CInt. (10,0) at 90 degrees
        ' gives (0,10), since the tiny cosine residue rounds to 0.
        Dim AngleRad As Double = Angle * Math.PI / 180.0
        Dim Cos As Double = System.Math.Cos(AngleRad)
        Dim Sin As Double = System.Math.Sin(AngleRad)

        RotatedPoint = New Point(CInt(SourcePoint.X * Cos - SourcePoint.Y * Sin), _
                                CInt(SourcePoint.X * Sin + SourcePoint.Y * Cos))


        Return RotatedPoint
    End Function


    Public Shared Function RotatePointF(ByVal SourcePoint As PointF, ByVal Angle As Single) As PointF
        Dim RotatedPoint As PointF

        Dim AngleRad As Double = Angle * Math.PI / 180.0
        Dim Cos As Double = System.Math.Cos(AngleRad)
        Dim Sin As Double = System.Math.Sin(AngleRad)

        RotatedPoint = New PointF(CSng(SourcePoint.X * Cos - SourcePoint.Y * Sin), _
                                CSng(SourcePoint.X * Sin + SourcePoint.Y * Cos))


        Return RotatedPoint
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Scales all the subelements of a given VeltaNoGraphicalElement
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable Function ScaleElement(Optional ByVal ScaleFactor As Single = 1) As Boolean

        ' A factor of 1 returns True at once. Otherwise only children with a blank FilePath are
        ' scaled recursively, and the first child returning False stops the walk with False.
        If ScaleFactor = 1 Then Return True

        For Each Child As VeltaNoGraphicalElement In Me.ChildrenGraphicalElements.List
            If Child.FilePath.Trim = "" Then
                If Not Child.ScaleElement(ScaleFactor) Then Return False
            End If
        Next

        Return True
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Returns the Pertinent snapStatus for moving a given object
    ''in a given snapstatus. Only one object is allowed when being in subgrid
    ''snap status.
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function GetPertinentSnapStatus(ByVal SourceSnapStatus As GridSnapStatuses, ByVal ObjectsToMove As VeltaNoDictionary) As GridSnapStatuses
        ' Elements forced to the grid always use the main grid. A main-grid-aligned element keeps
        ' the requested status. Any other position keeps it only when a single object moves, and
        ' gets None when several move.
        Select Case True
            Case ForcedToGrid
                Return GridSnapStatuses.SnapToMainGrid
            Case Else
                Select Case IsSnappedTo
                    Case GridSnapStatuses.SnapToMainGrid
                        Return SourceSnapStatus
                    Case GridSnapStatuses.SnapToSubGrid
                        If ObjectsToMove.Count > 1 Then
                            Return GridSnapStatuses.None
                        Else
                            Return SourceSnapStatus
                        End If

                    Case Else
                        If ObjectsToMove.Count > 1 Then
                            Return GridSnapStatuses.None
                        Else
                            Return SourceSnapStatus
                        End If
                End Select
        End Select
    End Function

    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        'Return value is the result holder
        Dim TempResultList As New List(Of VeltaNoObject)
        ' Queries are matched in upper case. The SheetPosition cases are written with ToUpper,
        ' which VB allows as non-constant Case expressions. Unknown queries go to the base.
        Select Case BaseQuery


            Case "BOTTOM"
                QueryResult(True) = GetBottomValue(QueryParameters)

            Case "TOP"
                QueryResult(True) = GetTopValue(QueryParameters)

            Case "RIGHT"
                QueryResult(True) = GetRightValue(QueryParameters)


            Case "LEFT"
                QueryResult(True) = GetLeftValue(QueryParameters)

            Case "SheetPosition".ToUpper, "GetSheetPosition".ToUpper
                QueryResult(True) = GetSheetPosition()

            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    Private Function GetSheetPosition() As String
        Return Me.SheetPosition
    End Function

    Private Function GetBottomValue(ByVal QueryParameters As VeltaNoQueryParameters) As String
        ' BOTTOM is the reference Y minus the area's bottom, so reference Y 100 and bottom 40 give
        ' "60". Only this query unquotes the reference query first; TOP, RIGHT and LEFT add the
        ' area edge to the reference coordinate.
        Return (GetReferencedPosition(VeltaNoObject.RetrieveParsedQuotedValue(QueryParameters.ReferenceObjectQuery)).Y - Me.DisplayedArea.Bottom).ToString
    End Function

    Private Function GetTopValue(ByVal QueryParameters As VeltaNoQueryParameters) As String
        Return (GetReferencedPosition(QueryParameters.ReferenceObjectQuery).Y + Me.DisplayedArea.Top).ToString
    End Function

    Private Function GetRightValue(ByVal QueryParameters As VeltaNoQueryParameters) As String
        Return (GetReferencedPosition(QueryParameters.ReferenceObjectQuery).X + Me.DisplayedArea.Right).ToString
    End Function

    Private Function GetLeftValue(ByVal QueryParameters As VeltaNoQueryParameters) As String
        Return (GetReferencedPosition(QueryParameters.ReferenceObjectQuery).X + Me.DisplayedArea.Left).ToString
    End Function

    Private Function GetReferencedPosition(ByVal Query As String) As Point
        ' An empty query uses this element. Otherwise the first result of the query is taken as
        ' the reference, and the temporary result holder is removed afterwards.
        Dim TempObjectToCheck As VeltaNoGraphicalElement = Me
        If Query.Trim <> "" Then
            Dim TempQueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult()
            TempQueryResult = Me.ExecuteQuery(Query, TempQueryResult)
            If TempQueryResult.ResultList.Count <> 0 Then
                TempObjectToCheck = TryCast(TempQueryResult.ResultList(0), VeltaNoGraphicalElement)
            End If
            TempQueryResult.Remove()
        End If

        Return Me(TempObjectToCheck)
    End Function


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Method overriden in textobject export to snapshot the visible
    '' parts of the object being exported
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        ' The base contributes nothing and returns the given or a new empty list; overrides append
        ' their own exported parts.
        If AlreadyExportedObjects Is Nothing Then
            AlreadyExportedObjects = New List(Of VeltaNoExportedObject)
        End If

        Return AlreadyExportedObjects
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' The function used to move an object in the object treeview in property
    ''reset mode
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function GetClonedObjectForMoveOverDifferentLayoutParent(ByVal NewLayoutParent As VeltaNoLayoutBlock) As VeltaNoGraphicalElement

        Dim SourceObjects As New List(Of VeltaNoObject)
        SourceObjects.Add(Me)

        ' Clones this element with its structure under the new layout parent, as for a copy. The
        ' first clone is returned, or Nothing if none was produced.
        Dim NewObjectList As List(Of VeltaNoObject) = _
        VeltaNoClipBoard.CloneObjectsStructure(NewLayoutParent, SourceObjects, VeltaNoClipBoard.CloningPurpose.ForCopy)

        If NewObjectList Is Nothing OrElse NewObjectList.Count = 0 Then

            Return Nothing

        Else
            Return TryCast(NewObjectList.Item(0), VeltaNoGraphicalElement)

        End If

    End Function

    Public Overloads Function GetAdjustedDisplayedArea(ByVal UnrotatedDisplayedArea As Rectangle) As Rectangle
        Dim TempRectangle As New Rectangle()

        ' Same rotated bounding box as DisplayedAreaWithRotation, without the top-level offset.
        ' The temporary path and matrix are disposed by Using blocks.
        Using TempPath As New Drawing2D.GraphicsPath()
            TempPath.AddRectangle(DisplayedArea)

            Using RotationMatrix As New Drawing2D.Matrix()

                RotationMatrix.Rotate(Angle)

                TempPath.Transform(RotationMatrix)
            End Using

            Dim TempRectangleF As RectangleF = TempPath.GetBounds()

            TempRectangle.X = TempRectangleF.X
            TempRectangle.Y = TempRectangleF.Y
            TempRectangle.Width = TempRectangleF.Width
            TempRectangle.Height = TempRectangleF.Height
        End Using

        Return TempRectangle
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Shortcut for resetting the value
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub ResetSheetPositionValue()
        ' Clearing the definition and reading SheetPosition at once recomputes the value now,
        ' which may write the "Sheet position" property.
        _CashedSheetPositionPropertyDefinition = Nothing
        Dim TempString As String = SheetPosition
    End Sub

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)

        '' this is for triggering the update of function references
        If TopLevelParentGraphicalObject IsNot Nothing Then
            ' After the base notification, the top-level object is told to refresh user function
            ' references.
            TopLevelParentGraphicalObject.MustCallAfterUserFunctionUpdates()
        End If


        If ValueHolder IsNot Nothing Then
            ' A change to "Scale" by name also forces a full cache reset with children, as the
            ' Scale setter does.
            If ValueHolder.Name = "Scale" Then

                ResetCashedValues(True)

            End If
        End If


    End Sub

    Public Overrides Sub RaiseEvent_ObjectDeleted(ByVal ParentObject As VeltaNoObject)

        MyBase.RaiseEvent_ObjectDeleted(ParentObject)

        '' this is for triggering the update of function references
        If TopLevelParentGraphicalObject IsNot Nothing Then
            TopLevelParentGraphicalObject.MustCallAfterUserFunctionUpdates()
        End If

    End Sub

    Public Overrides Sub RaiseEvent_ObjectChildAdded(ByVal ChildObject As VeltaNoObject)
        ' Adding a child can change positions on the sheet, so the cross-reference value is
        ' refreshed before the base raises the event.
        ResetSheetPositionValue()

        MyBase.RaiseEvent_ObjectChildAdded(ChildObject)

        '' this is for triggering the update of function references
        If TopLevelParentGraphicalObject IsNot Nothing Then
            TopLevelParentGraphicalObject.MustCallAfterUserFunctionUpdates()
        End If


    End Sub

    Public Overrides Sub RaiseEvent_ObjectChildrenChanged()
        ' Children changes also refresh the sheet position before the base notification.
        ResetSheetPositionValue()

        MyBase.RaiseEvent_ObjectChildrenChanged()

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Runs the release once. The cached GDI objects are freed whether disposing is True or
        ' not, and later calls only set the flag again.
        If Not Me.disposedValue Then
            If disposing Then
            End If

            If _CashedFrameGraphicsPath IsNot Nothing Then _CashedFrameGraphicsPath.Dispose()
            _CashedFrameGraphicsPath = Nothing
            If _CashedGridBrush IsNot Nothing Then _CashedGridBrush.Dispose()
            _CashedGridBrush = Nothing
            If _CashedSubGridBrush IsNot Nothing Then _CashedSubGridBrush.Dispose()
            _CashedSubGridBrush = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' GC.SuppressFinalize follows because the cached resources were already released.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
