' Holds a class root's explorer queries as child objects and seeds a fixed set of native queries
' when it is created. AddExplorerQuery and GetExplorerQueryByName find queries by scanning the
' children, so adding a name that already exists returns the existing query. ExplorerQueries
' merges these native queries into a dictionary that a caller may already have filled, and it
' never replaces names already present.
Imports System.Runtime.InteropServices
Imports WW.Cad.Model.Entities

Public Class VeltaNoRootClassQueries
    Inherits VeltaNoObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        ' The base is built with the fixed arguments shown, and the queries are added before the
        ' parent is told about the new child.
        MyBase.New(Parent, IsSystem, [ReadOnly], True, Nothing, False, "")

        AddNativeClassQueries()

        ' A derived constructor passes True so that this event is not raised from here.
        If (FromDerivedClass = False) Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' Each call goes through AddExplorerQuery, so running this on an object that already has these
    ''' names creates no duplicates. The last three calls ask for grid display.
    ''' </summary>
    Private Sub AddNativeClassQueries()
        AddExplorerQuery("Classes", "GetClasses", "Shows class sub-classes.", "Classes.png")
        AddSetting("Default Query", VeltaNoSetting.Types.Text, "Classes", False, False, True, False) 'This is the query to be invoked when an new part is created.
        AddExplorerQuery("SubClassList", "GetClasses(Recurse:True)", "Shows class sub-class list.", "ClassListLarge")
        AddExplorerQuery("Properety Definitions", "GetPropertyDefinitions", "Shows all class property definitions.", "Classes.png")
        AddExplorerQuery("Specific Property Definitions", "GetSpecificPropertyDefinitions", "Shows property definitions that are sepcific to the class.", "Classes.png")
        AddExplorerQuery("Inherited Property Definitions", "GetInheritedPropertyDefinitions", "Shows property definitions that are inherited from hier level classes.", "Classes.png")
        AddExplorerQuery("Catalogue", "GetCatalogueContent", "Show Catalogue content.", "Catalogue.png", True)
        AddExplorerQuery("Composition rules", "GetCompositionRules", "Show composition rules.", "CompositionRule.png", True)
        AddExplorerQuery("Explorer queries", "GetExplorerQueries", "Show Explorer Queries.", "CustomQueriesLarge", True)
    End Sub

    Public Overrides ReadOnly Property ExplorerQueries(Optional ByVal QueriesSoFar As Dictionary(Of String, VeltaNoExplorerQuery) = Nothing) As Dictionary(Of String, VeltaNoExplorerQuery)
        Get
            ' Creates the dictionary when none is given, so the result is never Nothing.
            If (QueriesSoFar Is Nothing) Then QueriesSoFar = New Dictionary(Of String, VeltaNoExplorerQuery)

            For Each kvp As KeyValuePair(Of String, VeltaNoExplorerQuery) In NativeClassQueries()
                Dim ClassQuery As VeltaNoExplorerQuery = kvp.Value

                ' Names already in the dictionary win: if a caller passed one holding "Catalogue",
                ' the native Catalogue query is skipped. Keys compare case-sensitively under the
                ' default comparer.
                If (QueriesSoFar.ContainsKey(ClassQuery.Name) = False) Then QueriesSoFar.Add(ClassQuery.Name, ClassQuery)
            Next

            Return QueriesSoFar
        End Get
    End Property

    Public ReadOnly Property NativeClassQueries() As Dictionary(Of String, VeltaNoExplorerQuery)
        Get
            ' Rebuilt from the children on every read, so it reflects queries added or removed
            ' since the last read. For each name the first child is kept and later duplicates are
            ' dropped.
            Dim ClassQueries As New Dictionary(Of String, VeltaNoExplorerQuery)

            For Each aChild As VeltaNoObject In Children.List
                If (VeltaNoTypeTest(aChild, GetType(VeltaNoExplorerQuery))) Then
                    Dim ClassQuery As VeltaNoExplorerQuery = CType(aChild, VeltaNoExplorerQuery)

                    If (ClassQueries.ContainsKey(ClassQuery.Name) = False) Then
                        ClassQueries.Add(ClassQuery.Name, ClassQuery)
                    End If
                End If
            Next

            Return ClassQueries
        End Get
    End Property

    Public Function AddExplorerQuery(ByVal Name As String, ByVal Query As String, Optional ByVal Description As String = "", Optional ByVal Icon As String = "", Optional ByVal ShowAsGrid As Boolean = False, Optional ByVal RibbonTab As String = "Queries", Optional ByVal RibbonTabSection As String = "General", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal RowMovingFunction As String = "") As VeltaNoExplorerQuery
        Dim ExplorerQuery As VeltaNoExplorerQuery = GetExplorerQueryByName(Name)

        ' The new query is given this object as its parent. GetExplorerQueryByName will find it
        ' later only once it is among the children.
        If (ExplorerQuery Is Nothing) Then
            ExplorerQuery = New VeltaNoExplorerQuery(Me, Name, Query, Description, Icon, ShowAsGrid, RibbonTab, RibbonTabSection, IsSystem, [ReadOnly], False, "", False, "")
        End If

        Return ExplorerQuery
    End Function

    Public Function GetExplorerQueryByName(ByVal ExplorerQueryName As String) As VeltaNoExplorerQuery
        Dim ExplorerQueries As Dictionary(Of String, VeltaNoExplorerQuery) = Me.NativeClassQueries()

        ' Needs an exact, case-sensitive match on the name; a missing name gives Nothing rather
        ' than an error.
        If (ExplorerQueries.ContainsKey(ExplorerQueryName)) Then Return ExplorerQueries(ExplorerQueryName)

        Return Nothing
    End Function
End Class
