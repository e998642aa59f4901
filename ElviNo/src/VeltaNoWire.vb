' Models a wire and works out its two end ports from the connections linked to it. From those
' ports it derives the wire's net, labels, harness routing and length. A wire may sit directly
' under a parent or inside a cable; cable wires defer to the parent cable, or to its top-most
' cable, for routing, length, saving, renumbering and numbering. Most derived values are built
' lazily into protected fields, and ResetCashedValues clears them together. The source port must
' be resolved before the destination port, because the destination search skips the unadjusted
' source. Queries and ribbon function calls are matched by name and sent to private helpers, and
' anything not handled here goes to the base class.
Imports System.Windows.Forms

Public Class VeltaNoWire
    Inherits VeltaNoWorkObject
    Implements IVeltaNoBasicWire
    Implements IVeltaNoRoutableElement
    Implements IVeltaNoSubRoutedElement

    ''' <summary>
    ''' Passes the blank-creation flag straight to the base class, so no connection link is made and
    ''' the parent is not notified.
    ''' </summary>
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' The base object is built first, so the creation-error check below can only abort the
    ''' wire-specific setup: the connection link and the child-added event. When FromDerivedClass is
    ''' True, the parent is not notified here.
    ''' </summary>
    Public Sub New(Parent As VeltaNoObject, Optional ClassName As String = "Wire", Optional ConnectionToLink As VeltaNoConnection = Nothing, Optional ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, Optional IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional FromDerivedClass As Boolean = False)
        MyBase.New(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], True, Nothing, False, Nothing)

        ' Any viewer status above -1 for this call marks the object as failed, and the constructor
        ' then returns before linking anything.
        If Session.GetViewerStatusForFunctionCall("CreateObject:Wire", True, 1) > -1 Then _CreationError = True
        If CreationError Then Exit Sub

        ImplementConnection(ConnectionToLink)
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' In extended form a wire without a cable shows its number followed by the extended IDs of
    ''' both adjusted end ports, with an empty string for a missing end. Number "12" with only
    ''' source "X1:1" gives "12 (X1:1 / )". A cable wire instead gets the cable name as a prefix, as
    ''' in "C3-12". The plain form is just Number in both cases.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Dim Label As String = ""
            If ParentCable Is Nothing Then
                If UseExtendedLabel Then
                    Dim SourceLabel As String = ""
                    If SourceConnectedPort(True) IsNot Nothing Then SourceLabel = SourceConnectedPort(True).GetExtendedID()
                    Dim DestinationLabel As String = ""
                    If DestinationConnectedPort(True) IsNot Nothing Then DestinationLabel = DestinationConnectedPort(True).GetExtendedID()
                    Return Number & " (" & SourceLabel & " / " & DestinationLabel & ")"
                End If
                Label = Number
            Else
                Label = Number
                If UseExtendedLabel Then Label = ParentCable.Name & "-" & Label
            End If
            Return Label
        End Get
    End Property

    ''' <summary>
    ''' Number is the wire's work ID held in WorkIDProperty, so it is the value that renumbering,
    ''' numbering and catalogue mapping compare against.
    ''' </summary>
    Public Property Number As String
        Get
            Return WorkIDProperty.GetValue(Me, True)
        End Get
        Set(value As String)
            WorkIDProperty.SetValue(Me, value, True, False)
        End Set
    End Property

    ''' <summary>
    ''' Nothing when the direct parent is not a cable. Many members below branch on this to separate
    ''' free wires from cable wires.
    ''' </summary>
    Public ReadOnly Property ParentCable As VeltaNoCable
        Get
            Return TryCast(Parent(False), VeltaNoCable)
        End Get
    End Property

    ''' <summary>
    ''' Prefers the net behind the adjusted source port's linked connection point. The destination
    ''' is used only when the source port, or its linked point, is missing. Returns Nothing when
    ''' neither end gives one.
    ''' </summary>
    Public ReadOnly Property AssociatedNet As VeltaNoEquipotential
        Get
            Dim Net As VeltaNoEquipotential = Nothing
            If SourceConnectedPort(True) IsNot Nothing AndAlso SourceConnectedPort(True).LinkedConnectionPoint IsNot Nothing Then
                Net = SourceConnectedPort(True).LinkedConnectionPoint.AssociatedNet
            ElseIf DestinationConnectedPort(True) IsNot Nothing AndAlso DestinationConnectedPort(True).LinkedConnectionPoint IsNot Nothing Then
                Net = DestinationConnectedPort(True).LinkedConnectionPoint.AssociatedNet
            End If
            Return Net
        End Get
    End Property


    ''' <summary>
    ''' Nothing means not yet built. It is cleared by ResetCashedValues.
    ''' </summary>
    Protected _CashedAssociatedConnections As VeltaNoDictionary = Nothing
    Public ReadOnly Property AssociatedConnections As VeltaNoDictionary
        Get
            ' Only the first linked connection is used to find the connection group and sub-group,
            ' and the sub-group then supplies every connection tied to this wire. If any step
            ' finds nothing, an empty dictionary is cached; because that is not Nothing, it is not
            ' rebuilt until a reset.
            If _CashedAssociatedConnections Is Nothing Then

                _CashedAssociatedConnections = New VeltaNoDictionary

                If LinkedConnections.Count > 0 Then
                    Dim VeltaNoConnection As VeltaNoConnection = TryCast(LinkedConnections.List(0), VeltaNoConnection)
                    If VeltaNoConnection IsNot Nothing Then
                        Dim ConnectionGroup As VeltaNoConnectionGroup = VeltaNoConnectionGroup.GetConnectionGroup(VeltaNoConnection, False, False)
                        If ConnectionGroup IsNot Nothing Then
                            Dim ConnectionSubGroup As VeltaNoConnectionSubGroup = ConnectionGroup.GetConnectionSubGroupForConnection(VeltaNoConnection)
                            If ConnectionSubGroup IsNot Nothing Then
                                _CashedAssociatedConnections = New VeltaNoDictionary(ConnectionSubGroup.GetConnectionsAssociatedToWire(Me))
                            End If
                        End If
                    End If
                End If

            End If
            Return _CashedAssociatedConnections
        End Get
    End Property


    ''' <summary>
    ''' The flag and two port fields cache both results, since the adjusted port is derived from the
    ''' unadjusted one.
    ''' </summary>
    Protected _SourceConnectedPortCashed As Boolean = False
    Protected _CashedAdjustedSourceConnectedPort As VeltaNoConnectionPort = Nothing
    Protected _CashedUnadjustedSourceConnectedPort As VeltaNoConnectionPort = Nothing
    Public Overloads ReadOnly Property SourceConnectedPort(Optional Adjusted As Boolean = True) As VeltaNoConnectionPort
        Get
            ' For a cable wire the port comes from ParentCable.GetWireSource(Me), which does not
            ' depend on the loop variable, so it is asked only if there is at least one associated
            ' connection. For a free wire the first port of the first connection that has
            ' connected work-object ports is taken. Any exception is swallowed and leaves the port
            ' as Nothing.
            If _SourceConnectedPortCashed = False Then

                _CashedUnadjustedSourceConnectedPort = Nothing

                'the port that this wire is connected to if the cable is flipped will be the source of the first connection sotred within the connection group
                Try
                    For Each Connection As VeltaNoConnection In AssociatedConnections.List
                        If ParentCable IsNot Nothing Then
                            Dim Port As VeltaNoConnectionPort = ParentCable.GetWireSource(Me)
                            If Port IsNot Nothing Then
                                _CashedUnadjustedSourceConnectedPort = Port
                                Exit For
                            End If
                        Else
                            Dim Ports As VeltaNoDictionary = Connection.GetConnectedWorkObjectPorts(Nothing, False)
                            If Ports.Count > 0 Then
                                Dim WorkObjectPort As VeltaNoConnectionPort = TryCast(Ports.List(0), VeltaNoConnectionPort)
                                If WorkObjectPort IsNot Nothing Then
                                    _CashedUnadjustedSourceConnectedPort = WorkObjectPort
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
                ' The flag must be set before adjusting. GetAdjustedConnectedPort reads
                ' SourceConnectedPort(False) again, and with the flag still False it would recurse
                ' into this block without end.
                _SourceConnectedPortCashed = True
                _CashedAdjustedSourceConnectedPort = GetAdjustedConnectedPort(_CashedUnadjustedSourceConnectedPort)

            End If

            ' Adjusted selects the splice-corrected port; False gives the raw end found above.
            If Adjusted = True Then
                Return _CashedAdjustedSourceConnectedPort
            Else
                Return _CashedUnadjustedSourceConnectedPort
            End If


        End Get
    End Property

    Protected _DestinationConnectedPortCashed As Boolean = False
    Protected _CashedAdjustedDestinationConnectedPort As VeltaNoConnectionPort = Nothing
    Protected _CashedUnadjustedDestinationConnectedPort As VeltaNoConnectionPort = Nothing
    Public Overloads ReadOnly Property DestinationConnectedPort(Optional Adjusted As Boolean = True) As VeltaNoConnectionPort
        Get
            ' Walks the associated connections in order and takes the first connected port that is
            ' not the unadjusted source. For example, a connection with ports P1 (the source) and
            ' P2 gives P2. If every port equals the source, the result stays Nothing.
            If _DestinationConnectedPortCashed = False Then
                _CashedUnadjustedDestinationConnectedPort = Nothing

                Try
                    'the port that this wire is connected is the other port of all the conntions sotred within the connection group
                    For Each Connection As VeltaNoConnection In AssociatedConnections.List
                        Dim Ports As VeltaNoDictionary = Connection.GetConnectedWorkObjectPorts(Nothing, True)
                        For Each Port As VeltaNoConnectionPort In Ports.List
                            ' Reading SourceConnectedPort(False) here resolves the source first
                            ' when it is not cached yet. This is the order dependency between the
                            ' two ends.
                            If Port IsNot SourceConnectedPort(False) Then
                                _CashedUnadjustedDestinationConnectedPort = Port
                                Exit For
                            End If
                        Next
                        ' Stops the outer loop as soon as any connection has yielded a
                        ' destination.
                        If _CashedUnadjustedDestinationConnectedPort IsNot Nothing Then
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                End Try
                ' Set before adjusting, for the same re-entry reason as the source flag.
                _DestinationConnectedPortCashed = True
                _CashedAdjustedDestinationConnectedPort = GetAdjustedConnectedPort(_CashedUnadjustedDestinationConnectedPort)
            End If

            If Adjusted = True Then
                Return _CashedAdjustedDestinationConnectedPort
            Else
                Return _CashedUnadjustedDestinationConnectedPort
            End If
        End Get
    End Property

    ''' <summary>
    ''' Collects the connections a user can navigate to from this wire: the wire's own connections,
    ''' the parent cable's, and the wire's routed-through connections. A wire with no routed
    ''' connections instead falls back to the connections of the branches routed at the top-most
    ''' cable level.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects As VeltaNoDictionary
        Get
            Dim Items As New VeltaNoDictionary

            For Each LinkedConnection As VeltaNoConnection In AssociatedConnections.List
                Items.Add(LinkedConnection, "")
            Next

            If ParentCable IsNot Nothing Then
                For Each ParentCableConnection As VeltaNoConnection In ParentCable.AssociatedConnections.List
                    Items.Add(ParentCableConnection, "")
                Next
                For Each RoutedThroughConnection As VeltaNoConnection In RoutedThroughConnections.List
                    Items.Add(RoutedThroughConnection, "")
                Next
                If RoutedThroughConnections.Count = 0 Then
                    For Each Branch As VeltaNoHarnessBranch In ParentCable.TopMostCable.RoutedThrough(True).List
                        For Each Connection As VeltaNoConnection In Branch.AssociatedConnections.List
                            ' Only this fallback loop checks for IDs already collected before
                            ' adding.
                            If Items.ContainsKey(Connection.ID) = False Then
                                Items.Add(Connection, "")
                            End If
                        Next
                    Next
                End If
            End If


            Return Items
        End Get
    End Property


    ''' <summary>
    ''' A wire inside a cable is never saved on its own; only free wires defer to the base rule.
    ''' </summary>
    Public Overrides ReadOnly Property AllowSave As Boolean
        Get
            If ParentCable IsNot Nothing Then Return False
            Return MyBase.AllowSave
        End Get
    End Property

    ''' <summary>
    ''' When the parent cable has a non-blank file path, the wire is renumbered only when the
    ''' reference object is that same cable. Free wires, and wires of cables without a file path,
    ''' use the base rule.
    ''' </summary>
    Public Overrides ReadOnly Property ShouldRenumber(ReferenceWorkObject As VeltaNoWorkObject) As Boolean
        Get
            If ParentCable IsNot Nothing AndAlso ParentCable.FilePath.Trim <> "" Then

                If ReferenceWorkObject Is ParentCable Then
                    Return True
                Else
                    Return False
                End If

            Else
                Return MyBase.ShouldRenumber(ReferenceWorkObject)
            End If
        End Get
    End Property
    ''' <summary>
    ''' The cached length and its validity flag. ResetLength and ResetCashedValues clear the flag.
    ''' </summary>
    Protected _CashedDerivedLength As Integer
    Protected _DerivedLengthCashed As Boolean = False
    Public ReadOnly Property DerivedLength As Integer
        Get
            ' Sums the adjusted lengths of the inclusive branch set (cable-level plus wire-level),
            ' each adjusted by the wire's routed-through connections. Branches of 120 and 80 give
            ' 200. A free wire has no branches and stays at 0.
            If _DerivedLengthCashed = False Then

                _CashedDerivedLength = 0
                'bring all thte branches that make this wire
                For Each Branch As VeltaNoHarnessBranch In RoutedThrough(False).List
                    _CashedDerivedLength += Branch.GetAdjustedLength(RoutedThroughConnections)
                Next



                ' A total of 0, whether from no branches or from branches of zero length, falls
                ' back to the top-most cable's own derived length, for example 350.
                If _CashedDerivedLength = 0 Then
                    'This is a jumper that isn't derived from routing.  grab the length of the parentcable
                    If ParentCable IsNot Nothing Then
                        _CashedDerivedLength = ParentCable.TopMostCable.DerivedLength
                    End If
                End If
                _DerivedLengthCashed = True
            End If

            Return _CashedDerivedLength
        End Get
    End Property

    ''' <summary>
    ''' Only routing on the top-most cable counts; branches linked directly to the wire are not
    ''' considered. A free wire is never routed.
    ''' </summary>
    Public ReadOnly Property IsRouted As Boolean
        Get
            If ParentCable Is Nothing Then Return False
            If ParentCable.TopMostCable.RoutedThrough(True).Count > 0 Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True when the wire's class passes IsSubClassOf("Shield", True). A wire with no class is
    ''' never a shield.
    ''' </summary>
    Public ReadOnly Property IsShield As Boolean
        Get
            If Me.Class IsNot Nothing AndAlso Me.Class.IsSubClassOf("Shield", True) Then Return True
            Return False

        End Get
    End Property



    ''' <summary>
    ''' Holds the connections linked to this wire through "WiredWith" links in the TO direction.
    ''' ImplementConnection creates such links from the connection's side. Any linked object that is
    ''' not a connection is skipped. Both reset methods clear this cache.
    ''' </summary>
    Protected _CashedLinkedConnections As VeltaNoDictionary
    Public ReadOnly Property LinkedConnections As VeltaNoDictionary
        Get
            If _CashedLinkedConnections Is Nothing Then
                _CashedLinkedConnections = New VeltaNoDictionary

                For Each RelationalObject As VeltaNoObject In LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "WiredWith").List
                    Dim LinkedConnection As VeltaNoConnection = TryCast(RelationalObject, VeltaNoConnection)
                    If LinkedConnection IsNot Nothing Then _CashedLinkedConnections.Add(LinkedConnection, "")
                Next

            End If
            Return _CashedLinkedConnections
        End Get
    End Property


    ''' <summary>
    ''' Built fresh on each read from the adjusted ends, so it holds zero, one or two ports. The
    ''' source is always added first, and HarnessExtremityConnectionPoints relies on that order.
    ''' </summary>
    Public ReadOnly Property ConnectedPorts As VeltaNoDictionary
        Get
            Dim Ports As New VeltaNoDictionary
            If SourceConnectedPort(True) IsNot Nothing Then Ports.Add(SourceConnectedPort(True), "")
            If DestinationConnectedPort(True) IsNot Nothing Then Ports.Add(DestinationConnectedPort(True), "")

            Return Ports
        End Get
    End Property

    ''' <summary>
    ''' One property satisfies the ID member of all three implemented interfaces by returning the
    ''' base ID.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property ID As String Implements VeltaNoInterfaces.IVeltaNoRoutableElement.ID, VeltaNoInterfaces.IVeltaNoBasicWire.ID, VeltaNoInterfaces.IVeltaNoSubRoutedElement.ID
        Get
            Return MyBase.ID
        End Get
    End Property

    ''' <summary>
    ''' A free wire gets a new empty dictionary and caches nothing. Exclusive means the branches
    ''' linked from this wire by "RoutedThrough" links. Inclusive means the top-most cable's routed
    ''' branches followed by those exclusive ones.
    ''' </summary>
    Public Overloads ReadOnly Property RoutedThrough(Exclusive As Boolean) As VeltaNoDictionary Implements VeltaNoInterfaces.IVeltaNoRoutableElement.RoutedThrough, VeltaNoInterfaces.IVeltaNoSubRoutedElement.RoutedThrough
        Get
            If ParentCable Is Nothing Then Return New VeltaNoDictionary

            ' The exclusive set is always built first, because the inclusive set is copied from it
            ' below.
            If _CashedRoutedThroughExclusive Is Nothing Then
                _CashedRoutedThroughExclusive = New VeltaNoDictionary
                For Each RelationalObject As VeltaNoObject In LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "RoutedThrough").List
                    Dim LinkedObject As VeltaNoHarnessBranch = TryCast(RelationalObject, VeltaNoHarnessBranch)
                    If LinkedObject IsNot Nothing Then _CashedRoutedThroughExclusive.Add(LinkedObject, "")
                Next
            End If

            ' The inclusive set is built only when first asked for. Later changes to the cable's
            ' routing are not seen until a reset.
            If Exclusive = False AndAlso _CashedRoutedThroughInclusive Is Nothing Then
                'if we are looking for the inclusive route (from cable) then fetch all branches routed on the cable level and add all the branches routed on this wire
                _CashedRoutedThroughInclusive = New VeltaNoDictionary(ParentCable.TopMostCable.RoutedThrough(True))
                For Each RoutedBranch As VeltaNoHarnessBranch In _CashedRoutedThroughExclusive.List
                    _CashedRoutedThroughInclusive.Add(RoutedBranch, "")
                Next
            End If

            If Exclusive = True Then
                Return _CashedRoutedThroughExclusive
            Else
                Return _CashedRoutedThroughInclusive
            End If
        End Get
    End Property
    Protected _CashedRoutedThroughExclusive As VeltaNoDictionary = Nothing
    Protected _CashedRoutedThroughInclusive As VeltaNoDictionary = Nothing
    Protected _CashedRoutedThroughConnections As VeltaNoDictionary = Nothing
    ''' <summary>
    ''' Holds the connections found by walking the harness route between the wire's two extremity
    ''' points. It stays an empty cached dictionary when the inclusive route is empty or when no
    ''' extremity pair exists.
    ''' </summary>
    Public ReadOnly Property RoutedThroughConnections As VeltaNoDictionary Implements VeltaNoInterfaces.IVeltaNoRoutableElement.RoutedThroughConnections, VeltaNoInterfaces.IVeltaNoSubRoutedElement.RoutedThroughConnections
        Get
            If ParentCable Is Nothing Then Return New VeltaNoDictionary

            If _CashedRoutedThroughConnections Is Nothing Then
                _CashedRoutedThroughConnections = New VeltaNoDictionary
                If RoutedThrough(False).Count > 0 Then
                    'fetch exclusive routing connections.  We don't need to connider the connections rouetd on the fathr-in-line wires becaue anything similar should have been routed in priority at the root cable level
                    If HarnessExtremityConnectionPoints.Count = 2 Then
                        ' Index 0 holds the point found on the source-end port and index 1 the
                        ' point on the other end. The route walk starts from index 0, and its
                        ' fifth argument receives the connections straight into the cache.
                        Dim ParentTerminalPoint As VeltaNoConnectionPoint = TryCast(HarnessExtremityConnectionPoints.List(0), VeltaNoConnectionPoint)
                        Dim SourceTerminalPoint As VeltaNoConnectionPoint = TryCast(HarnessExtremityConnectionPoints.List(1), VeltaNoConnectionPoint)
                        If ParentTerminalPoint IsNot Nothing AndAlso SourceTerminalPoint IsNot Nothing Then
                            ParentTerminalPoint.GetGroupedConnectionsHarnessRoute(SourceTerminalPoint, Nothing, Nothing, Nothing, _CashedRoutedThroughConnections)
                        End If
                    End If
                End If
            End If
            Return _CashedRoutedThroughConnections
        End Get

    End Property


    ''' <summary>
    ''' Finds a pair of harness connection points, one reachable from each end port, that belong to
    ''' the same harness. The result is empty unless the wire has exactly two connected ports.
    ''' </summary>
    Public ReadOnly Property HarnessExtremityConnectionPoints As VeltaNoDictionary
        Get
            'GET THE HARNESS ROUTE CONNECTIONS (SORTED TO GET THE CLOSEST TO THE SOURCE FIRST.
            Dim ConnectionPoints As New VeltaNoDictionary

            Dim ConnectedPorts As VeltaNoDictionary = Me.ConnectedPorts
            If ConnectedPorts.Count <> 2 Then Return ConnectionPoints

            Dim SourceTerminalPoints As New VeltaNoDictionary
            ' If an end port cannot be cast to a work object, that side contributes no points and
            ' the result ends up empty.
            Dim WorkObject As VeltaNoWorkObject = TryCast(ConnectedPorts.List(0), VeltaNoWorkObject)
            If WorkObject IsNot Nothing Then
                For Each ConnectionPoint As VeltaNoConnectionPoint In VeltaNoHarness.GetConnectedHarnessConnectionPoints(WorkObject).List
                    SourceTerminalPoints.Add(ConnectionPoint, "")
                Next
            End If

            Dim ParentTerminalPoints As New VeltaNoDictionary
            WorkObject = TryCast(ConnectedPorts.List(1), VeltaNoWorkObject)
            If WorkObject IsNot Nothing Then
                For Each ConnectionPoint As VeltaNoConnectionPoint In VeltaNoHarness.GetConnectedHarnessConnectionPoints(WorkObject).List
                    ParentTerminalPoints.Add(ConnectionPoint, "")
                Next
            End If

            'routing connection on flipped cable : Child source point linked to a wire and inversly
            For Each ConnectionPoint As VeltaNoConnectionPoint In SourceTerminalPoints.List
                ' Points without a parent connection object or equipotential are skipped, as are
                ' points whose equipotential is not a harness.
                If ConnectionPoint.ParentConnectionObject Is Nothing OrElse ConnectionPoint.ParentConnectionObject.AssociatedEquipotential Is Nothing Then Continue For
                Dim Harness As VeltaNoHarness = TryCast(ConnectionPoint.ParentConnectionObject.AssociatedEquipotential, VeltaNoHarness)
                If Harness Is Nothing Then Continue For
                For Each ParentTerminalConnectionPoint As VeltaNoConnectionPoint In ParentTerminalPoints.List

                    If ParentTerminalConnectionPoint.ParentConnectionObject Is Nothing OrElse ParentTerminalConnectionPoint.ParentConnectionObject.AssociatedEquipotential Is Nothing Then Continue For
                    Dim ParentHarness As VeltaNoHarness = TryCast(ParentTerminalConnectionPoint.ParentConnectionObject.AssociatedEquipotential, VeltaNoHarness)
                    ' The first distinct pair on the same harness is returned at once, source-end
                    ' point first. Source points S1 and S2 with other-end point P1, where only S2
                    ' and P1 share harness H, give [S2, P1].
                    If ParentTerminalConnectionPoint IsNot ConnectionPoint AndAlso Harness Is ParentHarness Then
                        ConnectionPoints.Add(ConnectionPoint, "")
                        ConnectionPoints.Add(ParentTerminalConnectionPoint, "")
                        Return ConnectionPoints
                    End If
                Next

            Next


            Return ConnectionPoints
        End Get
    End Property


    ''' <summary>
    ''' Links from the given connection to this wire with a "WiredWith" link; Nothing is ignored.
    ''' </summary>
    Public Sub ImplementConnection(ConnectionToLink As VeltaNoConnection)
        If ConnectionToLink Is Nothing Then Exit Sub
        ConnectionToLink.LinkWith(Me, "WiredWith", Nothing, True)

    End Sub

    ''' <summary>
    ''' Case labels are upper-cased, so BaseQuery must arrive upper-case, for example "GETSOURCE".
    ''' Both the "GetSource" and "GetSourceConnectedPort" names go through GetSource, which swaps
    ''' ends on a flipped cable.
    ''' </summary>
    Public Overrides Function EvaluateQuery(BaseQuery As String, QueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult


        'these are the quieries that we will monitor and negotiate in order to attempt to solve directly form the wire object
        Dim ResultList As New List(Of VeltaNoObject)


        Select Case BaseQuery

            Case "GetSource".ToUpper, "GetSourceConnectedPort".ToUpper
                QueryResult.ResultList = GetSource()
            Case "GetDestination".ToUpper, "GetDestinationConnectedPort".ToUpper
                QueryResult.ResultList = GetDestination()
            Case "GETCABLE"
                QueryResult.ResultList = GetCable()
            Case "GETNET"
                QueryResult.ResultList = GetNet()
            Case "AssociatedConnections".ToUpper, "GetAssociatedConnections".ToUpper
                QueryResult.ResultList = GetAssociatedConnections()

            Case "GetSourceConnectedLabel".ToUpper
                ' Label queries return a single string through the result's indexer instead of an
                ' object list.
                QueryResult(True) = GetSourceConnectedLabel()
            Case "GetDestinationConnectedLabel".ToUpper
                QueryResult(True) = GetDestinationConnectedLabel()

            Case "GetRoutedThroughBranches".ToUpper
                ' On a free wire this query leaves QueryResult unchanged.
                If ParentCable IsNot Nothing Then QueryResult.ResultList = ParentCable.GetRoutedThroughBranches()
            Case Else
                ' Any query name not matched here is resolved by the base class.
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select


        Return QueryResult

    End Function

    ''' <summary>
    ''' Uses the adjusted source port's label with "-" as separator. When that port belongs to a
    ''' terminal junction, its side label is added in parentheses, giving "label (side)". Returns an
    ''' empty string when there is no source.
    ''' </summary>
    Private Function GetSourceConnectedLabel() As String
        Dim Label As String = ""

        If SourceConnectedPort(True) IsNot Nothing Then
            Label = SourceConnectedPort(True).DisplayedLabelV2(Nothing, True, "-")
            If SourceConnectedPort(True).ParentTerminalJunction IsNot Nothing Then

                Label += " (" & SourceConnectedPort(True).GetTerminalSideLabelForPort() & ")"

            End If
        End If

        Return Label
    End Function

    ''' <summary>
    ''' Mirrors GetSourceConnectedLabel for the adjusted destination port.
    ''' </summary>
    Private Function GetDestinationConnectedLabel() As String
        Dim Label As String = ""

        If DestinationConnectedPort(True) IsNot Nothing Then
            Label = DestinationConnectedPort(True).DisplayedLabelV2(Nothing, True, "-")
            If DestinationConnectedPort(True).ParentTerminalJunction IsNot Nothing Then

                Label += " (" & DestinationConnectedPort(True).GetTerminalSideLabelForPort() & ")"

            End If
        End If

        Return Label
    End Function


    ''' <summary>
    ''' Returns at most one port. On a flipped parent cable the adjusted destination is reported as
    ''' the source. Free wires are never treated as flipped.
    ''' </summary>
    Private Function GetSource() As List(Of VeltaNoObject)

        Dim ResultList As New List(Of VeltaNoObject)
        'THE SOURCE IS DEFINED BY THE ALIGNMENT OF THE MASTER CABLE (FLIPPED OR NOT)
        If ParentCable IsNot Nothing AndAlso ParentCable.Flip = True Then

            If DestinationConnectedPort(True) IsNot Nothing Then
                ResultList.Add(DestinationConnectedPort(True))
            End If
        Else

            If SourceConnectedPort(True) IsNot Nothing Then
                ResultList.Add(SourceConnectedPort(True))
            End If
        End If

        Return ResultList
    End Function

    ''' <summary>
    ''' The mirror of GetSource: a flipped parent cable reports the adjusted source as the
    ''' destination.
    ''' </summary>
    Private Function GetDestination() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        'THE SOURCE IS DEFINED BY THE ALIGNMENT OF THE MASTER CABLE (FLIPPED OR NOT)
        If ParentCable IsNot Nothing AndAlso ParentCable.Flip = True Then

            If SourceConnectedPort(True) IsNot Nothing Then
                ResultList.Add(SourceConnectedPort(True))
            End If
        Else

            If DestinationConnectedPort(True) IsNot Nothing Then
                ResultList.Add(DestinationConnectedPort(True))
            End If
        End If

        Return ResultList
    End Function

    ''' <summary>
    ''' Copies the cached associated connections into a plain list for query results.
    ''' </summary>
    Private Function GetAssociatedConnections() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        For Each Connection As VeltaNoConnection In AssociatedConnections.List
            ResultList.Add(Connection)
        Next
        Return ResultList
    End Function

    ''' <summary>
    ''' Takes the equipotential of the first associated connection only. AssociatedNet differs in
    ''' that it goes through the end ports' linked connection points. Returns an empty list when
    ''' there is none.
    ''' </summary>
    Private Function GetNet() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)

        If AssociatedConnections.Count > 0 Then
            Dim Connection As VeltaNoConnection = TryCast(AssociatedConnections.List(0), VeltaNoConnection)
            If Connection IsNot Nothing AndAlso Connection.AssociatedEquipotential IsNot Nothing Then
                ResultList.Add(Connection.AssociatedEquipotential)
            End If
        End If
        Return ResultList
    End Function

    ''' <summary>
    ''' Returns a one-item list holding the parent cable, or an empty list for a free wire.
    ''' </summary>
    Private Function GetCable() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        If ParentCable IsNot Nothing Then ResultList.Add(ParentCable)
        Return ResultList

    End Function

    Public Sub Flip()




    End Sub


    ''' <summary>
    ''' Ribbon calls handled here are Flip and RouteThroughHarness; every other call goes to the
    ''' base class with MultiItems passed as False.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(RibbonItem As VeltaNoRibbonItem, Optional MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall

            Case cstFlip
                ' Objects under a package root are read-only. The user is told so and nothing is
                ' flipped.
                If RootObject IsNot Nothing AndAlso RootObject(True).IsPackage Then

                    VeltaNoGlobalStuff.Session.ShowMessage(RootObject.DisplayedLabel(False) & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If

                ' A locked revision also blocks the flip, after a message.
                If IsObjectRevisionLocked(Nothing, False) = RevisionLockStatuses.Locked Then

                    VeltaNoGlobalStuff.Session.ShowMessage("The current item revision is locked.  Can't create new option.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub

                End If

                Flip()

            Case "RouteThroughHarness"
                ' Routing runs only if the user function call initialises. Close is called after
                ' routing, so a failed initialisation skips both.
                If InitialiseUserFunctionCall("RouteThroughHarness", False) = False Then Exit Sub
                RouteThroughHarness()
                CloseUserFunctionCall("RouteThroughHarness", False)


            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, False)
        End Select

    End Sub

    ''' <summary>
    ''' A free wire has nothing to route. A cable wire routes its whole parent cable.
    ''' </summary>
    Private Sub RouteThroughHarness()
        If ParentCable IsNot Nothing Then
            ParentCable.RouteThroughHarness()
        End If
    End Sub

    ''' <summary>
    ''' Local caches are cleared only when the base reset succeeds. The port flags are cleared
    ''' rather than the port fields, so both ports are resolved again on the next read. The length
    ''' flag is cleared too, and the sum restarts from 0.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False


        _CashedAssociatedConnections = Nothing
        _SourceConnectedPortCashed = False
        _DestinationConnectedPortCashed = False
        _CashedLinkedConnections = Nothing

        _CashedRoutedThroughExclusive = Nothing
        _CashedRoutedThroughInclusive = Nothing
        _DerivedLengthCashed = False
        _CashedRoutedThroughConnections = Nothing

        Return True

    End Function


    ''' <summary>
    ''' Only the linked-connections cache is dropped. The associated connections, ports and routing
    ''' caches are kept.
    ''' </summary>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) = False Then Return False
        _CashedLinkedConnections = Nothing


        Return True
    End Function

    Public Function GetOtherExtremity(SourcePort As VeltaNoConnectionPort) As VeltaNoConnectionPort
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False when the new wire already has either adjusted end port, and True otherwise. Or
    ''' evaluates both sides, so both ports of NewWire are resolved.
    ''' </summary>
    Public Function ReplaceWith(NewWire As VeltaNoWire) As Boolean

        If NewWire.SourceConnectedPort(True) IsNot Nothing Or _
            NewWire.DestinationConnectedPort(True) IsNot Nothing Then

            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Both end ports are resolved and have their associated-connection caches reset while this
    ''' wire is still linked. Base deletion then runs with DeleteFromCutOperation passed as False.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional RaiseRefresh As Boolean = True, Optional ConfirmationMessage As Boolean = True, Optional OverrideSystemObject As Boolean = False, Optional DeleteFromCutOperation As Boolean = False)

        If SourceConnectedPort(True) IsNot Nothing Then
            SourceConnectedPort(True).ResetCashedValuesForAssociatedConnections()

        End If

        If DestinationConnectedPort(True) IsNot Nothing Then
            DestinationConnectedPort(True).ResetCashedValuesForAssociatedConnections()
        End If


        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, False)

    End Sub

    ''' <summary>
    ''' Any incoming numbering format is discarded. Wires of a cable numbered by colors use the
    ''' environment's "Cable wire numbering format"; all others pass Nothing so the base class
    ''' chooses.
    ''' </summary>
    Public Overrides Function Renumber(Optional ReferenceObject As VeltaNoWorkObject = Nothing, Optional CurrentNumberingFormat As VeltaNoNumberingFormat = Nothing) As String
        CurrentNumberingFormat = Nothing
        If ParentCable IsNot Nothing AndAlso ParentCable.WireNumberingType = VeltaNoCable.WireNumberingTypes.Colors Then
            CurrentNumberingFormat = Environment(True).NumberingFormats("Cable wire numbering format")

        End If
        Return MyBase.Renumber(ReferenceObject, CurrentNumberingFormat)
    End Function

    ''' <summary>
    ''' Free wires and wires of number-numbered cables use the base rule with the given format.
    ''' Shield wires use the base rule with their class's own format. Other cable wires draw from a
    ''' list of values.
    ''' </summary>
    Protected Overrides Function GetNextValidIDValue(IDProperty As VeltaNoInterfaces.IVeltaNoValueHolder, NumberingFormat As VeltaNoNumberingFormat, WorkIDDictionary As System.Collections.Generic.Dictionary(Of String, VeltaNoWorkObject), Optional ReferenceObject As VeltaNoWorkObject = Nothing, Optional ByRef StoredOrderNumber As String = "") As String


        If ParentCable Is Nothing OrElse ParentCable.WireNumberingType = VeltaNoCable.WireNumberingTypes.Numbers Then
            Return MyBase.GetNextValidIDValue(IDProperty, NumberingFormat, WorkIDDictionary, ReferenceObject, StoredOrderNumber)

            'if the class is a subclass of shield then don't look into the list of vlaue becaue shields have a proper nu,beightning format to follow
        ElseIf Me.Class.IsSubClassOf("Shield", True) Then
            'TRYING TO IMPLEMENT A SPECIFIC WORKFLOW ON SHIELD

            Return MyBase.GetNextValidIDValue(IDProperty, Me.Class.GetNumberingFormat(Nothing, False), WorkIDDictionary, ReferenceObject, StoredOrderNumber)

        Else

            ' The list is named by the parent cable. If no list of that name exists in the
            ' environment, the base rule applies.
            Dim ListOfValuesName As String = "Wire colors"
            If ParentCable IsNot Nothing Then ListOfValuesName = ParentCable.ListOfValuesForWireNumbering

            Dim SelectedListOfValues As VeltaNoListOfValues = Nothing
            If Environment(True).ListOfValues.ContainsKey(ListOfValuesName) Then
                SelectedListOfValues = Environment(True).ListOfValues(ListOfValuesName)
            End If

            If SelectedListOfValues Is Nothing Then
                Return MyBase.GetNextValidIDValue(IDProperty, NumberingFormat, WorkIDDictionary, ReferenceObject, StoredOrderNumber)
            Else
                ' Returns the first listed value whose trimmed form is not already a work ID,
                ' untrimmed. With Red, Blue, Green and Red and Blue taken, the result is Green.
                ' When every value is used, the base rule applies.
                For Each Value As String In SelectedListOfValues.ValuesArray
                    If WorkIDDictionary.ContainsKey(Value.Trim) = False Then
                        Return Value
                    End If
                Next
                Return MyBase.GetNextValidIDValue(IDProperty, NumberingFormat, WorkIDDictionary, ReferenceObject, StoredOrderNumber)
            End If
        End If

    End Function

    ''' <summary>
    ''' Pairs this wire with a wire of a catalogue item's structure, adding it to MappedObjects as
    ''' key and value. Any exception is swallowed, and every unmatched path falls back to the base
    ''' mapping.
    ''' </summary>
    Public Overrides Function MapObjectWithCatalogueItem(CatalogueItemObjectStructureCollection As VeltaNoDictionary, MappedObjects As System.Collections.Generic.Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject)) As Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject)
        Try

            Dim MappedWire As VeltaNoWire = Nothing

            'look for already-mapped wires of he same cable
            For Each MappedObject As VeltaNoObject In MappedObjects.Keys
                ' Looks for a wire of the same parent cable that is already mapped, so the match
                ' can be confined to its counterpart's cable.
                Dim Wire As VeltaNoWire = TryCast(MappedObject, VeltaNoWire)
                If Wire IsNot Nothing AndAlso Wire.ParentCable Is ParentCable Then
                    MappedWire = Wire
                    Exit For
                End If
            Next

            If MappedWire IsNot Nothing Then

                Dim MappedItemWire As VeltaNoWire = TryCast(MappedObjects(MappedWire), VeltaNoWire)
                If MappedItemWire IsNot Nothing Then
                    Dim FreeItemWires As New VeltaNoDictionary
                    'look for Cable wires WHOSE ITEM BASE DOESN'T EXIST WITHIN the mapped object
                    For Each CableWire As VeltaNoWire In MappedItemWire.ParentCable.ChildrenWires.List
                        ' Candidates are the counterpart cable's wires not yet used as a mapped
                        ' value.
                        If MappedObjects.ContainsValue(CableWire) = False Then
                            FreeItemWires.Add(CableWire, "")
                        End If
                    Next

                    'loop through free cable wires and fetch the closest match
                    Dim NumberMatch As VeltaNoWire = Nothing
                    ' Matching ignores case and surrounding spaces. The first candidate with an
                    ' equal number is mapped, and if none matches the base mapping decides.
                    For Each CableWire As VeltaNoWire In FreeItemWires.List
                        If NumberMatch Is Nothing Then NumberMatch = CableWire
                        If CableWire.Number.ToUpper.Trim = Me.Number.ToUpper.Trim Then
                            MappedObjects.Add(Me, CableWire)
                            Return MappedObjects
                        End If

                    Next
                    Return MyBase.MapObjectWithCatalogueItem(CatalogueItemObjectStructureCollection, MappedObjects)

                End If
            Else
                'NO MAPPED WIRE WAS FOUND.  BEGIN MAPPING HERE
                Dim Level As Integer = GetWireLevel()
                ' Without a mapped sibling, candidates are unmapped catalogue wires at the same
                ' nesting level. Each candidate's cable must have at least as many child wires as
                ' this wire's cable.
                Dim FreeWires As New VeltaNoDictionary

                For Each Item As VeltaNoWorkObject In CatalogueItemObjectStructureCollection.List
                    Dim Wire As VeltaNoWire = TryCast(Item, VeltaNoWire)
                    If Wire IsNot Nothing AndAlso MappedObjects.ContainsValue(Wire) = False Then
                        If Wire.GetWireLevel() = Level Then
                            Dim CurrentCableChildWires As Integer = Wire.ParentCable.ChildrenWires.Count
                            If CurrentCableChildWires >= Me.ParentCable.ChildrenWires.Count Then
                                FreeWires.Add(Wire, "")
                            End If
                        End If
                    End If
                Next

                'First look for wire number match
                For Each Wire As VeltaNoWire In FreeWires.List
                    ' The first candidate whose number matches, ignoring case and spaces, is
                    ' mapped. Otherwise execution drops through to the base mapping at the end.
                    If Wire.Number.Trim.ToUpper = Me.Number.Trim.ToUpper Then
                        MappedObjects.Add(Me, Wire)
                        Return MappedObjects
                    End If
                Next
            End If


        Catch ex As Exception

        End Try
        Return MyBase.MapObjectWithCatalogueItem(CatalogueItemObjectStructureCollection, MappedObjects)
    End Function

    ''' <summary>
    ''' Counts the cables above the parent cable. A free wire and a wire in a top-level cable give
    ''' 0. A wire in cable B nested in cable A gives 1: B's parent A is counted, then A's parent is
    ''' Nothing and the loop stops.
    ''' </summary>
    Public Function GetWireLevel() As Integer
        Dim WireLevel As Integer = 0
        Dim CableLevel As VeltaNoCable = ParentCable
        While CableLevel IsNot Nothing
            CableLevel = CableLevel.ParentCable
            If CableLevel Is Nothing Then Exit While
            WireLevel += 1
        End While
        Return WireLevel
    End Function

