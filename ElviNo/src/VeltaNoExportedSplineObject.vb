''' <summary>
''' Spline record: the drawing-object fields, then closed flag, fill flag and fill colour as an
''' ARGB integer.
''' </summary>
Public Class VeltaNoExportedSplineObject
    Inherits VeltaNoExportedDrawingObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Points As List(Of System.Drawing.Point), ByVal LineColor As System.Drawing.Color,
                   ByVal LineWidth As Single, ByVal LineStyle As VeltaNoDrawingObject.LineStyles, ByVal Closed As Boolean, ByVal Fill As Boolean, ByVal FillColor As System.Drawing.Color)
        MyBase.New(Points, LineColor, LineWidth, LineStyle)
        _Closed = Closed
        _Fill = Fill
        _FillColor = FillColor
    End Sub

    Private _Closed As Boolean
    Public ReadOnly Property Closed As Boolean
        Get
            Return _Closed
        End Get
    End Property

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

    ''' <summary>
    ''' Closed, Fill and FillColor are written after the base fields, as the polyline writes them.
    ''' Files written before held Closed only: LoadFromFile reads the fill lines only when the next
    ''' line is a fill flag ("True"/"False"), not the type name that starts the next object.
    ''' </summary>
    Public Overrides Function SaveToFile(ByRef CurrentTextStream As System.IO.StreamWriter) As Boolean
        If Not MyBase.SaveToFile(CurrentTextStream) Then Return False
        CurrentTextStream.WriteLine(Closed.ToString())
        'Fill
        CurrentTextStream.WriteLine(_Fill.ToString())
        CurrentTextStream.WriteLine(_FillColor.ToArgb().ToString())
        Return True
    End Function

    Public Overrides Function LoadFromFile(ByRef CurrentTextStream As System.IO.StreamReader) As Boolean
        If Not MyBase.LoadFromFile(CurrentTextStream) Then Return False
        _Closed = CType(CurrentTextStream.ReadLine(), Boolean)
        Select Case CurrentTextStream.Peek()
            Case AscW("T"c), AscW("F"c)
                _Fill = CType(CurrentTextStream.ReadLine(), Boolean)
                _FillColor = Drawing.Color.FromArgb(CType(CurrentTextStream.ReadLine(), Integer))
        End Select
        Return True
    End Function

End Class
