' Defines the core tree object of the kernel. Each instance hangs under parents through
' composition links held in _Parents, and owns children and relational links in its own
' dictionaries. Most properties answer by walking up the parent chain: project, environment, root
' object, configuration tools and hierarchical paths. Several of them store their answer in
' private fields the first time they are asked. Construction runs in a fixed order: base
' construction, attaching to the parent, assigning the current revision and leaf options, then the
' DefineSystemSettings hook. Linked-object queries build a cache of usable links once, then filter
' it by direction and cardinality rule.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Runtime.Serialization.Formatters.Binary
Imports System
Imports System.IO
Imports System.Drawing
Imports WW.Cad.Model
#Region "My VeltaNo kernal object class"
Partial Public Class VeltaNoObject : Inherits VeltaNoBaseObject : Implements VeltaNoInterfaces.IVeltaNoMenuCaller

#Region "Constructors"

#Region "Full VeltaNoObject"
    ''' <summary>
    ''' The blank-creation constructor only forwards the flag to the base class. Unlike the other
    ''' constructors, it assigns no revision, no leaf options and no system settings.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    '''  This New is used to create the VeltaNoObject as a root object and only with an ID. Therefore it can no be re-numbered unlocked
    ''' </summary>
    ''' <param name="IsSystem"></param>
    ''' <param name="ReadOnly"></param>
    ''' <remarks></remarks>
    Public Sub New(Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal ForLoad As Boolean = False, Optional ByVal ObjectID As String = "")
        MyBase.New(IsSystem, [ReadOnly], ObjectID)
        ' When the base constructor has flagged CreationError, the object is left without
        ' revision, leaf options or settings, and IsValid will report it invalid.
        If CreationError Then Exit Sub
        ' ConfigurationTools(Me, False) names this object as the initial caller, so its own
        ' ChildConfigurationTools are skipped and the lookup goes to the parent. With no parent it
        ' gives Nothing.
        AssignToCurrentRev(ConfigurationTools(Me, False))
        AssignToActiveLeafOptions(Me.ConfigurationTools(Me, False), True)
        ' DefineSystemSettings runs last, so an override already sees the revision and leaf
        ' options assigned above.
        DefineSystemSettings()
    End Sub
    '''<summary>
    ''' This New is used to create the VeltaNoObject but is to be used only by derived class from VeltaNoObject
    '''</summary>
    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional FromDerivedClass As Boolean = False, Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing, Optional ByVal OverwriteRevisionStatus As Boolean = False, Optional ByVal ObjectID As String = "")
        MyBase.New(IsSystem, [ReadOnly], ObjectID)
        ' A failed base construction stops here, before the object is attached to Parent or any
        ' event is raised.
        If Me.CreationError Then Exit Sub

        ' The revision-lock check is skipped when the caller passes OverwriteRevisionStatus or
        ' while the shared IsUpgrading flag is set. In those cases children can be created under a
        ' locked revision.
        If Not (OverwriteRevisionStatus Or IsUpgrading) Then
            ' The lock is read on the parent's root object, using the parent's configuration
            ' tools. When it is locked, the user sees a message and the object is marked with
            ' CreationError, so IsValid returns False for it.
            If Parent.RootObject IsNot Nothing AndAlso Parent.RootObject.IsObjectRevisionLocked(Parent.ConfigurationTools) = RevisionLockStatuses.Locked Then
                Parent.Session.ShowMessage("'" & Parent.DisplayedLabel & "' is currently in a 'locked' revision state. Can't create object.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                Me._CreationError = True
                Exit Sub
            End If
        End If

        ' The attach comes before the lookups below because RootObject returns Me while _Parents
        ' is empty. Only once this object is linked can the root's configuration tools be reached
        ' through the parent.
        Parent.AddAsChild(Me, False, Nothing, GraphicalContext)
        ' Objects created through this constructor take the InstanceID of the parent they were
        ' created under.
        Me._InstanceID = Parent.InstanceID

        Dim LocalConfTools As VeltaNoConfigurationTools = Nothing
        ' The root's own ConfigurationTools are used here, not this object's walk up through its
        ' parents.
        If Me.RootObject IsNot Nothing Then LocalConfTools = Me.RootObject.ConfigurationTools
        AssignToCurrentRev(LocalConfTools)
        AssignToActiveLeafOptions(LocalConfTools, True)
        DefineSystemSettings()
        ' Flags the new object as changed, so ObjectHasChanged reports it before any further edit.
        SetObjectHasChanged()
        ' Callers passing FromDerivedClass = True do not get the ObjectChildAdded event raised
        ' from this constructor.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub
    ''' <summary>
    ''' Empty hook called at the end of both full constructors. Derived classes override it to run
    ''' after revision and leaf options have been assigned.
    ''' </summary>
    Protected Overridable Sub DefineSystemSettings()
    End Sub
#End Region

#End Region

#Region "VeltaNo kernal object callable overridable functions"

#Region "VeltaNoObject Properties and functions"
    ''' <summary>Determines whether an object is read only. That function will also consolidate the 'RevisionLocked' status of the VeltaNoObject to determine it's Read only VirtualFlag</summary>
    Public Overrides Property [ReadOnly]() As Boolean
        Get
            ' Select Case True takes the first case that is true, so the order decides the result.
            ' A missing or package environment wins first, then the stored base flag. The session
            ' itself is writable, and only after that is the revision lock consulted. Example: a
            ' locked object under a package environment returns True from the first case, and the
            ' lock is never checked.
            Select Case True
                Case Me.Environment Is Nothing OrElse Me.Environment.IsPackage
                    Return True
                Case MyBase.ReadOnly
                    Return True
                Case Me Is Session
                    Return False
                Case RootObject IsNot Nothing AndAlso Me.IsObjectRevisionLocked(Me.RootObject.ConfigurationTools) = RevisionLockStatuses.Locked
                    Return True
                Case Else
                    Return False
            End Select
        End Get
        Set(ByVal Value As Boolean)
            ' The setter stores only the raw flag. The getter can still return True because of the
            ' environment or a revision lock, even right after False was set.
            _ReadOnly = Value
        End Set
    End Property
    Public Overrides ReadOnly Property Project() As VeltaNoProject
        Get
            Dim TheProject As VeltaNoProject = Nothing
            ' Walks up through parents until a VeltaNoProject is found, and gives Nothing when
            ' the chain ends without one.
            If VeltaNoTypeTest(Me, GetType(VeltaNoProject)) Then
                ' An object that is itself a project ends the walk and returns itself.
                TheProject = CType(Me, VeltaNoProject)
            Else
                Dim MyParent As VeltaNoObject = Me.Parent
                If MyParent IsNot Nothing Then TheProject = MyParent.Project
            End If
            Return TheProject
        End Get
    End Property
    ''' <summary>
    ''' Environment is found by climbing Parent until some override returns one. LoadIfEmpty is not
    ''' used at this level. A parent-less object gets Nothing, which in turn makes ReadOnly return
    ''' True.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Environment(Optional ByVal LoadIfEmpty As Boolean = True) As VeltaNoEnvironment
        Get
            If Me.Parent IsNot Nothing Then
                Return Me.Parent.Environment
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property IsValid(Optional ByVal FullConf As Boolean = False, Optional ByVal WithoutOverload As Boolean = False) As Boolean
        Get
            ' Each mode caches its own result once calculated, and nothing in this class
            ' clears the flags. A parent-less object can only be valid in full configuration,
            ' and only if VeltaNoValidationTest(True) passes.
            If FullConf And _FullConfValidationCalculated Then
                Return _FullConfIsValid
            ElseIf Not FullConf And _StandardValidationCalculated Then
                Return _StandardIsValid
            Else
                Dim Valid As Boolean = False
                ' Deleted objects and objects with a creation error are rejected before any
                ' validation test runs. A parent-less object in standard mode is rejected without
                ' calling VeltaNoValidationTest.
                Select Case True
                    Case IsDeleted
                        Valid = False
                    Case CreationError
                        Valid = False
                    Case Parent Is Nothing And Not FullConf
                        Valid = False
                    Case Parent Is Nothing And FullConf And Not VeltaNoValidationTest(FullConf)
                        Valid = False
                    ' This case returns False at once, so neither cache field is written for it
                    ' and the test runs again on the next call.
                    Case Not VeltaNoValidationTest(FullConf)
                        Return False
                    Case Else
                        Valid = True
                End Select
                ' Full mode returns the locally computed result and marks it as calculated.
                If FullConf Then
                    _FullConfValidationCalculated = True
                    _FullConfIsValid = Valid
                    Return _FullConfIsValid
                Else
                    ' In standard mode the local result is only stored in _StandardIsValid. The
                    ' value actually returned comes from the base class's IsValid.
                    _StandardIsValid = Valid
                    Return MyBase.IsValid(FullConf, WithoutOverload)
                End If
            End If
        End Get
    End Property
