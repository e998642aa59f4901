' Partial class code for VeltaNoObject that compares hierarchy paths and roots, tears down and
' re-identifies objects, keeps old-to-new ID pairs, stores per-query tree view settings, finds
' configuration tools up the parent chain, and raises change events. Upward lookups follow
' _Parents and recursion goes down through _Children. The event raisers share one order: reset the
' relevant cached query results, refresh caches and LastUpdateCallTime where used, requery every
' implicated query result from a snapshot, and only then raise the .NET event, so handlers see
' refreshed queries.
Imports System.Xml.Serialization
Imports ElviNo.VeltaNoInterfaces



Partial Public Class VeltaNoObject
    Inherits VeltaNoBaseObject
    Implements IVeltaNoMenuCaller


    Public Function ShareParentWith(OtherObject As VeltaNoObject) As Boolean

        ' The other object's path is turned into a dictionary by ID. Each object on this object's
        ' path is then looked up in it, and the first ID found in both paths returns True.
        Dim list As VeltaNoDictionary
        list = OtherObject.HierarchicalPathByObjects()
        For Each obj As VeltaNoObject In HierarchicalPathByObjects().List
            If list.ContainsKey(obj.ID) Then Return True
        Next
        Return False
    End Function

    Public Function SharesRootObjectWith(OtherObject As VeltaNoObject) As Boolean

        ' A missing root on either side gives False, so two objects that both lack a root never
        ' count as sharing one. Otherwise the two roots are compared by reference.
        If (RootObject IsNot Nothing AndAlso OtherObject.RootObject IsNot Nothing) Then
            If RootObject Is OtherObject.RootObject Then Return True
        End If
        Return False
    End Function

    Public Overrides Sub DeleteFromLoad()
        MyBase.DeleteFromLoad()

        ' Each parent link is deleted after the base teardown, and the object that link(False)
        ' returns has its validation status reset. Child objects are then torn down recursively.
        For Each link As VeltaNoCompositionLink In _Parents.List
            link.DeleteFromLoad()
            If link(False) IsNot Nothing Then link(False).ResetValidationStatus()
        Next

        For Each link As VeltaNoCompositionLink In _Children.List
            If link.Child IsNot Nothing Then
                link.Child.DeleteFromLoad()
            End If
        Next


    End Sub

    Public Overrides Sub ResetObjectID(Optional ParentObject As VeltaNoObject = Nothing)

        ' The object is detached before its ID changes and re-attached as a cloned child
        ' afterwards, so the parent only ever holds it under the new ID.
        If ParentObject IsNot Nothing Then ParentObject.RemoveChild(Me)
        MyBase.ResetObjectID()
        If ParentObject IsNot Nothing Then ParentObject.AddClonedObjectAsChild(Me)

    End Sub


    ''' <summary>
    ''' this is used by the revision multiple selection in the version ui
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetChildrenRevisions() As VeltaNoDictionary
        ' Only children that are VeltaNoRevision instances are collected; other child types are
        ' skipped by the TryCast.
        Dim retDico As New VeltaNoDictionary

        For Each link As VeltaNoCompositionLink In _Children.List
            Dim rev As VeltaNoRevision
            rev = TryCast(link.Child, VeltaNoRevision)
            If rev IsNot Nothing Then
                retDico.Add(rev)
            End If
        Next
        Return retDico

    End Function

    ''' <summary>
    ''' As reset after undo may fiddle with the same object several times during recursion, 
    ''' we do not want  
    ''' - to reget property values with cashed keywords, as they might disapear, 
    ''' - to raise events for requery as it might cause crashes when processing queries during selection change
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub ResetAfterUndo(ByRef ResetObjectsSoFar As System.Collections.Generic.HashSet(Of String),
    Optional ByRef ProcessedObjects As VeltaNoDictionary = Nothing)
        ' ProcessedObjects is ByRef, so the dictionary created on the first call reaches the
        ' caller and later calls. Keying it on ObjectUndoID makes a second visit to the same
        ' object exit at once.
        If ProcessedObjects Is Nothing Then ProcessedObjects = New VeltaNoDictionary
        If Not ProcessedObjects.ContainsKey(ObjectUndoID) Then ProcessedObjects.Add(Me, ObjectUndoID) Else Exit Sub

        ResetValidationStatus(ResetObjectsSoFar)
        ' Parents and relationally linked objects only have their cached values reset with False;
        ' this method does not call ResetAfterUndo on them. Linked objects already in
        ' ProcessedObjects are skipped.
        For Each link As VeltaNoCompositionLink In _Parents.List
            If link(False) IsNot Nothing Then link(False).ResetCashedValues(False)
        Next
        For Each link As VeltaNoRelationalLink In _RelationalLinks.List
            Dim linkedObject As VeltaNoObject = link.GetLinkedObject(Me)
            If linkedObject IsNot Nothing AndAlso Not ProcessedObjects.ContainsKey(linkedObject.ObjectUndoID) Then linkedObject.ResetCashedValues(False)
        Next

    End Sub


    Private Function GetIDCorrespondency(ByVal SourceID As String) As String
        ' IdCorrespondancies holds one pair per CRLF-separated line, with empty lines dropped.
        ' Lines without a "\" have only one part and are ignored. Nothing is returned when no line
        ' matches.
        Dim values() As String = IdCorrespondancies.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each val As String In values
            Dim values_Parts() As String = val.Split("\"c)
            If values_Parts.GetUpperBound(0) > 0 Then
                ' This is an exact match test and the first matching line wins. For the line
                ' "A12\B7", SourceID "A12" matches and the result is "B7\" with the
                ' trailing "\" added back.
                If values_Parts(0) = SourceID Then
                    Return values_Parts(1) + "\"
                End If
            End If
        Next
        Return Nothing

    End Function
    Public Sub SetIDCorrespondency(ByVal OldID As String, ByVal NewID As String)
        ' The CRLF separator is added only when the existing text is not blank, so the first pair
        ' starts the text without a leading empty line.
        Dim newVal As String = IdCorrespondancies
        If newVal.Trim <> "" Then newVal += vbCrLf
        newVal += OldID + NewID
        IdCorrespondancies = newVal
    End Sub
    Public Sub CleanListOfImplicatedQueries()
        Try
            ' Entries to drop are gathered first and removed afterwards, because removing from the
            ' set while For Each walks it would break the enumeration. Select Case True takes the
            ' first true case, so the null check on SourceVeltaNoObject has to stay ahead of the
            ' IsValid call. Any exception is swallowed, which leaves the list as it stood at that
            ' point.
            Dim todel As New List(Of VeltaNoQueryResult)
            For Each res As VeltaNoQueryResult In ListOfImplicatedQueryResults
                Select Case True
                    Case res.SourceVeltaNoObject Is Nothing
                        todel.Add(res)
                    Case Not res.SourceVeltaNoObject.IsValid
                        todel.Add(res)
                    Case res.Owner Is Nothing
                        todel.Add(res)
                End Select
            Next
            For Each res As VeltaNoQueryResult In todel
                ListOfImplicatedQueryResults.Remove(res)
            Next
        Catch ex As Exception
        End Try
    End Sub
    Public Sub StoreFileInTimeMachine()

        ' Storing is silently skipped when there is no storage root or the root has no time
        ' machine.
        If Me.StorageRoot Is Nothing Then Exit Sub
        If Me.StorageRoot.TimeMachine Is Nothing Then Exit Sub
        Me.StorageRoot.TimeMachine.Store(Me)
    End Sub


    Public Overridable Sub EnforcePropertiesIDAndValues()

    End Sub

    Public Shared Function GenericGetTreeViewColumnOrderAndDisplay(ByVal GenericDisplay As String, ByVal ExplorerQueryName As String) As String
        Dim stringreturn As String = ""
        ' The text between the start and end tags for this query name is returned. For "x<Start
        ' setting for:Q>abc<End setting for:Q>y" and name "Q", the result is "abc". A missing
        ' start tag gives "".
        Dim tag1 As String = "<Start setting for:" + ExplorerQueryName + ">"
        Dim tag2 As String = "<End setting for:" + ExplorerQueryName + ">"

        If GenericDisplay.Contains(tag1) Then
            Dim val1 As String() = GenericDisplay.Split(New String() {tag1}, StringSplitOptions.None)
            Dim val2 As String() = val1(1).Split(New String() {tag2}, StringSplitOptions.None)
            stringreturn = val2(0)
        End If
        Return stringreturn

    End Function

    Public Shared Sub GenericSetTreeViewColumnOrderAndDisplay(ByVal GenericDisplaySetting As VeltaNoSetting, ByVal ExplorerQueryName As String, ByVal Value As String)
        Dim tag1 As String = "<Start setting for:" + ExplorerQueryName + ">"
        Dim tag2 As String = "<End setting for:" + ExplorerQueryName + ">"

        Dim CurrentStringSetting As String = GenericDisplaySetting.Value
        ' With no block for this query name yet, a new tagged block is appended at the end.
        ' Otherwise the text is rebuilt from what precedes the start tag, the new block, and what
        ' follows the first end tag. With "x<Start setting for:Q>old<End setting for:Q>y" and
        ' Value "new", the result is "x<Start setting for:Q>new<End setting for:Q>y".
        Dim i As Integer = CurrentStringSetting.IndexOf(tag1)
        If i = -1 Then
            CurrentStringSetting += tag1
            CurrentStringSetting += Value
            CurrentStringSetting += tag2
        Else
            Dim val1 As String() = CurrentStringSetting.Split(New String() {tag1}, StringSplitOptions.None)
            Dim val2 As String() = val1(1).Split(New String() {tag2}, StringSplitOptions.None)

            'wont have 2nd value answer the first case condition
            CurrentStringSetting = val1(0) + tag1 + Value + tag2 + val2(1)
        End If

        GenericDisplaySetting.Value = CurrentStringSetting


    End Sub

    Public Overridable Function Package(ByVal SourceObjectToPackage As VeltaNoWorkObject, Optional PackagedObjects As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If PackagedObjects Is Nothing Then PackagedObjects = New VeltaNoDictionary


        Return PackagedObjects
    End Function

    Public Function GetFirstTopExternalReference() As VeltaNoObject
        ' An object with a non-empty FilePath is its own answer. Otherwise only the first parent
        ' link with a non-null object is followed upward, and its result is returned even when
        ' that is Nothing. No such parent gives Nothing.
        If FilePath <> "" Then
            Return Me
        Else
            For Each link As VeltaNoCompositionLink In _Parents.List
                If link(False) IsNot Nothing Then Return link(False).GetFirstTopExternalReference()
            Next
            Return Nothing
        End If
    End Function
    Public Function GetNextHigherUpConfigurationTools(ByVal CurrentConfigurationTools As VeltaNoConfigurationTools) As VeltaNoConfigurationTools
        ' This object's own tools win unless they are the ones the caller already holds. In that
        ' case, the first non-null parent decides: a root-object parent ends the search with
        ' Nothing, and any other parent repeats the test with the same CurrentConfigurationTools.
        If _ChildConfigurationTools IsNot Nothing AndAlso _ChildConfigurationTools IsNot CurrentConfigurationTools Then Return _ChildConfigurationTools
        For Each link As VeltaNoCompositionLink In _Parents.List
            Select Case True
                Case link(False) Is Nothing
                Case link(False).IsRootObjectParent
                    Return Nothing
                Case Else
                    Return link(False).GetNextHigherUpConfigurationTools(CurrentConfigurationTools)
            End Select
        Next
        Return Nothing
    End Function

    Public Sub FlagCurrentVersionUsed()
        Dim settinglastversionUpgrade As VeltaNoSetting
        ' The setting is always overwritten with the running session's version.
        settinglastversionUpgrade = AddSetting("Last version upgrade", VeltaNoSetting.Types.Text, "", False, False, False, True)
        settinglastversionUpgrade.Value = VeltaNoSession.Version
    End Sub

    Public Sub ResetCashedIDValues()
        _CashedLocalSubObjectsIDValues = Nothing
        _CashedGlobalSubObjectsIDValues = Nothing
    End Sub

    Public Sub RemoveConfigurationTools()
        _ChildConfigurationTools = Nothing
        ' Exit Sub right after the removal means only the first configuration tools child is
        ' detached. It also stops the loop from going on over _Children once that collection has
        ' been changed.
        For Each link As VeltaNoCompositionLink In _Children.List
            Dim TmpTools As VeltaNoConfigurationTools = TryCast(link.Child, VeltaNoConfigurationTools)
            If TmpTools IsNot Nothing Then
                TmpTools.RemoveFromDataStructureScope()
                _Children.Remove(link)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub SetChildConfigurationTools(ByVal CurrentConfigurationTools As VeltaNoConfigurationTools)
        _ChildConfigurationTools = CurrentConfigurationTools
    End Sub

    Public Overridable Function CanAddRevision() As Boolean
        ' Adding a revision is allowed only on a root object that has configuration tools whose
        ' last revision exists and has Closed status. A missing last revision gives False.
        Select Case True
            Case Not IsRootObject
                Return False
            Case ChildConfigurationTools Is Nothing
                Return False
            Case ChildConfigurationTools.LastRevision IsNot Nothing AndAlso ChildConfigurationTools.LastRevision.Status = VeltaNoRevision.RevisionStatus.Closed
                Return True
            Case Else
                Return False

        End Select
    End Function

    Public Overrides Function WillObjectShareSameParentSystemAfterCopy(ByVal NewParentObject As VeltaNoBaseObject) As Boolean
        ' The order of cases matters. A grouping that implements VeltaNoGraphicalGrouping returns
        ' True before the new parent's SystemOwner is looked at. Otherwise both owners must exist
        ' and be the same object.
        Select Case True
            Case NewParentObject Is Nothing
                Return False
            Case SystemOwner Is Nothing
                Return False
            Case VeltaNoGraphicalGrouping.IsImplementing
                'can only copy graphical grouping in the same session so ok
                Return True
            Case NewParentObject.SystemOwner Is Nothing
                Return False
            Case NewParentObject.SystemOwner Is SystemOwner
                Return True
            Case Else
                Return False
        End Select
    End Function

#Region "Events"

    Public Event ObjectValueChanged(ByVal VeltaNoObject As VeltaNoObject, ByVal ValueHolder As IVeltaNoValueHolder)

    Public Overridable Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As IVeltaNoValueHolder = Nothing)

        ' Cached values are reset with True only when the changed holder is a VeltaNoSetting.
        ' Implicated query results are copied into a new HashSet so that Requery calls that change
        ' ListOfImplicatedQueryResults do not break the loop.
        VeltaNoQueryResult.CashedQueryResults.ResetRelevantQueries(Me)
        Dim setting As VeltaNoSetting = TryCast(ValueHolder, VeltaNoSetting)
        If setting IsNot Nothing Then ResetCashedValues(True)

        VeltaNoSession.LastUpdateCallTime = Now
        Dim tmpListOfImplicatedQueryResults As HashSet(Of VeltaNoQueryResult) = New HashSet(Of VeltaNoQueryResult)(ListOfImplicatedQueryResults)
        For Each queryResult As VeltaNoQueryResult In tmpListOfImplicatedQueryResults
            If queryResult IsNot Nothing Then queryResult.Requery(Me, ValueHolder)
        Next

        RaiseEvent ObjectValueChanged(Me, ValueHolder)


    End Sub


    Public Event ObjectDeleted(ByVal VeltaNoObject As VeltaNoObject)

    Public Overridable Sub RaiseEvent_ObjectDeleted(ByVal ParentObject As VeltaNoObject)
        ' The parent is refreshed and told its children changed before this object's queries are
        ' requeried. The object is then removed from the selection of every opened UI, and
        ' ObjectDeleted is raised last. A null parent skips only the parent step.
        VeltaNoQueryResult.CashedQueryResults.ResetRelevantQueries(Me)

        If ParentObject IsNot Nothing Then
            ParentObject.ResetCashedValues(False)
            ParentObject.RaiseEvent_ObjectChildrenChanged()
        End If
        Dim tmpListOfImplicatedQueryResults As HashSet(Of VeltaNoQueryResult) = New HashSet(Of VeltaNoQueryResult)(ListOfImplicatedQueryResults)
        For Each queryResult As VeltaNoQueryResult In tmpListOfImplicatedQueryResults
            If queryResult IsNot Nothing Then queryResult.RequeryForChildrenChange(Me)
        Next

        For Each ui As IVeltaNoUI In Session.OpenedUIs
            ui.RemoveFromSelectedItems(Me)
        Next

        RaiseEvent ObjectDeleted(Me)

    End Sub

    Public Event ObjectChildAdded(ByVal ChildObject As VeltaNoObject)

    Public Overridable Sub RaiseEvent_ObjectChildAdded(ByVal ChildObject As VeltaNoObject)
        VeltaNoQueryResult.CashedQueryResults.ResetRelevantQueries(Me)
        VeltaNoSession.LastUpdateCallTime = Now
        ResetCashedValues(False)
        Dim tmpListOfImplicatedQueryResults As HashSet(Of VeltaNoQueryResult) = New HashSet(Of VeltaNoQueryResult)(ListOfImplicatedQueryResults)
        For Each queryResult As VeltaNoQueryResult In tmpListOfImplicatedQueryResults
            If queryResult IsNot Nothing Then queryResult.RequeryForChildrenChange(Me)
        Next
        ' Both ObjectChildrenChanged and ObjectChildAdded are raised, in that order, so listeners
        ' of either event are notified of the addition.
        RaiseEvent ObjectChildrenChanged(Me)

        RaiseEvent ObjectChildAdded(ChildObject)
    End Sub



    Public Event ObjectChildrenChanged(ByVal VeltaNoObject As VeltaNoObject)

    Public Overridable Sub RaiseEvent_ObjectChildrenChanged()

        VeltaNoQueryResult.CashedQueryResults.ResetRelevantQueries(Me)
        VeltaNoSession.LastUpdateCallTime = Now
        Dim tmpListOfImplicatedQueryResults As HashSet(Of VeltaNoQueryResult) = New HashSet(Of VeltaNoQueryResult)(ListOfImplicatedQueryResults)
        For Each queryResult As VeltaNoQueryResult In tmpListOfImplicatedQueryResults
            If queryResult IsNot Nothing Then queryResult.RequeryForChildrenChange(Me)
        Next

        RaiseEvent ObjectChildrenChanged(Me)

    End Sub

    Public Overridable Sub Raise_UIRefresh()
        ' Only the event is raised; unlike RaiseEvent_ObjectChildrenChanged, it resets no queries,
        ' requeries nothing, and leaves LastUpdateCallTime unchanged.
        RaiseEvent ObjectChildrenChanged(Me)
    End Sub

    Public Event ImageChanged()
    Public Sub Raise_ImageChanged()
        ' Cached values are reset before the event so that handlers read fresh values.
        ResetCashedValues(False)
        RaiseEvent ImageChanged()
    End Sub

#End Region

End Class
