''' <summary>
''' Represents a termination lug whose label and connections are taken from a connection port. The
''' port is either the lug's direct parent or the first port reached through a "LugConnection" link.
''' The displayed label, first-level label and work ID all show the port's label when one exists.
''' Navigation objects are extended with the work blocks of the port's parent work object and of its
''' connector. ConnectToPort lets the user pick a port through an explorer query chosen by the lug's
''' class. If the lug sits under a port, it is cut and pasted into its root work object before being
''' linked. A ribbon item and the "GETCONNECTEDPORT" query expose this behaviour.
''' </summary>
Public Class VeltaNoTerminationLug
    Inherits VeltaNoWorkObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ' ************************************************************************************************
    ' Description:
    '   - Create a new lug.
    ' ==> PARAMETERS:
    '   - Parent: the parent object (usually the Location).
    '   - ReferenceWorkBlock: The workblock this work object belongs to. 
    ' ************************************************************************************************
    Public Sub New(ByVal Parent As VeltaNoObject, _
                   Optional ByVal ClassName As String = "Termination lug", _
                   Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False)

        MyBase.New(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], True, Nothing, False, Nothing)

        ' When base construction failed, the constructor returns before notifying the parent, so
        ' no child-added event is raised for a broken object.
        If Me.CreationError Then Exit Sub
        ' A derived class passes True here so it can raise the child-added event itself after its
        ' own setup, and the event is raised only once.
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub

    ''' <summary>
    ''' The label equals GetWorkIDValue, so a connected lug shows the port's label rather than its
    ''' own number.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            DisplayedLabel = Me.GetWorkIDValue(False)
        End Get
    End Property

    Public ReadOnly Property ParentConnectionPort() As VeltaNoConnectionPort
        Get
            ParentConnectionPort = TryCast(Me.Parent(False), VeltaNoConnectionPort)
        End Get
    End Property

    Public ReadOnly Property ConnectedConnectionPort() As VeltaNoConnectionPort
        Get
            ' A lug placed directly under a port counts as connected to it, and its links are then
            ' not consulted.
            If ParentConnectionPort IsNot Nothing Then Return ParentConnectionPort

            ' Only FROM links of type "LugConnection" are searched, and the first one that is a
            ' connection port wins. If none matches, the property returns Nothing.
            For Each ConnectedObject In Me.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "LugConnection")
                Dim ConnectedPort As VeltaNoConnectionPort = TryCast(ConnectedObject, VeltaNoConnectionPort)
                If ConnectedPort IsNot Nothing Then Return ConnectedPort
            Next
        End Get
    End Property

    Public Overrides ReadOnly Property NavigationObjects() As VeltaNoDictionary
        Get
            ' The dictionary is built once and returned as it is on later calls, so work blocks
            ' linked afterwards appear only after the cache is cleared.
            If _CashedNavigationObjects IsNot Nothing Then Return _CashedNavigationObjects

            ' The base result becomes the cache, and the extra work blocks are added into that
            ' same dictionary.
            _CashedNavigationObjects = MyBase.NavigationObjects

            If Me.ConnectedConnectionPort IsNot Nothing AndAlso _
               Me.ConnectedConnectionPort.ParentWorkObject IsNot Nothing Then
                For Each WorkBlock As VeltaNoWorkBlock In Me.ConnectedConnectionPort.ParentWorkObject.LinkedWorkBlocks.List
                    _CashedNavigationObjects.Add(WorkBlock, "")
                Next
            End If

            If Me.ConnectedConnectionPort IsNot Nothing AndAlso _
               Me.ConnectedConnectionPort.ParentConnectorPin IsNot Nothing AndAlso _
               Me.ConnectedConnectionPort.ParentConnectorPin.ParentConnector IsNot Nothing Then
                For Each WorkBlock As VeltaNoWorkBlock In Me.ConnectedConnectionPort.ParentConnectorPin.ParentConnector.LinkedWorkBlocks.List
                    ' Work blocks are checked by ID, so a block already added from the port's
                    ' parent work object is not added twice.
                    If Not _CashedNavigationObjects.ContainsKey(WorkBlock.ID) Then
                        _CashedNavigationObjects.Add(WorkBlock, "")
                    End If
                Next
            End If

            Return _CashedNavigationObjects
        End Get
    End Property

    Public Overrides Function GetWorkIDValue(Optional ByVal FromQuery As Boolean = False) As String
        Dim ConnectedRef As String = ""
        Dim LugNumber As String

        LugNumber = MyBase.WorkIDProperty.GetValue(Me, True)

        ' For example, if the port's label built with the "-" separator is "X1-3", the work ID is
        ' "X1-3". A blank label falls back to the base work ID.
        If Me.ConnectedConnectionPort IsNot Nothing Then
            ConnectedRef = Me.ConnectedConnectionPort.DisplayedLabelV2(Nothing, True, "-")
        End If

        If ConnectedRef.Trim <> "" Then
            GetWorkIDValue = ConnectedRef
        Else
            GetWorkIDValue = MyBase.GetWorkIDValue(False)
        End If
    End Function


    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        Return Me.GetWorkIDValue(False)
    End Function


    Public Overrides Function GetInterconnectedElements(Optional ByVal AlreadyListedItems As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyListedItems Is Nothing Then AlreadyListedItems = New VeltaNoDictionary
        ' The lug adds itself before following the port, so the port's traversal sees the lug as
        ' already listed.
        AlreadyListedItems.Add(Me, "")


        If Me.ConnectedConnectionPort IsNot Nothing Then
            ' An unconnected lug returns the incoming set plus itself.
            Return Me.ConnectedConnectionPort.GetInterconnectedElements(AlreadyListedItems)
        Else
            Return AlreadyListedItems
        End If
    End Function


    Public Sub ConnectToPort(Optional ByVal ConnectionPort As VeltaNoConnectionPort = Nothing)
        If ConnectionPort Is Nothing Then
            Dim SelectQuery As VeltaNoExplorerQuery = Nothing

            ' The first matching case wins. Terminal connections get "All wired terminal ports",
            ' connector pins get "All wired connector pins", and lugs get "All wired component
            ' ports".
            Select Case True
                ' With no class, or a class matching none of the cases, the lug deletes itself and
                ' no selection is offered.
                Case Me.Class Is Nothing
                    Me.DeleteObject(True, True, False, False)
                    Exit Sub

                Case Me.Class.IsSubClassOf("Harness terminal connection", True)
                    ' If the root has no query by that name, SelectQuery stays Nothing and the
                    ' explorer opens without a query.
                    If Me.RootObject.ExplorerQueries(Nothing).ContainsKey("All wired terminal ports") Then
                        SelectQuery = Me.RootObject.ExplorerQueries(Nothing)("All wired terminal ports")
                    End If

                Case Me.Class.IsSubClassOf("Harness connector pin", True)
                    If Me.RootObject.ExplorerQueries(Nothing).ContainsKey("All wired connector pins") Then
                        SelectQuery = Me.RootObject.ExplorerQueries(Nothing)("All wired connector pins")
                    End If

                Case Me.Class.IsSubClassOf("Termination lug", True)
                    If Me.RootObject.ExplorerQueries(Nothing).ContainsKey("All wired component ports") Then
                        SelectQuery = Me.RootObject.ExplorerQueries(Nothing)("All wired component ports")
                    End If

                Case Else
                    Me.DeleteObject(True, True, False, False)
                    Exit Sub
            End Select


            Dim SelectedItems As List(Of VeltaNoObject) = Me.Session.ActiveUI.ShowExplorer(Me.RootObject, _
                                                                                         VeltaNoInterfaces.VeltaNoViewSetups.CreateViewSetup, _
                                                                                         VeltaNoInterfaces.TreeViewSetups.CreateTreeViewSetup, _
                                                                                         "", _
                                                                                         SelectQuery, True, "", _
                                                                                         False, False, False, False)

            ' A cancelled selection, or a selected item that is not a port, leaves the lug
            ' unchanged.
            If SelectedItems Is Nothing OrElse SelectedItems.Count = 0 Then Exit Sub
            ConnectionPort = TryCast(SelectedItems(0), VeltaNoConnectionPort)
            If ConnectionPort Is Nothing Then Exit Sub
        End If


        ' A port belonging to a different root work object is refused without a message. A port
        ' that has no root work object is accepted.
        If ConnectionPort.RootWorkObject IsNot Nothing AndAlso _
           ConnectionPort.RootWorkObject IsNot Me.RootWorkObject Then Exit Sub


        Dim ConnectedObject As VeltaNoTerminationLug = Me
        ' A lug that is a child of a port is cut and pasted into the root work object, and the
        ' pasted copy is the one linked. If the paste returns nothing usable, no link is made.
        If Me.ParentConnectionPort IsNot Nothing Then
            'Recopy the original termination lug ...
            Me.Session.ClipBoard.Clear()
            Me.Cut(False, False, True)
            Dim PastedObjects As List(Of VeltaNoObject) = Me.RootWorkObject.Paste(False, False, True, Nothing)
            If PastedObjects Is Nothing OrElse PastedObjects.Count = 0 Then Exit Sub
            ConnectedObject = TryCast(PastedObjects(0), VeltaNoTerminationLug)
            If ConnectedObject Is Nothing Then Exit Sub
        End If


        ' After this link, ConnectedConnectionPort finds the port through the "LugConnection"
        ' search whenever the lug has no port as parent.
        ConnectedObject.LinkWith(ConnectionPort, "LugConnection", Nothing, True)

    End Sub

    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        Dim GlobalTab As VeltaNoRibbonTab
        Dim GlobalFunctionSection As VeltaNoRibbonTabSection


        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        GlobalTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        GlobalFunctionSection = GlobalTab.GetOrCreateSection("Lug functions", "")

        ' No class adds no lug item. Both remaining cases call cstConnectLug, so each ribbon item
        ' reaches ConnectToPort through ExecuteFunctionCall.
        Select Case True
            Case Me.Class Is Nothing
            Case Me.Class.IsSubClassOf("Harness terminal connection", True)
                Dim ConnectToTerminaRibbonItemL As VeltaNoRibbonItem
                ConnectToTerminaRibbonItemL = GlobalFunctionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, _
                                                                                          True, "ConnectToTerminal", _
                                                                                          VeltaNoRibbonItem.Sizes.Large, _
                                                                                          "Select terminal to connect", Me, _
                                                                                          cstConnectLug, True, False, _
                                                                                          Nothing, False, "")
            Case Me.Class.IsSubClassOf("Termination lug", True)
                Dim ConnectToTerminaRibbonItemL As VeltaNoRibbonItem
                ConnectToTerminaRibbonItemL = GlobalFunctionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, _
                                                                                          True, cstConnectLug, _
                                                                                          VeltaNoRibbonItem.Sizes.Large, _
                                                                                          "Connect lug to component terminal", Me, _
                                                                                          cstConnectLug, True, False, _
                                                                                          Nothing, False, "")

        End Select

        Return UIMenuAndRibbonTemplate
    End Function

    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, _
                                             Optional ByVal MultiItems As Boolean = False)
        Dim FunctionCallL As String = RibbonItem.FunctionCall

        Select Case FunctionCallL
            Case cstConnectLug
                ' The connect action and CloseUserFunctionCall run only when initialisation
                ' returns True, keeping the two calls paired.
                If Me.InitialiseUserFunctionCall(cstConnectLug, False) Then
                    Me.ConnectToPort(Nothing)
                    Me.CloseUserFunctionCall(cstConnectLug, False)
                End If
            Case Else

                ' Other calls go to the base class, always with MultiItems set to False.
                MyBase.ExecuteFunctionCall(RibbonItem, False)
        End Select
    End Sub


    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Select Case BaseQuery
            ' The match is against the upper-case text, so callers must pass "GETCONNECTEDPORT".
            Case "GetConnectedPort".ToUpper
                QueryResult.ResultList = Me.GetConnectedConnectionPort
            Case Else 'Everything else should be handle by VeltaNoWorkObject
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select

        Return QueryResult
    End Function

    Private Function GetConnectedConnectionPort() As List(Of VeltaNoObject)
        ' The result always holds a list, either empty or with exactly one port.
        GetConnectedConnectionPort = New List(Of VeltaNoObject)
        If Me.ConnectedConnectionPort IsNot Nothing Then
            GetConnectedConnectionPort.Add(Me.ConnectedConnectionPort)
        End If

    End Function
End Class
