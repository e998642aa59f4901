Imports System.Xml
Imports System.Drawing
Imports WW
Imports WW.Cad.Model
Imports WW.Cad.Model.Entities
Imports WW.Cad.Drawing

Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject

#Region " Properties "

#Region " Backend Properties "
    ''' <summary>
    ''' This field is shared by every instance and is excluded from serialization.
    ''' </summary>
    <NonSerialized()>
    Public Shared _LastUsedPartsQueriedObject As VeltaNoWorkObject = Nothing
#End Region

#Region " ID Property "
    Protected _WorkIdPropertyCashed As Boolean = False
    Protected _CashedWorkIdPropertyDefinition As VeltaNoInterfaces.IVeltaNoValueHolder

    Public ReadOnly Property WorkIDProperty As VeltaNoInterfaces.IVeltaNoValueHolder
        Get
            ' The result is cached even when it is Nothing. If Class is Nothing, the method
            ' returns before the flag is set, so the lookup is retried on the next call.
            If _WorkIdPropertyCashed = False Then
                _CashedWorkIDPropertyDefinition = Nothing

                'Return No ID Properties if work class is Nothing()
                If Me.Class Is Nothing = True Then Return Nothing

                ' The "Id Property" setting holds the name of a property definition. It is
                ' used only if the class really defines that property.
                Dim IDPropertySetting As VeltaNoSetting = Me.Class.GetOverloadedSettingByName("Id Property")
                If IDPropertySetting Is Nothing = False Then

                    'Get Id Property
                    If Me.Class.AllPropertyDefinitions.ContainsKey(IDPropertySetting(True)) = True Then
                        _CashedWorkIDPropertyDefinition = Me.Class(IDPropertySetting(True))
                    End If
                End If

                'Cash results
                _WorkIdPropertyCashed = True
            End If

            Return _CashedWorkIdPropertyDefinition
        End Get
    End Property
#End Region

#Region " CatalogueID Property "
    Protected _CatalogueIDPropertyCashed As Boolean = False
    Protected _CashedCatalogueIDPropertyDefinition As VeltaNoInterfaces.IVeltaNoValueHolder

    Public ReadOnly Property CatalogueIDProperty As VeltaNoInterfaces.IVeltaNoValueHolder
        Get
            Try
                ' If the lookup throws, for example when Class is Nothing, the flag stays
                ' False. Nothing is returned, and the lookup is retried on the next call.
                If Not _CatalogueIDPropertyCashed Then
                    _CashedCatalogueIDPropertyDefinition = Me.Class(Me.Class.CatalogueIndexPropertyName)
                    _CatalogueIDPropertyCashed = True
                End If

            Catch ex As Exception
                _CashedCatalogueIDPropertyDefinition = Nothing
            End Try

            Return _CashedCatalogueIDPropertyDefinition
        End Get
    End Property
#End Region


#End Region

#Region " Constructor "
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' The order matters. The object is first mapped or initialised, and a creation error stops
    ''' everything. Then initial values are applied, root objects are made configurable, the
    ''' catalogue item is auto-assigned, and finally the parent is notified.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal ClassName As String, Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing, Optional ByVal OverwriteRevisionStatus As Boolean = False, Optional ByVal Currentenvironment As VeltaNoEnvironment = Nothing)
        MyBase.New(Parent, IsSystem, [ReadOnly], True, GraphicalContext, OverwriteRevisionStatus)

        If ReferenceWorkBlock Is Nothing Then
            ' NoRenumber keeps its default here, so a non-root object is renumbered during
            ' initialisation.
            InitialiseWorkObject(ClassName, , Currentenvironment)
        Else

            'Map with Work Block
            MapWithWorkBlock(ReferenceWorkBlock)
        End If

        'Return Nothing if an error occured
        If CreationError = True Then Exit Sub

        'Set Initial Values of properties
        InitialisePropertiesIfRequired()

        'Make Configurable if root Object
        If Me.IsRootObject = True Then Me.MakeConfigurable()

        ' Records this object as the session's last created object, when a session exists.
        If Session IsNot Nothing Then Session.LastCreatedObject = Me

        'Assign Catalogue Item from CatalogueID PRoperty Default Value.
        AutoAssignCatalogueItemFromCatalogueIDpropertyDefaultValue()


        'Raise EventChildAdded to parent object (if exit) -- only for external
        'objects which are not created through a derivedclass like VeltaNocable
        If FromDerivedClass = False Then
            ' When FromDerivedClass is True, the child-added event is not raised here. It is
            ' raised only after catalogue auto-assignment has run.
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

#Region "Backend"
#Region " Mapping WorkBlock (+Children)"
    ''' <summary>
    ''' Map this object with a referenced WorkBlock including all sub parts
    ''' </summary>
    ''' <param name="ReferenceWorkBlock"></param>
    ''' <remarks></remarks>
    Public Function MapWithWorkBlock(ByVal ReferenceWorkBlock As VeltaNoWorkBlock, Optional ByVal NoRenumber As Boolean = False, Optional ByRef OverrideItemStructure As VeltaNoWorkBlock.OverrideItemStructureStatuses = VeltaNoWorkBlock.OverrideItemStructureStatuses.Undefined) As VeltaNoRelationalLink

        'Create Link between associated Object and WorkBLock
        Dim Link As VeltaNoRelationalLink = Nothing
        ' A block that represents another object is a cross-configuration block. This object
        ' is initialised from the block's class with renumbering deferred, and then linked to
        ' the block. Renumbering happens once at the end unless NoRenumber is set.
        If ReferenceWorkBlock.RepresentedWorkObject IsNot Me Then
            'The referencing worl block is no linked with this object (cross-configuration)

            If ReferenceWorkBlock.WorkObjectClass Is Nothing = True Then
                ' A foreign block with no class gives Nothing. In that case no ports, port
                ' groups or children are mapped.
                Return Nothing
            Else
                'The work block is linked to a Class which was not created on this object. It probably comes from a foreign machine.
                'Create the object with the same structure.
                InitialiseWorkObject(ReferenceWorkBlock.WorkObjectClass.Name, True)
                If Me.CreationError = True Then Return Nothing

                Link = ReferenceWorkBlock.LinkWithWorkObject(Me)
            End If
        Else

            'Get existing Link
            Dim ExistingRELATIONALLINKS As VeltaNoDictionary = Me.GetLinksWithObject(ReferenceWorkBlock)

            ' Only the first existing link is used. If there is none, Link stays Nothing and
            ' is passed to port mapping, and a Nothing result from either port mapping stops
            ' the whole mapping.
            If ExistingRELATIONALLINKS.Count() > 0 Then Link = ExistingRELATIONALLINKS.List.Item(0)
        End If

        'Map Connection Port Groups
        If MapConnectionPortGroups(ReferenceWorkBlock, Link, OverrideItemStructure) = Nothing Then Return Nothing

        'Map Connection Ports
        If MapConnectionPorts(ReferenceWorkBlock, Link, OverrideItemStructure) = Nothing Then Return Nothing

        'Map with Sub Work blocks
        For Each ChildWorkBlock As VeltaNoWorkBlock In ReferenceWorkBlock.ChildrenWorkBlocks.List

            'Apply only if sub work block is represented
            If ChildWorkBlock.RepresentedWorkObject Is Nothing Then Continue For

            'Initialise Child Work object
            Dim ChildClassName As String = ""
            If ChildWorkBlock.WorkObjectClass IsNot Nothing Then ChildClassName = ChildWorkBlock.WorkObjectClass.Name

            'Get ClassAccording to   Class Name
            Dim SubClass As VeltaNoClass = Environment.GetClassByName(ChildClassName)
            ' The child's constructor receives ChildWorkBlock and maps itself through
            ' MapWithWorkBlock, so the whole block tree is mapped recursively. Children whose
            ' class is not found in the environment are skipped silently.
            If SubClass Is Nothing = False Then
                'Simply Create the object with class name (Mapping will be made in the certor)
                Dim ChildWorkObject As New VeltaNoWorkObject(Me, ChildClassName, ChildWorkBlock)
            End If
        Next

        'Renumber Unconfigured path Children
        If NoRenumber = False Then Renumber()

        Return Link
    End Function
