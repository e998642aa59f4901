' Undo stack of snapshots in which each ObjectUndoID appears at most once when pushed through this
' class. A HashSet of IDs is kept in step with the stack by the shadowing Push, Pop and Clear. The
' default indexer tests whether an ID is present.
Option Strict On

Public Class VeltaNoStack
    Inherits Stack(Of VeltaNoSnapShot)

#Region "Contained objects"
    Private _InnerHashSet As New HashSet(Of String)
#End Region

#Region "contained overrides"
    Public Shadows Sub Clear()
        MyBase.Clear()
        Me._InnerHashSet.Clear()
    End Sub
#End Region

#Region "Exposed Properties"
    Default ReadOnly Property Contains(ByVal SnapShotKey As String) As Boolean
        Get
            If Me._InnerHashSet.Contains(SnapShotKey) Then
                Return True
            End If
            Return False
        End Get
    End Property
#End Region

#Region "Exposed methods"
    ''' <summary>
    ''' Shadows only hides the base member: a call made through a Stack(Of VeltaNoSnapShot) reference
    ''' skips the ID set.
    ''' </summary>
    Public Shadows Sub Push(ByVal SnapShot As VeltaNoSnapShot)
        ' A snapshot whose ID is already on the stack is dropped silently, and the earlier one
        ' keeps its place.
        If Not Me._InnerHashSet.Contains(SnapShot.ObjectUndoID) Then
            MyBase.Push(SnapShot)
            Me._InnerHashSet.Add(SnapShot.ObjectUndoID)
        End If
    End Sub

    Public Shadows Function Pop() As VeltaNoSnapShot
        ' On an empty stack the base Pop throws before the ID set is touched.
        Dim TempSnapShot = MyBase.Pop
        Me._InnerHashSet.Remove(TempSnapShot.ObjectUndoID)
        Return TempSnapShot
    End Function
#End Region
End Class
