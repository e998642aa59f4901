' Represents a location, a place that other work objects can be assigned to and that owns terminal
' strips, terminal junctions, nested locations and layout blocks. Most lookups are lazy caches
' held in private fields and built on first read; the overrides ResetCashedValues,
' UpdateCashedProperty, AddObjectToChildrenCashes, RemoveObjectFromChildrenCashes and
' ResetCachedLinksAndObjects clear them so the next read rebuilds them. Query names arriving
' through EvaluateQuery are sent to private list builders such as the parts, fuse, wire and layout
' queries. Moving terminal strips between locations (transfer, merge, store and restore) always
' goes through the session clipboard as a cut followed by a paste.
Imports System.Windows.Forms
Imports WW.Cad.Model
Imports WW.Cad.Model.Entities
Imports WW.Math
Imports System.IO.Compression

Public Class VeltaNoLocation
    Inherits VeltaNoWorkObject

#Region "Class Members"


#End Region

#Region "Constructors & Destructors"
    ''' <summary>
    ''' Passes the blank-creation flag to the base class and does nothing else, so no parent is
    ''' notified.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)

        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Creates a location under Parent with the class name "Location" by default. Derived classes
    ''' pass FromDerivedClass as True so that the parent's child-added event is raised only once, by
    ''' the most derived constructor.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal ClassName As String = "Location", Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], True, Nothing)
        ' When the base constructor flags a creation error, the parent must not be told about a
        ' child that failed to build.
        If CreationError Then
            Exit Sub
        End If
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

#End Region

#Region "Shared Functions/Sub"


#End Region

#Region "Functions & Sub Procedures"

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Stored as the class property "Requires junctions", which holds the string constants for true
    ''' and false rather than a Boolean.
    ''' </summary>
    Public Property RequiresJunction() As Boolean
        Get
            ' The cached flag is recomputed only while the cached definition is Nothing;
            ' ResetCashedValues and UpdateCashedProperty clear it so the next read fetches the
            ' value again.
            If _CashedRequiresJunctionsPropertyDefinition Is Nothing Then
                _CashedRequiresJunctionsPropertyDefinition = Me.Class.GetPropertyDefinitionByName("Requires junctions", True)
                Dim strValue As String = _CashedRequiresJunctionsPropertyDefinition.GetValue(Me)
                ' Any stored text other than the TRUE constant, including an empty value, reads as
                ' False.
                If strValue = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedRequiresJunctions = True
                Else
                    _CashedRequiresJunctions = False
                End If
            End If
            Return _CashedRequiresJunctions
        End Get
        Set(ByVal Value As Boolean)
            ' Writes through a freshly looked-up definition each time, so the setter does not
            ' depend on the cached definition field.
            Select Case Value
                Case True
                    Me.Class.GetPropertyDefinitionByName("Requires junctions", True).SetValue(Me, VeltaNoObject.cstVeltaNoTRUE)
                Case Else
                    Me.Class.GetPropertyDefinitionByName("Requires junctions", True).SetValue(Me, VeltaNoObject.cstVeltaNoFALSE)
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Shadows the base Name and reads the "Name" class property through a cached definition and
    ''' value.
    ''' </summary>
    Public Shadows Property Name() As String
        Get
            ' Either cache field being Nothing forces a reload. The setter clears the definition
            ' and ResetCashedValues clears the value, so either one is enough to make the next
            ' read fetch a new value.
            If _CashedNamePropertyDefinition Is Nothing Or _CashedName Is Nothing Then
                _CashedNamePropertyDefinition = Me.Class.GetPropertyDefinitionByName("Name", True)
                If Not _CashedNamePropertyDefinition Is Nothing Then
                    _CashedName = _CashedNamePropertyDefinition.GetValue(Me)
                Else
                    ' A class without a "Name" property definition yields an empty string rather
                    ' than Nothing. The empty string is kept as the cached value, so the name is
                    ' not looked up again until the definition is cleared.
                    _CashedName = ""
                End If
            End If
            Return _CashedName
        End Get
        Set(ByVal Value As String)
            Me.Class.GetPropertyDefinitionByName("Name", True).SetValue(Me, Value)
            _CashedNamePropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Built lazily from the direct children only, keeping every child that is a
    ''' VeltaNoTerminalJunction. AddObjectToChildrenCashes and RemoveObjectFromChildrenCashes
    ''' discard it whenever the children change.
    ''' </summary>
    Public ReadOnly Property UnassignedJunctions() As VeltaNoDictionary
        Get
            If _UnassignedJunctions Is Nothing Then
                _UnassignedJunctions = New VeltaNoDictionary
                For Each objWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim objJunction As VeltaNoTerminalJunction = TryCast(objWorkObject, VeltaNoTerminalJunction)
                    If Not objJunction Is Nothing Then
                        _UnassignedJunctions.Add(objJunction, "")
                    End If
                Next
            End If
            Return _UnassignedJunctions
        End Get
    End Property

    ''' <summary>
    ''' Collects the objects reached through "Locatedin" relational links in the TO direction,
    ''' meaning the work objects placed in this location. It is rebuilt after ResetCashedValues or
    ''' ResetCachedLinksAndObjects.
    ''' </summary>
    Public ReadOnly Property AssignedWorkObjects() As VeltaNoDictionary
        Get
            If _AssignedWorkObjects Is Nothing Then
                _AssignedWorkObjects = New VeltaNoDictionary
                For Each objConnectedObject As VeltaNoObject In GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "Locatedin")
                    _AssignedWorkObjects.Add(objConnectedObject, "")
                Next
            End If
            Return _AssignedWorkObjects
        End Get
    End Property

    ''' <summary>
    ''' Holds the direct children that are terminal strips. It is discarded together with the
    ''' junction cache whenever the children change.
    ''' </summary>
    Public ReadOnly Property ChildrenTerminalStrips() As VeltaNoDictionary
        Get
            If _CashedChildrenTerminalStrips Is Nothing Then
                _CashedChildrenTerminalStrips = New VeltaNoDictionary
                For Each objWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim objTerminalStrip As VeltaNoTerminalStrip = TryCast(objWorkObject, VeltaNoTerminalStrip)
                    If Not objTerminalStrip Is Nothing Then
                        _CashedChildrenTerminalStrips.Add(objTerminalStrip, "")
                    End If
                Next
            End If
            Return _CashedChildrenTerminalStrips
        End Get
    End Property

    ''' <summary>
    ''' Ignores the argument and always asks the base class for the extended label.
    ''' </summary>
    Public Overrides ReadOnly Property [DisplayedLabel](Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return MyBase.DisplayedLabel(True)
        End Get
    End Property

    ''' <summary>
    ''' Follows LocatedIn until it reaches a location that has none. For example, a panel inside a
    ''' cabinet inside a room returns the room. The chain must end; a circular LocatedIn chain would
    ''' never return.
    ''' </summary>
    Public Overrides ReadOnly Property TopMostLocation() As VeltaNoLocation
        Get
            Dim objReturnedLocation As VeltaNoLocation = Me
            While (True)
                If objReturnedLocation.LocatedIn IsNot Nothing Then
                    objReturnedLocation = objReturnedLocation.LocatedIn
                Else
                    Return objReturnedLocation
                End If
            End While
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the structural parent is not a location, for example when the location sits
    ''' directly under a non-location work object.
    ''' </summary>
    Public ReadOnly Property ParentLocation() As VeltaNoLocation
        Get
            Return TryCast(Parent, VeltaNoLocation)
        End Get
    End Property

    ''' <summary>
    ''' Nesting takes priority over assignment: a location whose parent is a location reports that
    ''' parent, and only a location without one falls back to the base LocatedIn.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property LocatedIn(Optional ByVal IncludeItself As Boolean = False) As VeltaNoLocation
        Get
            If IncludeItself = True Then Return Me

            If Not ParentLocation Is Nothing Then Return ParentLocation
            Return MyBase.LocatedIn

        End Get

    End Property

    ''' <summary>
    ''' Rebuilt on every read. It keeps the layout blocks found among all sub work objects that have
    ''' a ParentLocation.
    ''' </summary>
    Private ReadOnly Property AllSubLayouts() As VeltaNoDictionary
        Get
            Dim objReturnedLayouts As New VeltaNoDictionary
            For Each objWorkObject As VeltaNoWorkObject In AllWorkObjects().List
                Dim objLayoutBlock As VeltaNoLayoutBlock = TryCast(objWorkObject, VeltaNoLayoutBlock)
                If Not objLayoutBlock Is Nothing AndAlso Not objLayoutBlock.ParentLocation Is Nothing Then
                    objReturnedLayouts.Add(objLayoutBlock, "")
                End If
            Next
            Return objReturnedLayouts
        End Get

    End Property


    ''' <summary>
    ''' A location nested under another location is already placed by that nesting, so only a
    ''' location without a location parent can be located or unlocated.
    ''' </summary>
    Public Overrides ReadOnly Property CanBeLocated() As Boolean
        Get
            If Not ParentLocation Is Nothing Then Return False
            Return True
        End Get

    End Property

    Public Overrides ReadOnly Property CanBeUnlocated() As Boolean
        Get
            Return CanBeLocated
        End Get
    End Property

    ''' <summary>
    ''' Stored as the class property "Try merge on System use" in the TRUE/FALSE string form. A
    ''' missing class or a missing definition reads as False, and in that case nothing is cached.
    ''' </summary>
    Public Property TryMergeOnSystemUse() As Boolean
        Get
            If _CashedTryMergeOnSystemUsePropertyDefinition Is Nothing Then
                If Me.Class Is Nothing Then Return False
                _CashedTryMergeOnSystemUsePropertyDefinition = Me.Class.GetPropertyDefinitionByName("Try merge on System use", True)
                If _CashedTryMergeOnSystemUsePropertyDefinition Is Nothing Then Return False
                Select Case _CashedTryMergeOnSystemUsePropertyDefinition.GetValue(Me)
                    Case VeltaNoObject.cstVeltaNoTRUE
                        _CashedTryMergeOnSystemUse = True
                    Case Else
                        _CashedTryMergeOnSystemUse = False
                End Select
            End If
            Return _CashedTryMergeOnSystemUse
        End Get
        Set(value As Boolean)
            ' Calls the getter first, so an unchanged value writes nothing. Clearing the
            ' definition afterwards makes the next read reload the stored string, because the
            ' getter only refreshes the cached Boolean while the definition is Nothing.
            If Me.TryMergeOnSystemUse = value Then Exit Property
            If Me.Class Is Nothing Then Exit Property
            _CashedTryMergeOnSystemUsePropertyDefinition = Me.Class.GetPropertyDefinitionByName("Try merge on System use", True)
            Select Case value
                Case True
                    _CashedTryMergeOnSystemUsePropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoTRUE)
                Case Else
                    _CashedTryMergeOnSystemUsePropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoFALSE)
            End Select
            _CashedTryMergeOnSystemUsePropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Groups the parts of this location's subtree by normalised catalogue ID for bills of
    ''' materials. The result is cached in the root work object's BomCashes, keyed by this location.
    ''' </summary>
    Public Overrides ReadOnly Property WorkObjectListByCatalogueID As System.Collections.Generic.Dictionary(Of String, VeltaNoDictionary)
        Get
            Dim objReturnedList As Dictionary(Of String, VeltaNoDictionary) = Nothing

            If Not Me.RootWorkObject Is Nothing AndAlso Me.RootWorkObject.BomCashes.ContainsKey(Me) Then
                objReturnedList = Me.RootWorkObject.BomCashes(Me)
            End If

            'Creating the base Dictionary
            If objReturnedList Is Nothing Then
                objReturnedList = New Dictionary(Of String, VeltaNoDictionary)

                ' The empty dictionary is registered before it is filled. A re-entrant read during
                ' the build gets the same instance rather than starting a second build. With no
                ' root work object, nothing is cached and the list is rebuilt on every read.
                If Not Me.RootWorkObject Is Nothing AndAlso Not Me.RootWorkObject.BomCashes.ContainsKey(Me) Then
                    Me.RootWorkObject.BomCashes.Add(Me, objReturnedList)
                End If

                Dim objSubStructure As VeltaNoDictionary = Me.AllWorkObjects(Nothing, True, True)
                Dim objSubLocationAssignedObjects As New VeltaNoDictionary

                ' For every location found in the subtree, the objects assigned to it and all
                ' their nested work objects are gathered. Parts placed in a sub-location by
                ' assignment, rather than by nesting, are then counted here as well.
                For Each objWorkObject As VeltaNoWorkObject In objSubStructure.List
                    Dim objSubLocation As VeltaNoLocation = TryCast(objWorkObject, VeltaNoLocation)
                    If Not objSubLocation Is Nothing Then
                        For Each objAssignedWorkObject As VeltaNoWorkObject In objSubLocation.AssignedWorkObjects.List
                            For Each objNestedWorkObject As VeltaNoWorkObject In objAssignedWorkObject.AllWorkObjects(Nothing, True, True).List
                                objSubLocationAssignedObjects.Add(objNestedWorkObject, "")
                            Next
                        Next
                    End If
                Next

                ' These objects are merged into the subtree dictionary only after the first loop,
                ' so that dictionary is not changed while it is being enumerated.
                For Each objWorkObject As VeltaNoWorkObject In objSubLocationAssignedObjects.List
                    objSubStructure.Add(objWorkObject, "")
                Next

                For Each objSubObject As VeltaNoWorkObject In objSubStructure.List
                    Dim strCatalogueID As String = ""
                    If Not objSubObject.CatalogueIDProperty Is Nothing AndAlso objSubObject.ShouldPartsBeListedInBOMs() = True Then
                        ' IDs are trimmed and upper-cased. For example " ab-12 " and "AB-12" both
                        ' land in the bucket "AB-12". Parts with a blank ID, with no catalogue ID
                        ' property, or that should not be listed in BOMs are left out.
                        strCatalogueID = objSubObject.CatalogueIDProperty.GetValue(objSubObject).Trim.ToUpper
                        If Not strCatalogueID.Trim = "" Then
                            If Not objReturnedList.ContainsKey(strCatalogueID) Then
                                objReturnedList.Add(strCatalogueID, New VeltaNoDictionary)
                            End If
                            objReturnedList(strCatalogueID).Add(objSubObject, "")
                        End If
                    End If
                Next
            End If

            Return objReturnedList
        End Get
    End Property