#End Region


#Region "Linked objects related properties and functions"
    ''' <summary>
    ''' Every entry is cast to VeltaNoRelationalLink by SetCashedLinkedAndObjects and
    ''' ObjectHasChanged, so only relational links may be added here.
    ''' </summary>
    Protected _RelationalLinks As New VeltaNoDictionary
    ''' <summary>
    ''' This function will provide the list of objects linked to the current object. The query can be filered by specifying in which ditection the link should be attestes.
    ''' </summary>
    ''' <param name="Direction">Usually put in relation to 'Me' and the othe object?? Needs to be further investigated</param>
    Public ReadOnly Property LinkedObjects(Optional ByVal Direction As VeltaNoRelationalLink.LinkDirections = VeltaNoRelationalLink.LinkDirections.NONE, Optional ByVal CardinalityRuleName As String = "") As VeltaNoDictionary
        Get
            Dim List As New VeltaNoDictionary
            ' The link cache is built on the first query and reused by later ones, including
            ' GetLinksWithObject.
            If _CashedLinksAndObjects Is Nothing Then SetCashedLinkedAndObjects()
            Dim FilteredList As Dictionary(Of VeltaNoRelationalLink, VeltaNoObject) = FilterLinksOnDirectionAndCardinalityRule(_CashedLinksAndObjects, Direction, CardinalityRuleName)
            For Each FilteredCode As KeyValuePair(Of VeltaNoRelationalLink, VeltaNoObject) In FilteredList
                List.Add(FilteredCode.Value)
            Next
            ' If a general-link sequencing object exists, its GetOrder sets the order of the
            ' returned objects. Otherwise they come in the cache dictionary's order.
            Dim MyGS As VeltaNoSequence = GetSequencingObjectIfItExists(VeltaNoSequence.Types.GeneralLink)
            If MyGS IsNot Nothing Then List = MyGS.GetOrder(List)
            Return List
        End Get
    End Property
    ''' <summary>
    ''' Maps each usable link to the object at its other end. Nothing means the cache has not been
    ''' built yet.
    ''' </summary>
    Private _CashedLinksAndObjects As Dictionary(Of VeltaNoRelationalLink, VeltaNoObject)
    ''' <summary>
    ''' Keeps a link only if it is valid and not removed, and its far object exists, is valid, is
    ''' not removed and has no valid removed clone. A link listed twice in _RelationalLinks is
    ''' stored once, because of the ContainsKey check.
    ''' </summary>
    Private Sub SetCashedLinkedAndObjects()
        _CashedLinksAndObjects = New Dictionary(Of VeltaNoRelationalLink, VeltaNoObject)
        For Each NextLinkCode As VeltaNoBaseObject In Me._RelationalLinks.List
            Dim MyLink As VeltaNoRelationalLink = CType(NextLinkCode, VeltaNoRelationalLink)
            If MyLink.IsValid AndAlso Not MyLink.IsRemoved Then
                ' GetLinkedObject(Me) returns the end of the link seen from this object, that is,
                ' the other extremity.
                Dim TheLinkedObject As VeltaNoObject = MyLink.GetLinkedObject(Me)
                If TheLinkedObject IsNot Nothing Then
                    If TheLinkedObject.IsValid AndAlso Not TheLinkedObject.IsRemoved AndAlso Not TheLinkedObject.HasValidRemovedClone Then
                        If Not _CashedLinksAndObjects.ContainsKey(MyLink) Then
                            _CashedLinksAndObjects.Add(MyLink, TheLinkedObject)
                        End If
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Keeps the entries whose link is associated with CardinalityRuleName and whose direction
    ''' matches. NONE keeps every direction, FROM keeps links whose Source is Me, and TO keeps those
    ''' whose Destination is Me. Example: a link from Me to B appears for NONE and FROM but not for
    ''' TO. Any other direction value adds nothing. An exception during filtering is swallowed, and
    ''' the entries gathered so far are returned.
    ''' </summary>
    Private Function FilterLinksOnDirectionAndCardinalityRule(ByVal AllLinksAbdObjects As Dictionary(Of VeltaNoRelationalLink, VeltaNoObject), ByVal Direction As VeltaNoRelationalLink.LinkDirections, ByVal CardinalityRuleName As String) As Dictionary(Of VeltaNoRelationalLink, VeltaNoObject)
        Dim FilteredList As New Dictionary(Of VeltaNoRelationalLink, VeltaNoObject)
        Try
            For Each MyLinkObject As KeyValuePair(Of VeltaNoRelationalLink, VeltaNoObject) In AllLinksAbdObjects
                Dim MyLink As VeltaNoRelationalLink = MyLinkObject.Key
                Dim MyObject As VeltaNoObject = MyLinkObject.Value
                If MyLink.IsAssociatedToCardinalityRule(CardinalityRuleName) Then
                    Select Case Direction
                        Case VeltaNoRelationalLink.LinkDirections.NONE
                            FilteredList.Add(MyLink, MyObject)
                        Case VeltaNoRelationalLink.LinkDirections.FROM
                            If MyLink.Source Is Me Then FilteredList.Add(MyLink, MyObject)
                        Case VeltaNoRelationalLink.LinkDirections.TO
                            If MyLink.Destination Is Me Then FilteredList.Add(MyLink, MyObject)
                    End Select
                End If
            Next
        Catch ex As Exception
        End Try
        Return FilteredList
    End Function
    ''' <summary>
    ''' This function will provide the list of links with the specified object. The query can be filered by specifying in which departion the link should be attestes.
    ''' </summary>
    ''' <param name="Direction">Use this parameter to specify that the same direction or the inverse direction of the same neime is preferred</param>
    Public ReadOnly Property GetLinksWithObject(ByVal OtherExtremityObject As VeltaNoObject, Optional ByVal Direction As VeltaNoRelationalLink.LinkDirections = VeltaNoRelationalLink.LinkDirections.NONE, Optional ByVal CardinalityRuleName As String = "") As VeltaNoDictionary
        Get
            If _CashedLinksAndObjects Is Nothing Then SetCashedLinkedAndObjects()
            Dim FilteredList As Dictionary(Of VeltaNoRelationalLink, VeltaNoObject) = FilterLinksOnDirectionAndCardinalityRule(_CashedLinksAndObjects, Direction, CardinalityRuleName)
            Dim FilterOnLinkdLinksAndObjects As New VeltaNoDictionary
            For Each MyLinkObject As KeyValuePair(Of VeltaNoRelationalLink, VeltaNoObject) In FilteredList
                Dim MyLink As VeltaNoRelationalLink = MyLinkObject.Key
                Dim MyObject As VeltaNoObject = MyLinkObject.Value
                ' With OtherExtremityObject as Nothing, every filtered link is kept. Otherwise
                ' only links whose far end is that exact instance, compared by reference, are
                ' kept.
                Select Case True
                    Case OtherExtremityObject Is Nothing
                        FilterOnLinkdLinksAndObjects.Add(MyLinkObject.Key)
                    Case MyObject Is OtherExtremityObject
                        FilterOnLinkdLinksAndObjects.Add(MyLinkObject.Key)
                End Select
            Next
            ' Returns the links themselves, not the linked objects, and applies no sequencing
            ' order, unlike LinkedObjects.
            Return FilterOnLinkdLinksAndObjects
        End Get
    End Property