#End Region


#End Region

    ''' <summary>
    ''' Returns False when the environment has no class of that name. _Class is then left as
    ''' Nothing.
    ''' </summary>
    Protected Function AssignClass(ByVal ClassName As String) As Boolean
        _Class = Me.Environment.GetClassByName(ClassName)
        If _Class Is Nothing = False Then
            'Exit successFully
            Return True
        Else
            'Exit with error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only initial values that are not blank after trimming are written. Class must be set,
    ''' which the constructor ensures by stopping on CreationError first.
    ''' </summary>
    Protected Overridable Sub InitialisePropertiesIfRequired()
        'Being MultiThreading ready, see Initialisation of PArent class property for Reference
        For Each CurrentPropertyDefinition As VeltaNoPropertyDefinition In Me.Class.AllPropertyDefinitions.List
            If CurrentPropertyDefinition.InitialValue.Trim <> "" Then
                CurrentPropertyDefinition.SetValue(Me, CurrentPropertyDefinition.InitialValue, True)
            End If
        Next

    End Sub

    Private Sub InitialiseWorkObject(ByVal ClassName As String, Optional ByVal NoRenumber As Boolean = False, Optional ByVal CurrentEnvironment As VeltaNoEnvironment = Nothing)
        Try
            'Assign Environment
            If CurrentEnvironment Is Nothing Then
                CurrentEnvironment = Me.Session.Environment
            End If
            ' The environment name is the environment folder relative to
            ' CurrentEnvironmentsPath, minus the separator. For a path of root\Envs and a file
            ' of root\Envs\Std\env.x it gives Std. If the file is outside that path, Substring
            ' throws and the object is marked as a creation error.
            _Environment = CurrentEnvironment

            'Assign Expected Work object Environment Name
            _EnvironmentName = IO.Directory.GetParent(_Environment.FilePath).FullName.Substring(Me.Session.CurrentEnvironmentsPath.Length + 1)

            'Define WorkObjectClass
            If AssignClass(ClassName) = False Then
                ' An unknown class name fails creation. Callers check CreationError rather
                ' than an exception.
                _CreationError = True
                Exit Sub
            End If

            'Make This Object Configurable if it is an external object
            If VeltaNoTypeTest(Me.Parent, GetType(VeltaNoSession)) = True Then Me.MakeConfigurable()

            'Number The object (Renumby can not be afected on internal objects which have a parent objecct yet
            If Me.IsRootObject = True Then
                ' Root objects are always renumbered for the catalogue, whatever NoRenumber
                ' says.
                Me.RenumberForCatalogue()

            Else
                'Renumber the new Object
                If NoRenumber = False Then
                    Me.Renumber()
                End If

            End If
        Catch ex As Exception
            ' Any exception during initialisation marks the object as a creation error.
            _CreationError = True
        End Try
    End Sub

    ''' <summary>
    ''' This method may replace this object under its parent with a catalogue item. It does this
    ''' only when there is a parent work object, a class catalogue, a catalogue ID property and
    ''' a non-blank ID value.
    ''' </summary>
    Private Sub AutoAssignCatalogueItemFromCatalogueIDpropertyDefaultValue()
        ' Every failure is swallowed, and the object then stays as created.
        Try
            'Parent work object Must Be Defined
            If Me.ParentWorkObject Is Nothing Then Exit Sub


            'Catalogue Class Must Be Defines
            If Me.Class Is Nothing OrElse Me.Class.Catalogue Is Nothing Then Exit Sub

            'CatalogueIDProperty must exist
            If CatalogueIDProperty Is Nothing Then Exit Sub

            'CatalogueItem ID  value must be defined
            Dim CatalogueItemID As String = CatalogueIDProperty.GetValue(Me).Trim

            'First Check Thatt PartID is not empty
            If CatalogueItemID = "" Then Exit Sub

            'If Catalogue Contention isn't loaded we don't want to load it by autoassigning Catalogue item.
            Dim TemporaryWorkObjectFromCatalogue As VeltaNoWorkObject = Nothing
            ' When the catalogue content is loaded, the item is taken from it. Otherwise only
            ' the single item file is loaded, so the whole catalogue content is not loaded as
            ' a side effect.
            Select Case Me.Class.Catalogue.ContentLoaded
                Case True
                    TemporaryWorkObjectFromCatalogue = Me.Class.Catalogue.CatalogueItem(CatalogueItemID)

                Case False
                    'Create Temporary object and Replace
                    Dim ObjectFullPath As String = Me.Class.Catalogue.Path & System.IO.Path.DirectorySeparatorChar & VeltaNoFileSystem.ReplaceSystemCharactersWithUnderscore(CatalogueItemId) & VeltaNoObject.cstVeltaNoFileExtension
                    ' The file path is the catalogue path, a directory separator, the ID
                    ' passed through ReplaceSystemCharactersWithUnderscore, and the object
                    ' file extension.
                    TemporaryWorkObjectFromCatalogue = VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Me.Class.Catalogue, ObjectFullPath)

            End Select

            'Replace This object with new one linked to catalogue
            If TemporaryWorkObjectFromCatalogue Is Nothing = False Then
                ' After this call, this instance may no longer be the child held by the
                ' parent.
                Me.ParentWorkObject.ReplaceChildWithCatalogueItem(Me, TemporaryWorkObjectFromCatalogue)
            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region " Properties "

    Public Overridable ReadOnly Property [Class]() As VeltaNoClass
        Get
            Return _Class
        End Get
    End Property

#Region "Base properties"

    Public Overrides ReadOnly Property DefaultQuery() As VeltaNoExplorerQuery
        Get
            Return Me.Class.ClassInstanceDefaultQuery
        End Get
    End Property

    Public Overrides ReadOnly Property IconName() As String
        Get
            ' An object that came from a file and is not resolved yet has its structure loaded
            ' before Class is read.
            If Me.FilePath.Trim <> "" And Me.LoadResolved = False Then
                Dim TemporaryObject As VeltaNoObject = VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Me, Me.FilePath, False, "", False, True)
            End If

            Return Me.Class.IconName
        End Get
    End Property


    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get

            ' Set up storage for the ID
            Dim ID As String = ""
            Try
                ' With no class, the label is empty. Any exception below also gives an empty
                ' label.
                If Me.Class Is Nothing Then Return ""
                Dim IsAccesoryClass As Boolean = Me.Class.IsSubClassOf("Accessory")

                'Parent Object
                Dim ParentObject As VeltaNoWorkObject = Me.ParentWorkObject
                If ParentObject Is Nothing OrElse ParentObject.WorkIDProperty Is Nothing OrElse ParentObject.IsRootObject Then
                    ParentObject = Nothing


                End If


                'Cast parent As terminal (for possible terminal strip cross-reference along with accessory class
                Dim ParentTerminal As VeltaNoTerminal = TryCast(Me.Parent, VeltaNoTerminal)

                ' An accessory under a terminal that sits on a strip is labelled with the
                ' strip label and the terminal index, for example "X1 - 3".
                If ParentTerminal Is Nothing = False AndAlso IsAccesoryClass = True Then
                    If ParentTerminal.ParentTerminalStrip Is Nothing = False Then
                        Return ParentTerminal.ParentTerminalStrip.DisplayedLabel(False) & " - " & ParentTerminal.TerminalIndex()
                    End If
                End If


                Dim DefaultIDProperty As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing


                Dim ObjectToReadFrom As VeltaNoWorkObject = Me


                Dim WorkObjectCable As VeltaNoCable = TryCast(Me.Parent, VeltaNoCable)
                ' The rules below apply only when the parent is a work object. Otherwise the
                ' catalogue ID property of this object is used.
                If VeltaNoTypeTest(Me.Parent, GetType(VeltaNoWorkObject)) = True Then

                    If True = (WorkObjectCable IsNot Nothing) Then

                        'If Parent is a cable, 
                        'return the CVG PN of the cable is is referencing the part parent (label/safety)
                        If WorkObjectCable.IsRootObject = False Then
                            ObjectToReadFrom = WorkObjectCable
                            DefaultIDProperty = WorkObjectCable.WorkIDProperty

                            'If Parent is a cable, and Cable is root object,
                            'return  the part number of the cable
                        Else
                            DefaultIDProperty = CatalogueIDProperty

                        End If

                    ElseIf True = (Me.WorkIDProperty Is Nothing) Then
                        ' With no ID property, the label is the class name followed by the
                        ' label of the first ancestor that has an ID. An example is "Label
                        ' (K1)". This is returned directly, without any extended parent label.
                        ID = Me.Class.Name
                        'If there's no Obj id property, it means that object is a label or sticker, return directly here the tag name from standard. (see below + left side include tag name + right catalogue number on catalogue label)
                        Dim ParentOfObjectToReadFrom As VeltaNoWorkObject = Me.FirstWorkFieldObjectWithIDUp()
                        If ParentOfObjectToReadFrom IsNot Nothing Then ID &= " (" & ParentOfObjectToReadFrom.DisplayedLabel(False) & ")"


                        Return ID

                    ElseIf True = (Me.FirstWorkFieldObjectWithIDUp IsNot Nothing AndAlso (Me.FirstWorkFieldObjectWithIDUp.IsRootObject = False)) Then
                        'If object is connector catalogue item, then return catalogue ID

                        DefaultIDProperty = Me.FirstWorkFieldObjectWithIDUp.WorkIDProperty
                        ' The ID is read from that ancestor, not from this object.
                        ObjectToReadFrom = Me.FirstWorkFieldObjectWithIDUp

                    ElseIf True = (Me.CatalogueIDProperty IsNot Nothing) Then
                        DefaultIDProperty = Me.CatalogueIDProperty
                    Else
                        DefaultIDProperty = Me.Class("Class name")
                    End If

                    'Override with class name in case Default ID Property is empty (ex connection)
                    If DefaultIDProperty Is Nothing OrElse DefaultIDProperty.GetValue(ObjectToReadFrom).Trim = "" Then
                        ' An empty ID value falls back to the "Class name" property, so
                        ' connections and similar objects still get a label.
                        DefaultIDProperty = Me.Class("Class name")
                    End If
                Else
                    DefaultIDProperty = CatalogueIDProperty
                End If

                'Get ID From SelectedDefault ID Properties
                If DefaultIDProperty Is Nothing = False Then
                    ID = DefaultIDProperty.GetValue(ObjectToReadFrom)

                    'If Catalogue default id label is has been used, put class name before ID Value, except for new project
                    If Me.IsRootObject = False AndAlso DefaultIDProperty Is Me.CatalogueIDProperty Then
                        ' A non-root object labelled by catalogue ID gets the class name in
                        ' front, as in "Relay (R-100)". The reference comparison works because
                        ' CatalogueIDProperty returns a cached instance.
                        ID = Me.Class.Name & " (" & ID & ")"
                    End If

                End If


                'Check for parent object overload for extended label property
                Dim ParentExtendedLabel As String = ""

                ' An extended label puts the parent's label and " - " in front, except when
                ' this object or its parent is the root.
                If UseExtendedLabel And Me.IsRootObject = False Then
                    If Me.Parent IsNot Nothing AndAlso Me.Parent.IsRootObject = False Then ParentExtendedLabel = Me.Parent.DisplayedLabel & " - "
                End If

                'Also return the Default Class Label or the object, but only if parent objects returs an erron
                Return ParentExtendedLabel & ID
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The label is built recursively from the parent chain, stopping below the root or at
    ''' DisplayedParent. For example, it gives "A-B-C" with the default separator. The separator
    ''' is added only after a non-blank parent label.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabelV2(Optional ByVal DisplayedParent As VeltaNoObject = Nothing, Optional ByVal UseExtendedLabel As Boolean = True, Optional ByVal Separator As String = "-") As String
        Get
            Dim FirstLevelLabel As String = GetFirstLevelDisplayedLabel()
            Dim ParentLabel As String = ""
            If UseExtendedLabel Then
                ParentLabel = GetParentDisplayedLabel(DisplayedParent, Separator)
                If ParentLabel.Trim <> "" Then ParentLabel &= Separator
            End If

            Return ParentLabel & FirstLevelLabel
        End Get
    End Property

    Public Overridable Function GetFirstLevelDisplayedLabel() As String
        ' For non-root objects, the class DisplayedLabelValue query is tried first. A blank
        ' result falls through to the rules below.
        If [IsRootObject] = False AndAlso Me.Class IsNot Nothing Then
            Dim UseToDisplay = Me.Class.DisplayedLabelValue
            If UseToDisplay.Trim <> "" Then
                Dim ReturnedValue As String = ""
                VeltaNoSetting.SharedProcessQueriesForValue(Me, UseToDisplay, ReturnedValue, False)
                'No need add (Me) in SharedProcessQueriesForValue because me is null in a part-->connection


                If ReturnedValue.Trim <> "" Then
                    Return ReturnedValue
                End If


            End If
        End If


        Select Case True
            ' A root object uses its catalogue ID, then its class name, and finally an empty
            ' string.
            Case Me.IsRootObject
                'Return Catalogue Number if not empty
                Dim InitialPartID = ""
                If Me.Class IsNot Nothing Then InitialPartID = Me.Class.Name
                Dim PartId As String = ""
                If Me.CatalogueIDProperty IsNot Nothing Then PartId = Me.CatalogueIDProperty.GetValue(Me)

                Select Case True
                    Case PartId.Trim <> ""
                        Return PartId
                    Case InitialPartID.Trim <> ""
                        Return InitialPartID
                    Case Else
                        Return ""
                End Select

            Case True = (Me.WorkIDProperty IsNot Nothing)
                Return Me.WorkIDProperty.GetValue(Me)
            Case True = (Me.Class IsNot Nothing)
                Return Me.Class.Name
            Case Else
                Return MyBase.DisplayedLabelV2()
        End Select

    End Function


    Public Overridable Function GetParentDisplayedLabel(Optional DisplayedParent As VeltaNoObject = Nothing, Optional ByVal Separator As String = "-") As String
        Dim ReturnedLabel As String = ""

        ' The cases are checked in order: Parent Is Nothing comes before Parent.IsRootObject,
        ' so that the parent is never read when it is absent. Stopping at DisplayedParent
        ' makes the label relative to it.
        Select Case True
            Case Me.IsRootObject
            Case Me.Parent Is Nothing
            Case Me.Parent.IsRootObject
            Case Me.Parent Is DisplayedParent

            Case Else
                ReturnedLabel = Me.Parent.DisplayedLabelV2(DisplayedParent,,Separator)
        End Select

        Return ReturnedLabel
    End Function

    Public Overrides ReadOnly Property ExplorerQueries(Optional ByVal QueriesSoFar As Dictionary(Of String, VeltaNoExplorerQuery) = Nothing) As Dictionary(Of String, VeltaNoExplorerQuery)
        Get
            If QueriesSoFar Is Nothing Then QueriesSoFar = New Dictionary(Of String, VeltaNoExplorerQuery)

            ' The base queries are collected first, and then the class adds its own queries to
            ' them.
            Dim BaseQueries As Dictionary(Of String, VeltaNoExplorerQuery) = MyBase.ExplorerQueries(QueriesSoFar)
            Return Me.Class.AllClassQueries(BaseQueries)
        End Get
    End Property

    ''' <summary>
    ''' The environment is resolved in this order: the cached value, the name taken from
    ''' FullFilePathOnLoad, the stored _EnvironmentName, and then the session default. The
    ''' result is then cached.
    ''' </summary>
    Public Overrides ReadOnly Property Environment(Optional ByVal LoadIfEmpty As Boolean = True) As VeltaNoEnvironment
        Get
            If _Environment IsNot Nothing Then
                Return _Environment
            Else
                Dim PathEnvironmentName As String = VeltaNoEnvironment.GetEnvironmentNameFromPath(FullFilePathOnLoad)

                Select Case True
                    Case PathEnvironmentName.Trim <> ""
                        _Environment = Session.GetEnvironment(PathEnvironmentName, True)
                    Case _EnvironmentName IsNot Nothing AndAlso _EnvironmentName.Trim <> ""
                        _Environment = Session.GetEnvironment(_EnvironmentName, True)
                    Case Else
                        _Environment = Session.Environment(True)
                End Select

                Return _Environment
            End If
        End Get
    End Property

    ''' <summary>
    ''' This field is excluded from serialization. After deserialization, Class is Nothing until
    ''' it is assigned again.
    ''' </summary>
    <System.NonSerialized()>
    <System.Xml.Serialization.XmlIgnore()>
    Protected _Class As VeltaNoClass

