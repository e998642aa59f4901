''' <summary>
''' Maps source objects to their counterparts, keyed both by the source's ID, compared
''' case-insensitively, and by the source object itself. Add writes both maps together and Remove
''' clears both, so entries added through this class appear in both maps and Count can be read from
''' the by-object map.
''' </summary>
Public Class VeltaNoCloningDictionary


    Private _InnerDictionaryByID As New Dictionary(Of String, VeltaNoBaseObject)(StringComparer.OrdinalIgnoreCase)
    Private _InnerDictionaryByObject As New Dictionary(Of VeltaNoBaseObject, VeltaNoBaseObject)


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies both maps into new dictionaries, so later adds and removes on either instance do not
    ''' affect the other; the mapped objects themselves are shared.
    ''' </summary>
    Public Sub New(ByVal MappedObjects As VeltaNoCloningDictionary)
        _InnerDictionaryByID = New Dictionary(Of String, VeltaNoBaseObject)(MappedObjects._InnerDictionaryByID)
        _InnerDictionaryByObject = New Dictionary(Of VeltaNoBaseObject, VeltaNoBaseObject)(MappedObjects._InnerDictionaryByObject)
    End Sub

    ''' <summary>
    ''' Unknown IDs give Nothing instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property ItemByID(ByVal Key As String) As VeltaNoBaseObject
        Get
            If _InnerDictionaryByID.ContainsKey(Key) Then
                Return _InnerDictionaryByID(Key)
            Else
                Return Nothing
            End If
        End Get
    End Property


    Public ReadOnly Property ItemByObject(ByVal Key As VeltaNoBaseObject) As VeltaNoBaseObject
        Get
            If Key Is Nothing Then
                Return Nothing
            ElseIf _InnerDictionaryByObject.ContainsKey(Key) Then
                Return _InnerDictionaryByObject(Key)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return _InnerDictionaryByObject.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the live inner map, so changes made through it bypass the by-ID map and can make the
    ''' two disagree.
    ''' </summary>
    Public ReadOnly Property DictionaryByObject() As Dictionary(Of VeltaNoBaseObject, VeltaNoBaseObject)
        Get
            Return _InnerDictionaryByObject
        End Get
    End Property

    Public ReadOnly Property DictionaryByID() As Dictionary(Of String, VeltaNoBaseObject)
        Get
            Return _InnerDictionaryByID
        End Get
    End Property

    ''' <summary>
    ''' An ID already present makes the call a no-op, even if ObjectToAdd differs, so the first
    ''' mapping recorded for an ID wins.
    ''' </summary>
    Public Sub Add(ByVal ObjectKey As VeltaNoBaseObject, ByVal ObjectToAdd As VeltaNoBaseObject)
        If _InnerDictionaryByID.ContainsKey(ObjectKey.ID) Then Exit Sub
        _InnerDictionaryByID.Add(ObjectKey.ID, ObjectToAdd)
        _InnerDictionaryByObject.Add(ObjectKey, ObjectToAdd)
    End Sub

    Public Function ContainsKeyAsID(ByVal KeyValue As String) As Boolean
        Return _InnerDictionaryByID.ContainsKey(KeyValue)
    End Function

    Public Function ContainsKeyAsObject(ByVal KeyValue As VeltaNoBaseObject) As Boolean
        If KeyValue Is Nothing Then
            Return False
        Else
            Return _InnerDictionaryByObject.ContainsKey(KeyValue)
        End If
    End Function

    Public Sub Clear()
        _InnerDictionaryByID.Clear()
        _InnerDictionaryByObject.Clear()
    End Sub

    Public Sub Remove(ByVal BaseObject As VeltaNoBaseObject)
        ' Each map is checked separately, so an object present in only one of them is still
        ' removed from that one.
        If ContainsKeyAsID(BaseObject.ID) Then _InnerDictionaryByID.Remove(BaseObject.ID)
        If ContainsKeyAsObject(BaseObject) Then _InnerDictionaryByObject.Remove(BaseObject)
    End Sub

End Class
