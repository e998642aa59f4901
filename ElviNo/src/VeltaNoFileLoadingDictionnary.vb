''' <summary>
''' Collects every loaded copy of each object by ID. Only the last copy for each ID ends up in the
''' resulting dictionary.
''' </summary>
Public Class VeltaNoFileLoadingDictionnary

    Public Sub New()

    End Sub


    Private _ListedObjectsInOrderOfInsertion As New List(Of String)
    Private ReadOnly Property ListedObjectsInOrderOfInsertion() As List(Of String)
        Get
            Return _ListedObjectsInOrderOfInsertion
        End Get
    End Property

    Private _ListOfRedundantObjectsByIDs As New Dictionary(Of String, List(Of VeltaNoBaseObject))
    Private ReadOnly Property ListOfRedundantObjectsByIDs() As Dictionary(Of String, List(Of VeltaNoBaseObject))
        Get
            Return _ListOfRedundantObjectsByIDs
        End Get
    End Property

    Public Sub Add(ByVal ObjectToAdd As VeltaNoBaseObject)
        If ObjectToAdd Is Nothing Then Exit Sub

        ' IDs are trimmed, so " A" and "A" share one list. Blank IDs are dropped.
        Dim ID As String = ObjectToAdd.ID.Trim
        If ID = "" Then Exit Sub

        Dim ListOfRedundantObjects As List(Of VeltaNoBaseObject)

        If ListOfRedundantObjectsByIDs.ContainsKey(ID) Then
            ListOfRedundantObjects = ListOfRedundantObjectsByIDs.Item(ID)
        Else
            'Adding a new list for this ID
            ListOfRedundantObjects = New List(Of VeltaNoBaseObject)
            ' IDs are kept in first-seen order in a separate list. The output follows when each ID
            ' first appeared, not where its last copy was read.
            ListedObjectsInOrderOfInsertion.Add(ID)
            ListOfRedundantObjectsByIDs.Add(ID, ListOfRedundantObjects)
        End If

        If ListOfRedundantObjects IsNot Nothing Then ListOfRedundantObjects.Add(ObjectToAdd)
    End Sub


    ''' <summary>
    ''' An ID is only listed together with the object that created its list. Each list therefore
    ''' holds at least one object, and .Count - 1 is never negative.
    ''' </summary>
    Public Function GetVeltaNoDictionnary() As VeltaNoDictionary
        Dim ResultingDictionnary As New VeltaNoDictionary

        For Each ID As String In ListedObjectsInOrderOfInsertion
            If ListOfRedundantObjectsByIDs.ContainsKey(ID) Then
                With ListOfRedundantObjectsByIDs.Item(ID)
                    'We load the dictionnary with the most recent version of the object, which is the last one in the list.
                    'We load a dictionnary so that any further call to ".GetFromID(ID)" don't create a new object but rather the most recent version of it.
                    ResultingDictionnary.Add(.Item(.Count - 1), "")
                End With
            End If
        Next

        Return ResultingDictionnary
    End Function

End Class
