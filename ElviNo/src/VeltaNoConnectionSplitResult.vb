''' <summary>
''' Holds the connections produced by splitting a connection and moves their associated elements
''' between them. ProcessAssociatedElementsTransfer aligns each result connection with the block at
''' the split point. It then either spreads the associated elements between the results or clears
''' their equipotential. SpreadAssociatedElements acts only when there are exactly two results.
''' </summary>
Public Class VeltaNoConnectionSplitResult

    Public Sub New()

    End Sub

    Private _ResultList As New List(Of VeltaNoConnection)

    Public ReadOnly Property ResultList() As List(Of VeltaNoConnection)
        Get
            Return _ResultList
        End Get
    End Property

    Public ReadOnly Property AssociatedEquipotential() As VeltaNoEquipotential
        Get
            For Each Connection As VeltaNoConnection In _ResultList
                If Connection.AssociatedEquipotential IsNot Nothing Then Return Connection.AssociatedEquipotential
            Next
            Return Nothing
        End Get
    End Property

    Public Sub SpreadAssociatedElements()
        Dim SplitConnection1 As VeltaNoConnection
        Dim SplitConnection2 As VeltaNoConnection

        If _ResultList.Count <> 2 Then Exit Sub
        SplitConnection1 = _ResultList(0)
        SplitConnection2 = _ResultList(1)

        ' The first connection with an equipotential is the one passed to
        ' TransferAssociatedElements on the other. If both have one, only the first case runs; if
        ' neither has one, nothing happens.
        Select Case True
            Case SplitConnection1.AssociatedEquipotential IsNot Nothing
                SplitConnection2.TransferAssociatedElements(SplitConnection1)
            Case SplitConnection2.AssociatedEquipotential IsNot Nothing
                SplitConnection1.TransferAssociatedElements(SplitConnection2)
        End Select
    End Sub

    Public Sub ClearEquipotential()
        For Each Connection As VeltaNoConnection In ResultList
            Connection.AssociatedEquipotential = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Needs at least two results and a graphical block as the initiating point's top-most carrier;
    ''' otherwise nothing happens.
    ''' </summary>
    Public Sub ProcessAssociatedElementsTransfer(ByVal ConnectionPointInitiatingSplit As VeltaNoConnectionPoint)
        Dim AlignedConnectionPoint As VeltaNoConnectionPoint
        Dim CurrentWorkBlock As VeltaNoGraphicalBlock

        If ResultList.Count < 2 Then Exit Sub

        CurrentWorkBlock = TryCast(ConnectionPointInitiatingSplit.TopMostConnectionPointCarrier, VeltaNoGraphicalBlock)
        If CurrentWorkBlock Is Nothing Then Exit Sub

        For Each Connection As VeltaNoConnection In ResultList
            Dim AlignedConnectionPort As VeltaNoConnectionPoint = Nothing
            ' AlignedConnectionPort is used right after, so the call is relied on to fill it
            ' whenever it returns a point.
            AlignedConnectionPoint = CurrentWorkBlock.GetAlignedConnectionPoint(ConnectionPointInitiatingSplit.TopLevelParentGraphicalObject, Connection, ConnectionPointInitiatingSplit, AlignedConnectionPort)
            If AlignedConnectionPoint IsNot Nothing Then
                AlignedConnectionPort.MoveToPosition(ConnectionPointInitiatingSplit.TopLevelParentGraphicalObject, CType(AlignedConnectionPoint, VeltaNoConstructionPoint)(ConnectionPointInitiatingSplit.TopLevelParentGraphicalObject, False, True, 0))
                ' With a port group, a flow-through group spreads elements and stops the loop,
                ' while a non-flow-through one moves on to the next connection. Without a
                ' represented port or group, the equipotential is cleared for all results and the
                ' loop stops.
                If ConnectionPointInitiatingSplit.RepresentedConnectionPort IsNot Nothing AndAlso ConnectionPointInitiatingSplit.RepresentedConnectionPort.AssociatedConnectionPortGroup IsNot Nothing Then
                    If ConnectionPointInitiatingSplit.RepresentedConnectionPort.AssociatedConnectionPortGroup.FlowThrough Then
                        SpreadAssociatedElements()
                        Exit For
                    End If
                Else
                    ClearEquipotential()
                    Exit For
                End If
            Else
                SpreadAssociatedElements()
            End If
        Next
    End Sub

End Class
