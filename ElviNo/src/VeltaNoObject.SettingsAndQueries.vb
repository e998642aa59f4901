<System.Serializable()> Partial Public Class VeltaNoObject
    Inherits VeltaNoBaseObject
    Implements VeltaNoInterfaces.IVeltaNoMenuCaller


#Region " Settings Management "

    ''' <summary>
    ''' An existing setting with the same name (spaces ignored) is reused. Its value is rewritten
    ''' only when Update is True, and ReadOnly and Displayed are left as they were.
    ''' </summary>
    Public Function AddSetting(ByVal Name As String, ByVal Type As VeltaNoSetting.Types, _
        Optional ByVal DefaultValue As String = "", Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal Update As Boolean = False, _
        Optional ByVal Displayed As Boolean = True, Optional ByVal OverwriteRevisionStatus As Boolean = False) As VeltaNoSetting

        Dim Setting As VeltaNoSetting
        Setting = GetSettingByName(Name)
        If Setting Is Nothing Then
            If Displayed = False Then
                ' DoNotAddToUI is shared and read by the constructor, so it is reset right after
                ' construction to keep later settings unaffected.
                VeltaNoSetting.DoNotAddToUI = True
            End If
            Setting = New VeltaNoSetting(Me, Type, Name, "", False, False, True, OverwriteRevisionStatus)
            VeltaNoSetting.DoNotAddToUI = False
            ' IsSystem is raised while the default is written. The backing fields then take the
            ' owner's IsSystem flag and ReadOnly, so ReadOnly is applied only after the value is
            ' set.
            Setting.IsSystem = True
            Setting(True) = DefaultValue
            Setting._IsSystem = Me.IsSystem
            Setting._ReadOnly = [ReadOnly]
            Setting.Displayed = Displayed
        Else
            If Update = True Then
                Setting(True) = DefaultValue
            End If
        End If

        Return Setting

    End Function

    Public Function AddSetting(ByVal Name As String, ByVal Type As VeltaNoSetting.Types, ByVal ListType As VeltaNoSetting.ListTypes, ByVal RawList As String, _
                               Optional ByVal DefaultValue As String = "", Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal Update As Boolean = False, _
                               Optional ByVal Displayed As Boolean = True, Optional ByVal OverwriteRevisionStatus As Boolean = False) As VeltaNoSetting
        Dim Setting As VeltaNoSetting

        'All those settings (including DefaultValue) should be done at the AddSetting function.
        'And not in here. Otherwise, when the workobject is subject to a newrevision, 
        'an event will be backloged for the rootobject and executed when the rootobject.Initiate is called.
        'At that time, this code will be executed and overwrite the settings defined by the user...
        Setting = AddSetting(Name, Type, DefaultValue, [ReadOnly], Update, Displayed, OverwriteRevisionStatus)
        'Should not do a Process event here. Just add the setting and move on.
        Setting.ListType = ListType
        ' ListType and RawList are applied on every call, even when an existing setting was
        ' returned and Update is False.
        Setting.RawList(True) = RawList

        Return Setting

    End Function

    Public Overridable ReadOnly Property Settings() As VeltaNoDictionary
        Get
            ' The cache is built once from child settings, and is only stored once it is full: a
            ' save thread and the UI may both read it while the other rebuilds it. An exception
            ' before the dictionary exists retries the loop. Once it exists, an exception is
            ' rethrown and nothing is cached.
            Dim NewSettings As VeltaNoDictionary = Nothing
            Do
                Try
                    If _CashedSettings Is Nothing Then
                        NewSettings = New VeltaNoDictionary
                        Dim MyChild As VeltaNoBaseObject
                        Dim ChildKey As String
                        For Each MyChild In Children.List
                            Dim MyObject As VeltaNoSetting = TryCast(MyChild, VeltaNoSetting)
                            If MyObject IsNot Nothing Then
                                ' Keys drop spaces. GetSettingByName drops them too, so "Drawing
                                ' Number" and "DrawingNumber" find the same entry.
                                ChildKey = MyObject.Name.Replace(" ", "")
                                NewSettings.Add(MyObject, ChildKey)
                            End If
                        Next
                        _CashedSettings = NewSettings
                    End If
                    If _CashedSettings IsNot Nothing Then
                        Exit Do
                    End If
                Catch ex As Exception
                    If NewSettings IsNot Nothing Then
                        Throw ex
                    End If
                End Try
            Loop
            Return _CashedSettings

        End Get
    End Property


    Public Overridable ReadOnly Property GetSettingByName(ByVal Name As String) As VeltaNoSetting
        Get
            Name = Name.Replace(" ", "")
            ' TryCast yields Nothing when the entry is missing or is not a VeltaNoSetting.
            Return TryCast(Settings(Name, -1), VeltaNoSetting)
        End Get
    End Property

