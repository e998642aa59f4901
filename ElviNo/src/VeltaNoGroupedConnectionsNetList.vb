''' <summary>
''' Holds the existing nets of one group of connected wires and reduces them to a single net.
''' </summary>
Public Class VeltaNoGroupedConnectionsNetList


    Public Sub New()

    End Sub


    Private _InnerList As New List(Of VeltaNoEquipotential)
    Public ReadOnly Property InnerList() As List(Of VeltaNoEquipotential)
        Get
            Return _InnerList
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no net in the list has a frozen work ID.
    ''' </summary>
    Private Function GetFirstFrozenNet() As VeltaNoEquipotential
        Dim ResultingNet As VeltaNoEquipotential = Nothing

        For Each Current As VeltaNoEquipotential In InnerList
            If Current.WorkIDFrozen Then
                ResultingNet = Current
                Exit For
            End If
        Next

        Return ResultingNet
    End Function


    ''' <summary>
    ''' Keeps at most one net. With no connections it returns Nothing. With no existing nets it
    ''' creates one from a connection's net class. Otherwise it takes the first frozen net, or else
    ''' the first net in the list. Every listed net other than the result is then deleted, including
    ''' all of them when Nothing is returned. InnerList itself is not cleared.
    ''' </summary>
    Public Function GetSinglePertinentNet(ByVal ParentWorkObject As VeltaNoWorkObject, ByVal GroupedConnections As List(Of VeltaNoConnection)) As VeltaNoEquipotential
        Dim ResultingNet As VeltaNoEquipotential = Nothing

        If GroupedConnections.Count = 0 Then
            'No Connections, we destroy all child objects and return nothig

            ResultingNet = Nothing

        ElseIf InnerList.Count = 0 Then
            'There are connections but no Equipotential yet.
            'We create a new by default
            Dim RefExcludedFromNetList As Boolean = True 'Internal net, not exported.

            'We create the Equipotential by default, even if blank
            Dim RefNetClass As VeltaNoClass = GetFirstReferencedNetClass(GroupedConnections)

            ' When no connection carries a net class, no net is created and Nothing is returned.
            If RefNetClass IsNot Nothing Then
                'Common net class found: We create the equipotential
                ResultingNet = VeltaNoEquipotential.CreateNewEquipotential(ParentWorkObject, _
                GroupedConnections, RefNetClass.Name, False, False, Nothing, RefExcludedFromNetList)

                'We blank the BaseWorkID automatic flag.
                If ResultingNet IsNot Nothing AndAlso ResultingNet.WorkIDProperty IsNot Nothing Then
                    ResultingNet.WorkIDProperty.SetValue(ResultingNet, "", False, True)
                End If
            End If

        Else
            'We have to keep only one Equipotential. So we'll have to give priority among the existing objects
            'We look for frozen ones
            Dim RefFrozenEquipotential As VeltaNoEquipotential = GetFirstFrozenNet()

            If RefFrozenEquipotential IsNot Nothing Then
                'There was at least one frozen net. We return that one
                ResultingNet = RefFrozenEquipotential

            Else
                'There was no frozen Net. We'll return the first in the list.
                ResultingNet = InnerList(0)

            End If

        End If

        ' When ResultingNet is Nothing, this loop deletes every net in the list.
        For Each CurrentNet As VeltaNoEquipotential In InnerList
            If CurrentNet IsNot ResultingNet Then
                'We will destroy unused nets 
                CType(CurrentNet, VeltaNoWorkObject).DeleteObject(False, False, False, False)
            End If
        Next

        Return ResultingNet
    End Function

    ''' <summary>
    ''' Returns the class of the first priority connection that has a class. Failing that, it
    ''' returns the class of the first connection with a class, or Nothing if none has one. Priority
    ''' connections without a class are ignored.
    ''' </summary>
    Private Function GetFirstReferencedNetClass(ByVal GroupedConnections As List(Of VeltaNoConnection)) As VeltaNoClass
        Dim ResultingNetClass As VeltaNoClass = Nothing

        Dim PriorityConnection As VeltaNoConnection = Nothing

        For Each Current As VeltaNoConnection In GroupedConnections
            If Current.EquipotentialClass IsNot Nothing Then
                'We take any connection with a net class as a Reference
                If PriorityConnection Is Nothing Then PriorityConnection = Current

                'But we give priority to a priority connection
                If PriorityConnection IsNot Nothing AndAlso Current.PriorityConnection Then
                    PriorityConnection = Current
                    Exit For
                End If
            End If
        Next

        If PriorityConnection IsNot Nothing Then ResultingNetClass = PriorityConnection.EquipotentialClass

        Return ResultingNetClass
    End Function


End Class
