''' <summary>
''' Session child whose IsRootObjectParent is always True, built with fixed base constructor flags.
''' </summary>
Public Class VeltaNoSessionSavingFolder
    Inherits VeltaNoObject

    Public Sub New(Parent As VeltaNoSession)
        MyBase.New(Parent, True, False, False)
    End Sub
    Public Overrides ReadOnly Property IsRootObjectParent As Boolean
        Get
            Return True
        End Get
    End Property
End Class
