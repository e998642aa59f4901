Imports WW.Cad.Drawing

''' <summary>
''' Pins are the VeltaNoConnectorPin children of this object. Gender and the pin-numbering list
''' name are read from class properties and cached until reset.
''' </summary>
Public Class VeltaNoConnector
    Inherits VeltaNoWorkObject
    '--------------------------
    'class to manage connectorr
    '--------------------------


#Region "lists mananaging automatic association of connector"


    'dictionary to keep association connectors handled by each work object
    Private Shared ReadOnly _ConnectorAssociations As Dictionary(Of VeltaNoWorkObject, Dictionary(Of VeltaNoConnector, VeltaNoConnector)) = New Dictionary(Of VeltaNoWorkObject, Dictionary(Of VeltaNoConnector, VeltaNoConnector))
    ''' <summary>
    ''' Shared by every connector instance. The shown code takes no lock around it.
    ''' </summary>
    Private Shared ReadOnly Property ConnectorAssociations() As Dictionary(Of VeltaNoWorkObject, Dictionary(Of VeltaNoConnector, VeltaNoConnector))
        Get
            Return _ConnectorAssociations
        End Get
    End Property

#End Region

#Region "custom constructors"

    'custom constructor, used in case we do not want to fully instanciate the object
    'usefull if for example we want to copy the content of an blank object and passing it to the createNewWorkObject method
    'which will check couple of thing before passing to the regular constructor
    '(IMPORTANT : MAKE SURE TO SET THE "CallAfterObjectCreation" property of the Blank object to TRUE
    'to launch the PostCreationProcessing Method AFTER the createNewWorkObject is finished
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        ' Builds a blank object only; the regular constructor's child-added event is not
        ' raised here.
        MyBase.New(BlankCreationFlag)
    End Sub


    'normal constructor
    Public Sub New(Parent As VeltaNoObject, Optional ClassName As String = "Connector", Optional ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, Optional IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional FromDerivedClass As Boolean = False)
        'calling the parent construtor
        MyBase.New(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], True)

        'testing if initialisation had no problem
        If CreationError Then Exit Sub

        'setting object as child of parent
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)

    End Sub
#End Region

#Region "sub objects"

    Private _CachedChildrenPins As VeltaNoDictionary
    Public ReadOnly Property ChildrenPins As VeltaNoDictionary
        Get
            'creating liste if null
            If _CachedChildrenPins Is Nothing Then
                ' Built lazily from Children, skipping non-pin children. Afterwards it is kept
                ' in step by AddObjectToChildrenCashes and RemoveObjectFromChildrenCashes, and
                ' dropped by ResetCashedValues.
                _CachedChildrenPins = New VeltaNoDictionary
                For Each Child As VeltaNoObject In Children.List
                    Dim _Pin As VeltaNoConnectorPin = TryCast(Child, VeltaNoConnectorPin)
                    If _Pin IsNot Nothing Then _CachedChildrenPins.Add(_Pin)
                Next
            End If

            'returning list
            Return _CachedChildrenPins
        End Get
    End Property

#End Region

#Region "Graphic representation"

    Public Overrides ReadOnly Property NavigationObjects() As VeltaNoDictionary
        Get

            ' Filled once from the base list plus every workblock linked to any pin. It is
            ' rebuilt only after the cache is reset.
            If _CashedNavigationObjects Is Nothing Then
                _CashedNavigationObjects = MyBase.NavigationObjects
                'adding children class to list of navigation object in working class
                Try
                    For Each _Pin As VeltaNoConnectorPin In ChildrenPins.List

                        'parsing linked workblocks
                        For Each _WorkBlock As VeltaNoWorkBlock In _Pin.LinkedWorkBlocks.List
                            _CashedNavigationObjects.Add(_WorkBlock)
                        Next

                    Next
                Catch ex As Exception
                    'exiting function
                End Try
            End If


            'returning the result of the function
            Return _CashedNavigationObjects
        End Get
    End Property

#End Region

#Region "Connector gender"

    Public Enum ConnectorGenders
        Plug
        Jack
    End Enum

    ''' <summary>
    ''' Plug is the default whenever no "Jack" value has been read.
    ''' </summary>
    Private _ConnectorGender As ConnectorGenders = ConnectorGenders.Plug
    Private _ConnectorGenderPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private Const cstJackGender As String = "Jack"
    Private Const cstPlugGender As String = "Plug"

