' Provides the query helpers, linking operations and structural navigation for VeltaNoObject.
' Query results are post-processed by a where-clause filter that keeps only objects whose clause
' is not false, and by the Count, Item, LastItem and Repeat switches. Where clauses and IF tests
' are evaluated by EvaluateEquation, which splits the clause with SplitClause, resolves each side
' through ExecuteQuery and compares the zero-padded upper-cased texts. LinkWith, UnlinkFrom and
' DeleteObject change composition or relational links, clear the affected objects' caches and then
' raise value-changed or deleted events. Parent and Children are built from the _Parents and
' _Children link lists and kept in per-object caches until those caches are cleared.
Imports WW
Imports WW.Cad.Base
Imports WW.Cad.Model
Imports WW.Math
Imports WW.Math.Geometry
Imports System.IO

Partial Public Class VeltaNoObject
    Inherits ElviNo.VeltaNoBaseObject
    Implements VeltaNoInterfaces.IVeltaNoMenuCaller

#Region " Query machanism flags "
#Region " Menu stuff query "

#End Region

#End Region
#Region " Query machanism routines "
    '********************************************************************
    '
    Private Function ProcessCollectionQuerySwitches(ByVal QueryResult As VeltaNoQueryResult, ByVal QueryParameters As VeltaNoQueryParameters) As VeltaNoQueryResult

        ' With no parameters there is no switch to apply, so the result is returned as it came in.
        If QueryParameters Is Nothing Then
            Return QueryResult
        End If
        'NOTE:  ProcessCollectionQuerySwitches switch `Count' handling code is
        'duplicated in ExecuteQueryThatReturnsList function of VeltaNoSession
        'so do the same type of modification to both if needed. Also the item
        'and hte last item query parameter processing is duplicated.


        If QueryParameters.Count = cstVeltaNoTRUE Then

            ' Count replaces the returned value with the number of objects, for example "3" for
            ' three results. The Item and LastItem switches are skipped, but the list itself is
            ' kept and Repeat below still runs.
            QueryResult(True) = QueryResult.ResultList.Count.ToString

        Else
            ' Item keeps only the object at a zero-based index. An index past the end leaves the
            ' list empty rather than failing.
            If QueryParameters.Item.Trim <> "" Then
                Try
                    ' A non-numeric Item makes CInt throw, and a negative index throws on the list
                    ' access below. Both land in the Catch, which empties the list.
                    Dim ItemNumber As Integer = CInt(QueryParameters.Item)

                    Dim SingleObject As VeltaNoObject = Nothing
                    ' The object is read before Clear, because clearing first would lose it.
                    If ItemNumber <= QueryResult.ResultList.Count - 1 Then
                        SingleObject = QueryResult.ResultList(ItemNumber)
                    End If
                    QueryResult.ResultList.Clear()
                    If SingleObject IsNot Nothing Then
                        QueryResult.ResultList.Add(SingleObject)
                    End If
                Catch ex As Exception
                    QueryResult.ResultList.Clear()
                End Try
            Else
                ' LastItem counts from the end, where 0 is the last object. With 5 objects and
                ' LastItem "1", the index is 5 - 1 - 1 = 3, which is the second to last.
                If QueryParameters.LastItem.Trim <> "" Then
                    Try
                        Dim ItemNumber As Integer = CInt(QueryParameters.LastItem)

                        Dim SingleObject As VeltaNoObject = Nothing
                        If ItemNumber <= QueryResult.ResultList.Count - 1 Then
                            SingleObject = QueryResult.ResultList(QueryResult.ResultList.Count - ItemNumber - 1)
                        End If
                        QueryResult.ResultList.Clear()
                        If SingleObject IsNot Nothing Then
                            QueryResult.ResultList.Add(SingleObject)
                        End If
                    Catch ex As Exception
                        QueryResult.ResultList.Clear()
                    End Try
                End If

            End If

        End If

        ' Each pass appends the list's current contents to itself, so the size doubles on every
        ' pass. With 3 objects and Repeat = 2, the list grows to 6 and then to 12. A Repeat below
        ' 1 leaves the list unchanged.
        For i As Integer = 1 To QueryParameters.Repeat
            QueryResult.ResultList.AddRange(QueryResult.ResultList)
        Next

        Return QueryResult

    End Function


    '*******************************************************************
    Private Function ProcessIF(ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult

        Dim ResultQUery As String = ""
        ' The test is evaluated against this object. If it yields neither true nor false, such as
        ' a syntax error, ResultQUery stays empty and that empty query is executed.
        Select Case EvaluateEquation(QueryParameters.IfTestQuery, Me)
            Case cstVeltaNoTRUE
                ResultQUery = RetrieveParsedParenthisisValue(QueryParameters.QueryIfTRUE)
            Case cstVeltaNoFALSE
                ResultQUery = RetrieveParsedParenthisisValue(QueryParameters.QueryIfFALSE)
        End Select

        Dim ResultOfTest As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult
        ' A fresh blank result is used so that the branch query cannot overwrite the caller's
        ' QueryResult before the outcome is known.
        ResultOfTest = ExecuteQuery(ResultQUery, ResultOfTest)


        ' When the chosen branch is not an executable query, the branch text is returned as a
        ' literal with its surrounding quotes stripped.
        If ResultOfTest(True) = cstNoSuchQueryError OrElse ResultOfTest(True) = cstReturnSyntaxError Then
            'The result of the ExecuteQuery is not a qyery value so 
            'this means return the query between quotes as a text value.

            QueryResult(True) = RetrieveParsedQuotedValue(ResultQUery)

            'The query is not an executable query or a value
        Else
            QueryResult(True) = ResultOfTest(True)
        End If

        ' Remove is called on the temporary result only after its value has been copied into
        ' QueryResult.
        ResultOfTest.Remove()

        Return QueryResult
    End Function
    '*******************************************************************
    Private Function GetFontList() As String

        ' Builds a CRLF-separated list of installed font family names with no trailing separator.
        ' The list is empty when no families are returned.
        Dim result As String = ""
        Dim ListOfFont() As System.Drawing.FontFamily
        ListOfFont = System.Drawing.FontFamily.Families
        For Each FileFont As System.Drawing.FontFamily In ListOfFont
            If result = "" Then
                result = FileFont.Name
            Else
                result = result & vbCrLf & FileFont.Name
            End If


        Next

        Return result

    End Function
    Private Function QueryIsSetting(ByVal BaseQuery As String) As Boolean

        ' A query counts as a setting only when its exact text is a key of Settings.
        If Settings.ContainsKey(BaseQuery) Then
            Return True
        Else
            Return False
        End If


    End Function
#End Region
#Region " Object method "
    'Save an object
    Public Overridable Function Save(ByVal Path As String, _
                                       ByVal Overwrite As Boolean, _
                                       Optional ByVal ShowDialog As Boolean = False, _
                                       Optional ByVal CreatePath As Boolean = False, _
                                       Optional ByVal ForSaveAs As Boolean = False, _
                                       Optional ByVal FromFileUpgrade As Boolean = False) As Boolean


        ' The check uses the object's own full file path, not the Path argument. The comparison
        ' against FilesRestored is trimmed and upper-cased, so case and surrounding spaces do not
        ' matter.
        Dim FullPATH As String = GetFullFilePath(Nothing)

        'IF FILE  had already been restored from the recycle bin don't save it since it's probably a
        'component of the recycle bin object but was mistakenly restored as an object.

        If VeltaNoTimeMachine.FilesRestored.Contains(FullPATH.Trim.ToUpper) Then
            Return False
        End If

        ' The current version is flagged before the structure is written.
        FlagCurrentVersionUsed()
        Dim Result As Boolean = VeltaNoIO.SaveObjectStructure(Me, VeltaNoIO.VeltaNoIOTypes.File, Path, Overwrite,
                                                             ShowDialog,
                                                             CreatePath,
                                                             Nothing,
                                                             ForSaveAs)
        ' GUI refresh is skipped during a file upgrade. Whether the save succeeded is returned
        ' either way.
        If Not FromFileUpgrade Then
            Session.RefreshGUIs()
        End If

        Return Result
    End Function
    ''' <summary>
    ''' Wraps Parent in a list of zero or one item, so callers that expect lists can use it. An
    ''' absent parent gives an empty list, not Nothing.
    ''' </summary>
    Protected Function GetParent() As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)
        If Parent Is Nothing Then
            Return Results
        End If
        Results.Add(Parent)
        Return Results

    End Function

    'Create a link between a source object and a destination
    Public Overridable Function LinkWith(ByVal DestinationObject As VeltaNoObject, _
                                Optional ByVal CardinalityRuleName As String = "", _
                                Optional ByVal ContextualLink As VeltaNoRelationalLink = Nothing, _
                                Optional ByVal ApplyCardinalityRules As Boolean = True) As VeltaNoRelationalLink

        'If No object selected then do nothing
        If DestinationObject Is Nothing Then Return Nothing

        'Don't link with an object that doesn't have the same root as the object itself
        If DestinationObject.RootObject IsNot Me.RootObject Then Return Nothing

        ' Nothing is returned when the destination is Nothing, has a different root, or is already
        ' linked.
        Dim NewLink As VeltaNoRelationalLink = Nothing

        ' Duplicates are detected by the destination ID among the FROM-direction links under the
        ' same cardinality rule name. The same pair can therefore be linked again under a
        ' different rule name.
        If Not LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, CardinalityRuleName).ContainsKey(DestinationObject.ID) Then


            ' One link object is registered on both ends, so each side sees the same link.
            NewLink = New VeltaNoRelationalLink(Me, DestinationObject, _
                                                CardinalityRuleName, _
                                                ContextualLink, _
                                                ApplyCardinalityRules)

            'Add link to source 
            AddToLinkedObjects(NewLink, -1)

            'Add link to destination 
            DestinationObject.AddToLinkedObjects(NewLink, -1)

            'Rehash the VeltaNo object associated to the link to refresh the object category
            ResetCachedLinksAndObjects()
            ' Both link caches are cleared before the value caches and before the events, so
            ' handlers that read links see the new one.
            DestinationObject.ResetCachedLinksAndObjects()

            ' False is passed here, unlike DeleteObject, which passes True when resetting linked
            ' objects.
            ResetCashedValues(False)
            DestinationObject.ResetCashedValues(False)


            DestinationObject.RaiseEvent_ObjectValueChanged(Nothing) 'THIS IS TO ENSURE CHANGE VALUES DISPLAY RENDERS (USED WHEN CHANING THE QUANTITY 
            'UNDER VALUE CHANGE PROPERTIES


            RaiseEvent_ObjectValueChanged(Nothing)
        End If

        ' The new link is returned, or Nothing when no link was created.
        Return NewLink

    End Function

    ''' <summary>
    ''' The ByRef set is keyed by ObjectUndoID. It lets a caller share one set across a chain of
    ''' resets so that each object is reset once, and repeat visits return False.
    ''' </summary>
    Public Overridable Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean

        If AlreadyResetObjects Is Nothing Then
            ' A caller that passes no set gets a new one, so a single call always performs the
            ' reset.
            AlreadyResetObjects = New HashSet(Of String)
        End If


        ' An object already in the set is skipped, and False tells the caller that nothing was
        ' reset.
        If AlreadyResetObjects.Contains(ObjectUndoID) Then
            Return False
        End If
        AlreadyResetObjects.Add(ObjectUndoID)

        'Ensure FromObjects is reload when needed
        _CashedLinksAndObjects = Nothing

        ' Clearing _CashedLinksAndObjects makes the next access rebuild it from the current links.
        Return True

    End Function

    'Removes a relational link
    Public Overridable Function UnlinkFrom(ByVal DestinationObject As VeltaNoObject, Optional ByVal Direction As ElviNo.VeltaNoRelationalLink.LinkDirections = VeltaNoRelationalLink.LinkDirections.NONE, Optional ByVal CardinalityRuleName As String = "", Optional ByVal RaiseRefresh As Boolean = True) As Boolean

        ' Objects inside a package are read-only. The user gets a message and False is returned
        ' before any link is touched.
        If Not RootObject Is Nothing Then
            If RootObject(True).IsPackage Then
                VeltaNoGlobalStuff.Session.ShowMessage(RootObject.DisplayedLabel(False) & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", System.Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
                Return False
            End If
        End If

        'Determine if the root of the object to delete is locked or not
        If RootObject IsNot Nothing AndAlso Me.IsObjectRevisionLocked(RootObject.ConfigurationTools(Nothing, False), False) = VeltaNoBaseObject.RevisionLockStatuses.Locked Then
            ' The lock check runs before the null-destination check, so a locked root returns
            ' False even when DestinationObject is Nothing.
            Session.ShowMessage(RootObject.DisplayedLabel(False) & " is revision locked.  Can't delete object.", System.Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
            Return False
        End If


        'If no object selected then simply do nothing
        If DestinationObject Is Nothing Then Return True

        ' Nothing to unlink counts as success (True above), whereas a missing link returns False.
        Dim Result As Boolean = False
        Dim Links As List(Of VeltaNoBaseObject) = GetLinksWithObject(DestinationObject, Direction, CardinalityRuleName).List
        If Links.Count > 0 Then
            ' Only the first matching link is deleted. Any further links to the same destination
            ' under the same direction and rule stay in place.
            Dim Link As VeltaNoRelationalLink = Links(0)
            Link.DeleteObject(RaiseRefresh)

            'Invalidate the links cashed of the source and the destination of the link
            Link.Source.ResetCachedLinksAndObjects()
            ' Both ends' link caches are cleared after the deletion, so later lookups no longer
            ' see the link.
            Link.Destination.ResetCachedLinksAndObjects()

            'RAISE an object value changed event for the source and destination
            'items of the deleted link
            Link.Source.RaiseEvent_ObjectValueChanged(Nothing)
            Link.Destination.RaiseEvent_ObjectValueChanged(Nothing)

            ' True is returned only when a link was actually deleted.
            Result = True

        End If


        Return Result


    End Function

    'Removes an object from it collections and delete it
    Public Overridable Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True,
        Optional ByVal ConfirmationMessage As Boolean = True,
        Optional ByVal OverrideSystemObject As Boolean = False,
        Optional ByVal DeleteFromCutOperation As Boolean = False)

        ' Packaged objects cannot be deleted. The user is told why and the sub exits without
        ' changes.
        If Not RootObject Is Nothing Then
            If RootObject(True).IsPackage Then
                VeltaNoGlobalStuff.Session.ShowMessage(RootObject.DisplayedLabel(False) & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", System.Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If

        'Determine if the root of the object to delete is locked or not
        If Me.IsObjectRevisionLocked(RootObject.ConfigurationTools(Nothing, False), False) = VeltaNoBaseObject.RevisionLockStatuses.Locked Then
            ' A revision-locked root blocks the deletion with a message.
            Session.ShowMessage(RootObject.DisplayedLabel(False) & " is revision locked.  Can't delete object.", System.Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
            Exit Sub
        End If


        'Prevent system object from being deleted.
        If Me.IsSystem And Not OverrideSystemObject Then
            ' System objects can be deleted only when OverrideSystemObject is True.
            VeltaNoGlobalStuff.Session.ShowMessage(Me.DisplayedLabel(False) & " is a system object.  It cannot be deleted.", System.Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' The parent is captured before removal so that the deleted event can still name the
        ' former parent.
        Dim ExParent As VeltaNoObject = Parent

        'Remove the object from the current config collections
        Dim CurrentConfiguration As VeltaNoConfigurationTools = RootObject.ConfigurationTools(Nothing, False)
        ' Removal is done through the editable object for the root's current configuration. The
        ' option and cache removals therefore apply within that configuration.
        Dim EditableObject As VeltaNoBaseObject = Me.GetEditableObject(CurrentConfiguration, False)
        EditableObject.RemoveFromCurrentOptions(CurrentConfiguration, Me)

        'Remove the object from the parent cashes
        EditableObject.RemoveFromCashes(ExParent)

        'To invalidate cashes of all linked object that should be seen as changed
        For Each LinkedObj As VeltaNoObject In LinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "").List
            ' True is passed to ResetCashedValues for every object returned for direction NONE
            ' with an empty rule name, so they reflect the deletion.
            LinkedObj.ResetCashedValues(True)
        Next

        'Raise object deleted message to remove object from trees that duplicate it

        If RaiseRefresh Then RaiseEvent_ObjectDeleted(ExParent)

    End Sub
    ''' <summary>
    ''' Copies the linked objects into a new list, so callers can change the result without touching
    ''' LinkedObjects.
    ''' </summary>
    Public Function GetLinkedObjects(Optional ByVal Direction As VeltaNoRelationalLink.LinkDirections = VeltaNoRelationalLink.LinkDirections.NONE, _
    Optional ByVal CardinalityRuleName As String = "") As List(Of VeltaNoObject)

        Dim Results As New List(Of VeltaNoObject)
        For Each Obj As VeltaNoObject In LinkedObjects(Direction, CardinalityRuleName).List
            Results.Add(Obj)
        Next
        Return Results
    End Function

    ''' <summary>
    ''' Wraps RootObject in a list of zero or one item, giving an empty list when there is no root.
    ''' </summary>
    Function GetRootObject() As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)

        If RootObject Is Nothing Then
            Return Results
        End If
        Results.Add(RootObject)

        Return Results


    End Function
    'Retrieve the list of Revision object of a VeltaNoObject
    'Overrided in children classes
    Public Overridable Function GetRevisions(Optional ByVal QueryParameters As VeltaNoQueryParameters = Nothing) As List(Of VeltaNoObject)
        ' Revisions are read from the configuration returned by ConfigurationTools(Nothing,
        ' False).
        Dim Results As New List(Of VeltaNoObject)

        Dim ConfToLook As VeltaNoConfigurationTools = ConfigurationTools(Nothing, False)
        Dim LastRevision As VeltaNoRevision = Nothing
        For Each Obj As VeltaNoRevision In ConfToLook.Revisions.List
            ' The Restricted and RestrictedWithLast scopes are compared trimmed and
            ' case-insensitively. Both keep only revisions whose class name is exactly "Revision".
            If Not QueryParameters Is Nothing AndAlso _
                   (QueryParameters.Scope.Trim.ToUpper = "Restricted".ToUpper OrElse _
                   QueryParameters.Scope.Trim.ToUpper = "RestrictedWithLast".ToUpper _
                   ) Then
                If Obj.Class.Name = "Revision" Then
                    Results.Add(Obj)
                End If
            Else
                Results.Add(Obj)
            End If
            ' LastRevision tracks the last revision enumerated whether or not the filter kept it.
            LastRevision = Obj
        Next

        ' RestrictedWithLast always ends with the last revision. For revisions A (class Revision),
        ' B and C (other classes), the result is A and then C.
        If Not QueryParameters Is Nothing AndAlso _
                        QueryParameters.Scope.Trim.ToUpper = "RestrictedWithLast".ToUpper Then
            If LastRevision IsNot Nothing AndAlso Not Results.Contains(LastRevision) Then
                Results.Add(LastRevision)
            End If
        End If

        Return Results

    End Function
    Public Overridable Function GetImmediateRevisionList(Optional ByVal QueryParameters As VeltaNoQueryParameters = Nothing) As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)

        ' Children come from the same configuration that GetRevisions uses.
        Dim ConfToLook As VeltaNoConfigurationTools = ConfigurationTools(Nothing, False)
        Dim LastRevision As VeltaNoRevision = Nothing
        ' Unlike GetRevisions, this reads direct children and considers only those that are
        ' VeltaNoRevision instances.
        For Each Obj As VeltaNoObject In ConfToLook.Children.List
            Dim ObjRev As VeltaNoRevision = TryCast(Obj, VeltaNoRevision)

            If ObjRev IsNot Nothing Then
                If Not QueryParameters Is Nothing AndAlso _
                       (QueryParameters.Scope.Trim.ToUpper = "Restricted".ToUpper OrElse _
                       QueryParameters.Scope.Trim.ToUpper = "RestrictedWithLast".ToUpper _
                       ) Then
                    If ObjRev.Class.Name = "Revision" Then
                        Results.Add(Obj)
                    End If
                Else
                    Results.Add(Obj)
                End If
                ' Children that are not revisions do not count as the last revision.
                LastRevision = ObjRev
            End If
        Next

        ' As in GetRevisions, the last revision child is appended when the filter dropped it.
        If Not QueryParameters Is Nothing AndAlso _
                        QueryParameters.Scope.Trim.ToUpper = "RestrictedWithLast".ToUpper Then
            If LastRevision IsNot Nothing AndAlso Not Results.Contains(LastRevision) Then
                Results.Add(LastRevision)
            End If
        End If

        Return Results

    End Function
    'Process the where clause parameter
    Private Function ApplyWhereClause(ByVal QueryResult As VeltaNoQueryResult, ByVal QueryParameters As VeltaNoQueryParameters) As VeltaNoQueryResult

        ' An empty or blank clause leaves the list unchanged.
        If QueryParameters.WhereClause.Trim <> "" Then
            Dim ToDeleteIndexs As New List(Of Integer)
            For i As Integer = 0 To QueryResult.ResultList.Count - 1
                Dim Obj As VeltaNoObject = QueryResult.ResultList(i)

                ' Only an explicit false removes an object. A syntax error or any other value
                ' keeps it.
                If EvaluateEquation(QueryParameters.WhereClause, Obj) = cstVeltaNoFALSE Then
                    ToDeleteIndexs.Add(i)
                End If

            Next

            If ToDeleteIndexs.Count > 0 Then
                ' Removal runs from the highest index down, so the indexes still to be removed
                ' keep pointing at the same objects.
                For i As Integer = ToDeleteIndexs.Count - 1 To 0 Step -1
                    QueryResult.ResultList.Remove(QueryResult.ResultList(ToDeleteIndexs(i)))
                Next


            End If


        End If

        Return QueryResult
    End Function
    Public Function EvaluateEquation(ByVal WhereClause As String, ByVal SourceObject As VeltaNoObject) As String
        ' A blank clause counts as true, so an absent where clause or IF test passes.
        If WhereClause.Trim = "" Then Return cstVeltaNoTRUE
        Dim Elements As List(Of String) = SplitClause(WhereClause)

        ' Without exactly one recognised operator the clause is a syntax error.
        If Elements Is Nothing Then Return cstReturnSyntaxError

        ' The left side has its parentheses stripped and is run as a query on SourceObject. If no
        ' such query exists, the text itself is used as the value.
        Dim leftExpression As String = RetrieveParsedParenthisisValue(Elements(0))
        ' The right side has its parentheses and then its quotes stripped.
        Dim RightExpression As String = VeltaNoGlobalStuff.RetrieveParsedQuotedValue(RetrieveParsedParenthisisValue(Elements(1)))

        Dim TempQueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult
        TempQueryResult = SourceObject.ExecuteQuery(leftExpression, TempQueryResult)

        Dim TempParsedValue As String = TempQueryResult(True)
        TempQueryResult.Remove()


        If TempParsedValue <> cstNoSuchQueryError Then
            leftExpression = TempParsedValue
        End If
        If RightExpression.Length > 0 Then
            Select Case RightExpression.Substring(0, 1)
                ' A leading "#" marks a literal. For "#12" the value is "12" and no query is run.
                Case "#"

                    RightExpression = RightExpression.Substring(1, RightExpression.Length - 1)

                Case Else

                    ' Any other right side is tried as a query on SourceObject. When no such query
                    ' exists, the text is kept as is.
                    TempQueryResult = New VeltaNoQueryResult
                    TempQueryResult = SourceObject.ExecuteQuery(RightExpression, TempQueryResult)

                    TempParsedValue = TempQueryResult(True)
                    TempQueryResult.Remove()

                    If TempParsedValue <> cstNoSuchQueryError Then
                        RightExpression = TempParsedValue
                    End If

            End Select

        End If


        ' Both sides are trimmed and upper-cased, so the comparison ignores case and surrounding
        ' spaces.
        leftExpression = leftExpression.Trim.ToUpper
        RightExpression = RightExpression.Trim.ToUpper

        ' Elements(2) is the operator token that SplitClause matched. It selects the case below,
        ' where each symbol shares a case with its named form such as "&lt&".
        Dim Equation As String = Elements(2)

        'Ensure also length of the 2 tested variables have the same length for the tests to give the intended result
        EnsureEquivalentTextLengths(leftExpression, RightExpression)

        Dim Result As String = ""

        ' Comparisons are between strings. Because of the left padding, "9" and "10" become "09"
        ' and "10", and "09" < "10" holds as it does for the numbers.
        Select Case Equation
            Case "<>", "&dift&"
                If leftExpression <> RightExpression Then
                    Result = cstVeltaNoTRUE
                Else
                    Result = cstVeltaNoFALSE
            End If
            Case "<=", "&ltoret&"
                If leftExpression <= RightExpression Then
                    Result = cstVeltaNoTRUE
                Else
                    Result = cstVeltaNoFALSE
            End If
            Case ">=", "&gtoret&"
                If leftExpression >= RightExpression Then
                    Result = cstVeltaNoTRUE
                Else
                    Result = cstVeltaNoFALSE
            End If
            Case "="
                If leftExpression = RightExpression Then
                    Result = cstVeltaNoTRUE
                Else
                    Result = cstVeltaNoFALSE
            End If
            Case "<", "&lt&"
                If leftExpression < RightExpression Then
                    Result = cstVeltaNoTRUE
                Else
                    Result = cstVeltaNoFALSE
            End If
            Case ">", "&gt&"
                If leftExpression > RightExpression Then
                    Result = cstVeltaNoTRUE
                Else
                    Result = cstVeltaNoFALSE
            End If
        End Select

        ' Result stays empty only if the operator token matches no case, and SplitClause returns
        ' only tokens that have a case here.
        Return Result

    End Function
    ''' <summary>
    ''' Left-pads the shorter string with "0" characters until both lengths match. With "ABC" and
    ''' "Z", the right side becomes "00Z". Non-numeric text is padded too, so "B" against "AA"
    ''' compares "0B" with "AA".
    ''' </summary>
    Public Sub EnsureEquivalentTextLengths(ByRef LeftExpression As String, ByRef RightExpression As String)

        Dim LeftExpressionLength As Integer = LeftExpression.Length
        Dim RightExpressionLength As Integer = RightExpression.Length
        If LeftExpressionLength = RightExpressionLength Then Exit Sub

        Dim DiffLength As Integer = System.Math.Abs(LeftExpressionLength - RightExpressionLength)

        ' The filler is as long as the difference. For lengths 1 and 3 that is "00".
        Dim ZeroFiller As New String("0"c, DiffLength)
        Select Case True
            Case LeftExpressionLength < RightExpressionLength
                LeftExpression = ZeroFiller & LeftExpression
            Case Else
                RightExpression = ZeroFiller & RightExpression
        End Select

    End Sub
    ''' <summary>
    ''' Returns the left text, the right text and the matched operator token, or Nothing when no
    ''' operator is found or the operator occurs more than once.
    ''' </summary>
    Private Function SplitClause(ByVal WhereClause As String) As List(Of String)

        Dim Elements() As String = Nothing
        Dim BooleanTest As String = ""
        ' Named tokens are tested first, then two-character operators before the single ones. As a
        ' result, "a<=b" splits on "<=" and not on "<", and "<>" is not split on "<" or ">".
        Select Case True
            Case WhereClause.Contains("&dift&")
                Elements = WhereClause.Split(New String() {"&dift&"}, StringSplitOptions.None)
                BooleanTest = "&dift&"
            Case WhereClause.Contains("&gtoret&")
                Elements = WhereClause.Split(New String() {"&gtoret&"}, StringSplitOptions.None)
                BooleanTest = "&gtoret&"
            Case WhereClause.Contains("&ltoret&")
                Elements = WhereClause.Split(New String() {"&ltoret&"}, StringSplitOptions.None)
                BooleanTest = "&ltoret&"
            Case WhereClause.Contains("&gt&")
                Elements = WhereClause.Split(New String() {"&gt&"}, StringSplitOptions.None)
                BooleanTest = "&gt&"
            Case WhereClause.Contains("&lt&")
                Elements = WhereClause.Split(New String() {"&lt&"}, StringSplitOptions.None)
                BooleanTest = "&lt&"
            Case WhereClause.Contains("<>")
                Elements = WhereClause.Split(New String() {"<>"}, StringSplitOptions.None)
                BooleanTest = "<>"
            Case WhereClause.Contains("<=")
                Elements = WhereClause.Split(New String() {"<="}, StringSplitOptions.None)
                BooleanTest = "<="
            Case WhereClause.Contains(">=")
                Elements = WhereClause.Split(New String() {">="}, StringSplitOptions.None)
                BooleanTest = ">="
            ' "=" is tested only after "<=" and ">=", so an "=" here is on its own. A clause such
            ' as "a=b<c" still splits on "=" into "a" and "b<c".
            Case WhereClause.Contains("=")
                Elements = WhereClause.Split("="c)
                BooleanTest = "="
            Case WhereClause.Contains("<")
                Elements = WhereClause.Split("<"c)
                BooleanTest = "<"
            Case WhereClause.Contains(">")
                Elements = WhereClause.Split(">"c)
                BooleanTest = ">"
            Case Else
                'No boolean operator found
                Return Nothing
        End Select


        ' Splitting on a separator that Contains found yields at least two parts, so the count
        ' checks below only reject repeated operators.
        If UBound(Elements) = 0 Then
            Return Nothing
        End If

        ' More than two parts means the operator appeared twice, as in "a=b=c". That case is
        ' treated as a syntax error.
        If UBound(Elements) > 1 Then
            Return Nothing
        End If


        Dim Result As New List(Of String)
        Result.Add(Elements(0))
        Result.Add(Elements(1))
        Result.Add(BooleanTest)


        Return Result

    End Function
#End Region
#Region " Object properties "
    ''' <summary>
    ''' The first composition link where both the link and its parent end are valid for the
    ''' requested configuration and not removed gives the parent. The result is cached in
    ''' _CashedParent.
    ''' </summary>
    Public Overrides Property Parent(Optional ByVal FullConf As Boolean = False) As ElviNo.VeltaNoObject
        Get
            ' The cache is used only when it holds an object. When no parent is found, the links
            ' are scanned again on each read.
            If _ParentCashed And _CashedParent IsNot Nothing Then
                Return _CashedParent
            End If
            _CashedParent = Nothing
            For Each LinkedElement As VeltaNoBaseObject In _Parents.List
                ' Every entry of _Parents is cast to VeltaNoCompositionLink. Any other type would
                ' throw here.
                Dim Link As VeltaNoCompositionLink = LinkedElement
                If Link.IsValid(FullConf, False) Then
                    If Not Link.IsRemoved Then
                        If Link(False).IsValid(FullConf, False) Then
                            If Not Link(False).IsRemoved Then
                                ' Link(False) is the end of the link that is taken as the parent.
                                _CashedParent = Link(False)
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next
            ' _ParentCashed is set even when no parent was found, but as noted above a Nothing
            ' result is not reused.
            _ParentCashed = True
            Return _CashedParent
        End Get
        Set(ByVal value As VeltaNoObject)
            ' Prevent definition of a parent with that specific method to parent with another way.'
        End Set
    End Property

    ''' <summary>
    ''' Returns every parent link or, with ClonableLinksOnly, only those whose IsObjectClonable is
    ''' True. A new list is returned on each call.
    ''' </summary>
    Public ReadOnly Property ParentLinks(Optional ByVal ClonableLinksOnly As Boolean = False) As List(Of VeltaNoCompositionLink)
        Get
            Dim Result As New List(Of VeltaNoCompositionLink)

            For Each LinkedElement As VeltaNoBaseObject In _Parents.List
                If ClonableLinksOnly Then
                    ' Entries are converted to VeltaNoCompositionLink as they are added, so an
                    ' entry of another type would fail here.
                    If LinkedElement.IsObjectClonable Then Result.Add(LinkedElement)
                Else
                    Result.Add(LinkedElement)
                End If

            Next

            Return Result
        End Get
    End Property

    ' Defines the list of direct children of the object.'
    Public Overridable ReadOnly Property Children() As VeltaNoDictionary
        Get
            ' Use cashed values if possible.'
            If _CashedChildren IsNot Nothing Then Return _CashedChildren

            ' If the object is not currently resolved then we load its file to resolve the current object.'
            If _FilePath <> "" AndAlso Not LoadResolved Then
                ' VeltaNoFileExists receives both paths by reference and may fill them in. The
                ' load below uses FullPath, while the loading-stack check uses AlternateFullPath.
                Dim FullPath As String = ""
                Dim AlternateFullPath As String = ""
                ' The load is skipped when AlternateFullPath is already on the loading stack,
                ' which prevents the same file from being loaded re-entrantly.
                If VeltaNoObjectListLoaderV1.VeltaNoFileExists(Me, _FilePath, FullPath, AlternateFullPath) = True And Not VeltaNoLoadedFile.FileLoadingStackInfo.Contains(AlternateFullPath) Then
                    ' When a file is called from here then it also call upper instance of Children property so only the first
                    ' instance of the property loads the file (this avoid loading multiple time the same file).'
                    Dim ObjectToUpdate As VeltaNoObject = VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Me,
                                                                                      FullPath,
                                                                                      False, "", False, True, False)
                    'Flags the file path to the object's children and categories
                    ObjectToUpdate.UpdateFilePathForNewEnvStructure(FullPath)
                End If

                ' If a file is associated to the current object we avoid making its parent invalid if it does not resolve correctly.'
                If Parent IsNot Nothing Then
                    ' The parent's validation status is reset even when the file was not loaded.
                    Parent.ResetValidationStatus()
                End If
            End If

            ' Build the list of children objects.'
Retry:
            ' A retry happens only when an exception arrives while _CashedChildren is Nothing. If
            ' the cache is still set, the exception is rethrown.
            Try
                _CashedChildren = New VeltaNoDictionary ' Create a new instance of the children list.'


                ' A child is kept only when the link and the child are both valid for the current
                ' configuration (FullConf False) and neither is removed.
                For Each Link As VeltaNoCompositionLink In _Children.List
                    If Not Link.IsValid(False, False) Then Continue For
                    If Link.IsRemoved Then Continue For
                    If Link.Child Is Nothing Then Continue For
                    If Not Link.Child.IsValid(False, False) Then Continue For
                    If Link.Child.IsRemoved Then Continue For
                    _CashedChildren.Add(Link.Child, "")

                Next


            Catch ex As Exception
                If _CashedChildren IsNot Nothing Then Throw ex
                GoTo Retry
            End Try

            ' Sorts the child list according to sequences.'
            Dim NewChildrenSequence As VeltaNoSequence = GetSequencingObjectIfItExists(VeltaNoSequence.Types.CompositionLink)
            If NewChildrenSequence IsNot Nothing Then
                ' When a composition-link sequence exists, it replaces the cached list with its
                ' ordered version.
                _CashedChildren = NewChildrenSequence.GetOrder(_CashedChildren)
            End If

            ' Ensures the result is always defined to prevent returning an empty result.'
            If _CashedChildren Is Nothing Then _CashedChildren = New VeltaNoDictionary
            Return _CashedChildren

        End Get
    End Property
    ''' <summary>
    ''' Builds a fresh list on every call without caching it and without loading the file. Unlike
    ''' the parameterless Children, it does not skip removed links or removed children.
    ''' </summary>
    Public Overridable ReadOnly Property Children(ByVal FullConf As Boolean) As VeltaNoDictionary
        Get
            Dim result As New VeltaNoDictionary
            For Each Link As VeltaNoCompositionLink In _Children.List
                If Link.IsValid(FullConf, False) Then
                    ' FullConf is passed through to both validity checks, so it controls which
                    ' configuration the links and children are judged against.
                    If Link.Child IsNot Nothing AndAlso Link.Child.IsValid(FullConf, False) Then
                        result.Add(Link.Child, "")
                    End If
                End If
            Next

            ' Sorts the child list according to sequences.'
            Dim NewChildrenSequence As VeltaNoSequence = GetSequencingObjectIfItExists(VeltaNoSequence.Types.CompositionLink)
            If NewChildrenSequence IsNot Nothing Then
                ' The same sequence ordering as the cached Children is applied, so both lists come
                ' back in the same order.
                result = NewChildrenSequence.GetOrder(result)
            End If

            Return result

        End Get
    End Property

#End Region
End Class
