' Represents a text label on a drawing. Its value and every style setting (font, size, colours,
' alignment, contour, fill, word wrap) are stored as named properties of the object's class, and
' each one is cached lazily behind its property definition. Setters write the class property and
' clear the matching definition so the next read reloads it. ResetCashedValues,
' ResetGraphicalCashes and UpdateCashedProperty drop cached definitions and dispose cached GDI+
' paths, brushes, pens and fonts. GetGraphicsPath turns the text into a vertically mirrored
' outline and, as a side effect, rebuilds the contour rectangle that drawing, hit testing and
' export reuse, each after rotating, scaling and offsetting a clone for the current context.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public Class VeltaNoTextObject

    Inherits VeltaNoGraphicalObject

    ''' <summary>
    ''' Passes the blank-creation flag straight to the base and sets nothing text-specific, so every
    ''' style property is read from the class definitions the first time a getter runs.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)

        MyBase.New(BlankCreationFlag)

    End Sub

    ''' <summary>
    ''' Builds a text of class "Text" at Position. _InCreation stays True while position, value and
    ''' size are set, so Draw skips the half-built object, and it is cleared before the parent is
    ''' notified. The default Fontsize of 200 is stored as "20", because the FontSize setter divides
    ''' by ten.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal TextValue As String, ByVal Position As Point, Optional ByVal Fontsize As Integer = 200, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, "Text", IsSystem, [ReadOnly], True, Nothing)
        'constructeur


        _InCreation = True
        Me.SetPosition(Position, False)

        Me.Value = TextValue
        Me.FontSize = Fontsize
        _InCreation = False

        ' Callers passing FromDerivedClass = True skip ObjectChildAdded here and leave the
        ' notification of the parent to the caller.
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub

    ''' <summary>
    ''' Same sequence as the previous constructor, but the caller-chosen ClassName is passed to the
    ''' base instead of "Text".
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal ClassName As String, ByVal TextValue As String, ByVal Position As Point, Optional ByVal Fontsize As Integer = 200, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, ClassName, IsSystem, [ReadOnly], True, Nothing)
        'constructeur


        _InCreation = True
        Me.SetPosition(Position, False)

        Me.Value = TextValue
        Me.FontSize = Fontsize
        _InCreation = False

        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub

    ''' <summary>
    ''' Sets no position, value or size and leaves _InCreation True, so Draw and DrawMaxWidth ignore
    ''' the object until the flag is cleared, for example by ResetInCreation.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject)
        'Ce constructeur est appeler par le ksysme lorsque l'on coige un fichier
        MyBase.New(Parent, "Text", False, False, True, Nothing)
        _InCreation = True
    End Sub

    ''' <summary>
    ''' Same as the constructor above but with an explicit class name; _InCreation is also left True
    ''' here.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal ClassName As String) 'Minimum parameter constructor
        MyBase.New(Parent, ClassName, False, False, True, Nothing)
        _InCreation = True
    End Sub

    ''' <summary>
    ''' Creates a text of the source's class, copies its stored position and the values returned by
    ''' its getters, and clears the creation flag. Unlike the other full constructors it raises no
    ''' ObjectChildAdded on the parent.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SourceText As VeltaNoTextObject)
        'constructeur
        MyBase.New(Parent, SourceText.Class.Name, False, False, True, Nothing)

        Me.SetPosition(SourceText.StoredPosition, False)
        Me.InCreation = False

        ' Value is read with ProcessQuery left at True, and the copy stores that result rather
        ' than the unprocessed property value.
        Me.Value = SourceText.Value

        ' Each style comes from the source's getter, so the copy stores display-adjusted results:
        ' with a TextSizeAdjustment of 1.5, a stored size of "20" reads as 300 and is written back
        ' as "30". Colours likewise arrive after any dark-mode conversion.
        Me.Color = SourceText.Color
        Me.Font = SourceText.Font
        Me.FontSize = SourceText.FontSize
        Me.Alignment = SourceText.Alignment
        Me.Bold = SourceText.Bold
        Me.Italic = SourceText.Italic
        Me.Strikeout = SourceText.Strikeout
        Me.Underlined = SourceText.Underlined
        Me.AllowRotate = SourceText.AllowRotate
        Me.ShouldDrawContour = SourceText.ShouldDrawContour
        Me.ContourColor = SourceText.ContourColor
        Me.ContourLineStyle = SourceText.ContourLineStyle
        Me.ContourLineWidth = SourceText.ContourLineWidth
        Me.Fill = SourceText.Fill
        Me.FillColor = SourceText.FillColor
        Me.OpaqueBackground = SourceText.OpaqueBackground

    End Sub

#Region "Variables"

    ''' <summary>
    ''' Margin in path units added on every side of the text bounds to form the contour rectangle.
    ''' GetStringWidth adds it twice, so measured widths match contour widths.
    ''' </summary>
    Private Shared _ContourOffSet As Integer = 75
#End Region

#Region "Calculation related Properties"

    Private ReadOnly Property CurrentUI As VeltaNoInterfaces.IVeltaNoUI
        Get
            Return _CurrentUI
        End Get
    End Property

    ''' <summary>
    ''' The setter discards the assigned value, so the reported state cannot be changed from
    ''' outside.
    ''' </summary>
    Public Overrides Property Closed As Boolean
        Get
            'Un texte, et donc un objet avec Fill, nest jamais ouvert, mme lorsque la ligne appartient  un polygone
            'et quil est consid comme une simple reference
            'Sinon, cela cassrait laffichage du Fill
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' A text inside a non-root list item takes its path from that item's per-object cache unless
    ''' ListItemCash asks for this object's own cache. Otherwise the path is built once by
    ''' GetGraphicsPath and kept until a reset disposes it. ShowEmptyAttributesNames only affects
    ''' the build that fills the cache; later calls return the cached path whatever they pass.
    ''' </summary>
    Public ReadOnly Property TextGraphicsPath(Optional ByVal ListItemCash As Boolean = False, Optional ByVal ShowEmptyAttributesNames As Boolean = False) As GraphicsPath
        Get
            If Me.ParentListItem IsNot Nothing AndAlso Not ListItemCash AndAlso Not Me.ParentListItem.IsRootObject Then
                Return Me.ParentListItem.CashedtextGraphicsPathsPerListedObject.GetGraphicsPathForItemText(Me)
            Else
                If _CashedTextGraphicsPath Is Nothing Then
                    _CashedTextGraphicsPath = GetGraphicsPath(ShowEmptyAttributeNames:=ShowEmptyAttributesNames)
                End If
                Return _CashedTextGraphicsPath
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the word-wrap handle as three separate diagonal strokes in a top corner of the
    ''' contour bounds: top-right for Left and Center alignment, top-left for every other alignment.
    ''' With bounds Right = 1000 and Y = 0, the Left case yields (900,20)-(980,100),
    ''' (930,20)-(980,70) and (960,20)-(980,40). StartFigure after each line keeps the strokes from
    ''' being joined. IsMouseOverMaxWidthHandle tests a 130-unit square in the same corner.
    ''' </summary>
    Private Function GetWordWrapHandleGraphicsPath() As System.Drawing.Drawing2D.GraphicsPath
        Dim TmpGraphicsPath As New Drawing2D.GraphicsPath
        Dim ContourRectangle As RectangleF = Me.ContourPath.GetBounds
        Select Case Me.Alignment
            Case TextAlignments.Left, TextAlignments.Center
                'On sassure que le contour soit assez grand
                Dim Start As New Point(ContourRectangle.Right - 100, ContourRectangle.Y + 20)
                Dim [Stop] As New Point(ContourRectangle.Right - 20, ContourRectangle.Y + 100)

                TmpGraphicsPath.AddLine(Start, [Stop])
                TmpGraphicsPath.StartFigure()

                Dim Start2 As New Point(ContourRectangle.Right - 70, ContourRectangle.Y + 20)
                Dim [Stop2] As New Point(ContourRectangle.Right - 20, ContourRectangle.Y + 70)

                TmpGraphicsPath.AddLine(Start2, [Stop2])
                TmpGraphicsPath.StartFigure()

                Dim Start3 As New Point(ContourRectangle.Right - 40, ContourRectangle.Y + 20)
                Dim [Stop3] As New Point(ContourRectangle.Right - 20, ContourRectangle.Y + 40)

                TmpGraphicsPath.AddLine(Start3, [Stop3])
                TmpGraphicsPath.StartFigure()
            Case Else
                'On sassure que le contact soit assez grand
                Dim Start As New Point(ContourRectangle.X + 20, ContourRectangle.Y + 100)
                Dim [Stop] As New Point(ContourRectangle.X + 100, ContourRectangle.Y + 20)

                TmpGraphicsPath.AddLine(Start, [Stop])

                TmpGraphicsPath.StartFigure()
                Dim Start2 As New Point(ContourRectangle.X + 20, ContourRectangle.Y + 70)
                Dim [Stop2] As New Point(ContourRectangle.X + 70, ContourRectangle.Y + 20)

                TmpGraphicsPath.AddLine(Start2, [Stop2])

                TmpGraphicsPath.StartFigure()
                Dim Start3 As New Point(ContourRectangle.X + 20, ContourRectangle.Y + 40)
                Dim [Stop3] As New Point(ContourRectangle.X + 40, ContourRectangle.Y + 20)

                TmpGraphicsPath.AddLine(Start3, [Stop3])

                TmpGraphicsPath.StartFigure()
        End Select

        Return TmpGraphicsPath
    End Function

    ''' <summary>
    ''' Reads the class property "Size", multiplies it by ten and, when an environment exists, by
    ''' its TextSizeAdjustment. The result is kept in an Integer field, so fractions are rounded:
    ''' stored "20" gives 200 with adjustment 1 and 250 with 1.25. Any exception during the read
    ''' returns 200.
    ''' </summary>
    Public Property FontSize As Single
        Get
            Try
                If _CashedFontSizePropertyDefinition Is Nothing Then
                    _CashedFontSizePropertyDefinition = Me.Class.Item("Size", True)
                    _CashedFontSize = Me._CashedFontSizePropertyDefinition.GetValue(Me, True)
                    _CashedFontSize *= 10
                    If Me.Environment(True) IsNot Nothing Then
                        _CashedFontSize *= Me.Environment(True).TextSizeAdjustment
                    End If
                End If

                Return _CashedFontSize
            Catch ex As Exception
                Return 200
            End Try
        End Get
        Set(ByVal value As Single)
            ' The value is divided by ten before storing, so assigning 200 stores "20". Failures
            ' are swallowed, but the definition is always cleared so the next read recomputes the
            ' size.
            Try
                value = value / 10
                Me.Class.Item("Size", True).SetValue(Me, value.ToString, True, False)
            Catch ex As Exception
            End Try
            _CashedFontSizePropertyDefinition = Nothing
        End Set
    End Property

    Private _CashedFontSizePropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedFontSize As Integer
    ''' <summary>
    ''' Builds a FontFamily from the class property "Font" and caches it. A missing property or an
    ''' unknown family name makes the constructor throw, and the getter then falls back to Arial.
    ''' </summary>
    Public Property Font As FontFamily
        Get
            If _CashedFontPropertyDefinition Is Nothing Or _CashedFont Is Nothing Then
                Try
                    _CashedFontPropertyDefinition = Me.Class.Item("Font", True)
                    _CashedFont = New FontFamily(_CashedFontPropertyDefinition.GetValue(Me, True))

                Catch ex As Exception
                    _CashedFont = New FontFamily("Arial")
                End Try
            End If
            Return _CashedFont
        End Get
        Set(ByVal value As FontFamily)
            ' Only the family name is stored. The cached family is then disposed and dropped, so
            ' the next read creates a new one from the stored name.
            Me.Class.Item("Font", True).SetValue(Me, value.Name, True, False)

            If _CashedFont IsNot Nothing Then
                _CashedFont.Dispose()
            End If
            _CashedFont = Nothing

            _CashedFontPropertyDefinition = Nothing
        End Set
    End Property
    Private _CashedFontPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedFont As FontFamily


    ''' <summary>
    ''' With ProcessQuery True the text comes from a cache filled on the first read after a reset.
    ''' With False the class property is read again on every call, which is how IsTextValueQuery
    ''' sees the stored expression. The cache is filled using the ProcessQuery flag of whichever
    ''' call finds it empty. Any failure, such as a class without a "Value" property, returns an
    ''' empty string.
    ''' </summary>
    Public Overridable Property Value(Optional ProcessQuery As Boolean = True) As String
        Get
            Try
                If _CashedTextValuePropertyDefinition Is Nothing Then
                    _CashedTextValuePropertyDefinition = Me.Class.Item("Value", True)
                    _CashedTextValue = _CashedTextValuePropertyDefinition.GetValue(Me, ProcessQuery)
                End If
                If ProcessQuery Then
                    Return _CashedTextValue
                Else
                    Return _CashedTextValuePropertyDefinition.GetValue(Me, False)
                End If

            Catch ex As Exception
                'Il arrivera un moment o lon devra compenser le manque de properties
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            ' Clearing the definition also forces the cached text to be re-read, because the
            ' getter refills both together.
            Me.Class.Item("Value", True).SetValue(Me, value, True, False)

            _CashedTextValuePropertyDefinition = Nothing

        End Set
    End Property
    Private _CashedTextValuePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedTextValue As String

    Private _TextNameCashed As Boolean = False
    Private _CashedTextName As String

    ''' <summary>
    ''' Caches the "Name" property behind a flag rather than behind its definition. In this class
    ''' the flag is cleared only by the setter and by ResetCashedValues, and the ProcessQuery
    ''' argument matters only for the read that fills the cache.
    ''' </summary>
    Public Overridable Property [Name](Optional ProcessQuery As Boolean = True) As String
        Get
            If _TextNameCashed = False Then
                _CashedTextName = Me.Class.Item("Name", True).GetValue(Me, ProcessQuery)
                _TextNameCashed = True
            End If
            Return _CashedTextName
        End Get
        Set(value As String)
            Me.Class.Item("Name", True).SetValue(Me, value, True, False)
            _TextNameCashed = False
        End Set
    End Property

    Private _CashedColor As Color = Nothing
    Private _CashedColorPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Parses the stored ARGB integer text; anything unparsable becomes black. In dark mode, and
    ''' only when not printing, the colour is converted once when it is cached, so a dark-mode
    ''' switch shows only after the definition is cleared. Monochrome printing is applied on every
    ''' read by averaging R, G and B into an opaque grey: (255, 0, 0) becomes (85, 85, 85).
    ''' </summary>
    Public Property Color As Color
        Get
            If _CashedColorPropertyDefinition Is Nothing Then
                _CashedColorPropertyDefinition = Me.Class.Item("Color", True)
                Try
                    _CashedColor = Color.FromArgb(_CashedColorPropertyDefinition.GetValue(Me, True))
                Catch ex As Exception
                    _CashedColor = Color.Black
                End Try

                If Session.DarkMode AndAlso Not Session.IsPrinting Then
                    _CashedColor = VeltaNoCommonControlTools.GetDarkModeColor(_CashedColor, False, True)
                End If
            End If


            If Session.IsPrinting AndAlso Session.PrintToMonochrome Then
                Dim Value As Integer = (Convert.ToInt32(_CashedColor.R) + Convert.ToInt32(_CashedColor.G) + Convert.ToInt32(_CashedColor.B)) / 3
                Return Color.FromArgb(Value, Value, Value)
            End If

            Return _CashedColor
        End Get
        Set(ByVal value As Color)
            ' The colour is stored as its ToArgb integer text. The full cache reset that follows
            ' drops the text brush and paths, so the next drawing uses the new colour.
            Me.Class.Item("Color", True).SetValue(Me, value.ToArgb.ToString, True, False)
            _CashedColorPropertyDefinition = Nothing
            ResetCashedValues(True)
        End Set
    End Property
    Private _CashedTextBrush As SolidBrush
    ''' <summary>
    ''' Created lazily from Color, so dark mode or monochrome printing in force at that moment is
    ''' baked into the brush until it is disposed.
    ''' </summary>
    Public ReadOnly Property TextBrush As SolidBrush
        Get
            If _CashedTextBrush Is Nothing Then
                _CashedTextBrush = New SolidBrush(Me.Color)
            End If

            Return _CashedTextBrush
        End Get
    End Property

    Private _CashedAlignment As TextAlignments
    Private _CashedAlignmentPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Stored as the strings "Left", "Center" and "Right"; any other stored text reads as Left. The
    ''' setter writes one of those three strings and resets cached values, which also drops the
    ''' cached string format and the paths that depend on alignment.
    ''' </summary>
    Public Property Alignment As TextAlignments
        Get
            If _CashedAlignmentPropertyDefinition Is Nothing Then
                _CashedAlignmentPropertyDefinition = Me.Class.Item("Alignment", True)
                Dim Value As String = _CashedAlignmentPropertyDefinition.GetValue(Me, True)

                Select Case Value
                    Case "Center"
                        _CashedAlignment = TextAlignments.Center
                    Case "Right"
                        _CashedAlignment = TextAlignments.Right
                    Case Else
                        _CashedAlignment = TextAlignments.Left
                End Select

            End If

            Return _CashedAlignment
        End Get
        Set(ByVal value As TextAlignments)

            Select Case value
                Case TextAlignments.Center
                    Me.Class.Item("Alignment", True).SetValue(Me, "Center", True, False)
                Case TextAlignments.Right
                    Me.Class.Item("Alignment", True).SetValue(Me, "Right", True, False)
                Case Else
                    Me.Class.Item("Alignment", True).SetValue(Me, "Left", True, False)
            End Select

            _CashedAlignmentPropertyDefinition = Nothing
            ResetCashedValues(True)
        End Set
    End Property

    Private _CashedBold As Boolean
    Private _CashedBoldPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Public Property Bold As Boolean
        Get
            If _CashedBoldPropertyDefinition Is Nothing Then
                _CashedBoldPropertyDefinition = Me.Class.Item("Bold", True)
                Dim Value As String = _CashedBoldPropertyDefinition.GetValue(Me, True)
                ' Any stored value other than cstVeltaNoTRUE reads as False.
                If Value = cstVeltaNoTRUE Then
                    _CashedBold = True
                Else
                    _CashedBold = False
                End If
            End If


            Return _CashedBold
        End Get
        Set(ByVal value As Boolean)
            ' Writes cstVeltaNoTRUE or cstVeltaNoFALSE. ResetCashedValues then clears the font
            ' style flag, so the next outline is built with the new style.
            Select Case value
                Case True
                    Me.Class.Item("Bold", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class.Item("Bold", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select


            _CashedBoldPropertyDefinition = Nothing
            ResetCashedValues(True)
        End Set
    End Property

    Private _CashedItalic As Boolean
    Private _CashedItalicPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Uses the same storage and caching scheme as Bold; the reset after writing makes GetFontStyle
    ''' run again.
    ''' </summary>
    Public Property Italic As Boolean
        Get
            If _CashedItalicPropertyDefinition Is Nothing Then
                _CashedItalicPropertyDefinition = Me.Class.Item("Italic", True)
                Dim Value As String = _CashedItalicPropertyDefinition.GetValue(Me, True)
                If Value = cstVeltaNoTRUE Then
                    _CashedItalic = True
                Else
                    _CashedItalic = False
                End If
            End If

            Return _CashedItalic
        End Get
        Set(ByVal value As Boolean)
            Select Case value
                Case True
                    Me.Class.Item("Italic", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class.Item("Italic", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select

            _CashedItalicPropertyDefinition = Nothing
            ResetCashedValues(True)
        End Set
    End Property

    Private _CashedStrikeout As Boolean
    Private _CashedStikeOutPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Uses the same scheme for the "Strikeout" property.
    ''' </summary>
    Public Property Strikeout As Boolean
        Get
            If _CashedStikeOutPropertyDefinition Is Nothing Then
                _CashedStikeOutPropertyDefinition = Me.Class.Item("Strikeout", True)
                Dim Value As String = _CashedStikeOutPropertyDefinition.GetValue(Me, True)
                If Value = cstVeltaNoTRUE Then
                    _CashedStrikeout = True
                Else
                    _CashedStrikeout = False
                End If
            End If

            Return _CashedStrikeout
        End Get
        Set(ByVal value As Boolean)
            Select Case value
                Case True
                    Me.Class.Item("Strikeout", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class.Item("Strikeout", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select

            _CashedStikeOutPropertyDefinition = Nothing
            ResetCashedValues(True)
        End Set
    End Property

    Private _CashedUnderlined As Boolean
    Private _CashedUnderlinedPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Uses the same scheme for the "Underlined" property.
    ''' </summary>
    Public Property Underlined As Boolean
        Get
            If _CashedUnderlinedPropertyDefinition Is Nothing Then
                _CashedUnderlinedPropertyDefinition = Me.Class.Item("Underlined", True)
                Dim Value As String = _CashedUnderlinedPropertyDefinition.GetValue(Me, True)
                If Value = cstVeltaNoTRUE Then
                    _CashedUnderlined = True
                Else
                    _CashedUnderlined = False
                End If
            End If

            Return _CashedUnderlined
        End Get
        Set(ByVal value As Boolean)
            Select Case value
                Case True
                    Me.Class.Item("Underlined", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class.Item("Underlined", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select

            _CashedUnderlinedPropertyDefinition = Nothing
            ResetCashedValues(True)
        End Set
    End Property

    Private _CashedDrawContour As Boolean
    Private _CashedDrawContourPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Read from the class property "Draw contour". When it is True, Draw strokes the contour
    ''' rectangle with ContourLinePen after painting the text.
    ''' </summary>
    Public Property ShouldDrawContour As Boolean
        Get
            If _CashedDrawContourPropertyDefinition Is Nothing Then
                _CashedDrawContourPropertyDefinition = Me.Class.Item("Draw contour", True)
                Dim Value As String = _CashedDrawContourPropertyDefinition.GetValue(Me, True)
                If Value = cstVeltaNoTRUE Then
                    _CashedDrawContour = True
                Else
                    _CashedDrawContour = False
                End If
            End If

            Return _CashedDrawContour
        End Get
        Set(ByVal value As Boolean)
            Select Case value
                Case True
                    Me.Class.Item("Draw contour", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class.Item("Draw contour", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select

            _CashedDrawContourPropertyDefinition = Nothing
            ResetCashedValues(True)
        End Set
    End Property

    Private _CashedContourColor As Color = Nothing
    Private _CashedContourColorPropertyDefinition As VeltaNoPropertyDefinition = Nothing


    ''' <summary>
    ''' Unlike Color, the stored text is passed to Color.FromArgb without a fallback, so a missing
    ''' or non-numeric value throws from the getter. Dark mode converts the colour when it is
    ''' cached, and monochrome printing returns pure black on every read.
    ''' </summary>
    Public Property ContourColor As Color
        Get
            If _CashedContourColorPropertyDefinition Is Nothing Then
                _CashedContourColorPropertyDefinition = Me.Class.Item("Contour color", True)
                _CashedContourColor = Color.FromArgb(_CashedContourColorPropertyDefinition.GetValue(Me, True))

                If Session.DarkMode AndAlso Not Session.IsPrinting Then
                    _CashedContourColor = VeltaNoCommonControlTools.GetDarkModeColor(_CashedContourColor, False, False)
                End If
            End If

            If Session.IsPrinting AndAlso Session.PrintToMonochrome Then
                Return Color.FromArgb(0, 0, 0)
            End If
            Return _CashedContourColor
        End Get
        Set(ByVal value As Color)
            Me.Class.Item("Contour color", True).SetValue(Me, value.ToArgb.ToString, True, False)
            _CashedContourColorPropertyDefinition = Nothing
            ResetCashedValues(True)
        End Set
    End Property

    Private _CashedContourLineWidth As Integer
    Private _CashedContourLineWidthPropertyDefinition As VeltaNoPropertyDefinition = Nothing


    ''' <summary>
    ''' Returns the stored width multiplied by Scale(1), never below 1. Stored 3 with scale 0.5
    ''' gives 1.5, which the Integer conversion rounds to 2. Stored 1 with scale 0.25 gives 0, which
    ''' is raised to 1.
    ''' </summary>
    Public Property ContourLineWidth As Integer
        Get
            If _CashedContourLineWidthPropertyDefinition Is Nothing Then
                _CashedContourLineWidthPropertyDefinition = Me.Class.Item("Contour width", True)
                _CashedContourLineWidth = CInt(_CashedContourLineWidthPropertyDefinition.GetValue(Me, True)) * Me.Scale(1)
                If _CashedContourLineWidth < 1 Then
                    _CashedContourLineWidth = 1

                End If
            End If

            Return _CashedContourLineWidth
        End Get
        Set(ByVal value As Integer)
            ' The value is stored as given, and ResetCashedValues(False) disposes the contour pen
            ' so its width is rebuilt. The child caches are left alone.
            Me.Class.Item("Contour width", True).SetValue(Me, value.ToString, True, False)
            _CashedContourLineWidth = value
            _CashedContourLineWidthPropertyDefinition = Nothing
            ResetCashedValues(False)
        End Set
    End Property

    Private _CashedContourLineStyle As LineStyles
    Private _CashedContourLineStylePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Pen for the contour and the word-wrap handle. Its colour and dash style are fixed when the
    ''' pen is created and kept until ResetCashedValues disposes it. Axis uses the dash-dot pattern
    ''' {12, 2, 4, 2} and Dotted uses {4, 2}, both with round caps. The same Pen object is shared,
    ''' so the width set by the last caller stays on it.
    ''' </summary>
    Public Overloads ReadOnly Property ContourLinePen(Optional ZoomRatio As Single = 1, Optional Context As VeltaNoDictionary = Nothing) As Pen
        Get
            If _CashedContourPen Is Nothing Then

                _CashedContourPen = New Pen([color]:=ContourColor, Width:=ContourLineWidth)

                Select Case Me.ContourLineStyle
                    Case LineStyles.Axis
                        _CashedContourPen.DashPattern = {12.0F, 2.0F, 4.0F, 2.0F}
                        _CashedContourPen.DashStyle = Drawing2D.DashStyle.Custom
                        _CashedContourPen.DashCap = Drawing2D.DashCap.Round
                    Case LineStyles.Dotted
                        _CashedContourPen.DashPattern = {4.0F, 2.0F}
                        _CashedContourPen.DashStyle = Drawing2D.DashStyle.Custom
                        _CashedContourPen.DashCap = Drawing2D.DashCap.Round
                    Case Else
                        _CashedContourPen.DashStyle = Drawing2D.DashStyle.Solid
                End Select

                _CashedContourPen.StartCap = Drawing2D.LineCap.Round
                _CashedContourPen.EndCap = Drawing2D.LineCap.Round
            End If

            Dim RefScale As Single = GetCombinedScales(False)
            If Context IsNot Nothing Then
                RefScale = GetContextScale(Context, False)
            End If


            ' The width is recomputed on every call as ContourLineWidth × scale × ZoomRatio. The
            ' scale is the context scale when a context is given and the combined scales
            ' otherwise. For example, width 2, scale 1.5 and zoom 0.5 give 1.5, which CInt rounds
            ' to 2.
            _CashedContourPen.Width = CInt(ContourLineWidth * RefScale * ZoomRatio)

            Return _CashedContourPen
        End Get
    End Property

    ''' <summary>
    ''' Stored as "Dotted", "Axis" or "Plain"; unknown text reads as Plain.
    ''' </summary>
    Public Property ContourLineStyle As LineStyles
        Get
            If _CashedContourLineStylePropertyDefinition Is Nothing Then
                _CashedContourLineStylePropertyDefinition = Me.Class.Item("Contour line style", True)
                Dim Value As String = _CashedContourLineStylePropertyDefinition.GetValue(Me, True)
                Select Case Value
                    Case "Dotted"
                        _CashedContourLineStyle = LineStyles.Dotted
                    Case "Axis"
                        _CashedContourLineStyle = LineStyles.Axis
                    Case Else
                        _CashedContourLineStyle = LineStyles.Plain
                End Select

            End If

            Return _CashedContourLineStyle
        End Get
        Set(ByVal value As LineStyles)
            Select Case value
                Case LineStyles.Dotted
                    Me.Class.Item("Contour line style", True).SetValue(Me, "Dotted", True, False)
                Case LineStyles.Axis
                    Me.Class.Item("Contour line style", True).SetValue(Me, "Axis", True, False)
                Case Else
                    Me.Class.Item("Contour line style", True).SetValue(Me, "Plain", True, False)
            End Select
            _CashedContourLineStylePropertyDefinition = Nothing
        End Set
    End Property

    Public Property _CashedFill As Boolean
    Public Property _CashedFillPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' When it is True, Draw fills the contour rectangle with FillColor before painting the text,
    ''' so the fill sits under the glyphs.
    ''' </summary>
    Public Property Fill As Boolean
        Get
            If _CashedFillPropertyDefinition Is Nothing Then
                _CashedFillPropertyDefinition = Me.Class.Item("Fill", True)
                Dim Value As String = _CashedFillPropertyDefinition.GetValue(Me, True)
                If Value = cstVeltaNoTRUE Then
                    _CashedFill = True
                Else
                    _CashedFill = False
                End If
            End If

            Return _CashedFill
        End Get
        Set(ByVal value As Boolean)
            Select Case value
                Case True
                    Me.Class.Item("Fill", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class.Item("Fill", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select

            _CashedFillPropertyDefinition = Nothing
        End Set
    End Property

    Private _CashedFillColor As Color
    Private _CashedFillColorPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    ''' <summary>
    ''' In dark mode the stored colour passes through two conversions before it is cached: the
    ''' general one, then the fill-specific one. Monochrome printing returns black on every read.
    ''' </summary>
    Public Property FillColor As Color
        Get
            If _CashedFillColorPropertyDefinition Is Nothing Then
                _CashedFillColorPropertyDefinition = Me.Class.Item("Fill color", True)
                _CashedFillColor = Color.FromArgb(_CashedFillColorPropertyDefinition.GetValue(Me, True))
                If Session.DarkMode AndAlso Not Session.IsPrinting Then
                    _CashedFillColor = VeltaNoCommonControlTools.GetDarkModeColor(_CashedFillColor, False, False)

                    _CashedFillColor = VeltaNoCommonControlTools.GetDarkModeColorForFillColor(_CashedFillColor)
                End If
            End If


            If Session.IsPrinting AndAlso Session.PrintToMonochrome Then
                Return Color.FromArgb(0, 0, 0)
            End If

            Return _CashedFillColor
        End Get
        Set(ByVal value As Color)
            Me.Class.Item("Fill color", True).SetValue(Me, value.ToArgb.ToString, True, False)
            _CashedFillColorPropertyDefinition = Nothing
        End Set
    End Property

    Private Property _CashedOpaqueBackground As Boolean
    Private Property _CashedOpaqueBackgroundPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    ''' <summary>
    ''' When it is True, Draw first paints the contour rectangle in the view's background colour,
    ''' hiding whatever lies under the text, and export adds a wipe-out shape for it.
    ''' </summary>
    Public Property OpaqueBackground As Boolean
        Get
            If _CashedOpaqueBackgroundPropertyDefinition Is Nothing Then
                _CashedOpaqueBackgroundPropertyDefinition = Me.Class.Item("Opaque background", True)
                Dim Value As String = _CashedOpaqueBackgroundPropertyDefinition.GetValue(Me, True)
                If Value = cstVeltaNoTRUE Then
                    _CashedOpaqueBackground = True
                Else
                    _CashedOpaqueBackground = False
                End If
            End If

            Return _CashedOpaqueBackground
        End Get
        Set(ByVal value As Boolean)
            Select Case value
                Case True
                    Me.Class.Item("Opaque background", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class.Item("Opaque background", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select

            _CashedOpaqueBackgroundPropertyDefinition = Nothing
        End Set
    End Property

    Private Property _CashedWordWrap As Boolean
    Private Property _CashedWordWrapPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Read failures leave word wrap off. While it is on, GetGraphicsPath breaks the text at
    ''' MaxWidth and sets the contour width to exactly MaxWidth, and DrawSelected draws the resize
    ''' handle.
    ''' </summary>
    Public Property WordWrap As Boolean
        Get
            If _CashedWordWrapPropertyDefinition Is Nothing Then
                Try
                    _CashedWordWrapPropertyDefinition = Me.Class.Item("Word wrap", True)
                    Dim Value As String = _CashedWordWrapPropertyDefinition.GetValue(Me, True)
                    If Value = cstVeltaNoTRUE Then
                        _CashedWordWrap = True
                    Else
                        _CashedWordWrap = False
                    End If
                Catch ex As Exception
                    _CashedWordWrap = False
                End Try
            End If

            Return _CashedWordWrap
        End Get
        Set(ByVal value As Boolean)
            Select Case value
                Case True
                    Me.Class.Item("Word wrap", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class.Item("Word wrap", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select

            _CashedWordWrapPropertyDefinition = Nothing
        End Set
    End Property

    Private Property _CashedMaxWidth As Integer
    Private Property _CashedMaxWidthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Negative stored values read as 0. The setter returns early when the value already matches,
    ''' so an unchanged width writes nothing, and negative assignments are stored as 0.
    ''' </summary>
    Public Property MaxWidth As Integer
        Get
            If _CashedMaxWidthPropertyDefinition Is Nothing Then
                _CashedMaxWidthPropertyDefinition = Me.Class.Item("Max width", True)
                _CashedMaxWidth = _CashedMaxWidthPropertyDefinition.GetValue(Me, True)
                If _CashedMaxWidth < 0 Then
                    _CashedMaxWidth = 0
                End If

            End If

            Return _CashedMaxWidth
        End Get
        Set(ByVal value As Integer)
            If value = MaxWidth Then
                Return
            End If

            If value < 0 Then
                value = 0
            End If
            Me.Class.Item("Max width", True).SetValue(Me, value.ToString, True, False)
            _CashedMaxWidthPropertyDefinition = Nothing

        End Set
    End Property

    Private _FontStyleCashed As Boolean = False
    Private _CashedFontStyle As System.Drawing.FontStyle
    ''' <summary>
    ''' Font style combined from Bold, Italic, Strikeout and Underlined. It is computed once and
    ''' kept until ResetCashedValues clears the flag.
    ''' </summary>
    Private ReadOnly Property FontStyle As FontStyle
        Get
            If _FontStyleCashed = False Then
                _CashedFontStyle = GetFontStyle()
                _FontStyleCashed = True
            End If
            Return _CashedFontStyle
        End Get
    End Property

    Private _StringFormatCashed As Boolean = False
    Private _CashedStringFormat As StringFormat
    ''' <summary>
    ''' StringFormat whose horizontal alignment follows Alignment. It is built once and rebuilt
    ''' after ResetCashedValues clears the flag.
    ''' </summary>
    Private ReadOnly Property StringFormat As StringFormat
        Get
            If _StringFormatCashed = False Then
                _CashedStringFormat = GetStringFormat()
                _StringFormatCashed = True
            End If
            Return _CashedStringFormat
        End Get
    End Property

    Private _ContourPath As Drawing2D.GraphicsPath
    ''' <summary>
    ''' The contour rectangle around the text. It is only produced as a side effect of
    ''' GetGraphicsPath, so the getter calls that method just to fill the field and ignores the text
    ''' path it returns.
    ''' </summary>
    Private ReadOnly Property ContourPath As Drawing2D.GraphicsPath
        Get
            If _ContourPath Is Nothing Then
                GetGraphicsPath()
            End If
            Return _ContourPath
        End Get
    End Property

    Private _HighlightedBrush As SolidBrush
    ''' <summary>
    ''' The text colour at alpha 128, used by DrawMouseOver when the caller supplies no brush. It is
    ''' taken from TextBrush, so under monochrome printing it is the grey version.
    ''' </summary>
    Protected ReadOnly Property HighlightedBrush As SolidBrush
        Get
            If _HighlightedBrush Is Nothing Then
                _HighlightedBrush = New SolidBrush(Color.FromArgb(128, TextBrush.Color.R, TextBrush.Color.G, TextBrush.Color.B))
            End If

            Return _HighlightedBrush
        End Get
    End Property

    ''' <summary>
    ''' Ignores all of its arguments and returns the same short label as DisplayedLabel(False).
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabelV2(Optional DisplayedParent As VeltaNoObject = Nothing, Optional UseExtendedLabel As Boolean = True, Optional Separator As String = "-") As String
        Get
            Return Me.DisplayedLabel(False)
        End Get
    End Property

    ''' <summary>
    ''' Returns the first 20 characters of the value followed by "...", with each CRLF replaced by
    ''' two spaces, and only when the parent is a VeltaNoWorkObject; otherwise the label is empty. A
    ''' 25-character value keeps characters 0 to 19 plus "...", and a value of exactly 20 characters
    ''' is returned whole. Truncation happens before the replacement, so a CRLF counts as two
    ''' characters.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Dim RetValue As String = ""
            Dim TmpValue As String
            If Me.Value.Length > 20 Then
                TmpValue = Me.Value.Substring(0, 20) & "..."
            Else
                TmpValue = Me.Value
            End If
            TmpValue = TmpValue.Replace(vbCrLf, "  ")
            If VeltaNoTypeTest(Me.Parent(False), GetType(VeltaNoWorkObject)) Then
                RetValue = TmpValue
            End If
            Return RetValue
        End Get
    End Property
    Private _SelectedPen As Pen

    ''' <summary>
    ''' Dashed pen (4 on, 2 off, round dash caps) in the text brush colour, used to outline the
    ''' contour of a selected text. Both reset methods dispose it.
    ''' </summary>
    Private ReadOnly Property SelectedPen As Pen
        Get
            If _SelectedPen Is Nothing Then

                _SelectedPen = New Pen(Me.TextBrush)
                _SelectedPen.DashPattern = {4.0F, 2.0F}
                _SelectedPen.DashCap = DashCap.Round
                _SelectedPen.DashStyle = Drawing2D.DashStyle.Custom

            End If
            Return _SelectedPen
        End Get
    End Property


    ''' <summary>
    ''' Ignores RootGraphicalElement and returns the same untransformed text outline that Draw
    ''' starts from.
    ''' </summary>
    Public Overrides ReadOnly Property ObjectPath(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As GraphicsPath
        Get
            Return Me.TextGraphicsPath(False, False)
        End Get
    End Property
    ''' <summary>
    ''' Follows the parent graphical element's setting; without such a parent the name is never
    ''' shown in place of the value.
    ''' </summary>
    Public Overrides ReadOnly Property ShowTextName As Boolean
        Get
            If Me.ParentGraphicalElement IsNot Nothing Then
                Return Me.ParentGraphicalElement.ShowTextName
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Overrides Property IsNavigationalObject As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' When the value is a query, Explore opens this work object, at
    ''' LastQueriedPropertyDefinition's name when that is set.
    ''' </summary>
    Public Property LastQueriedWorkObject As VeltaNoWorkObject = Nothing

    Public Property LastQueriedPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    Public Overloads Shared ReadOnly Property ContourOffSet As Integer
        Get
            Return _ContourOffSet
        End Get
    End Property
    ''' <summary>
    ''' Allows scaling; Draw, DrawSelected and HitTest fold the object's scales into their scale
    ''' factor.
    ''' </summary>
    Public Overrides ReadOnly Property CanScale As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the parent is not a dimension, in which case Explore and DeleteObject skip
    ''' their dimension handling.
    ''' </summary>
    Public ReadOnly Property ParentDimension As VeltaNoDimensionObject
        Get
            Return TryCast(Me.Parent(False), VeltaNoDimensionObject)
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the parent is not a connection. A connection parent switches off highlighting
    ''' and mouse-over drawing with an explicit brush.
    ''' </summary>
    Public ReadOnly Property ParentConnection As VeltaNoConnection
        Get
            Return TryCast(Me.Parent(False), VeltaNoConnection)
        End Get
    End Property


    ''' <summary>
    ''' Texts owned by a connection are never highlighted on their own; all other texts follow the
    ''' base rule.
    ''' </summary>
    Protected Overrides ReadOnly Property ShouldDrawHightlighted As Boolean
        Get
            If Me.ParentConnection IsNot Nothing Then
                Return False
            Else
                Return MyBase.ShouldDrawHightlighted
            End If
        End Get
    End Property
#End Region

#Region "Sub Routines"
    'sub routines
    '
    Public Overrides Sub SetPositionedGraphicsPath(Purpose As VeltaNoPhantomDrawingObjects.Purposes)
        'VeltaNoTextObject start and end point's do not have a property and therefore do not have a graphicspath
    End Sub

    ''' <summary>
    ''' Paints the text for one context. It returns early when the object is hidden, still in
    ''' creation, drawn for a thumbnail, or not printable while printing. It also returns early when
    ''' the text is blank outside a list item, unless empty attribute names are shown. Otherwise it
    ''' paints, in order, the opaque background in BackColor, the fill in FillColor, the text in
    ''' TextBrush and finally the contour, each layer covering the earlier ones.
    ''' </summary>
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        'plan
        'on verifie si cet objet doit tout simplement tre dessin
        If Me.Displayed = False Then
            Exit Sub
        End If

        If Me.InCreation Then
            Exit Sub
        End If

        'on verifie quil ny a aucun texte visible seulement
        If ForThumbnail Then
            Exit Sub
        End If

        If Me.Printable = False AndAlso VeltaNoGlobalStuff.DrawForPrint Then
            Exit Sub
        End If

        'on verifie que lobjet soit visible
        'Il est plus logique de lire la valeur associe au texte
        'mme avec son query tant donne cette derniere peut etre valide
        If Me.ParentListItem Is Nothing AndAlso Me.Value.Trim = "" And Not ShowEmptyAttributeNames Then
            Exit Sub
        End If

        ' The first entry of the context is the reference element; its Scale(1) times the zoom is
        ' applied, together with the margin offset, to every path drawn below.
        Dim RefGraphicalElement As VeltaNoGraphicalElement = Context.List(0)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        'on copy le path afin de ne pas modifier loriginal
        Dim GraphicsPath As GraphicsPath = DirectCast(Me.TextGraphicsPath(ShowEmptyAttributesNames:=ShowEmptyAttributeNames).Clone, Drawing2D.GraphicsPath)

        'on calcule langle
        Dim Rotation As Integer = Me.GetContextAngle(Context, False, False)

        'on calcule loffset
        Dim TranslationOffset As Point = Me.GetContextPosition(Context, False, 0)

        Dim ScaleFactor As Single
        GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)

#Region "Translation du offset"
        ' The drawing-area offset is divided by the zoom before it joins the path transform, so
        ' (300, -150) at zoom 1.5 becomes (200, -100).
        Dim Temp1 As Integer = DrawingAreaOffSet.X / ZoomRatio
        Dim Temp2 As Integer = DrawingAreaOffSet.Y / ZoomRatio
        Dim OffSet As New Point(Temp1, Temp2)
#End Region

        ' Rotation, scale factor, translation and offset are applied here. Each contour layer
        ' below repeats exactly this call and the following margin offset, so the layers stay
        ' aligned with the glyphs.
        Dim GraphicsPathRapresentation = GetScaledAndTranslatedPath(GraphicsPath, ScaleFactor, ZoomRatio, Rotation, TranslationOffset, OffSet)

        GraphicsPathRapresentation = GetPathOffSetted(GraphicsPathRapresentation, ZoomRatio * RefGraphicalElement.Scale(1), MarginOffSet)

        If Me.OpaqueBackground Then
            Dim ContourPath As GraphicsPath = DirectCast(Me.ContourPath.Clone, Drawing2D.GraphicsPath)

            Dim ContourPathRepresentation As System.Drawing.Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(ContourPath, ScaleFactor, ZoomRatio, Rotation, TranslationOffset, OffSet)

            ContourPathRepresentation = GetPathOffSetted(ContourPathRepresentation, ZoomRatio * RefGraphicalElement.Scale(1), MarginOffSet)

            Using GlobalBrush As New SolidBrush(BackColor)
                GraphicalDisplayGraphics.FillPath(GlobalBrush, ContourPathRepresentation)
            End Using

        End If

        'on check sil y a besoin de remplissage
        If Me.Fill Then
            'on dessine le fond

            'on copy le path afin de ne pas modifier loriginal
            Dim ContourPath As GraphicsPath = DirectCast(Me.ContourPath.Clone, Drawing2D.GraphicsPath)

            Dim ContourPathRepresentation As System.Drawing.Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(ContourPath, ScaleFactor, ZoomRatio, Rotation, TranslationOffset, OffSet)

            ContourPathRepresentation = GetPathOffSetted(ContourPathRepresentation, ZoomRatio * RefGraphicalElement.Scale(1), MarginOffSet)

            Using GlobalBrush As New SolidBrush(Me.FillColor)
                GraphicalDisplayGraphics.FillPath(GlobalBrush, ContourPathRepresentation)
            End Using

        End If

        'on dessine le texte
        GraphicalDisplayGraphics.FillPath(Me.TextBrush, GraphicsPathRapresentation)

        ' The contour is stroked last, over the text fill, with a pen whose width is recomputed
        ' from this zoom and context.
        If Me.ShouldDrawContour Then
            'on dessine le contour
            Dim ContourPath As GraphicsPath = DirectCast(Me.ContourPath.Clone, Drawing2D.GraphicsPath)

            Dim ContourPathRepresentation As System.Drawing.Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(ContourPath, ScaleFactor, ZoomRatio, Rotation, TranslationOffset, OffSet)

            ContourPathRepresentation = GetPathOffSetted(ContourPathRepresentation, ZoomRatio * RefGraphicalElement.Scale(1), MarginOffSet)

            GraphicalDisplayGraphics.DrawPath(ContourLinePen(ZoomRatio, Context), ContourPathRepresentation)
        End If
    End Sub

    ''' <summary>
    ''' Draws the word-wrap resize handle from GetWordWrapHandleGraphicsPath with the same rotation,
    ''' scale and offsets as the text, always considering scale. Hidden objects and objects in
    ''' creation are skipped. The strokes use ContourLinePen without a context, so the combined
    ''' scales set the width, and that width stays on the shared pen afterwards.
    ''' </summary>
    Public Sub DrawMaxWidth(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, ByVal DrawingAreaOffSet As Point, ByVal MarginOffSet As Point, ByVal ForModification As Boolean)
        'plan
        'on verifie si cet objet doit tout simplement tre dessin
        If Me.Displayed = False Then
            Exit Sub
        End If

        If Me.InCreation Then
            Exit Sub
        End If

        Dim RefGraphicalElement As VeltaNoGraphicalElement = Context.List(0)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        'on copy le path afin de ne pas modifier loriginal
        Dim GraphicsPath As GraphicsPath = GetWordWrapHandleGraphicsPath()
        'on calcule langle
        Dim Rotation As Integer = GetContextAngle(Context, False, False)

        'on calcule loffset
        Dim TranslationOffset As Point = GetContextPosition(Context, False, 0)

        Dim ScaleFactor As Single
        GetScaleFactors(Context, ZoomRatio, ScaleFactor, True)

#Region "Translation du offset"
        Dim Temp1 As Integer = DrawingAreaOffSet.X / ZoomRatio
        Dim Temp2 As Integer = DrawingAreaOffSet.Y / ZoomRatio
        Dim OffSet As New Point(Temp1, Temp2)
#End Region

        Dim GraphicsPathRapresentation = GetScaledAndTranslatedPath(GraphicsPath, ScaleFactor, ZoomRatio, Rotation, TranslationOffset, OffSet)

        GraphicsPathRapresentation = GetPathOffSetted(GraphicsPathRapresentation, ZoomRatio * RefGraphicalElement.Scale(1), MarginOffSet)

        Dim MyPen As Pen
        If ForModification Then
            MyPen = Session.OPRInsertionCirclePen
        Else
            MyPen = Me.SelectedPen
        End If


        GraphicalDisplayGraphics.DrawPath(ContourLinePen(ZoomRatio, Nothing), GraphicsPathRapresentation)
        GraphicsPathRapresentation.Dispose()

    End Sub

    ''' <summary>
    ''' Draws the selection view. It draws the base selection first, then the text from a freshly
    ''' built path with empty attribute names shown, then the contour rectangle in the dashed
    ''' SelectedPen. It adds the position marker unless a construction point is being dragged, and
    ''' the word-wrap handle when word wrap is on. An object without construction points draws
    ''' nothing.
    ''' </summary>
    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        Dim RefGraphicalElement As VeltaNoGraphicalElement = Context.List(0)

        If Me.ConstructionPoints.Count = 0 Then
            'error
            Exit Sub
        End If

        'on dessine dabord dans laffichage normal
        MyBase.DrawSelected(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet:=MarginOffSet)

        Dim ScaleFactor As Single
        GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)

        Dim Temp1 As Integer = DrawingAreaOffSet.X / ZoomRatio
        Dim Temp2 As Integer = DrawingAreaOffSet.Y / ZoomRatio
        Dim OffSet As New Point(Temp1, Temp2)

        'on calcule langle
        Dim Rotation As Integer = Me.GetContextAngle(Context, False, False)

        'on calcule loffset
        Dim TranslationOffset As Point = Me.GetContextPosition(Context, False, 0)

        'on dessine sil y a du texte
        'on copy le path afin de ne pas modifier loriginal
        Dim GraphicsPath As GraphicsPath = GetScaledAndTranslatedPath(GetGraphicsPath(ZoomRatio, True), ScaleFactor, ZoomRatio, Rotation, TranslationOffset, OffSet)

        'on copy le path afin de ne pas modifier loriginal
        Dim ContourPath As GraphicsPath = DirectCast(Me.ContourPath.Clone, Drawing2D.GraphicsPath)


        ' The text path above comes straight from GetGraphicsPath rather than from the cache. That
        ' call also rebuilds the contour path and releases the text brush, so the contour cloned
        ' here matches the text just built, and TextBrush is recreated when the text is filled
        ' below.
        Dim ContourPathRepresentation As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(ContourPath, ScaleFactor, ZoomRatio, Rotation, TranslationOffset, OffSet)

        GraphicsPath = GetPathOffSetted(GraphicsPath, ZoomRatio * RefGraphicalElement.Scale(1), MarginOffSet)
        ContourPathRepresentation = GetPathOffSetted(ContourPathRepresentation, ZoomRatio * RefGraphicalElement.Scale(1), MarginOffSet)

        GraphicalDisplayGraphics.FillPath(Me.TextBrush, GraphicsPath)


        GraphicalDisplayGraphics.DrawPath(SelectedPen, ContourPathRepresentation)

        GraphicsPath.Dispose()
        ContourPathRepresentation.Dispose()

        If Not VeltaNoConstructionPoint.DrawObjectFromMovedConstructionPoint Then
            ' The position marker is drawn with an extended context: a dictionary built from
            ' Context with the position object added.
            Dim ExtendedContext As New VeltaNoDictionary(Context)
            ExtendedContext.Add(Me.Position, "")
            Me.Position.DrawSelected(ExtendedContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

        End If


        If Me.WordWrap Then
            DrawMaxWidth(Context, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, DrawingAreaOffSet, MarginOffSet, False)
        End If
    End Sub

    ''' <summary>
    ''' Fills the transformed contour rectangle with the given brush, or with the half-transparent
    ''' HighlightedBrush, and then redraws the text on top. A connection's text that is given an
    ''' explicit brush is skipped entirely.
    ''' </summary>
    Public Overrides Sub DrawMouseOver(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As Color, Optional ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal BrushForHighlight As SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        'plan
        'on verifie y a t-il un brush pour le highlight
        'sinon on en cre un
        'on trace

        If BrushForHighlight IsNot Nothing AndAlso Me.ParentConnection IsNot Nothing Then
            'on droge un objet dune connection signifie que la connection est handled via son param


            Exit Sub

        End If


        Dim RefGraphicalElement As VeltaNoGraphicalElement = Context.List(0)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        'on copy le path afin de ne pas modifier loriginal
        Dim GraphicsPath As GraphicsPath = DirectCast(Me.ContourPath.Clone, Drawing2D.GraphicsPath)
        'on calcule langle
        Dim Rotation As Integer = Me.GetContextAngle(Context, False, False)

        'on calcule loffset
        Dim TranslationOffset As Point = Me.GetContextPosition(Context, False, 0)

        Dim ScaleFactor As Single
        GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)

#Region "Translation du offset"
        Dim Temp1 As Integer = DrawingAreaOffSet.X / ZoomRatio
        Dim Temp2 As Integer = DrawingAreaOffSet.Y / ZoomRatio
        Dim OffSet As New Point(Temp1, Temp2)
#End Region

        Dim GraphicsPathRapresentation = GetScaledAndTranslatedPath(GraphicsPath, ScaleFactor, ZoomRatio, Rotation, TranslationOffset, OffSet)

        GraphicsPathRapresentation = GetPathOffSetted(GraphicsPathRapresentation, ZoomRatio * RefGraphicalElement.Scale(1), MarginOffSet)

        ' After the fill, the text is redrawn through Draw with empty attribute names shown, so
        ' even a blank text shows its name. BackColor is passed as Nothing, which is Color.Empty
        ' with alpha 0, so an opaque background adds nothing over the highlight.
        If BrushForHighlight IsNot Nothing Then
            GraphicalDisplayGraphics.FillPath(BrushForHighlight, GraphicsPathRapresentation)
        Else
            GraphicalDisplayGraphics.FillPath(HighlightedBrush, GraphicsPathRapresentation)
        End If

        'par defaut on affiche avec la couleur de highlighe si pas de brush deja selectionne en param
        'ce brush peut etre une couleur de selection ou bien autre chose
        Draw(Context, GraphicalDisplayGraphics, ZoomRatio, False, Nothing, DrawingAreaOffSet, ConsiderScale, False, True, SourceScale, SourcePosition, MarginOffSet)

        GraphicsPathRapresentation.Dispose()
    End Sub

    ''' <summary>
    ''' Delegates to DrawMouseOver only for displayed objects that ShouldDrawHightlighted allows,
    ''' which excludes texts owned by a connection.
    ''' </summary>
    Public Overrides Sub DrawHighlighted(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As Color, Optional ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal BrushForHighlight As SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

        If Me.Displayed = False Then
            Exit Sub
        End If

        If Me.ShouldDrawHightlighted Then
            Me.DrawMouseOver(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ConsiderScale, DrawingAreaOffSet, BrushForHighlight, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        End If

    End Sub

    ''' <summary>
    ''' Clears every cached definition and flag and disposes the cached GDI+ objects (paths, font,
    ''' brushes and pens). Each field is set to Nothing after disposal, so later getters rebuild the
    ''' object instead of reaching a disposed one. It returns False without clearing anything when
    ''' the base reset returns False, and True otherwise. ResetChildrenCash and AlreadyResetObjects
    ''' are only passed on to the base.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        'plan
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then
            Return False
        End If

        'on reset les variables
        _CashedFontSizePropertyDefinition = Nothing

        If _CashedTextGraphicsPath IsNot Nothing Then
            _CashedTextGraphicsPath.Dispose()
        End If

        _CashedTextGraphicsPath = Nothing

        If _CashedFont IsNot Nothing Then
            _CashedFont.Dispose()
        End If

        _CashedFont = Nothing

        _CashedFontPropertyDefinition = Nothing

        If _HighlightedBrush IsNot Nothing Then
            _HighlightedBrush.Dispose()
        End If

        _HighlightedBrush = Nothing

        If _ContourPath IsNot Nothing Then
            _ContourPath.Dispose()
        End If

        _ContourPath = Nothing

        If _SelectedPen IsNot Nothing Then
            _SelectedPen.Dispose()
        End If

        _SelectedPen = Nothing

        _CashedTextValuePropertyDefinition = Nothing

        _CashedBoldPropertyDefinition = Nothing
        _CashedItalicPropertyDefinition = Nothing
        _CashedStikeOutPropertyDefinition = Nothing
        _CashedUnderlinedPropertyDefinition = Nothing
        _FontStyleCashed = False
        _StringFormatCashed = False
        _CashedColorPropertyDefinition = Nothing
        _CashedAlignmentPropertyDefinition = Nothing
        _CashedDrawContourPropertyDefinition = Nothing
        _CashedContourColorPropertyDefinition = Nothing
        _CashedContourLineWidthPropertyDefinition = Nothing
        _CashedContourLineStylePropertyDefinition = Nothing

        If _CashedContourPen IsNot Nothing Then
            _CashedContourPen.Dispose()
            _CashedContourPen = Nothing
        End If

        _CashedFillPropertyDefinition = Nothing
        _CashedFillColorPropertyDefinition = Nothing
        _CashedOpaqueBackgroundPropertyDefinition = Nothing
        _CashedWordWrapPropertyDefinition = Nothing
        _CashedMaxWidthPropertyDefinition = Nothing

        _TextNameCashed = False

        If _CashedTextBrush IsNot Nothing Then
            _CashedTextBrush.Dispose()
            _CashedTextBrush = Nothing
        End If

        Return True

    End Function

    ''' <summary>
    ''' Receives a property definition whose value changed. Select Case True compares it by
    ''' reference with each cached definition and acts on the first match only, clearing that
    ''' definition so its getter reloads. For text, size, style, colour and alignment it also resets
    ''' the graphical caches, because the outline or its brush depends on them. Fill, fill colour,
    ''' opaque background, word wrap and max width only clear their definition, and unmatched
    ''' definitions cause nothing beyond the base call.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        Select Case True
            Case ReferencePropertyDefinition Is _CashedFontSizePropertyDefinition
                _CashedFontSizePropertyDefinition = Nothing
                Me.ResetGraphicalCashes(False)
            Case ReferencePropertyDefinition Is _CashedTextValuePropertyDefinition
                _CashedTextValuePropertyDefinition = Nothing
                Me.ResetGraphicalCashes(False)
            Case ReferencePropertyDefinition Is _CashedBoldPropertyDefinition
                _CashedBoldPropertyDefinition = Nothing
                Me.ResetGraphicalCashes(False)
            Case ReferencePropertyDefinition Is _CashedItalicPropertyDefinition
                _CashedItalicPropertyDefinition = Nothing
                Me.ResetGraphicalCashes(False)
            Case ReferencePropertyDefinition Is _CashedStikeOutPropertyDefinition
                _CashedStikeOutPropertyDefinition = Nothing
                Me.ResetGraphicalCashes(False)
            Case ReferencePropertyDefinition Is _CashedUnderlinedPropertyDefinition
                _CashedUnderlinedPropertyDefinition = Nothing
                Me.ResetGraphicalCashes(False)
            Case ReferencePropertyDefinition Is _CashedColorPropertyDefinition
                _CashedColorPropertyDefinition = Nothing
                Me.ResetGraphicalCashes(False)
            Case ReferencePropertyDefinition Is _CashedAlignmentPropertyDefinition
                _CashedAlignmentPropertyDefinition = Nothing
                Me.ResetGraphicalCashes(False)
            Case ReferencePropertyDefinition Is _CashedTextValuePropertyDefinition
                _CashedTextValuePropertyDefinition = Nothing
                Me.ResetGraphicalCashes(False)
            Case ReferencePropertyDefinition Is _CashedFillPropertyDefinition
                _CashedFillPropertyDefinition = Nothing
            Case ReferencePropertyDefinition Is _CashedFillColorPropertyDefinition
                _CashedFillColorPropertyDefinition = Nothing
            Case ReferencePropertyDefinition Is _CashedOpaqueBackgroundPropertyDefinition
                _CashedOpaqueBackgroundPropertyDefinition = Nothing
            Case ReferencePropertyDefinition Is _CashedWordWrapPropertyDefinition
                _CashedWordWrapPropertyDefinition = Nothing
            Case ReferencePropertyDefinition Is _CashedMaxWidthPropertyDefinition
                _CashedMaxWidthPropertyDefinition = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Lighter reset for geometry. After the base succeeds, it clears the text and alignment
    ''' definitions, sets the cached alignment back to Left, and disposes the text path, font,
    ''' highlight brush, contour path and selected pen. The font size, style and colour definitions,
    ''' the text brush and the contour pen stay cached; ResetCashedValues clears those.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then
            Return False
        End If

        _CashedTextValuePropertyDefinition = Nothing
        _CashedAlignment = TextAlignments.Left
        _CashedAlignmentPropertyDefinition = Nothing

        If _CashedTextGraphicsPath IsNot Nothing Then
            _CashedTextGraphicsPath.Dispose()

        End If

        _CashedTextGraphicsPath = Nothing

        If _CashedFont IsNot Nothing Then
            _CashedFont.Dispose()
        End If

        _CashedFont = Nothing

        If _HighlightedBrush IsNot Nothing Then
            _HighlightedBrush.Dispose()

        End If

        _HighlightedBrush = Nothing

        If _ContourPath IsNot Nothing Then
            _ContourPath.Dispose()

        End If

        _ContourPath = Nothing

        If _SelectedPen IsNot Nothing Then
            _SelectedPen.Dispose()

        End If

        _SelectedPen = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Clears only the value definition and the cached text path. The next TextGraphicsPath read
    ''' rebuilds the outline, and the contour with it, while the font and brushes are kept.
    ''' </summary>
    Public Sub ResetCashedtext()
        _CashedTextValuePropertyDefinition = Nothing

        If _CashedTextGraphicsPath IsNot Nothing Then
            _CashedTextGraphicsPath.Dispose()

        End If

        _CashedTextGraphicsPath = Nothing
    End Sub

    ''' <summary>
    ''' Area taken from the contour rectangle's bounds in the text's own, untransformed coordinates,
    ''' with the float bounds converted to integers. Any failure, such as a missing contour, yields
    ''' an empty rectangle.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As Rectangle
        'plan
        'on retourne le rectangle representatnt la zone ou lobjet sera trace
        Dim GeneratedRectangle As RectangleF
        Try
            GeneratedRectangle = Me.ContourPath.GetBounds()

            Return New Rectangle(GeneratedRectangle.X, GeneratedRectangle.Y, GeneratedRectangle.Width, GeneratedRectangle.Height)

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the text outline at origin (0, 0) in the object's own coordinates. As a side effect
    ''' it replaces _ContourPath and disposes the cached text brush. It returns Nothing when the
    ''' object has no construction points.
    ''' </summary>
    Protected Function GetGraphicsPath(Optional ByVal ZoomRatio As Single = 1, Optional ByVal ShowEmptyAttributeNames As Boolean = False) As GraphicsPath
        'plan

        'par defaut
        'sinon on en cre un

        If Me.ConstructionPoints.Count = 0 Then
            'error
            Return Nothing
        End If

        Dim TextGraphicsPath As New Drawing2D.GraphicsPath()


        'il faut utiliser la position reele comme point de depart
        Dim Origin As New Point(0, 0)
        Dim StartingPoint As New Point(0, 0)

        Dim tmpText As String

        ' Picks the text to draw, with the first matching case winning, so ShowEmptyAttributeNames
        ' outranks ShowTextName. With empty attribute names shown, the error markers are removed
        ' and a blank result becomes "[Name]". ShowTextName always shows "[Name]". A value
        ' containing cstNoSuchQueryError is trimmed and stripped of the error text. Anything else
        ' is used as it is.
        Select Case True
            Case ShowEmptyAttributeNames = True

                tmpText = Me.Value.Replace("#ERROR: No Such Query" & vbCrLf, "")
                tmpText = tmpText.Replace(cstNoSuchQueryError, "")
                If tmpText.Trim = "" Then

                    tmpText = "[" & Me.Name & "]"
                End If

            Case Me.ShowTextName
                tmpText = "[" & Me.Name & "]"

            Case Me.Value.Contains(VeltaNoObject.cstNoSuchQueryError) 'Job query error
                tmpText = Me.Value.Trim.Replace("#ERROR: No Such Query" & vbCrLf, "")
                tmpText = tmpText.Replace(cstNoSuchQueryError, "")

            Case Else
                tmpText = Me.Value
        End Select

        ' Wrapping is applied before AddString so the inserted CRLF breaks become separate lines.
        ' FontSize is the em size in path units, so a size of 200 lays glyphs out on a 200-unit
        ' em.
        tmpText = GetWordWrappedValue(tmpText, Me)
        TextGraphicsPath.AddString(tmpText, Me.Font, Me.FontStyle, Me.FontSize, Origin, Me.StringFormat)


        'on inverse lordre du path, car en mm temps on le glisse de celle du texte
        Dim TempPath As New Drawing2D.GraphicsPath()
        ' The mirror shift is taken from the height of "TEST" in the same font, style and format,
        ' not from the real text. That keeps the shift at one line's height whatever characters or
        ' line count the text has.
        TempPath.AddString("TEST", Me.Font, Me.FontStyle, Me.FontSize, Origin, Me.StringFormat)

        ' The matrix (1, 0, 0, -1, 0, h) maps y to h minus y, mirroring the outline vertically
        ' while leaving x unchanged: with h = 180, a point at y = 30 moves to 150 and y = 0 moves
        ' to 180.
        Dim FlipMatrix As New Drawing2D.Matrix(1, 0, 0, -1, 0, TempPath.GetBounds.Height)
        TextGraphicsPath.Transform(FlipMatrix)
        FlipMatrix.Dispose()
        TempPath.Dispose()

        If _ContourPath IsNot Nothing Then
            _ContourPath.Dispose()
        End If

        Dim tmpObjectsBounds As New RectangleF

        ' A blank text would give empty bounds, so the contour is sized from the outline of the
        ' name instead, mirrored the same way. An empty text therefore still has a rectangle to
        ' hit and select.
        Select Case tmpText.Trim
            Case ""
                'Added in order to display a path
                Dim tmpGraphicsPath As New GraphicsPath

                tmpGraphicsPath.AddString(Me.Name, Me.Font, Me.FontStyle, Me.FontSize, Origin, Me.StringFormat)

                FlipMatrix = New Drawing2D.Matrix(1, 0, 0, -1, 0, tmpGraphicsPath.GetBounds.Height)
                tmpGraphicsPath.Transform(FlipMatrix)
                FlipMatrix.Dispose()

                tmpObjectsBounds = tmpGraphicsPath.GetBounds
                tmpGraphicsPath.Dispose()
            Case Else
                tmpObjectsBounds = TextGraphicsPath.GetBounds
        End Select

        ' The contour is the bounds grown by ContourOffSet (75) on every side: bounds X 10, Y -20,
        ' width 400 and height 180 give the rectangle (-65, -95, 550, 330).
        Dim tmpContourRectangle As New Rectangle(tmpObjectsBounds.Location.X - ContourOffSet, tmpObjectsBounds.Location.Y - ContourOffSet, tmpObjectsBounds.Width + 2 * ContourOffSet, tmpObjectsBounds.Height + 2 * ContourOffSet)

        'On tient compte du word wrap
        If Me.WordWrap Then
            'Ny a pas lieu de conserver une width fixe
            Dim tmpW As Integer = Me.MaxWidth - tmpContourRectangle.Width
            ' With word wrap the contour width becomes exactly MaxWidth, and the rectangle is
            ' moved so the text keeps its side. For a width of 550 and a MaxWidth of 800, tmpW is
            ' 250: Right moves X left by 250, Center by 125, and Left keeps X. A MaxWidth narrower
            ' than the contour gives a negative tmpW and moves the rectangle the other way.
            tmpContourRectangle.Width = Me.MaxWidth
            Select Case Me.Alignment
                Case TextAlignments.Left
                    'rien  changer
                Case TextAlignments.Right
                    'On dcale a gauche
                    tmpContourRectangle.X = tmpContourRectangle.X - tmpW
                Case TextAlignments.Center
                    'le rectangle est cens  tre centr par rapport  la valeur joint au text
                    tmpContourRectangle.X = tmpContourRectangle.X - CInt(tmpW / 2)
            End Select
        End If

        'on cre le contourpath
        _ContourPath = New GraphicsPath
        _ContourPath.AddRectangle(tmpContourRectangle)

        ' The text brush is dropped with every rebuild, so TextBrush creates a new one in the
        ' current Color the next time the text is drawn.
        If _CashedTextBrush IsNot Nothing Then
            _CashedTextBrush.Dispose()
        End If

        _CashedTextBrush = Nothing

        Return TextGraphicsPath
    End Function

    ''' <summary>
    ''' Starts from the zero value of FontStyle, which is Regular, and ORs in one flag per enabled
    ''' style, so Bold plus Underlined gives Bold Or Underline.
    ''' </summary>
    Private Function GetFontStyle() As FontStyle

        Dim tmpStyle As FontStyle

        If Me.Bold Then
            tmpStyle = tmpStyle Or FontStyle.Bold
        End If

        If Me.Italic Then
            tmpStyle = tmpStyle Or FontStyle.Italic
        End If

        If Me.Strikeout Then
            tmpStyle = tmpStyle Or FontStyle.Strikeout
        End If

        If Me.Underlined Then
            tmpStyle = tmpStyle Or FontStyle.Underline
        End If

        Return tmpStyle
    End Function

    ''' <summary>
    ''' Maps Center, Left and Right to Center, Near and Far, which places each line centred on,
    ''' starting at, or ending at the AddString origin. Any other value keeps the default, Near.
    ''' </summary>
    Private Function GetStringFormat() As StringFormat

        Dim tmpStringFormat As New StringFormat()

        Select Case Me.Alignment
            Case TextAlignments.Center
                tmpStringFormat.Alignment = StringAlignment.Center
            Case TextAlignments.Left
                tmpStringFormat.Alignment = StringAlignment.Near
            Case TextAlignments.Right
                tmpStringFormat.Alignment = StringAlignment.Far
        End Select

        Return tmpStringFormat
    End Function

    ''' <summary>
    ''' Disposes the base first and then the cached font family.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        MyBase.Dispose(disposing)
        If _CashedFont IsNot Nothing Then
            _CashedFont.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Tests the four corners of the displayed area against SelectionArea. A blank text is never
    ''' selected unless empty attribute names are shown. With a negative-width area a single
    ''' enclosed corner gives Partial; otherwise all four corners must be inside for Complete, and
    ''' fewer give None. On selection the context is added to AlreadySelectedGraphicalContexts,
    ''' which is created when the caller passes Nothing and, being ByRef, is handed back to the
    ''' caller.
    ''' </summary>
    Public Overrides Function SelectionAreaHitTest(ByVal GraphicalContext As VeltaNoDictionary, ByVal SelectionArea As Rectangle, ByVal ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As VeltaNoGraphicalObject.SelectionAreaResults
        'plan
        'courre tous les points de contrle de cet objet, pour voir si un dentre eux rentre dans le polygon
        Dim RefGraphicalElement As VeltaNoGraphicalElement = GraphicalContext.List(0)

        If AlreadySelectedGraphicalContexts Is Nothing Then
            AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList

        End If

        Dim ConstructionPoint As Point = Me.ConstructionPoint(RefGraphicalElement, False, True, 0)

        If Me.Value.Trim = "" And Not ShowEmptyAttributeNames Then
            Return VeltaNoGraphicalObject.SelectionAreaResults.None
        End If

        Dim CornerCounter As Integer
        For Each Corner As Point In GetDisplayedAreaCornersPointList(GraphicalContext)
            If Me.IsPointWithinSelectionArea(Corner, SelectionArea) Then
                CornerCounter = CornerCounter + 1
                If SelectionArea.Width < 0 Then
                    'If at least one corner is catched by a crossing selection area, the text object is considered selected
                    AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                    Return VeltaNoGraphicalObject.SelectionAreaResults.Partial
                End If
            End If
        Next

        If CornerCounter = 4 Then
            AlreadySelectedGraphicalContexts.Add(GraphicalContext)
            Return VeltaNoGraphicalObject.SelectionAreaResults.Complete
        Else
            Return VeltaNoGraphicalObject.SelectionAreaResults.None

        End If

    End Function

    ''' <summary>
    ''' Clears the creation flag and opens the explorer on the "Value" property. When no UI is given
    ''' the list stays empty, so a text ended without a UI is always deleted here. When a UI exists,
    ''' the deleted text is also removed from its selection.
    ''' </summary>
    Public Overrides Sub ResetInCreation(Optional UI As VeltaNoInterfaces.IVeltaNoUI = Nothing)
        _InCreation = False
        Dim tmpList As New List(Of VeltaNoObject)
        If UI IsNot Nothing Then
            tmpList = UI.ShowExplorer(Me, 0, 1, "Value", Nothing, True, "Text style", False, False, False, False)
        End If

        ' A cancelled explorer returns Nothing: the text is removed as for an empty selection.
        If tmpList Is Nothing OrElse tmpList.Count = 0 Then
            Me.DeleteObject(True, True, False, False)
            If UI IsNot Nothing Then
                UI.RemoveFromSelectedItems(Me, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Snapping is delegated to the parent graphical element; without a parent the position is
    ''' returned unchanged.
    ''' </summary>
    Public Overrides Function GetPointSnappedToGrid(ByVal SourcePosition As Point, ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, ByVal GraphicalContext As VeltaNoDictionary, ByVal MouseOffSetWithMovedObjectPosition As Point, Optional ByVal SkipExtendedAxisSnap As Boolean = False, Optional ByRef WasSnappedToExtendedAxis As Boolean = False) As System.Drawing.Point
        If Me.ParentGraphicalElement Is Nothing Then
            Return SourcePosition
        End If
        Return Me.ParentGraphicalElement.GetPointSnappedToGrid(SourcePosition, SnapStatus, GraphicalContext, MouseOffSetWithMovedObjectPosition, SkipExtendedAxisSnap, WasSnappedToExtendedAxis)
    End Function

    ''' <summary>
    ''' After the base flip, the alignment is mirrored only when the flip axis runs across the
    ''' reading direction: a horizontal flip at angle 0 or 180, or any other flip at 90 or 270. A
    ''' text at 45 degrees keeps its alignment.
    ''' </summary>
    Public Overrides Sub Flip(ByVal ReferenceGraphicalElement As VeltaNoGraphicalElement, ByVal FlipOrientation As VeltaNoGraphicalElement.FlipOrientations, Optional ByVal ReferenceDisplayedArea As Rectangle = Nothing)
        MyBase.Flip(ReferenceGraphicalElement, FlipOrientation, ReferenceDisplayedArea)
        Select Case FlipOrientation
            Case FlipOrientations.Horizontal
                If Me.Angle(Nothing) = 0 Or Me.Angle(Nothing) = 180 Then
                    RevertAlignment()
                End If
            Case Else
                If Me.Angle(Nothing) = 90 Or Me.Angle(Nothing) = 270 Then
                    RevertAlignment()
                End If
        End Select
        'The basepoint does not require to be flipped


    End Sub

    ''' <summary>
    ''' Swaps Left and Right and leaves Center and any other alignment alone. Each assignment goes
    ''' through the Alignment setter, which stores the string and resets the caches.
    ''' </summary>
    Private Sub RevertAlignment()
        Select Case True
            Case Me.Alignment = TextAlignments.Left
                Me.Alignment = TextAlignments.Right
            Case Me.Alignment = TextAlignments.Right
                Me.Alignment = TextAlignments.Left
        End Select
    End Sub

    ''' <summary>
    ''' Adds the text commands to the template built by the base. It creates seven style buttons in
    ''' "Text tools" on the "Text style" tab, a "Word wrap" section holding the word-wrap and
    ''' max-width items, and an "Explore text" item in the Home tab's "OpenView" section. Finally it
    ''' sets the style buttons to Active or Inactive from the text's current state.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        Dim TextObjectsHomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Text style")

        Dim TextObjectsTextToolsSection As VeltaNoRibbonTabSection = TextObjectsHomeTab.GetOrCreateSection("Text tools", "")
        Dim LeftJustifyItem As VeltaNoRibbonItem = TextObjectsTextToolsSection.GetorCreateRibbonItem(
            VeltaNoRibbonItem.MulipleCallersStatuses.Allowed,
            False,
            cstLeftJustify,
            VeltaNoRibbonItem.Sizes.Large,
            "Left justify",
            Me,
            cstLeftJustify,
            True,
            True,
            Nothing,
            False,
            ""
        )

        Dim CenterJustifyItem As VeltaNoRibbonItem = TextObjectsTextToolsSection.GetorCreateRibbonItem(
            VeltaNoRibbonItem.MulipleCallersStatuses.Allowed,
            False,
            cstCenterJustify,
            VeltaNoRibbonItem.Sizes.Large,
            "Center justify",
            Me,
            cstCenterJustify,
            True,
            True,
            Nothing,
            False,
            ""
        )

        Dim RightJustifyItem As VeltaNoRibbonItem = TextObjectsTextToolsSection.GetorCreateRibbonItem(
            VeltaNoRibbonItem.MulipleCallersStatuses.Allowed,
            False,
            cstRightJustify,
            VeltaNoRibbonItem.Sizes.Large,
            "Right justify",
            Me,
            cstRightJustify,
            True,
            True,
            Nothing,
            False,
            ""
        )

        Dim TextBoldItem As VeltaNoRibbonItem = TextObjectsTextToolsSection.GetorCreateRibbonItem(
            VeltaNoRibbonItem.MulipleCallersStatuses.Allowed,
            False,
            cstTextBold,
            VeltaNoRibbonItem.Sizes.Large,
            "Text bold",
            Me,
            cstTextBold,
            True,
            True,
            Nothing,
            False,
            ""
        )

        Dim TextUnderlinedItem As VeltaNoRibbonItem = TextObjectsTextToolsSection.GetorCreateRibbonItem(
            VeltaNoRibbonItem.MulipleCallersStatuses.Allowed,
            False,
            cstTextUnderlined,
            VeltaNoRibbonItem.Sizes.Large,
            "Text underlined",
            Me,
            cstTextUnderlined,
            True,
            True,
            Nothing,
            False,
            ""
        )

        Dim TextItalicItem As VeltaNoRibbonItem = TextObjectsTextToolsSection.GetorCreateRibbonItem(
            VeltaNoRibbonItem.MulipleCallersStatuses.Allowed,
            False,
            cstTextItalic,
            VeltaNoRibbonItem.Sizes.Large,
            "Text italic",
            Me,
            cstTextItalic,
            True,
            True,
            Nothing,
            False,
            ""
        )

        Dim TextStrikeThroughItem As VeltaNoRibbonItem = TextObjectsTextToolsSection.GetorCreateRibbonItem(
            VeltaNoRibbonItem.MulipleCallersStatuses.Allowed,
            False,
            "TextStrikethrough",
            VeltaNoRibbonItem.Sizes.Large,
            "Text strikethrough",
            Me,
            cstTextStrikeThrough,
            True,
            True,
            Nothing,
            False,
            ""
        )

        Dim WordWrapSection As VeltaNoRibbonTabSection = TextObjectsHomeTab.GetOrCreateSection("Word wrap", "")
        'We clean the section just in case the MaxWidth item has already been removed
        TextObjectsHomeTab.Sections.Remove(WordWrapSection)
        TextObjectsHomeTab.Sections.Add(WordWrapSection)
        Dim WordWrapItem As VeltaNoRibbonItem = WordWrapSection.GetorCreateRibbonItem(
            VeltaNoRibbonItem.MulipleCallersStatuses.Allowed,
            False,
            "WordWrap",
            VeltaNoRibbonItem.Sizes.Large,
            "Word wrap",
            Me,
            cstSetWordWrap,
            True,
            True,
            Nothing,
            False,
            ""
        )

        Dim MaxWidthItem As VeltaNoRibbonItem = WordWrapSection.GetRibbonItemByFunctionCall(cstSetTextMaxWidth)
        WordWrapSection.RemoveRibbonItemByFunctionCall(cstSetTextMaxWidth)
        WordWrapSection.AddToRibbonItems(MaxWidthItem)

        SetTextStyleRibbonItemStatuses(LeftJustifyItem, CenterJustifyItem, RightJustifyItem, TextBoldItem, TextUnderlinedItem, TextItalicItem, TextStrikeThroughItem, WordWrapItem)

        'ExploreTextObject
        Dim MainTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim HomeTabOpenViewSection As VeltaNoRibbonTabSection = MainTab.GetOrCreateSection("OpenView", "")
        Dim ExploreTextItem As VeltaNoRibbonItem = HomeTabOpenViewSection.GetorCreateRibbonItem(
            VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed,
            False,
            cstExploreText,
            VeltaNoRibbonItem.Sizes.Medium,
            "Explore text",
            Me,
            cstExploreText,
            True,
            False,
            Nothing,
            False,
            ""
        )

        Return UIMenuAndRibbonTemplate

    End Function

    ''' <summary>
    ''' Mirrors the current state on the ribbon. Exactly one alignment item is Active (Left for any
    ''' value other than Center or Right), and each toggle item is Active only while its style is
    ''' on.
    ''' </summary>
    Private Sub SetTextStyleRibbonItemStatuses(ByVal LeftJustifyItem As VeltaNoRibbonItem, ByVal CenterJustifyItem As VeltaNoRibbonItem, ByVal RightJustifyItem As VeltaNoRibbonItem, ByVal TextBoldItem As VeltaNoRibbonItem, ByVal TextUnderlinedItem As VeltaNoRibbonItem, ByVal TextItalicItem As VeltaNoRibbonItem, ByVal TextStrikeThroughItem As VeltaNoRibbonItem, ByVal WordWrapItem As VeltaNoRibbonItem)

        Select Case Me.Alignment
            Case VeltaNoTextObject.TextAlignments.Center
                LeftJustifyItem.Status = VeltaNoRibbonItem.Statuses.Inactive
                CenterJustifyItem.Status = VeltaNoRibbonItem.Statuses.Active
                RightJustifyItem.Status = VeltaNoRibbonItem.Statuses.Inactive
            Case VeltaNoTextObject.TextAlignments.Right
                LeftJustifyItem.Status = VeltaNoRibbonItem.Statuses.Inactive
                CenterJustifyItem.Status = VeltaNoRibbonItem.Statuses.Inactive
                RightJustifyItem.Status = VeltaNoRibbonItem.Statuses.Active
            Case Else
                LeftJustifyItem.Status = VeltaNoRibbonItem.Statuses.Active
                CenterJustifyItem.Status = VeltaNoRibbonItem.Statuses.Inactive
                RightJustifyItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End Select

        If Me.Bold Then
            TextBoldItem.Status = VeltaNoRibbonItem.Statuses.Active
        Else
            TextBoldItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End If

        If Me.Underlined Then
            TextUnderlinedItem.Status = VeltaNoRibbonItem.Statuses.Active
        Else
            TextUnderlinedItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End If

        If Me.Italic Then
            TextItalicItem.Status = VeltaNoRibbonItem.Statuses.Active
        Else
            TextItalicItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End If

        If Me.Strikeout Then
            TextStrikeThroughItem.Status = VeltaNoRibbonItem.Statuses.Active
        Else
            TextStrikeThroughItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End If

        If Me.WordWrap Then
            WordWrapItem.Status = VeltaNoRibbonItem.Statuses.Active
        Else
            WordWrapItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End If

    End Sub

    ''' <summary>
    ''' Routes this text's own ribbon commands: the seven style ids and word wrap go to
    ''' SetTextStyle, template creation and text exploring go to their handlers, and every other id
    ''' goes to the base class.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstLeftJustify, cstCenterJustify, cstRightJustify, cstTextBold, cstTextUnderlined, cstTextItalic, cstTextStrikeThrough
                SetTextStyle(RibbonItem)
            Case cstCreateTextTemplate
                CreateTextTemplate(RibbonItem)
            Case cstExploreText
                'Texte modifiable par lusager
                ExploreText()
            Case cstSetWordWrap
                SetTextStyle(RibbonItem)
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select

    End Sub

    ''' <summary>
    ''' Opens the active UI's explorer on this text itself, even when the value is a query, whereas
    ''' Explore follows a query to the object it came from.
    ''' </summary>
    Private Sub ExploreText()
        'plan
        'on ouvre une vue de lexploration 
        'avec les children de cet lment
        'on peut ne rendre quune propriet disponible la modif
        '

        Session.ActiveUI.ShowExplorer(Me, 1, 1, "", Nothing, True, "Text style", False, False, False, False)
    End Sub

    ''' <summary>
    ''' Does nothing without a parent graphical object. Otherwise it builds a text template from the
    ''' parent's class and this text, closes the ribbon call, and opens the template in the explorer
    ''' at "Name" when one was produced.
    ''' </summary>
    Private Sub CreateTextTemplate(ByVal RibbonItem As VeltaNoRibbonItem)
        If Me.ParentGraphicalObject Is Nothing Then
            Exit Sub
        End If

        Dim LocalClass As VeltaNoClass = Me.ParentGraphicalObject.Class

        Dim tmpTextTemplate As VeltaNoTextTemplate = VeltaNoTextTemplate.GetTextTemplateFromTextObject(LocalClass, Me)
        Session.CloseUserFunctionCall(RibbonItem.FunctionCall, False)
        If tmpTextTemplate IsNot Nothing Then
            Session.ActiveUI.ShowExplorer(tmpTextTemplate, 1, 1, "Name", Nothing, True, "", False, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' For a text owned by a dimension, only the dimension's value is forced. A text whose raw
    ''' value holds a query resets its caches and re-reads the value, so GetValue runs with query
    ''' processing again. It then explores LastQueriedWorkObject, at LastQueriedPropertyDefinition's
    ''' name when one is set, or falls back to its own explorer when no work object is recorded.
    ''' Plain texts use the base explore.
    ''' </summary>
    Public Overrides Sub Explore(Optional PropertyName As String = "")
        If Me.ParentDimension IsNot Nothing Then
            'Dans ce cas on refourge la valeur de la dimension
            Me.ParentDimension.ForceDimensionValue()

            Exit Sub
        End If

        Dim WorkObject As VeltaNoWorkObject = Nothing
        If Me.IsTextValueQuery Then
            Dim TextValue As String

            'On free le query sinon on ne voit pas une modification dans la value du querry
            Me.ResetCashedValues(True)
            TextValue = Me.Value()

            If Me.LastQueriedWorkObject IsNot Nothing Then
                If Me.LastQueriedPropertyDefinition IsNot Nothing Then
                    Me.LastQueriedWorkObject.Explore(Me.LastQueriedPropertyDefinition.Name)
                Else
                    Me.LastQueriedWorkObject.Explore("")
                End If
            Else

                Session.ActiveUI.ShowExplorer(Me, 1, 1, "", Nothing, True, "Text style", False, False, False, False)
            End If
        Else
            MyBase.Explore(PropertyName)
        End If

    End Sub

    ''' <summary>
    ''' Alignment items set the alignment directly. Toggle items copy the ribbon item's Status, with
    ''' Active meaning on and any other status meaning off. Every path ends by closing the function
    ''' call, so an unknown id only closes it.
    ''' </summary>
    Private Sub SetTextStyle(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.FunctionCall
            Case cstLeftJustify
                Me.Alignment = TextAlignments.Left
            Case cstCenterJustify
                Me.Alignment = TextAlignments.Center
            Case cstRightJustify
                Me.Alignment = TextAlignments.Right
            Case cstTextBold
                If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active Then
                    Me.Bold = True
                Else
                    Me.Bold = False
                End If
            Case cstTextUnderlined
                If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active Then
                    Me.Underlined = True
                Else
                    Me.Underlined = False
                End If
            Case cstTextItalic
                If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active Then
                    Me.Italic = True
                Else
                    Me.Italic = False
                End If
            Case cstTextStrikeThrough
                If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active Then
                    Me.Strikeout = True
                Else
                    Me.Strikeout = False
                End If
            Case cstSetWordWrap
                If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active Then
                    Me.WordWrap = True
                Else
                    Me.WordWrap = False
                End If
        End Select
        Me.CloseUserFunctionCall(RibbonItem.FunctionCall, True)

    End Sub

    ''' <summary>
    ''' Answers the NAME and VALUE parts of a query from this text and hands every other part to the
    ''' base. Each answer goes through the QueryResult passed in, which is also returned.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ReturnedObjects As New List(Of VeltaNoObject)

        Select Case BaseQuery
            Case "NAME"
                'On a besoin du valuie pour les queries complexes, cest ici que le query actuel est litr/transform selon les
                'valeurs des attributes
                QueryResult(True) = Me.Name()
            Case "VALUE"
                'On a besoin du valuie pour les queries complexes, cest ici que le query actuel est litr/transform selon les
                'valeurs des attributes
                QueryResult(True) = Me.Value()
            ' This case compares against the upper-cased method name, so a matching BaseQuery
            ' arrives in upper case. The result is a list: the objects linked from this text
            ' through "IsReferenceOf".
            Case "GetReferencedConnectionPort".ToUpper 'Used to update the value of a color code.
                QueryResult.ResultList = Me.GetReferencedConnectionPort()
            Case Else
                'Ceci reste valable pour la valeur dans la banque de donnes
                'Ex: si la valeur HEIGHT apparat plusieurs fois dans une mme queyr, on prend la valeur de la premier de la liste

                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)

        End Select

        Return QueryResult

    End Function

    Private Function GetReferencedConnectionPort() As List(Of VeltaNoObject)
        Dim ReturnedObjects As New List(Of VeltaNoObject)


        ' Collects the objects linked from this text by "IsReferenceOf". DirectCast throws if a
        ' linked item is not a VeltaNoObject.
        For Each BaseObject As VeltaNoBaseObject In Me.LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "IsReferenceOf").List
            Dim TmpObj As VeltaNoObject = DirectCast(BaseObject, VeltaNoObject)

            ReturnedObjects.Add(TmpObj)
        Next

        Return ReturnedObjects

    End Function


    ''' <summary>
    ''' True when the stored value, read without query processing, contains a query according to
    ''' VeltaNoSetting.ValueContainsQuery.
    ''' </summary>
    Private Function IsTextValueQuery() As Boolean
        If VeltaNoSetting.ValueContainsQuery(Me.Value(ProcessQuery:=False)) Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Copies size, font, colour, alignment, styles, word wrap, angle, fill, background and contour
    ''' settings from another text; the value itself is not copied, and a non-text source is
    ''' ignored. Getter results are copied, so display-adjusted values such as the adjusted font
    ''' size are what get stored.
    ''' </summary>
    Public Overrides Sub FormatPainterPaste(SourceGraphicalObject As VeltaNoGraphicalObject)
        Dim SourceTextObject As VeltaNoTextObject = TryCast(SourceGraphicalObject, VeltaNoTextObject)
        If SourceTextObject Is Nothing Then
            Exit Sub
        End If

        Me.FontSize = SourceTextObject.FontSize
        Me.Font = SourceTextObject.Font
        Me.Color = SourceTextObject.Color
        Me.Alignment = SourceTextObject.Alignment
        Me.Bold = SourceTextObject.Bold
        Me.Italic = SourceTextObject.Italic
        Me.Strikeout = SourceTextObject.Strikeout
        Me.Underlined = SourceTextObject.Underlined
        Me.WordWrap = SourceTextObject.WordWrap
        ' MaxWidth is copied after WordWrap. If the Word wrap change reaches the
        ' ObjectValueChanged handler, that handler sets MaxWidth from this text's width, and this
        ' later copy replaces it with the source's width.
        Me.MaxWidth = SourceTextObject.MaxWidth
        Me.Angle(Nothing) = SourceTextObject.Angle(Nothing)

        Me.Fill = SourceTextObject.Fill
        Me.FillColor = SourceTextObject.FillColor
        Me.OpaqueBackground = SourceTextObject.OpaqueBackground
        Me.ShouldDrawContour = SourceTextObject.ShouldDrawContour
        Me.ContourColor = SourceTextObject.ContourColor
        Me.ContourLineStyle = SourceTextObject.ContourLineStyle
        Me.ContourLineWidth = SourceTextObject.ContourLineWidth
    End Sub

    ''' <summary>
    ''' Returns this text when the mouse point lies inside its transformed contour rectangle, and
    ''' Nothing otherwise. Invalid, hidden and point-less texts never hit, and neither do blank
    ''' texts unless empty attribute names are shown. The contour is transformed with a zero
    ''' drawing-area offset and then shifted by the margin offset.
    ''' </summary>
    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, ByVal AbsoluteMousePosition As System.Drawing.Point, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal SelectedObjects As VeltaNoSelectedUIItemList, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SurfaceTest As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ShowEmptyAttributeNames As Boolean = False, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement

        Dim RefGraphicalElement As VeltaNoGraphicalElement = Context.List(0)

        'el objet est-il valide ?

        If Me.IsValid(False, False) = False Then
            Return Nothing
        End If

        'el objet est-il afficher ?

        If Me.Displayed = False Then
            'il nest pas afficher donc on retourne rien
            Return Nothing
            'sil doit tre afficher mais quil ne contient aucune valeur, on retourne Nothing
        End If

        If Me.ConstructionPoints.Count = 0 Then
            'error
            Return Nothing
        End If

        If Me.Value.Trim = "" And Not ShowEmptyAttributeNames Then
            Return Nothing
        End If

        Dim ReturnedGraphicalElement As VeltaNoGraphicalElement
        ReturnedGraphicalElement = Nothing

        Dim Offset As Point = GetCurrentOffset(1, Nothing)


        'on calcule langle
        Dim Rotation As Integer = Me.GetContextAngle(Context, False, False)

        ' The combined object scales times the zoom are used only when the text has a parent
        ' graphical element and ConsiderScale is set; otherwise the zoom alone is the scale
        ' factor.
        Dim ScaleFactor As Single
        If Me.ParentGraphicalElement IsNot Nothing And ConsiderScale Then
            ScaleFactor = Me.GetCombinedScalesEx(False) * ZoomRatio
        Else
            ScaleFactor = ZoomRatio
        End If


        'on calcule loffset
        Dim TranslationOffset As Point = Me.GetContextPosition(Context, False, 0)

        'on copy le path afin de ne pas modifier loriginal
        Dim ContourPath As GraphicsPath = DirectCast(Me.ContourPath.Clone, Drawing2D.GraphicsPath)


        Dim ContourPathRepresentation As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(ContourPath, ScaleFactor, ZoomRatio, Rotation, TranslationOffset, New Point())

        ContourPathRepresentation = GetPathOffSetted(ContourPathRepresentation, ZoomRatio * RefGraphicalElement.Scale(1), MarginOffSet)

        If ContourPathRepresentation.IsVisible(AbsoluteMousePosition) Then
            ReturnedGraphicalElement = Me
        End If

        ContourPathRepresentation.Dispose()

        Return ReturnedGraphicalElement
    End Function

    ''' <summary>
    ''' Appends this text's export shapes to AlreadyExportedObjects, creating the list when Nothing.
    ''' Non-printable or blank texts add nothing. Otherwise a wipe-out for an opaque background is
    ''' added first, followed by the text itself.
    ''' </summary>
    Public Overrides Function GetExportedObjects(GraphicalContext As VeltaNoDictionary, Optional AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        If AlreadyExportedObjects Is Nothing Then
            AlreadyExportedObjects = New List(Of VeltaNoExportedObject)
        End If

        If Me.Printable = False Then
            Return AlreadyExportedObjects
        End If

        If Me.Value.Trim = "" Then
            Return AlreadyExportedObjects
        End If


        Dim ExportedPoints As New List(Of Point)
        ExportedPoints.Add(Me.GetContextPosition(GraphicalContext, False, 0))

        Dim Scale As Single = GetContextScale(GraphicalContext, False)
        Dim Rotation As Integer = GetContextAngle(GraphicalContext, False, False)

        AlreadyExportedObjects = GetExportedOpaqueBackGround(GraphicalContext, AlreadyExportedObjects, False)

        ' The exported text is trimmed, stripped of the no-such-query marker and word-wrapped. Its
        ' size is FontSize × 10 × the context scale, so FontSize 200 at scale 0.5 exports as 1000.
        ' Position, rotation, font name, alignment, colour and the four style flags go with it.
        Dim ExportText As String = Me.Value.Trim
        ExportText = ExportText.Replace(VeltaNoObject.cstNoSuchQueryError, "")

        'Does not show anymore ExportBaseText in exported textes (was troublesome)
        AlreadyExportedObjects.Add(New VeltaNoExportedTextObject(ExportedPoints, GetWordWrappedValue(ExportText, Me), Me.Font.Name, Me.FontSize * 10 * Scale, Rotation, Me.Alignment, Me.Color, Me.Bold, Me.Italic, Me.Underlined, Me.Strikeout))

        Return AlreadyExportedObjects
    End Function

    ''' <summary>
    ''' Exports the contour rectangle as a wipe-out polygon when the background is opaque or
    ''' ForceBackGround is set. The contour is transformed at zoom 1 with the context's rotation,
    ''' scale and position and no offsets, then turned into a point list.
    ''' </summary>
    Public Function GetExportedOpaqueBackGround(GraphicalContext As VeltaNoDictionary, Optional AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing, Optional ForceBackGround As Boolean = False) As List(Of VeltaNoExportedObject)
        If AlreadyExportedObjects Is Nothing Then
            AlreadyExportedObjects = New List(Of VeltaNoExportedObject)
        End If

        If Me.OpaqueBackground = True OrElse ForceBackGround Then
            Dim ContourPath As GraphicsPath = DirectCast(Me.ContourPath.Clone, Drawing2D.GraphicsPath)

            Dim Rotation As Integer = Me.GetContextAngle(GraphicalContext, False, False)

            'on calcule loffset
            Dim TranslationOffset As Point = Me.GetContextPosition(GraphicalContext, False, 0)

            Dim ScaleFactor As Single
            GetScaleFactors(GraphicalContext, 1, ScaleFactor, True)

            Dim ContourPathRepresentation As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(ContourPath, ScaleFactor, 1, Rotation, TranslationOffset, New Point())

            Dim ContourPoints As List(Of Point) = GetPointListFromGraphicsPath(ContourPathRepresentation)

            ContourPathRepresentation.Dispose()
            AlreadyExportedObjects.Add(New VeltaNoExportedWipeOutObject(ContourPoints))
        End If

        Return AlreadyExportedObjects
    End Function

    ''' <summary>
    ''' Removes every leading occurrence of the character: "000123" with '0' gives "123", "0000"
    ''' gives an empty string, and Nothing is returned as Nothing.
    ''' </summary>
    Public Shared Function RemoveLeadingCharacter(ByVal SourceString As String, ByVal LeadingCharacterToRemove As Char) As String
        If SourceString Is Nothing Then
            Return SourceString
        End If

        While SourceString.Length > 0 AndAlso SourceString.Substring(0, 1) = LeadingCharacterToRemove
            SourceString = SourceString.Remove(0, 1)
        End While

        Return SourceString

    End Function

    ''' <summary>
    ''' Keeps the length of SourceDelta but points it along the text's context angle: (3, 4) has
    ''' length 5, so it becomes (5, 0) at 0 degrees and (0, 5) at 90 degrees. The delta's own
    ''' direction is dropped, so (-3, -4) gives the same result, and the Point conversion rounds the
    ''' coordinates to integers.
    ''' </summary>
    Public Function FilterDeltaAcordingToOrientation(ByVal SourceDelta As Point, ByVal GraphicalContext As VeltaNoDictionary) As Point
        Dim Angle As Single = GetContextAngle(GraphicalContext, False, False)
        Dim Distance As Double = VeltaNoGraphicalObject.GetDistanceBetweenPoints(New Point(), SourceDelta)

        Dim ReturnedDelta As New Point(Distance * Math.Cos(Angle * Math.PI / 180), Distance * Math.Sin(Angle * Math.PI / 180))

        Return ReturnedDelta
    End Function


#End Region


#Region "Function Calls"

    ''' <summary>
    ''' Measures a string as GetGraphicsPath would draw it, with the same font, style, size and
    ''' format, and adds ContourOffSet on both sides. A string whose outline is 400 wide returns
    ''' 550, the width its contour rectangle would get, so word-wrap tests compare against MaxWidth
    ''' in the same terms as the contour.
    ''' </summary>
    Private Function GetStringWidth(StringValue As String) As Integer
        Dim ReturnedValue As Integer = 0


        Using tmpFont As Font = New Font(Font, FontSize)
            Using tmpPath As New GraphicsPath
                tmpPath.AddString(StringValue, Me.Font, Me.FontStyle, Me.FontSize, New Point(), Me.StringFormat)
                ReturnedValue = tmpPath.GetBounds.Width + 2 * ContourOffSet
            End Using
        End Using

        Return ReturnedValue
    End Function

    ''' <summary>
    ''' Wraps greedily on single spaces. Words are added to the current line while GetStringWidth of
    ''' the line stays within MaxWidth, and the line is closed with CRLF when the next word would
    ''' exceed it. With word wrap off the text is returned unchanged. A single word wider than
    ''' MaxWidth still gets its own line, unbroken.
    ''' </summary>
    Private Shared Function GetWordWrappedValue(ByVal TextValue As String, ByVal SourceTextObject As VeltaNoTextObject) As String
        Dim ReturnedValue As String = TextValue

        If SourceTextObject.WordWrap = False Then
            'pas be chanr
            Return ReturnedValue
        End If

        Dim WordList() As String = Split(ReturnedValue, " ")
        ReturnedValue = ""
        Dim CurrentLine As String = ""
        Dim NewRowStarted As Boolean = False
        For Each Value As String In WordList
            If CurrentLine = "" Then
                CurrentLine = Value
                Continue For
            End If
            ' For MaxWidth 500, if "aa bb" measures 450 and "aa bb cc" measures 620, the output is
            ' "aa bb", then CRLF, then "cc".
            Dim TempLine As String = CurrentLine & " " & Value
            'On calcule la largeur de la strine
            If SourceTextObject.GetStringWidth(TempLine) <= SourceTextObject.MaxWidth Then
                CurrentLine = TempLine
            Else
                If ReturnedValue <> "" Then
                    ReturnedValue = ReturnedValue & vbCrLf
                End If
                ReturnedValue = ReturnedValue & CurrentLine
                CurrentLine = Value
            End If
        Next

        ' The last line is still held in CurrentLine after the loop and is appended here. An empty
        ' input splits into one empty word and produces an empty result.
        If CurrentLine <> "" Then
            If ReturnedValue <> "" Then
                ReturnedValue = ReturnedValue & vbCrLf

            End If
            ReturnedValue = ReturnedValue & CurrentLine
        End If

        Return ReturnedValue
    End Function

    ''' <summary>
    ''' Hit-tests the word-wrap handle as a 130 × 130 square in the same top corner as the drawn
    ''' handle: the right side for Left and Center alignment, the left side otherwise. With a
    ''' displayed area at X 0 and width 1000, the square spans X 870 to 1000. The square is
    ''' transformed at zoom 1 with the context's rotation, scale and position, and the result is
    ''' False when word wrap is off or the context's first entry is not a graphical element.
    ''' </summary>
    Public Function IsMouseOverMaxWidthHandle(ByVal GraphicalContext As VeltaNoDictionary, ByVal ScaledMousePosition As Point) As Boolean
        If Not Me.WordWrap Then
            Return False
        End If
        Dim DisplayedArea As Rectangle = Me.GetDisplayedArea()

        Dim MaxWidthHandle As New Rectangle()

        Select Case Me.Alignment
            Case TextAlignments.Left, TextAlignments.Center
                MaxWidthHandle.X = DisplayedArea.X + DisplayedArea.Width - 130
                MaxWidthHandle.Y = DisplayedArea.Y
                MaxWidthHandle.Width = 130
                MaxWidthHandle.Height = MaxWidthHandle.Width
            Case Else
                MaxWidthHandle.X = DisplayedArea.X
                MaxWidthHandle.Y = DisplayedArea.Y
                MaxWidthHandle.Width = 130
                MaxWidthHandle.Height = MaxWidthHandle.Width
        End Select

        Dim RefGraphicalElement As VeltaNoGraphicalElement = TryCast(GraphicalContext.List(0), VeltaNoGraphicalElement)

        If RefGraphicalElement Is Nothing Then
            Return False

        End If

        Dim result As Boolean = False

        Using Path As New GraphicsPath()
            Path.AddRectangle(MaxWidthHandle)

            Dim Rotation As Integer = Me.GetContextAngle(GraphicalContext, False, False)
            Dim TranslationOffset As Point = Me.GetContextPosition(GraphicalContext, False, 0)

            Dim ScaleFactor As Single
            GetScaleFactors(GraphicalContext, 1, ScaleFactor, True)

            Dim GraphicsPathRapresentation = GetScaledAndTranslatedPath(Path, ScaleFactor, 1, Rotation, TranslationOffset, New Point())

            If GraphicsPathRapresentation.IsVisible(ScaledMousePosition) Then
                result = True
            End If

        End Using

        Return result

    End Function

    ''' <summary>
    ''' Texts of class "Title block coordinates settings" return their name unchanged instead of
    ''' being renumbered; all other texts follow the base numbering.
    ''' </summary>
    Public Overrides Function Renumber(Optional ReferenceObject As VeltaNoWorkObject = Nothing, Optional CurrentNumberingFormat As VeltaNoNumberingFormat = Nothing) As String
        'plan
        'si cest un objet de setwork of title block
        'cest quune partie dune formule,et donc aucun numbering ne sapplique

        If Me.Class IsNot Nothing Then
            If Me.Class.Name = "Title block coordinates settings" Then
                Return Me.Name
            End If
        End If

        Return MyBase.Renumber(ReferenceObject, CurrentNumberingFormat)
    End Function

    ''' <summary>
    ''' A child added to the text only invalidates the drawing caches; nothing is recorded in a
    ''' child cache.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(AddedObject As VeltaNoObject)
        Me.ResetGraphicalCashes(False)
    End Sub

    ''' <summary>
    ''' Uses the same truncated label as DisplayedLabel(False).
    ''' </summary>
    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        Return Me.DisplayedLabel(False)
    End Function

    ''' <summary>
    ''' A system text owned by a dimension deletes the whole dimension instead, never as part of a
    ''' cut operation; every other text uses the base deletion.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional RaiseRefresh As Boolean = True, Optional ConfirmationMessage As Boolean = True, Optional OverrideSystemObject As Boolean = False, Optional DeleteFromCutOperation As Boolean = False)
        'The Parent dimension dont use the common delete tasks
        If Me.IsSystem AndAlso Me.ParentDimension IsNot Nothing Then
            Me.ParentDimension.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, False)
        Else
            MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Runs when one of the text's values changes. Caches are reset without touching children, and
    ''' the ribbon is rebuilt except while the environment loads, without an active UI, or during a
    ''' threading process. The checks below add follow-ups for specific properties.
    ''' </summary>
    Private Sub VeltaNoTextObject_ObjectValueChanged(SourceObject As VeltaNoObject, ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder) Handles Me.ObjectValueChanged
        Me.ResetCashedValues(False)

        If Not VeltaNoEnvironment.EnvironmentLoading Then
            If Session.ActiveUI IsNot Nothing Then
                If Not VeltaNoThreadingProcess.ThreadingInProcess Then
                    Session.ActiveUI.SetRibbon()
                End If
            End If
        End If

        ' Switching word wrap on sets MaxWidth to the measured width of the current value, so the
        ' whole text first fits on one line.
        If ValueHolder IsNot Nothing AndAlso ValueHolder.Name = "Word wrap" Then
            Dim Value As String = ValueHolder.GetValue(Me, True)
            If Value = cstVeltaNoTRUE Then
                Me.MaxWidth = GetStringWidth(Me.Value)

            End If

        End If

        If ValueHolder IsNot Nothing AndAlso ValueHolder.Name = "Max width" Then
            ' A max width under 100 is raised to 100. If that assignment raises this event again,
            ' the new value already passes the check, so the adjustment happens once.
            If Me.MaxWidth < 100 Then
                Me.MaxWidth = 100
            End If
        End If

        ' The property name is trimmed and compared in upper case, so "Displayed" matches in any
        ' spelling of case. A change to it also resets the owning connection's caches.
        If ValueHolder IsNot Nothing AndAlso ValueHolder.Name.Trim.ToUpper = "DISPLAYED" Then

            If Me.ParentConnection IsNot Nothing Then
                Me.ParentConnection.ResetCashedValues(False)
            End If

        End If
    End Sub


End Class