#End Region

#Region " WorkIDFrozen Property "
    Protected _CashedWorkIDFrozenPropertyDefinition As VeltaNoInterfaces.IVeltaNoValueHolder

    Public Property WorkIDFrozen() As Boolean
        Get
            'Get the Me as it can't be nulll
            _CashedWorkIDFrozenPropertyDefinition = Me.Class("Tag frozen")


            If _CashedWorkIDFrozenPropertyDefinition Is Nothing Then Return False

            ' Only the exact cstVeltaNoTRUE value counts as frozen. Any other value, or a
            ' missing property, reads as False.
            Select Case _CashedWorkIDFrozenPropertyDefinition.GetValue(Me)
                Case cstVeltaNoTRUE
                    Return True
            End Select

            Return False
        End Get
        Set(ByVal value As Boolean)
            'Default Value
            If value = Me.WorkIDFrozen Then Exit Property

            Select Case value
                Case True
                    ' Unlike the getter, the setter reads "Tag frozen" without a Nothing
                    ' check, so the class must define that property.
                    Me.Class("Tag frozen").SetValue(Me, cstVeltaNoTRUE, True)

                Case Else
                    Me.Class("Tag frozen").SetValue(Me, cstVeltaNoFalse, True)

            End Select
        End Set
    End Property

