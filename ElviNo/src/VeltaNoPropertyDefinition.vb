' Describes one property of a class and resolves that property's value on individual work objects.
' Every attribute of the definition (name, type, list, visibility, priority, default value and so
' on) is stored as a named setting created in DefineSystemSettings and read back through
' GetSettingByName. Value reads and writes go through the work object's ExistingProperties, keyed
' by CleanName. When no stored property exists, reads fall back to the default value, and writes
' create a property only when the value differs from that default. A cached flag for the
' force-initial-value setting is cleared by its setter and by ResetCashedValues. Deletion and
' value-change events refresh every opened UI for the parent class.
Imports WW

Partial Public Class VeltaNoPropertyDefinition
  Inherits VeltaNoObject
  Implements IVeltaNoValueHolder

  ''' <summary>
  ''' Passes only the flag to the base constructor: no parent, no session registration and no
  ''' child-added event.
  ''' </summary>
  Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
    MyBase.New(BlankCreationFlag)
  End Sub
  ''' <summary>
  ''' Registers the new object as the session's last created object, raises child-added on the
  ''' parent unless FromDerivedClass is set, then resets the parent's cached values without
  ''' recursing. Parent is dereferenced, so it must not be Nothing.
  ''' </summary>
  Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ObjectID As String = "")
    MyBase.New(Parent, IsSystem, [ReadOnly], True, Nothing, False, ObjectID)
    If MyBase.Session IsNot Nothing Then MyBase.Session.LastCreatedObject = Me
    If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    Parent.ResetCashedValues(False, Nothing)
  End Sub
  Public Sub New(ByVal Parent As VeltaNoObject, ByVal Name As String, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ObjectID As String = "")
    ' Passes FromDerivedClass True so the main constructor stays silent, and child-added is raised
    ' below only once Name is assigned, so handlers see a named definition.
    Me.New(Parent, False, False, True, ObjectID)
    Me.Name = Name
    If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
  End Sub
  Public Sub New(ByVal Parent As VeltaNoClass, ByVal ListType As VeltaNoSetting.ListTypes, ByVal RawList As String, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False)
    ' Passes FromDerivedClass False, so child-added is raised before the list type and list text
    ' are assigned.
    Me.New(CType(Parent, VeltaNoObject), IsSystem, [ReadOnly], False, "")
    Me.PropertyListType = ListType
    Me.PropertyRawList(False, Nothing) = RawList
  End Sub

  ''' <summary>
  ''' The setting names added here are the keys that every accessor below looks up. Many accessors
  ''' dereference the lookup result without a check, so renaming a setting here breaks them with a
  ''' NullReferenceException.
  ''' </summary>
  Protected Overrides Sub DefineSystemSettings()
    MyBase.DefineSystemSettings()
    Me.AddSetting("Name", VeltaNoSetting.Types.Text, "", False, False, True, False)
    Me.AddSetting("Description", VeltaNoSetting.Types.Text, "", False, False, True, False)
    Me.AddSetting("Owner", VeltaNoSetting.Types.Text, "<r:GetParent.GetParent.DisplayedLabel>", True, True, True, False)
    ' The allowed types are the enum names joined by GetValueTypesRawList, with "Text" as the
    ' default.
    Me.AddSetting("Type", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, GetValueTypesRawList, "Text", False, True, True, False)
    Me.AddSetting("ListType", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, "None" & vbCrLf & "Proposed" & vbCrLf & "Forced", cstMappingOperationNone, False, False, True, False)
    Dim Setting As VeltaNoSetting = Me.AddSetting("List", VeltaNoSetting.Types.Text, "", False, False, True, False)
    ' Query processing is switched off for List; Upgrade applies the same switch to definitions
    ' loaded from older data.
    Setting.ProcessQueries = False
    Me.AddSetting("Visible", VeltaNoSetting.Types.Boolean, cstVeltaNoTRUE, False, False, True, False)
    Me.AddSetting("Read Only", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True, False)
    Me.AddSetting("Priority", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, cstPriorities, cstPriorityCatalogue, False, False, True, False)
    Me.AddSetting("Default Value", VeltaNoSetting.Types.Text, "", False, False, False, False)
    Me.AddSetting("Configurable", VeltaNoSetting.Types.Boolean, cstVeltaNoTRUE, False, False, True, False)
    Me.AddSetting("Mapping operation", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, cstMappingOperations, cstMappingOperationNone, False, False, True, False)
    Me.AddSetting("Root query", VeltaNoSetting.Types.Text, "", False, False, True, False)
    Me.AddSetting("Explorer query name", VeltaNoSetting.Types.Text, "", False, False, True, False)
    Me.AddSetting("Initial value", VeltaNoSetting.Types.PropertyInitialValue, "", False, False, True, False)
    Me.AddSetting("Force initial value as default value", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True, False)
  End Sub

