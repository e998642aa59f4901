' Models a system, a work object that can be the root of a hierarchy and that always reports
' itself as a virtual part and as its own system owner. A stored class property decides whether
' parts lists and BOMs show the system as one entry or expand its sub-parts; AllWorkObjects,
' GetPartsList and the two ShouldPartsBeListed overrides all read it. Deleting a system first
' clears objects grouped with it, then resets caches on the root captured beforehand. A root
' system gets a ribbon command that moves its children, contexts, configuration tools and linked
' work blocks onto a newly created Project and then removes the system from the session.
Imports RalraRia
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Linq.Enumerable
Imports WW.Cad.Drawing
Imports WW.Cad.Drawing.GL
Imports WW.Cad.IO
Imports WW.Cad.Geom
Imports WW.Math
Imports WW.Math.Geometry

Public Class VeltaNoSystem : Inherits VeltaNoWorkObject

#Region "Constructors"
    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Sub New(ByVal Parent As VeltaNoObject, _
            Optional ByVal ClassName As String = "System", _
            Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, _
            Optional ByVal IsSystem As Boolean = False, _
            Optional ByVal [ReadOnly] As Boolean = False, _
            Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly])
        ' A viewer status above -1 for creating a system marks the object as failed, and the
        ' ObjectChildAdded event is then not raised on the parent.
        If Session.GetViewerStatusForFunctionCall("CreateObject:System") > -1 Then _CreationError = True
        If CreationError Then Exit Sub
        ' Derived classes pass FromDerivedClass True so that this constructor does not raise the
        ' event for them.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Always True, and assignments are ignored. GetWorkObjects on another system therefore never
    ''' adds a system reached through an ImplementedBy link.
    ''' </summary>
    Overrides Property VirtualPart As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Overrides ReadOnly Property SystemOwner As VeltaNoSystem
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Only a system that is the root of its hierarchy may be saved. A system nested under another
    ''' root returns False before the base rule is checked.
    ''' </summary>
    Public Overrides ReadOnly Property AllowSave As Boolean
        Get
            If Not RootObject Is Me Then Return False
            Return MyBase.AllowSave
        End Get
    End Property

    ''' <summary>
    ''' Cached boolean, valid only while the cached property definition below is not Nothing.
    ''' </summary>
    Private _CashedShowSystemInPartsListInsteadOfSubParts As Boolean
    ''' <summary>
    ''' Doubles as the cache-valid flag: clearing it makes the next read fetch the definition and
    ''' re-parse the stored text.
    ''' </summary>
    Private _CashedShowSystemInPartsListInsteadOfSubPartsPropertyDefinition As VeltaNoPropertyDefinition
    Public Property ShowSystemInPartsListInsteadOfSubParts As Boolean
        Get
            If _CashedShowSystemInPartsListInsteadOfSubPartsPropertyDefinition Is Nothing Then
                _CashedShowSystemInPartsListInsteadOfSubPartsPropertyDefinition = [Class].Item("Show system in parts-list instead of sub-parts")
                If _CashedShowSystemInPartsListInsteadOfSubPartsPropertyDefinition Is Nothing Then Return False
                Dim ShowSystemText As String = _CashedShowSystemInPartsListInsteadOfSubPartsPropertyDefinition.GetValue(Me)
                If ShowSystemText = cstVeltaNoTRUE Then
                    _CashedShowSystemInPartsListInsteadOfSubParts = True
                Else
                    _CashedShowSystemInPartsListInsteadOfSubParts = False
                End If
            End If
            Return _CashedShowSystemInPartsListInsteadOfSubParts
        End Get
        Set(value As Boolean)
            ' Compares with the current value first, so setting the same value writes nothing.
            If value = ShowSystemInPartsListInsteadOfSubParts Then Exit Property
            _CashedShowSystemInPartsListInsteadOfSubPartsPropertyDefinition = [Class].Item("Show system in parts-list instead of sub-parts")
            If _CashedShowSystemInPartsListInsteadOfSubPartsPropertyDefinition Is Nothing Then Exit Property
            Select Case value
                Case True
                    _CashedShowSystemInPartsListInsteadOfSubPartsPropertyDefinition.SetValue(Me, cstVeltaNoTRUE)
                Case Else
                    _CashedShowSystemInPartsListInsteadOfSubPartsPropertyDefinition.SetValue(Me, cstVeltaNoFALSE)
            End Select
            ' Clearing the definition forces the next read to re-parse the value just stored.
            _CashedShowSystemInPartsListInsteadOfSubPartsPropertyDefinition = Nothing
        End Set
    End Property

#Region " Public methods "

    ''' <summary>
    ''' Extends the base result with objects that link to this system through ImplementedBy, keeping
    ''' only work objects of the requested class that are not virtual parts.
    ''' </summary>
    Public Overrides Function GetWorkObjects(Optional ByVal ClassName As String = "RootClass") As List(Of VeltaNoObject)
        Dim ChildrenWorkObjects As List(Of VeltaNoObject) = MyBase.GetWorkObjects(ClassName)
        For Each SubObject As VeltaNoObject In LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "ImplementedBy").List
            Dim SubWorkObject As VeltaNoWorkObject = TryCast(SubObject, VeltaNoWorkObject)
            If SubWorkObject.Class.IsSubClassOf(ClassName) AndAlso Not SubWorkObject.VirtualPart Then ChildrenWorkObjects.Add(SubWorkObject)
        Next
        Return ChildrenWorkObjects
    End Function

    ''' <summary>
    ''' Before the base deletion, each object this system links to through GroupedIn is handled:
    ''' graphical objects are deleted without a confirmation prompt, and PLC IO objects only have
    ''' their IO info cleared.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        ' The root is read before the base deletion so that the cache reset afterwards targets the
        ' hierarchy this system belonged to.
        Dim System As VeltaNoObject = RootObject
        For Each ParentLink As VeltaNoObject In LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "GroupedIn").List
            Dim ParentLinkGraphicalElement As VeltaNoGraphicalObject = TryCast(ParentLink, VeltaNoGraphicalObject)
            Dim ParentLinkPLCIO As VeltaNoPLCIO = TryCast(ParentLink, VeltaNoPLCIO)
            Select Case True
                Case ParentLinkGraphicalElement IsNot Nothing
                    ParentLink.DeleteObject(True, False)
                Case ParentLinkPLCIO IsNot Nothing
                    ParentLinkPLCIO.ClearIOInfo()
            End Select
        Next
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
        System.ResetCashedValues(True)
    End Sub

    ''' <summary>
    ''' Collects this system and every work object under it, then deletes each top-level linked work
    ''' block (one with no ParentWorkBlock) whose system owner is not this system.
    ''' </summary>
    Public Overrides Sub DeleteLinkedWorkBlocks(Optional ByVal RaiseRefresh As Boolean = True)
        Dim AllWorkObjects As New VeltaNoDictionary
        AllWorkObjects.Add(Me, "")
        AllWorkObjects = Me.AllWorkObjects(AllWorkObjects)
        For Each WorkObject As VeltaNoWorkObject In AllWorkObjects.List
            For Each LinkedWorkBlock As VeltaNoWorkBlock In WorkObject.LinkedWorkBlocks.List
                If LinkedWorkBlock.ParentWorkBlock Is Nothing Then
                    If Not LinkedWorkBlock.SystemOwner Is Me Then LinkedWorkBlock.DeleteObject(RaiseRefresh, True)
                End If
            Next
        Next

        'Do the same for the layout block instance
        For Each ChildrenLayout As VeltaNoLayoutBlock In ChildrenLayouts.List
            If ChildrenLayout.LayoutInstance Is Nothing Then Continue For
            ChildrenLayout.LayoutInstance.DeleteObject(RaiseRefresh, False)
        Next
    End Sub

    ''' <summary>
    ''' Returns False without doing anything more when the base call declines. Otherwise it
    ''' propagates upward to the absolute parent without resetting its children, sharing
    ''' AlreadyResetObjects so that objects already visited are not reset again.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        If Not IsRootObject Then AbsoluteParent.ResetCashedValues(False, AlreadyResetObjects)
        _CashedShowSystemInPartsListInsteadOfSubPartsPropertyDefinition = Nothing
        Return True
    End Function

#Disable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code
#Disable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code
#Disable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code
    ''' <summary>
    ''' Collects work objects recursively into CurrentWorkObjects. Each child is asked to include
    ''' itself and to recurse with the same parts-list flag.
    ''' </summary>
    Public Overrides Function AllWorkObjects(Optional ByVal CurrentWorkObjects As VeltaNoDictionary = Nothing, _
                                             Optional ByVal IncludeItself As Boolean = False, _
                                             Optional ByVal ForBomsAndPartsList As Boolean = False) As VeltaNoDictionary
        If CurrentWorkObjects Is Nothing Then CurrentWorkObjects = New VeltaNoDictionary
        If IncludeItself Then CurrentWorkObjects.Add(Me)
        Dim IncludeChildrenWorkObjects As Boolean = True
        ' In parts-list mode a flagged system reached with a non-empty collection adds itself and
        ' stops descending, so it appears as one entry. The top-level call starts with an empty
        ' collection and still descends, because its children may themselves be flagged systems.
        If ForBomsAndPartsList AndAlso ShowSystemInPartsListInsteadOfSubParts Then
            If CurrentWorkObjects.Count > 0 Then
                'don't collect children work objects
                IncludeChildrenWorkObjects = False
                CurrentWorkObjects.Add(Me)
            Else
                'first system in hierarchy: but its children may also be systems so continue
            End If
        End If
        If IncludeChildrenWorkObjects Then
            For Each AssemblyOrPart As VeltaNoWorkObject In ChildrenWorkObjects.List
                CurrentWorkObjects = AssemblyOrPart.AllWorkObjects(CurrentWorkObjects, True, ForBomsAndPartsList)
            Next
        End If
        Return CurrentWorkObjects
    End Function
#Enable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code
#Enable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code
#Enable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code

    ''' <summary>
    ''' Both listing rules follow the stored flag, so a system without the flag is not listed itself
    ''' in BOMs or parts lists.
    ''' </summary>
    Public Overrides Function ShouldPartsBeListedInBOMs(Optional ByVal ForHarness As Boolean = False) As Boolean
        Return ShowSystemInPartsListInsteadOfSubParts
    End Function

    Public Overrides Function ShouldPartsBeListedInPartsLists() As Boolean
        Return ShowSystemInPartsListInsteadOfSubParts
    End Function


    ''' <summary>
    ''' When the changed definition is the one cached for the flag, the cache is dropped so that the
    ''' next read picks up the new value.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        If ReferencePropertyDefinition Is _CashedShowSystemInPartsListInsteadOfSubPartsPropertyDefinition Then
            _CashedShowSystemInPartsListInsteadOfSubPartsPropertyDefinition = Nothing
        End If
    End Sub

