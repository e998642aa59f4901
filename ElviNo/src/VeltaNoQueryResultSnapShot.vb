''' <summary>
''' Holds the values of one query result for the cache. SourceVeltaNoObject and SourceQuery are what
''' the cache rebuilds its key from when invalidating, so they must match the values used in Add.
''' </summary>
Public Class VeltaNoQueryResultSnapShot
    ''' <summary>
    ''' Set once in the constructor, which VB allows for ReadOnly auto-properties.
    ''' </summary>
    Private ReadOnly Property _Owner As VeltaNoObject
    Private ReadOnly Property _SourceVeltaNoObject As VeltaNoObject
    Private ReadOnly Property _ResultList As List(Of VeltaNoObject)
    ''' <summary>
    ''' A plain field, but only the constructor assigns it in this class, so the captured value
    ''' stays fixed; the same holds for the query, prefix and suffix fields.
    ''' </summary>
    Private _ResultString As String = ""
    Private _IntermediaryObjects As VeltaNoDictionary
    Private _SourceQuery As String = ""
    ''' <summary>
    ''' The Nothing initializer is overwritten by the constructor.
    ''' </summary>
    Private ReadOnly Property _LastQueriedPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private ReadOnly Property _LastQueriedWorkObject As VeltaNoWorkObject = Nothing
    Private ReadOnly Property _DisplayedObjects As New List(Of VeltaNoObject)
    Private ReadOnly Property _DisplayedObjectsForTreeView As New List(Of VeltaNoObject)
    Private _Prefix As String = ""
    Private _Suffix As String = ""

    ''' <summary>
    ''' SourceQueryResult must not be Nothing, and neither may its ResultList or its
    ''' DisplayedObjects results. The List constructor and AddRange throw on Nothing, and the
    ''' cache's Add checks only the result, source object and query.
    ''' </summary>
    Public Sub New(SourceQueryResult As VeltaNoQueryResult)
        _Owner = SourceQueryResult.Owner
        _SourceVeltaNoObject = SourceQueryResult.SourceVeltaNoObject
        ' The new List copies the elements, so later changes to the live result's list don't reach
        ' the snapshot. The VeltaNoObject instances themselves are shared references.
        _ResultList = New List(Of VeltaNoObject)(SourceQueryResult.ResultList)
        _ResultString = SourceQueryResult.RawResultstring
        _IntermediaryObjects = New VeltaNoDictionary(SourceQueryResult.IntermediaryObjects)
        _SourceQuery = SourceQueryResult.SourceQuery
        _LastQueriedPropertyDefinition = SourceQueryResult.LastQueriedPropertyDefinition
        _LastQueriedWorkObject = SourceQueryResult.LastQueriedWorkObject
        ' Both display lists are read from the source once, here, with the flag False and then
        ' True, and are not refreshed afterwards.
        _DisplayedObjects.AddRange(SourceQueryResult.DisplayedObjects(False))
        _DisplayedObjectsForTreeView.AddRange(SourceQueryResult.DisplayedObjects(True))
        _Prefix = SourceQueryResult.Prefix
        _Suffix = SourceQueryResult.Suffix
    End Sub

    Public ReadOnly Property Owner As VeltaNoObject
        Get
            Return _Owner
        End Get
    End Property

    Public ReadOnly Property SourceVeltaNoObject As VeltaNoObject
        Get
            Return _SourceVeltaNoObject
        End Get
    End Property

    Public ReadOnly Property ResultList As List(Of VeltaNoObject)
        Get
            ' Returns the stored list itself, not a copy, so a caller's edits change the
            ' snapshot's contents.
            Return _ResultList
        End Get
    End Property

    Public ReadOnly Property ResultString As String
        Get
            Return _ResultString
        End Get
    End Property

    Public ReadOnly Property IntermediaryObjects As VeltaNoDictionary
        Get
            Return _IntermediaryObjects
        End Get
    End Property

    Public ReadOnly Property SourceQuery As String
        Get
            Return _SourceQuery
        End Get
    End Property

    Public ReadOnly Property LastQueriedPropertyDefinition As VeltaNoPropertyDefinition
        Get
            Return _LastQueriedPropertyDefinition
        End Get
    End Property

    Public ReadOnly Property LastQueriedWorkObject As VeltaNoWorkObject
        Get
            Return _LastQueriedWorkObject
        End Get
    End Property

    Public ReadOnly Property DisplayedObjects As List(Of VeltaNoObject)
        Get
            ' Returns the stored list itself; as with ResultList, a caller's edits change the
            ' snapshot.
            Return _DisplayedObjects
        End Get
    End Property

    Public ReadOnly Property DisplayedObjectsForTreeView As List(Of VeltaNoObject)
        Get
            Return _DisplayedObjectsForTreeView
        End Get
    End Property

    Public ReadOnly Property Prefix As String
        Get
            Return _Prefix
        End Get
    End Property

    Public ReadOnly Property Suffix As String
        Get
            Return _Suffix
        End Get
    End Property

    ''' <summary>
    ''' Starts from a blank result and copies this snapshot's values into it, so callers receive a
    ''' VeltaNoQueryResult rather than the snapshot.
    ''' </summary>
    Public Function GetClonedQueryResult() As VeltaNoQueryResult
        Dim RetVal As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult
        RetVal.CloneQueryValuesFromSnapShot(Me)
        Return RetVal
    End Function

End Class
