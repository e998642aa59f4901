''' <summary>
''' Snapshots which options of its parent configuration tools are in play, as VeltaNoStoredOption
''' children, and can reapply them later. Construction copies the tools' boolean operator. It then
''' creates a stored option for each option that has an inclusion or exclusion object, or one for
''' the baseline option when none has. Name, description and operator read and write class
''' properties directly, while the stored options are gathered lazily into a dictionary that the
''' child add, remove and reset hooks keep in step. LoadConfiguration, reached from a ribbon item
''' the class adds, activates the baseline and then activates or excludes each referenced option.
''' </summary>
Public Class VeltaNoStoredConfiguration
    Inherits VeltaNoWorkObject
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    Public Sub New(ByVal ParentConfigurationTools As VeltaNoConfigurationTools,
                   Optional ByVal ClassName As String = "Stored configuration",
                   Optional IsSystem As Boolean = False,
                   Optional ByVal [ReadOnly] As Boolean = False, Optional ForLoad As Boolean = False)
        ' Unlike the rail and splice constructors, this hands False to the base's last parameter
        ' and raises no child-added event itself.
        MyBase.New(ParentConfigurationTools, ClassName, Nothing, IsSystem, [ReadOnly], False)
        If Me.CreationError Then Exit Sub
        ' The operator is copied once here; later changes on the tools do not alter the value
        ' stored in this configuration.
        Me.BooleanOperator = ParentConfigurationTools.BooleanOperator
        Me.CreateStoreOptions()
    End Sub


    Public Property Name As String
        Get
            Return Me.Class("Name").GetValue(Me)
        End Get
        Set(value As String)
            Me.Class("Name").SetValue(Me, value)
        End Set
    End Property

    Public Property Description As String
        Get
            Return Me.Class("Description").GetValue(Me)
        End Get
        Set(value As String)
            Me.Class("Description").SetValue(Me, value)
        End Set
    End Property
    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return Name
        End Get
    End Property

    Public Property BooleanOperator As ElviNo.VeltaNoConfigurationTools.BooleanOperators
        Get
            ' Only cstANDOperator reads as AND; any other stored string reads as OR, and the
            ' setter likewise stores every non-AND value as cstOROperator.
            Select Case Me.Class("Boolean operator").GetValue(Me)
                Case cstANDOperator
                    Return VeltaNoConfigurationTools.BooleanOperators.AND
                Case Else
                    Return VeltaNoConfigurationTools.BooleanOperators.OR
            End Select
        End Get
        Set(value As ElviNo.VeltaNoConfigurationTools.BooleanOperators)
            Select Case value
                Case VeltaNoConfigurationTools.BooleanOperators.AND
                    Me.Class("Boolean operator").SetValue(Me, cstANDOperator)
                Case Else
                    Me.Class("Boolean operator").SetValue(Me, cstOROperator)
            End Select
        End Set
    End Property

    Public ReadOnly Property ParentConfigurationTools As VeltaNoConfigurationTools
        Get
            Return TryCast(Me.Parent, VeltaNoConfigurationTools)
        End Get
    End Property

    Public Overrides ReadOnly Property AllowCutCopyPaste As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Nothing means the dictionary has to be rebuilt from the children on the next read of
    ''' StoredOptions.
    ''' </summary>
    Private _CashedStoredOptions As VeltaNoDictionary
    Public ReadOnly Property StoredOptions As VeltaNoDictionary
        Get
            If _CashedStoredOptions Is Nothing Then
                _CashedStoredOptions = New VeltaNoDictionary
                ' Only children that are VeltaNoStoredOption are collected; other child types are
                ' skipped.
                For Each TempChild As VeltaNoObject In Me.Children.List
                    Dim TempStoredOption As VeltaNoStoredOption = TryCast(TempChild, VeltaNoStoredOption)
                    If TempStoredOption IsNot Nothing Then
                        _CashedStoredOptions.Add(TempStoredOption)
                    End If
                Next
            End If
            Return _CashedStoredOptions
        End Get
    End Property
    ''' <summary>
    ''' Valid unless deleted or failed in creation; FullConf and WithoutOverload do not affect the
    ''' result.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid(Optional FullConf As Boolean = False, Optional WithoutOverload As Boolean = False) As Boolean
        Get
            Select Case True
                Case Me.IsDeleted, Me.CreationError
                    Return False
                Case Else
                    Return True
            End Select
        End Get
    End Property
    Public Overrides ReadOnly Property ParentWorkObject As VeltaNoWorkObject
        Get
            ' The owning work object is the tools' own parent, one level above the direct parent;
            ' Nothing when that object is not a work object.
            Return TryCast(Me.ParentConfigurationTools.Parent, VeltaNoWorkObject)
        End Get
    End Property
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As ElviNo.VeltaNoQueryParameters, ByVal QueryResult As ElviNo.VeltaNoQueryResult) As ElviNo.VeltaNoQueryResult
        Dim Result As New List(Of VeltaNoObject)
        ' Only "GETSTOREDOPTIONS" is answered here, by filling ResultList on the passed-in result;
        ' every other query goes to the base.
        Select Case BaseQuery
            Case "GETSTOREDOPTIONS"
                QueryResult.ResultList = GetStoredOptions()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function
    Private Function GetStoredOptions() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        ' Copies the dictionary's entries into a new list in dictionary order.
        For Each STO As VeltaNoStoredOption In Me.StoredOptions.List
            Result.Add(STO)
        Next
        Return Result
    End Function
    Private Sub CreateStoreOptions()
        Dim TempOptionList As List(Of VeltaNoObject) = Me.ParentConfigurationTools.GetOptionsList()
        Dim IsAtLeastOneOption As Boolean = False
        ' Each option with an inclusion or an exclusion object gets one stored option created with
        ' this configuration as its parent argument.
        For Each Option1 As VeltaNoOption In Me.ParentConfigurationTools.GetOptionsList
            If Option1.InclusionObject IsNot Nothing Or Option1.ExclusionObject IsNot Nothing Then
                IsAtLeastOneOption = True
                Dim NewStoredOption As New VeltaNoStoredOption(Me, Option1)
            End If
        Next
        ' For example, tools whose three options all lack inclusion and exclusion objects give one
        ' stored option, for the baseline.
        If IsAtLeastOneOption = False Then
            ' If there is not at least One option, we have to add the baseline option so it is selected.
            Dim NewStoredOption As New VeltaNoStoredOption(Me, Me.ParentConfigurationTools.BaseLineOption)
        End If
    End Sub
    ''' <summary>
    ''' When no template is passed, the base builds one first. The large "Load selected
    ''' configuration" item is then placed in the "Store" section of the "Configuration Management"
    ''' tab, creating both if missing. The base is called again with the filled template.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As ElviNo.VeltaNoMenuAndRibbonTemplate = Nothing) As ElviNo.VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate()
        End If


        Dim TempTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Configuration Management")

        Dim TempSection As VeltaNoRibbonTabSection = TempTab.GetOrCreateSection("Store")

        ' The item is bound to this object with cstLoadConfiguration, which ExecuteFunctionCall
        ' below turns into LoadConfiguration.
        Dim TempRibbonItem As VeltaNoRibbonItem = TempSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed,
                                                                                   False,
                                                                                   "OpenConfigurationLarge",
                                                                                   VeltaNoRibbonItem.Sizes.Large,
                                                                                   "Load selected configuration",
                                                                                   Me,
                                                                                   cstLoadConfiguration)

        Return MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
    End Function
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstLoadConfiguration
                Me.LoadConfiguration()
                Exit Sub
        End Select
        MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
    End Sub
    ''' <summary>
    ''' The baseline option is activated before anything else; then each stored option is reapplied
    ''' in dictionary order. An Activated status activates the referenced option with both flags
    ''' True, and any other status excludes it. The user function call is closed at the end.
    ''' </summary>
    Public Sub LoadConfiguration()
        Me.ParentConfigurationTools.BaseLineOption.Activate()
        For Each STO As VeltaNoStoredOption In Me.StoredOptions.List
            Select Case STO.OptionStatus
                Case VeltaNoStoredOption.OptionStatuses.Activated
                    STO.ReferencedOption.Activate(True, True)
                Case Else
                    STO.ReferencedOption.Exclude()
            End Select
        Next
        Session.CloseUserFunctionCall(cstLoadConfiguration)
    End Sub
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        ' A False base reset keeps the stored-option cache; otherwise it is dropped and rebuilt
        ' from the children on the next read.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedStoredOptions = Nothing
        Return True
    End Function
    Public Overrides Sub AddObjectToChildrenCashes(AddedObject As ElviNo.VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        ' Keeps an already built cache in step by adding a stored-option child unless its ID is
        ' present; with no cache built nothing is done, since the next read collects all children
        ' anyway.
        If _CashedStoredOptions IsNot Nothing Then
            Dim TempStoredOption As VeltaNoStoredOption = TryCast(AddedObject, VeltaNoStoredOption)
            If TempStoredOption IsNot Nothing Then
                If Me._CashedStoredOptions.ContainsKey(TempStoredOption.ID) = False Then
                    Me._CashedStoredOptions.Add(TempStoredOption)
                End If
            End If
        End If
    End Sub
    Public Overrides Sub RemoveObjectFromChildrenCashes(RemovedObject As ElviNo.VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        ' Mirrors the add hook: removes the stored option only when a cache exists and holds its
        ' ID.
        If _CashedStoredOptions IsNot Nothing Then
            Dim TempStoredOption As VeltaNoStoredOption = TryCast(RemovedObject, VeltaNoStoredOption)
            If TempStoredOption IsNot Nothing Then
                If Me._CashedStoredOptions.ContainsKey(TempStoredOption.ID) = True Then
                    Me._CashedStoredOptions.Remove(TempStoredOption)
                End If
            End If
        End If
    End Sub
    Public Overrides Sub DeleteObject(Optional RaiseRefresh As Boolean = True,
                                  Optional ConfirmationMessage As Boolean = True,
                                  Optional OverrideSystemObject As Boolean = False,
                                  Optional DeleteFromCutOperation As Boolean = False)
        ' The parent is captured before the deleted flag is set and is handed to the deleted
        ' event; the base DeleteObject is not called, and IsValid reports False afterwards.
        Dim TempParent As ElviNo.VeltaNoObject = Me.Parent

        Me.IsDeleted = True

        Me.RaiseEvent_ObjectDeleted(TempParent)
    End Sub
End Class
