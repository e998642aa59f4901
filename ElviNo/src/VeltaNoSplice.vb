' Builds a splice work object with one connection port group and two ports assigned to it, and
' keeps a cached relative position on its branch. The position uses a cached property definition
' as the validity mark for the cached Single. The setter, UpdateCashedProperty and
' ResetCashedValues clear that definition to force a reread. IsPartOfHarness walks outward through
' the splice's connections, recursing into neighbouring splices, to decide whether everything it
' reaches lies in a given set of harness elements.
Imports System.Drawing
Imports System.Windows.Forms

Public Class VeltaNoSplice
    Inherits VeltaNoWorkObject

    Private _CashedRelativePositionOnBranchPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedRelativePositionOnBranch As Single
#Region "New and Delete"
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject,
                   Optional ByVal ClassName As String = "Splice",
                   Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing,
                   Optional ByVal IsSystem As Boolean = False,
                   Optional ByVal [ReadOnly] As Boolean = False,
                   Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], True)

        If Me.CreationError Then
            Exit Sub
        End If

        ' The ports are built before the parent is notified of the new child.
        Me.InitialiseNewSplice()

        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    ''' <summary>
    ''' Both ports share one group; any exception while creating them sets the creation error
    ''' instead of propagating.
    ''' </summary>
    Private Sub InitialiseNewSplice()
        Try
            Dim TempConnectionPortGroup As New VeltaNoConnectionPortGroup(Me)

            Dim TempConnectionPort1 As New VeltaNoConnectionPort(Me)

            TempConnectionPort1.AssociatedConnectionPortGroup = TempConnectionPortGroup

            Dim TempConnectionPort2 As New VeltaNoConnectionPort(Me)

            TempConnectionPort2.AssociatedConnectionPortGroup = TempConnectionPortGroup

        Catch ex As Exception
            _CreationError = True
            Exit Sub
        End Try
    End Sub
#End Region
    Public Property RelativePositionOnBranch As Single
        Get
            ' With no class or no such definition it returns 0 without caching, so the lookup is
            ' repeated on every read; otherwise the stored value is converted to Single once and
            ' kept.
            If _CashedRelativePositionOnBranchPropertyDefinition Is Nothing Then 'We look for the cashedpropertydefinition.
                If Me.Class Is Nothing Then
                    Return 0
                Else
                    _CashedRelativePositionOnBranchPropertyDefinition = Me.Class("Relative position on branch")
                    If _CashedRelativePositionOnBranchPropertyDefinition Is Nothing Then
                        Return 0
                    End If
                    _CashedRelativePositionOnBranch = _CashedRelativePositionOnBranchPropertyDefinition.GetValue(Me)
                End If
            End If
            Return _CashedRelativePositionOnBranch
        End Get
        Set(value As Single)
            ' Reading the current value here can itself fill the cache before the comparison; an
            ' equal value writes nothing.
            If Me.RelativePositionOnBranch = value Then
                'We exit because the new value is the same as the old one.
                Exit Property
            End If
            If Me.Class Is Nothing Then
                Exit Property
            End If
            _CashedRelativePositionOnBranchPropertyDefinition = Me.Class("Relative position on branch")
            If _CashedRelativePositionOnBranchPropertyDefinition Is Nothing Then
                Exit Property
            End If
            'we set the value.
            _CashedRelativePositionOnBranchPropertyDefinition.SetValue(Me, value.ToString)
            ' Cleared after the write so the next Get reads the stored value back rather than the
            ' old Single.
            _CashedRelativePositionOnBranchPropertyDefinition = Nothing
        End Set
    End Property
    Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        ' Only a change to the definition currently cached invalidates it; updates to other
        ' definitions leave this cache alone.
        If ReferencePropertyDefinition Is Me._CashedRelativePositionOnBranchPropertyDefinition Then
            Me._CashedRelativePositionOnBranchPropertyDefinition = Nothing
        End If
    End Sub
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean,
                                           Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        ' If the base reset returns False, this cache is kept and Exit Function returns the
        ' default False.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then
            Exit Function
        End If
        _CashedRelativePositionOnBranchPropertyDefinition = Nothing
        Return True
    End Function
    ''' <summary>
    ''' True when the splice is already in the set, or when every connected item leads into it. A
    ''' plain connection's top-most component must be in the set, a neighbouring splice must pass
    ''' this same test, and any item without a top-most component gives False. For example, splice A
    ''' linked to connector C (in the set) and to splice B, which links only to C and A, returns
    ''' True.
    ''' </summary>
    Public Function IsPartOfHarness(HarnessConnectedElements As VeltaNoDictionary) As Boolean
        If HarnessConnectedElements Is Nothing Then Return False
        If HarnessConnectedElements.ContainsKey(Me.ID) Then Return True
        For Each CP As VeltaNoConnectionPort In Me.ConnectionPorts.List
            For Each ConnectedItem As VeltaNoConnectionPort In CP.ConnectedThroughConnections().List
                If ConnectedItem.TopMostComponent Is Nothing Then Return False
                If ConnectedItem.ParentSplice IsNot Nothing Then
                    ' This splice is added before recursing, so the neighbour's check, on reaching
                    ' back here, meets it through the ContainsKey test above and ends that branch.
                    Dim NewDictionary As New VeltaNoDictionary(HarnessConnectedElements)
                    NewDictionary.Add(Me, "")
                    If ConnectedItem.ParentSplice.IsPartOfHarness(NewDictionary) = False Then
                        Return False
                    End If
                Else
                    If HarnessConnectedElements.ContainsKey(ConnectedItem.TopMostComponent.ID) = False Then Return False
                End If
            Next
        Next
        Return True
    End Function
End Class
