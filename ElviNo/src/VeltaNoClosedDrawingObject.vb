' Reads a closed shape's line and fill settings from named class property definitions and caches
' them. Each getter fetches its definition with [Class](name, True), converts the stored text, and
' keeps the definition reference as a validity marker: Nothing means the cached value must be read
' again. Setters write text through SetValue. DrawLine then updates its cache in place, while the
' other setters clear the marker so the next get reads again. ResetCashedValues and
' UpdateCashedProperty clear the markers, and UpdateCashedProperty also resets the graphical
' caches. This class adds no drawing path and never reports a selection hit.
Imports WW.Cad.Model.Entities

Public Class VeltaNoClosedDrawingObject
  Inherits VeltaNoDrawingObject

#Region " Class members "

  Private _CashedDrawLinePropertyDefinition As VeltaNoPropertyDefinition
  Private _CashedFillColorPropertyDefinition As VeltaNoPropertyDefinition
  Private _CashedFillColorTransparencyPropertyDefinition As VeltaNoPropertyDefinition

#End Region

#Region " Constructors "

  ''' <summary>
  ''' Creates a blank object, not registered inside any parent, used to create objects for import
  ''' </summary>
  ''' <param name="BlankCreationFlag">Blank creation flag</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
    MyBase.New(BlankCreationFlag)
    _CashedDrawLinePropertyDefinition = Nothing
    ' _CashedFillPropertyDefinition is an auto-property, so it is cleared through the property
    ' rather than a field.
    _CashedFillPropertyDefinition = Nothing
    _CashedFillColorPropertyDefinition = Nothing
    _CashedFillColorTransparencyPropertyDefinition = Nothing
  End Sub

  Public Sub New(ByVal Parent As VeltaNoObject, _
                 Optional ByVal GraphicalClassName As String = "", _
                 Optional ByVal IsSystem As Boolean = False, _
                 Optional ByVal [ReadOnly] As Boolean = False, _
                 Optional ByVal FromDerivedClass As Boolean = False)

    ' Execute common initializations + gives back control to parent
    MyBase.New(Parent, GraphicalClassName, IsSystem, [ReadOnly], True)
    _CashedDrawLinePropertyDefinition = Nothing
    _CashedFillPropertyDefinition = Nothing
    _CashedFillColorPropertyDefinition = Nothing
    _CashedFillColorTransparencyPropertyDefinition = Nothing

    ' Add this object to the children list of the parent
    If Not FromDerivedClass Then
      ' When FromDerivedClass is True, the parent is not told of the new child here, and the
      ' calling derived constructor is left to do it.
      Parent.RaiseEvent_ObjectChildAdded(Me)
    End If

  End Sub

#End Region

#Region " Class properties "

  Public Overrides Property DrawLine() As Boolean
    Get
      ' A Nothing definition means the cached value is stale. Any stored text other than
      ' cstVeltaNoTRUE reads as False.
      If _CashedDrawLinePropertyDefinition Is Nothing Then
        _CashedDrawLinePropertyDefinition = [Class]("Draw line", True)
        Dim DrawLineAsText As String = _CashedDrawLinePropertyDefinition.GetValue(Me, True)
        If DrawLineAsText = cstVeltaNoTRUE Then _CashedDrawLine = True Else _CashedDrawLine = False
      End If
      Return _CashedDrawLine
    End Get
    Set(ByVal Value As Boolean)
      ' The definition and _CashedDrawLine are both set here, so the next get returns Value
      ' without reading the stored text again.
      _CashedDrawLinePropertyDefinition = [Class]("Draw line", True)
      Select Case Value
        Case True : _CashedDrawLinePropertyDefinition.SetValue(Me, cstVeltaNoTRUE, True, False)
        Case Else : _CashedDrawLinePropertyDefinition.SetValue(Me, cstVeltaNoFALSE, True, False)
      End Select
      _CashedDrawLine = Value
    End Set
  End Property

  ''' <summary>
  ''' These auto-properties hold the Fill cache and its validity marker, and unlike the private
  ''' fields they are public.
  ''' </summary>
  Public Property _CashedFill() As Boolean

  Public Property _CashedFillPropertyDefinition() As VeltaNoPropertyDefinition

  Public Overloads Overrides Property Fill() As Boolean
    Get
      If _CashedFillPropertyDefinition Is Nothing Then
        _CashedFillPropertyDefinition = [Class]("Fill", True)
        Dim FillAsText As String = _CashedFillPropertyDefinition.GetValue(Me, True)
        If FillAsText = cstVeltaNoTRUE Then _CashedFill = True Else _CashedFill = False
      End If
      Return _CashedFill
    End Get
    Set(ByVal Value As Boolean)
      Select Case Value
        Case True : [Class]("Fill", True).SetValue(Me, cstVeltaNoTRUE, True, False)
        Case Else : [Class]("Fill", True).SetValue(Me, cstVeltaNoFALSE, True, False)
      End Select
      ' Clearing the marker makes the next Fill get read back the text just stored rather than
      ' trust Value.
      _CashedFillPropertyDefinition = Nothing
    End Set
  End Property

  Public Overrides Property FillColor() As System.Drawing.Color
    Get
      If _CashedFillColorPropertyDefinition Is Nothing Then
        _CashedFillColorPropertyDefinition = [Class]("Fill color", True)
        ' The stored text is the signed ARGB integer written by the setter, and CInt throws if the
        ' text is not numeric.
        _CashedFillColor = System.Drawing.Color.FromArgb(CInt(_CashedFillColorPropertyDefinition.GetValue(Me, True)))
        ' The stored alpha is discarded and FillColorTransparency supplies it, so stored -16776961
        ' (opaque blue) with transparency 128 becomes ARGB(128, 0, 0, 255).
        _CashedFillColor = System.Drawing.Color.FromArgb(FillColorTransparency, _CashedFillColor)
        ' The dark-mode adjustment is baked into the cache, so a change to DarkMode or IsPrinting
        ' shows only after the marker is cleared.
        If Not Session.IsPrinting AndAlso Session.DarkMode Then
          _CashedFillColor = VeltaNoCommonControlTools.GetDarkModeColorForFillColor(_CashedFillColor)
        End If
      End If
      ' Monochrome conversion runs on every get and is never cached. It averages R, G and B, so
      ' (200, 100, 30) gives gray 110, and because FromArgb(r, g, b) is used the result is opaque.
      If Session.IsPrinting AndAlso Session.PrintToMonochrome Then
        Dim grayScale As Integer = CInt((Convert.ToInt32(_CashedFillColor.R) + Convert.ToInt32(_CashedFillColor.G) + Convert.ToInt32(_CashedFillColor.B)) / 3)
        Return System.Drawing.Color.FromArgb(grayScale, grayScale, grayScale)
      End If
      Return _CashedFillColor
    End Get
    Set(ByVal value As System.Drawing.Color)
      [Class]("Fill color", True).SetValue(Me, (value.ToArgb.ToString), True, False)
      _CashedFillColorPropertyDefinition = Nothing
    End Set
  End Property

  Public Overrides Property FillColorTransparency() As Integer
    Get
      If _CashedFillColorTransparencyPropertyDefinition Is Nothing Then
        _CashedFillColorTransparencyPropertyDefinition = [Class]("Fill color transparency", True)
        _CashedFillColorTransparency = CInt(_CashedFillColorTransparencyPropertyDefinition.GetValue(Me, True))
      End If
      Return _CashedFillColorTransparency
    End Get
    Set(ByVal value As Integer)
      ' Clamped to the 0 to 255 alpha range before storing, so 300 is stored as "255" and -5 as
      ' "0".
      If value < 0 Then value = 0
      If value > 255 Then value = 255
      [Class]("Fill color transparency", True).SetValue(Me, value.ToString, True, False)
      _CashedFillColorTransparencyPropertyDefinition = Nothing
    End Set
  End Property

  Public Overrides ReadOnly Property Proportionality As Single
    Get
      Return 1
    End Get
  End Property

