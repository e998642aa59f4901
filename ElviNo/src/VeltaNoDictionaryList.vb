''' <summary>
''' Holds an ordered list of VeltaNoDictionary items that stays free of duplicate Signature values,
''' using a hash set of signatures kept in step with the list. Add and Remove both consult the set
''' first, and any exception inside them, such as from a Nothing argument, is caught and ignored.
''' </summary>
Public Class VeltaNoDictionaryList
    Public Sub New()

    End Sub

    Private _DictionaryList As New List(Of VeltaNoDictionary)
    Private _SignatureHashset As New HashSet(Of String)

    Private ReadOnly Property DictionaryList() As List(Of VeltaNoDictionary)
        Get
            Return _DictionaryList
        End Get
    End Property

    Private ReadOnly Property SignatureHashset() As HashSet(Of String)
        Get
            Return _SignatureHashset
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return DictionaryList.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As VeltaNoDictionary
        Get
            ' An index at or past Count returns Nothing instead of throwing; a negative index
            ' still reaches the list and throws.
            If Index < Count Then
                Return DictionaryList(Index)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Sub Add(ByVal DictionaryToAdd As VeltaNoDictionary)

        Try
            ' The first item with a given signature wins; later ones are silently skipped.
            If SignatureHashset.Contains(DictionaryToAdd.Signature) Then Exit Sub
            DictionaryList.Add(DictionaryToAdd)
            SignatureHashset.Add(DictionaryToAdd.Signature)
        Catch ex As Exception

        End Try

    End Sub

    Public Sub Remove(ByVal DictionaryToRemove As VeltaNoDictionary)
        Try
            If SignatureHashset.Contains(DictionaryToRemove.Signature) Then
                SignatureHashset.Remove(DictionaryToRemove.Signature)
                ' Walks backwards so removing an entry doesn't shift indices still to be visited;
                ' every entry with the same signature goes, not only this exact object.
                For Index As Integer = DictionaryList.Count - 1 To 0 Step -1
                    Dim CurrentDictionary As VeltaNoDictionary = DictionaryList(Index)
                    If CurrentDictionary.Signature = DictionaryToRemove.Signature Then DictionaryList.Remove(CurrentDictionary)
                Next
            End If
        Catch ex As Exception

        End Try


    End Sub

End Class
