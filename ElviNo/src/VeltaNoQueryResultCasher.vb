''' <summary>
''' Caches query results keyed by source object and query text, and drops them when an object they
''' depend on changes. Add stores a snapshot under an upper-cased key and also files it under each
''' intermediary object and the source object. ResetRelevantQueries uses that second index to find
''' and remove the affected keys. GetClonedQueryResult answers a hit with a query result rebuilt
''' from the stored snapshot.
''' </summary>
Public Class VeltaNoQueryResultCasher

    ''' <summary>
    ''' Keyed by the upper-cased signature built in Add. Lookups are case-sensitive string matches,
    ''' so callers of GetClonedQueryResult must build the key the same way.
    ''' </summary>
    Private ReadOnly Property CashedQueryResults As New Dictionary(Of String, VeltaNoQueryResultSnapShot)
    ''' <summary>
    ''' Reverse index from each implicated object to the snapshots that used it; one snapshot can be
    ''' listed under several objects.
    ''' </summary>
    Private ReadOnly Property QueryResultSnapshotsByImplicatedObjects As New Dictionary(Of VeltaNoObject, List(Of VeltaNoQueryResultSnapShot))


    Public Sub New()

    End Sub

    Public Sub Add(QueryResult As VeltaNoQueryResult)
        ' The key needs both a source object and a non-blank query, so results lacking either are
        ' not cached.
        If QueryResult Is Nothing Then Return
        If QueryResult.SourceVeltaNoObject Is Nothing Then Return
        If QueryResult.SourceQuery Is Nothing Then Return
        If QueryResult.SourceQuery.Trim = "" Then Return

        ' Example: GlobalID 42 and query " Parent.Name " give "42PARENT.NAME".
        Dim Signature As String = $"{QueryResult.SourceVeltaNoObject.GlobalID}{QueryResult.SourceQuery.Trim}".ToUpper
        Dim QueryResultSnapshot As New VeltaNoQueryResultSnapShot(QueryResult)
        ' If the key already exists, the earlier snapshot stays cached, yet the new snapshot is
        ' still filed in the reverse index below.
        If Not CashedQueryResults.ContainsKey(Signature) Then CashedQueryResults.Add(Signature, QueryResultSnapshot)

        Dim AllImpLicateObjects As New VeltaNoDictionary(QueryResult.IntermediaryObjects)
        ' Adding the source object means a change to it also invalidates this result.
        AllImpLicateObjects.Add(QueryResult.SourceVeltaNoObject, "")
        For Each SCO As VeltaNoObject In AllImpLicateObjects.List
            Dim QueryResulltSnapShotList As List(Of VeltaNoQueryResultSnapShot) = Nothing
            If Not QueryResultSnapshotsByImplicatedObjects.ContainsKey(SCO) Then
                QueryResulltSnapShotList = New List(Of VeltaNoQueryResultSnapShot)
                QueryResultSnapshotsByImplicatedObjects.Add(SCO, QueryResulltSnapShotList)
            Else
                QueryResulltSnapShotList = QueryResultSnapshotsByImplicatedObjects(SCO)
            End If
            QueryResulltSnapShotList.Add(QueryResultSnapshot)
        Next
    End Sub

    Public Sub Clear()
        _CashedQueryResults.Clear()
        _QueryResultSnapshotsByImplicatedObjects.Clear()
    End Sub

    Public Sub ResetRelevantQueries(ChangedObject As VeltaNoObject)
        If ChangedObject Is Nothing Then Return
        Dim Signatures As New List(Of String)
        If QueryResultSnapshotsByImplicatedObjects.ContainsKey(ChangedObject) Then
            For Each QueryResultSnapShot As VeltaNoQueryResultSnapShot In QueryResultSnapshotsByImplicatedObjects(ChangedObject)
                ' Rebuilds each key exactly as Add does; Remove quietly skips keys that are
                ' already gone.
                Dim Signature As String = $"{QueryResultSnapShot.SourceVeltaNoObject.GlobalID}{QueryResultSnapShot.SourceQuery.Trim}".ToUpper
                Signatures.Add(Signature)
            Next
        End If
        For Each Signature As String In Signatures
            CashedQueryResults.Remove(Signature)
        Next
        ' For an object that was never indexed, no keys are collected and this Remove does
        ' nothing.
        QueryResultSnapshotsByImplicatedObjects.Remove(ChangedObject)
    End Sub

    Public Function GetClonedQueryResult(QueryResultSignature As String) As VeltaNoQueryResult
        If CashedQueryResults.ContainsKey(QueryResultSignature) Then
            Return CashedQueryResults(QueryResultSignature).GetClonedQueryResult
        Else

            ' A miss returns Nothing rather than throwing.
            Return Nothing
        End If
    End Function

End Class
