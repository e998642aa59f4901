' A multicore cable junction that trims its OPR links. After a paste it drops links to OPRs that
' were not pasted with it, and after each new link it drops links to every other OPR. Both
' overrides let the base class act first. They then gather the OPRs to detach in a separate
' dictionary before unlinking, so LinkedOPRs is not changed while it is being enumerated.
Imports System.Drawing

Public Class VeltaNoMultiCoreCableJunction
    Inherits VeltaNoOPR


    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        Call MyBase.New(BlankCreationFlag)
    End Sub


    Public Sub New(ByVal Parent As VeltaNoObject, _
                   ByVal SubObjects As List(Of VeltaNoGraphicalObject), _
                   ByVal ContextGraphicalElement As VeltaNoGraphicalElement, _
                   Optional ByVal GraphicalBlockClassName As String = "Multicore cable junction", _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False, _
                   Optional ByVal ReferencePoint As Point = Nothing)

        ' The base is always passed True for its own flag, so the child-added event is raised only
        ' here, and only when no subclass constructor is running.
        Call MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, ReferencePoint)

        If FromDerivedClass = False Then
            Call Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub


    Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)

        'Detach all links with all OPRs that have not been pasted
        Dim ToDetachOPRs As New VeltaNoDictionary
        ' Links to OPRs that are part of the same paste are kept, so a junction pasted together
        ' with its OPRs stays linked to those objects.
        For Each LinkedOPR As VeltaNoOPR In LinkedOPRs.List
            If PastedObjects.Contains(LinkedOPR) = False Then
                Call ToDetachOPRs.Add(LinkedOPR)
            End If
        Next

        For Each ToDetachOPR As VeltaNoOPR In ToDetachOPRs.List
            Call UnlinkFromOPRs(ToDetachOPRs)
        Next
    End Sub


    Public Overrides Function LinkWith(ByVal DestinationObject As VeltaNoObject, Optional ByVal CardinalityRuleName As String = "", Optional ByVal ContextualLink As VeltaNoRelationalLink = Nothing, Optional ByVal ApplyCardinalityRules As Boolean = True) As VeltaNoRelationalLink

        ' The base link is made first, and then every other linked OPR is collected for removal.
        ' Example: with A and B linked, LinkWith(B) passes only A to UnlinkFromOPRs.
        Dim ResultLink As VeltaNoRelationalLink = MyBase.LinkWith(DestinationObject, CardinalityRuleName, ContextualLink, ApplyCardinalityRules)

        'Detach all links with OPRs other than the destination object
        Dim ToDetachOPRs As New VeltaNoDictionary
        For Each LinkedOPR As VeltaNoOPR In LinkedOPRs.List
            If LinkedOPR IsNot DestinationObject Then
                Call ToDetachOPRs.Add(LinkedOPR)
            End If
        Next

        ' The guard skips the unlink call when the destination was the only linked OPR or when
        ' none were linked.
        If ToDetachOPRs.Count > 0 Then
            Call UnlinkFromOPRs(ToDetachOPRs)
        End If


        Return ResultLink

    End Function


End Class
