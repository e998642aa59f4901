''' <summary>
''' Represents one layer of a layout block, always named "Layout layer" when created under a
''' VeltaNoLayoutBlock. It exposes the graphical objects lying on the layer: those linked to it by
''' "LaysOn" links in the TO direction that are also children graphical objects of the parent work
''' object. The result is built once and cached until ResetCashedValues clears it.
''' </summary>
Public Class VeltaNoLayoutBlockLayer
    Inherits VeltaNoWorkObject
    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    Sub New(ByVal ParentLayout As VeltaNoLayoutBlock)
        MyBase.New(ParentLayout, "Layout layer", Nothing, False, False, True, Nothing, False, Nothing)

        If CreationError = True Then Exit Sub
    End Sub
    Public ReadOnly Property AssociatedGraphicalObjects As VeltaNoDictionary
        Get
            If _CashedAssociatedGraphicalObjects Is Nothing Then
                Dim AllRelatedObjects As New VeltaNoDictionary

                For Each ParentRelatedToThis As VeltaNoObject In _
                    LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "LaysOn").List

                    AllRelatedObjects.Add(ParentRelatedToThis, "")
                Next

                _CashedAssociatedGraphicalObjects = New VeltaNoDictionary

                ' Walking the parent's children keeps the result limited to graphical objects that
                ' the parent work object actually owns, in the parent's order, even if links point
                ' elsewhere.
                For Each Gr As VeltaNoGraphicalObject In ParentWorkObject.ChildrenGraphicalObjects.List
                    If AllRelatedObjects.ContainsKey(Gr.ID) = True Then _CashedAssociatedGraphicalObjects.Add(Gr, "")
                Next
            End If
            Return _CashedAssociatedGraphicalObjects
        End Get
    End Property
    Private _CashedAssociatedGraphicalObjects As VeltaNoDictionary = Nothing
    ''' <summary>
    ''' Reset cashed values
    ''' </summary>
    ''' <param name="ResetChildrenCash">Indicates if the children cash should be reset</param>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, _
                                           Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        ' Clearing the cache makes the next read rebuild the list from current links and children.
        _CashedAssociatedGraphicalObjects = Nothing
        Return True
    End Function

End Class
