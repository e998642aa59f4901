Imports WW
Imports SkyCadInterfaces

Partial Public Class SkyCadPropertyDefinition
  Inherits SkyCadObject
  Implements ISkyCadValueHolder

  Public Sub New(ByVal BlankCreationFlag As SkyCadBlankObjectCreationFlag)
    MyBase.New(BlankCreationFlag)
  End Sub
  Public Sub New(ByVal Parent As SkyCadObject, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ObjectID As String = "")
    MyBase.New(Parent, IsSystem, [ReadOnly], True, Nothing, False, ObjectID)
    If MyBase.Session IsNot Nothing Then MyBase.Session.LastCreatedObject = Me
    If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    ' The parent's cached values are reset so they take the new child into account.
    Parent.ResetCashedValues(False, Nothing)
  End Sub
  ''' <summary>
  ''' The first constructor is called with FromDerivedClass True so the child-added event is not
  ''' raised there. It is raised here once, after Name is set.
  ''' </summary>
  Public Sub New(ByVal Parent As SkyCadObject, ByVal Name As String, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ObjectID As String = "")
    Me.New(Parent, False, False, True, ObjectID)
    Me.Name = Name
    If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
  End Sub
  Public Sub New(ByVal Parent As SkyCadClass, ByVal ListType As SkyCadSetting.ListTypes, ByVal RawList As String, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False)
    ' FromDerivedClass is False, so the child-added event fires before the list type and list
    ' are assigned.
    Me.New(CType(Parent, SkyCadObject), IsSystem, [ReadOnly], False, "")
    Me.PropertyListType = ListType
    Me.PropertyRawList(False, Nothing) = RawList
  End Sub

  Protected Overrides Sub DefineSystemSettings()
    MyBase.DefineSystemSettings()
    Me.AddSetting("Name", SkyCadSetting.Types.Text, "", False, False, True, False)
    Me.AddSetting("Description", SkyCadSetting.Types.Text, "", False, False, True, False)
    Me.AddSetting("Owner", SkyCadSetting.Types.Text, "<r:GetParent.GetParent.DisplayedLabel>", True, True, True, False)
    Me.AddSetting("Type", SkyCadSetting.Types.Text, SkyCadSetting.ListTypes.Forced, GetValueTypesRawList, "Text", False, True, True, False)
    Me.AddSetting("ListType", SkyCadSetting.Types.Text, SkyCadSetting.ListTypes.Forced, "None" & vbCrLf & "Proposed" & vbCrLf & "Forced", cstMappingOperationNone, False, False, True, False)
    Dim Setting As SkyCadSetting = Me.AddSetting("List", SkyCadSetting.Types.Text, "", False, False, True, False)
    ' List holds raw text whose queries are evaluated on read against a referenced object (see
    ' PropertyRawList), not when the setting is stored.
    Setting.ProcessQueries = False
    Me.AddSetting("Visible", SkyCadSetting.Types.Boolean, cstSkyCadTRUE, False, False, True, False)
    Me.AddSetting("Read Only", SkyCadSetting.Types.Boolean, cstSkyCadFALSE, False, False, True, False)
    Me.AddSetting("Priority", SkyCadSetting.Types.Text, SkyCadSetting.ListTypes.Forced, cstPriorities, cstPriorityCatalogue, False, False, True, False)
    Me.AddSetting("Default Value", SkyCadSetting.Types.Text, "", False, False, False, False)
    Me.AddSetting("Configurable", SkyCadSetting.Types.Boolean, cstSkyCadTRUE, False, False, True, False)
    Me.AddSetting("Mapping operation", SkyCadSetting.Types.Text, SkyCadSetting.ListTypes.Forced, cstMappingOperations, cstMappingOperationNone, False, False, True, False)
    Me.AddSetting("Root query", SkyCadSetting.Types.Text, "", False, False, True, False)
    Me.AddSetting("Explorer query name", SkyCadSetting.Types.Text, "", False, False, True, False)
    Me.AddSetting("Initial value", SkyCadSetting.Types.PropertyInitialValue, "", False, False, True, False)
    Me.AddSetting("Force initial value as default value", SkyCadSetting.Types.Boolean, cstSkyCadFALSE, False, False, True, False)
  End Sub

