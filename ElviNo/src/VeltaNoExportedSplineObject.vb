''' <summary>
''' Spline record: the drawing-object fields followed by one line for the closed flag.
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
    ''' Only Closed is written after the base fields. LoadFromFile must read exactly one more line,
    ''' or the next object in the stream is misread.
    ''' </summary>
    Public Overrides Function SaveToFile(ByRef CurrentTextStream As System.IO.StreamWriter) As Boolean
        If Not MyBase.SaveToFile(CurrentTextStream) Then Return False
        CurrentTextStream.WriteLine(Closed.ToString())
        Return True
    End Function

    Public Overrides Function LoadFromFile(ByRef CurrentTextStream As System.IO.StreamReader) As Boolean
        If Not MyBase.LoadFromFile(CurrentTextStream) Then Return False
        _Closed = CType(CurrentTextStream.ReadLine(), Boolean)
        Return True
    End Function

End Class
