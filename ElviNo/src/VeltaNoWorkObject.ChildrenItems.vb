' Collects the objects related to a work object into lists (locations, connectors, options, ports,
' work blocks, nets, properties, functions and I/O) and answers query items such as work ID,
' quantity, where-used and used parts. Quantity and where-used lookups go through
' WorkObjectListByCatalogueID, which maps a trimmed, upper-cased catalogue ID to the instances
' that carry it. That map is read either on this object, on its root or query-chosen reference
' object, or on its SystemOwner. Query helpers record the objects they visit in
' QueryIntermediaryObjects, and WhereUsed and GetUsedParts blank QueryParameters.WhereClause after
' use. AddFromCatalogue copies and pastes the chosen catalogue objects under this one, and
' JustGotPasted then renumbers them.
Imports System.Windows.Forms

Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject

#Region "Constants"

#End Region


#Region "Get Children Items"
    ''' <summary>
    ''' Copies the sorted locations into a List(Of VeltaNoObject) so callers get the common base
    ''' type; the order is the one SortedListByDisplayedLabel returns.
    ''' </summary>
    Private Function GetAllLocations() As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)
        For Each tmpLoc As VeltaNoLocation In Me.AllLocations(Nothing).SortedListByDisplayedLabel(False)
            tmpList.Add(tmpLoc)
        Next
        Return tmpList
    End Function

    ''' <summary>
    ''' Same pattern as GetAllLocations, but the flag passed to SortedListByDisplayedLabel is True
    ''' here rather than False.
    ''' </summary>
    Private Function GetAllConnectors() As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)
        For Each tmpCon As VeltaNoConnector In Me.AllConnectors(Nothing).SortedListByDisplayedLabel(True)
            tmpList.Add(tmpCon)
        Next
        Return tmpList
    End Function


    ''' <summary>
    ''' The result mixes two kinds of item: the sub options of this object's own baseline option,
    ''' then the ChildConfigurationTools object itself (not its options) of each valid child work
    ''' object.
    ''' </summary>
    Public Overridable Function GetOptions() As List(Of VeltaNoObject)
        Dim tmpOptionList As New List(Of VeltaNoObject)

        If Me.ChildConfigurationTools IsNot Nothing Then
            For Each tmpOpt As VeltaNoOption In Me.ChildConfigurationTools.BaseLineOption.SubOptions.List
                tmpOptionList.Add(tmpOpt)
            Next
        End If

        ' _Children holds composition links; only links whose child casts to a work object and
        ' passes IsValid(False, False) are considered.
        For Each tmpLink As VeltaNoCompositionLink In Me._Children.List
            Dim tmpWorkObject As VeltaNoWorkObject = TryCast(tmpLink.Child, VeltaNoWorkObject)
            If tmpWorkObject IsNot Nothing AndAlso tmpWorkObject.IsValid(False, False) Then
                ' Requires more than one option, so a child whose configuration tools list 0 or 1
                ' option is not offered.
                If tmpWorkObject.ChildConfigurationTools IsNot Nothing AndAlso _
                    tmpWorkObject.ChildConfigurationTools.GetOptionsList.Count > 1 Then
                    tmpOptionList.Add(tmpWorkObject.ChildConfigurationTools)
                End If
            End If
        Next

        Return tmpOptionList
    End Function

    ''' <summary>
    ''' Returns an empty string when the class defines no catalogue ID property.
    ''' </summary>
    Private Function GetCatalogueIDValue() As String
        Dim tmpValue As String = ""
        If Me.CatalogueIDProperty IsNot Nothing Then
            tmpValue = Me.CatalogueIDProperty.GetValue(Me, True)
        End If
        Return tmpValue
    End Function

    ''' <summary>
    ''' A root object answers with its catalogue ID. Otherwise the value is the work ID of the
    ''' nearest object upward that has one, prefixed by the work ID of the next such object above it
    ''' when that one is not the root and has ShowWorkIDValueOnChildrenSubParts set. The prefix
    ''' comes from a recursive call, so a chain of flagged levels builds, e.g., "A1-B2-K3". A blank
    ''' prefix adds no dash, giving just "K3".
    ''' </summary>
    Public Overridable Function GetWorkIDValue(Optional ByVal FromQuery As Boolean = False) As String
        Dim tmpIDValue As String = ""

        If Me.IsRootObject AndAlso Me.CatalogueIDProperty IsNot Nothing Then Return Me.CatalogueIDProperty.GetValue(Me, True)

        ' Returns "" when no object upward carries a work ID, so the prefix logic below never runs
        ' for it.
        Dim tmpFirstWorkObjectWithID As VeltaNoWorkObject = Me.FirstWorkFieldObjectWithIDUp(True)
        If tmpFirstWorkObjectWithID Is Nothing Then
            Return ""
        Else
            tmpIDValue = tmpFirstWorkObjectWithID.WorkIDProperty.GetValue(tmpFirstWorkObjectWithID, True)
        End If
        Dim tmpIDPrefix As String = ""
        ' The search for the prefix owner restarts from the parent, otherwise
        ' FirstWorkFieldObjectWithIDUp would return the same object again.
        Dim tmpParentsFirstWorkObjectWithID As VeltaNoWorkObject = tmpFirstWorkObjectWithID.ParentWorkObject
        If tmpParentsFirstWorkObjectWithID IsNot Nothing Then
            tmpParentsFirstWorkObjectWithID = tmpParentsFirstWorkObjectWithID.FirstWorkFieldObjectWithIDUp(True)
            ' Excluding the root keeps its catalogue ID from ever becoming a prefix.
            If Not (tmpParentsFirstWorkObjectWithID Is Nothing OrElse tmpParentsFirstWorkObjectWithID.IsRootObject) Then
                If tmpParentsFirstWorkObjectWithID.ShowWorkIDValueOnChildrenSubParts Then
                    tmpIDPrefix = tmpParentsFirstWorkObjectWithID.GetWorkIDValue(False)
                    ' Only the immediate prefix owner is recorded; the recursive call passes
                    ' False, so higher levels are not added.
                    If FromQuery Then QueryIntermediaryObjects.Add(tmpParentsFirstWorkObjectWithID, "")
                    If tmpIDPrefix.Trim <> "" Then tmpIDPrefix &= "-"
                End If
            End If
        End If
        Return tmpIDPrefix & tmpIDValue
    End Function

    ''' <summary>
    ''' Writes into QueryResult(True) the total Quantity of all instances sharing this object's
    ''' catalogue ID and passing the where clause. The instances come from the SystemOwner when
    ''' ForSystems is set, otherwise from the reference object. Example: instances with quantities
    ''' 2, 1 and 4 where the clause rejects the second give "6".
    ''' </summary>
    Private Function GetQuantity(ByVal QueryParameters As VeltaNoQueryParameters, ByRef QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim tmpQty As Integer
        Dim tmpFirstConnectorProperty = Me.CatalogueIDProperty
        ' With no catalogue ID property there is nothing to match, so the answer is "0".
        If Me.CatalogueIDProperty Is Nothing Then
            QueryResult(True) = "0"
            Return QueryResult
        End If

        Dim tmpValue As String = tmpFirstConnectorProperty.GetValue(Me, True).Trim.ToUpper

        Dim tmpUsedInstances As VeltaNoDictionary = Nothing
        If QueryParameters.ForSystems Then
            ' ForSystems without a SystemOwner yields an empty set and therefore a total of 0.
            If Me.SystemOwner IsNot Nothing Then
                tmpUsedInstances = Me.SystemOwner.GetAllUsedInstances(Me, True)
            Else
                tmpUsedInstances = New VeltaNoDictionary
            End If
        Else
            Dim tmpReferenceObject As VeltaNoWorkObject = Me.RootWorkObject
            ' A non-blank ReferenceObjectQuery is run from this object and its first result is
            ' used if it is a work object. An empty result, or a first result that is not a work
            ' object, keeps the root.
            If QueryParameters.ReferenceObjectQuery.Trim <> "" Then
                Dim tmpQueryResult = VeltaNoQueryResult.GetBlankQueryResult
                tmpQueryResult = Me.ExecuteQuery(QueryParameters.ReferenceObjectQuery, tmpQueryResult)
                If tmpQueryResult.ResultList.Count > 0 Then
                    tmpReferenceObject = TryCast(tmpQueryResult.ResultList.Item(0), VeltaNoWorkObject)
                    If tmpReferenceObject Is Nothing Then
                        tmpReferenceObject = Me.RootWorkObject
                    End If
                End If
            End If
            tmpUsedInstances = tmpReferenceObject.GetAllUsedInstances(Me, False)
        End If

        For Each tmpCurrentInstance As VeltaNoWorkObject In tmpUsedInstances.List
            ' Only instances whose clause evaluates to cstVeltaNoFALSE are left out.
            If tmpCurrentInstance.EvaluateEquation(QueryParameters.WhereClause, tmpCurrentInstance) <> cstVeltaNoFALSE Then
                ' Every counted instance is also recorded as an intermediary object of the query.
                tmpQty += tmpCurrentInstance.Quantity
                QueryIntermediaryObjects.Add(tmpCurrentInstance, "")
            End If
        Next

        ' When a quantity property definition exists, the integer total is formatted for that
        ' definition's value type; otherwise the plain integer string is used.
        If Me.QuantityPropertyDefinition IsNot Nothing Then
            QueryResult(True) = ElviNo.VeltaNoSetting.GetDisplayedValue(tmpQty.ToString, Me.QuantityPropertyDefinition.ValueType, Nothing, True)
        Else
            QueryResult(True) = tmpQty.ToString
        End If
        Return QueryResult
    End Function

    ''' <summary>
    ''' Looks up the instances sharing ReferencePart's catalogue ID, either in the SystemOwner's
    ''' index (ForSystems) or in this object's own index. A missing part, property or root, or an
    ''' unknown ID, gives an empty dictionary, never Nothing.
    ''' </summary>
    Public Function GetAllUsedInstances(ByVal ReferencePart As VeltaNoWorkObject, Optional ByVal ForSystems As Boolean = False) As VeltaNoDictionary
        If ReferencePart Is Nothing OrElse ReferencePart.CatalogueIDProperty Is Nothing OrElse Me.RootWorkObject Is Nothing Then Return New VeltaNoDictionary

        ' The key is trimmed and upper-cased, e.g. " k12 " becomes "K12", so only index keys
        ' stored in that form can match.
        Dim tmpValue As String = ReferencePart.CatalogueIDProperty.GetValue(ReferencePart, True).Trim.ToUpper
        Dim tmpWorkObjectListByCatalogueID As Dictionary(Of String, VeltaNoDictionary) = Nothing

        If ForSystems Then
            If Me.SystemOwner IsNot Nothing Then
                tmpWorkObjectListByCatalogueID = Me.SystemOwner.WorkObjectListByCatalogueID
            Else
                tmpWorkObjectListByCatalogueID = New Dictionary(Of String, VeltaNoDictionary)
            End If
        Else
            tmpWorkObjectListByCatalogueID = Me.WorkObjectListByCatalogueID
        End If

        If tmpWorkObjectListByCatalogueID.ContainsKey(tmpValue) Then
            ' Returns a new VeltaNoDictionary built from the stored entry rather than the stored
            ' object itself.
            Return New VeltaNoDictionary(tmpWorkObjectListByCatalogueID.Item(tmpValue))
        End If
        Return New VeltaNoDictionary
    End Function

    ''' <summary>
    ''' Builds QueryResult(True) as the separator-joined labels of the parents of every instance
    ''' that has the same class and catalogue ID. Each parent is the nearest object upward with a
    ''' work ID, and it must pass the where clause. Matching instances also go into ResultList.
    ''' IntermediaryObjects is replaced by a dictionary holding only the root.
    ''' </summary>
    Private Function WhereUsed(ByRef QueryResult As VeltaNoQueryResult, ByVal QueryParameters As VeltaNoQueryParameters, Optional ByVal SourceWorkObject As VeltaNoWorkObject = Nothing) As VeltaNoQueryResult
        Dim tmpInstanceDict As New VeltaNoDictionary
        tmpInstanceDict.Add(Me.RootWorkObject, "")
        QueryResult.IntermediaryObjects = tmpInstanceDict

        ' SourceWorkObject decides which catalogue ID is searched for; it defaults to this object.
        If SourceWorkObject Is Nothing Then SourceWorkObject = Me

        Dim tmpFirstConnectorProperty = SourceWorkObject.CatalogueIDProperty
        If Me.CatalogueIDProperty Is Nothing Then Return QueryResult

        Dim tmpValue As String = tmpFirstConnectorProperty.GetValue(SourceWorkObject, True).Trim.ToUpper

        Dim tmpUsedInstances As VeltaNoDictionary = Nothing

        If QueryParameters.ForSystems Then
            If Me.SystemOwner IsNot Nothing Then
                If Me.SystemOwner.WorkObjectListByCatalogueID.ContainsKey(tmpValue) Then
                    ' In the ForSystems path the stored dictionary is used directly; it is only
                    ' iterated here, never changed.
                    tmpUsedInstances = Me.SystemOwner.WorkObjectListByCatalogueID.Item(tmpValue)
                Else
                    tmpUsedInstances = New VeltaNoDictionary
                End If
            Else
                tmpUsedInstances = New VeltaNoDictionary
            End If
        Else
            Dim tmpReferenceObject As VeltaNoWorkObject = Me.RootWorkObject
            If QueryParameters.ReferenceObjectQuery.Trim <> "" Then
                Dim tmpQueryResult = VeltaNoQueryResult.GetBlankQueryResult
                tmpQueryResult = Me.ExecuteQuery(QueryParameters.ReferenceObjectQuery, tmpQueryResult)
                If tmpQueryResult.ResultList.Count > 0 Then
                    tmpReferenceObject = TryCast(tmpQueryResult.ResultList.Item(0), VeltaNoWorkObject)
                    If tmpReferenceObject Is Nothing Then
                        tmpReferenceObject = Me.RootWorkObject
                    End If
                End If
            End If

            tmpUsedInstances = tmpReferenceObject.GetAllUsedInstances(Me, False)
        End If


        For Each tmpCurrentInstance As VeltaNoWorkObject In tmpUsedInstances.List
            ' Class identity is compared by reference, so an instance of a subclass with the same
            ' catalogue ID is not listed.
            If tmpCurrentInstance.Class Is Me.Class Then
                ' Instances are checked again against the normalized ID, and virtual parts are
                ' dropped even when indexed.
                If tmpCurrentInstance.CatalogueIDProperty.GetValue(tmpCurrentInstance, True).Trim.ToUpper = tmpValue AndAlso Not tmpCurrentInstance.VirtualPart Then
                    Dim tmpParentObject As VeltaNoWorkObject = tmpCurrentInstance.FirstWorkFieldObjectWithIDUp(True)
                    If tmpParentObject IsNot Nothing Then
                        If tmpParentObject.EvaluateEquation(QueryParameters.WhereClause, tmpParentObject) <> cstVeltaNoFALSE Then
                            QueryResult.ResultList.Add(tmpCurrentInstance)
                            ' The label is built with "-", the same separator used for the labels
                            ' compared on the next line.
                            Dim tmpParentDisplayedLabel As String = tmpParentObject.DisplayedLabelV2(Nothing, True, "-")
                            ' A label is appended only when it is not already one of the listed labels,
                            ' so each parent appears once.
                            If Array.IndexOf(QueryResult(True).Split(New String() {" " & QueryParameters.Separator & " "}, StringSplitOptions.None), tmpParentDisplayedLabel) < 0 Then
                                ' Example with separator ",": the first label "A1" goes in bare;
                                ' adding "B2" gives "A1 , B2"; a later "B2" is found by the split
                                ' and skipped.
                                If QueryResult(True) <> "" Then
                                    QueryResult(True) &= " " & QueryParameters.Separator & " "
                                End If
                                QueryResult(True) &= tmpParentDisplayedLabel
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' The clause is blanked on the parameters object once applied.
        QueryParameters.WhereClause = ""
        Return QueryResult
    End Function

    ''' <summary>
    ''' Keeps, for each catalogue ID in this object's index, the first instance that passes the
    ''' where clause, evaluated on this object with the instance as context. The instances are keyed
    ''' by displayed label in a VeltaNoSortedDictionary, whose List order becomes the output order.
    ''' With IncludeItself, the object returned by GetQueriedObject("0") may be added afterwards,
    ''' and LastUsedPartsQueriedObject is set to this object.
    ''' </summary>
    Private Function GetUsedParts(ByRef QueryParameters As VeltaNoQueryParameters) As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)
        Dim tmpFirstPartObjects As New VeltaNoSortedDictionary
        For Each tmpKeyValue As KeyValuePair(Of String, VeltaNoDictionary) In Me.WorkObjectListByCatalogueID
            Dim tmpInstances As VeltaNoDictionary = tmpKeyValue.Value
            If tmpInstances.Count > 0 Then
                For Each tmpPart As VeltaNoWorkObject In tmpInstances.List
                    If Me.EvaluateEquation(QueryParameters.WhereClause, tmpPart) <> cstVeltaNoFALSE Then
                        tmpFirstPartObjects.Add(tmpPart.DisplayedLabelV2(Nothing, True, "-"), tmpPart)
                        ' Exit For keeps a single representative per catalogue ID.
                        Exit For
                    End If
                Next
            End If
        Next
        For Each tmpPart As VeltaNoWorkObject In tmpFirstPartObjects.List
            tmpList.Add(tmpPart)
        Next

        ' QueryParameters is ByRef, so the caller sees the clause blanked after this call.
        QueryParameters.WhereClause = ""
        If QueryParameters.IncludeItself Then
            Dim tmpReply As List(Of VeltaNoObject) = GetQueriedObject("0")
            Dim tmpWorkObject As VeltaNoWorkObject = Nothing
            If tmpReply.Count > 0 Then tmpWorkObject = TryCast(tmpReply.Item(0), VeltaNoWorkObject)
            ' The queried object is added only when it has a non-blank catalogue ID, is not
            ' already listed and is not a virtual part.
            If tmpWorkObject IsNot Nothing AndAlso tmpWorkObject.CatalogueIDProperty IsNot Nothing AndAlso tmpWorkObject.CatalogueIDProperty.GetValue(tmpWorkObject, True).Trim <> "" Then
                If Not tmpList.Contains(tmpWorkObject) Then
                    If Not tmpWorkObject.VirtualPart Then tmpList.Add(tmpWorkObject)
                End If
            End If
        End If
        LastUsedPartsQueriedObject = Me
        Return tmpList
    End Function

    ''' <summary>
    ''' Lists one non-virtual work object with a quantity definition for each distinct non-blank
    ''' catalogue ID. UsedParts and AlreadyListedObjects can be passed in to continue across several
    ''' calls, so IDs seen earlier are skipped. IDs are compared as stored, untrimmed and
    ''' case-sensitive, so "K1" and "k1" both get listed.
    ''' </summary>
    Public Function GetParts(Optional ByVal UsedParts As HashSet(Of String) = Nothing, Optional ByVal AlreadyListedObjects As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyListedObjects Is Nothing Then AlreadyListedObjects = New VeltaNoDictionary
        If UsedParts Is Nothing Then
            UsedParts = New HashSet(Of String)
        End If
        For Each tmpWorkObject As VeltaNoWorkObject In Me.AllWorkObjects(Nothing, False, False).List
            If tmpWorkObject.QuantityPropertyDefinition IsNot Nothing Then
                If Not tmpWorkObject.VirtualPart Then
                    If tmpWorkObject.CatalogueIDProperty IsNot Nothing Then
                        Dim tmpValue As String = tmpWorkObject.CatalogueIDProperty.GetValue(tmpWorkObject, True)
                        If tmpValue.Trim <> "" Then
                            If Not UsedParts.Contains(tmpValue) Then
                                UsedParts.Add(tmpValue)
                                AlreadyListedObjects.Add(tmpWorkObject, "")
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return AlreadyListedObjects
    End Function

    ''' <summary>
    ''' Falls back to an empty list when there are no configuration tools.
    ''' </summary>
    Private Function GetStoredConfigurations() As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)
        If ChildConfigurationTools IsNot Nothing Then tmpList = ChildConfigurationTools.GetStoredConfigurations
        Return tmpList
    End Function


    ''' <summary>
    ''' Copies the ports into a base-typed list.
    ''' </summary>
    Private Function GetConnectionPorts() As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)

        For Each tmpSubObject As VeltaNoConnectionPort In Me.ConnectionPorts.List
            tmpList.Add(tmpSubObject)
        Next
        Return tmpList
    End Function


    Private Function GetWorkBlocks() As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)

        For Each tmpWorkBlock As VeltaNoWorkBlock In Me.LinkedWorkBlocks.List
            tmpList.Add(tmpWorkBlock)
        Next
        Return tmpList
    End Function

    ''' <summary>
    ''' Walks the children recursively. A direct child equipotential is taken when it is not listed
    ''' in parts lists, or always when AllowAllNetTypes is set, but never if it lacks a class or is
    ''' a "Twisted group". Other children that are work objects are searched with AllowAllNetTypes
    ''' False. Only the outermost call, the one that created the list, sorts the result by
    ''' DisplayedLabel(False) through a sorted dictionary, so nested calls return the unsorted
    ''' accumulation.
    ''' </summary>
    Public Function GetEquipotentials(Optional ByVal EquipotentialsSoFar As List(Of VeltaNoObject) = Nothing, Optional ByVal AllowAllNetTypes As Boolean = False) As List(Of VeltaNoObject)
        Dim tmpFirstCall As Boolean = False
        If EquipotentialsSoFar Is Nothing Then
            EquipotentialsSoFar = New List(Of VeltaNoObject)
            tmpFirstCall = True
        End If
        For Each tmpObject As VeltaNoObject In Me.Children.List
            Dim tmpEquipotential As VeltaNoEquipotential = TryCast(tmpObject, VeltaNoEquipotential)
            If tmpEquipotential IsNot Nothing AndAlso ((Not tmpEquipotential.ShouldPartsBeListedInPartsLists) OrElse AllowAllNetTypes) Then
                If tmpEquipotential.Class IsNot Nothing AndAlso Not tmpEquipotential.Class.IsSubClassOf("Twisted group", True) Then EquipotentialsSoFar.Add(tmpEquipotential)
            Else
                Dim tmpWorkObject As VeltaNoWorkObject = TryCast(tmpObject, VeltaNoWorkObject)
                If tmpWorkObject IsNot Nothing Then
                    EquipotentialsSoFar = tmpWorkObject.GetEquipotentials(EquipotentialsSoFar, False)
                End If
            End If
        Next

        If tmpFirstCall Then
            Dim tmpSortedEqui As New VeltaNoSortedDictionary
            For Each tmpEqui As VeltaNoObject In EquipotentialsSoFar
                tmpSortedEqui.Add(tmpEqui.DisplayedLabel(False), tmpEqui)
            Next
            EquipotentialsSoFar = New List(Of VeltaNoObject)
            For Each tmpEqui As VeltaNoObject In tmpSortedEqui.List
                EquipotentialsSoFar.Add(tmpEqui)
            Next
        End If

        Return EquipotentialsSoFar
    End Function


    ''' <summary>
    ''' Adds the nets connected to this object's ports, then recurses into child work objects,
    ''' threading the same dictionary through every level.
    ''' </summary>
    Public Function GetConnectedNets(Optional ByVal NetsSoFar As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If NetsSoFar Is Nothing Then NetsSoFar = New VeltaNoDictionary
        For Each tmpPort As VeltaNoConnectionPort In Me.ConnectionPorts.List
            Dim tmpEqui As VeltaNoEquipotential = tmpPort.ConnectedNet()
            If tmpEqui IsNot Nothing Then
                NetsSoFar.Add(tmpEqui, "")
            End If
        Next

        For Each tmpWorkObject As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
            NetsSoFar = tmpWorkObject.GetConnectedNets(NetsSoFar)
        Next

        Return NetsSoFar
    End Function

    ''' <summary>
    ''' Returns zero or one location; IncludeItself is passed to LocatedIn.
    ''' </summary>
    Private Function GetLocation(Optional ByVal IncludeItself As Boolean = False) As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)
        Dim tmpLocation As VeltaNoLocation = Me.LocatedIn(IncludeItself)
        If tmpLocation IsNot Nothing Then
            tmpList.Add(tmpLocation)
        End If
        Return tmpList
    End Function

    ''' <summary>
    ''' Keeps only objects reached through "ImplementedBy" links in the TO direction that are work
    ''' objects whose class derives from "Function".
    ''' </summary>
    Private Function GetFunction() As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)

        Dim tmpObjects = Me.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "ImplementedBy")
        For Each tmpObject As VeltaNoObject In tmpObjects
            Dim tmpWorkObject As VeltaNoWorkObject = TryCast(tmpObject, VeltaNoWorkObject)
            If tmpWorkObject IsNot Nothing Then
                If tmpWorkObject.Class.IsSubClassOf("Function", True) Then
                    tmpList.Add(tmpWorkObject)
                End If
            End If
        Next
        Return tmpList
    End Function


    ''' <summary>
    ''' An empty list when the object has no class.
    ''' </summary>
    Public Function GetClass() As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)
        If Me.Class IsNot Nothing Then tmpList.Add(Me.Class)
        Return tmpList
    End Function

    ''' <summary>
    ''' Only direct children are tested; nested properties are not included.
    ''' </summary>
    Public Function GetProperties() As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)
        For Each tmpObject As VeltaNoObject In Me.Children.List
            If VeltaNoObject.VeltaNoTypeTest(tmpObject, GetType(VeltaNoProperty)) Then tmpList.Add(tmpObject)
        Next
        Return tmpList
    End Function

    ''' <summary>
    ''' Direct child work objects whose class derives from ClassName. A blank ClassName accepts all
    ''' of them, including those without a class, while a non-blank one drops class-less children.
    ''' </summary>
    Public Overridable Function GetWorkObjects(Optional ByVal ClassName As String = "RootClass") As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)
        For Each tmpObject As VeltaNoBaseObject In Me.Children.List
            If VeltaNoObject.VeltaNoTypeTest(tmpObject, GetType(VeltaNoWorkObject)) Then
                Dim tmpWorkObject As VeltaNoWorkObject = CType(tmpObject, VeltaNoWorkObject)
                If ClassName.Trim <> "" Then
                    If tmpWorkObject.Class IsNot Nothing Then
                        If tmpWorkObject.Class.IsSubClassOf(ClassName, True) Then
                            tmpList.Add(CType(tmpObject, VeltaNoObject))
                        End If
                    End If
                Else
                    tmpList.Add(CType(tmpObject, VeltaNoObject))
                End If
            End If
        Next
        Return tmpList
    End Function
    ''' <summary>
    ''' Recursive: an I/O matching ClassName is added and not searched further. Any other child,
    ''' including an I/O of another class, is searched for nested I/O.
    ''' </summary>
    Public Function GetAllIOs(Optional ByVal ClassName As String = "I-O") As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)
        For Each tmpObject As VeltaNoWorkObject In Me.ChildrenWorkObjects.List

            Dim tmpIO As VeltaNoPLCIO = TryCast(tmpObject, VeltaNoPLCIO)
            If tmpIO IsNot Nothing AndAlso tmpIO.Class.IsSubClassOf(ClassName, True) Then
                tmpList.Add(tmpIO)
            Else
                tmpList.AddRange(tmpObject.GetAllIOs(ClassName))
            End If

        Next
        Return tmpList
    End Function

    ''' <summary>
    ''' Takes I/O objects whose direct parent work object derives from "Project" or "System". An I/O
    ''' with a named TypeClass must derive from IOType; one with no TypeClass or a blank name is
    ''' always included.
    ''' </summary>
    Public Function GetAllunassignedIOs(Optional ByVal ClassName As String = "I-O", _
                                        Optional ByVal IOType As String = "PLC IO") As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)
        For Each tmpObject As VeltaNoWorkObject In Me.AllWorkObjects(Nothing, False, False).List

            Dim tmpIO As VeltaNoPLCIO = TryCast(tmpObject, VeltaNoPLCIO)
            If tmpIO IsNot Nothing AndAlso tmpIO.ParentWorkObject IsNot Nothing AndAlso (tmpIO.ParentWorkObject.Class.IsSubClassOf("Project", True) _
                    Or tmpIO.ParentWorkObject.Class.IsSubClassOf("System", True)) Then
                If True = (tmpIO.TypeClass IsNot Nothing AndAlso tmpIO.TypeClass.Name.Trim <> "") Then
                    If tmpIO.TypeClass.IsSubClassOf(IOType, True) Then
                        tmpList.Add(tmpIO)
                    End If
                Else
                    tmpList.Add(tmpIO)
                End If
            End If

        Next
        Return tmpList
    End Function

    ''' <summary>
    ''' Looks for the query text as an exact key of the class's property definitions.
    ''' </summary>
    Private Function QueryIsProperty(ByVal Query As String) As Boolean
        If Me.Class.AllPropertyDefinitions Is Nothing Then Return False
        If Me.Class.AllPropertyDefinitions.ContainsKey(Query) Then Return True
        Return False
    End Function

    Public Function GetDocumentExports() As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)
        For Each tmpObject As VeltaNoObject In Me.Children.List
            Dim tmpDocumentExport As VeltaNoDocumentExport = TryCast(tmpObject, VeltaNoDocumentExport)
            If tmpDocumentExport IsNot Nothing Then tmpList.Add(tmpDocumentExport)
        Next
        Return tmpList
    End Function

    ''' <summary>
    ''' Opens the explorer on the environment's "Catalogues" native query; TryGetValue leaves the
    ''' query Nothing if that entry is missing. Each selected work object is copied with
    ''' InternalCopy and then pasted under this object by Paste, which is given no source object, so
    ''' the two calls must stay paired in this order. Each pasted object is then passed through
    ''' JustGotPasted.
    ''' </summary>
    Public Function AddFromCatalogue() As List(Of VeltaNoObject)
        Dim tmpList As New List(Of VeltaNoObject)
        Dim tmpCatQuery As Dictionary(Of String, VeltaNoExplorerQuery) = Me.Environment(True).GetNativeQueryForObjet(Me.Environment(True), Nothing)
        Dim tmpCatalogueQuery As VeltaNoExplorerQuery = Nothing
        tmpCatQuery.TryGetValue("Catalogues", tmpCatalogueQuery)
        Dim tmpList2 As List(Of VeltaNoObject) = Me.Session.ActiveUI.ShowExplorer(Me.Environment(True), VeltaNoInterfaces.VeltaNoViewSetups.Current_View, _
                                                                                 VeltaNoInterfaces.TreeViewSetups.Show_All_System, "", _
                                                                                 tmpCatalogueQuery, True, "", False, False, False, False)
        If tmpList2 Is Nothing Then Return tmpList
        For Each tmpSelectedObject As VeltaNoObject In tmpList2
            Dim tmpWorkObject As VeltaNoWorkObject = TryCast(tmpSelectedObject, VeltaNoWorkObject)
            If tmpWorkObject IsNot Nothing Then

                ' A selection already present in this object's path would place an object inside
                ' itself; the whole loop stops, and objects pasted earlier in the loop remain.
                If IsObjectAlreadyLoadedInPath(Me, tmpWorkObject) Then
                    Me.Session.ShowMessage("You can not load an object within itself!" & vbNewLine & vbNewLine & _
                   "Load operation cancelled.", _
                   MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return tmpList
                End If

                tmpWorkObject.InternalCopy()

                Dim tmpPastedList As List(Of VeltaNoObject) = Me.Paste(False, True, True, Nothing)
                Dim tmpNewWorkObject As VeltaNoWorkObject = Nothing
                ' Only the first pasted item is treated as the new object and returned.
                If tmpPastedList.Count > 0 Then tmpNewWorkObject = TryCast(tmpPastedList.Item(0), VeltaNoWorkObject)
                If tmpNewWorkObject IsNot Nothing Then
                    tmpNewWorkObject.JustGotPasted(New List(Of VeltaNoObject), False, False)
                    tmpList.Add(tmpNewWorkObject)
                End If
            End If
        Next
        Return tmpList
    End Function


    Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        ' Pastes under a graphical grouping, or into a tree rooted at one, are left untouched.
        If TypeOf Me.Parent(False) Is VeltaNoGraphicalGrouping Then Exit Sub 'Don't do anything for stack pasting operation.
        If RootWorkObject IsNot Nothing AndAlso TypeOf Me.RootWorkObject Is VeltaNoGraphicalGrouping Then Exit Sub

        ' A pasted root gets an empty FilePath and catalogue renumbering; a non-root object is
        ' renumbered within its tree.
        If Me.IsRootObject Then Me.FilePath = ""

        If Me.IsRootObject Then
            RenumberForCatalogue()
        Else
            Renumber(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Compares by reference against every sub object that GetSubObjectsCollection returns.
    ''' </summary>
    Public Function IsObjectInSubStructure(ByVal SourceBaseObject As VeltaNoBaseObject) As Boolean
        For Each tmpBaseObject As VeltaNoBaseObject In Me.GetSubObjectsCollection(Me, Nothing, False, False, False).List
            If SourceBaseObject Is tmpBaseObject Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Finds a direct or nested "I-O" object whose default value and Type match IOComment and
    ''' IOType after trimming and ignoring case. Already-logged IDs are skipped and the returned ID
    ''' is logged. For example, two matching I/O give the first, then the second, then Nothing on
    ''' three calls sharing the same set, which must not be Nothing.
    ''' </summary>
    Public Function GetExistingIO(ByVal IOComment As String, ByVal IOType As String, ByRef LoggedExistingIOS As HashSet(Of String)) As VeltaNoPLCIO
        Dim tmpIOS = Me.GetAllIOs("I-O")
        For Each tmpIO As VeltaNoPLCIO In tmpIOS
            If tmpIO(True).Trim.ToUpper = IOComment.Trim.ToUpper AndAlso tmpIO.Type.Trim.ToUpper = IOType.Trim.ToUpper Then
                If Not LoggedExistingIOS.Contains(tmpIO.ID) Then
                    LoggedExistingIOS.Add(tmpIO.ID)
                    Return tmpIO
                End If
            End If
        Next
        Return Nothing

    End Function
    ''' <summary>
    ''' Prefixes the value with the labels of the parent work objects that show their work ID on their sub parts.
    ''' </summary>
    ''' <param name="CurrentValue"></param>
    ''' <returns></returns>
    Public Function PrefixParentIdIfRequired(ByVal CurrentValue As String) As String
        ' The walk stops at the first parent without the flag, so flagged ancestors above it are
        ' ignored, and a flagged root is included. Example: parent "A1" and grandparent "B" both
        ' flagged, with value "K3", give "B-A1-K3".
        Dim tmpParentWorkObject As VeltaNoWorkObject = Me.ParentWorkObject
        Dim rtnValue = CurrentValue
        'go up recursively from the Parent/CurrentValue to check the each parent ShowWorkIDValueOnChildrenSubParts value
        While (Not tmpParentWorkObject Is Nothing) AndAlso tmpParentWorkObject.ShowWorkIDValueOnChildrenSubParts
            rtnValue = tmpParentWorkObject(False) & "-" & rtnValue
            tmpParentWorkObject = tmpParentWorkObject.ParentWorkObject
        End While


        Return rtnValue
    End Function

#End Region

End Class
