Imports VeltaNoInterfaces

''' <summary>
''' A graphical block that represents a work object (a component, a junction, a PLC module...).
''' The block is linked FROM itself TO the work object under "Represents"; its connection point
''' groups and connection points map onto the work object's port groups and ports.
''' </summary>
Public Class VeltaNoWorkBlock
    Inherits VeltaNoGraphicalBlock

    ''' <summary>
    ''' How a block's item structure is applied to an existing work object whose structure differs:
    ''' Override replaces the work object's structure, Expand adds what is missing.
    ''' </summary>
    Public Enum OverrideItemStructureStatuses
        Undefined
        Override
        Expand
    End Enum

    ''' <summary>
    ''' Raised while a block is deleted to be replaced (explode, catalogue replace): the represented
    ''' work object and the connection point blocks are kept.
    ''' </summary>
    Public Shared DeleteForReplace As Boolean = False
    ''' <summary>
    ''' When True, connections cut by a deleted block are joined again across it.
    ''' </summary>
    Public Shared ReconnectConnectionsAfterBlockDeletion As Boolean = False

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "Work block", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal WorkFieldClassName As String = "", Optional ByVal ReferencePoint As Point = Nothing, Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing)
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, ReferencePoint)
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

End Class
