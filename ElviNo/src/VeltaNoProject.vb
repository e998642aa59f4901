''' <summary>
''' Represents a project as a work object: it keeps a name, exposes its file path and turns off
''' configuration of its object type. Any delete request goes through DeleteProject, which can ask
''' to save first and takes an undo snapshot before the base deletion runs. Save ribbon calls are
''' handled here, while other ribbon calls, queries and template requests are passed to the base
''' class.
''' </summary>
<Serializable()> _
Public Class VeltaNoProject
    Inherits VeltaNoWorkObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)

        MyBase.New(BlankCreationFlag)

    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, _
                   Optional ByVal ProjectName As String = "", _
                   Optional ByVal EnvironmentPath As String = "", _
                   Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False)

        ' The name is written after the base constructor has run, and the ObjectChildAdded event
        ' is raised last unless a derived class will raise it itself.
        MyBase.New(Parent, "Project", Nothing, IsSystem, [ReadOnly], True, Nothing, False, Nothing)

        Name = ProjectName

        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)

    End Sub

    Protected Overrides Sub DefineSystemSettings()

        MyBase.DefineSystemSettings()

        ' The Path property below returns FilePath rather than this setting's value.
        AddSetting("Path", VeltaNoSetting.Types.Text, "", True, True, True, False)

    End Sub

    Public Property Name() As String
        Get
            ' The name is read and written through [Class]("Name", True) rather than through a
            ' setting on this object.
            Return [Class]("Name", True).GetValue(Me, True)
        End Get
        Set(ByVal Value As String)
            [Class]("Name", True).SetValue(Me, Value, True, False)
        End Set
    End Property

    Public ReadOnly Property Path() As String
        Get
            Return FilePath
        End Get
    End Property

    Public Overrides ReadOnly Property IsObjectTypeConfigurable() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, _
                                            ByVal QueryParameters As VeltaNoQueryParameters, _
                                            ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult

        Dim NewList As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        Dim NewBlocks As String = BaseQuery


        QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)

        Return QueryResult

    End Function

    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, _
                                      Optional ByVal ConfirmationMessage As Boolean = True, _
                                      Optional ByVal OverrideSystemObject As Boolean = False, _
                                      Optional ByVal DeleteFromCutOperation As Boolean = False)

        ' Delete requests go through DeleteProject with SkipSave False, so the save check always
        ' runs.
        DeleteProject(False, RaiseRefresh)

    End Sub

    Public Sub DeleteProject(ByVal SkipSave As Boolean, _
                             Optional ByVal RaiseRefresh As Boolean = True)

        ' If CheckForSave returns False, deletion stops here, and neither the undo snapshot nor
        ' the base delete happens.
        If Not SkipSave Then If Not CheckForSave(False) Then Exit Sub

        ' The undo snapshot is taken while the object still exists, before the base delete removes
        ' it.
        SaveObjectForUndo(False)

        MyBase.DeleteObject(RaiseRefresh, True, False, False)

    End Sub

    Public Function GetEnvironment() As List(Of VeltaNoObject)

        Dim NewList As List(Of VeltaNoObject) = New List(Of VeltaNoObject)


        ' Wraps the project's environment in a one-item list.
        NewList.Add(Environment(True))

        Return NewList

    End Function

    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, _
                                             Optional ByVal MultiItems As Boolean = False)

        Select Case RibbonItem.FunctionCall
            ' Save is handled here; every other function call goes to the base with MultiItems
            ' False.
            Case cstSave
                Save(True, True, True, False, False)
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, False)
        End Select

    End Sub

    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate

        Dim NewTemplate As VeltaNoMenuAndRibbonTemplate

        NewTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate


        Return NewTemplate

    End Function

End Class