#End Region

    Public ReadOnly Property ConnectorPinNumberingListOfValuesName As String
        Get
            'retrieving property
            If _ConnectorPinNumberingListOfValuesNamePropertyDefinition Is Nothing Then
                ' The name is read once per definition lookup. Later changes are seen only
                ' after the definition is cleared.
                _ConnectorPinNumberingListOfValuesNamePropertyDefinition = [Class]("List of values for pin numbering", True)
                ' When the class has no such property, "" is returned and nothing is cached,
                ' so the lookup runs again next time.
                If _ConnectorPinNumberingListOfValuesNamePropertyDefinition Is Nothing Then Return ""
                _ConnectorPinNumberingListOfValuesName = _ConnectorPinNumberingListOfValuesNamePropertyDefinition.GetValue(Me)
            End If

            'returning result
            Return _ConnectorPinNumberingListOfValuesName
        End Get
    End Property
    Private _ConnectorPinNumberingListOfValuesName As String = ""
    Private _ConnectorPinNumberingListOfValuesNamePropertyDefinition As VeltaNoPropertyDefinition = Nothing


    Public Property Gender As ConnectorGenders
        Get
            'retrieving property
            If _ConnectorGenderPropertyDefinition Is Nothing Then
                ' The gender value is cached together with its property definition. Clearing
                ' the definition (ResetCashedValues, UpdateCashedProperty, the setter) makes
                ' the next read fetch the stored value again.
                _ConnectorGenderPropertyDefinition = [Class]("Gender", True)
                ' With no "Gender" property on the class, the getter returns Plug. The
                ' definition stays Nothing, so the lookup is repeated on every read.
                If _ConnectorGenderPropertyDefinition Is Nothing Then Return ConnectorGenders.Plug
                ' Any stored value other than "Jack" reads as Plug.
                Select Case _ConnectorGenderPropertyDefinition.GetValue(Me)
                    Case cstJackGender
                        _ConnectorGender = ConnectorGenders.Jack
                    Case Else
                        _ConnectorGender = ConnectorGenders.Plug
                End Select
            End If

            'returning result
            Return Me._ConnectorGender
        End Get
        Set(value As ConnectorGenders)
            ' Reading Gender first loads the current value. Setting the same gender writes
            ' nothing.
            If value = Gender Then Exit Property
            'retrieving property
            _ConnectorGenderPropertyDefinition = [Class]("Gender", True)
            If _ConnectorGenderPropertyDefinition Is Nothing Then Exit Property
            Select Case value
                Case ConnectorGenders.Jack
                    _ConnectorGenderPropertyDefinition.SetValue(Me, cstJackGender)
                Case Else
                    _ConnectorGenderPropertyDefinition.SetValue(Me, cstPlugGender)
            End Select
            'reset property definition otherwise there will be a problem in case of instance switci
            _ConnectorGenderPropertyDefinition = Nothing
        End Set
    End Property

