' Represents a point where wires, blocks, OPRs and cable indicators meet in a drawing, and answers
' what is connected there. Points that share a position are found through
' TopLevelParentGraphicalObject.ConnectionPointPositionList, keyed by Index of the top-level
' object. The recursive GetGrouped… and GetConnected… searches start at a point, cross its parent
' connection to the other end, and then visit every point listed at the same position. A shared
' visited set keeps each search from looping. Drawing resources and property-backed values are
' built lazily and cached. ResetCashedValues, ResetGraphicalCashes, the link-cache overrides and
' UpdateCashedProperty clear those caches. The point can also be tied to a connection port through
' a "Represents" link, which MapWithConnectionPort can create automatically.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

''' <summary>
''' A construction point that adds connectivity queries, connection-port linking and its own marker
''' and dot drawing. Most state here is a cache that is rebuilt on the next read after one of the
''' reset methods clears it.
''' </summary>
Public Class VeltaNoConnectionPoint
  Inherits VeltaNoConstructionPoint

#Region "VSTOOLS"
  ''' <summary>
  ''' Blank-creation path: only the flag is forwarded, so no texts are created, no work block is
  ''' remapped and no child-added event is raised, unlike the full constructor below.
  ''' </summary>
  Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
    MyBase.New(BlankCreationFlag)
  End Sub
#End Region

#Region "CreationStuff"
  ''' <summary>
  ''' Order matters: the base object exists first, then texts, then the parent work block is
  ''' remapped, and last the parent and the top-level graphic are told about the new point.
  ''' </summary>
  Public Sub New(
                 ByVal Parent As VeltaNoObject,
                 Optional ByVal X As Integer = 0,
                 Optional ByVal Y As Integer = 0,
                 Optional ByVal IsSystem As Boolean = False,
                 Optional ByVal [ReadOnly] As Boolean = False,
                 Optional ByVal FromDerivedClass As Boolean = False,
                 Optional ByVal CreateTextsFromTemplates As Boolean = True)
    MyBase.New(Parent, "Connection Point", X, Y, IsSystem, [ReadOnly], True)
    ' CreateTextObjectsFromTemplates is overridden further down to do nothing when
    ' ParentConnectionObject is set, so a point on a connection gets no template texts even when
    ' this flag is True.
    If CreateTextsFromTemplates = True Then
      CreateTextObjectsFromTemplates()
    End If
    ' Passing True clears the parent work block's caches before its represented work object remaps
    ' against it. Without a parent work block the call returns at once.
    MapWithParentWorkBlock(True)
    ' Callers that set FromDerivedClass skip the event and the connection update here.
    If FromDerivedClass = False Then
      Parent.RaiseEvent_ObjectChildAdded(Me)
      TopLevelParentGraphicalObject.UpdateConnections()
    End If
  End Sub
#End Region

#Region "Static items"
  ''' <summary>
  ''' Holds the first BackColor requested after a reset. Later calls with another colour get the
  ''' cached one: a first call with White and a second with Black both return White until a reset
  ''' clears the field.
  ''' </summary>
  Private _CashedBackGroundColor As Color
  Private ReadOnly Property BackGroundColor(ByVal BackColor As Color) As Color
    Get
      ' A Color field set to Nothing is the default Color, whose IsEmpty is True, so a cleared
      ' cache takes the next colour passed in.
      If _CashedBackGroundColor.IsEmpty = True Then
        _CashedBackGroundColor = BackColor
      End If
      Return _CashedBackGroundColor
    End Get
  End Property
  '~~~
  Private _CashedBackGroundBrush As SolidBrush
  ''' <summary>
  ''' Built from BackGroundColor, so the brush keeps the colour of the first request after a reset.
  ''' Draw fills the inner circle with it, which blanks the centre of the marker.
  ''' </summary>
  Private ReadOnly Property BackGroundBrush(ByVal BackColor As Color) As SolidBrush
    Get
      If _CashedBackGroundBrush Is Nothing Then
        _CashedBackGroundBrush = New SolidBrush(BackGroundColor(BackColor))
      End If
      Return _CashedBackGroundBrush
    End Get
  End Property
  '~~~
  Private _CashedLinePen As Pen
  ''' <summary>
  ''' The BackColor argument is not used: the pen is red and 1 unit wide. Draw uses its Brush to
  ''' fill the outer disc and the pen itself to stroke the cross.
  ''' </summary>
  Private ReadOnly Property LinePen(ByVal BackColor As Color) As Pen
    Get
      If _CashedLinePen Is Nothing Then
        _CashedLinePen = New Pen(Color.Red, 1)
      End If
      Return _CashedLinePen
    End Get
  End Property
  '~~~
  Private _CashedCirclePen As Pen
  ''' <summary>
  ''' The BackColor argument is not used. This dark grey pen outlines the outer circle of the
  ''' marker.
  ''' </summary>
  Private ReadOnly Property CirclePen(ByVal BackColor As Color) As Pen
    Get
      If _CashedCirclePen Is Nothing Then
        _CashedCirclePen = New Pen(Color.FromArgb(255, 78, 78, 78), 1)
      End If
      Return _CashedCirclePen
    End Get
  End Property
  '~~~
  Private Shared _CashedFirstBackGroundCirclePath As GraphicsPath
  ''' <summary>
  ''' Outer disc of the marker: a 100-unit circle centred on (0,0). Both reset methods dispose it,
  ''' and the next read by any point builds it again.
  ''' </summary>
  Public Shared ReadOnly Property FirstBackGroundCirclePath As GraphicsPath
    Get
      If _CashedFirstBackGroundCirclePath Is Nothing Then
        _CashedFirstBackGroundCirclePath = New GraphicsPath
        Dim rec As Rectangle
        rec = New Rectangle
        rec.X = -50
        rec.Y = rec.X
        rec.Width = 100
        rec.Height = rec.Width
        _CashedFirstBackGroundCirclePath.AddEllipse(rec)
      End If
      Return _CashedFirstBackGroundCirclePath
    End Get
  End Property
  '~~~
  Private Shared _CashedSecondBackGroundCirclePath As GraphicsPath
  ''' <summary>
  ''' Inner disc, 80 units across and centred on (0,0). When it is painted over the 100-unit outer
  ''' disc, a 10-unit red ring remains, since the radii are 50 and 40.
  ''' </summary>
  Public Shared ReadOnly Property SecondBackGroundCirclePath As GraphicsPath
    Get
      If _CashedSecondBackGroundCirclePath Is Nothing Then
        _CashedSecondBackGroundCirclePath = New GraphicsPath
        Dim rec As Rectangle
        rec = New Rectangle
        rec.X = -40
        rec.Y = rec.X
        rec.Width = 80
        rec.Height = rec.Width
        _CashedSecondBackGroundCirclePath.AddEllipse(rec)
      End If
      Return _CashedSecondBackGroundCirclePath
    End Get
  End Property
  '~~~
  Private Shared _CashedCrossPath As GraphicsPath
  ''' <summary>
  ''' Shared cross template: a horizontal and a vertical 60-unit segment through (0,0). Unlike the
  ''' outer circle, neither reset method disposes it.
  ''' </summary>
  Private Shared ReadOnly Property CrossPath As GraphicsPath
    Get
      If _CashedCrossPath Is Nothing Then
        _CashedCrossPath = New GraphicsPath
        'Line
        Dim P1 As Point = New Point(-30, 0)
        Dim P2 As Point = New Point(30, 0)
        _CashedCrossPath.AddLine(P1, P2)
        ' Starts a new figure so the vertical segment is not joined to the end of the horizontal
        ' one when the path is stroked.
        _CashedCrossPath.StartFigure()
        'Perpendicular line
        Dim P3 As Point = New Point(0, -30)
        Dim P4 As Point = New Point(0, 30)
        _CashedCrossPath.AddLine(P3, P4)
      End If
      Return _CashedCrossPath
    End Get
  End Property
  '~~~
  Private _ConnectionDotCashed As Boolean = False
  Private _CashedConnectionDot As GraphicsPath
  Private _CashedConnectionDotBrush As SolidBrush
  ''' <summary>
  ''' The dot is built only when the parent is a VeltaNoConnection. For any other parent the flag
  ''' stays False, the lookup repeats on each call, and Nothing is returned unless a dot was built
  ''' earlier.
  ''' </summary>
  Private ReadOnly Property ConnectionDot As GraphicsPath
    Get
      If _ConnectionDotCashed = False Then
        Dim _Connection As VeltaNoConnection = (TryCast(Parent, VeltaNoConnection))
        If _Connection IsNot Nothing Then
          ' The old path and brush are disposed before the new ones replace them. The reset
          ' methods null the path but leave the brush, which is released here.
          If _CashedConnectionDot IsNot Nothing Then _CashedConnectionDot.Dispose()
          If _CashedConnectionDotBrush IsNot Nothing Then _CashedConnectionDotBrush.Dispose()
          ' The colour is copied when the dot is built. A later change to the connection pen shows
          ' only after a reset clears _ConnectionDotCashed.
          _CashedConnectionDotBrush = New SolidBrush(_Connection.ConnectionPen.Color)
          _CashedConnectionDot = New GraphicsPath
          Dim rec As Rectangle
          rec = New Rectangle
          ' The division gives a fractional value that is stored in an Integer. A size of 25 gives
          ' 12.5, which rounds to the even 12, so the ellipse spans -12 to 13.
          Dim radius As Integer = _Connection.ConnectionDotSize / 2
          rec.X = -radius
          rec.Y = -radius
          rec.Width = _Connection.ConnectionDotSize
          rec.Height = _Connection.ConnectionDotSize
          _CashedConnectionDot.AddEllipse(rec)
          _ConnectionDotCashed = True
        End If
      End If
      Return _CashedConnectionDot
    End Get
  End Property
  '~~~
  Private _OPRInsertionCircleRadius As Integer = 250
  Private _OPRInsertionCircleCashed As Boolean = False
  Private _CashedOPRInsertionCircle As GraphicsPath
  ''' <summary>
  ''' Built once per point and centred on (0,0). Both reset methods dispose it and clear the flag.
  ''' </summary>
  Private ReadOnly Property OPRInsertionCircle As GraphicsPath
    Get
      If _OPRInsertionCircleCashed = False Then
        Dim rec As Rectangle
        rec = New Rectangle
        rec.X = -_OPRInsertionCircleRadius
        rec.Y = rec.X
        rec.Width = 2 * _OPRInsertionCircleRadius
        rec.Height = rec.Width
        _CashedOPRInsertionCircle = New GraphicsPath
        _CashedOPRInsertionCircle.AddEllipse(rec)
        _OPRInsertionCircleCashed = True
      End If
      Return _CashedOPRInsertionCircle
    End Get
  End Property
  '~~~
  Private ReadOnly Property ConnectionDotBrush As SolidBrush
    Get
      Return _CashedConnectionDotBrush
    End Get
  End Property
#End Region

#Region "PropertiesToMap"
  Private _PropertiesToMapCashed As Boolean = False
  Private _CashedPropertiesToMap As List(Of IVeltaNoValueHolder)
  ''' <summary>
  ''' Reads the class setting "Properties to map", splits it on ";" and keeps each name that [Class]
  ''' resolves to a property definition. For "Width;Height" the result holds both definitions if the
  ''' class has them. Names are not trimmed, so " Height" is looked up with its leading space. A
  ''' missing or blank setting gives an empty list, which is also cached until ResetCashedValues.
  ''' </summary>
  Public ReadOnly Property PropertiesToMap As List(Of IVeltaNoValueHolder)
    Get
      If _PropertiesToMapCashed = False Then
        _CashedPropertiesToMap = New List(Of IVeltaNoValueHolder)
        Dim PropertiesToMapSetting As VeltaNoSetting = [Class].GetSettingByName("Properties to map")
        If PropertiesToMapSetting IsNot Nothing Then
          Dim PropertiesToMapSettingValue As String = PropertiesToMapSetting(True)
          If PropertiesToMapSettingValue.Trim <> "" Then
            Dim _Properties As String() = PropertiesToMapSettingValue.Split(";"c)
            For Each Prop As String In _Properties
              Dim PropertyDef As VeltaNoPropertyDefinition = [Class](Prop)
              If PropertyDef IsNot Nothing Then
                ' DirectCast requires the definition to implement IVeltaNoValueHolder; a
                ' definition that does not would raise InvalidCastException here.
                _CashedPropertiesToMap.Add(DirectCast(PropertyDef, IVeltaNoValueHolder))
              End If
            Next
          End If
        End If
        _PropertiesToMapCashed = True
      End If
      Return _CashedPropertiesToMap
    End Get
  End Property
#End Region

#Region "Represented Work Object"
  ''' <summary>
  ''' Only a found port is kept. When no "Represents" link exists the field stays Nothing and every
  ''' read queries the links again.
  ''' </summary>
  Private _RepresentedConnectionPort As VeltaNoConnectionPort
  Public Property RepresentedConnectionPort As VeltaNoConnectionPort
    Get
      If _RepresentedConnectionPort Is Nothing Then
        ' The first object on the outgoing "Represents" link is used, and TryCast turns a linked
        ' object of another type into Nothing.
        Dim _LinkedObjects As List(Of VeltaNoObject) = GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "Represents")
        If _LinkedObjects.Count > 0 Then
          _RepresentedConnectionPort = TryCast(_LinkedObjects(0), VeltaNoConnectionPort)
        End If
      End If
      Return _RepresentedConnectionPort
    End Get
    Set(value As VeltaNoConnectionPort)
      ' Select Case True runs the first case whose test is True. A Nothing value for a point with
      ' no port matches the first case, so the deletion case only runs when a port is linked.
      Select Case True
        Case value Is RepresentedConnectionPort
          'Nothing to do
        Case value Is Nothing
          ' Every link between this point and the current port is deleted.
          Dim Links As VeltaNoDictionary = GetLinksWithObject(RepresentedConnectionPort)
          For Each Link As VeltaNoRelationalLink In Links.List
            Link.DeleteObject()
          Next
        Case Else
          ' A port is given, so LinkWithConnectionPort links directly and opens no explorer.
          LinkWithConnectionPort(Nothing, value)
      End Select
    End Set
  End Property
#End Region

