
' Answers named queries against a work object: EvaluateQuery matches the query keyword to a helper
' and puts that helper's output into the result's object list, its main value (set through the
' indexer with True), or both, and some cases also record the last queried object and property
' definition. An unknown keyword is first tried as a property of the object's class, then passed
' to the base class, and when that reports cstNoSuchQueryError it is looked up among the class's
' custom queries and run through ExecuteQuery. The private helpers build their lists from wider
' collections reached through members such as RootWorkObject, AllWorkObjects and
' AllGraphicalGroupings. GetLineItemNumber runs its own nested query and removes that query result
' when it is done.
Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject

#Region "Overridden methods"
    ''' <summary>
    ''' The QueryResult passed in is the one that gets filled and returned, so each case either
    ''' overwrites or adds to whatever it already holds. Several keywords are aliases sharing one
    ''' case, and GETQUANTITY and WHEREUSED replace the whole result object with the one their
    ''' helper returns.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        'This function is used to evaluate the value of a query
        '27 12 2016 - Modified GetConnectionPorts
        '01 01 2018 mod GETQUANTITY
        '11 04 2018 new WHEREUSED function
        '11 04 2018 new CATALOGUEID function
        '11 04 2018 new WORKID function
        '04 09 2018 new GETOPTIONS
        '22 11 2018 new GETALLTERMINALSTRIPS
        '16 06 2019 new GETWIRES
        '31 08 2019 GETINDEX properly functional
        '19 10 2019 new IsFieldDevice
        Const FieldDevice As Boolean = True 'enumerated values for FieldDevice parameter
        Dim FunctionResult As VeltaNoQueryResult

        'Some special values
        Dim ResultList As New List(Of VeltaNoObject)

        'Main processings
        FunctionResult = QueryResult
        ' Only the first Case that matches the keyword runs; anything not listed falls through to
        ' Case Else, where properties, the base class and custom queries are tried in that order.
        Select Case BaseQuery
            Case "CLASS", "GETCLASS"
                ' The class list replaces the result list, and when it is not empty the label of
                ' its first entry becomes the main value; an empty list leaves the main value as
                ' it was.
                FunctionResult.ResultList = GetClass()
                'Here, we change the value of the 1st element
                If FunctionResult.ResultList.Count > 0 Then FunctionResult(True) = FunctionResult.ResultList(0).DisplayedLabel(False)

            Case "GETPROJECTELEMENTS", "GETWORKOBJECTS"
                ' The Class parameter goes through RetrieveParsedQuotedValue, so the class filter
                ' may be given in quotes.
                FunctionResult.ResultList = GetWorkObjects(RetrieveParsedQuotedValue(QueryParameters.Class))

            Case "GETALLWORKOBJECTS"
                FunctionResult.ResultList = GetAllWorkObjects(RetrieveParsedQuotedValue(QueryParameters.Class), QueryParameters.IncludeItself)

            Case "GETLOCATION", "LOCATEDIN"
                ' When no location is found, the result is returned with neither its value nor its
                ' list changed.
                Dim Location As VeltaNoLocation = LocatedIn(QueryParameters.IncludeItself)
                If Location IsNot Nothing Then
                    FunctionResult(True) = Location(False)
                    ' The location is appended to the existing list rather than replacing it,
                    ' unlike most list queries here.
                    FunctionResult.ResultList.Add(Location)
                End If

            Case "GETFUNCTION"
                FunctionResult.ResultList = GetFunction()

            Case "GETEQUIPOTENTIALS", "GETNETS"
                'Get the equipotentials to which an element is linked
                'The equipotentials are resolved as well
                FunctionResult.ResultList = GetEquipotentials(Nothing, False)

            Case "GETWORKBLOCKS"
                FunctionResult.ResultList = GetWorkBlocks()

                'Quick query
            Case "CONNECTIONPORTS", "GETCONNECTIONPORTS"
                FunctionResult.ResultList = GetConnectionPorts()

            Case "GETSTOREDCONFIGURATIONS"
                FunctionResult.ResultList = GetStoredConfigurations()

            Case "GETUSEDPARTS"
                FunctionResult.ResultList = GetUsedParts(QueryParameters)

            Case "GETQUANTITY"
                ' GetQuantity receives the current result and returns the one that is used from
                ' here on, so the helper decides what the caller gets back.
                FunctionResult = GetQuantity(QueryParameters, FunctionResult)

            Case "WHEREUSED"
                FunctionResult = WhereUsed(FunctionResult, QueryParameters, Nothing)

            Case "CATALOGUEID"
                ' TryCast yields Nothing when CatalogueIDProperty is not itself a
                ' VeltaNoPropertyDefinition; the DISPLAYEDLABEL cases instead use
                ' GetPropertyDefinitionBasedOnValueHolder, which also resolves a property to its
                ' definition.
                FunctionResult(True) = GetCatalogueIDValue()
                FunctionResult.LastQueriedPropertyDefinition = TryCast(CatalogueIDProperty, VeltaNoPropertyDefinition)
                FunctionResult.LastQueriedWorkObject = Me

            Case "WORKID"
                FunctionResult(True) = GetWorkIDValue(True)
                FunctionResult.LastQueriedPropertyDefinition = TryCast(WorkIDProperty, VeltaNoPropertyDefinition)
                FunctionResult.LastQueriedWorkObject = Me
                ' Unlike CATALOGUEID, WORKID also puts the object itself in the list, so later
                ' query steps can continue from it.
                FunctionResult.ResultList.Add(Me)

            Case "GETOPTIONS"
                FunctionResult.ResultList = GetOptions()

            Case "GETALLTERMINALSTRIPS"
                FunctionResult.ResultList = GetAllTerminalStrips()

            Case "GETWIRES"
                FunctionResult.ResultList = GetCableWires

            Case "INDEX", "GETINDEX"
                FunctionResult(True) = GetIndex(QueryParameters)

            Case "PARTSLIST", "GETPARTSLIST"
                FunctionResult.ResultList = GetPartsList()

            Case "GETORDERNUMBER"
                FunctionResult(True) = GetOrderNumber()

            Case "GETFOLDERSANDSHEETS"
                FunctionResult.ResultList = GetFoldersAndSheets(False, Nothing)

            Case "GETALLSHEETS"
                FunctionResult.ResultList = GetAllSheets(True)

            Case "GETALLFOLDERS", "GETFOLDERS"
                FunctionResult.ResultList = GetAllFolders()

            Case "GETIOS", "GETCHILDRENIOS"
                ' Both IO queries gather objects of the "I-O" class; the unassigned variant also
                ' filters on the IOType parameter, which may be quoted.
                FunctionResult.ResultList = GetAllIOs("I-O")

            Case "GETUNUSEDIOS"
                FunctionResult.ResultList = GetUnusedIOs()

            Case "GETALLUNASSIGNEDIOS"
                FunctionResult.ResultList = GetAllunassignedIOs("I-O", RetrieveParsedQuotedValue(QueryParameters.IOType))

            Case "GETFIRSTELEMENTWITHIDUP", "FIRSTELEMENTWITHIDUP"
                FunctionResult.ResultList = GetFirstElementWithIDUp()

            Case "GETLAYEDOUTELEMENTS"
                FunctionResult.ResultList = GetLayedOutElements()

            Case "GETNAVIGATIONOBJECTS"
                FunctionResult.ResultList = GetNavigationObjects()

            Case "GETLOCATIONSLAYOUTS"
                FunctionResult.ResultList = GetLocationsLayouts()

            Case "GETFIRSTLAYOUTBLOCK"
                FunctionResult.ResultList = GetFirstLayoutBlock()

            Case "GETAVAILABLELOCATIONNAMESFORIO"
                FunctionResult(True) = GetAvailableLocationNamesForIO()

            Case "GETJUNCTION"
                ' GETJUNCTION returns the fixed text "(N/A)" at once, without reaching the shared
                ' return at the end.
                FunctionResult(True) = "(N/A)"
                Return FunctionResult

            Case "GETCONNECTIONPORTSPERCHANNELS"
                FunctionResult.ResultList = GetConnectionPortsPerChannels()

            Case "GETSIDEALABEL"
                ' The side labels come from the parent terminal strip; without one the main value
                ' is left unchanged.
                If ParentTerminalStrip IsNot Nothing Then FunctionResult(True) = ParentTerminalStrip.GetSideALabel()
            Case "GETSIDEBLABEL"
                If ParentTerminalStrip IsNot Nothing Then FunctionResult(True) = ParentTerminalStrip.GetSideBLabel()

            Case "GETSHEETNUMBER"
                FunctionResult(True) = GetSheetNumber(QueryParameters)
            Case "GETROWNUMBER"
                FunctionResult(True) = GetRowNumber(QueryParameters)
            Case "GETCOLUMNNUMBER"
                FunctionResult(True) = GetColumnNumber(QueryParameters)
            Case "TOPMOSTCOMPONENT", "GETTOPMOSTCOMPONENT"
                FunctionResult.ResultList = GetTopMostComponent()
            Case "GETSUBSYSTEMS"
                FunctionResult.ResultList = GetSubSystems()
            Case "GETGRAPHICALREPRESENTATIONS"
                FunctionResult.ResultList = GetGraphicalRepresentations()
            Case "GETALLCABLES"
                FunctionResult.ResultList = GetAllCables()
            Case "GETPARENTSYSTEM"
                FunctionResult.ResultList = GetParentSystem()
            Case "GETSINGLEWIRES"
                FunctionResult.ResultList = GetSingleWires()
            Case "GETALLWIRES"
                FunctionResult.ResultList = GetAllWires()
            Case "GETALLCONNECTORS"
                FunctionResult.ResultList = GetAllConnectors()
            Case "GETALLLOCATIONS"
                FunctionResult.ResultList = GetAllLocations()
            Case "GETALLPLCS"
                FunctionResult.ResultList = GetAllPLCs()
            Case "GETALLCOMPONENTSANDSUBSYSTEMS"
                FunctionResult.ResultList = GetAllComponentsAndSubSystems()
            Case "GETALLCOMPONENTS"
                FunctionResult.ResultList = GetAllComponents()
            Case "GETALLSUBGROUPINGS"
                FunctionResult.ResultList = GetAllSubGroupings()

            Case "GETLINEITEMNUMBER"
                ' See GetLineItemNumber: both parameters must be non-blank, or the main value
                ' becomes an empty string.
                FunctionResult(True) = GetLineItemNumber(QueryParameters.ReferenceQuery, QueryParameters.TestOn)

            Case "ISFIELDDEVICE"
                If IsFieldDevice() = FieldDevice Then
                    FunctionResult(True) = cstVeltaNoTRUE
                Else
                    FunctionResult(True) = cstVeltaNoFALSE
                End If
            Case "GETOWNERSYSTEMS"
                FunctionResult.ResultList = GetOwnerSystems()
            Case "GETLOCATEDINSTRUCTURE"
                FunctionResult.ResultList = GetLocatedInStructure()
            Case "GETASSOCIATEDFUNCTIONS"
                FunctionResult.ResultList = GetAssociatedFunctions()
            Case "GETLASTUSEDPARTSQUERIEDOBJECT"
                FunctionResult.ResultList = GetLastUsedPartsQueriedObject()
            Case "GETALLWIREDCOMPONENTPORTS"
                ' The three wired-port queries differ only in the class name the owning work
                ' object must belong to.
                FunctionResult.ResultList = GetAllWiredPorts("Component")
            Case "GETALLWIREDTERMINALPORTS"
                FunctionResult.ResultList = GetAllWiredPorts("Terminal junction")
            Case "GETALLWIREDCONNECTORPINPORTS"
                FunctionResult.ResultList = GetAllWiredPorts("Connector pin")
            Case "DISPLAYEDLABELV2"
                ' DISPLAYEDLABELV2 always asks for the extended label, while DISPLAYEDLABEL lets
                ' the ExtendedLabel parameter choose; both add the object itself and record the
                ' definition resolved from WorkIDProperty.
                FunctionResult(True) = DisplayedLabelV2(Nothing, True, "-")
                FunctionResult.ResultList.Add(Me)
                FunctionResult.LastQueriedPropertyDefinition = GetPropertyDefinitionBasedOnValueHolder(WorkIDProperty)
                FunctionResult.LastQueriedWorkObject = Me
            Case "DISPLAYEDLABEL"
                FunctionResult(True) = DisplayedLabelV2(Nothing, QueryParameters.ExtendedLabel, "-")
                FunctionResult.ResultList.Add(Me)
                FunctionResult.LastQueriedPropertyDefinition = GetPropertyDefinitionBasedOnValueHolder(WorkIDProperty)
                FunctionResult.LastQueriedWorkObject = Me
            Case "GETUNREPRESENTEDLAYOUTVIEWS"
                FunctionResult.ResultList = GetUnrepresentedLayoutViews()
            Case Else
                'Is the base query a property ?
                If QueryIsProperty(BaseQuery) Then
                    Dim CurrentPropertyDefinition As VeltaNoPropertyDefinition = [Class](BaseQuery, True)
                    FunctionResult.ResultList.Add(CurrentPropertyDefinition)
                    ' ShowRawValue chooses between the stored value from GetValue and the
                    ' formatted value from DisplayedValue.
                    If QueryParameters.ShowRawValue = False Then
                        FunctionResult(True) = CurrentPropertyDefinition.DisplayedValue(Me, True)
                    Else
                        FunctionResult(True) = CurrentPropertyDefinition.GetValue(Me, True)
                    End If
                    FunctionResult.LastQueriedWorkObject = Me
                    FunctionResult.LastQueriedPropertyDefinition = CurrentPropertyDefinition
                Else
                    FunctionResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, FunctionResult)
                End If

                ' This check runs after both branches, and the main value is cleared before a
                ' custom query runs so the error marker does not carry into that query's result.
                If FunctionResult(True) = cstNoSuchQueryError Then
                    'At this stage, the query is maybe a custom query
                    FunctionResult(True) = ""
                    'Querying a custom query
                    If [Class].AllCustomQueries.ContainsKey(BaseQuery) Then
                        Dim CurrentCustomQuery As VeltaNoCustomQuery = [Class].AllCustomQueries(BaseQuery, -1)
                        QueryIntermediaryObjects.Add(CurrentCustomQuery, "")
                        ' The caller's original parameter string is appended to the custom query
                        ' text, so the same parameters apply when the custom query is evaluated
                        ' against this object.
                        FunctionResult = ExecuteQuery(CurrentCustomQuery.Query & QueryParameters.InitialParameterString, FunctionResult)
                    Else
                        ' The error marker is put back when no custom query exists, so callers can
                        ' still tell that nothing matched.
                        FunctionResult(True) = cstNoSuchQueryError
                    End If
                End If
        End Select

        Return FunctionResult
    End Function

    ''' <summary>
    ''' Goes through each work object that AllWorkObjects returns and each child layout block,
    ''' keeping the blocks whose LayoutRepresentations count is zero.
    ''' </summary>
    Private Function GetUnrepresentedLayoutViews() As List(Of VeltaNoObject)
        'This function returns all the unrepresented layout views in the project
        GetUnrepresentedLayoutViews = New List(Of VeltaNoObject)
        For Each CurrentWorkObject As VeltaNoWorkObject In AllWorkObjects(Nothing, False, False).List
            For Each CurrentLayoutBlock As VeltaNoLayoutBlock In CurrentWorkObject.ChildrenLayouts.List
                If CurrentLayoutBlock.LayoutRepresentations.Count = 0 Then
                    GetUnrepresentedLayoutViews.Add(CurrentLayoutBlock)
                End If
            Next
        Next
    End Function

    Private Function GetPropertyDefinitionBasedOnValueHolder(ByVal CurrentValueHolder As IVeltaNoValueHolder) As VeltaNoPropertyDefinition
        ' A missing value holder gives Nothing, as does any holder that is neither a property nor
        ' a property definition.
        If CurrentValueHolder Is Nothing Then Return Nothing
        Dim CurrentProperty As VeltaNoProperty = TryCast(CurrentValueHolder, VeltaNoProperty)
        Dim CurrentDefinition As VeltaNoPropertyDefinition = TryCast(CurrentValueHolder, VeltaNoPropertyDefinition)
        ' Select Case True runs the first Case whose condition is true: a property gives its
        ' Definition, and a definition is returned as it is.
        Select Case True
            Case CurrentProperty IsNot Nothing
                Return CurrentProperty.Definition
            Case CurrentDefinition IsNot Nothing
                Return CurrentDefinition
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' When no class name is given, ports of objects under "Work field classes" are collected.
    ''' </summary>
    Private Function GetAllWiredPorts(Optional ByVal ReferenceClassName As String = "Work field classes") As List(Of VeltaNoObject)
        'This function returns all the ports that can be queried that are connected, given a specific class name
        GetAllWiredPorts = New List(Of VeltaNoObject)
        ' Without a root work object there is no wire list to read, so an empty list is returned.
        If RootWorkObject Is Nothing Then Exit Function
        Dim CurrentSortedDictionary As New VeltaNoSortedDictionary
        For Each CurrentConnectionPort As VeltaNoConnectionPort In RootWorkObject.WireListByConnectedPorts.Keys
            ' A port is kept only when its owning work object exists, has a class, and that class
            ' is a subclass of ReferenceClassName; the null checks stop IsSubClassOf from being
            ' called on a missing class.
            If CurrentConnectionPort.ParentWorkObject IsNot Nothing AndAlso CurrentConnectionPort.ParentWorkObject.Class IsNot Nothing AndAlso _
                CurrentConnectionPort.ParentWorkObject.Class.IsSubClassOf(ReferenceClassName, True) = True Then
                ' Ports that are keys but have an empty wire list are skipped, so only ports with
                ' at least one wire are returned.
                If RootWorkObject.WireListByConnectedPorts(CurrentConnectionPort).Count > 0 Then
                    ' Keying by extended label means the returned list follows the order
                    ' VeltaNoSortedDictionary.List gives to those labels, not the order of the
                    ' wire dictionary.
                    CurrentSortedDictionary.Add(CurrentConnectionPort.DisplayedLabelV2(Nothing, True, "-"), CurrentConnectionPort)
                End If
            End If
        Next
        For Each CurrentConnectionPort As VeltaNoConnectionPort In CurrentSortedDictionary.List
            GetAllWiredPorts.Add(CurrentConnectionPort)
        Next
    End Function

    Private Function GetLastUsedPartsQueriedObject() As List(Of VeltaNoObject)
        'This method returns the queried object based on the last value queried in GetUsedParts
        GetLastUsedPartsQueriedObject = New List(Of VeltaNoObject)
        ' An empty list is returned when no object has been recorded in
        ' LastUsedPartsQueriedObject.
        If LastUsedPartsQueriedObject IsNot Nothing Then
            GetLastUsedPartsQueriedObject.Add(LastUsedPartsQueriedObject)
        End If
    End Function

    Private Function GetAssociatedFunctions() As List(Of VeltaNoObject)
        'This function returns a workobject's associated functions
        GetAssociatedFunctions = New List(Of VeltaNoObject)
        ' The functions are copied one by one so the result has the List(Of VeltaNoObject) type
        ' that query results use.
        For Each CurrentFunction As VeltaNoFunction In AssociatedFunctions.List
            GetAssociatedFunctions.Add(CurrentFunction)
        Next
    End Function

    ''' <summary>
    ''' Any one of four checks rules out a field device, and only an object that passes them all is
    ''' one. Example: an object with a catalogue ID that is locatable, not located in anything and
    ''' not a Location subclass gives True; put the same object in a location and the third check
    ''' gives False.
    ''' </summary>
    Public Function IsFieldDevice() As Boolean
        'This function (30 09 2019) determines if a work object is a field device or not
        If CatalogueIDProperty Is Nothing Then Return False
        If IsLocatable = False Then Return False 'This includes the "Location" class
        If LocatedIn(False) IsNot Nothing Then Return False
        If [Class].IsSubClassOf("Location", True) Then Return False
        Return True
    End Function

    Private Function GetLineItemNumber(ByVal ReferenceQuery As String, ByVal TestOn As String) As String
        'This function returns a line item number based on a reference query and a testing property
        GetLineItemNumber = ""
        If [Class] Is Nothing Then Exit Function 'Escape conditions
        ' A blank reference query or test property ends the function with the empty string set
        ' above.
        If ReferenceQuery Is Nothing OrElse ReferenceQuery.Trim = "" Then Exit Function
        If TestOn Is Nothing OrElse TestOn.Trim = "" Then Exit Function

        Dim CurrentPropertyDefinition As VeltaNoPropertyDefinition = [Class](TestOn.Trim, True)
        If CurrentPropertyDefinition Is Nothing Then Exit Function

        ' This object's own value of the test property is the one searched for in the reference
        ' query's results.
        Dim CurrentPropertyValue As String = CurrentPropertyDefinition.GetValue(Me, True)

        ' The nested query works on a new blank result, which the Finally block removes on every
        ' path out of the Try.
        Dim QueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult
        Try
            QueryResult = ExecuteQuery(ReferenceQuery, QueryResult)
            If QueryResult.ResultList.Count = 0 Then
                QueryResult.Remove()
                Exit Function
            End If
            ' The position is 1-based and counts every entry passed over, including entries that
            ' are not work objects or lack the property. Example: results A, B, C with a match on
            ' B give "2"; with no match the loop ends and the count is one more than the list
            ' length, "4".
            Dim LineItemNumber As Integer = 1
            For Each CurrentObject As VeltaNoObject In QueryResult.ResultList
                Dim CurrentWorkObject As VeltaNoWorkObject = TryCast(CurrentObject, VeltaNoWorkObject)
                If CurrentWorkObject IsNot Nothing AndAlso CurrentWorkObject.Class IsNot Nothing Then
                    ' The definition is looked up again on each listed object's class, because
                    ' each class may define the property under that name in its own way.
                    CurrentPropertyDefinition = CurrentWorkObject.Class(TestOn.Trim, True)
                    If CurrentPropertyDefinition IsNot Nothing Then
                        Dim CurrentObjectPropertyValue As String = CurrentPropertyDefinition.GetValue(CurrentWorkObject, True)
                        ' Values are compared after trimming and upper-casing, so " ab" and "AB"
                        ' match.
                        If CurrentPropertyValue.Trim.ToUpper = CurrentObjectPropertyValue.Trim.ToUpper Then
                            Exit For
                        End If
                    End If
                End If
                LineItemNumber += 1
            Next
            GetLineItemNumber = LineItemNumber.ToString
        Catch ex As Exception
            ' Any exception in the nested query or the comparison makes the result an empty string
            ' instead of passing the error to the caller.
            GetLineItemNumber = ""
        Finally
            If QueryResult IsNot Nothing Then QueryResult.Remove()
        End Try
    End Function

    Private Function GetAllSubGroupings() As List(Of VeltaNoObject)
        'This function returns all subgroupings children of a given object
        GetAllSubGroupings = New List(Of VeltaNoObject)
        ' Each grouping that AllGraphicalGroupings returns is copied into a plain object list for
        ' the query result.
        For Each CurrentSubGrouping As VeltaNoGraphicalGrouping In AllGraphicalGroupings(Nothing).List
            GetAllSubGroupings.Add(CurrentSubGrouping)
        Next
    End Function


#End Region


End Class
