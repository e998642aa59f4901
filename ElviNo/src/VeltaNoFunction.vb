' Acts as a work object whose only added behaviour is a cached Name, read through its class's
' "Name" property definition. Construction goes through the base work object with no reference
' block and the derived-class flag True. It then raises the child-added event on the parent,
' unless a derived class will raise it. The cached name is dropped by ResetCashedValues, and by
' UpdateCashedProperty when the changed definition is the one the name was read from.
Imports RalraRia

''' <summary>
''' Function; defined folder hierarchy
''' </summary>
''' <remarks></remarks>
Public Class VeltaNoFunction
    Inherits VeltaNoWorkObject

    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Create a new function
    ''' </summary>
    ''' <param name="ParentWorkObject"></param>
    ''' <param name="ClassName"></param>
    ''' <param name="IsSystem"></param>
    ''' <param name="ReadOnly"></param>
    ''' <remarks></remarks>
    Sub New(ByVal ParentWorkObject As VeltaNoWorkObject,
            Optional ByVal ClassName As String = "Function",
            Optional ByVal IsSystem As Boolean = False,
            Optional ByVal [ReadOnly] As Boolean = False,
            Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(ParentWorkObject, ClassName, Nothing, IsSystem, [ReadOnly], True)

        If MyBase.CreationError Then Exit Sub

        'Raise child added event
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' Returns the object name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _CashedName As String = Nothing
    Private _CashedNamePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Public Property Name() As String
        Get
            ' Nothing marks an empty cache, so a stored value of Nothing means the lookup runs
            ' again on the next read.
            If _CashedName Is Nothing Then
                ' The definition is kept so UpdateCashedProperty can tell when a change concerns
                ' the name.
                _CashedNamePropertyDefinition = [Class]("Name")
                _CashedName = _CashedNamePropertyDefinition.GetValue(Me)
            End If
            Return _CashedName
        End Get
        Set(ByVal value As String)
            [Class]("Name").SetValue(Me, value)
        End Set
    End Property

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        ' When the base reset reports False, the cached name is kept and False is passed on.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedName = Nothing
        Return True
    End Function

    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        ' The check is by reference against the definition saved on the last read, so a change to
        ' any other property leaves the cached name in place.
        If ReferencePropertyDefinition Is _CashedNamePropertyDefinition Then _CashedName = Nothing
    End Sub

End Class
