Imports System.IO

''' <summary>
''' A named, typed setting whose value is kept as text, with an optional list of choices. The raw
''' text may hold "&lt;r:...&gt;" queries, which are resolved on reading and tracked in
''' QueryResults.
''' </summary>
<Serializable()> Public Class VeltaNoSetting
    Inherits VeltaNoObject
    Implements IVeltaNoValueHolder

#Region "Object Own Settings"
#Region "Constructors"
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Parent must not be Nothing unless FromDerivedClass is True; with True the parent's
    ''' child-added event is not raised here.
    ''' </summary>
    Public Sub New(Parent As VeltaNoObject, SettingType As VeltaNoSetting.Types, Name As String, Optional DefaultValue As String = "", Optional [ReadOnly] As Boolean = False, Optional FromDerivedClass As Boolean = False, Optional Displayed As Boolean = True, Optional OverwriteRevisionStatus As Boolean = False)
        'the frombaseclass is called when the object being instanciated is derived from another base class, in that case the new object will only be added to the scl when the scl class finishes
        'placing the new object in it's tree within the scl
        MyBase.New(Parent, True, [ReadOnly], True, Nothing, OverwriteRevisionStatus, "")
        _ValueType = SettingType
        _Name = Name
        _Value = DefaultValue
        _Displayed = Displayed


        'for many objects derived from SettingBase, we want to that Settingbase constructor to call the SklModel.New() and avoid calling the AddNewObject.
        'This will happen if fromderivedclass is passed to TRUE.

        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)

    End Sub
    Public Sub New(Parent As VeltaNoObject, SettingType As VeltaNoSetting.Types, Name As String, ListType As VeltaNoSetting.ListTypes, RawList As String, Optional DefaultValue As String = "", Optional [ReadOnly] As Boolean = False, Optional OverwriteRevisionStatus As Boolean = False)
        ' ObjectChildAdded fires inside this call, before _ListType and _RawList are set, so
        ' handlers see the default list type and an empty raw list.
        Me.New(Parent, SettingType, Name, DefaultValue, [ReadOnly], False, True, OverwriteRevisionStatus)
        _ListType = ListType
        Me._RawList = RawList        'raw list may containt ProcessQueries, the list will be processed at the time of getting it
    End Sub


    Protected Overrides Sub DefineSystemSettings()

    End Sub

#End Region
#Region "Common Properties for Setting Processing"

    Public Property Name As String = "" Implements VeltaNoInterfaces.IVeltaNoValueHolder.Name

    ''' <summary>
    ''' Values are written as integers to files and snapshots, so members must keep their positions;
    ''' inserting or reordering one changes how saved settings load.
    ''' </summary>
    Public Enum Types
        [Text]
        [Integer]
        [Boolean]
        [Decimal]
        [Date]
        [File]
        [Directory]
        [Measurement]
        [Color]
        [Angle]


        VeltaNoObject
        '----below notrelevant to current state of development,unused so far
        [currency]
        JavaScript
        Link
        DateTime
        Templates
        LScripts
        'special types for internal dev purposes
        Designer
        PropertyInitialValue 'this is a setting to enter the value for a property definition of type propertyinitialvalue
        Image
        LibraryObject
        DxxHyperlink

        Table
        List
        Document
        Area
        Volume
        Colour = Color
        RgbColor = Color
        [String] = [Text]
        Int = [Integer]
        IntegerValue = [Integer]
        Checkbox = [Boolean]
        Numeric = [Decimal]
        WebLink = Link
        WebAddress = Link
        FileNameSelect = [File]
        ImageViewer = Image
    End Enum

    ''' <summary>
    ''' Saved as an integer with the setting, so the order of these members must not change.
    ''' </summary>
    Public Enum ListTypes
        Forced
        [Clusive]
        None = 2
        PrefabPopup = 3
        Proposed = [Clusive]
    End Enum
    ''' <summary>the type of the values, also might need to finetune the list of available values depending on the type</summary>
    ''' <remarks></remarks>
    Public Overloads ReadOnly Property ValueType As Types Implements IVeltaNoValueHolder.ValueType
        Get
            ' A PropertyInitialValue setting takes the value type of the property definition that
            ' owns it, so its value is checked and shown as that type. With no such parent it
            ' stays PropertyInitialValue.
            Dim PropertyDefinition As VeltaNoPropertyDefinition = ParentPropertyDefinition
            If Me._ValueType = Types.PropertyInitialValue AndAlso PropertyDefinition IsNot Nothing Then
                Return PropertyDefinition.ValueType
            Else
                Return Me._ValueType
            End If
        End Get
    End Property
    Private _ValueType As Types = Types.Text

    ''' <summary>
    ''' The raw value.
    ''' </summary>
    ''' <value>the raw value (i.e. unmixed, unprocessed)</value>
    ''' <param name="ProcessQuery">TRUE means system displays the processed value when querying it.<br></br> 
    ''' FALSE means that application developer wants raw value and manually processes it when needed.</param>
    ''' <returns>Value. If QUERY is true then return the processed value (i.e. processing out potential &lt;r:&gt; query terms)</returns>
    ''' <remarks></remarks>
    Public Overloads Property Value(Optional ProcessQuery As Boolean = True) As String
        Get

            ' Queries are resolved only when the caller asks for it and the setting's
            ' ProcessQueries flag is set; File values are then expanded to a full path if the file
            ' exists.
            If True = ProcessQuery AndAlso ProcessQueries Then

                Return VeltaNoSetting.GetFullyNormalisedFileValue(Me, ProcessQueriesForValue(_Value))

            Else

                Return _Value

            End If
        End Get
        Set(ByVal value As String)
            ' Assigning the current raw value again does nothing: no undo step, no change flag and
            ' no events.
            If _Value = value Then Exit Property
            ' While the object is revision locked the new value is dropped without a message,
            ' except while upgrading.
            If Me.IsObjectRevisionLocked(Nothing, False) = RevisionLockStatuses.Locked And VeltaNoObject.IsUpgrading = False Then Exit Property

            ' The format check runs on a query-resolved copy, so a value holding "<r:" queries is
            ' checked on its result, while the text stored below keeps the queries unresolved.
            ' This call also rebuilds QueryResults.
            Dim TestValue = ProcessQueriesForValue(value)
            ' A badly formatted value is refused with a message; nothing is saved for undo and the
            ' old value stays.
            If VerifyValueFormat(TestValue, Me.ValueType) = False Then Session.ShowMessage("Incorrect formatted value.", MessageBoxButtons.OK, MessageBoxIcon.Error) : Exit Property
            ' The undo snapshot must be taken before _Value changes, so undo restores the old
            ' value.
            SaveObjectForUndo(False)

            ' File paths are stored relative to the environment folder; other types are stored as
            ' given.
            _Value = VeltaNoSetting.NormalisedFileValue(Me, value)


            SetObjectHasChanged()

            'because value references should be done on the property definition object.
            Me.Raise_ValueHolderChanged(Me.Parent)
            If Me.Parent IsNot Nothing Then Me.Parent.RaiseEvent_ObjectValueChanged(Me)

        End Set
    End Property
    Private _Value As String = ""






    ''' <summary>
    ''' Allow the possibility to FORCE the user to choose a value in the list to define the choice, or to link to a variable.
    ''' </summary>
    ''' <value>Values FORCED or CLUSIVE<br></br>
    ''' <b>FORCED:</b> means that users are forced to choose amongst the list of values.<br></br>
    ''' <b>CLUSIVE:</b> means an end user is free to define his own value, a value such as a VARIABLE (for ex &lt;r:TraceOptions.RouterSpacing&gt; should be allowed)</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ListType As ListTypes
        Get
            Return Me._ListType
        End Get
        Set(value As ListTypes)
            Me._ListType = value
        End Set
    End Property
    Private _ListType As ListTypes


    Public Overloads Property RawList(Optional ByVal ProcessQuery As Boolean = True) As String
        Get

            If True = ProcessQuery Then

                Return ProcessQueriesForValue(_RawList)

            Else

                Return _RawList

            End If
        End Get
        Set(ByVal value As String)
            _RawList = value
        End Set
    End Property
    Private _RawList As String = ""
    ''' <summary>
    ''' Splits the query-resolved list on CRLF, one entry per line; empty list text yields a single
    ''' empty entry.
    ''' </summary>
    ReadOnly Property List(ByVal ParentObject As VeltaNoObject) As List(Of String)
        Get
            Dim NewList As New List(Of String)
            Dim RawList As Array = Split(Me.RawList, vbCrLf)

            For Each Entry As String In RawList
                NewList.Add(Entry)
            Next
            Return NewList
        End Get
    End Property

    ''' <summary>
    ''' the name of the object, how it shows in the various UI controls
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return Name
        End Get
    End Property