#End Region

#Region " LinkedWorkblocks Property "
    Protected _LinkedWorkBlocksCashed As Boolean = False
    Protected _CashedLinkedWorkBlocks As VeltaNoDictionary

    Public ReadOnly Property LinkedWorkBlocks() As VeltaNoDictionary
        Get
            'Check if we need to land the dictionary
            'Default dictionary never gets invalid
            If _LinkedWorkBlocksCashed = False Then
                _CashedLinkedWorkBlocks = New VeltaNoDictionary

                'Browse the object's linkedobjects
                For Each LinkedObject As VeltaNoBaseObject In Me.LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "Represents").List

                    'Try to cast them in workblocks
                    Dim WorkBlock As VeltaNoWorkBlock = TryCast(LinkedObject, VeltaNoWorkBlock)

                    'Add the object if is is a workblock
                    If WorkBlock Is Nothing = False Then _CashedLinkedWorkBlocks.Add(LinkedObject)
                Next

                'Update the cashing boolean
                _LinkedWorkBlocksCashed = True
            End If


            Return _CashedLinkedWorkBlocks
        End Get

    End Property
#End Region

#Region " CrossReferenceWorkBlocks Property "
    Protected _CashedCrossReferenceWorkBlocks As VeltaNoDictionary

    Public ReadOnly Property CrossReferenceWorkBlocks() As VeltaNoDictionary
        Get
            ' The list holds the top component's own blocks plus the blocks of every accessory
            ' work object inside it. It stays cached until the field is set back to Nothing.
            If _CashedCrossReferenceWorkBlocks Is Nothing Then
                If Me.TopMostComponent Is Nothing = True Then
                    _CashedCrossReferenceWorkBlocks = New VeltaNoDictionary
                Else
                    _CashedCrossReferenceWorkBlocks = New VeltaNoDictionary(Me.TopMostComponent.LinkedWorkBlocks)

                    'Get all work objects of the top most component
                    Dim AllWorkObjects As VeltaNoDictionary = Me.TopMostComponent.AllWorkObjects
                    ' Every work object in the component must have a Class, because
                    ' IsSubClassOf is called on it.
                    For Each WorkObject As VeltaNoWorkObject In AllWorkObjects.List

                        'Query cross reference only if it is an accessory work object
                        If WorkObject.Class.IsSubClassOf("Accessory") = True Then

                            'Add work blocks linked to this work object
                            For Each WorkBlock As VeltaNoWorkBlock In WorkObject.LinkedWorkBlocks.List
                                _CashedCrossReferenceWorkBlocks.Add(WorkBlock)
                            Next
                        End If
                    Next
                End If


            End If

            Return _CashedCrossReferenceWorkBlocks
        End Get
    End Property

