' Models a connector pin that owns two connection ports and normally lives under a connector,
' whose pin list gives the pin its index and numbering values. The two ports are created and
' linked back with a "GroupedIn" relation when the pin is built. The port, grouped-port and Number
' caches fill on first read; ResetCashedValues and the child add and remove hooks clear them, so
' later reads rebuild them from Children. A pin pasted onto a sheet is moved under a connector
' that is found, created or picked by the user, and is deleted if none results. The query,
' navigation and label helpers walk from ports to linked connection points, then to connections,
' wires or overlapping graphical pins.
#Region "Imports directives"
Imports System.Xml
Imports WW.Cad.Drawing
Imports WW
Imports System.IO
Imports WW.Cad.Base
Imports WW.Cad.Model
Imports WW.Cad.Model.Objects
Imports WW.Cad.Model.Entities
Imports WW.Cad.Geometry
Imports System.Math
Imports System.Reflection.Emit
#End Region 'Imports directives

''' <summary>
''' A connector pin that groups exactly two connection ports and normally sits under a
''' VeltaNoConnector. Its ports, grouped ports and number are cached and rebuilt after resets.
''' </summary>
Public Class VeltaNoConnectorPin
    Inherits VeltaNoConnectionPortGroup

#Region "Editor links"
#End Region 'Editor links

#Region "Events raising"
#End Region 'Events raising

#Region "Events receiving"
#End Region 'Events receiving

#Region "Override standard methods"
#End Region 'Override standard methods

#Region "Variables declaration"
    ''' <summary>
    ''' First port of the pin. It is set when the pin is built, or found again by ConnectionPort1 as
    ''' the first grouped port after a reset or a child change clears it.
    ''' </summary>
    Protected _CashedConnectionPort1 As VeltaNoConnectionPort = Nothing
    ''' <summary>
    ''' Second port of the pin. It is set when the pin is built, or found again by ConnectionPort2
    ''' as the second grouped port after it has been cleared.
    ''' </summary>
    Protected _CashedConnectionPort2 As VeltaNoConnectionPort = Nothing
    ''' <summary>
    ''' Last Number value read. It is only used while _CashedNumberPropertyDefinition is not
    ''' Nothing, because the Number getter reads the value again whenever that definition is
    ''' Nothing.
    ''' </summary>
    Protected _CashedNumber As String = ""
    ''' <summary>
    ''' Works as the validity flag for _CashedNumber. Setting it to Nothing, as the reset, the
    ''' Number setter and UpdateCashedProperty do, makes the next Number read fetch the stored value
    ''' again.
    ''' </summary>
    Protected _CashedNumberPropertyDefinition As VeltaNoPropertyDefinition = Nothing
#End Region 'Variables declaration

#Region "OLE automation accessible methods"
#End Region 'OLE automation accessible methods

#Region "Public Shared methods"
#End Region 'Public Shared methods

#Region "Friend Shared methods"
#End Region 'Friend Shared methods

#Region "Public methods accessible through OLE automation"
#End Region 'Public methods accessible through OLE automation