#Region "USER FUNCTIONS"

    ''' <summary>
    ''' Base class menus are added first, then the connector tab and its renumber button.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        'In case the caller launch the command with a NULL ribbon template
        'we instanciate it
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate

        'calling the parent menu : in the import procress, beofre adding our specific menu,
        'all menus from the parent classes in the main application will be added (including those from the kernel)
        'this will include menu item defined internally in this segment of code or in the segment of code
        'defined in parent class
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        'CREATING THE "SKETCH EDITION" TAB
        Dim _Tab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
        ' One large item per column, so each large button gets its own column.
        _Tab.MaxLargeItemsPerColumn = 1

        'Finding a new scetion "Sketch edition"
        Dim _Section As VeltaNoRibbonTabSection = _Tab.GetOrCreateSection("Connectors pin renumbering")

        'ADDING A BUTTON TO LOAD A PART OF THE DRAWING FOR EDITION : PART zOOM FOR EDITION COMMAND 
        '----------------------------------------------------------------------------
        Dim RibbonItem As VeltaNoRibbonItem

        'RENUMBER PINS
        '-------------
        RibbonItem = _Section.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, cstRenumberConnectorPins, VeltaNoRibbonItem.Sizes.Large, "Renumber connector pins", Me, cstRenumberConnectorPins)


        'returning the list of menus
        '############################
        Return UIMenuAndRibbonTemplate

    End Function

    ''' <summary>
    ''' This string is both the ribbon item key and the FunctionCall matched in
    ''' ExecuteFunctionCall; both must stay equal.
    ''' </summary>
    Private Const cstRenumberConnectorPins As String = "cstRenumberConnectorPins"
    Private Const cstSwitchConnectorGender As String = "cstSwitchConnectorGender"


    Public Overrides Sub ExecuteFunctionCall(RibbonItem As VeltaNoRibbonItem, Optional MultiItems As Boolean = False)

        Select Case RibbonItem.FunctionCall

            Case cstRenumberConnectorPins
                ' When initialisation refuses the call, nothing is renumbered and the call is
                ' not closed.
                If Not InitialiseUserFunctionCall(cstRenumberConnectorPins) Then Exit Sub
                'generating the pin ID 
                ' (the parameter "nothing" forces generation of new IDs for the pins based on the default increment value defined in the class of the pins)
                RenumberStructure()
                CloseUserFunctionCall(cstRenumberConnectorPins)
                Exit Sub

            Case cstSwitchConnectorGender
                If Not InitialiseUserFunctionCall(cstSwitchConnectorGender, False) Then Exit Sub
                SwitchConnectorGender()
                CloseUserFunctionCall(cstSwitchConnectorGender)
                Exit Sub

        End Select

        ' Any function call not handled here goes to the base class.
        MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)

    End Sub

