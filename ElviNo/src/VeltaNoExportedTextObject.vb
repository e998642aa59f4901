''' <summary>
''' Holds one exported text item (its string plus font, size, angle, alignment, colour and style
''' flags) on top of the points kept by the base exported object. The values are set only by the
''' full constructor or by LoadFromFile. SaveToFile and LoadFromFile extend the base record with ten
''' lines in one fixed order, and each must mirror the other. The blank-flag constructor leaves
''' every value at its default until LoadFromFile fills it in.
''' </summary>
Public Class VeltaNoExportedTextObject
    Inherits VeltaNoExportedObject

    ''' <summary>
    ''' Stands in for line breaks so a multi-line value fits on a single stream line. On load each
    ''' marker becomes CR+LF, so a lone CR or LF in the saved text comes back as CR+LF.
    ''' </summary>
    Private Const cstCarrageReturn As String = "$CarriageReturn$"

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Points As List(Of Point), ByVal Value As String, ByVal FontName As String, ByVal Size As Integer, _
    ByVal Angle As Single, ByVal HorizontalAlignment As VeltaNoTextObject.TextAlignments, ByVal Color As Color, _
    ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Underlined As Boolean, ByVal Strikeout As Boolean)
        MyBase.New(Points)
        _Value = Value
        _FontName = FontName
        _Size = Size
        _Angle = Angle
        _HorizontalAlignment = HorizontalAlignment
        _Color = Color
        _Bold = Bold
        _Italic = Italic
        _Underlined = Underlined
        _Strikeout = Strikeout
    End Sub

    Private _Value As String = ""
    Public ReadOnly Property Value() As String
        Get
            Return _Value
        End Get
    End Property

    Private _FontName As String = ""
    Public ReadOnly Property FontName() As String
        Get
            Return _FontName
        End Get
    End Property

    Private _Size As Integer
    Public ReadOnly Property Size() As Integer
        Get
            Return _Size
        End Get
    End Property

    Private _Angle As Single
    Public ReadOnly Property Angle() As Single
        Get
            Return _Angle
        End Get
    End Property

    Private _HorizontalAlignment As VeltaNoTextObject.TextAlignments
    Public ReadOnly Property HorizontalAlignment() As VeltaNoTextObject.TextAlignments
        Get
            Return _HorizontalAlignment
        End Get
    End Property

    Private _Color As Color
    Public ReadOnly Property Color() As Color
        Get
            Return _Color
        End Get
    End Property

    Private _Bold As Boolean
    Public ReadOnly Property Bold() As Boolean
        Get
            Return _Bold
        End Get
    End Property

    Private _Italic As Boolean
    Public ReadOnly Property Italic() As Boolean
        Get
            Return _Italic
        End Get
    End Property

    Private _Underlined As Boolean
    Public ReadOnly Property Underlined() As Boolean
        Get
            Return _Underlined
        End Get
    End Property

    Private _Strikeout As Boolean
    Public ReadOnly Property Strikeout() As Boolean
        Get
            Return _Strikeout
        End Get
    End Property

    ''' <summary>
    ''' Nothing is written for this object when the base record fails, so a False result leaves only
    ''' whatever the base already wrote.
    ''' </summary>
    Public Overrides Function SaveToFile(ByRef CurrentTextStream As IO.StreamWriter) As Boolean
        If Not MyBase.SaveToFile(CurrentTextStream) Then Return False

        ' CR+LF is replaced first so that "A" & CrLf & "B" gives one marker
        ' ("A$CarriageReturn$B"), not two. The lone Lf and Cr passes then catch the remaining
        ' breaks.
        CurrentTextStream.WriteLine(Me.Value.Replace(ControlChars.NewLine, cstCarrageReturn).Replace(ControlChars.Lf, cstCarrageReturn).Replace(ControlChars.Cr, cstCarrageReturn))
        CurrentTextStream.WriteLine(Me.FontName.ToString)
        CurrentTextStream.WriteLine(Me.Size.ToString)
        CurrentTextStream.WriteLine(Me.Angle.ToString)
        ' The alignment is stored as its integer value, which LoadFromFile casts back to the enum.
        CurrentTextStream.WriteLine(CInt(Me.HorizontalAlignment).ToString)
        ' The colour is kept as one signed ARGB integer, which Color.FromArgb restores with its
        ' alpha.
        CurrentTextStream.WriteLine(Me.Color.ToArgb.ToString)
        ' Boolean.ToString writes "True" or "False", which CBool parses back.
        CurrentTextStream.WriteLine(Me.Bold.ToString)
        CurrentTextStream.WriteLine(Me.Italic.ToString)
        CurrentTextStream.WriteLine(Me.Underlined.ToString)
        CurrentTextStream.WriteLine(Me.Strikeout.ToString)

        Return True
    End Function

    ''' <summary>
    ''' Reads the ten lines in exactly the order SaveToFile wrote them. A missing or malformed line
    ''' makes a conversion throw rather than return False.
    ''' </summary>
    Public Overrides Function LoadFromFile(ByRef CurrentTextStream As IO.StreamReader) As Boolean
        If Not MyBase.LoadFromFile(CurrentTextStream) Then Return False

        _Value = CurrentTextStream.ReadLine
        _Value = _Value.Replace(cstCarrageReturn, ControlChars.NewLine)
        _FontName = CurrentTextStream.ReadLine
        _Size = CInt(CurrentTextStream.ReadLine)
        ' The angle was written in the saving machine's culture, so either decimal separator reads back.
        _Angle = CSng(VeltaNoProperty.GetRegionalisedDecimalValue(CurrentTextStream.ReadLine))
        ' No range check is made, so any integer read here becomes an alignment value.
        _HorizontalAlignment = CType(CInt(CurrentTextStream.ReadLine), VeltaNoTextObject.TextAlignments)
        _Color = Color.FromArgb(CInt(CurrentTextStream.ReadLine))
        _Bold = CBool(CurrentTextStream.ReadLine)
        _Italic = CBool(CurrentTextStream.ReadLine)
        _Underlined = CBool(CurrentTextStream.ReadLine)
        _Strikeout = CBool(CurrentTextStream.ReadLine)

        Return True
    End Function

End Class