#End Region

#Region " Private methods "

    ''' <summary>
    ''' Gathers work objects in parts-list mode, skips those that should not be listed, and replaces
    ''' each listed assembly with its own parts list while adding other objects directly.
    ''' </summary>
    Public Overrides Function GetPartsList() As List(Of VeltaNoObject)
        Dim PartList As New List(Of VeltaNoObject)
        Dim AllWorkObjects As VeltaNoDictionary = Me.AllWorkObjects(ForBomsAndPartsList:=True)
        For Each WorkObject As VeltaNoWorkObject In AllWorkObjects.List
            If Not WorkObject.ShouldPartsBeListedInPartsLists Then Continue For
            If WorkObject.IsAssembly Then
                PartList.AddRange(WorkObject.GetPartsList)
            Else
                PartList.Add(WorkObject)
            End If
        Next
        Return PartList
    End Function

#End Region 'Private methods

#Region "Ribbon"

    Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        ' The Convert button is offered only on a root system, matching the root check in
        ' ConvertSystemToProject.
        If Me.IsRootObject Then
            Dim HomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
            Dim ConvertSystemToProjectSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Convert", "")
            ConvertSystemToProjectSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, cstConvertSystemToProject, VeltaNoRibbonItem.Sizes.Large, "Convert System to Project", Me, cstConvertSystemToProject, True, False, Nothing, False, "")
        End If
        Return UIMenuAndRibbonTemplate
    End Function

    Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall

            Case cstConvertSystemToProject
                ' The conversion runs and the call is closed only when the call could be
                ' initialised.
                If InitialiseUserFunctionCall(cstConvertSystemToProject) Then
                    ConvertSystemToProject()
                    CloseUserFunctionCall(cstConvertSystemToProject)
                End If

            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)

        End Select
    End Sub