#End Region

#Region "Composition Links and Hierarchical Properpies and Functions"
    ''' <param name="UpToObject">When UpToObject is set to a specificc object, the returen dictionnary contains all the object up to the first occurence of UpTo object</param>
    Public Overridable ReadOnly Property HierarchicalPathByObjects(Optional ByVal UpToObject As VeltaNoObject = Nothing) As VeltaNoDictionary
        Get
            ' Recursion climbs AbsoluteParent until it reaches the session or UpToObject; neither
            ' of those is added. Each level appends itself on the way back, so the list runs from
            ' the top down to Me. Example: for Session > A > B, B gives [A, B], and with
            ' UpToObject = A it gives [B]. A parent-less object with no UpToObject gives [Me],
            ' since Nothing Is Nothing holds.
            Dim TheList As VeltaNoDictionary
            If Me.AbsoluteParent Is Session OrElse Me.AbsoluteParent Is UpToObject Then
                TheList = New VeltaNoDictionary
                TheList.Add(Me)
            Else
                TheList = AbsoluteParent.HierarchicalPathByObjects(UpToObject)
                TheList.Add(Me)
            End If
            Return TheList
        End Get
    End Property
    Public Overridable ReadOnly Property HierarchicalPathByString() As String
        Get
            ' IDs are joined with "|" from the first object under the session down to Me, e.g.
            ' "A|B" for B under A. Unlike HierarchicalPathByObjects, this walks Parent rather than
            ' AbsoluteParent.
            Dim TheList As String = ""
            If Me.Parent Is Session Then
                TheList = ID
            Else
                TheList &= Parent.HierarchicalPathByString & "|" & ID
            End If
            Return TheList
        End Get
    End Property
    Public Overridable ReadOnly Property DefaultQuery As VeltaNoExplorerQuery
        Get
            Return _DefaultQuery
        End Get
    End Property
    ''' <summary>
    ''' Holds the root found through the parents. Once set, it is returned without walking the chain
    ''' again.
    ''' </summary>
    Private _CashedRootObject As VeltaNoObject
    Public Overrides ReadOnly Property RootObject As VeltaNoObject
        Get
            ' An object with no parent links is its own root, and that answer is not cached.
            If _Parents Is Nothing OrElse _Parents.Count = 0 Then
                Return Me
            Else
                If _CashedRootObject Is Nothing Then
                    Select Case True
                        ' When no parent link has a source, Me is returned without caching, so the
                        ' walk is retried on the next call.
                        Case AbsoluteParent Is Nothing
                            Return Me
                        ' Directly under a session, class catalogue or session saving folder, this
                        ' object is the root. Otherwise it inherits its parent's root. Example:
                        ' Session > P > C makes C ask P, P returns itself, and C caches P.
                        Case VeltaNoTypeTest(AbsoluteParent, GetType(VeltaNoSession))
                            _CashedRootObject = Me
                        Case VeltaNoTypeTest(AbsoluteParent, GetType(VeltaNoClassCatalogue))
                            _CashedRootObject = Me
                        Case VeltaNoTypeTest(AbsoluteParent, GetType(VeltaNoSessionSavingFolder))
                            _CashedRootObject = Me
                        Case Else
                            _CashedRootObject = AbsoluteParent.RootObject
                    End Select
                End If
                Return _CashedRootObject
            End If
        End Get
    End Property
    Public ReadOnly Property AbsoluteParent As VeltaNoObject
        Get
            ' Returns the Source of the first composition link in _Parents that has one; later
            ' parent links are ignored. The result is Nothing when no link has a source. Every
            ' entry must be a VeltaNoCompositionLink for the CType to succeed.
            For Each MyParentLinkCode As VeltaNoBaseObject In _Parents.List
                Dim MyParentLink As VeltaNoCompositionLink = CType(MyParentLinkCode, VeltaNoCompositionLink)
                If MyParentLink.Source IsNot Nothing Then Return MyParentLink.Source
            Next
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property IsRootObject As Boolean
        Get
            ' The comparison is by reference, so it depends on RootObject, including any value it
            ' has cached.
            If RootObject Is Me Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property ObjectHasChanged As Boolean
        Get
            ' Reports a change from the object's own flag, then from any relational link, then
            ' from any child composition link. A change deeper in the tree counts only as far as
            ' those links report it themselves.
            If _ObjectHasChanged Then
                Return True
            Else
                For Each MyLinkCode As VeltaNoBaseObject In _RelationalLinks.List
                    Dim MyLink As VeltaNoRelationalLink = CType(MyLinkCode, VeltaNoRelationalLink)
                    If MyLink.ObjectHasChanged Then Return True
                Next
                For Each MyChildLinkCode As VeltaNoBaseObject In _Children.List
                    Dim MyChildLink As VeltaNoCompositionLink = CType(MyChildLinkCode, VeltaNoCompositionLink)
                    If MyChildLink.ObjectHasChanged Then Return True
                Next
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property HierarchicalDepth As Integer
        Get
            ' Uses the unrestricted path, so an object directly under the session has depth 1 and
            ' each level below adds one.
            Return HierarchicalPathByObjects.Count
        End Get
    End Property
#End Region

#Region "Object characterization functions"
    Public Overridable ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            ' The base label is the ID; UseExtendedLabel has no effect at this level.
            Return ID.ToString
        End Get
    End Property
    Public Overridable ReadOnly Property DisplayedLabelV2(Optional DisplayedParent As VeltaNoObject = Nothing, Optional UseExtendedLabel As Boolean = True, Optional Separator As String = "-") As String
        Get
            ' DisplayedParent and Separator are ignored here. Only UseExtendedLabel is passed on,
            ' and it defaults to True, unlike DisplayedLabel.
            Return DisplayedLabel(UseExtendedLabel)
        End Get
    End Property

#End Region

#Region "Icons functions"
    ''' <summary>This overridable will provide the defetaul Icon that will be shown for the specific derived VeltaNoObject</summary>
    Public Overridable ReadOnly Property IconName() As String
        Get
            Return "Default"
        End Get
    End Property
    Public Overridable ReadOnly Property IconImage() As Image
        Get
            ' Looks up IconName in the environment's icon set first, then in the session's system
            ' icons. If neither has it, or a lookup throws, it falls back to the session's own
            ' IconImage.
            Dim Icon As Image = Nothing
            Try
                If Me.Environment IsNot Nothing Then
                    Me.Environment.Icons.TryGetValue(Me.IconName, Icon)
                    If Icon IsNot Nothing Then Return Icon
                End If
                'pour n'importe quel installexecutable.exe
                If Icon Is Nothing Then
                    Session.SystemIcons.TryGetValue(Me.IconName, Icon)
                    If Icon IsNot Nothing Then Return Icon
                End If
            Catch ex As Exception
            End Try
            Return Me.Session.IconImage
        End Get
    End Property
