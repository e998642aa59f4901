' Assigns identifiers to work objects and keeps their equipotential (net) structure consistent
' with the drawn connections. RenumberStructure runs a staged pass over sheets, work field
' classes, nets and wires. It first rebuilds nets through ProcessEquipotentials, which groups
' connections sheet by sheet with GetGroupedConnections, and then clears and reissues IDs through
' each object's Renumber. GetNextValidIDValue picks the first free value against a dictionary like
' the one GetUniquenessScopeIDList returns, and the sorting helpers reorder children so that
' numbers follow drawing position. The shared ProcessedEquipotentials collection carries state
' between stages, and the flags ProcessingEquipotentials and RenumberingStructreInProcess mark
' work in progress.
Imports WW.Math
Imports WW.Cad.Model
Imports WW.Cad.Model.Objects
Imports System.Math
Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject

    ''' <summary>
    ''' Builds a candidate pattern, then fills its "&lt;#&gt;" placeholder with order numbers until
    ''' the result is either absent from WorkIDDictionary or already owned by this object. For the
    ''' work ID property the pattern comes from the format text evaluated on ReferenceObject, which
    ''' defaults to this object; for any other property it is the class name followed by "
    ''' &lt;#&gt;". A pattern without "&lt;#&gt;" is returned as is, unchecked, and
    ''' StoredOrderNumber is left untouched. The loop ends only on a free value, and
    ''' WorkIDDictionary must not be null.
    ''' </summary>
    Protected Overridable Function GetNextValidIDValue(IDProperty As IVeltaNoValueHolder, NumberingFormat As VeltaNoNumberingFormat, WorkIDDictionary As Dictionary(Of String, VeltaNoWorkObject), Optional ReferenceObject As VeltaNoWorkObject = Nothing, Optional ByRef StoredOrderNumber As String = "") As String
        Dim QueryString As String
        Dim GenerateFirstNumber As Boolean
        Dim CurrentNumber As Integer
        Dim IncrementValue As Integer
        Dim CandidateID As String = ""
        Dim CandidateBaseStrings As String = "<#>"

        If NumberingFormat Is Nothing Then Return ""

        If IDProperty Is Nothing Then Return ""

        If IDProperty.IsWorkIDProperty(Me) Then

            If NumberingFormat IsNot Nothing Then CandidateBaseStrings = NumberingFormat.Value.Trim

            If ReferenceObject Is Nothing Then ReferenceObject = Me

            ' Query placeholders in the format text are resolved against the reference object into
            ' CandidateID; the cstNoSuchQueryError marker is then stripped, so a failed query
            ' contributes no text.
            VeltaNoSetting.SharedProcessQueriesForValue(ReferenceObject, CandidateBaseStrings, CandidateID, True)
            CandidateID = CandidateID.Replace(cstNoSuchQueryError, "")

            ' When the class controls uniqueness and the format is not blank, a placeholder is
            ' appended if the evaluated text lacks one, so the loop below can still vary the
            ' result.
            If [Class] IsNot Nothing Then
                If [Class].ControlUniqueness Then
                    If Not CandidateBaseStrings.Trim() = "" Then
                        If Not CandidateID.Contains("<#>") Then CandidateID += "<#>"
                    End If
                End If
            End If
        Else
            CandidateID = [Class].Name + " <#>"
        End If

        QueryString = IDProperty.GetValue(Me, True)

        GenerateFirstNumber = False
        CurrentNumber = 0
        IncrementValue = 1
        If NumberingFormat IsNot Nothing Then
            ' The starting number, the step and whether the first try uses the format's
            ' empty-first form all come from the format.
            CurrentNumber = NumberingFormat.GetIncrementStartNumber
            GenerateFirstNumber = NumberingFormat.EmptyFirstValue
            IncrementValue = NumberingFormat.OrderNumberIncrement
        End If

        Dim CurrentOrderNumberText As String = ""
        Dim NewIDValue As String = ""
        ' Each pass renders one candidate. Example: start 1, step 2, EmptyFirstValue false, with 1
        ' and 3 held by other objects: the loop tries 1, then 3, then 5, and returns the value
        ' rendered with 5. With EmptyFirstValue true, the first try passes -1; if that value is
        ' taken, the flag is cleared without incrementing, so the second try uses the start number
        ' itself.
        Do
            If Not CandidateID.Contains("<#>") Then
                Return CandidateID
            ElseIf GenerateFirstNumber And CandidateID <> "<#>" Then
                NewIDValue = NumberingFormat.ReplaceOrderNumberWithIncrementValue(CandidateID, -1, Nothing)
            Else
                ' Only this branch hands CurrentOrderNumberText to the format. The -1 branch
                ' passes Nothing, so when that first try wins, StoredOrderNumber receives the
                ' initial empty text.
                NewIDValue = NumberingFormat.ReplaceOrderNumberWithIncrementValue(CandidateID, CurrentNumber, CurrentOrderNumberText)
                GenerateFirstNumber = False
            End If

            ' The lookup is an exact, case-sensitive match on the trimmed text.
            NewIDValue = NewIDValue.Trim

            ' An ID already held by this object counts as free, so an object that keeps its own
            ' number gets that number back.
            If WorkIDDictionary.ContainsKey(NewIDValue) Then
                If WorkIDDictionary(NewIDValue) Is Me Then
                    Exit Do
                End If
            Else
                Exit Do
            End If
            If Not GenerateFirstNumber Then
                CurrentNumber += IncrementValue
            Else
                GenerateFirstNumber = False
            End If
        Loop
        StoredOrderNumber = CurrentOrderNumberText

        Return NewIDValue
    End Function
    ''' <summary>
    ''' Maps each work ID to the first object in list order that carries it; later holders of the
    ''' same ID are dropped, and objects without a work ID property are ignored. Keys stay in string
    ''' order, so "10" sorts before "9".
    ''' </summary>
    Private Function GetSortedIDList(ExitingObjects As VeltaNoDictionary) As SortedList(Of String, VeltaNoWorkObject)
        Dim IDProperty As IVeltaNoValueHolder
        Dim CurrentObject As VeltaNoWorkObject
        Dim ObjectID As String

        Dim WorkIDList As New SortedList(Of String, VeltaNoWorkObject)

        For Each CurrentObject In ExitingObjects.List
            IDProperty = CurrentObject.WorkIDProperty

            If IDProperty IsNot Nothing Then
                ObjectID = IDProperty.GetValue(CurrentObject, True)
                If Not WorkIDList.ContainsKey(ObjectID) Then
                    WorkIDList.Add(ObjectID, CurrentObject)
                End If
            End If
        Next

        Return WorkIDList

    End Function
    ''' <summary>
    ''' Produces the same mapping as GetSortedIDList but unordered, and TryCast skips entries that
    ''' are not work objects. The first holder of each ID wins, so a duplicated ID still reads as
    ''' taken for every other object.
    ''' </summary>
    Private Function GetWorkIDHashSet(ExitingObjects As VeltaNoDictionary) As Dictionary(Of String, VeltaNoWorkObject)

        Dim WorkIDList As New Dictionary(Of String, VeltaNoWorkObject)

        For Each CurrentObject As VeltaNoObject In ExitingObjects.List
            Dim IDProperty As IVeltaNoValueHolder
            Dim ObjectID As String
            Dim CurrentWorkObject As VeltaNoWorkObject

            CurrentWorkObject = TryCast(CurrentObject, VeltaNoWorkObject)

            If CurrentWorkObject IsNot Nothing Then
                IDProperty = CurrentWorkObject.WorkIDProperty

                If IDProperty IsNot Nothing Then
                    ObjectID = IDProperty.GetValue(CurrentWorkObject, True)
                    If Not WorkIDList.ContainsKey(ObjectID) Then
                        WorkIDList.Add(ObjectID, CurrentWorkObject)
                    End If
                End If
            End If
        Next

        Return WorkIDList

    End Function
    ''' <summary>
    ''' Collects the IDs already in use within a numbering format's uniqueness scope; the format
    ''' defaults to the class's own. Global scope searches from the root, Local scope from the
    ''' parent, and any other scope yields an empty set, so nothing counts as taken. A missing
    ''' format yields an empty dictionary, but Global scope without a root yields Nothing, which
    ''' callers must handle.
    ''' </summary>
    Public Function GetUniquenessScopeIDList(Optional ByVal CurrentNumberingFormat As VeltaNoNumberingFormat = Nothing) As Dictionary(Of String, VeltaNoWorkObject)
        Dim ScopeObjectsList As VeltaNoDictionary

        Dim WorkIDList As New Dictionary(Of String, VeltaNoWorkObject)


        If CurrentNumberingFormat Is Nothing Then
            CurrentNumberingFormat = [Class].GetNumberingFormat(Nothing, False)
        End If

        If CurrentNumberingFormat Is Nothing Then Return WorkIDList

        ScopeObjectsList = Nothing

        Select Case CurrentNumberingFormat.UniquenessScope

            Case VeltaNoNumberingFormat.UniquenessScopes.Global
                If RootWorkObject Is Nothing Then Return Nothing
                ' The uniqueness control class and the format are passed to
                ' GetWorkObjectsCollection to choose which objects contribute their IDs.
                ScopeObjectsList = RootWorkObject.GetWorkObjectsCollection([Class].GetUniquenessControlClass(), CurrentNumberingFormat, Nothing)

            Case VeltaNoNumberingFormat.UniquenessScopes.Local
                ScopeObjectsList = Parent(False).GetWorkObjectsCollection([Class].GetUniquenessControlClass(), CurrentNumberingFormat, Nothing)

            Case Else
                ScopeObjectsList = New VeltaNoDictionary

        End Select

        WorkIDList = GetWorkIDHashSet(ScopeObjectsList)

        Return WorkIDList

    End Function
    ''' <summary>
    ''' Removes, in place, every entry whose class is missing or is not a subclass of the uniqueness
    ''' control class, and returns the same list. Without a control class the list comes back
    ''' untouched. Any exception ends the filtering silently and returns the list as far as it got.
    ''' </summary>
    Private Function RemoveOutOfSkopeObjects(ByVal SourceWorkObjectList As VeltaNoDictionary) As VeltaNoDictionary
        Dim ClassOfInterest As VeltaNoClass
        Dim CurrentObject As VeltaNoWorkObject
        Dim ObjectIndex As Integer
        Dim StartIndex As Integer

        Try
            ClassOfInterest = [Class].GetUniquenessControlClass()
            If ClassOfInterest Is Nothing Then Return SourceWorkObjectList

            StartIndex = SourceWorkObjectList.Count - 1
            ' Walks backwards so that removing an entry does not shift the indices still to be
            ' visited.
            For ObjectIndex = StartIndex To 0 Step -1
                CurrentObject = SourceWorkObjectList.List(ObjectIndex)
                If ClassOfInterest IsNot Nothing Then
                    If CurrentObject.Class Is Nothing OrElse Not CurrentObject.Class.IsSubClassOf(ClassOfInterest.Name, True) Then
                        SourceWorkObjectList.Remove(CurrentObject)
                    End If
                End If
            Next

        Catch ex As Exception

        End Try

        Return SourceWorkObjectList

    End Function
    ''' <summary>
    ''' Renumbers in stages chained by the loop below: Sheet, Work field classes, Equipotential by
    ''' connected ports, Equipotential, Wires. With no stage name, every stage runs after full
    ''' preparation. A named stage runs alone, except that the two equipotential stages continue to
    ''' the end: "Renumber Equipotential by connected ports" runs itself, then "Renumber
    ''' Equipotential", then "Renumber Wires". With ModifyBuiltSystem set, nets are rebuilt and the
    ''' name is forced to "Renumber Sheet", which counts as a named stage, so only sheets are
    ''' renumbered.
    ''' </summary>
    Public Overridable Sub RenumberStructure(Optional RenumberStageName As String = Nothing)
        Dim SourceWorkObjectList As VeltaNoDictionary
        Dim InitializeRenumbering As Boolean
        Dim AllWorkObjectsList As VeltaNoDictionary
        Dim AllFolderAndSheetList As VeltaNoDictionary
        Dim BaseWorkObjectList As VeltaNoDictionary
        Dim StoredUniqunessKey As String = ""

        If ModifyBuiltSystem Then
            ProcessEquipotentials(Nothing)
            RenumberStageName = "Renumber Sheet"
        End If

        SourceWorkObjectList = New VeltaNoDictionary
        ' Each run starts with no nets marked as processed. The by-connected-ports stage passes
        ' this collection to every port, and both collection loops below skip any net found in it.
        ProcessedEquipotentials = New VeltaNoDictionary
        ResetValidationStatus(Nothing, Nothing)

        InitializeRenumbering = False
        If RenumberStageName Is Nothing Then
            ' Full preparation orders children by drawing position, refreshes cabling, rebuilds
            ' nets, orders nets by connection position, and then blanks every unfrozen net ID
            ' among direct children.
            RenumberStageName = "Renumber Sheet"
            SortWorkObjectsBasedOnGraphicalPosition()
            UpdateCabling()
            ProcessEquipotentials(Nothing)
            SortEquipotentialBasedOnConnectionPositions()
            ClearEquipotentialNumbers()
        Else
            InitializeRenumbering = True

            ' A named stage gets only the preparation it needs; other names, including "Renumber
            ' Equipotential" and "Renumber Wires", get none here.
            Select Case RenumberStageName
                Case "Renumber Work field classes"
                    SortWorkObjectsBasedOnGraphicalPosition()
                    MatchConnectorPinPairsNumber()

                Case "Renumber Equipotential by connected ports"
                    UpdateCabling()
                    ProcessEquipotentials(Nothing)
                    SortWorkObjectsBasedOnGraphicalPosition()
            End Select
        End If

        ' These lists feed the Sheet, Work field classes and Equipotential stages; the Wires stage
        ' builds its own list of net branches.
        AllWorkObjectsList = AllWorkObjects(Nothing, False, False)
        AllFolderAndSheetList = New VeltaNoDictionary(GetFoldersAndSheets(True, Nothing))
        BaseWorkObjectList = Nothing

        ' The shared flag stays raised for the whole stage loop and is lowered only after it.
        VeltaNoObject.RenumberingStructreInProcess = True
        StoredUniqunessKey = ""
        Do
            ' StoredUniqunessKey is a class name, and only objects whose class is a subclass of it
            ' are renumbered in the stage. The by-connected-ports stage needs no object list
            ' because it works through ports instead.
            Select Case RenumberStageName
                Case "Renumber Sheet"
                    StoredUniqunessKey = "Sheet"
                    BaseWorkObjectList = AllFolderAndSheetList

                Case "Renumber Work field classes"
                    StoredUniqunessKey = "Work field classes"
                    BaseWorkObjectList = AllWorkObjectsList

                Case "Renumber Equipotential by connected ports"
                    StoredUniqunessKey = "Net"
                    BaseWorkObjectList = Nothing

                Case "Renumber Equipotential"
                    StoredUniqunessKey = "Net"
                    BaseWorkObjectList = AllWorkObjectsList
                    EnsureMinimalTerminalPresenceOnAllTerminalStrips()

                Case "Renumber Wires"
                    StoredUniqunessKey = "Net branch"
                    BaseWorkObjectList = GetAllNetBranches()
                    ' Wires are routed after the net branches are listed and before any of them is
                    ' renumbered.
                    RouteAllWires()
            End Select

            If RenumberStageName <> "Renumber Equipotential by connected ports" Then
                ' Works in two passes: the first collects eligible objects and blanks their
                ' unfrozen IDs, the second renumbers them. Because all blanking happens before the
                ' first Renumber call, no unfrozen object in the stage still carries its old ID
                ' while the others are numbered. Frozen objects keep their IDs but are still
                ' passed to Renumber.
                SourceWorkObjectList = New VeltaNoDictionary

                For Each CurrentWorkObject As VeltaNoWorkObject In BaseWorkObjectList.List
                    If CurrentWorkObject.WorkIDProperty IsNot Nothing Then

                        If CurrentWorkObject.Class.GetNumberingFormat(Nothing, False) IsNot Nothing Then
                            ' Objects that decline renumbering are skipped, but a terminal strip
                            ' among them runs its own full RenumberStructure.
                            If CurrentWorkObject.ShouldRenumber(Me) Then
                                If CurrentWorkObject.Class.IsSubClassOf(StoredUniqunessKey, True) And Not ProcessedEquipotentials.ContainsKey(CurrentWorkObject.ID) Then
                                    If Not CurrentWorkObject.WorkIDFrozen Then
                                        CurrentWorkObject.WorkIDProperty.SetValue(CurrentWorkObject, "", True, False)
                                    End If
                                    SourceWorkObjectList.Add(CurrentWorkObject, "")
                                End If
                            Else
                                Dim ObjectToProcess = TryCast(CurrentWorkObject, VeltaNoTerminalStrip)

                                If ObjectToProcess IsNot Nothing Then
                                    ObjectToProcess.RenumberStructure(Nothing)
                                End If
                            End If
                        End If
                    End If
                Next

                For Each CurrentWorkObject As VeltaNoWorkObject In SourceWorkObjectList.List
                    Dim EquipotentialToProcess As VeltaNoEquipotential

                    EquipotentialToProcess = TryCast(CurrentWorkObject, VeltaNoEquipotential)

                    ' The processed set is checked again just before each call, so an
                    ' equipotential recorded as processed after collection is not renumbered here.
                    If EquipotentialToProcess Is Nothing OrElse Not ProcessedEquipotentials.ContainsKey(EquipotentialToProcess.ID) Then
                        CurrentWorkObject.Renumber(Nothing, Nothing)
                    End If
                Next
            Else
                ProcessEquipotentialByConnectedComponents()
            End If

            ' A named stage exits here unless it is an equipotential stage; for example, starting
            ' at "Renumber Work field classes" runs that stage and stops.
            If InitializeRenumbering Then
                If Not (RenumberStageName = "Renumber Equipotential by connected ports" Or RenumberStageName = "Renumber Equipotential") Then
                    Exit Do
                End If
            End If

            ' Advances to the next stage; Wires is the last.
            Select Case RenumberStageName
                Case "Renumber Sheet"
                    RenumberStageName = "Renumber Work field classes"

                Case "Renumber Work field classes"
                    RenumberStageName = "Renumber Equipotential by connected ports"

                Case "Renumber Equipotential by connected ports"
                    RenumberStageName = "Renumber Equipotential"

                Case "Renumber Equipotential"
                    RenumberStageName = "Renumber Wires"

                Case "Renumber Wires"
                    Exit Do
            End Select
        Loop
        ' After all stages the processed set is emptied, the shared flag is lowered and cached
        ' values are reset.
        ProcessedEquipotentials = New VeltaNoDictionary

        VeltaNoObject.RenumberingStructreInProcess = False

        ResetCashedValues(True, Nothing)

    End Sub

    ''' <summary>
    ''' Routes every routable work object through its harness, unless the viewer status check for
    ''' "RouteThroughHarness" returns a positive value, in which case nothing is routed.
    ''' </summary>
    Private Sub RouteAllWires()
        Dim CurrentRoutableElement As IVeltaNoRoutableElement
        Dim AllWorkObjectsList As VeltaNoDictionary
        Dim OutPutStatus As Integer

        OutPutStatus = Session.GetViewerStatusForFunctionCall("RouteThroughHarness", False, 1)
        If OutPutStatus > 0 Then Return

        AllWorkObjectsList = AllWorkObjects(Nothing, False, False)

        For Each CurrentObject As VeltaNoWorkObject In AllWorkObjectsList.List
            CurrentRoutableElement = TryCast(CurrentObject, IVeltaNoRoutableElement)

            If CurrentRoutableElement IsNot Nothing Then
                CurrentRoutableElement.RouteThroughHarness()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Warns only when the latest view state exists and its view level is below 2. The message
    ''' lists the net branch class of each connection under the root, one per line with HTML line
    ''' breaks, and nothing is shown when no class is found.
    ''' </summary>
    Public Sub DisplayNetBranchWarningMessageIfNeeded()
        Dim ListOfClasseToModify As VeltaNoDictionary
        Dim CallingViewStatus As Integer

        ListOfClasseToModify = Nothing
        If Session.CurrentView.LatestViewState IsNot Nothing Then
            CallingViewStatus = Session.CurrentView.LatestViewState.ViewLevel
            If CallingViewStatus < 2 Then
                ListOfClasseToModify = GetNetBranchesClassToUpdate()
            End If
        End If

        If ListOfClasseToModify Is Nothing OrElse ListOfClasseToModify.Count = 0 Then Return

        Dim DisplayString As String = "WARNING: the list may not be accurate for the following object types:<br>"
        For Each CurrentClass As VeltaNoClass In ListOfClasseToModify.List
            DisplayString += "<br>"
            DisplayString += CurrentClass.Name
        Next
        DisplayString += "<br><br>You need an <strong>Advanced license</Strong> to handle those types of objects, and you currently have a <strong>Standard license</Strong>."

        Session.ShowMessage(DisplayString, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)

    End Sub
    ''' <summary>
    ''' Gathers the net branch class of each connection found from the root; connections without one
    ''' are ignored.
    ''' </summary>
    Private Function GetNetBranchesClassToUpdate() As VeltaNoDictionary
        Dim ClassList As New VeltaNoDictionary
        Dim CurrentClass As VeltaNoClass

        For Each CurrentConnection As VeltaNoConnection In RootWorkObject.GetAllConnections(Nothing).List
            CurrentClass = CurrentConnection.NetBranchClass
            If CurrentClass IsNot Nothing Then
                ClassList.Add(CurrentClass, "")
            End If
        Next
        Return ClassList
    End Function
    ''' <summary>
    ''' Collects connections depth-first over child work objects: a connection is added but not
    ''' descended into, and every other child is searched in turn. The same accumulator is threaded
    ''' through and returned, so a caller may seed it.
    ''' </summary>
    Public Function GetAllConnections(Optional ByVal AlreadyListedConnections As VeltaNoDictionary = Nothing) As VeltaNoDictionary

        If AlreadyListedConnections Is Nothing Then AlreadyListedConnections = New VeltaNoDictionary

        For Each CurrentWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            Dim CurrentConnection As VeltaNoConnection = TryCast(CurrentWorkObject, VeltaNoConnection)

            If CurrentConnection IsNot Nothing Then
                AlreadyListedConnections.Add(CurrentConnection, "")
            Else
                AlreadyListedConnections = CurrentWorkObject.GetAllConnections(AlreadyListedConnections)
            End If
        Next

        Return AlreadyListedConnections
    End Function
    ''' <summary>
    ''' Blanks net IDs for direct children only; frozen nets and nets without a work ID property
    ''' keep their values.
    ''' </summary>
    Private Sub ClearEquipotentialNumbers()
        Dim CurrentEquipotential As VeltaNoEquipotential
        For Each CurrentWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            CurrentEquipotential = TryCast(CurrentWorkObject, VeltaNoEquipotential)

            If CurrentEquipotential IsNot Nothing Then
                If Not CurrentEquipotential.WorkIDFrozen Then
                    If CurrentEquipotential.WorkIDProperty IsNot Nothing Then
                        CurrentEquipotential.WorkIDProperty.SetValue(CurrentEquipotential, "", True, False)
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Orders work objects by where their graphical elements sit in the drawing. Each element is
    ''' credited to the first object that lists it, and an object stops crediting elements after the
    ''' first priority block it claims. Elements are sorted globally and their owners emitted in
    ''' that order; objects with no credited element are appended in source order. The first entry's
    ''' root serves only as a guard: empty input, a first entry that is not a work object, or a
    ''' missing root each give an empty result.
    ''' </summary>
    Public Shared Function GetListOfSortedWorkObjectsByGraphicalPosition(ByVal SourceWorkObjects As VeltaNoDictionary) As VeltaNoDictionary

        Dim SortedWorkObjectsList As New VeltaNoDictionary
        Dim ProbeWorkObject As VeltaNoWorkObject
        Dim RootWorkObject As VeltaNoWorkObject
        Dim WorkObjectsDictionary As Dictionary(Of VeltaNoGraphicalElement, VeltaNoWorkObject)
        Dim NavigationObjectsList As VeltaNoDictionary
        Dim SortedObjectsList As VeltaNoDictionary

        If SourceWorkObjects Is Nothing OrElse SourceWorkObjects.Count = 0 Then Return SortedWorkObjectsList

        ProbeWorkObject = TryCast(SourceWorkObjects.List.Item(0), VeltaNoWorkObject)
        If ProbeWorkObject Is Nothing Then Return SortedWorkObjectsList

        RootWorkObject = ProbeWorkObject.RootWorkObject
        If RootWorkObject Is Nothing Then Return SortedWorkObjectsList

        WorkObjectsDictionary = New Dictionary(Of VeltaNoGraphicalElement, VeltaNoWorkObject)
        NavigationObjectsList = New VeltaNoDictionary

        For Each CurrentWorkObject As VeltaNoWorkObject In SourceWorkObjects.List
            For Each CurrentGrapicalElement As VeltaNoGraphicalElement In CurrentWorkObject.NavigationObjects.List
                NavigationObjectsList.Add(CurrentGrapicalElement, "")
                If Not WorkObjectsDictionary.ContainsKey(CurrentGrapicalElement) Then
                    WorkObjectsDictionary.Add(CurrentGrapicalElement, CurrentWorkObject)

                    If CurrentGrapicalElement.PriorityBlock Then
                        Exit For
                    End If
                End If
            Next
        Next

        SortedObjectsList = VeltaNoGraphicalObject.SortGraphicalObjectsBasedOnGlobalGraphicalPosition(NavigationObjectsList)

        For Each CurrentObject As VeltaNoGraphicalElement In SortedObjectsList.List
            If WorkObjectsDictionary.ContainsKey(CurrentObject) Then
                SortedWorkObjectsList.Add(WorkObjectsDictionary(CurrentObject), "")
            End If
        Next

        For Each CurrentWorkObject As VeltaNoWorkObject In SourceWorkObjects.List
            If Not SortedWorkObjectsList.ContainsKey(CurrentWorkObject.ID) Then
                SortedWorkObjectsList.Add(CurrentWorkObject, "")
            End If
        Next

        Return SortedWorkObjectsList

    End Function
    ''' <summary>
    ''' Reorders direct children by drawing position, leaving folders, systems and sheets out of the
    ''' order passed to SetChildrenOrder.
    ''' </summary>
    Private Sub SortWorkObjectsBasedOnGraphicalPosition()
        Dim SortedWorkObjectsList As VeltaNoDictionary

        SortedWorkObjectsList = GetListOfSortedWorkObjectsByGraphicalPosition(ChildrenWorkObjects)

        Dim ObjectIndex As Integer
        Dim CurrentVeltaNoWorkObject As VeltaNoWorkObject
        Dim CurrentVeltaNoWorkFolder As VeltaNoFolder
        Dim CurrentVeltaNoWorkSystem As VeltaNoSystem
        Dim CurrentVeltaNoWorkSheet As VeltaNoSheet
        ' Backward iteration keeps the indices still to be visited stable while entries are
        ' removed.
        For ObjectIndex = SortedWorkObjectsList.Count - 1 To 0 Step -1
            CurrentVeltaNoWorkObject = TryCast(SortedWorkObjectsList.List(ObjectIndex), VeltaNoWorkObject)

            CurrentVeltaNoWorkFolder = TryCast(CurrentVeltaNoWorkObject, VeltaNoFolder)
            CurrentVeltaNoWorkSystem = TryCast(CurrentVeltaNoWorkObject, VeltaNoSystem)
            CurrentVeltaNoWorkSheet = TryCast(CurrentVeltaNoWorkObject, VeltaNoSheet)
            ' True for any folder, system or sheet.
            If Not (CurrentVeltaNoWorkFolder Is Nothing AndAlso CurrentVeltaNoWorkSystem Is Nothing) OrElse CurrentVeltaNoWorkSheet IsNot Nothing Then
                SortedWorkObjectsList.Remove(CurrentVeltaNoWorkObject)
            End If
        Next
        Me.SetChildrenOrder(SortedWorkObjectsList)

        ResetCashedValues(False, Nothing)

    End Sub
    ''' <summary>
    ''' Orders the direct-child nets by the position of connections on the root's top-level
    ''' graphical objects. Connections are refreshed per object and concatenated in the order of
    ''' those objects before sorting.
    ''' </summary>
    Private Sub SortEquipotentialBasedOnConnectionPositions()
        Dim RootWorkObjectList As VeltaNoDictionary
        Dim CurrentGraphicalObject As VeltaNoGraphicalObject
        Dim SortedConnectionList As List(Of VeltaNoConnection)
        Dim SortedEquipotential As VeltaNoDictionary

        If Me.Children.Count = 0 Then Return

        SortedConnectionList = New List(Of VeltaNoConnection)

        RootWorkObjectList = RootWorkObject.GetTopLevelGraphicalObjects(Nothing)

        For Each CurrentObject In RootWorkObjectList.List
            CurrentGraphicalObject = CurrentObject

            CurrentGraphicalObject.UpdateConnections()
            SortedConnectionList.AddRange(CurrentGraphicalObject.ConnectionList)
        Next

        SortedEquipotential = VeltaNoConnection.GetGraphicallySortedEquipotentials(Me, SortedConnectionList)

        SetChildrenOrder(SortedEquipotential)

    End Sub
    ''' <summary>
    ''' Splits the connections on the root's sheets and folders into groups, one per starting
    ''' connection-point position, in sorted position order. A single
    ''' AlreadyProcessedConnectionLinks set is passed to every traversal across all sheets. Each
    ''' group is tied to the single pertinent net found for it, if any; that net's connection group
    ''' is reset to this group, and a net with a blank ID is numbered at once. Groups without a net
    ''' are still returned.
    ''' </summary>
    Public Overridable Function GetGroupedConnections() As List(Of VeltaNoConnectionGroup)
        Dim GroupedConnections As New List(Of VeltaNoConnectionGroup)
        Dim AlreadyProcessedConnectionLinks As HashSet(Of String)
        Dim SheetList As List(Of VeltaNoObject)
        Dim CurrentSheet As VeltaNoWorkObject
        Dim CurrentGraphicalObject As VeltaNoGraphicalObject
        Dim SortedConnectionPointList As SortedList(Of String, Point)
        Dim ConnectionList As List(Of VeltaNoConnection)
        Dim EquipotentialSection As VeltaNoConnectionGroup

        If RootWorkObject Is Nothing Then Return GroupedConnections

        AlreadyProcessedConnectionLinks = New HashSet(Of String)
        SheetList = RootWorkObject.GetFoldersAndSheets(True, Nothing)

        For Each CurrentObject In SheetList

            CurrentSheet = CurrentObject
            CurrentGraphicalObject = TryCast(CurrentSheet, VeltaNoGraphicalObject)

            If CurrentSheet Is Nothing Then Continue For
            If CurrentGraphicalObject Is Nothing Then Continue For
            If CurrentGraphicalObject.ConnectionList.Count <= 0 Then Continue For

            SortedConnectionPointList = CurrentGraphicalObject.GetSortedConnectionPointPositions

            For Each CurrentConnectionPointEntry As KeyValuePair(Of String, Point) In SortedConnectionPointList

                ' A position missing from the cached position map triggers a rebuild from all
                ' connection points before the lookup.
                If Not CurrentGraphicalObject.ConnectionPointPositionList.ContainsKey(CurrentConnectionPointEntry.Key) Then
                    CurrentGraphicalObject.ListConnectionPointsByPosition(CurrentGraphicalObject.ListAllConnectionPoints(Nothing))
                End If

                Dim AssociatedConnectionPoints = CurrentGraphicalObject.ConnectionPointPositionList.Item(CurrentConnectionPointEntry.Key)

                If AssociatedConnectionPoints Is Nothing Then Continue For

                ConnectionList = New List(Of VeltaNoConnection)
                ' The first point at the position seeds the traversal, and all points at that
                ' position are passed along with it.
                Dim StartConnectionPoint As VeltaNoConnectionPoint = CType(AssociatedConnectionPoints.List(0), VeltaNoConnectionPoint)

                Dim GroupedConnectionsNetList = New VeltaNoGroupedConnectionsNetList

                ConnectionList = StartConnectionPoint.GetGroupedConnections(AssociatedConnectionPoints, GroupedConnectionsNetList, AlreadyProcessedConnectionLinks, Nothing, True, Nothing, True, False)

                ' An empty traversal result adds no group.
                If ConnectionList.Count = 0 Then Continue For

                Dim EquipotentialNet As VeltaNoEquipotential = Nothing

                EquipotentialNet = GroupedConnectionsNetList.GetSinglePertinentNet(Me, ConnectionList)
                If EquipotentialNet IsNot Nothing Then EquipotentialNet.ResetConnectionGroup(ConnectionList)

                If EquipotentialNet IsNot Nothing AndAlso EquipotentialNet.WorkIDProperty IsNot Nothing AndAlso EquipotentialNet.WorkIDProperty.GetValue(EquipotentialNet, True).Trim = "" Then
                    EquipotentialNet.Renumber(Nothing, Nothing)
                End If

                EquipotentialSection = VeltaNoConnectionGroup.GetConnectionGroup(ConnectionList, True, EquipotentialNet)
                GroupedConnections.Add(EquipotentialSection)
            Next
        Next

        Return GroupedConnections

    End Function
    ''' <summary>
    ''' Reconciles child nets with the current connection groups and resets ProcessedEquipotentials.
    ''' It runs only on the root object and never while already running. Without supplied groups,
    ''' caches are reset and the groups rebuilt. A child net that no group references is deleted,
    ''' except a cable still linked to work blocks; a referenced net keeps only the net branches
    ''' that still have associated connections.
    ''' </summary>
    Public Overridable Sub ProcessEquipotentials(Optional ByVal GroupedConnections As List(Of VeltaNoConnectionGroup) = Nothing)
        Dim EquipotentialList As Dictionary(Of VeltaNoEquipotential, VeltaNoConnectionGroup)
        Dim CurrentNetBranch As VeltaNoNetBranch

        If ProcessingEquipotentials Then Exit Sub

        If Not RootObject Is Me Then Exit Sub

        ProcessingEquipotentials = True

        ProcessedEquipotentials = New VeltaNoDictionary

        If GroupedConnections Is Nothing Then
            ResetCashedValues(True, Nothing)
            GroupedConnections = GetGroupedConnections()
        End If

        EquipotentialList = New Dictionary(Of VeltaNoEquipotential, VeltaNoConnectionGroup)

        For Each CurrentConnectionGroup In GroupedConnections
            If CurrentConnectionGroup.Net Is Nothing Then Continue For
            ' When several groups share a net, the first is kept; only membership is used below.
            If Not EquipotentialList.ContainsKey(CurrentConnectionGroup.Net) Then
                EquipotentialList.Add(CurrentConnectionGroup.Net, CurrentConnectionGroup)
            End If
        Next

        ' Backward iteration keeps unvisited indices stable if a deletion removes the child from
        ' the list.
        For EquipotentialIndex As Integer = Children.Count - 1 To 0 Step -1

            Dim CurrentEquipotential As VeltaNoEquipotential

            CurrentEquipotential = TryCast(Children.List(EquipotentialIndex), VeltaNoEquipotential)
            If CurrentEquipotential Is Nothing Then Continue For

            If Not EquipotentialList.ContainsKey(CurrentEquipotential) Then
                Dim CurrentCable As VeltaNoCable

                CurrentCable = TryCast(CurrentEquipotential, VeltaNoCable)

                If CurrentCable Is Nothing OrElse CurrentCable.LinkedWorkBlocks.Count = 0 Then
                    CurrentEquipotential.DeleteObject(True, True, False, False)
                End If
            Else
                For NetBranchIndex As Integer = CurrentEquipotential.ChildrenNetBranches.Count - 1 To 0 Step -1

                    CurrentNetBranch = TryCast(CurrentEquipotential.ChildrenNetBranches.List(NetBranchIndex), VeltaNoNetBranch)
                    If CurrentNetBranch Is Nothing Then Continue For
                    If CurrentNetBranch.AssociatedConnections.Count = 0 Then
                        CurrentNetBranch.DeleteObject(True, True, False, False)
                    End If

                Next

            End If
        Next

        ProcessingEquipotentials = False
    End Sub
    ''' <summary>
    ''' Numbers nets from every port under each direct child, handing ProcessedEquipotentials to
    ''' each call; this is the whole work of the by-connected-ports stage.
    ''' </summary>
    Private Sub ProcessEquipotentialByConnectedComponents()
        Dim AllSubPorts As VeltaNoDictionary
        For Each CurrentWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            AllSubPorts = CurrentWorkObject.AllSubPorts(Nothing)
            For Each CurrentConnectionPort As VeltaNoConnectionPort In AllSubPorts.List
                CurrentConnectionPort.RenumberConnectedNet(Nothing, ProcessedEquipotentials, Nothing, Nothing)
            Next
        Next

    End Sub
    ''' <summary>
    ''' Creates the relation implied by the two classes, each checked with IsSubClassOf. The source
    ''' checks form an ElseIf chain, so only the first matching source class is tried; a source that
    ''' is a connection point never reaches the component rules. A component or terminal strip is
    ''' linked to a location by "Locatedin" from this object. A component or connection port group
    ''' is linked to a function the other way, with the function as the source of "ImplementedBy".
    ''' Any other pair returns Nothing.
    ''' </summary>
    Public Function TryLinkWith(ByVal DestinationObject As VeltaNoWorkObject) As VeltaNoRelationalLink
        Dim SourceClass As VeltaNoClass
        Dim DestinationClass As VeltaNoClass

        SourceClass = [Class]
        DestinationClass = DestinationObject.Class

        If SourceClass.IsSubClassOf("Connection point", True) Then
            If DestinationClass.IsSubClassOf("Connection point group", True) Then
                Return LinkWith(DestinationObject, "GroupedIn", Nothing, True)
            End If

        ElseIf SourceClass.IsSubClassOf("Connection Port", True) Then
            If DestinationClass.IsSubClassOf("Connection port group", True) Then
                Return LinkWith(DestinationObject, "GroupedIn", Nothing, True)
            End If

        ElseIf SourceClass.IsSubClassOf("Component", True) Then
            If DestinationClass.IsSubClassOf("Location", True) Then
                Return LinkWith(DestinationObject, "Locatedin", Nothing, True)
            ElseIf DestinationClass.IsSubClassOf("Function", True) Then
                Return DestinationObject.LinkWith(Me, "ImplementedBy", Nothing, True)
            End If
        ElseIf SourceClass.IsSubClassOf("Connection port group", True) Then
            If DestinationClass.IsSubClassOf("Function", True) Then
                Return DestinationObject.LinkWith(Me, "ImplementedBy", Nothing, True)
            End If

        ElseIf SourceClass.IsSubClassOf("Terminal Strip", True) Then
            If DestinationClass.IsSubClassOf("Location", True) Then
                Return LinkWith(DestinationObject, "Locatedin", Nothing, True)
            End If

        End If

        Return Nothing

    End Function

End Class
