''' <summary>
''' Holds an arc for export as a center point, an integer radius and two single-precision angles on
''' top of the inherited line settings. SaveToFile and LoadFromFile each run the base first, so the
''' record holds the points and line fields, then radius, start angle and sweep angle, and both
''' methods must keep that order.
''' </summary>
Public Class VeltaNoExportedArcObject
    Inherits VeltaNoExportedDrawingObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Points As List(Of System.Drawing.Point), ByVal Radius As Integer, ByVal StartAngle As Single, ByVal SweepAngle As Single, ByVal LineColor As System.Drawing.Color,
                   ByVal LineWidth As Single, ByVal LineStyle As VeltaNoDrawingObject.LineStyles)
        MyBase.New(Points, LineColor, LineWidth, LineStyle)
        _Radius = Radius
        _StartAngle = StartAngle
        _SweepAngle = SweepAngle

    End Sub

    Private _StartAngle As Single
    Public ReadOnly Property StartAngle As Single
        Get
            Return _StartAngle
        End Get
    End Property

    Private _SweepAngle As Single
    Public ReadOnly Property SweepAngle As Single
        Get
            Return _SweepAngle
        End Get
    End Property

    'Center point
    Public ReadOnly Property Center As System.Drawing.Point
        Get
            ' An arc with no points, such as a blank-flag instance before LoadFromFile, reports
            ' the origin (0,0) instead of throwing.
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
    ''' Angles are written with Single.ToString in the current culture, so 12.5 may appear as
    ''' "12,5"; this is why LoadFromFile reads them through GetRegionalisedDecimalValue.
    ''' </summary>
    Public Overrides Function SaveToFile(ByRef CurrentTextStream As System.IO.StreamWriter) As Boolean
        If Not MyBase.SaveToFile(CurrentTextStream) Then Return False
        'Escribir Radio
        CurrentTextStream.WriteLine(_Radius.ToString())
        'Angulo inicial
        CurrentTextStream.WriteLine(_StartAngle.ToString())
        'Angulo del arco
        CurrentTextStream.WriteLine(_SweepAngle.ToString())
        Return True
    End Function

    Public Overrides Function LoadFromFile(ByRef CurrentTextStream As System.IO.StreamReader) As Boolean
        If Not MyBase.LoadFromFile(CurrentTextStream) Then Return False
        ' The radius was written as a plain integer, so it converts directly; the three reads
        ' follow the write order radius, start, sweep.
        _Radius = CType(CurrentTextStream.ReadLine(), Integer)
        _StartAngle = CType(VeltaNoProperty.GetRegionalisedDecimalValue(CurrentTextStream.ReadLine()), Single)
        _SweepAngle = CType(VeltaNoProperty.GetRegionalisedDecimalValue(CurrentTextStream.ReadLine()), Single)
        Return True
    End Function

End Class