#End Region

#Region " ListItemBlock Property "
    Protected _ListItemBlockCashed As Boolean = False
    Protected _CashedListItemBlock As VeltaNoListItem

    Public ReadOnly Property ListItemBlock() As VeltaNoListItem
        Get
            ' The first list item child is cached. If there is none, Nothing is cached too,
            ' and the children are not scanned again.
            If _ListItemBlockCashed = False Then
                'Check if pne of the children is a VeltaNoListItem
                For Each ChildObject As VeltaNoObject In Children.List

                    'Try to cast them in workblocks
                    Dim ListitemBlockObject As VeltaNoListItem = TryCast(ChildObject, VeltaNoListItem)

                    'Add the object if is is a workblock
                    If ListitemBlockObject Is Nothing = False Then
                        _CashedListItemBlock = ListitemBlockObject

                        'Exit Loop
                        Exit For
                    End If
                Next

                'Update Cashing booElean
                _ListItemBlockCashed = True
            End If


            Return _CashedListItemBlock
        End Get
    End Property

#End Region

#Region " Child Connection Ports Property "
    Protected _CashedConnectionPorts As VeltaNoDictionary
    Public ReadOnly Property ConnectionPorts As VeltaNoDictionary
        Get
            ' Caching depends on the field being Nothing, so setting it to Nothing forces a
            ' rebuild. Only direct children are scanned.
            If _CashedConnectionPorts Is Nothing Then
                _CashedConnectionPorts = New VeltaNoDictionary

                'Check if pne of the children is a VeltaNoListItem
                For Each ChildObject As VeltaNoObject In Children.List

                    'Try to cast them in workblocks
                    Dim Port As VeltaNoConnectionPort = TryCast(ChildObject, VeltaNoConnectionPort)

                    'Add the object if is is a workblock
                    If Port Is Nothing = False Then _CashedConnectionPorts.Add(Port)

                Next

            End If

            Return _CashedConnectionPorts
        End Get

    End Property
