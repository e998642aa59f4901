
''' <summary>
''' Acts as the root node of the options view, with a fixed label; it is never saved and cannot be
''' cut, copied, pasted or deleted. Its one custom query collects the configuration tools of the
''' session's work objects. Its ribbon template hides the Show tab when the selected objects are
''' configuration objects.
''' </summary>
Public Class VeltaNoOptionsTreeViewRootObject
    Inherits VeltaNoObject

#Region "Constructors"

    Public Sub New(ByVal Parent As VeltaNoObject)
        MyBase.New(Parent, True)
        If Me.CreationError Then Exit Sub
    End Sub

#End Region

#Region "Options view handling"

    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return "Options view"
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultQuery() As VeltaNoExplorerQuery
        Get
            Return MyBase.DefaultQuery
        End Get
    End Property

    ''' <summary>
    ''' Returning False keeps this root node out of saving.
    ''' </summary>
    Public Overrides Function ShouldBeSaved() As Boolean
        Return False
    End Function

    Public Overrides ReadOnly Property IconName As String
        Get
            Return "OptionIcon"
        End Get
    End Property

    Public Overrides ReadOnly Property AllowCutCopyPaste As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property AllowDelete As Boolean
        Get
            Return False
        End Get
    End Property

#End Region


    Public Overrides Function EvaluateQuery(BaseQuery As String, QueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Select Case BaseQuery
            ' Handles GETLOADEDWORKOBJECTSCONFIGURATIONS here and passes every other query to the
            ' base implementation.
            Case "GetLoadedWorkObjectsConfigurations".ToUpper
                QueryResult.ResultList = Me.GetLoadedWorkObjectsConfigurations
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)

        End Select

        Return QueryResult
    End Function


    Private Function GetLoadedWorkObjectsConfigurations() As List(Of VeltaNoObject)

        Dim Result As New List(Of VeltaNoObject)

        ' Records the session, and each work object as it is visited, in the shared
        ' QueryIntermediaryObjects dictionary.
        VeltaNoObject.QueryIntermediaryObjects.Add(Me.Session, "")
        For Each WorkObject In Me.Session.GetWorkObjects()
            VeltaNoObject.QueryIntermediaryObjects.Add(WorkObject, "")
            ' Only work objects that have configuration tools contribute. Every work object must
            ' be a VeltaNoWorkObject, or the cast throws.
            If CType(WorkObject, VeltaNoWorkObject).ChildConfigurationTools Is Nothing = False Then
                Result.Add(CType(WorkObject, VeltaNoWorkObject).ChildConfigurationTools)
            End If
        Next

        ' Holds one entry per work object that has configuration tools, in the order
        ' GetWorkObjects returns them, and is empty when none have any.
        Return Result
    End Function


    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate

        ' Hides rather than removes the Show tab, and only when the selected objects are
        ' configuration objects; otherwise the template comes back unchanged.
        If UIMenuAndRibbonTemplate.IsSelectedObjectConfigurationObjects Then
            Dim ShowRibbonTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetRibbonTabByName("Show", True)
            If ShowRibbonTab Is Nothing = False Then ShowRibbonTab.Displayed = False
        End If

        Return UIMenuAndRibbonTemplate
    End Function


End Class