#Region "Associated ConnectionPointGroup"
  Private _AssociatedConnectionPointGroupCashed As Boolean = False
  Private _CashedAssociatedConnectionPointGroup As VeltaNoConnectionPointGroup
  ''' <summary>
  ''' The first object on the outgoing "GroupedIn" link that is a connection point group. A Nothing
  ''' result is cached too. AddToLinkCash, RemoveFromLinkCash and ResetCashedValues clear the flag.
  ''' </summary>
  Public ReadOnly Property AssociatedConnectionPointGroup As VeltaNoConnectionPointGroup
    Get
      If _AssociatedConnectionPointGroupCashed = False Then
        Dim _LinkedObjects As List(Of VeltaNoObject) = GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "GroupedIn")
        If _LinkedObjects.Count > 0 Then
          _CashedAssociatedConnectionPointGroup = TryCast(_LinkedObjects(0), VeltaNoConnectionPointGroup)
        End If
        _AssociatedConnectionPointGroupCashed = True
      End If
      Return _CashedAssociatedConnectionPointGroup
    End Get
  End Property
#End Region

#Region "Parent stuff"
  Private _CashedParentWorkBlock As VeltaNoWorkBlock
  ''' <summary>
  ''' Climbs from this point until some object's direct parent is a work block. Each step moves to
  ''' ParentWorkObject and stops at the root object or when there is no further work object. A found
  ''' block is cached. When none is found the walk repeats on every read, because Nothing is not
  ''' distinguishable from "not yet computed".
  ''' </summary>
  Public Overridable ReadOnly Property ParentWorkBlock As VeltaNoWorkBlock
    Get
      If _CashedParentWorkBlock Is Nothing Then
        Dim CurrentParent As VeltaNoWorkObject = Me
        Dim _ParentWorkBlock As VeltaNoWorkBlock
        Do While CurrentParent IsNot Nothing
          ' Parent(False) is tested on the current object before climbing, so a point placed
          ' directly inside a work block resolves in the first pass.
          _ParentWorkBlock = TryCast(CurrentParent.Parent(False), VeltaNoWorkBlock)
          Select Case True
            Case _ParentWorkBlock IsNot Nothing
              _CashedParentWorkBlock = _ParentWorkBlock
              Exit Do
            Case CurrentParent.ParentWorkObject IsNot Nothing
              CurrentParent = CurrentParent.ParentWorkObject
              ' The root object is reached but its parent is never tested, so a block above the
              ' root is not found.
              If CurrentParent.IsRootObject = True Then
                Exit Do
              End If
            Case Else
              Exit Do
          End Select
        Loop
      End If
      Return _CashedParentWorkBlock
    End Get
  End Property
  '~~~
  Public ReadOnly Property ParentGraphicalLug As VeltaNoGraphicalLug
    Get
      ' Casting to VeltaNoObject makes the call bind to Parent as declared on VeltaNoObject. The
      ' result is Nothing when the parent is not a graphical lug. The parent accessors below work
      ' the same way for their own types.
      Return TryCast(CType(Me, VeltaNoObject).Parent, VeltaNoGraphicalLug)
    End Get
  End Property
  '~~~
  Public ReadOnly Property ParentConnectionPointCarrier As IVeltaNoConnectionPointCarrier
    Get
      Return TryCast(CType(Me, VeltaNoObject).Parent, IVeltaNoConnectionPointCarrier)
    End Get
  End Property
  '~~~
  Public ReadOnly Property ParentConnectionPointBlock As VeltaNoConnectionPointBlock
    Get
      Return TryCast(CType(Me, VeltaNoObject).Parent, VeltaNoConnectionPointBlock)
    End Get
  End Property
#End Region

#Region "OPR"
  ''' <summary>
  ''' Read and written through the class property "Type" rather than a field, so the value always
  ''' reflects the stored property.
  ''' </summary>
  Public Property Type As String
    Get
      Return [Class]("Type").GetValue(Me)
    End Get
    Set(value As String)
      [Class]("Type").SetValue(Me, value, True)
    End Set
  End Property
  'Distinct parent OPR
  Public ReadOnly Property ParentOPR As VeltaNoOPR
    Get
      Return TryCast(DirectCast(Me, VeltaNoObject).Parent, VeltaNoOPR)
    End Get
  End Property
  '~~~
  Public ReadOnly Property ParentHarnessBlock As VeltaNoHarnessBlock
    Get
      Return TryCast(CType(Me, VeltaNoObject).Parent, VeltaNoHarnessBlock)
    End Get
  End Property
#End Region

#Region "AssociatedOrientedConnection"
  ''' <summary>
  ''' Cached together with the flag below, including a Nothing result. Both reset methods clear the
  ''' flag.
  ''' </summary>
  Private _CashedOrientedConnection As VeltaNoOrientedConnection
  Private _OrientedConnectionCashed As Boolean = False
  Public ReadOnly Property OrientedConnection As VeltaNoOrientedConnection
    Get
      If _OrientedConnectionCashed = False Then
        ' Cleared first because an empty link list skips the loop, which would otherwise leave the
        ' value from an earlier computation in place.
        _CashedOrientedConnection = Nothing
        ' The loop overwrites the field on each pass and stops at the first oriented connection
        ' among the linked objects.
        For Each _LinkedObject As VeltaNoObject In LinkedObjects().List
          _CashedOrientedConnection = TryCast(_LinkedObject, VeltaNoOrientedConnection)
          If _CashedOrientedConnection IsNot Nothing Then
            Exit For
          End If
        Next
        _OrientedConnectionCashed = True
      End If
      Return _CashedOrientedConnection
    End Get
  End Property
#End Region

#Region "Associated Net"
  ''' <summary>
  ''' Not cached: each read scans the points at this position in list order, this point included. It
  ''' returns the AssociatedEquipotential of the first point that has one through its parent
  ''' connection object, or Nothing when no point at this position is listed.
  ''' </summary>
  Public ReadOnly Property AssociatedNet As VeltaNoEquipotential
    Get
      Dim Result As VeltaNoEquipotential = Nothing
      If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Index(TopLevelParentGraphicalObject)) = False Then
        Return Nothing
      End If
      Dim CpPos As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(Index(TopLevelParentGraphicalObject))
      For Each CnPt As VeltaNoConnectionPoint In CpPos.List
        If CnPt.ParentConnectionObject IsNot Nothing Then
          If CnPt.ParentConnectionObject.AssociatedEquipotential IsNot Nothing Then
            Result = CnPt.ParentConnectionObject.AssociatedEquipotential
            Exit For
          End If
        End If
      Next
      Return Result
    End Get
  End Property
#End Region

#Region "AllowAutoconnect"
  ''' <summary>
  ''' The Boolean is valid only while the definition field below is non-Nothing. The definition
  ''' field serves as the "loaded" flag.
  ''' </summary>
  Private _CashedAllowAutoconnect As Boolean
  Private _CashedAllowAutoconnectPropertyDefinition As VeltaNoPropertyDefinition = Nothing
  Public Property AllowAutoconnect As Boolean
    Get
      ' The class must define "Allow autoconnect". Only a stored value equal to cstVeltaNoTRUE is
      ' True, and an empty value is False. The setter clears the definition so the next read
      ' fetches the stored value again.
      If _CashedAllowAutoconnectPropertyDefinition Is Nothing Then
        _CashedAllowAutoconnectPropertyDefinition = [Class]("Allow autoconnect")
        Dim AllowAutoconnectValue As String = _CashedAllowAutoconnectPropertyDefinition.GetValue(Me)
        If AllowAutoconnectValue = cstVeltaNoTRUE Then
          _CashedAllowAutoconnect = True
        Else
          _CashedAllowAutoconnect = False
        End If
      End If
      Return _CashedAllowAutoconnect
    End Get
    Set(value As Boolean)
      ' Writes the constant strings, so a later read sees exactly cstVeltaNoTRUE or
      ' cstVeltaNoFALSE.
      Select Case value
        Case True
          [Class]("Allow autoconnect").SetValue(Me, cstVeltaNoTRUE, True)
        Case Else
          [Class]("Allow autoconnect").SetValue(Me, cstVeltaNoFALSE, True)
      End Select
      _CashedAllowAutoconnectPropertyDefinition = Nothing
    End Set
  End Property
#End Region

#Region "DefaultLabel"
  ''' <summary>
  ''' Starts as an empty string, and the setter compares against it.
  ''' </summary>
  Private _CashedDefaultLabel As String = ""
  Private _CashedDefaultLabelPropertyDefinition As VeltaNoPropertyDefinition = Nothing
  ''' <summary>
  ''' The definition field acts as the "loaded" flag. It is cleared by the setter, by
  ''' ResetCashedValues and by UpdateCashedProperty when that definition changes.
  ''' </summary>
  Public Property DefaultLabel As String
    Get
      If _CashedDefaultLabelPropertyDefinition Is Nothing Then
        _CashedDefaultLabelPropertyDefinition = [Class]("Default Label")
        _CashedDefaultLabel = _CashedDefaultLabelPropertyDefinition.GetValue(Me)
      End If
      Return _CashedDefaultLabel
    End Get
    Set(value As String)
      ' The comparison uses the cached text, not the stored value. Before the first read the cache
      ' is empty, so assigning "" then writes nothing.
      If value <> _CashedDefaultLabel Then
        [Class]("Default Label").SetValue(Me, value, True)
        _CashedDefaultLabelPropertyDefinition = Nothing
      End If
    End Set
  End Property
#End Region

#Region "IsConnectedToConnection"
  ''' <summary>
  ''' True when a point at this position belongs to a different parent and sits on a connection
  ''' object. Points that share this point's parent, this point included, are skipped, so a wire's
  ''' own two ends never count. Without a listed position the answer is False.
  ''' </summary>
  Public ReadOnly Property IsConnectedToConnection As Boolean
    Get
      If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Index(TopLevelParentGraphicalObject)) = False Then
        Return False
      End If
      Dim CpPos As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(Index(TopLevelParentGraphicalObject))
      For Each CnPt As VeltaNoConnectionPoint In CpPos.List
        If Not CnPt.Parent Is Me.Parent Then
          If CnPt.ParentConnectionObject IsNot Nothing Then
            Return True
          End If
        End If
      Next
      Return False
    End Get
  End Property
#End Region

#Region "AssociatedNumberingFormat"
  ''' <summary>
  ''' The definition field acts as the "loaded" flag, and the format below is valid only while it is
  ''' set.
  ''' </summary>
  Private _CashedAssociatedNumberingFormatPropertyDefinition As VeltaNoPropertyDefinition = Nothing
  Private _CashedAssociatedNumberingFormat As VeltaNoNumberingFormat
  Public Property AssociatedNumberingFormat As VeltaNoNumberingFormat
    Get
      If _CashedAssociatedNumberingFormatPropertyDefinition Is Nothing Then
        ' The lookup sits outside the Try. If the class lacks the property, the GetValue call
        ' inside the Try fails, the format becomes Nothing, and the Nothing definition makes the
        ' next read try again.
        _CashedAssociatedNumberingFormatPropertyDefinition = [Class]("Connected wire numbering format")
        Try
          ' The stored value is a hierarchical path that Session resolves to an object. A path
          ' that fails, or that resolves to another type, gives Nothing.
          _CashedAssociatedNumberingFormat = TryCast(Session.GetObjectByHierarchicalPath(_CashedAssociatedNumberingFormatPropertyDefinition.GetValue(Me)), VeltaNoNumberingFormat)
        Catch ex As Exception
          _CashedAssociatedNumberingFormat = Nothing
        End Try
      End If
      Return _CashedAssociatedNumberingFormat
    End Get
    Set(value As VeltaNoNumberingFormat)
      ' The format is stored as its hierarchical path string, so a Nothing value cannot be stored
      ' here. Both caches are then cleared, and the next read resolves the path again.
      [Class]("Connected wire numbering format").SetValue(Me, value.HierarchicalPathByString, True)
      _CashedAssociatedNumberingFormat = Nothing
      _CashedAssociatedNumberingFormatPropertyDefinition = Nothing
    End Set
  End Property
#End Region

#Region "TopMostConnectionPointCarrier"
  ''' <summary>
  ''' Climbs ParentConnectionPointCarrier links from this point's direct carrier to the outermost
  ''' one. For carrier A inside B inside C, the loop moves A→B→C and returns C. The result is
  ''' Nothing when the direct parent is not a carrier.
  ''' </summary>
  Public Overridable ReadOnly Property TopMostConnectionPointCarrier As IVeltaNoConnectionPointCarrier
    Get
      Dim Result As IVeltaNoConnectionPointCarrier
      Dim CurrentConnectionPointCarrier As IVeltaNoConnectionPointCarrier = ParentConnectionPointCarrier
      If CurrentConnectionPointCarrier Is Nothing Then
        Result = Nothing
      Else
        Do While True
          If CurrentConnectionPointCarrier.ParentConnectionPointCarrier IsNot Nothing Then
            CurrentConnectionPointCarrier = CurrentConnectionPointCarrier.ParentConnectionPointCarrier
          Else
            Result = CurrentConnectionPointCarrier
            Exit Do
          End If
        Loop
      End If
      Return Result
    End Get
  End Property
#End Region