#Region "Specific"
  Public ReadOnly Property ParentClass() As VeltaNoClass
    Get
      ' Returns Nothing when the parent is not a VeltaNoClass.
      Return TryCast(MyBase.Parent(False), VeltaNoClass)
    End Get
  End Property
  Public Property Name() As String
    Get
      Dim CurrSetting As VeltaNoSetting = MyBase.GetSettingByName("Name")
      ' Only the getter tolerates a missing Name setting; the setter dereferences the lookup
      ' directly.
      If CurrSetting Is Nothing Then Return Nothing
      Return CurrSetting.ValueString(True)
    End Get
    Set(ByVal Value As String)
      MyBase.GetSettingByName("Name").ValueString(True) = Value
    End Set
  End Property
  Public Property PropertyConfigurable() As Boolean
    Get
      ' The stored text is trimmed and upper-cased before comparison, and any text that does not
      ' equal cstVeltaNoTRUE, including an empty string, reads as False.
      Select Case MyBase.GetSettingByName("Configurable").ValueString(True).Trim.ToUpper
        Case cstVeltaNoTRUE
          Return True
        Case Else
          Return False
      End Select
    End Get
    Set(ByVal Value As Boolean)
      Select Case Value
        Case True
          MyBase.GetSettingByName("Configurable").ValueString(True) = cstVeltaNoTRUE
        Case Else
          MyBase.GetSettingByName("Configurable").ValueString(True) = cstVeltaNoFALSE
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
  Public Property PropertyType() As VeltaNoSetting.Types
    Get
      Try
        ' Enum.Parse turns the stored name back into the enum; for example, "Decimal" gives
        ' Types.Decimal, while empty or unknown text throws and falls back to Text.
        Return CType(System.Enum.Parse(GetType(VeltaNoSetting.Types), MyBase.GetSettingByName("Type").ValueString(True)), VeltaNoSetting.Types)
      Catch ex As Exception
        Return VeltaNoSetting.Types.Text
      End Try
    End Get
    Set(ByVal Value As VeltaNoSetting.Types)
      MyBase.GetSettingByName("Type").ValueString(True) = Value.ToString
    End Set
  End Property
  Public Property PropertyListType() As VeltaNoSetting.ListTypes
    Get
      Try
        ' Same parsing as PropertyType, but unreadable text gives None, so the list is then
        ' treated as not restricted.
        Return CType(System.Enum.Parse(GetType(VeltaNoSetting.ListTypes), MyBase.GetSettingByName("ListType").ValueString(True)), VeltaNoSetting.ListTypes)
      Catch ex As Exception
        Return VeltaNoSetting.ListTypes.None
      End Try
    End Get
    Set(ByVal Value As VeltaNoSetting.ListTypes)
      MyBase.GetSettingByName("ListType").ValueString(True) = Value.ToString
    End Set
  End Property
  Public Property PropertyRawList(Optional ByVal ProcessQuery As Boolean = False, Optional ByVal ReferencedParent As VeltaNoObject = Nothing) As String
    Get
      Dim Res As String = ""
      ' With a referenced parent, the unprocessed list text is resolved through the shared query
      ' processor against that object and ProcessQuery is ignored; otherwise the setting itself
      ' processes queries only when asked.
      If ReferencedParent IsNot Nothing Then
        VeltaNoSetting.SharedProcessQueriesForValue(ReferencedParent, MyBase.GetSettingByName("List").ValueString(False), Res, True)
      Else
        Res = MyBase.GetSettingByName("List").ValueString(ProcessQuery)
      End If
      Return Res
    End Get
    Set(ByVal Value As String)
      MyBase.GetSettingByName("List").ValueString(True) = Value
    End Set
  End Property
  Public ReadOnly Property PropertyList(ByVal ReferencedParent As VeltaNoObject) As List(Of String)
    Get
      Dim Res As New List(Of String)
      ' Split on CRLF never returns an empty list: empty raw text gives one empty entry, and a
      ' trailing line break gives a trailing empty entry.
      For Each CurrObjectID As String In Split(Me.PropertyRawList(ReferencedParent:=ReferencedParent), vbCrLf)
        Res.Add(CurrObjectID)
      Next
      Return Res
    End Get
  End Property
  Public Property IsVisibleProperty() As Boolean
    Get
      Dim Setting As VeltaNoSetting = MyBase.GetSettingByName("Visible")
      If Setting Is Nothing Then Return False
      ' Branches are tested in order: TRUE gives True, FALSE gives False, and any other text also
      ' gives True, so only an explicit FALSE hides the property. A missing setting gives False.
      Select Case True
        Case (Setting.ValueString(True).Trim.ToUpper = cstVeltaNoTRUE)
          Return True
        Case (Setting.ValueString(True).Trim.ToUpper = cstVeltaNoFALSE)
          Return False
        Case Else
          Return True
      End Select
    End Get
    Set(ByVal Value As Boolean)
      Dim Setting As VeltaNoSetting = MyBase.GetSettingByName("Visible")
      If Setting Is Nothing Then Exit Property
      MyBase.GetSettingByName("Visible").ValueString(True) = Value.ToString
    End Set
  End Property
  Public Property IsReadOnlyProperty(ByVal ReferenceParentWorkObject As VeltaNoWorkObject) As Boolean
    Get
      ' On a routed element, a property named LENGTH (case-insensitive) is always read-only,
      ' matching GetValue, which returns the derived length for it.
      If TypeOf ReferenceParentWorkObject Is VeltaNoInterfaces.IVeltaNoSubRoutedElement Then
        If CType(ReferenceParentWorkObject, VeltaNoInterfaces.IVeltaNoSubRoutedElement).IsRouted Then
          If Me.Name.Trim.ToUpper = "LENGTH" Then
            Return True
          End If
        End If
      End If
      ' Compares against the literal TRUE and FALSE after trimming and upper-casing, so the
      ' "True"/"False" written by the setter are recognised. Any other text falls through to
      ' read-only.
      Select Case MyBase.GetSettingByName("Read Only").ValueString(True).Trim.ToUpper
        Case "TRUE"
          Return True
        Case "FALSE"
          Return False
      End Select
      Return True
    End Get
    Set(ByVal Value As Boolean)
      MyBase.GetSettingByName("Read Only").ValueString(True) = Value.ToString
    End Set
  End Property
  Public Property Priority() As Priorities
    Get
      ' Only the catalogue constant, compared case-insensitively, maps to Catalogue; empty or
      ' unknown text maps to Context.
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
      ' Unrecognised text maps to None. Equal is stored and matched as the literal "=", which
      ' ToUpper leaves unchanged.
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
        Dim CurrSetting As VeltaNoSetting = Nothing
        ' The cached force flag decides whether the Initial value setting or the Default Value
        ' setting supplies the default.
        If Me.ForceInitialValueAsDefaultValueSetting Then
          CurrSetting = MyBase.GetSettingByName("Initial value")
        Else
          CurrSetting = MyBase.GetSettingByName("Default Value")
        End If
        If CurrSetting IsNot Nothing Then Res = CurrSetting.ValueString(ProcessQuery)
        ' A blank default gets a type-specific fallback: Color becomes white's ARGB as a decimal
        ' string ("-1"), and Integer, Decimal, Currency, Measurement and Angle become "0". Other
        ' types, Date included, stay blank.
        If Res.Trim = "" Then
          Select Case Me.ValueType
            Case VeltaNoSetting.Types.Color
              Res = System.Drawing.Color.White.ToArgb.ToString
            Case VeltaNoSetting.Types.Integer, VeltaNoSetting.Types.Decimal, VeltaNoSetting.Types.Currency, VeltaNoSetting.Types.Measurement, VeltaNoSetting.Types.Angle
              Res = "0"
          End Select
        End If
        Return Res
      Catch ex As Exception
        ' Any exception during lookup or processing yields an empty string instead of propagating.
        Return ""
      End Try
    End Get
    Set(ByVal Value As String)
      ' The setter always writes the Default Value setting, even when the getter is reading
      ' Initial value because of the force flag.
      Dim CurrSetting As VeltaNoSetting = MyBase.GetSettingByName("Default Value")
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
      ' Date counts as numerical here, although the default-value fallback above gives it no "0".
      Select Case Me.PropertyType
        Case VeltaNoSetting.Types.Integer, VeltaNoSetting.Types.Decimal, VeltaNoSetting.Types.Currency, VeltaNoSetting.Types.Date, VeltaNoSetting.Types.Measurement, VeltaNoSetting.Types.Angle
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
      ' CleanName is the key into a work object's ExistingProperties, so renaming a definition
      ' changes which stored property GetValue and SetValue find.
      If Me.Name Is Nothing Then Return ""
      Return VeltaNoSetting.GetCleanName(Me.Name)
    End Get
  End Property
  Public Overloads ReadOnly Property DisplayedValue(ByVal ParentObject As VeltaNoObject, Optional ByVal ProcessQuery As Boolean = True) As String
    Get
      Select Case ProcessQuery
        Case True
          ' With processing, the value is formatted for its type by GetDisplayedValue; without it,
          ' the raw value is returned unformatted.
          Return VeltaNoSetting.GetDisplayedValue(Me.GetValue(ParentObject, ProcessQuery), Me.ValueType, Nothing, True)
        Case Else
          Return Me.GetValue(ParentObject, ProcessQuery)
      End Select
    End Get
  End Property
  Public Overrides ReadOnly Property Environment(Optional ByVal LoadIfEmpty As Boolean = True) As VeltaNoEnvironment
    Get
      Return MyBase.Environment(LoadIfEmpty)
    End Get
  End Property
  Public ReadOnly Property List(ByVal ParentObject As VeltaNoObject) As System.Collections.Generic.List(Of String) Implements VeltaNoInterfaces.IVeltaNoValueHolder.List
    Get
      Return Me.PropertyList(ParentObject)
    End Get
  End Property
  Public Property ListType() As VeltaNoSetting.ListTypes Implements VeltaNoInterfaces.IVeltaNoValueHolder.ListType
    Get
      Return Me.PropertyListType
    End Get
    Set(ByVal Value As VeltaNoSetting.ListTypes)
      Me.PropertyListType = Value
    End Set
  End Property
  Public ReadOnly Property QueryResults() As System.Collections.Generic.List(Of VeltaNoQueryResult) Implements VeltaNoInterfaces.IVeltaNoValueHolder.QueryResults
    Get
      ' Always returns Nothing, so callers of the interface must handle a missing result list.
      Return Nothing
    End Get
  End Property
  Public Property RawList(Optional ByVal ProcessQuery As Boolean = True) As String Implements VeltaNoInterfaces.IVeltaNoValueHolder.RawList
    Get
      ' Unlike PropertyRawList, the interface getter processes queries by default.
      Return Me.PropertyRawList(ProcessQuery)
    End Get
    Set(ByVal Value As String)
      Me.PropertyRawList(False, Nothing) = Value
    End Set
  End Property
  ''' <summary>
  ''' Intentionally empty for definitions.
  ''' </summary>
  Public Sub ResetValue(ByVal NewQueryResult As VeltaNoQueryResult) Implements VeltaNoInterfaces.IVeltaNoValueHolder.ResetValue
  End Sub
  Public ReadOnly Property ValueCanBeTypedIn() As Boolean Implements VeltaNoInterfaces.IVeltaNoValueHolder.ValueCanBeTypedIn
    Get
      ' A forced list never allows typing. Otherwise only Integer, Decimal, Date, Text,
      ' Measurement and Angle allow it, so Currency, Color and Boolean values must be picked.
      Select Case Me.ListType
        Case VeltaNoSetting.ListTypes.Forced
          Return False
        Case Else
          Select Case Me.ValueType
            Case VeltaNoSetting.Types.Integer, VeltaNoSetting.Types.Decimal, VeltaNoSetting.Types.Date, VeltaNoSetting.Types.Text, VeltaNoSetting.Types.Measurement, VeltaNoSetting.Types.Angle
              Return True
            Case Else
              Return False
          End Select
      End Select
    End Get
  End Property
  Public ReadOnly Property ValueType() As VeltaNoSetting.Types Implements VeltaNoInterfaces.IVeltaNoValueHolder.ValueType
    Get
      Return Me.PropertyType
    End Get
  End Property
  Public Property FromRenumberingProcess() As Boolean Implements VeltaNoInterfaces.IVeltaNoValueHolder.FromRenumberingProcess
    Get
      ' Always False; the setter discards its value.
      Return False
    End Get
    Set(ByVal Value As Boolean)
    End Set
  End Property
  Public ReadOnly Property IsWorkIDProperty(ByVal ParentWorkObject As VeltaNoWorkObject) As Boolean
    Get
      If ParentWorkObject Is Nothing Then Return False
      ' Uses reference identity, so an equal but distinct definition object does not count as the
      ' work ID property.
      If Me Is ParentWorkObject.WorkIDProperty Then
        Return True
      End If
      Return False
    End Get
  End Property
  Public ReadOnly Property IsCatalogueIDProperty(ByVal ParentWorkObject As VeltaNoWorkObject) As Boolean
    Get
      If ParentWorkObject Is Nothing Then Return False
      If Me Is ParentWorkObject.CatalogueIDProperty Then
        Return True
      End If
      Return False
    End Get
  End Property
  Public ReadOnly Property IsVisibleValueHolder() As Boolean Implements VeltaNoInterfaces.IVeltaNoValueHolder.IsVisibleValueHolder
    Get
      Return Me.IsVisibleProperty
    End Get
  End Property
  Public Property InitialValue() As String
    Get
      ' Reads the stored text without processing queries, whereas the setter writes with
      ' processing enabled.
      Return MyBase.GetSettingByName("Initial value").ValueString(False)
    End Get
    Set(ByVal Value As String)
      MyBase.GetSettingByName("Initial value").ValueString(ProcessQueries:=True) = Value
    End Set
  End Property
  Public Property ProcessQueries() As Boolean Implements IVeltaNoValueHolder.ProcessQueries
    Get
      ' Always True; the setter discards its value.
      Return True
    End Get
    Set(ByVal Value As Boolean)
    End Set
  End Property
  ''' <summary>
  ''' Doubles as the "cache filled" marker. When the setting lookup returns Nothing, the field stays
  ''' Nothing and the next read searches again.
  ''' </summary>
  Private _ForceInitialValueAsDefaultValueSetting As VeltaNoSetting = Nothing
  Private _CashedForceInitialValueAsDefaultValue As Boolean
  Public Property ForceInitialValueAsDefaultValueSetting() As Boolean
    Get
      If _ForceInitialValueAsDefaultValueSetting Is Nothing Then
        _ForceInitialValueAsDefaultValueSetting = Me.GetSettingByName("Force initial value as default value")
        Select Case True
          Case (_ForceInitialValueAsDefaultValueSetting Is Nothing)
            _CashedForceInitialValueAsDefaultValue = False
          ' Compares the raw value exactly, without the trimming and upper-casing the other
          ' boolean readers use.
          Case (_ForceInitialValueAsDefaultValueSetting.ValueString(True) = cstVeltaNoTRUE)
            _CashedForceInitialValueAsDefaultValue = True
          Case Else
            _CashedForceInitialValueAsDefaultValue = False
        End Select
      End If
      Return _CashedForceInitialValueAsDefaultValue
    End Get
    Set(ByVal Value As Boolean)
      ' Does nothing when the value equals the current cached value, then writes the setting and
      ' clears the reference so the next read re-reads it.
      If Value = Me.ForceInitialValueAsDefaultValueSetting Then Exit Property
      _ForceInitialValueAsDefaultValueSetting = Me.GetSettingByName("Force initial value as default value")
      Select Case True
        Case (_ForceInitialValueAsDefaultValueSetting Is Nothing)
          Exit Property
        Case Value
          _ForceInitialValueAsDefaultValueSetting.ValueString(True) = cstVeltaNoTRUE
        Case Else
          _ForceInitialValueAsDefaultValueSetting.ValueString(True) = cstVeltaNoFALSE
      End Select
      _ForceInitialValueAsDefaultValueSetting = Nothing
    End Set
  End Property
  Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
    Dim StopEvaluation As Boolean = True
    Dim TempList As New List(Of VeltaNoObject)
    ' BaseQuery is matched literally. NAME appends the name, adding QueryParameters.Separator only
    ' when the result is already non-blank: with "A", separator ";" and name "B", the result is
    ' "A;B". DISPLAYED overwrites the result, and any other query goes to the base class.
    Select Case BaseQuery
      Case "NAME"
        If QueryResult.ValueString(True).Trim <> "" Then
          QueryResult.ValueString(True) &= QueryParameters.Separator
        End If
        QueryResult.ValueString(True) &= Me.Name
      Case "DISPLAYED"
        Select Case Me.IsVisibleProperty
          ' StopEvaluation holds True, so this branch matches a visible property.
          Case StopEvaluation
            QueryResult.ValueString(True) = cstVeltaNoTRUE
          Case Else
            QueryResult.ValueString(True) = cstVeltaNoFALSE
        End Select
      Case Else
        QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
    End Select
    Return QueryResult
  End Function
  Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses
    ' Any class accepts a pasted definition; every other target is left to the base rule.
    If TypeOf ObjectToPasteOn Is VeltaNoClass Then Return AllowAsChildStatuses.Allow
    Return MyBase.CanPasteOn(ObjectToPasteOn)
  End Function
  Public Shared Function GetValueTypesRawList() As String
    Dim Res As String = ""
    ' Enum names are joined by CRLF with no trailing break, so the Type setting's forced list
    ' contains exactly the enum's names.
    For Each CurrType As String In System.Enum.GetNames(GetType(VeltaNoSetting.Types))
      If Res <> "" Then Res &= vbCrLf
      Res &= CurrType
    Next
    Return Res
  End Function

#End Region
#Region "Value"
  Public Function GetValue(ByVal Parent As VeltaNoObject, Optional ByVal ProcessQuery As Boolean = True) As String Implements VeltaNoInterfaces.IVeltaNoValueHolder.GetValue
    Dim Res As String = ""
    ' A deleted definition reports an empty value for every parent.
    If Me.IsDeleted Then Return ""
    Dim ParentObject As VeltaNoWorkObject = TryCast(Parent, VeltaNoWorkObject)
    ' For a routed parent, LENGTH returns the element's derived length directly, skipping stored
    ' properties and the numeric normalisation at the end.
    Dim CurrRoutedElement As VeltaNoInterfaces.IVeltaNoSubRoutedElement = TryCast(ParentObject, VeltaNoInterfaces.IVeltaNoSubRoutedElement)
    If CurrRoutedElement IsNot Nothing Then
      If CurrRoutedElement.IsRouted Then
        If Me.Name.Trim.ToUpper = "LENGTH" Then
          Return CurrRoutedElement.DerivedLength.ToString
        End If
      End If
    End If
    ' There are three outcomes. Without a work object the value is blank. With a stored property,
    ' that property supplies the value, which is evaluated as an expression when processing.
    ' Otherwise the raw default is used, resolved against the caller's Parent only when
    ' processing.
    Select Case True
      Case (ParentObject Is Nothing)
        Res = ""
      Case ParentObject.ExistingProperties.ContainsKey(Me.CleanName)
        Res = CType(ParentObject.ExistingProperties.Item(Me.CleanName, -1), VeltaNoProperty).GetValue(ParentObject, ProcessQuery)
        If ProcessQuery Then Res = VeltaNoProperty.EvaluateExpression(Res, Me.ValueType)
      Case Else
        Select Case ProcessQuery
          Case True
            ' The default is fetched unprocessed so its queries are resolved against Parent rather
            ' than against this definition.
            VeltaNoSetting.SharedProcessQueriesForValue(Parent, Me.PropertyDefaultValue(False), Res, True)
            If ProcessQuery Then Res = VeltaNoProperty.EvaluateExpression(Res, Me.ValueType)
          Case Else
            Res = Me.PropertyDefaultValue(False)
        End Select
    End Select
    ' For Integer, Decimal and Measurement, the regionalised form replaces the value only when it
    ' is numeric; otherwise the value is returned unchanged.
    Select Case Me.ValueType
      Case VeltaNoSetting.Types.Integer, VeltaNoSetting.Types.Decimal, VeltaNoSetting.Types.Measurement
        If IsNumeric(VeltaNoProperty.GetRegionalisedDecimalValue(Res)) Then Res = VeltaNoProperty.GetRegionalisedDecimalValue(Res)
    End Select
    Return Res
  End Function
  ''' <summary>
  ''' Returns the property now holding the value, or Nothing when the parent is not a work object,
  ''' or when no property exists and the value equals the default. Values equal to the default
  ''' therefore create no stored property, and the change event is raised only when a property is
  ''' written.
  ''' </summary>
  Public Overridable Function SetValue(ByVal ParentObject As VeltaNoObject, ByVal Value As String, Optional ByVal DisplayUniquenessControlMessage As Boolean = True, Optional ByVal SkipUniquenessControl As Boolean = False) As IVeltaNoValueHolder Implements IVeltaNoValueHolder.SetValue
    Dim CurrWorkObject As VeltaNoWorkObject = TryCast(ParentObject, VeltaNoWorkObject)
    If CurrWorkObject Is Nothing Then Return Nothing
    Dim CurrProperty As VeltaNoProperty = TryCast(CurrWorkObject.ExistingProperties.Item(Me.CleanName, -1), VeltaNoProperty)
    Select Case True
      Case (CurrProperty IsNot Nothing)
        CurrProperty.SetValue(CurrWorkObject, Value, DisplayUniquenessControlMessage, SkipUniquenessControl)
        Me.Raise_ValueHolderChanged(ParentObject)
        ' Returns the refreshed property object rather than the instance that was just written.
        Return CType(CurrProperty.RefreshObject, VeltaNoProperty)
      ' Exact, case-sensitive comparison with the unprocessed default: with default "0" and no
      ' stored property, setting "0" stores nothing and returns Nothing.
      Case (Value = Me.PropertyDefaultValue(False))
        Return Nothing
      Case Else
        Dim NewProperty As VeltaNoProperty = VeltaNoProperty.CreateProperty(CurrWorkObject, Me)
        NewProperty.SetValue(CurrWorkObject, Value, DisplayUniquenessControlMessage, SkipUniquenessControl)
        Me.Raise_ValueHolderChanged(ParentObject)
        Return NewProperty
    End Select
  End Function
  ''' <summary>
  ''' Acts only on a work object that already stores a property for this definition.
  ''' </summary>
  Public Sub ResetValueForRenumbering(ByVal ParentObject As VeltaNoObject) Implements VeltaNoInterfaces.IVeltaNoValueHolder.ResetValueForRenumbering
    Dim ParentWorkObject As VeltaNoWorkObject = TryCast(ParentObject, VeltaNoWorkObject)
    If ParentWorkObject Is Nothing Then Return
    Dim CurrProperty As VeltaNoProperty = TryCast(ParentWorkObject.ExistingProperties.Item(Me.CleanName, -1), VeltaNoProperty)
    If CurrProperty Is Nothing Then Return
    CurrProperty.ResetValueForRenumbering(ParentObject)
  End Sub
  ''' <summary>
  ''' Hidden definitions never show. On a root object, Context-priority definitions are also hidden,
  ''' so only Catalogue-priority ones appear there.
  ''' </summary>
  Public Function ShouldPropertyBeShownInTreeView(ByVal ParentWorkObject As VeltaNoWorkObject) As Boolean
    If ParentWorkObject Is Nothing Then Return False
    Select Case True
      Case Not Me.IsVisibleProperty
        Return False
      Case (ParentWorkObject.IsRootObject AndAlso Me.Priority = Priorities.Context)
        Return False
      Case Else
        Return True
    End Select
  End Function
  Public Overrides Function ReadObjectSnapShot(ByVal ObjectSnapShot As VeltaNoSnapShot, ByVal VeltaNoMagic As Boolean, Optional ByVal ForLoadOrCopy As Boolean = False, Optional ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, Optional ByVal ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot
    ' Adds no behaviour of its own to snapshot reading.
    Return MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)
  End Function
  Public Overrides Sub Upgrade()
    MyBase.Upgrade()
    ' Gives definitions loaded from older data the Initial value setting, which
    ' DefineSystemSettings creates for new ones.
    Me.AddSetting("Initial value", VeltaNoSetting.Types.PropertyInitialValue, "", False, False, True, False)
    ' Gated by the root's upgrade check for the given version string.
    If Me.RootObject.ShouldUpgrade("1.1.43") Then
      Dim Setting As VeltaNoSetting = GetSettingByName("List")
      If Setting IsNot Nothing Then Setting.ProcessQueries = False
    End If
  End Sub
  ''' <summary>
  ''' Returns Nothing when the target class already has a specific definition with the same
  ''' CleanName, or when adding one fails. The default value is passed after query processing, while
  ''' the settings below are copied raw.
  ''' </summary>
  Public Function GetClonedPropertyDefinition(ParentClass As VeltaNoClass) As VeltaNoPropertyDefinition
    If ParentClass.SpecificPropertyDefinitions.ContainsKey(Me.CleanName) Then Return Nothing
    Dim ClonedPropertyDefinition As VeltaNoPropertyDefinition = ParentClass.AddPropertyDefinition(Me.Name, Me.PropertyType, Me.PropertyDefaultValue(True), MyBase.IsSystem, MyBase.[ReadOnly], False, Me.ObjectID)
    If ClonedPropertyDefinition Is Nothing Then Return Nothing
    For Each CurrSetting As VeltaNoSetting In Me.Settings.List
      ' Every setting other than Name is copied as raw text.
      If CurrSetting.Name <> "Name" Then
        ' Name is skipped because AddPropertyDefinition has already set it on the clone.
        ClonedPropertyDefinition.AddSetting(CurrSetting.Name, CurrSetting.ValueType, CurrSetting.ValueString(False), CurrSetting.[ReadOnly], True, CurrSetting.Displayed, False)
      End If
    Next
    Return ClonedPropertyDefinition
  End Function
#End Region
  Public Event ValueHolderChanged(ParentObject As VeltaNoObject) Implements IVeltaNoValueHolder.ValueHolderChanged
  ''' <summary>
  ''' Public so that SetValue, and other code holding the definition, can raise the interface event.
  ''' </summary>
  Public Sub Raise_ValueHolderChanged(ParentObject As VeltaNoObject)
    RaiseEvent ValueHolderChanged(ParentObject)
  End Sub
  ''' <summary>
  ''' After deletion, every opened UI refreshes its property display for the parent class.
  ''' </summary>
  Private Sub VeltaNoPropertyDefinition_ObjectDeleted(SourceObject As VeltaNoObject) Handles Me.ObjectDeleted
    For Each CurrUI As VeltaNoInterfaces.IVeltaNoUI In Session.OpenedUIs
      CurrUI.UpdateAllWorkObjectPropertyDisplay(ParentClass)
    Next
  End Sub
  Private Sub VeltaNoPropertyDefinition_ObjectValueChanged(SourceObject As VeltaNoObject, ValueHolder As IVeltaNoValueHolder) Handles Me.ObjectValueChanged
    ' Resets the parent class's cached values without recursion, refreshes every opened UI, and
    ' clears Initial value when the Type setting changed, so an initial value entered for the old
    ' type is not kept.
    If ParentClass IsNot Nothing Then ParentClass.ResetCashedValues(False, Nothing)
    For Each CurrUI As VeltaNoInterfaces.IVeltaNoUI In Session.OpenedUIs
      CurrUI.UpdateAllWorkObjectPropertyDisplay(ParentClass)
    Next
    If ValueHolder IsNot Nothing Then
      If ValueHolder.Name = "Type" Then Me.InitialValue = ""
    End If
  End Sub
  Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
    ' Local state is cleared only when the base reset succeeds; afterwards the force flag is
    ' re-read from its setting on next access.
    If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
    _ForceInitialValueAsDefaultValueSetting = Nothing
    Return True
  End Function
End Class
