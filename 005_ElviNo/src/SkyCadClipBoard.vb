Public Class SkyCadClipBoard


    Public Enum CloningPurpose
        ForCopy
        ForSave
        ForSaveAs
        ForInstanciating
    End Enum

    Private _ObjectsToPasteCollection As New SkyCadDictionary

    Private _ClonedObjects As New List(Of SkyCadObject)
    Private _ClonedObjectsStack As New Stack(Of List(Of SkyCadObject))
    Private ReadOnly Property ClonedObjectsStack() As Stack(Of List(Of SkyCadObject))
        Get
            Return _ClonedObjectsStack
        End Get
    End Property


    Public ReadOnly Property ForCut() As Boolean
        Get
            Return _ForCut
        End Get
    End Property

    Private _ForCut As Boolean = False
    Private _ObjectsCorrespondency As Dictionary(Of SkyCadBaseObject, SkyCadBaseObject)

    Private ReadOnly Property ObjectsCorrespondency() As Dictionary(Of SkyCadBaseObject, SkyCadBaseObject)
        Get
            Return _ObjectsCorrespondency
        End Get
    End Property


    Private _CopiedObjets As New SkyCadCopiedObjects
    Public ReadOnly Property CopiedObjets() As SkyCadCopiedObjects
        Get
            Return _CopiedObjets
        End Get
    End Property


    Private _InternallyCopiedObjets As New SkyCadCopiedObjects
    Public ReadOnly Property InternallyCopiedObjets() As SkyCadCopiedObjects
        Get
            Return _InternallyCopiedObjets
        End Get
    End Property

    Private _Session As SkyCadSession
    Private ReadOnly Property Session() As SkyCadSession
        Get
            Return _Session
        End Get
    End Property

    Private _SecondaryObjects As New HashSet(Of SkyCadObject)
    Public ReadOnly Property SecondaryObjects() As HashSet(Of SkyCadObject)
        Get
            Return _SecondaryObjects
        End Get
    End Property

    Private _NoneAsynchronusPaste As Boolean = False
    Public Property NoneAsynchronusPaste() As Boolean
        Get
            Return _NoneAsynchronusPaste
        End Get
        Set(ByVal value As Boolean)
            _NoneAsynchronusPaste = value
        End Set
    End Property

    Public Sub New(ByVal ParentSession As SkyCadSession)
        _Session = ParentSession
    End Sub

    Private _DeleteFromCut As Boolean
    Public ReadOnly Property DeleteFromCut() As Boolean
        Get
            Return _DeleteFromCut
        End Get
    End Property
    Public Sub Cut(ByVal SourceObject As SkyCadObject, Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False, Optional ByVal ResetFunctionCall As Boolean = True)
        SourceObject = SourceObject.RefreshObject
        If SourceObject Is Nothing Then Exit Sub
        Dim SourceValueHolder As ISkyCadValueHolder = TryCast(SourceObject, ISkyCadValueHolder)

        ' A value holder is cut as text only. Nothing is marked for deletion, and an empty value
        ' clears the system clipboard.
        If SourceValueHolder IsNot Nothing Then
            _ForCut = False
            If SourceValueHolder(SourceObject.Parent) = "" Then
                My.Computer.Clipboard.Clear()
            Else
                My.Computer.Clipboard.SetText(SourceValueHolder(SourceObject.Parent))
            End If
        Else
            _ForCut = True
            ' FromCut keeps _ForCut set, so the later paste deletes the originals.
            Copy(SourceObject, True, ClearCopiedObjectList, ForceCTRLPressed)
            If ResetFunctionCall Then
                'FUNCTIONCALL CHECK
                SkyCadSession.SharedInitialiseFunctionCall("Cut", False)
                SkyCadSession.SharedCloseFunctionCall("Cut", False)
            End If

        End If
    End Sub

    Public Sub Copy(ByVal SourceObject As SkyCadObject, Optional ByVal FromCut As Boolean = False, Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)
        ' A plain copy cancels any pending cut, so pasting after it never deletes the previously
        ' cut objects.
        If Not FromCut Then _ForCut = False
        NoneAsynchronusPaste = False
        SourceObject = SourceObject.RefreshObject
        If SourceObject Is Nothing Then Exit Sub


        AddObjectToListOfCopiedObjects(SourceObject, ClearCopiedObjectList, ForceCTRLPressed)

        Dim SourceValueHolder As ISkyCadValueHolder = TryCast(SourceObject, ISkyCadValueHolder)


        Select Case True
            Case SourceValueHolder Is Nothing, SourceValueHolder(SourceObject.Parent) = ""
                If Not SkyCadThreadingProcess.ThreadingInProcess Then
                End If

            Case Else
                ' The raw value is kept only for values of object type. For any other type it is
                ' blanked, so a stale value from an earlier copy is not reused.
                If SourceValueHolder.ValueType = SkyCadSetting.Types.SkyCadObject Then CopiedSkyCadObjectTypeValueHolderValue = SourceValueHolder.GetValue(SourceObject.Parent) Else CopiedSkyCadObjectTypeValueHolderValue = ""
                My.Computer.Clipboard.SetText(SourceValueHolder(SourceObject.Parent))
        End Select
    End Sub
    Public Sub InternalCopy(ByVal SourceObject As SkyCadObject)
        InternallyCopiedObjets.Clear()
        InternallyCopiedObjets.Add(SourceObject)
    End Sub

    Private Sub AddObjectToListOfCopiedObjects(ByVal SourceObject As SkyCadObject, ByVal ClearCopiedObjectList As Boolean, ByVal ForceCTRLPressed As Boolean)
        Dim ValueHolder As ISkyCadValueHolder = TryCast(SourceObject, ISkyCadValueHolder)
        ' A value holder is always copied alone and replaces any previous selection.
        If ValueHolder IsNot Nothing Then
            CopiedObjets.Clear()
            CopiedObjets.Add(SourceObject)
            Exit Sub
        End If
        ' The copied list only keeps objects that share one root. An object from a different root
        ' replaces the whole list, whatever the Ctrl state.
        For Each sObject As SkyCadObject In CopiedObjets.CopiedSourceObjects
            If sObject.RootObject IsNot SourceObject.RootObject Then
                CopiedObjets.Clear()
                CopiedObjets.Add(SourceObject)
                Exit Sub
            End If
        Next
        ' Holding Ctrl (real, test or forced) adds to the selection, unless ClearCopiedObjectList
        ' asks for a fresh list. Duplicates are ignored.
        If (Not ((My.Computer.Keyboard.CtrlKeyDown) Or SkyCadGlobalStuff.TestControlKeyDown Or ForceCTRLPressed)) Or ClearCopiedObjectList Then CopiedObjets.Clear()
        If CopiedObjets.IsObjectCopied(SourceObject) Then Exit Sub
        CopiedObjets.Add(SourceObject)
    End Sub


    Public Property CopiedSkyCadObjectTypeValueHolderValue As String = ""