#End Region

#Region "Load and save base functions"
    Public Overridable ReadOnly Property ExplorerQueries(Optional ByVal QueriesSoFar As Dictionary(Of String, VeltaNoExplorerQuery) = Nothing) As Dictionary(Of String, VeltaNoExplorerQuery)
        Get
            ' Merges the native queries for this object, then for its child configuration tools,
            ' into QueriesSoFar, keyed by query name. The first name found wins, so an object
            ' query hides a configuration query with the same name. The caller's dictionary is
            ' filled in place and returned. Environment must not be Nothing here.
            If QueriesSoFar Is Nothing Then QueriesSoFar = New Dictionary(Of String, VeltaNoExplorerQuery)
            For Each MyQuery As KeyValuePair(Of String, VeltaNoExplorerQuery) In Me.Environment.GetNativeQueryForObjet(Me, Nothing)
                Dim MyBaseClassQ As VeltaNoExplorerQuery = MyQuery.Value
                If Not QueriesSoFar.ContainsKey(MyBaseClassQ.Name) Then QueriesSoFar.Add(MyBaseClassQ.Name, MyBaseClassQ)
            Next
            If Me.ChildConfigurationTools IsNot Nothing Then
                For Each ConfQuery As KeyValuePair(Of String, VeltaNoExplorerQuery) In Me.Environment.GetNativeQueryForObjet(ChildConfigurationTools, Nothing)
                    Dim MyConfQ As VeltaNoExplorerQuery = ConfQuery.Value
                    If Not QueriesSoFar.ContainsKey(MyConfQ.Name) Then QueriesSoFar.Add(MyConfQ.Name, MyConfQ)
                Next
            End If
            Return QueriesSoFar
        End Get
    End Property
