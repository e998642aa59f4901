''' <summary>
''' Keeps an ordered collection of VeltaNoBaseObject items that can also be looked up by a
''' case-insensitive string key, usually the item's ID. Two containers run side by side: a
''' dictionary for keyed access and a list for order, and the add, insert, remove and replace
''' methods update both. Only the list may also hold Nothing placeholders, which Position sets to
''' fill fixed indices and ClearPlaceHolders later drops. A pipe-joined ID signature is built lazily
''' and cached, and methods that change content or order reset it to Nothing so the next read
''' rebuilds it.
''' </summary>
Public Class VeltaNoDictionary
    ''' <summary>
    ''' Keys compare ordinally ignoring case, so "Abc" and "abc" are one key and a second add under
    ''' either is ignored.
    ''' </summary>
    Private _InnerDictionary As New Dictionary(Of String, VeltaNoBaseObject)(System.StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds order and any placeholders; Count and index access read from here, so placeholders are
    ''' counted.
    ''' </summary>
    Private _InnerList As New List(Of VeltaNoBaseObject)
    ''' <summary>
    ''' Nothing means not yet computed; an empty string is a valid computed value for an empty
    ''' collection.
    ''' </summary>
    Private _Signature As String

#Region " CONSTRUCTOR & DESTRUCTOR "

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Copies both containers into new ones that refer to the same objects, so later adds or
    ''' removes on either side do not affect the other; the signature cache starts empty and is
    ''' rebuilt on first read.
    ''' </summary>
    Public Sub New(SourceDictionary As VeltaNoDictionary)
        If SourceDictionary Is Nothing Then Exit Sub
        _InnerDictionary = New Dictionary(Of String, VeltaNoBaseObject)(SourceDictionary._InnerDictionary, System.StringComparer.OrdinalIgnoreCase)
        _InnerList = New List(Of VeltaNoBaseObject)(SourceDictionary._InnerList)
    End Sub

    ''' <summary>
    ''' Goes through Add, so entries whose key is already present and Nothing entries are skipped
    ''' rather than copied.
    ''' </summary>
    Public Sub New(SourceList As List(Of VeltaNoObject))
        If SourceList Is Nothing Then Exit Sub
        For Each CurrentBaseObject As VeltaNoObject In SourceList
            Me.Add(CurrentBaseObject)
        Next
    End Sub

    Public Sub New(SourceList As List(Of VeltaNoBaseObject))
        If SourceList Is Nothing Then Exit Sub
        For Each CurrentBaseObject As VeltaNoBaseObject In SourceList
            Me.Add(CurrentBaseObject)
        Next
    End Sub

#End Region

