
' Creates work objects, finds or creates related objects, and swaps objects for catalogue items. A
' shared factory resolves a class and asks the session whether the create call may proceed. It
' then builds the matching specialised object under a parent. The ground and location helpers
' reuse an existing object before creating one through that factory. Catalogue assignment runs
' through the parent's ReplaceChildWithCatalogueItem, which clones the catalogue item, maps ports
' and links from the old child to the clone, deletes the child, and then restores IDs, the saved
' sub-structure and cached values in a fixed order. Cloning support copies environment and class
' data only after the base class has handled its own values.
Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject

#Region "Catalogue"

#Region "Shared"

    ''' <summary>
    ''' Create new workObject
    ''' </summary>
    ''' <param name="Parent">Parent</param>
    ''' <param name="ClassName">Class name</param>
    ''' <param name="ReferenceWorkBlock">Reference Work Block</param>
    ''' <param name="SkipJunctionCreation">Skip Junction Creation</param>
    Public Shared Function CreateNewWorkObject(ByVal Parent As VeltaNoObject, ByVal ClassName As String, Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, Optional ByVal SkipJunctionCreation As Boolean = false) As VeltaNoWorkObject
        ' The class comes first from the reference block and only then by name from the session
        ' environment, so a block that carries a class overrides ClassName.
        Dim NewObjectClass As VeltaNoClass = Nothing

        If ReferenceWorkBlock IsNot Nothing Then
            If ReferenceWorkBlock.WorkObjectClass IsNot Nothing Then
                NewObjectClass = ReferenceWorkBlock.WorkObjectClass
            End If
        End If

        If NewObjectClass Is Nothing Then
            NewObjectClass = VeltaNoGlobalStuff.Session.Environment(True).GetClassByName(ClassName)
        End If

        ' An unknown class name gives Nothing and no object is built.
        If NewObjectClass Is Nothing Then Return Nothing
        Dim fncName As String = "CreateObject:" & NewObjectClass.Name

        ' The session is asked about a call named after the resolved class. Any result of zero or
        ' higher stops creation and returns Nothing; only a negative result lets it go on.
        Dim RetVal As Integer = VeltaNoGlobalStuff.Session.GetViewerStatusForFunctionCall(fncName, True, 1)
        If RetVal > -1 Then Return Nothing


        Dim NewWorkObject As VeltaNoWorkObject = Nothing

        ' Select Case True takes the first case whose test is true, so a class that is a subclass
        ' of several listed names gets the earliest one. For example, a class under both
        ' "Connector pin" and "Connector" becomes a pin, and one under "PLC Module" and "PLC"
        ' becomes a module. Reordering the cases changes which type is built.
        Select Case True


            Case NewObjectClass.IsSubClassOf("Revision branch", True)
                NewWorkObject = New VeltaNoRevisionBranch(Parent, False, False, False, NewObjectClass.Name)

            Case NewObjectClass.IsSubClassOf("Revision", True)
                NewWorkObject = New VeltaNoRevision(Parent, False, False, False, NewObjectClass.Name)

            Case NewObjectClass.IsSubClassOf("Graphical grouping", True)
                NewWorkObject = New VeltaNoGraphicalGrouping(Parent)

            Case NewObjectClass.IsSubClassOf("Splice", True)
                NewWorkObject = New VeltaNoSplice(Parent, NewObjectClass.Name, ReferenceWorkBlock, False, False, False)

            Case NewObjectClass.IsSubClassOf("Sleeving", True)
                NewWorkObject = New VeltaNoHarnessSleeving(Parent, NewObjectClass.Name, ReferenceWorkBlock, False, False, False)

            Case NewObjectClass.IsSubClassOf("Termination lug", True)

                ' Several cases need a specific parent type: a work object for lugs, functions and
                ' the junction and I-O cases, an equipotential for single wires and net branches,
                ' a harness, a library or a layout block. If the cast fails, NewWorkObject stays
                ' Nothing and the call returns Nothing.
                Dim TerminationLugParent As VeltaNoWorkObject = TryCast(Parent, VeltaNoWorkObject)
                If TerminationLugParent IsNot Nothing Then
                    NewWorkObject = New VeltaNoTerminationLug(TerminationLugParent, NewObjectClass.Name, Nothing, False, False, False)
                End If

            Case NewObjectClass.IsSubClassOf("Single wire", True)

                Dim SingleWireParent As VeltaNoEquipotential = TryCast(Parent, VeltaNoEquipotential)
                If SingleWireParent IsNot Nothing Then
                    NewWorkObject = New VeltaNoSingleWire(SingleWireParent, NewObjectClass.Name, Nothing, False, False, False)
                End If

            Case NewObjectClass.IsSubClassOf("Harness branch", True)

                Dim Harness As VeltaNoHarness = TryCast(Parent, VeltaNoHarness)
                If Harness IsNot Nothing Then
                    NewWorkObject = New VeltaNoHarnessBranch(Harness, NewObjectClass.Name, Nothing, False, False, False)
                End If


            Case NewObjectClass.IsSubClassOf("Net Branch", True)

                Dim NetBranchParent As VeltaNoEquipotential = TryCast(Parent, VeltaNoEquipotential)
                If NetBranchParent IsNot Nothing Then
                    NewWorkObject = New VeltaNoNetBranch(NetBranchParent, NewObjectClass.Name, Nothing, False, False, False)
                End If

            Case NewObjectClass.IsSubClassOf("Connector pin", True)

                Dim ConnectorPinParent As VeltaNoConnector = TryCast(Parent, VeltaNoConnector)
                If ConnectorPinParent IsNot Nothing Then

                    ' FlowThrough stays True when the reference is not a graphical connector pin
                    ' or the pin has no groups. Otherwise it takes the value of the last
                    ' connection point group enumerated.
                    Dim FlowThrough As Boolean = True

                    Dim ReferenceConnectorPin As VeltaNoGraphicalConnectorPin = TryCast(ReferenceWorkBlock, VeltaNoGraphicalConnectorPin)
                    If ReferenceConnectorPin IsNot Nothing Then
                        For Each ConnetionPointGroup As VeltaNoConnectionPointGroup In ReferenceConnectorPin.ConnectionPointGroups.List
                            FlowThrough = ConnetionPointGroup.FlowThrough
                        Next
                    End If

                    NewWorkObject = New VeltaNoConnectorPin(ConnectorPinParent, NewObjectClass.Name, "Pin", FlowThrough, False, False, False, Nothing)
                End If

            Case NewObjectClass.IsSubClassOf("Connector", True)
                NewWorkObject = New VeltaNoConnector(Parent, NewObjectClass.Name, ReferenceWorkBlock, False, False, False)

            Case NewObjectClass.IsSubClassOf("Connection", True)
                NewWorkObject = New VeltaNoConnection(Parent)

            Case NewObjectClass.IsSubClassOf("Library class folder", True)
                Dim LibraryParent As VeltaNoLibrary = TryCast(Parent, VeltaNoLibrary)
                If LibraryParent IsNot Nothing Then
                    NewWorkObject = New VeltaNoLibraryClassFolder(LibraryParent, Nothing, False)
                End If

            Case NewObjectClass.IsSubClassOf("Rail", True)
                ' Rail, wire duct, system, layout block, folder, function, option, terminal strip
                ' and the junction cases pass a fixed name instead of the resolved class name.
                NewWorkObject = New VeltaNoRail(Parent, "Rail", Nothing, False, False, False)

            Case NewObjectClass.IsSubClassOf("Wire duct", True)
                NewWorkObject = New VeltaNoWireDuct(Parent, "Wire duct", Nothing, False, False, False)

            Case NewObjectClass.IsSubClassOf("Layout layer", True)
                Dim LayoutBlockParent As VeltaNoLayoutBlock = TryCast(Parent, VeltaNoLayoutBlock)
                If LayoutBlockParent IsNot Nothing Then
                    NewWorkObject = New VeltaNoLayoutBlockLayer(LayoutBlockParent)
                End If
            Case NewObjectClass.IsSubClassOf("System", True)
                NewWorkObject = New VeltaNoSystem(Parent, "System", Nothing, False, False, False)

            Case NewObjectClass.IsSubClassOf("Ground", True)
                Dim WobjParent As VeltaNoWorkObject = TryCast(Parent, VeltaNoWorkObject)

                If WobjParent IsNot Nothing Then
                    ' Ground is never constructed here. The parent's GetOrCreateGround returns the
                    ' root's existing ground when there is one, so repeated calls under one root
                    ' give the same object.
                    NewWorkObject = WobjParent.GetOrCreateGround(ReferenceWorkBlock)
                End If

            Case NewObjectClass.IsSubClassOf("Layout block", True)
                NewWorkObject = New VeltaNoLayoutBlock(Parent, 4000, 4000, "Layout block", False, False, False, Nothing, Nothing)

            Case NewObjectClass.IsSubClassOf("Folder", True)
                NewWorkObject = New VeltaNoFolder(Parent, "Folder", Nothing, False, False, False)

            Case NewObjectClass.IsSubClassOf("PLC Module", True)
                ' These cases pass the caller's ClassName, which can differ from the resolved
                ' class name when the class came from the reference block.
                NewWorkObject = New VeltaNoPLCModule(Parent, ClassName, ReferenceWorkBlock, False, False, False)

            Case NewObjectClass.IsSubClassOf("PLC", True)
                NewWorkObject = New VeltaNoPLC(Parent, ClassName, ReferenceWorkBlock, False, False, False)

            Case NewObjectClass.IsSubClassOf("Function", True)
                Dim FuncParent As VeltaNoWorkObject = TryCast(Parent, VeltaNoWorkObject)
                If FuncParent IsNot Nothing Then
                    NewWorkObject = New VeltaNoFunction(FuncParent, "Function", False, False, False)
                End If

            Case NewObjectClass.IsSubClassOf("Location", True)
                NewWorkObject = New VeltaNoLocation(Parent, ClassName, ReferenceWorkBlock, False, False, False)

            Case NewObjectClass.IsSubClassOf("Ground terminal junction", True)
                Dim wobjParent As VeltaNoWorkObject = TryCast(Parent, VeltaNoWorkObject)
                If wobjParent IsNot Nothing Then NewWorkObject = New VeltaNoGroundTerminalJunction(wobjParent, "Ground terminal junction", True, False, False, False, Nothing)

            Case NewObjectClass.IsSubClassOf("I-O", True)
                Dim wobjParent As VeltaNoWorkObject = TryCast(Parent, VeltaNoWorkObject)
                If wobjParent IsNot Nothing Then NewWorkObject = New VeltaNoPLCIO(wobjParent, "I-O", False, False, False, False, Nothing)

            Case NewObjectClass.IsSubClassOf("Terminal junction", True)
                Dim wobjParent As VeltaNoWorkObject = TryCast(Parent, VeltaNoWorkObject)
                If wobjParent IsNot Nothing Then NewWorkObject = New VeltaNoTerminalJunction(wobjParent, "Terminal junction", "Junction", True, False, False, False, Nothing)

            Case NewObjectClass.IsSubClassOf("Connection point group", True)
                NewWorkObject = New VeltaNoConnectionPointGroup(Parent, NewObjectClass.Name, False, False, False)

            Case NewObjectClass.IsSubClassOf("Connection port group", True)
                NewWorkObject = New VeltaNoConnectionPortGroup(Parent, NewObjectClass.Name, "", False, False, False, False, Nothing)

            Case NewObjectClass.IsSubClassOf("Connection port", True)
                NewWorkObject = New VeltaNoConnectionPort(Parent, NewObjectClass.Name, Nothing, False, False, False)

            Case NewObjectClass.IsSubClassOf("Terminal", True)
                Dim ReferenceTJ As VeltaNoGraphicalTerminalJunction = TryCast(ReferenceWorkBlock, VeltaNoGraphicalTerminalJunction)
                ' SkipJunctionCreation reaches only the terminal constructor. A reference block
                ' that is not a graphical terminal junction is passed on as Nothing.
                NewWorkObject = New VeltaNoTerminal(Parent, NewObjectClass.Name, ReferenceTJ, False, False, False, SkipJunctionCreation)

            Case NewObjectClass.IsSubClassOf("Wire", True)
                NewWorkObject = New VeltaNoWire(Parent, NewObjectClass.Name, Nothing, Nothing, False, False, False)

            Case NewObjectClass.IsSubClassOf("Sheet", True)
                NewWorkObject = New VeltaNoSheet(Parent, NewObjectClass.Name, False, False, False)

            Case NewObjectClass.IsSubClassOf("Option", True)
                NewWorkObject = New VeltaNoOption(Parent, "", False, False, False)

            Case NewObjectClass.IsSubClassOf("Terminal Strip", True)
                NewWorkObject = New VeltaNoTerminalStrip(Parent, "Terminal Strip", False, False, False)

            Case NewObjectClass.IsSubClassOf("Cable", True)
                NewWorkObject = New VeltaNoCable(Parent, NewObjectClass.Name, ReferenceWorkBlock, False, False, False, Nothing)

            Case Else
                ' A class that matches none of the names becomes a plain VeltaNoWorkObject of the
                ' resolved class.
                NewWorkObject = New VeltaNoWorkObject(Parent, NewObjectClass.Name, ReferenceWorkBlock, False, False, False, Nothing, False, Nothing)

        End Select


        ' An object whose construction set CreationError is not returned, so callers need only
        ' check for Nothing.
        If NewWorkObject IsNot Nothing AndAlso NewWorkObject.CreationError = False Then
            Return NewWorkObject
        Else
            Return Nothing
        End If

    End Function

#End Region

#End Region

#Region "Ground"

#Region "Non Shared"

    ''' <summary>
    ''' Get or create system ground
    ''' </summary>
    ''' <param name="ReferenceWorkBlock">Reference Work Block</param>
    Public Function GetOrCreateGround(Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing) As VeltaNoGround
        Dim CurrentGround As VeltaNoGround = Nothing
        ' Ground is kept once per root work object. Without a root there is nothing to attach it
        ' to, and Nothing is returned.
        If RootWorkObject Is Nothing Then Return Nothing

        CurrentGround = RootWorkObject.Ground

        If CurrentGround Is Nothing Then
            ' A new ground is always parented to the root, whichever object in the tree made the
            ' call.
            CurrentGround = New VeltaNoGround(RootWorkObject, "Ground", ReferenceWorkBlock, False, False, False)
        Else

            ' An existing ground is re-mapped to the reference block rather than replaced. With no
            ' block, it is returned unchanged.
            If ReferenceWorkBlock IsNot Nothing Then
                CurrentGround.MapWithWorkBlock(ReferenceWorkBlock, False, VeltaNoWorkBlock.OverrideItemStructureStatuses.Undefined)
            End If

        End If

        Return CurrentGround
    End Function

#End Region

#End Region

#Region "Locate"

#Region "Non Shared"

    ''' <summary>
    ''' Get or create Location
    ''' </summary>
    ''' <param name="LocationName">Location name</param>
    Public Function GetOrCreateLocation(ByVal LocationName As String) As VeltaNoLocation
        ' Only direct children are searched. Names are compared trimmed and upper-cased, so "
        ' Plant A" matches "plant a". The first match is returned.
        For Each RootWObj As VeltaNoWorkObject In ChildrenWorkObjects.List
            Dim LocationObject As VeltaNoLocation = TryCast(RootWObj, VeltaNoLocation)
            If LocationObject IsNot Nothing AndAlso LocationObject.Name.Trim().ToUpper() = LocationName.Trim().ToUpper() Then
                Return LocationObject
            End If
        Next
        ' Creation goes through CreateNewWorkObject, so this can return Nothing when the class is
        ' unknown, the session refuses the call or construction fails. On success, the name is set
        ' exactly as passed, untrimmed.
        Dim Location As VeltaNoLocation = CreateNewWorkObject(Me, "Location", Nothing, False)
        If Location IsNot Nothing Then Location.Name = LocationName
        Return Location
    End Function

#End Region

#End Region

#Region "Part_Modification"

#Region "Non Shared"

    ''' <summary>
    ''' Delete Wiring
    ''' </summary>
    Private Sub DeleteWiring()
        ' Every object that GetWorkObjects returns for "Wire" is deleted one at a time, each with
        ' the same flag set.
        Dim Wires As List(Of VeltaNoObject) = GetWorkObjects("Wire")
        For Each Wire As VeltaNoObject In Wires
            Wire.DeleteObject(False, True, False, False)
        Next
    End Sub

    ''' <summary>
    ''' Make sure terminal port is last port
    ''' </summary>
    ''' <param name="ConnectionPortList">Connection port list</param>
    Private Function MakeSureTerminalPortIsLastPort(ConnectionPortList As List(Of VeltaNoConnectionPort)) As List(Of VeltaNoConnectionPort)
        ' A Nothing list is returned as Nothing.
        If ConnectionPortList Is Nothing Then Return Nothing

        Dim Port As VeltaNoConnectionPort = Nothing
        ' 11/20/2020
        For Each ConnectionPort In ConnectionPortList
            ' Only the first port whose parent is a terminal is picked; any later terminal ports
            ' keep their positions.
            Dim Terminal = TryCast(ConnectionPort.Parent(False), VeltaNoTerminal)
            If Terminal IsNot Nothing Then
                Port = ConnectionPort
                Exit For
            End If
        Next

        ' The list is changed in place and also returned. Inserting at Count appends, so [T, A,
        ' B], with T on a terminal, becomes [A, B, T]. Without a terminal port the order is
        ' unchanged.
        If Port IsNot Nothing Then
            ConnectionPortList.Remove(Port)
            ConnectionPortList.Insert(ConnectionPortList.Count, Port)
        End If
        Return ConnectionPortList
    End Function

    ''' <summary>
    ''' Assign from catalogue
    ''' </summary>
    ''' <param name="CurrentCatalogueItem">Catalogue item</param>
    Public Overridable Sub AssignFromCatalogue(Optional ByVal CurrentCatalogueItem As VeltaNoWorkObject = Nothing)

        ' NoPrompt is True exactly when the item must be picked here. It is passed to the
        ' replacement as RaiseRefresh, and it also decides whether the user function call is
        ' closed at the end.
        Dim NoPrompt As Boolean = False
        If CurrentCatalogueItem Is Nothing Then NoPrompt = True ' 8/29/2021

        ' We can not replace an object by catalogue if it is the current object we are working on.
        If ParentWorkObject Is Nothing Then
            ' The swap is carried out by the parent, so an object with no parent cannot be
            ' replaced.
            Session.ActiveUI.ShowMessage("You can not assign catalogue item to an element you are currently working on.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        If CurrentCatalogueItem Is Nothing Then
            ' The picker opens on this class's catalogue with its "Show content" query, and only
            ' the first selected object is used.
            Dim exq As VeltaNoExplorerQuery = [Class].Catalogue.ExplorerQueries(Nothing)("Show content")
            Dim SelectedObjects As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer([Class].Catalogue, VeltaNoInterfaces.VeltaNoViewSetups.CurrentViewNoSubFolders, VeltaNoInterfaces.TreeViewSetups.StandardVisibleTreeview, "", exq, True, "", False, False, False, False)

            If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub
            CurrentCatalogueItem = TryCast(SelectedObjects(0), VeltaNoWorkObject)

            If CurrentCatalogueItem Is Nothing Then
                Session.ActiveUI.ShowMessage("The catalogue object you selected it incompatible with current object.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            ' The picked item's class must pass IsSubClassOf against this object's class name.
            ' ReplaceChildWithCatalogueItem repeats this test, which also covers items passed in
            ' by callers.
            If CurrentCatalogueItem.Class.IsSubClassOf([Class].Name, True) = False Then
                Session.ActiveUI.ShowMessage("The catalogue object you selected it incompatible with current object.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If
        ' When the swap succeeds, this object is deleted and a clone of the catalogue item takes
        ' its place. The returned clone is not used here.
        ParentWorkObject.ReplaceChildWithCatalogueItem(Me, CurrentCatalogueItem, Nothing, NoPrompt, False)

        ' The user function call is closed only on the interactive path; when a caller passes the
        ' item, it is not closed here.
        If NoPrompt Then
            Session.CloseUserFunctionCall(cstAssignFromCatalogue, False)
        End If

    End Sub

    ''' <summary>
    ''' Assign to Location
    ''' </summary>
    ''' <param name="CurrentLocation">Location</param>
    Public Overridable Sub AssignToLocation(Optional ByVal CurrentLocation As VeltaNoLocation = Nothing)
        ' Without a root there is no location list to browse, so nothing happens.
        If RootWorkObject Is Nothing Then Exit Sub

        If CurrentLocation Is Nothing Then
            ' Locations are offered through the root's "All locations" query. A selection that is
            ' not a location shows a message and stops.
            Dim exq As VeltaNoExplorerQuery = RootWorkObject.ExplorerQueries(Nothing)("All locations")
            Dim SelectedObjects As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(RootWorkObject, VeltaNoInterfaces.VeltaNoViewSetups.CurrentViewNoSubFolders, VeltaNoInterfaces.TreeViewSetups.StandardVisibleTreeview, "", exq, True, "", False, False, False, False)
            If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub
            CurrentLocation = TryCast(SelectedObjects(0), VeltaNoLocation)

            If CurrentLocation Is Nothing Then
                Session.ActiveUI.ShowMessage("The selected object must be a location.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            CurrentLocation = TryCast(SelectedObjects(0), VeltaNoLocation)

            If CurrentLocation Is Nothing Then
                Session.ActiveUI.ShowMessage("The selected object must be a location.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                Exit Sub
            End If

        End If
        ' Locate does the actual assignment, using either the passed-in or the picked location.
        Locate(CurrentLocation)
    End Sub

    ''' <summary>
    ''' Assign to Function
    ''' </summary>
    ''' <param name="CurrentFunction">Function</param>
    Public Sub AssignToFunction(Optional ByVal CurrentFunction As VeltaNoWorkObject = Nothing)
        If RootWorkObject Is Nothing Then Exit Sub

        If CurrentFunction Is Nothing Then
            Dim exq As VeltaNoExplorerQuery = RootWorkObject.ExplorerQueries(Nothing)("Functions")
            ' Unlike the location picker, this one uses CurrentView rather than
            ' CurrentViewNoSubFolders.
            Dim SelectedObjects As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(RootWorkObject, VeltaNoInterfaces.VeltaNoViewSetups.CurrentView, VeltaNoInterfaces.TreeViewSetups.StandardVisibleTreeview, "", exq, True, "", False, False, False, False)
            If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub
            CurrentFunction = TryCast(SelectedObjects(0), VeltaNoWorkObject)

            If CurrentFunction Is Nothing Then
                Session.ActiveUI.ShowMessage("The selected object must be a function.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            ' A class check is needed because the "Functions" query result is only cast to
            ' VeltaNoWorkObject.
            If CurrentFunction.Class.IsSubClassOf("Function", True) = False Then
                Session.ActiveUI.ShowMessage("The selected object must be a function.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If
        ' Linking is done by TryLinkWith. The user function call is then closed on every path that
        ' reaches here, whether the function was passed in or picked.
        TryLinkWith(CurrentFunction)
        Session.CloseUserFunctionCall(cstAssignToFunction, False)
    End Sub

#End Region

#End Region

#Region "Callouts"

#Region "Non Shared"

    ''' <summary>
    ''' Get next file name
    ''' </summary>
    Private Function GetNextFileName() As String

        ' Builds a name from the class name plus the smallest counter, starting at 1, that no file
        ' in the catalogue folder already uses.
        Dim FileNames As New HashSet(Of String)
        Dim RetVal As String = ""

        'https://msdn.microsoft.com/en-us/library/ms143461(v=vs.110).aspx
        If System.IO.Directory.Exists([Class].Catalogue.Path) Then
            ' Extensions are stripped, so "Relay1.xml" and "Relay1.bak" both take up "Relay1". The
            ' set uses the default case-sensitive string comparison.
            For Each fileName As String In System.IO.Directory.EnumerateFiles([Class].Catalogue.Path)
                Dim shortName As String = System.IO.Path.GetFileNameWithoutExtension(fileName)
                FileNames.Add(shortName)
            Next fileName

            ' Example: with class "Relay" and files Relay1 and Relay2 present, the loop tries
            ' Relay1 and Relay2, then returns Relay3. Gaps are reused, so with only Relay2 present
            ' it returns Relay1.
            Dim i As Integer = 1
            Do
                Dim N As String = [Class].Name & i.ToString()

                If FileNames.Contains(N) Then
                    i = i + 1
                Else
                    RetVal = N
                    Exit Do
                End If
            Loop
        End If
        ' When the catalogue folder does not exist, RetVal keeps its initial empty value.
        Return RetVal
    End Function

#End Region

#End Region

#Region "Explorer Queries"

#Region "Non Shared"

    ''' <summary>
    ''' Get the query object from its query string
    ''' </summary>
    ''' <param name="QueryString">query string</param>
    Public Function GetExplorerQueryFromQueryString(ByVal QueryString As String) As VeltaNoExplorerQuery

        ' Matching uses each query's Query text, not the dictionary key, and compares trimmed,
        ' upper-cased strings. The first match in enumeration order wins, and Nothing is returned
        ' when none matches.
        For Each kv As KeyValuePair(Of String, VeltaNoExplorerQuery) In ExplorerQueries(Nothing)
            Dim Myq As VeltaNoExplorerQuery = kv.Value
            If Myq.Query.Trim().ToUpper() = QueryString.Trim().ToUpper() Then Return Myq
        Next kv
        Return Nothing
    End Function

#End Region

#End Region

#Region "Loading"

#Region "Non Shared"

    ''' <summary>
    ''' Read basic values from another object
    ''' </summary>
    ''' <param name="SourceObject">object to be clone</param>
    Public Overrides Function ReadBasicValuesFromObject(ByVal SourceObject As VeltaNoBaseObject) As Boolean

        ' The base class reads its values first. A False result stops here before any work-object
        ' field is copied.
        Dim RetVal As Boolean = MyBase.ReadBasicValuesFromObject(SourceObject)
        If RetVal = False Then Return False
        ' The source must be a VeltaNoWorkObject; DirectCast throws otherwise.
        Dim SourceWobj As VeltaNoWorkObject = DirectCast(SourceObject, VeltaNoWorkObject)

        ' Only the environment name is copied at this stage; the environment and class references
        ' are handled in ProcessReferencesAfterReadBasicValues.
        Me._EnvironmentName = SourceWobj._EnvironmentName
        Return RetVal
    End Function

    ''' <summary>
    ''' Process references after the read basic values
    ''' </summary>
    ''' <param name="SourceObject">Source object</param>
    ''' <param name="CopiedSourceObject">Copied source object</param>
    ''' <param name="CopiedObjectsCollection">Copied objects collection</param>
    ''' <param name="ExternalObjectsCollection">External object collection</param>
    ''' <param name="WithOptions">If true the method is with options</param>
    Public Overrides Function ProcessReferencesAfterReadBasicValues(ParentLogicalPath As VeltaNoDictionary, ByVal SourceObject As VeltaNoBaseObject, ByVal CopiedSourceObject As VeltaNoObject, ByVal CopiedObjectsCollection As VeltaNoCloningDictionary, ByVal ExternalObjectsCollection As VeltaNoDictionary, ByVal WithOptions As Boolean) As Boolean
        ' Base references are processed first, and a failure returns False with nothing set here.
        If MyBase.ProcessReferencesAfterReadBasicValues(ParentLogicalPath, SourceObject, CopiedSourceObject, CopiedObjectsCollection, ExternalObjectsCollection, WithOptions) = False Then Return False

        Dim SourceWorkObject As VeltaNoWorkObject = DirectCast(SourceObject, VeltaNoWorkObject)
        ' The source's environment is assigned directly.
        Me._Environment = SourceWorkObject._Environment

        ' When loading is resolved or the source has a context object, the class object itself is
        ' taken. Otherwise only the class ID is copied, and _Class is left as it was.
        If Me._LoadResolved = True Or SourceObject.ContextObject IsNot Nothing Then
            Me._Class = SourceWorkObject._Class
        Else
            Me._ClassID = SourceWorkObject._ClassID
        End If
        Return True
    End Function

#End Region

#End Region

#Region "Replace_With_Catalogue_Item"

#Region "Non Shared"

    ''' <summary>
    ''' Replace Child With Catalogue Item
    ''' </summary>
    ''' <param name="Child">Child</param>
    ''' <param name="CatalogueItem">Catalogue Item</param>
    ''' <param name="MappedObjects">Mapped object</param>
    ''' <param name="RaiseRefresh">If true raise refresh view</param>
    ''' <param name="ForSaveInContext">If true this is the method is For Save In Context</param>
    Public Overridable Function ReplaceChildWithCatalogueItem(ByVal Child As VeltaNoWorkObject, ByVal CatalogueItem As VeltaNoWorkObject, Optional ByVal MappedObjects As Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject) = Nothing, Optional ByVal RaiseRefresh As Boolean = True,
                                                     Optional ByVal ForSaveInContext As Boolean = False) As VeltaNoWorkObject

        ' The catalogue item's class must pass IsSubClassOf against the child's class name.
        ' Otherwise a message is shown and Nothing is returned before anything is changed.
        If CatalogueItem.Class.IsSubClassOf(Child.Class.Name, True) = False Then
            Session.ShowMessage("The item selected must be a " & Child.Class.Name & ".", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            Return Nothing
        End If

        ' Required ports, the ID value and the sub-structure are captured now, because the child
        ' is deleted further down and can no longer be read.
        Dim RequiredPorts As VeltaNoDictionary = Child.RequiredPortsToMap()

        Dim IDNumber As String = Nothing
        If Child.WorkIDProperty IsNot Nothing Then
            IDNumber = Child.WorkIDProperty.GetValue(Child, False)
        End If

        ' 11/12/2020
        Dim SaveSubStructure As VeltaNoDictionary = Child.StoreSubStructure()

        ' Clone the new structure
        Dim Objects As New List(Of VeltaNoObject)
        Objects.Add(CatalogueItem)
        Dim CopyObjectCollection As New VeltaNoCloningDictionary
        ' The catalogue item is cloned for copy under this object. CopyObjectCollection records
        ' the clone pairs, which are used later for second-level mapping. An empty result returns
        ' Nothing and leaves the child in place.
        Dim ClonedStructure As List(Of VeltaNoObject) = VeltaNoClipBoard.CloneObjectsStructure(Me, Objects, VeltaNoClipBoard.CloningPurpose.ForCopy, CopyObjectCollection, True, False)
        If ClonedStructure.Count = 0 Then Return Nothing

        ' Locked
        Dim FrozenID As Boolean = Child.WorkIDFrozen

        ' The first cloned object is taken as the new part's top object. It is attached with the
        ' old child passed as reference, and pertinent children then move from the child to it.
        Dim ClonedParentObject As VeltaNoWorkObject = TryCast(ClonedStructure(0), VeltaNoWorkObject)
        AddClonedObjectAsChild(ClonedParentObject, Child, Nothing, False) ' 7/15/2021

        ' Transfert pertinent children 
        Child.TransfertPertinentChildrenToNewPart(ClonedParentObject)

        ' The child's external links are listed against its own sub-object collection. This list
        ' drives the mapping, the structure merge and the link duplication below.
        Dim ParentExternalCollection As VeltaNoDictionary = Child.GetSubWorkObjectCollection(Nothing)
        Dim ParentObjectList As List(Of VeltaNoRelationalLink) = Child.ListExternalLinks(ParentExternalCollection)

        ' If it is empty thants mean we are not coming from catalogue item search.
        If MappedObjects Is Nothing Then
            ' With no map supplied, one is built here. The child maps to its clone, each object on
            ' the child's side of an external link is mapped into the clone's sub-object
            ' collection, and terminal junction connectivity then extends the map.
            MappedObjects = New Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject)
            MappedObjects.Add(Child, ClonedParentObject)

            Dim ClonedExternalCollection As VeltaNoDictionary = ClonedParentObject.GetSubWorkObjectCollection(Nothing)

            For Each rl As VeltaNoRelationalLink In ParentObjectList
                Dim ExternalLinkedObject As VeltaNoWorkObject = TryCast(rl.GetExternallyLinkedObject(ParentExternalCollection), VeltaNoWorkObject)
                Dim ParentObject As VeltaNoWorkObject = TryCast(rl.GetLinkedObject(ExternalLinkedObject), VeltaNoWorkObject)
                If ParentObject IsNot Nothing Then
                    MappedObjects = ParentObject.MapObjectWithCatalogueItem(ClonedExternalCollection, MappedObjects)
                End If

            Next rl

            ' 1/28/2021
            ExtendMappedObjectsWithTerminalJunctionsConnectivityInfo(Child, ClonedParentObject, MappedObjects)

        Else
            ' A supplied map is translated through the clone pairs recorded during cloning.
            MappedObjects = GetSecondLevelMappedObjects(MappedObjects, CopyObjectCollection)
        End If

        ' The session override sets the starting answer; when it is already True, no prompt is
        ' shown.
        Dim UserAnswer = Session.OverrideCatalogueItemControl
        Dim TransferedControl As Boolean = False
        ' A required port missing from the map is one the clone cannot take over. The first YES,
        ' or the override, sets UserAnswer for all remaining ports, and TransferedControl keeps
        ' the property transfer and structure merge to one run. Any other answer leaves the merge
        ' undone, and the prompt comes back for the next unmapped port. Replacement continues
        ' either way.
        For Each PortToMap As VeltaNoConnectionPort In RequiredPorts.List
            If MappedObjects.ContainsKey(PortToMap) = False Then

                If UserAnswer = False Then
                    ' catalogue item to replace {CatalogueItem Id} does not have a map port for item {Item Id}. Do you wish to force replacement, by removing connected wires in item {Item Id} ?
                    Session.Prompts.Variables.Clear()

                    Session.Prompts.Variables.Add("CatalogueItemID", CatalogueItem.CatalogueIDProperty.GetValue(CatalogueItem, True))
                    Session.Prompts.Variables.Add("CurrentItemID", Child(False))
                    Dim rtv As String = Session.ShowMessage(Session.Messages.GetMessage("VeltaNoWorkObject_ReplaceChildWithCatalogueItem"))
                    If rtv = "YES" Then
                        UserAnswer = True
                    End If
                Else
                    UserAnswer = True
                End If

                If UserAnswer = True AndAlso TransferedControl = False Then

                    ' Here 7/19/2020
                    ' Transfert property values to catalogue item if they are context level.
                    Child.SimpleTransfertPropertyValuesFromCatalogueItem(CatalogueItem)

                    ClonedParentObject.MergeStructureWithContextPart(Child, MappedObjects, ParentObjectList)
                    TransferedControl = True
                End If

            End If
        Next PortToMap

        ' Duplicate external links
        Dim NewLink As VeltaNoRelationalLink = Nothing
        ' Each external link of the child is recreated on the mapped objects of the clone.
        For Each rl As VeltaNoRelationalLink In ParentObjectList
            Dim ClonedLink As VeltaNoRelationalLink = rl.CloneRelationOnMappedCatalogueItem(MappedObjects, NewLink)
        Next rl

        ' 6/3/2021  Get all the Property id value that were put at context level by the user. We have to makes sure we will keep them.
        Dim MyDictionary As Dictionary(Of VeltaNoWorkObject, KeyValuePair(Of String, Boolean)) = TransfertContextPropertyValuesToSelectedCatalogueItem(MappedObjects)

        ' Allow the clone object to declare is sibling if needed.
        Child.MakeClonedSibblingsWithCatalogueItem(ClonedParentObject, MappedObjects)

        ' Delete the object
        VeltaNoWorkBlock.DeleteForReplace = True ' 5/27/2020
        ' DeleteForReplace is a shared flag on VeltaNoWorkBlock. It is set only for this deletion
        ' and the following cache reset, then cleared.
        Child.DeleteObject(False, False, False, False)
        ResetCashedValues(False, Nothing)
        VeltaNoWorkBlock.DeleteForReplace = False

        Child.RaiseEvent_ObjectValueChanged(Nothing)

        ' Set Id Number
        If ClonedParentObject.WorkIDProperty IsNot Nothing Then
            ' The ID read from the child before deletion is written to the clone, so the
            ' replacement keeps the old ID number. IDNumber is Nothing when the child had no ID
            ' property.
            ClonedParentObject.WorkIDProperty.SetValue(ClonedParentObject, IDNumber, True, True)
        End If
        ' 6/3/2021
        Dim kv As KeyValuePair(Of VeltaNoWorkObject, KeyValuePair(Of String, Boolean))
        ' IDs the user set at context level are applied again only when the ID property has
        ' Context priority and the object is not a virtual part. The frozen flag stored with each
        ' value is restored along with it.
        For Each kv In MyDictionary

            Dim Wobj As VeltaNoWorkObject = kv.Key
            Dim WidProperty As VeltaNoPropertyDefinition = TryCast(Wobj.WorkIDProperty, VeltaNoPropertyDefinition)

            If WidProperty IsNot Nothing Then
                If WidProperty.Priority = VeltaNoPropertyDefinition.Priorities.Context AndAlso Wobj.VirtualPart = False Then
                    Dim MyValueSet = kv.Value
                    Wobj.WorkIDProperty.SetValue(Wobj, MyValueSet.Key, True, True)
                    Wobj.WorkIDFrozen = MyValueSet.Value
                End If
            End If
        Next kv


        ' 11/12/2020
        ClonedParentObject.RestoredSavedSubStructure(SaveSubStructure)

        ' This is essential for proper update for the script associated to the object 11/19/2020
        ResetCashedValues(True, Nothing)

        ' Caches are reset before this loop, so each property definition of this object's class
        ' raises its change for the clone against fresh values.
        For Each Prop As VeltaNoPropertyDefinition In [Class].AllPropertyDefinitions.List
            Prop.Raise_ValueHolderChanged(ClonedParentObject)
        Next Prop

        ' Load properties in Function scripts and fix wire length. 4/25/2019
        For Each ClonedElement As VeltaNoGraphicalElement In ClonedParentObject.NavigationObjects.List
            ' Each graphical element of the clone is reset as well, so SetLengthIfNeeded then
            ' works on up-to-date values.
            ClonedElement.ResetCashedValues(True, Nothing)
        Next ClonedElement

        ClonedParentObject.SetLengthIfNeeded()

        ' 7/27/2021
        If Session.CurrentLibrary IsNot Nothing Then

            ' When a current library exists, a cloned rail or wire duct becomes its last used rail
            ' or duct.
            Dim ClonedRail As VeltaNoRail = TryCast(ClonedParentObject, VeltaNoRail)
            If ClonedRail IsNot Nothing Then
                Session.CurrentLibrary.LastUsedRail = ClonedRail
            End If

            Dim RailDuct As VeltaNoWireDuct = TryCast(ClonedParentObject, VeltaNoWireDuct)
            If RailDuct IsNot Nothing Then
                Session.CurrentLibrary.LastUsedWireDuct = RailDuct
            End If
        End If

        ' 1/25/2021
        ReplaceTerminalJunctionsConnectivityInfoAfterAssignFromCatalogue(MappedObjects)

        ' The child's frozen-ID flag is put back on the clone, because the steps above may have
        ' changed it.
        If FrozenID <> ClonedParentObject.WorkIDFrozen Then ClonedParentObject.WorkIDFrozen = FrozenID
        ' Refresh suspension is lifted only when RaiseRefresh is True; the clone is returned in
        ' either case.
        If RaiseRefresh Then Session.SuspendRefresh = False  ' 1/15/2021
        Return ClonedParentObject

    End Function

#End Region

#End Region

End Class
