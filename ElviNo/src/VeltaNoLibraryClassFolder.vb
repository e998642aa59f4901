''' <summary>
''' A library folder tied to one class, whose displayed label is that class's name. The class and a
''' numbering format are stored as hierarchical paths in the folder's "Referenced class" and
''' "Numbering format" properties. They are resolved lazily through the session into cache fields:
''' the setters write the path and drop the cache, and ResetCashedValues and UpdateCashedProperty
''' drop both caches. If no class is passed at creation, the user picks one in an explorer. Queries
''' can list the child graphical blocks.
''' </summary>
Public Class VeltaNoLibraryClassFolder
    Inherits VeltaNoWorkObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoLibrary, Optional ByVal ReferencedClass As VeltaNoClass = Nothing, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, "Library class folder", Nothing, False, False, True, Nothing, False, Nothing)
        If ReferencedClass Is Nothing Then
            ' Cancelling, or picking something that is not a class, sets _CreationError and exits
            ' before the child-added event is raised.
            ReferencedClass = AllowUserSelectClass()
            If ReferencedClass Is Nothing Then
                _CreationError = True
                Exit Sub
            Else
                Me.ReferencedClass = ReferencedClass
            End If
        Else
            Me.ReferencedClass = ReferencedClass
        End If

        If FromDerivedClass = False Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' These caches stay Nothing until first read, and Nothing means the next read resolves the
    ''' value again.
    ''' </summary>
    Private _CashedReferencedClass As VeltaNoClass
    Private _CashedNumberingFormat As VeltaNoNumberingFormat
    Private _CashedChildrenWorkBlocks As VeltaNoDictionary
    Public Property ReferencedClass() As VeltaNoClass
        Get
            ' Resolves the stored path through the session. If the path names no object, or names
            ' something other than a class, the cache stays Nothing and the lookup repeats on
            ' every read.
            If _CashedReferencedClass Is Nothing Then _CashedReferencedClass = TryCast(Session.GetObjectByHierarchicalPath([Class]("Referenced class", True).GetValue(Me, True)), VeltaNoClass)
            Return _CashedReferencedClass
        End Get
        Set(value As VeltaNoClass)
            ' The comparison reads the getter, which may itself trigger a lookup. Assigning the
            ' class that is already referenced changes nothing.
            If value Is ReferencedClass Then Exit Property
            [Class]("Referenced class", True).SetValue(Me, value.HierarchicalPathByString, True, False)
            ' The cache is cleared rather than set to value, so the next read resolves the newly
            ' stored path.
            _CashedReferencedClass = Nothing
        End Set
    End Property

    Public Property NumberingFormat() As VeltaNoNumberingFormat
        Get
            If _CashedNumberingFormat Is Nothing Then _CashedNumberingFormat = TryCast(Session.GetObjectByHierarchicalPath([Class]("Numbering format", True).GetValue(Me, True)), VeltaNoNumberingFormat)
            Return _CashedNumberingFormat
        End Get
        Set(value As VeltaNoNumberingFormat)
            If value Is NumberingFormat Then Exit Property
            [Class]("Numbering format", True).SetValue(Me, value.HierarchicalPathByString, True, False)
            _CashedNumberingFormat = Nothing
        End Set
    End Property

    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            If ReferencedClass IsNot Nothing Then
                Return ReferencedClass.Name
            Else
                Return MyBase.DisplayedLabel(UseExtendedLabel)
            End If
        End Get
    End Property

    Public ReadOnly Property ChildrenWorkBlocks() As VeltaNoDictionary
        Get
            ' Built once from the direct child work objects and then kept. ResetCashedValues here
            ' clears only the class and numbering-format caches.
            If _CashedChildrenWorkBlocks Is Nothing Then
                _CashedChildrenWorkBlocks = New VeltaNoDictionary

                For Each ReferenceWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim ReferenceWorkBlock As VeltaNoWorkBlock = TryCast(ReferenceWorkObject, VeltaNoWorkBlock)
                    If ReferenceWorkBlock IsNot Nothing Then _CashedChildrenWorkBlocks.Add(ReferenceWorkBlock, "")
                Next
            End If
            Return _CashedChildrenWorkBlocks
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayedLabelV2(Optional DisplayedParent As VeltaNoObject = Nothing, Optional UseExtendedLabel As Boolean = True, Optional Separator As String = "-") As String
        Get
            ' The parent, extended flag and separator are ignored, so the result is always the
            ' short label, which is the class name when one resolves.
            Return DisplayedLabel(UseExtendedLabel:=False)
        End Get
    End Property

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' When the base reset reports False, the caches here are left untouched and False is
        ' passed on.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        _CashedReferencedClass = Nothing
        _CashedNumberingFormat = Nothing
        Return True
    End Function

    Private Function AllowUserSelectClass() As VeltaNoClass
        ' Shows the environment's "ClassTree" explorer query as a combo tree in single-workflow
        ' view, and takes only the first selected object.
        Dim QuerySetup As VeltaNoExplorerQuery = Environment(True).ExplorerQueries(Nothing)("ClassTree")
        Dim tmpObjConfList As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(Environment(True), VeltaNoInterfaces.VeltaNoViewSetups.SingleWorkFlow, VeltaNoInterfaces.TreeViewSetups.ComboTreeView, "", QuerySetup, True, "", False, False, False, False)
        ' Returns Nothing on a null or empty selection, or when the first object is not a class.
        If tmpObjConfList Is Nothing OrElse tmpObjConfList.Count = 0 Then Return Nothing Else Return TryCast(tmpObjConfList(0), VeltaNoClass)
    End Function

    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ResultList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            ' Exact uppercase match only; any other spelling goes to the base query.
            Case "GETGRAPHICALBLOCKS"
                QueryResult.ResultList = GetGraphicalBlocks()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    Private Function GetGraphicalBlocks() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)

        ' Builds a fresh list on each call, holding the direct children that are graphical blocks,
        ' in child order.
        For Each ReferenceWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            Dim ReferenceGraphicalBlock As VeltaNoGraphicalBlock = TryCast(ReferenceWorkObject, VeltaNoGraphicalBlock)
            If ReferenceGraphicalBlock IsNot Nothing Then ResultList.Add(ReferenceGraphicalBlock)
        Next

        Return ResultList
    End Function

    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        ' Any property update drops both resolved caches, so they are re-read from the properties.
        ' Children are not reset.
        ResetCashedValues(False)
    End Sub

End Class