#Disable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code
#Disable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code
    ''' <summary>
    ''' Runs only with an active UI and on a root system. Any exception ends the conversion
    ''' silently, with no message shown.
    ''' </summary>
    Private Sub ConvertSystemToProject()
        Try
            If Session.ActiveUI Is Nothing Then Exit Sub
            If Not IsRootObject Then Exit Sub
            Dim ProjectCatalogueID As String = CatalogueIDProperty.GetValue(Me)
            ' Linked work blocks are copied before the children move, so that they can be
            ' re-pointed to the new project at the end.
            Dim MemorisedLinkedWorkBlocks As New VeltaNoDictionary(LinkedWorkBlocks)
            Dim NewWorkObject As VeltaNoWorkObject = VeltaNoWorkObject.CreateNewWorkObject(Session, "Project")
            If NewWorkObject Is Nothing Then Exit Sub
            NewWorkObject.CatalogueIDProperty.SetValue(NewWorkObject, ProjectCatalogueID)
            NewWorkObject.RemoveConfigurationTools()
            Dim ConfigToolsSystem As VeltaNoConfigurationTools = ChildConfigurationTools
            ' Iterates over a copy because RemoveChildLink changes _Children during the loop. Each
            ' link is detached from the system, added to the project, and then re-parented.
            Dim CurrentSystemChildren As New VeltaNoDictionary(_Children)
            For Each ChildLink As VeltaNoCompositionLink In CurrentSystemChildren.List
                RemoveChildLink(ChildLink)
                NewWorkObject.AddToChildrenLinks(ChildLink)
                ChildLink.SetParent(NewWorkObject)
            Next
            'parent has been set to project structure for direct children but now need to set
            'all subordinates to project structure and not system
            For Each SubObject As VeltaNoBaseObject In NewWorkObject.GetSubObjectsCollection(NewWorkObject).List
                ' Only objects whose context is still this system are switched. Objects in other
                ' contexts keep them.
                If SubObject.ContextObject Is Me Then SubObject.SetContext(NewWorkObject)
            Next
            ' The configuration tools read before the move are handed to the project, which had
            ' its own removed earlier.
            NewWorkObject.SetChildConfigurationTools(ConfigToolsSystem)
            ' The system leaves the session's data structure before the change event is raised, so
            ' that listeners see the project in its place.
            Session.RemoveChildFromDataStructure(Me)
            VeltaNoSession.LastFunctionCallTime = Now
            Session.RaiseEvent_ObjectChildrenChanged()
            NewWorkObject.ResetValidationStatus()
            For Each LinkedWorkBlock As VeltaNoWorkBlock In MemorisedLinkedWorkBlocks.List
                LinkedWorkBlock.RepresentedWorkObject = NewWorkObject
            Next
            Session.ActiveUI.ShowMessage("The System <strong>" & ProjectCatalogueID & "</strong> was successfully converted to a Project.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            'Nothing to do
        End Try
    End Sub
#Enable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code
#Enable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code


#End Region

End Class