#Region "ConnectedWorkBlocksConnectionPoints"
  ''' <summary>
  ''' Collects the points at this position whose parent is a work block or a connection point block,
  ''' this point included when it qualifies. Any exception, such as a failed position lookup, yields
  ''' an empty dictionary instead.
  ''' </summary>
  Public ReadOnly Property ConnectedWorkBlocksConnectionPoints As VeltaNoDictionary
    Get
      Dim ConnectionPoints As VeltaNoDictionary = New VeltaNoDictionary
      Try
        Dim CpPos As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(Index(TopLevelParentGraphicalObject))
        For Each CnPnt As VeltaNoConnectionPoint In CpPos.List
          If CnPnt.ParentWorkBlock IsNot Nothing OrElse CnPnt.ParentConnectionPointBlock IsNot Nothing Then
            ConnectionPoints.Add(CnPnt)
          End If
        Next
      Catch ex As Exception
        ConnectionPoints = New VeltaNoDictionary
      End Try
      Return ConnectionPoints
    End Get
  End Property
#End Region

#Region "GraphicalTerminalJunction"
  Public ReadOnly Property ParentGraphicalTerminalJunction As VeltaNoGraphicalTerminalJunction
    Get
      Return TryCast(CType(Me, VeltaNoObject).Parent, VeltaNoGraphicalTerminalJunction)
    End Get
  End Property
#End Region

#Region "ImplementsConnectionPort"
  ''' <summary>
  ''' Valid only while the definition field below is non-Nothing, which serves as the "loaded" flag.
  ''' </summary>
  Private _CashedImplementsConnectionPort As Boolean
  Private _CashedImplementsConnectionPortPropertyDefinition As VeltaNoPropertyDefinition = Nothing
  Public Property ImplementsConnectionPort As Boolean
    Get
      If _CashedImplementsConnectionPortPropertyDefinition Is Nothing Then
        _CashedImplementsConnectionPortPropertyDefinition = [Class]("Implements connection port")
        ' A class without "Implements connection port" counts as True, so MapWithConnectionPort
        ' goes on to map such points. Otherwise only a stored value equal to cstVeltaNoTRUE is
        ' True.
        Select Case True
          Case _CashedImplementsConnectionPortPropertyDefinition Is Nothing
            _CashedImplementsConnectionPort = True
          Case _CashedImplementsConnectionPortPropertyDefinition.GetValue(Me) = cstVeltaNoTRUE
            _CashedImplementsConnectionPort = True
          Case Else
            _CashedImplementsConnectionPort = False
        End Select
      End If
      Return _CashedImplementsConnectionPort
    End Get
    Set(value As Boolean)
      ' Without the definition nothing is written and the getter keeps returning True. With it,
      ' the constant string is stored, and clearing the field afterwards makes the next read fetch
      ' the value again.
      _CashedImplementsConnectionPortPropertyDefinition = [Class]("Implements connection port")
      If _CashedImplementsConnectionPortPropertyDefinition IsNot Nothing Then
        Select Case value
          Case True
            _CashedImplementsConnectionPortPropertyDefinition.SetValue(Me, cstVeltaNoTRUE, True)
          Case Else
            _CashedImplementsConnectionPortPropertyDefinition.SetValue(Me, cstVeltaNoFALSE, True)
        End Select
      End If
      _CashedImplementsConnectionPortPropertyDefinition = Nothing
    End Set
  End Property
#End Region

#Region "LinkedPortObjectID"
  ''' <summary>
  ''' Holds the stored ID once loaded. It keeps its old text while the definition field is Nothing.
  ''' </summary>
  Private _CashedLinkedPortObjectID As String = ""
  Private _CashedLinkedPortObjectIDPropertyDefinition As VeltaNoPropertyDefinition = Nothing
  Public Property LinkedPortObjectID As String
    Get
      If _CashedLinkedPortObjectIDPropertyDefinition Is Nothing Then
        _CashedLinkedPortObjectIDPropertyDefinition = [Class]("Linked Port ObjectID")
        ' Without the definition the getter returns "" and caches nothing, so each read looks it
        ' up again.
        If _CashedLinkedPortObjectIDPropertyDefinition Is Nothing Then
          Return ""
        Else
          _CashedLinkedPortObjectID = _CashedLinkedPortObjectIDPropertyDefinition.GetValue(Me)
        End If
      End If
      Return _CashedLinkedPortObjectID
    End Get
    Set(value As String)
      'Check new value
      If value = LinkedPortObjectID Then
        Return
      End If
      'Try to update value
      _CashedLinkedPortObjectIDPropertyDefinition = [Class]("Linked Port ObjectID")
      If _CashedLinkedPortObjectIDPropertyDefinition Is Nothing Then
        Return
      Else
        _CashedLinkedPortObjectIDPropertyDefinition.SetValue(Me, value, True)
        'Reset Cash
        _CashedLinkedPortObjectIDPropertyDefinition = Nothing
      End If
    End Set
  End Property
#End Region

#Region "Hit Detection"
  ''' <summary>
  ''' Texts are tested first, then the point's own marker through the base hit test. The marker is
  ''' tested only while nothing has been intercepted and the display rules of the parent type allow
  ''' it. The result is the intercepted element or Nothing.
  ''' </summary>
  Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, AbsoluteMousePosition As Point, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, SelectedObjects As VeltaNoSelectedUIItemList, Optional ConsiderScale As Boolean = True, Optional SurfaceTest As Boolean = False, Optional SourceScale As Single = 1, Optional ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement
    'interception via text: requires context
    Dim InterceptedGraphicalElement As VeltaNoGraphicalElement = Nothing
    For Each GraphicalChildObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
      Dim _GraphicalChildObject As VeltaNoTextObject = TryCast(GraphicalChildObject, VeltaNoTextObject)
      If _GraphicalChildObject IsNot Nothing Then
        ' Each text gets its own copy of the context with itself appended. The caller's ByRef
        ' Context is replaced only when that text is actually taken.
        Dim NewCtx As New VeltaNoDictionary(Context)
        NewCtx.Add(_GraphicalChildObject)
        Dim Intercepted = _GraphicalChildObject.HitTest(NewCtx, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
        If Intercepted IsNot Nothing Then
          ' A text that is hit but not sub-selectable still stops the text loop.
          ' InterceptedGraphicalElement stays Nothing, so the marker test below still runs.
          If _GraphicalChildObject.SubSelectable = True Then
            'Does not happen... as per 2014 2 June
            Context = NewCtx
            InterceptedGraphicalElement = _GraphicalChildObject
          End If
          Exit For
        End If
      End If
    Next
    'interception via connection point display radius: does not depend on context
    Select Case True
      ' On a connection, the marker is hit-testable when the session shows connection points, or
      ' when the parent connection is among the selected objects.
      Case ParentConnectionObject IsNot Nothing
        If InterceptedGraphicalElement Is Nothing Then
          If Session.ConnectionPointsDisplay = True OrElse (SelectedObjects IsNot Nothing AndAlso SelectedObjects.ContainsVeltaNoObject(Parent)) Then
            InterceptedGraphicalElement = MyBase.HitTest(Context, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
          End If
        End If
      ' On a cable indicator, the point at list index 1 is never hit through its marker. Other
      ' indices, and -1 when the point is not in the list, follow the same display-or-selected
      ' rule as connections.
      Case ParentCableIndicator IsNot Nothing
        'that kept the point selectable when in Harness mode
        If ParentCableIndicator.ConnectionPoints.List.IndexOf(Me) = 1 Then
          'Wire end: does not accept display connection point on (because there is no cable routing usually)
        Else
          If InterceptedGraphicalElement Is Nothing Then
            If Session.ConnectionPointsDisplay = True OrElse (SelectedObjects IsNot Nothing AndAlso SelectedObjects.ContainsVeltaNoObject(Parent)) Then
              InterceptedGraphicalElement = MyBase.HitTest(Context, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
            End If
          End If
        End If
      ' Any other parent is tested only while connection points are displayed; selection of the
      ' parent is not considered.
      Case Else
        If InterceptedGraphicalElement Is Nothing Then
          If Session.ConnectionPointsDisplay = True Then
            InterceptedGraphicalElement = MyBase.HitTest(Context, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
          End If
        End If
    End Select
    Return InterceptedGraphicalElement
  End Function
#End Region

#Region "Graphical change management"
  ''' <summary>
  ''' Re-init cash values that can have been modified following object change (moving, changing orientation, scale).
  ''' </summary>
  ''' <returns>True: cash reset was needed. False: no cash reset performed since values were already empty.</returns>
  Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
    ' The base result decides: when the base reports nothing to reset, the local caches are left
    ' alone and False is passed on.
    If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then
      Return False
    Else

      ' Nothing gives the default Color, whose IsEmpty is True, so BackGroundColor takes the next
      ' BackColor it is given.
      _CashedBackGroundColor = Nothing

      If _CashedBackGroundBrush IsNot Nothing Then
        _CashedBackGroundBrush.Dispose()
        _CashedBackGroundBrush = Nothing
      End If

      If _CashedLinePen IsNot Nothing Then
        _CashedLinePen.Dispose()
        _CashedLinePen = Nothing
      End If

      If _CashedCirclePen IsNot Nothing Then
        _CashedCirclePen.Dispose()
        _CashedCirclePen = Nothing
      End If

      ' The outer-circle template is shared by all points. After this dispose, the next read of
      ' FirstBackGroundCirclePath by any point builds it again. The inner circle and cross
      ' templates are left as they are.
      If _CashedFirstBackGroundCirclePath IsNot Nothing Then
        _CashedFirstBackGroundCirclePath.Dispose()
        _CashedFirstBackGroundCirclePath = Nothing
      End If

      ' Clearing the flag makes ConnectionDot rebuild. The brush is left here and disposed by
      ' ConnectionDot when it rebuilds.
      _ConnectionDotCashed = False
      If _CashedConnectionDot IsNot Nothing Then
        _CashedConnectionDot.Dispose()
        _CashedConnectionDot = Nothing
      End If

      ' These clear the link- and setting-based lookups so the next read queries the class
      ' settings and relational links again.
      _PropertiesToMapCashed = False
      _AssociatedConnectionPointGroupCashed = False
      ' Nothing here means the next RepresentedConnectionPort read looks up the "Represents" link
      ' again.
      _RepresentedConnectionPort = Nothing

      If _CashedOPRInsertionCircle IsNot Nothing Then
        _CashedOPRInsertionCircle.Dispose()
        _CashedOPRInsertionCircle = Nothing
      End If
      _OPRInsertionCircleCashed = False
      _OrientedConnectionCashed = False

      ' Each property-backed value reloads from its class definition on the next read once its
      ' definition field is Nothing.
      _CashedAllowAutoconnectPropertyDefinition = Nothing

      _CashedDefaultLabelPropertyDefinition = Nothing

      _CashedAssociatedNumberingFormatPropertyDefinition = Nothing
      ' The parent work block is cleared here only; ResetGraphicalCashes leaves it in place.
      _CashedParentWorkBlock = Nothing

      _CashedImplementsConnectionPortPropertyDefinition = Nothing

      _CashedLinkedPortObjectIDPropertyDefinition = Nothing

      Return True
    End If
  End Function
  ''' <summary>
  ''' Re-init cash values that can have been modified following object change (moving, changing orientation, scale).
  ''' </summary>
  ''' <returns>True: cash reset was needed. False: no cash reset performed since values were already empty.</returns>
  Public Overrides Function ResetGraphicalCashes(Optional SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
    ' A narrower reset than ResetCashedValues. It clears pens, brushes, paths, the dot, the
    ' highlight circle and the oriented-connection lookup, but keeps property-backed values, the
    ' port, the group and the parent work block.
    If MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) = False Then
      Return False
    Else

      _CashedBackGroundColor = Nothing

      If _CashedBackGroundBrush IsNot Nothing Then
        _CashedBackGroundBrush.Dispose()
        _CashedBackGroundBrush = Nothing
      End If

      If _CashedLinePen IsNot Nothing Then
        _CashedLinePen.Dispose()
        _CashedLinePen = Nothing
      End If

      If _CashedCirclePen IsNot Nothing Then
        _CashedCirclePen.Dispose()
        _CashedCirclePen = Nothing
      End If

      If _CashedFirstBackGroundCirclePath IsNot Nothing Then
        _CashedFirstBackGroundCirclePath.Dispose()
        _CashedFirstBackGroundCirclePath = Nothing
      End If

      _ConnectionDotCashed = False
      If _CashedConnectionDot IsNot Nothing Then
        _CashedConnectionDot.Dispose()
        _CashedConnectionDot = Nothing
      End If

      If _CashedOPRInsertionCircle IsNot Nothing Then
        _CashedOPRInsertionCircle.Dispose()
        _CashedOPRInsertionCircle = Nothing
      End If
      _OPRInsertionCircleCashed = False
      _OrientedConnectionCashed = False
      Return True
    End If
  End Function
#End Region

#Region "Link Management"
  ''' <summary>
  ''' A new link may be a "GroupedIn" link, so the group lookup is forced to run again. The port and
  ''' oriented-connection caches are not cleared here.
  ''' </summary>
  Public Overrides Sub AddToLinkCash(LinkToAdd As VeltaNoRelationalLink)
    MyBase.AddToLinkCash(LinkToAdd)
    _AssociatedConnectionPointGroupCashed = False
  End Sub
  '~~~
  Public Overrides Sub RemoveFromLinkCash(LinkToRemove As VeltaNoRelationalLink)
    ' Same reason as AddToLinkCash: a removed link may be the "GroupedIn" one.
    MyBase.RemoveFromLinkCash(LinkToRemove)
    _AssociatedConnectionPointGroupCashed = False
  End Sub
#End Region

#Region "Draw stuff"
  Public Overrides Sub Draw(Context As VeltaNoDictionary, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, ShowGrid As Boolean, BackColor As Color, Optional DrawingAreaOffSet As Point = Nothing, Optional ConsiderScale As Boolean = True, Optional ForThumbnail As Boolean = False, Optional ShowEmptyAttributeNames As Boolean = False, Optional SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
    ' The first entry of Context is taken as the element whose Scale() scales the margin offset
    ' for every path drawn below.
    Dim CurrentGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
    'Draw attributes
    For Each GraphicalChildObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
      Dim NewCtx As New VeltaNoDictionary(Context)
      NewCtx.Add(GraphicalChildObject)
      GraphicalChildObject.Draw(NewCtx, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
    Next

    ' The marker of a ring and a cross appears only while the session shows connection points.
    If VeltaNoGlobalStuff.Session.ConnectionPointsDisplay = False Then
      Return
    End If
    'Draw circles
    Dim CirclePath As GraphicsPath = CType(FirstBackGroundCirclePath.Clone, GraphicsPath)
    Dim ThisContextPosition As Point = GetContextPosition(Context)
    Dim ThisContextAngle As Integer = GetContextAngle(Context)
    Dim Horizontalscale As Single
    GetScaleFactors(Context, ZoomRatio, Horizontalscale, ConsiderScale)
    ' The drawing-area offset is divided by the zoom before the path transform. An offset of
    ' (200,100) at zoom 2 becomes (100,50).
    Dim X_In_Pixels As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
    Dim Y_In_Pixels As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
    Dim _DrawingAreaOffSet As Point = New Point(X_In_Pixels, Y_In_Pixels)
    Dim CirclePath2 As GraphicsPath = GetScaledAndTranslatedPath(CirclePath, Horizontalscale, ZoomRatio, ThisContextAngle, ThisContextPosition, _DrawingAreaOffSet)
    CirclePath2 = GetPathOffSetted(CirclePath2, ZoomRatio * CurrentGraphicalElement.Scale(), MarginOffSet)
    GraphicalDisplayGraphics.FillPath(LinePen(BackColor).Brush, CirclePath2)
    GraphicalDisplayGraphics.DrawPath(CirclePen(BackColor), CirclePath2)
    CirclePath2.Dispose()
    CirclePath.Dispose()
    CirclePath = CType(SecondBackGroundCirclePath.Clone, GraphicsPath)
    CirclePath2 = GetScaledAndTranslatedPath(CirclePath, Horizontalscale, ZoomRatio, ThisContextAngle, ThisContextPosition, _DrawingAreaOffSet)
    CirclePath2 = GetPathOffSetted(CirclePath2, ZoomRatio * CurrentGraphicalElement.Scale(), MarginOffSet)
    GraphicalDisplayGraphics.FillPath(BackGroundBrush(BackColor), CirclePath2)
    CirclePath2.Dispose()
    CirclePath.Dispose()
    'Draw Cross
    CirclePath = CType(CrossPath.Clone, GraphicsPath)
    CirclePath2 = GetScaledAndTranslatedPath(CirclePath, Horizontalscale, ZoomRatio, ThisContextAngle, ThisContextPosition, _DrawingAreaOffSet)
    CirclePath2 = GetPathOffSetted(CirclePath2, ZoomRatio * CurrentGraphicalElement.Scale(), MarginOffSet)
    GraphicalDisplayGraphics.DrawPath(LinePen(BackColor), CirclePath2)
    CirclePath2.Dispose()
    CirclePath.Dispose()
  End Sub
  '~~~~~~~
  Private Function GetConnections() As List(Of VeltaNoObject)
    Dim Result As New List(Of VeltaNoObject)
    For Each ConnectedConnection As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In GetConnectedConnections()
      Result.Add(ConnectedConnection.Value)
    Next
    Return Result
  End Function
  '~~~~~~~
  Public Function GetConnectedConnections(Optional ByVal ResetConnectionList As Boolean = False) As Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection)
    Try
      Dim Result As New Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection)
      If ResetConnectionList = True Then
        TopLevelParentGraphicalObject.ResetCashedValues(False)
      End If
      If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Index(TopLevelParentGraphicalElement)) = False Then
        Return Result
      End If
      Dim CpPos As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(Index(TopLevelParentGraphicalElement))
      For Each CnPnt As VeltaNoConnectionPoint In CpPos.List
        If Not CnPnt Is Me Then
          Dim _Connection As VeltaNoConnection = TryCast(CnPnt.Parent, VeltaNoConnection)
          If _Connection IsNot Nothing Then
            Result.Add(CnPnt, _Connection)
          End If
        End If
      Next
      Return Result
    Catch ex As Exception
      Return New Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection)
    End Try
  End Function
#End Region

#Region "Move"
  'see post moved in post move
  Public Overrides Sub Move(Context As VeltaNoDictionary, InputRelativeDelta As Point, ZoomRatio As Single, SnapStatus As GridSnapStatuses, Optional MovedObjects As VeltaNoDictionary = Nothing, Optional ParentMove As Boolean = False, Optional MustRaiserefresh As Boolean = True)
    Dim ConnectionPointsAtSamePosition As New VeltaNoDictionary
    If ParentConnectionObject IsNot Nothing Then
      If ParentConnectionObject.IsHarness Then
        ' The position list is built on demand when this point's key is missing, so the lookup on
        ' the next line finds it.
        If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Index(TopLevelParentGraphicalObject)) = False Then
          TopLevelParentGraphicalObject.ListConnectionPointsByPosition(TopLevelParentGraphicalObject.ListAllConnectionPoints)
        End If
        ConnectionPointsAtSamePosition = TopLevelParentGraphicalObject.ConnectionPointPositionList(Index(TopLevelParentGraphicalObject))
      End If
    End If
    MyBase.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)
    If ParentConnectionObject IsNot Nothing Then
      ' The parent connection is told its children changed, and after the block resets it clears
      ' caches on the elements connected to it.
      ParentConnectionObject.RaiseEvent_ObjectChildrenChanged()
    End If
    For Each ConnectionPointAtSamePosition As VeltaNoConnectionPoint In ConnectionPointsAtSamePosition.List
      If ConnectionPointAtSamePosition.ParentWorkBlock IsNot Nothing Then
        ConnectionPointAtSamePosition.ParentWorkBlock.ResetCashedValues(True)
      End If
    Next
    If ParentConnectionObject IsNot Nothing Then
      ParentConnectionObject.ResetCashOnConnectedElements()
    End If
  End Sub
  '~~~
  Public Sub MoveToPosition(RootGraphicalElement As VeltaNoGraphicalElement, NewPosition As Point)
    Dim ConPtCurPos As Point = ConnectionPointPosition(RootGraphicalElement)
    Dim DeltaX As Integer = NewPosition.X - ConPtCurPos.X
    Dim DeltaY As Integer = NewPosition.Y - ConPtCurPos.Y
    Dim DeltaPos As New Point(DeltaX, DeltaY)
    Move(RootGraphicalElement, DeltaPos, 1, GridSnapStatuses.SnapToMainGrid, Nothing, False, False)
  End Sub