#End Region

#End Region

#Region "Object configuration"
    ' Parent be a class in the current class configuration or the parent of an object in the current object configuration
    Public Overrides ReadOnly Property ConfigurationTools(Optional ByVal InitialCallerObject As VeltaNoBaseObject = Nothing, Optional FullConf As Boolean = False) As VeltaNoConfigurationTools
        Get
            ' With no parent the answer is Nothing, even if the object carries its own tools.
            ' Example: C under P, where P carries valid tools T. C.ConfigurationTools(C) skips C's
            ' own tools and asks P with C as the initial caller; P is not C, so it returns T.
            ' Called with the default Nothing, C returns its own valid tools if it has any.
            If Parent(FullConf) Is Nothing Then Return Nothing
            If Not (InitialCallerObject Is Me) Then
                If ChildConfigurationTools IsNot Nothing Then Return ChildConfigurationTools
            End If
            Return Parent(FullConf).ConfigurationTools(InitialCallerObject, FullConf)
        End Get
    End Property
    Public Overridable ReadOnly Property CarriesConfigurationTools As Boolean
        Get
            ' True only when valid child tools exist, because ChildConfigurationTools hides
            ' invalid ones.
            Dim CarriesConfToosl As Boolean = False
            If ChildConfigurationTools IsNot Nothing Then CarriesConfToosl = True
            Return CarriesConfToosl
        End Get
    End Property
    Private _ChildConfigurationTools As VeltaNoConfigurationTools
    Public ReadOnly Property ChildConfigurationTools As VeltaNoConfigurationTools
        Get
            ' Invalid tools are treated as absent, so every caller of this property only ever sees
            ' valid tools or Nothing.
            Select Case True
                Case _ChildConfigurationTools Is Nothing
                    Return Nothing
                Case _ChildConfigurationTools.IsValid
                    Return _ChildConfigurationTools
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
#End Region

#Region "Cut/Copy member functions"

#End Region

#Region "Revision Management"
#Region "Properties, function and Algorithms"


#End Region
#End Region

