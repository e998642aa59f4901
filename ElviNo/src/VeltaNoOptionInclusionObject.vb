''' <summary>
''' An option activation object for inclusions. Both constructors only forward to the base, and
''' FromDerivedClass is not passed on.
''' </summary>
Public Class VeltaNoOptionInclusionObject
    Inherits VeltaNoOptionActivationObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent)
    End Sub
End Class
