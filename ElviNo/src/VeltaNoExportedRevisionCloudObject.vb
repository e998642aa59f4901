''' <summary>
''' Represents a revision cloud for export. It adds no fields, so its record holds only the points
''' and line settings of VeltaNoExportedDrawingObject. Closed always reports True and is never
''' stored.
''' </summary>
Public Class VeltaNoExportedRevisionCloudObject
    Inherits VeltaNoExportedDrawingObject


    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)

    End Sub

    Public Sub New(ByVal Points As List(Of System.Drawing.Point), ByVal LineColor As System.Drawing.Color, ByVal LineWidth As Single, ByVal LineStyle As VeltaNoDrawingObject.LineStyles)
        MyBase.New(Points, LineColor, LineWidth, LineStyle)
    End Sub

    Public ReadOnly Property Closed As Boolean
        Get
            Return True
        End Get
    End Property

End Class