#Region "Unique ID Management"
    ''' <summary>
    ''' Per-scope cache of ID-to-work-object lists, keyed by the uniqueness control class. Two
    ''' reference objects with the same scope class share one list.
    ''' </summary>
    Private _CashedLocalSubObjectsIDValues As Dictionary(Of VeltaNoClass, Dictionary(Of String, VeltaNoWorkObject))
    ''' <summary>
    ''' This function will provide the current list of all unique sub objects values in the Uniqueness scope defined by the ReferenceWorkobject
    ''' </summary>
    ''' <param name="ReferenceWorkObject"></param>
    ''' <param name="CurrentNumberingFormat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CashedLocalSubObjectsIDValues(ByVal ReferenceWorkObject As VeltaNoWorkObject, Optional ByVal CurrentNumberingFormat As VeltaNoNumberingFormat = Nothing) As Dictionary(Of String, VeltaNoWorkObject)
        Get
            Try
                ' A missing class or scope gives a new empty dictionary that is not cached. Any
                ' exception also yields an empty dictionary.
                If ReferenceWorkObject.Class Is Nothing Then Return New Dictionary(Of String, VeltaNoWorkObject)
                Dim Scope As VeltaNoClass = ReferenceWorkObject.Class.GetUniquenessControlClass
                If Scope Is Nothing Then Return New Dictionary(Of String, VeltaNoWorkObject)
                If _CashedLocalSubObjectsIDValues Is Nothing Then _CashedLocalSubObjectsIDValues = New Dictionary(Of VeltaNoClass, Dictionary(Of String, VeltaNoWorkObject))
                ' The list is taken from the first reference object that asks for a given scope.
                ' For that scope, the CurrentNumberingFormat of any later call is not used.
                If Not _CashedLocalSubObjectsIDValues.ContainsKey(Scope) Then _CashedLocalSubObjectsIDValues.Add(Scope, ReferenceWorkObject.GetUniquenessScopeIDList(CurrentNumberingFormat))
                ' The cleanup removes invalid entries from the cached dictionary itself, so the
                ' cache shrinks in place and callers receive that same instance.
                Return CleanUniquenessScopeIDList(_CashedLocalSubObjectsIDValues.Item(Scope))
            Catch ex As Exception
                Return New Dictionary(Of String, VeltaNoWorkObject)
            End Try
        End Get
    End Property
    Private _CashedGlobalSubObjectsIDValues As Dictionary(Of VeltaNoClass, Dictionary(Of String, VeltaNoWorkObject))
    ''' <summary>
    ''' This function will provide the current list of all unique sub objects values in the Uniqueness scope defined by the ReferenceWorkobject
    ''' </summary>
    ''' <param name="ReferenceWorkObject"></param>
    ''' <param name="CurrentNumberingFormat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CashedGlobalSubObjectsIDValues(ByVal ReferenceWorkObject As VeltaNoWorkObject, Optional ByVal CurrentNumberingFormat As VeltaNoNumberingFormat = Nothing) As Dictionary(Of String, VeltaNoWorkObject)
        Get
            Try
                If ReferenceWorkObject.Class Is Nothing Then Return New Dictionary(Of String, VeltaNoWorkObject)
                Dim Scope As VeltaNoClass = ReferenceWorkObject.Class.GetUniquenessControlClass
                If Scope Is Nothing Then Return New Dictionary(Of String, VeltaNoWorkObject)
                If _CashedGlobalSubObjectsIDValues Is Nothing Then _CashedGlobalSubObjectsIDValues = New Dictionary(Of VeltaNoClass, Dictionary(Of String, VeltaNoWorkObject))
                ' Same steps as the local property, but kept in a separate cache field, so the two
                ' caches fill independently even for the same scope.
                If Not _CashedGlobalSubObjectsIDValues.ContainsKey(Scope) Then _CashedGlobalSubObjectsIDValues.Add(Scope, ReferenceWorkObject.GetUniquenessScopeIDList(CurrentNumberingFormat))
                Return CleanUniquenessScopeIDList(_CashedGlobalSubObjectsIDValues.Item(Scope))
            Catch ex As Exception
                Return New Dictionary(Of String, VeltaNoWorkObject)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Drops the entries whose work object is no longer valid. Keys are collected first because a
    ''' Dictionary cannot be changed while it is being enumerated. A Nothing list returns Nothing.
    ''' </summary>
    Private Function CleanUniquenessScopeIDList(ByVal RawUniquenessScopeList As Dictionary(Of String, VeltaNoWorkObject)) As Dictionary(Of String, VeltaNoWorkObject)
        If RawUniquenessScopeList Is Nothing Then Exit Function
        Dim KeysToRemove As New List(Of String)
        For Each ScopeCode As KeyValuePair(Of String, VeltaNoWorkObject) In RawUniquenessScopeList
            Dim MySO As VeltaNoObject = ScopeCode.Value
            If Not MySO.IsValid Then
                KeysToRemove.Add(ScopeCode.Key)
            End If
        Next
        For Each KeyToRemove As String In KeysToRemove
            RawUniquenessScopeList.Remove(KeyToRemove)
        Next
        Return RawUniquenessScopeList
    End Function
#End Region

#Region "Renumbering algorithm"
    ''' <summary>
    ''' Shared by all instances rather than held per object.
    ''' </summary>
    Public Shared Property RenumberingStructreInProcess As Boolean = False
    Public ReadOnly Property RootWorkObject As VeltaNoWorkObject
        Get
            ' Nothing when the root object is not a work object.
            Return TryCast(Me.RootObject, VeltaNoWorkObject)
        End Get
    End Property
#End Region

#Region "Project Duplication member functions"

#Region "Original project context creation functions"

    Public Overrides ReadOnly Property IsCorrupted() As Boolean
        Get
            ' An object with a non-blank FilePath but no children is reported as corrupted. A
            ' blank path is never reported as corrupted.
            If FilePath.Trim <> "" Then
                If _Children.Count = 0 Then Return True
            End If
            Return False
        End Get
    End Property

#End Region
#End Region

#Region "Load and Save member functions"

#End Region

#Region "Graphical member functions"
    Public Overridable ReadOnly Property GraphicalObjectsPath(Optional ByVal CurrentPath As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        Get
            ' The base adds nothing: it returns the given path unchanged, or a new empty
            ' dictionary when none is passed.
            If CurrentPath Is Nothing Then CurrentPath = New VeltaNoDictionary
            Return CurrentPath
        End Get
    End Property
    Public Overridable ReadOnly Property IsRootObjectParent() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ListOfImplicatedQueryResults() As HashSet(Of VeltaNoQueryResult)
        Get
            Return _ListOfImplicatedQueryResults
        End Get
    End Property
    Private _ListOfImplicatedQueryResults As New HashSet(Of VeltaNoQueryResult)

#End Region
#Region "Annotations member functions"

    ''' <summary>
    ''' This dictionnary is used to store all top objects by opened sky files
    ''' </summary>
    ''' <remarks></remarks>
    Public Property RootObjectList() As VeltaNoDictionary
        Get
            Return _RootObjectList
        End Get
        Set(ByVal value As VeltaNoDictionary)
            _RootObjectList = value
        End Set
    End Property
    Private _FileLoaded As Boolean = False
    ''' <summary>
    ''' Indicates whether an object is loaded from a VeltaNo file or is 100% created in the current session
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FileLoaded() As Boolean
        Get
            Return _FileLoaded
        End Get
        Set(ByVal value As Boolean)
            _FileLoaded = value
        End Set
    End Property
    ''' <summary>
    ''' Keep track of all instances in the classcatalogue linking to a specifi class.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LoadedInstances() As HashSet(Of String)
        Get
            Return _LoadedInstances
        End Get
        Set(ByVal value As HashSet(Of String))
            _LoadedInstances = value
        End Set
    End Property
    Public ReadOnly Property LastVersionUpgrade() As String
        Get
            ' Without a "Last version upgrade" setting, the session's current version is returned.
            ' A setting with a blank value gives "0.0.0" instead.
            Dim LastVS As String = "0.0.0"
            Dim Setting As VeltaNoSetting = Me.GetSettingByName("Last version upgrade")
            If Setting Is Nothing Then
                Return VeltaNoSession.Version
            Else
                If Setting.CurrentValue.Trim <> "" Then LastVS = Setting.CurrentValue
                Return LastVS
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property ShouldUpgrade(ByVal VersionToCompareTo As String) As Boolean
        Get
            'Avant on comparait toujours avec "1.2.4". Voici l'explication: Cette version utilisée à partir du 1 Janvier 2018, est la version dans laquell je met la convention
            'de nommage pour le numéro de version. Avant cette date le numéro de version n'avait aucune signification
            If Me.FilePath.Trim = "" Then
                Return False
            Else
                If Not LoadResolved Then
                    Return False
                Else
                    If VeltaNoIO.VersionIsOlderThan(Me.LastVersionUpgrade, VersionToCompareTo, False) Then
                        Me.HasUpgraded = True
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        End Get
    End Property
    Public Overridable ReadOnly Property LazyLoadAllowed() As Boolean
        Get
            ' The base class never allows lazy loading; derived classes may override this.
            Return False
        End Get
    End Property
#End Region

#Region "VeltaNoObject management functions"


#End Region

#Region "ListJournal Manipuation"


#End Region

#Region "Properties"
    Public Overridable ReadOnly Property HighlightedColor() As Color
        Get
            ' Computed once per object and kept in the protected fields below. Alpha 0 makes the
            ' base highlight a fully transparent blue.
            If Not _HighlightedColorCashed Then
                _CashedHighlightedColor = Color.FromArgb(0, Color.Blue)
                _HighlightedColorCashed = True
            End If
            Return _CashedHighlightedColor
        End Get
    End Property
    Protected _CashedHighlightedColor As Color
    Protected _HighlightedColorCashed As Boolean = False
    Public Overridable ReadOnly Property AllowAssembly() As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The property returns this same instance, so callers add to and remove from the object's own
    ''' dictionary.
    ''' </summary>
    Private _OverloadedObjects As New VeltaNoDictionary
    Public ReadOnly Property OverloadedObjects As VeltaNoDictionary
        Get
            Return _OverloadedObjects
        End Get
    End Property
    ''' <summary>
    ''' Always True at this level; assigning a value has no effect.
    ''' </summary>
    Public Overridable Property AllowMultiLinks() As Boolean
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property


