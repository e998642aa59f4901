''' <summary>
''' Holds an ellipse for export as points plus the width and height of its displayed area, a
''' rotation angle and an optional fill, on top of the inherited line settings. SaveToFile writes
''' width, height, angle, fill flag and fill colour after the base record. LoadFromFile reads those
''' five lines in the same order, so a new field must go into both methods at the same position.
''' </summary>
Public Class VeltaNoExportedEllipsisObject
    Inherits VeltaNoExportedDrawingObject


    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Points As List(Of System.Drawing.Point), ByVal DisplayedAreaWidth As Integer, ByVal DisplayedAreaHeight As Integer, ByVal Angle As Single, ByVal LineColor As System.Drawing.Color,
                   ByVal LineWidth As Single, ByVal LineStyle As VeltaNoDrawingObject.LineStyles, ByVal Fill As Boolean, ByVal FillColor As System.Drawing.Color)
        MyBase.New(Points, LineColor, LineWidth, LineStyle)
        _Angle = Angle
        _Fill = Fill
        _FillColor = FillColor
        _DisplayedAreaWidth = DisplayedAreaWidth
        _DisplayedAreaHeight = DisplayedAreaHeight
    End Sub

    ''' <summary>
    ''' Defaults to False, so a blank-flag instance is unfilled until LoadFromFile reads the flag.
    ''' </summary>
    Private _Fill As Boolean = False
    Public ReadOnly Property Filled As Boolean
        Get
            Return _Fill
        End Get
    End Property

    Private _FillColor As System.Drawing.Color
    Public ReadOnly Property FillColor As System.Drawing.Color
        Get
            Return _FillColor
        End Get
    End Property

    Private _Angle As Single
    Public ReadOnly Property Angle As Single
        Get
            Return _Angle
        End Get
    End Property

    Private _DisplayedAreaWidth As Integer
    Public ReadOnly Property DisplayedAreaWidth As Integer
        Get
            Return _DisplayedAreaWidth
        End Get
    End Property

    Private _DisplayedAreaHeight As Integer
    Public ReadOnly Property DisplayedAreaHeight As Integer
        Get
            Return _DisplayedAreaHeight
        End Get
    End Property

    Public Overrides Function SaveToFile(ByRef CurrentTextStream As System.IO.StreamWriter) As Boolean
        If Not MyBase.SaveToFile(CurrentTextStream) Then Return False

        'Ancho visible
        CurrentTextStream.WriteLine(_DisplayedAreaWidth.ToString())
        'Alto visible
        CurrentTextStream.WriteLine(_DisplayedAreaHeight.ToString())
        'Angulo de rotacion
        CurrentTextStream.WriteLine(_Angle.ToString())

        ' The fill flag and colour close the record, written as "True" or "False" and as a signed
        ' ARGB integer, the same two lines that end the circle record.
        CurrentTextStream.WriteLine(_Fill.ToString())
        CurrentTextStream.WriteLine(_FillColor.ToArgb().ToString())
        Return True
    End Function

    Public Overrides Function LoadFromFile(ByRef CurrentTextStream As System.IO.StreamReader) As Boolean
        If Not MyBase.LoadFromFile(CurrentTextStream) Then Return False
        ' Width and height were written with Integer.ToString and parse straight back; only the
        ' Single angle needs the culture-aware helper.
        _DisplayedAreaWidth = CType(CurrentTextStream.ReadLine(), Integer)
        _DisplayedAreaHeight = CType(CurrentTextStream.ReadLine(), Integer)
        ' The angle was written in the saving machine's culture, so either decimal separator reads back.
        _Angle = CType(VeltaNoProperty.GetRegionalisedDecimalValue(CurrentTextStream.ReadLine()), Single)
        _Fill = CType(CurrentTextStream.ReadLine(), Boolean)
        ' Color.FromArgb turns the stored signed integer back into the colour, alpha included.
        _FillColor = Drawing.Color.FromArgb(CType(CurrentTextStream.ReadLine(), Integer))
        Return True
    End Function


End Class