#End Region

#Region " Child Connection Port Groups Property "
    Protected _CashedConnectionPortGroups As VeltaNoDictionary
    Public ReadOnly Property ConnectionPortGroups As VeltaNoDictionary
        Get
            ' Caching depends on the field being Nothing, so setting it to Nothing forces a
            ' rebuild. Only direct children are scanned.
            If _CashedConnectionPortGroups Is Nothing Then
                _CashedConnectionPortGroups = New VeltaNoDictionary

                'Check if pne of the children is a VeltaNoListItem
                For Each ChildObject As VeltaNoObject In Children.List

                    'Try to cast them in workblocks
                    Dim PortGroup As VeltaNoConnectionPortGroup = TryCast(ChildObject, VeltaNoConnectionPortGroup)

                    'Add the object if is is a workblock
                    If PortGroup Is Nothing = False Then _CashedConnectionPortGroups.Add(PortGroup)
                Next

            End If

            Return _CashedConnectionPortGroups
        End Get
    End Property
#End Region

#Region " ChildrenGraphicalObjects "
    Protected _ChildrenGraphicalObjectsCashed As Boolean = False
    Protected _CashedChildrenGraphicalObjects As VeltaNoDictionary

    ''' <summary>
    ''' Reading this property has side effects on the first call. Graphical children with no
    ''' Position are deleted through DeleteFromLoad and also removed from _CashedChildren. Only
    ''' positioned ones are returned.
    ''' </summary>
    Public ReadOnly Property ChildrenGraphicalObjects() As VeltaNoDictionary
        Get
            If _ChildrenGraphicalObjectsCashed = False Then
                _CashedChildrenGraphicalObjects = New VeltaNoDictionary

                Dim UndefinedObjects As New VeltaNoDictionary

                'Check if pne of the children is a VeltaNoListItem
                For Each ChildObject As VeltaNoObject In Children.List

                    'Try to cast them in workblocks
                    Dim GraphicalObject As VeltaNoGraphicalObject = TryCast(ChildObject, VeltaNoGraphicalObject)


                    'Add the object if is is a workblock
                    If GraphicalObject Is Nothing = False Then

                        If GraphicalObject.Position Is Nothing = True Then
                            UndefinedObjects.Add(GraphicalObject)

                        Else
                            _CashedChildrenGraphicalObjects.Add(GraphicalObject)
                        End If

                    End If
                Next

                'Clean Undefined graphical Objects
                For Each UndefinedGraphicalObject As VeltaNoGraphicalObject In UndefinedObjects.List
                    UndefinedGraphicalObject.DeleteFromLoad()
                    _CashedChildrenGraphicalObjects.Remove(UndefinedGraphicalObject)

                    'Additionally remove Undefined Graphical object to cashed children
                    If _CashedChildren Is Nothing = False Then _CashedChildren.Remove(UndefinedGraphicalObject)
                Next

                'Update caching boolean so that the dictionary won't get on each call
                _ChildrenGraphicalObjectsCashed = True
            End If

            If _CashedChildrenGraphicalObjects Is Nothing Then _CashedChildrenGraphicalObjects = New VeltaNoDictionary

            Return _CashedChildrenGraphicalObjects
        End Get
    End Property

#End Region

#Region " ChildrenCables "
    Protected _CashedChildrenCables As VeltaNoDictionary

    Public ReadOnly Property ChildrenCables() As VeltaNoDictionary
        Get
            ' Only cables among the direct child work objects are included.
            If _CashedChildrenCables Is Nothing Then
                _CashedChildrenCables = New VeltaNoDictionary

                'Check if pne of the children is a VeltaNoListItem
                For Each ChildObject As VeltaNoWorkObject In ChildrenWorkObjects.List

                    'Try to cast them in workblocks
                    Dim ChildCable As VeltaNoCable = TryCast(ChildObject, VeltaNoCable)

                    'Add the object if it is a cable instance
                    If ChildCable Is Nothing = False Then
                        _CashedChildrenCables.Add(ChildCable)
                    End If
                Next
            End If

            Return _CashedChildrenCables
        End Get
    End Property
#End Region

#Region " ProcessingEquipotentials "
    Public Property ProcessingEquipotentials() As Boolean
        Get
            Return _ProcessingEquipotentials
        End Get
        Set(ByVal value As Boolean)
            _ProcessingEquipotentials = value
        End Set
    End Property
    Protected _ProcessingEquipotentials As Boolean = False

    Private Property ProcessedEquipotentials() As VeltaNoDictionary
        Get
            Return _ProcessedEquipotentials

        End Get
        Set(ByVal value As VeltaNoDictionary)
            _ProcessedEquipotentials = value
        End Set
    End Property
    Private _ProcessedEquipotentials As VeltaNoDictionary
#End Region

    Public Overridable ReadOnly Property ParentWorkObject() As VeltaNoWorkObject
        Get
            Return TryCast(Me.Parent, VeltaNoWorkObject)
        End Get
    End Property

    Public Overridable ReadOnly Property ParentSystem() As VeltaNoSystem
        Get
            Return TryCast(Me.Parent, VeltaNoSystem)
        End Get
    End Property

    Public ReadOnly Property WorkObjectImage As Image
        Get
            'Return Nothing if Image Property Isn't defined
            If _ImagedCashed = False Then

                'Get image property then cash image
                _CashedImage = Nothing

                'RESET Cashing Boolean
                _ImagedCashed = True
                ' The flag is set before the lookup, so a class with no "Image" property
                ' returns Nothing and is not looked up again.
                _CashedImagePropertyDefinition = Nothing
                _CashedImagePropertyDefinition = Me.Class("Image")

                If _CashedImagePropertyDefinition Is Nothing Then Return Nothing

                'true if not yet cashed
                CashImage()
            End If

            Return _CashedImage
        End Get
    End Property

    Public Overrides ReadOnly Property ClassLabel() As String
        ' Return the name of the associated class
        Get
            Return Me.Class.Name
        End Get
    End Property

    Public Property UIStateWhenLastClosed() As String
        Get
            Dim UIStateSetting As VeltaNoSetting = Me.GetSettingByName(cstUIStateWhenLastClosedSettingName)
            If UIStateSetting Is Nothing = True Then
                Return ""
            Else
                Return UIStateSetting(True)
            End If


        End Get
        Set(ByVal value As String)
            ' A Nothing value is ignored. The setting is created on the first write.
            If value Is Nothing = True Then Exit Property

            Dim UIStateSetting As VeltaNoSetting = Me.GetSettingByName(cstUIStateWhenLastClosedSettingName)
            If UIStateSetting Is Nothing = True Then UIStateSetting = Me.AddSetting(cstUIStateWhenLastClosedSettingName, VeltaNoSetting.Types.Text, "", False, False, False)
            UIStateSetting(True) = value
        End Set
    End Property


    ''' <summary>
    ''' Every non-root object is navigational.
    ''' </summary>
    Public Overridable ReadOnly Property IsNavigationalObject() As Boolean
        Get
            Select Case Me.IsRootObject
                Case False
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

