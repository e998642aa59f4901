''' <summary>
''' Derives the state of one work object in the hierarchy: its library, its enclosing component,
''' typed subsets of its children, flags stored on its class's property definitions, and the objects
''' to navigate to from it. Most getters fill a private cache on first read from the class's
''' property definitions or settings, or by filtering ChildrenWorkObjects by type. Setters write
''' through the definition or setting and then clear the matching cache or flag, so the next read
''' reloads from storage. The library and the current terminal strip are held on the root work
''' object, and non-root objects forward to it. The child-collection caches are filled only while
''' they are Nothing.
''' </summary>
<Serializable()> Public Class VeltaNoWorkObject
    Inherits VeltaNoObject

    Private ReturnOPRdefined As Boolean = False
    Private _ReturnOPR As VeltaNoOPR = Nothing

    Private FeedOPRdefined As Boolean = False
    Private _FeedOPR As VeltaNoOPR = Nothing

    ''' <summary>
    ''' Protected, so derived types share this cache. NavigationObjects builds it only while it is
    ''' Nothing, so setting it back to Nothing forces a rebuild on the next read.
    ''' </summary>
    Protected _CashedNavigationObjects As VeltaNoDictionary = Nothing

    Public Overrides Property CurrentLibrary() As VeltaNoLibrary
        Get
            ' Once a library is cached it is returned directly, and the stored setting is not read
            ' again for the lifetime of the object.
            If _CurrentLibrary IsNot Nothing Then
                Return _CurrentLibrary
            End If

            ' Only the root resolves a library. Every other object defers to its root (see the
            ' Else branch), so the whole tree uses one library.
            If IsRootObject Then
                'see if my class has a library work object index, if so, use this to instantiate the library
                If ([Class].IsSubClassOf("Project", True) OrElse _
                    [Class].IsSubClassOf("System", True)) Then
                    If _CurrentLibrary Is Nothing Then
                        ' The name is seeded with the environment default only when the object
                        ' has none stored, so a root Project or System keeps the library stored
                        ' with it.
                        Dim LibrarySetting = AddSetting("Current library Name", VeltaNoSetting.Types.Text, Environment.DefaultLibraryName, True, False, False, True)
                        ' Looks up the stored name through the environment. If no library has that
                        ' name, the fallback chain below is used.
                        _CurrentLibrary = Environment.GetLibraryByName(LibrarySetting.Value)
                        If _CurrentLibrary Is Nothing Then
                            'no default library defined ? 
                            If Environment IsNot Nothing Then
                                If Environment.CurrentLibrary IsNot Nothing Then
                                    ' Fallback order is the environment's current library first,
                                    ' then the first entry of Environment.Libraries. If both are
                                    ' missing, the field stays Nothing.
                                    _CurrentLibrary = Environment.CurrentLibrary
                                ElseIf Environment.Libraries.Count > 0 Then
                                    _CurrentLibrary = Environment.Libraries.Values(0)
                                End If
                            End If

                        End If
                        ' Assigning through the property setter writes the resolved library's name
                        ' back into the "Current library Name" setting, so the same library is
                        ' found on the next load. If nothing was resolved, the setter exits
                        ' without storing anything.
                        CurrentLibrary = _CurrentLibrary
                    End If
                Else
                    ' A root that is neither a Project nor a System subclass caches nothing. It
                    ' returns the environment's current library, or the session's when the
                    ' environment has none.
                    If Environment.CurrentLibrary Is Nothing Then
                        Return Session.CurrentLibrary
                    Else
                        Return Environment.CurrentLibrary
                    End If
                End If
                ' Reached only for a Project or System root. At this point the field holds the
                ' resolved library or Nothing.
                Return _CurrentLibrary
            Else
                If RootWorkObject Is Nothing Then
                    Return Nothing
                End If
                Return RootWorkObject.CurrentLibrary
            End If
        End Get
        Set(ByVal value As VeltaNoLibrary)
            ' A Nothing value is ignored, so the stored library name cannot be cleared through
            ' this setter.
            If value Is Nothing Then Exit Property
            If IsRootObject Then
                _CurrentLibrary = value
                ' The empty default applies only when the setting is created here. The name
                ' assignment below then overwrites it either way.
                Dim LibrarySetting = AddSetting("Current library Name", VeltaNoSetting.Types.Text, "", True)
                'if the library setting is already defined, overwrite the actual value with the parameter one, otherwise use the setting name
                LibrarySetting.Value = value.Name
            ElseIf RootWorkObject IsNot Nothing Then
                ' A non-root object with no root silently drops the value.
                RootWorkObject.CurrentLibrary = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Return the top-most child in the hierarchy that has been identified as a physical component 
    '''  i.e. one that has terminals next to it's parent (a 3phase induction motor might have it's windings 
    '''  represented by a component, but since it does not have any terminal next to it, the top-most level does not count.
    '''  Another way to put this is the top-most component is the first hierarchical level over the terminal level (if a terminal strip
    '''  object is defined, then the first component that has a terminal strip grand-parent)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TopMostComponent() As VeltaNoWorkObject
        Get
            ' The walk starts at Me, so Me is always tested once, even when it is the root.
            Dim AncestorWorkObject As VeltaNoWorkObject = Me
            Do
                ' Select Case True picks the first case whose condition is True, so the order of
                ' the tests matters.
                Select Case True
                    ' A Component or Cable qualifies only if its parent is a project, subproject,
                    ' system or graphical grouping, if its parent is a terminal strip, or if it is
                    ' itself a PLC Module. Example: a winding component under a motor component
                    ' under the project fails all three tests, the walk moves up, and the motor is
                    ' returned.
                    Case AncestorWorkObject.Class.IsSubClassOf("Component", True), _
                         AncestorWorkObject.Class.IsSubClassOf("Cable", True)
                        Select Case True
                            Case AncestorWorkObject.ParentWorkObject IsNot Nothing AndAlso AncestorWorkObject.ParentWorkObject.IsProjectOrSubProject
                                'this means that the parent of our ancestor work object is the project or subproject
                                'i.e. the ancestor work object is a component directly attached to the project or subproject 
                                Return AncestorWorkObject
                            Case AncestorWorkObject.ParentTerminalStrip IsNot Nothing
                                Return AncestorWorkObject
                            Case AncestorWorkObject.Class.IsSubClassOf("PLC Module", True)
                                Return AncestorWorkObject
                        End Select
                    ' Terminals, splices and grounds are returned at whatever level they are met,
                    ' with no check on their parent.
                    Case AncestorWorkObject.Class.IsSubClassOf("Terminal", True) 'component, terminal or quick connect are "components"
                        Return AncestorWorkObject
                    Case AncestorWorkObject.Class.IsSubClassOf("Splice", True) 'component, terminal or quick connect are "components"
                        Return AncestorWorkObject
                    Case AncestorWorkObject.Class.IsSubClassOf("Ground", True) 'component, terminal or quick connect are "components"
                        Return AncestorWorkObject
                End Select
                ' After moving up, the loop stops before the root is tested, or when the parent
                ' chain ends. Either way the result is Nothing.
                AncestorWorkObject = AncestorWorkObject.ParentWorkObject
            Loop While AncestorWorkObject IsNot Nothing AndAlso _
                Not AncestorWorkObject.IsRootObject
            'no component envelope, could be a free point connector or non reua electrical element
            Return Nothing
        End Get
    End Property


    Private _CashedChildrenWires As VeltaNoDictionary = Nothing
    Public ReadOnly Property ChildrenWires() As VeltaNoDictionary
        Get
            ' Built once from ChildrenWorkObjects, keeping only VeltaNoWire instances in child
            ' order. Each entry is added with an empty string as the second argument.
            If _CashedChildrenWires Is Nothing Then
                _CashedChildrenWires = New VeltaNoDictionary
                For Each ChildObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim ChildWire As VeltaNoWire = TryCast(ChildObject, VeltaNoWire)
                    If ChildWire IsNot Nothing Then
                        _CashedChildrenWires.Add(ChildWire, "")
                    End If
                Next
            End If
            If _CashedChildrenWires Is Nothing Then
                _CashedChildrenWires = New VeltaNoDictionary
            End If
            Return _CashedChildrenWires
        End Get
    End Property

    Private _CashedChildrenSpliceJunctions As VeltaNoDictionary = Nothing
    Public ReadOnly Property ChildrenSpliceJunctions() As VeltaNoDictionary
        Get
            ' Unlike the other child caches, this one is filtered from ConnectionPortGroups by the
            ' exact Type text "Splice junction", not by .NET type.
            If _CashedChildrenSpliceJunctions Is Nothing Then
                _CashedChildrenSpliceJunctions = New VeltaNoDictionary
                For Each ConnectionPortGroup As VeltaNoConnectionPortGroup In ConnectionPortGroups.List
                    If ConnectionPortGroup.Type = "Splice junction" Then
                        _CashedChildrenSpliceJunctions.Add(ConnectionPortGroup, "")
                    End If
                Next
            End If
            If _CashedChildrenSpliceJunctions Is Nothing Then
                _CashedChildrenSpliceJunctions = New VeltaNoDictionary
            End If
            Return _CashedChildrenSpliceJunctions
        End Get
    End Property

    ''' <summary>
    ''' A plain reference with no side effects. Whatever sets it is responsible for clearing it.
    ''' </summary>
    Private _TerminalStripBeingLayedOut As VeltaNoTerminalStrip = Nothing
    Public Property TerminalStripBeingLayedOut() As VeltaNoTerminalStrip
        Get
            Return _TerminalStripBeingLayedOut
        End Get
        Set(ByVal value As VeltaNoTerminalStrip)
            _TerminalStripBeingLayedOut = value

        End Set
    End Property

    'quick property function to check if the work object has an image property defined on their class
    '   (use for localeImage link displaying)
    Private _CashedImagePropertyDefinition As VeltaNoPropertyDefinition
    Public ReadOnly Property HasImageDefined() As Boolean
        Get
            ' Only the definition is cached; its value is read again on every call. When the class
            ' defines no "Image" property the lookup is repeated each time.
            If _CashedImagePropertyDefinition Is Nothing Then
                _CashedImagePropertyDefinition = [Class].PropertyDefinition("Image", True)
            End If
            If _CashedImagePropertyDefinition IsNot Nothing Then
                ' In VB, a Nothing string compares equal to "", so both an unset and an empty
                ' image value give False.
                If _CashedImagePropertyDefinition.GetValue(Me) <> "" Then
                    Return True
                End If
            End If

            Return False
        End Get
    End Property

    Public Property FeedOPR() As VeltaNoOPR
        Get
            Dim FeedOPRObject As VeltaNoOPR = Nothing
            ' The OPR is stored as a hierarchical path string and resolved through the session on
            ' each read. A path that does not resolve to a VeltaNoOPR gives Nothing.
            Dim FeedOPRSetting = GetSettingByName("FeedOPR")
            If FeedOPRSetting IsNot Nothing Then
                ' Only a VeltaNoOPR is accepted. An object of another type at the stored path is
                ' discarded by TryCast.
                FeedOPRObject = TryCast(Session.GetObjectByHierarchicalPath(FeedOPRSetting.Value), VeltaNoOPR)
            End If
            Return FeedOPRObject
        End Get
        Set(ByVal value As VeltaNoOPR)
            Dim FeedOPRsetting = GetSettingByName("FeedOPR")
            If FeedOPRsetting Is Nothing Then
                ' The setting is created on the first assignment, so reading before any assignment
                ' finds no setting and gives Nothing.
                FeedOPRsetting = AddSetting("FeedOPR", VeltaNoSetting.Types.VeltaNoObject, "", False)
            End If
            If value IsNot Nothing Then
                FeedOPRsetting.Value = value.HierarchicalPathByString
            Else
                ' Clearing stores an empty path rather than removing the setting.
                FeedOPRsetting.Value = ""
            End If
        End Set
    End Property


    Public Property ReturnOPR() As VeltaNoOPR
        Get
            Dim ReturnOPRObject As VeltaNoOPR = Nothing
            ' The OPR is stored as a hierarchical path string and resolved through the session on
            ' each read. A path that does not resolve to a VeltaNoOPR gives Nothing.
            Dim ReturnOPRSetting = GetSettingByName("ReturnOPR")
            If ReturnOPRSetting IsNot Nothing Then
                ' Same resolution as FeedOPR, but against the separate "ReturnOPR" setting, so
                ' feed and return are independent.
                ReturnOPRObject = TryCast(Session.GetObjectByHierarchicalPath(ReturnOPRSetting.Value), VeltaNoOPR)
            End If
            Return ReturnOPRObject
        End Get
        Set(ByVal value As VeltaNoOPR)
            Dim ReturnOPRsetting = GetSettingByName("ReturnOPR")
            If ReturnOPRsetting Is Nothing Then
                ' Created on first assignment, mirroring FeedOPR.
                ReturnOPRsetting = AddSetting("ReturnOPR", VeltaNoSetting.Types.VeltaNoObject, "", False)
            End If
            If value IsNot Nothing Then
                ReturnOPRsetting.Value = value.HierarchicalPathByString
            Else
                ReturnOPRsetting.Value = ""
            End If
        End Set
    End Property


    Private _CashedChildrenNets As VeltaNoDictionary = Nothing
    Public ReadOnly Property ChildrenNets() As VeltaNoDictionary
        Get
            If _CashedChildrenNets Is Nothing Then
                ' Keeps only the VeltaNoEquipotential children, in child order.
                _CashedChildrenNets = New VeltaNoDictionary
                For Each ChildObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim ChildEquipotential As VeltaNoEquipotential = TryCast(ChildObject, VeltaNoEquipotential)
                    If ChildEquipotential IsNot Nothing Then
                        _CashedChildrenNets.Add(ChildEquipotential, "")
                    End If
                Next
            End If
            If _CashedChildrenNets Is Nothing Then
                _CashedChildrenNets = New VeltaNoDictionary
            End If
            Return _CashedChildrenNets
        End Get
    End Property

    Private _CashedChildrenConnectors As VeltaNoDictionary = Nothing
    Public ReadOnly Property ChildrenConnectors() As VeltaNoDictionary
        Get
            If _CashedChildrenConnectors Is Nothing Then
                ' Keeps only the VeltaNoConnector children, in child order.
                _CashedChildrenConnectors = New VeltaNoDictionary
                For Each ChildObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim ChildConnector As VeltaNoConnector = TryCast(ChildObject, VeltaNoConnector)
                    If ChildConnector IsNot Nothing Then
                        _CashedChildrenConnectors.Add(ChildConnector, "")
                    End If
                Next
            End If
            If _CashedChildrenConnectors Is Nothing Then
                _CashedChildrenConnectors = New VeltaNoDictionary
            End If
            Return _CashedChildrenConnectors
        End Get
    End Property


    Private _CashedChildrenSystems As VeltaNoDictionary = Nothing
    Public ReadOnly Property ChildrenSystems() As VeltaNoDictionary
        Get
            If _CashedChildrenSystems Is Nothing Then
                ' Keeps only the VeltaNoSystem children, in child order.
                _CashedChildrenSystems = New VeltaNoDictionary
                For Each ChildObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim ChildSystem As VeltaNoSystem = TryCast(ChildObject, VeltaNoSystem)
                    If ChildSystem IsNot Nothing Then
                        _CashedChildrenSystems.Add(ChildSystem, "")
                    End If
                Next
            End If
            If _CashedChildrenSystems Is Nothing Then
                _CashedChildrenSystems = New VeltaNoDictionary
            End If
            Return _CashedChildrenSystems

        End Get
    End Property

    Private _CashedDefaultSheetSize As VeltaNoClass = Nothing
    Public ReadOnly Property DefaultSheetSize() As VeltaNoClass
        Get
            ' Looked up on every read. The property value is resolved as a hierarchical path and
            ' must point to a VeltaNoClass, otherwise Nothing is returned.
            Dim SheetSizeIDProperty = [Class].PropertyDefinition("Default sheet size")
            If SheetSizeIDProperty Is Nothing Then
                Return Nothing
            Else
                ' The value of the class's "Default sheet size" property, read for this object, is
                ' used as the path.
                Return TryCast(Session.GetObjectByHierarchicalPath(SheetSizeIDProperty.GetValue(Me)), VeltaNoClass)
            End If

        End Get
    End Property

    'caches the quantity property definition so that we dont have to instantiate the datatable every time a new quantity
    '   is requested or computed (there could be thousands of them visible on screen)
    Private _CashedQuantityPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Public ReadOnly Property QuantityPropertyDefinition() As VeltaNoPropertyDefinition
        Get
            If _CashedQuantityPropertyDefinition Is Nothing Then
                ' The class's "Quantity property" setting holds the name of the property
                ' definition that stores the quantity. For example, a setting value "Qty" makes
                ' the "Qty" definition the source.
                Dim QuantitySetting = [Class].GetOverloadedSettingByName("Quantity property")
                ' The definition is cached only once it is found. While the setting or the
                ' definition is missing, the lookup is repeated on each read.
                If QuantitySetting IsNot Nothing Then
                    _CashedQuantityPropertyDefinition = [Class].PropertyDefinition(QuantitySetting.Value)
                End If
            End If
            Return _CashedQuantityPropertyDefinition
        End Get
    End Property

    ''' <summary>
    ''' -1 marks "not yet computed". It is Protected, so a derived type can reset it to -1 to force
    ''' a reload. A stored quantity of -1 matches the marker and is therefore recomputed on every
    ''' read.
    ''' </summary>
    Protected _CashedQuantity As Integer = -1
    Public ReadOnly Property Quantity() As Integer
        Get
            If _CashedQuantity = -1 Then
                _CashedQuantityPropertyDefinition = QuantityPropertyDefinition
                If _CashedQuantityPropertyDefinition Is Nothing Then
                    ' Objects whose class names no quantity property count as one.
                    _CashedQuantity = 1
                Else
                    Try
                        ' CInt converts the stored text. "3" gives 3, and "2.5" gives 2 because of
                        ' banker's rounding. Non-numeric text throws and falls back to 1 below.
                        _CashedQuantity = CInt(_CashedQuantityPropertyDefinition.GetValue(Me))
                    Catch ex As Exception
                        _CashedQuantity = 1
                    End Try
                End If
            End If

            Return _CashedQuantity
        End Get
    End Property

    Private _CashedStoredOrderNumberPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedStoredOrderNumber As String = Nothing
    Public Property StoredOrderNumber() As String
        Get
            ' The value is read only when the definition cache is empty. The setter clears that
            ' cache, so the next read picks up the new value. Without a definition the result is
            ' "".
            If _CashedStoredOrderNumberPropertyDefinition Is Nothing Then
                _CashedStoredOrderNumberPropertyDefinition = [Class].PropertyDefinition("Stored order number")
                If _CashedStoredOrderNumberPropertyDefinition IsNot Nothing Then
                    _CashedStoredOrderNumber = _CashedStoredOrderNumberPropertyDefinition.GetValue(Me)
                Else
                    _CashedStoredOrderNumber = ""
                End If
            End If
            Return _CashedStoredOrderNumber
        End Get
        Set(ByVal value As String)
            _CashedStoredOrderNumberPropertyDefinition = [Class].PropertyDefinition("Stored order number")
            If _CashedStoredOrderNumberPropertyDefinition IsNot Nothing Then
                _CashedStoredOrderNumberPropertyDefinition.SetValue(Me, value)
            End If
            ' Clearing the definition here is what makes the getter reload
            ' _CashedStoredOrderNumber on its next call.
            _CashedStoredOrderNumberPropertyDefinition = Nothing
        End Set
    End Property

    Private _CashedModifyBuiltSystemPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedModifyBuiltSystem As Boolean = Nothing
    Public Property ModifyBuiltSystem() As Boolean
        Get
            If _CashedModifyBuiltSystemPropertyDefinition Is Nothing Then
                _CashedModifyBuiltSystemPropertyDefinition = [Class].PropertyDefinition("Modify built system")
                If _CashedModifyBuiltSystemPropertyDefinition IsNot Nothing Then
                    Dim StoredValue = _CashedModifyBuiltSystemPropertyDefinition.GetValue(Me)
                    ' Only the exact TRUE constant counts as True. Any other stored text,
                    ' including empty, gives False.
                    If StoredValue = VeltaNoObject.cstVeltaNoTRUE Then
                        _CashedModifyBuiltSystem = True
                    Else
                        _CashedModifyBuiltSystem = False
                    End If
                End If
            End If
            ' When the class has no "Modify built system" definition, this returns the field as it
            ' stands, initially False.
            Return _CashedModifyBuiltSystem
        End Get
        Set(ByVal value As Boolean)
            ' The value is stored as the VeltaNo TRUE/FALSE text constants, which the getter
            ' compares against.
            Dim ModifyBuiltSystemPropertyDefinition = [Class].PropertyDefinition("Modify built system")
            If ModifyBuiltSystemPropertyDefinition Is Nothing Then
            ElseIf value = True Then
                ModifyBuiltSystemPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoTRUE)
            Else
                ModifyBuiltSystemPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoFALSE)
            End If
            ' Resetting the definition cache makes the next get re-read the stored value.
            _CashedModifyBuiltSystemPropertyDefinition = Nothing
        End Set
    End Property


    Private _CashedGround As VeltaNoGround
    Private _GroundCashed As Boolean
    Public ReadOnly Property Ground() As VeltaNoGround
        Get
            ' Recomputed on every read by scanning Children, not just work-object children. The
            ' first VeltaNoGround found is returned, or Nothing if there is none.
            _CashedGround = Nothing
            For Each ChildObject As VeltaNoObject In Children.List
                _CashedGround = TryCast(ChildObject, VeltaNoGround)
                If _CashedGround IsNot Nothing Then
                    Exit For
                End If
            Next
            _GroundCashed = True
            Return _CashedGround
        End Get
    End Property

    Private _IsAssemblyCashed As Boolean = False
    Private _CashedIsAssembly As Boolean = False
    Public Property IsAssembly() As Boolean
        Get
            ' The flag, not the value, records whether the result is known. This allows a cached
            ' False.
            If _IsAssemblyCashed = False Then
                Dim AssemblyPropertyDefinition As VeltaNoPropertyDefinition
                AssemblyPropertyDefinition = [Class].PropertyDefinition("Assembly")
                ' A class without an "Assembly" definition is never an assembly, and the setter
                ' ignores writes for it.
                If AssemblyPropertyDefinition Is Nothing Then
                    _CashedIsAssembly = False
                Else
                    If AssemblyPropertyDefinition.GetValue(Me) = VeltaNoObject.cstVeltaNoTRUE Then
                        _CashedIsAssembly = True
                    Else
                        _CashedIsAssembly = False
                    End If
                End If
                _IsAssemblyCashed = True
            End If
            Return _CashedIsAssembly
        End Get
        Set(ByVal value As Boolean)
            Dim AssemblyPropertyDefinition As VeltaNoPropertyDefinition
            AssemblyPropertyDefinition = [Class].PropertyDefinition("Assembly")
            If AssemblyPropertyDefinition Is Nothing Then
            ElseIf value = True Then
                AssemblyPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoTRUE)
            Else
                AssemblyPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoFALSE)
            End If
            ' Clearing the flag makes the next get re-read the stored text instead of trusting the
            ' old cached value.
            _IsAssemblyCashed = False
        End Set
    End Property

    Public ReadOnly Property CanBeAssembly() As Boolean
        Get
            Dim AssemblyPropertyDefinition As VeltaNoPropertyDefinition
            AssemblyPropertyDefinition = [Class].PropertyDefinition("Assembly")
            ' True whenever the class defines "Assembly", whatever its current value.
            If AssemblyPropertyDefinition Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    'property linking an assembly object to it's virtual parts component
    Private _CashedVirtualPartPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedVirtualPart As Boolean = False
    Private _VirtualPartCashed As Boolean = False
    Public Overridable Property VirtualPart() As Boolean
        Get
            If Not _VirtualPartCashed Then
                _CashedVirtualPartPropertyDefinition = [Class].PropertyDefinition("Virtual part")
                ' Returns early without setting _VirtualPartCashed, so a class lacking "Virtual
                ' part" repeats the lookup on every read.
                If _CashedVirtualPartPropertyDefinition Is Nothing Then
                    Return False
                End If
                If _CashedVirtualPartPropertyDefinition.GetValue(Me) = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedVirtualPart = True
                Else
                    _CashedVirtualPart = False
                End If
                _VirtualPartCashed = True
            End If
            Return _CashedVirtualPart
        End Get
        Set(ByVal value As Boolean)
            _CashedVirtualPartPropertyDefinition = [Class].PropertyDefinition("Virtual part")
            If _CashedVirtualPartPropertyDefinition Is Nothing Then
                Exit Property
            ElseIf value = True Then
                _CashedVirtualPartPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoTRUE)
            Else
                _CashedVirtualPartPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoFALSE)
            End If
            ' Clearing the flag forces the getter to re-read the value that was just written.
            _VirtualPartCashed = False
        End Set
    End Property


    Public Overrides ReadOnly Property IsCorrupted() As Boolean
        Get
            ' Before loading has been resolved the object is never reported as corrupted.
            ' Afterwards it is corrupted if the base class says so or if no class is attached.
            If LoadResolved = False Then
                Return False
            ElseIf MyBase.IsCorrupted Then
                Return True
            ElseIf _Class Is Nothing Then
                Return True
            End If
            Return False
        End Get
    End Property

    Private _ChildrenLayouts As VeltaNoDictionary = Nothing
    Public ReadOnly Property ChildrenLayouts() As VeltaNoDictionary
        Get
            If _ChildrenLayouts Is Nothing Then
                ' Keeps only the VeltaNoLayoutBlock children. FirstLayoutBlock,
                ' SubElementsToLayout and NavigationObjects all read from this cache.
                _ChildrenLayouts = New VeltaNoDictionary
                For Each ChildObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim ChildLayout As VeltaNoLayoutBlock = TryCast(ChildObject, VeltaNoLayoutBlock)
                    If ChildLayout IsNot Nothing Then
                        _ChildrenLayouts.Add(ChildLayout, "")
                    End If
                Next
            End If
            If _ChildrenLayouts Is Nothing Then
                _ChildrenLayouts = New VeltaNoDictionary
            End If
            Return _ChildrenLayouts
        End Get
    End Property

    'property that will return if the catalogue element can be saved or not.
    '   this propery is useful as because we cannot save elements that miss templates
    Public Overridable ReadOnly Property AllowSave() As Boolean
        Get
            ' Saving is decided entirely by the class.
            Return [Class].AllowSave
        End Get
    End Property

    Private _CashedExistingProperties As VeltaNoDictionary = Nothing
    Public ReadOnly Property ExistingProperties() As VeltaNoDictionary
        Get
            If _CashedExistingProperties Is Nothing Then
                ' The loop repeats the whole build when the enumeration is modified while it
                ' runs. Any other failure clears the cache and is rethrown.
                Do
                    Try
                        _CashedExistingProperties = New VeltaNoDictionary
                        For Each ChildObject In Children.List
                            Dim ChildProperty As VeltaNoProperty
                            ChildProperty = TryCast(ChildObject, VeltaNoProperty)
                            If ChildProperty IsNot Nothing Then
                                If ChildProperty IsNot Nothing Then
                                    If ChildProperty.Name IsNot Nothing Then
                                        Dim FormattedName As String
                                        ' The key is the property name with spaces removed. For
                                        ' example, "Stored order number" is keyed as
                                        ' "Storedordernumber".
                                        FormattedName = ChildProperty.Name.Replace(" ", "")
                                        _CashedExistingProperties.Add(ChildProperty, FormattedName)
                                    End If
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        'it's possible that while enumerating the properties we get a modification from a 
                        'remote script that sets, listing has already started.
                        _CashedExistingProperties = Nothing
                        If Not TypeOf ex Is InvalidOperationException Then
                            Throw ex
                        End If
                        ' Each retry starts from a new, empty dictionary, so entries from an
                        ' interrupted pass are not kept.
                        Continue Do
                    End Try
                    Exit Do
                Loop
            End If
            Return _CashedExistingProperties

        End Get
    End Property

    Public Overridable ReadOnly Property ParentTerminalStrip() As VeltaNoTerminalStrip
        Get
            ' Only the immediate parent is checked. A terminal strip higher up gives Nothing.
            Return TryCast(Parent(False), VeltaNoTerminalStrip)
        End Get
    End Property

    Public Overridable ReadOnly Property NavigationObjects() As VeltaNoDictionary
        Get
            If _CashedNavigationObjects Is Nothing Then
                _CashedNavigationObjects = New VeltaNoDictionary
                Try
                    'the default case will be the linked work blocks...
                    For Each LinkedWorkBlock As VeltaNoWorkBlock In LinkedWorkBlocks.List
                        ' Final order of the list: linked work blocks, sorted by global graphical
                        ' position, with the first priority block moved to the front, followed by
                        ' layout instances and layout representations.
                        _CashedNavigationObjects.Add(LinkedWorkBlock, "")
                    Next

                    'HOTFIX for the cases when we are navigated objects on accessories 
                    'they define their navigation on the unit and if we reverse they will 
                    'have several shortcuts as they will linke dot the unit
                    If _CashedNavigationObjects.Count = 0 Then
                        If [Class].IsSubClassOf("Accessory", True) Then
                            ' The fallback applies only to accessories that have no linked work
                            ' blocks of their own. It borrows the blocks of the unit found above
                            ' them.
                            Dim ParentUnit = FirstWorkFieldObjectWithIDUp(False)
                            If ParentUnit IsNot Nothing Then
                                For Each LinkedWorkBlock As VeltaNoWorkBlock In ParentUnit.LinkedWorkBlocks.List
                                    _CashedNavigationObjects.Add(LinkedWorkBlock, "")
                                Next
                            End If
                        End If
                    End If

                    'then move the graphical elements to the end of the dictionary
                    _CashedNavigationObjects = VeltaNoGraphicalObject.SortGraphicalObjectsBasedOnGlobalGraphicalPosition(_CashedNavigationObjects)

                    ' Every entry is cast to VeltaNoGraphicalElement here. A non-graphical entry
                    ' throws, and the catch below then leaves the navigation list empty.
                    For Each GraphicalObject As VeltaNoGraphicalElement In _CashedNavigationObjects.List
                        If GraphicalObject.PriorityBlock Then
                            _CashedNavigationObjects.Move(_CashedNavigationObjects.List.IndexOf(GraphicalObject), 0)
                            ' Exit For is required because Move changes the list being enumerated.
                            ' Only the first priority block found is brought to the front.
                            Exit For
                        End If
                    Next

                    'then add the shortcuts links that we might have to the page
                    For Each LayoutBlock As VeltaNoLayoutBlock In ChildrenLayouts.List
                        'if we have defined a shortcut link, use it to add it to the navigation objects
                        If LayoutBlock.LayoutInstance IsNot Nothing Then
                            'if we have both a layout instance pointing towards something and a
                            'layoutrepresentation to represent it, both will act as be shortcuts per design
                            _CashedNavigationObjects.Add(LayoutBlock.LayoutInstance, "")
                        Else
                            'HOT FIX for when the layout is the 3 deltas cable rep on the TS object
                            If ParentTerminalStrip IsNot Nothing Then
                                ' When a layout block has no instance, the parent terminal strip's
                                ' layout instances are added instead. This is repeated for each
                                ' such block, so the same instance can be added more than once.
                                For Each TSLayoutBlock As VeltaNoLayoutBlock In ParentTerminalStrip.ChildrenLayouts.List
                                    If TSLayoutBlock.LayoutInstance IsNot Nothing Then
                                        _CashedNavigationObjects.Add(TSLayoutBlock.LayoutInstance, "")
                                    End If
                                Next
                            End If

                        End If
                        'also include it's representation as
                        'a navigation object (for the ctrl+clic action)
                        For Each LayoutRepresentation As VeltaNoLayoutRepresentation In LayoutBlock.LayoutRepresentations.List
                            ' Representations are added for every layout block, whether or not it
                            ' has an instance.
                            _CashedNavigationObjects.Add(LayoutRepresentation, "")
                        Next
                    Next


                Catch ex As Exception
                    ' On any failure the cache becomes an empty dictionary. Because it is no
                    ' longer Nothing, it is not rebuilt on later reads.
                    _CashedNavigationObjects = New VeltaNoDictionary

                End Try
            End If
            Return _CashedNavigationObjects
        End Get
    End Property

    Public Overrides ReadOnly Property AllowAssembly() As Boolean
        Get
            ' Delegates to the class.
            Return [Class].AllowAssembly
        End Get
    End Property

    'boolean used while synchronisaing the catalogue ID property with the file path
    Private _SynchronisingCatalogueIDWithFilePath As Boolean = False
    Public Property SynchronisingCatalogueIDWithFilePath() As Boolean
        Get
            Return _SynchronisingCatalogueIDWithFilePath
        End Get
        Set(ByVal bValue As Boolean)
            ' A plain flag. This code attaches no behaviour to it.
            _SynchronisingCatalogueIDWithFilePath = bValue
        End Set
    End Property

    'if true, then the catalogue file path propeties will be displayed grayed out
    Public Overridable ReadOnly Property CatalogueIDFrozen() As Boolean
        Get
            ' The base type never freezes the catalogue ID; derived types may override this.
            Return False
        End Get
    End Property

    Public ReadOnly Property ParentClassCatalogue() As VeltaNoClassCatalogue
        Get
            ' Only the immediate parent is checked. Displayed uses this to decide whether a FALSE
            ' catalogue flag hides the object.
            Return TryCast(Parent(False), VeltaNoClassCatalogue)
        End Get
    End Property

    Public Overridable ReadOnly Property ChildrenGenericChannels() As VeltaNoDictionary
        Get
            ' Built anew on every call, with no cache. It holds the port groups that report
            ' IsRequiredByPLCWizard.
            Dim ChildrenGenericChannelsResult As New VeltaNoDictionary
            For Each ConnectionPortGroup As VeltaNoConnectionPortGroup In ConnectionPortGroups.List
                If ConnectionPortGroup.IsRequiredByPLCWizard Then
                    ChildrenGenericChannelsResult.Add(ConnectionPortGroup, "")
                End If
            Next
            Return ChildrenGenericChannelsResult
        End Get
    End Property
    Public ReadOnly Property IsGround() As Boolean
        Get
            ' Unlike TopMostComponent, this call passes no second argument to IsSubClassOf.
            If [Class].IsSubClassOf("Ground") Then
                Return True
            End If
            Return False
        End Get
    End Property

    Protected _CashedSubElementsToLayout As VeltaNoDictionary = Nothing
    Public Overridable ReadOnly Property SubElementsToLayout() As VeltaNoDictionary
        Get
            If _CashedSubElementsToLayout Is Nothing Then
                _CashedSubElementsToLayout = New VeltaNoDictionary
                For Each ChildWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                    ' A child qualifies only when it has exactly one layout block and that block
                    ' has no LayoutInstance. Children with zero or several layout blocks are left
                    ' out.
                    If ChildWorkObject.ChildrenLayouts.Count = 1 Then
                        Dim ChildLayoutBlock As VeltaNoLayoutBlock = CType(ChildWorkObject.ChildrenLayouts.List(0), VeltaNoLayoutBlock)
                        If ChildLayoutBlock.LayoutInstance Is Nothing Then
                            _CashedSubElementsToLayout.Add(ChildWorkObject, "")
                        End If
                    End If

                Next
            End If
            Return _CashedSubElementsToLayout
        End Get
    End Property


    Public Function InitialiseNewTerminalStrip(Optional ByVal RootObjectLocations As List(Of VeltaNoLocation) = Nothing) As VeltaNoTerminalStrip
        ' Only a root object can create a terminal strip. For any other object, Nothing is
        ' returned and nothing is created.
        If Not IsRootObject Then
            Return Nothing
        End If
        Dim RootWorkObjectLocation As VeltaNoLocation = Nothing
        If RootObjectLocations IsNot Nothing AndAlso _
           RootObjectLocations.Count > 0 Then
            ' Only the first location of the supplied list is used; the rest are ignored.
            RootWorkObjectLocation = RootObjectLocations.Item(0)
        Else
            For Each ChildWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                RootWorkObjectLocation = TryCast(ChildWorkObject, VeltaNoLocation)
                If RootWorkObjectLocation IsNot Nothing Then Exit For
            Next
            If RootWorkObjectLocation Is Nothing Then
                ' With no location supplied and no location child, a new "Location" is created
                ' under Me, so the strip always has a location parent.
                RootWorkObjectLocation = CType(CreateNewWorkObject(Me, "Location"), VeltaNoLocation)
            End If
        End If

        ' The new strip is stored on the root as its current terminal strip, and the return reads
        ' it back through CurrentTerminalStrip.
        RootWorkObject.CurrentTerminalStrip = CType(CreateNewWorkObject(RootWorkObjectLocation, "Terminal Strip"), VeltaNoTerminalStrip)
        Return CurrentTerminalStrip
    End Function

    Private _CashedFirstLayoutBlock As VeltaNoLayoutBlock
    Private _FirstLayoutBlockCashed As Boolean = False
    Public ReadOnly Property FirstLayoutBlock() As VeltaNoLayoutBlock
        Get
            If _FirstLayoutBlockCashed = False Then
                If ChildrenLayouts.Count > 0 Then
                    _CashedFirstLayoutBlock = CType(ChildrenLayouts.List(0), VeltaNoLayoutBlock)
                End If
                ' The flag is set even when there are no layout blocks. Once checked, the result
                ' stays fixed for the life of this object.
                _FirstLayoutBlockCashed = True
            End If
            Return _CashedFirstLayoutBlock
        End Get
    End Property

    Public Overridable ReadOnly Property IsTagFrozenPropertyDisplayed() As Boolean
        Get
            Dim TagFrozenPropertyDefinition = [Class].PropertyDefinition("Tag frozen")
            If TagFrozenPropertyDefinition Is Nothing Then
                Return False
            End If
            ' Without a "Tag frozen" definition the property is treated as not displayed.
            Return TagFrozenPropertyDefinition.IsVisibleProperty

        End Get
    End Property

    Public ReadOnly Property IOSelectionQuery() As VeltaNoExplorerQuery
        Get
            'find the Project class
            Dim ProjectClass = Environment.GetClassByName("Project")
            ' Queries are always taken from the Project class, not from this object's class.
            ' Without a Project class there is no query.
            If ProjectClass Is Nothing Then
                Return Nothing
            End If
            Dim IOSelectionQuerySetting = [Class].GetOverloadedSettingByName("IO Selection query")
            If IOSelectionQuerySetting Is Nothing Then
                ' With no "IO Selection query" setting, the Project class's "UnassignedIOs" query
                ' is used.
                Return ProjectClass.AllClassQueries()("UnassignedIOs")
            End If
            ' A setting that names a query the Project class does not have gives Nothing.
            If ProjectClass.AllClassQueries().ContainsKey(IOSelectionQuerySetting.Value) Then
                Return ProjectClass.AllClassQueries()(IOSelectionQuerySetting.Value)
            End If
            Return Nothing

        End Get
    End Property

    Private _CashedIsProjectOrSubProject As Boolean
    Private _IsProjectOrSubProjectCashed As Boolean = False
    Public ReadOnly Property IsProjectOrSubProject() As Boolean
        Get
            If Not _IsProjectOrSubProjectCashed Then
                _CashedIsProjectOrSubProject = False
                ' Project, System and Graphical grouping subclasses all count. The result is
                ' cached, including the False given when no class is attached.
                If [Class] Is Nothing Then
                    _CashedIsProjectOrSubProject = False
                ElseIf [Class].IsSubClassOf("Project", True) Then
                    _CashedIsProjectOrSubProject = True
                ElseIf [Class].IsSubClassOf("System", True) Then
                    _CashedIsProjectOrSubProject = True
                ElseIf [Class].IsSubClassOf("Graphical grouping", True) Then
                    _CashedIsProjectOrSubProject = True
                Else
                    _CashedIsProjectOrSubProject = False
                End If
                _IsProjectOrSubProjectCashed = True
            End If
            Return _CashedIsProjectOrSubProject
        End Get
    End Property

    Public Overridable ReadOnly Property ShouldRenumber(ByVal ReferenceWorkObject As VeltaNoWorkObject) As Boolean
        Get
            ' The base type always renumbers, whatever reference object is passed.
            Return True
        End Get
    End Property

    Public Overrides Property Displayed() As Boolean
        Get
            Try

                'first check if the object itself is marked as 
                Dim BaseDisplayed As Boolean = MyBase.Displayed
                ' A False from the base is returned as it is. The catalogue flag can only hide an
                ' object that the base would show.
                If BaseDisplayed Then
                    If _CashedDisplayedPropertyDefinition Is Nothing Then
                        _CashedDisplayedPropertyDefinition = [Class].PropertyDefinition("Displayed in catalogue")
                        If _CashedDisplayedPropertyDefinition IsNot Nothing Then
                            Dim VisibleInCatalogue = _CashedDisplayedPropertyDefinition.GetValue(Me)
                            If VisibleInCatalogue = VeltaNoObject.cstVeltaNoTRUE Then
                                _CashedDisplayed = True
                            Else
                                ' A value other than TRUE hides the object only when its parent is
                                ' a class catalogue. Elsewhere it stays visible.
                                If ParentClassCatalogue IsNot Nothing Then _CashedDisplayed = False Else _CashedDisplayed = True
                            End If
                        Else
                            'not defined as a property so default to true
                            _CashedDisplayed = BaseDisplayed
                        End If
                    End If
                    ' The session switch ShowHiddenCatalogueParts shows hidden catalogue parts
                    ' without changing the cached value.
                    Return _CashedDisplayed Or Session.ShowHiddenCatalogueParts
                Else
                    Return BaseDisplayed
                End If
            Catch ex As Exception
                ' Any exception while resolving visibility makes the object hidden.
                Return False
            End Try
        End Get
        Set(ByVal value As Boolean)
            ' The comparison uses the full getter. With ShowHiddenCatalogueParts on, the getter
            ' already returns True for a hidden part, so setting True exits here without storing
            ' anything.
            If value = Displayed Then Exit Property
            _CashedDisplayedPropertyDefinition = [Class].PropertyDefinition("Displayed in catalogue")
            If _CashedDisplayedPropertyDefinition IsNot Nothing Then
                If value = True Then
                    _CashedDisplayedPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoTRUE)
                Else
                    _CashedDisplayedPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoFALSE)
                End If
            End If
            ' Clearing the definition cache forces the getter to recompute _CashedDisplayed from
            ' the value just written.
            _CashedDisplayedPropertyDefinition = Nothing
        End Set
    End Property

    'property used as a shortcut to build the work tree while the dropdown
    '   on a project is up
    Private Shared _NumberedItem As VeltaNoWorkObject = Nothing
    ''' <summary>
    ''' Shared, so a single value is visible to every instance in the process.
    ''' </summary>
    Public Shared Property NumberedItem() As VeltaNoWorkObject
        Get
            Return _NumberedItem
        End Get
        Set(ByVal value As VeltaNoWorkObject)
            _NumberedItem = value
        End Set
    End Property

    Public Overridable ReadOnly Property IsLocatable() As Boolean
        Get
            ' An object is locatable only when its class names a quantity property and it is not a
            ' Project subclass.
            If QuantityPropertyDefinition Is Nothing Then
                Return False
            End If
            'also allow self-locating only if the object is not the project or one of it's subclass
            If [Class] IsNot Nothing AndAlso _
                [Class].IsSubClassOf("Project") Then
                Return False
            End If
            Return True
        End Get
    End Property

    'the most sinmple way is to define that we can work on the object
    Public Overridable ReadOnly Property CanBeLocated() As Boolean
        Get
            If [Class] Is Nothing Then
                Return False
            Else
                ' Delegates to the class. An object with no class cannot be located.
                Return [Class].CanBeLocated
            End If
        End Get
    End Property

    'by default, let's suppose that these elements can not be disassembled from their location
    ' (while the system is in a future state)
    Public Overridable ReadOnly Property CanBeUnlocated() As Boolean
        Get
            If [Class] Is Nothing Then
                Return False
            Else
                ' Delegates to the class, with the same rule for an object that has no class.
                Return [Class].CanBeUnlocated
            End If
        End Get
    End Property

    Private _ShowWorkIDValueOnChildrenSubPartsPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedShowWorkIDValueOnChildrenSubParts As Boolean = False
    Public ReadOnly Property ShowWorkIDValueOnChildrenSubParts() As Boolean
        Get
            ' The value is read only once, when the definition is first found. When the class
            ' lacks the definition, False is returned and the lookup is retried on the next read.
            If _ShowWorkIDValueOnChildrenSubPartsPropertyDefinition Is Nothing Then
                If [Class] Is Nothing Then
                    Return False
                End If
                _ShowWorkIDValueOnChildrenSubPartsPropertyDefinition = [Class].PropertyDefinition("Show Work ID value on sub-parts")
                If _ShowWorkIDValueOnChildrenSubPartsPropertyDefinition Is Nothing Then
                    Return False
                End If
                'read that property's defaultvlaue to set it's value
                Dim Value = _ShowWorkIDValueOnChildrenSubPartsPropertyDefinition.GetValue(Me)
                ' Only the exact TRUE constant gives True.
                If Value = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedShowWorkIDValueOnChildrenSubParts = True
                Else
                    _CashedShowWorkIDValueOnChildrenSubParts = False
                End If
            End If
            Return _CashedShowWorkIDValueOnChildrenSubParts
        End Get
    End Property
End Class
