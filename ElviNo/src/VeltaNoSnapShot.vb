''' <summary>
''' A serializable list of undo items, tagged with an undo ID fixed at construction, a file path for
''' where the item is stored, and an initial-creation flag. ReadItem consumes the list from the
''' front: each read removes and returns the first element, so items come back in insertion order
''' and an empty list yields Nothing. Because the getter mutates the list, every evaluation of it,
''' including one made while debugging, uses up an item.
''' </summary>
<Serializable()> Public Class VeltaNoSnapShot
    Inherits System.Collections.Generic.List(Of Object)

    Private _InitialObjectCreation As Boolean = False   'Means this undo is done just to delete object created with the undo process
    Private _FilePath As String = ""    'File path used to store this undo item
    Private _ObjectUndoID As String

    Public Sub New(ByVal ObjectUndoID As String)
        _ObjectUndoID = ObjectUndoID
    End Sub

    Public Property InitialObjectCreation As Boolean
        Get
            Return _InitialObjectCreation
        End Get
        Set(value As Boolean)
            _InitialObjectCreation = value
        End Set
    End Property

    Public Property FilePath As String
        Get
            Return _FilePath
        End Get
        Set(value As String)
            _FilePath = value
        End Set
    End Property

    Public ReadOnly Property ObjectUndoID As String
        Get
            Return _ObjectUndoID
        End Get
    End Property

    Public ReadOnly Property ReadItem As Object
        Get
            Dim Item As Object = Nothing

            If Me.Count > 0 Then
                Item = Me.Item(0)
                Me.Remove(Item)
            End If

            Return Item
        End Get
    End Property
End Class