#Region " Located in / Location Tree "

    <NonSerialized()>
    Protected _CashedLocatedIn As VeltaNoLocation

    ''' <summary>
    ''' Gets the Location where the current object is currently located in a ghphically positioned manner.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property LocatedIn(Optional IncludeItself As Boolean = False) As VeltaNoLocation
        Get
            ' A Nothing result is not cached, so an object with no location is scanned again
            ' on every call.
            If _CashedLocatedIn Is Nothing Then


                'Browse All parents
                Dim ObjectToScan As VeltaNoWorkObject = Me
                While True
                    'Check Current Object parent
                    Dim ObjectParentLocation As VeltaNoLocation = TryCast(ObjectToScan.Parent, VeltaNoLocation)

                    'if Object has no patents then search a location linked trough a for relationallinks
                    Dim LinkedLocations As List(Of VeltaNoObject) = ObjectToScan.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "Locatedin")

                    Select Case True
                        ' A direct parent location takes precedence over a "Locatedin" link.
                        ' When neither exists, the scan moves up one work object level.
                        Case ObjectParentLocation Is Nothing = False
                            _CashedLocatedIn = ObjectParentLocation
                            Exit While

                        Case LinkedLocations.Count > 0
                            ' Only the first linked location is used. If it is not a location,
                            ' the result stays Nothing.
                            _CashedLocatedIn = TryCast(LinkedLocations(0), VeltaNoLocation)
                            'Take First for now

                            Exit While

                        Case ObjectToScan.ParentWorkObject Is Nothing = False
                            ObjectToScan = ObjectToScan.ParentWorkObject

                            'Stop scanning at Root Object Level
                            If ObjectToScan.IsRootObject = True Then
                                ' The scan stops on reaching the root, so the root's own
                                ' parent and links are never checked.
                                Exit While
                            End If

                        Case Else
                            Exit While
                    End Select
                End While

            End If

            Return _CashedLocatedIn


        End Get
    End Property


    ''' <summary>
    ''' Gets the highest level parent location
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property TopMostLocation() As VeltaNoLocation
        Get
            'Return Nothing if not location
            Dim CurrentLocation As VeltaNoLocation = Me.LocatedIn()
            ' The method climbs LocatedIn until a location has no location above it.
            If CurrentLocation Is Nothing = True Then Return Nothing

            'Browse from highest level losation
            While True

                'Get Location Above
                Dim LocationAbove As VeltaNoLocation = CurrentLocation.LocatedIn()
                If LocationAbove Is Nothing = False Then
                    CurrentLocation = LocationAbove

                Else
                    Return CurrentLocation
                End If
            End While
        End Get
    End Property

    ''' <summary>
    ''' Gets if the current object is physically located in a locatiom
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsLocated As Boolean
        Get
            Return Not (Me.LocatedIn Is Nothing)
        End Get
    End Property