#End Region

#Region "Multi Level positioning Drawing"
  ''' <summary>
  ''' Draws the junction mark for this point. With an oriented connection it erases a background
  ''' area and strokes each oriented path. Without one it fills the round dot. Horizontal scale
  ''' comes from the parent element, vertical scale from the grandparent graphical element, each
  ''' times the zoom.
  ''' </summary>
  Public Sub DrawDot(RootGraphicalElement As VeltaNoGraphicalElement, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, ShowGrid As Boolean, BackColor As Color, Optional DrawingAreaOffSet As Point = Nothing, Optional ConsiderScale As Boolean = True, Optional ByVal MarginOffSet As Point = Nothing)
    GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
    Dim ThisConnectionPointPosition As Point = ConnectionPointPosition(RootGraphicalElement,, ConsiderScale)
    Dim HScale As Single
    Dim VScale As Single
    If ParentGraphicalElement IsNot Nothing And ConsiderScale = True Then
      HScale = ParentGraphicalElement.GetCombinedScalesEx() * ZoomRatio
      VScale = ParentGraphicalObject.ParentGraphicalElement.GetCombinedScalesEx(True) * ZoomRatio
    Else
      HScale = ZoomRatio
      VScale = ZoomRatio
    End If
    ' Both offset components are divided by the vertical scale before the transform.
    Dim X_In_Pixels As Integer = CInt(DrawingAreaOffSet.X / VScale)
    Dim Y_In_Pixels As Integer = CInt(DrawingAreaOffSet.Y / VScale)
    GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
    Dim _DrawingAreaOffSet As Point = New Point(X_In_Pixels, Y_In_Pixels)
    If Me.OrientedConnection IsNot Nothing Then
      Const ZerOrientation As Integer = 0
      ' The shared erase template is cloned so the transform does not alter it. Filling it with
      ' BackColor clears what lies under the oriented mark.
      Dim ConnectionDotClone As GraphicsPath = CType(VeltaNoOrientedConnection.CenterErasePath.Clone, GraphicsPath)
      Dim CircleDotPath As GraphicsPath = StandardGetScaledAndTranslatedPath(ConnectionDotClone, HScale, VScale, ZerOrientation, ThisConnectionPointPosition, _DrawingAreaOffSet)
      CircleDotPath = GetPathOffSetted(CircleDotPath, ZoomRatio * RootGraphicalElement.Scale(), MarginOffSet)
      Dim NewBackGroudBrush As New SolidBrush(BackColor)
      GraphicalDisplayGraphics.FillPath(NewBackGroudBrush, CircleDotPath)
      NewBackGroudBrush.Dispose()
      CircleDotPath.Dispose()
      For Each OrientedConnectionPath As GraphicsPath In OrientedConnection.OrientedConnectionGraphicsPaths
        Dim CircleDotClone = CType(OrientedConnectionPath.Clone(), GraphicsPath)
        Dim CircleDotClonePath = StandardGetScaledAndTranslatedPath(CircleDotClone, HScale, VScale, ZerOrientation, ThisConnectionPointPosition, _DrawingAreaOffSet)
        CircleDotClonePath = GetPathOffSetted(CircleDotClonePath, ZoomRatio * RootGraphicalElement.Scale(), MarginOffSet)
        ' The pen comes from the oriented connection's default indexer, called with the zoom times
        ' the root element's scale.
        GraphicalDisplayGraphics.DrawPath(OrientedConnection(ZoomRatio * RootGraphicalElement.Scale()), CircleDotClonePath)
        CircleDotClonePath.Dispose()
      Next
    Else
      ' Without an oriented connection, the parent must be a VeltaNoConnection. Otherwise
      ' ConnectionDot is Nothing.
      Dim ConnectionDotClone As GraphicsPath = CType(ConnectionDot.Clone(), GraphicsPath)
      Dim CircleDotPath As GraphicsPath = StandardGetScaledAndTranslatedPath(ConnectionDotClone, HScale, VScale, 0, ThisConnectionPointPosition, _DrawingAreaOffSet)
      CircleDotPath = GetPathOffSetted(CircleDotPath, ZoomRatio * RootGraphicalElement.Scale(), MarginOffSet)
      GraphicalDisplayGraphics.FillPath(ConnectionDotBrush, CircleDotPath)
      CircleDotPath.Dispose()
    End If
  End Sub
  '~~~~~~~~~~~~
  Public Function DrawExportDot(RootGraphicalElement As VeltaNoGraphicalElement, Optional AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
    If AlreadyExportedObjects Is Nothing Then
      AlreadyExportedObjects = New List(Of VeltaNoExportedObject)
    End If
    Dim ThisConnectionPointPosition As Point = ConnectionPointPosition(RootGraphicalElement)
    If Me.OrientedConnection IsNot Nothing Then
      Dim _DisplayArea As Rectangle = VeltaNoOrientedConnection.OrientedDisplayArea
      ' Rectangle is a structure, so the local copy can be moved without changing the shared
      ' OrientedDisplayArea. An area of (-20,-20,40,40) at point (100,50) gives corners (80,30),
      ' (120,30), (120,70) and (80,70).
      _DisplayArea.Location = New Point(ThisConnectionPointPosition.X + _DisplayArea.X, ThisConnectionPointPosition.Y + _DisplayArea.Y)
      Dim WipeOutPoints As New List(Of Point)
      WipeOutPoints.Add(New Point(_DisplayArea.X, _DisplayArea.Y))
      WipeOutPoints.Add(New Point(_DisplayArea.X + _DisplayArea.Width, _DisplayArea.Y))
      WipeOutPoints.Add(New Point(_DisplayArea.X + _DisplayArea.Width, _DisplayArea.Y + _DisplayArea.Height))
      WipeOutPoints.Add(New Point(_DisplayArea.X, _DisplayArea.Y + _DisplayArea.Height))
      AlreadyExportedObjects.Add(New VeltaNoExportedWipeOutObject(WipeOutPoints))
      For Each ConnectionDotClone As GraphicsPath In OrientedConnection.OrientedConnectionGraphicsPaths
        Dim CircleDotClone = CType(ConnectionDotClone.Clone(), GraphicsPath)
        ' Nothing for the Point offset gives (0,0), so the path is only placed at this point's
        ' position.
        Dim CircleDotClonePath = StandardGetScaledAndTranslatedPath(CircleDotClone, 1, 1, 0, ThisConnectionPointPosition, Nothing)
        Dim Points As New List(Of Point)
        ' Only the first two points of each path are exported as a polyline; any further points
        ' are dropped.
        Points.Add(New Point(CInt(CircleDotClonePath.PathPoints(0).X), CInt(CircleDotClonePath.PathPoints(0).Y)))
        Points.Add(New Point(CInt(CircleDotClonePath.PathPoints(1).X), CInt(CircleDotClonePath.PathPoints(1).Y)))
        AlreadyExportedObjects.Add(New VeltaNoExportedPolyLineObject(Points, OrientedConnection(1).Color, OrientedConnection(1).Width, VeltaNoDrawingObject.LineStyles.Plain, False, False, Color.Transparent))
      Next
    Else
      Dim _Points As New List(Of Point)
      _Points.Add(ThisConnectionPointPosition)
      ' ConnectionDot is evaluated before ConnectionDotBrush in the argument list, so the brush
      ' exists. The radius is half the dot's bounds width: a dot of size 20 exports radius 10.
      AlreadyExportedObjects.Add(New VeltaNoExportedCircleObject(_Points, CInt(ConnectionDot.GetBounds.Width / 2), ConnectionDotBrush.Color, 1, VeltaNoDrawingObject.LineStyles.Plain, True, Color.White))
    End If
    Return AlreadyExportedObjects
  End Function
  '~~~~~~~~~~~~
  Public Sub DrawConnectionPointHighlight(RootGraphicalElement As VeltaNoGraphicalElement, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, ShowGrid As Boolean, BackColor As Color, Optional DrawingAreaOffSet As Point = Nothing, Optional ConsiderScale As Boolean = True, Optional ByVal MarginOffSet As Point = Nothing)
    GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
    Dim ConnectionPointDotPath As GraphicsPath = CType(OPRInsertionCircle.Clone(), GraphicsPath)
    Dim ThisConnectionPointPosition As Point = ConnectionPointPosition(RootGraphicalElement,, ConsiderScale)
    Dim HScale As Single
    Dim VScale As Single
    If ParentGraphicalElement IsNot Nothing And ConsiderScale = True Then
      HScale = ParentGraphicalElement.GetCombinedScalesEx() * ZoomRatio
      VScale = ParentGraphicalElement.GetCombinedScalesEx(True) * ZoomRatio
    Else
      HScale = ZoomRatio
      VScale = ZoomRatio
    End If
    Dim X_In_Pixels As Integer = CInt(DrawingAreaOffSet.X / VScale)
    Dim Y_In_Pixels As Integer = CInt(DrawingAreaOffSet.Y / VScale)
    GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
    Dim _DrawingAreaOffSet As Point = New Point(X_In_Pixels, Y_In_Pixels)
    Dim ConnectionDotPath As GraphicsPath = StandardGetScaledAndTranslatedPath(ConnectionPointDotPath, HScale, VScale, 0, ThisConnectionPointPosition, _DrawingAreaOffSet)
    ConnectionDotPath = GetPathOffSetted(ConnectionDotPath, ZoomRatio * RootGraphicalElement.Scale(), MarginOffSet)
    GraphicalDisplayGraphics.DrawPath(Session.OPRInsertionCirclePen, ConnectionDotPath)
  End Sub
#End Region

#Region "ConnectionPort link handling"
  ''' <summary>
  ''' Ensures the point represents a connection port on ParentWorkObject. Cable-indicator points,
  ''' points not implementing a port and points in single-line-diagram blocks return True without
  ''' change. Without a port, a compatible one is linked if found, otherwise a new one may be
  ''' created. The result is False only when OverrideItemStructure was Undefined for a work object
  ''' with a catalogue ID. In that case the ByRef status becomes Expand for the caller: a second
  ''' call with Expand creates nothing and returns True.
  ''' </summary>
  Public Function MapWithConnectionPort(ParentWorkObject As VeltaNoWorkObject, ParentContextualLink As VeltaNoRelationalLink, Optional RaiseRefresh As Boolean = True, Optional ByVal SkipConnectionPortGroups As Boolean = False, Optional ByRef OverrideItemStructure As VeltaNoWorkBlock.OverrideItemStructureStatuses = VeltaNoWorkBlock.OverrideItemStructureStatuses.Undefined) As Boolean
    Select Case True
      Case ParentCableIndicator IsNot Nothing
        Return True
      Case ImplementsConnectionPort = False
        Return True
      Case ParentWorkBlock IsNot Nothing AndAlso ParentWorkBlock.SingleLineDiagramBlock = True
        Return True
      Case RepresentedConnectionPort Is Nothing
        Dim AutoAssociatedConnectionPort As VeltaNoConnectionPort = ParentWorkObject.LinkWithCompatibleConnectionPort(Me)
        If AutoAssociatedConnectionPort Is Nothing Then
          Dim ReadyForAutoConnectionPort As Boolean = False
          Select Case True
            ' A port is created when the work object has no catalogue ID property, has a blank
            ' catalogue ID, or the caller passed Override. An Expand status matches no case, so no
            ' port is made.
            Case ParentWorkObject.CatalogueIDProperty Is Nothing
              ReadyForAutoConnectionPort = True
            Case ParentWorkObject.CatalogueIDProperty.GetValue(ParentWorkObject).Trim = ""
              ReadyForAutoConnectionPort = True
            Case OverrideItemStructure = VeltaNoWorkBlock.OverrideItemStructureStatuses.Override
              ReadyForAutoConnectionPort = True
            Case OverrideItemStructure = VeltaNoWorkBlock.OverrideItemStructureStatuses.Undefined
              OverrideItemStructure = VeltaNoWorkBlock.OverrideItemStructureStatuses.Expand
              Return False
          End Select
          If ReadyForAutoConnectionPort = True Then
            Dim NewCnPrt As New VeltaNoConnectionPort(ParentWorkObject, "Connection port", Me, False, False, False)
            LinkWithConnectionPort(ParentContextualLink, NewCnPrt, RaiseRefresh)
            ' A non-blank DefaultLabel becomes the new port's work ID, so the port takes the
            ' point's label.
            If DefaultLabel.Trim <> "" AndAlso NewCnPrt.WorkIDProperty IsNot Nothing Then
              NewCnPrt.WorkIDProperty.SetValue(NewCnPrt, DefaultLabel, True)
            End If
            ' Clearing the cache makes the group sync below re-read the "Represents" link and find
            ' the new port.
            _RepresentedConnectionPort = Nothing
          End If
        End If
    End Select
    ' When this point's group represents a port group, the represented port is placed in that port
    ' group. SkipConnectionPortGroups bypasses this step.
    If Not SkipConnectionPortGroups AndAlso AssociatedConnectionPointGroup IsNot Nothing AndAlso AssociatedConnectionPointGroup.RepresentedConnectionPortGroup IsNot Nothing Then
      If RepresentedConnectionPort IsNot Nothing Then
        RepresentedConnectionPort.AssociatedConnectionPortGroup = AssociatedConnectionPointGroup.RepresentedConnectionPortGroup
      End If
    End If
    Return True
  End Function
  '~~~~~~~~~~~
  Public Sub LinkWithConnectionPort(ParentContextualLink As VeltaNoRelationalLink, Optional ConnectionPortToLinkTo As VeltaNoConnectionPort = Nothing, Optional RaiseRefresh As Boolean = True)
    If ConnectionPortToLinkTo Is Nothing Then
      Dim ShowSubComponents As Boolean = False
      Dim LinkedObjects As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(TopLevelParentGraphicalElement.Parent(False), VeltaNoInterfaces.VeltaNoViewSetups.[Structure], VeltaNoInterfaces.TreeViewSetups.FlatView,,,, "",,, ShowSubComponents)
      If LinkedObjects Is Nothing OrElse LinkedObjects.Count = 0 Then
        'User Canceled selection: link canceled, get rid of link to new connection port group
        DeleteObject()
        Return
      End If
      ConnectionPortToLinkTo = TryCast(LinkedObjects(0), VeltaNoConnectionPort)
      If ConnectionPortToLinkTo Is Nothing Then
        Session.ActiveUI.ShowMessage("You must select a valid work object.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return
      End If
    End If
    ' The link is made from this point with the "Represents" name that RepresentedConnectionPort
    ' looks up.
    LinkWith(ConnectionPortToLinkTo, "Represents", ParentContextualLink)
    If RaiseRefresh = True Then Raise_UIRefresh()
  End Sub
#End Region

#Region "GetConnections"
  ''' <summary>
  ''' Collects every connection electrically grouped with this point. The ID set marks visited
  ''' points, and ProcessedConnections accumulates the result. Handling depends on the parent type.
  ''' Afterwards every point in ConnectionPointsOnPosition is visited with the same lists. Example:
  ''' starting at a block pin at P1, the pin records its port. The wire end at P1 then adds its wire
  ''' and continues from the wire's other end with the point list at P2.
  ''' </summary>
  Public Function GetGroupedConnections(ConnectionPointsOnPosition As VeltaNoDictionary, Optional ByRef GroupedConnexionNetList As VeltaNoGroupedConnectionsNetList = Nothing, Optional ProcessedConnectionPoints As HashSet(Of String) = Nothing, Optional ProcessedConnections As List(Of VeltaNoConnection) = Nothing, Optional FlowThrough As Boolean = True, Optional ByRef ConnectedConnectionPorts As VeltaNoDictionary = Nothing, Optional ByVal FlowThroughOPRs As Boolean = True, Optional ByVal ForHarness As Boolean = False) As List(Of VeltaNoConnection)
    If ProcessedConnections Is Nothing Then
      ProcessedConnections = New List(Of VeltaNoConnection)
    End If
    If ProcessedConnectionPoints Is Nothing Then
      ProcessedConnectionPoints = New HashSet(Of String)
    End If
    If ConnectedConnectionPorts Is Nothing Then
      ConnectedConnectionPorts = New VeltaNoDictionary
    End If
    ' Already-visited points return the accumulated list unchanged, which ends cycles around loops
    ' of wires.
    If ProcessedConnectionPoints.Contains(ID) = True Then
      Return ProcessedConnections
    End If
    ProcessedConnectionPoints.Add(ID)
    Dim CurConn As VeltaNoConnection = TryCast(Parent(False), VeltaNoConnection)
    Dim CurOPR As VeltaNoOPR = TryCast(Parent(False), VeltaNoOPR)
    Dim CurCbI As VeltaNoCableIndicator = TryCast(Parent(False), VeltaNoCableIndicator)
    Dim CurCnPtCar As IVeltaNoConnectionPointCarrier = TryCast(Parent(False), IVeltaNoConnectionPointCarrier)
    ' Select Case True picks the first matching parent type, so a parent that is both a connection
    ' and a carrier is treated as a connection.
    Select Case True
      Case CurConn IsNot Nothing
        ' The connection's equipotential is added to the net list once, and only when the caller
        ' supplied a list.
        If CurConn.AssociatedEquipotential IsNot Nothing AndAlso GroupedConnexionNetList IsNot Nothing Then
          If GroupedConnexionNetList.InnerList.Contains(CurConn.AssociatedEquipotential) = False Then
            GroupedConnexionNetList.InnerList.Add(CurConn.AssociatedEquipotential)
          End If
        End If
        Dim CurCnPtOther As VeltaNoConnectionPoint = CurConn.GetOtherConnectionPoint(Me)
        ' The wire is added only when its far end is unvisited, and the recursion passes the
        ' wire's harness flag on as ForHarness.
        If Not ProcessedConnectionPoints.Contains(CurCnPtOther.ID) Then
          ProcessedConnections.Add(CurConn)
          If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(CurCnPtOther.Index(TopLevelParentGraphicalElement)) Then
            Dim NewCnPtPos As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(CurCnPtOther.Index(TopLevelParentGraphicalElement))
            ProcessedConnections = CurCnPtOther.GetGroupedConnections(NewCnPtPos, GroupedConnexionNetList, ProcessedConnectionPoints, ProcessedConnections, FlowThrough, ConnectedConnectionPorts, FlowThroughOPRs, CurConn.IsHarness)
          End If
        End If
      Case CurOPR IsNot Nothing _
        AndAlso FlowThroughOPRs = True
        If CurOPR.ConnectionPoint Is Me Then
          ProcessedConnections = CurOPR.GetGroupedConnections(ProcessedConnectionPoints, GroupedConnexionNetList, ProcessedConnections, FlowThrough, ConnectedConnectionPorts)
        End If
      Case CurCbI IsNot Nothing _
        AndAlso FlowThroughOPRs = True
        ' The cable indicator's own search is called once for each other point on it, with the
        ' same lists each time.
        For Each ConPt As VeltaNoConnectionPoint In CurCbI.ConnectionPoints.List
          If Not ConPt Is Me Then
            ProcessedConnections = CurCbI.GetGroupedConnections(ProcessedConnectionPoints, GroupedConnexionNetList, ProcessedConnections, FlowThrough, ConnectedConnectionPorts)
          End If
        Next
      Case CurCnPtCar IsNot Nothing
        ' Outside harness mode, the carrier's represented port is recorded. The search crosses
        ' into its port group only when both the caller's FlowThrough and the group's FlowThrough
        ' are True. In harness mode, every point on the carrier is searched with its own position
        ' list.
        If ForHarness = False Then
          If RepresentedConnectionPort IsNot Nothing Then
            If FlowThrough = True Then
              If RepresentedConnectionPort.AssociatedConnectionPortGroup IsNot Nothing Then
                If RepresentedConnectionPort.AssociatedConnectionPortGroup.FlowThrough = True Then
                  ProcessedConnections = RepresentedConnectionPort.AssociatedConnectionPortGroup.GetGroupedConnections(ProcessedConnectionPoints, GroupedConnexionNetList, ProcessedConnections, ConnectedConnectionPorts)
                End If
              End If
            End If
            RepresentedConnectionPort.AddToConnectionPortCollectionIfNeeded(ConnectedConnectionPorts)
          End If
        Else
          For Each CnPntCrr As VeltaNoConnectionPoint In CurCnPtCar.ConnectionPoints.List
            'Retrieve his positional list
            Dim ConnectionPointsOnSamePosition As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(CnPntCrr.Index(TopLevelParentGraphicalElement))
            If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(CnPntCrr.Index(TopLevelParentGraphicalElement)) Then
              ProcessedConnections = CnPntCrr.GetGroupedConnections(ConnectionPointsOnSamePosition, GroupedConnexionNetList, ProcessedConnectionPoints, ProcessedConnections, FlowThrough, ConnectedConnectionPorts, FlowThroughOPRs, False)
            End If
          Next
        End If
    End Select
    ' The final fan-out: every point at this position runs the same search. Points already visited
    ' return at once from the check at the top.
    If ConnectionPointsOnPosition IsNot Nothing Then
      For Each CurCnPtOfSamePos As VeltaNoConnectionPoint In ConnectionPointsOnPosition.List
        ProcessedConnections = CurCnPtOfSamePos.GetGroupedConnections(ConnectionPointsOnPosition, GroupedConnexionNetList, ProcessedConnectionPoints, ProcessedConnections, FlowThrough, ConnectedConnectionPorts, FlowThroughOPRs, ForHarness)
      Next
    End If
    Return ProcessedConnections
  End Function

  ''' <summary>
  ''' Collects the connections of one harness branch. A connection is added only while it has a
  ''' NetBranchClass, or when OverrideNetBranchClass is set. The search follows the far end and the
  ''' points at each position until IsEndOfHarnessBranch reports an end. ProcessedConnectionPoints
  ''' and ProcessedConnections are ByRef, so the caller sees every point and connection examined.
  ''' </summary>
  Public Function GetGroupedConnectionsForHarnessBranch(ByVal ConnectionPointsOnPosition As VeltaNoDictionary,
                                                        Optional ByVal NetBranchConnections As VeltaNoDictionary = Nothing,
                                                        Optional ByRef ProcessedConnectionPoints As HashSet(Of String) = Nothing,
                                                        Optional ByRef ProcessedConnections As VeltaNoDictionary = Nothing,
                                                        Optional ByVal OverrideNetBranchClass As Boolean = False) As VeltaNoDictionary
    If NetBranchConnections Is Nothing Then
      NetBranchConnections = New VeltaNoDictionary
    End If
    If ProcessedConnections Is Nothing Then
      ProcessedConnections = New VeltaNoDictionary
    End If
    If ProcessedConnectionPoints Is Nothing Then
      ProcessedConnectionPoints = New HashSet(Of String)
    End If
    If ProcessedConnectionPoints.Contains(ID) = True Then
      Return NetBranchConnections
    End If
    ProcessedConnectionPoints.Add(ID)
    Dim CurConn As VeltaNoConnection = TryCast(Parent(False), VeltaNoConnection)
    Dim CurOPR As VeltaNoOPR = TryCast(Parent(False), VeltaNoOPR)
    Select Case True
      Case CurConn IsNot Nothing
        If ProcessedConnections.ContainsKey(CurConn.ID) = False Then
          Dim CnPtOther As VeltaNoConnectionPoint = CurConn.GetOtherConnectionPoint(Me)
          ProcessedConnections.Add(CurConn)
          ' A connection without a net branch class ends this part of the search at once, and the
          ' points at this position are then not visited either.
          If CurConn.NetBranchClass IsNot Nothing Or OverrideNetBranchClass = True Then
            NetBranchConnections.Add(CurConn)
            If ProcessedConnectionPoints.Contains(CnPtOther.ID) = False Then
              If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(CnPtOther.Index(TopLevelParentGraphicalElement)) Then
                Dim nCnPntsOnPos As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(CnPtOther.Index(TopLevelParentGraphicalElement))
                ' The far end is followed only when it is not itself the end of the branch, so the
                ' branch stops at splits and terminations.
                If CnPtOther.IsEndOfHarnessBranch(nCnPntsOnPos) = False Then
                  NetBranchConnections = CnPtOther.GetGroupedConnectionsForHarnessBranch(nCnPntsOnPos, NetBranchConnections, ProcessedConnectionPoints, ProcessedConnections, OverrideNetBranchClass)
                End If
              End If
            End If
          Else
            Return NetBranchConnections
          End If
        End If
      Case CurOPR IsNot Nothing
        If CurOPR.ConnectionPoint Is Me Then
          NetBranchConnections = CurOPR.GetGroupedConnectionsForHarnessBranch(ProcessedConnectionPoints, NetBranchConnections, ProcessedConnections, OverrideNetBranchClass)
        End If
      Case ParentCableIndicator IsNot Nothing
        NetBranchConnections = ParentCableIndicator.GetGroupedConnectionsForHarnessBranch(ProcessedConnectionPoints, NetBranchConnections, ProcessedConnections, OverrideNetBranchClass)
    End Select
    If ConnectionPointsOnPosition IsNot Nothing Then
      For Each nCnPnt As VeltaNoConnectionPoint In ConnectionPointsOnPosition.List
        If Not ProcessedConnectionPoints.Contains(nCnPnt.ID) Then
          ' Points at this position that are themselves branch ends are skipped rather than
          ' searched.
          If nCnPnt.IsEndOfHarnessBranch(ConnectionPointsOnPosition) = False Then
            NetBranchConnections = nCnPnt.GetGroupedConnectionsForHarnessBranch(ConnectionPointsOnPosition, NetBranchConnections, ProcessedConnectionPoints, ProcessedConnections, OverrideNetBranchClass)
          End If
        End If
      Next
    End If
    Return NetBranchConnections
  End Function
  ''' <summary>
  ''' Searches within ConnectionSubGroup for the first port other than StartingPort reachable from
  ''' this point. On success, the connections along the path are added to SingleWireConnectionGroup
  ''' while the recursion unwinds, so they run from the found port back toward the start. It returns
  ''' Nothing when no port is found, or when the nearest port is already connected to StartingPort.
  ''' </summary>
  Public Function GetGroupedConnectionsForSingleWire(SingleWireCalculator As VeltaNoSingleWireGroupCalculator, _
                                                     StartingPort As VeltaNoConnectionPort, _
                                                     ConnectionSubGroup As VeltaNoConnectionSubGroup,
                                                     Optional ByRef ProcessedConnectionPoints As VeltaNoDictionary = Nothing,
                                                     Optional ByRef ProcessedConnections As VeltaNoDictionary = Nothing,
                                                     Optional ByRef SingleWireConnectionGroup As VeltaNoDictionary = Nothing,
                                                     Optional ByVal FromOPR As Boolean = False) As VeltaNoConnectionPort
    If ProcessedConnectionPoints Is Nothing Then
      ProcessedConnectionPoints = New VeltaNoDictionary
    End If
    If ProcessedConnections Is Nothing Then
      ProcessedConnections = New VeltaNoDictionary
    End If
    If SingleWireConnectionGroup Is Nothing Then
      SingleWireConnectionGroup = New VeltaNoDictionary
    End If
    If ProcessedConnectionPoints.ContainsKey(ID) = True Then
      Return Nothing
    End If
    'Check if the starting port is just connected to a component carried by the current connection point
    For Each ConnectedPort As VeltaNoConnectionPoint In ConnectedWorkBlocksConnectionPoints.List
      If SingleWireCalculator.IsPortValid(ConnectedPort.RepresentedConnectionPort) Then
        If ConnectedPort.RepresentedConnectionPort IsNot Nothing AndAlso Not ConnectedPort.RepresentedConnectionPort Is StartingPort Then
          If Not SingleWireCalculator.ArePortsAlreadyConnected(StartingPort, ConnectedPort.RepresentedConnectionPort) Then
            Return ConnectedPort.RepresentedConnectionPort
          Else
            Return Nothing
          End If
        End If
      End If
    Next
    ProcessedConnectionPoints.Add(Me)
    Dim CurConn As VeltaNoConnection = TryCast(Parent(False), VeltaNoConnection)
    Dim CurOPR As VeltaNoOPR = TryCast(Parent(False), VeltaNoOPR)
    Select Case True
      Case CurConn IsNot Nothing
        ' Only wires that belong to the subgroup and have not been crossed are followed.
        If ProcessedConnections.ContainsKey(CurConn.ID) = False AndAlso ConnectionSubGroup.Connections.Contains(CurConn) Then
          Dim CnPtOther As VeltaNoConnectionPoint = CurConn.GetOtherConnectionPoint(Me)
          ProcessedConnections.Add(CurConn)
          If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(CnPtOther.Index(TopLevelParentGraphicalElement)) Then
            Dim nCnPntsOnPos As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(CnPtOther.Index(TopLevelParentGraphicalElement))
            Dim DownSeachResult As VeltaNoConnectionPort = CnPtOther.GetGroupedConnectionsForSingleWire(SingleWireCalculator, StartingPort, ConnectionSubGroup, ProcessedConnectionPoints, ProcessedConnections, SingleWireConnectionGroup, False)
            ' Once the far end has a listed position, its result is final. Success adds the wire
            ' to the group, and failure returns Nothing without visiting the points at this
            ' position.
            If DownSeachResult IsNot Nothing Then
              SingleWireConnectionGroup.Add(CurConn)
              Return DownSeachResult
            Else
              Return Nothing
            End If
          End If
        End If
      ' An OPR is entered only when the call did not come from it, and only through the OPR's own
      ' connection point.
      Case CurOPR IsNot Nothing AndAlso FromOPR = False
        If CurOPR.ConnectionPoint Is Me Then
          Dim _SearchResult As VeltaNoConnectionPort = CurOPR.GetGroupedConnectionsForSingleWire(SingleWireCalculator, StartingPort, ConnectionSubGroup, ProcessedConnectionPoints, ProcessedConnections, SingleWireConnectionGroup)
          If _SearchResult IsNot Nothing Then
            Return _SearchResult
          End If
        End If
    End Select
    'We check the other connection points on the same location
    If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Index(TopLevelParentGraphicalObject)) = False Then
      'Very odd... should be fixed at load time
      TopLevelParentGraphicalObject.ListConnectionPointsByPosition(TopLevelParentGraphicalObject.ListAllConnectionPoints())
    End If
    Dim ConPtPos As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(Index(TopLevelParentGraphicalElement))
    If ConPtPos Is Nothing Then
      Return Nothing
    End If
    For Each ConPt As VeltaNoConnectionPoint In ConPtPos.List
      If ProcessedConnectionPoints.ContainsKey(ConPt.ID) Then Continue For
      Dim IsPathAllowed As Boolean = True
      ' An oriented connection may forbid passing from this point to some co-located points. Only
      ' the allowed ones are searched.
      If OrientedConnection IsNot Nothing Then
        IsPathAllowed = OrientedConnection.IsConnectionPathAllowed(Me, ConPt)
      End If
      If IsPathAllowed = True Then
        Dim SearchResult As VeltaNoConnectionPort = ConPt.GetGroupedConnectionsForSingleWire(SingleWireCalculator, StartingPort, ConnectionSubGroup, ProcessedConnectionPoints, ProcessedConnections, SingleWireConnectionGroup)
        If SearchResult IsNot Nothing Then
          Return SearchResult
        End If
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Collects every port represented by work blocks reachable from this point, not stopping at the
  ''' first. StartingPort is left out, and so is any port in StartingPort's bridge family. The
  ''' family comes from the start port's terminal junction, or is empty when there is none, and it
  ''' is created once and passed down ByRef.
  ''' </summary>
  Public Function GetDirectlyConnectedWorkObjectPorts(StartingPort As VeltaNoConnectionPort, Optional ByRef DirectlyConnectedPorts As VeltaNoDictionary = Nothing, Optional ByRef ProcessedConnectionPoints As VeltaNoDictionary = Nothing, Optional ByRef ProcessedConnections As VeltaNoDictionary = Nothing, Optional ByRef CurrentBridgeFamily As VeltaNoBridgeFamily = Nothing) As VeltaNoDictionary
    If DirectlyConnectedPorts Is Nothing Then
      DirectlyConnectedPorts = New VeltaNoDictionary
    End If
    If ProcessedConnectionPoints Is Nothing Then
      ProcessedConnectionPoints = New VeltaNoDictionary
    End If
    If ProcessedConnections Is Nothing Then
      ProcessedConnections = New VeltaNoDictionary
    End If
    If CurrentBridgeFamily Is Nothing Then
      If StartingPort.ParentTerminalJunction IsNot Nothing Then
        CurrentBridgeFamily = StartingPort.ParentTerminalJunction.GetBridgeFamily(Nothing)
      Else
        CurrentBridgeFamily = New VeltaNoBridgeFamily
      End If
    End If
    If ProcessedConnectionPoints.ContainsKey(ID) = True Then
      Return DirectlyConnectedPorts
    End If
    ' The point is marked visited before the blocks at its position are recorded, so each
    ' position's ports are added once per visit.
    ProcessedConnectionPoints.Add(Me)
    'Check if the starting port is just connected to a component carried by the current connection point
    For Each ConnectedPort As VeltaNoConnectionPoint In ConnectedWorkBlocksConnectionPoints.List
      If ConnectedPort.RepresentedConnectionPort IsNot Nothing AndAlso Not ConnectedPort.RepresentedConnectionPort Is StartingPort Then
        If ConnectedPort.RepresentedConnectionPort IsNot Nothing AndAlso Not ConnectedPort.RepresentedConnectionPort Is StartingPort Then
          If Not CurrentBridgeFamily.BridgedConnectionPorts.ContainsKey(ConnectedPort.RepresentedConnectionPort.ID) Then
            DirectlyConnectedPorts.Add(ConnectedPort.RepresentedConnectionPort)
          End If
        End If
      End If
    Next
    Dim CurConn As VeltaNoConnection = TryCast(Parent(False), VeltaNoConnection)
    Dim CurOPR As VeltaNoOPR = TryCast(Parent(False), VeltaNoOPR)
    Select Case True
      Case CurConn IsNot Nothing
        ' The wire is recorded as crossed after the recursion returns. The far end's own visited
        ' check is what stops a cycle.
        If ProcessedConnections.ContainsKey(CurConn.ID) = False Then
          Dim CnPtOther As VeltaNoConnectionPoint = CurConn.GetOtherConnectionPoint(Me)
          If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(CnPtOther.Index(TopLevelParentGraphicalElement)) Then
            Dim ConnectionPointsOnPosition As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(CnPtOther.Index(TopLevelParentGraphicalElement))
            DirectlyConnectedPorts = CnPtOther.GetDirectlyConnectedWorkObjectPorts(StartingPort, DirectlyConnectedPorts, ProcessedConnectionPoints, ProcessedConnections, CurrentBridgeFamily)
          End If
          ProcessedConnections.Add(CurConn)
        End If
      Case CurOPR IsNot Nothing
        If CurOPR.ConnectionPoint Is Me Then
          DirectlyConnectedPorts = CurOPR.GetDirectlyConnectedWorkObjectPorts(StartingPort, DirectlyConnectedPorts, ProcessedConnectionPoints, ProcessedConnections, CurrentBridgeFamily)
        End If
    End Select
    'We check the other connection points on the same location
    If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Index(TopLevelParentGraphicalObject)) = False Then
      'Very odd... should be fixed at load time
      TopLevelParentGraphicalObject.ListConnectionPointsByPosition(TopLevelParentGraphicalObject.ListAllConnectionPoints())
    End If
    Dim ConPtPos As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(Index(TopLevelParentGraphicalElement))
    If ConPtPos Is Nothing Then
      Return DirectlyConnectedPorts
    End If
    ' Points at this position are searched unless visited or forbidden by the oriented
    ' connection's path rule. The rule is given the visited dictionary.
    For Each ConPt As VeltaNoConnectionPoint In ConPtPos.List
      If ProcessedConnectionPoints.ContainsKey(ConPt.ID) Then Continue For
      Dim IsPathAllowed As Boolean = True
      If OrientedConnection IsNot Nothing Then
        IsPathAllowed = OrientedConnection.IsConnectionPathAllowed(Me, ConPt, ProcessedConnectionPoints)
      End If
      If IsPathAllowed = True Then
        DirectlyConnectedPorts = ConPt.GetDirectlyConnectedWorkObjectPorts(StartingPort, DirectlyConnectedPorts, ProcessedConnectionPoints, ProcessedConnections, CurrentBridgeFamily)
      End If
    Next
    Return DirectlyConnectedPorts
  End Function

  'Cable wire specific
  Public Function GetGroupedConnectionsForCableWire(Optional ByRef ProcessedConnectionPoints As VeltaNoDictionary = Nothing, _
                                             Optional ByRef CurrentConnectionPath As VeltaNoDictionary = Nothing, _
                                             Optional ByRef PossiblePaths As List(Of VeltaNoDictionary) = Nothing) As Boolean
    If ProcessedConnectionPoints Is Nothing Then
      ProcessedConnectionPoints = New VeltaNoDictionary
    End If
    If CurrentConnectionPath Is Nothing Then
      CurrentConnectionPath = New VeltaNoDictionary
    End If
    If PossiblePaths Is Nothing = True Then
      PossiblePaths = New List(Of VeltaNoDictionary)
    End If
    ' False only for a point already visited; every other call returns True.
    If ProcessedConnectionPoints.ContainsKey(ID) = True Then
      Return False
    End If
    ProcessedConnectionPoints.Add(Me)
    Dim CurConn As VeltaNoConnection = TryCast(Parent(False), VeltaNoConnection)
    Dim CurOPR As VeltaNoOPR = TryCast(Parent(False), VeltaNoOPR)
    Select Case True
      Case CurConn IsNot Nothing
        If CurrentConnectionPath.ContainsKey(CurConn.ID) = False Then
          Dim CnPtOther As VeltaNoConnectionPoint = CurConn.GetOtherConnectionPoint(Me)
          CurrentConnectionPath.Add(CurConn)
          CnPtOther.GetGroupedConnectionsForCableWire(ProcessedConnectionPoints, CurrentConnectionPath, PossiblePaths)
          CurrentConnectionPath.Remove(CurConn)
        End If
      Case CurOPR IsNot Nothing
        If CurOPR.ConnectionPoint Is Me Then
          CurOPR.GetGroupedConnectionsForCableWire(ProcessedConnectionPoints, CurrentConnectionPath, PossiblePaths)
        End If
    End Select
    ' The check comes after the wire's own recursion has popped its entry, so the stored copy is
    ' the path that led here. A starting point that is itself an end therefore also adds an empty
    ' path.
    If IsEndOfCableWire() = True Then
      ' A copy is stored because CurrentConnectionPath keeps changing as the search backtracks.
      PossiblePaths.Add(New VeltaNoDictionary(CurrentConnectionPath))
      Return True
    End If
    If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Index(TopLevelParentGraphicalObject)) = False Then
      'Very odd... should be fixed at load time
      TopLevelParentGraphicalObject.ListConnectionPointsByPosition(TopLevelParentGraphicalObject.ListAllConnectionPoints())
    End If
    Dim ConPtPos As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(Index(TopLevelParentGraphicalElement))
    If ConPtPos IsNot Nothing Then
      For Each ConPt As VeltaNoConnectionPoint In ConPtPos.List
        If ProcessedConnectionPoints.ContainsKey(ConPt.ID) Then Continue For
        Dim IsPathAllowed As Boolean = True
        If OrientedConnection IsNot Nothing Then
          IsPathAllowed = OrientedConnection.IsConnectionPathAllowed(Me, ConPt, ProcessedConnectionPoints)
        End If
        If IsPathAllowed = True Then
          ConPt.GetGroupedConnectionsForCableWire(ProcessedConnectionPoints, CurrentConnectionPath, PossiblePaths)
        End If
      Next
    End If
    Return True
  End Function
  ''' <summary>
  ''' True when the second dictionary is Nothing or empty, or when every connection in it has its ID
  ''' in CableWireConnectionGroup. One missing ID gives False.
  ''' </summary>
  Private Function AreAllAlreadyLinkedConnectionsTakenIntoAccount(CableWireConnectionGroup As VeltaNoDictionary, AlreadyLinkedConnectionsTakeIntoAccount As VeltaNoDictionary) As Boolean
    If AlreadyLinkedConnectionsTakeIntoAccount Is Nothing OrElse AlreadyLinkedConnectionsTakeIntoAccount.Count = 0 Then
      Return True
    End If
    For Each ConnectionAlreadyLinked As VeltaNoConnection In AlreadyLinkedConnectionsTakeIntoAccount.List
      If Not CableWireConnectionGroup.ContainsKey(ConnectionAlreadyLinked.ID) Then
        Return False
      End If
    Next
    Return True
  End Function
  '~~~~~~~~~~~~~~~~~~~ 
  Public Function IsEndOfCableWire() As Boolean
    'Determine if the connection point is a wire endpoint
    Dim ValidConnectionPoints As VeltaNoDictionary = New VeltaNoDictionary
    'Get all valid connection points at this position
    If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Index(TopLevelParentGraphicalElement)) = False Then
      'Very odd... should be fixed at load time
      TopLevelParentGraphicalObject.ListConnectionPointsByPosition(TopLevelParentGraphicalObject.ListAllConnectionPoints())
    End If
    Dim ConPtPos As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(Index(TopLevelParentGraphicalElement))
    For Each ConPt As VeltaNoConnectionPoint In ConPtPos.List
      If ConPt.IsValid = True Then
        ValidConnectionPoints.Add(ConPt)
      End If
    Next
    If ParentCableIndicator IsNot Nothing Then
      'Harness png
      Return False
    End If
    Select Case True
      Case ValidConnectionPoints.Count = 1
        Return True
      Case Else
        If OrientedConnection IsNot Nothing Then
          'Always recursive point
          Return False
        Else
          Select Case ValidConnectionPoints.Count
            ' Each point counts in the first matching category only. Example: two wire ends and
            ' one OPR with no linked OPRs give NbConObjs 2 and NbOPR 1, so the point is a
            ' pass-through. Three wire ends give NbConObjs 3 and count as an end.
            Case 3
              Dim NbOPR As Integer = 0
              Dim NbConObjs As Integer = 0
              Dim NbCbLeads As Integer = 0
              For Each ConPt As VeltaNoConnectionPoint In ValidConnectionPoints.List
                Select Case True
                  Case ConPt.ParentOPR IsNot Nothing AndAlso ConPt.ParentOPR.LinkedOPRs.Count = 0
                    NbOPR = NbOPR + 1
                  Case ConPt.ParentConnectionObject IsNot Nothing
                    NbConObjs = NbConObjs + 1
                  Case ConPt.ParentCableIndicator IsNot Nothing
                    NbCbLeads = NbCbLeads + 1
                End Select
              Next
              If NbConObjs = 2 Then
                If NbCbLeads + NbOPR = 1 Then
                  Return False
                End If
              End If
              Return True
            Case Is > 3
              'Sure bransh point
              Return True
            ' With two valid points (or none), a point that is on no connection object, OPR or
            ' cable indicator, such as a block pin, makes this an end. Two wire ends meeting are
            ' not an end.
            Case Else
              For Each ConPt As VeltaNoConnectionPoint In ValidConnectionPoints.List
                If ConPt.ParentConnectionObject Is Nothing AndAlso ConPt.ParentOPR Is Nothing AndAlso ConPt.ParentCableIndicator Is Nothing Then
                  'Sure bransh point
                  Return True
                End If
              Next
              'Maybe end of branch
              Return False
          End Select
        End If
    End Select
  End Function
  '~~~

  'Harness Route Specific
  Public Function GetGroupedConnectionsHarnessRoute(SearchedPoint As VeltaNoConnectionPoint, Optional ByRef ProcessedConnectionPoints As VeltaNoDictionary = Nothing, Optional ByRef ProcessedConnections As VeltaNoDictionary = Nothing, Optional ByRef HarnessRouteBranchGroup As VeltaNoDictionary = Nothing, Optional ByRef TrueConnectionList As VeltaNoDictionary = Nothing) As Boolean
    If ProcessedConnectionPoints Is Nothing Then
      ProcessedConnectionPoints = New VeltaNoDictionary
    End If
    If ProcessedConnections Is Nothing Then
      ProcessedConnections = New VeltaNoDictionary
    End If
    If HarnessRouteBranchGroup Is Nothing Then
      HarnessRouteBranchGroup = New VeltaNoDictionary
    End If
    ' The visited check comes before the match, so a SearchedPoint already marked visited is not
    ' found again. The found point itself is never marked.
    If ProcessedConnectionPoints.ContainsKey(ID) = True Then
      Return False
    End If
    If Me Is SearchedPoint Then
      'found, do not process this point furthe the current recursion
      Return True
    End If
    ProcessedConnectionPoints.Add(Me)

    Dim CurConn As VeltaNoConnection = TryCast(Parent(False), VeltaNoConnection)
    Dim CurOPR As VeltaNoOPR = TryCast(Parent(False), VeltaNoOPR)
    Select Case True
      Case CurConn IsNot Nothing
        If ProcessedConnections.ContainsKey(CurConn.ID) = False Then
          Dim NextCnPt As VeltaNoConnectionPoint = CurConn.GetOtherConnectionPoint(Me)
          ProcessedConnections.Add(CurConn)
          ProcessedConnections.Add(CurConn)
          If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(NextCnPt.Index(TopLevelParentGraphicalElement)) Then
            Dim ConnectionPointsOnPosition As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(NextCnPt.Index(TopLevelParentGraphicalElement))
            If NextCnPt.GetGroupedConnectionsHarnessRoute(SearchedPoint, ProcessedConnectionPoints, ProcessedConnections, HarnessRouteBranchGroup, TrueConnectionList) = True Then
              If (CurConn.AssociatedNetBranches.Count > 0) = True Then
                HarnessRouteBranchGroup.Add(CurConn.AssociatedNetBranches.List(0))
              End If
              If TrueConnectionList IsNot Nothing Then TrueConnectionList.Add(CurConn)
              Return True
            End If
          End If
        End If
      Case CurOPR IsNot Nothing
        If CurOPR.ConnectionPoint Is Me Then
          If CurOPR.GetGroupedConnectionsHarnessRoute(SearchedPoint, ProcessedConnectionPoints, ProcessedConnections, HarnessRouteBranchGroup, TrueConnectionList) = True Then
            Return True
          End If
        End If
    End Select
    'We check the other connection points on the same location
    For Each nCnPnt As VeltaNoConnectionPoint In GetOverlappingConnectionPoints.List
      If Not ProcessedConnectionPoints.ContainsKey(nCnPnt.ID) Then
        If nCnPnt.GetGroupedConnectionsHarnessRoute(SearchedPoint, ProcessedConnectionPoints, ProcessedConnections, HarnessRouteBranchGroup, TrueConnectionList) = True Then
          Return True
        End If
      End If
    Next

    Return False
  End Function
  '~~~~~~~~~~~~~~~~~~~
  Public Function IsEndOfHarnessBranch(ByVal ConnectionPointsOnPosition As VeltaNoDictionary) As Boolean
    'Determine if the connection point is a wire endpoint
    Dim ValidConnectionPoints As VeltaNoDictionary = New VeltaNoDictionary
    For Each ConPt As VeltaNoConnectionPoint In ConnectionPointsOnPosition.List
      If ConPt.IsValid = True Then
        ValidConnectionPoints.Add(ConPt)
      End If
    Next
    If ParentCableIndicator IsNot Nothing Then
      'Harness png
      Return False
    End If
    Select Case True
      Case ValidConnectionPoints.Count = 1
        Return True
      Case ValidConnectionPoints.Count = 3
        Dim NbVirtuals As Integer = 0, NbNormalCables As Integer = 0, NbConObjs As Integer = 0, NbCbLeads As Integer = 0
        For Each ConPt As VeltaNoConnectionPoint In ValidConnectionPoints.List
          Select Case True
            Case ConPt.ParentOPR IsNot Nothing AndAlso ConPt.ParentOPR.LinkedOPRs.Count = 0
              NbVirtuals = NbVirtuals + 1
            Case ConPt.ParentHarnessBlock IsNot Nothing AndAlso ConPt.ParentHarnessBlock.ShouldSplitHarnessBranch = False
              NbNormalCables = NbNormalCables + 1
            Case ConPt.ParentConnectionObject IsNot Nothing
              NbConObjs = NbConObjs + 1
            Case ConPt.ParentCableIndicator IsNot Nothing
              NbCbLeads = NbCbLeads + 1
          End Select
        Next
        ' Two wire ends plus exactly one other item from the counted categories form a
        ' pass-through. Every other three-point combination ends the branch.
        If NbConObjs = 2 AndAlso NbNormalCables + NbVirtuals + NbCbLeads = 1 Then
          Return False
        Else
          Return True
        End If
      Case ValidConnectionPoints.Count > 3
        'Sure bransh point
        Return True
      Case Else
        For Each ConPt As VeltaNoConnectionPoint In ValidConnectionPoints.List
          If ConPt.ParentConnectionObject Is Nothing AndAlso ConPt.ParentOPR Is Nothing AndAlso ConPt.ParentCableIndicator Is Nothing Then
            'Sure bransh point
            Return True
          End If
        Next
        'Maybe end of branch
        Return False
    End Select
  End Function
  '~~~
  Public Function GetOverlappingConnectionPoints() As VeltaNoDictionary
    Try
      If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Index(TopLevelParentGraphicalObject)) = False Then
        'Very odd... should be fixed at load time
        TopLevelParentGraphicalObject.ListConnectionPointsByPosition(TopLevelParentGraphicalObject.ListAllConnectionPoints())
      End If
      Return TopLevelParentGraphicalObject.ConnectionPointPositionList(Index(TopLevelParentGraphicalObject))
    Catch ex As Exception
      Return New VeltaNoDictionary
    End Try
  End Function
  '~~~
  Public Function GetConnectedConnectionPoints(Optional ProcessedConnectionPoints As HashSet(Of String) = Nothing, Optional WorkBlockConnectionPoints As List(Of VeltaNoConnectionPoint) = Nothing, Optional FlowThrough As Boolean = True, Optional ThrougConnectionsOnly As Boolean = False) As List(Of VeltaNoConnectionPoint)
    Dim ConPtPos As VeltaNoDictionary
    If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Index(TopLevelParentGraphicalElement)) Then
      ConPtPos = TopLevelParentGraphicalObject.ConnectionPointPositionList(Index(TopLevelParentGraphicalElement))
    Else
      Return New List(Of VeltaNoConnectionPoint)
    End If
    If ProcessedConnectionPoints Is Nothing Then
      ProcessedConnectionPoints = New HashSet(Of String)
    End If
    If ProcessedConnectionPoints.Contains(ID) Then
      Return WorkBlockConnectionPoints
    End If
    ProcessedConnectionPoints.Add(ID)
    If WorkBlockConnectionPoints Is Nothing Then
      WorkBlockConnectionPoints = New List(Of VeltaNoConnectionPoint)
    End If
    Dim CurConn As VeltaNoConnection = TryCast(Parent(False), VeltaNoConnection)
    Dim CurOPR As VeltaNoOPR = TryCast(Parent(False), VeltaNoOPR)
    Dim CurWorkBlock As VeltaNoWorkBlock = TryCast(Parent(False), VeltaNoWorkBlock)
    Dim CurCnPtBlock As VeltaNoConnectionPointBlock = TryCast(Parent(False), VeltaNoConnectionPointBlock)
    Dim CurCnPrtGroup As VeltaNoConnectionPortGroup = Nothing
    If RepresentedConnectionPort IsNot Nothing Then
      CurCnPrtGroup = RepresentedConnectionPort.AssociatedConnectionPortGroup
    End If
    Select Case True
      Case CurConn IsNot Nothing
        Dim CnPtOther As VeltaNoConnectionPoint = CurConn.GetOtherConnectionPoint(Me)
        If Not ProcessedConnectionPoints.Contains(CnPtOther.ID) Then
          WorkBlockConnectionPoints = CnPtOther.GetConnectedConnectionPoints(ProcessedConnectionPoints, WorkBlockConnectionPoints, FlowThrough, False)
        End If
      Case CurOPR IsNot Nothing
        ' Each linked OPR's first connection point continues the search, keeping the caller's
        ' ThrougConnectionsOnly setting.
        For Each LinkedOPR As VeltaNoOPR In CurOPR.LinkedOPRs.List
          If Not LinkedOPR Is Me Then
            If LinkedOPR.ConnectionPoints.Count > 0 Then
              Dim LinkedCnPt As VeltaNoConnectionPoint = CType(LinkedOPR.ConnectionPoints.List(0), VeltaNoConnectionPoint)
              WorkBlockConnectionPoints = LinkedCnPt.GetConnectedConnectionPoints(ProcessedConnectionPoints, WorkBlockConnectionPoints, FlowThrough, ThrougConnectionsOnly)
            End If
          End If
        Next
      ' A block point inside a flow-through port group, when the caller allows flow-through,
      ' continues from the linked point of every port in the group. The point itself is recorded
      ' only when its port's group holds a single port. Outside such a group the block point is
      ' simply recorded.
      Case CurWorkBlock IsNot Nothing OrElse CurCnPtBlock IsNot Nothing
        If CurCnPrtGroup IsNot Nothing AndAlso CurCnPrtGroup.FlowThrough AndAlso FlowThrough Then
          For Each GroupedPort As VeltaNoConnectionPort In CurCnPrtGroup.GroupedConnectionPorts.List
            If GroupedPort.LinkedConnectionPoint IsNot Nothing Then
              If GroupedPort.AssociatedConnectionPortGroup.GroupedConnectionPorts.Count = 1 Then
                WorkBlockConnectionPoints.Add(Me)
              End If
              WorkBlockConnectionPoints = GroupedPort.LinkedConnectionPoint.GetConnectedConnectionPoints(ProcessedConnectionPoints, WorkBlockConnectionPoints, FlowThrough, False)
            End If
          Next
        Else
          WorkBlockConnectionPoints.Add(Me)
        End If
    End Select
    For Each CnPnt As VeltaNoConnectionPoint In ConPtPos.List
      If Not ProcessedConnectionPoints.Contains(CnPnt.ID) Then
        ' A co-located point is followed when it sits on a connection object, or when the caller
        ' did not ask for wires only.
        If CnPnt.ParentConnectionObject IsNot Nothing OrElse Not ThrougConnectionsOnly Then
          WorkBlockConnectionPoints = CnPnt.GetConnectedConnectionPoints(ProcessedConnectionPoints, WorkBlockConnectionPoints, FlowThrough, False)
        End If
      End If
    Next
    Return WorkBlockConnectionPoints
  End Function
  '~~~
  Private Function IsEndOfHarnessContent(ByRef EndOfHarnessContentConnectionPoint As VeltaNoConnectionPoint) As Boolean
    Try
      Dim ConPtPos As VeltaNoDictionary
      If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Index(TopLevelParentGraphicalElement)) = True Then
        ConPtPos = TopLevelParentGraphicalObject.ConnectionPointPositionList(Index(TopLevelParentGraphicalElement))
      Else
        Return True
      End If
      If ConPtPos Is Nothing OrElse ConPtPos.Count = 0 Then
        Return True
      Else
        For Each ConPt As VeltaNoConnectionPoint In ConPtPos.List
          If ConPt.ParentWorkBlock IsNot Nothing Then
            If ConPt.ParentWorkBlock.RepresentedWorkObject IsNot Nothing Then
              EndOfHarnessContentConnectionPoint = ConPt
              Return Not ConPt.ParentWorkBlock.RepresentedWorkObject.IncludeInHarness
            End If
          End If
        Next
        Return False
      End If
    Catch ex As Exception
      Return True
    End Try
  End Function
#End Region

#Region "Selected drawing"
  ''' <summary>
  ''' Selection drawing is left entirely to the base class.
  ''' </summary>
  Public Overrides Sub DrawSelected(Context As VeltaNoDictionary, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, BackColor As Color, ForActiveView As Boolean, Optional MouseDelta As Point = Nothing, Optional DrawParentGrouping As Boolean = True, Optional DrawConstructionPoints As Boolean = True, Optional ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
    MyBase.DrawSelected(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, MouseDelta, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
  End Sub
#End Region

#Region "Evaluate Query"
  ''' <summary>
  ''' Query names are compared with upper-case constants; the .ToUpper forms expand to names such as
  ''' GETCONNECTIONS. Any other name goes to the base class, whose result replaces QueryResult.
  ''' </summary>
  Public Overrides Function EvaluateQuery(BaseQuery As String, QueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
    Dim Result As New List(Of VeltaNoObject)
    Select Case BaseQuery
      Case "CONNECTIONS", "GetConnections".ToUpper
        QueryResult.ResultList = GetConnections()
      Case "REPRESENTEDPORT", "GETCONNECTIONPORT"
        QueryResult.ResultList = GetConnectionPort()
      Case "GETTEXTS"
        QueryResult.ResultList = GetTexts()
      Case "GETNETBRANCH", "GETNETBRANCHES"
        QueryResult.ResultList = GetNetBranches()
      Case "GetWorkBlocksConnectedOnPoint".ToUpper
        QueryResult.ResultList = GetWorkBlocksConnectedOnPoint()
      Case "GetOpposedConnectionPoint".ToUpper
        QueryResult.ResultList = GetOpposedConnectionPoint()
      Case Else
        QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
    End Select
    Return QueryResult
  End Function
  ''' <summary>
  ''' Gives one result only when this point is on a work block and exactly one connection meets it.
  ''' Two wires meeting here give an empty list. The block finds the opposed point using that
  ''' connection's orientation.
  ''' </summary>
  Private Function GetOpposedConnectionPoint() As List(Of VeltaNoObject)
    Dim Result As New List(Of VeltaNoObject)
    Dim ParentWorkBock As VeltaNoWorkBlock = ParentWorkBlock
    If ParentWorkBock Is Nothing Then
      Return Result
    End If
    Dim Dic_Connections As Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection) = GetConnectedConnections()
    If Dic_Connections.Count <> 1 Then
      Return Result
    End If
    Dim Connection As VeltaNoConnection = Dic_Connections.Values(0)
    Dim ConnecionPoint As VeltaNoConnectionPoint = ParentWorkBock.GetOpposedConnectionPoint(Connection, Me, Connection.Orientation(TopLevelParentGraphicalElement))
    If ConnecionPoint IsNot Nothing Then
      Result.Add(ConnecionPoint)
    End If
    Return Result
  End Function

  ''' <summary>
  ''' Returns the block points at this position as query results, including this point when it is
  ''' itself on a block.
  ''' </summary>
  Private Function GetWorkBlocksConnectedOnPoint() As List(Of VeltaNoObject)
    Dim Result As New List(Of VeltaNoObject)
    Try
      For Each CnPnt As VeltaNoConnectionPoint In ConnectedWorkBlocksConnectionPoints.List
        Result.Add(CnPnt)
      Next
    Catch ex As Exception
      Result = New List(Of VeltaNoObject)
    End Try
    Return Result
  End Function
  '~~~
  Private Function GetNetBranches() As List(Of VeltaNoObject)
    Dim Result As New List(Of VeltaNoObject)
    Try
      For Each CnPntAndCn As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In GetConnectedConnections()
        Dim Cn As VeltaNoConnection = CnPntAndCn.Value
        For Each NetBranch As VeltaNoNetBranch In Cn.AssociatedNetBranches.List
          If Result.Contains(NetBranch) = False Then
            Result.Add(NetBranch)
          End If
        Next
      Next
    Catch ex As Exception
      Result = New List(Of VeltaNoObject)
    End Try
    Return Result
  End Function
  '~~~
  Public Function GetTexts() As List(Of VeltaNoObject)
    Dim Result As New List(Of VeltaNoObject)
    For Each WorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
      Dim Text As VeltaNoTextObject = TryCast(WorkObject, VeltaNoTextObject)
      If Text IsNot Nothing Then
        Result.Add(Text)
      End If
    Next
    Return Result
  End Function
  '~~~
  Private Function GetConnectionPort() As List(Of VeltaNoObject)
    Dim Result As New List(Of VeltaNoObject)
    If RepresentedConnectionPort IsNot Nothing Then
      Result.Add(RepresentedConnectionPort)
    End If
    Return Result
  End Function
#End Region

#Region "MapWith"
  ''' <summary>
  ''' Only the represented work object of the parent work block is remapped, with False, after an
  ''' optional cache reset of the block.
  ''' </summary>
  Private Sub MapWithParentWorkBlock(Optional ByVal ResetParentWorkBlockCashedValues As Boolean = False)
    If ParentWorkBlock Is Nothing Then
      Return
    End If
    If ResetParentWorkBlockCashedValues Then
      ParentWorkBlock.ResetCashedValues(True)
    End If
    If ParentWorkBlock.RepresentedWorkObject IsNot Nothing Then ParentWorkBlock.RepresentedWorkObject.MapWithWorkBlock(ParentWorkBlock, False)
  End Sub
#End Region

#Region "PropertyUpdate"
  ''' <summary>
  ''' The base update runs first. A point on a connection that is not a position point then resets
  ''' its connection's caches. Each cached definition below is cleared only when it is the same
  ''' object as the changed definition, which forces only that value to reload.
  ''' </summary>
  Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
    MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
    'This code belongs to update cash property and is not changing object property content
    If ParentConnectionObject IsNot Nothing AndAlso IsPosition = False Then
      ParentConnectionObject.ResetCashedValues(True)
    End If

    If ReferencePropertyDefinition Is _CashedAllowAutoconnectPropertyDefinition Then
      _CashedAllowAutoconnectPropertyDefinition = Nothing
    End If

    If ReferencePropertyDefinition Is _CashedDefaultLabelPropertyDefinition Then
      _CashedDefaultLabelPropertyDefinition = Nothing
    End If

    If ReferencePropertyDefinition Is _CashedAssociatedNumberingFormatPropertyDefinition Then
      _CashedAssociatedNumberingFormatPropertyDefinition = Nothing
    End If

    If ReferencePropertyDefinition Is _CashedImplementsConnectionPortPropertyDefinition Then
      _CashedImplementsConnectionPortPropertyDefinition = Nothing
    End If

    If ReferencePropertyDefinition Is _CashedLinkedPortObjectIDPropertyDefinition Then
      _CashedLinkedPortObjectIDPropertyDefinition = Nothing
    End If
  End Sub
#End Region

#Region "VeltaNoSpecificProcedure"
  ''' <summary>
  ''' Euclidean distance in drawing units: a point at (0,0) and a source at (3,4) give 5.
  ''' </summary>
  Public Function GetDistanceFrom(RootGraphicalElement As VeltaNoGraphicalElement, SourcePoint As Point) As Double
    Dim DeltaX As Integer = SourcePoint.X - ConnectionPointPosition(RootGraphicalElement).X
    Dim DeltaY As Integer = SourcePoint.Y - ConnectionPointPosition(RootGraphicalElement).Y
    Return Math.Sqrt(Math.Pow(DeltaY, 2) + Math.Pow(DeltaX, 2))
  End Function

  ''' <summary>
  ''' Picks the OPR class for a point on a connection, by the connection's orientation and which end
  ''' this is. Orientation 0 or 180 compares X: a point at X 10 with the other end at X 50 gets
  ''' "Horizontal-Left OPR". Orientation 90 or 270 compares Y, and the lower Y gets "Vertical-Bottom
  ''' OPR". Any other orientation, or a point not on a connection, gives Nothing.
  ''' </summary>
  Public Function GetOPRTypeToInsert() As VeltaNoClass
    If ParentConnectionObject IsNot Nothing Then
      Dim OPRType As VeltaNoClass = Nothing
      Dim ConOrientation As Single = ParentConnectionObject.Orientation(TopLevelParentGraphicalElement)
      Select Case True
        Case ConOrientation = 0 OrElse ConOrientation = 180
          Dim OtherConnectionPoint As VeltaNoConnectionPoint = ParentConnectionObject.GetOtherConnectionPoint(Me)
          If ConnectionPointPosition(TopLevelParentGraphicalElement).X < OtherConnectionPoint.ConnectionPointPosition(TopLevelParentGraphicalElement).X Then
            OPRType = Environment(True).GetClassByName("Horizontal-Left OPR")
          Else
            OPRType = Environment(True).GetClassByName("Horizontal-Right OPR")
          End If
        Case ConOrientation = 90 OrElse ConOrientation = 270
          Dim OtherConnectionPoint As VeltaNoConnectionPoint = ParentConnectionObject.GetOtherConnectionPoint(Me)
          If ConnectionPointPosition(TopLevelParentGraphicalElement).Y < OtherConnectionPoint.ConnectionPointPosition(TopLevelParentGraphicalElement).Y Then
            OPRType = Environment(True).GetClassByName("Vertical-Bottom OPR")
          Else
            OPRType = Environment(True).GetClassByName("Vertical-Top OPR")
          End If
      End Select
      Return OPRType
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Points on a connection object never get template texts; all other points use the base
  ''' behaviour.
  ''' </summary>
  Protected Overrides Sub CreateTextObjectsFromTemplates()
    If ParentConnectionObject IsNot Nothing Then Return
    MyBase.CreateTextObjectsFromTemplates()
  End Sub


  ''' <summary>
  ''' Copies the port's work ID into DefaultLabel and its ObjectID into LinkedPortObjectID. Each
  ''' setter skips a write when the value is unchanged. A Nothing port, or one without a work ID
  ''' property, changes nothing.
  ''' </summary>
  Public Sub SyncDefaultLabelWithConnectionPortID(SourceConnectionPort As VeltaNoConnectionPort)
    If SourceConnectionPort Is Nothing Then
      Return
    End If
    If SourceConnectionPort.WorkIDProperty Is Nothing Then
      Return
    End If
    DefaultLabel = SourceConnectionPort.WorkIDProperty.GetValue(SourceConnectionPort)
    LinkedPortObjectID = SourceConnectionPort.ObjectID
  End Sub

  ''' <summary>
  ''' Area selection for the child texts. Unlike HitTest, every text is tested with its own copy of
  ''' the context. Any exception stops the loop silently, so texts tested before the failure keep
  ''' their entries in AlreadySelectedGraphicalContexts.
  ''' </summary>
  Public Sub SelectionAreaHitTestForChildrenText(GraphicalContext As VeltaNoDictionary, SelectionArea As Rectangle, ShowEmptyAttributeNames As Boolean, ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList)
    Try
      For Each GraphicalChildObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
        Dim _GraphicalChildObject As VeltaNoTextObject = TryCast(GraphicalChildObject, VeltaNoTextObject)
        If _GraphicalChildObject IsNot Nothing Then
          Dim NewCtx As New VeltaNoDictionary(GraphicalContext)
          NewCtx.Add(_GraphicalChildObject)
          _GraphicalChildObject.SelectionAreaHitTest(NewCtx, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
        End If
      Next
    Catch ex As Exception

    End Try
  End Sub
#End Region

End Class
