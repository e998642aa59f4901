Option Explicit On
Option Strict On

Partial Public Class VeltaNoGraphicalGrouping
    Inherits VeltaNoGraphicalObject

    'Must allow to link a function calling objects to a System:
    Friend _SystemOwner As VeltaNoSystem
    ''' <summary>
    ''' Set by SaveToFile and LoadFromStream; ProcessReferencesAfterLoad resolves and clears it.
    ''' </summary>
    Private _SystemOwnerID As String = ""


End Class