#End Region

#Region " CurrentTerminalStrip "
    Protected _CurrentTerminalStrip As VeltaNoTerminalStrip

    Public Property CurrentTerminalStrip() As VeltaNoTerminalStrip
        Get
            ' Each read replaces the stored strip with its refreshed object.
            If _CurrentTerminalStrip Is Nothing = False Then _CurrentTerminalStrip = TryCast(_CurrentTerminalStrip.RefreshObject, VeltaNoTerminalStrip)
            Return _CurrentTerminalStrip
        End Get
        Set(ByVal value As VeltaNoTerminalStrip)
            If value Is _CurrentTerminalStrip = True Then Exit Property
            If value Is Nothing = True Then Exit Property
            ' Nothing cannot clear the current strip. Strips from another root object are
            ' ignored.
            If value.RootObject Is Me.RootObject = False Then Exit Property

            _CurrentTerminalStrip = value
        End Set
    End Property

#End Region

#Region " CurrentConnector "
    Protected _CurrentConnector As VeltaNoConnector

    Public Property CurrentConnector() As VeltaNoConnector
        Get
            ' Each read replaces the stored connector with its refreshed object.
            If _CurrentConnector Is Nothing = False Then _CurrentConnector = TryCast(_CurrentConnector.RefreshObject, VeltaNoConnector)
            Return _CurrentConnector
        End Get
        Set(ByVal value As VeltaNoConnector)
            If value Is _CurrentConnector = True Then Exit Property
            If value Is Nothing = True Then Exit Property
            ' Nothing cannot clear the current connector. Connectors from another root object
            ' are ignored.
            If value.RootObject Is Me.RootObject = False Then Exit Property

            _CurrentConnector = value
        End Set
    End Property

#End Region

#Region " CurrentPLC "
    Protected _CurrentPLC As VeltaNoPLC

    Public Property CurrentPLC() As VeltaNoPLC
        Get
            ' Each read replaces the stored PLC with its refreshed object.
            If _CurrentPLC Is Nothing = False Then _CurrentPLC = TryCast(_CurrentPLC.RefreshObject, VeltaNoPLC)
            Return _CurrentPLC
        End Get
        Set(ByVal value As VeltaNoPLC)
            If value Is _CurrentPLC = True Then Exit Property
            If value Is Nothing = True Then Exit Property

            ' Nothing cannot clear the current PLC. PLCs from another root object are ignored.
            If value.RootObject Is Me.RootObject = False Then Exit Property

            _CurrentPLC = value
        End Set
    End Property

#End Region

#End Region

End Class
