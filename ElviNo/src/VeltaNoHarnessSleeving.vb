''' <summary>
''' A sleeving work object that finds its harness branch by walking outward from its linked work
''' blocks, through their connection points and connected connections, to the net branches attached
''' there. The same lookup backs both the AssociatedHarnessBranch property and the GETHARNESSBRANCH
''' query. Navigation lists only the linked work blocks.
''' </summary>
Public Class VeltaNoHarnessSleeving
    Inherits VeltaNoWorkObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal ClassName As String = "Sleeving", Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], True, Nothing, False, Nothing)
        If CreationError Then Exit Sub
        If FromDerivedClass = False Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    Public ReadOnly Property AssociatedHarnessBranch() As VeltaNoHarnessBranch
        Get

            ' Nothing is cached, so every read walks the graph again. The first harness branch
            ' found in list order wins, so when there are several candidates the earliest linked
            ' block and connection point decide.
            For Each ReferenceWorkBlock As VeltaNoWorkBlock In LinkedWorkBlocks.List
                For Each cp As VeltaNoConnectionPoint In ReferenceWorkBlock.ConnectionPoints.List
                    For Each cc As VeltaNoConnection In cp.GetConnectedConnections(False).Values
                        For Each nb As VeltaNoNetBranch In cc.AssociatedNetBranches.List
                            Dim hb As VeltaNoHarnessBranch = TryCast(nb, VeltaNoHarnessBranch)
                            If hb IsNot Nothing Then Return hb
                        Next
                    Next
                Next
            Next

            ' Returns Nothing when no path reaches a harness branch, including when no work blocks
            ' are linked.
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property NavigationObjects() As VeltaNoDictionary
        Get
            ' The same dictionary instance is cleared and refilled on each read, so a reference
            ' kept from an earlier read changes with the next read.
            If _CashedNavigationObjects IsNot Nothing Then
                _CashedNavigationObjects.Clear()
            Else
                _CashedNavigationObjects = New VeltaNoDictionary
            End If
            For Each wb As VeltaNoWorkBlock In LinkedWorkBlocks.List
                _CashedNavigationObjects.Add(wb, "")
            Next
            Return _CashedNavigationObjects
        End Get
    End Property

    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim Query As String = BaseQuery

        Select Case Query
            ' The match is case-sensitive against "GETHARNESSBRANCH", so BaseQuery must arrive
            ' already uppercased. Text such as "GetHarnessBranch" falls through to the base query.
            Case "GetHarnessBranch".ToUpper
                QueryResult.ResultList = GetHarnessBranch()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    Private Function GetHarnessBranch() As List(Of VeltaNoObject)
        Dim ResultList As New List(Of VeltaNoObject)
        ' Yields a list of zero or one element, and the property is evaluated twice, walking the
        ' graph each time.
        If AssociatedHarnessBranch IsNot Nothing Then ResultList.Add(AssociatedHarnessBranch)
        Return ResultList
    End Function

    Public Sub ResetLength()
        ' Writes -1 into the inherited quantity cache.
        _CashedQuantity = -1
    End Sub


End Class
