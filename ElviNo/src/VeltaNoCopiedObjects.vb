''' <summary>
''' Records the source objects of a copy. For every sub-object returned by GetSubObjectsCollection,
''' it also stores a flag taken when Add ran, and the indexer and IsObjectCopied answer from those
''' flags.
''' </summary>
Public Class VeltaNoCopiedObjects

    Public Sub New()

    End Sub

    Private _CopiedSourceObjects As New List(Of VeltaNoObject)
    Private _CopiedObjectsValidStatusList As New Dictionary(Of VeltaNoBaseObject, Boolean)

    Public ReadOnly Property CopiedSourceObjects() As List(Of VeltaNoObject)
        Get
            Return _CopiedSourceObjects
        End Get
    End Property

    Private ReadOnly Property CopiedObjectsValidStatusList() As Dictionary(Of VeltaNoBaseObject, Boolean)
        Get
            Return _CopiedObjectsValidStatusList
        End Get
    End Property

    ''' <summary>
    ''' Objects never recorded read as not valid.
    ''' </summary>
    Default Public ReadOnly Property WasObjectValidWhenCopied(ByVal SourceObject As VeltaNoBaseObject) As Boolean
        Get
            If CopiedObjectsValidStatusList.ContainsKey(SourceObject) Then
                Return CopiedObjectsValidStatusList(SourceObject)
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property IsObjectCopied(ByVal SourceObject As VeltaNoBaseObject) As Boolean
        Get
            If CopiedObjectsValidStatusList.ContainsKey(SourceObject) Then Return True
            Return False
        End Get
    End Property

    Public Sub Add(ByVal SourceObject As VeltaNoObject)
        If SourceObject Is Nothing Then Exit Sub
        CopiedSourceObjects.Add(SourceObject)
        For Each CurrentObject As VeltaNoBaseObject In SourceObject.GetSubObjectsCollection(SourceObject, Nothing, False, False, False).List
            ' The flag is the value of the object's default property for (False, False) at the
            ' moment of adding; an object reached again by a later Add keeps its first flag.
            If Not CopiedObjectsValidStatusList.ContainsKey(CurrentObject) Then CopiedObjectsValidStatusList.Add(CurrentObject, CurrentObject(False, False))
        Next
    End Sub

    Public Sub Clear()
        _CopiedSourceObjects.Clear()
        _CopiedObjectsValidStatusList.Clear()
    End Sub

End Class