#Region "Specific"
  Public ReadOnly Property ParentClass() As SkyCadClass
    Get
      Return TryCast(MyBase.Parent(False), SkyCadClass)
    End Get
  End Property
  Public Property Name() As String
    Get
      Dim CurrSetting As SkyCadSetting = MyBase.GetSettingByName("Name")
      ' This returns Nothing when the Name setting does not exist.
      If CurrSetting Is Nothing Then Return Nothing
      Return CurrSetting.ValueString(True)
    End Get
    Set(ByVal Value As String)
      MyBase.GetSettingByName("Name").ValueString(True) = Value
    End Set
  End Property
  Public Property PropertyConfigurable() As Boolean
    Get
      Select Case MyBase.GetSettingByName("Configurable").ValueString(True).Trim.ToUpper
        Case cstSkyCadTRUE
          Return True
        Case Else
          Return False
      End Select
    End Get
    Set(ByVal Value As Boolean)
      Select Case Value
        Case True
          MyBase.GetSettingByName("Configurable").ValueString(True) = cstSkyCadTRUE
        Case Else
          MyBase.GetSettingByName("Configurable").ValueString(True) = cstSkyCadFALSE
      End Select
    End Set
  End Property
  Public Property PropertyDescription() As String
    Get
      Return MyBase.GetSettingByName("Description").ValueString(True)
    End Get
    Set(ByVal Value As String)
      MyBase.GetSettingByName("Description").ValueString(True) = Value
    End Set
  End Property
  Public Property PropertyType() As SkyCadSetting.Types
    Get
      Try
        ' A Type value that does not parse as an enum name, including blank, reads as Text.
        Return CType(System.Enum.Parse(GetType(SkyCadSetting.Types), MyBase.GetSettingByName("Type").ValueString(True)), SkyCadSetting.Types)
      Catch ex As Exception
        Return SkyCadSetting.Types.Text
      End Try
    End Get
    Set(ByVal Value As SkyCadSetting.Types)
      MyBase.GetSettingByName("Type").ValueString(True) = Value.ToString
    End Set
  End Property
  Public Property PropertyListType() As SkyCadSetting.ListTypes
    Get
      Try
        ' A ListType value that does not parse reads as None.
        Return CType(System.Enum.Parse(GetType(SkyCadSetting.ListTypes), MyBase.GetSettingByName("ListType").ValueString(True)), SkyCadSetting.ListTypes)
      Catch ex As Exception
        Return SkyCadSetting.ListTypes.None
      End Try
    End Get
    Set(ByVal Value As SkyCadSetting.ListTypes)
      MyBase.GetSettingByName("ListType").ValueString(True) = Value.ToString
    End Set
  End Property
  Default Public Property PropertyRawList(Optional ByVal ProcessQuery As Boolean = False, Optional ByVal ReferencedParent As SkyCadObject = Nothing) As String
    Get
      Dim Res As String = ""
      ' With a ReferencedParent, the raw List text is evaluated against that object whatever
      ' ProcessQuery says.
      If ReferencedParent IsNot Nothing Then
        SkyCadSetting.SharedProcessQueriesForValue(ReferencedParent, MyBase.GetSettingByName("List").ValueString(False), Res, True)
      Else
        Res = MyBase.GetSettingByName("List").ValueString(ProcessQuery)
      End If
      Return Res
    End Get
    Set(ByVal Value As String)
      MyBase.GetSettingByName("List").ValueString(True) = Value
    End Set
  End Property
  Public ReadOnly Property PropertyList(ByVal ReferencedParent As SkyCadObject) As List(Of String)
    Get
      Dim Res As New List(Of String)
      ' The list is split on CRLF only. An empty raw list gives a single empty entry, not an
      ' empty list.
      For Each CurrObjectID As String In Split(Me.PropertyRawList(ReferencedParent:=ReferencedParent), vbCrLf)
        Res.Add(CurrObjectID)
      Next
      Return Res
    End Get
  End Property
  Public Property IsVisibleProperty() As Boolean
    Get
      Dim Setting As SkyCadSetting = MyBase.GetSettingByName("Visible")
      If Setting Is Nothing Then Return False
      ' A missing Visible setting hides the property, but an unrecognised value shows it.
      Select Case True
        Case (Setting.ValueString(True).Trim.ToUpper = cstSkyCadTRUE)
          Return True
        Case (Setting.ValueString(True).Trim.ToUpper = cstSkyCadFALSE)
          Return False
        Case Else
          Return True
      End Select
    End Get
    Set(ByVal Value As Boolean)
      Dim Setting As SkyCadSetting = MyBase.GetSettingByName("Visible")
      If Setting Is Nothing Then Exit Property
      MyBase.GetSettingByName("Visible").ValueString(True) = Value.ToString
    End Set
  End Property
  Public Property IsReadOnlyProperty(ByVal ReferenceParentWorkObject As SkyCadWorkObject) As Boolean
    Get
      ' A routed element's LENGTH is always read-only because GetValue derives it from the
      ' route.
      If TypeOf ReferenceParentWorkObject Is SkyCadInterfaces.ISkyCadSubRoutedElement Then
        If CType(ReferenceParentWorkObject, SkyCadInterfaces.ISkyCadSubRoutedElement).IsRouted Then
          If Me.Name.Trim.ToUpper = "LENGTH" Then
            Return True
          End If
        End If
      End If
      Select Case MyBase.GetSettingByName("Read Only").ValueString(True).Trim.ToUpper
        Case "TRUE"
          Return True
        Case "FALSE"
          Return False
      End Select
      ' A Read Only value other than TRUE or FALSE counts as read-only.
      Return True
    End Get
    Set(ByVal Value As Boolean)
      MyBase.GetSettingByName("Read Only").ValueString(True) = Value.ToString
    End Set
  End Property
  Public Property Priority() As Priorities
    Get
      ' Any Priority other than the catalogue constant reads as Context.
      Select Case MyBase.GetSettingByName("Priority").ValueString(True).Trim.ToUpper
        Case cstPriorityCatalogue.ToUpper
          Return Priorities.Catalogue
        Case Else
          Return Priorities.Context
      End Select
    End Get
    Set(ByVal Value As Priorities)
      Select Case Value
        Case Priorities.Catalogue
          MyBase.GetSettingByName("Priority").ValueString(True) = cstPriorityCatalogue
        Case Else
          MyBase.GetSettingByName("Priority").ValueString(True) = cstPriorityContext
      End Select
    End Set
  End Property
  Public Property MappingOperation() As MappingOperations
    Get
      ' An unrecognised mapping operation reads as None.
      Select Case MyBase.GetSettingByName("Mapping operation").ValueString(True).Trim.ToUpper
        Case "=".ToUpper
          Return MappingOperations.Equal
        Case cstMappingOperationLowerThanOrEqual
          Return MappingOperations.LowerThanOrEqual
        Case cstMappingOperationGreatherThanOrEqual
          Return MappingOperations.GreatherThanOrEqual
        Case Else
          Return MappingOperations.None
      End Select
    End Get
    Set(ByVal Value As MappingOperations)
      Select Case Value
        Case MappingOperations.Equal
          MyBase.GetSettingByName("Mapping operation").ValueString(True) = "="
        Case MappingOperations.LowerThanOrEqual
          MyBase.GetSettingByName("Mapping operation").ValueString(True) = cstMappingOperationLowerThanOrEqual
        Case MappingOperations.GreatherThanOrEqual
          MyBase.GetSettingByName("Mapping operation").ValueString(True) = cstMappingOperationGreatherThanOrEqual
        Case Else
          MyBase.GetSettingByName("Mapping operation").ValueString(True) = cstMappingOperationNone
      End Select
    End Set
  End Property
  Public Property PropertyDefaultValue(Optional ByVal ProcessQuery As Boolean = True) As String
    Get
      Try
        Dim Res As String = ""
        Dim CurrSetting As SkyCadSetting = Nothing
        ' When the force flag is set, the Initial value setting replaces Default Value as the
        ' source. The setter below still writes only Default Value, so a value set there is not
        ' returned while the flag is on.
        If Me.ForceInitialValueAsDefaultValueSetting Then
          CurrSetting = MyBase.GetSettingByName("Initial value")
        Else
          CurrSetting = MyBase.GetSettingByName("Default Value")
        End If
        If CurrSetting IsNot Nothing Then Res = CurrSetting.ValueString(ProcessQuery)
        ' A blank default becomes a typed placeholder. Color gives the white ARGB integer, which
        ' is "-1". Integer, Decimal, Currency, Measurement and Angle give "0". Date and other
        ' types stay blank.
        If Res.Trim = "" Then
          Select Case Me.ValueType
            Case SkyCadSetting.Types.Color
              Res = System.Drawing.Color.White.ToArgb.ToString
            Case SkyCadSetting.Types.Integer, SkyCadSetting.Types.Decimal, SkyCadSetting.Types.Currency, SkyCadSetting.Types.Measurement, SkyCadSetting.Types.Angle
              Res = "0"
          End Select
        End If
        Return Res
      Catch ex As Exception
        Return ""
      End Try
    End Get
    Set(ByVal Value As String)
      Dim CurrSetting As SkyCadSetting = MyBase.GetSettingByName("Default Value")
      If CurrSetting IsNot Nothing Then CurrSetting.ValueString(True) = Value
    End Set
  End Property
  Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
    Get
      Return Me.Name
    End Get
  End Property
  Public ReadOnly Property IsValueTypeNumerical() As Boolean
    Get
      Select Case Me.PropertyType
        ' Date counts as numerical here. It still gets no "0" default in PropertyDefaultValue
        ' and no regionalising in GetValue.
        Case SkyCadSetting.Types.Integer, SkyCadSetting.Types.Decimal, SkyCadSetting.Types.Currency, SkyCadSetting.Types.Date, SkyCadSetting.Types.Measurement, SkyCadSetting.Types.Angle
          Return True
        Case Else
          Return False
      End Select
    End Get
  End Property
  Public Overrides ReadOnly Property IconName() As String
    Get
      Return "PropertyDefinitions"
    End Get
  End Property
