' Holds the settings that describe how objects are numbered: a name, a text template, a uniqueness
' scope, a numerical or alphabetical type, a start value, a padding format, an increment, a prefix
' and several flags. Typed properties read and write those settings. Many of them keep a cached
' copy, and a cached setting reference serves as the "already read" marker; setters and
' ResetCashedValues clear those markers so the next read goes back to the setting.
' GetIncrementStartNumber turns the start value into an integer counter, and
' ReplaceOrderNumberWithIncrementValue formats a counter value and inserts it into a template at
' the "<#>" marker. Upgrade brings the settings of older stored objects into line in a fixed
' order, while the paste and value-change hooks keep names distinct and the increment non-zero.
Imports System.Windows.Forms

<Serializable()> _
Public Class VeltaNoNumberingFormat
    Inherits VeltaNoObject

    ''' <summary>
    ''' These are the type choices as stored in the "Type" setting. The Type property compares
    ''' against cstAlphabeticalNumberingType, so the stored text must match these strings exactly.
    ''' </summary>
    Protected Shared cstNumericalNumberingType As String = "Numerical"
    Protected Shared cstAlphabeticalNumberingType As String = "Alphabetical"
    ''' <summary>
    ''' One choice per line, which is the form the forced list of the "Type" setting takes.
    ''' </summary>
    Protected Shared cstNumberingTypeList As String = cstNumericalNumberingType & vbNewLine & cstAlphabeticalNumberingType

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)

        MyBase.New(BlankCreationFlag)

    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ObjectID As String = "")

        MyBase.New(Parent, IsSystem, [ReadOnly], True, Nothing, False, ObjectID)

        If Session IsNot Nothing Then Session.LastCreatedObject = Me

        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)

    End Sub

    ''' <summary>
    ''' The settings are declared in display order. As the query class's Package passes AddSetting's
    ''' arguments, the fourth carries the read-only flag and the sixth the displayed flag, so here
    ''' only "Manages" is read-only.
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()

        Dim NewSetting As VeltaNoSetting

        MyBase.DefineSystemSettings()

        AddSetting("Name", VeltaNoSetting.Types.Text, "", False, True, True, False)

        NewSetting = AddSetting("Value", VeltaNoSetting.Types.Text, "", False, True, True, False)
        NewSetting.ProcessQueries = False

        ' This is a forced list of Global, Local and None that defaults to Local; UniquenessScope
        ' maps this text back to the enum.
        NewSetting = AddSetting("Uniqueness scope", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, "Global" & vbNewLine & "Local" & vbNewLine & "None", "Local", False, False, True, False)
        NewSetting.ProcessQueries = False

        NewSetting = AddSetting("Type", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, cstNumberingTypeList, cstNumericalNumberingType, False, False, True, False)
        NewSetting.ProcessQueries = True

        NewSetting = AddSetting("Start value", VeltaNoSetting.Types.Text, "1", False, False, True, False)
        NewSetting.ProcessQueries = False

        NewSetting = AddSetting("Order number format", VeltaNoSetting.Types.Text, "1", False, False, True, False)
        NewSetting.ProcessQueries = False

        NewSetting = AddSetting("Order number increment", VeltaNoSetting.Types.Integer, "1", False, False, True, False)
        NewSetting.ProcessQueries = False

        AddSetting("Empty first value", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True, False)

        NewSetting = AddSetting("Follow through (numbering by symbol)", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True, False)
        NewSetting.ProcessQueries = True

        NewSetting = AddSetting("Number connection webs (numbering by symbol)", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True, False)
        NewSetting.ProcessQueries = True

        NewSetting = AddSetting("Order number prefix", VeltaNoSetting.Types.Text, "", False, False, True, False)
        NewSetting.ProcessQueries = True

        ' Its default is a query text rather than a plain value.
        AddSetting("Manages", VeltaNoSetting.Types.Text, "<r:Parent.GetLinkedObjects.DisplayedLabel>", True, False, True, False)

    End Sub

    Public Property Name() As String
        Get
            Return GetSettingByName("Name").Value
        End Get
        Set(ByVal Value As String)
            GetSettingByName("Name").Value = Value
        End Set
    End Property

    Public Enum NumberingTypes
        Numerical
        Alphabetical
    End Enum

    Dim _CashedTypeSetting As VeltaNoSetting = Nothing
    Public Property Type() As NumberingTypes
        Get
            ' The setting is fetched again on every read, so the result follows the current text.
            ' A missing setting reads as Numerical. Any text other than exactly "Alphabetical"
            ' also reads as Numerical, so "alphabetical" in lower case counts as Numerical.
            _CashedTypeSetting = GetSettingByName("Type")
            Select Case _CashedTypeSetting Is Nothing
                Case True
                    Return NumberingTypes.Numerical
                Case Else
                    Select Case _CashedTypeSetting.Value = cstAlphabeticalNumberingType
                        Case True
                            Return NumberingTypes.Alphabetical
                        Case Else
                            Return NumberingTypes.Numerical
                    End Select
            End Select
        End Get
        Set(ByVal ObjectType As NumberingTypes)

            Dim TypeSetting As VeltaNoSetting

            TypeSetting = GetSettingByName("Type")
            ' A missing "Type" setting is recreated with the same forced list and default as in
            ' DefineSystemSettings before the value is written.
            If TypeSetting Is Nothing Then TypeSetting = AddSetting("Type", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, cstNumberingTypeList, cstNumericalNumberingType, False, False, True, False)
            Select Case ObjectType
                Case NumberingTypes.Alphabetical
                    TypeSetting.Value = cstAlphabeticalNumberingType
                Case Else
                    TypeSetting.Value = cstNumericalNumberingType
            End Select

            _CashedTypeSetting = Nothing

        End Set
    End Property

    Public Property Value() As String
        Get
            Return GetSettingByName("Value").Value(False)
        End Get
        Set(ByVal Value As String)
            GetSettingByName("Value").Value = Value
        End Set
    End Property

    Public Overloads Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return Name
        End Get
    End Property

    Public Enum UniquenessScopes
        None
        [Global]
        Local
    End Enum

    Public Property UniquenessScope() As UniquenessScopes
        Get
            Dim NewSetting As VeltaNoSetting

            NewSetting = GetSettingByName("Uniqueness scope")

            ' The text is trimmed and upper-cased before matching, so " global " reads as Global.
            ' Anything that is neither Global nor Local, including "None" and empty text, gives
            ' None.
            Select Case NewSetting.Value.Trim.ToUpper
                Case "GLOBAL"
                    Return UniquenessScopes.Global
                Case "LOCAL"
                    Return UniquenessScopes.Local
                Case Else
                    Return UniquenessScopes.None
            End Select
        End Get
        Set(ByVal Value As UniquenessScopes)

            ' The setter always writes the capitalized spelling that the forced list offers.
            Select Case Value
                Case UniquenessScopes.Global
                    GetSettingByName("Uniqueness scope").Value = "Global"
                Case UniquenessScopes.Local
                    GetSettingByName("Uniqueness scope").Value = "Local"
                Case Else
                    GetSettingByName("Uniqueness scope").Value = "None"
            End Select

        End Set
    End Property

    Public Overrides ReadOnly Property IconName() As String
        Get
            Return "RenumberSmall"
        End Get
    End Property

    Protected _CashedStartNumberValueSetting As VeltaNoSetting = Nothing
    Private _CashedStartNumberValue As String
    Public Property StartNumberValue() As String
        Get
            ' Unlike most properties here, this one re-reads the setting on each call and then
            ' runs the raw text through SharedProcessQueriesForValue. The returned text is
            ' whatever that call leaves in _CashedStartNumberValue.
            _CashedStartNumberValueSetting = GetSettingByName("Start value")
            _CashedStartNumberValue = _CashedStartNumberValueSetting.Value

            Dim PreProcessedValue As String = _CashedStartNumberValue

            VeltaNoSetting.SharedProcessQueriesForValue(Me, PreProcessedValue, _CashedStartNumberValue, False)

            Return _CashedStartNumberValue
        End Get
        Set(ByVal Value As String)
            GetSettingByName("Start value").Value = Value
            _CashedStartNumberValueSetting = Nothing
        End Set
    End Property

    Protected _CashedOrderNumberFormatSetting As VeltaNoSetting = Nothing
    Protected _CashedOrderNumberFormat As String
    Public Property OrderNumberFormat() As String
        Get
            ' The setting reference is the cache marker: while it is set, the stored format text
            ' is returned without touching the setting.
            If _CashedOrderNumberFormatSetting Is Nothing Then
                _CashedOrderNumberFormatSetting = GetSettingByName("Order number format")
                _CashedOrderNumberFormat = _CashedOrderNumberFormatSetting.Value(False)
            End If
            Return _CashedOrderNumberFormat
        End Get
        Set(ByVal Value As String)
            GetSettingByName("Order number format").Value = Value
            _CashedOrderNumberFormatSetting = Nothing
            ' The length cache depends on the format, so it is cleared along with it.
            _CashedOrderNumberFormatLenght = -1
        End Set
    End Property

    ''' <summary>
    ''' -1 means the length is not yet computed; any computed length is at least 1.
    ''' </summary>
    Dim _CashedOrderNumberFormatLenght As Integer = -1
    Public ReadOnly Property OrderNumberFormatLenght() As Integer
        Get
            If _CashedOrderNumberFormatLenght = -1 Then
                Dim CurrentFormat As String = OrderNumberFormat
                ' A blank format counts as "1", which gives a length of 1, so nothing gets padded.
                ' A format of "000" gives 3.
                If CurrentFormat.Trim = "" Then CurrentFormat = "1"
                _CashedOrderNumberFormatLenght = CurrentFormat.Length
            End If
            Return _CashedOrderNumberFormatLenght
        End Get
    End Property

    Dim _EmptyFirstValueCashed As Boolean = False
    Dim _CashedEmptyFirstValue As Boolean
    Public Property EmptyFirstValue() As Boolean
        Get
            If _EmptyFirstValueCashed = False Then

                Dim NewSetting As VeltaNoSetting

                NewSetting = GetSettingByName("Empty first value")
                ' Only an exact match with cstVeltaNoTRUE reads as True. Anything else, including
                ' empty text, reads as False.
                Select Case NewSetting.Value
                    Case cstVeltaNoTRUE
                        _CashedEmptyFirstValue = True
                    Case Else
                        _CashedEmptyFirstValue = False
                End Select

            End If
            Return _CashedEmptyFirstValue
        End Get
        Set(ByVal Value As Boolean)
            Select Case Value
                Case True
                    GetSettingByName("Empty first value").Value = cstVeltaNoTRUE
                Case Else
                    GetSettingByName("Empty first value").Value = cstVeltaNoFALSE
            End Select
            ' Clearing the flag makes the next read go back to the setting.
            _EmptyFirstValueCashed = False
        End Set
    End Property

    Protected _CashedFallowthroughSetting As VeltaNoSetting = Nothing
    Dim _CashedFallowthrough As Boolean
    Public Property Fallowthrough() As Boolean
        Get
            ' The setting reference serves as the cache marker, as in OrderNumberFormat;
            ' NumberConnectionWeb below follows the same pattern.
            If _CashedFallowthroughSetting Is Nothing Then
                Dim NewSetting As VeltaNoSetting

                _CashedFallowthroughSetting = GetSettingByName("Follow through (numbering by symbol)")

                NewSetting = _CashedFallowthroughSetting

                ' Only an exact match with cstVeltaNoTRUE reads as True.
                Select Case NewSetting.Value
                    Case cstVeltaNoTRUE
                        _CashedFallowthrough = True
                    Case Else
                        _CashedFallowthrough = False
                End Select
            End If
            Return _CashedFallowthrough
        End Get
        Set(ByVal Value As Boolean)
            Select Case Value
                Case True
                    GetSettingByName("Follow through (numbering by symbol)").Value = cstVeltaNoTRUE
                Case Else
                    GetSettingByName("Follow through (numbering by symbol)").Value = cstVeltaNoFALSE
            End Select
            ' Clearing the marker forces the next read to fetch the setting and test its text
            ' again.
            _CashedFallowthroughSetting = Nothing
        End Set
    End Property

    Protected _CashedNumberConnectionWebSetting As VeltaNoSetting = Nothing
    Dim _CashedNumberConnectionWeb As Boolean
    Public Property NumberConnectionWeb() As Boolean
        Get
            If _CashedNumberConnectionWebSetting Is Nothing Then
                Dim NewSetting As VeltaNoSetting

                _CashedNumberConnectionWebSetting = GetSettingByName("Number connection webs (numbering by symbol)")

                NewSetting = _CashedNumberConnectionWebSetting

                ' Only an exact match with cstVeltaNoTRUE reads as True.
                Select Case NewSetting.Value
                    Case cstVeltaNoTRUE
                        _CashedNumberConnectionWeb = True
                    Case Else
                        _CashedNumberConnectionWeb = False
                End Select
            End If
            Return _CashedNumberConnectionWeb
        End Get
        Set(ByVal Value As Boolean)
            Select Case Value
                Case True
                    GetSettingByName("Number connection webs (numbering by symbol)").Value = cstVeltaNoTRUE
                Case Else
                    GetSettingByName("Number connection webs (numbering by symbol)").Value = cstVeltaNoFALSE
            End Select
            _CashedNumberConnectionWebSetting = Nothing
        End Set
    End Property

    Protected _CashedOrderNumberPrefixSetting As VeltaNoSetting = Nothing
    Protected _CashedOrderNumberPrefix As String = ""

    Public Property OrderNumberPrefix() As String
        Get
            ' Only the setting reference is cached; the prefix itself is evaluated again through
            ' GetValue on every read.
            If _CashedOrderNumberPrefixSetting Is Nothing Then _CashedOrderNumberPrefixSetting = GetSettingByName("Order number prefix")
            _CashedOrderNumberPrefix = _CashedOrderNumberPrefixSetting.GetValue(Me, True)
            Return _CashedOrderNumberPrefix
        End Get
        Set(ByVal value As String)

            ' The comparison uses the evaluated prefix, so assigning the value it already yields
            ' writes nothing.
            If value <> OrderNumberPrefix Then
                GetSettingByName("Order number prefix").SetValue(Me, value, True, False)
                _CashedOrderNumberPrefixSetting = Nothing
            End If

        End Set
    End Property

    Protected _CashedOrderNumberIncrementSetting As VeltaNoSetting = Nothing
    Protected _CashedOrderNumberIncrement As Integer
    Public Property OrderNumberIncrement() As Integer
        Get
            ' Any failure falls back to 1. A missing setting leaves the marker empty, so the next
            ' read tries again. Text that CInt cannot convert, such as "two", keeps 1 cached until
            ' a reset or a write.
            If _CashedOrderNumberIncrementSetting Is Nothing Then
                Try
                    _CashedOrderNumberIncrementSetting = GetSettingByName("Order number increment")
                    _CashedOrderNumberIncrement = CInt(_CashedOrderNumberIncrementSetting.GetValue(Me, True))
                Catch ex As Exception
                    _CashedOrderNumberIncrement = 1
                End Try
            End If
            Return _CashedOrderNumberIncrement
        End Get
        Set(ByVal value As Integer)

            ' The integer is stored as text through SetValue, and only when it differs from the
            ' current increment.
            If value <> OrderNumberIncrement Then
                GetSettingByName("Order number increment").SetValue(Me, value.ToString, True, False)
                _CashedOrderNumberIncrementSetting = Nothing
            End If

        End Set
    End Property

    ''' <summary>
    ''' Runs the base upgrade, adds back the settings that stored objects may lack, then applies the
    ''' versioned steps. Each step asks RootObject.ShouldUpgrade about its own label and does
    ''' nothing if the answer is no.
    ''' </summary>
    Public Overrides Sub Upgrade()

        MyBase.Upgrade()

        AddSetting("Start value", VeltaNoSetting.Types.Text, "1", False, False, True, False)
        AddSetting("Order number format", VeltaNoSetting.Types.Text, "1", False, False, True, False)
        AddSetting("Empty first value", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True, False)
        AddSetting("Follow through (numbering by symbol)", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True, False)
        AddSetting("Number connection webs (numbering by symbol)", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True, False)
        AddSetting("Order number prefix", VeltaNoSetting.Types.Text, "", False, False, True, False)
        AddSetting("Manages", VeltaNoSetting.Types.Text, "<r:Parent.GetLinkedObjects.DisplayedLabel>", True, False, True, False)

        If Me.RootObject.ShouldUpgrade("1.0.84") Then

            Dim NewSetting As VeltaNoSetting

            NewSetting = GetSettingByName("Value")
            NewSetting.ProcessQueries = False

        End If

        If RootObject.ShouldUpgrade("1.1.43") Then
            Dim NewSetting As VeltaNoSetting = GetSettingByName("Value")
            If NewSetting IsNot Nothing Then NewSetting.ProcessQueries = False
        End If

        ' The steps must run in this order. Upgrade_V_1_2_86 switches query processing off for the
        ' follow-through and connection-web settings, and Upgrade_V_1_2_91 switches it back on, so
        ' swapping them would leave both off.
        Upgrade_V_1_2_73()
        Upgrade_V_1_2_86()
        Upgrade_V_1_2_91()
        Upgrade_V_1_2_204()

    End Sub

    Public Sub Upgrade_V_1_2_204()

        If Not RootObject.ShouldUpgrade("1.2.204") Then Exit Sub

        Dim NewSetting As VeltaNoSetting

        NewSetting = AddSetting("Order number prefix", VeltaNoSetting.Types.Integer, "1", False, False, True, False)
        NewSetting.ProcessQueries = True

    End Sub

    Private Sub Upgrade_V_1_2_73()

        If Not RootObject.ShouldUpgrade("1.2.73") Then Exit Sub

        'Move order number increment after order number format
        Dim FormatSetting As VeltaNoSetting = GetSettingByName("Order number format")
        Dim NewSetting As VeltaNoSetting = AddSetting("Order number increment", VeltaNoSetting.Types.Integer, "1", False, False, True, False)


        MoveChild(NewSetting, FormatSetting, True)
        MoveChild(FormatSetting, NewSetting, True)

    End Sub


    Private Sub Upgrade_V_1_2_86()

        If Not RootObject.ShouldUpgrade("1.2.86") Then Exit Sub

        Dim NewSetting As VeltaNoSetting

        ' Turns query processing off for each listed setting that exists; missing ones are skipped
        ' without error.
        NewSetting = GetSettingByName("Type")
        If NewSetting IsNot Nothing Then NewSetting.ProcessQueries = False

        NewSetting = GetSettingByName("Start value")
        If NewSetting IsNot Nothing Then NewSetting.ProcessQueries = False

        NewSetting = GetSettingByName("Order number format")
        If NewSetting IsNot Nothing Then NewSetting.ProcessQueries = False

        NewSetting = GetSettingByName("Order number increment")
        If NewSetting IsNot Nothing Then NewSetting.ProcessQueries = False

        NewSetting = GetSettingByName("Follow through (numbering by symbol)")
        If NewSetting IsNot Nothing Then NewSetting.ProcessQueries = False

        NewSetting = GetSettingByName("Number connection webs (numbering by symbol)")
        If NewSetting IsNot Nothing Then NewSetting.ProcessQueries = False

        NewSetting = GetSettingByName("Order number prefix")
        If NewSetting IsNot Nothing Then NewSetting.ProcessQueries = False

    End Sub

    Private Sub Upgrade_V_1_2_91()

        If Not RootObject.ShouldUpgrade("1.2.91") Then Exit Sub

        Dim NewSetting As VeltaNoSetting

        NewSetting = GetSettingByName("Follow through (numbering by symbol)")
        If NewSetting IsNot Nothing Then NewSetting.ProcessQueries = True

        NewSetting = GetSettingByName("Number connection webs (numbering by symbol)")
        If NewSetting IsNot Nothing Then NewSetting.ProcessQueries = True

    End Sub

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, _
                                                Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' If the base reset reports False, this object's fields are left untouched and False is
        ' passed on.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False

        ' Clearing each marker forces the matching property to read its setting again on next
        ' access.
        _CashedStartNumberValueSetting = Nothing
        _CashedOrderNumberFormatSetting = Nothing
        _CashedTypeSetting = Nothing

        _CashedOrderNumberFormatLenght = -1
        _EmptyFirstValueCashed = False
        _CashedFallowthroughSetting = Nothing
        _CashedNumberConnectionWebSetting = Nothing
        _CashedOrderNumberPrefixSetting = Nothing
        _CashedOrderNumberIncrementSetting = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Turns a counter value into text and inserts it into a template. A CurrentIncrementValue of
    ''' -1 means no number, so the marker is replaced with empty text and no prefix is added. For
    ''' Numerical, 7 becomes "7". With format "000" it is padded with the format's first two
    ''' characters to "007", and with prefix "P-" the template "Tag &lt;#&gt;" yields "Tag P-007".
    ''' </summary>
    Public Function ReplaceOrderNumberWithIncrementValue(ByVal PreProcessedValue As String, _
                                                         Optional ByVal CurrentIncrementValue As Integer = -1, _
                                                         Optional ByRef StoredOrderNumber As String = Nothing) As String

        Dim ActualNumberString As String = ""
        If CurrentIncrementValue <> -1 Then
            Select Case Type
                Case NumberingTypes.Alphabetical
                    ' For Alphabetical, the counter is a character code that Chr turns back into
                    ' one character, the inverse of the Asc call in GetIncrementStartNumber.
                    ActualNumberString = Chr(CurrentIncrementValue)
                Case Else
                    ActualNumberString = CurrentIncrementValue
            End Select
            If OrderNumberFormat <> "" Then
                Dim CurrentIncrementLength = ActualNumberString.Length
                If CurrentIncrementLength < OrderNumberFormatLenght Then
                    ' The padding comes from the leading characters of the format itself, so
                    ' format "abc" with counter 7 gives "ab" & "7" = "ab7".
                    ActualNumberString = OrderNumberFormat.Substring(0, OrderNumberFormatLenght - CurrentIncrementLength) & ActualNumberString
                End If
            End If
        End If

        ' The caller receives the padded number without the prefix.
        StoredOrderNumber = ActualNumberString
        ' The prefix is added only when there is a visible number, so an empty or blank number
        ' never leaves a lone prefix.
        If ActualNumberString.Trim() <> "" Then ActualNumberString = OrderNumberPrefix & ActualNumberString

        ' A template without "<#>" gets the number appended at its end; a template with several
        ' markers gets the number at each one.
        If PreProcessedValue.Contains("<#>") = False Then PreProcessedValue = PreProcessedValue & "<#>"

        Return PreProcessedValue.Replace("<#>", ActualNumberString)

    End Function

    ''' <summary>
    ''' Gives the first counter value: Asc of the start text for Alphabetical, or CInt of it
    ''' otherwise. Text that cannot be converted returns 1, such as an empty start value for Asc or
    ''' "abc" for CInt.
    ''' </summary>
    Public Function GetIncrementStartNumber() As Integer

        Select Case Type

            Case NumberingTypes.Alphabetical

                Try
                    Return Asc(StartNumberValue)
                Catch ex As Exception
                    Return 1
                End Try

            Case Else
                Try
                    Return CInt(StartNumberValue)
                Catch ex As Exception
                    Return 1
                End Try
        End Select

    End Function

    Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses

        ' A numbering format may always be pasted onto an environment; for any other target, the
        ' base rule decides.
        Select Case TypeOf ObjectToPasteOn Is VeltaNoEnvironment
            Case True
                Return AllowAsChildStatuses.Allow
            Case Else
                Return MyBase.CanPasteOn(ObjectToPasteOn)
        End Select

    End Function

    Public Overrides Sub JustGotPasted(ByVal PastedObjects As System.Collections.Generic.List(Of VeltaNoObject), _
                                       Optional ByVal Instanciated As Boolean = False, _
                                       Optional ByVal FromCut As Boolean = False)

        Dim NewDuplicateNumber As Integer = 1
        Dim NewValue As String = ""
        ' The name always gets a suffix, even when the original name is free. The first unused key
        ' among the environment's numbering formats wins. For example, "Tag" becomes "Tag (1)", or "Tag
        ' (2)" if "Tag (1)" is taken.
        Do
            NewValue = Name & " (" & NewDuplicateNumber.ToString & ")"
            If Not(Me.Environment(True).NumberingFormats.ContainsKey(NewValue)) Then
                Name = NewValue
                Exit Do
            End If
            NewDuplicateNumber += 1
        Loop

        ' The rename happens before the base paste handling runs.
        MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
    End Sub

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        ' Guards the increment: a value whose trimmed text is exactly "0" is reset to "1" after a
        ' warning, before the change is passed on. Text such as "00" does not match this test.
        If ValueHolder IsNot Nothing Then
            If ValueHolder.Name = "Order number increment" Then
                If ValueHolder.GetValue(Me, True).Trim = "0" Then
                    Session.ShowMessage("Increment can not be 0.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    ValueHolder.SetValue(Me, "1", True, False)
                End If
            End If
        End If
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
    End Sub
End Class