#Region " ITEMS "

    ''' <summary>
    ''' A key lookup happens only when Index is left at -1; any other Index ignores Key and reads
    ''' the list, returning Nothing when out of range. Example: Item("a") finds by key, while
    ''' Item("a", 2) returns the third list entry whatever its key.
    ''' </summary>
    Default Public ReadOnly Property Item(Key As String, Optional Index As Integer = -1) As VeltaNoBaseObject
        Get
            If Index = -1 Then
                If _InnerDictionary.ContainsKey(Key) Then
                    Return _InnerDictionary(Key)
                End If
            End If
            If Index <= _InnerList.Count - 1 And Index > -1 Then
                Return _InnerList(Index)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property List As List(Of VeltaNoBaseObject)
        Get
            Return _InnerList
        End Get
    End Property

#End Region

#Region " PROPERTIES "

    Public ReadOnly Property Count As Integer
        Get
            Return _InnerList.Count
        End Get
    End Property

    ''' <summary>
    ''' Example: IDs 7, a Nothing placeholder, then 9 give "7|9", since placeholders are skipped and
    ''' separators go only between IDs.
    ''' </summary>
    Public ReadOnly Property Signature As String
        Get
            If _Signature Is Nothing Then
                _Signature = ""
                For Each CurrentBaseObject As VeltaNoBaseObject In _InnerList
                    If CurrentBaseObject Is Nothing Then Continue For
                    If _Signature <> "" Then _Signature &= "|"
                    _Signature &= CurrentBaseObject.ID
                Next
            End If
            Return _Signature
        End Get
    End Property

    Public ReadOnly Property SortedListByDisplayedLabel(Optional UseExtended As Boolean = False) As List(Of VeltaNoBaseObject)
        Get
            Dim l As New List(Of VeltaNoBaseObject)
            Try
                Dim InnerSortedDict As New VeltaNoSortedDictionary

                ' Only VeltaNoObject entries take part; other base objects are left out of the
                ' result.
                For Each CurrentBaseObject As VeltaNoBaseObject In _InnerList
                    Dim CurrentObject As VeltaNoObject = TryCast(CurrentBaseObject, VeltaNoObject)
                    If CurrentObject IsNot Nothing Then
                        Dim Label As String = CurrentObject.DisplayedLabel(UseExtended)
                        InnerSortedDict.Add(Label, CurrentObject)
                    End If
                Next

                l = InnerSortedDict.List

            Catch MyException As Exception
                ' If building the sorted list fails, the inner list itself is returned unsorted,
                ' so changes to the result reach this collection.
                l = Me._InnerList
            End Try
            Return l
        End Get
    End Property

#End Region

#Region " FUNCTIONS & PROCEDURES "

    ''' <summary>
    ''' An empty key falls back to the object's ID; when the key is already present the call does
    ''' nothing, so the first object stored under a key is kept.
    ''' </summary>
    Public Sub Add(ObjectToAdd As VeltaNoBaseObject, Optional Key As String = "")
        If ObjectToAdd Is Nothing Then Exit Sub
        If Key = "" Then
            Key = ObjectToAdd.ID 'always add the id as key
        Else
            If ObjectToAdd.ID <> "" Then
                If Key = ObjectToAdd.ID Then
                    Key = ObjectToAdd.ID
                End If
            End If
        End If

        If _InnerDictionary.ContainsKey(Key) Then
            Exit Sub
        End If
        _Signature = Nothing
        _InnerDictionary.Add(Key, ObjectToAdd)
        _InnerList.Add(ObjectToAdd)
    End Sub

    ''' <summary>
    ''' Puts the object at Index when 0 &lt;= Index &lt; Count and appends otherwise, so Index equal
    ''' to Count or -1 both append; a key already present leaves the collection unchanged.
    ''' </summary>
    Public Sub Insert(Index As Integer, ObjectToInsert As VeltaNoBaseObject, Optional Key As String = "")
        If Key = "" Then Key = ObjectToInsert.ID 'always add the id as key
        If _InnerDictionary.ContainsKey(Key) Then Exit Sub
        _Signature = Nothing
        _InnerDictionary.Add(Key, ObjectToInsert)
        If Index < _InnerList.Count And Index > -1 Then
            _InnerList.Insert(Index, ObjectToInsert)
        Else
            _InnerList.Add(ObjectToInsert)
        End If
    End Sub

    ''' <summary>
    ''' Finds the object's key by reference through KeyOf; an object that is not in the dictionary
    ''' leaves the collection untouched.
    ''' </summary>
    Public Sub Remove(ObjectToRemove As VeltaNoBaseObject)
        If ObjectToRemove Is Nothing Then Exit Sub
        Dim KeyToRemove As String = KeyOf(ObjectToRemove)
        If KeyToRemove Is Nothing Then Exit Sub
        _Signature = Nothing
        _InnerDictionary.Remove(KeyToRemove)
        If _InnerList.Contains(ObjectToRemove) Then
            _InnerList.Remove(ObjectToRemove)
        End If
    End Sub

    ''' <summary>
    ''' An index past the end or pointing at a placeholder slot does nothing.
    ''' </summary>
    Public Sub Remove(Index As Integer)
        Dim ObjectToRemove As VeltaNoBaseObject = Nothing
        If Index < _InnerList.Count Then
            ObjectToRemove = _InnerList(Index)
        End If
        If ObjectToRemove IsNot Nothing Then
            Remove(ObjectToRemove)
        End If
    End Sub

    Public Sub Remove(Key As String)
        Dim ObjectToRemove As VeltaNoBaseObject = Nothing
        If _InnerDictionary.ContainsKey(Key) Then
            ObjectToRemove = _InnerDictionary(Key)
        Else
            Exit Sub
        End If
        _Signature = Nothing
        _InnerDictionary.Remove(Key)
        _InnerList.Remove(ObjectToRemove)
    End Sub

    ''' <summary>
    ''' An empty collection is a no-op; a trailing placeholder makes the call do nothing, since
    ''' Remove(Index) skips Nothing.
    ''' </summary>
    Public Sub RemoveLast()
        Try
            If Me.Count = 0 Then Exit Sub
            Me.Remove(Me.Count - 1)
        Catch MyException As Exception

        End Try
    End Sub

    'change index not remove and add
    Public Sub Move(InitialIndex As Integer, FinalIndex As Integer)
        If InitialIndex > _InnerList.Count - 1 Or InitialIndex < 0 Then Exit Sub
        Dim ObjectToMove As VeltaNoBaseObject = _InnerList(InitialIndex)
        If ObjectToMove Is Nothing Then Exit Sub

        If InitialIndex = FinalIndex Then Exit Sub

        ' The object lands just before the one that held FinalIndex before the move. Example:
        ' [A,B,C,D] with Move(0,2) takes C as reference; removing A gives [B,C,D], C is at 1, so
        ' the result is [B,A,C,D]; Move(3,1) gives [A,D,B,C]. A FinalIndex outside the list
        ' appends instead. Only order changes; the dictionary is untouched.
        Dim _ReferenceObject As VeltaNoBaseObject = If(FinalIndex >= 0 AndAlso FinalIndex < _InnerList.Count, _InnerList(FinalIndex), Nothing)
        If _ReferenceObject IsNot Nothing Then
            'remove and insert
            _InnerList.Remove(ObjectToMove)
            ' The reference index is read again after removal because removing an earlier item
            ' shifts it one place left.
            Dim ReferenceIndex As Integer = _InnerList.IndexOf(_ReferenceObject)
            _InnerList.Insert(ReferenceIndex, ObjectToMove)


        Else
            _InnerList.Remove(ObjectToMove)
            _InnerList.Add(ObjectToMove)

        End If
        _Signature = Nothing


    End Sub

    Public Function ContainsKey(KeyValue As String) As Boolean
        Return _InnerDictionary.ContainsKey(KeyValue)
    End Function

    Public Function GetCloneDictionary() As System.Collections.Generic.Dictionary(Of String, VeltaNoBaseObject)
        Dim ClonedDict As New System.Collections.Generic.Dictionary(Of String, VeltaNoBaseObject)(_InnerDictionary)
        Return ClonedDict
    End Function

    ''' <summary>
    ''' Compares values by reference; when the object is absent, FirstOrDefault yields a default
    ''' pair whose Key is Nothing.
    ''' </summary>
    Public Function KeyOf(Item As VeltaNoBaseObject) As String
        Return (From ActualItem In _InnerDictionary Where ActualItem.Value Is Item).FirstOrDefault.Key
    End Function

    ''' <summary>
    ''' Keeps the old entry's list position: its index is read before removal, then Insert puts the
    ''' new object there under the same key. Example: key "b" at index 1 in [a,b,c] is removed
    ''' leaving [a,c], and Insert at 1 gives [a,new,c]. If the key was absent, the object is added
    ''' at the end.
    ''' </summary>
    Public Sub Replace(InputObject As VeltaNoBaseObject, Optional Key As String = "")
        If Key = "" Then Key = InputObject.ID
        Dim LinearIndex As Integer = -1
        If _InnerDictionary.ContainsKey(Key) Then
            LinearIndex = _InnerList.IndexOf(_InnerDictionary(Key))
            Me.Remove(_InnerDictionary(Key))
        End If
        If LinearIndex >= 0 Then
            Me.Insert(LinearIndex, InputObject, Key)
        Else
            Me.Add(InputObject, Key)
        End If
        _Signature = Nothing
    End Sub

    ''' <summary>
    ''' Works like the key overload but takes ObjectToReplace's ID as the key for both the lookup
    ''' and the new entry.
    ''' </summary>
    Public Sub Replace(InputObject As VeltaNoBaseObject, ObjectToReplace As VeltaNoBaseObject)
        Dim Key As String = ObjectToReplace.ID
        Dim LinearIndex As Integer = -1
        If _InnerDictionary.ContainsKey(Key) Then
            LinearIndex = _InnerList.IndexOf(_InnerDictionary(Key))
            Me.Remove(_InnerDictionary(Key))
        End If
        If LinearIndex >= 0 Then
            Me.Insert(LinearIndex, InputObject, Key)
        Else
            Me.Add(InputObject, Key)
        End If
        _Signature = Nothing
    End Sub
    Public Sub Clear()
        _InnerDictionary.Clear()
        _InnerList.Clear()
        _Signature = Nothing
    End Sub