#End Region

    Private Sub SwitchConnectorGender()
        Select Case Gender
            Case ConnectorGenders.Jack
                Gender = ConnectorGenders.Plug
            Case Else
                Gender = ConnectorGenders.Jack
        End Select
    End Sub

    Public Sub SortConnectorPins()
        '--------------------------------------------
        'Rearrainging the pin oder by their name order
        '--------------------------------------------

        'creating sorted list
        Dim _SortedList As New VeltaNoSortedDictionary

        'storing all pins in the sorted list, the key of the list being the sorting
        'also storing the old pin index to reorder them at the end
        For Each _Pin As VeltaNoConnectorPin In ChildrenPins.List
            ' _Pin(False) is the sort key. SetChildrenOrder then receives the pins in key
            ' order.
            _SortedList.Add(_Pin(False), _Pin)
        Next

        'now rearraing the pin order
        Dim _NewList As New VeltaNoDictionary(_SortedList.List)
        SetChildrenOrder(_NewList)


    End Sub


    ''' <summary>
    ''' Exits without change when either pin is Nothing, either pin belongs to another
    ''' connector, or both are the same pin. Exceptions are swallowed, so a failure partway
    ''' leaves whatever unlinks and links had already run.
    ''' </summary>
    Public Sub SwapPins(Pin1 As VeltaNoConnectorPin, Pin2 As VeltaNoConnectorPin)
        '---------------------------------------------
        'this sub swap the pin1 with pin2 the links
        '----------------------------------------------


        Try
            '-----------------------------------
            'In case one of the pin is nothing
            '-----------------------------------
            If Pin1 Is Nothing OrElse Pin2 Is Nothing Then Exit Sub

            '-------------------------------------------
            'Testing if pins are owned by this connector
            '-------------------------------------------
            If Pin1.ParentConnector IsNot Me OrElse Pin2.ParentConnector IsNot Me Then Exit Sub

            '-------------------------------------------
            'IN case pins are the same : do nothing
            '-------------------------------------------
            If Pin1 Is Pin2 Then Exit Sub

            '--------------------------------------------
            'getting pin1 linked workblock en pin2
            '--------------------------------------------
            Dim _Pin1Linkedworkblock As New VeltaNoDictionary
            ' Both pins are snapshotted before anything is unlinked, so the loops below cannot
            ' change the lists they walk. Each snapshot also records which pin a workblock
            ' came from, so it can be relinked to the other pin. All unlinking for both pins
            ' runs before any linking.
            For Each _Workblock As VeltaNoWorkBlock In Pin1.LinkedWorkBlocks.List
                _Pin1Linkedworkblock.Add(_Workblock)
            Next

            Dim _Pin2Linkedworkblock As New VeltaNoDictionary
            For Each _Workblock As VeltaNoWorkBlock In Pin2.LinkedWorkBlocks.List
                _Pin2Linkedworkblock.Add(_Workblock)
            Next

            '------------------------------------------------------------------------
            'Unlinking each workblock from pin1 and pin2 and connection points within
            '------------------------------------------------------------------------
            For Each _workblock As VeltaNoWorkBlock In _Pin1Linkedworkblock.List

                'unlinking pin1
                _workblock.UnlinkFrom(Pin1)

                'removing any connectionpointgroup linked to pin1
                For Each _group As VeltaNoConnectionPointGroup In _workblock.ConnectionPointGroups.List
                    _group.UnlinkFrom(Pin1)
                Next

                'removing any connectionpoint linked to connectionpointgroup representing pin1
                For Each _point As VeltaNoConnectionPoint In _workblock.ConnectionPoints.List
                    ' Every connection point of the workblock is unlinked from its represented
                    ' port, not only those tied to Pin1. The same happens for Pin2 and in
                    ' AssignConnectorPin.
                    _point.UnlinkFrom(_point.RepresentedConnectionPort)
                Next
            Next
            '------------
            For Each _workblock As VeltaNoWorkBlock In _Pin2Linkedworkblock.List

                'unlinking pin2 from workblock
                _workblock.UnlinkFrom(Pin2)

                'removing any connectionpointgroup linked to pin2
                For Each _group As VeltaNoConnectionPointGroup In _workblock.ConnectionPointGroups.List
                    _group.UnlinkFrom(Pin2)
                Next

                'removing any connectionpoint linked to connectionpointgroup representing pin
                For Each _point As VeltaNoConnectionPoint In _workblock.ConnectionPoints.List
                    _point.UnlinkFrom(_point.RepresentedConnectionPort)
                Next
            Next

            '--------------------------------------
            'Linking workblocks to pin1 and pin2
            '--------------------------------------
            For Each _workblock As VeltaNoWorkBlock In _Pin1Linkedworkblock.List
                'linking pin2 from workblock
                _workblock.LinkWithWorkObject(Pin2)
            Next
            '-----------------
            For Each _workblock As VeltaNoWorkBlock In _Pin2Linkedworkblock.List
                'linking pin1 from workblock
                _workblock.LinkWithWorkObject(Pin1)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' One association map is kept per root work object. A stored connector is reused only
    ''' while IsValid. Otherwise a new object of class "Connector" is created under the root and
    ''' stored for SourceConnector. If creation fails or the result is not a connector, Nothing
    ''' is returned and the map is left as it was.
    ''' </summary>
    Public Shared Function GetAssociatedConnector(ParentRootWorkObject As VeltaNoWorkObject, SourceConnector As VeltaNoConnector) As VeltaNoConnector

        '-------------------------------------------------------------------------
        'Function to return the connector associated to the source connector
        'ìf the source connector is "nothing" tries to create a new connector
        'this function is usful for example when we create sub workobjects
        'which have the same connector as thei parent object : in thct case we do not want 
        'to duplicate the contant of the connector, byt rather we want to create a
        'new class with the same name and add a reference to the connector
        'of the original workobject to the new workobject
        'the reference will be taken from the _ConnectorAssociations diccitonary
        'keeping track of which connector has been handled for each work object
        ' the function will parse this dictionnary to know is the connector of the source object 
        'has already been handled
        '------------------------------------------------------------------------

        'in case property definition is false : returning "nothing"
        If ParentRootWorkObject Is Nothing Then Return Nothing

        'declaring result
        Dim _Connector As VeltaNoConnector = Nothing

        'parsing dictionary
        If Not ConnectorAssociations.ContainsKey(ParentRootWorkObject) Then
            Dim _NewAssociationList As New Dictionary(Of VeltaNoConnector, VeltaNoConnector)
            ' The empty map for the root is added even if creation below fails, so later calls
            ' find it present.
            ConnectorAssociations.Add(ParentRootWorkObject, _NewAssociationList)
        End If

        'getting list
        Dim _List As Dictionary(Of VeltaNoConnector, VeltaNoConnector) = ConnectorAssociations(ParentRootWorkObject)

        'testing if list already contains the original connector "Rooticular edition"
        If SourceConnector IsNot Nothing AndAlso _List.ContainsKey(SourceConnector) AndAlso _List(SourceConnector).IsValid Then
            'if yes : checking if the corresponding connector has been freed
            'we return the connector
            _Connector = _List(SourceConnector)
        Else
            'creating a new class instance with class of source work connector
            Dim _WorkObject As VeltaNoWorkObject = VeltaNoWorkObject.CreateNewWorkObject(ParentRootWorkObject, "Connector")

            'in case of success : checking if the value is cast necessary
            Dim _AssociatedConnector As VeltaNoConnector = TryCast(_WorkObject, VeltaNoConnector)
            If _AssociatedConnector IsNot Nothing Then

                'if yes : checking if the corresponding connector has been freed
                'we return the connector
                'we return the connector
                If SourceConnector IsNot Nothing Then
                    If _List.ContainsKey(SourceConnector) Then _List.Remove(SourceConnector)
                    ' The old entry is removed first because Dictionary.Add throws on an existing
                    ' key. This is how a connector that is no longer valid gets replaced.
                    _List.Add(SourceConnector, _AssociatedConnector)
                End If

                _Connector = _AssociatedConnector
            End If
        End If

        'returning result
        Return _Connector

    End Function

    ''' <summary>
    ''' The whole body is inside a swallowing Try, so an exception after clearing leaves those
    ''' pins with empty IDs.
    ''' </summary>
    Public Overrides Sub RenumberStructure(Optional RenumberStageName As String = Nothing)
        '-------------------------------------------------------------
        'renumbering all pin depending on the graphical positions of the pin
        'in the original connector
        '--------------------------------------------------------------

        Try

            'creating a dictionary wit all children workobjects
            Dim _InitComponentList As New VeltaNoDictionary
            ' Only pins with a WorkID property, a numbering format and an unfrozen ID are
            ' cleared and collected. Frozen pins keep their IDs, are not renumbered and are
            ' not passed to SetChildrenOrder.
            For Each _Child As VeltaNoWorkObject In ChildrenPins.List
                'storing the work id property value in the worid cashing varaible
                'and deleting the value of the workid property
                'in case the workobject handles its own numbering
                If _Child.WorkIDProperty IsNot Nothing AndAlso _Child.Class.GetNumberingFormat IsNot Nothing Then
                    'storing the workobject only in the case is work ID is not frozen
                    If Not _Child.WorkIDFrozen Then
                        _Child.WorkIDProperty.SetValue(_Child, "")
                        _InitComponentList.Add(_Child)
                    End If
                End If
            Next


            'getting the list of components sored by graphical position
            _InitComponentList = GetListOfSortedWorkObjectsByGraphicalPosition(_InitComponentList)


            ' The test is on Children, not on the collected pins. A connector whose pins are
            ' all frozen still goes through the ordering step, with an empty list.
            If Children.Count > 0 Then

                'RESETTING THE WORKID OF ALL COMPONENTS
                'THIS IS USEFULL TO ENSURE THAT NO DUPLICATION OF HTE ID EXISTS
                'THIS ALSO ENSURE THAT WHEN WE START NUMBERING ONLY THE COMPONENTS
                'ARE FROZEN
                For Each _Component As VeltaNoWorkObject In _InitComponentList.List
                    _Component.WorkIDProperty.SetValue(_Component, "")
                Next

                '-------------------------------------------------
                'GENERATING THE SUB COMPONENTS COMPONENTS IDS
                'ACCORDING TO THE NEW COMPONENT ORDER
                '-------------------------------------------------
                For Each _Component As VeltaNoWorkObject In _InitComponentList.List
                    ' Pins are renumbered in graphical order. For example, the leftmost or
                    ' first-placed of four pins takes the first ID from its class numbering
                    ' format.
                    _Component.Renumber()
                Next

                '---------------------------------------------
                'ensuring that the childrem are in the right ordder
                '--------------------------------------------
                Dim _CompositionSequence As VeltaNoSequence = Me.GetSequencingObjectIfItExists(VeltaNoSequence.Types.CompositionLink)
                ' A composition-link sequence over Children is created when none exists. If
                ' that creation fails, the new order is not applied and the caches are not
                ' reset.
                If _CompositionSequence Is Nothing Then _CompositionSequence = New VeltaNoSequence(Me, VeltaNoSequence.Types.CompositionLink, Children)
                If _CompositionSequence IsNot Nothing AndAlso Not _CompositionSequence.CreationError Then

                    'renumbering the composition sequence order according to the children order
                    _CompositionSequence.SetChildrenOrder(_InitComponentList)

                    'RESETING THE CASH BECAUSE HTE CHILDREN WORSPACE HAS BEEN RECREATES
                    'THIS INVALIDATED THE CASH INSIDE 
                    Me.ResetCashedValues(True)

                End If

            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' If the base reset returns False, the connector caches are kept and False is passed up.
    ''' The cached gender and list name are reread on next access because their definitions are
    ''' cleared here.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean

        'freing object
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False

        'freeing pin list
        _CachedChildrenPins = Nothing
        _ConnectorPinNumberingListOfValuesNamePropertyDefinition = Nothing
        _ConnectorGenderPropertyDefinition = Nothing

        'returning true
        Return True

    End Function

    Public Overrides Sub AddObjectToChildrenCashes(AddedObject As VeltaNoObject)

        'transmiting item to base class
        MyBase.AddObjectToChildrenCashes(AddedObject)

        'adding the object to the children list for pin objects
        If _CachedChildrenPins IsNot Nothing Then
            Dim _LinkedPin As VeltaNoConnectorPin = TryCast(AddedObject, VeltaNoConnectorPin)
            If _LinkedPin IsNot Nothing Then
                ' Checked by ID, so adding a pin already in the cache does nothing.
                If Not _CachedChildrenPins.ContainsKey(_LinkedPin.ID) Then _CachedChildrenPins.Add(_LinkedPin)
            End If
        End If

    End Sub

    Public Overrides Sub RemoveObjectFromChildrenCashes(RemovedObject As VeltaNoObject)
        'transmiting item to base class
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)

        'removing the object from the children list for pin objects
        If _CachedChildrenPins IsNot Nothing Then
            Dim _LinkedPin As VeltaNoConnectorPin = TryCast(RemovedObject, VeltaNoConnectorPin)
            If _LinkedPin IsNot Nothing Then
                ' Removing a pin that is not cached does nothing.
                If _CachedChildrenPins.ContainsKey(_LinkedPin.ID) Then _CachedChildrenPins.Remove(_LinkedPin)
            End If
        End If

    End Sub


    Public Function GetNextAvailablePin() As VeltaNoConnectorPin
        '----------------------------------------------
        'returning the first pin in the list which is not
        'associated witj any workblock
        '----------------------------------------------

        'parsing list of pins
        For Each _Pin As VeltaNoConnectorPin In ChildrenPins.List
            ' Pins are tested in ChildrenPins order, which follows child order. Returns
            ' Nothing when every pin is linked or there are no pins.
            If _Pin.LinkedWorkBlocks.Count = 0 Then Return _Pin
        Next
        Return Nothing

    End Function

    Public Function GetPinByIndex(PinIndex As Integer) As VeltaNoConnectorPin
        '--------------------------------------------------------------
        'Returning the pin with the corresponding index from the index of the pin ID
        '--------------------------------------------------------------

        'declaring result
        Dim _ConnectorPin As VeltaNoConnectorPin = Nothing

        Try


            'in case the pin index in not bigger that the index of the last pin
            If ChildrenPins.Count > PinIndex Then
                _ConnectorPin = TryCast(ChildrenPins.List(PinIndex), VeltaNoConnectorPin)
            End If
        Catch ex As Exception

        End Try

        'returning result
        Return _ConnectorPin

    End Function


    Public Overrides Function GetGraphicalRepresentations() As List(Of VeltaNoObject)

        'retrieving the graphical representation of the unlerlying workobject
        Dim Result As List(Of VeltaNoObject) = MyBase.GetGraphicalRepresentations

        'retrieving the graphical representation of each child
        For Each _Pin As VeltaNoConnectorPin In ChildrenPins.List
            'addding graphiacl representation to list
            For Each Child As VeltaNoGraphicalElement In _Pin.NavigationObjects.List
                Result.Add(Child)
            Next
        Next

        'returning result
        Return Result
    End Function

    ''' <summary>
    ''' Pin choice order: the pin at ReferencePinIndex if it has no workblocks, else the first
    ''' free pin, else a new pin. A new pin uses the source pin's class name, or "Connector pin"
    ''' when SourcePin is Nothing. Returns Nothing on any exception, even if links were already
    ''' moved.
    ''' </summary>
    Public Function AssignConnectorPin(SourcePin As VeltaNoConnectorPin, Optional ReferencePinIndex As Integer = -1) As VeltaNoConnectorPin
        '----------------------------------------
        'THIS FUNCTI§ON ASSIGNS AN AVAILABLE PIN FROM THE CONNECTOR OF THE 
        'COMPONENT TO THE PORT POINTED TO BY THE PORT TREE PATH
        '---------------------------------------
        Try
            Dim SourcePinName As String = "Connector pin"
            If SourcePin IsNot Nothing Then
                ' -1 means "use the source pin's own index". A caller's explicit index wins
                ' over SourcePin.PinIndex.
                If ReferencePinIndex = -1 Then ReferencePinIndex = SourcePin.PinIndex
                SourcePinName = SourcePin.Class.Name
            End If


            'checking if there is already an unused pin with the corresponding index
            Dim ConnectorPin As VeltaNoConnectorPin = Nothing
            If ReferencePinIndex > -1 Then

                'getting existing pin if exists
                ConnectorPin = GetPinByIndex(ReferencePinIndex)

                'testing if pin has a workblock : if yes we reset the ConnectorPin variable
                'which will trigger the creation of a new pin 
                If ConnectorPin IsNot Nothing Then
                    ' An occupied pin at the requested index is never taken over; the search
                    ' falls through to a free or new pin.
                    If ConnectorPin.LinkedWorkBlocks.Count > 0 Then ConnectorPin = Nothing
                End If
            End If

            'Getting unused pin
            If ConnectorPin Is Nothing Then ConnectorPin = GetNextAvailablePin()


            If ConnectorPin Is Nothing Then

                'if there is no connector in the pin list : we create a new one
                ConnectorPin = TryCast(CreateNewWorkObject(Me, SourcePinName), VeltaNoConnectorPin)

            End If

            'testing if a pin is found
            If ConnectorPin IsNot Nothing Then

                'copying source port workblocks to Output pin
                If SourcePin IsNot Nothing Then

                    'storing the value of the source connection "locked"
                    Dim _SourceConnectionIsLocked As Boolean = False
                    If SourcePin.ParentConnector IsNot Nothing Then
                        ' The source counts as locked when its connector has a non-blank
                        ' FilePath. That flag is passed on to each new link.
                        If SourcePin.ParentConnector.FilePath.Trim <> "" Then _SourceConnectionIsLocked = True
                    End If

                    'unlinking workblocks
                    Dim _ListOfWorkBlocks As VeltaNoDictionary = New VeltaNoDictionary(SourcePin.LinkedWorkBlocks)
                    For Each _WorkBlock As VeltaNoWorkBlock In _ListOfWorkBlocks.List

                        'unlinking workblock from pin
                        _WorkBlock.UnlinkFrom(SourcePin)

                        'removing any link to a connection point group (as those are generated between work block NOT LINKED straight to pin
                        For Each _ConnectionPointGroup As VeltaNoConnectionPointGroup In _WorkBlock.ConnectionPointGroups.List
                            _ConnectionPointGroup.UnlinkFrom(SourcePin)
                        Next
                        'removing any link to connection point
                        For Each _ConnectionPoint As VeltaNoConnectionPoint In _WorkBlock.ConnectionPoints.List
                            _ConnectionPoint.UnlinkFrom(_ConnectionPoint.RepresentedConnectionPort)
                        Next

                        'linking the work blocks to ConnectorPin
                        _WorkBlock.LinkWithWorkObject(ConnectorPin, , , _SourceConnectionIsLocked)
                    Next
                End If

                'return Result
                Return ConnectorPin
            End If

        Catch ex As Exception

        End Try

        'in case of error : returning nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' The query name must arrive in upper case, "GETCONNECTEDCONNECTOR", to match.
    ''' QueryParameters is not used for that query.
    ''' </summary>
    Public Overrides Function EvaluateQuery(BaseQuery As String, QueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult

        'retrieving the query
        Select Case BaseQuery
                'GetConnectedConnector function
            Case "GetConnectedConnector".ToUpper
                'parsing the list of elect to find thos linbked to the 
                QueryResult.ResultList = GetConnectedConnector()
            Case Else
                'calling parent function
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select

        'returning result
        Return QueryResult
    End Function

    ''' <summary>
    ''' Each connector appears once, in the order its first connected pin is met. This connector
    ''' itself is not excluded when one of its pins is connected to another of its own pins.
    ''' </summary>
    Private Function GetConnectedConnector() As List(Of VeltaNoObject)
        Dim _List As List(Of VeltaNoObject) = New List(Of VeltaNoObject)

        'parsing children pin
        For Each _Pin As VeltaNoConnectorPin In ChildrenPins.List

            'getting linked pin
            Dim _ConnectedPin As VeltaNoConnectorPin = _Pin.ConnectedConnectorPin

            'testing if result is valid and non null
            If _ConnectedPin IsNot Nothing AndAlso _ConnectedPin.ParentConnector IsNot Nothing Then

                'adding connectors to the result list if not already present
                If Not _List.Contains(_ConnectedPin.ParentConnector) Then _List.Add(_ConnectedPin.ParentConnector)

            End If
        Next

        'returning result
        Return _List

    End Function

    Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        'transmitting informaiton
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)

        'reseting the current cashed property defintion value if its the one modified
        'cash sed variableif there has been an instance switch
        'we want to reload the last state 
        If Object.ReferenceEquals(_ConnectorPinNumberingListOfValuesNamePropertyDefinition, ReferencePropertyDefinition) Then _ConnectorPinNumberingListOfValuesNamePropertyDefinition = Nothing
        ' Cleared only when it is the very same definition instance, compared by reference.
        If Object.ReferenceEquals(_ConnectorGenderPropertyDefinition, ReferencePropertyDefinition) Then _ConnectorGenderPropertyDefinition = Nothing


    End Sub

End Class