#Region "Generated Constructors & destructors"
    ''' <summary>
    ''' This constructor should be used to instantiate a class before its definition is read
    ''' </summary>
    ''' <param name="BlankCreationFlag">An instance of the object creation helper that can be ignored but that is required in the object creation process</param>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        ' No ports are created here. They come from the definition read afterwards, and the port
        ' getters rebuild them from Children when first read.
        MyBase.New(BlankCreationFlag)
        'Temporary code number SCG0000 - Please do not modify this line or this code might be regenerated
        'Temporary code number SCG0000 - Please do not modify this line or this code might be regenerated
    End Sub
    ''' <summary>
    ''' This constructor should be used to instantiate a new class when its definition is already known (Would not be called when reading a Xml file)
    ''' </summary>
    ''' <param name="ParentConnector">A concrete instance of VeltaNoConnector; Defines the value for the "Parent connector" OLE automation accessible property of this VeltaNoConnectorPin object</param>
    ''' <param name="ClassName">A String; Specifies the name of the class of the object to be created, the default value for this parameter is "Connector pin"</param>
    ''' <param name="Type">A String; Defines as a text value a type name as a means to broadly classify the Connector pin objects, the default value for this parameter is "Pin"</param>
    ''' <param name="FlowThrough">A Boolean; Defines the value for the "In-Out flow through" OLE automation accessible property of this VeltaNoConnectorPin object, the default value for this parameter is True</param>
    ''' <param name="IsSystem">A Boolean; Defines the value for the "Included in the definition" OLE automation accessible property of this VeltaNoConnectorPin object, the default value for this parameter is False</param>
    ''' <param name="ReadOnly">A Boolean; Defines the value for the "Set as read-only" OLE automation accessible property of this VeltaNoConnectorPin object, the default value for this parameter is False</param>
    ''' <param name="FromDerivedClass">A Boolean; When set to True, the parent object is not raising any events related to changes in the children collection, when it is set to False (default), appropriate newly instantiated object event is raised</param>
    ''' <param name="ReferenceWorkBlock">A concrete instance of VeltaNoWorkBlock; the initialisation of this object could be based on the specified referenced work block</param>
    Public Sub New(ByVal ParentConnector As VeltaNoConnector, _
                   Optional ByVal ClassName As String = "Connector pin", _
                   Optional ByVal Type As String = "Pin", _
                   Optional ByVal FlowThrough As Boolean = True, _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False, _
                   Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing)
        ' The base is given True where this constructor takes FromDerivedClass, and Nothing for
        ' the work block. This way the parent's child-added event is raised further down, once
        ' both ports exist, and not by the base.
        MyBase.New(ParentConnector, ClassName, Type, FlowThrough, IsSystem, [ReadOnly], True, Nothing)
        ' A failed base creation leaves the object without ports and without any child-added event
        ' raised.
        If CreationError Then Return
        'Add your own initialisation code here section generated:True editable:True
        InitialiseJunctionCreation(ReferenceWorkBlock)
        'Temporary code number SCG0000 - Please do not modify this line or this code might be regenerated
        If Not FromDerivedClass Then MyBase.Parent(False).RaiseEvent_ObjectChildAdded(Me)
        'Add your own initialisation code after the event is raised section generated:True editable:True
        'Temporary code number SCG0000 - Please do not modify this line or this code might be regenerated
    End Sub
#End Region 'Generated Constructors & destructors

#Region "Generated Class defining Database properties"
#End Region 'Generated Class defining Database properties

#Region "Generated UI Properties"
#End Region 'Generated UI Properties

#Region "Generated Overriden methods"
#End Region 'Generated Overriden methods

#Region "Generated raising events methods"
#End Region 'Generated raising events methods

#Region "Generated OLE automation Methods"
#End Region 'Generated OLE automation Methods

#Region "Generated OLE automation Properties"
#End Region 'Generated OLE automation Properties

#Region "Generated serialization"
#End Region 'Generated serialization

#Region "Manually writen code"

#Region "Methods"
    ''' <summary>
    ''' Each port is created with this pin as its parent and then linked to the pin as "GroupedIn".
    ''' This lets a derived class replace the way its ports are made.
    ''' </summary>
    Protected Overridable Sub InitialiseJunctionCreation(ByVal ReferenceWorkBlock As VeltaNoWorkBlock)
        _CashedConnectionPort1 = New VeltaNoConnectionPort(Me, "Connection port", Nothing, False, False, False)
        _CashedConnectionPort2 = New VeltaNoConnectionPort(Me, "Connection port", Nothing, False, False, False)
        ' The links go through the ConnectionPort properties. These return the fields set just
        ' above or, if those have been cleared meanwhile, the matching entries among the grouped
        ' ports.
        Dim LinkedPort1 As VeltaNoRelationalLink = ConnectionPort1.LinkWith(Me, "GroupedIn", Nothing, True)
        Dim LinkedPort2 As VeltaNoRelationalLink = ConnectionPort2.LinkWith(Me, "GroupedIn", Nothing, True)
    End Sub

#End Region 'Methods

#Region "Properties"
    ''' <summary>
    ''' Nothing whenever the parent is not a connector, for instance while a pasted pin still sits
    ''' on a sheet.
    ''' </summary>
    Public ReadOnly Property ParentConnector() As VeltaNoConnector
        Get
            Return TryCast(MyBase.Parent(False), VeltaNoConnector)
        End Get
    End Property
    ''' <summary>
    ''' Takes the first entry of GroupedConnectionPorts, in Children order, and keeps it. The result
    ''' is Nothing when the pin has no port children.
    ''' </summary>
    Public ReadOnly Property ConnectionPort1() As VeltaNoConnectionPort
        Get
            If _CashedConnectionPort1 Is Nothing Then
                For Each Port As VeltaNoConnectionPort In GroupedConnectionPorts.List
                    _CashedConnectionPort1 = Port
                    Exit For
                Next Port
            End If
            Return _CashedConnectionPort1
        End Get
    End Property
    ''' <summary>
    ''' Counts the grouped ports and keeps the second one. With one port or none the result is
    ''' Nothing. With three ports, the second is returned and the third is never reached.
    ''' </summary>
    Public ReadOnly Property ConnectionPort2() As VeltaNoConnectionPort
        Get
            If _CashedConnectionPort2 Is Nothing Then
                Dim IterationCount As Integer = 0
                For Each Port As VeltaNoConnectionPort In GroupedConnectionPorts.List
                    IterationCount += 1
                    If IterationCount = 2 Then
                        _CashedConnectionPort2 = Port
                        Exit For
                    End If
                Next Port
            End If
            Return _CashedConnectionPort2
        End Get
    End Property
    ''' <summary>
    ''' Rebuilt from Children after every reset. Only VeltaNoConnectionPort children are kept,
    ''' each stored with an empty value.
    ''' </summary>
    Public Overrides ReadOnly Property GroupedConnectionPorts() As VeltaNoDictionary
        Get
            ' Rebuilt only when the field has been cleared, which happens on reset or when a child
            ' is added or removed.
            If _CashedGroupedConnectionPorts Is Nothing Then
                _CashedGroupedConnectionPorts = New VeltaNoDictionary
                For Each Child As VeltaNoObject In Children.List
                    Dim ConnectionPort As VeltaNoConnectionPort = TryCast(Child, VeltaNoConnectionPort)
                    If ConnectionPort IsNot Nothing Then _CashedGroupedConnectionPorts.Add(ConnectionPort, "")
                Next Child
            End If
            Return _CashedGroupedConnectionPorts
        End Get
    End Property
    ''' <summary>
    ''' A root pin shows its catalogue ID when that ID is not blank, and otherwise its class name.
    ''' In every other case the label is the Number. If the root pin's catalogue ID is blank and its
    ''' class is Nothing, it also falls through to the Number.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            If IsRootObject Then
                If CatalogueIDProperty IsNot Nothing Then
                    Dim RetValue As String = CatalogueIDProperty.GetValue(Me, True)
                    If RetValue.Trim <> "" Then Return RetValue
                    If [Class] IsNot Nothing Then Return [Class].Name
                End If
            End If
            DisplayedLabel = Me.Number
            If UseExtendedLabel Then
                ' The extended label puts the parent connector's default-property text in front.
                ' For example, "X1" with Number "3" gives "X1 - 3". When there is no parent
                ' connector, only the Number is shown.
                If ParentConnector IsNot Nothing Then DisplayedLabel = ParentConnector(False) + " - " + DisplayedLabel
            End If
        End Get
    End Property
    Public Property Number() As String
        Get
            ' The definition and the value are fetched together, so after one read later reads
            ' return the cached string until the definition is cleared.
            If _CashedNumberPropertyDefinition Is Nothing Then
                _CashedNumberPropertyDefinition = [Class]("Number", True)
                _CashedNumber = _CashedNumberPropertyDefinition.GetValue(Me, True)
            End If
            Return _CashedNumber
        End Get
        Set(value As String)
            ' The definition is looked up fresh for the write and then set to Nothing. The next
            ' Get therefore reads back the stored value instead of returning the old cached
            ' string.
            _CashedNumberPropertyDefinition = [Class]("Number", True)
            _CashedNumberPropertyDefinition.SetValue(Me, value, True, False)
            _CashedNumberPropertyDefinition = Nothing
        End Set
    End Property
#End Region 'Properties

#Region "Methods"
    ''' <summary>
    ''' Collects the direct children of the root work object that are connectors. The list is empty
    ''' when there is no root work object.
    ''' </summary>
    Private Function GetRootObjectConnectors() As List(Of VeltaNoConnector)
        Dim ConnectorsList As New List(Of VeltaNoConnector)
        If RootWorkObject Is Nothing Then Return ConnectorsList
        For Each ChildWorkObject As VeltaNoWorkObject In RootWorkObject.ChildrenWorkObjects.List
            Dim Connector As VeltaNoConnector = TryCast(ChildWorkObject, VeltaNoConnector)
            If Connector IsNot Nothing Then ConnectorsList.Add(Connector)
        Next ChildWorkObject
        Return ConnectorsList
    End Function
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        ' Connector assignment happens only when the pin was pasted straight onto a sheet. In
        ' every other case only the base handling runs.
        If TypeOf Parent(False) Is VeltaNoSheet Then
            Dim Connector As VeltaNoConnector = RootWorkObject.CurrentConnector
            If Connector Is Nothing Then
                Dim ConnectorsList As List(Of VeltaNoConnector) = GetRootObjectConnectors()
                ' With no connector under the root, a new one is created and made current. With
                ' exactly one, that one is used. With two or more, Connector stays Nothing and the
                ' user is asked to choose.
                Select Case ConnectorsList.Count
                    Case 0
                        ' If creation does not yield a VeltaNoConnector, Connector stays
                        ' Nothing and the dialog below is shown.
                        RootWorkObject.CurrentConnector = TryCast(VeltaNoWorkObject.CreateNewWorkObject(RootWorkObject, "Connector", Nothing, False), VeltaNoConnector)
                        Connector = RootWorkObject.CurrentConnector
                    Case 1
                        RootWorkObject.CurrentConnector = ConnectorsList(0)
                        Connector = RootWorkObject.CurrentConnector
                End Select
            End If
            If Connector Is Nothing Then
                Session.ShowMessage("The following dialog box will allow you to select the connector to which this pin(s) will be assigned to.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Dim ExplorerQueries As Dictionary(Of String, VeltaNoExplorerQuery) = RootWorkObject.Class.AllClassQueries(Nothing)
                Dim SelectConnectorQuery As VeltaNoExplorerQuery = Nothing
                ' If the class has no "All Connectors" query, the explorer is opened with a
                ' Nothing query.
                If ExplorerQueries.ContainsKey("All Connectors") Then SelectConnectorQuery = ExplorerQueries.Item("All Connectors")
                Dim ObjectsToConnect As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(RootWorkObject, 1, 2, "", SelectConnectorQuery, True, "", False, False, False, False)
                ' When the user cancels or selects nothing, the pin is deleted and the method
                ' returns before the base paste handling runs.
                If ObjectsToConnect Is Nothing OrElse ObjectsToConnect.Count = 0 Then
                    DeleteObject(True, True, False, False)
                    Return
                End If
                Dim ConnectorToConnect As VeltaNoWorkObject = TryCast(ObjectsToConnect.Item(0), VeltaNoWorkObject)
                ' Only the first selected object is used. It must belong to "Connector" or one of
                ' its subclasses; anything else deletes the pin.
                If ConnectorToConnect.Class.IsSubClassOf("Connector", True) Then
                    Connector = TryCast(ConnectorToConnect, VeltaNoConnector)
                Else
                    DeleteObject(True, True, False, False)
                    Return
                End If
            End If
            ' Adding the pin as a child of the connector moves it off the sheet, which makes
            ' ParentConnector valid from then on.
            If Connector IsNot Nothing Then Connector.AddAsChild(Me, True, Nothing, Nothing)
        End If
        ' The base handling runs for every paste that did not end in deletion, whether or not it
        ' happened on a sheet.
        MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
    End Sub
    ''' <summary>
    ''' When the pin has a parent connector, this is its position among that connector's pins, with
    ''' 0 passed as the fallback. It returns the base value when there is no connector or when the
    ''' lookup throws.
    ''' </summary>
    Public Overrides ReadOnly Property GroupPasteIndex() As Integer
        Get
            Try
                If ParentConnector Is Nothing Then Return MyBase.GroupPasteIndex
                Return PinIndex(0)
            Catch ex As Exception
                Return MyBase.GroupPasteIndex
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns MinimalIndex when there is no parent connector or the lookup throws. Otherwise it
    ''' returns the pin's position in the connector's ChildrenPins list.
    ''' </summary>
    Public ReadOnly Property PinIndex(Optional ByVal MinimalIndex As Integer = -1) As Integer
        Get
            Try
                If ParentConnector Is Nothing Then Return MinimalIndex
                Return ParentConnector.ChildrenPins.List.IndexOf(Me)
            Catch ex As Exception
                Return MinimalIndex
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Gathers, in order: the pin's own linked work blocks; the graphical lugs linked to
    ''' termination lugs connected to its ports; and the parent connector's linked work blocks.
    ''' Blocks from the parent connector whose ID is already present are skipped. The result stays
    ''' cached until it is reset.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects() As VeltaNoDictionary
        Get
            If _CashedNavigationObjects Is Nothing Then
                _CashedNavigationObjects = New VeltaNoDictionary
                For Each LinkedWorkBlock As VeltaNoWorkBlock In LinkedWorkBlocks.List
                    _CashedNavigationObjects.Add(LinkedWorkBlock, "")
                Next LinkedWorkBlock
                For Each ConnectionPort As VeltaNoConnectionPort In ConnectionPorts.List
                    For Each ConnectedTerminationLug As VeltaNoTerminationLug In ConnectionPort.ConnectedTerminationLugs.List
                        For Each WorkBlock As VeltaNoWorkBlock In ConnectedTerminationLug.LinkedWorkBlocks.List
                            Dim ConnectedLug As VeltaNoGraphicalLug = TryCast(WorkBlock, VeltaNoGraphicalLug)
                            If ConnectedLug IsNot Nothing Then _CashedNavigationObjects.Add(ConnectedLug, "")
                        Next WorkBlock
                    Next ConnectedTerminationLug
                Next ConnectionPort
                If ParentConnector IsNot Nothing Then
                    For Each ParentConnectorLinkedWorkBlock As VeltaNoWorkBlock In ParentConnector.LinkedWorkBlocks.List
                        If Not _CashedNavigationObjects.ContainsKey(ParentConnectorLinkedWorkBlock.ID) Then _CashedNavigationObjects.Add(ParentConnectorLinkedWorkBlock, "")
                    Next ParentConnectorLinkedWorkBlock
                End If
            End If
            Return _CashedNavigationObjects
        End Get
    End Property
    ''' <summary>
    ''' Looks through the connection points of the pin's linked work blocks for overlapping points
    ''' on a different graphical connector pin, and returns the first such pin's represented pin. It
    ''' returns Nothing if there is no match or if anything in the walk throws.
    ''' </summary>
    Public ReadOnly Property ConnectedConnectorPin() As VeltaNoConnectorPin
        Get
            Try
                For Each Port As VeltaNoConnectionPort In ConnectionPorts.List
                    For Each WorkBlock As VeltaNoWorkBlock In LinkedWorkBlocks.List
                        For Each ThisConnectionPoint As VeltaNoConnectionPoint In WorkBlock.ConnectionPoints.List
                            For Each ConnectedPoint As VeltaNoConnectionPoint In ThisConnectionPoint.GetOverlappingConnectionPoints.List
                                If ConnectedPoint IsNot Me Then
                                    Dim ConnectedGraphicalPin As VeltaNoGraphicalConnectorPin = TryCast(ConnectedPoint.ParentWorkBlock, VeltaNoGraphicalConnectorPin)
                                    ' Skipping the block being scanned keeps a graphical pin from
                                    ' matching its own overlapping points.
                                    If ConnectedGraphicalPin IsNot Nothing AndAlso ConnectedGraphicalPin IsNot WorkBlock AndAlso ConnectedGraphicalPin.RepresentedPin IsNot Nothing Then Return ConnectedGraphicalPin.RepresentedPin
                                End If
                            Next ConnectedPoint
                        Next ThisConnectionPoint
                    Next WorkBlock
                Next Port
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' If the base reports False, this returns False and leaves this class's caches as they are.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedConnectionPort1 = Nothing
        _CashedConnectionPort2 = Nothing
        _CashedGroupedConnectionPorts = Nothing
        ' Clearing only the definition is enough to make Number re-read its value; _CashedNumber
        ' is overwritten on that next read.
        _CashedNumberPropertyDefinition = Nothing
        Return True
    End Function
    ''' <summary>
    ''' A new child may be a port, so the port caches are rebuilt on the next read. The Number cache
    ''' is kept.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        _CashedConnectionPort1 = Nothing
        _CashedConnectionPort2 = Nothing
        _CashedGroupedConnectionPorts = Nothing
    End Sub
    ''' <summary>
    ''' A removed port must not stay cached, so the port caches are cleared here too.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        _CashedConnectionPort1 = Nothing
        _CashedConnectionPort2 = Nothing
        _CashedGroupedConnectionPorts = Nothing
    End Sub
    ''' <summary>
    ''' Joins the displayed numbers of the connections reached from each port's linked connection
    ''' point, leaving out empty and repeated labels. For example, connections labelled "W1", "W2",
    ''' "W1" give "W1/W2".
    ''' </summary>
    Private Function GetConnectedWireTextValues(Optional ByVal Separator As String = "/") As String
        Dim ResultString As String = ""
        For Each ConnectionPort As VeltaNoConnectionPort In ConnectionPorts.List
            If ConnectionPort.LinkedConnectionPoint IsNot Nothing Then
                Dim ConnectionsDictionary As Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection) = ConnectionPort.LinkedConnectionPoint.GetConnectedConnections(False)
                For Each ConnectionPoint As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In ConnectionsDictionary
                    Dim Connection As VeltaNoConnection = ConnectionPoint.Value
                    Dim ConnectedElementLabel As String = Connection.GetDisplayedNumber
                    ' Same whole-label test as in GetConnectedConnectionTextValues. A label
                    ' already gathered, or an empty one, is not added again.
                    If ConnectedElementLabel <> "" AndAlso Array.IndexOf(ResultString.Split(New String() {Separator}, StringSplitOptions.None), ConnectedElementLabel) < 0 Then
                        If ResultString.Trim <> "" Then ResultString += Separator
                        ResultString += ConnectedElementLabel
                    End If
                Next ConnectionPoint
            End If
        Next ConnectionPort
        Return ResultString
    End Function
    ''' <summary>
    ''' Adds to the caller's ResultString, by reference, the label of each port represented at the
    ''' points connected to SidePort, leaving SidePort itself out. A separator is added only when
    ''' the string is not blank. Labels are not checked for repeats.
    ''' </summary>
    Private Function GetConnectedElements(ByVal SidePort As VeltaNoConnectionPort, ByRef ResultString As String, ByVal Separator As String, Optional ByVal FlowThrough As Boolean = False) As List(Of VeltaNoObject)
        Dim RetList As New List(Of VeltaNoObject)
        If SidePort.LinkedConnectionPoint IsNot Nothing Then
            For Each ConnectedPoint As VeltaNoConnectionPoint In SidePort.LinkedConnectionPoint.GetConnectedConnectionPoints(Nothing, Nothing, FlowThrough, False)
                If ConnectedPoint.RepresentedConnectionPort IsNot Nothing AndAlso ConnectedPoint.RepresentedConnectionPort IsNot SidePort Then
                    RetList.Add(ConnectedPoint.RepresentedConnectionPort)
                    If ResultString.Trim <> "" Then ResultString += Separator
                    ResultString += ConnectedPoint.RepresentedConnectionPort(True)
                End If
            Next ConnectedPoint
        End If
        Return RetList
    End Function
    ''' <summary>
    ''' Holds zero, one or two entries, depending on which of the ports exist.
    ''' </summary>
    Private Function GetPorts() As List(Of VeltaNoObject)
        Dim RetList As New List(Of VeltaNoObject)
        If ConnectionPort1 IsNot Nothing Then RetList.Add(ConnectionPort1)
        If ConnectionPort2 IsNot Nothing Then RetList.Add(ConnectionPort2)
        Return RetList
    End Function
    ''' <summary>
    ''' This pin is the only candidate. When it is compatible, the given point group is linked to it
    ''' as "Represents" and the pin is returned. Otherwise the result is Nothing and no link is
    ''' made.
    ''' </summary>
    Public Overrides Function LinkWithCompatibleConnectionPortGroup(ByVal ConnectionPointGroupToLinkWith As VeltaNoConnectionPointGroup) As VeltaNoConnectionPortGroup
        Dim CompatibleConnectionPortGroups As New List(Of VeltaNoConnectionPortGroup)
        If IsCompatibleWith(ConnectionPointGroupToLinkWith) Then CompatibleConnectionPortGroups.Add(Me)
        Dim SelectedConnectionPortGroup As VeltaNoConnectionPortGroup = Nothing
        If CompatibleConnectionPortGroups.Count > 0 Then
            SelectedConnectionPortGroup = CompatibleConnectionPortGroups(0)
            ConnectionPointGroupToLinkWith.LinkWith(SelectedConnectionPortGroup, "Represents", Nothing, True)
        End If
        Return SelectedConnectionPortGroup
    End Function
    ''' <summary>
    ''' Any point group whose class is "Pin", or a subclass of it, counts as compatible.
    ''' </summary>
    Public Overrides Function IsCompatibleWith(ByVal ConnectionPointGroup As VeltaNoConnectionPointGroup) As Boolean
        If ConnectionPointGroup.Class.IsSubClassOf("Pin", True) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' When the property that changed is the Number definition, the definition is dropped so the
    ''' next Number read fetches the new value.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        If ReferencePropertyDefinition Is _CashedNumberPropertyDefinition Then _CashedNumberPropertyDefinition = Nothing
    End Sub
    ''' <summary>
    ''' Each case compares against an upper-cased literal, so BaseQuery must arrive upper-cased to
    ''' match. Names this class does not handle go to the base.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Select Case BaseQuery
            Case "GetConnectedWire".ToUpper
                QueryResult.ResultList = GetConnectedWire()
            Case "GetConnectedWireTextValues".ToUpper
                ' The "GetConnectedWireTextValues" query returns connection labels joined with
                ' "/". It puts that text into the result's default property instead of its list.
                QueryResult(True) = GetConnectedConnectionTextValues("/")
            Case "GetConnectedThroughWires".ToUpper
                QueryResult.ResultList = GetConnectedThroughWires()
            Case "GetConnectedConnectorPin".ToUpper
                QueryResult.ResultList = GetConnectedConnectorPin()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function
    ''' <summary>
    ''' Wraps ConnectedConnectorPin in a list that holds one entry, or none when no pin is found.
    ''' </summary>
    Public Function GetConnectedConnectorPin() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        Dim LinkedIOConnectorPin As VeltaNoConnectorPin = ConnectedConnectorPin
        If LinkedIOConnectorPin IsNot Nothing Then ResultList.Add(LinkedIOConnectorPin)
        Return ResultList
    End Function
    ''' <summary>
    ''' For every wire reached from this pin, collects the ports at its other ends that do not
    ''' belong to this pin. A single wire adds all such raw connected ports. A wire adds its source
    ''' port, or its destination port only when the source is Nothing or is one of this pin's ports.
    ''' </summary>
    Private Function GetConnectedThroughWires() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        For Each ConnectedWire As VeltaNoObject In GetConnectedWire()
            Dim SingleWire As VeltaNoSingleWire = TryCast(ConnectedWire, VeltaNoSingleWire)
            Dim Wire As VeltaNoWire = TryCast(ConnectedWire, VeltaNoWire)
            Select Case True
                Case SingleWire IsNot Nothing
                    For Each ConnectedPort As VeltaNoConnectionPort In SingleWire.GetRawConnectedPorts
                        If Not ConnectionPorts.ContainsKey(ConnectedPort.ID) Then ResultList.Add(ConnectedPort)
                    Next ConnectedPort
                Case Wire IsNot Nothing
                    Select Case True
                        Case Wire.SourceConnectedPort(True) IsNot Nothing AndAlso Not ConnectionPorts.ContainsKey(Wire.SourceConnectedPort(True).ID)
                            ResultList.Add(Wire.SourceConnectedPort(True))
                        Case Wire.DestinationConnectedPort(True) IsNot Nothing AndAlso Not ConnectionPorts.ContainsKey(Wire.DestinationConnectedPort(True).ID)
                            ResultList.Add(Wire.DestinationConnectedPort(True))
                    End Select
            End Select
        Next ConnectedWire
        Return ResultList
    End Function
    ''' <summary>
    ''' Collects the wires and the single-wire net branches associated with every connection at each
    ''' port's linked connection point. Nothing removes repeats, so a wire reached through two
    ''' connections appears twice.
    ''' </summary>
    Private Function GetConnectedWire() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        For Each Port As VeltaNoConnectionPort In ConnectionPorts.List
            If Port.LinkedConnectionPoint IsNot Nothing Then
                Dim ConnectionsDictionary As Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection) = Port.LinkedConnectionPoint.GetConnectedConnections(False)
                For Each ConnectionPoint As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In ConnectionsDictionary
                    Dim Connection As VeltaNoConnection = ConnectionPoint.Value
                    For Each Wire As VeltaNoWire In Connection.AssociatedWires(Nothing).List
                        ResultList.Add(Wire)
                    Next Wire
                    For Each NetBranch As VeltaNoNetBranch In Connection.AssociatedNetBranches.List
                        Dim SingleWire As VeltaNoSingleWire = TryCast(NetBranch, VeltaNoSingleWire)
                        If SingleWire IsNot Nothing Then ResultList.Add(SingleWire)
                    Next NetBranch
                Next ConnectionPoint
            End If
        Next Port
        Return ResultList
    End Function
    ''' <summary>
    ''' Builds the text returned by the wire-text query. Labels are taken in port order, then in
    ''' connection order.
    ''' </summary>
    Private Function GetConnectedConnectionTextValues(Optional ByVal Separator As String = "/") As String
        Dim ResultString As String = ""
        For Each ConnectionPort As VeltaNoConnectionPort In ConnectionPorts.List
            If ConnectionPort.LinkedConnectionPoint IsNot Nothing Then
                Dim ConnectionsDictionary As Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection) = ConnectionPort.LinkedConnectionPoint.GetConnectedConnections(False)
                For Each ConnectionPoint As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In ConnectionsDictionary
                    Dim Connection As VeltaNoConnection = ConnectionPoint.Value
                    Dim ConnectedElementLabel As String = Connection.GetDisplayedNumber
                    ' The duplicate test compares whole labels between separators. With
                    ' "W12" already present, a label "W1" is still added; an empty one is not.
                    If ConnectedElementLabel <> "" AndAlso Array.IndexOf(ResultString.Split(New String() {Separator}, StringSplitOptions.None), ConnectedElementLabel) < 0 Then
                        If ResultString.Trim <> "" Then ResultString += Separator
                        ResultString += ConnectedElementLabel
                    End If
                Next ConnectionPoint
            End If
        Next ConnectionPort
        Return ResultString
    End Function
    ''' <summary>
    ''' If the paste target is in the same root, the pin goes back under its current connector. If
    ''' the root differs, a graphical grouping target is kept, and otherwise the matching connector
    ''' in the target root is looked up. A pin with no connector keeps the primary parent.
    ''' </summary>
    Public Overrides Function GetSecondaryPasteParent(ByVal PrimaryPasteParent As VeltaNoObject) As VeltaNoObject
        If ParentConnector IsNot Nothing Then
            If PrimaryPasteParent.RootObject Is RootObject Then
                Return ParentConnector
            Else
                Select Case True
                    Case TypeOf PrimaryPasteParent Is VeltaNoGraphicalGrouping
                        Return PrimaryPasteParent
                    Case Else
                        Return VeltaNoConnector.GetAssociatedConnector(PrimaryPasteParent.RootWorkObject, ParentConnector)
                End Select
            End If
        End If
        Return PrimaryPasteParent
    End Function
