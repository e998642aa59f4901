' Acts as a connection port that reports itself as a bridge port and, when its port group is a
' terminal junction, adds that junction's label to its own. Construction goes through the base
' connection port with the derived-class flag set to True, so this class raises the child-added
' event itself, unless a further derived class says it will. Its resets reach upward: a link reset
' also clears the bridged-with state of each terminal junction that is a composition parent. An
' undo reset clears the parent terminal strip's cached values before the base undo reset runs.
Imports RalraRia
Public Class VeltaNoBridgeConnectionPort
    Inherits VeltaNoConnectionPort

    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Sub New(ByVal Parent As VeltaNoObject,
            Optional ByVal ClassName As String = "Bridge Connection Port",
            Optional ByVal ReferenceConnectionPoint As VeltaNoConnectionPoint = Nothing,
            Optional ByVal IsSystem As Boolean = False,
            Optional ByVal [ReadOnly] As Boolean = False,
            Optional ByVal FromDerivedClass As Boolean = False)
        ' Passing True as the last argument stops the base constructor from raising the
        ' child-added event, so it is raised at most once, below, after this port is built.
        MyBase.New(Parent, ClassName, ReferenceConnectionPoint, IsSystem, [ReadOnly], True)

        ' When base construction fails, no child-added event is raised.
        If MyBase.CreationError Then Exit Sub

        'Raise Child Added event
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Dim ParentTerm As VeltaNoTerminalJunction = TryCast(AssociatedConnectionPortGroup, VeltaNoTerminalJunction)
            ' Example: an extended base label "P1" under a junction labelled "J3" gives "P1 -
            ' level J3". Any other kind of group falls through to the plain base label.
            If ParentTerm IsNot Nothing Then Return MyBase.DisplayedLabel(True) & " - level " & ParentTerm.DisplayedLabel()

            Return MyBase.DisplayedLabel()
        End Get
    End Property

    Public Overrides ReadOnly Property IsBridgeConnectionPort As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reset anything related to bridges after a change
    ''' </summary>
    ''' <param name="AlreadyResetObjects"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        ' When the base reset reports False, the parent junctions are left untouched and False is
        ' passed on.
        If Not MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) Then Return False

        'Also reset parent blank junctions
        For Each Link As VeltaNoCompositionLink In _Parents.List
            ' Only composition parents that are terminal junctions have their bridge data cleared;
            ' other parents are skipped.
            Dim ParentBlank As VeltaNoTerminalJunction = TryCast(Link.Parent, VeltaNoTerminalJunction)
            If ParentBlank IsNot Nothing Then
                ParentBlank.ResetBridgedWith()
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Override of the Reset after undo function.
    ''' Also reset cash values on parent terminal strip
    ''' </summary>
    ''' <param name="ResetObjectsSoFar"></param>
    ''' <remarks></remarks>
    Public Overrides Sub ResetAfterUndo(ByRef ResetObjectsSoFar As HashSet(Of String), Optional ByRef ProcessedObjects As VeltaNoDictionary = Nothing)
        'Reset parent terminal strip
        If ParentTerminalJunction IsNot Nothing AndAlso ParentTerminalJunction.ParentTerminalStrip IsNot Nothing Then
            Dim TS As VeltaNoTerminalStrip = ParentTerminalJunction.ParentTerminalStrip
            ' Passes False as the first argument, the flag that the ResetCashedValues overrides
            ' shown here call ResetChildrenCash.
            TS.ResetCashedValues(False)
        End If

        ' The strip is reset first, then the base undo reset runs.
        MyBase.ResetAfterUndo(ResetObjectsSoFar, ProcessedObjects)
    End Sub
End Class
