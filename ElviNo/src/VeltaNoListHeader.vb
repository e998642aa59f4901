' Declares the list header block, its constructors, and the lazily cached properties that Draw,
' export and the cache resets depend on. Property values are read through class property
' definitions. Each getter stores the definition and the derived value together, and rereads both
' once the definition reference is cleared by a setter or by UpdateCashedProperty. The listing
' caches feed each other: ListItemBlocks feeds ListItemCorrespondencies, and ListHeaderGroup
' together with the query result decides SpecificListedObjects, the slice of results this header
' shows.
Imports System.Drawing.Drawing2D
Imports RalraRia
Partial Public Class VeltaNoListHeader
	Inherits VeltaNoWorkBlock


	''' <summary>
	''' Blank constructor: only the base construction runs and no query result is created here, so
	''' the first Draw calls SetQuery to create one.
	''' </summary>
	Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
		MyBase.New(BlankCreationFlag)

	End Sub
	'this is to create a custom Dirim from references
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "List header", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ReferencePoint As Point = Nothing)
        ' The header owns a blank query result from creation. ObjectChildAdded is raised on the
        ' parent only after that, and not at all when FromDerivedClass is set.
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, "", ReferencePoint, Nothing)

		_QueryResult = VeltaNoQueryResult.GetBlankQueryResult()
		_QueryResult.Owner = Me
		If Not FromDerivedClass Then
			Parent.RaiseEvent_ObjectChildAdded(Me)
		End If

	End Sub

