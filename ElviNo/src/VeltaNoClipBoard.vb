''' <summary>
''' Copies, cuts and pastes objects within one session. Cut and Copy record source objects in
''' CopiedObjets, or, for a value holder, put its displayed text on the system clipboard. Paste then
''' checks the target, sorts the recorded objects by group paste index, clones them, attaches each
''' clone to its parent and, after a cut, deletes the originals. _ForCut carries the cut intent from
''' Cut through Copy into Paste. Cloning goes through the shared CloneObjectsStructure, which also
''' keeps the last source-to-clone mapping in a shared property that every instance sees.
''' </summary>
Public Class VeltaNoClipBoard


    ''' <summary>
    ''' Passed to CreateClonedObjects; within this class only ForInstanciating changes behaviour,
    ''' making CloneObjectsStructure take secondary parents from the configuration context of the
    ''' new parent's path. Paste uses it for internal copies.
    ''' </summary>
    Public Enum CloningPurpose
        ForCopy
        ForSave
        ForSaveAs
        ForInstanciating
    End Enum

    Private _ObjectsToPasteCollection As New VeltaNoDictionary

    ''' <summary>
    ''' Clones made by the latest paste; each paste replaces it, and the same list is pushed on the
    ''' stack and handed to each clone's JustGotPasted.
    ''' </summary>
    Private _ClonedObjects As New List(Of VeltaNoObject)
    ''' <summary>
    ''' Paste records the stack depth on entry, pushes its clone list after attaching the clones and
    ''' pops that list as its result, so a paste started inside another one never returns or removes
    ''' the outer entry.
    ''' </summary>
    Private _ClonedObjectsStack As New Stack(Of List(Of VeltaNoObject))
    Private ReadOnly Property ClonedObjectsStack() As Stack(Of List(Of VeltaNoObject))
        Get
            Return _ClonedObjectsStack
        End Get
    End Property


    ''' <summary>
    ''' True only from a Cut of a non-value-holder until the next plain Copy, the end of a
    ''' successful paste, a refused system-object cut, or Clear.
    ''' </summary>
    Public ReadOnly Property ForCut() As Boolean
        Get
            Return _ForCut
        End Get
    End Property

    Private _ForCut As Boolean = False
    Private _ObjectsCorrespondency As Dictionary(Of VeltaNoBaseObject, VeltaNoBaseObject)

    Private ReadOnly Property ObjectsCorrespondency() As Dictionary(Of VeltaNoBaseObject, VeltaNoBaseObject)
        Get
            Return _ObjectsCorrespondency
        End Get
    End Property


    ''' <summary>
    ''' User-facing copy list; Cut and Copy fill it through AddObjectToListOfCopiedObjects and Paste
    ''' reads it unless InternalCopy is set.
    ''' </summary>
    Private _CopiedObjets As New VeltaNoCopiedObjects
    Public ReadOnly Property CopiedObjets() As VeltaNoCopiedObjects
        Get
            Return _CopiedObjets
        End Get
    End Property


    ''' <summary>
    ''' Filled only by InternalCopy, which clears it and adds a single source object, so internal
    ''' pastes leave the user's copy list and cut flag untouched.
    ''' </summary>
    Private _InternallyCopiedObjets As New VeltaNoCopiedObjects
    Public ReadOnly Property InternallyCopiedObjets() As VeltaNoCopiedObjects
        Get
            Return _InternallyCopiedObjets
        End Get
    End Property

    Private _Session As VeltaNoSession
    Private ReadOnly Property Session() As VeltaNoSession
        Get
            Return _Session
        End Get
    End Property

    ''' <summary>
    ''' Objects in this set are checked against, and attached under, the parent that
    ''' GetSecondaryPasteParent returns rather than the paste target. Within this class only Clear
    ''' empties it.
    ''' </summary>
    Private _SecondaryObjects As New HashSet(Of VeltaNoObject)
    Public ReadOnly Property SecondaryObjects() As HashSet(Of VeltaNoObject)
        Get
            Return _SecondaryObjects
        End Get
    End Property

    ''' <summary>
    ''' Copy resets this to False on every call; nothing else in this class reads or sets it.
    ''' </summary>
    Private _NoneAsynchronusPaste As Boolean = False
    Public Property NoneAsynchronusPaste() As Boolean
        Get
            Return _NoneAsynchronusPaste
        End Get
        Set(ByVal value As Boolean)
            _NoneAsynchronusPaste = value
        End Set
    End Property

    Public Sub New(ByVal ParentSession As VeltaNoSession)
        _Session = ParentSession
    End Sub

    ''' <summary>
    ''' Raised only while Paste deletes the originals of a cut, so DeleteFromCut tells those
    ''' deletions apart from ordinary ones.
    ''' </summary>
    Private _DeleteFromCut As Boolean
    Public ReadOnly Property DeleteFromCut() As Boolean
        Get
            Return _DeleteFromCut
        End Get
    End Property
    ''' <summary>
    ''' A value holder is never recorded here: its text for the parent goes straight to the system
    ''' clipboard and the cut flag is lowered. Any other object raises the flag before Copy runs,
    ''' because Copy lowers it unless FromCut is True.
    ''' </summary>
    Public Sub Cut(ByVal SourceObject As VeltaNoObject, Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False, Optional ByVal ResetFunctionCall As Boolean = True)
        ' RefreshObject can yield Nothing, in which case the cut does nothing.
        SourceObject = SourceObject.RefreshObject
        If SourceObject Is Nothing Then Exit Sub
        Dim SourceValueHolder As IVeltaNoValueHolder = TryCast(SourceObject, IVeltaNoValueHolder)

        If SourceValueHolder IsNot Nothing Then
            _ForCut = False
            ' Clipboard.SetText throws on an empty string, so an empty value clears the clipboard
            ' instead.
            If SourceValueHolder(SourceObject.Parent) = "" Then
                My.Computer.Clipboard.Clear()
            Else
                My.Computer.Clipboard.SetText(SourceValueHolder(SourceObject.Parent))
            End If
        Else
            _ForCut = True
            Copy(SourceObject, True, ClearCopiedObjectList, ForceCTRLPressed)
            If ResetFunctionCall Then
                'FUNCTIONCALL CHECK
                VeltaNoSession.SharedInitialiseFunctionCall("Cut", False)
                VeltaNoSession.SharedCloseFunctionCall("Cut", False)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Records the object first, value holders included, then for a value holder with a non-empty
    ''' value puts its text on the system clipboard.
    ''' </summary>
    Public Sub Copy(ByVal SourceObject As VeltaNoObject, Optional ByVal FromCut As Boolean = False, Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)
        ' A plain copy cancels any pending cut, so the next paste will not delete the originals.
        If Not FromCut Then _ForCut = False
        NoneAsynchronusPaste = False
        SourceObject = SourceObject.RefreshObject
        If SourceObject Is Nothing Then Exit Sub


        AddObjectToListOfCopiedObjects(SourceObject, ClearCopiedObjectList, ForceCTRLPressed)

        Dim SourceValueHolder As IVeltaNoValueHolder = TryCast(SourceObject, IVeltaNoValueHolder)


        Select Case True
            ' The comma list is tested in order and stops at the first match, so the indexer is
            ' never called on Nothing; an empty value leaves the system clipboard unchanged.
            Case SourceValueHolder Is Nothing, SourceValueHolder(SourceObject.Parent) = ""
                If Not VeltaNoThreadingProcess.ThreadingInProcess Then
                End If

            Case Else
                ' For settings of VeltaNoObject type the raw GetValue result is kept next to the
                ' displayed text; any other type resets it to empty so an earlier copy's value is
                ' not carried over.
                If SourceValueHolder.ValueType = VeltaNoSetting.Types.VeltaNoObject Then CopiedVeltaNoObjectTypeValueHolderValue = SourceValueHolder.GetValue(SourceObject.Parent) Else CopiedVeltaNoObjectTypeValueHolderValue = ""
                My.Computer.Clipboard.SetText(SourceValueHolder(SourceObject.Parent))
        End Select
    End Sub
    Public Sub InternalCopy(ByVal SourceObject As VeltaNoObject)
        InternallyCopiedObjets.Clear()
        InternallyCopiedObjets.Add(SourceObject)
    End Sub

    ''' <summary>
    ''' Decides whether a copy extends or replaces the list. A value holder always becomes the only
    ''' entry. If any listed object has a different root, the list is replaced, so one list never
    ''' spans two roots. Otherwise the list is kept only while Ctrl counts as held and
    ''' ClearCopiedObjectList is False. Example: copy A, then Ctrl-copy B of the same root, gives
    ''' [A, B]; copying C from another root then gives [C].
    ''' </summary>
    Private Sub AddObjectToListOfCopiedObjects(ByVal SourceObject As VeltaNoObject, ByVal ClearCopiedObjectList As Boolean, ByVal ForceCTRLPressed As Boolean)
        Dim ValueHolder As IVeltaNoValueHolder = TryCast(SourceObject, IVeltaNoValueHolder)
        If ValueHolder IsNot Nothing Then
            CopiedObjets.Clear()
            CopiedObjets.Add(SourceObject)
            Exit Sub
        End If
        For Each sObject As VeltaNoObject In CopiedObjets.CopiedSourceObjects
            If sObject.RootObject IsNot SourceObject.RootObject Then
                CopiedObjets.Clear()
                CopiedObjets.Add(SourceObject)
                Exit Sub
            End If
        Next
        ' Ctrl counts as held if the real key is down, the test flag is set, or the caller forces
        ' it.
        If (Not ((My.Computer.Keyboard.CtrlKeyDown) Or VeltaNoGlobalStuff.TestControlKeyDown Or ForceCTRLPressed)) Or ClearCopiedObjectList Then CopiedObjets.Clear()
        ' Skips duplicates, so Ctrl-copying the same object twice keeps a single entry.
        If CopiedObjets.IsObjectCopied(SourceObject) Then Exit Sub
        CopiedObjets.Add(SourceObject)
    End Sub


    ''' <summary>
    ''' Set only by Copy, from a value holder whose value type is VeltaNoObject.
    ''' </summary>
    Public Property CopiedVeltaNoObjectTypeValueHolderValue As String = ""

#Region "Paste"
    ''' <summary>
    ''' Returns the clones made, or Nothing when the paste is refused or fails. Steps run in order:
    ''' guards on the target, choice and sorting of the source list, checks, cloning, attaching,
    ''' deleting cut originals, then notifying each clone.
    ''' </summary>
    Public Function Paste( _
                            ByVal ParentObject As VeltaNoObject, _
                            Optional ByVal WithOptions As Boolean = False, _
                            Optional ByVal InternalCopy As Boolean = False, _
                            Optional ByVal RaiseRefresh As Boolean = True, _
                            Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing, _
                            Optional ByVal CloseUserFunctionCall As Boolean = True _
                            ) As List(Of VeltaNoObject)
        ' Captured before anything is pushed, so the Catch pops only this paste's own entry.
        Dim StackDepth As Integer = ClonedObjectsStack.Count
        Try

            _DeleteFromCut = False
            ParentObject = ParentObject.RefreshObject
            If ParentObject.RootObject Is Nothing Then Return Nothing
            ' Targets inside a package are read-only; the user is warned and nothing is created.
            If ParentObject.RootObject(True).IsPackage Then
                VeltaNoGlobalStuff.Session.ShowMessage(ParentObject.RootObject.RootObject.DisplayedLabel & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If

            ' A revision-locked root also refuses the paste, with a warning.
            If ParentObject.RootObject.IsObjectRevisionLocked(ParentObject.ConfigurationTools) = VeltaNoBaseObject.RevisionLockStatuses.Locked Then
                Session.ShowMessage(ParentObject.RootObject.DisplayedLabel & " is revision locked.  Can't create/paste object.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If

            If ParentObject Is Nothing Then Return Nothing
            Dim ParentValueHolder As IVeltaNoValueHolder = TryCast(ParentObject, IVeltaNoValueHolder)
            ' Pasting onto a value holder creates no objects and returns Nothing.
            If ParentValueHolder IsNot Nothing Then
                Dim CopiedValue As String = My.Computer.Clipboard.GetText
                Return Nothing
            End If


            Dim ObjectsList As List(Of VeltaNoObject)
            Select Case InternalCopy
                Case True
                    ' Internal pastes always run with options and are not subject to the
                    ' view-level check that user copies get.
                    WithOptions = True
                    ObjectsList = InternallyCopiedObjets.CopiedSourceObjects
                    If InternallyCopiedObjets.CopiedSourceObjects.Count = 0 Then Return Nothing
                Case Else
                    ObjectsList = CopiedObjets.CopiedSourceObjects
                    If CopiedObjets.CopiedSourceObjects.Count = 0 Then Return Nothing
                    ' Refuses silently when a copied work object's class may not be created at the
                    ' current view level.
                    If Not AreCopiedObjectsWithinViewLevel() Then Return Nothing
            End Select

            ' Lower group paste indexes are cloned and attached first; see SortObjectsToCopy.
            ObjectsList = SortObjectsToCopy(ObjectsList)

            ' Shows its own message when it refuses.
            If Not CheckPasteCompatibility(ParentObject, ObjectsList) Then Return Nothing

            ' A cut containing any system object cancels the whole operation and empties both
            ' lists and the cut flag, so a later paste cannot retry it.
            If (_ForCut) And Not InternalCopy Then
                For Each objToPAste As VeltaNoObject In ObjectsList
                    If objToPAste.IsSystem Then
                        VeltaNoGlobalStuff.Session.ShowMessage("You cannot cut and paste a system object.  Operation is cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        InternallyCopiedObjets.Clear()
                        CopiedObjets.Clear()
                        _ForCut = False
                        Return Nothing
                    End If
                Next
            End If
            For Each objToPAste As VeltaNoObject In ObjectsList
                ' True when the target or one of its ancestors is a copied object, which would put
                ' an object inside itself.
                If Me.IsInterHierachicalPaste(objToPAste, ParentObject) Then
                    VeltaNoGlobalStuff.Session.ShowMessage("You can't paste an object within itself!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return Nothing

                End If
            Next
            Dim ClonedObjectsCollection As New VeltaNoCloningDictionary
            ' Internal copies are cloned directly for instantiation; user copies go through
            ' VeltaNoCopyThreadingProcess. Both fill ClonedObjectsCollection, which the loop below
            ' reads.
            If InternalCopy Then
                _ClonedObjects = CloneObjectsStructure(ParentObject, ObjectsList, CloningPurpose.ForInstanciating, ClonedObjectsCollection)
            Else
                Dim CopyTrd As New VeltaNoCopyThreadingProcess(ParentObject, ObjectsList, ClonedObjectsCollection, WithOptions, _ForCut)
                _ClonedObjects = CopyTrd.ClonedObjects
            End If

            'COMPUTE UNSUBSTANTIATED PROPERTIES
            Dim IsLayoutObject As Boolean = False
            ' Attaches clones in sorted source order, finding each through the mapping; sources
            ' with no clone are skipped. A secondary object goes under its secondary parent, or
            ' under that parent's clone when the parent was copied too. Example: copying frame F
            ' with secondary S whose secondary parent is F puts S's clone under F's clone.
            For i As Integer = 0 To ObjectsList.Count - 1

                Dim CurrentObject As VeltaNoObject = ObjectsList.Item(i)
                ' Once a layout instance is met the flag stays set, so every later attach in this
                ' loop also resets its parent's validation.
                If TypeOf CurrentObject Is VeltaNoLayoutInstance Then IsLayoutObject = True
                Dim newVeltaNoObject As VeltaNoObject = ClonedObjectsCollection.ItemByObject(CurrentObject)

                If newVeltaNoObject IsNot Nothing Then
                    Dim RealParent As VeltaNoObject = Nothing
                    If SecondaryObjects.Contains(CurrentObject) Then
                        RealParent = CurrentObject.GetSecondaryPasteParent(ParentObject)
                        If ClonedObjectsCollection.ContainsKeyAsObject(RealParent) Then RealParent = ClonedObjectsCollection.ItemByObject(RealParent)
                    Else
                        RealParent = ParentObject
                    End If
                    If Not RealParent Is Nothing Then
                        RealParent.AddClonedObjectAsChild(newVeltaNoObject, , GraphicalContext)
                        If IsLayoutObject Then RealParent.ResetValidationStatus(Nothing, Nothing)
                        ' Terminal junctions pasted into a graphical grouping also reset their
                        ' real parent's validation.
                        If TypeOf ParentObject Is VeltaNoGraphicalGrouping Then
                            If TypeOf newVeltaNoObject Is VeltaNoTerminalJunction Then RealParent.ResetValidationStatus(Nothing, Nothing)
                        End If
                    End If
                End If
            Next

            ClonedObjectsStack.Push(_ClonedObjects)
            'WE MUST DELETE WHAT WE CUT
            If (_ForCut) And Not InternalCopy Then
                _DeleteFromCut = True
                ' A snapshot is iterated so the loop is unaffected if deleting changes the copied
                ' list; DeleteFromCut is raised only for this loop.
                For Each CopiedObject As VeltaNoObject In New List(Of VeltaNoObject)(CopiedObjets.CopiedSourceObjects)
                    CopiedObject.DeleteObject(True, False)
                Next
                _DeleteFromCut = False
                ' The originals are gone, so the list is emptied and a second paste of the same
                ' cut does nothing.
                CopiedObjets.CopiedSourceObjects.Clear()
            End If

            ' _ForCut is still set here on a cut, so JustGotPasted can tell a moved object from a
            ' copied one; it is lowered only after this loop.
            For Each ClonedObj As VeltaNoObject In _ClonedObjects
                ClonedObj.ResetValidationStatus(Nothing, Nothing)
                ClonedObj.JustGotPasted(_ClonedObjects, InternalCopy, _ForCut)
                If RaiseRefresh Then ClonedObj.Parent.RaiseEvent_ObjectChildAdded(ClonedObj)
            Next
            _ForCut = False
            ' Pops the list pushed above, leaving the stack at the depth it had on entry.
            Return ClonedObjectsStack.Pop

        Catch ex As Exception
            ' After a failure the deletion flag is lowered and this paste's entry leaves the stack,
            ' as on success, so later deletions and pastes do not inherit them.
            _DeleteFromCut = False
            If ClonedObjectsStack.Count > StackDepth Then ClonedObjectsStack.Pop()
        End Try
        ' Reached only after an exception.
        Return Nothing
    End Function

    ''' <summary>
    ''' Shared and independent of any clipboard instance. In the first pass each source creates its
    ''' clones with one shared CommonIDManager and records them in ClonedObjectsCollection. In the
    ''' second pass every source and clone pair in the mapping processes its references, which
    ''' starts only once all clones exist, so it sees the complete mapping. Returns only the
    ''' non-Nothing top-level clones.
    ''' </summary>
    Public Shared Function CloneObjectsStructure( _
                                                    ByVal NewParentObject As VeltaNoObject, _
                                                    ByVal SourceObjects As List(Of VeltaNoObject), _
                                                    ByVal Purpose As CloningPurpose, _
                                                    Optional ByRef ClonedObjectsCollection As VeltaNoCloningDictionary = Nothing, _
                                                    Optional ByVal WithOptions As Boolean = True, _
                                                    Optional ByVal ForCut As Boolean = False _
                                                    ) As List(Of VeltaNoObject)
        Dim clonedsVeltaNoObjecs As New List(Of VeltaNoObject)
        ' ByRef, so a mapping created here is also returned to the caller.
        If ClonedObjectsCollection Is Nothing Then ClonedObjectsCollection = New VeltaNoCloningDictionary

        Dim CommonIDManager As New VeltaNoCommonIDManager
        Dim SecondaryObjectsParent As New VeltaNoDictionary
        Dim InstanceID As String = NewParentObject.InstanceID
        Dim SecondarySession As Boolean = False

        For Each SourceObject As VeltaNoObject In SourceObjects
            Dim newVeltaNoObject As VeltaNoBaseObject = SourceObject.CreateClonedObjects(NewParentObject, CommonIDManager, ClonedObjectsCollection, Purpose, InstanceID, SecondarySession, SourceObject, ForCut, WithOptions, SecondaryObjectsParent)
            If newVeltaNoObject IsNot Nothing Then clonedsVeltaNoObjecs.Add(newVeltaNoObject)
        Next

        Dim LogicalPathByObject As VeltaNoDictionary = NewParentObject.HierarchicalPathByObjects
        Select Case Purpose
            Case CloningPurpose.ForInstanciating
                ' For instantiation the secondary parents filled during creation are replaced by
                ' the configuration context objects along the new parent's path.
                SecondaryObjectsParent = GetConfigurationContextObjectsFromParentLogicalPath(LogicalPathByObject)
            Case Else
        End Select
        ' The clone of the first source is the reference object for the reference pass;
        ' SourceObjects must not be empty or Item(0) throws.
        Dim baseObject As VeltaNoObject = ClonedObjectsCollection.ItemByObject(SourceObjects.Item(0))

        For Each ClonedObject As KeyValuePair(Of VeltaNoBaseObject, VeltaNoBaseObject) In ClonedObjectsCollection.DictionaryByObject
            Dim SourceBasicObject As VeltaNoBaseObject = ClonedObject.Key
            Dim ClonedBasicObject As VeltaNoBaseObject = ClonedObject.Value
            ClonedBasicObject.ProcessReferencesAfterReadBasicValues(LogicalPathByObject, SourceBasicObject, baseObject, ClonedObjectsCollection, SecondaryObjectsParent, WithOptions)
        Next
        ' Shared and overwritten by every call, so it always holds the mapping of the most recent
        ' cloning in any instance.
        _LastMappedObjectsList = ClonedObjectsCollection
        Return clonedsVeltaNoObjecs
    End Function

    Private Shared _LastMappedObjectsList As New VeltaNoCloningDictionary
    Public Shared ReadOnly Property LastMappedObjectsList() As VeltaNoCloningDictionary
        Get
            Return _LastMappedObjectsList
        End Get
    End Property

    ''' <summary>
    ''' Walks the path in list order; each object carrying configuration tools is added with an
    ''' empty value, then its ChildConfigurationTools sub-objects are merged into the same
    ''' dictionary.
    ''' </summary>
    Public Shared Function GetConfigurationContextObjectsFromParentLogicalPath(ByVal LogicalPathByObject As VeltaNoDictionary) As VeltaNoDictionary
        Dim ConfigurationContextObject As New VeltaNoDictionary
        For Each LoopBasicObject As VeltaNoObject In LogicalPathByObject.List
            If LoopBasicObject.CarriesConfigurationTools Then
                ConfigurationContextObject.Add(LoopBasicObject, "")
                ConfigurationContextObject = LoopBasicObject.ChildConfigurationTools.GetSubObjectsCollection(LoopBasicObject.ChildConfigurationTools, ConfigurationContextObject, False)
            End If
        Next
        Return ConfigurationContextObject
    End Function

    ''' <summary>
    ''' Picks the reference object among the valid copied graphical objects, preferring those
    ''' snapped for SnapStatus when there is any. It returns Nothing when no copied object is
    ''' graphical.
    ''' </summary>
    Public Function GetTopLeftMostCopiedGraphicalObjectPosition(ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses) As VeltaNoGraphicalObject
        If CopiedObjets.CopiedSourceObjects.Count = 0 Then Return Nothing
        Dim TestObject As VeltaNoGraphicalObject = Nothing
        For Each LoopObject As VeltaNoObject In CopiedObjets.CopiedSourceObjects
            TestObject = TryCast(LoopObject, VeltaNoGraphicalObject)
            If TestObject IsNot Nothing Then Exit For 'WE FIND THE FIRST
        Next
        If TestObject Is Nothing Then Return Nothing
        'FIND THE FIRST VALID
        Dim USedObject As VeltaNoGraphicalObject = Nothing
        For Each LoopObject As VeltaNoObject In CopiedObjets.CopiedSourceObjects
            TestObject = TryCast(LoopObject, VeltaNoGraphicalObject)
            If TestObject IsNot Nothing AndAlso TestObject.IsValid Then
                USedObject = TestObject
                Exit For
            End If
        Next
        Dim NoneSnappedTopLeftmostObject As VeltaNoGraphicalObject = Nothing
        Dim SnappedTopLeftmostObject As VeltaNoGraphicalObject = Nothing
        For Each LoopObject As VeltaNoObject In CopiedObjets.CopiedSourceObjects
            If LoopObject.IsValid Then
                Dim LoopGraphicalObject As VeltaNoGraphicalObject = TryCast(LoopObject, VeltaNoGraphicalObject)
                If LoopGraphicalObject IsNot Nothing Then
                    If NoneSnappedTopLeftmostObject Is Nothing Then NoneSnappedTopLeftmostObject = LoopGraphicalObject
                    ' A candidate replaces the current pick when its Y is not smaller and its X is
                    ' smaller. Example: with the pick at (10,5), (4,8) replaces it but (4,2) does
                    ' not.
                    If LoopGraphicalObject.StoredPosition.Y >= NoneSnappedTopLeftmostObject.StoredPosition.Y AndAlso LoopGraphicalObject.StoredPosition.X < NoneSnappedTopLeftmostObject.StoredPosition.X Then NoneSnappedTopLeftmostObject = LoopGraphicalObject
                    If LoopGraphicalObject.IsSnapped(SnapStatus) Then
                        If SnappedTopLeftmostObject Is Nothing Then SnappedTopLeftmostObject = LoopGraphicalObject
                        If LoopGraphicalObject.StoredPosition.Y >= SnappedTopLeftmostObject.StoredPosition.Y AndAlso LoopGraphicalObject.StoredPosition.X < SnappedTopLeftmostObject.StoredPosition.X Then SnappedTopLeftmostObject = LoopGraphicalObject
                    End If
                End If
            End If
        Next
        Dim RetainedObject As VeltaNoGraphicalObject = Nothing
        If SnappedTopLeftmostObject Is Nothing Then RetainedObject = NoneSnappedTopLeftmostObject Else RetainedObject = SnappedTopLeftmostObject
        Return RetainedObject
    End Function

    ''' <summary>
    ''' True when the target's hierarchical path has a key equal to the copied object's ID.
    ''' </summary>
    Private Function IsInterHierachicalPaste(ByVal CopiedObject As VeltaNoObject, ByVal ParentObject As VeltaNoObject) As Boolean
        If ParentObject.HierarchicalPathByObjects.ContainsKey(CopiedObject.ID) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Stops at the first copied object that fails. Pasting a Project or System work object onto a
    ''' Project or System work object is refused without a message when the "DesignBySystem" viewer
    ''' status is above zero; otherwise CanPasteOn decides against the real parent.
    ''' </summary>
    Public Function CheckPasteCompatibility(ByVal ParentObject As VeltaNoObject, ByVal CopiedObjects As List(Of VeltaNoObject)) As Boolean
        For Each CopiedObject As VeltaNoObject In CopiedObjects
            Dim RealParent As VeltaNoObject = Nothing
            If SecondaryObjects.Contains(CopiedObject) Then RealParent = CopiedObject.GetSecondaryPasteParent(ParentObject) Else RealParent = ParentObject

            Dim pWorkObject As VeltaNoWorkObject = TryCast(ParentObject, VeltaNoWorkObject)
            ' This class test uses the paste target even for secondary objects, while CanPasteOn
            ' below uses the real parent.
            If pWorkObject IsNot Nothing AndAlso (pWorkObject.Class.IsSubClassOf("Project") Or pWorkObject.Class.IsSubClassOf("System")) Then
                Dim WorkObject As VeltaNoWorkObject = TryCast(CopiedObject, VeltaNoWorkObject)
                If WorkObject IsNot Nothing AndAlso (WorkObject.Class.IsSubClassOf("Project") Or WorkObject.Class.IsSubClassOf("System")) Then
                    If VeltaNoGlobalStuff.Session.GetViewerStatusForFunctionCall("DesignBySystem") > 0 Then Return False
                End If
            End If
            Select Case CopiedObject.CanPasteOn(RealParent)
                Case Is <> VeltaNoSetting.PasteCompatibility.Yes
                    ' Variables are cleared first so values from an earlier prompt do not leak
                    ' into this message.
                    Session.Prompts.Variables.Clear()
                    Session.Prompts.Variables.Add("CopiedObjectClassName", CopiedObject.ClassLabel)
                    Session.Prompts.Variables.Add("ParentObjectClassName", RealParent.ClassLabel)
                    Session.ShowMessage(Session.Messages.GetMessage("VeltaNoClipBoard_CheckPasteCompatibility"))
                    Return False
            End Select
        Next
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Resets all paste state; LastMappedObjectsList is shared, so this also empties the mapping
    ''' seen by every other instance.
    ''' </summary>
    Public Sub Clear()

        CopiedObjets.Clear()
        InternallyCopiedObjets.Clear()
        SecondaryObjects.Clear()
        _ForCut = False
        ClonedObjectsStack.Clear()
        If ObjectsCorrespondency IsNot Nothing Then ObjectsCorrespondency.Clear()
        LastMappedObjectsList.Clear()

    End Sub

    ''' <summary>
    ''' True when at least one copied object is graphical; an empty list gives False.
    ''' </summary>
    Public Function AreCopiedObjectsGraphicalObjects() As Boolean
        If CopiedObjets.CopiedSourceObjects.Count = 0 Then Return False
        Dim TestObject As VeltaNoGraphicalObject = Nothing
        For Each LoopObject As VeltaNoObject In CopiedObjets.CopiedSourceObjects
            TestObject = TryCast(LoopObject, VeltaNoGraphicalObject)
            If TestObject IsNot Nothing Then Exit For
        Next
        If TestObject IsNot Nothing Then Return True
        Return False
    End Function

    ''' <summary>
    ''' False when any copied work object's class has a viewer status above -1 for "CreateObject:"
    ''' plus its class name. Example: -1 allows the paste, 0 blocks it. An empty list gives True.
    ''' </summary>
    Public Function AreCopiedObjectsWithinViewLevel() As Boolean
        Dim RetainedValue As Boolean = True

        If CopiedObjets.CopiedSourceObjects.Count > 0 Then
            For Each LoopObject As VeltaNoObject In CopiedObjets.CopiedSourceObjects
                Dim TestObject As VeltaNoWorkObject = TryCast(LoopObject, VeltaNoWorkObject)
                If ((TestObject IsNot Nothing) AndAlso (Session.GetViewerStatusForFunctionCall("CreateObject:" + TestObject.Class.Name) > -1)) Then RetainedValue = False
            Next
        End If
        Return RetainedValue
    End Function
    ''' <summary>
    ''' True as soon as one copied graphical object is forced to the grid.
    ''' </summary>
    Public Function AreCopiedGraphicalObjectsForcedToGrid() As Boolean
        If CopiedObjets.CopiedSourceObjects.Count = 0 Then Return False
        Dim TestObject As VeltaNoGraphicalObject = Nothing
        For Each LoopObject As VeltaNoObject In CopiedObjets.CopiedSourceObjects
            TestObject = TryCast(LoopObject, VeltaNoGraphicalObject)
            If TestObject IsNot Nothing AndAlso TestObject.ForcedToGrid Then Return True
        Next
        Return False
    End Function

    'SORTING ROUTINES
    Public Function SortObjectsToCopy(ByVal CurrentListOfObjectsToCopy As List(Of VeltaNoObject)) As List(Of VeltaNoObject)
        Try
            If CurrentListOfObjectsToCopy Is Nothing Then Return New List(Of VeltaNoObject)
            'FIRST WE SORT THE SOURCE OBJECT BY THEIR GROUP INDEX
            Dim SourceObjectsByGroupIndex As New SortedDictionary(Of Integer, List(Of VeltaNoObject))
            For Each LoopSourceObject As VeltaNoObject In CurrentListOfObjectsToCopy
                Dim GroupIndex As Integer = LoopSourceObject.GroupPasteIndex

                If Not SourceObjectsByGroupIndex.ContainsKey(GroupIndex) Then SourceObjectsByGroupIndex.Add(GroupIndex, New List(Of VeltaNoObject))
                SourceObjectsByGroupIndex.Item(GroupIndex).Add(LoopSourceObject)

            Next

            Dim RetainedList As New List(Of VeltaNoObject)
            For Each GroupIndex As KeyValuePair(Of Integer, List(Of VeltaNoObject)) In SourceObjectsByGroupIndex
                For Each LoopObject As VeltaNoObject In GroupIndex.Value
                    RetainedList.Add(LoopObject)
                Next
            Next
            Return RetainedList
        Catch ex As Exception
        End Try
        Return CurrentListOfObjectsToCopy
    End Function
End Class
