Imports System.Windows.Forms

<Serializable()> Partial Public Class SkyCadWorkObject
    Inherits SkyCadObject

#Region "Constants"

#End Region


#Region "Get Children Items"
    Private Function GetAllLocations() As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)
        For Each tmpLoc As SkyCadLocation In Me.AllLocations(Nothing).SortedListByDisplayedLabel(False)
            tmpList.Add(tmpLoc)
        Next
        Return tmpList
    End Function

    Private Function GetAllConnectors() As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)
        For Each tmpCon As SkyCadConnector In Me.AllConnectors(Nothing).SortedListByDisplayedLabel(True)
            tmpList.Add(tmpCon)
        Next
        Return tmpList
    End Function


    ''' <summary>
    ''' Returns this object's baseline sub-options, followed by the configuration tools of valid
    ''' child work objects.
    ''' </summary>
    Public Overridable Function GetOptions() As List(Of SkyCadObject)
        Dim tmpOptionList As New List(Of SkyCadObject)

        If Me.ChildConfigurationTools IsNot Nothing Then
            For Each tmpOpt As SkyCadOption In Me.ChildConfigurationTools.BaseLineOption.SubOptions.List
                tmpOptionList.Add(tmpOpt)
            Next
        End If

        For Each tmpLink As SkyCadCompositionLink In Me._Children.List
            Dim tmpWorkObject As SkyCadWorkObject = TryCast(tmpLink.Child, SkyCadWorkObject)
            If tmpWorkObject IsNot Nothing AndAlso tmpWorkObject.IsValid(False, False) Then
                If tmpWorkObject.ChildConfigurationTools IsNot Nothing AndAlso _
                    tmpWorkObject.ChildConfigurationTools.GetOptionsList.Count > 1 Then
                    tmpOptionList.Add(tmpWorkObject.ChildConfigurationTools)
                End If
            End If
        Next

        Return tmpOptionList
    End Function

    Private Function GetCatalogueIDValue() As String
        Dim tmpValue As String = ""
        If Me.CatalogueIDProperty IsNot Nothing Then
            tmpValue = Me.CatalogueIDProperty.GetValue(Me, True)
        End If
        Return tmpValue
    End Function

    ''' <summary>
    ''' The root returns its catalogue ID unchanged. Other objects take the work ID of the nearest
    ''' work-field object with an ID above them. The parent's ID is put in front only when that
    ''' parent is not the root and has ShowWorkIDValueOnChildrenSubParts set. For example, parent
    ''' "A1" and own "K3" give "A1-K3".
    ''' </summary>
    Public Overridable Function GetWorkIDValue(Optional ByVal FromQuery As Boolean = False) As String
        Dim tmpIDValue As String = ""

        If Me.IsRootObject AndAlso Me.CatalogueIDProperty IsNot Nothing Then Return Me.CatalogueIDProperty.GetValue(Me, True)

        Dim tmpFirstWorkObjectWithID As SkyCadWorkObject = Me.FirstWorkFieldObjectWithIDUp(True)
        If tmpFirstWorkObjectWithID Is Nothing Then
            tmpIDValue = ""
        Else
            tmpIDValue = tmpFirstWorkObjectWithID.WorkIDProperty.GetValue(tmpFirstWorkObjectWithID, True)
        End If
        Dim tmpIDPrefix As String = ""
        Dim tmpParentsFirstWorkObjectWithID As SkyCadWorkObject = tmpFirstWorkObjectWithID.ParentWorkObject
        If tmpParentsFirstWorkObjectWithID IsNot Nothing Then
            tmpParentsFirstWorkObjectWithID = tmpParentsFirstWorkObjectWithID.FirstWorkFieldObjectWithIDUp(True)
            If Not (tmpParentsFirstWorkObjectWithID Is Nothing OrElse tmpParentsFirstWorkObjectWithID.IsRootObject) Then
                If tmpParentsFirstWorkObjectWithID.ShowWorkIDValueOnChildrenSubParts Then
                    ' This call is recursive, so several levels that show their ID chain up, e.g.
                    ' "P2-A1-K3". A blank prefix adds no dash, giving just "K3".
                    tmpIDPrefix = tmpParentsFirstWorkObjectWithID.GetWorkIDValue(False)
                    ' The recursive call passes False, so only this immediate prefix source is
                    ' recorded as an intermediary object.
                    If FromQuery Then QueryIntermediaryObjects.Add(tmpParentsFirstWorkObjectWithID, "")
                    If tmpIDPrefix.Trim <> "" Then tmpIDPrefix &= "-"
                End If
            End If
        End If
        Return tmpIDPrefix & tmpIDValue
    End Function

    ''' <summary>
    ''' Adds up Quantity over every used instance that passes the where clause. The total is
    ''' formatted with the quantity property's value type when there is one. With no catalogue ID
    ''' property, the result is "0".
    ''' </summary>
    Private Function GetQuantity(ByVal QueryParameters As SkyCadQueryParameters, ByRef QueryResult As SkyCadQueryResult) As SkyCadQueryResult
        Dim tmpQty As Integer
        Dim tmpFirstConnectorProperty = Me.CatalogueIDProperty
        If Me.CatalogueIDProperty Is Nothing Then
            QueryResult(True) = "0"
            Return QueryResult
        End If

        Dim tmpValue As String = tmpFirstConnectorProperty.GetValue(Me, True).Trim.ToUpper

        Dim tmpUsedInstances As SkyCadDictionary = Nothing
        ' For systems, counting uses the system owner's instances. Without an owner the list is
        ' empty and the total is 0.
        If QueryParameters.ForSystems Then
            If Me.SystemOwner IsNot Nothing Then
                tmpUsedInstances = Me.SystemOwner.GetAllUsedInstances(Me, True)
            Else
                tmpUsedInstances = New SkyCadDictionary
            End If
        Else
            Dim tmpReferenceObject As SkyCadWorkObject = Me.RootWorkObject
            ' The first result of ReferenceObjectQuery picks which subtree is counted. A
            ' non-work-object result falls back to the root, and so does an empty result.
            If QueryParameters.ReferenceObjectQuery.Trim <> "" Then
                Dim tmpQueryResult = SkyCadQueryResult.GetBlankQueryResult
                tmpQueryResult = Me.ExecuteQuery(QueryParameters.ReferenceObjectQuery, tmpQueryResult)
                If tmpQueryResult.ResultList.Count > 0 Then
                    tmpReferenceObject = TryCast(tmpQueryResult.ResultList.Item(0), SkyCadWorkObject)
                    If tmpReferenceObject Is Nothing Then
                        tmpReferenceObject = Me.RootWorkObject
                    End If
                End If
            End If
            tmpUsedInstances = tmpReferenceObject.GetAllUsedInstances(Me, False)
        End If

        For Each tmpCurrentInstance As SkyCadWorkObject In tmpUsedInstances.List
            ' Only instances whose clause evaluates to cstSkyCadFALSE are left out.
            If tmpCurrentInstance.EvaluateEquation(QueryParameters.WhereClause, tmpCurrentInstance) <> cstSkyCadFALSE Then
                tmpQty += tmpCurrentInstance.Quantity
                QueryIntermediaryObjects.Add(tmpCurrentInstance, "")
            End If
        Next

        If Me.QuantityPropertyDefinition IsNot Nothing Then
            QueryResult(True) = ElviNo.SkyCadSetting.GetDisplayedValue(tmpQty.ToString, Me.QuantityPropertyDefinition.ValueType, Nothing, True)
        Else
            QueryResult(True) = tmpQty.ToString
        End If
        Return QueryResult
    End Function

    ''' <summary>
    ''' The ID is trimmed and upper-cased before the lookup, so the map must use keys normalised the
    ''' same way to match. With no reference part, no catalogue ID property or no root, the result
    ''' is an empty dictionary.
    ''' </summary>
    Public Function GetAllUsedInstances(ByVal ReferencePart As SkyCadWorkObject, Optional ByVal ForSystems As Boolean = False) As SkyCadDictionary
        If ReferencePart Is Nothing OrElse ReferencePart.CatalogueIDProperty Is Nothing OrElse Me.RootWorkObject Is Nothing Then Return New SkyCadDictionary

        Dim tmpValue As String = ReferencePart.CatalogueIDProperty.GetValue(ReferencePart, True).Trim.ToUpper
        Dim tmpWorkObjectListByCatalogueID As Dictionary(Of String, SkyCadDictionary) = Nothing

        If ForSystems Then
            If Me.SystemOwner IsNot Nothing Then
                tmpWorkObjectListByCatalogueID = Me.SystemOwner.WorkObjectListByCatalogueID
            Else
                tmpWorkObjectListByCatalogueID = New Dictionary(Of String, SkyCadDictionary)
            End If
        Else
            tmpWorkObjectListByCatalogueID = Me.WorkObjectListByCatalogueID
        End If

        If tmpWorkObjectListByCatalogueID.ContainsKey(tmpValue) Then
            ' Returns a new SkyCadDictionary built from the stored entry rather than the stored
            ' object itself.
            Return New SkyCadDictionary(tmpWorkObjectListByCatalogueID.Item(tmpValue))
        End If
        Return New SkyCadDictionary
    End Function

    ''' <summary>
    ''' Lists the labels of the ID-bearing parents of each non-virtual instance of the same class
    ''' with a matching catalogue ID. The labels are joined by the separator with spaces around it.
    ''' Only the root is set as intermediary object.
    ''' </summary>
    Private Function WhereUsed(ByRef QueryResult As SkyCadQueryResult, ByVal QueryParameters As SkyCadQueryParameters, Optional ByVal SourceWorkObject As SkyCadWorkObject = Nothing) As SkyCadQueryResult
        Dim tmpInstanceDict As New SkyCadDictionary
        tmpInstanceDict.Add(Me.RootWorkObject, "")
        QueryResult.IntermediaryObjects = tmpInstanceDict

        If SourceWorkObject Is Nothing Then SourceWorkObject = Me

        Dim tmpFirstConnectorProperty = SourceWorkObject.CatalogueIDProperty
        If Me.CatalogueIDProperty Is Nothing Then Return QueryResult

        Dim tmpValue As String = tmpFirstConnectorProperty.GetValue(SourceWorkObject, True).Trim.ToUpper

        Dim tmpUsedInstances As SkyCadDictionary = Nothing

        If QueryParameters.ForSystems Then
            If Me.SystemOwner IsNot Nothing Then
                If Me.SystemOwner.WorkObjectListByCatalogueID.ContainsKey(tmpValue) Then
                    ' Here the stored system dictionary is used directly, not through
                    ' GetAllUsedInstances.
                    tmpUsedInstances = Me.SystemOwner.WorkObjectListByCatalogueID.Item(tmpValue)
                Else
                    tmpUsedInstances = New SkyCadDictionary
                End If
            Else
                tmpUsedInstances = New SkyCadDictionary
            End If
        Else
            Dim tmpReferenceObject As SkyCadWorkObject = Me.RootWorkObject
            If QueryParameters.ReferenceObjectQuery.Trim <> "" Then
                Dim tmpQueryResult = SkyCadQueryResult.GetBlankQueryResult
                tmpQueryResult = Me.ExecuteQuery(QueryParameters.ReferenceObjectQuery, tmpQueryResult)
                If tmpQueryResult.ResultList.Count > 0 Then
                    tmpReferenceObject = TryCast(tmpQueryResult.ResultList.Item(0), SkyCadWorkObject)
                    If tmpReferenceObject Is Nothing Then
                        tmpReferenceObject = Me.RootWorkObject
                    End If
                End If
            End If

            tmpUsedInstances = tmpReferenceObject.GetAllUsedInstances(Me, False)
        End If


        For Each tmpCurrentInstance As SkyCadWorkObject In tmpUsedInstances.List
            If tmpCurrentInstance.Class Is Me.Class Then
                If tmpCurrentInstance.CatalogueIDProperty.GetValue(tmpCurrentInstance, True).Trim.ToUpper = tmpValue AndAlso Not tmpCurrentInstance.VirtualPart Then
                    Dim tmpParentObject As SkyCadWorkObject = tmpCurrentInstance.FirstWorkFieldObjectWithIDUp(True)
                    If tmpParentObject IsNot Nothing Then
                        If tmpParentObject.EvaluateEquation(QueryParameters.WhereClause, tmpParentObject) <> cstSkyCadFALSE Then
                            QueryResult.ResultList.Add(tmpCurrentInstance)
                            Dim tmpParentDisplayedLabel As String = tmpParentObject.DisplayedLabelV2(Nothing, True, "-")
                            ' A label is appended only when its text is not already in the result,
                            ' so each parent appears once.
                            If Not QueryResult(True).Contains(tmpParentDisplayedLabel) Then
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

        ' The where clause is reset to empty once it has been used.
        QueryParameters.WhereClause = ""
        Return QueryResult
    End Function

    ''' <summary>
    ''' Keeps one instance per catalogue ID, the first one that passes the where clause. The results
    ''' are sorted by displayed label.
    ''' </summary>
    Private Function GetUsedParts(ByRef QueryParameters As SkyCadQueryParameters) As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)
        Dim tmpFirstPartObjects As New SkyCadSortedDictionary
        For Each tmpKeyValue As KeyValuePair(Of String, SkyCadDictionary) In Me.WorkObjectListByCatalogueID
            Dim tmpInstances As SkyCadDictionary = tmpKeyValue.Value
            If tmpInstances.Count > 0 Then
                For Each tmpPart As SkyCadWorkObject In tmpInstances.List
                    If Me.EvaluateEquation(QueryParameters.WhereClause, tmpPart) <> cstSkyCadFALSE Then
                        tmpFirstPartObjects.Add(tmpPart.DisplayedLabelV2(Nothing, True, "-"), tmpPart)
                        Exit For
                    End If
                Next
            End If
        Next
        For Each tmpPart As SkyCadWorkObject In tmpFirstPartObjects.List
            tmpList.Add(tmpPart)
        Next

        ' QueryParameters is ByRef, so the caller also sees the cleared where clause.
        QueryParameters.WhereClause = ""
        ' IncludeItself adds the object returned by GetQueriedObject("0"). This happens only when
        ' it has a non-blank catalogue ID, is not virtual and is not listed already.
        If QueryParameters.IncludeItself Then
            Dim tmpReply As List(Of SkyCadObject) = GetQueriedObject("0")
            Dim tmpWorkObject As SkyCadWorkObject = Nothing
            If tmpReply.Count > 0 Then tmpWorkObject = TryCast(tmpReply.Item(0), SkyCadWorkObject)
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
    ''' Lists one object per catalogue ID over all work objects. UsedParts and AlreadyListedObjects
    ''' can be passed in across calls, so an ID already seen in an earlier call is not listed again.
    ''' </summary>
    Public Function GetParts(Optional ByVal UsedParts As HashSet(Of String) = Nothing, Optional ByVal AlreadyListedObjects As SkyCadDictionary = Nothing) As SkyCadDictionary
        If AlreadyListedObjects Is Nothing Then AlreadyListedObjects = New SkyCadDictionary
        If UsedParts Is Nothing Then
            UsedParts = New HashSet(Of String)
        End If
        For Each tmpWorkObject As SkyCadWorkObject In Me.AllWorkObjects(Nothing, False, False).List
            If tmpWorkObject.QuantityPropertyDefinition IsNot Nothing Then
                If Not tmpWorkObject.VirtualPart Then
                    If tmpWorkObject.CatalogueIDProperty IsNot Nothing Then
                        ' Unlike GetAllUsedInstances, the ID is used without trimming or
                        ' upper-casing here. IDs that differ only in case or spaces therefore
                        ' count as different parts.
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

    Private Function GetStoredConfigurations() As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)
        If ChildConfigurationTools IsNot Nothing Then tmpList = ChildConfigurationTools.GetStoredConfigurations
        Return tmpList
    End Function


    Private Function GetConnectionPorts() As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)

        For Each tmpSubObject As SkyCadConnectionPort In Me.ConnectionPorts.List
            tmpList.Add(tmpSubObject)
        Next
        Return tmpList
    End Function


    Private Function GetWorkBlocks() As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)

        For Each tmpWorkBlock As SkyCadWorkBlock In Me.LinkedWorkBlocks.List
            tmpList.Add(tmpWorkBlock)
        Next
        Return tmpList
    End Function

    ''' <summary>
    ''' Collects nets whose parts are not listed in parts lists, or all nets when AllowAllNetTypes
    ''' is set. Twisted group nets are always left out. The search goes down through child work
    ''' objects.
    ''' </summary>
    Public Function GetEquipotentials(Optional ByVal EquipotentialsSoFar As List(Of SkyCadObject) = Nothing, Optional ByVal AllowAllNetTypes As Boolean = False) As List(Of SkyCadObject)
        Dim tmpFirstCall As Boolean = False
        If EquipotentialsSoFar Is Nothing Then
            EquipotentialsSoFar = New List(Of SkyCadObject)
            tmpFirstCall = True
        End If
        For Each tmpObject As SkyCadObject In Me.Children.List
            Dim tmpEquipotential As SkyCadEquipotential = TryCast(tmpObject, SkyCadEquipotential)
            If tmpEquipotential IsNot Nothing AndAlso ((Not tmpEquipotential.ShouldPartsBeListedInPartsLists) OrElse AllowAllNetTypes) Then
                If tmpEquipotential.Class IsNot Nothing AndAlso Not tmpEquipotential.Class.IsSubClassOf("Twisted group", True) Then EquipotentialsSoFar.Add(tmpEquipotential)
            Else
                Dim tmpWorkObject As SkyCadWorkObject = TryCast(tmpObject, SkyCadWorkObject)
                If tmpWorkObject IsNot Nothing Then
                    ' Recursive calls pass False, so AllowAllNetTypes only applies to the direct
                    ' children of the first object.
                    EquipotentialsSoFar = tmpWorkObject.GetEquipotentials(EquipotentialsSoFar, False)
                End If
            End If
        Next

        ' Sorting by displayed label happens once, in the outermost call, after the whole tree has
        ' been collected.
        If tmpFirstCall Then
            Dim tmpSortedEqui As New SkyCadSortedDictionary
            For Each tmpEqui As SkyCadObject In EquipotentialsSoFar
                tmpSortedEqui.Add(tmpEqui.DisplayedLabel(False), tmpEqui)
            Next
            EquipotentialsSoFar = New List(Of SkyCadObject)
            For Each tmpEqui As SkyCadObject In tmpSortedEqui.List
                EquipotentialsSoFar.Add(tmpEqui)
            Next
        End If

        Return EquipotentialsSoFar
    End Function


    ''' <summary>
    ''' Gathers the nets on the ports of this object and of all its descendant work objects into one
    ''' dictionary.
    ''' </summary>
    Public Function GetConnectedNets(Optional ByVal NetsSoFar As SkyCadDictionary = Nothing) As SkyCadDictionary
        If NetsSoFar Is Nothing Then NetsSoFar = New SkyCadDictionary
        For Each tmpPort As SkyCadConnectionPort In Me.ConnectionPorts.List
            Dim tmpEqui As SkyCadEquipotential = tmpPort.ConnectedNet()
            If tmpEqui IsNot Nothing Then
                NetsSoFar.Add(tmpEqui, "")
            End If
        Next

        For Each tmpWorkObject As SkyCadWorkObject In Me.ChildrenWorkObjects.List
            NetsSoFar = tmpWorkObject.GetConnectedNets(NetsSoFar)
        Next

        Return NetsSoFar
    End Function

    Private Function GetLocation(Optional ByVal IncludeItself As Boolean = False) As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)
        Dim tmpLocation As SkyCadLocation = Me.LocatedIn(IncludeItself)
        If tmpLocation IsNot Nothing Then
            tmpList.Add(tmpLocation)
        End If
        Return tmpList
    End Function

    Private Function GetFunction() As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)

        ' Keeps only the "ImplementedBy" targets whose class derives from Function.
        Dim tmpObjects = Me.GetLinkedObjects(SkyCadRelationalLink.LinkDirections.TO, "ImplementedBy")
        For Each tmpObject As SkyCadObject In tmpObjects
            Dim tmpWorkObject As SkyCadWorkObject = TryCast(tmpObject, SkyCadWorkObject)
            If tmpWorkObject IsNot Nothing Then
                If tmpWorkObject.Class.IsSubClassOf("Function", True) Then
                    tmpList.Add(tmpWorkObject)
                End If
            End If
        Next
        Return tmpList
    End Function


    Public Function GetClass() As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)
        If Me.Class IsNot Nothing Then tmpList.Add(Me.Class)
        Return tmpList
    End Function

    Public Function GetProperties() As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)
        For Each tmpObject As SkyCadObject In Me.Children.List
            If SkyCadObject.SkyCadTypeTest(tmpObject, GetType(SkyCadProperty)) Then tmpList.Add(tmpObject)
        Next
        Return tmpList
    End Function

    ''' <summary>
    ''' A blank ClassName returns every child work object. Otherwise child work objects without a
    ''' class are skipped.
    ''' </summary>
    Public Overridable Function GetWorkObjects(Optional ByVal ClassName As String = "RootClass") As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)
        For Each tmpObject As SkyCadBaseObject In Me.Children.List
            If SkyCadObject.SkyCadTypeTest(tmpObject, GetType(SkyCadWorkObject)) Then
                Dim tmpWorkObject As SkyCadWorkObject = CType(tmpObject, SkyCadWorkObject)
                If ClassName.Trim <> "" Then
                    If tmpWorkObject.Class IsNot Nothing Then
                        If tmpWorkObject.Class.IsSubClassOf(ClassName, True) Then
                            tmpList.Add(CType(tmpObject, SkyCadObject))
                        End If
                    End If
                Else
                    tmpList.Add(CType(tmpObject, SkyCadObject))
                End If
            End If
        Next
        Return tmpList
    End Function
    ''' <summary>
    ''' Does not search inside an I/O that matches ClassName. Children that do not match are
    ''' searched recursively.
    ''' </summary>
    Public Function GetAllIOs(Optional ByVal ClassName As String = "I-O") As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)
        For Each tmpObject As SkyCadWorkObject In Me.ChildrenWorkObjects.List

            Dim tmpIO As SkyCadPLCIO = TryCast(tmpObject, SkyCadPLCIO)
            If tmpIO IsNot Nothing AndAlso tmpIO.Class.IsSubClassOf(ClassName, True) Then
                tmpList.Add(tmpIO)
            Else
                tmpList.AddRange(tmpObject.GetAllIOs(ClassName))
            End If

        Next
        Return tmpList
    End Function

    ''' <summary>
    ''' Returns I/Os placed directly under a Project or System. The IOType filter applies only when
    ''' the I/O has a type class with a name; I/Os without one are always included.
    ''' </summary>
    Public Function GetAllunassignedIOs(Optional ByVal ClassName As String = "I-O", _
                                        Optional ByVal IOType As String = "PLC IO") As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)
        For Each tmpObject As SkyCadWorkObject In Me.AllWorkObjects(Nothing, False, False).List

            Dim tmpIO As SkyCadPLCIO = TryCast(tmpObject, SkyCadPLCIO)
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

    Private Function QueryIsProperty(ByVal Query As String) As Boolean
        If Me.Class.AllPropertyDefinitions Is Nothing Then Return False
        ' The query must match a property definition key exactly.
        If Me.Class.AllPropertyDefinitions.ContainsKey(Query) Then Return True
        Return False
    End Function

    Public Function GetDocumentExports() As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)
        For Each tmpObject As SkyCadObject In Me.Children.List
            Dim tmpDocumentExport As SkyCadDocumentExport = TryCast(tmpObject, SkyCadDocumentExport)
            If tmpDocumentExport IsNot Nothing Then tmpList.Add(tmpDocumentExport)
        Next
        Return tmpList
    End Function

    ''' <summary>
    ''' Opens the explorer on the "Catalogues" query. Each selected work object is copied and pasted
    ''' under this object. Without that query entry, the explorer gets Nothing as its query.
    ''' </summary>
    Public Function AddFromCatalogue() As List(Of SkyCadObject)
        Dim tmpList As New List(Of SkyCadObject)
        Dim tmpCatQuery As Dictionary(Of String, SkyCadExplorerQuery) = Me.Environment(True).GetNativeQueryForObjet(Me.Environment(True), Nothing)
        Dim tmpCatalogueQuery As SkyCadExplorerQuery = Nothing
        tmpCatQuery.TryGetValue("Catalogues", tmpCatalogueQuery)
        Dim tmpList2 As List(Of SkyCadObject) = Me.Session.ActiveUI.ShowExplorer(Me.Environment(True), SkyCadInterfaces.SkyCadViewSetups.Current_View, _
                                                                                 SkyCadInterfaces.TreeViewSetups.Show_All_System, "", _
                                                                                 tmpCatalogueQuery, True, "", False, False, False, False)
        If tmpList2 Is Nothing Then Return tmpList
        For Each tmpSelectedObject As SkyCadObject In tmpList2
            Dim tmpWorkObject As SkyCadWorkObject = TryCast(tmpSelectedObject, SkyCadWorkObject)
            If tmpWorkObject IsNot Nothing Then

                ' Stops at the first selection that would be loaded inside itself. Objects pasted
                ' before it stay and are returned.
                If IsObjectAlreadyLoadedInPath(Me, tmpWorkObject) Then
                    Me.Session.ShowMessage("You can not load an object within itself!" & vbNewLine & vbNewLine & _
                   "Load operation cancelled.", _
                   MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return tmpList
                End If

                ' Paste takes what InternalCopy just stored, so the copy must come right before
                ' the paste.
                tmpWorkObject.InternalCopy()

                Dim tmpPastedList As List(Of SkyCadObject) = Me.Paste(False, True, True, Nothing)
                Dim tmpNewWorkObject As SkyCadWorkObject = Nothing
                If tmpPastedList.Count > 0 Then tmpNewWorkObject = TryCast(tmpPastedList.Item(0), SkyCadWorkObject)
                If tmpNewWorkObject IsNot Nothing Then
                    ' Only the first pasted object is returned and gets JustGotPasted, called with
                    ' an empty list.
                    tmpNewWorkObject.JustGotPasted(New List(Of SkyCadObject), False, False)
                    tmpList.Add(tmpNewWorkObject)
                End If
            End If
        Next
        Return tmpList
    End Function


    ''' <summary>
    ''' Does nothing inside a graphical grouping. A pasted root loses its FilePath and is renumbered
    ''' for the catalogue. A nested object is renumbered in place.
    ''' </summary>
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of SkyCadObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        If TypeOf Me.Parent(False) Is SkyCadGraphicalGrouping Then Exit Sub 'Don't do anything for stack pasting operation.
        If RootWorkObject IsNot Nothing AndAlso TypeOf Me.RootWorkObject Is SkyCadGraphicalGrouping Then Exit Sub

        If Me.IsRootObject Then Me.FilePath = ""

        If Me.IsRootObject Then
            RenumberForCatalogue()
        Else
            Renumber(Nothing, Nothing)
        End If
    End Sub

    Public Function IsObjectInSubStructure(ByVal SourceBaseObject As SkyCadBaseObject) As Boolean
        For Each tmpBaseObject As SkyCadBaseObject In Me.GetSubObjectsCollection(Me, Nothing, False, False, False).List
            ' Compares by reference, not by value.
            If SourceBaseObject Is tmpBaseObject Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Matches the comment and type while ignoring case and outer spaces. An I/O whose ID is
    ''' already in LoggedExistingIOS is skipped, so repeated calls hand out each I/O at most once.
    ''' Returns Nothing when no unused match is left.
    ''' </summary>
    Public Function GetExistingIO(ByVal IOComment As String, ByVal IOType As String, ByRef LoggedExistingIOS As HashSet(Of String)) As SkyCadPLCIO
        Dim tmpIOS = Me.GetAllIOs("I-O")
        For Each tmpIO As SkyCadPLCIO In tmpIOS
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
        Dim tmpParentWorkObject As SkyCadWorkObject = Me.ParentWorkObject
        Dim rtnValue = CurrentValue
        'go up recursively from the Parent/CurrentValue to check the each parent ShowWorkIDValueOnChildrenSubParts value
        While (Not tmpParentWorkObject Is Nothing) AndAlso tmpParentWorkObject.ShowWorkIDValueOnChildrenSubParts
            ' Unlike GetWorkIDValue, this does not stop at the root. It stops at the first parent
            ' without the flag; parents "P" and "A1" with value "K3" give "P-A1-K3".
            rtnValue = tmpParentWorkObject(False) & "-" & rtnValue
            tmpParentWorkObject = tmpParentWorkObject.ParentWorkObject
        End While


        Return rtnValue
    End Function

#End Region

End Class