#End Region
#Region "Query"
  Public Property RootQuery() As String
    Get
      Return MyBase.GetSettingByName("Root query").ValueString(True)
    End Get
    Set(ByVal Value As String)
      MyBase.GetSettingByName("Root query").ValueString(True) = Value
    End Set
  End Property
  Public Property ExplorerQueryName() As String
    Get
      Return MyBase.GetSettingByName("Explorer query name").ValueString(True)
    End Get
    Set(ByVal Value As String)
      MyBase.GetSettingByName("Explorer query name").ValueString(True) = Value
    End Set
  End Property
  Public ReadOnly Property CleanName() As String
    Get
      ' A missing Name setting yields an empty clean name.
      If Me.Name Is Nothing Then Return ""
      Return SkyCadSetting.GetCleanName(Me.Name)
    End Get
  End Property
  Public Overloads ReadOnly Property DisplayedValue(ByVal ParentObject As SkyCadObject, Optional ByVal ProcessQuery As Boolean = True) As String
    Get
      ' Without query processing, the raw value is returned without display formatting.
      Select Case ProcessQuery
        Case True
          Return SkyCadSetting.GetDisplayedValue(Me.GetValue(ParentObject, ProcessQuery), Me.ValueType, Nothing, True)
        Case Else
          Return Me.GetValue(ParentObject, ProcessQuery)
      End Select
    End Get
  End Property
  Public Overrides ReadOnly Property Environment(Optional ByVal LoadIfEmpty As Boolean = True) As SkyCadEnvironment
    Get
      Return MyBase.Environment(LoadIfEmpty)
    End Get
  End Property
  Public ReadOnly Property List(ByVal ParentObject As SkyCadObject) As System.Collections.Generic.List(Of String) Implements SkyCadInterfaces.ISkyCadValueHolder.List
    Get
      Return Me.PropertyList(ParentObject)
    End Get
  End Property
  Public Property ListType() As SkyCadSetting.ListTypes Implements SkyCadInterfaces.ISkyCadValueHolder.ListType
    Get
      Return Me.PropertyListType
    End Get
    Set(ByVal Value As SkyCadSetting.ListTypes)
      Me.PropertyListType = Value
    End Set
  End Property
  ''' <summary>
  ''' This holder keeps no query results, and callers always get Nothing.
  ''' </summary>
  Public ReadOnly Property QueryResults() As System.Collections.Generic.List(Of SkyCadQueryResult) Implements SkyCadInterfaces.ISkyCadValueHolder.QueryResults
    Get
      Return Nothing
    End Get
  End Property
  Public Property RawList(Optional ByVal ProcessQuery As Boolean = True) As String Implements SkyCadInterfaces.ISkyCadValueHolder.RawList
    Get
      Return Me.PropertyRawList(ProcessQuery)
    End Get
    Set(ByVal Value As String)
      Me.PropertyRawList(False, Nothing) = Value
    End Set
  End Property
  Public Sub ResetValue(ByVal NewQueryResult As SkyCadQueryResult) Implements SkyCadInterfaces.ISkyCadValueHolder.ResetValue
  End Sub
  Public ReadOnly Property ValueCanBeTypedIn() As Boolean Implements SkyCadInterfaces.ISkyCadValueHolder.ValueCanBeTypedIn
    Get
      ' Values from a Forced list can never be typed in. Otherwise only Integer, Decimal, Date,
      ' Text, Measurement and Angle can be typed in.
      Select Case Me.ListType
        Case SkyCadSetting.ListTypes.Forced
          Return False
        Case Else
          Select Case Me.ValueType
            Case SkyCadSetting.Types.Integer, SkyCadSetting.Types.Decimal, SkyCadSetting.Types.Date, SkyCadSetting.Types.Text, SkyCadSetting.Types.Measurement, SkyCadSetting.Types.Angle
              Return True
            Case Else
              Return False
          End Select
      End Select
    End Get
  End Property
  Public ReadOnly Property ValueType() As SkyCadSetting.Types Implements SkyCadInterfaces.ISkyCadValueHolder.ValueType
    Get
      Return Me.PropertyType
    End Get
  End Property
  Public Property FromRenumberingProcess() As Boolean Implements SkyCadInterfaces.ISkyCadValueHolder.FromRenumberingProcess
    Get
      Return False
    End Get
    Set(ByVal Value As Boolean)
    End Set
  End Property
  Public ReadOnly Property IsWorkIDProperty(ByVal ParentWorkObject As SkyCadWorkObject) As Boolean
    Get
      If ParentWorkObject Is Nothing Then Return False
      ' This is a reference comparison, so only the work object's own WorkIDProperty instance
      ' matches.
      If Me Is ParentWorkObject.WorkIDProperty Then
        Return True
      End If
      Return False
    End Get
  End Property
  Public ReadOnly Property IsCatalogueIDProperty(ByVal ParentWorkObject As SkyCadWorkObject) As Boolean
    Get
      If ParentWorkObject Is Nothing Then Return False
      If Me Is ParentWorkObject.CatalogueIDProperty Then
        Return True
      End If
      Return False
    End Get
  End Property
  Public ReadOnly Property IsVisibleValueHolder() As Boolean Implements SkyCadInterfaces.ISkyCadValueHolder.IsVisibleValueHolder
    Get
      Return Me.IsVisibleProperty
    End Get
  End Property
  Public Property InitialValue() As String
    Get
      ' Reads return the unprocessed text, so queries stored in the initial value are kept as
      ' written.
      Return MyBase.GetSettingByName("Initial value").ValueString(False)
    End Get
    Set(ByVal Value As String)
      MyBase.GetSettingByName("Initial value").ValueString(ProcessQueries:=True) = Value
    End Set
  End Property
  ''' <summary>
  ''' Queries are always processed, and the setter ignores its value.
  ''' </summary>
  Public Property ProcessQueries() As Boolean Implements ISkyCadValueHolder.ProcessQueries
    Get
      Return True
    End Get
    Set(ByVal Value As Boolean)
    End Set
  End Property
  ''' <summary>
  ''' This field does double duty. It caches the setting, and while it is Nothing the boolean
  ''' below is stale and gets re-read on the next access.
  ''' </summary>
  Private _ForceInitialValueAsDefaultValueSetting As SkyCadSetting = Nothing
  Private _CashedForceInitialValueAsDefaultValue As Boolean
  Public Property ForceInitialValueAsDefaultValueSetting() As Boolean
    Get
      If _ForceInitialValueAsDefaultValueSetting Is Nothing Then
        _ForceInitialValueAsDefaultValueSetting = Me.GetSettingByName("Force initial value as default value")
        Select Case True
          Case (_ForceInitialValueAsDefaultValueSetting Is Nothing)
            _CashedForceInitialValueAsDefaultValue = False
          Case (_ForceInitialValueAsDefaultValueSetting.ValueString(True) = cstSkyCadTRUE)
            _CashedForceInitialValueAsDefaultValue = True
          Case Else
            _CashedForceInitialValueAsDefaultValue = False
        End Select
      End If
      Return _CashedForceInitialValueAsDefaultValue
    End Get
    Set(ByVal Value As Boolean)
      ' Writing the current value is a no-op.
      If Value = Me.ForceInitialValueAsDefaultValueSetting Then Exit Property
      _ForceInitialValueAsDefaultValueSetting = Me.GetSettingByName("Force initial value as default value")
      Select Case True
        Case (_ForceInitialValueAsDefaultValueSetting Is Nothing)
          Exit Property
        Case Value
          _ForceInitialValueAsDefaultValueSetting.ValueString(True) = cstSkyCadTRUE
        Case Else
          _ForceInitialValueAsDefaultValueSetting.ValueString(True) = cstSkyCadFALSE
      End Select
      ' Clearing the cached setting makes the next read reload the flag from the value just
      ' written.
      _ForceInitialValueAsDefaultValueSetting = Nothing
    End Set
  End Property
  Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As SkyCadQueryParameters, ByVal QueryResult As SkyCadQueryResult) As SkyCadQueryResult
    Dim StopEvaluation As Boolean = True
    Dim TempList As New List(Of SkyCadObject)
    Select Case BaseQuery
      Case "NAME"
        ' NAME appends to any existing result, separated by QueryParameters.Separator, so
        ' results from several definitions accumulate.
        If QueryResult.ValueString(True).Trim <> "" Then
          QueryResult.ValueString(True) &= QueryParameters.Separator
        End If
        QueryResult.ValueString(True) &= Me.Name
      Case "DISPLAYED"
        Select Case Me.IsVisibleProperty
          ' StopEvaluation is True here, so this branch is taken when the property is visible.
          Case StopEvaluation
            QueryResult.ValueString(True) = cstSkyCadTRUE
          Case Else
            QueryResult.ValueString(True) = cstSkyCadFALSE
        End Select
      Case Else
        QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
    End Select
    Return QueryResult
  End Function
  Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As SkyCadObject) As AllowAsChildStatuses
    ' A definition may be pasted onto any class.
    If TypeOf ObjectToPasteOn Is SkyCadClass Then Return AllowAsChildStatuses.Allow
    Return MyBase.CanPasteOn(ObjectToPasteOn)
  End Function
  ''' <summary>
  ''' This builds the enum names joined by CRLF with no trailing break, for use as the Type
  ''' setting's forced list.
  ''' </summary>
  Public Shared Function GetValueTypesRawList() As String
    Dim Res As String = ""
    For Each CurrType As String In System.Enum.GetNames(GetType(SkyCadSetting.Types))
      If Res <> "" Then Res &= vbCrLf
      Res &= CurrType
    Next
    Return Res
  End Function

