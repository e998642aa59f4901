' Extends work objects with harness and connector-pin wiring, work ID numbering and persistence of
' the environment name and class reference. A file load stores only the class ID string.
' ProcessReferencesAfterLoad must run later to resolve it into a class reference and clear the ID.
' Snapshots carry either IDs (save or copy) or live references, and the reader must be called with
' the matching flag to consume the same items in the same order. Pin methods walk the same
' sub-object tree: EnsureConnectorPinCoherence repairs port links, and
' MatchConnectorPinPairsNumber uses GetPinPairs to copy numbers across connected pins and renumber
' the rest.
Imports ElviNo.VeltaNoIO

Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject


    ''' <summary>
    ''' Gathers harness connection points that overlap this object's graphical sub connection
    ''' points, then recurses into the container from LocatedIn(False), passing the same dictionary
    ''' along. The outermost call therefore returns entries from every level. Exceptions are
    ''' swallowed, so a failure returns whatever was gathered so far.
    ''' </summary>
    Public Overridable Function CorrespondingHarnessConnectionPoints(Optional ByVal AlreadyListedConnectionPoints As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        Try
            ' Only the first call creates the dictionary; every recursive call adds to that one
            ' instance.
            If AlreadyListedConnectionPoints Is Nothing _
            Then AlreadyListedConnectionPoints = New VeltaNoDictionary
            For Each GraphicalObject In Me.NavigationObjects.List
                Dim GraphicalElement As VeltaNoGraphicalElement = GraphicalObject
                Dim GraphicalObject1 = TryCast(GraphicalElement,
                                        VeltaNoGraphicalObject)
                If GraphicalObject1 IsNot Nothing Then
                    For Each ConnectionPoint In GraphicalObject1.AllSubConnectionPoints.List
                        Dim SubConnectionPoint = _
                                CType(ConnectionPoint, VeltaNoConnectionPoint)
                        For Each OverlappingConnectionPoint As VeltaNoConnectionpoint _
                        In SubConnectionPoint.GetOverlappingConnectionPoints.List
                            ' A point is kept only when it has a parent connection object and that
                            ' object is a harness.
                            If OverlappingConnectionPoint IsNot Me _
                            AndAlso OverlappingConnectionPoint.ParentConnectionObject IsNot Nothing _
                            AndAlso OverlappingConnectionPoint.ParentConnectionObject.IsHarness _
                            Then AlreadyListedConnectionPoints.Add(OverlappingConnectionPoint, "")
                        Next
                    Next
                End If
            Next 'For Each GraphicalObject In NavigationObjects.List
            ' When a container exists, its result is returned; it already includes this level's
            ' entries because the dictionary is shared.
            If LocatedIn(False) IsNot Nothing Then Return LocatedIn(False).CorrespondingHarnessConnectionPoints(AlreadyListedConnectionPoints)
        Catch ex As Exception

        End Try
        ' Reached at the top of the containment chain, or after an exception.
        Return AlreadyListedConnectionPoints
    End Function


    ''' <summary>
    ''' Runs only on a root object that is not a library. For each sub work object that has a class
    ''' and a work ID property, it fetches the class's numbering format. It then requests cached ID
    ''' values from the root (global scope) or the parent (local scope). Errors are swallowed.
    ''' </summary>
    Public Sub ForceWorkIDCaching()
        If IsRootObject = False Then Exit Sub 'There Value should be set already in the CatalogueID
        If TypeOf Me Is VeltaNoLibrary Then Exit Sub 'it is up to the VeltaNoWorkObjects objects who own the elements to cach their works
        Try
            For Each SubObject In GetSubObjectsCollection(Me, Nothing, False, False, False).List
                Dim SubWorkObject = TryCast(SubObject, VeltaNoWorkObject)
                If SubWorkObject IsNot Nothing _
                AndAlso SubWorkObject.Class IsNot Nothing _
                AndAlso SubWorkObject.WorkIDProperty IsNot Nothing Then
                    Dim NumberingFormat As VeltaNoNumberingFormat = Nothing
                    If NumberingFormat Is Nothing _
                    Then NumberingFormat = _
                            SubWorkObject.Class.GetNumberingFormat(Nothing, False)
                    If NumberingFormat IsNot Nothing Then
                        Dim CashedValues As Dictionary(Of String, VeltaNoWorkObject)
                        ' A uniqueness scope other than Global or Local requests nothing.
                        Select Case NumberingFormat.UniquenessScope

                            Case VeltaNoNumberingFormat.UniquenessScopes.Global
                                CashedValues = _
                                SubWorkObject.RootWorkObject.CashedGlobalSubObjectsIDValues(SubWorkObject, Nothing)

                            Case VeltaNoNumberingFormat.UniquenessScopes.Local
                                CashedValues = _
                                SubWorkObject.Parent(False).CashedLocalSubObjectsIDValues(SubWorkObject, Nothing)

                        End Select
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        Exit Sub

    End Sub

    ''' <summary>
    ''' For every connector pin, it keeps at most two connection ports and links each as "GroupedIn"
    ''' to the pin. It then links the first connection points of each linked graphical pin as
    ''' "Represents" to those ports in order. Unlike the other walkers here, exceptions are
    ''' rethrown.
    ''' </summary>
    Public Sub EnsureConnectorPinCoherence()
        Try
            For Each SubObject In AllWorkObjects(Nothing, False, False).List
                Dim SubWorkObject = CType(SubObject, VeltaNoWorkObject)
                Dim ConnectorPin = TryCast(SubWorkObject, VeltaNoConnectorPin)
                If ConnectorPin IsNot Nothing Then
                    ' Walks backward from the last index down to 2 so that deletions never shift
                    ' an index still to be visited. Example: 4 ports deletes index 3 then 2,
                    ' leaving 0 and 1. With 2 or fewer ports the loop body never runs.
                    For i As Integer = ConnectorPin.ConnectionPorts.Count - 1 To 2 Step -1
                        Dim ConnectionPort As VeltaNoConnectionPort = TryCast(ConnectorPin.ConnectionPorts.List(i), VeltaNoConnectionPort)
                        If ConnectionPort IsNot Nothing Then
                            ConnectionPort.DeleteObject(True, False, True, False)
                        End If
                    Next
                    For Each ConnectionPort As VeltaNoConnectionPort In ConnectorPin.ConnectionPorts.List
                        ConnectionPort.LinkWith(ConnectorPin, "GroupedIn", Nothing, True)
                    Next
                    For Each LinkedWorkBlock In ConnectorPin.LinkedWorkBlocks.List
                        Dim LinkedConnectorPin = TryCast(LinkedWorkBlock, VeltaNoGraphicalConnectorPin)
                        If LinkedConnectorPin IsNot Nothing Then
                            Dim ConnectionPortCounter As Integer = 0
                            For Each ConnectionPoint As VeltaNoConnectionPoint In LinkedConnectorPin.ConnectionPoints.List
                                ' Stops linking once the counter reaches the port count. Example:
                                ' a pin with one port links only the first point, and later points
                                ' are skipped.
                                If Not (ConnectorPin.ConnectionPorts.Count < ConnectionPortCounter + 1) Then
                                    Dim ConnectionPort = _
                                            TryCast(ConnectorPin.ConnectionPorts.List(ConnectionPortCounter), VeltaNoConnectionPort)
                                    If ConnectionPort IsNot Nothing Then
                                        ConnectionPoint.LinkWith(ConnectionPort, "Represents", Nothing, True)
                                        ' The counter advances only when a port was actually
                                        ' linked, so a non-port entry does not consume a point.
                                        ConnectionPortCounter += 1
                                    End If
                                End If
                                ' At most two points are linked, matching the two ports kept
                                ' above.
                                If ConnectionPortCounter = 2 Then Exit For
                            Next
                        End If
                    Next

                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds (port, pin) pairs from pin-to-pin wiring. It keeps connector pins that have a
    ''' graphical pin and orders them by global graphical position. For each graphical pin's
    ''' connection point, it takes the first connected point that represents a port, and pairs that
    ''' port with the pin the graphical pin represents.
    ''' </summary>
    Private Function GetPinPairs(Optional ByVal AllWorkObjects As VeltaNoDictionary = Nothing) As List(Of KeyValuePair(Of VeltaNoConnectionPort, VeltaNoConnectorPin))
        If AllWorkObjects Is Nothing _
        Then AllWorkObjects = Me.AllWorkObjects(Nothing, False, False)
        Dim ConnectorPins As New VeltaNoDictionary
        ' The full work-object set is fetched here only when the caller passes none.
        For Each SubWorkObject As VeltaNoWorkObject In AllWorkObjects.List
            Dim ConnectorPin = TryCast(SubWorkObject, VeltaNoConnectorPin)
            If ConnectorPin IsNot Nothing Then
                For Each LinkedWorkBlock In ConnectorPin.LinkedWorkBlocks.List
                    Dim LinkedConnectorPin = TryCast(LinkedWorkBlock, VeltaNoGraphicalConnectorPin)
                    If LinkedConnectorPin IsNot Nothing _
                    Then ConnectorPins.Add(ConnectorPin, "")
                Next
            End If
        Next
        ' The ordering decides which side of a connection is visited first, and so which side
        ' produces the pair.
        ConnectorPins = VeltaNoGraphicalObject.SortGraphicalObjectsBasedOnGlobalGraphicalPosition(ConnectorPins)
        Dim ConnectionPortsAndPins As New _
            List(Of KeyValuePair(Of VeltaNoConnectionPort, VeltaNoConnectorPin))
        ' Shared across all pins, so a connected point examined once is never considered again in
        ' this run.
        Dim AnalizedConnectionPoints As New HashSet(Of VeltaNoConnectionPoint)
        For Each ConnectorPin As VeltaNoConnectorPin In ConnectorPins.List
            For Each LinkedWorkBlock In ConnectorPin.LinkedWorkBlocks.List
                Dim LinkedConnectorPin = TryCast(LinkedWorkBlock, VeltaNoGraphicalConnectorPin)
                If LinkedConnectorPin IsNot Nothing Then
                    For Each SubConnectionPoint In LinkedConnectorPin.ConnectionPoints.List
                        Dim ConnectionPoint As VeltaNoConnectionPoint = _
                            CType(SubConnectionPoint, VeltaNoConnectionPoint)
                        ' Limits each connection point to at most one pair.
                        Dim Found As Boolean = False
                        For Each ConnectedConnectionPoint In ConnectionPoint.ConnectedWorkBlocksConnectionPoints.List
                            Dim CC As VeltaNoConnectionPoint = ConnectedConnectionPoint
                            If Found = False _
                            AndAlso AnalizedConnectionPoints.Contains(CC) = False Then
                                ' A point listed among its own connections is ignored.
                                If CC IsNot ConnectionPoint Then
                                    If CC.RepresentedConnectionPort IsNot Nothing Then
                                        Dim ConnectionPortAndPin As _
                                            New KeyValuePair(Of VeltaNoConnectionPort, VeltaNoConnectorPin)(CC.RepresentedConnectionPort, LinkedConnectorPin.RepresentedPin)
                                        ConnectionPortsAndPins.Add(ConnectionPortAndPin)
                                        Found = True
                                    End If
                                End If
                            End If
                            ' Recorded whether or not it produced a pair, so skipped points are
                            ' excluded from later matches too.
                            AnalizedConnectionPoints.Add(CC)
                        Next
                    Next
                End If
            Next
        Next
        Return ConnectionPortsAndPins
    End Function


    ''' <summary>
    ''' Copies numbers across each pair from GetPinPairs and records which pins took a number. Pins
    ''' on touched connectors that took none get a cleared work ID and fresh numbering, and each
    ''' touched connector then re-sorts its pins.
    ''' </summary>
    Private Sub MatchConnectorPinPairsNumber()
        Dim ModifiedConnectors As New VeltaNoDictionary
        Dim RenumberedConnectorPins As New VeltaNoDictionary
        For Each ConnectionPortAndPin In GetPinPairs(Nothing)
            Dim ConnectionPort As VeltaNoConnectionPort = ConnectionPortAndPin.Key
            Dim ConnectorPin As VeltaNoConnectorPin = ConnectionPortAndPin.Value
            ModifiedConnectors.Add(ConnectorPin.ParentConnector, "")
            Dim ConnectionPortIsGrouped As Boolean = True
            ' ConnectionPortIsGrouped is always True, so this branch runs exactly when the port
            ' has no parent connector pin, and the pin then takes the port's number.
            If ConnectionPortIsGrouped = (ConnectionPort.ParentConnectorPin Is Nothing) Then
                ConnectorPin.Number = ConnectionPort.Number
                RenumberedConnectorPins.Add(ConnectorPin, "")
            Else
                ModifiedConnectors.Add(ConnectionPort.ParentConnectorPin.ParentConnector, "")
                ' Only the first case whose test is True runs. A plug
                ' pin facing a non-jack pin matches the first case and is not marked renumbered,
                ' so it falls through to the reset loop below.
                Select Case True

                    ' Plug pin facing a jack pin: the jack-side pin takes the plug pin's number,
                    ' so numbers flow from plug to jack.
                    Case Is = (ConnectorPin.ParentConnector IsNot Nothing AndAlso ConnectorPin.ParentConnector.Gender = VeltaNoConnector.ConnectorGenders.Plug)
                        If (ConnectionPort.ParentConnectorPin.ParentConnector IsNot Nothing _
                                    AndAlso ConnectionPort.ParentConnectorPin.ParentConnector.Gender = VeltaNoConnector.ConnectorGenders.Jack) Then
                            ConnectionPort.ParentConnectorPin.Number = ConnectorPin.Number
                            RenumberedConnectorPins.Add(ConnectorPin, "")
                            RenumberedConnectorPins.Add(ConnectionPort.ParentConnectorPin, "")
                        End If

                    ' Jack pin facing a plug pin: again the jack pin takes the plug's number,
                    ' keeping the plug-to-jack direction.
                    Case Is = (ConnectorPin.ParentConnector IsNot Nothing _
                                    AndAlso ConnectorPin.ParentConnector.Gender = VeltaNoConnector.ConnectorGenders.Jack)
                        If (ConnectionPort.ParentConnectorPin.ParentConnector IsNot Nothing _
                                    AndAlso ConnectionPort.ParentConnectorPin.ParentConnector.Gender = VeltaNoConnector.ConnectorGenders.Plug) Then
                            ConnectorPin.Number = _
                                ConnectionPort.ParentConnectorPin.Number
                            RenumberedConnectorPins.Add(ConnectorPin, "")
                            RenumberedConnectorPins.Add(ConnectionPort.ParentConnectorPin, "")
                        End If

                    ' Reached only when this pin's connector is neither plug nor jack. Both pins
                    ' keep their current numbers but count as renumbered, so the reset loop leaves
                    ' them alone.
                    Case Is = (ConnectorPin.ParentConnector IsNot Nothing)
                        RenumberedConnectorPins.Add(ConnectorPin, "")
                        RenumberedConnectorPins.Add(ConnectionPort.ParentConnectorPin, "")

                End Select
            End If
        Next
        ' Runs after every pair is processed, so a pin numbered by any pair is protected, whatever
        ' the pair order.
        For Each ModifiedConnector As VeltaNoConnector In ModifiedConnectors.List
            For Each ConnectorPin As VeltaNoConnectorPin In ModifiedConnector.ChildrenPins.List
                ' The renumbered set is checked by the pin's ID key.
                If RenumberedConnectorPins.ContainsKey(ConnectorPin.ID) = False Then
                    ConnectorPin.WorkIDProperty.SetValue(ConnectorPin, "", True, False)
                    ConnectorPin.Renumber(Nothing, Nothing)
                End If
            Next
        Next 'For Each ModifiedConnector As VeltaNoConnector In ModifiedConnectors.List
        ' Sorting comes last so that it sees the final numbers.
        For Each ModifiedConnector As VeltaNoConnector In ModifiedConnectors.List
            ModifiedConnector.SortConnectorPins()
        Next


    End Sub

    ''' <summary>
    ''' Works in two passes: first it clears every non-frozen work ID, then it renumbers. When
    ''' Renumber runs, no selected object still holds its previous ID. Frozen IDs and objects
    ''' without a work ID property are untouched in both passes. A Nothing or empty selection does
    ''' nothing.
    ''' </summary>
    Public Sub RenumberSelectedWorkObjects(ByVal SelectedWorkObjects As VeltaNoDictionary)
        If SelectedWorkObjects Is Nothing OrElse SelectedWorkObjects.Count = 0 Then Exit Sub
        For Each SelectedWorkObject As VeltaNoWorkObject In SelectedWorkObjects.List
            If SelectedWorkObject.WorkIDProperty IsNot Nothing AndAlso SelectedWorkObject.WorkIDFrozen = False _
            Then SelectedWorkObject.WorkIDProperty.SetValue(SelectedWorkObject, "", True, False)
        Next
        For Each SelectedWorkObject As VeltaNoWorkObject In SelectedWorkObjects.List
            If SelectedWorkObject.WorkIDProperty IsNot Nothing AndAlso SelectedWorkObject.WorkIDFrozen = False _
            Then SelectedWorkObject.Renumber(Nothing, Nothing)
        Next
    End Sub


    ''' <summary>
    ''' Writes the environment name and then a class ID string, in the order LoadFromStream reads
    ''' them. A resolved object, or one with a context object, writes its live class's ID, or an
    ''' empty string without a class. Otherwise the stored _ClassID is written back as read, with
    ''' Nothing written as empty.
    ''' </summary>
    Public Overrides Function SaveToFile(ByRef Writer As System.IO.BinaryWriter) As Boolean
        SaveToFile = MyBase.SaveToFile(Writer)
        Writer.Write(_EnvironmentName)
        If _LoadResolved = True Or ContextObject IsNot Nothing Then
            If _Class IsNot Nothing Then
                Writer.Write(_Class.ID)
            Else
                Writer.Write("")
            End If
        Else
            If _ClassID Is Nothing Then _ClassID = ""
            Writer.Write(_ClassID)
        End If

    End Function


    ''' <summary>
    ''' The class stays unresolved after reading; only its ID string is held until
    ''' ProcessReferencesAfterLoad.
    ''' </summary>
    Public Overrides Function LoadFromStream(ByVal FileVersion As Integer, ByRef Reader As System.IO.BinaryReader, CurrentInstanceID As String) As VeltaNoLoadedObjectStatuses
        LoadFromStream = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)
        _EnvironmentName = Reader.ReadString
        _ClassID = Reader.ReadString
        Exit Function

    End Function


    ''' <summary>
    ''' Resolves the environment and class after loading. It returns False, leaving _ClassID set,
    ''' when the base step fails or no environment is found. CurrentEnvironment is ByRef, so a found
    ''' environment is handed back to the caller for later objects.
    ''' </summary>
    Public Overrides Function ProcessReferencesAfterLoad(ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary, ByVal ParentObject As VeltaNoObject, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing) As Boolean
        If MyBase.ProcessReferencesAfterLoad(LoadedVeltaNoBaseObjects, ParentObject, CurrentEnvironment) = False Then Return False
        If CurrentEnvironment Is Nothing And _EnvironmentName.Trim <> "" _
        Then CurrentEnvironment = GetEnvironment(_EnvironmentName, Nothing)
        If CurrentEnvironment Is Nothing Then Return False
        ' The stored name is replaced by the resolved environment's own name.
        _EnvironmentName = CurrentEnvironment.Name
        If _ClassID IsNot Nothing And CurrentEnvironment IsNot Nothing Then _Class = _
            TryCast(CurrentEnvironment.GetEnvironmentElementByID(_ClassID), VeltaNoClass)
        ' Falls back to objects loaded in the same batch when the environment has no element with
        ' that ID.
        If _Class Is Nothing _
        Then If LoadedVeltaNoBaseObjects.ContainsKey(_ClassID) _
        Then _Class = TryCast(LoadedVeltaNoBaseObjects.Item(_ClassID, -1), VeltaNoClass)
        ' Clearing the ID marks the reference as resolved.
        _ClassID = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Equal only if the base comparison passes, the environment names match exactly, and both
    ''' point to the same class instance.
    ''' </summary>
    Public Overrides Function CompareWith(SourceObject As VeltaNoBaseObject) As Boolean
        If MyBase.CompareWith(SourceObject) = False Then Return False
        Dim SourceWorkObject As VeltaNoWorkObject =
        TryCast(SourceObject, VeltaNoWorkObject)
        If _EnvironmentName <> SourceWorkObject._EnvironmentName Then Return False
        If [Class] IsNot SourceWorkObject.Class Then Return False
        Return True
    End Function

    ''' <summary>
    ''' After the base items, adds the environment name and then, depending on ForSaveOrCopy, either
    ''' the class ID or the live environment and class references. ReadObjectSnapShot reads these in
    ''' the same order.
    ''' </summary>
    Public Overrides Function MakeObjectSnapShot(Optional ByVal ObjectSnapShot As VeltaNoSnapShot = Nothing, Optional ByVal ForSaveOrCopy As Boolean = False, Optional ByVal VeltaNoMagic As Boolean = False) As VeltaNoSnapShot
        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, VeltaNoMagic)
        ObjectSnapShot.Add(_EnvironmentName)
        If ForSaveOrCopy Then
            If _Class IsNot Nothing Then
                ObjectSnapShot.Add(_Class.ID)
            Else
                ObjectSnapShot.Add("")
            End If
        Else
            ObjectSnapShot.Add(_Environment)
            ObjectSnapShot.Add(_Class)
        End If

        Return ObjectSnapShot
    End Function

    ''' <summary>
    ''' Must be called with ForLoadOrCopy matching the ForSaveOrCopy used to make the snapshot.
    ''' Otherwise it reads a string as an environment, or the reverse.
    ''' </summary>
    Public Overrides Function ReadObjectSnapShot(
            ByVal ObjectSnapShot As VeltaNoSnapShot,
            ByVal VeltaNoMagic As Boolean,
            Optional ByVal ForLoadOrCopy As Boolean = False,
            Optional ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing,
            Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing,
            Optional ByVal ReferencedInstanceID As String = "",
            Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot

        ReadObjectSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)
        _EnvironmentName = CType(ObjectSnapShot.ReadItem, String)
        If ForLoadOrCopy = True Then
            _Environment = GetEnvironment(_EnvironmentName, CurrentEnvironment)
            ' On failure the class item is left unread and _CreationError flags the object.
            If _Environment Is Nothing Then
                _CreationError = True
                Exit Function
            End If
            ' Hands the resolved environment back through the ByRef parameter.
            CurrentEnvironment = _Environment
            Dim ClassID As String = CType(ObjectSnapShot.ReadItem, String)
            _Class = CType(_Environment.GetEnvironmentElementByID(ClassID), VeltaNoClass)
        Else
            _Environment = CType(ObjectSnapShot.ReadItem, VeltaNoEnvironment)
            _Class = CType(ObjectSnapShot.ReadItem, VeltaNoClass)
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Returns CurrentEnvironment when its file path equals EnvironmentPath, ignoring case and
    ''' surrounding spaces. Otherwise it asks the session by a name derived from FullFilePathOnLoad,
    ''' or by _EnvironmentName when that derived name is blank.
    ''' </summary>
    Private Function GetEnvironment(ByVal EnvironmentPath As String, ByVal CurrentEnvironment As VeltaNoEnvironment) As VeltaNoEnvironment
        GetEnvironment = Nothing
        If CurrentEnvironment IsNot Nothing Then
            If CurrentEnvironment.FilePath.Trim.ToUpper = EnvironmentPath.Trim.ToUpper _
            Then GetEnvironment = CurrentEnvironment
        End If
        If GetEnvironment Is Nothing Then
            Dim CommandName As String =
            VeltaNoEnvironment.GetEnvironmentNameFromPath(FullFilePathOnLoad)
            If CommandName.Trim <> "" _
            Then GetEnvironment =
            Session.GetEnvironment(CommandName, True) _
            Else GetEnvironment =
            Session.GetEnvironment(_EnvironmentName, True)
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Reacts to a changed value by the refreshed property's definition or name. It always updates
    ''' layout instances and calls the base handler last, even when ValueHolder is not a property.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As IVeltaNoValueHolder = Nothing)
        Dim Prop As VeltaNoProperty = TryCast(ValueHolder, VeltaNoProperty)
        If Prop IsNot Nothing Then
            ' The refresh may yield Nothing, which the next check covers.
            Prop = CType(Prop.RefreshObject(), VeltaNoProperty)

        End If
        If Prop IsNot Nothing Then
            ' A CatalogueID change on a root object, outside file-path synchronisation, detaches
            ' the object from its file path.
            If IsRootObject _
            AndAlso Prop.Definition Is CatalogueIDProperty _
            AndAlso SynchronisingCatalogueIDWithFilePath = False Then
                FilePath = ""
                ' A new object ID is generated only when lazy loading is not allowed.
                If LazyLoadAllowed = False Then _ObjectID = GenerateSubID()
            End If
            If Prop.Definition Is QuantityPropertyDefinition Then EnsureSufficientQuantity(True)
            If Prop.Name = "Modify built system" Then
                If ModifyBuiltSystem = True _
                Then Session.ShowMessage(Session.Messages.GetMessage("VeltaNoWorkObject_ModifyBuiltSystemOn")) _
                Else Session.ShowMessage(Session.Messages.GetMessage("VeltaNoWorkObject_ModifyBuiltSystemOff"))

            End If
            If Prop.Name = "Show Work ID value on sub-parts" Then
                ' The setting affects how sub-parts display, so cached values are reset on this
                ' object and on every graphical element of every sub work object before the GUIs
                ' are refreshed.
                ResetCashedValues(True, Nothing)
                For Each SubWorkObject As VeltaNoWorkObject In AllWorkObjects(Nothing, False, False).List
                    For Each SubGraphicalElement As VeltaNoGraphicalElement In SubWorkObject.NavigationObjects.List
                        SubGraphicalElement.ResetCashedValues(True, Nothing)
                    Next
                Next
                Session.RefreshGUIs()
            End If
            ' Any catalogue ID change makes the root drop its catalogue-ID lookup cache and
            ' announce changed children.
            If Prop.IsCatalogueIDProperty(Me) _
            AndAlso RootWorkObject IsNot Nothing Then
                RootWorkObject.ResetCashedListOfWorkObjectsByCatalogueID()
                RootWorkObject.RaiseEvent_ObjectChildrenChanged()
            End If
            If ChildConfigurationTools IsNot Nothing Then ChildConfigurationTools.RaiseEvent_ObjectValueChanged(Nothing)
        End If
        UpdateLayoutInstancesIfNeeded()

        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
    End Sub


End Class
