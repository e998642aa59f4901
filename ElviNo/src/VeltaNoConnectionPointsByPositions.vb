''' <summary>
''' Groups connection points into buckets keyed by the string each point's Index returns for a given
''' root graphical object, so points sharing a key can be found together. Add creates a bucket on
''' first use and appends it to List. Remove deletes a bucket from both the map and List once it
''' empties, so List mirrors the non-empty buckets in creation order. The same root object must be
''' passed to Add, Remove and the lookups, since the key depends on it.
''' GetOpposingConnectionPointPosition uses the bucket at a source point's key to look for an
''' opposing point on a work block.
''' </summary>
Public Class VeltaNoConnectionPointsByPositions
    Public Sub New()

    End Sub

    Private _Positions As New Dictionary(Of String, VeltaNoDictionary)
    Private _InnerList As New List(Of VeltaNoDictionary)

    Private ReadOnly Property Positions() As Dictionary(Of String, VeltaNoDictionary)
        Get
            Return _Positions
        End Get
    End Property

    ''' <summary>
    ''' True only when the point's key has a bucket and that bucket holds an entry under the point's
    ''' ID.
    ''' </summary>
    Public ReadOnly Property Contains(ByVal ConnectionPoint As VeltaNoConnectionPoint, ByVal RootGraphicalObject As VeltaNoGraphicalObject) As Boolean
        Get
            If Positions.ContainsKey(ConnectionPoint.Index(RootGraphicalObject)) Then
                Dim PositionDictionary As VeltaNoDictionary = Positions(ConnectionPoint.Index(RootGraphicalObject))
                If PositionDictionary.ContainsKey(ConnectionPoint.ID) Then
                    Return True
                End If
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property ContainsKey(ByVal Key As String) As Boolean
        Get
            Return Positions.ContainsKey(Key)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal key As String) As VeltaNoDictionary
        Get
            Item = Nothing
            If Positions.ContainsKey(key) Then Item = Positions(key)
        End Get
    End Property

    Public ReadOnly Property List() As List(Of VeltaNoDictionary)
        Get
            Return _InnerList
        End Get
    End Property

    ''' <summary>
    ''' Two points whose Index gives the same key share one bucket and one List entry; a third point
    ''' with a new key creates a second bucket.
    ''' </summary>
    Public Sub Add(ByVal ConnectionPoint As VeltaNoConnectionPoint, ByVal RootGraphicalObject As VeltaNoGraphicalObject)
        Dim PositionDictionary As VeltaNoDictionary = Nothing

        If Positions.ContainsKey(ConnectionPoint.Index(RootGraphicalObject)) Then
            PositionDictionary = Positions(ConnectionPoint.Index(RootGraphicalObject))
        Else
            PositionDictionary = New VeltaNoDictionary
            Positions.Add(ConnectionPoint.Index(RootGraphicalObject), PositionDictionary)
            _InnerList.Add(PositionDictionary)
        End If
        PositionDictionary.Add(ConnectionPoint, "")
    End Sub

    ''' <summary>
    ''' Unknown keys or points are ignored; removing the last point of a bucket drops the bucket
    ''' from both the map and List.
    ''' </summary>
    Public Sub Remove(ByVal ConnectionPoint As VeltaNoConnectionPoint, ByVal RootGraphicalObject As VeltaNoGraphicalObject)
        If Positions.ContainsKey(ConnectionPoint.Index(RootGraphicalObject)) Then
            Dim PositionDictionary As VeltaNoDictionary = Positions(ConnectionPoint.Index(RootGraphicalObject))
            If PositionDictionary.ContainsKey(ConnectionPoint.ID) Then
                PositionDictionary.Remove(ConnectionPoint)
                If PositionDictionary.Count = 0 Then
                    Positions.Remove(ConnectionPoint.Index(RootGraphicalObject))
                    _InnerList.Remove(PositionDictionary)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the connection's own points are removed, using the same root object as when they were
    ''' added.
    ''' </summary>
    Public Sub RemoveFromConnection(ByVal Connection As VeltaNoConnection, ByVal RootGraphicalObject As VeltaNoGraphicalObject)
        Dim ConnectionPoint As VeltaNoConnectionPoint
        For Each BaseObject As VeltaNoBaseObject In Connection.ConnectionPoints.List
            ConnectionPoint = CType(BaseObject, VeltaNoConnectionPoint)
            Remove(ConnectionPoint, RootGraphicalObject)
        Next
    End Sub

    Public Sub AddFromConnection(ByVal Connection As VeltaNoConnection, ByVal RootGraphicalObject As VeltaNoGraphicalObject)
        Dim ConnectionPoint As VeltaNoConnectionPoint
        For Each BaseObject As VeltaNoBaseObject In Connection.ConnectionPoints.List
            ConnectionPoint = CType(BaseObject, VeltaNoConnectionPoint)
            Add(ConnectionPoint, RootGraphicalObject)
        Next
    End Sub

    ''' <summary>
    ''' Returns the position of the first opposing point, found through the work blocks of points
    ''' sharing the source's key, that the source's parent connection overlaps. When the key has no
    ''' bucket or no candidate qualifies, the source point's own position is returned.
    ''' </summary>
    Public Function GetOpposingConnectionPointPosition(ByVal SourceConnectionPoint As VeltaNoConnectionPoint, ByVal RootGraphicalObject As VeltaNoGraphicalObject) As System.Drawing.Point
        Dim PositionDictionary As VeltaNoDictionary = Item(SourceConnectionPoint.Index(RootGraphicalObject))
        If PositionDictionary Is Nothing Then
            Return CType(SourceConnectionPoint, VeltaNoConstructionPoint)(RootGraphicalObject, False, True, 0)
        Else
            For Each BaseObject As VeltaNoBaseObject In PositionDictionary.List
                Dim ConnectionPoint As VeltaNoConnectionPoint = CType(BaseObject, VeltaNoConnectionPoint)
                If ConnectionPoint.ParentWorkBlock IsNot Nothing Then
                    ' The opposing point is requested with the source connection's orientation on
                    ' the root object; points without a parent work block are skipped.
                    Dim OpposingConnectionPoint As VeltaNoConnectionPoint = ConnectionPoint.ParentWorkBlock.GetOpposedConnectionPoint(SourceConnectionPoint.ParentConnectionObject, ConnectionPoint, SourceConnectionPoint.ParentConnectionObject.Orientation(RootGraphicalObject, Nothing))
                    If OpposingConnectionPoint IsNot Nothing Then
                        If SourceConnectionPoint.ParentConnectionObject.Overlaps(CType(OpposingConnectionPoint, VeltaNoConstructionPoint)(RootGraphicalObject, False, True, 0), RootGraphicalObject) Then
                            Return CType(OpposingConnectionPoint, VeltaNoConstructionPoint)(RootGraphicalObject, False, True, 0)
                        End If
                    End If
                End If
            Next
            Return CType(SourceConnectionPoint, VeltaNoConstructionPoint)(RootGraphicalObject, False, True, 0)
        End If

    End Function

End Class