#Region "ValueDisplayed"
    ReadOnly Property DisplayedValue(ByVal ParentObject As VeltaNoObject, Optional ByVal InterpretValue As Boolean = True) As String
        Get
            If InterpretValue Then
                Return GetDisplayedValue(Me.Value(True), Me.ValueType)
            Else
                Return Me.Value(False)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Turns a stored value into display text; any conversion error yields cstDisplayedValueError
    ''' instead of an exception.
    ''' </summary>
    Shared Function GetDisplayedValue(ByVal Value As String, ByVal Type As Types, Optional ByVal DisplayedParent As VeltaNoObject = Nothing, Optional ByVal ShowUnits As Boolean = True) As String
        Dim DisplayedValue As String = ""

        Try

            Select Case Type
                Case Types.Boolean
                    Dim v As Boolean = False
                    ' Only a match with cstVeltaNoTRUE, ignoring case and outer spaces, shows
                    ' True; everything else shows False.
                    If Value.Trim.ToUpper = VeltaNoObject.cstVeltaNoTRUE Then v = True
                    DisplayedValue = v.ToString
                Case Types.Color
                    DisplayedValue = Value
                Case Types.Currency

                    Dim d As String = ""

                    If Value.Trim.ToUpper = "" Then
                        d = ""
                    Else
                        ' A currency value is a culture name, a space and a number with "." as
                        ' decimal point, so "en-US 12.5" shows as "$12.50".
                        Dim CountryISOCode As String = Split(Value, " ")(0)
                        Dim x As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo(CountryISOCode)
                        Dim y As System.Globalization.NumberFormatInfo = System.Globalization.CultureInfo.GetCultureInfo(CountryISOCode).NumberFormat
                        d = Convert.ToDecimal(Value.Replace(CountryISOCode + " ", "").Replace(".", x.NumberFormat.NumberDecimalSeparator)).ToString("c", x)
                    End If
                    DisplayedValue = d

                Case Types.Date
                    If Value.Trim.ToUpper = "" Then
                        DisplayedValue = ""
                    Else
                        ' Dates are stored as a tick count.
                        Dim d As New Date(CLng(Value))
                        DisplayedValue = d.ToString("d")
                    End If

                Case Types.DateTime

                    If Value.Trim.ToUpper = "" Then
                        DisplayedValue = ""
                    Else
                        Dim d As New Date(CLng(Value))
                        DisplayedValue = d.ToString
                    End If
                Case Types.Decimal
                    If Value.Trim = "" Then
                        DisplayedValue = ""
                    Else
                        Dim Loc As Globalization.NumberFormatInfo = System.Globalization.CultureInfo.CurrentCulture.NumberFormat
                        ' Stored decimals use "." which is swapped for the current culture's
                        ' separator before parsing.
                        DisplayedValue = Convert.ToDecimal(Value.Replace(".", Loc.NumberDecimalSeparator)).ToString("G")
                    End If
                Case Types.Directory
                    DisplayedValue = Value
                Case Types.File
                    DisplayedValue = Value
                Case Types.Integer
                    DisplayedValue = Value
                Case Types.Text
                    DisplayedValue = Value
                Case Types.Measurement
                    DisplayedValue = ConvertMeasurementAccordingToProjectUnit(Value, ShowUnits)
                Case Types.Angle
                    If Value.Trim = "" Then
                        DisplayedValue = "0"
                    Else
                        DisplayedValue = Value
                    End If

                    ' Evaluations don't work with "-"
                Case Types.VeltaNoObject, Types.LibraryObject
                    ' Object values hold a hierarchical path; a path that finds nothing shows as
                    ' empty.
                    Dim ObjectInSCL As VeltaNoObject = VeltaNoGlobalStuff.Session.GetObjectByHierarchicalPath(Value)
                    If ObjectInSCL Is Nothing Then
                        DisplayedValue = ""
                    Else
                        DisplayedValue = ObjectInSCL.DisplayedLabelV2(Nothing, True, "-")
                    End If

                Case Else
                    DisplayedValue = Value
            End Select
        Catch ex As Exception
            DisplayedValue = cstDisplayedValueError

        End Try
        Return DisplayedValue

    End Function