#Region "Paste"
    Public Function Paste( _
                            ByVal ParentObject As SkyCadObject, _
                            Optional ByVal WithOptions As Boolean = False, _
                            Optional ByVal InternalCopy As Boolean = False, _
                            Optional ByVal RaiseRefresh As Boolean = True, _
                            Optional ByVal GraphicalContext As SkyCadDictionary = Nothing, _
                            Optional ByVal CloseUserFunctionCall As Boolean = True _
                            ) As List(Of SkyCadObject)
        Try

            _DeleteFromCut = False
            ParentObject = ParentObject.RefreshObject
            If ParentObject.RootObject Is Nothing Then Return Nothing
            ' Checks run in order: package, revision lock, value holder parent, empty list, view
            ' level, compatibility, system objects under cut, self-paste. Each refusal returns
            ' Nothing before anything is cloned.
            If ParentObject.RootObject(True).IsPackage Then
                SkyCadGlobalStuff.Session.ShowMessage(ParentObject.RootObject.RootObject.DisplayedLabel & " is in read-only mode because it is part of a SkyCAD package.  You must import it within your standard environment to be able to modify it.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If

            If ParentObject.RootObject.IsObjectRevisionLocked(ParentObject.ConfigurationTools) = SkyCadBaseObject.RevisionLockStatuses.Locked Then
                Session.ShowMessage(ParentObject.RootObject.DisplayedLabel & " is revision locked.  Can't create/paste object.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If

            If ParentObject Is Nothing Then Return Nothing
            Dim ParentValueHolder As ISkyCadValueHolder = TryCast(ParentObject, ISkyCadValueHolder)
            ' A value holder parent never receives pasted objects.
            If ParentValueHolder IsNot Nothing Then
                Dim CopiedValue As String = My.Computer.Clipboard.GetText
                Return Nothing
            End If


            Dim ObjectsList As List(Of SkyCadObject)
            Select Case InternalCopy
                Case True
                    ' An internal copy always pastes with options. It skips the view level check
                    ' and the system object check, and it clones synchronously for instantiation.
                    WithOptions = True
                    ObjectsList = InternallyCopiedObjets.CopiedSourceObjects
                    If InternallyCopiedObjets.CopiedSourceObjects.Count = 0 Then Return Nothing
                Case Else
                    ObjectsList = CopiedObjets.CopiedSourceObjects
                    If CopiedObjets.CopiedSourceObjects.Count = 0 Then Return Nothing
                    If Not AreCopiedObjectsWithinViewLevel() Then Return Nothing
            End Select

            ObjectsList = SortObjectsToCopy(ObjectsList)

            If Not CheckPasteCompatibility(ParentObject, ObjectsList) Then Return Nothing

            ' A system object anywhere in a cut cancels the whole operation. It also empties both
            ' copied lists and drops the cut mode.
            If (_ForCut) And Not InternalCopy Then
                For Each objToPAste As SkyCadObject In ObjectsList
                    If objToPAste.IsSystem Then
                        SkyCadGlobalStuff.Session.ShowMessage("You cannot cut and paste a system object.  Operation is cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        InternallyCopiedObjets.Clear()
                        CopiedObjets.Clear()
                        _ForCut = False
                        Return Nothing
                    End If
                Next
            End If
            ' Pasting into a parent whose hierarchical path already holds the copied object's ID
            ' would put the object inside itself.
            For Each objToPAste As SkyCadObject In ObjectsList
                If Me.IsInterHierachicalPaste(objToPAste, ParentObject) Then
                    SkyCadGlobalStuff.Session.ShowMessage("You can't paste an object within itself!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return Nothing

                End If
            Next
            Dim ClonedObjectsCollection As New SkyCadCloningDictionary
            If InternalCopy Then
                _ClonedObjects = CloneObjectsStructure(ParentObject, ObjectsList, CloningPurpose.ForInstanciating, ClonedObjectsCollection)
            Else
                Dim CopyTrd As New SkyCadCopyThreadingProcess(ParentObject, ObjectsList, ClonedObjectsCollection, WithOptions, _ForCut)
                _ClonedObjects = CopyTrd.ClonedObjects
            End If

            'COMPUTE UNSUBSTANTIATED PROPERTIES
            Dim IsLayoutObject As Boolean = False
            For i As Integer = 0 To ObjectsList.Count - 1

                Dim CurrentObject As SkyCadObject = ObjectsList.Item(i)
                ' Once a layout instance is seen, the flag stays set. Every later object in the
                ' list also resets its parent's validation.
                If TypeOf CurrentObject Is SkyCadLayoutInstance Then IsLayoutObject = True
                Dim newSkyCadObject As SkyCadObject = ClonedObjectsCollection.ItemByObject(CurrentObject)

                If newSkyCadObject IsNot Nothing Then
                    Dim RealParent As SkyCadObject = Nothing
                    ' Secondary objects are attached to their own paste parent. If that parent was
                    ' also copied in this paste, the new clone of it is used instead of the
                    ' original.
                    If SecondaryObjects.Contains(CurrentObject) Then
                        RealParent = CurrentObject.GetSecondaryPasteParent(ParentObject)
                        If ClonedObjectsCollection.ContainsKeyAsObject(RealParent) Then RealParent = ClonedObjectsCollection.ItemByObject(RealParent)
                    Else
                        RealParent = ParentObject
                    End If
                    If Not RealParent Is Nothing Then
                        RealParent.AddClonedObjectAsChild(newSkyCadObject, , GraphicalContext)
                        If IsLayoutObject Then RealParent.ResetValidationStatus(Nothing, Nothing)
                        If TypeOf ParentObject Is SkyCadGraphicalGrouping Then
                            If TypeOf newSkyCadObject Is SkyCadTerminalJunction Then RealParent.ResetValidationStatus(Nothing, Nothing)
                        End If
                    End If
                End If
            Next

            ClonedObjectsStack.Push(_ClonedObjects)
            'WE MUST DELETE WHAT WE CUT
            If (_ForCut) And Not InternalCopy Then
                _DeleteFromCut = True
                ' Iterates over a snapshot, so the loop does not depend on the copied list while
                ' objects are deleted. DeleteFromCut reads True only during these deletions.
                For Each CopiedObject As SkyCadObject In New List(Of SkyCadObject)(CopiedObjets.CopiedSourceObjects)
                    CopiedObject.DeleteObject(True, False)
                Next
                _DeleteFromCut = False
                ' After a cut is pasted the copied list is emptied, so the same objects cannot be
                ' pasted a second time.
                CopiedObjets.CopiedSourceObjects.Clear()
            End If

            For Each ClonedObj As SkyCadObject In _ClonedObjects
                ClonedObj.ResetValidationStatus(Nothing, Nothing)
                ClonedObj.JustGotPasted(_ClonedObjects, InternalCopy, _ForCut)
                If RaiseRefresh Then ClonedObj.Parent.RaiseEvent_ObjectChildAdded(ClonedObj)
            Next
            ' The cut flag is reset only after JustGotPasted has received it.
            _ForCut = False
            ' The list was pushed before the cut deletions and the pasted callbacks, and is popped
            ' only here. So the stack depth returns to where it was, and the caller gets the
            ' clones of this paste.
            Return ClonedObjectsStack.Pop

        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Shared Function CloneObjectsStructure( _
                                                    ByVal NewParentObject As SkyCadObject, _
                                                    ByVal SourceObjects As List(Of SkyCadObject), _
                                                    ByVal Purpose As CloningPurpose, _
                                                    Optional ByRef ClonedObjectsCollection As SkyCadCloningDictionary = Nothing, _
                                                    Optional ByVal WithOptions As Boolean = True, _
                                                    Optional ByVal ForCut As Boolean = False _
                                                    ) As List(Of SkyCadObject)
        Dim clonedsSkyCadObjecs As New List(Of SkyCadObject)
        ' ByRef: when no mapping is passed in, a new one is created, and the caller can read it
        ' back from the argument.
        If ClonedObjectsCollection Is Nothing Then ClonedObjectsCollection = New SkyCadCloningDictionary

        Dim CommonIDManager As New SkyCadCommonIDManager
        Dim SecondaryObjectsParent As New SkyCadDictionary
        Dim InstanceID As String = NewParentObject.InstanceID
        Dim SecondarySession As Boolean = False

        For Each SourceObject As SkyCadObject In SourceObjects
            ' First pass: every source object gets its clone, and each pair is recorded in
            ' ClonedObjectsCollection. References are only resolved in the second pass, once every
            ' clone exists, so a link between two copied objects can point at the matching clone.
            Dim newSkyCadObject As SkyCadBaseObject = SourceObject.CreateClonedObjects(NewParentObject, CommonIDManager, ClonedObjectsCollection, Purpose, InstanceID, SecondarySession, SourceObject, ForCut, WithOptions, SecondaryObjectsParent)
            If newSkyCadObject IsNot Nothing Then clonedsSkyCadObjecs.Add(newSkyCadObject)
        Next

        Dim LogicalPathByObject As SkyCadDictionary = NewParentObject.HierarchicalPathByObjects
        Select Case Purpose
            Case CloningPurpose.ForInstanciating
                ' Instantiation replaces the secondary parents gathered while cloning with the
                ' configuration context objects found along the new parent's hierarchical path.
                SecondaryObjectsParent = GetConfigurationContextObjectsFromParentLogicalPath(LogicalPathByObject)
            Case Else
        End Select
        ' SourceObjects must hold at least one object, or Item(0) fails. The clone of the first
        ' source object is the base for resolving references.
        Dim baseObject As SkyCadObject = ClonedObjectsCollection.ItemByObject(SourceObjects.Item(0))

        For Each ClonedObject As KeyValuePair(Of SkyCadBaseObject, SkyCadBaseObject) In ClonedObjectsCollection.DictionaryByObject
            Dim SourceBasicObject As SkyCadBaseObject = ClonedObject.Key
            Dim ClonedBasicObject As SkyCadBaseObject = ClonedObject.Value
            ClonedBasicObject.ProcessReferencesAfterReadBasicValues(LogicalPathByObject, SourceBasicObject, baseObject, ClonedObjectsCollection, SecondaryObjectsParent, WithOptions)
        Next
        ' This is shared across all clipboards and is overwritten by every call, so it only
        ' describes the most recent cloning.
        _LastMappedObjectsList = ClonedObjectsCollection
        Return clonedsSkyCadObjecs
    End Function

    Private Shared _LastMappedObjectsList As New SkyCadCloningDictionary
    Public Shared ReadOnly Property LastMappedObjectsList() As SkyCadCloningDictionary
        Get
            Return _LastMappedObjectsList
        End Get
    End Property

    Public Shared Function GetConfigurationContextObjectsFromParentLogicalPath(ByVal LogicalPathByObject As SkyCadDictionary) As SkyCadDictionary
        Dim ConfigurationContextObject As New SkyCadDictionary
        For Each LoopBasicObject As SkyCadObject In LogicalPathByObject.List
            If LoopBasicObject.CarriesConfigurationTools Then
                ConfigurationContextObject.Add(LoopBasicObject, "")
                ' The dictionary is replaced by the one GetSubObjectsCollection returns. That
                ' result is what the next carrier on the path builds on.
                ConfigurationContextObject = LoopBasicObject.ChildConfigurationTools.GetSubObjectsCollection(LoopBasicObject.ChildConfigurationTools, ConfigurationContextObject, False)
            End If
        Next
        Return ConfigurationContextObject
    End Function

    Public Function GetTopLeftMostCopiedGraphicalObjectPosition(ByVal SnapStatus As SkyCadGraphicalElement.GridSnapStatuses) As SkyCadGraphicalObject
        If CopiedObjets.CopiedSourceObjects.Count = 0 Then Return Nothing
        Dim TestObject As SkyCadGraphicalObject = Nothing
        For Each LoopObject As SkyCadObject In CopiedObjets.CopiedSourceObjects
            TestObject = TryCast(LoopObject, SkyCadGraphicalObject)
            If TestObject IsNot Nothing Then Exit For 'WE FIND THE FIRST
        Next
        ' Without any graphical object in the copied list there is no position to return.
        If TestObject Is Nothing Then Return Nothing
        'FIND THE FIRST VALID
        Dim USedObject As SkyCadGraphicalObject = Nothing
        For Each LoopObject As SkyCadObject In CopiedObjets.CopiedSourceObjects
            TestObject = TryCast(LoopObject, SkyCadGraphicalObject)
            If TestObject IsNot Nothing AndAlso TestObject.IsValid Then
                USedObject = TestObject
                Exit For
            End If
        Next
        Dim NoneSnappedTopLeftmostObject As SkyCadGraphicalObject = Nothing
        Dim SnappedTopLeftmostObject As SkyCadGraphicalObject = Nothing
        For Each LoopObject As SkyCadObject In CopiedObjets.CopiedSourceObjects
            If LoopObject.IsValid Then
                Dim LoopGraphicalObject As SkyCadGraphicalObject = TryCast(LoopObject, SkyCadGraphicalObject)
                If LoopGraphicalObject IsNot Nothing Then
                    If NoneSnappedTopLeftmostObject Is Nothing Then NoneSnappedTopLeftmostObject = LoopGraphicalObject
                    ' An object replaces the current pick only when its Y is not lower and its X
                    ' is strictly smaller. Example: with the pick at (10,5), (8,6) replaces it,
                    ' but (12,6) and (8,4) do not.
                    If LoopGraphicalObject.StoredPosition.Y >= NoneSnappedTopLeftmostObject.StoredPosition.Y AndAlso LoopGraphicalObject.StoredPosition.X < NoneSnappedTopLeftmostObject.StoredPosition.X Then NoneSnappedTopLeftmostObject = LoopGraphicalObject
                    If LoopGraphicalObject.IsSnapped(SnapStatus) Then
                        If SnappedTopLeftmostObject Is Nothing Then SnappedTopLeftmostObject = LoopGraphicalObject
                        If LoopGraphicalObject.StoredPosition.Y >= SnappedTopLeftmostObject.StoredPosition.Y AndAlso LoopGraphicalObject.StoredPosition.X < SnappedTopLeftmostObject.StoredPosition.X Then SnappedTopLeftmostObject = LoopGraphicalObject
                    End If
                End If
            End If
        Next
        Dim RetainedObject As SkyCadGraphicalObject = Nothing
        ' A snapped object is preferred. The unsnapped pick is used only when no valid copied
        ' object is snapped.
        If SnappedTopLeftmostObject Is Nothing Then RetainedObject = NoneSnappedTopLeftmostObject Else RetainedObject = SnappedTopLeftmostObject
        Return RetainedObject
    End Function

    Private Function IsInterHierachicalPaste(ByVal CopiedObject As SkyCadObject, ByVal ParentObject As SkyCadObject) As Boolean
        If ParentObject.HierarchicalPathByObjects.ContainsKey(CopiedObject.ID) Then Return True
        Return False
    End Function
    Public Function CheckPasteCompatibility(ByVal ParentObject As SkyCadObject, ByVal CopiedObjects As List(Of SkyCadObject)) As Boolean
        For Each CopiedObject As SkyCadObject In CopiedObjects
            Dim RealParent As SkyCadObject = Nothing
            If SecondaryObjects.Contains(CopiedObject) Then RealParent = CopiedObject.GetSecondaryPasteParent(ParentObject) Else RealParent = ParentObject

            Dim pWorkObject As SkyCadWorkObject = TryCast(ParentObject, SkyCadWorkObject)
            ' Pasting a Project or System work object under a Project or System work object is
            ' refused when the DesignBySystem viewer status is above zero.
            If pWorkObject IsNot Nothing AndAlso (pWorkObject.Class.IsSubClassOf("Project") Or pWorkObject.Class.IsSubClassOf("System")) Then
                Dim WorkObject As SkyCadWorkObject = TryCast(CopiedObject, SkyCadWorkObject)
                If WorkObject IsNot Nothing AndAlso (WorkObject.Class.IsSubClassOf("Project") Or WorkObject.Class.IsSubClassOf("System")) Then
                    If SkyCadGlobalStuff.Session.GetViewerStatusForFunctionCall("DesignBySystem") > 0 Then Return False
                End If
            End If
            Select Case CopiedObject.CanPasteOn(RealParent)
                Case Is <> SkyCadSetting.PasteCompatibility.Yes
                    ' The prompt variables are reset before each message, so the class labels of
                    ' this pair fill the message placeholders.
                    Session.Prompts.Variables.Clear()
                    Session.Prompts.Variables.Add("CopiedObjectClassName", CopiedObject.ClassLabel)
                    Session.Prompts.Variables.Add("ParentObjectClassName", RealParent.ClassLabel)
                    Session.ShowMessage(Session.Messages.GetMessage("SkyCadClipBoard_CheckPasteCompatibility"))
                    Return False
            End Select
        Next
        Return True
    End Function
#End Region

    Public Sub Clear()

        CopiedObjets.Clear()
        InternallyCopiedObjets.Clear()
        SecondaryObjects.Clear()
        _ForCut = False
        ClonedObjectsStack.Clear()
        ' ObjectsCorrespondency is only cleared when it has been assigned.
        If ObjectsCorrespondency IsNot Nothing Then ObjectsCorrespondency.Clear()
        ' This dictionary is shared, so clearing one clipboard clears it for every session.
        LastMappedObjectsList.Clear()

    End Sub

    Public Function AreCopiedObjectsGraphicalObjects() As Boolean
        If CopiedObjets.CopiedSourceObjects.Count = 0 Then Return False
        Dim TestObject As SkyCadGraphicalObject = Nothing
        For Each LoopObject As SkyCadObject In CopiedObjets.CopiedSourceObjects
            TestObject = TryCast(LoopObject, SkyCadGraphicalObject)
            If TestObject IsNot Nothing Then Exit For
        Next
        If TestObject IsNot Nothing Then Return True
        Return False
    End Function

    Public Function AreCopiedObjectsWithinViewLevel() As Boolean
        Dim RetainedValue As Boolean = True

        If CopiedObjets.CopiedSourceObjects.Count > 0 Then
            For Each LoopObject As SkyCadObject In CopiedObjets.CopiedSourceObjects
                Dim TestObject As SkyCadWorkObject = TryCast(LoopObject, SkyCadWorkObject)
                ' Any copied work object whose CreateObject status for its class is -1 or higher
                ' blocks the paste. An empty list passes.
                If ((TestObject IsNot Nothing) AndAlso (Session.GetViewerStatusForFunctionCall("CreateObject:" + TestObject.Class.Name) > -1)) Then RetainedValue = False
            Next
        End If
        Return RetainedValue
    End Function
    Public Function AreCopiedGraphicalObjectsForcedToGrid() As Boolean
        If CopiedObjets.CopiedSourceObjects.Count = 0 Then Return False
        Dim TestObject As SkyCadGraphicalObject = Nothing
        For Each LoopObject As SkyCadObject In CopiedObjets.CopiedSourceObjects
            TestObject = TryCast(LoopObject, SkyCadGraphicalObject)
            If TestObject IsNot Nothing AndAlso TestObject.ForcedToGrid Then Return True
        Next
        Return False
    End Function

    'SORTING ROUTINES
    Public Function SortObjectsToCopy(ByVal CurrentListOfObjectsToCopy As List(Of SkyCadObject)) As List(Of SkyCadObject)
        Try
            ' With no list, an empty list is returned. If sorting fails, the input list is
            ' returned unchanged.
            If CurrentListOfObjectsToCopy Is Nothing Then Return New List(Of SkyCadObject)
            'FIRST WE SORT THE SOURCE OBJECT BY THEIR GROUP INDEX
            Dim SourceObjectsByGroupIndex As New SortedDictionary(Of Integer, List(Of SkyCadObject))
            For Each LoopSourceObject As SkyCadObject In CurrentListOfObjectsToCopy
                Dim GroupIndex As Integer = LoopSourceObject.GroupPasteIndex

                If Not SourceObjectsByGroupIndex.ContainsKey(GroupIndex) Then SourceObjectsByGroupIndex.Add(GroupIndex, New List(Of SkyCadObject))
                SourceObjectsByGroupIndex.Item(GroupIndex).Add(LoopSourceObject)

            Next

            Dim RetainedList As New List(Of SkyCadObject)
            ' Groups come out in ascending GroupPasteIndex order, and each group keeps its
            ' original order. Example: indices 2,0,2,1 give 0,1,2,2, with the two 2s as they were.
            For Each GroupIndex As KeyValuePair(Of Integer, List(Of SkyCadObject)) In SourceObjectsByGroupIndex
                For Each LoopObject As SkyCadObject In GroupIndex.Value
                    RetainedList.Add(LoopObject)
                Next
            Next
            Return RetainedList
        Catch ex As Exception
        End Try
        Return CurrentListOfObjectsToCopy
    End Function
End Class