#End Region

#Region "Functions & Sub Procedures"
    ''' <summary>
    ''' Clears only after the base reset succeeds; a False from the base is passed on and this
    ''' class's caches are left untouched.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False

        'Reseting the cashed Property Definitions and their values
        _CashedRequiresJunctionsPropertyDefinition = Nothing
        ' Clearing the value alone is enough to make the Name getter reload; its definition is
        ' kept.
        _CashedName = Nothing

        'Reseting the object links and child objects cash
        _UnassignedJunctions = Nothing
        _AssignedWorkObjects = Nothing
        _CashedChildrenTerminalStrips = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Runs when a property definition changes. Only the matching cached definition is cleared, so
    ''' only the getter that used it re-reads its value.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)

        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)

        If ReferencePropertyDefinition Is _CashedRequiresJunctionsPropertyDefinition Then
            _CashedRequiresJunctionsPropertyDefinition = Nothing
        End If

        If ReferencePropertyDefinition Is _CashedNamePropertyDefinition Then
            _CashedNamePropertyDefinition = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The junction and terminal strip caches are built from the direct children, so any child
    ''' added or removed invalidates both.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        _UnassignedJunctions = Nothing
        _CashedChildrenTerminalStrips = Nothing
    End Sub

    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        _UnassignedJunctions = Nothing
        _CashedChildrenTerminalStrips = Nothing
    End Sub

    ''' <summary>
    ''' The assigned objects come from relational links, so a link reset discards that cache.
    ''' </summary>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) Then Return False
        _AssignedWorkObjects = Nothing
        Return True
    End Function

    ''' <summary>
    ''' All function calls are handled by the base class.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Dim strElementaryFunctionCall As String = RibbonItem.GetElementaryFunctionCall
        MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        Return
    End Sub

    ''' <summary>
    ''' Cases are compared against upper-case names, so BaseQuery must arrive already upper-cased to
    ''' match. Unknown queries fall through to the base class, whose result replaces QueryResult.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim objList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "GETTERMINALSTRIPS"
                QueryResult.ResultList = GetTerminalStrips()
            Case "GetElementsWithNoLayout".ToUpper
                QueryResult.ResultList = GetElementsWithNoLayout()
            Case "GetLocatedElements".ToUpper
                QueryResult.ResultList = GetLocatedElements()
            Case "GetSingleWires".ToUpper
                QueryResult.ResultList = GetSingleWires()
            Case "GetLocationPartsList".ToUpper
                QueryResult.ResultList = GetLocationPartsList()
            Case "GetFuseList".ToUpper
                QueryResult.ResultList = GetFuseList()
            Case "IsSubLocationOf".ToUpper
                ' The location query is a query string rather than an object. The Boolean answer
                ' is written as the TRUE/FALSE string constants.
                Select Case IsSubLocationOf(QueryParameters.LocationQuery)
                    Case True
                        QueryResult(True) = VeltaNoObject.cstVeltaNoTRUE
                    Case Else
                        QueryResult(True) = VeltaNoObject.cstVeltaNoFALSE
                End Select
            Case "GetAllWires".ToUpper
                QueryResult.ResultList = GetAllWires()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' The result is decided by object containment through IsSubObjectOf. When
    ''' the two objects are the same, only IncludeItself decides the answer.
    ''' </summary>
    Public Function IsSubLocationOf(ByVal SourceLocation As VeltaNoLocation, Optional ByVal IncludeItself As Boolean = True) As Boolean
        ' A Nothing source is never a parent.
        If SourceLocation Is Nothing Then Return False
        If Me Is SourceLocation Then
            Select Case IncludeItself
                Case True
                    Return True
                Case Else
                    Return False
            End Select
        End If

        Return IsSubObjectOf(SourceLocation)
    End Function

    ''' <summary>
    ''' Runs LocationQuery from this object and uses only the first result, and only when that
    ''' result is a location. The temporary query result is removed before the check. A blank query,
    ''' an empty result, a non-location result or an exception during the check all give False.
    ''' </summary>
    Private Function IsSubLocationOf(ByVal LocationQuery As String) As Boolean
        If LocationQuery Is Nothing OrElse LocationQuery.Trim = "" Then Return False
        Dim objLocation As VeltaNoLocation = Nothing
        Dim objResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult
        objResult = ExecuteQuery(LocationQuery, objResult)
        If objResult.ResultList.Count > 0 Then objLocation = TryCast(objResult.ResultList(0), VeltaNoLocation)
        objResult.Remove()
        If objLocation Is Nothing Then Return False

        Try
            If IsSubLocationOf(objLocation) Then Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds on GetLocationPartsList. Class names are compared after trimming and upper-casing. A
    ''' fuse holder is listed itself, while a fuse is represented by its parent terminal and is
    ''' skipped when that parent is not a terminal. Any exception returns an empty list instead of a
    ''' partial one.
    ''' </summary>
    Private Function GetFuseList() As List(Of VeltaNoObject)
        Dim objReturnedList As New List(Of VeltaNoObject)

        Try
            Dim objLocationPartsList As List(Of VeltaNoObject) = GetLocationPartsList()
            For Each objFuseHolder As VeltaNoWorkObject In objLocationPartsList
                Select Case True
                    Case objFuseHolder.Class.Name.Trim.ToUpper = "FUSE HOLDER"
                        objReturnedList.Add(objFuseHolder)

                    Case objFuseHolder.Class.Name.Trim.ToUpper = "FUSE"
                        Dim FuseParentTerminal As VeltaNoTerminal = TryCast(objFuseHolder.Parent, VeltaNoTerminal)
                        If Not FuseParentTerminal Is Nothing Then
                            objReturnedList.Add(FuseParentTerminal)
                        End If

                End Select
            Next

        Catch ex As Exception
            objReturnedList = New List(Of VeltaNoObject)

        End Try

        Return objReturnedList
    End Function

    ''' <summary>
    ''' Filters the root's parts list to this location: the location itself, parts located directly
    ''' in it, and parts whose location is a sub-object of it. Parts with no location are skipped
    ''' before IsSubObjectOf is called on their LocatedIn. Any exception gives an empty list.
    ''' </summary>
    Private Function GetLocationPartsList() As List(Of VeltaNoObject)
        Dim objReturnedList As New List(Of VeltaNoObject)

        Try
            If RootWorkObject Is Nothing Then Return objReturnedList
            For Each objPartObject As VeltaNoWorkObject In RootWorkObject.GetPartsList

                Select Case True
                    Case objPartObject Is Me
                        objReturnedList.Add(objPartObject)

                    Case objPartObject.LocatedIn Is Nothing
                        Continue For

                    Case objPartObject.LocatedIn Is Me
                        objReturnedList.Add(objPartObject)

                    Case objPartObject.LocatedIn.IsSubObjectOf(Me)
                        objReturnedList.Add(objPartObject)

                End Select

            Next

        Catch ex As Exception
            objReturnedList = New List(Of VeltaNoObject)
        End Try

        Return objReturnedList
    End Function

    ''' <summary>
    ''' Keeps "Single wire" branches whose connected elements are all located exactly in this
    ''' location. An element in a sub-location excludes the wire, unlike GetAllWires. A branch with
    ''' no connected elements passes, because the inner loop never clears the flag.
    ''' </summary>
    Public Overrides Function GetSingleWires() As System.Collections.Generic.List(Of VeltaNoObject)
        Dim objReturnedList As New List(Of VeltaNoObject)
        If RootWorkObject Is Nothing Then Return objReturnedList

        For Each objEquipotential As VeltaNoEquipotential In RootWorkObject.GetEquipotentials(Nothing, False)
            For Each objNetBranch As VeltaNoNetBranch In objEquipotential.ChildrenNetBranches.List
                If objNetBranch.Class.IsSubClassOf("Single wire", True) = True Then
                    Dim blnGetThisWire As Boolean = True
                    For Each objLocatedObject As VeltaNoWorkObject In objNetBranch.GetConnectedElements.List
                        If objLocatedObject.LocatedIn IsNot Me Then
                            blnGetThisWire = False
                            Exit For
                        End If
                    Next
                    If blnGetThisWire = True Then objReturnedList.Add(objNetBranch)
                End If
            Next
        Next
        Return objReturnedList
    End Function

    ''' <summary>
    ''' Keeps a wire only when every connected port is located in this location or in one of its
    ''' sub-locations. A port with no location excludes the wire. A wire with no ports is kept.
    ''' Objects that do not implement the basic wire interface are ignored.
    ''' </summary>
    Public Overrides Function GetAllWires() As System.Collections.Generic.List(Of VeltaNoObject)
        Dim objReturnedList As New List(Of VeltaNoObject)
        If RootWorkObject Is Nothing Then Return objReturnedList

        For Each objBasicWire As VeltaNoObject In RootWorkObject.GetAllWires
            Dim objWire As VeltaNoInterfaces.IVeltaNoBasicWire = TryCast(objBasicWire, VeltaNoInterfaces.IVeltaNoBasicWire)
            If Not objWire Is Nothing Then
                Dim blnAddThisWire As Boolean = True
                For Each objPort As VeltaNoConnectionPort In objWire.ConnectedPorts.List
                    If objPort.LocatedIn Is Nothing OrElse objPort.LocatedIn.IsSubLocationOf(Me, True) = False Then
                        blnAddThisWire = False
                        Exit For
                    End If
                Next
                If blnAddThisWire = True Then
                    objReturnedList.Add(objBasicWire)
                End If
            End If
        Next

        Return objReturnedList
    End Function

    ''' <summary>
    ''' Returns the assigned work objects in the order given by
    ''' GetListOfSortedWorkObjectsByGraphicalPosition.
    ''' </summary>
    Private Function GetLocatedElements() As List(Of VeltaNoObject)
        Dim objReturnedList As New List(Of VeltaNoObject)
        Dim objSortedDictionary As VeltaNoDictionary = GetListOfSortedWorkObjectsByGraphicalPosition(AssignedWorkObjects)
        For Each objWorkObject As VeltaNoWorkObject In objSortedDictionary.List
            objReturnedList.Add(objWorkObject)
        Next
        Return objReturnedList
    End Function

    ''' <summary>
    ''' Walks from this location up through each ParentLocation. At every level it checks all parts
    ''' nested under the assigned objects and keeps "Work field classes" parts that have both a
    ''' catalogue ID and a quantity definition but no child layout.
    ''' </summary>
    Private Function GetElementsWithNoLayout() As List(Of VeltaNoObject)
        Dim objReturnedList As New List(Of VeltaNoObject)
        Dim objParentLocation As VeltaNoLocation = Me
        While Not objParentLocation Is Nothing
            For Each objWorkObject As VeltaNoWorkObject In objParentLocation.AssignedWorkObjects.List
                For Each objPartObject As VeltaNoWorkObject In objWorkObject.AllWorkObjects(Nothing, True).List
                    If Not objPartObject.Class Is Nothing AndAlso objPartObject.Class.IsSubClassOf("Work field classes", True) Then
                        If Not objPartObject.CatalogueIDProperty Is Nothing AndAlso Not objPartObject.QuantityPropertyDefinition Is Nothing Then
                            If objPartObject.ChildrenLayouts.Count = 0 Then
                                objReturnedList.Add(objPartObject)
                            End If
                        End If
                    End If
                Next
            Next
            objParentLocation = objParentLocation.ParentLocation
        End While

        Return objReturnedList
    End Function

    ''' <summary>
    ''' Copies the cached terminal strip dictionary into a plain list for query results.
    ''' </summary>
    Private Function GetTerminalStrips() As List(Of VeltaNoObject)
        Dim objReturnedList As New List(Of VeltaNoObject)
        For Each objTerminalStrip As VeltaNoTerminalStrip In ChildrenTerminalStrips.List
            objReturnedList.Add(objTerminalStrip)
        Next
        Return objReturnedList
    End Function

    ''' <summary>
    ''' Only works when the new part is also a location. The strips are copied to a list first,
    ''' because each cut changes the children and clears the cache being enumerated. Each strip is
    ''' cut and pasted separately, so the clipboard holds one strip at a time.
    ''' </summary>
    Public Overrides Sub TransfertPertinentChildrenToNewPart(ByVal NewPart As VeltaNoWorkObject)
        Dim objNewLocation As VeltaNoLocation = TryCast(NewPart, VeltaNoLocation)
        If objNewLocation Is Nothing Then Exit Sub
        Dim objOriginalTerminalStripsList As New List(Of VeltaNoTerminalStrip)
        For Each objTerminalStrip As VeltaNoTerminalStrip In Me.ChildrenTerminalStrips.List
            objOriginalTerminalStripsList.Add(objTerminalStrip)
        Next
        For Each objTerminalStrip As VeltaNoTerminalStrip In objOriginalTerminalStripsList
            objTerminalStrip.Cut(True)
            objNewLocation.Paste(True)
        Next
    End Sub

    ''' <summary>
    ''' An empty dictionary: a location has no ports to map.
    ''' </summary>
    Public Overrides Function RequiredPortsToMap() As VeltaNoDictionary
        Return New VeltaNoDictionary
    End Function

    ''' <summary>
    ''' Parent locations are processed first, and they add to the same dictionary. The result
    ''' therefore holds the layouts still to be placed for the whole LocatedIn chain up to this
    ''' location.
    ''' </summary>
    Public Overrides Function ElementsToLayout(ByVal SourceLayoutBlock As VeltaNoLayoutBlock, Optional ByVal CurrentlyListedLayouts As ElviNo.VeltaNoDictionary = Nothing) As ElviNo.VeltaNoDictionary
        If CurrentlyListedLayouts Is Nothing Then CurrentlyListedLayouts = New VeltaNoDictionary

        'Dealing with parent locations
        If Not Me.LocatedIn Is Nothing Then
            CurrentlyListedLayouts = Me.LocatedIn.ElementsToLayout(SourceLayoutBlock, CurrentlyListedLayouts)
        End If

        'Listing the sub layout blocks that should not break down to parts
        Dim objSkipLayouts As New HashSet(Of VeltaNoLayoutBlock)
        ' Every non-pin-out layout nested inside another layout anywhere in the root structure is
        ' skipped later, because it is placed along with its enclosing layout.
        If Not Me.RootWorkObject Is Nothing Then
            For Each objSubObject As VeltaNoWorkObject In Me.RootWorkObject.AllWorkObjects().List
                For Each objSubLayoutBlock As VeltaNoLayoutBlock In objSubObject.ChildrenLayouts.List
                    For Each objSubSubLayoutBlock As VeltaNoLayoutBlock In objSubLayoutBlock.SubLayouts.List
                        If objSubSubLayoutBlock.PinOutBlock = False Then
                            objSkipLayouts.Add(objSubSubLayoutBlock)
                        End If
                    Next
                Next
            Next
        End If

        For Each objSubObject As VeltaNoWorkObject In AllWorkObjects().List
            For Each objSubLayoutBlock As VeltaNoLayoutBlock In objSubObject.ChildrenLayouts.List
                Select Case True
                    Case objSubLayoutBlock Is SourceLayoutBlock
                        Continue For

                    ' Layouts owned by nested location objects are listed only when the source
                    ' layout belongs to this location itself. Both sides of And are always
                    ' evaluated, so SourceLayoutBlock must not be Nothing here.
                    Case TypeOf objSubObject Is VeltaNoLocation And Not SourceLayoutBlock.Parent Is Me
                        Continue For

                    ' A layout that already has an instance is placed already and is not listed
                    ' again.
                    Case Not objSubLayoutBlock.LayoutInstance Is Nothing
                        Continue For

                    Case objSkipLayouts.Contains(objSubLayoutBlock)
                        Continue For

                    Case objSubLayoutBlock.PinOutBlock
                        Continue For

                    Case Else
                        CurrentlyListedLayouts.Add(objSubLayoutBlock, "")

                End Select
            Next
        Next

        ' Assigned objects contribute layouts only when the owning work object is located under
        ' the same top-most location. For example, a part assigned here but located in another
        ' building's room is left out.
        For Each objAssociatedWorkObject As VeltaNoWorkObject In AssignedWorkObjects.List
            For Each objSubObject As VeltaNoWorkObject In objAssociatedWorkObject.AllWorkObjects(Nothing, True).List
                For Each objSubLayoutBlock As VeltaNoLayoutBlock In objSubObject.ChildrenLayouts.List
                    If Not objSubLayoutBlock.ParentWorkObject Is Nothing AndAlso Not objSubLayoutBlock.ParentWorkObject.LocatedIn Is Nothing Then
                        If objSubLayoutBlock.LayoutInstance Is Nothing Then
                            If Not objSkipLayouts.Contains(objSubLayoutBlock) AndAlso Not objSubLayoutBlock.PinOutBlock Then
                                If objSubLayoutBlock.ParentWorkObject.LocatedIn.TopMostLocation Is TopMostLocation Then
                                    CurrentlyListedLayouts.Add(objSubLayoutBlock, "")
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        Next

        Return CurrentlyListedLayouts
    End Function

    ''' <summary>
    ''' The first entry of the returned dictionary is always the temporary location;
    ''' RestoredSavedSubStructure relies on that order. The temporary location is created under the
    ''' same parent, so its constructor raises the parent's child-added event.
    ''' </summary>
    Public Overrides Function StoreSubStructure() As ElviNo.VeltaNoDictionary
        Dim objReturnedDictionary As New VeltaNoDictionary

        Dim objTempLocation As New VeltaNoLocation(Parent)
        objReturnedDictionary.Add(objTempLocation, "")

        'Cutting all terminal strips
        Session.ClipBoard.Clear()
        For Each objPart As VeltaNoWorkObject In AllWorkObjects.List
            Dim objTerminalStrip As VeltaNoTerminalStrip = TryCast(objPart, VeltaNoTerminalStrip)
            If Not objTerminalStrip Is Nothing Then objTerminalStrip.Cut(, True)
        Next
        'Pasting to the temporary part
        VeltaNoTerminalJunction.StackingOperationInProcess = True
        Dim objPastedObjects As List(Of VeltaNoObject) = objTempLocation.Paste(, , True)
        VeltaNoTerminalJunction.StackingOperationInProcess = False
        If Not objPastedObjects Is Nothing AndAlso objPastedObjects.Count > 0 Then
            For Each objPastedObject As VeltaNoObject In objPastedObjects
                objReturnedDictionary.Add(objPastedObject, "")
            Next
        End If
        Return objReturnedDictionary
    End Function

    Public Overrides Sub RestoredSavedSubStructure(ByVal StoredSubStructure As ElviNo.VeltaNoDictionary)
        ' Expects the dictionary produced by StoreSubStructure. Its first entry must be the
        ' temporary location, otherwise the call does nothing.
        If StoredSubStructure.Count = 0 Then Exit Sub
        Dim objTempLocation As VeltaNoLocation = TryCast(StoredSubStructure.List(0), VeltaNoLocation)
        If objTempLocation Is Nothing Then Exit Sub

        objTempLocation.ResetValidationStatus()
        ' Reverses StoreSubStructure: the strips are cut from the temporary location and pasted
        ' back into this one under the same stacking flag, and then the temporary location is
        ' deleted without confirmation.
        Session.ClipBoard.Clear()
        For Each objTerminalStrip As VeltaNoTerminalStrip In objTempLocation.ChildrenTerminalStrips.List
            objTerminalStrip.Cut(, True)
        Next
        VeltaNoTerminalJunction.StackingOperationInProcess = True
        Dim objNewClones As List(Of VeltaNoObject) = Me.Paste(, , True)
        VeltaNoTerminalJunction.StackingOperationInProcess = False
        'Paste into the parent work object

        'Delete the temporary part
        objTempLocation.DeleteObject(, False)
    End Sub

    ''' <summary>
    ''' A blank name returns the first existing strip. Otherwise WorkIDs are compared trimmed and
    ''' case-insensitively, so "x1" matches "X1 ". When nothing matches, a new "Terminal Strip" is
    ''' created, and its WorkID is set only when a name was given.
    ''' </summary>
    Public Function GetOrCreateTerminalStrip(Optional ByVal TerminalStripName As String = "") As VeltaNoTerminalStrip
        For Each objTerminalStrip As VeltaNoTerminalStrip In ChildrenTerminalStrips.List
            If TerminalStripName.Trim = "" Then Return objTerminalStrip
            If objTerminalStrip.WorkIDProperty.GetValue(objTerminalStrip).Trim.ToUpper = TerminalStripName.Trim.ToUpper Then Return objTerminalStrip
        Next

        Dim objNewTerminalStrip As VeltaNoTerminalStrip = CreateNewWorkObject(Me, "Terminal Strip", Nothing)
        If objNewTerminalStrip IsNot Nothing AndAlso Not TerminalStripName.Trim = "" Then objNewTerminalStrip.WorkIDProperty.SetValue(objNewTerminalStrip, TerminalStripName)
        Return objNewTerminalStrip
    End Function

    ''' <summary>
    ''' This location is seeded into the dictionary passed to AllWorkObjects, so its own layouts are
    ''' gathered along with those of every nested location. Layouts of non-location work objects are
    ''' not included.
    ''' </summary>
    Protected Overrides Function GetLocationsLayouts() As System.Collections.Generic.List(Of VeltaNoObject)
        Dim objReturnedList As New List(Of VeltaNoObject)

        Dim objSubStructure As New VeltaNoDictionary
        objSubStructure.Add(Me, "")
        objSubStructure = AllWorkObjects(objSubStructure)

        For Each objWorkObject As VeltaNoWorkObject In objSubStructure.List
            Dim objLocation As VeltaNoLocation = TryCast(objWorkObject, VeltaNoLocation)
            If Not objLocation Is Nothing Then
                For Each objLayout As VeltaNoLayoutBlock In objLocation.ChildrenLayouts.List
                    objReturnedList.Add(objLayout)
                Next
            End If
        Next

        Return objReturnedList
    End Function

    ''' <summary>
    ''' After the base reset, every terminal strip among the sub-objects is removed with
    ''' DeleteFromLoad.
    ''' </summary>
    Public Overrides Sub ResetPropertyValues(ByVal ForSaveAs As Boolean)
        MyBase.ResetPropertyValues(ForSaveAs)

        'Deleting all terminal strips for the catalogue entry
        For Each objSubObject As VeltaNoBaseObject In GetSubObjectsCollection(Me).List
            Dim objTerminalStrip As VeltaNoTerminalStrip = TryCast(objSubObject, VeltaNoTerminalStrip)
            If Not objTerminalStrip Is Nothing Then objTerminalStrip.DeleteFromLoad()
        Next
    End Sub

    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        ' The prompt appears only for a non-root location with an active UI, when confirmation is
        ' requested outside a cut and IsLocationUsed is True. Any answer other than Yes cancels
        ' the whole delete.
        If Me.IsRootObject = False Then
            If Session.ActiveUI IsNot Nothing Then
                If ConfirmationMessage = True AndAlso DeleteFromCutOperation = False Then
                    If IsLocationUsed() Then
                        If Session.ActiveUI.ShowMessage("You are about to delete a location.  Terminal strips, terminals and all panel layout view associated to that location will be deleted.<br><br>Do you wish to continue?", MessageBoxButtons.YesNo, MessageBoxIcon.Information) <> Windows.Forms.DialogResult.Yes Then Exit Sub
                    End If
                End If
            End If
        End If
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
    End Sub

    ''' <summary>
    ''' Checks in order of cost: first whether this location or any location under it has assigned
    ''' objects, then layouts in the location subtree, then terminal strips.
    ''' </summary>
    Public Function IsLocationUsed() As Boolean
        Dim blnLocationIsUsed As Boolean = False
        Dim objTestedLocations As New VeltaNoDictionary
        objTestedLocations.Add(Me, "")
        For Each objLocation As VeltaNoLocation In AllLocations(objTestedLocations).List
            If objLocation.AssignedWorkObjects.Count > 0 Then
                blnLocationIsUsed = True
                Exit For
            End If
        Next
        Select Case True
            Case blnLocationIsUsed = True
                Return True
            Case Me.GetLocationsLayouts.Count > 0
                Return True
            Case Me.AllTerminalStrips.Count > 0
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' When the sub-objects include any rail, wire duct or dimension object, a non-root location
    ''' asks for confirmation first. Declining returns False without calling the base Save.
    ''' </summary>
    Public Overrides Function Save(Optional ByVal Overwrite As Boolean = True, Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ShowMessageSavedOK As Boolean = True, Optional ByVal ForSaveAs As Boolean = False, Optional ByVal SkipReplace As Boolean = False) As Boolean
        Dim blnDisplayMessageSavingAs As Boolean = False
        For Each objSubObject As VeltaNoBaseObject In GetSubObjectsCollection(Me).List
            Select Case True
                Case TypeOf objSubObject Is VeltaNoRail
                    blnDisplayMessageSavingAs = True
                    Exit For

                Case TypeOf objSubObject Is VeltaNoWireDuct
                    blnDisplayMessageSavingAs = True
                    Exit For

                Case TypeOf objSubObject Is VeltaNoDimensionObject
                    blnDisplayMessageSavingAs = True
                    Exit For
            End Select
        Next
        If Not IsRootObject AndAlso blnDisplayMessageSavingAs Then
            If Session.ShowMessage("All <strong>rails</strong>, <strong>wire</strong> ducts and <strong>dimensions</strong> inserted on any of the location's layout <strong><u>will be included in the catalogue part structure.</u></strong><br><br>Do you wish to continue?", MessageBoxButtons.YesNo, MessageBoxIcon.Information) <> Windows.Forms.DialogResult.Yes Then Return False
        End If
        Return MyBase.Save(Overwrite, RaiseRefresh, ShowMessageSavedOK, ForSaveAs, SkipReplace)
    End Function

    ''' <summary>
    ''' Moves everything from this location into LocationToMergeWith and then deletes this location.
    ''' Merging with Nothing or with itself does nothing.
    ''' </summary>
    Public Sub MergeWith(ByVal LocationToMergeWith As VeltaNoLocation)
        If LocationToMergeWith Is Nothing OrElse LocationToMergeWith Is Me Then Exit Sub
        Try
            'Merging all Sub Locations
            Dim objChildLocationsToDelete As New VeltaNoDictionary(ChildrenLocations)
            For Each objChildLocation As VeltaNoLocation In objChildLocationsToDelete.List
                Dim objChildLocationToMergeWith As VeltaNoLocation = LocationToMergeWith.GetChildLocationByName(objChildLocation.Name)
                If Not objChildLocationToMergeWith Is Nothing Then
                    objChildLocation.MergeWith(objChildLocationToMergeWith)
                End If
            Next

            'Moving all terminal strips
            Session.ClipBoard.Clear()
            ' Every terminal strip is cut into the cleared clipboard first and then pasted into
            ' the target in one operation.
            Dim objTerminalStripsToDelete As New VeltaNoDictionary(AllTerminalStrips)
            For Each objTerminalStrip As VeltaNoTerminalStrip In objTerminalStripsToDelete.List
                objTerminalStrip.Cut(True, , True)
            Next
            LocationToMergeWith.Paste(, , True)

            'Locating all assigned parts to the new location
            For Each objAssignedWorkObject As VeltaNoWorkObject In AssignedWorkObjects.List
                objAssignedWorkObject.Locate(LocationToMergeWith)
            Next

            'Managing the represented work object of all of the locations representations
            Dim objRepresentationsToDelete As New VeltaNoDictionary(LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "Represents"))
            For Each objConnectedObject As VeltaNoObject In objRepresentationsToDelete.List
                Dim objWorkBlock As VeltaNoWorkBlock = TryCast(objConnectedObject, VeltaNoWorkBlock)
                Dim objAssociationBlock As VeltaNoAssociationBlock = TryCast(objConnectedObject, VeltaNoAssociationBlock)
                Select Case True
                    Case Not objWorkBlock Is Nothing
                        objWorkBlock.RepresentedWorkObject = LocationToMergeWith

                    Case Not objAssociationBlock Is Nothing
                        objAssociationBlock.RepresentedWorkObject = LocationToMergeWith

                End Select
            Next

            ' The delete runs without confirmation, because the merge has already moved the
            ' content. The Catch only rethrows, so a failure part way through is passed to the
            ' caller with the earlier steps left as they are.
            DeleteObject(, False)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Gathers the harness-represented ports of the direct children and of the assigned objects.
    ''' Only ports present as keys in the root's WireListByConnectedPorts, which means ports with a
    ''' wire, are kept. RootWorkObject must exist here.
    ''' </summary>
    Public Overrides Function GetPertinentHarnessRepresentedPorts() As ElviNo.VeltaNoDictionary
        Dim objReturnedDictionary As New VeltaNoDictionary

        For Each objWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            For Each objPort As VeltaNoConnectionPort In objWorkObject.GetPertinentHarnessRepresentedPorts.List
                If RootWorkObject.WireListByConnectedPorts.ContainsKey(objPort) Then
                    objReturnedDictionary.Add(objPort, "")
                End If
            Next
        Next

        For Each objWorkObject As VeltaNoWorkObject In AssignedWorkObjects.List
            For Each objPort As VeltaNoConnectionPort In objWorkObject.GetPertinentHarnessRepresentedPorts.List
                If RootWorkObject.WireListByConnectedPorts.ContainsKey(objPort) Then
                    objReturnedDictionary.Add(objPort, "")
                End If
            Next
        Next

        Return objReturnedDictionary
    End Function


#End Region

#Region "Super Classes Functions To Override"


#End Region

#Region "Private Properties"

    ''' <summary>
    ''' Backing fields for the lazy caches. A Nothing definition field means "reload on next read",
    ''' and the Boolean fields are valid only while their definition field is set.
    ''' </summary>
    Private _CashedRequiresJunctionsPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedRequiresJunctions As Boolean
    Private _CashedName As String
    Private _UnassignedJunctions As VeltaNoDictionary
    Private _AssignedWorkObjects As VeltaNoDictionary
    Private _CashedNamePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedChildrenTerminalStrips As VeltaNoDictionary
    Private _CashedTryMergeOnSystemUsePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedTryMergeOnSystemUse As Boolean

#End Region

End Class