#End Region 'Methods

#Region "Ribbon items"
    ''' <summary>
    ''' Adds a large "Explore connector" item to the Home tab's OpenView section, on top of the
    ''' items the base template provides.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        Dim Tab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim OpenViewSection As VeltaNoRibbonTabSection = Tab.GetOrCreateSection("OpenView", "")
        OpenViewSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, cstExploreConnector, VeltaNoRibbonItem.Sizes.Large, "Explore connector", Me, cstExploreConnector, True, False, Nothing, False, "")
        Return UIMenuAndRibbonTemplate
    End Function
    ''' <summary>
    ''' Handles the pin's own ribbon call. Every other call goes to the base.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstExploreConnector
                ExploreConnector()
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub
#End Region 'Ribbon items

#Region "Functions and Sub"
    ''' <summary>
    ''' Does nothing when the pin is not under a connector.
    ''' </summary>
    Private Sub ExploreConnector()
        If ParentConnector IsNot Nothing Then ParentConnector.Explore("")
    End Sub
    ''' <summary>
    ''' After the base deletion, the user is offered deletion of the parent connector if the
    ''' connector is still valid and has no pins and no linked work blocks left. Passing
    ''' ConfirmationMessage as False skips that question.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional RaiseRefresh As Boolean = True, Optional ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
        If ConfirmationMessage AndAlso ParentConnector IsNot Nothing AndAlso ParentConnector.IsValid(False, False) AndAlso ParentConnector.ChildrenPins.Count = 0 AndAlso ParentConnector.LinkedWorkBlocks.Count = 0 Then
            If Session.ShowMessage("This was the last used pin for connector <strong>" + ParentConnector(False) + "</strong>.  Do you wish to delete this connector?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                ParentConnector.DeleteObject(True, True, False, False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' The empty override keeps the base locate behaviour from running for a pin.
    ''' </summary>
    Public Overrides Sub Locate(ByVal SourceLocation As VeltaNoLocation)

    End Sub
    ''' <summary>
    ''' Without a connector argument, the user picks one through the root's "All Connectors" query.
    ''' The result is Nothing when there is no UI, no query, no selection or no connector. It is Me
    ''' when the pin is already under that connector; otherwise the connector's AssignConnectorPin
    ''' result is returned.
    ''' </summary>
    Public Function AssignToConnector(Optional ByVal Connector As VeltaNoConnector = Nothing) As VeltaNoConnectorPin
        If Connector Is Nothing Then
            If Session.ActiveUI IsNot Nothing AndAlso RootObject IsNot Nothing Then
                If RootObject.ExplorerQueries(Nothing).ContainsKey("All Connectors") Then
                    Dim ConnectorQuery As VeltaNoExplorerQuery = RootObject.ExplorerQueries(Nothing).Item("All Connectors")
                    Dim SelectedConnectors As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(RootObject, 1, 2, "", ConnectorQuery, True, "", False, False, False, False)
                    If SelectedConnectors IsNot Nothing AndAlso SelectedConnectors.Count > 0 Then
                        Connector = TryCast(SelectedConnectors(0), VeltaNoConnector)
                    End If
                End If
            End If
        End If
        If Connector Is Nothing Then Return Nothing
        If Connector Is ParentConnector Then Return Me
        Return Connector.AssignConnectorPin(Me, -1)
    End Function
    ''' <summary>
    ''' The first-level label is always the short label, without the connector prefix.
    ''' </summary>
    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        Return Me.DisplayedLabel(False)
    End Function
    ''' <summary>
    ''' Takes IDs from the list of values named by the parent connector and returns the first one
    ''' whose trimmed text is not already in WorkIDDictionary. For example, with values "1", "2",
    ''' "3" and "1", "2" in use, the result is "3". Base numbering is used when there is no
    ''' connector, no named list, or no free value.
    ''' </summary>
    Protected Overrides Function GetNextValidIDValue(ByVal IDProperty As VeltaNoInterfaces.IVeltaNoValueHolder, ByVal NumberingFormat As VeltaNoNumberingFormat, ByVal WorkIDDictionary As System.Collections.Generic.Dictionary(Of String, VeltaNoWorkObject), Optional ByVal ReferenceObject As VeltaNoWorkObject = Nothing, Optional ByRef StoredOrderNumber As String = "") As String
        If ParentConnector Is Nothing Then Return MyBase.GetNextValidIDValue(IDProperty, NumberingFormat, WorkIDDictionary, ReferenceObject, StoredOrderNumber)
        Dim ConnectorNumberingListOfValues As VeltaNoListOfValues = Nothing
        Dim ConnectorNumberingListOfValuesName As String = ParentConnector.ConnectorPinNumberingListOfValuesName.Trim
        If ConnectorNumberingListOfValuesName <> "" Then
            If Environment(True).ListOfValues.ContainsKey(ConnectorNumberingListOfValuesName) Then
                ConnectorNumberingListOfValues = Environment(True).ListOfValues.Item(ConnectorNumberingListOfValuesName)
            End If
        End If
        If ConnectorNumberingListOfValues Is Nothing Then Return MyBase.GetNextValidIDValue(IDProperty, NumberingFormat, WorkIDDictionary, ReferenceObject, StoredOrderNumber)
        For Each LOVValue As String In ConnectorNumberingListOfValues.ValuesArray
            If Not WorkIDDictionary.ContainsKey(LOVValue.Trim) Then Return LOVValue
        Next LOVValue
        Return MyBase.GetNextValidIDValue(IDProperty, NumberingFormat, WorkIDDictionary, ReferenceObject, StoredOrderNumber)
    End Function

#End Region 'Functions and Sub

#Region "Overriden standard methods"
    ''' <summary>
    ''' After the base deleted event, a terminal strip parent, if one is found, has its caches reset
    ''' together with its children's caches.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectDeleted(ByVal ParentObject As VeltaNoObject)
        MyBase.RaiseEvent_ObjectDeleted(ParentObject)
        If ParentTerminalStrip IsNot Nothing Then ParentTerminalStrip.ResetCashedValues(True, Nothing)
    End Sub
#End Region 'Overriden standard methods

#End Region 'Manually writen code

End Class