#End Region
#End Region

    Public ReadOnly Property QueryResults() As List(Of VeltaNoQueryResult) Implements VeltaNoInterfaces.IVeltaNoValueHolder.QueryResults
        Get
            Return _QueryResults
        End Get
    End Property
    Private _QueryResults As New List(Of VeltaNoQueryResult)
    Public Overrides ReadOnly Property ConfigurationTools(Optional ByVal InitialCallerObject As VeltaNoBaseObject = Nothing, Optional ByVal FullConf As Boolean = False) As VeltaNoConfigurationTools
        Get
            If Parent Is Nothing Then Return Nothing

            'please don't try to delete this line, in case of drag and drop, Parent takes another value, 
            If ContextObject Is Me Then Return Nothing

            ' Delegates to the context object; the check above stops a setting that is its own
            ' context from calling itself without end.
            Return ContextObject.ConfigurationTools(Nothing, False)

        End Get
    End Property

    Public Overrides ReadOnly Property IsObjectTypeConfigurable As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Property Displayed As Boolean = True Implements IVeltaNoValueHolder.Displayed
    Property ProcessQueries As Boolean = True

    Public Overrides ReadOnly Property IconName As String
        Get
            Return "SettingSmall"
        End Get
    End Property
    Public Overrides ReadOnly Property Environment(Optional LoadIfEmpty As Boolean = True) As VeltaNoEnvironment Implements IVeltaNoValueHolder.Environment
        Get
            Return MyBase.Environment(LoadIfEmpty)
        End Get
    End Property

    ''' <summary>
    ''' A Forced list never allows typing; otherwise only the text and numeric types below can be
    ''' typed in.
    ''' </summary>
    Public ReadOnly Property ValueCanBeTypedIn() As Boolean
        Get
            If Me.ListType = ListTypes.Forced Then
                Return False
            End If
            Select Case ValueType
                Case Types.Text, Types.Integer, Types.Decimal, Types.Date, Types.Measurement, Types.Angle
                    Return True
                Case Else
                    Return False
            End Select
        End Get

    End Property

    Public ReadOnly Property CleanName As String Implements IVeltaNoValueHolder.CleanName
        Get
            Return GetCleanName(Name)
        End Get
    End Property


    Public Property FromRenumberingProcess As Boolean Implements IVeltaNoValueHolder.FromRenumberingProcess
        Get
            Return False
        End Get
        Set(value As Boolean)

            'never set to TRUE, the get of the property does not allow giving to TRUE, this is to disable this feature
            'this feature allows renumbering of valueholder name when the valueholder is a property definition tile ID (for workobjects)
            'in that case, usually the .Name of the valueholder does not follow the simple convention is should be "WorkIDProperty...." + number, the renumbering process
            'may use this flag to bypass default renumbering approach
        End Set
    End Property


    ReadOnly Property IsWorkIDProperty(ByVal ParentWorkObject As VeltaNoWorkObject) As Boolean
        Get
            Return False
        End Get
    End Property

    ReadOnly Property IsCatalogueIDProperty(ByVal ParentWorkObject As VeltaNoWorkObject) As Boolean
        Get
            Return False
        End Get
    End Property


    Public ReadOnly Property IsVisibleValueHolder As Boolean Implements IVeltaNoValueHolder.IsVisibleValueHolder
        Get
            Return Me.Displayed
        End Get

    End Property

    Public Event ValueHolderChanged(ParentObject As VeltaNoObject) Implements IVeltaNoValueHolder.ValueHolderChanged
    Protected Sub Raise_ValueHolderChanged(ByVal ParentObject As VeltaNoObject)
        RaiseEvent ValueHolderChanged(ParentObject)
    End Sub
    ''' <summary>
    ''' Image values are copied into the environment and replaced by the returned file name.
    ''' Assigning Value re-enters the setter and raises this event again; the equality check at the
    ''' top of the setter ends the repeat once the name stops changing.
    ''' </summary>
    Private Sub VeltaNoSetting_ValueHolderChanged() Handles Me.ValueHolderChanged

        If ValueType = Types.Image Then
            Dim NewFileImage As String = Environment.CopyImageFileToEnvironment(Value)
            Value = NewFileImage

        End If

    End Sub

    Public Property Priority As VeltaNoPropertyDefinition.Priorities Implements IVeltaNoValueHolder.Priority
        Get
            Return VeltaNoPropertyDefinition.Priorities.Context
        End Get
        Set(value As VeltaNoPropertyDefinition.Priorities)
            'do nothing those are default values and never modified.
        End Set
    End Property
    Public Property MappingOperation As VeltaNoPropertyDefinition.MappingOperations Implements IVeltaNoValueHolder.MappingOperation
        Get
            Return VeltaNoPropertyDefinition.MappingOperations.None
        End Get
        Set(value As VeltaNoPropertyDefinition.MappingOperations)
            'do nothing those are default values and never modified.
        End Set
    End Property

    Public ReadOnly Property IsValueTypeNumerical As Boolean
        Get
            Select Case Me.ValueType
                Case Types.Angle, Types.Currency, Types.Decimal, Types.Integer, Types.Measurement
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public Shared Property DoNotAddToUI As Boolean = False

#End Region 'Own Settings

#Region "Query System"
    Public ReadOnly Property ParentPropertyDefinition As VeltaNoPropertyDefinition
        Get
            Return TryCast(Parent, VeltaNoPropertyDefinition)
        End Get
    End Property

#Region "Query Execute"
    ''' <summary>
    ''' NAME, VALUE and TYPE are answered here, VALUE with queries resolved and TYPE as the enum
    ''' name such as "Measurement"; other queries go to the base class.
    ''' </summary>
    Public Overrides Function EvaluateQuery(BaseQuery As String, oQueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim LastObjects As New List(Of VeltaNoObject)

        Select Case BaseQuery
            Case "NAME"
                QueryResult.Value() = Name
                QueryResult.ResultList.Add(Me)
            Case "VALUE"
                QueryResult.Value() = Value(True)
                QueryResult.ResultList.Add(Me)
            Case "TYPE"
                QueryResult.Value() = [Enum].GetName(GetType(VeltaNoSetting.Types), ValueType)
                QueryResult.ResultList.Add(Me)
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, oQueryParameters, QueryResult)

        End Select

        Return QueryResult
    End Function
#End Region

    ''' <summary>
    ''' Removes spaces only, so "Line Width" gives "LineWidth".
    ''' </summary>
    Public Shared Function GetCleanName(ByVal RawName As String) As String
        Return RawName.Replace(" ", "")
    End Function

