
''' <summary>
''' Models one branch of a net (a VeltaNoEquipotential) by the connections linked to it through
''' "ImplementedBy" links, and answers label, navigation, selection and query requests from that
''' set. AssociatedConnections gathers those connections once, orders them with
''' VeltaNoConnection.SortConnectionsBasedOnGraphicalPosition and caches the result;
''' GetConnectedElements, GetConnectors, NavigationObjects and ExtendedSelectedIndirect all read
''' from it, and GetSource and GetDestination take the first and second connected element. Number is
''' read through the class's "Number" property definition and cached together with that definition.
''' ResetCashedValues clears both caches and UpdateCashedProperty clears the number cache, so the
''' next read rebuilds them. Constructors raise ObjectChildAdded on the parent only when not called
''' from a derived class, leaving that event to the most derived constructor.
''' </summary>
Public Class VeltaNoNetBranch
    Inherits VeltaNoWorkObject

    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
        _Number = ""
    End Sub

    Public Sub New(ParentNet As VeltaNoEquipotential, Optional ClassName As String = "Net branch", Optional ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, Optional IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional FromDerivedClass As Boolean = False)
        MyBase.New(ParentNet, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], True, Nothing, False, Nothing)
        _Number = ""
        If CreationError Then Exit Sub
        ' Derived constructors pass FromDerivedClass = True and raise the event themselves, so the
        ' parent is told once, after the whole object is built; nothing is raised when the base
        ' reported a creation error.
        If Not FromDerivedClass Then Parent(False).RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' Root objects show the catalogue ID, or the class name when there is no catalogue ID
    ''' property; other branches show Number, optionally prefixed by the parent work object's work
    ''' ID, e.g. parent ID "H1" and Number "3" give "H1 - 3".
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Dim Label As String = ""
            Select Case IsRootObject
                Case True
                    If CatalogueIDProperty IsNot Nothing Then
                        Label = CatalogueIDProperty.GetValue(Me, True)
                    Else
                        Label = [Class].Name
                    End If
                Case Else
                    Label = Number
                    If UseExtendedLabel Then
                        If ParentWorkObject IsNot Nothing Then
                            Try
                                Label = ParentWorkObject.WorkIDProperty.GetValue(ParentWorkObject, True) & " - " & Label
                            Catch ex As Exception
                                ' If reading the parent's work ID throws, the label falls back to
                                ' the bare Number.
                                Label = Number
                            End Try
                        End If
                    End If
            End Select
            Return Label
        End Get
    End Property

    Public ReadOnly Property ParentNet As VeltaNoEquipotential
        Get
            Return TryCast(Parent(False), VeltaNoEquipotential)
        End Get
    End Property


    Private _Number As String
    Private _NumberPropertyDefinition As VeltaNoPropertyDefinition
    ''' <summary>
    ''' The cache is keyed on the definition field: while it is set, the stored string is returned
    ''' without a lookup; while it is Nothing, each read looks the definition up and reads the value
    ''' again, returning "" if the class has no "Number" definition.
    ''' </summary>
    Public Property Number As String
        Get
            If _NumberPropertyDefinition IsNot Nothing Then
                Return _Number
            Else
                _Number = ""
                _NumberPropertyDefinition = [Class]("Number", True)
                If _NumberPropertyDefinition IsNot Nothing Then _Number = _NumberPropertyDefinition.GetValue(Me, True)
            End If
            Return _Number
        End Get
        Set(value As String)
            ' Assigning the current value does nothing; otherwise the value is written through the
            ' definition, which is then dropped so the next read fetches the stored value. Without
            ' a "Number" definition the assignment is ignored.
            If value = Number Then Exit Property
            _NumberPropertyDefinition = [Class]("Number", True)
            If _NumberPropertyDefinition Is Nothing Then Exit Property
            _NumberPropertyDefinition.SetValue(Me, value, True, False)
            _NumberPropertyDefinition = Nothing
        End Set
    End Property

    Private _CashedAssociatedConnections As VeltaNoDictionary
    ''' <summary>
    ''' Only linked objects that are VeltaNoConnection are kept, and
    ''' SortConnectionsBasedOnGraphicalPosition fixes the order in which GetConnectedElements, and
    ''' so GetSource and GetDestination, see them.
    ''' </summary>
    Public ReadOnly Property AssociatedConnections As VeltaNoDictionary
        Get
            If _CashedAssociatedConnections IsNot Nothing Then Return _CashedAssociatedConnections
            _CashedAssociatedConnections = New VeltaNoDictionary
            Dim Children As List(Of VeltaNoObject) = GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "ImplementedBy")
            Dim Connections As New List(Of VeltaNoConnection)
            For Each Child As VeltaNoObject In Children
                Dim ChildConnection As VeltaNoConnection = TryCast(Child, VeltaNoConnection)
                If ChildConnection IsNot Nothing Then
                    Connections.Add(ChildConnection)
                End If
            Next
            _CashedAssociatedConnections = VeltaNoConnection.SortConnectionsBasedOnGraphicalPosition(Connections)
            Return _CashedAssociatedConnections
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt on every read and holds only the associated connections, each added with an empty
    ''' string value; an exception anywhere returns an empty dictionary instead of a partial one.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects As ElviNo.VeltaNoDictionary
        Get
            Dim NavigationObjectsResult As New VeltaNoDictionary
            Try
                ' This object will store the object that have already been added to the navigation objects list
                ' in order to avoid adding twice the same object.
                Dim LoggedObjects As New HashSet(Of VeltaNoObject)
                ' Add all the connection links child of this object.
                For Each ChildObject As VeltaNoConnection In AssociatedConnections.List
                    NavigationObjectsResult.Add(ChildObject, "")
                Next
            Catch ex As Exception
                NavigationObjectsResult = New VeltaNoDictionary
            End Try
            Return NavigationObjectsResult
        End Get
    End Property

    ''' <summary>
    ''' Branches report themselves as not locatable whatever connections they have.
    ''' </summary>
    Public Overrides ReadOnly Property IsLocatable As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        ' The number cache is dropped only when the changed definition is the same instance as the
        ' cached one, so changes to other properties keep it.
        If _NumberPropertyDefinition Is ReferencePropertyDefinition Then _NumberPropertyDefinition = Nothing
    End Sub