#End Region


#Region " HELPER FOR FIXED INDICES "
    ''' <summary>
    ''' Index -1 or Count appends; a larger Index first pads with Nothing so the append lands at
    ''' Index. Example: Count 2 and Index 5 add placeholders at 2, 3 and 4, and the object goes to
    ''' 5. A placeholder slot is filled in place; an occupied slot falls to the last case and
    ''' appends. The two slot cases use Dictionary.Add, which throws if the ID is already a key.
    ''' </summary>
    Public Sub Position(BaseObject As VeltaNoBaseObject, Index As Integer)
        _Signature = Nothing
        Select Case True
            Case Index = -1
                Me.Add(BaseObject)
            Case Index = Me.Count
                Me.Add(BaseObject)
            Case Index > Me.Count
                AddPlaceHolders(Index)
                Me.Add(BaseObject)
            Case _InnerList(Index) Is Nothing
                _InnerDictionary.Add(BaseObject.ID, BaseObject)
                _InnerList(Index) = BaseObject
            Case Else
                _InnerDictionary.Add(BaseObject.ID, BaseObject)
                _InnerList.Add(BaseObject)
        End Select

    End Sub

    ''' <summary>
    ''' Grows the list until its Count reaches NumberOfPlaceHolders; slots already present are left
    ''' as they are.
    ''' </summary>
    Private Sub AddPlaceHolders(NumberOfPlaceHolders As Integer)
        For UpTo As Integer = 1 To NumberOfPlaceHolders
            If UpTo > _InnerList.Count Then
                _InnerList.Add(Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Leaves the signature cache alone, since Signature already skips placeholders.
    ''' </summary>
    Public Sub ClearPlaceHolders()
        _InnerList.RemoveAll(AddressOf IsNull)
    End Sub

    Private Function IsNull(BaseObject As VeltaNoBaseObject) As Boolean
        If BaseObject Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region " GENERICS "
    ''' <summary>
    ''' Follows list order, placeholders included.
    ''' </summary>
    Public Function GetObjectIDsList() As List(Of String)
        Dim l As New List(Of String)
        For Each CurrentObject In _InnerList
            l.Add(CurrentObject.ID)
        Next
        Return l
    End Function

    ''' <summary>
    ''' Scans in list order and matches on the ID property rather than the key, so an object stored
    ''' under a custom key is still found by its ID.
    ''' </summary>
    Public Function GetObjectByID(ID As String) As VeltaNoBaseObject
        For Each CurrentObject In _InnerList
            If CurrentObject.ID = ID Then Return CurrentObject
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Compares the stored objects as sets, so order, keys and repeats do not matter; any exception
    ''' counts as not equal.
    ''' </summary>
    Public Function HasSameElementsListed(ReferenceDictionary As VeltaNoDictionary) As Boolean
        If ReferenceDictionary Is Nothing Then Return False
        Try
            Dim ThisSet As New HashSet(Of VeltaNoBaseObject)(_InnerDictionary.Values)
            Dim CompareSet As New HashSet(Of VeltaNoBaseObject)(ReferenceDictionary._InnerDictionary.Values)
            Return ThisSet.SetEquals(CompareSet)
        Catch MyException As Exception
            Return False
        End Try

    End Function
#End Region

End Class
