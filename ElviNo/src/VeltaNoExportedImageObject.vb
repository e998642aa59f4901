' Holds a placed image for export: its points, the displayed width and height, a rotation angle,
' the image file path and the pixel size of the image. The constructor opens the file once to
' measure it. After that the size travels with the record, so LoadFromFile restores it from the
' stream without opening the image file again. SaveToFile and LoadFromFile handle six lines after
' the base record, in matching order.
Imports System.Drawing
''' <summary>
''' Derives directly from VeltaNoExportedObject, so an image record has no line colour, width or
''' style.
''' </summary>
Public Class VeltaNoExportedImageObject
    Inherits VeltaNoExportedObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Points As List(Of System.Drawing.Point), ByVal DisplayedAreaWidth As Integer, ByVal DisplayedAreaHeight As Integer, ByVal Angle As Single, ByVal ImageFileName As String)
        MyBase.New(Points)
        _Angle = Angle
        _DisplayedAreaWidth = DisplayedAreaWidth
        _DisplayedAreaHeight = DisplayedAreaHeight
        _ImageFilePath = ImageFileName

        Dim img As Image = Nothing
        ' A missing path or a file that cannot be read as an image lands in the Catch and leaves
        ' OriginalImageSize at 0 by 0.
        Try
            img = Image.FromFile(ImageFilePath)
            'Escala Original de la imagen
            _OriginalImageSize = New Size(img.Width, img.Height)
        Catch ex As Exception
            'Escala por defecto
            _OriginalImageSize = New Size(0, 0)
        Finally
            ' Image.FromFile keeps the file locked until the image is disposed, so the Finally
            ' releases it whether the size was read or not.
            If img IsNot Nothing Then img.Dispose()
            img = Nothing
        End Try
    End Sub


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

    Private _ImageFilePath As String
    Public ReadOnly Property ImageFilePath As String
        Get
            Return _ImageFilePath
        End Get

    End Property

    Private _OriginalImageSize As Size
    Public ReadOnly Property OriginalImageSize As Size
        Get
            Return _OriginalImageSize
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
        'Ruta del fichero imagen
        CurrentTextStream.WriteLine(_ImageFilePath.ToString())
        ' Width and height go on separate lines as plain integers, width first.
        CurrentTextStream.WriteLine(_OriginalImageSize.Width)
        CurrentTextStream.WriteLine(_OriginalImageSize.Height)
        Return True
    End Function

    Public Overrides Function LoadFromFile(ByRef CurrentTextStream As System.IO.StreamReader) As Boolean
        If Not MyBase.LoadFromFile(CurrentTextStream) Then Return False
        _DisplayedAreaWidth = CType(CurrentTextStream.ReadLine(), Integer)
        _DisplayedAreaHeight = CType(CurrentTextStream.ReadLine(), Integer)
        ' The angle was written in the saving machine's culture, so the regionalised helper
        ' accepts either decimal separator.
        _Angle = CType(VeltaNoProperty.GetRegionalisedDecimalValue(CurrentTextStream.ReadLine()), Single)
        _ImageFilePath = CurrentTextStream.ReadLine()
        ' Visual Basic evaluates arguments left to right, so the first ReadLine yields the width
        ' and the second the height, matching the write order.
        _OriginalImageSize = New Size(CType(CurrentTextStream.ReadLine(), Integer), CType(CurrentTextStream.ReadLine(), Integer))
        Return True
    End Function

End Class