#Region "Properties"
    Private _CashedQueryPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedQuery As String

    Public Property Query() As String
        Get
            ' The definition reference doubles as the validity mark: while it is set, the stored
            ' query string is returned without reading the class again.
            If _CashedQueryPropertyDefinition Is Nothing Then
                _CashedQueryPropertyDefinition = [Class]("Query", True)
                _CashedQuery = _CashedQueryPropertyDefinition.GetValue(Me, True) 'in this case we only cash the reference
            End If
            Return _CashedQuery
        End Get
        Set(ByVal value As String)
            ' Clearing the reference before writing makes the next read reload the new value.
            _CashedQueryPropertyDefinition = Nothing
            [Class]("Query", True).SetValue(Me, value, True, False)

        End Set
    End Property

    Private _CashedDirectionPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedDirection As VeltaNoGraphicalBlock.ExpandDirections

    Private Property Direction() As VeltaNoGraphicalBlock.ExpandDirections
        Get
            ' The stored text is mapped to an expand direction; any value other than the up, right
            ' or left constants reads as Down.
            If _CashedDirectionPropertyDefinition Is Nothing Then
                _CashedDirectionPropertyDefinition = [Class]("Direction", True)


                Select Case _CashedDirectionPropertyDefinition.GetValue(Me, True)
                    Case cstUpDirection
                        _CashedDirection = VeltaNoGraphicalBlock.ExpandDirections.Up
                    Case cstRightDirection
                        _CashedDirection = VeltaNoGraphicalBlock.ExpandDirections.Right
                    Case cstLeftDirection
                        _CashedDirection = VeltaNoGraphicalBlock.ExpandDirections.Left
                    Case Else
                        _CashedDirection = VeltaNoGraphicalBlock.ExpandDirections.Down
                End Select
            End If
            Return _CashedDirection
        End Get
        Set(ByVal Value As VeltaNoGraphicalBlock.ExpandDirections)
            ' Down and any other enum value are stored as the down constant.
            Select Case Value
                Case VeltaNoGraphicalBlock.ExpandDirections.Up
                    [Class]("Direction", True).SetValue(Me, cstUpDirection, True, False)

                Case VeltaNoGraphicalBlock.ExpandDirections.Right
                    [Class]("Direction", True).SetValue(Me, cstRightDirection, True, False)

                Case VeltaNoGraphicalBlock.ExpandDirections.Left
                    [Class]("Direction", True).SetValue(Me, cstLeftDirection, True, False)

                Case Else
                    [Class]("Direction", True).SetValue(Me, cstDownDirection, True, False)
            End Select
            _CashedDirectionPropertyDefinition = Nothing
        End Set
    End Property

    Private WithEvents _QueryResult As VeltaNoQueryResult
    Private ReadOnly Property QueryResult() As VeltaNoQueryResult
        Get
            Return _QueryResult
        End Get
    End Property

    Private _CashedUseListItemFromWorkObjectPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedUseListItemFromWorkObject As Boolean

    Protected Property UseListItemFromWorkObject() As Boolean
        Get
            If _CashedUseListItemFromWorkObjectPropertyDefinition Is Nothing Then
                _CashedUseListItemFromWorkObjectPropertyDefinition = [Class]("Use List item block from work object", True)
                ' Only the exact TRUE constant counts as enabled; any other value reads as False.
                Select Case _CashedUseListItemFromWorkObjectPropertyDefinition.GetValue(Me, True)
                    Case cstVeltaNoTRUE
                        _CashedUseListItemFromWorkObject = True
                    Case Else
                        _CashedUseListItemFromWorkObject = False
                End Select

            End If
            Return _CashedUseListItemFromWorkObject
        End Get
        Set(ByVal value As Boolean)
            ' Writing the current value does nothing, so the property definition is not touched
            ' and the cache stays valid.
            If value = UseListItemFromWorkObject Then Exit Property
            Select Case value
                Case True
                    [Class]("Use List item block from work object", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case Else
                    [Class]("Use List item block from work object", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select
            _CashedUseListItemFromWorkObjectPropertyDefinition = Nothing
        End Set
    End Property


    ''' <summary>
    ''' Running placement state for listed items: reset at the start of Draw and GetExportedObjects,
    ''' and advanced by UpdateOffSets after each item.
    ''' </summary>
    Private _CurrentOffSet As New Point
    Private _CurrentUnscaledOffSet As Integer
    Private Property CurrentOffSet() As Point
        Get
            Return _CurrentOffSet
        End Get
        Set(ByVal Value As Point)
            _CurrentOffSet = Value
        End Set
    End Property
    Private Property CurrentUnscaledOffSet() As Integer
        Get
            Return _CurrentUnscaledOffSet
        End Get
        Set(ByVal value As Integer)
            _CurrentUnscaledOffSet = value
        End Set
    End Property
    Private _CashedSourceObjectQuery As String
    Private Property SourceObjectQuery() As String
        Get
            ' Nothing marks an unread value. The setter writes only when the value differs, then
            ' clears the cache so the next read reloads it.
            If _CashedSourceObjectQuery Is Nothing Then
                _CashedSourceObjectQuery = [Class]("Source object query", True).GetValue(Me, True)
            End If
            Return _CashedSourceObjectQuery
        End Get
        Set(ByVal value As String)
            If value <> _CashedSourceObjectQuery Then
                [Class]("Source object query", True).SetValue(Me, value, True, False)
                _CashedSourceObjectQuery = Nothing
            End If
        End Set
    End Property


#Region "For drawing selected"
	Private ReadOnly _SelectionLineWidth As Integer = 1

	Private ReadOnly Property SelectionLineWidth() As Integer
		Get
			Return _SelectionLineWidth
		End Get
	End Property

	Private _CashedSelectedLineColor As Color
	Private ReadOnly Property SelectedLineColor(ByVal BackColor As Color) As Color
		Get
			' The inverted color is computed from the first back color passed and kept until a
			' reset clears it; a later call with a different back color still gets the cached
			' color.
			If _CashedSelectedLineColor.IsEmpty Then
				_CashedSelectedLineColor = VeltaNoGraphicalElement.GetInvertedColor(BackColor)
			End If
			Return _CashedSelectedLineColor
		End Get
	End Property


	Private _CashedSelectedLinePen As Pen
	Private ReadOnly Property SelectedLinePen(ByVal BackColor As Color) As Pen
		Get
			If _CashedSelectedLinePen Is Nothing Then
				' Each pen is created once and reused until a reset method disposes it.
				_CashedSelectedLinePen = New Pen(SelectedLineColor(BackColor), SelectionLineWidth)
				_CashedSelectedLinePen.StartCap = Drawing2D.LineCap.Round
				_CashedSelectedLinePen.EndCap = Drawing2D.LineCap.Round
			End If
			Return _CashedSelectedLinePen
		End Get
	End Property

	Private _CashedSelectedDottedLinePen As Pen
	Private ReadOnly Property SelectedDottedLinePen(ByVal BackColor As Color) As Pen
		Get
			If _CashedSelectedDottedLinePen Is Nothing Then
				' The dashed pen paints the back color in dashes of 4 on and 2 off over the solid
				' inverted line, so the outline alternates between the two colors.
				_CashedSelectedDottedLinePen = New Pen(BackColor, SelectionLineWidth)
				_CashedSelectedDottedLinePen.DashStyle = Drawing2D.DashStyle.Custom
				_CashedSelectedDottedLinePen.DashPattern = New Single() {4, 2}
				_CashedSelectedDottedLinePen.DashCap = Drawing2D.DashCap.Round
			End If
			Return _CashedSelectedDottedLinePen
		End Get
	End Property

#End Region

    Private _CashedListItemBlocks As VeltaNoDictionary
    Protected ReadOnly Property ListItemBlocks() As VeltaNoDictionary
        Get
            ' Built on first use from the children that are list items. AddObjectToChildrenCashes
            ' and RemoveObjectFromChildrenCashes keep it current afterwards, and ResetCashedValues
            ' drops it.
            If _CashedListItemBlocks Is Nothing Then
                _CashedListItemBlocks = New VeltaNoDictionary
                For Each CurrentChild As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
                    Dim CurrentListItemBlock As VeltaNoListItem = TryCast(CurrentChild, VeltaNoListItem)
                    If CurrentListItemBlock IsNot Nothing Then
                        _CashedListItemBlocks.Add(CurrentListItemBlock, "")
                    End If
                Next

            End If

            Return _CashedListItemBlocks
        End Get
    End Property

    Private _ListItemCorrespondenciesCashed As Boolean = False
    Private _CashedListItemCorrespondencies As Dictionary(Of VeltaNoObject, VeltaNoListItem)
    Private ReadOnly Property ListItemCorrespondencies() As Dictionary(Of VeltaNoObject, VeltaNoListItem)
        Get
            ' Rebuilt whenever the flag is cleared: each distinct query result object maps to the
            ' block that GetListItemForObject picks, which may be Nothing. Without a query result
            ' the map is empty.
            If Not _ListItemCorrespondenciesCashed Then
                _CashedListItemCorrespondencies = New Dictionary(Of VeltaNoObject, VeltaNoListItem)
                If QueryResult IsNot Nothing Then
                    For Each CurrentResultedObject As VeltaNoObject In QueryResult.ResultList
                        If Not _CashedListItemCorrespondencies.ContainsKey(CurrentResultedObject) Then
                            _CashedListItemCorrespondencies.Add(CurrentResultedObject, GetListItemForObject(CurrentResultedObject))
                        End If
                    Next
                End If
                _ListItemCorrespondenciesCashed = True
            End If
            Return _CashedListItemCorrespondencies
        End Get
    End Property
	Private _ListHeaderGroup As VeltaNoDictionary

	Private ReadOnly Property ListHeaderGroup() As VeltaNoDictionary
		Get
			' The group is collected by following relational links and then put in sheet and
			' position order; that order decides which slice of results each header lists.
			If _ListHeaderGroup Is Nothing Then
                _ListHeaderGroup = GetListHeaderGroup(Nothing)
				_ListHeaderGroup = SortListHeaderGroup(_ListHeaderGroup)
			End If
			Return _ListHeaderGroup
		End Get
	End Property

	Private _SpecificListedObjects As VeltaNoDictionary
	Private ReadOnly Property SpecificListedObjects() As VeltaNoDictionary
		Get
			' Splits the query result across the group in group order, with each header taking a
			' consecutive slice of the rounded-up share. Example: 7 results and 3 headers give a
			' share of 3, so headers 0, 1 and 2 list indexes 0-2, 3-5 and 6. QueryResult must be
			' set before this is read, which Draw and GetExportedObjects ensure.
			If _SpecificListedObjects Is Nothing Then
				_SpecificListedObjects = New VeltaNoDictionary
				Dim FirstObjectFor1stListFromBottomUp As Integer = CType(Math.Floor(QueryResult.ResultList.Count / ListHeaderGroup.Count), Integer)
				If QueryResult.ResultList.Count Mod ListHeaderGroup.Count > 0 Then
					FirstObjectFor1stListFromBottomUp += 1
				End If
				Dim MyIndexInTheListHeaderGroup As Integer = ListHeaderGroup.List.IndexOf(Me)

				Dim FirstIndexedObject As Integer = MyIndexInTheListHeaderGroup * FirstObjectFor1stListFromBottomUp
				Dim LastIndexedObject As Integer = FirstIndexedObject + FirstObjectFor1stListFromBottomUp - 1
				For I As Integer = FirstIndexedObject To LastIndexedObject
					If I > QueryResult.ResultList.Count - 1 Then
						Exit For
					End If
					_SpecificListedObjects.Add(QueryResult.ResultList(I), "")
				Next

			End If
			Return _SpecificListedObjects
		End Get
	End Property

    ''' <summary>
    ''' Set once Draw has processed the last listed item. While it is set, UpdateDisplayedArea
    ''' leaves the cached area unchanged.
    ''' </summary>
    Private _InclusiveDisplayedAreaCalculated As Boolean = False

    Private Property InclusiveDisplayedAreaCalculated() As Boolean
        Get
            Return _InclusiveDisplayedAreaCalculated
        End Get
        Set(ByVal value As Boolean)
            _InclusiveDisplayedAreaCalculated = value
        End Set
    End Property

    ''' <summary>
    ''' A list header can always be scaled.
    ''' </summary>
    Public Overrides ReadOnly Property CanScale() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Marks a header whose reset was started by a linked header, so ResetLinkedHeaders on it
    ''' returns at once. ResetCashedValues clears the mark.
    ''' </summary>
    Private _RefreshFromLinkedHeader As Boolean = False

    Public Property RefreshFromLinkedHeader() As Boolean
        Get
            Return _RefreshFromLinkedHeader
        End Get
        Set(ByVal value As Boolean)
            _RefreshFromLinkedHeader = value
        End Set
    End Property

End Class
