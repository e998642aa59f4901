Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Partial Public Class VeltaNoTitleBlock
    Inherits VeltaNoGraphicalBlock
    ''' <summary>
    ''' These strings are the literal values stored in the class property definitions, and each
    ''' getter below compares the stored text against them exactly. Changing one would make values
    ''' already stored fall into the getter's Case Else branch. Each list constant joins its two
    ''' choices with vbCrLf, one choice per line.
    ''' </summary>
    Public Shared ReadOnly cstFixedHeightRowSeparationMethod As String = "Fixed height"
    Public Shared ReadOnly cstNumberOfRowsSeparationMethod As String = "Number of rows"
    Public Shared ReadOnly cstRowsSeparationMethodList As String = cstFixedHeightRowSeparationMethod & vbCrLf & cstNumberOfRowsSeparationMethod
    Public Shared ReadOnly cstFixedWidthColumnSeparationMethod As String = "Fixed width"
    Public Shared ReadOnly cstNumberOfColumnsSeparationMethod As String = "Number of columns"
    Public Shared ReadOnly cstColumnsSeparationMethodList As String = cstFixedWidthColumnSeparationMethod & vbCrLf & cstNumberOfColumnsSeparationMethod
    Public Shared ReadOnly cstAlphabeticalNumberingType As String = "Alphabetical"
    Public Shared ReadOnly cstNumericalNumberingType As String = "Numerical"
    Public Shared ReadOnly cstNumberingTypesList As String = cstAlphabeticalNumberingType & vbCrLf & cstNumericalNumberingType
    Public Shared ReadOnly cstAscendingRowDisplayorder As String = "Ascending"
    Public Shared ReadOnly cstDescendingRowDisplayorder As String = "Descending"
    Public Shared ReadOnly cstRowDisplayordersList As String = cstAscendingRowDisplayorder & vbCrLf & cstDescendingRowDisplayorder
    Public Shared ReadOnly cstLeftToRightColumnDisplayOrder As String = "Left to right"
    Public Shared ReadOnly cstRightToLeftDisplayOrder As String = "Right to left"
    Public Shared ReadOnly cstColumnDisplayordersList As String = cstLeftToRightColumnDisplayOrder & vbCrLf & cstRightToLeftDisplayOrder

    ''' <summary>
    ''' Only forwards the blank-creation flag to the base. No coordinates settings child is made
    ''' here; CoordinatesReferenceText creates one on first access when none is found among the
    ''' children.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Builds a new title block under Parent. The coordinates settings child is created straight
    ''' after the base constructor, so CoordinatesReferenceText later finds it by its class name
    ''' instead of creating a second one.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "Graphical Block", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, Nothing)
        Dim CoordinatesSettings As New VeltaNoTitleBlockCoordinatesSettings(Me, "Title block coordinates settings", "Title block coordinates settings")
        ' Marked IsSystem here, as is the child that CoordinatesReferenceText creates, so the
        ' child gets the same flag whichever path creates it.
        CoordinatesSettings.IsSystem = True
        ' When FromDerivedClass is True the child-added notification is skipped here and left to
        ' the caller. Otherwise the parent is notified at this point, once the settings child
        ' already exists.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' The getter returns 1 for any InputZoom and the setter discards what is assigned, so the
    ''' block keeps unit scale; CanScale below also reports False.
    ''' </summary>
    Public Overrides Property Scale(Optional ByVal InputZoom As Single = 1) As Single
        Get
            Return 1
        End Get
        Set(ByVal value As Single)
        End Set
    End Property

    ''' <summary>
    ''' Caching pattern used by most settings here: the PropertyDefinition reference doubles as the
    ''' "parsed" flag. While it is Nothing, the next read fetches the definition through
    ''' [Class].Item(name, True) and parses the stored string again. Clearing it, as the setters,
    ''' ResetCashedValues and UpdateCashedProperty do, forces that re-read.
    ''' </summary>
    Private _CashedShowCoordinatesPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedShowCoordinates As Boolean
    ''' <summary>
    ''' Defines if coordinates needs to be shown
    ''' </summary>
    Public Property ShowCoordinates As Boolean
        Get
            If _CashedShowCoordinatesPropertyDefinition Is Nothing Then
                _CashedShowCoordinatesPropertyDefinition = [Class].Item("Show coordinates", True)
                ' Only the exact cstVeltaNoTRUE string reads as True. Anything else, including
                ' an empty value, reads as False.
                Select Case _CashedShowCoordinatesPropertyDefinition.GetValue(Me)
                    Case cstVeltaNoTRUE
                        _CashedShowCoordinates = True
                    Case Else
                        _CashedShowCoordinates = False
                End Select

            End If
            Return _CashedShowCoordinates
        End Get
        Set(ByVal value As Boolean)
            ' Writes only when nothing is cached yet or the value differs from the cached one. The
            ' boolean is stored as cstVeltaNoTRUE or cstVeltaNoFALSE, and the cached definition is
            ' dropped instead of the field being updated, so the next read parses back what was
            ' actually stored.
            If _CashedShowCoordinatesPropertyDefinition Is Nothing OrElse value <> _CashedShowCoordinates Then
                Select Case value
                    Case True
                        [Class].Item("Show coordinates", True).SetValue(Me, cstVeltaNoTRUE)
                    Case False
                        [Class].Item("Show coordinates", True).SetValue(Me, cstVeltaNoFALSE)
                End Select
                _CashedShowCoordinatesPropertyDefinition = Nothing
            End If
        End Set
    End Property
    Private _CashedCoordinatesWidthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedCoordinatesWidth As Integer
    ''' <summary>
    ''' Defines the width of the coordinates 
    ''' </summary>
    Public Property CoordinatesWidth As Integer
        Get
            ' The raw band width is parsed with CInt and cached, but the width reported depends on
            ' two other settings: it is 0 while ShowCoordinates is False or UseLineNumbers is
            ' True. For a stored 500 with coordinates shown in standard mode the result is 500.
            ' Switching to line numbers makes it 0, so the inner frame, the separator lengths and
            ' the corner gap all collapse to the sheet edge.
            If _CashedCoordinatesWidthPropertyDefinition Is Nothing Then
                _CashedCoordinatesWidthPropertyDefinition = [Class].Item("Coordinates width", True)
                _CashedCoordinatesWidth = CInt(_CashedCoordinatesWidthPropertyDefinition.GetValue(Me))
            End If
            If ShowCoordinates = False Then
                Return 0
            Else
                If UseLineNumbers = True Then
                    Return 0
                Else
                    Return _CashedCoordinatesWidth
                End If
            End If
        End Get
        Set(ByVal value As Integer)
            ' Stores the integer as text. Stored text that is not numeric would make the getter's
            ' CInt throw InvalidCastException on the next read.
            If _CashedCoordinatesWidthPropertyDefinition Is Nothing OrElse value <> _CashedCoordinatesWidth Then
                [Class].Item("Coordinates width", True).SetValue(Me, value.ToString)
                _CashedCoordinatesWidthPropertyDefinition = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the same stored width and shares its cache fields with CoordinatesWidth, but ignores
    ''' ShowCoordinates and UseLineNumbers. Row-number drawing and export use it as the x offset of
    ''' line-number text, where CoordinatesWidth would already be 0.
    ''' </summary>
    Private ReadOnly Property LineNumberOffSet As Integer
        Get
            If _CashedCoordinatesWidthPropertyDefinition Is Nothing Then
                _CashedCoordinatesWidthPropertyDefinition = [Class].Item("Coordinates width", True)
                _CashedCoordinatesWidth = CInt(_CashedCoordinatesWidthPropertyDefinition.GetValue(Me))
            End If
            Return _CashedCoordinatesWidth
        End Get
    End Property

    Private _CashedDrawCoordinatesInsideLinePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedDrawCoordinatesInsideLine As Boolean
    ''' <summary>
    ''' Defines if the coordinates needs to be drawn inside of the rectangle line
    ''' </summary>
    Public Property DrawCoordinatesInsideLine As Boolean
        Get
            ' Any stored text other than cstVeltaNoTRUE reads as False. When True, Draw and
            ' GetExportedObjects add a second rectangle inset by CoordinatesWidth on every side of
            ' the sheet frame.
            If _CashedDrawCoordinatesInsideLinePropertyDefinition Is Nothing Then
                _CashedDrawCoordinatesInsideLinePropertyDefinition = [Class].Item("Coordinates inside line", True)
                Select Case _CashedDrawCoordinatesInsideLinePropertyDefinition.GetValue(Me)
                    Case cstVeltaNoTRUE
                        _CashedDrawCoordinatesInsideLine = True
                    Case Else
                        _CashedDrawCoordinatesInsideLine = False
                End Select
            End If
            Return _CashedDrawCoordinatesInsideLine
        End Get
        Set(ByVal value As Boolean)
            If _CashedDrawCoordinatesInsideLinePropertyDefinition Is Nothing OrElse value <> DrawCoordinatesInsideLine Then
                Select Case value
                    Case True
                        [Class].Item("Coordinates inside line", True).SetValue(Me, cstVeltaNoTRUE)
                    Case False
                        [Class].Item("Coordinates inside line", True).SetValue(Me, cstVeltaNoFALSE)
                End Select
                _CashedDrawCoordinatesInsideLinePropertyDefinition = Nothing
            End If
        End Set
    End Property
    Private _CashedShowCoordinatesSeparatorsPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedShowCoordinatesSeparators As Boolean
    ''' <summary>
    ''' Defines if coordinates separators need to be shown
    ''' </summary>
    Public Property ShowCoordinatesSeparators As Boolean
        Get
            ' Read only by the separator routines: when False, DrawRowSeparators,
            ' DrawColumnSeparators and both export counterparts add no lines, while the coordinate
            ' labels are still drawn.
            If _CashedShowCoordinatesSeparatorsPropertyDefinition Is Nothing Then
                _CashedShowCoordinatesSeparatorsPropertyDefinition = [Class].Item("Coordinates separators", True)
                Select Case _CashedShowCoordinatesSeparatorsPropertyDefinition.GetValue(Me)
                    Case cstVeltaNoTRUE
                        _CashedShowCoordinatesSeparators = True
                    Case Else
                        _CashedShowCoordinatesSeparators = False
                End Select
            End If
            Return _CashedShowCoordinatesSeparators
        End Get
        Set(ByVal value As Boolean)
            If _CashedShowCoordinatesSeparatorsPropertyDefinition Is Nothing OrElse value <> _CashedShowCoordinatesSeparators Then
                Select Case value
                    Case True
                        [Class].Item("Coordinates separators", True).SetValue(Me, cstVeltaNoTRUE)
                    Case False
                        [Class].Item("Coordinates separators", True).SetValue(Me, cstVeltaNoFALSE)
                End Select
                _CashedShowCoordinatesSeparatorsPropertyDefinition = Nothing
            End If
        End Set
    End Property
#Region "Coordinates font properties"
    ''' <summary>
    ''' Of the code here, only Upgrade reads the block-level font settings in this region (family,
    ''' size, bold, italic, strikeout, underline), copying them onto CoordinatesReferenceText.
    ''' Drawing and export take their font, size and style from that child.
    ''' </summary>
    Private _CashedCoordinatesFontPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedCoordinatesFont As FontFamily
    ''' <summary>
    ''' Defines the font used to display the coordinates
    ''' </summary>
    Public Property CoordinatesFont As FontFamily
        Get
            If _CashedCoordinatesFontPropertyDefinition Is Nothing Then
                _CashedCoordinatesFontPropertyDefinition = [Class].Item("Coordinates font", True)
                ' A new FontFamily is built from the stored family name. The FontFamily
                ' constructor throws ArgumentException when no installed family has that name, and
                ' the exception reaches the caller.
                _CashedCoordinatesFont = New FontFamily(_CashedCoordinatesFontPropertyDefinition.GetValue(Me))
            End If
            Return _CashedCoordinatesFont
        End Get
        Set(ByVal value As FontFamily)
            ' The family name is written first. The cached FontFamily is then disposed and both
            ' cache fields cleared, so the next read builds a fresh family from the stored name
            ' instead of keeping the caller's instance.
            [Class].Item("Coordinates font", True).SetValue(Me, value.Name)
            If _CashedCoordinatesFont IsNot Nothing Then
                _CashedCoordinatesFont.Dispose()
            End If
            _CashedCoordinatesFont = Nothing
            _CashedCoordinatesFontPropertyDefinition = Nothing
        End Set
    End Property
    Private _CashedCoordinatesFontSizePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedCoordinatesFontSize As Single
    ''' <summary>
    ''' Defines the size of the font used to display the coordinates
    ''' </summary>
    Public Property CoordinatesFontSize As Single
        Get
            ' Read here only by Upgrade, which copies it to CoordinatesReferenceText.FontSize; the
            ' row and column labels are sized from that child.
            If _CashedCoordinatesFontSizePropertyDefinition Is Nothing Then
                _CashedCoordinatesFontSizePropertyDefinition = [Class].Item("Coordinates font size", True)
                _CashedCoordinatesFontSize = CInt(_CashedCoordinatesFontSizePropertyDefinition.GetValue(Me))
            End If
            Return _CashedCoordinatesFontSize
        End Get
        Set(ByVal value As Single)
            [Class].Item("Coordinates font size", True).SetValue(Me, value.ToString)
            _CashedCoordinatesFontSizePropertyDefinition = Nothing
        End Set
    End Property
    Private _CashedCoordinatesFontBoldPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedCoordinatesFontBold As Boolean
    ''' <summary>
    ''' Defines if enabled the bold style is used to display the coordinates
    ''' </summary>
    Public Property CoordinatesFontBold As Boolean
        Get
            ' Any stored text other than cstVeltaNoTRUE reads as False. Upgrade copies the result
            ' to CoordinatesReferenceText.Bold, which GetFontStyle reads when building the label
            ' style.
            If _CashedCoordinatesFontBoldPropertyDefinition Is Nothing Then
                _CashedCoordinatesFontBoldPropertyDefinition = [Class].Item("Coordinates font Bold", True)
                Select Case _CashedCoordinatesFontBoldPropertyDefinition.GetValue(Me)
                    Case cstVeltaNoTRUE
                        _CashedCoordinatesFontBold = True
                    Case Else
                        _CashedCoordinatesFontBold = False
                End Select
            End If
            Return _CashedCoordinatesFontBold
        End Get
        Set(ByVal value As Boolean)
            If _CashedCoordinatesFontBoldPropertyDefinition Is Nothing OrElse value <> _CashedCoordinatesFontBold Then
                Select Case value
                    Case True
                        [Class].Item("Coordinates font Bold", True).SetValue(Me, cstVeltaNoTRUE)
                    Case False
                        [Class].Item("Coordinates font Bold", True).SetValue(Me, cstVeltaNoFALSE)
                End Select
                _CashedCoordinatesFontBoldPropertyDefinition = Nothing
            End If
        End Set
    End Property
    Private _CashedCoordinatesFontItalicPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedCoordinatesFontItalic As Boolean
    ''' <summary>
    ''' Defines if enabled the Italic style is used to display the coordinates
    ''' </summary>
    Public Property CoordinatesFontItalic As Boolean
        Get
            ' Same parsing as the bold flag. Upgrade copies it to CoordinatesReferenceText.Italic,
            ' the value GetFontStyle actually combines.
            If _CashedCoordinatesFontItalicPropertyDefinition Is Nothing Then
                _CashedCoordinatesFontItalicPropertyDefinition = [Class].Item("Coordinates font Italic", True)
                Select Case _CashedCoordinatesFontItalicPropertyDefinition.GetValue(Me)
                    Case cstVeltaNoTRUE
                        _CashedCoordinatesFontItalic = True
                    Case Else
                        _CashedCoordinatesFontItalic = False
                End Select
            End If
            Return _CashedCoordinatesFontItalic
        End Get
        Set(ByVal value As Boolean)
            If _CashedCoordinatesFontItalicPropertyDefinition Is Nothing OrElse value <> _CashedCoordinatesFontItalic Then
                Select Case value
                    Case True
                        [Class].Item("Coordinates font Italic", True).SetValue(Me, cstVeltaNoTRUE)
                    Case False
                        [Class].Item("Coordinates font Italic", True).SetValue(Me, cstVeltaNoFALSE)
                End Select
                _CashedCoordinatesFontItalicPropertyDefinition = Nothing
            End If
        End Set
    End Property
    Private _CashedCoordinatesFontStrikeoutPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedCoordinatesFontStrikeout As Boolean
    ''' <summary>
    ''' Defines if enabled the strikeout style is used to display the coordinates
    ''' </summary>
    Public Property CoordinatesFontStrikeout As Boolean
        Get
            ' Same parsing as the bold flag; Upgrade carries it over to
            ' CoordinatesReferenceText.Strikeout.
            If _CashedCoordinatesFontStrikeoutPropertyDefinition Is Nothing Then
                _CashedCoordinatesFontStrikeoutPropertyDefinition = [Class].Item("Coordinates font Strikeout", True)
                Select Case _CashedCoordinatesFontStrikeoutPropertyDefinition.GetValue(Me)
                    Case cstVeltaNoTRUE
                        _CashedCoordinatesFontStrikeout = True
                    Case Else
                        _CashedCoordinatesFontStrikeout = False
                End Select
            End If
            Return _CashedCoordinatesFontStrikeout
        End Get
        Set(ByVal value As Boolean)
            If _CashedCoordinatesFontStrikeoutPropertyDefinition Is Nothing OrElse value <> _CashedCoordinatesFontStrikeout Then
                Select Case value
                    Case True
                        [Class].Item("Coordinates font Strikeout", True).SetValue(Me, cstVeltaNoTRUE)
                    Case False
                        [Class].Item("Coordinates font Strikeout", True).SetValue(Me, cstVeltaNoFALSE)
                End Select
                _CashedCoordinatesFontStrikeoutPropertyDefinition = Nothing
            End If
        End Set
    End Property

    Private _CashedCoordinatesFontUnderlinedPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedCoordinatesFontUnderlined As Boolean
    ''' <summary>
    ''' Defines if enabled the underlined style is used to display the coordinates
    ''' </summary>
    Public Property CoordinatesFontUnderlined As Boolean
        Get
            ' Same parsing as the bold flag; Upgrade carries it over to
            ' CoordinatesReferenceText.Underlined.
            If _CashedCoordinatesFontUnderlinedPropertyDefinition Is Nothing Then
                _CashedCoordinatesFontUnderlinedPropertyDefinition = [Class].Item("Coordinates font Underlined", True)
                Select Case _CashedCoordinatesFontUnderlinedPropertyDefinition.GetValue(Me)
                    Case cstVeltaNoTRUE
                        _CashedCoordinatesFontUnderlined = True
                    Case Else
                        _CashedCoordinatesFontUnderlined = False
                End Select
            End If
            Return _CashedCoordinatesFontUnderlined
        End Get
        Set(ByVal value As Boolean)
            If _CashedCoordinatesFontUnderlinedPropertyDefinition Is Nothing OrElse value <> _CashedCoordinatesFontUnderlined Then
                Select Case value
                    Case True
                        [Class].Item("Coordinates font Underlined", True).SetValue(Me, cstVeltaNoTRUE)
                    Case False
                        [Class].Item("Coordinates font Underlined", True).SetValue(Me, cstVeltaNoFALSE)
                End Select
                _CashedCoordinatesFontUnderlinedPropertyDefinition = Nothing
            End If
        End Set
    End Property
    Private _CashedCrossReferenceFormatPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedCrossReferenceFormat As String
    ''' <summary>
    ''' Holds the cross reference pattern as raw text with no parsing. ResetCoordinates rewrites it
    ''' on every switch between standard coordinates and line numbering, so a custom pattern is
    ''' replaced at each switch.
    ''' </summary>
    Public Property CrossReferenceFormat As String
        Get
            If _CashedCrossReferenceFormatPropertyDefinition Is Nothing Then
                _CashedCrossReferenceFormatPropertyDefinition = [Class].Item("Cross reference format", True)
                _CashedCrossReferenceFormat = _CashedCrossReferenceFormatPropertyDefinition.GetValue(Me, False)
            End If
            Return _CashedCrossReferenceFormat
        End Get
        Set(ByVal value As String)
            ' Plain string comparison: assigning the same text again while the definition is
            ' cached writes nothing.
            If _CashedCrossReferenceFormatPropertyDefinition Is Nothing OrElse value <> _CashedCrossReferenceFormat Then
                [Class].Item("Cross reference format", True).SetValue(Me, value)
                _CashedCrossReferenceFormatPropertyDefinition = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backing state for the label font style, which GetFontStyle combines from the bold, italic,
    ''' strikeout and underline flags of CoordinatesReferenceText. ResetCashedValues clears the flag
    ''' so the style is recomputed.
    ''' </summary>
    Private _CoordinatesFontStyleCashed As Boolean = False
    Private _CashedCoordinatesFontStyle As FontStyle
    ''' <summary>
    ''' Defines the coordinates font style
    ''' </summary>
    Private ReadOnly Property CoordinatesFontStyle() As FontStyle
        Get
            If _CoordinatesFontStyleCashed = False Then
                _CashedCoordinatesFontStyle = GetFontStyle()
            End If
            Return _CashedCoordinatesFontStyle
        End Get
    End Property
    ''' <summary>
    ''' Created on first use from the colour of the unzoomed contour pen, so the label fill matches
    ''' the line colour. Both reset methods dispose it and set it to Nothing, so the next draw picks
    ''' up a changed colour.
    ''' </summary>
    Private _CashedCoordinatesTextBrush As SolidBrush
    ''' <summary>
    ''' Defines the coordinates text brush
    ''' </summary>
    Private ReadOnly Property CoordinatesTextBrush() As SolidBrush
        Get
            If _CashedCoordinatesTextBrush Is Nothing Then
                _CashedCoordinatesTextBrush = New SolidBrush(ContourPen(1.0, Nothing).Color)
            End If
            Return _CashedCoordinatesTextBrush
        End Get
    End Property
    Private _StringFormatCashed As Boolean = False
    Private _CashedStringFormat As StringFormat
    ''' <summary>
    ''' Defines the string format for coordinates
    ''' </summary>
    Private ReadOnly Property CoordinatesStringFormat() As StringFormat
        Get
            ' Alignment is fixed from the mode when the format is first built: Center in standard
            ' mode, so each label is centred on its row or column position, and Near in
            ' line-number mode, so numbers start at the line-number offset. UpdateCashedProperty
            ' clears the flag when the Use line numbers definition changes, and ResetCashedValues
            ' clears it too, so the alignment follows the mode.
            If _StringFormatCashed = False Then
                _CashedStringFormat = New StringFormat()
                _StringFormatCashed = True

                Select Case UseLineNumbers
                    Case False : _CashedStringFormat.Alignment = StringAlignment.Center
                    Case True : _CashedStringFormat.Alignment = StringAlignment.Near
                End Select
            End If
            Return _CashedStringFormat
        End Get
    End Property