#End Region


    ''' <summary>
    ''' Unless OverrideSystemObject is set, deleting a setting only clears its value; a read-only
    ''' setting without the override is left alone.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional RaiseRefresh As Boolean = True, Optional ConfirmationMessage As Boolean = True, Optional OverrideSystemObject As Boolean = False, Optional DeleteFromCutOperation As Boolean = False)
        If Me.ReadOnly = True And OverrideSystemObject = False Then Exit Sub
        If OverrideSystemObject Then
            MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, False)
        Else
            Dim OwnSetting As VeltaNoSetting = Me.RefreshObject
            If OwnSetting Is Nothing Then Exit Sub
            OwnSetting.Value() = ""
        End If
    End Sub

#Region "Shared routines to  tweak and process the value regarding setting type"
    ''' <summary>
    ''' Stored measurements hold 100 per millimetre. Example: a stored 2540 shows as "25.40 mm",
    ''' "2.54 cm", "0.025 m" or "1.000 in". An empty value counts as 0, and an unknown unit is
    ''' divided by 100 and shown without a label.
    ''' </summary>
    Public Shared Function ConvertMeasurementAccordingToProjectUnit(ByVal Value As String, Optional ByVal ShowUnits As Boolean = True) As String
        If Value.Trim = "" Then Value = "0"
        Dim UnitLabel As String = ""
        If ShowUnits Then UnitLabel = " " & VeltaNoGlobalStuff.Session.Units
        Select Case " " & VeltaNoGlobalStuff.Session.Units
            Case " cm"
                Return (CDbl(Value) / 1000).ToString("N2") & UnitLabel
            Case " m"
                Return (CDbl(Value) / 100000).ToString("N3") & UnitLabel
            Case " in"
                Return (CDbl(Value) / 2540).ToString("N3") & UnitLabel
            Case " mm"
                Return (CDbl(Value) / 100).ToString("N2") & UnitLabel
            Case Else
                Return (CDbl(Value) / 100).ToString("N2")
        End Select
    End Function
    ''' <summary>
    ''' Checks Value against the type and may rewrite it through ByRef: measurements become the
    ''' stored number, empty angles and angles of exactly ±360 become "0", and a library path whose
    ''' lookup throws is cleared. Types without a rule are always valid.
    ''' </summary>
    Shared Function VerifyValueFormat(ByRef Value As String, ByVal ValueType As Types) As Boolean
        Dim Valid As Boolean = True
        Select Case ValueType
            Case VeltaNoSetting.Types.Color
                Try
                    Dim c As Color = Color.FromArgb(CInt(Value))
                Catch ex As Exception
                    Valid = False

                End Try
            Case VeltaNoSetting.Types.Decimal, VeltaNoSetting.Types.Currency
                Try
                    ' Both "." and "," are taken as the decimal separator and mapped to the
                    ' current culture's, so "1.5" and "1,5" both pass; a thousands separator is
                    ' turned into a decimal separator too.
                    Dim X As String = Value.Replace("."c, ","c).Replace(",", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                    Dim d As Decimal = VeltaNoProperty.EvaluateExpression(X, VeltaNoSetting.Types.Decimal)
                Catch ex As Exception
                    Valid = False
                End Try
            Case VeltaNoSetting.Types.Date
                Try
                    If Value = "" Then Return True
                    ' Dates are checked as a tick count, the same form GetDisplayedValue reads.
                    Dim d As New Date(CLng(VeltaNoProperty.EvaluateExpression(Value, VeltaNoSetting.Types.Date)))
                Catch ex As Exception
                    Valid = False
                End Try
            ' Directory and File values are not checked.
            Case VeltaNoSetting.Types.Directory
            Case VeltaNoSetting.Types.File
            Case VeltaNoSetting.Types.Integer
                Try
                    Dim d As Integer = VeltaNoProperty.EvaluateExpression(Value, VeltaNoSetting.Types.Integer)
                Catch ex As Exception
                    Valid = False

                End Try
            Case VeltaNoSetting.Types.Measurement
                Dim u As String = VeltaNoGlobalStuff.Session.Units
                Try
                    ' The project unit text is stripped before parsing in the current culture, so
                    ' with units "mm", "12.5 mm" becomes "1250".
                    Dim v As String = Replace(Value, u, "").Trim
                    Dim r As Single = Convert.ToSingle(v, System.Globalization.CultureInfo.CurrentCulture)
                    Value = ConvertMeasurementValue(r)

                Catch ex As Exception
                    Valid = False
                End Try
            Case VeltaNoSetting.Types.Angle
                Try
                    If Value.Trim = "" Then Value = "0"
                    Dim NewValue As Double = VeltaNoProperty.EvaluateExpression(Value, VeltaNoSetting.Types.Angle)
                    ' Only a result of exactly ±360 is stored as "0"; anything beyond ±360 is
                    ' refused.
                    If NewValue = -360 Or NewValue = 360 Then Value = "0"
                    If NewValue < -360 Or NewValue > 360 Then Valid = False
                Catch ex As Exception
                    Valid = False

                End Try
            Case VeltaNoSetting.Types.LibraryObject
                Try
                    ' Only a failing lookup makes the value invalid; a path that finds no object
                    ' is accepted.
                    Dim o As VeltaNoGraphicalObject = TryCast(VeltaNoGlobalStuff.Session.GetObjectByHierarchicalPath(Value), VeltaNoGraphicalObject)
                    'allows for the empty list of products to appear in the UI, i.e. no product for part, that's fine, the list is populated after new product definitions are inserted
                Catch ex As Exception
                    Value = ""
                    Return False
                End Try
            Case Else
                Valid = True


        End Select

        Return Valid

    End Function

    ''' <summary>
    ''' Converts a measurement from the current UI unit to the SCL stored internal format
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' INTERNAL MEASUREMENT (SCL) REPRESENTATION
    '''* IN SCL FILES ALL DECIMAL VALUES ARE REPRESENTED IN AMERICAN FORMAT AS FOLLOWS: 1232.323123
    ''' USES PERIODS INSTEAD OF COMMAS
    ''' NO COMMA FOR : fields (so no thousands for "values"
    ''' ALL TEXT IS STORED IN UNICODE
    ''' ALL GRAPHICAL ENTITIES FOLLOW DXF STANDARD.
    ''' </remarks>
    Shared Function ConvertMeasurementValue(ByVal Value As Single) As String

        ' Inverse of ConvertMeasurementAccordingToProjectUnit: 2.54 with units "cm" or 1 with
        ' units "in" both give "2540", and 12.5 in "mm" gives "1250". "mm" and any other unit use
        ' the Case Else factor.
        Select Case VeltaNoGlobalStuff.Session.Units
            Case "cm"
                Return (Value * 1000).ToString
            Case "m"
                Return (Value * 100000).ToString
            Case "in"
                Return (Value * 2540).ToString
            Case Else
                Return (Value * 100).ToString
        End Select
    End Function

    ''' <summary>
    ''' Widening is allowed, such as Integer to Decimal or Measurement, but not the reverse, and
    ''' every listed type except Color can feed Text. Types not listed are never compatible.
    ''' </summary>
    Public Shared Function AreValuesCompatible(SourceValueHolder As IVeltaNoValueHolder, DestinationValueHolder As IVeltaNoValueHolder) As Boolean
        Dim Compatible As Boolean = False
        If SourceValueHolder Is Nothing Then Return False
        Select Case SourceValueHolder.ValueType
            Case Types.Boolean
                If DestinationValueHolder.ValueType = Types.Boolean Or DestinationValueHolder.ValueType = Types.Text Then Compatible = True
            Case Types.Color
                If DestinationValueHolder.ValueType = Types.Color Then Compatible = True
            Case Types.Date
                If DestinationValueHolder.ValueType = Types.Date Or DestinationValueHolder.ValueType = Types.Text Then Compatible = True
            Case Types.Decimal
                If DestinationValueHolder.ValueType = Types.Decimal Or DestinationValueHolder.ValueType = Types.Measurement Or DestinationValueHolder.ValueType = Types.Text Then Compatible = True
            Case Types.Directory
                If DestinationValueHolder.ValueType = Types.Directory Or DestinationValueHolder.ValueType = Types.Text Then Compatible = True
            Case Types.File
                If DestinationValueHolder.ValueType = Types.File Or DestinationValueHolder.ValueType = Types.Text Then Compatible = True
            Case Types.Integer
                If DestinationValueHolder.ValueType = Types.Integer Or DestinationValueHolder.ValueType = Types.Measurement Or DestinationValueHolder.ValueType = Types.Decimal Or DestinationValueHolder.ValueType = Types.Text Then Compatible = True
            Case Types.Measurement
                If DestinationValueHolder.ValueType = Types.Measurement Or DestinationValueHolder.ValueType = Types.Text Then Compatible = True
            Case Types.Text
                If DestinationValueHolder.ValueType = Types.Text Then Compatible = True
        End Select
        Return Compatible
    End Function

#End Region

    Private Sub ResetValue(NewQueryResult As VeltaNoQueryResult) Implements IVeltaNoValueHolder.ResetValue
        Raise_ValueHolderChanged(Me.Parent)
    End Sub

    ''' <summary>
    ''' Replaces this setting's query results with those of the new resolution. Old results are
    ''' detached from the end backwards so removal does not shift the indexes still to visit.
    ''' </summary>
    Function ProcessQueriesForValue(ByVal Value As String) As String

        For i As Integer = QueryResults.Count - 1 To 0 Step -1

            Dim OldQueryResult As VeltaNoQueryResult = QueryResults(i)
            OldQueryResult.Remove()
            QueryResults.Remove(OldQueryResult)

        Next

        Dim QueriedValue As String = ""
        QueryResults.AddRange(VeltaNoSetting.SharedProcessQueriesForValue(Me, Value, QueriedValue, False))

        Return QueriedValue

    End Function
    Shared Function SharedProcessQueriesForValue(SourceObject As VeltaNoObject, ByVal UnInterpretedValue As String, ByRef InterpretedValue As String, Optional ByVal ClearQueryList As Boolean = False) As List(Of VeltaNoQueryResult)
        Dim QueryResults As New List(Of VeltaNoQueryResult)
        Try
            If SourceObject Is Nothing Then Return QueryResults
            ' Text without "<r:" is returned unchanged and creates no query results.
            If Not UnInterpretedValue.Contains("<r:") Then InterpretedValue = UnInterpretedValue : Return QueryResults


            ' Each pass finds the first remaining "<r:", replaces the whole tag with its result,
            ' then searches again from the start of the rewritten text, so a result that itself
            ' contains "<r:" is resolved in turn. Example: "W=<r:A.B> mm" whose query returns "5"
            ' becomes "W=5 mm".
            While True
                Dim queryStartPos As Integer = UnInterpretedValue.IndexOf("<r:")
                If queryStartPos = -1 Then Exit While
                Dim queryEndPos As Integer = UnInterpretedValue.IndexOf(">", queryStartPos)
                ' A ">" preceded by "<" is taken as part of the query, such as a "<>" inside it,
                ' and the search moves on to the next ">".
                While True
                    If queryEndPos = -1 Then Exit While
                    If Not UnInterpretedValue.Substring(queryEndPos - 1, 1) = "<" Then Exit While

                    queryEndPos = queryEndPos + 1

                    queryEndPos = UnInterpretedValue.IndexOf(">", queryEndPos)
                End While
                ' An unclosed "<r:" stops processing; it and everything after it stay as typed.
                If queryEndPos = -1 Then Exit While
                ' The query text excludes the three characters of "<r:" and the closing ">".
                Dim Query As String = UnInterpretedValue.Substring(queryStartPos + 3, queryEndPos - queryStartPos - 3)


                'If the parent is not a value holder, then the query result must be initialised with the analyzed value holder as "owner"
                'it could be SCOs and LOs
                Dim Value As IVeltaNoValueHolder = TryCast(SourceObject, IVeltaNoValueHolder)
                Dim ParentObjectHolder As VeltaNoObject = Nothing
                ' Owner is set only when the source is itself a value holder; otherwise it stays
                ' Nothing.
                If Value IsNot Nothing Then ParentObjectHolder = SourceObject
                Dim QueryResult = VeltaNoQueryResult.GetBlankQueryResult()
                QueryResult.Owner = ParentObjectHolder

                '<r:catalogitemid.weight.name>

                QueryResult = SourceObject.ExecuteQuery(Query, QueryResult)


                QueryResults.Add(QueryResult)

                UnInterpretedValue = UnInterpretedValue.Substring(0, queryStartPos) & QueryResult.Value(True) & UnInterpretedValue.Substring(queryEndPos + 1)

            End While
            InterpretedValue = UnInterpretedValue

            'WE ARE TRACKING LAST QUERIED WORKOBJECT  in TEXTOBJECT so that we can use that info upon opening dialog box when inserting link for textobject (work link or catalogue link)
            '"Work":   opens dialog box of properties of lastqueriedworkobject

            '"Catalog":   on OK opens both dialog of property and catalogproperty (if available)
            '   we use that for textobject, but could also be used for setting with unique category.
            Dim TextObject As VeltaNoTextObject = TryCast(SourceObject, VeltaNoTextObject)
            If TextObject Is Nothing Then
                Dim p As VeltaNoProperty = TryCast(SourceObject, VeltaNoProperty)
                If p IsNot Nothing Then
                    TextObject = TryCast(SourceObject.Parent, VeltaNoTextObject)
                End If
            End If
            ' Only the last query's work object and property definition are kept on the text
            ' object.
            If TextObject IsNot Nothing Then
                If QueryResults.Count > 0 Then
                    Dim QueryResult As VeltaNoQueryResult = QueryResults(QueryResults.Count - 1)
                    TextObject.LastQueriedWorkObject = QueryResult.LastQueriedWorkObject
                    TextObject.LastQueriedPropertyDefinition = QueryResult.LastQueriedPropertyDefinition
                End If

            End If

            ' With ClearQueryList the results are detached and Nothing is returned instead of a
            ' list.
            If ClearQueryList = True Then
                For Each Result As VeltaNoQueryResult In QueryResults
                    Result.Remove()
                Next
                QueryResults = Nothing
            End If

            Return QueryResults
        Catch ex As Exception
            ' Any failure during resolution gives an empty interpreted value and an empty result
            ' list rather than an exception.
            InterpretedValue = ""
            Return New List(Of VeltaNoQueryResult)

        End Try

    End Function
    Shared Function ValueContainsQuery(ByVal Value As String) As Boolean
        If Value Is Nothing Then Return False

        Try
            If Value.Contains("<r:") Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' SourceObject must be a VeltaNoSetting. Fields are copied directly, bypassing the Value
    ''' setter, so no checks, undo or events happen.
    ''' </summary>
    Public Overrides Function ReadBasicValuesFromObject(SourceObject As VeltaNoBaseObject) As Boolean
        Dim DoneOK As Boolean = MyBase.ReadBasicValuesFromObject(SourceObject)
        If DoneOK = False Then Return False
        Dim Source As VeltaNoSetting = SourceObject
        _Name = Source._Name
        _ValueType = Source._ValueType
        _Value = Source._Value
        _ListType = Source._ListType
        _RawList = Source._RawList
        _ProcessQueries = Source._ProcessQueries
        _Displayed = Source._Displayed

        Return DoneOK
    End Function
    ''' <summary>
    ''' Returns a fully normalised LINK value with the format and filename corresponding to the actual system properties of the targeted URL
    ''' </summary>
    ''' <param name="valueHolder"></param>
    ''' <param name="ParentObject">parent Object which as an IVeltaNoValueholder (this parent object can be insertionpoint, VL, RB</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFullyNormalisedLinkValue(ParentObject As VeltaNoObject, valueHolder As IVeltaNoValueHolder) As String
        If valueHolder.ValueType <> VeltaNoSetting.Types.Link Then Return valueHolder.GetValue(ParentObject, True)
        Dim LinkValue As String = ""
        Dim FullFilePath As String = ParentObject.GetFullFilePath(valueHolder.GetValue(ParentObject, True))

        If File.Exists(FullFilePath) AndAlso VeltaNoGlobalStuff.Session.Environment.IsFileExtensionAllowed(Path.GetExtension(FullFilePath)) Then
            'file exists and is allowed
            Return FullFilePath
        Else
            'internet link 
            Dim UnProcessedValue As String = valueHolder.GetValue(ParentObject, True)
            If UnProcessedValue.Trim <> "" Then
                Select Case True
                    Case UnProcessedValue.ToUpper.Contains("HTTP://")
                        LinkValue = UnProcessedValue
                    Case UnProcessedValue.ToUpper.Contains("HTTPS://")
                        LinkValue = UnProcessedValue
                    Case Else
                        'this case occurs if the disc file is beeing accessed. If the returned value does not contain http or https, we force it here.
                        LinkValue = "HTTP://" & UnProcessedValue
                End Select
            End If
            Return LinkValue
        End If

    End Function

    ''' <summary>
    ''' For File values the environment path is stripped so the stored path is relative; other types
    ''' pass through.
    ''' </summary>
    Public Shared Function NormalisedFileValue(ValueHolder As IVeltaNoValueHolder, Value As String) As String
        If Not ValueHolder.ValueType = VeltaNoSetting.Types.File Then Return Value
        Return ValueHolder.Environment.TruncateEnvironmentPathFromFilePath(Value)
    End Function

    Public Shared Function GetFullyNormalisedFileValue(ValueHolder As IVeltaNoValueHolder, Value As String) As String
        If Not ValueHolder.ValueType = VeltaNoSetting.Types.File Then Return Value

        ' The full path is a plain concatenation with no separator added; if that file does not
        ' exist the stored value is returned as is.
        Dim FullFileName As String = ValueHolder.Environment.EnvironmentPath + Value
        If File.Exists(FullFileName) Then Return FullFileName Else Return Value

    End Function
    Public Function GetRawList() As String Implements IVeltaNoValueHolder.GetRawList
        Return _RawList
    End Function
    ''' <summary>
    ''' A setting whose ProcessQueries is False always returns the raw value, whatever the caller
    ''' asks.
    ''' </summary>
    Public Function GetValue(Parent As VeltaNoObject, Optional ProcessQuery As Boolean = True) As String Implements IVeltaNoValueHolder.GetValue
        If ProcessQueries = False Then ProcessQuery = ProcessQueries
        Return Value(ProcessQuery)

    End Function
    ''' <summary>
    ''' The parent and uniqueness arguments are not used, and the result is always Nothing.
    ''' </summary>
    Public Function SetValue(ParentObject As VeltaNoObject, Value As String, Optional DisplayUniquenessControlMessage As Boolean = True, Optional SkipUniquenessControl As Boolean = False) As IVeltaNoValueHolder Implements IVeltaNoValueHolder.SetValue
        Me.Value() = Value
        Return Nothing
    End Function
    ''' <summary>
    ''' After undo, any list block owning this setting through a column must recheck its validation.
    ''' </summary>
    Public Overrides Sub ResetAfterUndo(ByRef ResetObjectsSoFar As HashSet(Of String), Optional ByRef ProcessedObjects As VeltaNoDictionary = Nothing)
        MyBase.ResetAfterUndo(ResetObjectsSoFar, ProcessedObjects)
        For Each ParentLink As VeltaNoCompositionLink In _Parents.List
            Dim ParentColumn As VeltaNoListBlockColumn = TryCast(ParentLink.Parent, VeltaNoListBlockColumn)
            If True = (ParentColumn IsNot Nothing) Then
                If ParentColumn.ParentListBlock IsNot Nothing Then
                    ParentColumn.ParentListBlock.ResetValidationStatus(ResetObjectsSoFar, Nothing)
                End If
            End If
        Next
    End Sub

    Public Sub ResetValueForRenumbering(ParentObject As VeltaNoObject) Implements IVeltaNoValueHolder.ResetValueForRenumbering
    End Sub


    Public Overrides Sub ExecuteFunctionCall(RibbonItem As VeltaNoRibbonItem, Optional MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall

            Case cstDeleteSetting
                InitialiseUserFunctionCall(cstDeleteSetting, False)
                DeleteSetting()
                CloseUserFunctionCall(cstDeleteSetting, True)

            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select

    End Sub

    ''' <summary>
    ''' Deletion is allowed only when a class above the direct parent also defines a setting of the
    ''' same name, so the inherited one remains; otherwise the user is told it cannot be deleted.
    ''' </summary>
    Private Sub DeleteSetting()
        Dim ParentClass As VeltaNoClass = TryCast(Parent, VeltaNoClass)
        If ParentClass Is Nothing Then
            Session.ShowMessage("This setting cannot be deleted.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        'finds the topmost Class where we can delete this setting      (for example an object might redefine a setting twice in the object and in the parent class
        ParentClass = ParentClass.ParentClass

        Do
            If ParentClass Is Nothing Then
                Session.ShowMessage("This setting cannot be deleted.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            Dim Setting As VeltaNoSetting = ParentClass.GetSettingByName(Name)
            If Setting IsNot Nothing Then Exit Do
            ParentClass = ParentClass.ParentClass

        Loop
        ' Only this setting is removed; the ancestor's setting found above is kept.
        MyBase.DeleteObject(True, True, False, False)

    End Sub

    Public Overrides Function CanPasteOn(ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses
        Dim ParentClass As VeltaNoClass = TryCast(ObjectToPasteOn, VeltaNoClass)
        If ParentClass IsNot Nothing Then
            Return AllowAsChildStatuses.Allow
        Else
            Return MyBase.CanPasteOn(ObjectToPasteOn)
        End If
    End Function

    ''' <summary>
    ''' Changes the type without checking or converting the current value, and without undo or
    ''' events.
    ''' </summary>
    Public Sub SetValueType(NewValueType As VeltaNoSetting.Types)
        _ValueType = NewValueType
    End Sub

#Region "File IO"


    ''' <summary>
    ''' Field order here is the file format and must match LoadFromStream; null strings are written
    ''' as empty so the reader always finds a string.
    ''' </summary>
    Public Overrides Function SaveToFile(ByRef Writer As BinaryWriter) As Boolean

        Dim DoneOK As Boolean = MyBase.SaveToFile(Writer)

        Writer.Write(If(_Name, ""))
        Writer.Write(CInt(_ValueType))
        Writer.Write(If(_Value, ""))
        Writer.Write(CInt(_ListType))
        Writer.Write(If(_RawList, ""))
        Writer.Write(_Displayed)
        Writer.Write(_ProcessQueries)
        Return DoneOK

    End Function
#End Region

    ''' <summary>
    ''' Reads fields in exactly the order SaveToFile writes them. Files with version 3 or lower
    ''' carry no ProcessQueries flag, so it keeps its default of True.
    ''' </summary>
    Public Overloads Overrides Function LoadFromStream(ByVal FileVersion As Integer, ByRef Reader As BinaryReader, ByVal CurrentInstanceID As String) As VeltaNoIO.VeltaNoLoadedObjectStatuses


        Dim b As VeltaNoIO.VeltaNoLoadedObjectStatuses = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)

        _Name = Reader.ReadString
        _ValueType = CType(Reader.ReadInt32, Types)

        _Value = Reader.ReadString
        _ListType = CType(Reader.ReadInt32, ListTypes)
        _RawList = Reader.ReadString
        _Displayed = Reader.ReadBoolean
        If FileVersion > 3 Then _ProcessQueries = Reader.ReadBoolean
        Return b

    End Function

    ''' <summary>
    ''' Only value, value type and displayed flag are compared; name, list settings and
    ''' ProcessQueries may differ.
    ''' </summary>
    Public Overrides Function CompareWith(SourceObject As VeltaNoBaseObject) As Boolean

        'obviously those parameters are the same for both objects when this function is getting called
        If Not MyBase.CompareWith(SourceObject) Then Return False

        Dim sourcesetting As VeltaNoSetting = TryCast(SourceObject, VeltaNoSetting)
        If Not sourcesetting._Value = _Value Then Return False
        If Not sourcesetting._ValueType = _ValueType Then Return False
        If Not sourcesetting._Displayed = _Displayed Then Return False


        Return True

    End Function


    ''' <summary>
    ''' The order of items added here is the snapshot layout read back by ReadObjectSnapShot.
    ''' ProcessQueries is not part of it, so undo and copy leave that flag as it is.
    ''' </summary>
    Public Overrides Function MakeObjectSnapShot(Optional ObjectSnapShot As VeltaNoSnapShot = Nothing, Optional ForSaveOrCopy As Boolean = False, Optional VeltaNoMagic As Boolean = False) As VeltaNoSnapShot

        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, VeltaNoMagic)

        ObjectSnapShot.Add(_Name)
        ' For save or copy the type goes in as a plain Integer; otherwise the enum value itself is
        ' kept. The reader converts both with CType.
        If ForSaveOrCopy Then
            ObjectSnapShot.Add(CInt(_ValueType))
        Else
            ObjectSnapShot.Add(_ValueType)
        End If

        ObjectSnapShot.Add(_Value)
        ObjectSnapShot.Add(_ListType)
        ObjectSnapShot.Add(_RawList)
        ObjectSnapShot.Add(_Displayed)

        Return ObjectSnapShot

    End Function

    ''' <summary>
    ''' Items are read in the same order MakeObjectSnapShot adds them.
    ''' </summary>
    Public Overrides Function ReadObjectSnapShot(ObjectSnapShot As VeltaNoSnapShot, VeltaNoMagic As Boolean, Optional ForLoadOrCopy As Boolean = False, Optional LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, Optional ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot

        Dim MyBaseSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)

        _Name = ObjectSnapShot.ReadItem()
        _ValueType = CType(ObjectSnapShot.ReadItem(), Types)

        _Value = ObjectSnapShot.ReadItem()

        _ListType = CType(ObjectSnapShot.ReadItem(), ListTypes)
        _RawList = ObjectSnapShot.ReadItem()
        ' Keeps RawList from ever holding Nothing when a snapshot has no list text.
        If _RawList Is Nothing Then _RawList = ""
        _Displayed = ObjectSnapShot.ReadItem()

        'in the case of the QuantityPerUnit setting defined in product tie ID, the parent is not defined 
        Try
            If ParentPropertyDefinition IsNot Nothing Then
                If ParentPropertyDefinition.ParentClass IsNot Nothing Then
                    Session.ClassesToUpdateInUI.Add(ParentPropertyDefinition.ParentClass, "")
                End If
            End If
        Catch ex As Exception
            'do nothing, this should not break normal functioning of the application, just making sure that this parent is found when reading a level 2 file
        End Try

        Return MyBaseSnapShot

    End Function

End Class
