' Adds line colour, width and style to the base export record of points. Each override calls the
' base first, so these three lines come after the class name and points. They come before any
' fields that a derived class such as the arc or circle appends. A derived LoadFromFile must
' therefore read the base and line fields before its own.
Partial Public MustInherit Class VeltaNoExportedDrawingObject
    Inherits VeltaNoExportedObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Used for new objects; the blank-flag constructor leaves the three line fields at their
    ''' defaults until LoadFromFile fills them.
    ''' </summary>
    Public Sub New(ByVal Points As List(Of System.Drawing.Point), ByVal LineColor As System.Drawing.Color,
                   ByVal LineWidth As Single, ByVal LineStyle As VeltaNoDrawingObject.LineStyles)
        MyBase.New(Points)
        _LineColor = LineColor
        _LineWidth = LineWidth
        _LineStyle = LineStyle
    End Sub

    Private _LineColor As System.Drawing.Color
    Public ReadOnly Property LineColor As System.Drawing.Color
        Get
            Return _LineColor
        End Get
    End Property

    Private _LineWidth As Single
    Public ReadOnly Property LineWidth As Single
        Get
            Return _LineWidth
        End Get
    End Property

    Public ReadOnly Property LineStyle As VeltaNoDrawingObject.LineStyles
        Get
            Return _LineStyle
        End Get
    End Property

    ''' <summary>
    ''' The colour goes out as an ARGB integer, the width as a culture-formatted Single, and the
    ''' style as the enum's underlying integer.
    ''' </summary>
    Public Overrides Function SaveToFile(ByRef CurrentTextStream As System.IO.StreamWriter) As Boolean
        If Not MyBase.SaveToFile(CurrentTextStream) Then Return False
        'Color de linea
        CurrentTextStream.WriteLine(LineColor.ToArgb().ToString())
        'Ancho de linea
        CurrentTextStream.WriteLine(LineWidth.ToString())
        'Estilo de linea
        CurrentTextStream.WriteLine(CInt(LineStyle).ToString())
        Return True
    End Function

    Public Overrides Function LoadFromFile(ByRef CurrentTextStream As System.IO.StreamReader) As Boolean
        If Not MyBase.LoadFromFile(CurrentTextStream) Then Return False
        _LineColor = Drawing.Color.FromArgb(CType(CurrentTextStream.ReadLine(), Integer))
        ' Width is written in the saving machine's culture, so either decimal separator reads back.
        _LineWidth = CType(VeltaNoProperty.GetRegionalisedDecimalValue(CurrentTextStream.ReadLine()), Single)
        ' The style is read back as an integer and cast to LineStyles, so renumbering that enum's
        ' members would change what existing files mean.
        _LineStyle = CType(CType(CurrentTextStream.ReadLine(), Integer), VeltaNoDrawingObject.LineStyles)
        Return True
    End Function

End Class