#End Region

#Region "Annotations member functions"
#Region "Object Queries"
    Public Overridable ReadOnly Property CorrespondingExplorableObject As VeltaNoObject
        Get
            ' The base returns the object itself; derived classes may point to another object.
            Return Me
        End Get
    End Property
#End Region
#End Region


#Region "Revision Management"
    Private _FullFilePathOnLoad As String = ""
    ''' <summary>
    ''' This property identifies the directory of the loaded file
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FullFilePathOnLoad() As String
        Get
            Return _FullFilePathOnLoad
        End Get
        Set(ByVal value As String)
            _FullFilePathOnLoad = value
        End Set
    End Property
#End Region

#Region "Library Management"
    Public Overridable Property CurrentLibrary() As VeltaNoLibrary
        Get
            ' Delegates to the environment, so a non-Nothing Environment is required. The setter
            ' discards its value.
            Return Environment.CurrentLibrary
        End Get
        Set(ByVal value As VeltaNoLibrary)
        End Set
    End Property
    ''' <summary>
    ''' While this is True, the parent constructor skips the revision-lock check for every object
    ''' being created.
    ''' </summary>
    Public Shared Property IsUpgrading As Boolean = False
    Private _HasUpgraded As Boolean = False
    ''' <summary>
    ''' Set to True by ShouldUpgrade when it finds the stored version older.
    ''' </summary>
    Public Property HasUpgraded() As Boolean
        Get
            Return _HasUpgraded
        End Get
        Set(ByVal value As Boolean)
            _HasUpgraded = value
        End Set
    End Property
    ''' <summary>
    ''' This parameter should be used in derived class to indicate whether the object should be copied once at the save time. This flag should be true to allow linkvalidation afetr save allong with load resolution.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property ShouldObjectBeCopiedBeforeSave() As Boolean
        Get
            ' Root objects are never copied before save; every other object is, unless a derived
            ' class overrides this.
            If IsRootObject Then Return False
            Return True
        End Get
    End Property
    Public Overridable Property Displayed As Boolean
        Get
            ' Always True here; the setter has no effect.
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property
    ''' <summary>
    ''' The value is kept in the "ID Correspondencies" text setting. The getter returns an empty
    ''' string when the setting is absent. The setter creates the setting on first use, then assigns
    ''' the value, but only if creation gave a setting.
    ''' </summary>
    Private Property IdCorrespondancies As String
        Get
            Dim TheSetting As VeltaNoSetting = GetSettingByName("ID Correspondencies")
            If TheSetting Is Nothing Then
                Return ""
            Else
                Return TheSetting.CurrentValue
            End If
        End Get
        Set(value As String)
            Dim TheSetting As VeltaNoSetting = GetSettingByName("ID Correspondencies")
            If TheSetting Is Nothing Then
                TheSetting = AddSetting("ID Correspondencies", VeltaNoSetting.Types.Text, "", False, False, False, False)
            End If
            If TheSetting IsNot Nothing Then
                TheSetting.CurrentValue = value
            End If
        End Set
    End Property
#End Region