#End Region

#Region " Get drawing path "

  ''' <summary>
  ''' Get display rectangle
  ''' </summary>
  ''' <returns>Displayed rectangle</returns>
  ''' <remarks></remarks>
  Protected Overrides Function GetDisplayedArea() As Rectangle
    Dim rFloat As RectangleF = DrawingPath.GetBounds
    Return New Rectangle(CInt(rFloat.Location.X), CInt(rFloat.Location.Y), CInt(rFloat.Width), CInt(rFloat.Height))
  End Function

  Protected Overrides Function GetDrawingPath(Optional ByVal ZoomRatio As Single = 1.0!) As Drawing2D.GraphicsPath
    ' No path is produced at this level.
    Return Nothing
  End Function

#End Region

  Public Overrides Function SelectionAreaHitTest(ByVal GraphicalContext As VeltaNoDictionary, ByVal SelectionArea As Rectangle, ByVal ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As SelectionAreaResults
    ' A selection rectangle never selects this object at this level.
    Return SelectionAreaResults.None
  End Function

  Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
    SyncLock Me
      ' If the base declines the reset, these markers are kept and False is passed on.
      If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
      _CashedDrawLinePropertyDefinition = Nothing
      _CashedFillPropertyDefinition = Nothing
      _CashedFillColorPropertyDefinition = Nothing
      _CashedFillColorTransparencyPropertyDefinition = Nothing
      Return True
    End SyncLock
  End Function

  Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
    MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
    ' Matching is by reference against the definitions currently cached. On a match the cached
    ' value is invalidated and the graphical caches are reset, so the next draw uses the new
    ' value.
    Select Case True
      Case ReferencePropertyDefinition Is _CashedDrawLinePropertyDefinition
        _CashedDrawLinePropertyDefinition = Nothing
        ResetGraphicalCashes(False, Nothing)
      Case ReferencePropertyDefinition Is _CashedFillPropertyDefinition
        _CashedFillPropertyDefinition = Nothing
        ResetGraphicalCashes(False, Nothing)
      Case ReferencePropertyDefinition Is _CashedFillColorPropertyDefinition
        _CashedFillColorPropertyDefinition = Nothing
        ResetGraphicalCashes(False, Nothing)
      Case ReferencePropertyDefinition Is _CashedFillColorTransparencyPropertyDefinition
        _CashedFillColorTransparencyPropertyDefinition = Nothing
        ResetGraphicalCashes(False, Nothing)
    End Select
  End Sub

  Public Overrides Sub FormatPainterPaste(ByVal SourceGraphicalObject As VeltaNoGraphicalObject)
    Try
      MyBase.FormatPainterPaste(SourceGraphicalObject)
      ' A source that is not a closed drawing object receives only the base class formatting.
      Dim Src As VeltaNoClosedDrawingObject = TryCast(SourceGraphicalObject, VeltaNoClosedDrawingObject)
      If Src Is Nothing Then Exit Sub

      ' At this level only DrawLine is copied. Exceptions from the base call or the assignment are
      ' caught and ignored, so the paste never throws to its caller.
      Me.DrawLine = Src.DrawLine

    Catch ex As Exception

    End Try
  End Sub

End Class
