''' <summary>
''' Groups base objects under string keys and returns them in the key order produced by
''' VeltaNoStringSorter, keeping objects that share a key in insertion order. Every entry must go
''' through Add so the dictionary and the sorter stay in step.
''' </summary>
Public Class VeltaNoSortedDictionary

    Private _IndexedObjects As New Dictionary(Of String, List(Of ElviNo.VeltaNoBaseObject))

    Private _StringSorter As New ElviNo.VeltaNoStringSorter

    Private ReadOnly Property IndexedObjects As Dictionary(Of String, List(Of ElviNo.VeltaNoBaseObject))
        Get
            Return _IndexedObjects
        End Get
    End Property

    Private ReadOnly Property StringSorter As ElviNo.VeltaNoStringSorter
        Get
            Return _StringSorter
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt on every read, so Count also walks the whole sort. A key added twice is listed once
    ''' by the sorter, so its objects are not duplicated.
    ''' </summary>
    ReadOnly Property List As List(Of ElviNo.VeltaNoBaseObject)
        Get

            Dim ReturnList As New List(Of ElviNo.VeltaNoBaseObject)
            For Each CurrentKey As String In StringSorter.GetSortedList
                If IndexedObjects.ContainsKey(CurrentKey) Then
                    For Each CurrentObject As ElviNo.VeltaNoBaseObject In IndexedObjects(CurrentKey)
                        ReturnList.Add(CurrentObject)
                    Next
                End If
            Next
            Return ReturnList
        End Get
    End Property

    ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Sub Add(ByVal Key As String,
            ByVal BaseObject As ElviNo.VeltaNoBaseObject)

        Try
            If IndexedObjects.ContainsKey(Key) = False Then
                IndexedObjects.Add(Key, New List(Of ElviNo.VeltaNoBaseObject))
            End If
            IndexedObjects(Key).Add(BaseObject)
            StringSorter.Add(Key)
        Catch ex As Exception
            Throw
        End Try

    End Sub


End Class