#End Region

#Region "Row properties"
    Private _CashedRowSeparationMethodPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedRowSeparationMethod As CoordinatesSeparationMethods
    ''' <summary>
    ''' Defines the Coordinates separation method
    ''' </summary>
    Public Property RowSeparationMethod As CoordinatesSeparationMethods
        Get
            ' Only the exact Fixed height text selects FixedDimension; any other stored text, an
            ' empty value included, reads as ByNumber. The setter mirrors this: every enum value
            ' except FixedDimension is written as the Number of rows text.
            If _CashedRowSeparationMethodPropertyDefinition Is Nothing Then
                _CashedRowSeparationMethodPropertyDefinition = [Class].Item("Row separation method", True)
                Select Case _CashedRowSeparationMethodPropertyDefinition.GetValue(Me)
                    Case cstFixedHeightRowSeparationMethod
                        _CashedRowSeparationMethod = CoordinatesSeparationMethods.FixedDimension
                    Case Else
                        _CashedRowSeparationMethod = CoordinatesSeparationMethods.ByNumber
                End Select
            End If
            Return _CashedRowSeparationMethod
        End Get
        Set(ByVal value As CoordinatesSeparationMethods)
            If _CashedRowSeparationMethodPropertyDefinition Is Nothing OrElse value <> _CashedRowSeparationMethod Then
                Select Case value
                    Case CoordinatesSeparationMethods.FixedDimension
                        [Class].Item("Row separation method", True).SetValue(Me, cstFixedHeightRowSeparationMethod)
                    Case Else
                        [Class].Item("Row separation method", True).SetValue(Me, cstNumberOfRowsSeparationMethod)
                End Select
                _CashedRowSeparationMethodPropertyDefinition = Nothing
            End If
        End Set
    End Property
    Private _CashedRowFixedHeightPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedRowFixedHeight As Integer
    ''' <summary>
    ''' Defines the fixed height separation between rows
    ''' </summary>
    Public Property RowFixedHeight As Integer
        Get
            ' Row pitch used when the separation method is FixedDimension. GetRowHeight returns it
            ' unchanged and NumberOfRows divides the usable sheet height by it. ResetCoordinates
            ' sets 600 for line numbering and 2000 for standard coordinates.
            If _CashedRowFixedHeightPropertyDefinition Is Nothing Then
                _CashedRowFixedHeightPropertyDefinition = [Class].Item("Row fixed height", True)
                _CashedRowFixedHeight = CInt(_CashedRowFixedHeightPropertyDefinition.GetValue(Me))
            End If
            Return _CashedRowFixedHeight
        End Get
        Set(ByVal value As Integer)
            If _CashedRowFixedHeightPropertyDefinition Is Nothing OrElse value <> _CashedRowFixedHeight Then
                [Class].Item("Row fixed height", True).SetValue(Me, value.ToString)
                _CashedRowFixedHeightPropertyDefinition = Nothing
            End If
        End Set
    End Property
    Private _CashedRowFixedNumberPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedRowFixedNumber As Integer
    ''' <summary>
    ''' Defines the number of rows
    ''' </summary>
    Public Property RowFixedNumber As Integer
        Get
            ' Row count used when rows are separated ByNumber: GetRowHeight divides the sheet
            ' height by it, and NumberOfRows returns it directly.
            If _CashedRowFixedNumberPropertyDefinition Is Nothing Then
                _CashedRowFixedNumberPropertyDefinition = [Class].Item("Row fixed number", True)
                _CashedRowFixedNumber = CInt(_CashedRowFixedNumberPropertyDefinition.GetValue(Me))
            End If
            Return _CashedRowFixedNumber
        End Get
        Set(ByVal value As Integer)
            If _CashedRowFixedNumberPropertyDefinition Is Nothing OrElse value <> _CashedRowFixedNumber Then
                [Class].Item("Row fixed number", True).SetValue(Me, value.ToString)
                _CashedRowFixedNumberPropertyDefinition = Nothing
            End If
        End Set
    End Property
    Private _CashedRowNumberingTypePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedRowNumberingType As NumberingTypes
    ''' <summary>
    ''' Defines the row numbering type
    ''' </summary>
    Public Property RowNumberingType As NumberingTypes
        Get
            ' Only the exact Numerical text selects numbers; anything else, an empty value
            ' included, gives letters. In standard mode the letters come from Chr(65 + row index),
            ' so row 0 is A.
            If _CashedRowNumberingTypePropertyDefinition Is Nothing Then
                _CashedRowNumberingTypePropertyDefinition = [Class].Item("Row numbering type", True)
                Select Case _CashedRowNumberingTypePropertyDefinition.GetValue(Me)
                    Case cstNumericalNumberingType
                        _CashedRowNumberingType = NumberingTypes.Numerical
                    Case Else
                        _CashedRowNumberingType = NumberingTypes.Alphabetical
                End Select
            End If
            Return _CashedRowNumberingType
        End Get
        Set(ByVal value As NumberingTypes)
            If _CashedRowNumberingTypePropertyDefinition Is Nothing OrElse value <> _CashedRowNumberingType Then
                Select Case value
                    Case NumberingTypes.Numerical
                        [Class].Item("Row numbering type", True).SetValue(Me, cstNumericalNumberingType)
                    Case Else
                        [Class].Item("Row numbering type", True).SetValue(Me, cstAlphabeticalNumberingType)
                End Select
                _CashedRowNumberingTypePropertyDefinition = Nothing
            End If
        End Set
    End Property
    Private _CashedRowDisplayOrderPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedRowDisplayOrder As RowDisplayOrders
    ''' <summary>
    ''' Defines the row display order
    ''' </summary>
    Public Property RowDisplayOrder As RowDisplayOrders
        Get
            ' Only the exact Ascending text selects Ascending; any other stored text reads as
            ' Descending. Descending numbering counts from the high-y edge, which
            ' MoveToProperCornerIfNeeded treats as the top: GetRowNumberValue flips the y position
            ' before dividing by the row height.
            If _CashedRowDisplayOrderPropertyDefinition Is Nothing Then
                _CashedRowDisplayOrderPropertyDefinition = [Class].Item("Row display order", True)
                Select Case _CashedRowDisplayOrderPropertyDefinition.GetValue(Me)
                    Case cstAscendingRowDisplayorder
                        _CashedRowDisplayOrder = RowDisplayOrders.Ascending
                    Case Else
                        _CashedRowDisplayOrder = RowDisplayOrders.Descending
                End Select
            End If
            Return _CashedRowDisplayOrder
        End Get
        Set(ByVal value As RowDisplayOrders)
            If _CashedRowDisplayOrderPropertyDefinition Is Nothing OrElse value <> _CashedRowDisplayOrder Then
                Select Case value
                    Case RowDisplayOrders.Ascending
                        [Class].Item("Row display order", True).SetValue(Me, cstAscendingRowDisplayorder)
                    Case Else
                        [Class].Item("Row display order", True).SetValue(Me, cstDescendingRowDisplayorder)
                End Select
                _CashedRowDisplayOrderPropertyDefinition = Nothing
            End If
        End Set
    End Property
#End Region
#Region "Column properties"
    ''' <summary>
    ''' Unlike most settings here, this one is cached with a Boolean flag rather than a definition
    ''' reference, so UpdateCashedProperty cannot match it by identity. That method clears the flag
    ''' after every property update, ResetGraphicalCashes clears it too, and so does this setter
    ''' after writing.
    ''' </summary>
    Private _ColumnSeparationMethodCashed As Boolean = False
    Private _CashedColumnSeparationMethod As CoordinatesSeparationMethods
    ''' <summary>
    ''' Defines the Coordinates separation method
    ''' </summary>
    Public Property ColumnSeparationMethod As CoordinatesSeparationMethods
        Get
            If _ColumnSeparationMethodCashed = False Then
                Dim DefinitionValue As String = [Class].Item("Column separation method", True).GetValue(Me)
                Select Case DefinitionValue
                    Case cstFixedWidthColumnSeparationMethod
                        _CashedColumnSeparationMethod = CoordinatesSeparationMethods.FixedDimension
                    Case Else
                        _CashedColumnSeparationMethod = CoordinatesSeparationMethods.ByNumber
                End Select
                _ColumnSeparationMethodCashed = True
            End If
            Return _CashedColumnSeparationMethod
        End Get
        Set(ByVal value As CoordinatesSeparationMethods)
            If (_ColumnSeparationMethodCashed = False) OrElse value <> _CashedColumnSeparationMethod Then
                Select Case value
                    Case CoordinatesSeparationMethods.FixedDimension
                        [Class].Item("Column separation method", True).SetValue(Me, cstFixedWidthColumnSeparationMethod)
                    Case Else
                        [Class].Item("Column separation method", True).SetValue(Me, cstNumberOfColumnsSeparationMethod)
                End Select
                _ColumnSeparationMethodCashed = False
            End If

        End Set
    End Property
    Private _CashedColumnFixedWidthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedColumnFixedWidth As Integer
    ''' <summary>
    ''' Defines the fixed width separation between columns
    ''' </summary>
    Public Property ColumnFixedWidth As Integer
        Get
            ' Column pitch used in FixedDimension mode: NumberOfColumns divides the sheet width by
            ' it and GetColumnWidth returns it as is.
            If _CashedColumnFixedWidthPropertyDefinition Is Nothing Then
                _CashedColumnFixedWidthPropertyDefinition = [Class].Item("Column fixed width", True)
                _CashedColumnFixedWidth = CInt(_CashedColumnFixedWidthPropertyDefinition.GetValue(Me))
            End If
            Return _CashedColumnFixedWidth
        End Get
        Set(ByVal value As Integer)
            If _CashedColumnFixedWidthPropertyDefinition Is Nothing OrElse value <> _CashedColumnFixedWidth Then
                [Class].Item("Column fixed width", True).SetValue(Me, value.ToString)
                _CashedColumnFixedWidthPropertyDefinition = Nothing
            End If

        End Set
    End Property
    Private _CashedColumnFixedNumberPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedColumnFixedNumber As Integer
    ''' <summary>
    ''' Defines the number of columns
    ''' </summary>
    Public Property ColumnFixedNumber As Integer
        Get
            ' Column count for ByNumber mode. SetDisplayedCoordinates writes 1 or 2 for the
            ' line-numbering commands, and SetCoordinatesDisplayRibbonItems reads it to decide
            ' which of those two ribbon items is shown active.
            If _CashedColumnFixedNumberPropertyDefinition Is Nothing Then
                _CashedColumnFixedNumberPropertyDefinition = [Class].Item("Column fixed number", True)
                _CashedColumnFixedNumber = CInt(_CashedColumnFixedNumberPropertyDefinition.GetValue(Me))
            End If
            Return _CashedColumnFixedNumber
        End Get
        Set(ByVal value As Integer)
            If _CashedColumnFixedNumberPropertyDefinition Is Nothing OrElse value <> _CashedColumnFixedNumber Then
                [Class].Item("Column fixed number", True).SetValue(Me, value.ToString)
                _CashedColumnFixedNumberPropertyDefinition = Nothing

            End If
        End Set
    End Property

    Private _CashedColumnNumberingTypePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedColumnNumberingType As NumberingTypes
    ''' <summary>
    ''' Defines the column numbering type
    ''' </summary>
    Public Property ColumnNumberingType As NumberingTypes
        Get
            ' Same mapping as the row type: only the exact Numerical text gives numbers, anything
            ' else gives letters. In line-number mode GetColumnNumberValue ignores it and returns
            ' the bare index.
            If _CashedColumnNumberingTypePropertyDefinition Is Nothing Then
                _CashedColumnNumberingTypePropertyDefinition = [Class].Item("Column numbering type", True)
                Select Case _CashedColumnNumberingTypePropertyDefinition.GetValue(Me)
                    Case cstNumericalNumberingType
                        _CashedColumnNumberingType = NumberingTypes.Numerical
                    Case Else
                        _CashedColumnNumberingType = NumberingTypes.Alphabetical
                End Select
            End If
            Return _CashedColumnNumberingType
        End Get
        Set(ByVal value As NumberingTypes)
            If _CashedColumnNumberingTypePropertyDefinition Is Nothing OrElse value <> _CashedColumnNumberingType Then
                Select Case value
                    Case NumberingTypes.Numerical
                        [Class].Item("Column numbering type", True).SetValue(Me, cstNumericalNumberingType)
                    Case Else
                        [Class].Item("Column numbering type", True).SetValue(Me, cstAlphabeticalNumberingType)
                End Select
                _CashedColumnNumberingTypePropertyDefinition = Nothing
            End If
        End Set
    End Property

    Private _CashedColumnDisplayOrderPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedColumnDisplayOrder As ColumnDisplayOrders
    ''' <summary>
    ''' Defines the column display order
    ''' </summary>
    Public Property ColumnDisplayOrder As ColumnDisplayOrders
        Get
            ' Only the exact Left to right text reads as LeftToRight; anything else reads as
            ' RightToLeft, which makes GetColumnNumberValue measure x from the sheet's right edge.
            If _CashedColumnDisplayOrderPropertyDefinition Is Nothing Then
                _CashedColumnDisplayOrderPropertyDefinition = [Class].Item("Column display order", True)
                Select Case _CashedColumnDisplayOrderPropertyDefinition.GetValue(Me)
                    Case cstLeftToRightColumnDisplayOrder
                        _CashedColumnDisplayOrder = ColumnDisplayOrders.LeftToRight
                    Case Else
                        _CashedColumnDisplayOrder = ColumnDisplayOrders.RightToLeft
                End Select
            End If
            Return _CashedColumnDisplayOrder
        End Get
        Set(ByVal value As ColumnDisplayOrders)
            If _CashedColumnDisplayOrderPropertyDefinition Is Nothing OrElse value <> _CashedColumnDisplayOrder Then
                Select Case value
                    Case ColumnDisplayOrders.LeftToRight
                        [Class].Item("Column display order", True).SetValue(Me, cstLeftToRightColumnDisplayOrder)
                    Case Else
                        [Class].Item("Column display order", True).SetValue(Me, cstRightToLeftDisplayOrder)
                End Select
            End If
        End Set
    End Property
