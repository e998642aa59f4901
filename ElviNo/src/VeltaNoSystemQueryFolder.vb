' Groups the explorer queries of one class name under an environment and keeps a lazily built
' index of its query children by name. Queries scans the children once and caches the result, and
' adding any child, removing a query child or resetting cached values drops the cache so the next
' read rebuilds it. GetOrCreateQuery, GetQueryByName and SetDefaultQuery all look names up through
' that index.
Imports System.Collections.Generic

Public Class VeltaNoSystemQueryFolder
    Inherits VeltaNoObject

    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ParentEnvironment As VeltaNoEnvironment, ClassName As String)
        MyBase.New(ParentEnvironment, True, True, True)
        ' The ClassName setting written here is the one DefineSystemSettings adds.
        GetSettingByName("ClassName").ValueAsString() = ClassName
    End Sub

    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()
        AddSetting("ClassName", VeltaNoSetting.Types.Text)
    End Sub

    Public ReadOnly Property ClassName() As String
        Get
            Return GetSettingByName("ClassName").ValueAsString()
        End Get
    End Property

    Private _Queries As VeltaNoDictionary
    Public ReadOnly Property Queries As VeltaNoDictionary
        Get
            ' Only direct children are indexed; children that are not VeltaNoExplorerQuery objects
            ' are skipped, and each query is keyed by its Name.
            If _Queries Is Nothing Then
                _Queries = New VeltaNoDictionary
                For Each DirectChildren As VeltaNoObject In Me.Children.List
                    Dim DirectChildrenAsQuery As VeltaNoExplorerQuery = TryCast(DirectChildren, VeltaNoExplorerQuery)
                    If DirectChildrenAsQuery Is Nothing = False Then
                        _Queries.Add(DirectChildrenAsQuery, DirectChildrenAsQuery.Name)
                    End If
                Next
            End If
            Return _Queries
        End Get
    End Property

    ''' <summary>
    ''' Set only by SetDefaultQuery and not cleared by ResetCashedValues, so it keeps the chosen
    ''' query object after the index is rebuilt.
    ''' </summary>
    Private _DefaultQuery As VeltaNoExplorerQuery
    Public Overrides ReadOnly Property DefaultQuery As VeltaNoExplorerQuery
        Get
            Return _DefaultQuery
        End Get
    End Property

    ''' <summary>
    ''' An existing query with this name is updated in place with every given value except Name and
    ''' FromDerivedClass, which only count when a new query is created; omitted optional arguments
    ''' therefore overwrite earlier values with their defaults, so RibbonTab becomes "Show" unless
    ''' passed.
    ''' </summary>
    Public Function GetOrCreateQuery(ByVal Name As String, ByVal Query As String, Optional ByVal Description As String = "", Optional ByVal Icon As String = "", Optional ShowAsGrid As Boolean = False, Optional ByVal RibbonTab As String = "Show", Optional ByVal RibbonTabSection As String = "General", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional RowMovingFunction As String = "") As VeltaNoExplorerQuery
        Dim ReturnedObject As VeltaNoExplorerQuery = Nothing
        If Queries.ContainsKey(Name) = True Then ReturnedObject = CType(Queries.Item(Name, -1), VeltaNoExplorerQuery)
        If ReturnedObject Is Nothing Then
            ReturnedObject = New VeltaNoExplorerQuery(Me, Name, Query, Description, Icon, ShowAsGrid, RibbonTab, RibbonTabSection, IsSystem, [ReadOnly], FromDerivedClass, RowMovingFunction)
        Else
            ReturnedObject.Query = Query
            ReturnedObject.Description = Description
            ReturnedObject.GetSettingByName("Icon").ValueAsString = Icon
            ReturnedObject.ShowAsGrid = ShowAsGrid
            ReturnedObject.RibbonTab = RibbonTab
            ReturnedObject.RibbonTabSection = RibbonTabSection
            ReturnedObject.IsSystem = IsSystem
            ReturnedObject.ReadOnly = [ReadOnly]
            ReturnedObject.RowMovingFunction = RowMovingFunction
        End If

        Return ReturnedObject
    End Function

    Public Function GetQueryByName(QueryName As String) As VeltaNoExplorerQuery
        If Queries.ContainsKey(QueryName) Then
            Return CType(Queries.Item(QueryName, -1), VeltaNoExplorerQuery)
        End If
        Return Nothing
    End Function

    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        _Queries = Nothing
        Return True
    End Function

    ''' <summary>
    ''' An unknown name leaves the current default unchanged.
    ''' </summary>
    Public Sub SetDefaultQuery(ByVal QueryName As String)
        If Queries.ContainsKey(QueryName) Then
            _DefaultQuery = CType(Queries.Item(QueryName, -1), VeltaNoExplorerQuery)
        Else
            Exit Sub
        End If
    End Sub

    Public Overrides Sub AddObjectToChildrenCashes(AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        ' Any added child clears the index, whether or not it is a query.
        If _Queries Is Nothing = False Then _Queries = Nothing
    End Sub

    Public Overrides Sub RemoveObjectFromChildrenCashes(RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        If _Queries Is Nothing = False Then
            If TypeOf RemovedObject Is VeltaNoExplorerQuery Then
                ' Passing False clears the index without resetting the children's caches.
                ResetCashedValues(False)
            End If
        End If
    End Sub

End Class
