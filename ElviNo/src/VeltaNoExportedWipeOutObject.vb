''' <summary>
''' Exported object that adds nothing to the points its base class stores.
''' </summary>
Public Class VeltaNoExportedWipeOutObject
    Inherits VeltaNoExportedObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Points As List(Of Point))
        MyBase.New(Points)
    End Sub


End Class
