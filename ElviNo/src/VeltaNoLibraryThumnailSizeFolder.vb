' Represents a named folder in the object tree whose content is its graphical children. The single
' "Name" setting holds the folder's label and is also shown as its displayed label. Graphical
' children are collected lazily into a dictionary cache, which the add/remove hooks keep in step
' and ResetCashedValues discards. The "GETCONTENT" query returns a freshly built list of the same
' children, and children-changed events are passed on to the parent.
Imports System.Drawing
Imports System.Windows.Forms


Partial Public Class VeltaNoLibraryThumnailSizeFolder
    Inherits VeltaNoObject

#Region "New objects in memory"
    ''' <summary>
    ''' Blank construction skips defining settings and notifying a parent, so Name is not usable
    ''' until settings exist.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' When FromDerivedClass is True the child-added event is not raised here, leaving it to the
    ''' calling constructor once its own setup is done.
    ''' </summary>
    Sub New(ByVal Parent As VeltaNoObject, Optional ByVal Name As String = "", Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, True, False, True, Nothing, False, "")
        ' Must precede the Name assignment, because the Name setter looks up the "Name" setting
        ' that this call creates.
        DefineSystemSettings()
        Me.Name = Name
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

#End Region
#Region "Define"
    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()

        ' The Name property reads and writes this setting by the literal "Name", so the two
        ' strings must match.
        AddSetting("Name", VeltaNoSetting.Types.Text, "", True, False, True, False)

    End Sub

#End Region
#Region "Properties"
    Public Property Name() As String
        Get
            Return GetSettingByName("Name")(True)
        End Get
        Set(ByVal value As String)
            GetSettingByName("Name")(True) = value
        End Set
    End Property


#End Region
#Region "Properties Evaluated"

    ''' <summary>
    ''' Nothing means the cache is not built; it is filled on first read and cleared again by
    ''' ResetCashedValues.
    ''' </summary>
    Private _CashedChildrenGraphicalObjects As VeltaNoDictionary
    Public ReadOnly Property ChildrenGraphicalObjects() As VeltaNoDictionary
        Get
            If _CashedChildrenGraphicalObjects Is Nothing Then
                _CashedChildrenGraphicalObjects = New VeltaNoDictionary
                ' Example: children folder F, graphical A and graphical B leave the cache holding
                ' A and B; F fails the TryCast and is skipped.
                For Each aChild As VeltaNoBaseObject In Children.List
                    Dim aGraphicalObject As VeltaNoGraphicalObject = TryCast(aChild, VeltaNoGraphicalObject)
                    If aGraphicalObject IsNot Nothing Then
                        _CashedChildrenGraphicalObjects.Add(aGraphicalObject, "")
                    End If
                Next
            End If
            Return _CashedChildrenGraphicalObjects
        End Get
    End Property
    Public ReadOnly Property ParentLibraryFolder() As VeltaNoLibraryFolder
        Get
            ' This returns Nothing when there is no parent or the parent is not a
            ' VeltaNoLibraryFolder.
            Return TryCast(Parent(False), VeltaNoLibraryFolder)
        End Get
    End Property
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return Name
        End Get
    End Property
    Public Overrides ReadOnly Property IconName As String
        Get
            Return "Folder"
        End Get
    End Property
#End Region
#Region "Queries"

    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ResultList As New List(Of VeltaNoObject)
        ' Matching is on the exact string, so only "GETCONTENT" is handled here; every other query
        ' goes to the base class, whose result replaces QueryResult.
        Select Case BaseQuery
            Case "GETCONTENT"
                QueryResult.ResultList = GetContent()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' This builds a new list on every call and does not use the cached dictionary. The CType
    ''' throws if a child is not a VeltaNoObject.
    ''' </summary>
    Private Function GetContent() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        For Each aChild As VeltaNoBaseObject In Children.List
            Dim aChildObject As VeltaNoObject = CType(aChild, VeltaNoObject)
            Dim aGraphicalObject As VeltaNoGraphicalObject = TryCast(aChildObject, VeltaNoGraphicalObject)
            If aGraphicalObject IsNot Nothing Then
                ResultList.Add(aChildObject)
            End If
        Next
        Return ResultList
    End Function

#End Region
#Region "Evaluate"

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' If the base declines the reset, the method stops and the graphical cache is kept.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        ' Dropping the cache makes the next ChildrenGraphicalObjects read rebuild it from
        ' Children.
        _CashedChildrenGraphicalObjects = Nothing
        Return True
    End Function
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        ' If the cache was never built there is nothing to update, since the first read will
        ' include the new child.
        If _CashedChildrenGraphicalObjects IsNot Nothing Then
            Dim AddedGraphicalObject As VeltaNoGraphicalObject = TryCast(AddedObject, VeltaNoGraphicalObject)
            ' The ContainsKey test keeps a child from being entered twice when it is reported more
            ' than once.
            If AddedGraphicalObject IsNot Nothing AndAlso Not _CashedChildrenGraphicalObjects.ContainsKey(AddedGraphicalObject.ID) Then
                _CashedChildrenGraphicalObjects.Add(AddedGraphicalObject, "")
            End If
        End If
    End Sub
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        If _CashedChildrenGraphicalObjects IsNot Nothing Then
            Dim RemovedGraphicalObject As VeltaNoGraphicalObject = TryCast(RemovedObject, VeltaNoGraphicalObject)
            If RemovedGraphicalObject IsNot Nothing AndAlso _CashedChildrenGraphicalObjects.ContainsKey(RemovedGraphicalObject.ID) Then
                ' The cast to VeltaNoBaseObject picks the Remove overload that takes an object
                ' rather than an ID.
                _CashedChildrenGraphicalObjects.Remove(CType(RemovedGraphicalObject, VeltaNoBaseObject))
            End If
        End If
    End Sub

    Public Overrides Sub Upgrade()
        MyBase.Upgrade()

        ' The read-only flag is cleared only when the root object reports that this upgrade step
        ' applies.
        If RootObject.ShouldUpgrade("1.0.78") Then
            _ReadOnly = False
        End If
    End Sub

#End Region
#Region "Events"

    Public Overrides Sub RaiseEvent_ObjectChildrenChanged()
        MyBase.RaiseEvent_ObjectChildrenChanged()
        ' Forwarding lets the parent react too; a parent whose override also forwards passes the
        ' event on to its own parent.
        If Me.Parent(False) IsNot Nothing Then Me.Parent(False).RaiseEvent_ObjectChildrenChanged()
    End Sub

#End Region

End Class