#Region "Implements Interface"

    Private Sub RouteThroughHarness_Implements() Implements IVeltaNoRoutableElement.RouteThroughHarness
    End Sub

#End Region

    ''' <summary>
    ''' Clears only the length cache. The next DerivedLength read rebuilds it from 0, so the -1 is
    ''' never returned.
    ''' </summary>
    Public Sub ResetLength()
        _CashedDerivedLength = -1
        _DerivedLengthCashed = False
    End Sub

    ''' <summary>
    ''' Returns Nothing when the viewer status for routing is above 0. Otherwise it walks the same
    ''' extremity pair as RoutedThroughConnections, but collects into its fourth argument and caches
    ''' nothing. The result is empty when no pair is found.
    ''' </summary>
    Public Function GetHarnessRouteConnections() As VeltaNoDictionary

        If Session.GetViewerStatusForFunctionCall("RouteThroughHarness", False, 1) > 0 Then Return Nothing

        Dim HarnessRouteConnections As New VeltaNoDictionary
        If HarnessExtremityConnectionPoints.Count = 2 Then
            Dim ParentTerminalPoint As VeltaNoConnectionPoint = TryCast(HarnessExtremityConnectionPoints.List(0), VeltaNoConnectionPoint)
            Dim SourceTerminalPoint As VeltaNoConnectionPoint = TryCast(HarnessExtremityConnectionPoints.List(1), VeltaNoConnectionPoint)
            If ParentTerminalPoint IsNot Nothing AndAlso SourceTerminalPoint IsNot Nothing Then
                ParentTerminalPoint.GetGroupedConnectionsHarnessRoute(SourceTerminalPoint, Nothing, Nothing, HarnessRouteConnections, Nothing)
            End If
        End If
        Return HarnessRouteConnections

    End Function
    ''' <summary>
    ''' Makes the wire's own routing equal to the branches of WireSpecificRoute that are not already
    ''' on the cable's native route. Wire route B1, B2, B3 with native B1 and current links B3, B4
    ''' unlinks B4 and links B2.
    ''' </summary>
    Public Sub RouteTroughSpecificHarnessRoute(WireSpecificRoute As VeltaNoDictionary, CableNativeRoute As VeltaNoDictionary)

        If WireSpecificRoute Is Nothing Then Exit Sub
        If CableNativeRoute Is Nothing Then CableNativeRoute = New VeltaNoDictionary

        Dim FilteredBranchesForLink As New VeltaNoDictionary
        ' Walking backwards means the filtered set, and the links created from it, follow the
        ' reverse order of WireSpecificRoute. Entries that are not branches are skipped.
        For i As Integer = WireSpecificRoute.Count - 1 To 0 Step -1
            Dim Branch As VeltaNoHarnessBranch = TryCast(WireSpecificRoute.List(i), VeltaNoHarnessBranch)
            If Branch IsNot Nothing Then
                If CableNativeRoute.ContainsKey(Branch.ID) = False Then FilteredBranchesForLink.Add(Branch, "")
            End If
        Next

        ' Iterates over a copy of the cached exclusive set, so unlinking cannot change the
        ' collection being walked.
        Dim ToUnLink As New VeltaNoDictionary(RoutedThrough(True))
        For i As Integer = ToUnLink.Count - 1 To 0 Step -1
            Dim Branch As VeltaNoHarnessBranch = TryCast(ToUnLink.List(i), VeltaNoHarnessBranch)
            If Branch IsNot Nothing AndAlso FilteredBranchesForLink.ContainsKey(Branch.ID) = False Then
                UnlinkFrom(Branch, VeltaNoRelationalLink.LinkDirections.FROM, "RoutedThrough", True)

            End If
        Next

        ' Links only branches not already present, which avoids duplicate "RoutedThrough" links
        ' for branches kept from the current route.
        For Each Branch As VeltaNoHarnessBranch In FilteredBranchesForLink.List
            If RoutedThrough(True).ContainsKey(Branch.ID) = False Then
                LinkWith(Branch, "RoutedThrough", Nothing, True)
            End If
        Next

    End Sub

    ''' <summary>
    ''' A port not on a terminal junction is returned unchanged. For a junction port, the wire's
    ''' other raw end decides which junction port on the same terminal strip stands in for it. It
    ''' runs inside the port getters and relies on their flags already being set.
    ''' </summary>
    Private Function GetAdjustedConnectedPort(UnadjustedPort As VeltaNoConnectionPort) As VeltaNoConnectionPort
        If UnadjustedPort Is Nothing Then Return Nothing
        If UnadjustedPort.ParentTerminalJunction Is Nothing Then Return UnadjustedPort
        'THIS IS A SPLICE POINT.  GET THE EQUIVALENT PORT IN ORDER TO GET THE ADJUSTED PORT
        Dim WireSourcePort As VeltaNoConnectionPort = UnadjustedPort
        Dim WireDestinationPort As VeltaNoConnectionPort = Nothing
        Dim TerminalIsSource As Boolean = False
        ' TerminalIsSource becomes True when the port being adjusted is not the raw source,
        ' meaning it is the destination end.
        If UnadjustedPort Is SourceConnectedPort(False) Then
            WireDestinationPort = DestinationConnectedPort(False)
        Else
            WireDestinationPort = SourceConnectedPort(False)
            TerminalIsSource = True
        End If
        ' With no other end there is nothing to compare against, so the port is kept as is.
        If WireDestinationPort Is Nothing Then Return UnadjustedPort 'THIS IS NOT A SPLICE, HENCE NO MANIPULATION IS NEEDED

        Dim DestinationIsATerminalJunction As Boolean = False
        If WireDestinationPort.ParentTerminalJunction IsNot Nothing Then DestinationIsATerminalJunction = True
        Dim ItemWireSourceJunctionPort As VeltaNoConnectionPort = Nothing
        Dim ItemWireDestinationJunctionPort As VeltaNoConnectionPort = Nothing

        Select Case DestinationIsATerminalJunction
            ' Other end not on a junction: the junction's strip is asked for its port connected to
            ' that end.
            Case False
                'GET THE ITEM WIRE SOURCE AND DESTINATION WITHIN THE SAME TERMINAL STRIP ASSOCIATED TO THE SOURCE JUNCTION
                ItemWireDestinationJunctionPort = WireSourcePort.ParentTerminalJunction.ParentTerminalStrip.GetJunctionPortConnectedTo(WireDestinationPort)

            Case Else
                ' Other end on a junction whose strip is Nothing: the original port is kept.
                If WireDestinationPort.ParentTerminalJunction.ParentTerminalStrip Is Nothing Then Return UnadjustedPort
                'THIS IS A SPLICE POINT.  GET THE EQUIVALENT PORT IN ORDER TO GET THE ADJUSTED PORT
                Dim SpliceConnectionPoint As Boolean = False
                ' The splice flag is True only when both junctions share one terminal strip and
                ' the port being adjusted is the destination end.
                If WireDestinationPort.ParentTerminalJunction.ParentTerminalStrip Is WireSourcePort.ParentTerminalJunction.ParentTerminalStrip AndAlso TerminalIsSource = True Then SpliceConnectionPoint = True
                ItemWireDestinationJunctionPort = WireSourcePort.ParentTerminalJunction.ParentTerminalStrip.GetJunctionPortConnectedToOtherTerminalStrip(WireDestinationPort, SpliceConnectionPoint)

        End Select

        ' Any junction port the strip returns replaces the original; otherwise the unadjusted port
        ' is returned.
        Select Case ItemWireDestinationJunctionPort IsNot Nothing
            Case True
                Return ItemWireDestinationJunctionPort

            Case Else
                Return UnadjustedPort

        End Select
    End Function
End Class