#End Region


#Region "Query Management"

    '   Query definition
    '   Syntaxic summary of a query
    '   <objectquery>[.<objectquery>]
    '       Objectquery        =    <propertyname>[(<Parameters>)]
    '       <propertyname>    =     Name of the object or setting  Item in [] are optional
    '                                or a function known to the VeltaNoObject 
    '       <Parameters>     =     <Parameter>
    '       <Parameter>      =     Objectquery
    '                              DisplayType=displaytypevalue
    '                                  <Displaytypevalue> = true | yes  | <other values> | false | no 
    '                              Recurse=<true>
    '                              LinkDirection=both|child|parent|next|previous
    '                              Where=condition
    '                              SortBy=propertyname
    '                              SortOrder=asc|ascending|desc|descending

    '   Execute the query on the object and return the result in a string
    Public Function ExecuteQuery(ByVal Query As String, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult

        ' The key starts with GlobalID, so the same text on two objects is cached separately.
        ' Outer spaces and case are ignored, but inner spacing is not.
        Dim CashedQueryKey As String = GlobalID & Query
        CashedQueryKey = CashedQueryKey.Trim().ToUpper()
        If Me.ShouldByPassCashedQueryResults(Query) = False Then
            ' A hit returns before the stack push, so nothing is evaluated and no intermediary
            ' objects are recorded.
            Dim ClonedQueryHolder As VeltaNoQueryResult = VeltaNoQueryResult.CashedQueryResults.GetClonedQueryResult(CashedQueryKey)
            If ClonedQueryHolder IsNot Nothing Then
                Return ClonedQueryHolder
            End If
        End If

        '-- Parse and record paranthesis
        Query = RetrieveParsedParenthisisValue(Query)
        '-- Record the entire query
        Dim BaseQuery As String = Query
        Dim FirstQuery As String       'content of the query with the next sub queries
        ' After GetFirstQuery runs, Query holds only the remainder, which is copied here into
        ' NextQuery.
        Dim NextQuery As String             'the content of the query following FirstQuery
        Dim QueryParameters As VeltaNoQueryParameters        'The query Parameters

        '--We need to trim the query and replace the CR/LF
        If Query.Trim() = "" Then
            ' A blank query returns the given result unchanged, before anything is pushed on the
            ' stack.
            Return (QueryResult)
        End If

        '--Which Query to execute ?
        FirstQuery = GetFirstQuery(Query)
        '--Save the Next Query which is everything in Query after the first query
        NextQuery = Query

        '-- Verify if there is no synthax error in our query

        If VerifyQuerySynthax(FirstQuery) = False Then
            QueryResult(True) = cstReturnSyntaxError
            Return QueryResult
        End If

        '--If this is the first query being executed for that object then 
        '  define this object as the initial caller object
        ObjectQueryStackList.Add(Me)

        ' Every call that gets past the syntax check pushes its object onto ObjectQueryStackList,
        ' so a count of 1 means this is the outermost query. The returns before this point push
        ' nothing, which keeps the pop near the end balanced.
        If ObjectQueryStackList.Count = 1 Then
            VeltaNoQueryResult.InitialCallerObject = Me
            '--to initialize intermediaryObjects Datastructure
            QueryIntermediaryObjects = New VeltaNoDictionary
        End If

        '--At this point we need to replace quoted text with
        '  prestablished values so that they arent affected by the
        '  eventure editions we want to do
        '  ie remove CR/LF etc..
        '--Replace the quoted text
        ParseQuotes(FirstQuery)
        '-- Remove all unwanted Character
        ' get Rif of unwanted characters
        FirstQuery = FirstQuery.Replace(vbCrLf, "").Replace(" ", "").Replace(vbTab, "")
        '--Substitude all parenthesized content
        Dim StartPosition As Integer = 0
        ParseParenthisis(FirstQuery, StartPosition)
        ' BaseFirstQuery is captured after the parameters were swapped for a placeholder key and
        ' before GetParameterString strips them. The recursive call below receives that key form,
        ' and the restore at the top of ExecuteQuery turns it back into "(...)". This only works
        ' because ParsedParenthisis is kept until the outermost call clears it.
        Dim BaseFirstQuery As String = FirstQuery
        '--Get the Query parameters
        QueryParameters = New VeltaNoQueryParameters(GetParameterString(FirstQuery), QueryResult)
        '--We need to replace FirstQuery to upper case
        FirstQuery = FirstQuery.ToUpper()
        '--We need to add values to the QueryResult that are related to
        '  the way the Query is parsed
        QueryResult.SetPrefixAndSuffix(QueryParameters)
        Try
            '--Evaluate the query and return the result
            QueryResult = EvaluateQuery(FirstQuery, QueryParameters, QueryResult)

            '--Add the results of this query to the intermedairy objects list
            Me.AddToIntermediaryObjectsList(QueryResult.ResultList)

            ' LastIndex is fixed before the loop, so results appended here are not walked again at
            ' this level. Deeper levels come from the nested call, which carries the same Recurse
            ' parameter. For example, if A has children B and C and B has child D, the list ends
            ' as B, C, D.
            If QueryParameters.Recurse Then
                '-- In case of query recuse we add the entries of this query
                '    As entry to subsequent queries.
                '    It is important to notice, that the prefix are plitten between different queries
                Dim i, LastIndex As Integer
                LastIndex = QueryResult.ResultList.Count - 1
                For i = 0 To LastIndex
                    Dim SingleResultObject As VeltaNoObject
                    SingleResultObject = QueryResult.ResultList(i)
                    If QueryIntermediaryObjects.ContainsKey(SingleResultObject.ID) = False Then
                        QueryIntermediaryObjects.Add(SingleResultObject, "")
                    End If
                    ' An object still being queried further up (one linked back) is not queried again.
                    If ObjectQueryStackList.Contains(SingleResultObject) Then Continue For
                    Dim NewQueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult()
                    '- execute the query
                    Dim NewQueryResultstring As VeltaNoQueryResult
                    NewQueryResultstring = SingleResultObject.ExecuteQuery(BaseFirstQuery, NewQueryResult)
                    '- add these results to the global result
                    QueryResult.ResultList.AddRange(NewQueryResultstring.ResultList)
                    '- clear the blank query result
                    NewQueryResult.Remove()
                Next
            End If
            '- set the display type
            QueryResult.SetDisplayType(QueryParameters.DisplayType)

            ' The where clause, collection switches and the chained remainder are skipped when the
            ' first segment produced a syntax error or an unknown query.
            If QueryResult.RawResultstring <> cstNoSuchQueryError _
                    And QueryResult.RawResultstring <> cstReturnSyntaxError _
                Then

                QueryResult = Me.ApplyWhereClause(QueryResult, QueryParameters)
                '--If Item was requerred then get the Item (whose number is defined in QUeryParameters.Item) from
                ' the result list
                QueryResult = Me.ProcessCollectionQuerySwitches(QueryResult, QueryParameters)
                '--IF the Query is not ended, create a new query result dim
                '  foreach item of the current result list, run the next queries
                If NextQuery.Trim() <> "" Then

                    ' The remainder runs once per object in the current result. Non-error strings
                    ' are joined with this segment's separator, so names X and Y give "X,Y". Error
                    ' results add neither text nor objects.
                    Dim NewQueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult()
                    NewQueryResult.Owner = QueryResult.Owner
                    For Each MyObject As VeltaNoObject In QueryResult.ResultList
                        Dim NextQueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult()
                        NextQueryResult = MyObject.ExecuteQuery(NextQuery, NextQueryResult)

                        If NextQueryResult.Error = False Then
                            If NewQueryResult(True).Trim() = "" Then
                                NewQueryResult(True) = NextQueryResult.RawResultstring
                            Else
                                NewQueryResult(True) &= QueryParameters.Separator & NextQueryResult.RawResultstring
                            End If
                            NewQueryResult.ResultList.AddRange(NextQueryResult.ResultList)
                        End If
                        ' These fields are overwritten on every pass, so the last object's values
                        ' win, even when that object returned an error.
                        NewQueryResult.LastQueriedPropertyDefinition = NextQueryResult.LastQueriedPropertyDefinition
                        NewQueryResult.LastQueriedWorkObject = NextQueryResult.LastQueriedWorkObject
                        NewQueryResult.Prefix = NextQueryResult.Prefix
                        NewQueryResult.Suffix = NextQueryResult.Suffix
                        NextQueryResult.Remove()
                    Next
                    QueryResult.Remove()
                    QueryResult = NewQueryResult
                End If

            End If

        Catch ex As Exception
            ' Processing continues after an exception with whatever QueryResult holds at that
            ' point. It is still de-duplicated, popped and offered to the cache.
            VeltaNoQueryResult.InitialCallerObject = Nothing
        End Try
        QueryResult(True) = RemoveDuplicateStringValueIfRequired(QueryResult(False), QueryParameters)

        If ObjectQueryStackList.Count > 0 Then
            ObjectQueryStackList.RemoveAt(ObjectQueryStackList.Count - 1)
        End If
        If ObjectQueryStackList.Count = 0 Then
            VeltaNoQueryResult.InitialCallerObject = Nothing
            '--Set the list of displayed objects
            QueryResult.SetDisplayedObjects()
            '-- Record the source query and source object in the query result
            QueryResult.SourceQuery = BaseQuery
            QueryResult.SourceVeltaNoObject = Me
            If Me.QueryIntermediaryObjects.ContainsKey(Me.ID) = False Then
                Me.QueryIntermediaryObjects.Add(Me, "")
            End If
            ' The outermost object is added first so that it always appears among the intermediary
            ' objects.
            QueryResult.IntermediaryObjects = New VeltaNoDictionary(Me.QueryIntermediaryObjects)
            ' Placeholder keys are numbered from the dictionary count and read back by nested
            ' calls. They are cleared only here, at the outermost level, so keys stay unique and
            ' resolvable for the whole query tree.
            ParsedParenthisis.Clear()
            ParsedQuotes.Clear()
            ' SortBy is taken from the first segment's parameters. The sort here runs only at the
            ' outermost level and is always ascending.
            If QueryParameters.SortBy.Trim() <> "" Then
                QueryResult.SortAscending = True
                QueryResult.SortResultList(QueryParameters.SortBy, True)
            End If
        End If

        ' Every level stores its own result under its object and query key. A failure to store is
        ' ignored, and the result is still returned.
        If ShouldByPassCashedQueryResults(CashedQueryKey) = False Then
            Try
                VeltaNoQueryResult.CashedQueryResults.Add(QueryResult)
            Catch ex As Exception

            End Try
        End If
        Return QueryResult

    End Function

    ''' <summary>
    ''' GetNumberedItem and GetQueriedObject read shared state (the numbered item, the query stack)
    ''' rather than the object and the query text. A cached answer for them could therefore differ
    ''' from a fresh one. The match is a plain substring test, so the words anywhere in the query,
    ''' even inside parameters, bypass the cache.
    ''' </summary>
    Private Function ShouldByPassCashedQueryResults(ByVal Query As String) As Boolean
        Dim returnValue As Boolean
        If Query Is Nothing Then
            Return True
        End If
        Try
            Select Case True
                Case VeltaNoQueryResult.ByPassCashedValue
                    Return True
                Case Query.ToUpper().Contains("GetNumberedItem".ToUpper())
                    Return True
                Case Query.ToUpper().Contains("GetStoredFiles".ToUpper())
                    Return True
                Case Query.ToUpper().Contains("GetQueriedObject".ToUpper())
                    Return True
            End Select
        Catch ex As Exception
            Return False
        End Try
        Return returnValue
    End Function
    '--return the string value of CurrentStringValue removing the duplicate substring values
    Private Function RemoveDuplicateStringValueIfRequired(ByVal CurrentStringValue As String, ByVal QueryParameters As VeltaNoQueryParameters) As String
        ' The first occurrence is kept, in order, compared case-sensitively. "A,B,A,a" becomes
        ' "A,B,a". A leading empty entry is lost in the join, so ",A" becomes "A". If anything
        ' throws, the input is returned unchanged.
        If QueryParameters.NoDuplicates Then
            Dim ReturnString As String = String.Empty
            Try
                Dim CurrentStringSubstringArray() As String = CurrentStringValue.Split(New String() {QueryParameters.Separator}, StringSplitOptions.None)
                Dim NewList As New List(Of String)
                For x As Integer = 0 To CurrentStringSubstringArray.GetUpperBound(0)
                    If NewList.Contains(CurrentStringSubstringArray(x)) = False Then
                        NewList.Add(CurrentStringSubstringArray(x))
                    End If
                Next
                For Each Item As String In NewList
                    If ReturnString <> String.Empty Then
                        ReturnString &= QueryParameters.Separator
                    End If
                    ReturnString &= Item
                Next

            Catch ex As Exception
                ReturnString = CurrentStringValue
            End Try
            Return ReturnString
        Else
            Return CurrentStringValue
        End If
    End Function


    Private Sub AddToIntermediaryObjectsList(ByVal ObjectList As List(Of VeltaNoObject))
        '--Add the results of this query to the intermedairy objects list
        For Each SingleObject As VeltaNoObject In ObjectList
            If QueryIntermediaryObjects.ContainsKey(SingleObject.ID) = False Then
                QueryIntermediaryObjects.Add(SingleObject, "")
            End If
        Next
    End Sub
    '---We need to verify if a query has a valid syntaxt
    Private Function VerifyQuerySynthax(ByVal Query As String) As Boolean
        Dim i As Integer
        If Query.Trim() = "" Then
            Return (False)
        End If
        '--We shoudl check if there is an odd number of double quotes...
        Do While i < Query.Length
            ' Each quoted section, including its quotes, is cut out of the local copy. An unpaired
            ' quote returns False. Parentheses inside quotes are therefore not counted below, so
            ' Name="a(b" still passes.
            If Query.Substring(i, 1) = ControlChars.Quote Then
                Dim Found As Boolean
                Do
                    Found = False
                    Query = Query.Substring(0, i) & Query.Substring(i + 1)
                    If i >= Query.Length Then
                        Exit Do
                    End If
                    If Query.Substring(i, 1) = ControlChars.Quote Then
                        Query = Query.Substring(0, i) & Query.Substring(i + 1)
                        i -= 1
                        Found = True
                        Exit Do
                    End If
                Loop Until Found
                If Found = False Then
                    Return (False)
                End If
            End If
            i += 1
        Loop

        Dim OpeningParenthisisCount As Integer
        Dim ClosingParenthisisCount As Integer
        i = 0
        Do
            Select Case True
                Case Query.Substring(i, 1) = "("
                    OpeningParenthisisCount += 1
                Case Query.Substring(i, 1) = ")"
                    ClosingParenthisisCount += 1
            End Select

            i += 1
            If i >= Query.Length Then
                Exit Do
            End If
        Loop
        If OpeningParenthisisCount <> ClosingParenthisisCount Then
            Return (False)
        End If


        Return True

    End Function


    ''' <summary>
    ''' Quoted text is replaced before spaces are removed and the query is upper-cased, so its
    ''' spaces and case are kept. Where=Name="My Part" stores My Part under the key numbered 0,
    ''' without the quotes.
    ''' </summary>
    Private Sub ParseQuotes(ByRef Query As String)
        Dim EnclosedText As String = ""
        Dim Key As String
        Dim i As Integer

        i = 0
        Do
            If i >= Query.Length Then
                Exit Do
            End If

            If Query.Substring(i, 1) = ControlChars.Quote Then
                '-- Quote detected start a search for the next " char
                Dim j As Integer
                i += 1
                j = i
                Do
                    If Query.Substring(j, 1) = ControlChars.Quote Then
                        '-- 2 quotes define a quoted text
                        j -= 1
                        EnclosedText = Query.Substring(i, j - i + 1)
                        Key = cstParsedQuotePrefix & ParsedQuotes.Count.ToString() & "_"
                        ParsedQuotes.Add(Key, EnclosedText)
                        '-- Replace the text in the query result
                        Query = Query.Substring(0, i - 1) & Key & Query.Substring(j + 2)
                        i += Key.Length - 2
                        Exit Do
                    End If
                    j += 1
                Loop

            End If
            i += 1
        Loop

    End Sub

    ''' <summary>
    ''' Scanning starts at index 1. Inner groups are replaced first. For example, A(B(c)) first
    ''' stores c under the key numbered 0, then stores B plus that key under the key numbered 1, and
    ''' leaves A followed by key 1. Position ends on the last character of the inserted key.
    ''' </summary>
    Private Sub ParseParenthisis(ByRef Query As String, Optional ByRef Position As Integer = 0)
        Do
            '--We increment
            Position += 1
            If Position >= Query.Length Then
                Exit Sub
            End If

            Select Case True
                Case Query.Substring(Position, 1) = "("
                    Dim StartingParenthisisPosition As Integer = Position
                    Dim ParenthisisContent As String
                    Dim NewPosition As String
                    ParseParenthisis(Query, Position)
                    ParenthisisContent = Query.Substring(StartingParenthisisPosition + 1, Position - StartingParenthisisPosition - 1)
                    Dim Key As String = cstParsedParenthisisPrefix & ParsedParenthisis.Count.ToString() & "_"
                    ParsedParenthisis.Add(Key, ParenthisisContent)
                    NewPosition = Query.Substring(0, StartingParenthisisPosition) & Key
                    '-- We replace the parenthisis contents with the recorded key.
                    Query = NewPosition & Query.Substring(Position + 1)
                    Position = NewPosition.Length - 1

                Case Query.Substring(Position, 1) = ")"
                    Exit Sub
            End Select
        Loop

    End Sub

    ''' <summary>
    ''' Query is ByRef. The first segment is returned and Query keeps only what follows the first
    ''' top-level dot. Examples: "Parent.Name" gives "Parent" and leaves "Name". "A(x.y).B" gives
    ''' "A(x.y)" and leaves "B".
    ''' </summary>
    Private Function GetFirstQuery(ByRef Query As String) As String

        Dim FirstQueryr As String
        FirstQueryr = Query
        Try
            Dim DotPosition As Integer = Query.IndexOf("."c)
            If DotPosition = -1 Then
                'There is no sub query
                FirstQueryr = Query
                Query = ""
                Return (FirstQueryr)
            End If

            Dim FirstParenthisisPos As Integer
            Dim CurrentPos As Integer
            Dim ClosingPListenthisisCount As Integer
            Dim OpeningParenthisisCount As Integer
            Dim QuoteCounter As Integer
            FirstParenthisisPos = Query.IndexOf("("c)
            If FirstParenthisisPos > -1 Then
                Do
                    ' Dots inside parentheses or between quotes do not split. A closing
                    ' parenthesis that balances the count ends the scan, and the character after
                    ' it is taken as the separating dot.
                    CurrentPos += 1
                    Select Case True
                        Case Query.Substring(CurrentPos, 1) = ")"
                            ClosingPListenthisisCount += 1
                            If ClosingPListenthisisCount = OpeningParenthisisCount Then
                                Exit Do
                            End If
                        Case Query.Substring(CurrentPos, 1) = "("
                            OpeningParenthisisCount += 1
                        Case Query.Substring(CurrentPos, 1) = """"
                            QuoteCounter += 1
                            If QuoteCounter = 2 Then
                                QuoteCounter = 0
                            End If
                        Case Query.Substring(CurrentPos, 1) = "."
                            '--We have an opened parenthisis without closing
                            '  the Query can still be interpreted
                            If OpeningParenthisisCount = ClosingPListenthisisCount And QuoteCounter = 0 Then
                                'We found the FistParenthisis
                                CurrentPos -= 1
                                Exit Do
                            End If
                    End Select

                Loop
            Else
                If DotPosition > -1 Then
                    CurrentPos = DotPosition - 1   '--We fix the currentPosition so that it doesnt influence the rest of the treatment
                Else
                    CurrentPos = Query.Length - 1
                End If
            End If

            If CurrentPos + 1 = Query.Length Then
                FirstQueryr = FirstQueryr
                Query = ""
                Return (FirstQueryr)
            End If

            ' CurrentPos + 1 is the separating dot, so the remainder starts one character later.
            Query = FirstQueryr.Substring(CurrentPos + 2)
            FirstQueryr = FirstQueryr.Substring(0, CurrentPos + 1)

            Return (FirstQueryr)
        Catch ex As Exception

            Return (Query)
        End Try

    End Function

    '--Getting the query parameters and replacing the parenthisis content in the first query
    Private Function GetParameterString(ByRef FirstQuery As String) As String
        ' FirstQuery is ByRef and comes back as the bare name.
        ' "GetLinkedObjects(LinkDirection=child)" returns "LinkDirection=child" and leaves
        ' "GetLinkedObjects". The last character is assumed to be the closing parenthesis.
        Dim Result As String
        Dim ParameterString As String

        '--We have to replace all the substituted parenthisis
        '  in order to extract the string
        FirstQuery = RetrieveParsedParenthisisValue(FirstQuery)

        If FirstQuery.Contains("(") Then
            Dim ParenthisisPosition As Integer
            ParenthisisPosition = FirstQuery.IndexOf("("c)
            Result = FirstQuery.Substring(0, ParenthisisPosition)
            ParameterString = FirstQuery.Substring(ParenthisisPosition + 1, FirstQuery.Length - ParenthisisPosition - 2)
            FirstQuery = Result
            Return ParameterString
        Else
            Return ""
        End If

    End Function

    '--replacing paranthesis content in query with what is in the kept in the dictionnary
    Protected Function RetrieveParsedParenthisisValue(ByVal Query As String) As String
        ' Only the first placeholder is restored. Keys nested inside the restored text stay as
        ' keys until the inner parse resolves them. The key ends at the first underscore after the
        ' prefix.
        Dim StartPosition As Integer = Query.IndexOf(cstParsedParenthisisPrefix)
        Dim EndPosition As Integer
        Dim ParsedParenthisisKey As String
        Dim FinalQuery As String
        If StartPosition = -1 Then
            Return Query
        End If
        EndPosition = Query.IndexOf("_"c, StartPosition + 1)

        ParsedParenthisisKey = Query.Substring(StartPosition, EndPosition - StartPosition + 1)
        FinalQuery = Query.Substring(0, StartPosition) & "(" & ParsedParenthisis(ParsedParenthisisKey) & ")"
        If EndPosition < Query.Length Then
            FinalQuery &= Query.Substring(EndPosition + 1, Query.Length - EndPosition - 1)
        End If

        Return FinalQuery
    End Function
    Public Shared Function RetrieveParsedQuotedValue(ByVal Query As String) As String
        ' The prefix is searched in upper case because the first query is upper-cased after quotes
        ' were replaced.
        Dim StartPosition As Integer = Query.IndexOf(cstParsedQuotePrefix.ToUpper())
        Dim EndPosition As Integer
        Dim ParsedQuoteKey As String
        Dim FinalQuery As String
        If StartPosition = -1 Then
            Return Query
        End If
        ' The key ends at the first underscore after the prefix, so one quoted key is resolved
        ' per call.
        EndPosition = Query.IndexOf("_"c, StartPosition + 1)

        ParsedQuoteKey = Query.Substring(StartPosition, EndPosition - StartPosition + 1)
        FinalQuery = Query.Substring(0, StartPosition) & ParsedQuotes(ParsedQuoteKey)
        If EndPosition < Query.Length Then
            FinalQuery &= Query.Substring(EndPosition + 1, Query.Length - EndPosition - 1)
        End If
        Query = FinalQuery
        Return Query
    End Function

    '-- The method that actually performs the queries. 
    '   All the default queries should be added here.
    '   Any other query should be captured by the overridable
    '   class in VeltaNoWorkObject Class
    Public Overridable Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult

        '--This dim is used to contain what will be returned
        Dim ResultList As New List(Of VeltaNoObject)

        '-- Query Evaluation
        Select Case True
            Case BaseQuery = "ID"
                ' Appends to text already in the result, using the separator, instead of replacing
                ' it.
                If QueryResult(True).Trim() = "" Then
                    QueryResult(True) = Me.ID.ToString()
                Else
                    QueryResult(True) = QueryResult(True) & QueryParameters.Separator & Me.ID.ToString()
                End If

            Case BaseQuery = "GETPARENT" _
                Or BaseQuery = "PARENT"
                '   We have the case where we have to query the object parent
                '   Only one can exist, and the Query is quite limited
                '   (no recurse, no Whereclause, no Displaytype...)
                '   We get the Parent and we apply the property
                QueryResult.ResultList = GetParent()

            Case BaseQuery = "GETENVIRONMENT" _
                Or BaseQuery = "ENVIRONMENT"
                Dim Environ As VeltaNoEnvironment
                Environ = Environment(True)
                If Not Environ Is Nothing Then
                    QueryResult.ResultList.Add(Environ)
                End If

            Case BaseQuery = "GETSESSION"
                Dim MySession As VeltaNoSession = VeltaNoGlobalStuff.Session
                If Not MySession Is Nothing Then
                    QueryResult.ResultList.Add(MySession)
                End If

            Case BaseQuery = "GETLINKEDOBJECTS"
                QueryResult.ResultList = Me.GetLinkedObjects(QueryParameters.LinkDirection, QueryParameters.CardinalityRuleName)
            Case BaseQuery = "GETPROJECT" _
            Or BaseQuery = "GETROOTOBJECT"
                QueryResult.ResultList = GetRootObject()
            Case BaseQuery = "GETREVISIONS" _
                Or BaseQuery = "Revisions".ToUpper()
                QueryResult.ResultList = GetRevisions(QueryParameters)
            Case BaseQuery = "GetImmediateRevisionList".ToUpper()
                QueryResult.ResultList = GetImmediateRevisionList(QueryParameters)
            Case BaseQuery = "REVISION" _
                Or BaseQuery = "CURRENTREVISION" _
                Or BaseQuery = "GetCurrentGlobalRevision".ToUpper()
                QueryResult.ResultList = GetCurrentRevision()
            Case BaseQuery = "GetCurrentLocalRevision".ToUpper()
                QueryResult.ResultList = GetCurrentLocalRevision()
            Case BaseQuery = "GETFONTLIST"
                QueryResult(True) = GetFontList()
            Case BaseQuery = "DISPLAYEDLABEL"
                QueryResult(True) = Me.DisplayedLabelV2(Nothing, QueryParameters.ExtendedLabel, "-")
                QueryResult.ResultList.Add(Me)
            Case BaseQuery = "ExtendedDisplayedLabel".ToUpper() _
                Or BaseQuery = "DISPLAYEDLABELV2"
                QueryResult(True) = Me.DisplayedLabelV2(Nothing, True, "-")
                QueryResult.ResultList.Add(Me)
            Case BaseQuery = "IF"
                QueryResult = Me.ProcessIF(QueryParameters, QueryResult)
            Case BaseQuery = "TODAY"
                ' ToShortDateString follows the current culture, so the text format varies by
                ' machine.
                QueryResult(True) = Now.Date.ToShortDateString()
            Case BaseQuery = "GetNumberedItem".ToUpper()
                QueryResult.ResultList = Me.GetNumberedItem()
            Case BaseQuery = "GetQueriedObject".ToUpper
                QueryResult.ResultList = Me.GetQueriedObject(QueryParameters.Item)
            Case BaseQuery = "GetFilePath".ToUpper
                QueryResult(True) = Me.GetFullFilePath(Nothing)
            Case BaseQuery = "IsContainedIn".ToUpper
                QueryResult(True) = Me.IsContainedIn(QueryParameters.ReferenceQuery)
            Case Else
                'Added for revision control...
                'Need to be able to query information about a particular Setting.
                'For example "ActiveRevision", "DrawingNumber", "GlobalRevisionNumber", GlobalRevisionString", "RevisionString", "Scales", "Active", "RevisionAlwaysNeedNewMasterVersion"
                'already have a setting will situation where we need to query the setting.
                Dim Setting As VeltaNoSetting = CType(Me.Settings(BaseQuery, -1), VeltaNoSetting)
                ' BaseQuery arrives upper-cased with spaces removed, and setting keys also have no
                ' spaces. Any name not matched above is tried as a setting.
                If Not Setting Is Nothing Then
                    QueryResult.ResultList.Add(Setting)
                    QueryResult(True) = Setting(True)
                Else
                    QueryResult(True) = cstNoSuchQueryError
                End If

        End Select
        Return QueryResult

    End Function

    ''' <summary>
    ''' Runs ReferenceQuery from this object and checks whether this object is among the results.
    ''' The answer is returned as the TRUE or FALSE constant text. A blank reference gives FALSE.
    ''' </summary>
    Private Function IsContainedIn(ByVal ReferenceQuery As String) As String
        If ReferenceQuery Is Nothing OrElse ReferenceQuery.Trim = "" Then
            Return cstVeltaNoFALSE
        End If
        Dim ReturnValue As String = cstVeltaNoFALSE
        Dim ExecutedQueryresult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult
        ExecutedQueryresult = Me.ExecuteQuery(ReferenceQuery, ExecutedQueryresult)
        If ExecutedQueryresult.ResultList.Contains(Me) Then
            ExecutedQueryresult.Remove()
            ReturnValue = cstVeltaNoTRUE
        End If
        Return ReturnValue
    End Function

    Protected Function GetQueriedObject(Optional ByVal Item As String = "0") As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        Dim NumberItem As Integer = 0

        If Item.Trim = "" Then
            Item = "0"
        End If
        Try
            NumberItem = CInt(Item)
        Catch ex As Exception
            NumberItem = 0
        End Try

        ' Index 0 is the object on which the outermost query started, and the last entry is the
        ' object evaluating now. With a stack of A then a child of A, item 0 gives A, item 1 gives
        ' the child, and item 2 gives an empty list.
        Dim LastIndex As Integer = ObjectQueryStackList.Count - 1
        If LastIndex < NumberItem Then
            Return ReturnList
        End If
        Dim ReturnObject As VeltaNoObject = TryCast(ObjectQueryStackList(NumberItem), VeltaNoObject)
        If Not ReturnObject Is Nothing Then
            ReturnList.Add(ReturnObject)
        End If

        Return ReturnList
    End Function

    Private Function GetNumberedItem() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        If VeltaNoWorkObject.NumberedItem Is Nothing Then
        Else
            ReturnList.Add(VeltaNoWorkObject.NumberedItem)
        End If
        Return ReturnList
    End Function

    Private Function GetCurrentRevision() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        ' Gives an empty list when the root object has no configuration tools.
        If RootObject.ConfigurationTools(Nothing, False) Is Nothing Then
        Else
            ReturnList.Add(RootObject.ConfigurationTools(Nothing, False).CurrentRevision)
        End If
        Return ReturnList
    End Function

    Private Function GetCurrentLocalRevision() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        'Modified so there is no error if the current object does not have a revision control.
        Dim MyCurrentLocalVariable As VeltaNoObject = Me
        ' Walks up through parents until one has ChildConfigurationTools. If none has it, the list
        ' is empty and no error is raised.
        Do While (Not MyCurrentLocalVariable Is Nothing)
            If MyCurrentLocalVariable.ChildConfigurationTools Is Nothing Then
            Else
                ReturnList.Add(MyCurrentLocalVariable.ChildConfigurationTools.CurrentRevision)
                Return ReturnList
            End If
            MyCurrentLocalVariable = MyCurrentLocalVariable.Parent(False)
        Loop
        Return ReturnList
    End Function


#End Region


End Class