#End Region
    Private _NumberOfColumnsCashed As Boolean = False
    Private _CashedNumberOfColumns As Integer
    ''' <summary>
    ''' Returns the number of columns contained in the sheet
    ''' </summary>
    Private ReadOnly Property NumberOfColumns() As Integer
        Get
            ' Computed once and kept until a reset path clears the flag. ByNumber returns
            ' ColumnFixedNumber. Fixed width divides the sheet width by ColumnFixedWidth and drops
            ' the fraction with Fix, e.g. 42000 / 2000 gives 21 and 41999 / 2000 gives 20. Without
            ' a parent sheet the count is 0.
            If _NumberOfColumnsCashed = False Then
                Select Case ColumnSeparationMethod
                    Case CoordinatesSeparationMethods.ByNumber
                        _CashedNumberOfColumns = ColumnFixedNumber
                    Case Else
                        If ParentSheet Is Nothing Then
                            _CashedNumberOfColumns = 0
                        Else
                            ' A ColumnFixedWidth of 0 makes the quotient infinite or NaN, and CInt
                            ' then throws OverflowException.
                            _CashedNumberOfColumns = CInt(Fix(ParentSheet.DisplayedArea.Width / ColumnFixedWidth))
                        End If
                End Select
                _NumberOfColumnsCashed = True
            End If
            Return _CashedNumberOfColumns
        End Get
    End Property
    Private _CashedRowTopOffSetPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedRowTopOffSet As Integer
    ''' <summary>
    ''' Defines the row top offset
    ''' </summary>
    Public Property RowTopOffSet As Integer
        Get
            ' The drawing and numbering code here does not read these two block-level offsets; it
            ' reads RowTopOffSet and RowBottomOffSet on CoordinatesReferenceText instead. Upgrade
            ' copies these values onto that child when line numbers are in use.
            If _CashedRowTopOffSetPropertyDefinition Is Nothing Then
                _CashedRowTopOffSetPropertyDefinition = [Class].Item("Row top offset", True)
                _CashedRowTopOffSet = CInt(_CashedRowTopOffSetPropertyDefinition.GetValue(Me))
            End If
            Return _CashedRowTopOffSet
        End Get
        Set(ByVal value As Integer)
            If _CashedRowTopOffSetPropertyDefinition Is Nothing OrElse value <> _CashedRowTopOffSet Then
                [Class].Item("Row top offset", True).SetValue(Me, value.ToString)
                _CashedRowTopOffSetPropertyDefinition = Nothing
            End If
        End Set
    End Property

    Private _CashedRowBottomOffSetPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedRowBottomOffSet As Integer
    ''' <summary>
    ''' Defines the row bottom offset
    ''' </summary>
    Public Property RowBottomOffSet As Integer
        Get
            If _CashedRowBottomOffSetPropertyDefinition Is Nothing Then
                _CashedRowBottomOffSetPropertyDefinition = [Class].Item("Row bottom offset", True)
                _CashedRowBottomOffSet = CInt(_CashedRowBottomOffSetPropertyDefinition.GetValue(Me))
            End If
            Return _CashedRowBottomOffSet
        End Get
        Set(ByVal value As Integer)
            If _CashedRowBottomOffSetPropertyDefinition Is Nothing OrElse value <> _CashedRowBottomOffSet Then
                [Class].Item("Row bottom offset", True).SetValue(Me, value.ToString)
                _CashedRowBottomOffSetPropertyDefinition = Nothing
            End If
        End Set
    End Property
    Public Property DefaultTitleBlockPosition As DefaultTitleBlockPositions
        Get
            ' Not cached: each read looks the definition up and matches the stored text against
            ' the four position constants. Text matching none of them falls out of the Select, and
            ' the getter then returns the enum's zero value, as VB does for a property that
            ' assigns no result.
            Select Case [Class].Item("Title block position", True).GetValue(Me)
                Case cstTitleBlockPositionLowerRight
                    Return DefaultTitleBlockPositions.LowerRight
                Case cstTitleBlockPositionLowerLeft
                    Return DefaultTitleBlockPositions.LowerLeft
                Case cstTitleBlockPositionTopRight
                    Return DefaultTitleBlockPositions.TopRight
                Case cstTitleBlockPositionTopLeft
                    Return DefaultTitleBlockPositions.TopLeft
            End Select
        End Get
        Set(ByVal value As DefaultTitleBlockPositions)
            ' Only records the chosen corner. ReplaceTitleBlockInProperCorner sets it from the
            ' half of the sheet the block lies in, and MoveToProperCornerIfNeeded reads it back to
            ' pick the target corner.
            Select Case value
                Case DefaultTitleBlockPositions.LowerRight
                    [Class].Item("Title block position", True).SetValue(Me, cstTitleBlockPositionLowerRight)
                Case DefaultTitleBlockPositions.LowerLeft
                    [Class].Item("Title block position", True).SetValue(Me, cstTitleBlockPositionLowerLeft)
                Case DefaultTitleBlockPositions.TopRight
                    [Class].Item("Title block position", True).SetValue(Me, cstTitleBlockPositionTopRight)
                Case DefaultTitleBlockPositions.TopLeft
                    [Class].Item("Title block position", True).SetValue(Me, cstTitleBlockPositionTopLeft)
            End Select
        End Set
    End Property
    Private _CashedOverlapCoordinatesPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedOverlapCoordinates As Boolean
    ''' <summary>
    ''' Defines if the cells of the table can overlap corrdinates
    ''' </summary>
    Public Property OverlapCoordinates As Boolean
        Get
            ' When False, ReplaceTitleBlockInProperCorner keeps the block CoordinatesWidth away
            ' from the sheet edges so it sits inside the coordinate bands. When True the block
            ' goes to the very edge, and exported row separators that the block hits are left out.
            If _CashedOverlapCoordinatesPropertyDefinition Is Nothing Then
                _CashedOverlapCoordinatesPropertyDefinition = [Class].Item("Overlap coordinates", True)
                Select Case _CashedOverlapCoordinatesPropertyDefinition.GetValue(Me)
                    Case cstVeltaNoTRUE
                        _CashedOverlapCoordinates = True
                    Case Else
                        _CashedOverlapCoordinates = False
                End Select
            End If
            Return _CashedOverlapCoordinates
        End Get
        Set(ByVal value As Boolean)
            ' Writes on every call, even when the value is unchanged, then clears the cached
            ' definition.
            Select Case value
                Case True
                    [Class].Item("Overlap coordinates", True).SetValue(Me, cstVeltaNoTRUE)
                Case False
                    [Class].Item("Overlap coordinates", True).SetValue(Me, cstVeltaNoFALSE)
            End Select
            _CashedOverlapCoordinatesPropertyDefinition = Nothing
        End Set
    End Property
    Private _CashedBackGroundPath As GraphicsPath
    ''' <summary>
    ''' Defines the graphics path to be used for the background
    ''' </summary>
    Private ReadOnly Property BackGroundPath() As GraphicsPath
        Get
            ' A rectangle of the block's DisplayedArea, built once and kept until a reset disposes
            ' it. If AddRectangle throws, the exception is swallowed and the path stays empty, so
            ' DrawBackGround then fills nothing.
            If _CashedBackGroundPath Is Nothing Then
                _CashedBackGroundPath = New GraphicsPath()
                Try
                    _CashedBackGroundPath.AddRectangle(DisplayedArea)
                Catch ex As Exception

                End Try


            End If
            Return _CashedBackGroundPath
        End Get
    End Property
    Public Overrides ReadOnly Property CanScale As Boolean
        Get
            ' Reports that the block cannot be scaled, in line with Scale returning 1.
            Return False
        End Get
    End Property
    Private _CashedUseLineNumbersPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedUseLineNumbers As Boolean
    ''' <summary>
    ''' Defines if a line numbering is used instead of the classic coordinates
    ''' </summary>
    Public Property UseLineNumbers As Boolean
        Get
            ' Switches between the lettered or numbered grid and line numbering, and much of the
            ' drawing depends on it: CoordinatesWidth reads 0, DrawCoordinates skips the column
            ' separators and labels, row labels become the normalised sheet number plus a
            ' two-digit running row number, and the label string format aligns Near.
            If _CashedUseLineNumbersPropertyDefinition Is Nothing Then
                _CashedUseLineNumbersPropertyDefinition = [Class].Item("Use line numbers", True)
                Select Case _CashedUseLineNumbersPropertyDefinition.GetValue(Me)
                    Case cstVeltaNoTRUE
                        _CashedUseLineNumbers = True
                    Case Else
                        _CashedUseLineNumbers = False
                End Select
            End If
            Return _CashedUseLineNumbers
        End Get
        Set(ByVal value As Boolean)
            If _CashedUseLineNumbersPropertyDefinition Is Nothing OrElse value <> _CashedUseLineNumbers Then
                Select Case value
                    Case True
                        [Class].Item("Use line numbers", True).SetValue(Me, cstVeltaNoTRUE)
                    Case False
                        [Class].Item("Use line numbers", True).SetValue(Me, cstVeltaNoFALSE)
                End Select
                _CashedUseLineNumbersPropertyDefinition = Nothing
            End If
        End Set
    End Property
    Private ReadOnly Property NumberOfRows() As Integer
        Get
            ' Not cached. ByNumber returns RowFixedNumber. Fixed height fits rows into the sheet
            ' height minus the bottom and top offsets of CoordinatesReferenceText and rounds down,
            ' e.g. (29700 - 3000 - 1000) / 600 = 42.83 gives 42. Without a parent sheet it is 0.
            ' GetNormalisedRowNumber multiplies it by the column index to continue numbering in
            ' the next column.
            Select Case RowSeparationMethod
                Case CoordinatesSeparationMethods.ByNumber
                    Return RowFixedNumber
                Case Else
                    If ParentSheet Is Nothing Then
                        Return 0
                    Else
                        Return CInt(Math.Floor(CDbl(ParentSheet.DisplayedArea.Height - CoordinatesReferenceText.RowBottomOffSet - CoordinatesReferenceText.RowTopOffSet) / CDbl(RowFixedHeight)))
                    End If
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property ParentSheet(Optional ByVal Recurse As Boolean = True) As VeltaNoSheet
        Get
            ' Caches the parent only when it is a VeltaNoSheet; while it is not, TryCast yields
            ' Nothing and the cast is tried again on the next call. The Recurse argument is not
            ' used.
            If _CashedParentSheet Is Nothing Then
                _CashedParentSheet = TryCast(ParentGraphicalObject, VeltaNoSheet)
            End If
            Return _CashedParentSheet
        End Get
    End Property


    Private _CashedCoordinatesReferenceText As VeltaNoTitleBlockCoordinatesSettings = Nothing
    Public ReadOnly Property CoordinatesReferenceText As VeltaNoTitleBlockCoordinatesSettings
        Get
            ' Finds the settings child by comparing each child's class name with the fixed name
            ' and takes the first match. When no child matches, as after the blank-flag
            ' constructor, a new system child is created here, so the property does not return
            ' Nothing.
            If _CashedCoordinatesReferenceText Is Nothing Then
                For Each CurrentObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
                    If (CurrentObject.Class.Name = "Title block coordinates settings") Then
                        _CashedCoordinatesReferenceText = CType(CurrentObject, VeltaNoTitleBlockCoordinatesSettings)
                        Exit For
                    End If
                Next
                If _CashedCoordinatesReferenceText Is Nothing Then
                    _CashedCoordinatesReferenceText = New VeltaNoTitleBlockCoordinatesSettings(Me, "Title block coordinates settings", "Title block coordinates settings")
                    _CashedCoordinatesReferenceText.IsSystem = True
                End If
            End If
            Return _CashedCoordinatesReferenceText
        End Get
    End Property
    ''' <summary>
    ''' Line colour is redirected to the settings child, so reading or setting the block's line
    ''' colour goes to CoordinatesReferenceText.Color. The base value stays reachable through
    ''' DrawingLineColorBeforeCoordinatesReferenceText, which Upgrade copies onto the child.
    ''' </summary>
    Public Overrides Property DrawingLineColor As Color
        Get
            Return CoordinatesReferenceText.Color
        End Get
        Set(ByVal value As Color)
            CoordinatesReferenceText.Color = value
        End Set
    End Property
    Public ReadOnly Property DrawingLineColorBeforeCoordinatesReferenceText As Color
        Get
            Return MyBase.DrawingLineColor
        End Get
    End Property
    ''' <summary>
    ''' Holds "0" until the first read, after which it holds the stored text, an empty string
    ''' included. In line-number mode GetRowNumberValue passes it to
    ''' ParentSheet.GetNormalisedSheetNumber when building the prefix of each row label.
    ''' </summary>
    Private _CashedRowNormalisingCharacter As String = "0"
    Private _CashedRowNormalisingCharacterPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Public Property RowNormalisingCharacter As String
        Get
            If _CashedRowNormalisingCharacterPropertyDefinition Is Nothing Then
                _CashedRowNormalisingCharacterPropertyDefinition = [Class].Item("Row normalising character", True)
                _CashedRowNormalisingCharacter = _CashedRowNormalisingCharacterPropertyDefinition.GetValue(Me)
            End If
            Return _CashedRowNormalisingCharacter
        End Get
        Set(ByVal value As String)
            ' Writes unconditionally; UpdateCashedProperty answers a change of this definition
            ' with a full ResetCashedValues.
            [Class].Item("Row normalising character", True).SetValue(Me, value)
            _CashedRowNormalisingCharacterPropertyDefinition = Nothing
        End Set
    End Property
    Private _CashedRowStartValue As Char = "1"c
    Private _CashedRowStartValuePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Defines the Row Start indicator
    ''' </summary>
    Public Property RowStartValue As Char
        Get
            ' The stored text is trimmed and the whole string is assigned to a Char, which keeps
            ' its first character, e.g. "12" gives '1' and "A" gives 'A'. Empty text keeps
            ' whatever was cached before, initially '1'. A missing definition, or any exception
            ' during the read, falls back to '1'.
            Try
                If _CashedRowStartValuePropertyDefinition Is Nothing Then
                    _CashedRowStartValuePropertyDefinition = [Class].Item("Row number start value", True)
                    If _CashedRowStartValuePropertyDefinition IsNot Nothing Then
                        Dim DefinitionValue As String = _CashedRowStartValuePropertyDefinition.GetValue(Me).Trim
                        If DefinitionValue <> "" Then
                            _CashedRowStartValue = DefinitionValue.Substring(0)
                        End If
                    Else
                        _CashedRowStartValue = "1"c
                    End If
                End If
            Catch ex As Exception
                _CashedRowStartValue = "1"c
            End Try

            Return _CashedRowStartValue
        End Get
        Set(ByVal value As Char)
            ' The Char is passed to SetValue and stored as one-character text.
            ' ResetGraphicalCashes also clears this definition, so the start value is re-read
            ' after every graphical reset.
            [Class].Item("Row number start value", True).SetValue(Me, value)
            _CashedRowStartValuePropertyDefinition = Nothing
        End Set
    End Property
    Private _CashedColumnStartValue As Char = "1"c
    Private _CashedColumnStartValuePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Defines the Column Start indicator
    ''' </summary>
    Public Property ColumnStartValue As Char
        Get
            ' Same rules as RowStartValue, except that the stored text is not trimmed, so its
            ' first character is used as it stands.
            Try
                If _CashedColumnStartValuePropertyDefinition Is Nothing Then
                    _CashedColumnStartValuePropertyDefinition = [Class].Item("Column number start value", True)
                    If _CashedColumnStartValuePropertyDefinition IsNot Nothing Then
                        Dim DefinitionValue As String = _CashedColumnStartValuePropertyDefinition.GetValue(Me)
                        If DefinitionValue <> "" Then
                            _CashedColumnStartValue = DefinitionValue.Substring(0)
                        End If
                    Else
                        _CashedColumnStartValue = "1"c
                    End If
                End If
            Catch ex As Exception
                _CashedColumnStartValue = "1"c
            End Try
            Return _CashedColumnStartValue
        End Get
        Set(ByVal value As Char)
            [Class].Item("Column number start value", True).SetValue(Me, value)
            _CashedColumnStartValuePropertyDefinition = Nothing
        End Set
    End Property
    Private _CashedIsolateNumberingByRungNumberSectionPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedIsolateNumberingByRungNumberSection As Boolean
    ''' <summary>
    ''' Defines if a the first page and the rest of the pages are considered as sections when setting a Cross reference
    ''' </summary>
    Public Property IsolateNumberingByRungNumberSection As Boolean
        Get
            ' No drawing or numbering code here reads this flag. A missing definition, or an
            ' exception while reading, gives False.
            Try
                If _CashedIsolateNumberingByRungNumberSectionPropertyDefinition Is Nothing Then
                    _CashedIsolateNumberingByRungNumberSectionPropertyDefinition = [Class].Item("Isolate numbering by rung number section", True)
                    If _CashedIsolateNumberingByRungNumberSectionPropertyDefinition IsNot Nothing Then
                        Select Case _CashedIsolateNumberingByRungNumberSectionPropertyDefinition.GetValue(Me)
                            Case cstVeltaNoTRUE
                                _CashedIsolateNumberingByRungNumberSection = True
                            Case Else
                                _CashedIsolateNumberingByRungNumberSection = False
                        End Select
                    Else
                        _CashedIsolateNumberingByRungNumberSection = False
                    End If
                End If
            Catch ex As Exception
                _CashedIsolateNumberingByRungNumberSection = False
            End Try

            Return _CashedIsolateNumberingByRungNumberSection
        End Get
        Set(ByVal value As Boolean)
            ' Compares against the current value first and returns when they are equal. It also
            ' returns without writing when the definition cannot be found. After writing, the
            ' definition is cleared so the next read parses the stored text.
            If IsolateNumberingByRungNumberSection = value Then Exit Property
            _CashedIsolateNumberingByRungNumberSectionPropertyDefinition = [Class].Item("Isolate numbering by rung number section", True)
            If _CashedIsolateNumberingByRungNumberSectionPropertyDefinition Is Nothing Then Exit Property
            Select Case value
                Case True
                    _CashedIsolateNumberingByRungNumberSectionPropertyDefinition.SetValue(Me, cstVeltaNoTRUE)
                Case False
                    _CashedIsolateNumberingByRungNumberSectionPropertyDefinition.SetValue(Me, cstVeltaNoFALSE)
            End Select
            _CashedIsolateNumberingByRungNumberSectionPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Answers four query names, each accepted in short form or as the upper-cased name of the
    ''' method that computes it, e.g. "ROW" or "GETROWNUMBER". Under the default binary string
    ''' comparison only upper-case query text matches. The parent-sheet query fills ResultList; the
    ''' other three set the single result item. Any other name goes to the base class, whose result
    ''' is returned in place of QueryResult.
    ''' </summary>
    Public Overrides Function EvaluateQuery(BaseQuery As String, QueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ResultObjects As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "PARENTSHEET", NameOf(GetParentSheet).ToUpper
                QueryResult.ResultList = GetParentSheet()
            Case "SHEET", NameOf(GetSheetNumber).ToUpper
                QueryResult.Item(True) = GetSheetNumber(QueryParameters)
            Case "ROW", NameOf(GetRowNumber).ToUpper
                QueryResult.Item(True) = GetRowNumber(QueryParameters)
            Case "COLUMN", NameOf(GetColumnNumber).ToUpper
                QueryResult.Item(True) = GetColumnNumber(QueryParameters)
            Case Else
                Return MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function
    ''' <summary>
    ''' Returns an empty list when the block is not on a sheet, otherwise a list holding only that
    ''' sheet.
    ''' </summary>
    Private Function GetParentSheet() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        If ParentSheet IsNot Nothing Then
            ResultList.Add(ParentSheet)
        End If
        Return ResultList
    End Function
#Region "Graphical Management"
    ''' <summary>
    ''' Convenience overload: wraps the single root element in a context dictionary with an empty
    ''' value and forwards to the context-based Move, so both overloads end in the corner snap.
    ''' </summary>
    Public Overloads Sub Move(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal InputRelativeDelta As Point, ByVal ZoomRatio As Single, _
ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, Optional ByVal ParentMove As Boolean = False, Optional ByVal MustRaiserefresh As Boolean = True)
        Dim Context As New VeltaNoDictionary
        Context.Add(RootGraphicalElement, "")
        Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)
    End Sub
    ''' <summary>
    ''' After the base move the block is snapped straight back to a sheet corner, so a drag only
    ''' chooses the corner: the half of the sheet the new stored position lies in.
    ''' </summary>
    Public Overloads Overrides Sub Move(ByVal Context As VeltaNoDictionary, ByVal InputRelativeDelta As Point, ByVal ZoomRatio As Single, _
        ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, Optional ByVal ParentMove As Boolean = False, Optional ByVal MustRaiserefresh As Boolean = True)
        MyBase.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)
        ReplaceTitleBlockInProperCorner()
    End Sub

    ''' <summary>
    ''' Snaps the block into the sheet corner nearest its stored position. The block's rectangle is
    ''' rotated by its angle and its bounding box taken, so a rotated block still fits against the
    ''' edges. Nothing happens without a parent sheet.
    ''' </summary>
    Private Sub ReplaceTitleBlockInProperCorner()
        If ParentSheet Is Nothing Then Exit Sub
        Dim TransformedBounds As RectangleF
        Using TitleBlockPAth As New GraphicsPath()
            TitleBlockPAth.AddRectangle(DisplayedArea)
            Using RotationMatrix As New Matrix
                ' Matrix.Rotate takes degrees, so the bounds are those of the block turned by its
                ' angle about the local origin.
                RotationMatrix.Rotate(Angle(Nothing))
                TitleBlockPAth.Transform(RotationMatrix)
                TransformedBounds = TitleBlockPAth.GetBounds
            End Using
        End Using
        Dim ModifiedDisplayedArea As New Rectangle(CInt(TransformedBounds.Location.X), CInt(TransformedBounds.Location.Y), CInt(TransformedBounds.Width), CInt(TransformedBounds.Height))
        ' Fix of the position divided by half the sheet size is 0 in the left or lower half and
        ' non-zero otherwise. On a 42000-wide sheet, X = 5000 gives 0 (left), X = 30000 gives 1
        ' (right) and X = 42000 gives 2, still right. IsTop follows the same rule on the height.
        Dim IsRight As Integer = CInt(Fix(Me.StoredPosition.X / (ParentGraphicalObject.DisplayedArea.Width / 2.0)))
        Dim IsTop As Integer = CInt(Fix(Me.StoredPosition.Y / (ParentGraphicalObject.DisplayedArea.Height / 2.0)))
        Dim SheetOffSet As Integer = 0
        ' The edge gap is CoordinatesWidth unless OverlapCoordinates is True. Because
        ' CoordinatesWidth is 0 when coordinates are hidden or line numbers are used, the gap is
        ' also 0 in those cases.
        If OverlapCoordinates = False Then
            SheetOffSet = CoordinatesWidth
        End If
        Dim NewPoint As Point
        ' Places the rotated bounding box against the chosen edges: on the left X = -bounds.X +
        ' gap, on the right X = sheet width - bounds.Right - gap. For a 42000-wide sheet, bounds
        ' spanning -18000 to 0 and a gap of 500, the right-hand X is 41500, so the box's right
        ' edge ends 500 inside the sheet.
        If IsRight = 0 Then
            NewPoint.X = -ModifiedDisplayedArea.X + SheetOffSet
        Else
            NewPoint.X = ParentGraphicalObject.DisplayedArea.Width - ModifiedDisplayedArea.Right - SheetOffSet
        End If
        If IsTop = 0 Then
            NewPoint.Y = -ModifiedDisplayedArea.Y + SheetOffSet
        Else
            NewPoint.Y = ParentGraphicalObject.DisplayedArea.Height - ModifiedDisplayedArea.Bottom - SheetOffSet
        End If
        ' The chosen corner is written back to DefaultTitleBlockPosition before the position is
        ' stored. A non-zero IsTop counts as top, matching MoveToProperCornerIfNeeded, which puts
        ' top corners at y = sheet height.
        Select Case True
            Case IsRight = 0 And IsTop = 0
                DefaultTitleBlockPosition = DefaultTitleBlockPositions.LowerLeft
            Case IsRight = 0 And IsTop <> 0
                DefaultTitleBlockPosition = DefaultTitleBlockPositions.TopLeft
            Case IsRight <> 0 And IsTop <> 0
                DefaultTitleBlockPosition = DefaultTitleBlockPositions.TopRight
            Case Else
                DefaultTitleBlockPosition = DefaultTitleBlockPositions.LowerRight
        End Select

        StoredPosition = NewPoint
    End Sub
    ''' <summary>
    ''' Full reset of this block's caches. The base runs first, and a False from it stops here,
    ''' leaving this block's caches as they are. Disposable caches (contour pen, font family, text
    ''' brush, background path) are disposed before being dropped, and every property-definition
    ''' reference is cleared so each setting is parsed again on its next read. The cached parent
    ''' sheet and the coordinates settings child are kept.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        If _CashedContourPen IsNot Nothing Then
            _CashedContourPen.Dispose()
        End If
        _CashedContourPen = Nothing
        _CashedShowCoordinatesPropertyDefinition = Nothing
        _CashedCoordinatesWidthPropertyDefinition = Nothing
        _CashedDrawCoordinatesInsideLinePropertyDefinition = Nothing
        _CashedShowCoordinatesSeparatorsPropertyDefinition = Nothing
        If _CashedCoordinatesFont IsNot Nothing Then
            _CashedCoordinatesFont.Dispose()
        End If
        _CashedCoordinatesFont = Nothing
        _CashedCoordinatesFontPropertyDefinition = Nothing
        _CashedCoordinatesFontSizePropertyDefinition = Nothing
        _CashedCoordinatesFontBoldPropertyDefinition = Nothing
        _CashedCoordinatesFontItalicPropertyDefinition = Nothing
        _CashedCoordinatesFontStrikeoutPropertyDefinition = Nothing
        _CashedCoordinatesFontUnderlinedPropertyDefinition = Nothing
        _CashedCrossReferenceFormatPropertyDefinition = Nothing
        _CoordinatesFontStyleCashed = False
        If _CashedCoordinatesTextBrush IsNot Nothing Then
            _CashedCoordinatesTextBrush.Dispose()
            _CashedCoordinatesTextBrush = Nothing
        End If
        _StringFormatCashed = False
        _CashedRowSeparationMethodPropertyDefinition = Nothing
        _CashedRowFixedHeightPropertyDefinition = Nothing
        _CashedRowFixedNumberPropertyDefinition = Nothing
        _CashedRowNumberingTypePropertyDefinition = Nothing
        _CashedRowDisplayOrderPropertyDefinition = Nothing
        _ColumnSeparationMethodCashed = False
        _CashedColumnFixedWidthPropertyDefinition = Nothing
        _CashedColumnFixedNumberPropertyDefinition = Nothing
        _CashedColumnNumberingTypePropertyDefinition = Nothing
        _CashedColumnDisplayOrderPropertyDefinition = Nothing
        _NumberOfColumnsCashed = False
        _ColumnSeparationMethodCashed = False
        _CashedRowTopOffSetPropertyDefinition = Nothing
        _CashedRowBottomOffSetPropertyDefinition = Nothing
        _CashedOverlapCoordinatesPropertyDefinition = Nothing
        If _CashedBackGroundPath IsNot Nothing Then
            _CashedBackGroundPath.Dispose()
            _CashedBackGroundPath = Nothing
        End If
        _CashedUseLineNumbersPropertyDefinition = Nothing
        _CashedRowNormalisingCharacterPropertyDefinition = Nothing
        _CashedRowStartValuePropertyDefinition = Nothing
        _CashedColumnStartValuePropertyDefinition = Nothing


        _CashedIsolateNumberingByRungNumberSectionPropertyDefinition = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Reacts to a change of one property definition. The changed definition is matched by
    ''' reference against the cached ones, and only the first matching case runs. Most cases drop
    ''' that cache and call ResetGraphicalCashes for a redraw; the Use line numbers case also
    ''' rebuilds the string format, whose alignment depends on the mode.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        Select Case True
            Case ReferencePropertyDefinition Is _CashedShowCoordinatesPropertyDefinition
                _CashedShowCoordinatesPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedCoordinatesWidthPropertyDefinition
                _CashedCoordinatesWidthPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedDrawCoordinatesInsideLinePropertyDefinition
                _CashedDrawCoordinatesInsideLinePropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedShowCoordinatesSeparatorsPropertyDefinition
                _CashedShowCoordinatesSeparatorsPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedCoordinatesFontPropertyDefinition
                _CashedCoordinatesFontPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedCoordinatesFontSizePropertyDefinition
                _CashedCoordinatesFontSizePropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedCoordinatesFontBoldPropertyDefinition
                _CashedCoordinatesFontBoldPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedCoordinatesFontItalicPropertyDefinition
                _CashedCoordinatesFontItalicPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedCoordinatesFontStrikeoutPropertyDefinition
                _CashedCoordinatesFontStrikeoutPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedCoordinatesFontUnderlinedPropertyDefinition
                _CashedCoordinatesFontUnderlinedPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedCrossReferenceFormatPropertyDefinition
                _CashedCrossReferenceFormatPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedRowSeparationMethodPropertyDefinition
                _CashedRowSeparationMethodPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedRowFixedHeightPropertyDefinition
                _CashedRowFixedHeightPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedRowFixedNumberPropertyDefinition
                _CashedRowFixedNumberPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedRowNumberingTypePropertyDefinition
                _CashedRowNumberingTypePropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedRowDisplayOrderPropertyDefinition
                _CashedRowDisplayOrderPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedColumnFixedWidthPropertyDefinition
                _CashedColumnFixedWidthPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedColumnFixedNumberPropertyDefinition
                _CashedColumnFixedNumberPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedColumnNumberingTypePropertyDefinition
                _CashedColumnNumberingTypePropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedColumnDisplayOrderPropertyDefinition
                _CashedColumnDisplayOrderPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedUseLineNumbersPropertyDefinition
                _CashedUseLineNumbersPropertyDefinition = Nothing
                _StringFormatCashed = False
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedRowTopOffSetPropertyDefinition
                _CashedRowTopOffSetPropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case ReferencePropertyDefinition Is _CashedRowBottomOffSetPropertyDefinition
                _CashedRowBottomOffSetPropertyDefinition = Nothing
                ResetGraphicalCashes()
            ' Overlap changes the distance from the sheet edges, so everything is reset and the
            ' block is snapped to its corner again.
            Case ReferencePropertyDefinition Is _CashedOverlapCoordinatesPropertyDefinition
                _CashedOverlapCoordinatesPropertyDefinition = Nothing
                ResetCashedValues(True)
                ReplaceTitleBlockInProperCorner()
            ' Start values and the normalising character change every label, so a full reset is
            ' done, which also clears these three definitions.
            Case ReferencePropertyDefinition Is _CashedRowStartValuePropertyDefinition
                ResetCashedValues(True)
            Case ReferencePropertyDefinition Is _CashedColumnStartValuePropertyDefinition
                ResetCashedValues(True)
            Case ReferencePropertyDefinition Is _CashedRowNormalisingCharacterPropertyDefinition
                ResetCashedValues(True)
            ' Only the cache is cleared: the drawing code here does not read this flag, so no
            ' graphical reset is needed.
            Case ReferencePropertyDefinition Is _CashedIsolateNumberingByRungNumberSectionPropertyDefinition
                _CashedIsolateNumberingByRungNumberSectionPropertyDefinition = Nothing
        End Select
        ' Runs after every update, whatever definition changed: the column count and the column
        ' method are not cached by definition reference, so they are invalidated here each time.
        _NumberOfColumnsCashed = False
        _ColumnSeparationMethodCashed = False
    End Sub
    ''' <summary>
    ''' Lighter reset used for redraws. The base runs first; then the contour pen, text brush and
    ''' background path are disposed and dropped and the column caches cleared. Property-definition
    ''' caches survive, except the row start value, which is read again on next use.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) = False Then Return False
        If _CashedContourPen IsNot Nothing Then
            _CashedContourPen.Dispose()
        End If
        _CashedContourPen = Nothing
        If _CashedCoordinatesTextBrush IsNot Nothing Then
            _CashedCoordinatesTextBrush.Dispose()
        End If
        _CashedCoordinatesTextBrush = Nothing
        If _CashedCoordinatesTextBrush IsNot Nothing Then
            _CashedCoordinatesTextBrush.Dispose()
        End If
        _CashedCoordinatesTextBrush = Nothing
        _NumberOfColumnsCashed = False
        _ColumnSeparationMethodCashed = False
        If _CashedBackGroundPath IsNot Nothing Then
            _CashedBackGroundPath.Dispose()
            _CashedBackGroundPath = Nothing
        End If
        _CashedRowStartValuePropertyDefinition = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Draws in three layers: the sheet frame with coordinate bands and labels, only when
    ''' DrawContour is set and the parent is a sheet; then the block's background fill; then the
    ''' base class drawing on top. ConsiderScale is passed on as False to both later steps.
    ''' </summary>
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, _
        ByVal ShowGrid As Boolean, ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, _
        Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        ' Context must hold at least one item, and the first must be a
        ' VeltaNoGraphicalElement, or the cast fails.
        Dim ContextGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
        If Not Displayed Then Exit Sub
        If Printable = False Then
            ' A non-printable block is skipped only while the global print flag is set; on screen
            ' it is still drawn.
            If VeltaNoGlobalStuff.DrawForPrint Then Exit Sub
        End If
        If DrawContour = True And ParentIsSheet() Then
            Dim SheetDisplayedAreaOutline As New Drawing2D.GraphicsPath
            Dim SheetDisplayedarea As Rectangle = ParentGraphicalObject.DisplayedArea
            SheetDisplayedAreaOutline.AddRectangle(SheetDisplayedarea)
            ' With DrawCoordinatesInsideLine an inner rectangle inset by CoordinatesWidth on every
            ' side is added to the same path, e.g. a 42000 x 29700 sheet with a 500 band gives
            ' 500, 500, 41000 x 28700.
            If DrawCoordinatesInsideLine = True Then
                SheetDisplayedarea.X = SheetDisplayedarea.X + CoordinatesWidth
                SheetDisplayedarea.Y = SheetDisplayedarea.Y + CoordinatesWidth
                SheetDisplayedarea.Width = SheetDisplayedarea.Width - 2 * CoordinatesWidth
                SheetDisplayedarea.Height = SheetDisplayedarea.Height - 2 * CoordinatesWidth
                SheetDisplayedAreaOutline.AddRectangle(SheetDisplayedarea)
            End If
            GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' The pixel offset is divided by the zoom before the path is scaled, e.g. 200 at zoom
            ' 0.5 becomes 400. The same scaled offset is passed to DrawCoordinates so labels and
            ' separators line up with the frame.
            Dim ScaledXOffSet As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
            Dim ScaledYOffset As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
            Dim ScaledDrawingAreaOffSet As New Point(ScaledXOffSet, ScaledYOffset)
            Dim ScaledandTranslatedSheetDisplayedAreaOutline As GraphicsPath = GetScaledAndTranslatedPath(SheetDisplayedAreaOutline, ZoomRatio, ZoomRatio, 0, Nothing, ScaledDrawingAreaOffSet)
            ScaledandTranslatedSheetDisplayedAreaOutline = GetPathOffSetted(ScaledandTranslatedSheetDisplayedAreaOutline, ZoomRatio * ContextGraphicalElement.Scale(1), MarginOffSet)
            GraphicalDisplayGraphics.DrawPath(ContourPen(ZoomRatio, Nothing), ScaledandTranslatedSheetDisplayedAreaOutline)
            ScaledandTranslatedSheetDisplayedAreaOutline.Dispose()
            DrawCoordinates(GraphicalDisplayGraphics, ZoomRatio, ScaledDrawingAreaOffSet, MarginOffSet)

        End If
        ' The background is filled after the frame and coordinates but before the base drawing, so
        ' it covers the coordinates under the block while the block's own contents drawn next stay
        ' visible.
        DrawBackGround(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, False, ForThumbnail, 0, 1, Nothing, MarginOffSet)
        MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, False, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
    End Sub
    ''' <summary>
    ''' Fills the block's rectangle with the background brush for BackColor; nothing is drawn while
    ''' the block is still being created. The cached path is cloned before transforming so the cache
    ''' keeps its local coordinates. The clone is placed and rotated from the context, shifted by
    ''' SourcePosition, scaled, and offset by the margin.
    ''' </summary>
    Private Sub DrawBackGround(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, _
Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        Dim ContextGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
        If Not Displayed Then Exit Sub
        If InCreation Then Exit Sub
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim ScaledandTranslatedContourPath As Drawing2D.GraphicsPath = CType(BackGroundPath.Clone, Drawing2D.GraphicsPath)
        Dim ContextAngle As Integer = GetContextAngle(Context, False, False)
        Dim ContextPosition As Point = GetContextPosition(Context, False, 0)
        ContextPosition.Offset(SourcePosition)
        Dim ScaleX As Single
        Dim ScaleY As Single
        GetScaleFactors(Context, ZoomRatio, ScaleX, ConsiderScale)

        Dim ScaledXOffSet As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim ScaledYOffset As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        Dim ScaledDrawingAreaOffSet As New Point(ScaledXOffSet, ScaledYOffset)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ScaledandTranslatedContourPath = GetScaledAndTranslatedPath(ScaledandTranslatedContourPath, ScaleX, ZoomRatio, ContextAngle, ContextPosition, ScaledDrawingAreaOffSet)
        ScaledandTranslatedContourPath = GetPathOffSetted(ScaledandTranslatedContourPath, ZoomRatio * ContextGraphicalElement.Scale(1), MarginOffSet)

        GraphicalDisplayGraphics.FillPath(BackGroundBrush(BackColor), ScaledandTranslatedContourPath)

        ScaledandTranslatedContourPath.Dispose()
    End Sub

    ''' <summary>
    ''' Empty override: no highlight is drawn for a title block.
    ''' </summary>
    Public Overrides Sub DrawHighlighted(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal BackColor As Color, Optional ByVal ConsiderScale As Boolean = True, Optional DrawingAreaOffSet As Point = Nothing, Optional BrushForHighlight As SolidBrush = Nothing, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional ByVal MarginOffset As Point = Nothing)
    End Sub
    ''' <summary>
    ''' Draws nothing when coordinates are hidden. Row separators and labels are drawn in both
    ''' modes, column separators and labels only in standard mode. Every position count starts at 0,
    ''' the sheet's origin edge.
    ''' </summary>
    Private Sub DrawCoordinates(ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ScaledDrawingAreaOffSet As Point, ByVal MarginOffset As Point)
        If ShowCoordinates = False Then Exit Sub
        Dim StartPosition As Integer = 0
        Dim SheetDisplayedarea As Rectangle = ParentGraphicalObject.DisplayedArea

        Dim RowHeight As Integer = GetRowHeight()
        DrawRowSeparators(GraphicalDisplayGraphics, ZoomRatio, RowHeight, StartPosition, SheetDisplayedarea, ScaledDrawingAreaOffSet, MarginOffset)
        DrawRowNumbers(GraphicalDisplayGraphics, ZoomRatio, RowHeight, StartPosition, SheetDisplayedarea, ScaledDrawingAreaOffSet, MarginOffset)
        If UseLineNumbers = False Then
            Dim ColumnWidth As Integer = GetColumnWidth()
            DrawColumnSeparators(GraphicalDisplayGraphics, ZoomRatio, ColumnWidth, StartPosition, SheetDisplayedarea, ScaledDrawingAreaOffSet, MarginOffset)
            DrawColumnNumbers(GraphicalDisplayGraphics, ZoomRatio, ColumnWidth, StartPosition, SheetDisplayedarea, ScaledDrawingAreaOffSet, MarginOffset)
        End If
    End Sub
    ''' <summary>
    ''' Builds short horizontal lines across the left band at each row boundary, then a copy shifted
    ''' by sheet width - CoordinatesWidth for the right band. Ascending steps up from one row
    ''' height; descending steps down from one row below the sheet height, e.g. height 29700 and row
    ''' height 2000 give 27700, 25700 and so on down to 1700. RowHeight must be positive: with a
    ''' step of 0 the loop does not end.
    ''' </summary>
    Private Sub DrawRowSeparators(ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal RowHeight As Integer, ByVal StartPosition As Integer, _
        ByVal SheetDisplayedarea As Rectangle, ByVal ScaledDrawingAreaOffSet As Point, ByVal MarginOffset As Point)
        Dim FullSeparatorsPath As New Drawing2D.GraphicsPath
        Dim SingleSeparatorPath As New Drawing2D.GraphicsPath
        ' The margin arrives in screen units and is divided by the zoom so it comes out right
        ' after the later scaling.
        MarginOffset = New Point(MarginOffset.X / ZoomRatio, MarginOffset.Y / ZoomRatio)
        If ShowCoordinatesSeparators = True Then
            Select Case RowDisplayOrder
                Case RowDisplayOrders.Ascending
                    Dim StartIndex As Integer = StartPosition + RowHeight
                    For CurrentIndex As Integer = StartIndex To ParentGraphicalObject.DisplayedArea.Height Step RowHeight
                        SingleSeparatorPath.AddLine(New Point(MarginOffset.X, CurrentIndex + MarginOffset.Y), New Point(CoordinatesWidth + MarginOffset.X, CurrentIndex + MarginOffset.Y))
                        ' StartFigure after each line keeps the separators as separate segments
                        ' instead of one connected polyline.
                        SingleSeparatorPath.StartFigure()
                    Next
                Case RowDisplayOrders.Descending
                    Dim StartIndex As Integer = ParentGraphicalObject.DisplayedArea.Height - RowHeight
                    For CurrentIndex As Integer = StartIndex To StartPosition Step -RowHeight
                        SingleSeparatorPath.AddLine(New Point(MarginOffset.X, CurrentIndex + MarginOffset.Y), New Point(CoordinatesWidth + MarginOffset.X, CurrentIndex + MarginOffset.Y))
                        SingleSeparatorPath.StartFigure()
                    Next
            End Select

            FullSeparatorsPath.AddPath(SingleSeparatorPath, False)
            Dim TranslationMatrix As New Matrix
            TranslationMatrix.Translate(CInt(SheetDisplayedarea.Width - CoordinatesWidth), 0)
            SingleSeparatorPath.Transform(TranslationMatrix)
            FullSeparatorsPath.AddPath(SingleSeparatorPath, False)
            SingleSeparatorPath.Dispose()

            Dim ScaledandTranslatedContourPath As GraphicsPath = GetScaledAndTranslatedPath(FullSeparatorsPath, ZoomRatio, ZoomRatio, 0, New Point(0, 0), ScaledDrawingAreaOffSet)

            ' Lines are stroked with the contour pen sized for the zoom. In line-number mode
            ' CoordinatesWidth is 0, so every segment has zero length.
            GraphicalDisplayGraphics.DrawPath(ContourPen(ZoomRatio, Nothing), ScaledandTranslatedContourPath)
            ScaledandTranslatedContourPath.Dispose()
        End If


    End Sub
    ''' <summary>
    ''' Export counterpart of the background fill: the block rectangle is rotated and placed at unit
    ''' scale, and the axis-aligned bounds of the result become a four-corner wipe-out polygon, so a
    ''' rotated block is masked by its bounding box.
    ''' </summary>
    Private Function GetExportedBackGroundWipeOut(ByVal GraphicalContext As VeltaNoDictionary, ByVal ExportedObjectsList As List(Of VeltaNoExportedObject)) As List(Of VeltaNoExportedObject)
        If ExportedObjectsList Is Nothing Then
            ExportedObjectsList = New List(Of VeltaNoExportedObject)
        End If
        Dim ContourGraphicsPath As New Drawing2D.GraphicsPath
        ContourGraphicsPath.AddRectangle(DisplayedArea)
        Dim ContourAngle As Integer = GetContextAngle(GraphicalContext, False, False)
        Dim ContourPosition As Point = GetContextPosition(GraphicalContext, False, 0)

        Dim ScaledandTranslatedContourGraphicsPath As GraphicsPath = GetScaledAndTranslatedPath(ContourGraphicsPath, 1, 1, ContourAngle, ContourPosition, New Point(0, 0))
        ScaledandTranslatedContourGraphicsPath = GetPathOffSetted(ScaledandTranslatedContourGraphicsPath, 1.0F, Nothing)
        Dim WipeOutBound As New Rectangle
        WipeOutBound.X = CInt(ScaledandTranslatedContourGraphicsPath.GetBounds.X)
        WipeOutBound.Y = CInt(ScaledandTranslatedContourGraphicsPath.GetBounds.Y)
        WipeOutBound.Width = CInt(ScaledandTranslatedContourGraphicsPath.GetBounds.Width)
        WipeOutBound.Height = CInt(ScaledandTranslatedContourGraphicsPath.GetBounds.Height)

        Dim PointList As New List(Of Point)
        PointList.Add(New Point(WipeOutBound.X, WipeOutBound.Y))
        PointList.Add(New Point(WipeOutBound.X + WipeOutBound.Width, WipeOutBound.Y))
        PointList.Add(New Point(WipeOutBound.X + WipeOutBound.Width, WipeOutBound.Y + WipeOutBound.Height))
        PointList.Add(New Point(WipeOutBound.X, WipeOutBound.Y + WipeOutBound.Height))

        ExportedObjectsList.Add(New VeltaNoExportedWipeOutObject(PointList))
        Return ExportedObjectsList
    End Function

    ''' <summary>
    ''' Builds the same left and right band lines as DrawRowSeparators, unscaled and without margin,
    ''' then turns each pair of path points into its own polyline. Because StartFigure follows every
    ''' AddLine, each segment contributes exactly two points, so reading points in pairs from index
    ''' 0 lines up with the segments.
    ''' </summary>
    Private Function GetExportedRowSeparators(ByVal GraphicalContext As VeltaNoDictionary, ByVal ExportedObjectsList As List(Of VeltaNoExportedObject), ByVal RowHeight As Integer, ByVal StartPosition As Integer, _
ByVal SheetDisplayedarea As Rectangle) As List(Of VeltaNoExportedObject)
        Dim FullSeparatorsPath As New Drawing2D.GraphicsPath
        Dim SingleSeparatorPath As New Drawing2D.GraphicsPath
        If ShowCoordinatesSeparators = True Then
            Select Case RowDisplayOrder
                Case RowDisplayOrders.Ascending
                    Dim StartIndex As Integer = StartPosition + RowHeight
                    For CurrentIndex As Integer = StartIndex To ParentGraphicalObject.DisplayedArea.Height Step RowHeight
                        SingleSeparatorPath.AddLine(New Point(0, CurrentIndex), New Point(CoordinatesWidth, CurrentIndex))
                        SingleSeparatorPath.StartFigure()
                    Next
                Case RowDisplayOrders.Descending
                    Dim StartIndex As Integer = ParentGraphicalObject.DisplayedArea.Height
                    For CurrentIndex As Integer = StartIndex To StartPosition + RowHeight Step -RowHeight
                        SingleSeparatorPath.AddLine(New Point(0, CurrentIndex), New Point(CoordinatesWidth, CurrentIndex))
                        SingleSeparatorPath.StartFigure()
                    Next
            End Select

            FullSeparatorsPath.AddPath(SingleSeparatorPath, False)
            Dim TranslationMatrix As New Matrix
            TranslationMatrix.Translate(CInt(SheetDisplayedarea.Width - CoordinatesWidth), 0)
            SingleSeparatorPath.Transform(TranslationMatrix)
            FullSeparatorsPath.AddPath(SingleSeparatorPath, False)
            SingleSeparatorPath.Dispose()
            For i As Integer = 0 To CInt(FullSeparatorsPath.PathPoints.Count - 1) Step 2
                Dim PointList As New List(Of Point)
                Dim StarttPoint As New Point(CInt(FullSeparatorsPath.PathPoints(i).X), CInt(FullSeparatorsPath.PathPoints(i).Y))
                Dim EndPoint As New Point(CInt(FullSeparatorsPath.PathPoints(i + 1).X), CInt(FullSeparatorsPath.PathPoints(i + 1).Y))
                ' With OverlapCoordinates set, a segment whose start point the block's HitTest
                ' reports as a hit is left out, so no separator is exported under an overlapping
                ' title block. Without overlap every segment is exported.
                If Not OverlapCoordinates OrElse HitTest(GraphicalContext, StarttPoint, Nothing, 1, Nothing, True, True, 1, False, Nothing, Nothing) Is Nothing Then
                    PointList.Add(StarttPoint)
                    PointList.Add(EndPoint)
                    ExportedObjectsList.Add(New VeltaNoExportedPolyLineObject(PointList, ContourPen(1.0, Nothing).Color, ContourPen(1.0, Nothing).Width, VeltaNoDrawingObject.LineStyles.Plain, False, False, Color.Transparent))
                End If
            Next
        End If
        Return ExportedObjectsList
    End Function

    ''' <summary>
    ''' Builds glyph paths for every row label and fills them with CoordinatesTextBrush. Each label
    ''' is added at the origin with the mode's string format, flipped vertically, then moved to its
    ''' row centre. The x offset is half the band width in standard mode (500 gives 250) or
    ''' LineNumberOffSet in line-number mode.
    ''' </summary>
    Private Sub DrawRowNumbers(ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal RowHeight As Integer, ByVal StartPosition As Integer, _
        ByVal SheetDisplayedarea As Rectangle, ByVal ScaledDrawingAreaOffSet As Point, ByVal MarginOffset As Point)
        Dim FullSeparatorsPath As New Drawing2D.GraphicsPath
        Dim FullNumbersPath As New Drawing2D.GraphicsPath
        MarginOffset = New Point(MarginOffset.X / ZoomRatio, MarginOffset.Y / ZoomRatio)
        Dim InitialOffSet As Point = MarginOffset
        Dim RowOffSet As Point
        If UseLineNumbers Then
            RowOffSet = New Point(LineNumberOffSet, 0)
        Else
            RowOffSet = New Point(CInt(CoordinatesWidth / 2), 0)
        End If
        If RowDisplayOrder = RowDisplayOrders.Descending Then
            RowOffSet.Y = SheetDisplayedarea.Height + CInt(RowHeight / 2)
        End If
        InitialOffSet.Offset(RowOffSet)
        Dim ColumnOffSet As Point = Nothing
        ' The column width is needed only in line-number mode, where one label per extra column is
        ' added to the same row path, shifted right by (ColumnIndex - 1) * ColumnWidth.
        Dim ColumnWidth As Integer = GetColumnWidth()
        Select Case RowDisplayOrder
            Case RowDisplayOrders.Ascending
                ' Ascending centres are RowHeight / 2 plus whole rows; with height 29700 and row
                ' height 2000 they run 1000, 3000 up to 29000. The exit test comes after the label
                ' is added, so the loop ends once less than one row height remains above the
                ' current centre.
                Dim StartIndex As Integer = StartPosition + CInt(RowHeight / 2)
                For CurrentIndex As Integer = StartIndex To ParentGraphicalObject.DisplayedArea.Height Step RowHeight
                    Dim SinglePath As New Drawing2D.GraphicsPath()
                    Dim Text As String = GetRowNumberValue(New Point(0, CurrentIndex), RowHeight)
                    SinglePath.AddString(Text, CoordinatesReferenceText.Font, CInt(CoordinatesFontStyle), CoordinatesReferenceText.FontSize, New Point(0, 0), CoordinatesStringFormat)
                    If UseLineNumbers AndAlso NumberOfColumns > 1 Then
                        For ColumnIndex As Integer = 2 To NumberOfColumns
                            ' The x passed here lies just past the first column boundary, e.g.
                            ' 21100 for a column width of 21000, so GetNormalisedRowNumber sees
                            ' column index 1 and adds NumberOfRows to the row index.
                            Text = GetRowNumberValue(New Point(ColumnWidth + 100, CurrentIndex), RowHeight)
                            SinglePath.AddString(Text, CoordinatesReferenceText.Font, CInt(CoordinatesFontStyle), CoordinatesReferenceText.FontSize, New Point((ColumnIndex - 1) * ColumnWidth, 0), CoordinatesStringFormat)
                        Next
                    End If

                    ' Mirrors the glyph path vertically within its own height, so y becomes height
                    ' - y, before it is moved to its row.
                    Dim FlipMatrix As New Matrix(1, 0, 0, -1, 0, SinglePath.GetBounds.Height)
                    SinglePath.Transform(FlipMatrix)
                    FlipMatrix.Dispose()
                    InitialOffSet.Y = MarginOffset.Y + CurrentIndex
                    Dim TranslationMatrix As New Matrix
                    TranslationMatrix.Translate(InitialOffSet.X, InitialOffSet.Y)
                    SinglePath.Transform(TranslationMatrix)
                    TranslationMatrix.Dispose()
                    FullNumbersPath.AddPath(SinglePath, False)
                    SinglePath.Dispose()
                    If (SheetDisplayedarea.Height - CurrentIndex) < RowHeight Then Exit For
                Next
            Case RowDisplayOrders.Descending
                ' Descending numbering runs downward from the top offset: the first centre is
                ' sheet height - RowTopOffSet - RowHeight / 2, and the loop stops at
                ' RowBottomOffSet, both taken from CoordinatesReferenceText. With height 29700,
                ' top offset 1000 and row height 600 the first centre is 28400, then 27800, and so
                ' on.
                StartPosition = CoordinatesReferenceText.RowBottomOffSet
                InitialOffSet.Y -= CoordinatesReferenceText.RowTopOffSet
                For CurrentMultiplier As Integer = ParentGraphicalObject.DisplayedArea.Height - CoordinatesReferenceText.RowTopOffSet - CInt(RowHeight / 2) To StartPosition Step -RowHeight
                    Dim SinglePath As New Drawing2D.GraphicsPath()
                    Dim Text As String = GetRowNumberValue(New Point(0, CurrentMultiplier), RowHeight)
                    SinglePath.AddString(Text, CoordinatesReferenceText.Font, CInt(CoordinatesFontStyle), CoordinatesReferenceText.FontSize, New Point(0, 0), CoordinatesStringFormat)
                    If UseLineNumbers AndAlso NumberOfColumns > 1 Then
                        For ColumnIndex As Integer = 2 To NumberOfColumns
                            ' Here each extra column gets x = (ColumnIndex - 1) * ColumnWidth +
                            ' 100, e.g. 21100 for the second and 42100 for the third column at
                            ' width 21000, so each has its own column index in
                            ' GetNormalisedRowNumber.
                            Text = GetRowNumberValue(New Point(((ColumnIndex - 1) * ColumnWidth) + 100, CurrentMultiplier), RowHeight)
                            SinglePath.AddString(Text, CoordinatesReferenceText.Font, CInt(CoordinatesFontStyle), CoordinatesReferenceText.FontSize, New Point((ColumnIndex - 1) * ColumnWidth, 0), CoordinatesStringFormat)
                        Next
                    End If

                    Dim FlipMatrix As New Matrix(1, 0, 0, -1, 0, SinglePath.GetBounds.Height)
                    SinglePath.Transform(FlipMatrix)
                    FlipMatrix.Dispose()
                    InitialOffSet.Y = MarginOffset.Y + CurrentMultiplier
                    Dim TranslationMatrix As New Matrix
                    TranslationMatrix.Translate(InitialOffSet.X, InitialOffSet.Y)
                    SinglePath.Transform(TranslationMatrix)
                    TranslationMatrix.Dispose()
                    FullNumbersPath.AddPath(SinglePath, False)
                    SinglePath.Dispose()
                    ' Stops after the first label whose centre lies below one row height.
                    If CurrentMultiplier < RowHeight Then Exit For
                Next
        End Select
        ' In standard mode the labels are copied into the right-hand band by shifting them sheet
        ' width - CoordinatesWidth; line numbers are drawn once, on the left.
        If FullNumbersPath.PointCount > 0 Then
            FullSeparatorsPath.AddPath(FullNumbersPath, False)
            If UseLineNumbers = False Then
                Dim TranslationMatrix As New Matrix
                TranslationMatrix.Translate(CInt(SheetDisplayedarea.Width - CoordinatesWidth), 0)
                FullNumbersPath.Transform(TranslationMatrix)
                FullSeparatorsPath.AddPath(FullNumbersPath, False)
            End If
        End If
        FullNumbersPath.Dispose()
        Dim ScaledandTranslatedContourPath As GraphicsPath = GetScaledAndTranslatedPath(FullSeparatorsPath, ZoomRatio, ZoomRatio, 0, New Point(0, 0), ScaledDrawingAreaOffSet)
        GraphicalDisplayGraphics.FillPath(CoordinatesTextBrush, ScaledandTranslatedContourPath)
        ScaledandTranslatedContourPath.Dispose()
    End Sub
    ''' <summary>
    ''' Export counterpart of DrawRowNumbers: emits one text object per label at the row centre
    ''' instead of glyph paths. Font name and colour come from CoordinatesReferenceText and the text
    ''' brush, and the size is passed as FontSize * 10, e.g. 8 becomes 80. Unlike the drawn version,
    ''' the ascending loop tests the remaining height before adding a label.
    ''' </summary>
    Private Function GetExportedRowNumbers(ByVal GraphicalContext As VeltaNoDictionary, ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject), ByVal RowHeight As Integer, ByVal StartPosition As Integer, _
ByVal SheetDisplayedarea As Rectangle) As List(Of VeltaNoExportedObject)
        Dim FullNumbersPath As New Drawing2D.GraphicsPath
        Dim SingleNumberPath As New Drawing2D.GraphicsPath
        Dim InitialOffSet As Point = Nothing
        Dim RowOffSet As Point
        If UseLineNumbers Then
            RowOffSet = New Point(LineNumberOffSet, 0)
        Else
            RowOffSet = New Point(CInt(CoordinatesWidth / 2), 0)
        End If
        If RowDisplayOrder = RowDisplayOrders.Descending Then
            RowOffSet.Y = SheetDisplayedarea.Height + CInt(RowHeight / 2)
        End If
        InitialOffSet.Offset(RowOffSet)
        Dim ColumnOffSet As Point = Nothing
        Dim ColumnWidth As Integer = GetColumnWidth()
        Select Case RowDisplayOrder
            Case RowDisplayOrders.Ascending
                Dim StartIndex As Integer = StartPosition + CInt(RowHeight / 2)
                For CurrentIndex As Integer = StartIndex To ParentGraphicalObject.DisplayedArea.Height Step RowHeight
                    If (SheetDisplayedarea.Height - CurrentIndex) < RowHeight Then Exit For
                    Dim Text As String = GetRowNumberValue(New Point(0, CurrentIndex), RowHeight)
                    Dim PointList As New List(Of Point)
                    PointList.Add(New Point(InitialOffSet.X, CurrentIndex))
                    Dim ExportedTextObject As New VeltaNoExportedTextObject(PointList, Text, CoordinatesReferenceText.Font.Name, CInt((CoordinatesReferenceText.FontSize * 10)), 0, VeltaNoTextObject.TextAlignments.Center, CoordinatesTextBrush.Color, False, False, False, False)
                    AlreadyExportedObjects.Add(ExportedTextObject)
                    If UseLineNumbers Then
                        If NumberOfColumns > 1 Then
                            For ColumnIndex As Integer = 2 To NumberOfColumns
                                Text = GetRowNumberValue(New Point(ColumnWidth + 100, CurrentIndex), RowHeight)
                                PointList = New List(Of Point)
                                PointList.Add(New Point((ColumnIndex - 1) * ColumnWidth, CurrentIndex))
                                Dim ColumnExportedTextObject As New VeltaNoExportedTextObject(PointList, Text, CoordinatesReferenceText.Font.Name, CInt((CoordinatesReferenceText.FontSize * 10)), 0, VeltaNoTextObject.TextAlignments.Center, CoordinatesTextBrush.Color, False, False, False, False)

                                AlreadyExportedObjects.Add(ColumnExportedTextObject)
                            Next
                        End If
                    Else
                        ' Standard mode mirrors each label into the right band at sheet width
                        ' minus the left offset, e.g. width 42000 and offset 250 give x = 41750.
                        PointList = New List(Of Point)
                        PointList.Add(New Point(SheetDisplayedarea.Width - InitialOffSet.X, CurrentIndex))
                        Dim ColumnExportedTextObject As New VeltaNoExportedTextObject(PointList, Text, CoordinatesReferenceText.Font.Name, CInt((CoordinatesReferenceText.FontSize * 10)), 0, VeltaNoTextObject.TextAlignments.Center, CoordinatesTextBrush.Color, False, False, False, False)
                        AlreadyExportedObjects.Add(ColumnExportedTextObject)
                    End If

                Next
            Case RowDisplayOrders.Descending
                StartPosition = CoordinatesReferenceText.RowBottomOffSet
                InitialOffSet.Y -= CoordinatesReferenceText.RowTopOffSet
                ' Same centres as in DrawRowNumbers, but a centre below one row height ends the
                ' loop before its label is added.
                For CurrentMultiplier As Integer = ParentGraphicalObject.DisplayedArea.Height - CoordinatesReferenceText.RowTopOffSet - CInt(RowHeight / 2) To StartPosition Step -RowHeight
                    If CurrentMultiplier < RowHeight Then Exit For
                    Dim Text As String = GetRowNumberValue(New Point(0, CurrentMultiplier), RowHeight)
                    Dim PointList As New List(Of Point)
                    PointList.Add(New Point(InitialOffSet.X, CurrentMultiplier))
                    Dim ExportedTextObject As New VeltaNoExportedTextObject(PointList, Text, CoordinatesReferenceText.Font.Name, CInt((CoordinatesReferenceText.FontSize * 10)), 0, VeltaNoTextObject.TextAlignments.Center, CoordinatesTextBrush.Color, False, False, False, False)
                    AlreadyExportedObjects.Add(ExportedTextObject)

                    If UseLineNumbers Then
                        If NumberOfColumns > 1 Then
                            For ColumnIndex As Integer = 2 To NumberOfColumns
                                Text = GetRowNumberValue(New Point(ColumnWidth + 100, CurrentMultiplier), RowHeight)
                                PointList = New List(Of Point)
                                PointList.Add(New Point((ColumnIndex - 1) * ColumnWidth, CurrentMultiplier))
                                Dim ColumnExportedTextObject As New VeltaNoExportedTextObject(PointList, Text, CoordinatesReferenceText.Font.Name, CInt((CoordinatesReferenceText.FontSize * 10)), 0, VeltaNoTextObject.TextAlignments.Center, CoordinatesTextBrush.Color, False, False, False, False)

                                AlreadyExportedObjects.Add(ColumnExportedTextObject)
                            Next
                        End If
                    Else
                        PointList = New List(Of Point)
                        PointList.Add(New Point(SheetDisplayedarea.Width - InitialOffSet.X, CurrentMultiplier))
                        Dim ColumnExportedTextObject As New VeltaNoExportedTextObject(PointList, Text, CoordinatesReferenceText.Font.Name, CInt((CoordinatesReferenceText.FontSize * 10)), 0, VeltaNoTextObject.TextAlignments.Center, CoordinatesTextBrush.Color, False, False, False, False)
                        AlreadyExportedObjects.Add(ColumnExportedTextObject)
                    End If

                Next
        End Select

        Return AlreadyExportedObjects
    End Function
    ''' <summary>
    ''' Vertical lines at every column boundary from one column width up to and including the sheet
    ''' width, spanning the band along the y = 0 edge, then copied to the opposite band by shifting
    ''' sheet height - CoordinatesWidth. A width of 42000 with columns of 2000 gives boundaries
    ''' 2000, 4000 and so on up to 42000.
    ''' </summary>
    Private Sub DrawColumnSeparators(ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ColumnWidth As Integer, ByVal StartPosition As Integer, _
        ByVal SheetDisplayedarea As Rectangle, ByVal ScaledDrawingAreaOffSet As Point, ByVal MarginOffSet As Point)
        Dim FullSeparatorsPath As New Drawing2D.GraphicsPath
        Dim SingleSeparatorPath As New Drawing2D.GraphicsPath
        MarginOffSet = New Point(MarginOffSet.X / ZoomRatio, MarginOffSet.Y / ZoomRatio)
        If ShowCoordinatesSeparators = True Then
            Dim StartIndex As Integer = StartPosition + ColumnWidth
            For CurrentIndex As Integer = StartIndex To ParentGraphicalObject.DisplayedArea.Width Step ColumnWidth
                SingleSeparatorPath.AddLine(New Point(MarginOffSet.X + CurrentIndex, MarginOffSet.Y), New Point(MarginOffSet.X + CurrentIndex, CoordinatesWidth + MarginOffSet.Y))
                SingleSeparatorPath.StartFigure()
            Next
            FullSeparatorsPath.AddPath(SingleSeparatorPath, False)
            Dim TranslationMatrix As New Matrix
            TranslationMatrix.Translate(0, CInt(SheetDisplayedarea.Height - CoordinatesWidth))
            SingleSeparatorPath.Transform(TranslationMatrix)
            FullSeparatorsPath.AddPath(SingleSeparatorPath, False)
            SingleSeparatorPath.Dispose()
            Dim ScaledandTranslatedContourPath As GraphicsPath = GetScaledAndTranslatedPath(FullSeparatorsPath, ZoomRatio, ZoomRatio, 0, New Point(0, 0), ScaledDrawingAreaOffSet)
            GraphicalDisplayGraphics.DrawPath(ContourPen(ZoomRatio, Nothing), ScaledandTranslatedContourPath)
            ScaledandTranslatedContourPath.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Same lines as DrawColumnSeparators at unit scale and without margin, exported as one
    ''' polyline per point pair. Unlike the row separators, no overlap filtering is applied.
    ''' </summary>
    Private Function GetExportedColumnSeparators(ByVal GraphicalContext As VeltaNoDictionary, ByVal ExportedObjectsList As List(Of VeltaNoExportedObject), ByVal ColumnWidth As Integer, ByVal StartPosition As Integer, _
ByVal SheetDisplayedarea As Rectangle) As List(Of VeltaNoExportedObject)
        Dim FullSeparatorsPath As New Drawing2D.GraphicsPath
        Dim SingleSeparatorPath As New Drawing2D.GraphicsPath
        If ShowCoordinatesSeparators = True Then
            Dim StartIndex As Integer = StartPosition + ColumnWidth
            For CurrentIndex As Integer = StartIndex To ParentGraphicalObject.DisplayedArea.Width Step ColumnWidth
                SingleSeparatorPath.AddLine(New Point(CurrentIndex, 0), New Point(CurrentIndex, CoordinatesWidth))
                SingleSeparatorPath.StartFigure()
            Next
            FullSeparatorsPath.AddPath(SingleSeparatorPath, False)
            Dim TranslationMatrix As New Matrix
            TranslationMatrix.Translate(0, CInt(SheetDisplayedarea.Height - CoordinatesWidth))
            SingleSeparatorPath.Transform(TranslationMatrix)
            FullSeparatorsPath.AddPath(SingleSeparatorPath, False)
            SingleSeparatorPath.Dispose()

            For i As Integer = 0 To CInt(FullSeparatorsPath.PathPoints.Count - 1) Step 2
                Dim PointList As New List(Of Point)
                Dim StarttPoint As New Point(CInt(FullSeparatorsPath.PathPoints(i).X), CInt(FullSeparatorsPath.PathPoints(i).Y))
                Dim EndPoint As New Point(CInt(FullSeparatorsPath.PathPoints(i + 1).X), CInt(FullSeparatorsPath.PathPoints(i + 1).Y))
                PointList.Add(StarttPoint)
                PointList.Add(EndPoint)
                ExportedObjectsList.Add(New VeltaNoExportedPolyLineObject(PointList, ContourPen(1.0, Nothing).Color, ContourPen(1.0, Nothing).Width, VeltaNoDrawingObject.LineStyles.Plain, False, False, Color.Transparent))
            Next
        End If
        Return ExportedObjectsList
    End Function

    ''' <summary>
    ''' Labels are centred on each column: x = ColumnWidth / 2 plus whole columns, e.g. 1000, 3000
    ''' up to 41000 for width 42000 and columns of 2000, and y is half the band width. The whole set
    ''' is then copied to the opposite band, so every column label appears twice.
    ''' </summary>
    Private Sub DrawColumnNumbers(ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ColumnWidth As Integer, ByVal StartPosition As Integer, _
        ByVal SheetDisplayedarea As Rectangle, ByVal ScaledDrawingAreaOffSet As Point, ByVal MarginOffSet As Point)
        Dim FullSeparatorsPath As New Drawing2D.GraphicsPath
        Dim FullNumbersPath As New Drawing2D.GraphicsPath
        MarginOffSet = New Point(MarginOffSet.X / ZoomRatio, MarginOffSet.Y / ZoomRatio)
        Dim InitialOffSet As Point = MarginOffSet
        InitialOffSet.Offset(New Point(0, CInt((CoordinatesWidth) / 2)))
        Dim RowOffSet As Point = Nothing
        Dim StartIndex As Integer = StartPosition + CInt(ColumnWidth / 2)
        For CurrentIndex As Integer = StartIndex To ParentGraphicalObject.DisplayedArea.Width Step ColumnWidth
            Dim SinglePath As New Drawing2D.GraphicsPath()
            Dim Text As String = GetColumnNumberValue(CurrentIndex, ColumnWidth)
            SinglePath.AddString(Text, CoordinatesReferenceText.Font, CInt(CoordinatesFontStyle), CoordinatesReferenceText.FontSize, New Point(0, 0), CoordinatesStringFormat)
            Dim FlipMatrix As New Matrix(1, 0, 0, -1, 0, SinglePath.GetBounds.Height)
            SinglePath.Transform(FlipMatrix)
            FlipMatrix.Dispose()
            InitialOffSet.X = MarginOffSet.X + CurrentIndex
            Dim TranslationMatrix As New Matrix
            TranslationMatrix.Translate(InitialOffSet.X, InitialOffSet.Y)
            SinglePath.Transform(TranslationMatrix)
            TranslationMatrix.Dispose()
            FullNumbersPath.AddPath(SinglePath, False)
            SinglePath.Dispose()

        Next
        FullSeparatorsPath.AddPath(FullNumbersPath, False)
        Dim TranslationMatrix2 As New Matrix
        TranslationMatrix2.Translate(0, CInt(SheetDisplayedarea.Height - CoordinatesWidth))
        FullNumbersPath.Transform(TranslationMatrix2)
        FullSeparatorsPath.AddPath(FullNumbersPath, False)
        FullNumbersPath.Dispose()
        Dim ScaledandTranslatedContourPath As GraphicsPath = GetScaledAndTranslatedPath(FullSeparatorsPath, ZoomRatio, ZoomRatio, 0, New Point(0, 0), ScaledDrawingAreaOffSet)
        GraphicalDisplayGraphics.FillPath(CoordinatesTextBrush, ScaledandTranslatedContourPath)
        ScaledandTranslatedContourPath.Dispose()
    End Sub
    ''' <summary>
    ''' Returns the list unchanged in line-number mode. Otherwise each column label is exported
    ''' twice, at y = CoordinatesWidth / 2 and at sheet height minus that, matching the two bands of
    ''' the drawn version.
    ''' </summary>
    Private Function GetExportedColumnNumbers(ByVal GraphicalContext As VeltaNoDictionary, ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject), ByVal ColumnWidth As Integer, ByVal StartPosition As Integer, _
ByVal SheetDisplayedarea As Rectangle) As List(Of VeltaNoExportedObject)
        If UseLineNumbers Then Return AlreadyExportedObjects
        Dim InitialOffSet As Point = Nothing
        InitialOffSet.Offset(New Point(0, CInt((CoordinatesWidth) / 2)))
        Dim RowOffSet As Point = Nothing
        Dim CellIndex As Integer
        Dim StartIndex As Integer = StartPosition + CInt(ColumnWidth / 2)
        For CurrentIndex As Integer = StartIndex To ParentGraphicalObject.DisplayedArea.Width Step ColumnWidth
            Dim Text As String = GetColumnNumberValue(CurrentIndex, ColumnWidth)
            Dim PointList As New List(Of Point)
            PointList.Add(New Point(CurrentIndex, InitialOffSet.Y))
            Dim ExportedTextObject As New VeltaNoExportedTextObject(PointList, Text, CoordinatesReferenceText.Font.Name, CInt((CoordinatesReferenceText.FontSize * 10)), 0, VeltaNoTextObject.TextAlignments.Center, CoordinatesTextBrush.Color, False, False, False, False)
            AlreadyExportedObjects.Add(ExportedTextObject)
            PointList = New List(Of Point)
            PointList.Add(New Point(CurrentIndex, SheetDisplayedarea.Height - InitialOffSet.Y))
            Dim ExportedTextObject2 As New VeltaNoExportedTextObject(PointList, Text, CoordinatesReferenceText.Font.Name, CInt((CoordinatesReferenceText.FontSize * 10)), 0, VeltaNoTextObject.TextAlignments.Center, CoordinatesTextBrush.Color, False, False, False, False)
            AlreadyExportedObjects.Add(ExportedTextObject2)
        Next
        Return AlreadyExportedObjects
    End Function
    ''' <summary>
    ''' ByNumber divides the sheet height by the row count and rounds with CInt, half to even, e.g.
    ''' 29700 / 8 = 3712.5 gives 3712. A row count of 0 gives an infinite quotient and CInt throws
    ''' OverflowException. Fixed height returns RowFixedHeight.
    ''' </summary>
    Private Function GetRowHeight() As Integer
        Select Case RowSeparationMethod
            Case CoordinatesSeparationMethods.ByNumber

                Return CInt(ParentGraphicalObject.DisplayedArea.Height / RowFixedNumber)
            Case Else
                Return RowFixedHeight
        End Select

    End Function
    ''' <summary>
    ''' Same rule for columns, e.g. 42000 / 2 gives 21000 for two line-numbering columns; a column
    ''' count of 0 makes CInt throw OverflowException.
    ''' </summary>
    Private Function GetColumnWidth() As Integer
        Select Case ColumnSeparationMethod
            Case CoordinatesSeparationMethods.ByNumber

                Return CInt(ParentGraphicalObject.DisplayedArea.Width / ColumnFixedNumber)
            Case Else
                Return ColumnFixedWidth
        End Select
    End Function
    ''' <summary>
    ''' Starts from Regular (0) and ORs in one flag per enabled style on CoordinatesReferenceText,
    ''' e.g. bold and italic give Bold Or Italic = 3.
    ''' </summary>
    Private Function GetFontStyle() As FontStyle
        GetFontStyle = Nothing
        If CoordinatesReferenceText.Bold = True Then
            GetFontStyle = GetFontStyle Or FontStyle.Bold
        End If
        If CoordinatesReferenceText.Italic = True Then
            GetFontStyle = GetFontStyle Or FontStyle.Italic
        End If
        If CoordinatesReferenceText.Strikeout = True Then
            GetFontStyle = GetFontStyle Or FontStyle.Strikeout
        End If
        If CoordinatesReferenceText.Underlined = True Then
            GetFontStyle = GetFontStyle Or FontStyle.Underline
        End If
    End Function
    ''' <summary>
    ''' Turns a position into a row label; a RowHeight of -1 means compute it. Descending order
    ''' flips y to height - y - RowTopOffSet so the index grows away from the top. Standard
    ''' lettering with height 29700, no top offset and row height 2000: y = 28000 flips to 1700,
    ''' index 0, label A; y = 1000 flips to 28700, index 14, label O.
    ''' </summary>
    Public Function GetRowNumberValue(ByVal Position As Point, Optional ByVal RowHeight As Integer = -1) As String
        If RowHeight = -1 Then RowHeight = GetRowHeight()
        If RowDisplayOrder = RowDisplayOrders.Descending Then
            Position.Y = ParentGraphicalElement.DisplayedArea.Height - Position.Y - CoordinatesReferenceText.RowTopOffSet
        End If
        Dim RowIndex As Integer = CInt(Math.Floor(CDbl(Position.Y) / CDbl(RowHeight)))
        Dim StartAsciiIndex As Integer = GetStartASCIIValue(RowNumberingType, CoordinatesNumberingScopes.ForRows)
        Dim ReturnValue As String = ""
        ' Line numbering: the sheet number normalised with RowNormalisingCharacter, followed by
        ' the running row number. The start offset is 0 in this mode, so the first row reads 00.
        If UseLineNumbers Then
            ReturnValue = ParentSheet.GetNormalisedSheetNumber(RowNormalisingCharacter) & GetNormalisedRowNumber(RowIndex, Position)
        Else
            Select Case RowNumberingType
                Case NumberingTypes.Numerical
                    ' Numerical labels add the start digit to the zero-based index, so with start
                    ' 1 index 0 reads 1.
                    ReturnValue = (RowIndex + StartAsciiIndex).ToString
                Case Else
                    ReturnValue = Chr(RowIndex + StartAsciiIndex)
            End Select
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Offset added to the zero-based index. Line numbering uses 0. Alphabetical uses 65, the code
    ''' of A, whatever the configured start value. Numerical converts the start character to a
    ''' number, e.g. '1' gives 1; a non-digit such as 'A' makes CInt throw, which is caught and
    ''' gives 1.
    ''' </summary>
    Private Function GetStartASCIIValue(ByVal NumberingType As NumberingTypes, ByVal CoordinatesNumberingScope As CoordinatesNumberingScopes) As Integer
        If UseLineNumbers Then Return 0
        Dim RowIndex As Integer = 1
        Dim StartValue As Char = "1"c
        Select Case CoordinatesNumberingScope
            Case CoordinatesNumberingScopes.ForRows
                StartValue = RowStartValue
            Case Else
                StartValue = ColumnStartValue
        End Select
        Select Case NumberingType
            Case NumberingTypes.Alphabetical
                RowIndex = 65
            Case Else
                Try
                    RowIndex = CInt(CStr(StartValue))
                Catch ex As Exception
                    RowIndex = 1
                End Try
        End Select
        Return RowIndex
    End Function
    ''' <summary>
    ''' Continues numbering across line-numbering columns: the column index taken from x is
    ''' multiplied by NumberOfRows and added, then numbers below 10 get a leading zero. With 42 rows
    ''' per column, row 3 gives 03 in column 0 and 45 in column 1; numbers of three digits are left
    ''' as they are.
    ''' </summary>
    Private Function GetNormalisedRowNumber(ByVal RowIndex As Integer, ByVal Position As Point) As String
        Dim ReturnValue As String = ""

        Dim ColumnIndex As Integer = CInt(Math.Floor(CDbl(Position.X) / CDbl(GetColumnWidth())))
        If ColumnIndex > 0 Then
            RowIndex += ColumnIndex * NumberOfRows
        End If
        Dim RowString As String = RowIndex.ToString
        If RowString.Length = 1 Then
            ReturnValue = "0" & RowString
        Else
            ReturnValue = RowString
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' The index is the truncated x / column width, with RightToLeft measuring x from the right
    ''' edge first. On a 42000 sheet with columns of 2000, x = 1000 gives index 0, label 1 or A;
    ''' right to left, 1000 becomes 41000, index 20, label 21 or U (Chr(65 + 20)). Line numbering
    ''' returns the bare index.
    ''' </summary>
    Public Function GetColumnNumberValue(ByVal XPosition As Integer, Optional ByVal ColumnWidth As Integer = -1) As String
        If ColumnWidth = -1 Then ColumnWidth = GetColumnWidth()
        If ColumnDisplayOrder = ColumnDisplayOrders.RightToLeft Then
            XPosition = ParentGraphicalElement.DisplayedArea.Width - XPosition
        End If
        Dim ColumnIndex As Integer = CInt(Fix(XPosition / ColumnWidth))
        Dim StartAsciiIndex As Integer = GetStartASCIIValue(ColumnNumberingType, CoordinatesNumberingScopes.ForColumns)
        Select Case True
            Case UseLineNumbers
                Return ColumnIndex.ToString
            Case ColumnNumberingType = NumberingTypes.Numerical
                Return (ColumnIndex + StartAsciiIndex).ToString
            Case Else
                Return Chr(ColumnIndex + StartAsciiIndex)
        End Select
    End Function
    ''' <summary>
    ''' True exactly when ParentSheet finds a sheet parent; it gates the frame, the coordinates, the
    ''' export pieces and the corner snap after a paste.
    ''' </summary>
    Private Function ParentIsSheet() As Boolean
        If ParentSheet IsNot Nothing Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Empty override: applying the format painter to a title block changes nothing.
    ''' </summary>
    Public Overrides Sub FormatPainterPaste(ByVal SourceGraphicalObject As VeltaNoGraphicalObject)

    End Sub
#End Region
#Region "Menu things"

    ''' <summary>
    ''' Defines the string command to use the standard coordinates
    ''' </summary>
    Protected Const cstUseStandardCoordinates As String = "Use standard Coordinates"
    ''' <summary>
    ''' Defines the string command to use one column line numbering
    ''' </summary>
    Protected Const cstUseOneColumnLineNumbering As String = "Use one column line numbering"
    ''' <summary>
    ''' Defines the string command to use two column line numbering
    ''' </summary>
    Protected Const cstUseTwoColumnLineNumbering As String = "Use two column line numbering"

    ''' <summary>
    ''' Defines the string command to edit the reference text parameters
    ''' </summary>
    Protected Const cstEditCoordinatesTextProperties As String = "Edit Coordinates Text properties"
    ''' <summary>
    ''' Defines the string command to add title block attributes
    ''' </summary>
    Protected Const cstAddTitleBlockAttributes As String = "Add Title Block Attributes"

    ''' <summary>
    ''' Defines the string command to set the title block as default for a sheet size
    ''' </summary>
    Protected Const cstSetTitleBlockAsDefaultForSheet As String = "Set Title Block as default for sheet size"
    ''' <summary>
    ''' Defines the string command to access the title block creation tutorial
    ''' </summary>
    Protected Const cstAccessTitleBlockToolsTutorial As String = "Access title block creation tutorial"
    ''' <summary>
    ''' Defines the string command to move to the lower left corner
    ''' </summary>
    Protected Const cstTitleBlockLocationLowerLeft As String = "Move to lower left corner"
    ''' <summary>
    ''' Defines the string command to move to the lower right corner
    ''' </summary>
    Protected Const cstTitleBlockLocationLowerRight As String = "Move to lower right corner"
    ''' <summary>
    ''' Defines the string command to move to the upper left corner
    ''' </summary>
    Protected Const cstTitleBlockLocationTopLeft As String = "Move to top left corner"
    ''' <summary>
    ''' Defines the string command to move to the upper right corner
    ''' </summary>
    Protected Const cstTitleBlockLocationTopRight As String = "Move to top right corner"
    ''' <summary>
    ''' Dispatches the ribbon commands defined above. Each command runs between
    ''' InitialiseUserFunctionCall and CloseUserFunctionCall with the same name; the three
    ''' coordinate-mode commands share SetDisplayedCoordinates and the four corner commands share
    ''' SetDefaultTitleBlockPosition. Unknown commands go to the base class.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstUseStandardCoordinates, cstUseOneColumnLineNumbering, cstUseTwoColumnLineNumbering
                InitialiseUserFunctionCall("SetDisplayedCoordinates", True)
                SetDisplayedCoordinates(RibbonItem)
                CloseUserFunctionCall("SetDisplayedCoordinates", False)
            Case cstTitleBlockLocationLowerRight, cstTitleBlockLocationLowerLeft, cstTitleBlockLocationTopLeft, cstTitleBlockLocationTopRight
                InitialiseUserFunctionCall("SetDefaultTitleBlockPosition", True)
                SetDefaultTitleBlockPosition(RibbonItem.FunctionCall)
                CloseUserFunctionCall("SetDefaultTitleBlockPosition", False)
            Case cstAddTitleBlockAttributes
                InitialiseUserFunctionCall(cstAddTitleBlockAttributes, False)
                AddTitleBlockAttributes()
                CloseUserFunctionCall(cstAddTitleBlockAttributes, False)
            Case cstEditCoordinatesTextProperties
                InitialiseUserFunctionCall(cstEditCoordinatesTextProperties, False)
                EditCoordinatesTextProperties()
                CloseUserFunctionCall(cstEditCoordinatesTextProperties, False)
            Case cstSetTitleBlockAsDefaultForSheet
                InitialiseUserFunctionCall(cstSetTitleBlockAsDefaultForSheet, False)
                SetTitleBlockAsDefaultForSheetSize()
                CloseUserFunctionCall(cstSetTitleBlockAsDefaultForSheet, False)
            Case cstAccessTitleBlockToolsTutorial
                InitialiseUserFunctionCall(cstAccessTitleBlockToolsTutorial, False)
                AccessTitleBlockToolsTutorial()
                CloseUserFunctionCall(cstAccessTitleBlockToolsTutorial, False)
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub
    ''' <summary>
    ''' Records a usage statistic, then asks the shell to open the tutorial page; when that throws,
    ''' the error text is shown in a message box instead of propagating.
    ''' </summary>
    Private Sub AccessTitleBlockToolsTutorial()
        VeltaNoGlobalStuff.SetUserStat(VeltaNoGlobalStuff.UserStatsLabels.RibbonTutorialLinkedClicked)
        Try
            Process.Start("https://help.example/forums/all-tutorials/creating-new-title-block")
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser to reach the tutorial page." & _
                                vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Needs an active UI, a current library and a saved file path, and returns silently otherwise.
    ''' The user picks a sheet-size class from the explorer, opened on the environment's Sheet sizes
    ''' query; if nothing is chosen or the first selection is not a class, nothing changes.
    ''' </summary>
    Private Sub SetTitleBlockAsDefaultForSheetSize()
        If Session.ActiveUI Is Nothing Then Exit Sub
        If CurrentLibrary Is Nothing Then Exit Sub
        If FilePath.Trim = "" Then Exit Sub
        Dim ParentExplorerQuery As VeltaNoExplorerQuery = Environment(True).ExplorerQueries(Nothing)("Sheet sizes")
        Dim ChoosenClasses As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(Environment(True), VeltaNoInterfaces.VeltaNoViewSetups.DetailView, VeltaNoInterfaces.TreeViewSetups.ClassesOnly, , ParentExplorerQuery)
        If ChoosenClasses Is Nothing OrElse ChoosenClasses.Count = 0 OrElse TypeOf ChoosenClasses(0) Is VeltaNoClass = False Then Exit Sub
        Dim SheetSiseClass As VeltaNoClass = CType(ChoosenClasses(0), VeltaNoClass)
        Dim SheetsizeClassFolder As VeltaNoLibraryClassFolder = CurrentLibrary.GetOrCreateSpecificLibraryClass(SheetSiseClass)
        InitialiseUserFunctionCall(cstSetTitleBlockAsDefaultForSheet, False)
        ' Title blocks already in that class folder are deleted walking backwards, so removals do
        ' not shift items still to be visited. This block is then copied and pasted into the
        ' folder in their place.
        For ObjectIndex As Integer = SheetsizeClassFolder.ChildrenGraphicalObjects.Count - 1 To 0 Step -1
            Dim SheetTitleBlock As VeltaNoTitleBlock = TryCast(SheetsizeClassFolder.ChildrenGraphicalObjects.List(ObjectIndex), VeltaNoTitleBlock)
            If SheetTitleBlock IsNot Nothing Then
                SheetTitleBlock.DeleteObject(True, False, True, False)
            End If
        Next
        InternalCopy()
        SheetsizeClassFolder.Paste(True, True, True, Nothing)
        Session.ActiveUI.ShowMessage("Title block succesfully defined as default for <strong>" & SheetSiseClass.Name & "</strong> sheet size.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        CloseUserFunctionCall(cstSetTitleBlockAsDefaultForSheet, False)

    End Sub
    ''' <summary>
    ''' Opens the explorer on the coordinates settings child; the CoordinatesReferenceText getter
    ''' creates that child when it is missing.
    ''' </summary>
    Private Sub EditCoordinatesTextProperties()
        If Session.ActiveUI Is Nothing Then Exit Sub
        If CoordinatesReferenceText IsNot Nothing Then
            Session.ActiveUI.ShowExplorer(CoordinatesReferenceText)
        End If
    End Sub
    ''' <summary>
    ''' Uses the first property-query text template among the class's text templates to create a
    ''' text object on this block, then stops. With no templates, or none of that kind, nothing
    ''' happens.
    ''' </summary>
    Private Sub AddTitleBlockAttributes()
        If Session.ActiveUI Is Nothing Then Exit Sub
        Dim CurrentUI As VeltaNoInterfaces.IVeltaNoUI = Session.ActiveUI
        Dim TextTemplatesList As VeltaNoDictionary = [Class].GetAllTextTemplates(Nothing)
        If TextTemplatesList.Count = 0 Then Exit Sub
        For Each CurrentTextTemplate As VeltaNoTextTemplate In TextTemplatesList.List
            Dim CurrentPropertyQueryTextTemplate As VeltaNoPropertyQuerytextTemplate = TryCast(CurrentTextTemplate, VeltaNoPropertyQuerytextTemplate)
            If CurrentPropertyQueryTextTemplate IsNot Nothing Then
                InitialiseUserFunctionCall(cstAddTitleBlockAttributes, False)
                CurrentPropertyQueryTextTemplate.GetTextObject(Me)
                CloseUserFunctionCall(cstAddTitleBlockAttributes, False)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Records the chosen corner and refreshes the ribbon; the block is not moved here. The
    ''' value-changed handler at the end of the class calls MoveToProperCornerIfNeeded when a Title
    ''' block position change reaches it.
    ''' </summary>
    Private Sub SetDefaultTitleBlockPosition(ByVal Position As String)
        Select Case Position
            Case cstTitleBlockLocationLowerRight : DefaultTitleBlockPosition = DefaultTitleBlockPositions.LowerRight
            Case cstTitleBlockLocationLowerLeft : DefaultTitleBlockPosition = DefaultTitleBlockPositions.LowerLeft
            Case cstTitleBlockLocationTopLeft : DefaultTitleBlockPosition = DefaultTitleBlockPositions.TopLeft
            Case cstTitleBlockLocationTopRight : DefaultTitleBlockPosition = DefaultTitleBlockPositions.TopRight
        End Select

        If Session.ActiveUI IsNot Nothing Then
            Session.ActiveUI.SetRibbon()
        End If
    End Sub
    ''' <summary>
    ''' Changes the coordinate mode only when it differs from the current one, then applies that
    ''' mode's presets through ResetCoordinates. For line numbering, ColumnFixedNumber is set to 1
    ''' or 2 before the presets run, because the bottom offset they compute depends on the column
    ''' count.
    ''' </summary>
    Private Sub SetDisplayedCoordinates(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.FunctionCall
            Case cstUseStandardCoordinates
                If UseLineNumbers = True Then
                    UseLineNumbers = False
                    ResetCoordinates(UseLineNumbers)
                Else
                    ' Already in standard mode: returns before the ribbon refresh.
                    Exit Sub
                End If
            Case cstUseOneColumnLineNumbering
                If UseLineNumbers AndAlso ColumnFixedNumber = 1 Then
                    Exit Sub
                Else
                    UseLineNumbers = True
                    ColumnFixedNumber = 1
                    ResetCoordinates(UseLineNumbers)
                End If
            Case cstUseTwoColumnLineNumbering
                If UseLineNumbers AndAlso ColumnFixedNumber = 2 Then
                    Exit Sub
                Else
                    UseLineNumbers = True
                    ColumnFixedNumber = 2
                    ResetCoordinates(UseLineNumbers)
                End If

        End Select
        If Session.ActiveUI IsNot Nothing Then
            Session.ActiveUI.SetRibbon()
        End If
    End Sub
    ''' <summary>
    ''' Overwrites the row, column and offset settings with fixed presets for the mode, replacing
    ''' any custom values. Line numbering: descending numeric rows 600 high starting at 1, columns
    ''' ByNumber left to right, a top offset of 1000 and a bottom offset measured from the title
    ''' block. Standard: a 2000 grid with rows lettered from A in descending order and columns left
    ''' to right.
    ''' </summary>
    Private Sub ResetCoordinates(ByVal UseLineNumbers As Boolean)
        Select Case UseLineNumbers
            Case True
                RowSeparationMethod = CoordinatesSeparationMethods.FixedDimension
                RowFixedHeight = 600
                RowDisplayOrder = RowDisplayOrders.Descending
                RowNumberingType = NumberingTypes.Numerical
                RowStartValue = "1"c

                ColumnSeparationMethod = CoordinatesSeparationMethods.ByNumber
                ColumnDisplayOrder = ColumnDisplayOrders.LeftToRight

                CoordinatesReferenceText.RowTopOffSet = 1000
                ' Computed after the column settings above are written, because
                ' GetHighestColumnNaturalOffset measures the columns through GetColumnWidth and
                ' NumberOfColumns.
                CoordinatesReferenceText.RowBottomOffSet = GetHighestColumnNaturalOffset()

                CrossReferenceFormat = "(<r:Row>)"
            Case Else
                RowSeparationMethod = CoordinatesSeparationMethods.FixedDimension
                RowFixedHeight = 2000
                RowDisplayOrder = RowDisplayOrders.Descending
                RowNumberingType = NumberingTypes.Alphabetical
                RowStartValue = "A"c
                ColumnSeparationMethod = CoordinatesSeparationMethods.FixedDimension
                ColumnFixedWidth = 2000
                ColumnDisplayOrder = ColumnDisplayOrders.LeftToRight

                CoordinatesReferenceText.RowTopOffSet = 0
                CoordinatesReferenceText.RowBottomOffSet = 0
                CrossReferenceFormat = "(<r:Sheet>-<r:Row>-<r:Column>)"
        End Select
        ' Own caches are cleared without the children, the block is snapped again because
        ' CoordinatesWidth changes with the mode, and the sheet's caches are reset including its
        ' children.
        ResetCashedValues(False)
        ReplaceTitleBlockInProperCorner()
        If ParentSheet IsNot Nothing Then
            ParentSheet.ResetCashedValues(True)
        End If

    End Sub
    ''' <summary>
    ''' Returns the block height when the block's rectangle, anchored by its right edge at the
    ''' stored X and placed at y = 0, contains the point 10 units inside the left edge of some
    ''' column at y = 0; otherwise 0. For a 42000 sheet with two 21000 columns and a 25000-wide
    ''' block at X = 42000, the rectangle spans 17000 to 42000, contains 21010, and the block height
    ''' is returned. No sheet, or any exception, gives 4000.
    ''' </summary>
    Private Function GetHighestColumnNaturalOffset() As Integer
        Dim NaturalOffset As Integer = 0
        Try
            If ParentSheet Is Nothing Then Return 4000
            Dim ColumnTempIndex As Integer = 0
            Do
                Dim ColumnWidth As Integer = GetColumnWidth()
                Dim CoordinatesPosition As New Point(ColumnTempIndex * ColumnWidth + 10, 0)
                Dim SheetDisplayedarea As Rectangle = DisplayedArea
                SheetDisplayedarea.Location = New Point(StoredPosition.X - DisplayedArea.Width, 0)
                If SheetDisplayedarea.Contains(CoordinatesPosition) Then
                    NaturalOffset = DisplayedArea.Height
                    Exit Do
                End If
                ColumnTempIndex += 1
                ' The index is checked after the first test, so column 0 is tested even when
                ' NumberOfColumns is 0.
                If ColumnTempIndex > NumberOfColumns - 1 Then Exit Do
            Loop
        Catch ex As Exception
            Return 4000
        End Try
        Return NaturalOffset
    End Function
    ''' <summary>
    ''' Puts the stored position on the sheet corner named by DefaultTitleBlockPosition, with top
    ''' corners at y = sheet height, then lets ReplaceTitleBlockInProperCorner compute the exact
    ''' position from that point. LowerRight sets (Width, 0): Fix(Width / (Width / 2)) = 2 sends the
    ''' block right and Fix(0) = 0 keeps it low. Any other value takes the top-right branch. A full
    ''' cache reset follows.
    ''' </summary>
    Public Sub MoveToProperCornerIfNeeded()
        If ParentSheet Is Nothing Then Exit Sub
        Select Case DefaultTitleBlockPosition
            Case DefaultTitleBlockPositions.LowerLeft
                StoredPosition = New Point(0, 0)
            Case DefaultTitleBlockPositions.LowerRight
                StoredPosition = New Point(ParentSheet.Width, 0)
            Case DefaultTitleBlockPositions.TopLeft
                StoredPosition = New Point(0, ParentSheet.Height)
            Case Else
                StoredPosition = New Point(ParentSheet.Width, ParentSheet.Height)
        End Select
        ReplaceTitleBlockInProperCorner()
        ResetCashedValues(True)
    End Sub

    ''' <summary>
    ''' Adds the Title Block tools tab to the base template: three coordinate-mode items whose
    ''' active state follows the current mode, the coordinates text properties item, the attributes
    ''' item, a default-for-sheet-size item present only when the document has a file path, and the
    ''' tutorial link.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        Dim TitleBlockTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Title Block tools")
        Dim ReferenceTextSection As VeltaNoRibbonTabSection = TitleBlockTab.GetOrCreateSection("Coordinates", "")
        Dim StandardCoordinatesItem As VeltaNoRibbonItem = ReferenceTextSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "StandardTitleBlockCoordinates", VeltaNoRibbonItem.Sizes.Large, "Use standard coordinates", Me, cstUseStandardCoordinates, True, True, Nothing, False, "")
        Dim OneColumnLineNmbering As VeltaNoRibbonItem = ReferenceTextSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "LineNumberingOneColumn", VeltaNoRibbonItem.Sizes.Large, "Use one line numbering column", Me, cstUseOneColumnLineNumbering, True, True, Nothing, False, "")
        Dim TwoColumnLineNmbering As VeltaNoRibbonItem = ReferenceTextSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "LineNumberingTwoColumn", VeltaNoRibbonItem.Sizes.Large, "Use two line numbering column", Me, cstUseTwoColumnLineNumbering, True, True, Nothing, False, "")
        SetCoordinatesDisplayRibbonItems(StandardCoordinatesItem, OneColumnLineNmbering, TwoColumnLineNmbering)


        Dim ReferenceTextPropertySection As VeltaNoRibbonTabSection = TitleBlockTab.GetOrCreateSection("Coordinates text properties", "")
        Dim EditCoordinatesTextPropertiesItem As VeltaNoRibbonItem = ReferenceTextPropertySection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "TitleBlockCoordinatesReferenceTextLarge", VeltaNoRibbonItem.Sizes.Large, "Edit coordinates text properties.", Me, cstEditCoordinatesTextProperties, True, False, Nothing, False, "")
        Dim AttributesSection As VeltaNoRibbonTabSection = TitleBlockTab.GetOrCreateSection("Title block attributes", "")
        Dim AddTitleBlockAttributes As VeltaNoRibbonItem = AttributesSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "CreateTextTemplate", VeltaNoRibbonItem.Sizes.Large, "Add title block attribute", Me, cstAddTitleBlockAttributes, True, False, Nothing, False, "")
        Dim DefaultsSection As VeltaNoRibbonTabSection = TitleBlockTab.GetOrCreateSection("Default values", "")
        If FilePath.Trim <> "" Then
            Dim SetAsDefaultForSheetSizeItem As VeltaNoRibbonItem = DefaultsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "DefaultTitleBlock", VeltaNoRibbonItem.Sizes.Large, "Set title block as default for sheet size.", Me, cstSetTitleBlockAsDefaultForSheet, True, False, Nothing, False, "")
        End If
        Dim TutorialsSection As VeltaNoRibbonTabSection = TitleBlockTab.GetOrCreateSection("Tutorial", "")
        Dim TutorialItem As VeltaNoRibbonItem = TutorialsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "Tutorial", VeltaNoRibbonItem.Sizes.Large, "Access the Title block creation tutorial", Me, cstAccessTitleBlockToolsTutorial, False, False, Nothing, False, "")
        Return UIMenuAndRibbonTemplate
    End Function
    ''' <summary>
    ''' Marks at most one of the three items active: standard when line numbers are off; in
    ''' line-number mode the one- or two-column item matching ColumnFixedNumber, or none for any
    ''' other count.
    ''' </summary>
    Private Sub SetCoordinatesDisplayRibbonItems(ByVal StandardCoordinatesItem As VeltaNoRibbonItem, ByVal OneColumnLineNmbering As VeltaNoRibbonItem, ByVal TwoColumnLineNmbering As VeltaNoRibbonItem)
        If UseLineNumbers Then
            StandardCoordinatesItem.Status = VeltaNoRibbonItem.Statuses.Inactive
            Select Case ColumnFixedNumber
                Case 1
                    OneColumnLineNmbering.Status = VeltaNoRibbonItem.Statuses.Active
                    TwoColumnLineNmbering.Status = VeltaNoRibbonItem.Statuses.Inactive
                Case 2
                    OneColumnLineNmbering.Status = VeltaNoRibbonItem.Statuses.Inactive
                    TwoColumnLineNmbering.Status = VeltaNoRibbonItem.Statuses.Active
                Case Else
                    OneColumnLineNmbering.Status = VeltaNoRibbonItem.Statuses.Inactive
                    TwoColumnLineNmbering.Status = VeltaNoRibbonItem.Statuses.Inactive
            End Select
        Else
            StandardCoordinatesItem.Status = VeltaNoRibbonItem.Statuses.Active
            OneColumnLineNmbering.Status = VeltaNoRibbonItem.Statuses.Inactive
            TwoColumnLineNmbering.Status = VeltaNoRibbonItem.Statuses.Inactive
        End If
    End Sub

#End Region
#Region "Export things"
    ''' <summary>
    ''' Export order: column separators and labels, row separators and labels, the frame and inner
    ''' frame, the background wipe-out, then the base objects, so the block's own contents follow
    ''' the wipe-out in the list. A non-printable block adds nothing, not even its base objects.
    ''' Every coordinate count starts at position 0 of the sheet.
    ''' </summary>
    Public Overrides Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        If AlreadyExportedObjects Is Nothing Then
            AlreadyExportedObjects = New List(Of VeltaNoExportedObject)
        End If
        If Printable = False Then Return AlreadyExportedObjects
        If ParentIsSheet() Then
            If ShowCoordinates Then
                AlreadyExportedObjects = GetExportedColumnSeparators(GraphicalContext, AlreadyExportedObjects, GetColumnWidth(), 0, ParentSheet.DisplayedArea)
                AlreadyExportedObjects = GetExportedColumnNumbers(GraphicalContext, AlreadyExportedObjects, GetColumnWidth(), 0, ParentSheet.DisplayedArea)

                AlreadyExportedObjects = GetExportedRowSeparators(GraphicalContext, AlreadyExportedObjects, GetRowHeight(), 0, ParentSheet.DisplayedArea)
                AlreadyExportedObjects = GetExportedRowNumbers(GraphicalContext, AlreadyExportedObjects, GetRowHeight(), 0, ParentSheet.DisplayedArea)
            End If
            ' Only the frame depends on DrawContour here; shown coordinates are exported
            ' either way.
            If DrawContour = True Then
                Dim PointList As New List(Of Point)
                For I As Integer = 0 To 3
                    PointList.Add(New Point(ParentSheet.DisplayedArea.X, ParentSheet.DisplayedArea.Y))
                    PointList.Add(New Point(ParentSheet.DisplayedArea.X + ParentSheet.DisplayedArea.Width, ParentSheet.DisplayedArea.Y))
                    PointList.Add(New Point(ParentSheet.DisplayedArea.X + ParentSheet.DisplayedArea.Width, ParentSheet.DisplayedArea.Y + ParentSheet.DisplayedArea.Height))
                    PointList.Add(New Point(ParentSheet.DisplayedArea.X, ParentSheet.DisplayedArea.Y + ParentSheet.DisplayedArea.Height))
                Next
                AlreadyExportedObjects.Add(New VeltaNoExportedPolyLineObject(PointList, ContourPen(1.0, Nothing).Color, ContourPen(1.0, Nothing).Width, VeltaNoDrawingObject.LineStyles.Plain, True, False, Color.Transparent))
                ' Inner frame inset by CoordinatesWidth on all four sides, matching the inner
                ' rectangle Draw adds.
                If DrawCoordinatesInsideLine = True Then
                    Dim SheetDisplayedarea As Rectangle = ParentSheet.DisplayedArea
                    SheetDisplayedarea.X = SheetDisplayedarea.X + CoordinatesWidth
                    SheetDisplayedarea.Y = SheetDisplayedarea.Y + CoordinatesWidth
                    SheetDisplayedarea.Width = SheetDisplayedarea.Width - 2 * CoordinatesWidth
                    SheetDisplayedarea.Height = SheetDisplayedarea.Height - 2 * CoordinatesWidth
                    Dim NewPointList As New List(Of Point)
                    For I As Integer = 0 To 3
                        NewPointList.Add(New Point(SheetDisplayedarea.X, SheetDisplayedarea.Y))
                        NewPointList.Add(New Point(SheetDisplayedarea.X + SheetDisplayedarea.Width, SheetDisplayedarea.Y))
                        NewPointList.Add(New Point(SheetDisplayedarea.X + SheetDisplayedarea.Width, SheetDisplayedarea.Y + SheetDisplayedarea.Height))
                        NewPointList.Add(New Point(SheetDisplayedarea.X, SheetDisplayedarea.Y + SheetDisplayedarea.Height))
                    Next
                    AlreadyExportedObjects.Add(New VeltaNoExportedPolyLineObject(NewPointList, ContourPen(1.0, Nothing).Color, ContourPen(1.0, Nothing).Width, VeltaNoDrawingObject.LineStyles.Plain, True, False, Color.Transparent))
                End If
            End If
            AlreadyExportedObjects = GetExportedBackGroundWipeOut(GraphicalContext, AlreadyExportedObjects)
        End If
        AlreadyExportedObjects = MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)
        Return AlreadyExportedObjects
    End Function
#End Region
    ''' <summary>
    ''' When RootObject.ShouldUpgrade reports the version given, the block-level font, colour and
    ''' offset settings are copied onto the coordinates settings child, which is what drawing now
    ''' reads. Offsets are carried over only in line-number mode and zeroed otherwise. Without a
    ''' root object the method returns before the base upgrade; otherwise the base upgrade always
    ''' runs afterwards.
    ''' </summary>
    Public Overrides Sub Upgrade()
        If RootObject Is Nothing Then Exit Sub
        If RootObject.ShouldUpgrade("1.2.14") Then
            If CoordinatesReferenceText IsNot Nothing Then
                CoordinatesReferenceText.IsSystem = True
                CoordinatesReferenceText.Alignment = VeltaNoTextObject.TextAlignments.Center
                CoordinatesReferenceText.Font = CoordinatesFont
                CoordinatesReferenceText.FontSize = CInt(CoordinatesFontSize)
                CoordinatesReferenceText.Bold = CoordinatesFontBold
                CoordinatesReferenceText.Italic = CoordinatesFontItalic
                CoordinatesReferenceText.Underlined = CoordinatesFontUnderlined
                CoordinatesReferenceText.Strikeout = CoordinatesFontStrikeout
                CoordinatesReferenceText.Color = DrawingLineColorBeforeCoordinatesReferenceText
                If UseLineNumbers Then
                    CoordinatesReferenceText.RowTopOffSet = RowTopOffSet
                    CoordinatesReferenceText.RowBottomOffSet = RowBottomOffSet
                Else
                    CoordinatesReferenceText.RowTopOffSet = 0
                    CoordinatesReferenceText.RowBottomOffSet = 0
                End If
            End If
        End If
        MyBase.Upgrade()
    End Sub
    ''' <summary>
    ''' A block pasted onto a sheet is moved to the corner named by its stored position setting.
    ''' </summary>
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
        If ParentIsSheet() Then
            MoveToProperCornerIfNeeded()
        End If
    End Sub

    ''' <summary>
    ''' Reacts to value changes by name. Showing or hiding coordinates changes CoordinatesWidth and
    ''' thus the edge gap, so the block is snapped again; a new column count refreshes the ribbon's
    ''' active items; a line-numbers switch applies that mode's presets, overwriting custom row and
    ''' column settings; a position change moves the block to that corner.
    ''' </summary>
    Private Sub VeltaNoTitleBlock_ObjectValueChanged(ByVal SourceObject As VeltaNoObject, ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder) Handles Me.ObjectValueChanged
        If ValueHolder Is Nothing Then Exit Sub
        Select Case True
            Case ValueHolder.Name = "Show coordinates"
                ReplaceTitleBlockInProperCorner()
            Case ValueHolder.Name = "Column fixed number"
                If Session.ActiveUI IsNot Nothing Then
                    Session.ActiveUI.SetRibbon()
                End If
            Case ValueHolder.Name = "Use line numbers"
                ResetCoordinates(UseLineNumbers)
            Case ValueHolder.Name = "Title block position"
                MoveToProperCornerIfNeeded()


        End Select


    End Sub
End Class
