''' <summary>
''' Groups terminal junctions held in the inherited List and derives data about them: the ports they
''' bridge, the ports reachable for connection, the first equipotential among them, and which of
''' them sit at a given level on their terminals. Items are cast to VeltaNoTerminalJunction
''' throughout, so List is expected to hold only junctions. BridgedConnectionPorts,
''' PotentialPortsToConnect and CommonNet are cached on first read. GetPotentialPortsToConnect fills
''' the per-junction map behind PotentalPortsOnJunctions as a side effect.
''' </summary>
Public Class VeltaNoBridgeFamily
    Inherits VeltaNoDictionary

    Public Sub New()

    End Sub

    Private _CashedBridgedConnectionPorts As VeltaNoDictionary = Nothing
    Private _PotentialPortsToConnect As VeltaNoDictionary = Nothing

    Public ReadOnly Property LowerLevelImplied() As Integer
        Get
            Dim MaxLevel As Integer

            Try
                ' Gives the largest position any junction holds in List, so three junctions return
                ' 2; an empty list or any exception returns 0.
                For Each CurrentJunction As VeltaNoTerminalJunction In List
                    Dim CurrentLevel As Integer = List.IndexOf(CurrentJunction)
                    If MaxLevel < CurrentLevel Then MaxLevel = CurrentLevel
                Next
                Return MaxLevel
            Catch ex As Exception
                Return 0
            End Try


        End Get
    End Property

    Public ReadOnly Property BridgedConnectionPorts() As VeltaNoDictionary
        Get
            Dim CurrentJunction As VeltaNoTerminalJunction

            ' Built once on first read: both ports of each junction are added, so three junctions
            ' give six entries.
            If _CashedBridgedConnectionPorts Is Nothing Then
                _CashedBridgedConnectionPorts = New VeltaNoDictionary
                For Each CurrentBaseObject As VeltaNoBaseObject In List
                    CurrentJunction = CType(CurrentBaseObject, VeltaNoTerminalJunction)
                    _CashedBridgedConnectionPorts.Add(CurrentJunction.ConnectionPort1, "")
                    _CashedBridgedConnectionPorts.Add(CurrentJunction.ConnectionPort2, "")
                Next
            End If
            Return _CashedBridgedConnectionPorts
        End Get
    End Property

    Public ReadOnly Property PotentialPortsToConnect() As VeltaNoDictionary
        Get
            If _PotentialPortsToConnect Is Nothing Then
                _PotentialPortsToConnect = GetPotentialPortsToConnect()
            End If
            Return _PotentialPortsToConnect
        End Get
    End Property


    Private _PotentalPortsOnJunctions As Dictionary(Of VeltaNoTerminalJunction, VeltaNoDictionary)
    Public ReadOnly Property PotentalPortsOnJunctions() As Dictionary(Of VeltaNoTerminalJunction, VeltaNoDictionary)
        Get
            ' The per-junction map is only built inside GetPotentialPortsToConnect, so the cached
            ' union is dropped and the property re-read to make that method run; Dummy only holds
            ' that read.
            If _PotentalPortsOnJunctions Is Nothing Then
                _PotentialPortsToConnect = Nothing
                Dim Dummy As VeltaNoDictionary = PotentialPortsToConnect
            End If
            Return _PotentalPortsOnJunctions
        End Get
    End Property

    Private _CashedCommonNet As VeltaNoEquipotential = Nothing
    Public ReadOnly Property CommonNet() As VeltaNoEquipotential
        Get
            ' Takes the first junction in list order whose GetEquipotential is not Nothing; if
            ' none has one, the field stays Nothing and the scan repeats on the next read.
            If _CashedCommonNet Is Nothing Then
                For Each BaseObject As VeltaNoBaseObject In List
                    Dim CurrentJunction As VeltaNoTerminalJunction = CType(BaseObject, VeltaNoTerminalJunction)
                    _CashedCommonNet = CurrentJunction.GetEquipotential
                    If _CashedCommonNet IsNot Nothing Then Exit For
                Next
            End If
            Return _CashedCommonNet
        End Get
    End Property

    ''' <summary>
    ''' Walks the parent strip of the first junction in strip order and keeps this family's members
    ''' whose position in their parent terminal's Junctions list equals CurrentLevel, so level 0
    ''' keeps members that are first on their terminal. Members are matched by ID; an empty family,
    ''' a first item that is not a junction, or any exception gives an empty dictionary.
    ''' </summary>
    Public Function GetBridgedJunctionsForLevel(ByVal CurrentLevel As Integer) As VeltaNoDictionary
        GetBridgedJunctionsForLevel = New VeltaNoDictionary

        If Me.Count = 0 Then Exit Function
        Try
            Dim CurrentJunction As VeltaNoTerminalJunction = TryCast(Me.List.Item(0), VeltaNoTerminalJunction)
            If CurrentJunction Is Nothing Then Exit Function
            Dim CurrentTerminalStrip As VeltaNoTerminalStrip = CurrentJunction.ParentTerminalStrip
            For Each BaseObject As VeltaNoBaseObject In CurrentTerminalStrip.AllSubJunctions.List
                CurrentJunction = CType(BaseObject, VeltaNoTerminalJunction)
                If Me.ContainsKey(CurrentJunction.ID) Then
                    If CurrentJunction.ParentTerminal IsNot Nothing AndAlso CurrentJunction.ParentTerminal.Junctions.List.IndexOf(CurrentJunction) = CurrentLevel Then
                        GetBridgedJunctionsForLevel.Add(CurrentJunction, "")
                    End If
                End If
            Next
        Catch ex As Exception
            GetBridgedJunctionsForLevel = New VeltaNoDictionary
        End Try

    End Function

    ''' <summary>
    ''' Returns the first junction whose port 1 links to a point with at least one connected
    ''' connection; port 2 is not checked, and no match or an exception gives Nothing.
    ''' </summary>
    Public Function GetFirstConnectedJunction() As VeltaNoTerminalJunction
        Try
            For Each CurrentBaseObject As VeltaNoBaseObject In List
                Dim CurrentJunction As VeltaNoTerminalJunction = CType(CurrentBaseObject, VeltaNoTerminalJunction)

                If CurrentJunction.ConnectionPort1.LinkedConnectionPoint IsNot Nothing AndAlso CurrentJunction.ConnectionPort1.LinkedConnectionPoint.GetConnectedConnections(False).Count > 0 Then
                    Return CurrentJunction
                End If
            Next
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unions the work-object ports found from the linked points of each junction's two ports,
    ''' passing Me as the last argument, and stores each junction's own set in
    ''' _PotentalPortsOnJunctions.
    ''' </summary>
    Public Function GetPotentialPortsToConnect() As VeltaNoDictionary
        GetPotentialPortsToConnect = New VeltaNoDictionary

        If _PotentalPortsOnJunctions Is Nothing Then _PotentalPortsOnJunctions = New Dictionary(Of VeltaNoTerminalJunction, VeltaNoDictionary)

        For Each CurrentBaseObject As VeltaNoBaseObject In List
            Dim CurrentJunction As VeltaNoTerminalJunction = CType(CurrentBaseObject, VeltaNoTerminalJunction)
            ' A junction whose port 1 has no linked point adds nothing and gets no map entry.
            If CurrentJunction.ConnectionPort1.LinkedConnectionPoint IsNot Nothing Then
                Dim PotentialPorts As VeltaNoDictionary = Nothing
                PotentialPorts = CurrentJunction.ConnectionPort1.LinkedConnectionPoint.GetDirectlyConnectedWorkObjectPorts(CurrentJunction.ConnectionPort1,
                                                                                                                          PotentialPorts,
                                                                                                                          Nothing,
                                                                                                                          Nothing,
                                                                                                                          Me)
                ' This call receives the set from the previous one, so PotentialPorts accumulates
                ' the results of both calls.
                PotentialPorts = CurrentJunction.ConnectionPort2.LinkedConnectionPoint.GetDirectlyConnectedWorkObjectPorts(CurrentJunction.ConnectionPort1,
                                                                                                                          PotentialPorts,
                                                                                                                          Nothing,
                                                                                                                          Nothing,
                                                                                                                          Me)
                ' An existing entry is kept, so after a rebuild each junction keeps the set from
                ' its first build.
                If Not _PotentalPortsOnJunctions.ContainsKey(CurrentJunction) Then
                    _PotentalPortsOnJunctions.Add(CurrentJunction, PotentialPorts)
                End If
                For Each BaseObject As VeltaNoBaseObject In PotentialPorts.List
                    Dim AssociatedPort As VeltaNoConnectionPort = CType(BaseObject, VeltaNoConnectionPort)
                    GetPotentialPortsToConnect.Add(AssociatedPort, "")
                Next
            End If
        Next

    End Function

End Class