#Region "Query management"

    ''' <summary>
    ''' Cases are upper-cased literals, so BaseQuery is expected upper-cased, e.g. "GETSOURCE";
    ''' unmatched names go to the base handler, and VeltaNoHarnessBranch checks its own names before
    ''' delegating here.
    ''' </summary>
    Public Overrides Function EvaluateQuery(BaseQuery As String, QueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Select Case BaseQuery
            Case "GetConnectors".ToUpper
                QueryResult.ResultList = GetConnectors()
            Case "GetAssociatedConnections".ToUpper
                QueryResult.ResultList = GetAssociatedConnections()
            Case "GetSource".ToUpper
                QueryResult.ResultList = GetSource()
            Case "GetDestination".ToUpper
                QueryResult.ResultList = GetDestination()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    Private Function GetSource() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        Try
            ' Will store all the directly connected terminal strips and outline blocks.
            Dim ConnectedElements As New VeltaNoDictionary
            ConnectedElements = GetConnectedElements()
            ' Source is the first connected element and destination the second, e.g. elements
            ' [strip A, port P] give source A and destination P; with no elements the list stays
            ' empty.
            If ConnectedElements.Count > 0 Then
                Result.Add(ConnectedElements.List(0))
            End If
        Catch ex As Exception

        End Try
        Return Result
    End Function
    Private Function GetDestination() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        Try
            ' Will store all the directly connected terminal strips and outline blocks.
            Dim ConnectedElements As New VeltaNoDictionary
            ConnectedElements = GetConnectedElements()
            ' With a single connected element there is no destination; any error also yields an
            ' empty list.
            If ConnectedElements.Count > 1 Then
                Result.Add(ConnectedElements.List(1))
            End If
        Catch ex As Exception

        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Walks the associated connections in sorted order and collects the work objects at their
    ''' ports: a port on a terminal junction contributes the junction's terminal strip, or the
    ''' junction represented by the linked point's graphical terminal junction when that whole chain
    ''' exists; any other port contributes itself. Being overridable, derived branches can change
    ''' what GetSource and GetDestination see.
    ''' </summary>
    Public Overridable Function GetConnectedElements() As VeltaNoDictionary
        Dim ConnectedElements As New VeltaNoDictionary
        Try
            For Each AssociatedConnection As VeltaNoConnection In AssociatedConnections.List
                ' Browse the connected work objects.
                For Each ConnectionPort As VeltaNoConnectionPort In AssociatedConnection.GetConnectedWorkObjectPorts(Nothing, False).List
                    ' If the connection ports belongs to a terminal junction, add it to the connected elements.
                    If ConnectionPort.ParentTerminalJunction IsNot Nothing Then
                        Dim ConnectedobjectParent As VeltaNoWorkObject = ConnectionPort.ParentTerminalJunction.ParentTerminalStrip
                        If ConnectionPort.LinkedConnectionPoint IsNot Nothing Then
                            If ConnectionPort.LinkedConnectionPoint.ParentGraphicalTerminalJunction IsNot Nothing Then
                                If ConnectionPort.LinkedConnectionPoint.ParentGraphicalTerminalJunction.GetRepresentedJunction IsNot Nothing Then
                                    ConnectedobjectParent = ConnectionPort.LinkedConnectionPoint.ParentGraphicalTerminalJunction.GetRepresentedJunction
                                End If
                            End If
                        End If
                        If ConnectedobjectParent IsNot Nothing Then
                            ConnectedElements.Add(ConnectedobjectParent, "")
                        End If
                    Else
                        ConnectedElements.Add(ConnectionPort, "")
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
        ' An exception stops the walk, but the elements gathered before it are still returned.
        Return ConnectedElements
    End Function

    ''' <summary>
    ''' An element that is not a VeltaNoGraphicalElement makes the loop cast fail, and the whole
    ''' result becomes empty.
    ''' </summary>
    Private Function GetFirstConnectionPerSheet() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        Try
            ' Copies NavigationObjects as they come, one entry per associated connection, with no
            ' grouping by sheet.
            For Each ConnectedObject As VeltaNoGraphicalElement In NavigationObjects.List
                Result.Add(ConnectedObject)
            Next
        Catch ex As Exception
            Result = New List(Of VeltaNoObject)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns a fresh list in sorted connection order; on error the list is emptied rather than
    ''' left partial.
    ''' </summary>
    Private Function GetAssociatedConnections() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        Try
            For Each ConnectedObject As VeltaNoConnection In AssociatedConnections.List
                Result.Add(ConnectedObject)
            Next
        Catch ex As Exception
            Result = New List(Of VeltaNoObject)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Same overlap walk as VeltaNoHarnessBranch.GetSleeving but keeps VeltaNoConnector work
    ''' objects; Contains keeps each connector once, in first-found order, and any exception
    ''' discards all results.
    ''' </summary>
    Private Function GetConnectors() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        Try
            For Each AssociatedConnection As VeltaNoConnection In AssociatedConnections.List
                For Each GraphicalObject As VeltaNoConnectionPoint In AssociatedConnection.ConnectionPoints.List
                    ' Get all the overlapping connection points.
                    For Each ConnectionPoint As VeltaNoConnectionPoint In GraphicalObject.GetOverlappingConnectionPoints.List
                        If ConnectionPoint.ParentWorkBlock Is Nothing Then Continue For
                        If ConnectionPoint.ParentWorkBlock.RepresentedWorkObject Is Nothing Then Continue For
                        Dim ConnectorParent As VeltaNoConnector = TryCast(ConnectionPoint.ParentWorkBlock.RepresentedWorkObject, VeltaNoConnector)
                        If ConnectorParent IsNot Nothing Then
                            If Result.Contains(ConnectorParent) Then Continue For
                            Result.Add(ConnectorParent)
                        End If
                    Next
                Next
            Next
        Catch ex As Exception
            Result = New List(Of VeltaNoObject)
        End Try
        Return Result
    End Function

#End Region

#Region "Cash Update Management"

    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' Connection and number caches are cleared only after the base reset returns True; a False
        ' is passed on and both caches survive.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedAssociatedConnections = Nothing
        _NumberPropertyDefinition = Nothing
        Return True
    End Function


    ''' <summary>
    ''' The branch counts as indirectly selected when the base says so or when the source object is,
    ''' by reference, one of its associated connections.
    ''' </summary>
    Public Overrides Function ExtendedSelectedIndirect(SourceVeltaNoObject As VeltaNoObject) As Boolean
        If MyBase.ExtendedSelectedIndirect(SourceVeltaNoObject) Then Return True
        For Each NetConnection As VeltaNoConnection In AssociatedConnections.List
            If NetConnection Is SourceVeltaNoObject Then Return True
        Next
        Return False
    End Function

#End Region

End Class