#End Region
#Region "Value"
  Public Function GetValue(ByVal Parent As SkyCadObject, Optional ByVal ProcessQuery As Boolean = True) As String Implements SkyCadInterfaces.ISkyCadValueHolder.GetValue
    Dim Res As String = ""
    ' A deleted definition yields an empty value for every object.
    If Me.IsDeleted Then Return ""
    Dim ParentObject As SkyCadWorkObject = TryCast(Parent, SkyCadWorkObject)
    Dim CurrRoutedElement As SkyCadInterfaces.ISkyCadSubRoutedElement = TryCast(ParentObject, SkyCadInterfaces.ISkyCadSubRoutedElement)
    ' On a routed element, LENGTH is always the derived length. Any stored LENGTH property and
    ' the default are both ignored, which is why IsReadOnlyProperty reports it as read-only.
    If CurrRoutedElement IsNot Nothing Then
      If CurrRoutedElement.IsRouted Then
        If Me.Name.Trim.ToUpper = "LENGTH" Then
          Return CurrRoutedElement.DerivedLength.ToString
        End If
      End If
    End If
    Select Case True
      ' A parent that is not a work object has no stored properties, so it always gets an empty
      ' value.
      Case (ParentObject Is Nothing)
        Res = ""
      ' A property stored on the object under CleanName takes precedence over the definition's
      ' default.
      Case ParentObject.ExistingProperties.ContainsKey(Me.CleanName)
        Res = CType(ParentObject.ExistingProperties.Item(Me.CleanName, -1), SkyCadProperty).GetValue(ParentObject, ProcessQuery)
        If ProcessQuery Then Res = SkyCadProperty.EvaluateExpression(Res, Me.ValueType)
      Case Else
        ' With no stored property, the unprocessed default text is evaluated against the
        ' caller's object, so queries in the default resolve per object.
        Select Case ProcessQuery
          Case True
            SkyCadSetting.SharedProcessQueriesForValue(Parent, Me.PropertyDefaultValue(False), Res, True)
            If ProcessQuery Then Res = SkyCadProperty.EvaluateExpression(Res, Me.ValueType)
          Case Else
            Res = Me.PropertyDefaultValue(False)
        End Select
    End Select
    ' Only Integer, Decimal and Measurement values are regionalised, and only when the
    ' regionalised form is numeric. Currency, Angle and Date are returned as evaluated.
    Select Case Me.ValueType
      Case SkyCadSetting.Types.Integer, SkyCadSetting.Types.Decimal, SkyCadSetting.Types.Measurement
        If IsNumeric(SkyCadProperty.GetRegionalisedDecimalValue(Res)) Then Res = SkyCadProperty.GetRegionalisedDecimalValue(Res)
    End Select
    Return Res
  End Function
  Public Overridable Function SetValue(ByVal ParentObject As SkyCadObject, ByVal Value As String, Optional ByVal DisplayUniquenessControlMessage As Boolean = True, Optional ByVal SkipUniquenessControl As Boolean = False) As ISkyCadValueHolder Implements ISkyCadValueHolder.SetValue
    Dim CurrWorkObject As SkyCadWorkObject = TryCast(ParentObject, SkyCadWorkObject)
    If CurrWorkObject Is Nothing Then Return Nothing
    Dim CurrProperty As SkyCadProperty = TryCast(CurrWorkObject.ExistingProperties.Item(Me.CleanName, -1), SkyCadProperty)
    Select Case True
      Case (CurrProperty IsNot Nothing)
        CurrProperty.SetValue(CurrWorkObject, Value, DisplayUniquenessControlMessage, SkipUniquenessControl)
        Me.Raise_ValueHolderChanged(ParentObject)
        Return CType(CurrProperty.RefreshObject, SkyCadProperty)
      ' No property is created when the value equals the unprocessed default text. In that case
      ' nothing is stored and no change event is raised.
      Case (Value = Me.PropertyDefaultValue(False))
        Return Nothing
      Case Else
        ' The first non-default value creates the property on the object, and the change event
        ' follows the write.
        Dim NewProperty As SkyCadProperty = SkyCadProperty.CreateProperty(CurrWorkObject, Me)
        NewProperty.SetValue(CurrWorkObject, Value, DisplayUniquenessControlMessage, SkipUniquenessControl)
        Me.Raise_ValueHolderChanged(ParentObject)
        Return NewProperty
    End Select
  End Function
  ''' <summary>
  ''' With no stored property on the object, there is nothing to reset.
  ''' </summary>
  Public Sub ResetValueForRenumbering(ByVal ParentObject As SkyCadObject) Implements SkyCadInterfaces.ISkyCadValueHolder.ResetValueForRenumbering
    Dim ParentWorkObject As SkyCadWorkObject = TryCast(ParentObject, SkyCadWorkObject)
    If ParentWorkObject Is Nothing Then Return
    Dim CurrProperty As SkyCadProperty = TryCast(ParentWorkObject.ExistingProperties.Item(Me.CleanName, -1), SkyCadProperty)
    If CurrProperty Is Nothing Then Return
    CurrProperty.ResetValueForRenumbering(ParentObject)
  End Sub
  Public Function ShouldPropertyBeShownInTreeView(ByVal ParentWorkObject As SkyCadWorkObject) As Boolean
    If ParentWorkObject Is Nothing Then Return False
    Select Case True
      Case Not Me.IsVisibleProperty
        Return False
      ' Context-priority properties are hidden on root objects.
      Case (ParentWorkObject.IsRootObject AndAlso Me.Priority = Priorities.Context)
        Return False
      Case Else
        Return True
    End Select
  End Function
  Public Overrides Function ReadObjectSnapShot(ByVal ObjectSnapShot As SkyCADSnapShot, ByVal SkyCadMagic As Boolean, Optional ByVal ForLoadOrCopy As Boolean = False, Optional ByVal LoadedSkyCadBaseObjects As SkyCadDictionary = Nothing, Optional ByRef CurrentEnvironment As SkyCadEnvironment = Nothing, Optional ByVal ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As SkyCadDictionary = Nothing) As SkyCADSnapShot
    Return MyBase.ReadObjectSnapShot(ObjectSnapShot, SkyCadMagic, ForLoadOrCopy, LoadedSkyCadBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)
  End Function
  Public Overrides Sub Upgrade()
    MyBase.Upgrade()
    ' This ensures loaded definitions carry the Initial value setting that InitialValue and
    ' PropertyDefaultValue read.
    Me.AddSetting("Initial value", SkyCadSetting.Types.PropertyInitialValue, "", False, False, True, False)
    ' Definitions needing the 1.1.43 upgrade get the same unprocessed List handling that new
    ' definitions set in DefineSystemSettings.
    If Me.RootObject.ShouldUpgrade("1.1.43") Then
      Dim Setting As SkyCadSetting = GetSettingByName("List")
      If Setting IsNot Nothing Then Setting.ProcessQueries = False
    End If
  End Sub
  Public Function GetClonedPropertyDefinition(ParentClass As SkyCadClass) As SkyCadPropertyDefinition
    ' Cloning returns Nothing if the target class already has a definition with this clean name.
    If ParentClass.SpecificPropertyDefinitions.ContainsKey(Me.CleanName) Then Return Nothing
    ' The default is passed with queries evaluated, so the clone receives the resolved text,
    ' together with this definition's ObjectID.
    Dim ClonedPropertyDefinition As SkyCadPropertyDefinition = ParentClass.AddPropertyDefinition(Me.Name, Me.PropertyType, Me.PropertyDefaultValue(True), MyBase.IsSystem, MyBase.[ReadOnly], False, Me.ObjectID)
    If ClonedPropertyDefinition Is Nothing Then Return Nothing
    For Each CurrSetting As SkyCadSetting In Me.Settings.List
      ' Every setting whose value differs from Name is copied as raw text. This also skips any
      ' other setting whose value equals the name.
      If CurrSetting.ValueString(True) <> Me.Name Then
        ClonedPropertyDefinition.AddSetting(CurrSetting.Name, CurrSetting.ValueType, CurrSetting.ValueString(False), CurrSetting.[ReadOnly], True, CurrSetting.Displayed, False)
      End If
    Next
    Return ClonedPropertyDefinition
  End Function
#End Region
  Public Event ValueHolderChanged(ParentObject As SkyCadObject) Implements ISkyCadValueHolder.ValueHolderChanged
  Public Sub Raise_ValueHolderChanged(ParentObject As SkyCadObject)
    RaiseEvent ValueHolderChanged(ParentObject)
  End Sub
  ''' <summary>
  ''' After deletion, the open views refresh the property display for the parent class.
  ''' </summary>
  Private Sub SkyCadPropertyDefinition_ObjectDeleted(SourceObject As SkyCadObject) Handles Me.ObjectDeleted
    For Each CurrUI As SkyCadInterfaces.ISkyCadUI In Session.OpenedUIs
      CurrUI.UpdateAllWorkObjectPropertyDisplay(ParentClass)
    Next
  End Sub
  Private Sub SkyCadPropertyDefinition_ObjectValueChanged(SourceObject As SkyCadObject, ValueHolder As ISkyCadValueHolder) Handles Me.ObjectValueChanged
    ' The parent class cache is reset before the views refresh, so they show the changed
    ' definition.
    If ParentClass IsNot Nothing Then ParentClass.ResetCashedValues(False, Nothing)
    For Each CurrUI As SkyCadInterfaces.ISkyCadUI In Session.OpenedUIs
      CurrUI.UpdateAllWorkObjectPropertyDisplay(ParentClass)
    Next
    If ValueHolder IsNot Nothing Then
      ' Changing Type clears the initial value, so text entered for the previous type is not
      ' kept.
      If ValueHolder.Name = "Type" Then Me.InitialValue = ""
    End If
  End Sub
  Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
    ' If the base reset returns False, this object's own cache is left untouched.
    If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
    ' Dropping the cached setting forces ForceInitialValueAsDefaultValueSetting to re-read its
    ' value after any cache reset.
    _ForceInitialValueAsDefaultValueSetting = Nothing
    Return True
  End Function
End Class
