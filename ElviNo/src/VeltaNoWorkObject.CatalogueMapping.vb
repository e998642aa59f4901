' Matches the work objects of a structure to catalogue items, moves property values between the
' matched pairs, and handles paste, save, delete and ID-cache work for work objects.
' MapObjectWithCatalogueItem narrows the candidate catalogue objects by class and then once per
' mapping operation through FilterObjectsToMap. It records the first unused survivor in a
' MappedObjects dictionary that the other methods read or extend.
' TransfertContextPropertyValuesToSelectedCatalogueItem pushes Context-priority values from
' structure objects into their mapped catalogue items, and
' SimpleTransfertPropertyValuesFromCatalogueItem pulls Catalogue-priority values back into Me.
' MergeStructureWithContextPart depends on the session clipboard: it clears it, fills it with
' Copy, reads it back with Paste, then clears it again.
Imports System.Windows.Forms
Imports ElviNo.VeltaNoInterfaces

Partial Public Class VeltaNoWorkObject
    Inherits ElviNo.VeltaNoObject

    ''' <summary>
    ''' Hands the finished mapping to every terminal strip under the root work object so each can
    ''' rewrite its stored connectivity info; it does nothing when there is no root work object.
    ''' </summary>
    Private Sub ReplaceTerminalJunctionsConnectivityInfoAfterAssignFromCatalogue(ByVal MappedObjects As Dictionary(Of ElviNo.VeltaNoWorkObject, ElviNo.VeltaNoWorkObject))
        If RootWorkObject Is Nothing Then Return
        For Each Terminal As VeltaNoTerminalStrip In RootWorkObject.AllTerminalStrips.List
            Terminal.ReplaceStoredConnectivityInfoAfterAssignFromCatalogue(MappedObjects)
        Next
    End Sub

    ''' <summary>
    ''' Only acts when both objects are terminals, and pairs their junctions purely by position.
    ''' Example: a structure terminal with 3 junctions and a catalogue terminal with 2 maps
    ''' junctions 0 and 1 to catalogue junctions 0 and 1, and leaves junction 2 unmapped. The
    ''' dictionary is changed in place.
    ''' </summary>
    Private Sub ExtendMappedObjectsWithTerminalJunctionsConnectivityInfo(ByVal ChildToReplace As ElviNo.VeltaNoWorkObject, ByVal CatalogueItem As ElviNo.VeltaNoWorkObject, ByRef MappedObjects As Dictionary(Of ElviNo.VeltaNoWorkObject, ElviNo.VeltaNoWorkObject))
        Dim Terminal As VeltaNoTerminal = TryCast(ChildToReplace, VeltaNoTerminal)
        If Terminal Is Nothing Then Return
        Dim CITerminal As VeltaNoTerminal = TryCast(CatalogueItem, VeltaNoTerminal)
        If CITerminal Is Nothing Then Return
        For i As Integer = 0 To Terminal.Junctions.Count - 1
            Dim Junction As VeltaNoTerminalJunction = TryCast(Terminal.Junctions.List(i), VeltaNoTerminalJunction)
            If Not (Junction Is Nothing) Then
                ' A junction whose two connected sides are both blank carries no connectivity, so
                ' it is not mapped.
                If Junction.LinkedWorkBlocks.Count = 0 AndAlso (Not Junction.ConnectedSideA.Trim = "" OrElse Not Junction.ConnectedSideB.Trim = "") Then 'Tjcs should not have Work blocks, but this saf test is needed to proceed in complex structures
                    ' Dictionary.Add throws on a duplicate key, so a junction that is already
                    ' mapped keeps its first target.
                    If Not MappedObjects.ContainsKey(Junction) Then
                        ' Guards the positional lookup when the catalogue terminal has fewer
                        ' junctions than the structure terminal.
                        If i <= CITerminal.Junctions.Count - 1 Then
                            Dim CIJunction As VeltaNoTerminalJunction = TryCast(CITerminal.Junctions.List(i), VeltaNoTerminalJunction)
                            If (Not CIJunction Is Nothing) Then
                                MappedObjects.Add(Junction, CIJunction)
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the first layout whose instance is stretchable updates the laid-out width, because of
    ''' the Exit For below. Any exception here is caught and discarded, so callers never see a
    ''' failure.
    ''' </summary>
    Private Sub SetLengthIfNeeded()
        Try
            For Each Layout As VeltaNoLayoutBlock In Me.ChildrenLayouts.List
                Dim StretchableInstance As VeltaNoStretchableLayoutInstance = TryCast(Layout.LayoutInstance, VeltaNoStretchableLayoutInstance)
                If Not StretchableInstance Is Nothing Then
                    StretchableInstance.UpdateLayedOutWorkObjectWidth()
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' For each mapped pair, copies every Context-priority property value from the structure object
    ''' into the same-named property of the catalogue item. The work ID property is never copied
    ''' this way. For catalogue items that are connection port groups, the structure object's ID
    ''' value and its WorkIDFrozen flag are returned instead, keyed by catalogue item, for the
    ''' caller to apply.
    ''' </summary>
    Public Overridable Function TransfertContextPropertyValuesToSelectedCatalogueItem(ByVal MappedObjects As Dictionary(Of ElviNo.VeltaNoWorkObject, ElviNo.VeltaNoWorkObject)) As _
      Dictionary(Of VeltaNoWorkObject, KeyValuePair(Of String, Boolean))
        Dim CatalogueIDListToSet As New Dictionary(Of VeltaNoWorkObject, KeyValuePair(Of String, Boolean))

        For Each MappedPAir As KeyValuePair(Of VeltaNoWorkObject, VeltaNoWorkObject) In MappedObjects
            Dim StructureObject As VeltaNoWorkObject = MappedPAir.Key
            Dim CatalogueItem As VeltaNoWorkObject = MappedPAir.Value
            For Each Prop As IVeltaNoValueHolder In StructureObject.Class.AllPropertyDefinitions.List
                If Prop.Priority = VeltaNoPropertyDefinition.Priorities.Context Then
                    ' The property is looked up by name on the catalogue item's class, and it is
                    ' skipped when that class has no such property.
                    Dim CorrespondingProp As IVeltaNoValueHolder = CatalogueItem.Class.Item(Prop.Name, True)
                    If Not CorrespondingProp Is Nothing Then
                        ' This separates the work ID property, which goes to the Else branch, from
                        ' every other Context property.
                        If StructureObject.WorkIDProperty IsNot Prop Then
                            'N'e pas passer en static , car self referent sur object parent...
                            ' catalogueItem construit dans le familyObject , et les mecanismes de mapping ont l'air d'avoir même pb que ces working objects , ça veux donc dire que meme pb reolutions avec familyObject.
                            CorrespondingProp.SetValue(CatalogueItem, Prop.GetValue(StructureObject, False), True)
                        Else
                            Dim CIAccessory As VeltaNoConnectionPortGroup = TryCast(CatalogueItem, ElviNo.VeltaNoConnectionPortGroup)
                            ' When several structure objects map to the same catalogue item, only
                            ' the first one's ID and frozen flag are kept.
                            If Not CIAccessory Is Nothing AndAlso Not CatalogueIDListToSet.ContainsKey(CatalogueItem) Then 'Tester direct ConnectionPortGroup et non accessory , pour eviter bouclage de property values
                                Dim CatalogueIDListToSEtKVP As New KeyValuePair(Of String, Boolean)(StructureObject.WorkIDProperty.GetValue(StructureObject, True), StructureObject.WorkIDFrozen)
                                CatalogueIDListToSet.Add(CatalogueItem, CatalogueIDListToSEtKVP)
                            End If
                        End If
                    End If
                End If
            Next Prop
        Next MappedPAir

        Return CatalogueIDListToSet
    End Function

    ''' <summary>
    ''' Only direct children of ContextPart that have no mapping are examined. Each of their links
    ''' that leaves ContextPart's whole subtree is added to Externalinks the first time it is seen.
    ''' When a link is already listed, including one the caller passed in, the child is copied to
    ''' the clipboard and remembered as disconnected. The clipboard is then pasted onto Me, and each
    ''' pasted object is mapped to its source.
    ''' </summary>
    Public Sub MergeStructureWithContextPart(ByVal ContextPart As ElviNo.VeltaNoWorkObject, ByRef AlreadyMappedObjects As Dictionary(Of ElviNo.VeltaNoWorkObject, ElviNo.VeltaNoWorkObject), ByVal Externalinks As List(Of VeltaNoRelationalLink))
        ' Empties the clipboard so that the paste below only gets the copies made in this method.
        Session.ClipBoard.Clear()
        Dim DisconnectedObjects As New List(Of VeltaNoWorkObject)

        'Prior to send objects in clipboard for paste operation on Root Work, all objects having links/port connection outside of scope of the item are disconnected from their links/TJCs
        'below, it applies to sub object of ContextPart which have not been selected in the catalogue (Did not get any mapped object for them).
        For Each WorkObject As VeltaNoWorkObject In ContextPart.ChildrenWorkObjects.List
            If Not AlreadyMappedObjects.ContainsKey(WorkObject) Then
                ' The links are computed against ContextPart's full descendant set, built by
                ' GetSubWorkObjectCollection.
                For Each Link As VeltaNoRelationalLink In WorkObject.ListExternalLinks(ContextPart.GetSubWorkObjectCollection)
                    If Not Externalinks.Contains(Link) Then
                        Externalinks.Add(Link)
                    Else
                        WorkObject.Copy(False, True)
                        DisconnectedObjects.Add(WorkObject)
                    End If
                Next Link
            End If
        Next WorkObject

        ' When the paste yields Nothing, the method returns before the final clipboard clear and
        ' adds no mappings.
        Dim pastedObjects As List(Of VeltaNoObject) = Me.Paste(True)
        If pastedObjects Is Nothing Then Return
        'Adding already connected object to dictionnary to memorize after paste which is the object equivalent in catalogue (In the copy) to the source structure object
        For i As Integer = 0 To pastedObjects.Count - 1
            ' Pasted objects are paired with disconnected objects by index, so the i-th paste
            ' result is taken as the copy of the i-th copied object. Paste results beyond the
            ' disconnected count are ignored.
            If DisconnectedObjects.Count > i Then
                Dim structureWorkObject As VeltaNoWorkObject = DisconnectedObjects(i)
                Dim CopiedCatalogueWorkObject As VeltaNoWorkObject = TryCast(pastedObjects(i), VeltaNoWorkObject)
                If Not CopiedCatalogueWorkObject Is Nothing Then
                    ' An existing mapping for the structure object takes precedence over the
                    ' pasted copy.
                    If Not AlreadyMappedObjects.ContainsKey(structureWorkObject) Then
                        AlreadyMappedObjects.Add(structureWorkObject, CopiedCatalogueWorkObject)
                    End If
                End If
            End If
        Next i
        ' Clears the clipboard so the copies do not stay available for a later paste.
        Session.ClipBoard.Clear()
    End Sub

    ''' <summary>
    ''' Pulls every Catalogue-priority value of the catalogue item into Me's property of the same
    ''' name. Properties that Me's class lacks are skipped.
    ''' </summary>
    Private Sub SimpleTransfertPropertyValuesFromCatalogueItem(ByVal CatalogueItem As ElviNo.VeltaNoWorkObject)
        ' This shared flag stays raised for the whole transfer, and the Finally block lowers it
        ' even if a SetValue throws.
        VeltaNoProperty.CataloguePropertyTransfertInProcess = True
        Try
            For Each propDefinition As IVeltaNoValueHolder In CatalogueItem.Class.AllPropertyDefinitions.List
                If propDefinition.Priority = VeltaNoPropertyDefinition.Priorities.Catalogue Then
                    Dim Prop As IVeltaNoValueHolder = Me.Class(propDefinition.Name, True)
                    If Not Prop Is Nothing Then Prop.SetValue(Me, propDefinition.GetValue(CatalogueItem, False), True)
                End If
            Next
        Finally
            VeltaNoProperty.CataloguePropertyTransfertInProcess = False
        End Try
    End Sub
    ''' <summary>
    ''' Redirects a mapping onto cloned catalogue objects. Example: the pair {A→C1}, with a cloning
    ''' dictionary that holds C1→C1', gives {A→C1'}. Pairs whose catalogue object was not cloned are
    ''' left out of the result, and the input dictionary is not changed.
    ''' </summary>
    Private Function GetSecondLevelMappedObjects(ByVal MappedCatalogueSubObjects As Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject), ByVal ClonedObjectsCollection As VeltaNoCloningDictionary) As Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject)
        Dim ClonedCatalogueItemMappedObjects As New Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject)
        For Each KVP As KeyValuePair(Of VeltaNoWorkObject, VeltaNoWorkObject) In MappedCatalogueSubObjects
            Dim SourceSubObject As VeltaNoWorkObject = KVP.Key
            Dim SourceSubObjectCatalogueItem As VeltaNoWorkObject = KVP.Value
            If ClonedObjectsCollection.ContainsKeyAsObject(SourceSubObjectCatalogueItem) Then
                ClonedCatalogueItemMappedObjects.Add(SourceSubObject, DirectCast(ClonedObjectsCollection.ItemByObject(SourceSubObjectCatalogueItem), VeltaNoWorkObject))
            End If
        Next KVP
        Return ClonedCatalogueItemMappedObjects
    End Function

    ''' <summary>
    ''' Returns the same dictionary it was given, with at most one new entry for Me, and returns it
    ''' unchanged if Me is already mapped. The candidates are kept only if their class is exactly
    ''' Me's class. Accessories fall back to the first object of the original collection when no
    ''' candidate survives. Every mapping operation then narrows the set, and the first survivor not
    ''' already used as a target is chosen.
    ''' </summary>
    Public Overridable Function MapObjectWithCatalogueItem(ByVal CatalogueItemObjectStructureCollection As VeltaNoDictionary, ByVal MappedObjects As Dictionary(Of ElviNo.VeltaNoWorkObject, ElviNo.VeltaNoWorkObject)) As Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject)
        If MappedObjects.ContainsKey(Me) Then Return MappedObjects
        Dim PotentialObjectsToMapTo As New VeltaNoDictionary(CatalogueItemObjectStructureCollection)
        Dim AccessoryAbstractPart As VeltaNoWorkObject = Nothing
        If CatalogueItemObjectStructureCollection.Count > 0 Then
            If Me.Class.IsSubClassOf("Accessory") Then
                ' The fallback is taken from the unfiltered collection before the class filter
                ' runs, so it may be of another class.
                AccessoryAbstractPart = TryCast(CatalogueItemObjectStructureCollection.List(0), VeltaNoWorkObject)
            End If
        End If
        ' Iterates backwards so that removing an item does not shift the indexes still to be
        ' visited.
        For i As Integer = PotentialObjectsToMapTo.Count - 1 To 0 Step -1
            Dim CatalogueItemObject As VeltaNoWorkObject = TryCast(PotentialObjectsToMapTo.List(i), VeltaNoWorkObject)
            If CatalogueItemObject.Class IsNot Me.Class Then PotentialObjectsToMapTo.Remove(CatalogueItemObject)
        Next i
        If Me.Class.IsSubClassOf("Accessory") Then
            ' The fallback is only added when the class filter removed every candidate, and it
            ' still has to pass the mapping-operation filters below.
            If PotentialObjectsToMapTo.Count = 0 AndAlso Not AccessoryAbstractPart Is Nothing Then
                PotentialObjectsToMapTo.Add(AccessoryAbstractPart)
            End If
        End If
        ' Each value of MappingOperations runs one filter pass, in declaration order, and each
        ' pass works on the previous pass's survivors. An operation with no Case in
        ' FilterObjectsToMap, such as None, removes nothing.
        Dim SinkingOperations() As Integer = [Enum].GetValues(GetType(VeltaNoPropertyDefinition.MappingOperations))
        For Each Op As VeltaNoPropertyDefinition.MappingOperations In SinkingOperations
            PotentialObjectsToMapTo = FilterObjectsToMap(Me, PotentialObjectsToMapTo, Op, MappedObjects)
        Next Op
        If PotentialObjectsToMapTo.Count > 0 Then 'needed for auto mapping
            For Each newTarget As VeltaNoWorkObject In PotentialObjectsToMapTo.List
                ' Skips catalogue objects already mapped to some other object, so this method
                ' never gives two objects the same target.
                If Not MappedObjects.ContainsValue(newTarget) Then
                    MappedObjects.Add(Me, newTarget)
                    Exit For
                End If
            Next newTarget
        End If
        Return MappedObjects
    End Function

    ''' <summary>
    ''' Collects every property definition of Me's class whose MappingOperation is anything other
    ''' than None. These are the properties FilterObjectsToMap compares.
    ''' </summary>
    Public Function GetMappingProperties() As List(Of IVeltaNoValueHolder)
        Dim Props As New List(Of IVeltaNoValueHolder)
        For Each PropDef As IVeltaNoValueHolder In Me.Class.AllPropertyDefinitions.List
            If Not PropDef.MappingOperation = VeltaNoPropertyDefinition.MappingOperations.None Then
                Props.Add(PropDef)
            End If
        Next PropDef
        Return Props
    End Function

    ''' <summary>
    ''' Remove work objects from the potential objects which don't respect the defined mapping properties
    ''' </summary>
    ''' <param name="SourceObject"></param>
    ''' <param name="PotentialObjectsToMapTo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function FilterObjectsToMap(ByVal SourceObject As ElviNo.VeltaNoWorkObject,
                                                      ByVal PotentialObjectsToMapTo As ElviNo.VeltaNoDictionary,
                                                      ByVal SinkingOperation As ElviNo.VeltaNoPropertyDefinition.MappingOperations,
                                                      ByVal MappedObjects As Dictionary(Of ElviNo.VeltaNoWorkObject, ElviNo.VeltaNoWorkObject)) As ElviNo.VeltaNoDictionary
        ' Every pass applies the pass's own SinkingOperation to every mapping property in this
        ' list, whatever operation that property declares. Candidates are removed from the passed
        ' collection in place, and that same collection is returned.
        Dim Props As List(Of IVeltaNoValueHolder) = SourceObject.GetMappingProperties
        ' Walks backwards because candidates are removed from the list while it is walked.
        For idx As Integer = PotentialObjectsToMapTo.Count - 1 To 0 Step -1
            Dim CatalogueItem As VeltaNoWorkObject = PotentialObjectsToMapTo.List(idx)
            For Each ValueHolder As IVeltaNoValueHolder In Props
                Select Case SinkingOperation
                    Case VeltaNoPropertyDefinition.MappingOperations.Equal
                        ' The comparison ignores case and leading or trailing spaces, so "ab " and
                        ' "AB" count as equal.
                        If Not ValueHolder.GetValue(SourceObject, True).ToUpper.Trim = CatalogueItem.Class(ValueHolder.Name, True).GetValue(CatalogueItem, True).ToUpper.Trim Then
                            PotentialObjectsToMapTo.Remove(CatalogueItem)
                        End If
                    Case VeltaNoPropertyDefinition.MappingOperations.LowerThanOrEqual
                        ' Only numerical properties are compared, so non-numerical ones never
                        ' remove a candidate here. Candidates whose value is at most the object's
                        ' value are kept: with an object value of 10, a catalogue value of 12 is
                        ' removed and 8 stays. CDec throws on text that is not a number.
                        If ValueHolder.IsValueTypeNumerical Then
                            Dim ObjectValue As Decimal = CDec(ValueHolder.GetValue(SourceObject, True))
                            Dim CatalogueItemValue As Decimal = CDec(CatalogueItem.Class(ValueHolder.Name, True).GetValue(CatalogueItem, True))
                            If CatalogueItemValue > ObjectValue Then
                                PotentialObjectsToMapTo.Remove(CatalogueItem)
                            End If
                        End If
                    ' This is the mirror of the case above: with an object value of 10, a
                    ' catalogue value of 8 is removed and 12 stays.
                    Case VeltaNoPropertyDefinition.MappingOperations.GreatherThanOrEqual
                        If ValueHolder.IsValueTypeNumerical Then
                            Dim ObjectValue As Decimal = CDec(ValueHolder.GetValue(SourceObject, True))
                            Dim CatalogueItemValue As Decimal = CDec(CatalogueItem.Class(ValueHolder.Name, True).GetValue(CatalogueItem, True))
                            If CatalogueItemValue < ObjectValue Then
                                PotentialObjectsToMapTo.Remove(CatalogueItem)
                            End If
                        End If

                End Select
            Next ValueHolder
        Next idx
        Return PotentialObjectsToMapTo
    End Function

    ''' <summary>
    ''' Builds a depth-first, pre-order list of Me and all its descendants by passing one shared
    ''' dictionary down the recursion. Example: A with children B (which has child C) and D gives A,
    ''' B, C, D.
    ''' </summary>
    Public Function GetSubWorkObjectCollection(Optional ByVal CurrentListedObjects As ElviNo.VeltaNoDictionary = Nothing) As ElviNo.VeltaNoDictionary
        If CurrentListedObjects Is Nothing Then CurrentListedObjects = New VeltaNoDictionary
        CurrentListedObjects.Add(Me)
        For Each ChildWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            CurrentListedObjects = ChildWorkObject.GetSubWorkObjectCollection(CurrentListedObjects)
        Next ChildWorkObject
        Return CurrentListedObjects
    End Function



    ''' <summary>
    ''' Gives the catalogue item Me's common ID and makes the two objects cloned siblings of each
    ''' other. It then does the same for every mapped pair, with each catalogue object taking its
    ''' source's common ID.
    ''' </summary>
    Public Sub MakeClonedSibblingsWithCatalogueItem(ByVal CatalogueItem As ElviNo.VeltaNoWorkObject, ByVal MappedObjects As Dictionary(Of ElviNo.VeltaNoWorkObject, ElviNo.VeltaNoWorkObject))
        CatalogueItem._CommonID = _CommonID
        CatalogueItem.ClonedSiblings.Add(Me)
        Me.ClonedSiblings.Add(CatalogueItem)
        For Each Link As KeyValuePair(Of ElviNo.VeltaNoWorkObject, ElviNo.VeltaNoWorkObject) In MappedObjects
            Dim Source As VeltaNoWorkObject = Link.Key
            Dim CataloguItem As VeltaNoWorkObject = Link.Value
            CataloguItem._CommonID = Source._CommonID
            CataloguItem.ClonedSiblings.Add(Source)
            Source.ClonedSiblings.Add(CataloguItem)
        Next Link
    End Sub

    ''' <summary>
    ''' Returns the first Link-type property, in definition order, whose value is not blank, or
    ''' Nothing when there is none.
    ''' </summary>
    Private Function GetFilledLinkTypeProperty() As IVeltaNoValueHolder
        For Each Prop As IVeltaNoValueHolder In Me.Class.AllPropertyDefinitions.List
            If Prop.ValueType = VeltaNoSetting.Types.Link Then
                If Not Prop.GetValue(Me, True).Trim = "" Then
                    Return Prop
                End If
            End If
        Next Prop
        Return Nothing
    End Function

    Private Function HasFilledLinkTypeProperty() As Boolean
        If Not GetFilledLinkTypeProperty() Is Nothing Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Pasting onto the session is always allowed. On a work object, an assembly whose class is a
    ''' subclass of Me's class allows the paste; otherwise the target class's AllowAsChild decides
    ''' if it gives Allow or Disallow. Any other status falls through to the catalogue check and
    ''' then to the base class.
    ''' </summary>
    Public Overrides Function CanPasteOn(ObjectToPasteOn As ElviNo.VeltaNoObject) As AllowAsChildStatuses
        If ObjectToPasteOn Is Session Then
            Return AllowAsChildStatuses.Allow
        Else
            Dim BoardOrPackageOrSystem As VeltaNoWorkObject = TryCast(ObjectToPasteOn, VeltaNoWorkObject)
            If Not BoardOrPackageOrSystem Is Nothing Then
                If BoardOrPackageOrSystem.IsAssembly AndAlso BoardOrPackageOrSystem.Class.IsSubClassOf(Me.Class.Name) Then 'Allow paste object of an assembly class on a object with the same assembly class
                    Return AllowAsChildStatuses.Allow
                Else
                    ' Statuses other than Allow and Disallow leave this Select without returning,
                    ' so the checks after it still run.
                    Select Case BoardOrPackageOrSystem.Class.AllowAsChild(Me.Class)
                        Case AllowAsChildStatuses.Allow
                            Return AllowAsChildStatuses.Allow
                        Case AllowAsChildStatuses.Disallow
                            Return AllowAsChildStatuses.Disallow
                    End Select
                End If
            End If
            Dim Catalogue As VeltaNoClassCatalogue = TryCast(ObjectToPasteOn, VeltaNoClassCatalogue)
            If Not Catalogue Is Nothing Then
                'Paste on catalogue item contained in a catalogue
                'Only Work objects can be paste on catalogues items
                Return AllowAsChildStatuses.Allow
            End If
            Return MyBase.CanPasteOn(ObjectToPasteOn)
        End If
    End Function

    ''' <summary>
    ''' Clears the work ID unless the same property also serves as the catalogue ID, in which case
    ''' clearing it would wipe the catalogue ID.
    ''' </summary>
    Public Overridable Sub ResetPropertyValues(ByVal ForSaveAs As Boolean)
        If (Not WorkIDProperty Is Nothing AndAlso Not CatalogueIDProperty Is WorkIDProperty) Then WorkIDProperty.SetValue(Me, "", True)
    End Sub

    ''' <summary>
    ''' A True result means the caller may go on. A forced save returns the save's result without
    ''' asking. Yes saves the UI state and then the object, No gives True without saving, and Cancel
    ''' gives False. An unchanged object gives True.
    ''' </summary>
    Public Overrides Function CheckForSave(Optional ByVal ForceSave As Boolean = False) As Boolean
        If ForceSave Then
            Return Save(True, True)
        Else
            If ObjectHasChanged Then
                Select Case Session.ShowMessage("Save changes for " & Me.DisplayedLabel(False) & "?", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                    Case DialogResult.Yes
                        Session.SaveUIStateOnClosing(Me)
                        Return Save(True, True)
                    Case DialogResult.No
                        Return True
                    Case Else
                        Return False
                End Select
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Revision-locked non-root objects are never deleted. A root object whose parent is the
    ''' session is saved or confirmed, session caches and parent links are cleared, and its
    ''' environment package is deleted. A root object in a class catalogue is only hidden. Non-root
    ''' objects lose their cached ID and linked work blocks, and then go through the base deletion.
    ''' </summary>
    Public Overloads Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        If Not IsRootObject Then
            Dim revisionLockStatus As RevisionLockStatuses = IsObjectRevisionLocked(RootObject.ConfigurationTools())
            If revisionLockStatus = VeltaNoBaseObject.RevisionLockStatuses.Locked Then
                Session.ShowMessage(RootObject.DisplayedLabel(False) & " is revision locked.  Can't delete object.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        End If


        ' Objects under a system need the viewer status check to return less than 0 before they
        ' can be edited. A root system that fails the check is only removed from the data
        ' structure scope.
        If TypeOf RootWorkObject Is ElviNo.VeltaNoSystem Then
            If Not IsRootObject Then
                If Session.GetViewerStatusForFunctionCall("EditObject:System") > -1 Then Exit Sub
            Else
                If Session.GetViewerStatusForFunctionCall("EditObject:System", False) > -1 Then
                    RemoveFromDataStructureScope()
                    Exit Sub
                End If
            End If
        End If


        Select Case IsRootObject
            Case True
                ' Inside Case True, IsRootObject is True, so this Select compares True with
                ' (Parent Is Session) and takes Case True only when the session is the parent.
                Select Case IsRootObject = (Parent Is Session)
                    Case True
                        ' When no confirmation is wanted, ForceSave is True, so the object is
                        ' saved without a prompt. A cancelled prompt stops the whole deletion.
                        If Me.CheckForSave(Not ConfirmationMessage) Then
                            Dim xBoard As VeltaNoPackage = TryCast(Me.Environment(True), VeltaNoPackage)
                            Dim ParentObject As VeltaNoObject = Me.Parent
                            Session.ResetCashedValues(False, Nothing)
                            If QueryIntermediaryObjects IsNot Nothing Then QueryIntermediaryObjects.Clear()
                            NumberedItem = Nothing
                            VeltaNoGlobalStuff.Session.LastCreatedObject = Nothing
                            VeltaNoGlobalStuff.Session.GraphicalElementsBeingMoved.Clear()
                            If VeltaNoGlobalStuff.Session.DraggedGridItem IsNot Nothing Then VeltaNoGlobalStuff.Session.DraggedGridItem = Nothing
                            VeltaNoGlobalStuff.Session.AssociationBlockBeingInserted = Nothing
                            VeltaNoGlobalStuff.Session.TopGraphicalObjectsToUpdate.Clear()
                            VeltaNoGlobalStuff.Session.ObjectsToPrint.Clear()
                            VeltaNoGlobalStuff.Session.ClassesToUpdateInUI.Clear()
                            VeltaNoGlobalStuff.Session.ListViewBeingInserted = Nothing
                            VeltaNoGlobalStuff.Session.InstantViewBeingInserted = Nothing
                            VeltaNoGlobalStuff.Session.SelectedListBlockColumnResizeHandle = Nothing
                            ' Detaches the parent links first, so the parent no longer refers to
                            ' the deleted object before its validation status is reset.
                            For Each parentLink As VeltaNoCompositionLink In GetParentLink(ParentObject).List
                                parentLink.RemoveFromDataStructureScope()
                            Next parentLink
                            ParentObject.ResetValidationStatus(Nothing, Nothing)

                            If Not xBoard Is Nothing Then
                                xBoard.Delete(False)
                                For Each parentLink As VeltaNoCompositionLink In xBoard.GetParentLink(ParentObject).List
                                    parentLink.RemoveFromDataStructureScope()
                                Next parentLink
                            End If
                            Session.ResetUndoStacks()
                            RaiseEvent_ObjectDeleted(Me)
                        End If
                    Case False
                        ' This is True only for a root object held by a class catalogue; any other
                        ' root object that does not have the session as its parent is left
                        ' untouched.
                        Select Case IsRootObject = (ParentClassCatalogue IsNot Nothing)
                            Case True
                                Try
                                    Dim DisplayedInCatalogueProperty As VeltaNoPropertyDefinition = Me.Class.Item("Displayed in catalogue", True)
                                    ' Removal from a catalogue is done by setting "Displayed in
                                    ' catalogue" to false rather than deleting the object.
                                    If Not DisplayedInCatalogueProperty Is Nothing Then DisplayedInCatalogueProperty.SetValue(Me, cstVeltaNoFALSE, True)
                                Catch ex As Exception
                                    Session.ShowMessage("An error occured trying to delete object from catalogue.<br><br>" & "Error detail:" & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                End Try
                                Session.ResetUndoStacks()
                                Me.RaiseEvent_ObjectDeleted(Me.Parent)
                        End Select
                End Select
            Case False
                Me.RemoveIDValueFromCashedIDs()
                ' During a cut, linked work blocks are kept so they survive the following paste.
                If Session.ClipBoard.DeleteFromCut = False Then DeleteLinkedWorkBlocks(RaiseRefresh)
                ' The base call always receives True for confirmation and False for the cut flag,
                ' whatever this method was given.
                MyBase.DeleteObject(RaiseRefresh, True, OverrideSystemObject, False)
        End Select
    End Sub

    ''' <summary>
    ''' Covers Me and every work object under it. It deletes their top-level linked work blocks,
    ''' then the layout instances of Me's own layouts, and then, unless a replace is in progress,
    ''' the connection point blocks linked to any of Me's sub ports.
    ''' </summary>
    Public Overridable Sub DeleteLinkedWorkBlocks(Optional ByVal RaiseRefresh As Boolean = True)
        Dim ObjectsToTest As New VeltaNoDictionary
        ObjectsToTest.Add(Me)
        ObjectsToTest = AllWorkObjects(ObjectsToTest)
        For Each obj As VeltaNoWorkObject In ObjectsToTest.List
            For Each WorkBlockObject As VeltaNoWorkBlock In obj.LinkedWorkBlocks.List
                ' Only blocks with no parent work block are deleted here.
                If WorkBlockObject.ParentWorkBlock Is Nothing Then WorkBlockObject.DeleteFromRepresentedWorkObject(RaiseRefresh)
            Next WorkBlockObject
        Next obj

        For Each layoutBlock As VeltaNoLayoutBlock In ChildrenLayouts.List
            If Not layoutBlock.LayoutInstance Is Nothing Then
                layoutBlock.LayoutInstance.DeleteObject(RaiseRefresh, False)
            End If
        Next layoutBlock

        ' While a delete-for-replace is in progress, the connection point blocks are kept.
        If Not VeltaNoWorkBlock.DeleteForReplace Then
            For Each port As VeltaNoConnectionPort In AllSubPorts.List
                If Not port.LinkedConnectionPoint Is Nothing Then
                    Dim connectionPointBlock As VeltaNoConnectionPointBlock = TryCast(port.LinkedConnectionPoint.Parent, VeltaNoConnectionPointBlock)
                    If Not connectionPointBlock Is Nothing Then
                        connectionPointBlock.DeleteObject(True, False)
                    End If
                End If
            Next port
        End If

    End Sub

    ''' <summary>
    ''' Returns the object whose ID cache enforces uniqueness: the root work object for Global
    ''' scope, the parent work object for Local scope, and Nothing for any other scope or when the
    ''' class has no numbering format.
    ''' </summary>
    Public Function GetUniquenessReferenceObject() As ElviNo.VeltaNoWorkObject
        Dim UniquenessObject As VeltaNoWorkObject = Nothing
        If Not Me.Class.GetNumberingFormat(Nothing) Is Nothing Then
            Select Case Me.Class.GetNumberingFormat(Nothing).UniquenessScope
                Case VeltaNoNumberingFormat.UniquenessScopes.Global
                    UniquenessObject = RootWorkObject

                Case VeltaNoNumberingFormat.UniquenessScopes.Local
                    UniquenessObject = ParentWorkObject

                Case Else
                    UniquenessObject = Nothing
            End Select
        End If
        Return UniquenessObject
    End Function

    ''' <summary>
    ''' Removes Me's ID from its uniqueness object's ID cache. It exits early when there is no ID
    ''' property, the ID is blank, there is no uniqueness object, or the cache is Nothing.
    ''' </summary>
    Private Sub RemoveIDValueFromCashedIDs()
        Dim IDProp As IVeltaNoValueHolder = WorkIDProperty
        If IDProp Is Nothing Then Exit Sub
        If IDProp.GetValue(Me, True).trim = "" Then Exit Sub
        Dim UniquenessObject As VeltaNoWorkObject = GetUniquenessReferenceObject()
        If UniquenessObject Is Nothing Then Exit Sub
        Dim CashedIDs As Dictionary(Of String, VeltaNoWorkObject) = Nothing
        Select Case Me.Class.GetNumberingFormat(Nothing).UniquenessScope
            Case VeltaNoNumberingFormat.UniquenessScopes.Global
                CashedIDs = UniquenessObject.CashedGlobalSubObjectsIDValues(Me)
            Case VeltaNoNumberingFormat.UniquenessScopes.Local
                CashedIDs = UniquenessObject.CashedLocalSubObjectsIDValues(Me)
        End Select
        If CashedIDs Is Nothing Then Exit Sub
        Dim PIctureID As String = IDProp.GetValue(Me, True)
        ' The entry is removed only if it points to Me, so another object registered under the
        ' same ID keeps its entry.
        If CashedIDs.ContainsKey(PIctureID) AndAlso CashedIDs(PIctureID) Is Me Then
            CashedIDs.Remove(IDProp.GetValue(Me, True))
        End If
    End Sub

    ''' <summary>
    ''' Loads an object structure through VeltaNoIO and returns Nothing when loading yields nothing
    ''' or something that is not a work object.
    ''' </summary>
    Public Overloads Shared Function LoadWorkObject(ByVal VeltaNoIOType As VeltaNoIO.VeltaNoIOTypes, ByVal ParentObject As VeltaNoObject, Optional ByVal FilePath As String = "", Optional ByVal ShowDialog As Boolean = False, Optional ByVal DefaultFolder As String = "") As ElviNo.VeltaNoWorkObject
        Dim newStructureObject As VeltaNoWorkObject = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIOType, ParentObject, FilePath, ShowDialog, DefaultFolder), VeltaNoWorkObject)
        If newStructureObject Is Nothing Then Return Nothing
        Return newStructureObject
    End Function

End Class
