' Keeps the configuration state of one parent object: a baseline option tree, the IDs of active
' options and active leaf options, the revision that is current, and the chain of revisions
' leading to it, stored configurations, and an AND/OR operator held in the status of two ribbon
' items. The constructor registers the parent, creates the "Current Revision" property, an initial
' revision, the active baseline option and both ribbon items, then selects AND. Computed values
' are cached in fields that getters rebuild when they are Nothing or empty, and that
' ResetCashedValues, the CurrentRevision setter and ResetSelectedRevision clear. Object references
' persist in three ways: binary save and load with ID lists resolved in
' ProcessReferencesAfterLoad, copying through ProcessReferencesAfterReadBasicValues, and snapshots
' whose write and read order must match. Revision creation is refused, with a message box, while a
' revision is open or a higher-level configured item has a closed current revision.
Imports System.Windows.Forms

<Serializable>
Public Class VeltaNoConfigurationTools
    Inherits VeltaNoObject

    ''' <summary>
    ''' AND and OR take the implicit values 0 and 1, NotDefined is 2, and the remaining members are
    ''' aliases of AND or OR; Inclusive is another name for AND. The BooleanOperator getter only
    ''' ever yields AND or OR, and SetBooleanOperator treats every value other than AND, NotDefined
    ''' included, as OR.
    ''' </summary>
    Enum BooleanOperators
        [AND]
        [OR]
        VeltaNoConfigurationTools_NotDefined = 2
        VeltaNoConfigurationTools_AND = [AND]
        VeltaNoConfigurationTools_OR = [OR]
        Inclusive = [AND]
    End Enum

    ''' <summary>
    ''' Holds the ObjectIDs of every active option reached from the baseline through active parents.
    ''' Nothing means not yet computed; the CurrentConfiguration getter builds it on first read.
    ''' </summary>
    Private _CurrentConfiguration As HashSet(Of String) = Nothing
    ''' <summary>
    ''' Chain of revisions from the outermost ancestor down to the current revision, built by
    ''' GetRevisionList. An empty dictionary, not Nothing, marks it for rebuilding in the Revisions
    ''' getter, so the reset code assigns a new empty one.
    ''' </summary>
    Private _Revisions As New VeltaNoDictionary
    ''' <summary>
    ''' Cached result of the CurrentRevision getter; Nothing forces the next read to resolve it
    ''' again from the "Current Revision" property.
    ''' </summary>
    Private _CurrentRevision As VeltaNoRevision = Nothing
    ''' <summary>
    ''' IDs of active options that have no active sub-option. While empty, each read of
    ''' ActiveLeafOptions recomputes the whole configuration.
    ''' </summary>
    Private _ActiveLeafOptions As New List(Of String) From {}
    ''' <summary>
    ''' Read by CancelAllExclusions and carried through copying; SetExcludedOptions, called on every
    ''' full recompute, leaves it unchanged.
    ''' </summary>
    Private _ExcludedRootOptions As New List(Of String) From {}
    Private _BaseLineOption As VeltaNoOption
    Private _AndRibbonItem As VeltaNoRibbonItem
    Private _OrRibbonItem As VeltaNoRibbonItem

    ''' <summary>
    ''' Stored configurations among the children, keyed by Name. Nothing means not built; once built
    ''' it is kept current by AddObjectToChildrenCashes and RemoveObjectFromChildrenCashes. Of two
    ''' stored configurations with the same name only the first is kept.
    ''' </summary>
    Private _CashedStoredConfigurations As VeltaNoDictionary

    'MANAGEMENT OF VERTICAL RELATIONSHIPS
    Private _ConfigurationToolsParents As New VeltaNoDictionary


    ''' <summary>
    ''' Passes only the flag to the base class; no parent, baseline option, revision property or
    ''' ribbon items are created, so those fields stay Nothing until a load, copy or snapshot read
    ''' fills them. GetRibbonTemplate recreates the ribbon items if they are still missing.
    ''' </summary>
    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' The steps run in a fixed order: the parent is registered before anything reads Parent or
    ''' RootObject, the revision property exists before the initial revision is created, and the
    ''' ribbon items exist before SetBooleanOperator uses them. When FromDerivedClass is True the
    ''' parent's ObjectChildAdded event is not raised here.
    ''' </summary>
    Sub New(ByVal Parent As VeltaNoObject, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, True, False, True, Nothing, False, "")

        ' The Parent getter returns the first entry of this dictionary, so every later use of
        ' Parent in this constructor, such as in CreateRevision, depends on this being added
        ' first.
        _ConfigurationToolsParents.Add(Parent, "")
        Parent.AddAsChildConfigurationTools(Me)
        SetContext(Parent.RootObject)

        DefineSystemSettings()
        Dim ContextualConfigurationTools As VeltaNoConfigurationTools = Nothing
        If RootObject IsNot Nothing Then
            ' RootObject.ConfigurationTools(Me, False) looks up the configuration tools that apply
            ' in the root's context; the result may be Nothing and is passed on as is.
            ContextualConfigurationTools = RootObject.ConfigurationTools(Me, False)
        End If
        ' MyBase is called explicitly because this class overrides AssignToCurrentRev and
        ' AssignToActiveLeafOptions with empty bodies; calling them without MyBase would do
        ' nothing.
        MyBase.AssignToCurrentRev(ContextualConfigurationTools)
        MyBase.AssignToActiveLeafOptions(ContextualConfigurationTools, True)

        ' The object is created for its effect on this object; CurrentRevision and
        ' GetCurrentRevisionProperty later find the property by the name "Current Revision",
        ' ignoring case and outer spaces.
        Dim RevProperty As New VeltaNoConfigurationToolsRevisionProperty(Me, "Current Revision", True, False, False)

        ' With ForInitialRevision True the class comes from InitialRevisionClass, and with no
        ' reference object the revision is based on Me. MustRaiseRefresh False keeps this from
        ' raising ObjectChildrenChanged on the parent while construction is still under way.
        CreateRevision("", Nothing, False, True, "")
        Dim BaseLineOption As New VeltaNoOption(Me, "Baseline", True, False, False)
        _BaseLineOption = BaseLineOption
        ' The baseline is activated because SetCurrentConfiguration starts from it and ignores
        ' everything below an inactive option; an inactive baseline would give an empty
        ' configuration.
        BaseLineOption.Activate(False, False)
        ' The two ribbon items carry the operator state: BooleanOperator reads the AND item's
        ' status, and SetBooleanOperator sets both items so that exactly one is Active.
        _AndRibbonItem = New VeltaNoRibbonItem(Nothing, VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "AndIcon", VeltaNoRibbonItem.Sizes.Large, "Activate AND operator for options", Me, cstAndOperator, True, Nothing, True, "")
        _OrRibbonItem = New VeltaNoRibbonItem(Nothing, VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "OrIcon", VeltaNoRibbonItem.Sizes.Large, "Activate OR operator for options", Me, cstOrOperator, True, Nothing, True, "")

        ' Sets AND active and OR inactive, so a new object starts with the AND operator.
        SetBooleanOperator(BooleanOperators.AND)

        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    Protected Overrides Sub DefineSystemSettings()
    End Sub

    Public ReadOnly Property CurrentConfiguration() As HashSet(Of String)
        Get
            ' The set is created before SetCurrentConfiguration fills it, so when BaseLineOption
            ' is Nothing an empty set is returned and kept, and later reads do not retry until
            ' ResetCashedValues sets the field back to Nothing.
            If _CurrentConfiguration Is Nothing Then
                _CurrentConfiguration = New HashSet(Of String)
                SetCurrentConfiguration()
            End If

            Return _CurrentConfiguration
        End Get
    End Property

    Public ReadOnly Property Revisions As VeltaNoDictionary
        Get
            ' Rebuilt only while empty. The children are scanned from the last to the first, and
            ' the loop stops at the first revision found, which is the last revision child; if no
            ' child is a revision the dictionary stays empty and the scan runs again on the next
            ' read.
            If _Revisions.Count = 0 Then
                For RevIndex = (_Children.Count - 1) To 0 Step -1
                    Dim ChildLink = CType(_Children.List.Item(RevIndex), VeltaNoCompositionLink)
                    Dim ChildRevision = TryCast(ChildLink.Child, VeltaNoRevision)
                    If ChildRevision IsNot Nothing Then
                        ' Reading CurrentRevision may resolve it through the property; the setter
                        ' is used only when that read gives Nothing. The setter clears _Revisions,
                        ' and the next line refills it from the chain of the current revision.
                        If CurrentRevision Is Nothing Then
                            CurrentRevision = ChildRevision
                        End If
                        _Revisions = GetRevisionList(CurrentRevision)
                        Exit For
                    End If
                Next
            End If
            Return _Revisions
        End Get
    End Property

    ''' <summary>
    ''' Below view level 3 the getter returns the last entry of GetChildrenRevisions every time
    ''' without caching or touching the property. Otherwise it reads the revision ID from the
    ''' "Current Revision" property, creating that property if none is found, resolves the ID, and
    ''' caches the result in _CurrentRevision.
    ''' </summary>
    Public Property CurrentRevision() As VeltaNoRevision
        Get
            If _CurrentRevision Is Nothing Then
                If Session.ViewLevel < 3 Then
                    Dim MyRevisions = GetChildrenRevisions()
                    If MyRevisions.Count = 0 Then
                        Return Nothing
                    End If
                    Return CType(MyRevisions.List.Item(MyRevisions.Count - 1), VeltaNoRevision)
                End If
                Dim RevisionProperty As VeltaNoConfigurationToolsRevisionProperty = GetCurrentRevisionProperty()
                If RevisionProperty Is Nothing Then
                    ' Reading the current revision can add a new "Current Revision" property to
                    ' this object when no valid one is found among the children.
                    RevisionProperty = New VeltaNoConfigurationToolsRevisionProperty(Me, "Current Revision", True, False, False)
                End If
                ' GetRevisionFromID falls back to the last direct revision child when the ID is
                ' not found, so the result is Nothing here only when there is no revision child at
                ' all.
                _CurrentRevision = GetRevisionFromID(RevisionProperty.GetValue(Me, True))
                If _CurrentRevision Is Nothing Then
                    If _Revisions.Count > 0 Then
                        _CurrentRevision = CType(_Revisions.List.Item(_Revisions.Count - 1), VeltaNoRevision)
                    End If
                End If
            End If

            Return _CurrentRevision
        End Get
        Set(ByVal value As VeltaNoRevision)
            ' Assigning the revision that is already current does nothing. The comparison reads
            ' the getter, which may resolve and cache the current revision before the compare.
            If ReferenceEquals(value, CurrentRevision) Then
                Exit Property
            End If

            Dim RevisionProperty As VeltaNoConfigurationToolsRevisionProperty = GetCurrentRevisionProperty()
            If RevisionProperty IsNot Nothing Then
                ' The new revision is recorded only as its ObjectID in the property; value must
                ' not be Nothing whenever this line runs.
                RevisionProperty.SetValue(Me, value.ObjectID, True, False)
            End If

            ' Both caches are cleared rather than filled, so the next read of CurrentRevision
            ' resolves the stored ID again, and the next read of Revisions rebuilds the chain from
            ' that revision.
            _CurrentRevision = Nothing
            _Revisions.Clear()
        End Set
    End Property

    Public ReadOnly Property ActiveLeafOptions As List(Of String)
        Get
            ' An empty list triggers a full recompute through SetCurrentConfiguration, which also
            ' rebuilds _CurrentConfiguration. When no option qualifies as an active leaf, every
            ' read repeats the recompute.
            If _ActiveLeafOptions.Count = 0 Then
                SetCurrentConfiguration()
            End If
            Return _ActiveLeafOptions
        End Get
    End Property

    Public ReadOnly Property ExcludedRootOptions As List(Of String)
        Get
            Return _ExcludedRootOptions
        End Get
    End Property

    Public ReadOnly Property BaseLineOption As VeltaNoOption
        Get
            Return _BaseLineOption
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            ' The label follows the parent: a parent shown as "Pump" gives "Pump Options". Parent
            ' must not be Nothing here.
            Return Parent.DisplayedLabel & " Options"
        End Get
    End Property

    Public Overrides ReadOnly Property IconName As String
        Get
            ' Falls back to the base icon when the parent is not a work object.
            If ParentWorkObject IsNot Nothing Then
                Return ParentWorkObject.IconName
            End If
            Return MyBase.IconName
        End Get
    End Property

    Public ReadOnly Property LatestRevision As VeltaNoRevision
        Get
            ' Because GetRevisionList places the revision the chain was built from at the end,
            ' this is the current revision whenever the chain was built from it, not the newest
            ' revision by creation time.
            If Revisions.Count > 0 Then
                Return CType(Revisions.List.Item(Revisions.Count - 1), VeltaNoRevision)
            End If

            Return Nothing
        End Get
    End Property


    Public Overrides ReadOnly Property CarriesConfigurationTools As Boolean
        Get
            ' Neither this property nor IsObjectTypeConfigurable reports this object as
            ' configurable, so it does not carry configuration tools of its own.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Resolves which configuration tools apply for a caller. With no caller, or a caller that is
    ''' not configuration tools, the result is Me. For a configuration tools caller the result comes
    ''' from the system owner of the caller's graphical grouping if there is one, otherwise from the
    ''' absolute parent of this object's parent, and is Nothing when neither exists. CreateRevision
    ''' uses the second path to find the higher-level configured item.
    ''' </summary>
    Public Overrides ReadOnly Property ConfigurationTools(Optional ByVal InitialCallerObject As VeltaNoBaseObject = Nothing, Optional ByVal FullConf As Boolean = False) As VeltaNoConfigurationTools
        Get
            If Parent Is Nothing Then
                Return Nothing
            End If
            Dim CurrentConfTools As VeltaNoConfigurationTools = Nothing
            Dim ConfTools As VeltaNoConfigurationTools = TryCast(InitialCallerObject, VeltaNoConfigurationTools)

            'Context Test
            Select Case True
                'If test returns this, there is no upper level that is configurated.
                Case InitialCallerObject Is Nothing
                    CurrentConfTools = Me
                Case ConfTools IsNot Nothing
                    Select Case True
                        ' The first matching case wins, so a grouping owner on the caller takes
                        ' precedence over the absolute parent of this object's own parent.
                        Case ConfTools.ParentGrouping IsNot Nothing AndAlso ConfTools.ParentGrouping.SystemOwner IsNot Nothing
                            CurrentConfTools = DirectCast(ConfTools.ParentGrouping.SystemOwner, VeltaNoObject).ConfigurationTools(Nothing, False)
                        Case Parent.AbsoluteParent IsNot Nothing
                            CurrentConfTools = Parent.AbsoluteParent.ConfigurationTools(Nothing, False)
                    End Select
                Case Else
                    CurrentConfTools = Me
            End Select

            Return CurrentConfTools
        End Get
    End Property

    Public Overrides Property Parent(Optional FullConf As Boolean = False) As VeltaNoObject
        Get
            ' The parent is not stored in the base class; it is the first entry of
            ' _ConfigurationToolsParents. Assigning to this property has no effect.
            If _ConfigurationToolsParents Is Nothing Then
                Return Nothing
            End If

            ' When the dictionary is empty, for example after a load that found no parent IDs, it
            ' is seeded with AbsoluteParent so that later reads return the same object.
            If (_ConfigurationToolsParents.Count = 0) AndAlso (AbsoluteParent IsNot Nothing) Then
                _ConfigurationToolsParents.Add(AbsoluteParent, "")
            End If
            ' The loop returns on its first iteration, giving the first parent in insertion order;
            ' Nothing is returned only when the dictionary is still empty.
            For Each NewModelerParent As VeltaNoObject In _ConfigurationToolsParents.List
                Return NewModelerParent
            Next

            Return Nothing

        End Get
        Set(ByVal value As VeltaNoObject)

        End Set
    End Property

    Public Overrides ReadOnly Property IsValid(Optional ByVal FullConf As Boolean = False, Optional ByVal WithoutOverload As Boolean = False) As Boolean
        Get
            ' Once calculated, the stored result is returned without running the test again,
            ' whatever arguments are passed.
            If _StandardValidationCalculated Then
                Return _StandardIsValid
            End If
            ' FullConf is overwritten, so the validation test always runs with the full
            ' configuration regardless of the caller's argument.
            FullConf = True
            'ELSE CALCULATE
            Select Case True
                ' A deleted object is invalid without running the validation test.
                Case IsDeleted
                    _StandardIsValid = False
                Case Not VeltaNoValidationTest(FullConf)
                    _StandardIsValid = False
                Case Else
                    _StandardIsValid = True
            End Select
            _StandardValidationCalculated = True
            Return _StandardIsValid
        End Get
    End Property

    Public Overrides ReadOnly Property IsObjectTypeConfigurable As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AndRibbonItem As VeltaNoRibbonItem
        Get
            Return _AndRibbonItem
        End Get
    End Property

    Public ReadOnly Property OrRibbonItem As VeltaNoRibbonItem
        Get
            Return _OrRibbonItem
        End Get
    End Property

    Public Property BooleanOperator As BooleanOperators
        Get
            ' Only the AND item is consulted: a missing item or an Active status means AND, and
            ' any other status means OR, whatever the OR item shows.
            If AndRibbonItem Is Nothing Then
                Return BooleanOperators.AND
            End If
            Select Case AndRibbonItem.Status
                Case VeltaNoRibbonItem.Statuses.Active
                    Return BooleanOperators.AND
                Case Else
                    Return BooleanOperators.OR
            End Select
        End Get
        Set(ByVal value As BooleanOperators)
            SetBooleanOperator(value)
        End Set
    End Property

    Public ReadOnly Property StoredConfigurations As VeltaNoDictionary
        Get
            ' Built on first read by scanning the children and keeping the first stored
            ' configuration for each name; a later child with the same name is left out.
            If _CashedStoredConfigurations Is Nothing Then
                _CashedStoredConfigurations = New VeltaNoDictionary
                For Each Item As VeltaNoObject In Children.List
                    Dim XItem As VeltaNoStoredConfiguration = TryCast(Item, VeltaNoStoredConfiguration)
                    If XItem IsNot Nothing Then
                        If Not _CashedStoredConfigurations.ContainsKey(XItem.Name) Then _CashedStoredConfigurations.Add(XItem, XItem.Name)
                    End If
                Next
            End If
            Return _CashedStoredConfigurations
        End Get
    End Property

    Public ReadOnly Property AllRevisions As VeltaNoDictionary
        Get
            ' Built anew on each read from GetSubObjectsCollection and includes every revision
            ' found there, while Revisions holds only the chain leading to the current revision.
            Dim AllRevisionsDic As New VeltaNoDictionary
            For Each ChildItem As VeltaNoBaseObject In GetSubObjectsCollection(Me, Nothing, False, False, False).List
                Dim ChildRevision = TryCast(ChildItem, VeltaNoRevision)
                If ChildRevision IsNot Nothing Then
                    AllRevisionsDic.Add(ChildRevision, "")
                End If
            Next
            Return AllRevisionsDic
        End Get
    End Property


    Public ReadOnly Property ParentWorkObject() As VeltaNoWorkObject
        Get
            Return TryCast(Parent, VeltaNoWorkObject)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultQuery As VeltaNoExplorerQuery
        Get
            Try
                ' Any exception raised while finding the system query folder or its default query
                ' makes the result Nothing.
                Dim SystemQueryFolder As VeltaNoSystemQueryFolder = Me(True).GetSystemQueryFolderForObject(Me)
                If SystemQueryFolder IsNot Nothing Then
                    Return SystemQueryFolder.DefaultQuery
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property ParentGrouping As VeltaNoGraphicalGrouping
        Get
            Return TryCast(Parent, VeltaNoGraphicalGrouping)
        End Get
    End Property

    '*******************************************************************************************
    '***                         Configuration management etc.                               ***
    '*******************************************************************************************

    Public Sub SetCurrentConfiguration(Optional ByVal CurrentOption As VeltaNoOption = Nothing, Optional ByRef HasActiveSubOptions As Boolean = False)
        'HasActiveSubOptions indicates if the CurrentOption holds sub options that are active
        If _CurrentConfiguration Is Nothing Then
            ' SetCurrentConfiguration walks the option tree depth-first. An active option adds its
            ' ID, then each sub-option is visited with a fresh flag; if no sub-option reports
            ' activity, the option is recorded as a leaf, and the flag is set so its parent does
            ' not count itself as a leaf. An inactive option adds nothing and hides its whole
            ' subtree, even active descendants.
            _CurrentConfiguration = New HashSet(Of String)
        End If
        If BaseLineOption Is Nothing Then Exit Sub

        ' Only the outermost call passes Nothing; it clears both caches and starts from the
        ' baseline. Example: baseline active with A active (sub A1 inactive) and B inactive (sub
        ' B1 active) gives configuration {Baseline, A} and leaves {A}, because B1 is never visited
        ' and Baseline has an active sub-option.
        If CurrentOption Is Nothing Then
            _CurrentConfiguration.Clear()
            _ActiveLeafOptions.Clear()
            SetExcludedOptions(Nothing)
            CurrentOption = BaseLineOption
        End If

        If CurrentOption.IsActive Then
            _CurrentConfiguration.Add(CurrentOption.ObjectID)
            For Each SubOption As VeltaNoOption In CurrentOption.SubOptions.List
                Dim Dummy As Boolean = False
                SetCurrentConfiguration(SubOption, Dummy)
                If Dummy Then HasActiveSubOptions = True
            Next
            ' The flag is ByRef and keeps any value the caller passed in, so a caller passing True
            ' stops the current option from being recorded as a leaf.
            If Not HasActiveSubOptions Then
                _ActiveLeafOptions.Add(CurrentOption.ObjectID)
                HasActiveSubOptions = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Has an empty body, so the full recompute in SetCurrentConfiguration leaves
    ''' _ExcludedRootOptions as it was.
    ''' </summary>
    Public Sub SetExcludedOptions(Optional ByVal CurrentOption As VeltaNoOption = Nothing)
    End Sub

    Public Overrides Sub CreateOption()
        ' The new option is placed under the baseline with an empty name; the notification then
        ' goes to this object's children-changed event.
        Dim NewOption As New VeltaNoOption(BaseLineOption, "", False, False, False)
        RaiseEvent_ObjectChildrenChanged()

    End Sub

    ''' <summary>
    ''' Picks the object the new revision hangs under, checks that creation is allowed, creates the
    ''' revision, opens it and makes it current unless it is a branch. Nothing is returned on every
    ''' refusal or failure, and every check that refuses shows a message box or depends on the
    ''' viewer status.
    ''' </summary>
    Public Function CreateRevision(Optional ByVal Number As String = "", Optional ByVal ReferenceObject As VeltaNoObject = Nothing, Optional ByVal MustRaiseRefresh As Boolean = True, Optional ByVal ForInitialRevision As Boolean = False, Optional RevisionClassName As String = "") As VeltaNoRevision

        Dim RevisionBasedOn As VeltaNoObject = Nothing
        Dim ForForkBranch = TryCast(ReferenceObject, VeltaNoRevisionBranch)
        Dim ForkRevision = TryCast(ReferenceObject, VeltaNoRevision)
        ' The first matching case wins. The "Revision branch" class name bases the fork on the
        ' reference object itself; a branch reference creates inside that branch; a revision
        ' reference creates a sibling of that revision under its parent; anything else, Nothing
        ' included, leaves the base as Me.
        Select Case True
            Case RevisionClassName = "Revision branch"
                RevisionBasedOn = ReferenceObject
            Case ForForkBranch IsNot Nothing
                RevisionBasedOn = ForForkBranch
            Case ForkRevision IsNot Nothing
                RevisionBasedOn = ForkRevision.Parent
        End Select

        If RevisionBasedOn Is Nothing Then
            RevisionBasedOn = Me
        End If

        ' Creating under anything other than Me counts as a fork and is refused when the session
        ' reports a positive viewer status for the fork function call.
        If Not (RevisionBasedOn Is Me) Then
            If Session.GetViewerStatusForFunctionCall(cstForkRevision, False, 1) > 0 Then Return Nothing
        End If

        ' Only one open revision per base is allowed: if the last revision under the chosen base
        ' is still Open, the user must close it before a new one is created.
        If (RevisionBasedOn.LastRevision IsNot Nothing) AndAlso (RevisionBasedOn.LastRevision.Status = VeltaNoRevision.RevisionStatus.Open) Then
            MessageBox.Show("Cannot create new revision, the latest revision is not closed.", "VeltaNo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End If
        ' Forking from a revision that is itself the last one under its parent is refused, so a
        ' fork always starts from a revision that already has a successor.
        If (RevisionClassName = "Revision branch") AndAlso (ForForkBranch Is Nothing) AndAlso (ForkRevision IsNot Nothing) AndAlso (ForkRevision.Parent.LastRevision Is ForkRevision) Then
            MessageBox.Show("Cannot fork last revision.", "VeltaNo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End If

        'Test for higher level confi item and if revision locked --> no new revision possible
        Dim HigherLevelConfItem As VeltaNoConfigurationTools = ConfigurationTools(Me, False)
        ' ConfigurationTools(Me) takes the configuration tools path of the property, so this finds
        ' the configured item one level up; Nothing means there is no such level and the check is
        ' skipped.
        If HigherLevelConfItem IsNot Nothing Then
            If HigherLevelConfItem.CurrentRevision.Status = VeltaNoRevision.RevisionStatus.Closed Then
                MessageBox.Show("Cannot create new revision, the higher level configurated item ('" & HigherLevelConfItem.Parent.DisplayedLabel & "') is revision locked.", "VeltaNo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return Nothing
            End If
        End If

        Dim NewRevision As VeltaNoRevision = Nothing
        ' The initial revision uses the environment's initial revision class. Other revisions go
        ' through CreateNewWorkObject with the given class name, a blank name meaning "Revision",
        ' and a result that is not a revision ends creation with Nothing.
        Select Case ForInitialRevision
            Case True
                Dim RevisionClass As VeltaNoClass = Me(True).InitialRevisionClass()
                NewRevision = New VeltaNoRevision(RevisionBasedOn, True, False, False, RevisionClass.Name)
            Case Else
                If RevisionClassName.Trim = "" Then
                    RevisionClassName = "Revision"
                End If
                NewRevision = TryCast(VeltaNoWorkObject.CreateNewWorkObject(RevisionBasedOn, RevisionClassName, Nothing, False), VeltaNoRevision)
                If NewRevision Is Nothing Then
                    Return Nothing
                End If
        End Select
        If NewRevision.CreationError Then Return Nothing

        ' Every new revision starts Open, which is what blocks the next CreateRevision on the same
        ' base until it is closed.
        NewRevision.Status = VeltaNoRevision.RevisionStatus.Open
        Dim ForkedRevisionBranch = TryCast(NewRevision, VeltaNoRevisionBranch)
        ' Only a plain revision becomes current; the setter stores its ID in the property and
        ' clears the revision caches. A new branch leaves the current revision unchanged.
        If ForkedRevisionBranch Is Nothing Then
            CurrentRevision = NewRevision
        End If

        Parent.ResetValidationStatus(Nothing, Nothing)
        If MustRaiseRefresh Then Parent.RaiseEvent_ObjectChildrenChanged()

        ' The ribbon is rebuilt so the revision-dependent commands reflect the new state.
        If Session.ActiveUI IsNot Nothing Then Session.ActiveUI.SetRibbon()
        Return NewRevision

    End Function

    Private Function AddRevision(ByVal ClassName As String) As VeltaNoRevision
        ' When the named class has subclasses, the user picks one in an explorer showing the
        ' "SubClassList" query; the first selected item is used, and a cancelled or empty choice
        ' returns Nothing.
        Dim RevisionClass = Me(True).GetClassByName(ClassName)
        If RevisionClass Is Nothing Then
            Return Nothing
        End If

        If RevisionClass.SubClasses(True).Count > 0 Then
            Dim Query = RevisionClass.Environment(True).GetNativeQueryForObjet(RevisionClass, Nothing)("SubClassList")
            Dim Result = Session.ActiveUI.ShowExplorer(RevisionClass,, 2,, Query)
            If (Result Is Nothing) OrElse (Result.Count = 0) Then Return Nothing
            RevisionClass = TryCast(Result.Item(0), VeltaNoClass)
            If RevisionClass Is Nothing Then Return Nothing
        End If
        Return TryCast(VeltaNoWorkObject.CreateNewWorkObject(Me, RevisionClass.Name, Nothing, False), VeltaNoRevision)
    End Function

    Private Function GetFirstLevelRevisions(ByVal ParentObject As VeltaNoObject) As List(Of VeltaNoRevision)
        Dim RevisionsCollection As New List(Of VeltaNoRevision)
        ' Only direct children are examined; nested revisions are not returned.
        For Each Child As VeltaNoObject In ParentObject.Children.List
            If VeltaNoTypeTest(Child, GetType(VeltaNoRevision)) Then
                RevisionsCollection.Add(Child)
            End If
        Next
        Return RevisionsCollection
    End Function

    ''' <summary>
    ''' Builds the chain from the outermost revision to InitialRevision. Each level inserts at the
    ''' front the siblings from InitialRevision back to the first one, then climbs to the parent
    ''' while the parent is a revision. Example: under Me are A, B and C, under B are X0 and X;
    ''' starting from X gives [X0, X], then the parent B adds [A, B] in front, giving [A, B, X0, X].
    ''' </summary>
    Private Function GetRevisionList(ByVal InitialRevision As VeltaNoRevision, Optional ByVal CurrentList As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If CurrentList Is Nothing Then
            CurrentList = New VeltaNoDictionary
        End If
        Dim ObjectToEvaluate As VeltaNoObject = Nothing


        Dim SiblingRevisions As VeltaNoDictionary
        If InitialRevision Is Nothing Then
            ObjectToEvaluate = Me
        Else
            ObjectToEvaluate = InitialRevision.Parent
        End If

        SiblingRevisions = ObjectToEvaluate.GetChildrenRevisions
        ' IndexOf gives -1 when InitialRevision is Nothing or not among the siblings, so the loop
        ' does not run and nothing is added at this level.
        Dim PositionIndex As Integer = SiblingRevisions.List.IndexOf(InitialRevision)

        For SiblingIndex = PositionIndex To 0 Step -1
            Dim SiblingRevision = TryCast(SiblingRevisions.List.Item(SiblingIndex), VeltaNoRevision)
            If SiblingRevision IsNot Nothing Then
                CurrentList.Insert(0, SiblingRevision, "")
            End If
        Next

        If VeltaNoTypeTest(ObjectToEvaluate, GetType(VeltaNoRevision)) Then
            CurrentList = GetRevisionList(ObjectToEvaluate, CurrentList)
        End If

        Return CurrentList
    End Function

    ''' <summary>
    ''' Returns the first valid child property named "Current Revision", ignoring case and outer
    ''' spaces; invalid properties are skipped, and Nothing means none exists.
    ''' </summary>
    Private Function GetCurrentRevisionProperty() As VeltaNoConfigurationToolsRevisionProperty
        For Each Child In _Children.List
            Dim ChildLink = CType(Child, VeltaNoCompositionLink)
            Dim RevisionProperty = TryCast(ChildLink.Child, VeltaNoConfigurationToolsRevisionProperty)
            If RevisionProperty IsNot Nothing AndAlso RevisionProperty.IsValid Then
                If RevisionProperty.Name.Trim.ToUpper = "CURRENT REVISION" Then
                    Return RevisionProperty
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Sub CurrentRevisionChanged(ByVal NewCurrentRevision As VeltaNoRevision)
        ' The chain is rebuilt from the new revision, validation is reset, both the new and the
        ' previous current revision are told their value changed, and the configuration change is
        ' propagated last.
        _Revisions = GetRevisionList(NewCurrentRevision)
        ResetValidationStatus(Nothing, Nothing)
        If NewCurrentRevision IsNot Nothing Then NewCurrentRevision.RaiseEvent_ObjectValueChanged(Nothing)
        If _PreviousCurrentRevision IsNot Nothing Then _PreviousCurrentRevision.RaiseEvent_ObjectValueChanged(Nothing)

        Raise_ConfigurationChanged()
    End Sub

    ''' <summary>
    ''' Searches the direct revision children from the last to the first, checking each one's ID and
    ''' then searching inside it; a non-Nothing result from the inner search is returned as is. When
    ''' nothing matches, the last direct revision child is returned, so the result is Nothing only
    ''' when there is no revision child.
    ''' </summary>
    Private Function GetRevisionFromID(ByVal RevisionID As String) As VeltaNoRevision
        Dim FirstRevision As VeltaNoRevision = Nothing
        'SEARCH BRANCH MOST DOWN THE TREE
        For Revisionindex = (_Children.Count - 1) To 0 Step -1
            Dim ChildLink = CType(_Children.List.Item(Revisionindex), VeltaNoCompositionLink)
            Dim ChildRevision = TryCast(ChildLink.Child, VeltaNoRevision)
            If ChildRevision IsNot Nothing Then
                If FirstRevision Is Nothing Then
                    FirstRevision = ChildRevision
                End If
                If ChildRevision.ObjectID = RevisionID Then
                    Return ChildRevision
                End If
                'DEEPER SEARCH
                Dim LowerRevision As VeltaNoRevision = ChildRevision.GetRevisionFromID(RevisionID)
                If LowerRevision IsNot Nothing Then
                    Return LowerRevision
                End If
            End If
        Next
        Return FirstRevision
    End Function

    ''' <summary>
    ''' Searches depth-first in child order and, unlike GetRevisionFromID, returns Nothing when the
    ''' ID is not found.
    ''' </summary>
    Public Function GetOptionFromID(ByVal OptionID As String) As VeltaNoOption
        For Each Child As VeltaNoBaseObject In _Children.List
            Dim ChildLink = CType(Child, VeltaNoCompositionLink)
            Dim ChildOption = TryCast(ChildLink.Child, VeltaNoOption)
            If ChildOption IsNot Nothing Then
                If ChildOption.ObjectID = OptionID Then
                    Return ChildOption
                End If
                'DEEPER SEARCH
                Dim LowerOption As VeltaNoOption = ChildOption.GetOptionFromID(OptionID)
                If LowerOption IsNot Nothing Then
                    Return LowerOption
                End If
            End If
        Next
        Return Nothing
    End Function

    Public Overrides Function GetRevisions(Optional ByVal QueryParameters As VeltaNoQueryParameters = Nothing) As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)

        For Each ChildItem As VeltaNoObject In Children.List
            Dim ChildRevision = TryCast(ChildItem, VeltaNoRevision)
            If ChildRevision IsNot Nothing Then
                ' A Scope of "Restricted", compared trimmed and case-insensitively, keeps only
                ' revisions whose class name is exactly "Revision"; without query parameters every
                ' direct revision child is returned.
                If QueryParameters IsNot Nothing AndAlso QueryParameters.Scope.Trim.ToUpper = "Restricted".ToUpper Then
                    If ChildRevision.Class.Name = "Revision" Then ResultList.Add(ChildItem)
                Else
                    ResultList.Add(ChildItem)
                End If
            End If
        Next
        Return ResultList
    End Function

    Public Function CarriesThisOption(ByVal OptionObjectID As String) As Boolean
        ' Delegates to the baseline option, so BaseLineOption must be set.
        Return BaseLineOption.CarriesThisOption(OptionObjectID)
    End Function


    Public Overrides Function ProcessReferencesAfterReadBasicValues(ByVal ParentLogicalPath As VeltaNoDictionary, ByVal SourceObject As VeltaNoBaseObject, ByVal CopiedSourceObject As VeltaNoObject, ByVal CopiedObjectsCollection As VeltaNoCloningDictionary, ByVal ExternalObjectsCollection As VeltaNoDictionary, ByVal WithOptions As Boolean) As Boolean
        ' Nothing is copied when the base class step fails; False is passed on unchanged.
        If Not MyBase.ProcessReferencesAfterReadBasicValues(ParentLogicalPath, SourceObject, CopiedSourceObject, CopiedObjectsCollection, ExternalObjectsCollection, WithOptions) Then Return False
        Dim SourceConfigurationTools As VeltaNoConfigurationTools = CType(SourceObject, VeltaNoConfigurationTools)
        ' When the source is resolved or has a context, references are mapped to their copies
        ' through CopiedObjectsCollection. Otherwise only the unresolved ID fields are carried
        ' over, and they are assigned by reference, so the source and the copy share the same List
        ' instances.
        If _LoadResolved Or (SourceObject.ContextObject IsNot Nothing) Then
            _ActiveLeafOptions = ReadCorrespondingLeafOptions(SourceConfigurationTools._ActiveLeafOptions, CopiedObjectsCollection)
            _ExcludedRootOptions = ReadCorrespondingLeafOptions(SourceConfigurationTools._ExcludedRootOptions, CopiedObjectsCollection)
            _Revisions = LoadVeltaNoDictionaryFromCopiedObjects(SourceConfigurationTools._Revisions, CopiedObjectsCollection, Nothing)
            _BaseLineOption = CType(CopiedObjectsCollection.ItemByObject(SourceConfigurationTools._BaseLineOption), VeltaNoOption)
            _ConfigurationToolsParents = LoadVeltaNoDictionaryFromCopiedObjects(SourceConfigurationTools._ConfigurationToolsParents, CopiedObjectsCollection, Nothing)
        Else
            _ActiveLeafOptions = SourceConfigurationTools._ActiveLeafOptions
            _ExcludedRootOptions = SourceConfigurationTools._ExcludedRootOptions
            _RevisionIDList = SourceConfigurationTools._RevisionIDList
            _BaseLineOptionID = SourceConfigurationTools._BaseLineOptionID
            _ConfigurationToolsParentIDs = SourceConfigurationTools._ConfigurationToolsParentIDs
        End If

        Return True
    End Function

    Protected Function ReadCorrespondingCurrentConfiguration(ByVal SourceConfigutationTools As VeltaNoConfigurationTools, ByVal CopiedObjectsCollection As VeltaNoCloningDictionary) As HashSet(Of String)
        Dim NewConfiguration As New HashSet(Of String)
        ' Each ID that has a copy in the collection is replaced by the copy's ObjectID and every
        ' other ID is kept. Example: source {"a", "b"} with a copy of "a" whose ID is "a2" gives
        ' {"a2", "b"}. The source's _CurrentConfiguration must not be Nothing.
        For Each Element As String In SourceConfigutationTools._CurrentConfiguration
            Select Case True
                Case CopiedObjectsCollection Is Nothing
                    NewConfiguration.Add(Element)
                Case CopiedObjectsCollection.ContainsKeyAsID(Element)
                    NewConfiguration.Add(CopiedObjectsCollection(Element).ObjectID)
                Case Else
                    NewConfiguration.Add(Element)
            End Select
        Next
        Return NewConfiguration
    End Function

    Protected Function ReadCorrespondingLeafOptions(ByVal SourceConfigutationOptionList As List(Of String), ByVal CopiedObjectsCollection As VeltaNoCloningDictionary) As List(Of String)
        Dim NewConfiguration As New List(Of String)
        ' Same mapping as for the configuration, but into a list, so order and duplicates are
        ' kept.
        For Each Element As String In SourceConfigutationOptionList
            'Option objects must be defined in veltano dictionary
            Select Case True
                Case CopiedObjectsCollection Is Nothing
                    NewConfiguration.Add(Element)
                Case CopiedObjectsCollection.ContainsKeyAsID(Element)
                    NewConfiguration.Add(CopiedObjectsCollection(Element).ObjectID)
                Case Else
                    NewConfiguration.Add(Element)

            End Select
        Next
        Return NewConfiguration
    End Function

    Public Sub SetBooleanOperator(ByVal [Operator] As BooleanOperators)
        ' Keeps the two ribbon items mutually exclusive; both must exist before this is called.
        Select Case [Operator]
            Case BooleanOperators.AND
                AndRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
                OrRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
            Case Else
                AndRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
                OrRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
        End Select
    End Sub

    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        ' For the AND and OR items, an accepted call uses the item's status at the time of the
        ' call to choose the operator, and SetBooleanOperator brings the other item into line. A
        ' refused call flips the clicked item's status, so Active becomes Inactive and any other
        ' status becomes Active.
        Select Case RibbonItem.FunctionCall
            Case cstAndOperator
                If InitialiseUserFunctionCall(cstAndOperator, True) Then
                    Select Case RibbonItem.Status
                        Case VeltaNoRibbonItem.Statuses.Active
                            SetBooleanOperator(BooleanOperators.AND)
                        Case Else
                            SetBooleanOperator(BooleanOperators.OR)
                    End Select

                    CloseUserFunctionCall(RibbonItem.FunctionCall, True)
                Else
                    If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active Then
                        RibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
                    Else
                        RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
                    End If
                End If

            Case cstOrOperator
                If InitialiseUserFunctionCall(cstOrOperator, True) Then
                    Select Case RibbonItem.Status
                        Case VeltaNoRibbonItem.Statuses.Active
                            SetBooleanOperator(BooleanOperators.OR)
                        Case Else
                            SetBooleanOperator(BooleanOperators.AND)
                    End Select

                    CloseUserFunctionCall(RibbonItem.FunctionCall, True)
                Else
                    If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active Then
                        RibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
                    Else
                        RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
                    End If
                End If

            ' Stores the current configuration, showing the explorer so the user can name it.
            Case cstStoreConfiguration
                If InitialiseUserFunctionCall(cstStoreConfiguration, True) Then
                    StoreConfiguration(True)
                    CloseUserFunctionCall(RibbonItem.FunctionCall, True)
                End If

            Case cstCreateOption
                If InitialiseUserFunctionCall(cstCreateOption, False) Then
                    CreateOption()
                    CloseUserFunctionCall(cstCreateOption, False)
                End If

            Case cstCreateRevision
                ' Revisions are only created here when the parent is a root object. A single
                ' selected revision branch becomes the base; otherwise the current revision is
                ' passed, and CreateRevision then creates a sibling of it under its parent.
                If Parent.IsRootObject Then
                    If InitialiseUserFunctionCall(cstCreateRevision, False) Then
                        'Test which current revision must be taken into account depending on which revision is currently selected.
                        Dim RevisionBasedOn As VeltaNoObject = Nothing
                        Dim SelectedRevisionBranch = GetSelectedRevisionBranch()
                        If SelectedRevisionBranch IsNot Nothing Then
                            RevisionBasedOn = SelectedRevisionBranch
                        Else
                            RevisionBasedOn = CurrentRevision
                        End If

                        CreateRevision(ReferenceObject:=RevisionBasedOn)
                        CloseUserFunctionCall(cstCreateRevision, False)
                    End If
                End If

            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub

    Private Function GetSelectedRevisionBranch() As VeltaNoRevisionBranch
        ' Returns a branch only when exactly one UI item is selected and its source object is a
        ' revision branch.
        If Session.ActiveUI Is Nothing Then Return Nothing
        If Session.ActiveUI.SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing
        Return TryCast(Session.ActiveUI.SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject, VeltaNoRevisionBranch)
    End Function


    Public Function StoreConfiguration(Optional ByVal DisplayExplorer As Boolean = True) As VeltaNoStoredConfiguration
        ' The stored configuration is created as a child first. If the explorer returns Nothing or
        ' an empty result it is deleted again, but the same reference is returned either way.
        Dim NewStoredConfiguration As New VeltaNoStoredConfiguration(Me, "Stored configuration", False, False, False)
        If DisplayExplorer Then
            Dim Result = Session.ActiveUI.ShowExplorer(NewStoredConfiguration,, 1, "Name")
            If (Result Is Nothing) OrElse (Result.Count = 0) Then
                NewStoredConfiguration.DeleteObject(True, True, False, False)
            End If
        End If
        Return NewStoredConfiguration

    End Function

    Public Sub CancelAllExclusions()
        ' Each excluded ID is looked up among the baseline's options, and IDs not present there
        ' are skipped.
        Dim Options As VeltaNoDictionary = BaseLineOption.GetOptionsList(Nothing)
        For Each XOptionID As String In ExcludedRootOptions
            If Options.ContainsKey(XOptionID) Then
                Dim ExcludedOption = CType(Options.Item(XOptionID, -1), VeltaNoOption)
                ExcludedOption.CancelExclusion(True)
            End If
        Next
    End Sub

    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ResultList As New List(Of VeltaNoObject)

        ' BaseQuery is compared case-sensitively with upper-case names, so "WorkID".ToUpper
        ' matches only "WORKID". Unknown queries go to the base class.
        Select Case BaseQuery
            Case "GETOPTIONSLIST"
                QueryResult.ResultList = GetOptionsList()
            Case "GETOPTIONS"
                QueryResult.ResultList = GetOptions()
            Case "WorkID".ToUpper
                QueryResult(True) = ""
            Case Else
                Return MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select

        Return QueryResult
    End Function

    Private Function GetOptions() As List(Of VeltaNoObject)
        ' With no parent work object the result is an empty list.
        If ParentWorkObject Is Nothing Then
            Return New List(Of VeltaNoObject)
        End If

        Return ParentWorkObject.GetOptions
    End Function

    Public Function GetOptionsList() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        ' Copies the baseline's option dictionary into a plain list; BaseLineOption must be set.
        Dim OptionsCollection = BaseLineOption.GetOptionsList(Nothing)
        For Each XOption As VeltaNoOption In OptionsCollection.List
            ResultList.Add(XOption)
        Next
        Return ResultList
    End Function

    Public Function GetStoredConfigurations() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        ' Reading StoredConfigurations builds its cache if it does not exist yet.
        For Each XOption As VeltaNoStoredConfiguration In StoredConfigurations.List
            ResultList.Add(XOption)
        Next
        Return ResultList
    End Function

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' If the base class reports False, none of this object's caches are cleared.
        ' _ActiveLeafOptions is not touched here, while the other caches return to the state that
        ' their getters rebuild.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedStoredConfigurations = Nothing
        _Revisions = New VeltaNoDictionary
        _CurrentConfiguration = Nothing
        _CurrentRevision = Nothing
        Return True
    End Function

    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        ' The cache is updated only if it has already been built; otherwise the next full build
        ' picks the new child up. A name already present is not added again.
        If _CashedStoredConfigurations IsNot Nothing Then
            Dim XAddedObject As VeltaNoStoredConfiguration = TryCast(AddedObject, VeltaNoStoredConfiguration)
            If XAddedObject IsNot Nothing Then
                If Not _CashedStoredConfigurations.ContainsKey(XAddedObject.Name) Then
                    _CashedStoredConfigurations.Add(XAddedObject, XAddedObject.Name)
                End If
            End If
        End If
    End Sub

    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        ' The object is removed only when the cache holds it; KeyOf returns Nothing otherwise.
        If _CashedStoredConfigurations IsNot Nothing Then
            Dim XRemovedObject As VeltaNoStoredConfiguration = TryCast(RemovedObject, VeltaNoStoredConfiguration)
            If XRemovedObject IsNot Nothing Then
                If _CashedStoredConfigurations.KeyOf(XRemovedObject) IsNot Nothing Then
                    _CashedStoredConfigurations.Remove(XRemovedObject)
                End If
            End If
        End If
    End Sub

    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        End If
        ' GetOrCreate calls reuse existing tabs and sections, so the same template can pass
        ' through several objects without duplicating entries.
        Dim ConfigTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Configuration Management")
        Dim StoreConfSection = ConfigTab.GetOrCreateSection("Store", "")
        Dim StoreConf = StoreConfSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, False, "StoreConfigurationLarge", VeltaNoRibbonItem.Sizes.Large, "Store current configuration", Me, cstStoreConfiguration, True, False, Nothing, False, "")
        Dim ConfigConfigSection = ConfigTab.GetOrCreateSection("Configuration", "")
        ' Objects made with the blank constructor have no ribbon items; they are created here with
        ' AND active.
        If _AndRibbonItem Is Nothing Then
            _AndRibbonItem = New VeltaNoRibbonItem(Nothing, VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "AndIcon", VeltaNoRibbonItem.Sizes.Large, "Activate AND operator for options", Me, cstAndOperator, True, Nothing, True, "")
            _OrRibbonItem = New VeltaNoRibbonItem(Nothing, VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "OrIcon", VeltaNoRibbonItem.Sizes.Large, "Activate OR operator for options", Me, cstOrOperator, True, Nothing, True, "")
            _AndRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
        End If
        ConfigConfigSection.AddToRibbonItems(AndRibbonItem)
        ConfigConfigSection.AddToRibbonItems(OrRibbonItem)

        Dim HighlightTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Configuration Management")
        Dim HighlightConfigSection = HighlightTab.GetOrCreateSection("Highlighting", "")
        ' Session.ActiveUI must be set when this runs.
        If Session.ActiveUI.OptionHighlightRibbonItem IsNot Nothing Then
            HighlightConfigSection.AddToRibbonItems(Session.ActiveUI.OptionHighlightRibbonItem)
        End If
        ' The "Show" tab is hidden when the selected objects are configuration objects.
        If UIMenuAndRibbonTemplate.IsSelectedObjectConfigurationObjects() Then
            Dim ShowTab = UIMenuAndRibbonTemplate.GetRibbonTabByName("Show", True)
            If ShowTab IsNot Nothing Then
                ShowTab.Displayed = False
            End If
        End If

        Return UIMenuAndRibbonTemplate
    End Function

    Public Sub ResetSelectedRevision()
        ' Only the chain is cleared; the next read of Revisions rebuilds it from the current
        ' revision, which stays cached.
        _Revisions.Clear()
    End Sub

    Public Function GetAbsoluteOptionList(Optional ByVal AlreadyListedOptionIDs As HashSet(Of String) = Nothing) As HashSet(Of String)
        If AlreadyListedOptionIDs Is Nothing Then
            AlreadyListedOptionIDs = New HashSet(Of String)
        End If
        ' IDs are gathered from this baseline, then from each higher configuration tools in turn
        ' into the same set, so duplicates collapse; the recursion ends when no higher level is
        ' found. BaseLineOption must be set at each level.
        AlreadyListedOptionIDs = BaseLineOption.GetAbsoluteOptionList(AlreadyListedOptionIDs)
        Dim NextHigherUpConfigurationTools = GetNextHigherUpConfigurationTools(Me)
        If NextHigherUpConfigurationTools Is Nothing Then
            Return AlreadyListedOptionIDs
        End If
        Return NextHigherUpConfigurationTools.GetAbsoluteOptionList(AlreadyListedOptionIDs)
    End Function

    Public Sub SetContextualCurrentRevision()
        Dim RevisionProperty As VeltaNoConfigurationToolsRevisionProperty = GetCurrentRevisionProperty()
        If RevisionProperty IsNot Nothing Then
            ' The context is set before the value is written, so the current revision's ID is
            ' recorded under the root object's context.
            RevisionProperty.SetContext(RootObject)
            Dim CurrentRevision = Me.CurrentRevision
            If CurrentRevision IsNot Nothing Then
                RevisionProperty.SetValue(Me, CurrentRevision.ObjectID, True, False)
            End If
        End If
    End Sub

    Public Function GetRevisionByObjectID(ByVal RevisionObjectID As String) As VeltaNoRevision
        ' Nothing input returns Nothing; otherwise the argument is trimmed and compared exactly
        ' with each sub-object's ID, and a match that is not a revision is passed over.
        If RevisionObjectID Is Nothing Then Return Nothing
        Dim ObjectList As VeltaNoDictionary = GetSubObjectsCollection(Me, Nothing, False, False, False)
        For Each ChildObj As VeltaNoBaseObject In ObjectList.List
            If ChildObj.ObjectID = RevisionObjectID.Trim Then
                Dim CurrentRevision = TryCast(ChildObj, VeltaNoRevision)
                If CurrentRevision IsNot Nothing Then
                    Return CurrentRevision
                End If
            End If
        Next
        Return Nothing
    End Function

    Public Overrides Function GetFirstValidClonedSibbling(Optional ByVal FoundSibblingsSoFar As VeltaNoDictionary = Nothing) As VeltaNoBaseObject
        ' No cloned sibling is looked up for an object whose parent is missing or invalid.
        If (Parent() Is Nothing) OrElse (Not Parent.IsValid()) Then
            Return Nothing
        End If

        Return MyBase.GetFirstValidClonedSibbling(FoundSibblingsSoFar)
    End Function

    Public Overrides Function SaveToFile(ByRef Writer As System.IO.BinaryWriter) As Boolean
        'CONFIGURATION TOOLS ARE NOT SAVED BY THEMSELVES BAUT BY THEIR PARENT
        Dim Result As Boolean = MyBase.SaveToFile(Writer)
        ' The write order, revisions, baseline option ID, then parents, is the order
        ' LoadFromStream reads. A resolved or contextual object writes its live references, which
        ' needs _BaseLineOption to be set; otherwise the ID lists kept from loading are written
        ' back.
        If (_LoadResolved) Or (ContextObject IsNot Nothing) Then
            SaveVeltaNoDictionaryToFile(_Revisions, Writer)
            Writer.Write(_BaseLineOption.ID)
            SaveVeltaNoDictionaryToFile(_ConfigurationToolsParents, Writer)
        Else
            SaveObjectIDListToFile(_RevisionIDList, Writer)
            Writer.Write(_BaseLineOptionID)
            SaveObjectIDListToFile(_ConfigurationToolsParentIDs, Writer)
        End If
        Return Result
    End Function

    Protected Sub SaveOptionsIDList(ByRef Writer As System.IO.BinaryWriter, ByVal OptionsIDList As IEnumerable(Of String))
        ' Writes an Int32 count followed by each string, the layout LoadOptionIDList reads;
        ' Nothing is written as a count of 0.
        If OptionsIDList IsNot Nothing Then
            Writer.Write(OptionsIDList.Count)
            For Each Element As String In OptionsIDList
                Writer.Write(Element)
            Next
        Else
            Dim Counter As Integer = 0
            Writer.Write(Counter)
        End If

    End Sub

    Public Overrides Function LoadFromStream(ByVal FileVersion As Integer, ByRef Reader As System.IO.BinaryReader, ByVal CurrentInstanceID As String) As VeltaNoIO.VeltaNoLoadedObjectStatuses
        Dim MustCreateNewSysOwner As VeltaNoIO.VeltaNoLoadedObjectStatuses = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)
        ' Streams older than version 6 carry the configuration, leaf options and excluded options;
        ' they are read only to advance the reader, and the values are discarded.
        If FileVersion < 6 Then
            Dim LoadedConfiguration As HashSet(Of String) = LoadCurrentConfiguration(Reader)
            Dim LeafOptionsList As List(Of String) = LoadOptionIDList(Reader, New List(Of String))
            Dim ExcludedOptionsList As List(Of String) = LoadOptionIDList(Reader, New List(Of String))
        End If

        ' Revision IDs, the baseline ID and parent IDs are read in the order SaveToFile writes
        ' them and kept as IDs until ProcessReferencesAfterLoad resolves them.
        _RevisionIDList = LoadObjectIDS(Reader, CurrentInstanceID)
        _BaseLineOptionID = VeltaNoBaseObject.AppendIDs(CurrentInstanceID, Reader.ReadString)

        _ConfigurationToolsParentIDs = LoadObjectIDS(Reader, CurrentInstanceID)

        Return MustCreateNewSysOwner
    End Function

    Protected Function LoadCurrentConfiguration(ByRef Reader As System.IO.BinaryReader) As HashSet(Of String)
        Dim CurrentConfig As New HashSet(Of String)
        ' Reads an Int32 count and then that many strings; a count of 0 or less reads nothing, and
        ' duplicate strings collapse in the set.
        Dim Counter As Integer = Reader.ReadInt32
        For Index = 0 To Counter - 1
            CurrentConfig.Add(Reader.ReadString)
        Next
        Return CurrentConfig
    End Function

    Protected Function LoadOptionIDList(ByRef Reader As System.IO.BinaryReader, ByVal OptionsList As List(Of String)) As List(Of String)

        Dim Counter As Integer = Reader.ReadInt32
        For Index = 0 To Counter - 1
            OptionsList.Add(Reader.ReadString)
        Next
        Return OptionsList
    End Function

    Public Overrides Function ProcessReferencesAfterLoad(ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary, ByVal ParentObject As VeltaNoObject, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing) As Boolean

        If Not MyBase.ProcessReferencesAfterLoad(LoadedVeltaNoBaseObjects, ParentObject, CurrentEnvironment) Then Return False

        ' Only the parents and the baseline option are resolved here, and their ID fields are then
        ' set to Nothing; _RevisionIDList is left as loaded.
        _ConfigurationToolsParents = LoadVeltaNoDictionaryFromListOfIDs(_ConfigurationToolsParentIDs, LoadedVeltaNoBaseObjects)

        _BaseLineOption = CType(LoadedVeltaNoBaseObjects.Item(_BaseLineOptionID, -1), VeltaNoOption)

        _ConfigurationToolsParentIDs = Nothing
        _BaseLineOptionID = Nothing


        Return True
    End Function

    ''' <summary>
    ''' After the base items, two collections are added, then three items: copies of the
    ''' configuration and leaf options, then the revisions, baseline and parents, as IDs for save or
    ''' copy and as object references otherwise. Missing collections are written as empty ones so
    ''' the reader always finds the same number of items. The save or copy mode needs
    ''' _BaseLineOption to be set.
    ''' </summary>
    Public Overrides Function MakeObjectSnapShot(Optional ObjectSnapShot As VeltaNoSnapShot = Nothing, Optional ForSaveOrCopy As Boolean = False, Optional VeltaNoMagic As Boolean = False) As VeltaNoSnapShot
        'RECORD: Feature
        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, VeltaNoMagic)
        'RECORD: Cross
        'cross-references are not recorded.

        'RECORD: Vertical relationships
        'Genetic parents
        'Upper-level parents
        If _CurrentConfiguration IsNot Nothing Then
            ObjectSnapShot.Add(New HashSet(Of String)(_CurrentConfiguration))
        Else
            ObjectSnapShot.Add(New HashSet(Of String))
        End If
        If _ActiveLeafOptions IsNot Nothing Then
            ObjectSnapShot.Add(New List(Of String)(_ActiveLeafOptions))
        Else
            ObjectSnapShot.Add(New List(Of String))
        End If
        If ForSaveOrCopy Then
            ObjectSnapShot.Add(ConvertVeltaNoDictionaryToListOfIDs(_Revisions))
            ObjectSnapShot.Add(_BaseLineOption.ID)
            ObjectSnapShot.Add(ConvertVeltaNoDictionaryToListOfIDs(_ConfigurationToolsParents))
        Else
            If _Revisions IsNot Nothing Then
                ObjectSnapShot.Add(New VeltaNoDictionary(_Revisions))
            Else
                ObjectSnapShot.Add(New VeltaNoDictionary())
            End If
            ObjectSnapShot.Add(_BaseLineOption)
            ObjectSnapShot.Add(New VeltaNoDictionary(_ConfigurationToolsParents))
        End If
        Return ObjectSnapShot
    End Function

    ''' <summary>
    ''' Items are read in the order MakeObjectSnapShot adds them: configuration, leaf options,
    ''' revisions, baseline option, parents. In load or copy mode the baseline option keeps its
    ''' current value when its ID is not among the loaded objects, and LoadedVeltaNoBaseObjects
    ''' must then be supplied.
    ''' </summary>
    Public Overrides Function ReadObjectSnapShot(ObjectSnapShot As VeltaNoSnapShot, VeltaNoMagic As Boolean, Optional ForLoadOrCopy As Boolean = False, Optional LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, Optional ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot
        'RECORD: Feature
        Dim Result As VeltaNoSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)
        'RECORD: Cross
        'cross-references are not read
        'RECORD: Vertical relatipnships
        'Genetic parents
        'Upper-level parents
        _CurrentConfiguration = CType(ObjectSnapShot.ReadItem, HashSet(Of String))
        ' The configuration and leaf lists are taken as stored in the snapshot, which holds copies
        ' made by MakeObjectSnapShot.
        _ActiveLeafOptions = CType(ObjectSnapShot.ReadItem, List(Of String))
        ' In load or copy mode the revision and parent ID lists are turned back into dictionaries
        ' through LoadedVeltaNoBaseObjects and ExtendedObjectsCollection.
        If ForLoadOrCopy Then
            'Revisions are to be read in Configuration Tools.
            _Revisions = ConvertListOfGuidsInVeltaNoDictionary(CType(ObjectSnapShot.ReadItem, List(Of String)), LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
            'Basic option are loaded only if load or cloning is succesful
            Dim OptionID As String = CStr(ObjectSnapShot.ReadItem)
            If LoadedVeltaNoBaseObjects.ContainsKey(OptionID) Then
                _BaseLineOption = CType(LoadedVeltaNoBaseObjects.Item(OptionID, -1), VeltaNoOption)
            End If
            'ParentAssemblies are to be read in Configuration Tools.
            _ConfigurationToolsParents = ConvertListOfGuidsInVeltaNoDictionary(CType(ObjectSnapShot.ReadItem, List(Of String)), LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
        Else
            ' Outside load or copy mode the stored references are restored directly, and
            ' _BaseLineOption takes the stored value even when it is Nothing.
            _Revisions = CType(ObjectSnapShot.ReadItem, VeltaNoDictionary)
            'Basic option are loaded only if load or cloning is succesful
            _BaseLineOption = CType(ObjectSnapShot.ReadItem, VeltaNoOption)
            'ParentAssemblies are to be read in Configuration Tools.
            _ConfigurationToolsParents = CType(ObjectSnapShot.ReadItem, VeltaNoDictionary)
        End If
        Return Result
    End Function

    Public Overrides Sub AssignToCurrentRev(ContextualConfigurationTools As VeltaNoConfigurationTools)
        'Does nothing in lower
    End Sub

    Public Overrides Sub AssignToActiveLeafOptions(ContextualConfigurationTools As VeltaNoConfigurationTools, Optional Reset As Boolean = True)
        'Does nothing in lower
    End Sub

    '*******************************************************************************************
    '***                             Event detection overload                                ***
    '*******************************************************************************************
    Private Sub VeltaNoConfigurationTools_ObjectValueChanged(ByVal SourceObject As VeltaNoObject, ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder) Handles Me.ObjectValueChanged
        'DETECT IF MODIFICATION OF CUURENT REVISION
        If (_PreviousCurrentRevision IsNot Nothing) AndAlso (Not (CurrentRevision Is _PreviousCurrentRevision)) Then
            ' Runs on every ObjectValueChanged of this object but acts only when a previous
            ' current revision is known and differs from the one CurrentRevision now resolves.
            ' Updating _PreviousCurrentRevision afterwards keeps later events from handling the
            ' same change twice; while it is Nothing, no change is detected here.
            CurrentRevisionChanged(CurrentRevision)
            _PreviousCurrentRevision = CurrentRevision

        End If
    End Sub

    Public Event ConfigurationChanged(ByVal AttachedObject As VeltaNoConfigurationTools)

    Public Sub Raise_ConfigurationChanged()
        ' With a parent, every validation result under the root is reset and connections on the
        ' top-level graphical objects are updated. The session then always resets option-dependent
        ' UI objects and refreshes all GUIs.
        If Not Parent Is Nothing Then
            'Upon configuration change, all validation tests are to be re-evaluated.
            RootObject.ResetValidationStatus(Nothing, Nothing)
            RootObject.UpdateConnectionsOnAllTopMostGraphicalObjects()
        End If
        VeltaNoGlobalStuff.Session.ResetUIObjectsPerOptions()
        VeltaNoGlobalStuff.Session.RefreshGUIs()
    End Sub

End Class
