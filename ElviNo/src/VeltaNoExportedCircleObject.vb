''' <summary>
''' Holds a circle for export as a center point, an integer radius and an optional fill, on top of
''' the inherited line settings. After the base fields its record has three lines: radius, fill flag
''' and fill colour. LoadFromFile reads them back in that same order.
''' </summary>
Public Class VeltaNoExportedCircleObject
    Inherits VeltaNoExportedDrawingObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Points As List(Of System.Drawing.Point), ByVal Radius As Integer, ByVal LineColor As System.Drawing.Color,
                   ByVal LineWidth As Single, ByVal LineStyle As VeltaNoDrawingObject.LineStyles, ByVal Fill As Boolean, ByVal FillColor As System.Drawing.Color)
        MyBase.New(Points, LineColor, LineWidth, LineStyle)
        _Radius = Radius
        _Fill = Fill
        _FillColor = FillColor
    End Sub

    ''' <summary>
    ''' Defaults to False, so a blank-flag instance stays unfilled until LoadFromFile reads the
    ''' flag.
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

    'Punto central
    Public ReadOnly Property Center As System.Drawing.Point
        Get
            ' Without points the center falls back to (0,0).
            If Points.Count = 0 Then Return New Drawing.Point
            Return Points(0)
        End Get
    End Property

    Private _Radius As Integer
    Public ReadOnly Property Radius As Integer
        Get
            Return _Radius
        End Get
    End Property

    ''' <summary>
    ''' Boolean.ToString writes "True" or "False", which the CType to Boolean in LoadFromFile parses
    ''' back.
    ''' </summary>
    Public Overrides Function SaveToFile(ByRef CurrentTextStream As System.IO.StreamWriter) As Boolean
        If Not MyBase.SaveToFile(CurrentTextStream) Then Return False
        'Escribir Radio
        CurrentTextStream.WriteLine(_Radius.ToString())
        'Fill
        CurrentTextStream.WriteLine(_Fill.ToString())
        ' The colour is stored as one signed ARGB integer, so opaque red is written as -65536, and
        ' Color.FromArgb rebuilds it on load.
        CurrentTextStream.WriteLine(_FillColor.ToArgb().ToString())
        Return True
    End Function

    Public Overrides Function LoadFromFile(ByRef CurrentTextStream As System.IO.StreamReader) As Boolean
        If Not MyBase.LoadFromFile(CurrentTextStream) Then Return False
        _Radius = CType(CurrentTextStream.ReadLine(), Integer)
        _Fill = CType(CurrentTextStream.ReadLine(), Boolean)
        _FillColor = Drawing.Color.FromArgb(CType(CurrentTextStream.ReadLine(), Integer))
        Return True
    End Function

End Class