#Region "Revision management RevisionUpgrade"
    Public Overridable ReadOnly Property GroupPasteIndex As Integer
        Get
            ' The base paste index is 0.
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the source of the first parent link that has one, and gives Nothing when there
    ''' is none.
    ''' </summary>
    Public Overrides ReadOnly Property SystemOwner As VeltaNoSystem
        Get
            For Each MyParentLinkCode As VeltaNoBaseObject In _Parents.List
                Dim MyParentLink As VeltaNoCompositionLink = DirectCast(MyParentLinkCode, VeltaNoCompositionLink)
                If MyParentLink.Source IsNot Nothing Then
                    Return MyParentLink.Source.SystemOwner
                End If
            Next
            Return Nothing
        End Get
    End Property
    Private _FirstRevision As VeltaNoRevision = Nothing
    Public ReadOnly Property FirstRevision As VeltaNoRevision
        Get
            ' Scans the children in order and skips revision branches. The first child that is not
            ' a branch ends the scan, and if that child is not a revision the result is Nothing.
            ' Example: [Branch, Rev1, Rev2] gives Rev1, while [X, Rev1] with X a non-revision
            ' gives Nothing. A Nothing result is not kept, so the scan repeats on the next call.
            If _FirstRevision Is Nothing Then
                For Each MyObject As VeltaNoObject In Me.Children.List
                    _FirstRevision = TryCast(MyObject, VeltaNoRevision)
                    Dim FirstBranch As VeltaNoRevisionBranch = TryCast(_FirstRevision, VeltaNoRevisionBranch)
                    If FirstBranch IsNot Nothing Then
                        _FirstRevision = Nothing
                    Else
                        Exit For
                    End If
                Next
            End If
            Return _FirstRevision
        End Get
    End Property
    Private _LastRevision As VeltaNoRevision = Nothing
    Public ReadOnly Property LastRevision As VeltaNoRevision
        Get
            If _LastRevision Is Nothing Then
                ' Scans from the last child backwards, skipping non-revisions and branches, and
                ' keeps the first plain revision found. Example: [Rev1, Rev2, Branch] gives Rev2.
                For i As Integer = Me.Children.Count - 1 To 0 Step -1
                    _LastRevision = TryCast(Me.Children.List.Item(i), VeltaNoRevision)
                    If _LastRevision IsNot Nothing Then
                        Dim FirstBranch As VeltaNoRevisionBranch = TryCast(_LastRevision, VeltaNoRevisionBranch)
                        If FirstBranch IsNot Nothing Then
                            _LastRevision = Nothing
                        Else
                            Exit For
                        End If
                    End If
                Next
            End If
            Return _LastRevision
        End Get
    End Property
    Protected cstReturnSyntaxError As String = "#SYNTAX ERROR "
    Protected cstRowValueSeparator As String = vbNewLine

    ''' <summary>
    ''' These dictionaries are shared across every instance, so their entries outlive any single
    ''' object's use of them.
    ''' </summary>
    Friend Shared ParsedParenthisis As New Dictionary(Of String, String)
    Friend Shared ParsedQuotes As New Dictionary(Of String, String)
#End Region

#Region "Class Config free functions"
    ''' <summary>
    ''' Holds VeltaNoCompositionLink entries whose Source is a parent. Their order matters, because
    ''' AbsoluteParent and SystemOwner use the first entry with a source.
    ''' </summary>
    Protected _Parents As New VeltaNoDictionary
    Private _CashedParent As VeltaNoObject = Nothing
    Private _ParentCashed As Boolean = False

    ''' <summary>
    ''' ObjectHasChanged casts each entry to VeltaNoCompositionLink, and IsCorrupted relies on its
    ''' count.
    ''' </summary>
    Protected _Children As New VeltaNoDictionary


#Region "VeltaNo static functions, constantes and variables"
    Friend Shared ObjectQueryStackList As New List(Of VeltaNoBaseObject)
    Friend Shared QueryParameterSeperator As Char = ";"c
    Friend Shared QueryPropertyParameterSeperator As Char = ","c
    Friend Shared QueryListRowSeperator As String = vbNewLine

    Public Const cstVeltaNoTRUE As String = "TRUE"
    Public Const cstVeltaNoFALSE As String = "FALSE"
#End Region

#End Region

#Region "Events"

#End Region

#Region "Transfert member functions"
    Public Overridable ReadOnly Property ClassLabel() As String
        Get
            Return "Standard object"
        End Get
    End Property
#End Region


#Region "Work Object Related Methods And Properties"
    Private _ChildrenWorkObjects As VeltaNoDictionary
    Public ReadOnly Property ChildrenWorkObjects As VeltaNoDictionary
        Get
            ' Builds the list once from Children, keeping only work objects, and reuses it
            ' afterwards. An exception thrown after the dictionary was created is rethrown. One
            ' thrown before it exists causes another attempt.
            Do
                Try
                    If _ChildrenWorkObjects Is Nothing Then
                        _ChildrenWorkObjects = New VeltaNoDictionary
                        For Each ChildCode As VeltaNoObject In Me.Children.List
                            Dim WO As VeltaNoWorkObject = TryCast(ChildCode, VeltaNoWorkObject)
                            If WO IsNot Nothing Then
                                _ChildrenWorkObjects.Add(WO)
                            End If
                        Next
                    End If
                Catch ex As Exception
                    If _ChildrenWorkObjects IsNot Nothing Then Throw ex
                    Continue Do
                End Try
                Exit Do
            Loop
            ' Guarantees callers a non-Nothing dictionary.
            If _ChildrenWorkObjects Is Nothing Then
                _ChildrenWorkObjects = New VeltaNoDictionary
            End If
            Return _ChildrenWorkObjects
        End Get
    End Property
    ''' <summary>
    ''' This overidable function will define wether object of the tree can be cut, copied or deleted and and pasted in the cliboard
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property AllowCutCopyPaste As Boolean
        Get
            ' The base allows cut, copy and paste; derived classes override this to forbid them.
            Return True
        End Get
    End Property
    ''' <summary>
    ''' This overidable function will define wether object of the tree can be deleted
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property AllowDelete As Boolean
        Get
            ' The base allows deletion; derived classes override this to forbid it.
            Return True
        End Get
    End Property

#End Region

End Class
#End Region
