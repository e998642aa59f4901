' Holds what running a query string on a source object produced: a result string shown after
' display-type conversion, zero padding and affixes, the ordered result objects, and the
' intermediary objects passed on the way. Hooking registers the instance in the
' ListOfImplicatedQueryResults of its source, intermediary and result objects. Requery runs the
' query again into a fresh instance. If text, count, order or visibility differ, the parent
' carrier and Requeried subscribers get the fresh one and this one is retired by Remove; otherwise
' the fresh one is dropped. Requeries made while the owner's session suspends refresh wait in a
' shared set until RefreshPendingQueries.
Option Explicit On

Imports WW
Public Class VeltaNoQueryResult

    Private _SourceQuery As String
    ''' <summary>
    ''' Starts as an empty string so the Trim checks in Prefix and Suffix work on a fresh instance.
    ''' </summary>
    Private _ResultString As String = ""
    ''' <summary>
    ''' While this is Nothing, Requery returns at once, and no Requeried notification or owner value
    ''' reset happens; Remove and InitialiseQueryResult clear it.
    ''' </summary>
    Public Property Owner As VeltaNoObject

    ''' <summary>
    ''' The object the query runs on; Requery swaps it for whatever its RefreshObject returns, and
    ''' Signature reads its ID.
    ''' </summary>
    Public Property SourceVeltaNoObject As VeltaNoObject

    Public Sub New()
    End Sub

    Public Property SourceQuery() As String
        Get
            Return _SourceQuery
        End Get
        Set(ByVal value As String)
            _SourceQuery = value
        End Set
    End Property

    Private _ResultList As New List(Of VeltaNoObject)
    ''' <summary>
    ''' Assigning a list applies the stored sort silently and then rebuilds both displayed-object
    ''' lists from the new order. Refresh is set, so the direction is kept and no event fires.
    ''' </summary>
    Public Property ResultList() As List(Of VeltaNoObject)
        Get
            Return _ResultList
        End Get
        Set(ByVal value As List(Of VeltaNoObject))
            _ResultList = value
            If SortingQuery.Trim <> "" Then
                SortResultList(SortingQuery, True)
            End If
            SetDisplayedObjects()
        End Set
    End Property

    ''' <summary>
    ''' Default indexed property, so qr(True) reads the shown text. The getter converts the raw
    ''' string by DisplayType, pads it with zeros to the ResultStringFormat length, and with True
    ''' wraps it in Prefix and Suffix. The setter ignores the argument and stores the raw string.
    ''' Example: raw "10", Hexadecimal, format "0000" and prefix "0x" give "0x000A".
    ''' </summary>
    Default Public Property ResultString(ByVal IncludePrefixAndSuffix As Boolean) As String
        Get
            If IncludePrefixAndSuffix Then
                Return Prefix & ApplyFormat(ApplyDisplayType(_ResultString)) & Suffix
            Else
                Return ApplyFormat(ApplyDisplayType(_ResultString))
            End If
        End Get
        Set(ByVal value As String)
            _ResultString = value
        End Set
    End Property

    ''' <summary>
    ''' The stored text exactly as set: no display-type conversion, no padding and no affixes.
    ''' </summary>
    Public ReadOnly Property RawResultstring As String
        Get
            Return _ResultString
        End Get
    End Property

    Private _Error As Boolean
    Public Property [Error]() As Boolean
        Get
            Return _Error
        End Get

        Set(ByVal Value As Boolean)
            _Error = Value
        End Set
    End Property

    ''' <summary>
    ''' Objects visited while evaluating the query; HookRefreshHandlers registers this result with
    ''' each of them as well.
    ''' </summary>
    Private _IntermediaryObjects As New VeltaNoDictionary
    Public Property IntermediaryObjects() As VeltaNoDictionary
        Get
            Return _IntermediaryObjects
        End Get
        Set(ByVal value As VeltaNoDictionary)
            ' Only a different instance triggers the swap: unhook from the old set, source and
            ' results first, then hook to the new set. Assigning the same instance does nothing.
            ' Setting Nothing leaves the result unhooked, because HookRefreshHandlers exits when
            ' IntermediaryObjects is Nothing.
            If Not value Is _IntermediaryObjects Then
                UnHookRefreshHandlers()
                _IntermediaryObjects = value
                HookRefreshHandlers()
            End If
        End Set
    End Property

    Private _SortingQuery As String = ""
    Public Property SortingQuery() As String
        Get
            Return _SortingQuery
        End Get
        Set(ByVal value As String)
            _SortingQuery = value
        End Set
    End Property

    Private _SortAscending As Boolean = True
    Public Property SortAscending() As Boolean
        Get
            Return _SortAscending
        End Get
        Set(ByVal value As Boolean)
            _SortAscending = value
        End Set
    End Property

    Private _LastRefreshTime As Date
    Public ReadOnly Property LastRefreshTime() As Date
        Get
            Return _LastRefreshTime
        End Get
    End Property

    ''' <summary>
    ''' False for an empty list. Otherwise true when every result shares, by reference, the parent
    ''' of the first one, including when all parents are Nothing.
    ''' </summary>
    Public ReadOnly Property AreAllObjectsSibblings As Boolean
        Get
            If _ResultList.Count = 0 Then
                Return False
            End If
            Dim CurrentParent As VeltaNoObject = _ResultList(0).Parent
            For Each CurrentVeltaNoObject As VeltaNoObject In _ResultList
                If CurrentVeltaNoObject.Parent IsNot CurrentParent Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    Private _LastQueriedPropertyDefinition As VeltaNoPropertyDefinition
    Public Property LastQueriedPropertyDefinition As VeltaNoPropertyDefinition
        Get
            Return _LastQueriedPropertyDefinition
        End Get
        Set(ByVal value As VeltaNoPropertyDefinition)
            _LastQueriedPropertyDefinition = value
        End Set
    End Property

    Private _LastQueriedWorkObject As VeltaNoWorkObject
    Public Property LastQueriedWorkObject() As VeltaNoWorkObject
        Get
            Return _LastQueriedWorkObject
        End Get
        Set(ByVal value As VeltaNoWorkObject)
            _LastQueriedWorkObject = value
        End Set
    End Property

    Private _ResultStringFormat As String = ""
    Public Property ResultStringFormat() As String
        Get
            Return _ResultStringFormat
        End Get
        Set(ByVal value As String)
            _ResultStringFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Shared across all instances: Requery adds to it while the owner's session suspends refresh,
    ''' and RefreshPendingQueries drains it. Being a HashSet, it queues each result once.
    ''' </summary>
    Private Shared _QueryResultsToRefresh As New HashSet(Of VeltaNoQueryResult)
    Public Shared ReadOnly Property QueryResultsToRefresh() As HashSet(Of VeltaNoQueryResult)
        Get
            Return _QueryResultsToRefresh
        End Get
    End Property

    ''' <summary>
    ''' Throws if SourceVeltaNoObject is not set.
    ''' </summary>
    Public ReadOnly Property Signature() As String
        Get
            Return SourceVeltaNoObject.ID & SourceQuery
        End Get
    End Property

    Private Shared _CashedQueryResults As New VeltaNoQueryResultCasher
    Public Shared ReadOnly Property CashedQueryResults() As VeltaNoQueryResultCasher
        Get
            Return _CashedQueryResults
        End Get
    End Property

    ''' <summary>
    ''' True only while RefreshPendingQueries is looping over the queued results.
    ''' </summary>
    Private Shared _QueryresultsRefreshing As Boolean = False
    Public Shared Property QueryresultsRefreshing() As Boolean
        Get
            Return _QueryresultsRefreshing
        End Get
        Set(ByVal value As Boolean)
            _QueryresultsRefreshing = value
        End Set
    End Property

    Private Shared _ByPassCashedValue As Boolean = False
    Public Shared Property ByPassCashedValue() As Boolean
        Get
            Return _ByPassCashedValue
        End Get
        Set(ByVal value As Boolean)
            _ByPassCashedValue = value
        End Set
    End Property

    Private _DisplayedObjects As New List(Of VeltaNoObject)
    Private _DisplayedObjectsForTreeView As New List(Of VeltaNoObject)
    ''' <summary>
    ''' With ForTreeView False it returns the results whose Displayed is True. With True it returns
    ''' those plus hidden results that are VeltaNoGraphicalElement instances. Both lists follow
    ''' ResultList order as of their last rebuild.
    ''' </summary>
    Public ReadOnly Property DisplayedObjects(Optional ByVal ForTreeView As Boolean = False) As List(Of VeltaNoObject)
        Get
            If ForTreeView Then
            Else

                Return _DisplayedObjects
            End If
            Return _DisplayedObjectsForTreeView
        End Get
    End Property

    Private _ParentQueryResultsCarrier As VeltaNoInterfaces.IVeltaNoQueryResultCarrier
    Public Property ParentQueryResultsCarrier As VeltaNoInterfaces.IVeltaNoQueryResultCarrier
        Get
            Return _ParentQueryResultsCarrier
        End Get
        Set(ByVal value As VeltaNoInterfaces.IVeltaNoQueryResultCarrier)
            _ParentQueryResultsCarrier = value
        End Set
    End Property

    Private _Prefix As String = ""
    Public Property Prefix As String
        Get
            ' A blank or whitespace-only result yields no prefix, so the shown text stays empty;
            ' Suffix follows the same rule. The setter turns Nothing into an empty string.
            If _ResultString.Trim = "" Then
                Return ""
            End If
            Return _Prefix
        End Get
        Set(value As String)
            If value IsNot Nothing Then
                _Prefix = value
            Else
                _Prefix = ""
            End If
        End Set
    End Property
    Private _Suffix As String = ""
    Public Property Suffix As String
        Get

            If _ResultString.Trim = "" Then
                Return ""
            End If
            Return _Suffix
        End Get
        Set(value As String)
            If value IsNot Nothing Then
                _Suffix = value
            Else
                _Suffix = ""
            End If
        End Set
    End Property

    Public Shared Property InitialCallerObject As VeltaNoObject

    ''' <summary>
    ''' Both entry points requery immediately unless refresh is suspended; neither marks the call as
    ''' coming from the pending-query flush.
    ''' </summary>
    Public Sub Refresh()
        Requery(Nothing, Nothing, False)
    End Sub

    Public Sub RequeryForChildrenChange(Sender As VeltaNoObject)
        Requery(Sender, Nothing, False)
    End Sub

    ''' <summary>
    ''' Re-executes SourceQuery on the source object and replaces this result only if the outcome
    ''' changed. FromRefreshPendingQueries True bypasses the suspension check, so the flush runs the
    ''' query instead of queueing it again.
    ''' </summary>
    Public Sub Requery(Sender As VeltaNoObject, ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder, Optional FromRefreshPendingQueries As Boolean = False)
        If Owner Is Nothing Then
            Exit Sub
        End If
        ' Deferred path: nothing runs now; the result waits in the shared set until
        ' RefreshPendingQueries.
        If Owner.Session.SuspendRefresh And Not FromRefreshPendingQueries Then
            If Not QueryResultsToRefresh.Contains(Me) Then
                QueryResultsToRefresh.Add(Me)
            End If
        Else
            ' RefreshObject may hand back a different instance or Nothing, and the field takes
            ' whatever it returns.
            If _SourceVeltaNoObject IsNot Nothing Then
                _SourceVeltaNoObject = _SourceVeltaNoObject.RefreshObject()
            End If
            ' With no source left, the result detaches from the objects it was registered with and
            ' empties its current list in place.
            If _SourceVeltaNoObject Is Nothing Then
                UnHookRefreshHandlers()
                ResultList.Clear()
                Raise_Requeried(Nothing)
            Else
                ' Giving the fresh result this owner lets it requery and notify later in its own
                ' turn. The instance returned by ExecuteQuery replaces the local.
                Dim NewQueryResult As VeltaNoQueryResult = GetBlankQueryResult()
                NewQueryResult.Owner = Owner
                NewQueryResult = SourceVeltaNoObject.ExecuteQuery(SourceQuery, NewQueryResult)
                ' The stored sort is copied and reapplied with Refresh True. The fresh result
                ' therefore keeps this direction instead of toggling, and the order comparison in
                ' AreResultsTheSame is like for like.
                If SortingQuery <> "" Then
                    NewQueryResult.SortAscending = SortAscending
                    NewQueryResult.SortingQuery = SortingQuery
                    NewQueryResult.SortResultList(SortingQuery, True)
                End If
                ' Order matters here. Raise_Requeried and RaiseRefreshIfNeeded both read _Owner,
                ' which Remove clears, so the retirement has to come last. Afterwards listeners
                ' hold the fresh result and this instance is inert.
                If Not AreResultsTheSame(NewQueryResult) Then
                    Raise_Requeried(NewQueryResult)
                    RaiseRefreshIfNeeded(NewQueryResult)
                    Remove()
                Else
                    ' An unchanged outcome is discarded, leaving this instance and its
                    ' registrations as they were.
                    NewQueryResult.Remove()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes this result from the ListOfImplicatedQueryResults of the source, each result object
    ''' and each intermediary object, using whatever those properties currently hold. Any exception
    ''' ends the pass silently, and objects after the failing one stay registered.
    ''' </summary>
    Private Sub UnHookRefreshHandlers()
        Try
            If SourceVeltaNoObject IsNot Nothing Then
                If SourceVeltaNoObject.ListOfImplicatedQueryResults.Contains(Me) Then
                    SourceVeltaNoObject.ListOfImplicatedQueryResults.Remove(Me)
                End If
            End If
            For Each CurrentVeltaNoObject As VeltaNoObject In ResultList
                If CurrentVeltaNoObject IsNot Nothing AndAlso CurrentVeltaNoObject.ListOfImplicatedQueryResults.Contains(Me) Then
                    CurrentVeltaNoObject.ListOfImplicatedQueryResults.Remove(Me)
                End If
            Next
            If IntermediaryObjects Is Nothing Then
                Exit Sub
            End If
            For Each CurrentIntermediaryObject As VeltaNoObject In IntermediaryObjects.List
                If CurrentIntermediaryObject.ListOfImplicatedQueryResults.Contains(Me) Then
                    CurrentIntermediaryObject.ListOfImplicatedQueryResults.Remove(Me)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Registers this result with the source, every intermediary object and every result object,
    ''' skipping any list that already holds it. Nothing is registered, not even with the source,
    ''' unless IntermediaryObjects, Owner and SourceVeltaNoObject are all set. Exceptions end the
    ''' pass silently.
    ''' </summary>
    Private Sub HookRefreshHandlers()
        Try
            If IntermediaryObjects Is Nothing Then
                Exit Sub
            End If
            If Owner Is Nothing Then
                Exit Sub
            End If
            If SourceVeltaNoObject Is Nothing Then
                Exit Sub
            End If
            ' The source's list is cleaned before this result is added to it.
            SourceVeltaNoObject.CleanListOfImplicatedQueries()
            If Not SourceVeltaNoObject.ListOfImplicatedQueryResults.Contains(Me) Then
                SourceVeltaNoObject.ListOfImplicatedQueryResults.Add(Me)
            End If
            For Each CurrentIntermediaryObject As VeltaNoObject In IntermediaryObjects.List
                If Not CurrentIntermediaryObject.ListOfImplicatedQueryResults.Contains(Me) Then
                    CurrentIntermediaryObject.ListOfImplicatedQueryResults.Add(Me)
                End If
            Next
            For Each CurrentVeltaNoObject As VeltaNoObject In ResultList
                If Not CurrentVeltaNoObject.ListOfImplicatedQueryResults.Contains(Me) Then
                    CurrentVeltaNoObject.ListOfImplicatedQueryResults.Add(Me)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Compares this result with a fresh one on four counts: shown text with affixes, list length,
    ''' position of every current object, and whether any object's Displayed state no longer matches
    ''' the cached displayed lists. Example: the same objects in the same order, with one switched
    ''' to hidden, still count as different.
    ''' </summary>
    Public Function AreResultsTheSame(NewQueryResult As VeltaNoQueryResult) As Boolean
        If NewQueryResult(True) <> Me(True) Then
            Return False
        End If
        If NewQueryResult.ResultList.Count <> ResultList.Count Then
            Return False
        End If
        For Each CurrentVeltaNoObject As VeltaNoObject In ResultList
            If Not NewQueryResult.ResultList.Contains(CurrentVeltaNoObject) Then
                Return False
            End If
            ' With equal counts, each current object must sit at the same index in both lists;
            ' IndexOf finds the first occurrence.
            If NewQueryResult.ResultList.IndexOf(CurrentVeltaNoObject) <> ResultList.IndexOf(CurrentVeltaNoObject) Then
                Return False
            End If
        Next
        ' Checks this instance's cached displayed lists against the objects' current Displayed
        ' flags, so visibility changes count even when text and order match.
        If HasDisplayedObjectsChanged() Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Orders the results by the value SortQuery yields on each object. Refresh False is the
    ''' user-driven path: it sets the direction and raises Requeried with this instance. Refresh
    ''' True reapplies a stored sort without doing either.
    ''' </summary>
    Public Sub SortResultList(Optional SortQuery As String = "", Optional Refresh As Boolean = False)
        Dim BackupResultList As New List(Of VeltaNoObject)
        If _ResultList IsNot Nothing Then
            BackupResultList.AddRange(_ResultList)
        End If
        Try
            ' Direction rule: passing the query already in use, compared trimmed and
            ' case-insensitively, sets descending; any other query sets ascending. Repeating a
            ' query a third time keeps it descending.
            If Not Refresh Then
                If SortingQuery.Trim.ToUpper = SortQuery.Trim.ToUpper Then
                    _SortAscending = False
                Else
                    _SortAscending = True
                End If
            End If
            _SortingQuery = SortQuery
            ' An empty list leaves through Exit Sub, which skips the Requeried raise at the end.
            If ResultList.Count = 0 Then
                Exit Sub
            End If
            ' A blank sort query is only stored; order and displayed lists stay as they are.
            If SortingQuery.Trim <> "" Then
                Dim SortedObjects As New VeltaNoSortedDictionary
                For Each CurrentVeltaNoObject As VeltaNoObject In ResultList
                    ' Each object runs the cleaned sort query into a throwaway result. That
                    ' result's shown text with affixes becomes the key in the sorted dictionary,
                    ' and the throwaway is removed at once.
                    Dim SortingQueryResult As VeltaNoQueryResult = GetBlankQueryResult()
                    SortingQueryResult = CurrentVeltaNoObject.ExecuteQuery(VeltaNoSetting.GetCleanName(SortingQuery), SortingQueryResult)
                    SortedObjects.Add(SortingQueryResult(True), CurrentVeltaNoObject)
                    SortingQueryResult.Remove()
                Next
                Dim SortedList As List(Of VeltaNoBaseObject) = SortedObjects.List
                ' Descending order is the ascending list from the dictionary, reversed.
                If Not SortAscending Then
                    SortedList.Reverse()
                End If
                Dim NewResultList As New List(Of VeltaNoObject)
                ' Both displayed lists are rebuilt here in sorted order, by the same rule
                ' SetDisplayedObjects uses.
                _DisplayedObjects.Clear()
                _DisplayedObjectsForTreeView.Clear()
                For Each CurrentSortedObject As VeltaNoObject In SortedList
                    NewResultList.Add(CurrentSortedObject)
                    If CurrentSortedObject.Displayed Then
                        _DisplayedObjects.Add(CurrentSortedObject)
                        _DisplayedObjectsForTreeView.Add(CurrentSortedObject)
                    Else
                        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = TryCast(CurrentSortedObject, VeltaNoGraphicalElement)
                        If CurrentGraphicalElement IsNot Nothing Then
                            _DisplayedObjectsForTreeView.Add(CurrentSortedObject)
                        End If
                    End If
                Next
                _ResultList = NewResultList
            End If
        Catch ex As Exception
            ' On any failure the result list goes back to the copy taken on entry.
            _ResultList = BackupResultList
        End Try
        If Not Refresh Then
            Raise_Requeried(Me)
        End If
    End Sub

    ''' <summary>
    ''' Retires the instance. After unhooking, the cleared owner makes Requery return at once and
    ''' makes Raise_Requeried and RaiseRefreshIfNeeded do nothing; the carrier link is dropped too.
    ''' </summary>
    Public Shadows Sub Remove()
        UnHookRefreshHandlers()
        _Owner = Nothing
        _ParentQueryResultsCarrier = Nothing
    End Sub

    ''' <summary>
    ''' Resets the owner's value only when the owner is an IVeltaNoValueHolder and the shown text
    ''' with affixes changed. A change only in list order or visibility leaves the value alone.
    ''' </summary>
    Private Sub RaiseRefreshIfNeeded(NewQueryResults As VeltaNoQueryResult)
        If _Owner Is Nothing Then
            Exit Sub
        End If
        Dim OWnerAsValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = TryCast(_Owner, VeltaNoInterfaces.IVeltaNoValueHolder)
        If OWnerAsValueHolder IsNot Nothing Then
            If Me(True) <> NewQueryResults(True) Then
                OWnerAsValueHolder.ResetValue(NewQueryResults)
            End If
        End If
    End Sub

    Private Function ApplyFormat(ByVal RawValue As String) As String
        ' Get Invariant Value
        '''''''''''''''''''''
        If RawValue Is Nothing Then : RawValue = "" : End If
        ' Apply Format
        '''''''''''''''
        If ResultStringFormat Is Nothing Then : Return RawValue : End If
        ' If length RawValue is longer that format return RawValue
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If RawValue.Length > ResultStringFormat.Length Then : Return RawValue : End If
        ' Only the format's length matters, not its characters. Example: raw "42" with format
        ' "00000" becomes "00042"; raw "123456" with the same format stays as it is.
        Dim FormatFiller As String = New String("0"c, ResultStringFormat.Length - RawValue.Length)
        Return FormatFiller & RawValue
    End Function

    ''' <summary>
    ''' Runs every queued requery with FromRefreshPendingQueries True so none is queued again, then
    ''' empties the set. Results whose owner was cleared in the meantime return without doing
    ''' anything.
    ''' </summary>
    Public Shared Sub RefreshPendingQueries()
        QueryresultsRefreshing = True
        ' Requery
        For Each CurrentQueryResult As VeltaNoQueryResult In QueryResultsToRefresh
            CurrentQueryResult.Requery(Nothing, Nothing, True)
        Next
        ' Cleanup
        QueryresultsRefreshing = False
        QueryResultsToRefresh.Clear()
    End Sub


    ''' <summary>
    ''' Each call returns a new instance with default settings.
    ''' </summary>
    Public Shared Function GetBlankQueryResult() As VeltaNoQueryResult
        Dim NewQueryResult As VeltaNoQueryResult = Nothing
        NewQueryResult = New VeltaNoQueryResult
        Return NewQueryResult
    End Function

    ''' <summary>
    ''' Returns the instance to its initial state. Unhooking comes first, while the source and
    ''' result list still name the objects to detach from. DisplayType is left as it was.
    ''' </summary>
    Public Sub InitialiseQueryResult()
        UnHookRefreshHandlers()
        _Owner = Nothing
        _SourceVeltaNoObject = Nothing
        ' Assigned to the field, so the ResultList setter's sort and displayed-list rebuild don't
        ' run.
        _ResultList = New List(Of VeltaNoObject)
        _ResultString = ""
        _ResultStringFormat = ""
        ' Goes through the property, which unhooks from the old intermediary set and then skips
        ' hooking because the new value is Nothing.
        IntermediaryObjects = Nothing
        _SourceQuery = ""
        _SortingQuery = ""
        _SortAscending = True
        _Error = False
        _LastQueriedPropertyDefinition = Nothing
        ' LastRefreshTime is stamped here with the current local time.
        _LastRefreshTime = CDate(Now)
        _LastQueriedWorkObject = Nothing
        _LastQueriedPropertyDefinition = Nothing
        _ParentQueryResultsCarrier = Nothing
        _DisplayedObjects.Clear()
        _DisplayedObjectsForTreeView.Clear()
        _Prefix = ""
        _Suffix = ""
    End Sub

    ''' <summary>
    ''' Loads this instance from a snapshot. The result list becomes a new list holding the
    ''' snapshot's elements. The displayed lists are appended to, not replaced, so the target should
    ''' be blank or freshly initialised. Sort settings, format and display type are not taken from
    ''' the snapshot.
    ''' </summary>
    Public Sub CloneQueryValuesFromSnapShot(SourceQueryResultSnapShot As VeltaNoQueryResultSnapShot)
        Owner = SourceQueryResultSnapShot.Owner
        _SourceVeltaNoObject = SourceQueryResultSnapShot.SourceVeltaNoObject
        _ResultList = New List(Of VeltaNoObject)(SourceQueryResultSnapShot.ResultList)
        _ResultString = SourceQueryResultSnapShot.ResultString
        ' Assigned to the field, bypassing the property's unhook and hook swap; hooking is handled
        ' below.
        _IntermediaryObjects = New VeltaNoDictionary(SourceQueryResultSnapShot.IntermediaryObjects)
        _SourceQuery = SourceQueryResultSnapShot.SourceQuery
        _LastQueriedPropertyDefinition = SourceQueryResultSnapShot.LastQueriedPropertyDefinition
        _LastQueriedWorkObject = SourceQueryResultSnapShot.LastQueriedWorkObject
        _DisplayedObjects.AddRange(SourceQueryResultSnapShot.DisplayedObjects)
        _DisplayedObjectsForTreeView.AddRange(SourceQueryResultSnapShot.DisplayedObjectsForTreeView)
        _LastQueriedWorkObject = SourceQueryResultSnapShot.LastQueriedWorkObject
        ' Hooking happens only when the shared ObjectQueryStackList is empty; otherwise the loaded
        ' result stays unregistered.
        If VeltaNoObject.ObjectQueryStackList.Count = 0 Then
            HookRefreshHandlers()
        End If
        _Prefix = SourceQueryResultSnapShot.Prefix
        _Suffix = SourceQueryResultSnapShot.Suffix
    End Sub

    ''' <summary>
    ''' Rebuilds both displayed lists from ResultList in its current order. Example: A shown, B a
    ''' hidden graphical element and C a hidden plain object give [A] and [A, B].
    ''' </summary>
    Public Sub SetDisplayedObjects()
        _DisplayedObjects.Clear()
        _DisplayedObjectsForTreeView.Clear()
        For Each CurrentVeltaNoObject As VeltaNoObject In ResultList
            If CurrentVeltaNoObject.Displayed Then
                _DisplayedObjects.Add(CurrentVeltaNoObject)
                _DisplayedObjectsForTreeView.Add(CurrentVeltaNoObject)
            Else
                Dim CurrentGraphicalElement As VeltaNoGraphicalElement = TryCast(CurrentVeltaNoObject, VeltaNoGraphicalElement)
                If CurrentGraphicalElement IsNot Nothing Then
                    _DisplayedObjectsForTreeView.Add(CurrentVeltaNoObject)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' True when the cached lists disagree with an object's current Displayed flag. That covers a
    ''' shown object missing from the displayed list, a hidden one still in it, or a hidden
    ''' non-graphical object still in the tree-view list.
    ''' </summary>
    Private Function HasDisplayedObjectsChanged() As Boolean
        For Each CurrentVeltaNoObject As VeltaNoObject In ResultList
            Dim OBjectDisplayed As Boolean = CurrentVeltaNoObject.Displayed
            Select Case OBjectDisplayed
                Case True
                    If Not _DisplayedObjects.Contains(CurrentVeltaNoObject) Then
                        Return True
                    Else
                        ' A shown object that is cached correctly skips the tree-view check.
                        Continue For
                    End If
                Case Else

                    If _DisplayedObjects.Contains(CurrentVeltaNoObject) Then
                        Return True
                    End If
            End Select
            Dim CurrentGraphicslement As VeltaNoGraphicalElement = TryCast(CurrentVeltaNoObject, VeltaNoGraphicalElement)
            If CurrentGraphicslement Is Nothing Then
                If _DisplayedObjectsForTreeView.Contains(CurrentVeltaNoObject) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Copies the affixes from the query parameters straight into the fields, bypassing the
    ''' property setters.
    ''' </summary>
    Public Sub SetPrefixAndSuffix(QueryParameter As VeltaNoQueryParameters)
        _Prefix = QueryParameter.Prefix
        _Suffix = QueryParameter.Suffix
    End Sub

    Private _DisplayType As VeltaNoQueryParameters.DisplayTypes
    Private ReadOnly Property DisplayType As VeltaNoQueryParameters.DisplayTypes
        Get
            Return _DisplayType
        End Get
    End Property

    Public Sub SetDisplayType(DisplayType As VeltaNoQueryParameters.DisplayTypes)
        _DisplayType = DisplayType
    End Sub


    ''' <summary>
    ''' Binary and Hexadecimal parse the raw stored string with CInt and convert it, upper-casing
    ''' hex digits. Example: "10" gives "1010" or "A". Text CInt cannot convert, or a value outside
    ''' Integer range, falls back to the input unchanged. Other display types pass the input
    ''' through.
    ''' </summary>
    Private Function ApplyDisplayType(StringValue As String) As String
        Select Case DisplayType
            Case VeltaNoQueryParameters.DisplayTypes.Binary
                Try
                    Return Convert.ToString(CInt(_ResultString), 2)
                Catch ex As Exception
                    Return StringValue
                End Try
            Case VeltaNoQueryParameters.DisplayTypes.Hexadecimal
                Try
                    Return Convert.ToString(CInt(_ResultString), 16).ToUpper
                Catch ex As Exception
                    Return StringValue
                End Try
        End Select
        Return StringValue
    End Function

    ''' <summary>
    ''' Pairs a result object with its sort value and compares pairs by that value through
    ''' QueryResultValueComparer.
    ''' </summary>
    Private Class VeltaNoQueryResultSortingPairs
        Implements IComparable
        Public Sub New(Item As VeltaNoObject, SortingValue As String)
            _Item = Item
            _SortingValue = SortingValue
        End Sub

        Public ReadOnly Property Item As VeltaNoObject

        Private _SortingValue As String
        Public ReadOnly Property SortingValue As String
            Get
                Return _SortingValue
            End Get
        End Property

        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Dim Comp As Integer = 0
            ' A pair whose value is the no-such-query marker compares as equal to anything. A
            ' failed comparison, such as an argument that is not a pair, also yields 0.
            If _SortingValue = "#ERROR: No Such Query" Then
                Return 0
            End If
            Try
                Dim Comparer As New QueryResultValueComparer
                Comp = Comparer.Compare(_SortingValue, CType(obj, VeltaNoQueryResultSortingPairs).SortingValue)
                Return Comp
            Catch ex As Exception
                Return Comp
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Compares with String.CompareTo, a culture-sensitive text comparison, so numeric text sorts
    ''' as text: "10" comes before "9".
    ''' </summary>
    Public Class QueryResultValueComparer
        Implements IComparer(Of String)

        Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
            Return x.CompareTo(y)
        End Function
    End Class

    Public Event Requeried(ByVal NewQueryResult As VeltaNoQueryResult)

    ''' <summary>
    ''' Notifies only when this result still has an owner and the new result has a source; the
    ''' parent carrier is told before the Requeried event subscribers.
    ''' </summary>
    Public Sub Raise_Requeried(NewQueryResult As VeltaNoQueryResult)
        If _Owner IsNot Nothing And Not NewQueryResult Is Nothing Then
            If NewQueryResult.SourceVeltaNoObject IsNot Nothing Then
                If ParentQueryResultsCarrier IsNot Nothing Then
                    ParentQueryResultsCarrier.QueryResultRequeried(NewQueryResult)
                End If
                RaiseEvent Requeried(NewQueryResult)
            End If
        End If
    End Sub
End Class
