' Represents a net that groups connections, reached through "ImplementedBy" links, and answers
' queries about what those connections reach. Connections, linked terminal junctions and child net
' branches are gathered lazily into cached dictionaries, and the port, IO, terminal and sheet
' lookups are all built from those caches. ResetCashedValues and ResetCachedLinksAndObjects clear
' the caches so they are rebuilt on next access. CreateNewEquipotential picks the concrete type
' from the class name. ResetConnectionGroup and MergeWith move connections onto a net and unlink
' the ones left out.
Imports System.Linq
Partial Public Class VeltaNoEquipotential
    Inherits VeltaNoWorkObject

#Region " Defines "
#Region " Const "
    ''' <summary>
    ''' Default class name used by the constructor and by CreateNewEquipotential when no class is
    ''' given.
    ''' </summary>
    Shadows Const _CLASSNAME As String = "Net"
#End Region

#Region " Attributes "
    ''' <summary>
    ''' Caches for LinkedJunctions and ChildrenNetBranches; Nothing means stale, and the property
    ''' getters rebuild them on next read.
    ''' </summary>
    Private _CashedLinkedJunctions As VeltaNoDictionary = Nothing
    Private _CashedChildrenNetBranches As VeltaNoDictionary = Nothing
#End Region
#End Region

#Region " Constructors & destructor "

    'Default constructor
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Builds the net through the base constructor and returns early if that failed. It then adopts
    ''' the given connections and raises ObjectChildAdded on the parent unless FromDerivedClass is
    ''' True.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject,
                   ByVal ConnectionGroup As List(Of VeltaNoConnection),
                   Optional ByVal ClassName As String = _CLASSNAME, Optional ByVal IsSystem As Boolean = False,
                   Optional ByVal [ReadOnly] As Boolean = False,
                   Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, ClassName, Nothing, IsSystem, [ReadOnly], True, Nothing, False, Nothing)
        If Me.CreationError Then Exit Sub
        Me.ResetConnectionGroup(ConnectionGroup)
        If Not FromDerivedClass Then
            'Raise Event
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' Connections linked to this net in the TO direction under "ImplementedBy"; linked objects
    ''' that are not connections are skipped. The result is sorted by global graphical position, and
    ''' the port, first-connection and navigation lookups all rely on that order.
    ''' </summary>
    ReadOnly Property AssociatedConnections As VeltaNoDictionary
        Get
            If _CashedAssociatedConnections Is Nothing Then
                _CashedAssociatedConnections = New VeltaNoDictionary
                Dim _AllObjects = Me.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.[TO], "ImplementedBy")
                Dim AllConnection As New VeltaNoDictionary
                For Each _Object In _AllObjects
                    Dim _Connection = TryCast(_Object, VeltaNoConnection)
                    If _Connection Is Nothing Then Continue For
                    AllConnection.Add(_Connection, "")
                Next
                _CashedAssociatedConnections = VeltaNoGraphicalObject.SortGraphicalObjectsBasedOnGlobalGraphicalPosition(AllConnection)
            End If
            Return _CashedAssociatedConnections
        End Get
    End Property

    ''' <summary>
    ''' Terminal junctions linked to this net in any direction under any link name. This cache is
    ''' cleared only by ResetCachedLinksAndObjects, not by ResetCashedValues.
    ''' </summary>
    Public ReadOnly Property LinkedJunctions As VeltaNoDictionary
        Get
            If _CashedLinkedJunctions Is Nothing Then
                _CashedLinkedJunctions = New VeltaNoDictionary
                For Each _Object In Me.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "")
                    Dim _Junction = TryCast(_Object, VeltaNoTerminalJunction)
                    If _Junction Is Nothing Then Continue For
                    _CashedLinkedJunctions.Add(_Junction, "")
                Next
            End If
            Return _CashedLinkedJunctions
        End Get
    End Property

    ''' <summary>
    ''' Picks the first connection on each sheet, in AssociatedConnections order. It is rebuilt on
    ''' every read and never cached. The first pass skips connections with HideConnectionNumber.
    ''' Example: hidden A and visible B on sheet 1 plus visible C on sheet 2 give B and C. If every
    ''' connection is hidden, the first pass adds nothing and a second pass includes hidden ones.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects As VeltaNoDictionary
        Get
            Dim UnicConnectionPerSheet As New VeltaNoDictionary
            Dim _FirstIteration As Boolean = True
            Do
                For Each _connection As VeltaNoConnection In Me.AssociatedConnections.List
                    If _connection.HideConnectionNumber And _FirstIteration Then Continue For
                    Dim _SheetHasAlreadyBeenAdded As Boolean = False
                    For Each _AddedConn As VeltaNoConnection In UnicConnectionPerSheet.List
                        ' Sheets are compared by reference, so two connections count as the same
                        ' sheet only if ParentSheet(True) returns the same object.
                        If _AddedConn.ParentSheet(True) Is _connection.ParentSheet(True) Then
                            _SheetHasAlreadyBeenAdded = True
                            Exit For
                        End If
                    Next
                    If _SheetHasAlreadyBeenAdded Then Continue For
                    UnicConnectionPerSheet.Add(_connection, "")
                Next
                ' Stops after a pass that found something, or after the second pass even if it
                ' found nothing, so the loop runs at most twice.
                If UnicConnectionPerSheet.Count > 0 OrElse Not _FirstIteration Then
                    Exit Do
                Else
                    _FirstIteration = False
                End If
            Loop
            Return UnicConnectionPerSheet
        End Get
    End Property

    ''' <summary>
    ''' Work-object children that are net branches; other children are ignored. The result is cached
    ''' until ResetCashedValues clears it.
    ''' </summary>
    ReadOnly Property ChildrenNetBranches As VeltaNoDictionary
        Get
            If Me._CashedChildrenNetBranches Is Nothing Then
                Me._CashedChildrenNetBranches = New VeltaNoDictionary
                For Each _NetObject As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
                    Dim _NetBranch = TryCast(_NetObject, VeltaNoNetBranch)
                    If _NetBranch IsNot Nothing Then Me._CashedChildrenNetBranches.Add(_NetBranch, "")
                Next
            End If
            Return Me._CashedChildrenNetBranches
        End Get
    End Property

    Overrides ReadOnly Property IsLocatable As Boolean
        Get
            'Can NOT be used as locator
            Return False
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Clears this net's caches only when the base reset reports success; a False from the base is
    ''' passed on and the caches are left as they are.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        Me._CashedAssociatedConnections = Nothing
        Me._CashedChildrenNetBranches = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Dispatches on the query name. GETCONNECTEDPORTS adds to the existing QueryResult, the other
    ''' listed queries replace its ResultList, and any other name goes to the base class.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim NewList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "GETCONNECTEDPORTS" : QueryResult = GetConnectedPorts(QueryResult)
            Case "GETFIRSTCONNECTION" : QueryResult.ResultList = GetFirstConnection()
            Case "GETCONNECTEDIOS" : QueryResult.ResultList = GetConnectedIOs()
            Case "GETCONNECTEDTERMINALS" : QueryResult.ResultList = GetConnectedTerminals()
            Case "GETNETBRANCHES" : QueryResult.ResultList = GetNetBranches(QueryParameters)
            Case Else : QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' A blank requested class falls back to "Net branch". Branches without a class are skipped,
    ''' and a branch matches when its class is that class or a subclass of it.
    ''' </summary>
    Private Function GetNetBranches(ByVal QueryParameters As VeltaNoQueryParameters) As List(Of VeltaNoObject)
        Dim NewList As New List(Of VeltaNoObject)
        Dim WantedClass = QueryParameters.Class
        If WantedClass.Trim = "" Then WantedClass = "Net branch"
        For Each _NetBranch As VeltaNoNetBranch In Me.ChildrenNetBranches.List
            If _NetBranch Is Nothing Then Continue For
            If _NetBranch.Class Is Nothing Then Continue For
            If _NetBranch.Class.IsSubClassOf(WantedClass, True) Then NewList.Add(_NetBranch)
        Next
        Return NewList
    End Function

    ''' <summary>
    ''' Collects the port group of each connected port when it is a PLC IO. A group is added once
    ''' per matching port, so an IO with several ports on the net appears several times.
    ''' </summary>
    Private Function GetConnectedIOs() As List(Of VeltaNoObject)
        Dim NewList As New List(Of VeltaNoObject)
        For Each _port As VeltaNoConnectionPort In Me.GetConnectedPorts.List
            If TypeOf _port.AssociatedConnectionPortGroup Is VeltaNoPLCIO Then NewList.Add(_port.AssociatedConnectionPortGroup)
        Next
        Return NewList
    End Function
    ''' <summary>
    ''' Maps each connected port to the terminal that owns its junction, skipping ports without a
    ''' junction or a parent terminal. As with IOs, a terminal reached by two ports is listed twice.
    ''' </summary>
    Private Function GetConnectedTerminals() As List(Of VeltaNoObject)
        Dim NewList As New List(Of VeltaNoObject)
        For Each _port As VeltaNoConnectionPort In Me.GetConnectedPorts.List
            Dim _Junction = _port.AssociatedJunction
            If _Junction Is Nothing Then Continue For
            If _Junction.ParentTerminal Is Nothing Then Continue For
            NewList.Add(_Junction.ParentTerminal)
        Next
        Return NewList
    End Function
    ''' <summary>
    ''' Returns a list holding at most one item: the first connection in sorted order, or nothing
    ''' when the net has no connections.
    ''' </summary>
    Function GetFirstConnection() As List(Of VeltaNoObject)
        Dim NewList As New List(Of VeltaNoObject)
        If Me.AssociatedConnections.Count > 0 Then NewList.Add(DirectCast(Me.AssociatedConnections.List(0), VeltaNoConnection))
        Return NewList
    End Function

    ''' <summary>
    ''' Query form: threads the same QueryResult through every connection's GetConnectedElements so
    ''' the results build up in one object.
    ''' </summary>
    Private Function GetConnectedPorts(ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        For Each _Connection As VeltaNoConnection In Me.AssociatedConnections.List
            QueryResult = _Connection.GetConnectedElements(QueryResult)
        Next
        Return QueryResult
    End Function
    ''' <summary>
    ''' Gathers the work-object ports reached by every connection, then adds both ports of each
    ''' linked terminal junction. The ID check keeps a port that is already present from being added
    ''' a second time.
    ''' </summary>
    Public Function GetConnectedPorts() As VeltaNoDictionary
        Dim ReturnedValue As New VeltaNoDictionary
        For Each _Connection As VeltaNoConnection In Me.AssociatedConnections.List
            ReturnedValue = _Connection.GetConnectedWorkObjectPorts(ReturnedValue, False)
        Next
        '
        For Each _junction As VeltaNoTerminalJunction In Me.LinkedJunctions.List
            If Not ReturnedValue.ContainsKey(_junction.ConnectionPort1.ID) Then ReturnedValue.Add(_junction.ConnectionPort1, "")
            If Not ReturnedValue.ContainsKey(_junction.ConnectionPort2.ID) Then ReturnedValue.Add(_junction.ConnectionPort2, "")
        Next
        '
        Return ReturnedValue
    End Function

    ''' <summary>
    ''' A Nothing group does nothing at all; no connection is unlinked. Otherwise each given
    ''' connection is pointed at this net. Every connection still linked here but absent from the
    ''' group is unlinked from "ImplementedBy", and its caches are reset.
    ''' </summary>
    Public Sub ResetConnectionGroup(ByVal ConnectionGroup As List(Of VeltaNoConnection))
        If ConnectionGroup Is Nothing Then Exit Sub
        For Each _connection As VeltaNoConnection In ConnectionGroup
            _connection.AssociatedEquipotential = Me
        Next
        '
        Dim NewConnectionGroups As New HashSet(Of VeltaNoConnection)(ConnectionGroup)
        For Each _Object In Me.LinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "").List
            Dim _Connection = TryCast(_Object, VeltaNoConnection)
            If _Connection Is Nothing Then Continue For
            If NewConnectionGroups.Contains(_Connection) Then Continue For
            Me.UnlinkFrom(_Connection, VeltaNoRelationalLink.LinkDirections.[TO], "ImplementedBy", True)
            _Connection.ResetCashedValues(True)
        Next
    End Sub

    ''' <summary>
    ''' Junctions come from links, so the junction cache is cleared alongside the base link caches,
    ''' and only when the base reset succeeds.
    ''' </summary>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) Then Return False
        Me._CashedLinkedJunctions = Nothing
        Return True
    End Function


    ''' <summary>
    ''' Starts from a fresh GetConnectedPorts result and drops ports whose group is flow-through;
    ''' ports with no group stay. It walks backward so that a removal does not shift items that have
    ''' not been visited yet.
    ''' </summary>
    Public Function GetNoneFlowThroughConnectedPorts() As VeltaNoDictionary
        Dim ReturnedValue As VeltaNoDictionary = Me.GetConnectedPorts
        Dim i As Integer
        For i = ReturnedValue.Count - 1 To 0 Step -1
            Dim _Port = DirectCast(ReturnedValue.List(i), VeltaNoConnectionPort)
            If _Port.AssociatedConnectionPortGroup Is Nothing Then Continue For
            If Not _Port.AssociatedConnectionPortGroup.FlowThrough Then Continue For
            ReturnedValue.Remove(_Port)
        Next
        Return ReturnedValue
    End Function

    ''' <summary>
    ''' Returns "" with no root work object, and also while the root is processing equipotentials
    ''' unless ModifyBuiltSystem is set; only otherwise does the base numbering run.
    ''' </summary>
    Public Overrides Function Renumber(Optional ReferenceObject As VeltaNoWorkObject = Nothing, Optional CurrentNumberingFormat As VeltaNoNumberingFormat = Nothing) As String
        If RootWorkObject IsNot Nothing Then
            If Not RootWorkObject.ProcessingEquipotentials OrElse RootWorkObject.ModifyBuiltSystem Then
                Return MyBase.Renumber(ReferenceObject, CurrentNumberingFormat)
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing if the class name is unknown or names "Cable shield". Harness is tested
    ''' before Cable, so a class under both becomes a harness. A harness is created only when the
    ''' viewer status call returns -1; otherwise Nothing is returned. ReferenceWorkBlock is used
    ''' only for cables.
    ''' </summary>
    Public Shared Function CreateNewEquipotential(ByVal Parent As VeltaNoObject, Optional ByVal ConnectionGroup As List(Of VeltaNoConnection) = Nothing, Optional ByVal ClassName As String = _CLASSNAME, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, Optional ByVal FromDerivedClass As Boolean = False) As VeltaNoEquipotential
        Dim NewClass = Parent.Environment(True).GetClassByName(ClassName)
        If NewClass Is Nothing Then Return Nothing
        If NewClass.Name = "Cable shield" Then Return Nothing
        Dim ReturnedValue As VeltaNoEquipotential = Nothing
        Select Case True
            Case NewClass.IsSubClassOf("Harness", True)
                If VeltaNoGlobalStuff.Session.GetViewerStatusForFunctionCall("CreateObject:Harness", False, 1) = -1 Then
                    ReturnedValue = New VeltaNoHarness(Parent, ClassName, ConnectionGroup, IsSystem, [ReadOnly], FromDerivedClass)
                End If
            Case NewClass.IsSubClassOf("Cable", True)
                ReturnedValue = New VeltaNoCable(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], FromDerivedClass, ConnectionGroup)
            Case Else
                ReturnedValue = New VeltaNoEquipotential(Parent, ConnectionGroup, ClassName, IsSystem, [ReadOnly], FromDerivedClass)
        End Select
        '
        Return ReturnedValue
    End Function

    ''' <summary>
    ''' Merging a net with itself is a no-op. The source's connections are reassigned to this net
    ''' through ResetConnectionGroup before the source is deleted.
    ''' </summary>
    Sub MergeWith(ByVal SourceEquipotential As VeltaNoEquipotential)
        If SourceEquipotential Is Me Then Exit Sub
        Dim NewConnectionGroup As New List(Of VeltaNoConnection)
        For Each _connection As VeltaNoConnection In Me.AssociatedConnections.List
            NewConnectionGroup.Add(_connection)
        Next
        '
        For Each _connection As VeltaNoConnection In SourceEquipotential.AssociatedConnections.List
            NewConnectionGroup.Add(_connection)
        Next
        '
        Me.ResetConnectionGroup(NewConnectionGroup)
        SourceEquipotential.DeleteObject(True, True, False, False)
    End Sub


    ''' <summary>
    ''' Re-sorts the connections with the connection-specific graphical sort, then returns the sheet
    ''' number of the first one that lies on a sheet. It returns "" when there are no connections or
    ''' none has a sheet.
    ''' </summary>
    Overrides Function GetSheetNumber(ByVal QueryParameters As VeltaNoQueryParameters) As String
        If AssociatedConnections.Count = 0 Then Return ""
        Dim AllConnections As New List(Of VeltaNoConnection)
        For Each _connection As VeltaNoConnection In AssociatedConnections.List
            AllConnections.Add(_connection)
        Next
        Dim NewDico = VeltaNoConnection.SortConnectionsBasedOnGraphicalPosition(AllConnections)
        For Each _connection As VeltaNoConnection In NewDico.List
            If _connection.ParentSheet(True) IsNot Nothing Then Return _connection.GetSheetNumber(QueryParameters)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' After the base reset, each connection is reset with the same ResetObjectsSoFar set, so an
    ''' object reached twice is handled through one shared record.
    ''' </summary>
    Public Overrides Sub ResetAfterUndo(ByRef ResetObjectsSoFar As HashSet(Of String), Optional ByRef ProcessedObjects As VeltaNoDictionary = Nothing)
        MyBase.ResetAfterUndo(ResetObjectsSoFar, ProcessedObjects)
        For Each _connection As VeltaNoConnection In AssociatedConnections.List
            _connection.ResetAfterUndo(ResetObjectsSoFar, ProcessedObjects)
        Next
    End Sub

    ''' <summary>
    ''' Walks the cached branch list from the end while deleting; non-branch entries are skipped.
    ''' </summary>
    Public Sub DeleteChildrenNetBranches()
        For i = ChildrenNetBranches.Count - 1 To 0 Step -1
            Dim _NetBranch = TryCast(ChildrenNetBranches.List(i), VeltaNoNetBranch)
            If _NetBranch Is Nothing Then Continue For
            _NetBranch.DeleteObject(True, False, True, False)
        Next
    End Sub

    ''' <summary>
    ''' Resets each connection's caches, children included, before the base raises the value-changed
    ''' event, so handlers see rebuilt values.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        Dim ModifiedObjects As New HashSet(Of VeltaNoGraphicalObject)
        For Each _Connection As VeltaNoConnection In Me.AssociatedConnections.List
            _Connection.ResetCashedValues(True)
        Next
        'Call SOP
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
    End Sub
#End Region
End Class
