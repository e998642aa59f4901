' A layout block whose width is the horizontal distance between its position and a second
' construction point, Point1, rather than being taken from sub-objects. Width is measured from the
' stored positions of the two points. Setting Width moves Point1 and writes the "Width" property,
' while property-change events, children changes and cache resets all feed back into the width
' cache. Angle comes from the line through the same two points. When selected on the main view
' layer, Point1 is drawn along with the block.
Imports System.Drawing

Public Class VeltaNoStretchableLayoutBlock
    Inherits VeltaNoLayoutBlock

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        Call MyBase.New(BlankCreationFlag)
        ' The width cache starts out marked stale, so the first Width read measures from the
        ' points.
        _WidthCashed = False
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, _
             Optional ByVal Height As Integer = 4000, _
             Optional ByVal GraphicalBlockClassName As String = "Layout block", _
             Optional ByVal IsSystem As Boolean = False, _
             Optional ByVal [ReadOnly] As Boolean = False, _
             Optional ByVal FromDerivedClass As Boolean = False, _
             Optional ByVal ReferencePoint As Point = Nothing, _
             Optional ByVal ParentWorkObject As VeltaNoWorkObject = Nothing)

        ' The base receives a fixed width of 4000; the width that counts here is measured from the
        ' points set up below.
        Call MyBase.New(Parent, 4000, Height, GraphicalBlockClassName, IsSystem, [ReadOnly], True, ReferencePoint, ParentWorkObject)

        _WidthCashed = False
        ' The position is placed at the origin before Point1 is created, so the width read
        ' afterwards is measured from the origin.
        Call SetPosition(New Point(0, 0), False)
        ' Assigning the field directly makes Point1 return this point without looking it up in
        ' ConstructionPoints.
        _CashedPoint1 = New VeltaNoConstructionPoint(Me, "Construction Point", Height, 0) 'to be considered when copying files
        Width = Width
        Me.Height = Height
        ' The vertical offset is half the height, for example 2000 for the default height of 4000.
        YOffSet = CInt(Me.Height / 2)

        If FromDerivedClass = False Then
            Call Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    Public Overrides Sub AddSubObjects(ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, ByVal RefrencePosition As Point)
        'Does nothing if the layout block is stretchable
    End Sub

    ''' <summary>
    ''' Creates three layers, each with this block as its parent.
    ''' </summary>
    Protected Overrides Sub InitialiseLayoutBlock(ByVal Width As Integer, ByVal Height As Integer)
        Dim SubLayer0 As VeltaNoLayoutBlockLayer
        Dim SubLayer1 As VeltaNoLayoutBlockLayer
        Dim SubLayer2 As VeltaNoLayoutBlockLayer

        SubLayer0 = New VeltaNoLayoutBlockLayer(Me)

        SubLayer1 = New VeltaNoLayoutBlockLayer(Me)

        SubLayer2 = New VeltaNoLayoutBlockLayer(Me)
    End Sub


#Region "CashedProperties"
    ''' <summary>
    ''' _CashedPoint1 holds the second construction point, and _WidthCashed with _CashedWidth hold
    ''' the width. ResetCashedValues, UpdateCashedProperty and the Width setter clear these caches.
    ''' </summary>
    Private _CashedPoint1 As VeltaNoConstructionPoint
    Private _WidthCashed As Boolean
    Private _CashedWidth As Integer
#End Region

    Public ReadOnly Property Point1() As VeltaNoConstructionPoint
        Get
            If _CashedPoint1 Is Nothing Then
                ' When the cache is empty, Point1 is the entry at index 1 of the construction
                ' points. ResetCashedValues clears the field, so the point is looked up again
                ' after a reset.
                _CashedPoint1 = CType(ConstructionPoints.List(1), VeltaNoConstructionPoint)
            End If
            Return _CashedPoint1
        End Get
    End Property

    Public Overrides Property Width() As Integer
        Get

            If _WidthCashed = False Then
                ' The width is the absolute difference of the stored X values. Example: Position
                ' at X 500 and Point1 at X 3500 give 3000, and Point1 at X -2500 gives the same
                ' 3000.
                _CashedWidth = Math.Abs(Point1.StoredPosition.X - Position.StoredPosition.X)
            End If
            Return _CashedWidth

        End Get
        Set(ByVal Value As Integer)
            ' A value equal to the cached width returns without moving Point1 or writing the
            ' property.
            If Value = _CashedWidth Then
                Exit Property
            End If

            ' Point1 is placed Value units to the right of the position. Example: the position at
            ' X 500 with Value 3000 puts Point1 at X 3500.
            Point1.RelativeX(1) = Position.RelativeX(1) + Value

            'required
            Dim WidthDefinition As VeltaNoPropertyDefinition = [Class]("Width", True)
            If WidthDefinition IsNot Nothing Then
                Call WidthDefinition.SetValue(Me, Value.ToString)
            End If

            ' Clearing the flag makes the next read remeasure from the moved point.
            _WidthCashed = False

        End Set
    End Property

    Public Overrides Property Angle(Optional ByVal ChildConnectionPoint As VeltaNoConnectionPoint = Nothing) As Integer
        Get
            ' A cached value above 360 means the angle has not been computed yet. The angle comes
            ' from GetAngleBetweenLines using the reference point (2000, 0) and the positions of
            ' Position and Point1 in this block's context.
            If _CashedAngle > 360 Then
                _CashedAngle = CInt(VeltaNoGraphicalObject.GetAngleBetweenLines(New Point(2000, 0), Position(Me), Point1(Me)))
            End If

            Return _CashedAngle
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' The base reset runs first. When it reports that the object was already reset in this pass,
    ''' these caches are left alone; otherwise Point1 and the width are dropped so they are read
    ''' again.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean

        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then
            'The object has already been cashed and should not be cashed twice, so return
            Return False
        End If

        _CashedPoint1 = Nothing
        _WidthCashed = False

        Return True
    End Function

    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)

        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)

        ' A change to the "Width" definition invalidates both the width cache and the graphical
        ' caches, so the next draw uses the new width.
        Select Case ReferencePropertyDefinition.Name
            Case "Width"
                _WidthCashed = False
                Call ResetGraphicalCashes(False)
        End Select

    End Sub

    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)
        MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)

        If Me.Printable = False Then
            If VeltaNoGlobalStuff.DrawForPrint = True Then
                Exit Sub
            End If
        End If

    End Sub

    Public Overrides Sub DrawFromInstance(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal Layer As VeltaNoLayoutBlock.Layers, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As Drawing.Point = Nothing, Optional ByVal DrawClearance As Boolean = False, Optional ByVal DrawBackGround As Boolean = True, Optional ByVal DrawDimensions As Boolean = False)


        ' While the block is still in creation, nothing is drawn from the instance.
        If InCreation = False Then
            MyBase.DrawFromInstance(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, Layer, DrawingAreaOffSet, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet, DrawClearance, DrawBackGround, DrawDimensions)
        End If

    End Sub

    ''' <summary>
    ''' Draws the current layout block from an Instance
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub DrawSelectedFromInstance(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal Layer As Layers, ByVal ForActiveView As Boolean, Optional ByVal MouseDelta As System.Drawing.Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing, Optional ByVal DrawClearance As Boolean = False, Optional ByVal ReDrawSubObjects As Boolean = True)

        Call MyBase.DrawSelectedFromInstance(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, Layer, ForActiveView, MouseDelta, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet, DrawClearance, ReDrawSubObjects)

        ' Point1 is drawn as selected only on the main view layer, using a copy of the context
        ' with Point1 added to the chain.
        If CurrentLayer Is MainViewLayer Then
            Dim TmpContext As VeltaNoDictionary
            TmpContext = New VeltaNoDictionary(Context)
            TmpContext.Add(Point1)
            Call Point1.DrawSelected(TmpContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, MouseDelta, DrawParentGrouping, True, True, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        End If
    End Sub

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)

        Call MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)

        ' Only property changes matter here. A change to "Width" is pushed into the geometry
        ' through the Width setter, which moves Point1.
        Dim ModifiedProperty As VeltaNoProperty = TryCast(ValueHolder, VeltaNoProperty)
        If ModifiedProperty Is Nothing Then
            'This event has been raised by a child object
            Exit Sub
        End If
        If ModifiedProperty.Name = "Width" Then
            Me.Width = CInt(ModifiedProperty.GetValue(Me))
        End If

    End Sub


    ''' <summary>
    ''' After the base handling, the width measured from the two points is written as text into the
    ''' "Width" property.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectChildrenChanged()
        Call MyBase.RaiseEvent_ObjectChildrenChanged()

        'Forces a refersh of the woith of the layout block
        Call [Class]("Width", True).SetValue(Me, Width.ToString)
    End Sub

End Class
