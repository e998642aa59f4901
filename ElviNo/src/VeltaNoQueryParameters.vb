''' <summary>
''' Turns one query parameter string into named settings that query code reads back through
''' properties. The constructor splits the string into entries, then looks up each known key with
''' GetParameter, which keeps the field's default when the key is absent. ATTRIBUTES is further
''' split into a list by ParseAttributes. FORMAT is written straight into the caller's
''' VeltaNoQueryResult rather than kept here. Most flags stay as raw text until a property getter
''' reads them and maps the text to a Boolean, an Integer or an enum value.
''' </summary>
Public Class VeltaNoQueryParameters
    Private _InitialParameterString As String
    Private _WhereClause As String = ""
    Private _Separator As String = vbCrLf
    Private _Prefix As String = ""
    Private _Suffix As String = ""
    Private _Attributes As List(Of String)
    Private _Directory As String = ""
    Private _Name As String = ""
    Private _Class As String = ""
    Private _Overwrite As String = "FALSE"
    Private _ShowDialog As String = "FALSE"
    Private _Environment As String = ""
    ''' <summary>
    ''' Flags such as this one are stored as raw text, and their getters decide on every read
    ''' whether the text means true, so any spelling can be stored here without failing.
    ''' </summary>
    Private _Recurse As String = VeltaNoObject.cstVeltaNoFALSE
    Private _LinkDirection As String = "NONE"
    Private _CardinalityRuleName As String = ""
    Private _IfTestQuery As String = ""
    Private _QueryIfTRUE As String = ""
    Private _QueryIfFALSE As String = ""
    Private _Count As String = ""
    Private _Item As String = ""
    Private _Level As String = "1"
    Private _ExtendedLabel As String = VeltaNoObject.cstVeltaNoFALSE
    Private _StartIndex As String = "1"
    Private _IOType As String = "PLC IO"
    Private _SortBy As String = ""
    Private _ShowRawValue As String = VeltaNoObject.cstVeltaNoFALSE
    Private _ReferenceObjectQuery As String = ""
    Private _FlowThrough As String = "TRUE"
    Private _ShortValue As String = "FALSE"
    Private _NoDuplicates As String = "FALSE"
    Private _IncludeItself As String = "FALSE"
    Private _LastItem As String = ""
    Private _DisplayType As String = "STANDARD"
    Private _ReferenceQuery As String = ""
    Private _TestOn As String = ""
    Private _Scope As String = "Restricted"
    Private _ForSystems As String = "False"
    Private _Repeat As String = "0"
    Private _LocationQuery As String = ""
    ''' <summary>
    ''' This has no initializer, so it stays Nothing when the constructor exits early on a blank
    ''' string; otherwise it gets at least an empty string.
    ''' </summary>
    Private _Direction As String


    Public Sub New(ByVal ParameterString As String,
                   ByVal QueryResult As VeltaNoQueryResult)
        ' On a blank or whitespace-only string every field keeps its default,
        ' InitialParameterString and Attributes stay Nothing, and QueryResult is never touched.
        If Trim(ParameterString) = "" Then Exit Sub

        _InitialParameterString = ParameterString

        ' Every lookup below scans this whole array again, so the order of the calls has no effect
        ' on the values they find.
        Dim _queryParameters As String() = ParameterString.Split(VeltaNoObject.QueryParameterSeperator)

        _WhereClause = GetParameter("WHERE", _queryParameters, _WhereClause)
        _Separator = GetParameter("SEPARATOR", _queryParameters, _Separator)
        _Prefix = GetParameter("PREFIX", _queryParameters, _Prefix)
        _Suffix = GetParameter("SUFFIX", _queryParameters, _Suffix)
        _Directory = GetParameter("DIRECTORY", _queryParameters, _Directory)
        _Name = GetParameter("NAME", _queryParameters, _Name)
        _Class = GetParameter("CLASS", _queryParameters, _Class)
        _Overwrite = GetParameter("OVERWRITE", _queryParameters, _Overwrite)
        _ShowDialog = GetParameter("SHOWDIALOG", _queryParameters, _ShowDialog)
        _Recurse = GetParameter("RECURSE", _queryParameters, _Recurse)
        ' The key DIRECTION is also read at the end of this block into _Direction, so one entry
        ' fills both fields: this one is later mapped to an enum, that one is kept as text with an
        ' empty default.
        _LinkDirection = GetParameter("DIRECTION", _queryParameters, _LinkDirection)
        _CardinalityRuleName = GetParameter("CARDINALITY", _queryParameters, _CardinalityRuleName)
        _IfTestQuery = GetParameter("TEST", _queryParameters, _IfTestQuery)
        _QueryIfTRUE = GetParameter("TRUE", _queryParameters, _QueryIfTRUE)
        _QueryIfFALSE = GetParameter("FALSE", _queryParameters, _QueryIfFALSE)
        _Count = GetParameter("COUNT", _queryParameters, _Count)
        _Item = GetParameter("ITEM", _queryParameters, _Item)
        _Level = GetParameter("LEVEL", _queryParameters, _Level)
        _ExtendedLabel = GetParameter("EXTENDEDLABEL", _queryParameters, _ExtendedLabel)
        ' The empty default means a string without FORMAT resets any format already set on
        ' QueryResult, and a non-blank string with QueryResult set to Nothing fails here with a
        ' null reference.
        QueryResult.ResultStringFormat = GetParameter("FORMAT", _queryParameters, "")
        _StartIndex = GetParameter("STARTINDEX", _queryParameters, _StartIndex)
        _IOType = GetParameter("IOTYPE", _queryParameters, _IOType)
        _SortBy = GetParameter("SORTBY", _queryParameters, _SortBy)
        _ReferenceObjectQuery = GetParameter("REFERENCEOBJECTQUERY", _queryParameters, _ReferenceObjectQuery)
        _FlowThrough = GetParameter("FLOWTHROUGH", _queryParameters, _FlowThrough)
        _ShowRawValue = GetParameter("SHOWRAWVALUE", _queryParameters, _ShowRawValue)
        _ShortValue = GetParameter("SHORTVALUE", _queryParameters, _ShortValue)
        _NoDuplicates = GetParameter("NODUPLICATES", _queryParameters, _NoDuplicates)
        ' GetParameter compares against an upper-cased key, so mixed-case names must be
        ' upper-cased here, or they would never match.
        _IncludeItself = GetParameter("IncludeItself".ToUpper, _queryParameters, _IncludeItself)
        _LastItem = GetParameter("LASTITEM", _queryParameters, _LastItem)
        _DisplayType = GetParameter("DISPLAYTYPE", _queryParameters, _DisplayType)
        _ReferenceQuery = GetParameter("ReferenceQuery".ToUpper, _queryParameters, _ReferenceQuery)
        _TestOn = GetParameter("TestOn".ToUpper, _queryParameters, _TestOn)
        _Scope = GetParameter("Scope".ToUpper, _queryParameters, _Scope)
        _ForSystems = GetParameter("ForSystems".ToUpper, _queryParameters, _ForSystems)
        _Repeat = GetParameter("Repeat".ToUpper, _queryParameters, _Repeat)
        _LocationQuery = GetParameter("LocationQuery".ToUpper, _queryParameters, _LocationQuery)
        _Direction = GetParameter("Direction".ToUpper, _queryParameters, "")


        Dim _attributeParameter As String = GetParameter("ATTRIBUTES", _queryParameters, "")
        ' Attributes is built only when ATTRIBUTES has non-blank text, so callers must allow for
        ' it being Nothing.
        If _attributeParameter.Trim <> "" Then Call ParseAttributes(_attributeParameter)


        _Environment = GetParameter("ENV", _queryParameters, _Environment)

    End Sub

    ''' <summary>
    ''' Returns the value of the first entry whose key matches, so for a duplicated key the earlier
    ''' entry wins. An entry such as " where:a:b " is trimmed, its key "where" is upper-cased to
    ''' "WHERE", and everything after the first colon, "a:b", is passed to
    ''' RetrieveParsedQuotedValue.
    ''' </summary>
    Private Function GetParameter(ByVal ParameterName As String,
                                  ByVal ParameterArray As String(),
                                  ByVal DefaultValue As String) As String

        For _parameterCount As Integer = 0 To ParameterArray.GetUpperBound(0)
            Dim _parameter As String = ParameterArray(_parameterCount)
            _parameter = _parameter.Trim
            ' Entries without a colon cannot name a key and are skipped.
            If _parameter.Contains(":") = True Then
                ' Only the outer entry is trimmed, so a space before the colon stays in the key:
                ' "WHERE :x" yields "WHERE " and never matches.
                If _parameter.Substring(0, _parameter.IndexOf(":")).ToUpper = ParameterName Then
                    Return VeltaNoObject.RetrieveParsedQuotedValue(_parameter.Substring(_parameter.IndexOf(":"c) + 1))
                End If
            End If
        Next

        ' The default comes from the caller, which is how each field keeps its initializer value
        ' when its key is absent.
        Return DefaultValue

    End Function

    Private Sub ParseAttributes(ByVal AttributesParameter As String)
        ' Empty pieces are kept, so a value ending in a separator adds an empty string to the
        ' list.
        Dim _attributeValues As String() = AttributesParameter.Split(VeltaNoObject.QueryPropertyParameterSeperator)
        Dim _attributeCount As Integer = _attributeValues.GetUpperBound(0)

        ' A new list is made on each call, so any earlier attribute list is replaced rather than
        ' added to.
        _Attributes = New List(Of String)
        For _index As Integer = 0 To _attributeCount
            _Attributes.Add(_attributeValues(_index))
        Next
    End Sub

    Public ReadOnly Property InitialParameterString As String
        Get
            InitialParameterString = _InitialParameterString
        End Get
    End Property

    ''' <summary>
    ''' The only settable property, so callers can change the where clause after parsing while every
    ''' other setting stays fixed.
    ''' </summary>
    Public Property WhereClause As String
        Get
            WhereClause = _WhereClause
        End Get
        Set(ByVal value As String)
            _WhereClause = value
        End Set
    End Property

    Public ReadOnly Property Separator As String
        Get
            Separator = _Separator
        End Get
    End Property

    Public ReadOnly Property Prefix As String
        Get
            Prefix = _Prefix
        End Get
    End Property

    Public ReadOnly Property Suffix As String
        Get
            Suffix = _Suffix
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored list itself, so changes a caller makes to it are seen by every later
    ''' reader.
    ''' </summary>
    Public ReadOnly Property Attributes As List(Of String)
        Get
            Attributes = _Attributes
        End Get
    End Property

    Public Enum DisplayTypes
        Standard
        Hexadecimal
        Binary
    End Enum

    Public ReadOnly Property Directory As String
        Get
            Directory = _Directory
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Name = _Name
        End Get
    End Property

    Public ReadOnly Property [Class] As String
        Get
            [Class] = _Class
        End Get
    End Property

    Public ReadOnly Property Overwrite As String
        Get
            Overwrite = _Overwrite
        End Get
    End Property

    Public ReadOnly Property ShowDialog As String
        Get
            ShowDialog = _ShowDialog
        End Get
    End Property

    Public ReadOnly Property Environment As String
        Get
            Environment = _Environment
        End Get
    End Property

    Public ReadOnly Property Recurse As Boolean
        Get
            ' The text is trimmed and upper-cased before comparison, so "true" and " True " count
            ' as true only if cstVeltaNoTRUE is itself upper case. Any other text, including blank,
            ' is False.
            Dim _recurseValue As String = _Recurse.Trim.ToUpper

            Select Case _recurseValue
                Case VeltaNoObject.cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select

        End Get
    End Property

    ''' <summary>
    ''' Matching ignores case and outer spaces, so " from " gives FROM; any other text, including
    ''' the empty default, gives NONE.
    ''' </summary>
    Public ReadOnly Property LinkDirection As VeltaNoRelationalLink.LinkDirections
        Get
            Dim _linkDirectionValue As String = _LinkDirection.Trim.ToUpper

            Select Case _linkDirectionValue
                Case "TO"
                    Return VeltaNoRelationalLink.LinkDirections.TO
                Case "FROM"
                    Return VeltaNoRelationalLink.LinkDirections.FROM
                Case Else
                    Return VeltaNoRelationalLink.LinkDirections.NONE
            End Select
        End Get
    End Property

    Public ReadOnly Property CardinalityRuleName As String
        Get
            Return _CardinalityRuleName
        End Get
    End Property

    Public ReadOnly Property IfTestQuery As String
        Get
            Return _IfTestQuery
        End Get
    End Property

    Public ReadOnly Property QueryIfTRUE As String
        Get
            Return _QueryIfTRUE
        End Get
    End Property

    Public ReadOnly Property QueryIfFALSE As String
        Get
            Return _QueryIfFALSE
        End Get
    End Property

    ''' <summary>
    ''' The stored text is trimmed and upper-cased on every read, so " all " is returned as "ALL".
    ''' </summary>
    Public ReadOnly Property Count As String
        Get
            Return _Count.Trim.ToUpper
        End Get
    End Property

    Public ReadOnly Property Item As String
        Get
            Return _Item
        End Get
    End Property

    Public ReadOnly Property Level As String
        Get
            Return _Level
        End Get
    End Property

    ''' <summary>
    ''' Same rule as Recurse: after trimming and upper-casing, only text equal to cstVeltaNoTRUE
    ''' gives True.
    ''' </summary>
    Public ReadOnly Property ExtendedLabel As Boolean
        Get
            Dim _extendedLabelValue As String = _ExtendedLabel.Trim.ToUpper

            Select Case _extendedLabelValue
                Case VeltaNoObject.cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The comparison is exact and untrimmed, so only the text "0" gives 0; " 0", "00" and any
    ''' other text give 1.
    ''' </summary>
    Public ReadOnly Property StartIndex As Integer
        Get
            Select Case _StartIndex
                Case "0"
                    Return 0
                Case Else
                    Return 1
            End Select
        End Get
    End Property

    Public ReadOnly Property IOType As String
        Get
            IOType = _IOType
        End Get
    End Property

    Public ReadOnly Property SortBy As String
        Get
            Return _SortBy
        End Get
    End Property

    Public ReadOnly Property ShowRawValue As Boolean
        Get
            Dim _showRawValueText As String = _ShowRawValue.Trim.ToUpper

            Select Case _showRawValueText
                Case VeltaNoObject.cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public ReadOnly Property ReferenceObjectQuery As String
        Get
            Return _ReferenceObjectQuery
        End Get
    End Property

    ''' <summary>
    ''' The default "TRUE" yields True only when it equals cstVeltaNoTRUE after upper-casing; any
    ''' other stored text gives False.
    ''' </summary>
    Public ReadOnly Property FlowThrough As Boolean
        Get
            Dim _flowThroughValue As String = _FlowThrough.Trim.ToUpper

            Select Case _flowThroughValue
                Case VeltaNoObject.cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public ReadOnly Property ShortValue As Boolean
        Get
            Dim _shortValueText As String = _ShortValue.Trim.ToUpper

            Select Case _shortValueText
                Case VeltaNoObject.cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' After trimming and upper-casing, only text equal to cstVeltaNoTRUE turns duplicate removal
    ''' on; an unset value stays "FALSE" and gives False.
    ''' </summary>
    Public ReadOnly Property NoDuplicates As Boolean
        Get
            Dim _noDuplicatesValue As String = _NoDuplicates.Trim.ToUpper

            Select Case _noDuplicatesValue
                Case VeltaNoObject.cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public ReadOnly Property IncludeItself As Boolean
        Get
            Dim _includeItselfValue As String = _IncludeItself.Trim.ToUpper

            Select Case _includeItselfValue
                Case VeltaNoObject.cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public ReadOnly Property LastItem As String
        Get
            Return _LastItem
        End Get
    End Property

    ''' <summary>
    ''' Both names must be written out in full, case aside: "HEX", "BIN" and any other text give
    ''' Standard.
    ''' </summary>
    Public ReadOnly Property DisplayType As DisplayTypes
        Get
            Dim _displayTypeValue As String = _DisplayType.Trim.ToUpper

            Select Case _displayTypeValue
                Case "BINARY"
                    Return DisplayTypes.Binary
                Case "HEXADECIMAL"
                    Return DisplayTypes.Hexadecimal
                Case Else
                    Return DisplayTypes.Standard
            End Select
        End Get
    End Property

    Public ReadOnly Property ReferenceQuery As String
        Get
            Return _ReferenceQuery
        End Get
    End Property

    Public ReadOnly Property TestOn As String
        Get
            Return _TestOn
        End Get
    End Property

    Public ReadOnly Property Scope As String
        Get
            Return _Scope
        End Get
    End Property

    ''' <summary>
    ''' The default "False" is upper-cased to "FALSE" before comparison, so it gives False as long
    ''' as cstVeltaNoTRUE differs from that text.
    ''' </summary>
    Public ReadOnly Property ForSystems As Boolean
        Get
            Dim _forSystemsValue As String = _ForSystems.Trim.ToUpper

            Select Case _forSystemsValue
                Case VeltaNoObject.cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' CInt converts the text and rounds fractions, so "2.5" becomes 2. Empty, non-numeric or
    ''' out-of-range text throws, and the Catch turns that into 0.
    ''' </summary>
    Public ReadOnly Property Repeat As Integer
        Get
            Try
                Return CInt(_Repeat)
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property LocationQuery As String
        Get
            Return _LocationQuery
        End Get
    End Property

    ''' <summary>
    ''' Raw text of the same DIRECTION entry that LinkDirection maps to an enum. It is empty when
    ''' the key is absent and Nothing when the constructor exited early on a blank string.
    ''' </summary>
    Public ReadOnly Property Direction As String
        Get
            Return _Direction
        End Get
    End Property

End Class
