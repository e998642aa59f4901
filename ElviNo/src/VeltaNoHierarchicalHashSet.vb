
''' <summary>
''' Tree keyed by VeltaNoObject, with one level per entry of a hierarchy path.
''' </summary>
Public Class VeltaNoHierarchicalHashSet

#Region "Contained objects"

    ''' <summary>
    ''' Each key is one level of a path, and its value holds the levels below it. A key whose child
    ''' set is empty marks a path that was added whole at that level, and it then covers every
    ''' longer path that begins there.
    ''' </summary>
    Private _SubObjects As New Dictionary(Of VeltaNoObject, VeltaNoHierarchicalHashSet)
#End Region

#Region "Contained overrides"

#End Region

#Region "Exposed properties"
    Private ReadOnly Property SubObjects() As Dictionary(Of VeltaNoObject, VeltaNoHierarchicalHashSet)
        Get
            Return _SubObjects
        End Get
    End Property
#End Region

    Public Sub New()

    End Sub

#Region "Exposed methods"
    Public Sub Clear()
        Me.SubObjects.Clear()
    End Sub

    ''' <summary>
    ''' Consumes the caller's dictionary: each level removes its first entry before recursing, so
    ''' the dictionary is shorter or empty afterwards. Example: after adding [A, B], adding [A]
    ''' recurses into A with an empty dictionary, which clears A's children and makes A whole.
    ''' </summary>
    Public Sub AddObject(ByVal ObjectHierarchy As VeltaNoDictionary)
        If ObjectHierarchy Is Nothing Then
            Exit Sub
        ElseIf ObjectHierarchy.Count = 0 Then
            Select Case True
                Case Me.SubObjects.Count = 0
                    'Do nothing...
                Case Me.SubObjects.Count > 0
                    Me.SubObjects.Clear()
            End Select
        Else
            Dim CurrentObject As VeltaNoObject = ObjectHierarchy.List.Item(0)
            ObjectHierarchy.Remove(CurrentObject)
            Dim CurrentHashset As VeltaNoHierarchicalHashSet = Nothing
            ' An entry already added whole (no sub-entries) stays whole: a longer path adds nothing.
            If Me.SubObjects.ContainsKey(CurrentObject) AndAlso Me.SubObjects.Item(CurrentObject).SubObjects.Count = 0 Then Exit Sub
            If Not Me.SubObjects.ContainsKey(CurrentObject) Then
                CurrentHashset = New VeltaNoHierarchicalHashSet
                Me.SubObjects.Add(CurrentObject, CurrentHashset)
            Else
                CurrentHashset = Me.SubObjects.Item(CurrentObject)
            End If
            CurrentHashset.AddObject(ObjectHierarchy)
        End If
    End Sub

#End Region

#Region "Exposed functions"

#End Region

#Region "Private methods"

#End Region

End Class
