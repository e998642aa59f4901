' Links a schematic junction symbol to a terminal junction in the terminal-strip model. When the
' symbol is pasted, JustGotPasted chooses a terminal strip. It tries a default strip named by a
' class property, then the root's current strip, then the strips found by walking up through
' locations, and finally an explorer pick by the user. It then links the symbol to a free existing
' junction or to the first junction of a newly created terminal. FlowThrough and
' DistributionBlockJunction cache values read from the first connection point group and from a
' class property definition, and ResetCashedValues and UpdateCashedProperty clear those caches.
' Query evaluation turns the linked junction into label text, and Copy carries the parent terminal
' along with the symbol.
Imports System.Drawing
Imports System.Windows.Forms
Imports RalraRia

''' <summary>
''' Schematic symbol for one terminal junction. It links to a VeltaNoTerminalJunction through
''' RepresentedWorkObject, and its connection points map onto that junction's ports.
''' </summary>
Public Class VeltaNoGraphicalTerminalJunction
	Inherits VeltaNoWorkBlock

#Region " New "
	''' <summary>
	''' Blank-object constructor: the flag goes straight to the base class, and no child-added event
	''' is raised on any parent.
	''' </summary>
	Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
		MyBase.New(BlankCreationFlag)
	End Sub

	''' <summary>
	''' The base call always passes True and the name "Junction" ahead of ReferencePoint. When
	''' FromDerivedClass is True, the child-added notification on Parent is skipped here and left to
	''' the caller.
	''' </summary>
	Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "Graphical terminal junction", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ReferencePoint As Point = Nothing)
		MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, "Junction", ReferencePoint, Nothing)
		If Not (FromDerivedClass) Then Parent.RaiseEvent_ObjectChildAdded(Me)
	End Sub
#End Region

	''' <summary>
	''' Gives Nothing when the symbol represents nothing or represents something other than a
	''' terminal junction, so every caller below checks it first.
	''' </summary>
	Public ReadOnly Property RepresentedJunction() As VeltaNoTerminalJunction
		Get
			Return TryCast(RepresentedWorkObject, VeltaNoTerminalJunction)
		End Get
	End Property

	''' <summary>
	''' Starts as True, so FlowThrough reports True until a connection point group exists to read
	''' from.
	''' </summary>
	Private _CashedFlowThrough As Boolean = True
	Private _CashedConnectionPointGroup As VeltaNoConnectionPointGroup = Nothing
	''' <summary>
	''' The first read made while at least one group exists caches group 0 and its flag, and later
	''' reads return the cached flag without asking the group again. If ResetCashedValues clears the
	''' group and no group exists any more, the last cached flag is still returned.
	''' </summary>
	Public ReadOnly Property FlowThrough() As Boolean
		Get
			If (_CashedConnectionPointGroup Is Nothing) Then
				If (ConnectionPointGroups.Count > 0) Then
					_CashedConnectionPointGroup = CType(ConnectionPointGroups.List(0), VeltaNoConnectionPointGroup)
					_CashedFlowThrough = _CashedConnectionPointGroup.FlowThrough
				End If
			End If
			Return _CashedFlowThrough
		End Get
	End Property

	''' <summary>
	''' Holds the value last read from the class property; it is only valid while the definition
	''' field below is not Nothing.
	''' </summary>
	Private _CashedDistributionBlockJunction As Boolean
	''' <summary>
	''' Acts as the cache-valid marker for DistributionBlockJunction. If the class has no such
	''' property, this stays Nothing, so each read looks it up again and returns False.
	''' </summary>
	Private _CashedDistributionBlockJunctionPropertyDefinition As VeltaNoPropertyDefinition = Nothing
	Public Property DistributionBlockJunction() As Boolean
		Get
			If (_CashedDistributionBlockJunctionPropertyDefinition Is Nothing) Then
				_CashedDistributionBlockJunction = False
				_CashedDistributionBlockJunctionPropertyDefinition = [Class].PropertyDefinitionByName("Distribution block junction", True)
				If (_CashedDistributionBlockJunctionPropertyDefinition IsNot Nothing) Then
					' Only an exact match with cstVeltaNoTRUE counts as True; any other stored
					' text gives False.
					If (_CashedDistributionBlockJunctionPropertyDefinition.GetValue(Me) = VeltaNoObject.cstVeltaNoTRUE) Then
						_CashedDistributionBlockJunction = True
					End If
				End If
			End If
			Return _CashedDistributionBlockJunction
		End Get
		Set(ByVal value As Boolean)
			' s is True, so Case s below is the True branch and Case Else handles False.
			Const s As Boolean = True
			' Reading the property here refreshes the cache first, so assigning the value already
			' stored writes nothing.
			If value = DistributionBlockJunction Then Exit Property
			_CashedDistributionBlockJunctionPropertyDefinition = [Class].PropertyDefinitionByName("Distribution block junction", True)
			If (_CashedDistributionBlockJunctionPropertyDefinition IsNot Nothing) Then
				Select Case value
					Case s
						_CashedDistributionBlockJunctionPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoTRUE)
					Case Else
						_CashedDistributionBlockJunctionPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoFALSE)
				End Select
			End If
			' Dropping the definition forces the next get to read back what SetValue just stored,
			' instead of returning the stale cached flag.
			_CashedDistributionBlockJunctionPropertyDefinition = Nothing
		End Set
	End Property

	''' <summary>
	''' Returns the trimmed text of the class property "Default terminal strip name", or "" when the
	''' property is absent or reading it throws.
	''' </summary>
	Private ReadOnly Property DefaultTerminalStripName() As String
		Get
			Try
				Dim oPropDef As VeltaNoPropertyDefinition = [Class].PropertyDefinitionByName("Default terminal strip name", True)
				If (oPropDef IsNot Nothing) Then Return oPropDef.GetValue(Me).Trim

			Catch ex As Exception
				Return ""
			End Try
			Return ""
		End Get
	End Property

#Region " GroupPasteIndex "
	''' <summary>
	''' Uses the junction's own index only when the junction sits on a terminal strip; otherwise, or
	''' on any exception, the base index is used.
	''' </summary>
	Public Overrides ReadOnly Property GroupPasteIndex() As Integer
		Get
			Try
				If RepresentedJunction Is Nothing OrElse RepresentedJunction.ParentTerminalStrip Is Nothing Then Return MyBase.GroupPasteIndex
				Return RepresentedJunction.GroupPasteIndex

			Catch ex As Exception
				Return MyBase.GroupPasteIndex
			End Try
		End Get
	End Property
#End Region

	''' <summary>
	''' Runs only for a symbol outside the library that has a connection point group and is not yet
	''' linked, so re-pasting an already linked symbol keeps its link.
	''' </summary>
	Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
		If IsInLibrary Then Exit Sub
		If ConnectionPointGroups.Count = 0 Then Exit Sub
		If RepresentedJunction IsNot Nothing Then Exit Sub

		Dim oTerminalStrip As VeltaNoTerminalStrip = Nothing
		' GetDefaultTerminalStrip can create and name a new strip, so a class with a default strip
		' name never falls back to the current strip.
		Dim oDefaultTerminalStrip As VeltaNoTerminalStrip = GetDefaultTerminalStrip()
		If oDefaultTerminalStrip IsNot Nothing Then
			oTerminalStrip = oDefaultTerminalStrip
		Else
			oTerminalStrip = RootWorkObject.CurrentTerminalStrip
		End If

		' With no strip yet, the search walks upward. Zero strips found creates a new strip in the
		' nearest locations, and exactly one is adopted; either way the strip becomes current. Two
		' or more leave oTerminalStrip empty, so the user chooses below.
		If (oTerminalStrip Is Nothing) Then
			Dim oTSs As List(Of VeltaNoTerminalStrip) = GetNextHigherUpTerminalStrips()
			Select Case oTSs.Count
				Case 0
					Dim oLocs As List(Of VeltaNoLocation) = GetNextHigherUpLocations()

					RootWorkObject.CurrentTerminalStrip = RootWorkObject.InitialiseNewTerminalStrip(oLocs)
					oTerminalStrip = RootWorkObject.CurrentTerminalStrip
				Case 1
					RootWorkObject.CurrentTerminalStrip = oTSs(0)
					oTerminalStrip = RootWorkObject.CurrentTerminalStrip
			End Select
		End If

		' Holding Shift while pasting forces the explorer pick even when a strip was already
		' found.
		Dim [ShiftKeyDown] As Boolean
		[ShiftKeyDown] = My.Computer.Keyboard.ShiftKeyDown

		Dim oTerminalJunction As VeltaNoTerminalJunction = Nothing
		Dim oTerminal As VeltaNoTerminal = Nothing

		If (oTerminalStrip Is Nothing) Or [ShiftKeyDown] Then
			' The message is shown only when no strip could be found, not when Shift alone opened
			' the explorer.
			If Not [ShiftKeyDown] Then
				Session.ShowMessage(Session.Messages.GetMessage("VeltaNoGraphicalTerminalJunction_JustGotPasted2"))
			End If

			' The explorer opens with the root class query "All Terminal strips" when that query
			' exists, otherwise with no query.
			Dim oQueries As Dictionary(Of String, VeltaNoExplorerQuery) = RootWorkObject.Class.AllClassQueries()
			Dim oQueryDefinition As VeltaNoExplorerQuery = Nothing
			If oQueries.ContainsKey(("All Terminal strips")) Then oQueryDefinition = oQueries(("All Terminal strips"))

			Dim oWorkObject As VeltaNoWorkObject = Nothing

			Dim oObjects As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(RootWorkObject, CType(VeltaNoInterfaces.VeltaNoViewSetups.Schematics, VeltaNoInterfaces.VeltaNoViewSetups), VeltaNoInterfaces.TreeViewSetups.Classes, "", oQueryDefinition, True, "", False, False, False, False)
			' Cancelling or selecting nothing deletes the just-pasted symbol, so no unlinked
			' symbol is left on the schematic.
			If oObjects Is Nothing OrElse oObjects.Count = 0 Then
				DeleteObject()
				Exit Sub
			End If

			' Only the first selected object is used, and the checks run in order: strip, then
			' junction, then terminal. Any other class deletes the symbol.
			oWorkObject = TryCast(oObjects(0), VeltaNoWorkObject)
			Select Case True
				Case oWorkObject.Class.IsSubClassOf("Terminal Strip")
					oTerminalStrip = TryCast(oWorkObject, VeltaNoTerminalStrip)
				Case oWorkObject.Class.IsSubClassOf("Terminal Junction")
					oTerminalJunction = TryCast(oWorkObject, VeltaNoTerminalJunction)
				Case oWorkObject.Class.IsSubClassOf("Terminal")
					oTerminal = TryCast(oWorkObject, VeltaNoTerminal)
				Case Else
					DeleteObject()
					Exit Sub
			End Select
		End If

		' Select Case True takes the first true case, so an explicitly chosen junction wins over a
		' terminal, and a terminal wins over a strip.
		Select Case True
			Case (oTerminalJunction IsNot Nothing)
				' A junction that already has a linked block is refused, keeping at most one
				' symbol per junction.
				If oTerminalJunction.LinkedWorkBlocks.Count > 0 Then
					Session.ShowMessage("This terminal junction is already represented by a symbol.<br><br>Operation cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
					DeleteObject()
				Else
					LinkWithWorkObject(oTerminalJunction, True)
				End If
				' Leaving here skips catalogue assignment at the end, so only the terminal and
				' strip cases can reach it.
				Exit Sub

			Case (oTerminal IsNot Nothing)
				Dim oTerminalJunction_ As VeltaNoTerminalJunction = Nothing
				' Takes the first junction of the terminal with no linked block. If every junction
				' is already represented, the symbol is deleted.
				For Each oJunction As VeltaNoTerminalJunction In oTerminal.Junctions.List
					If oJunction.LinkedWorkBlocks.Count = 0 Then
						oTerminalJunction_ = oJunction
						Exit For
					End If
				Next
				If (oTerminalJunction_ Is Nothing) Then
					Session.ShowMessage("The selected terminal is already represented on the schematics.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
					DeleteObject()
					Exit Sub
				Else
					LinkWithWorkObject(oTerminalJunction_, True)
				End If

			Case (oTerminalStrip IsNot Nothing)
				' A new terminal is created on the strip and its first junction is linked.
				' Renumber runs only after linking, and the strip becomes current so the next
				' paste lands on the same strip.
				Dim oNewTerminal As VeltaNoTerminal = oTerminalStrip.CreateNewTerminal(Me)
				Dim oTerminalJunctionKernel As VeltaNoTerminalJunction = CType(oNewTerminal.Junctions.List(0), VeltaNoTerminalJunction)
				LinkWithWorkObject(oTerminalJunctionKernel, True)
				If (RepresentedJunction IsNot Nothing) Then RepresentedJunction.Renumber()

				RootWorkObject.CurrentTerminalStrip = oTerminalStrip
		End Select

		' Catalogue parts are assigned only for instantiated pastes;
		' InitialiseNewGraphicalTerminalJunction calls without this flag.
		If (Instanciated) Then AutoAssignCatalogPartIfRequired()
	End Sub

	''' <summary>
	''' Needs a non-blank DefaultPartNumber. If the catalogue is not loaded, one file is loaded
	''' directly: Catalogue.Path, a separator, the part number with system characters replaced by
	''' underscores, then the VeltaNo file extension.
	''' </summary>
	Protected Overrides Sub AutoAssignCatalogPartIfRequired()
		' s is True, so Case s handles a loaded catalogue.
		Const s As Boolean = True

		' Without a part number there is nothing to look up, and library symbols are never given
		' parts.
		If DefaultPartNumber.Trim = "" Then Exit Sub
		If IsInLibrary Then Exit Sub
		Dim oTerminalClass As VeltaNoClass = Environment().GetClassByName("Terminal")
		If (oTerminalClass Is Nothing) Then Exit Sub

		Dim oCatalogueTerminal As VeltaNoWorkObject = Nothing
		' An unloaded catalogue is not loaded as a whole; only the single item file built from the
		' part number is read.
		Select Case oTerminalClass.Catalogue.ContentLoaded
			Case False
				Dim CatalogueTerminalPath = oTerminalClass.Catalogue.Path & System.IO.Path.DirectorySeparatorChar & VeltaNoFileSystem.ReplaceSystemCharactersWithUnderscore(DefaultPartNumber) & VeltaNoObject.cstVeltaNoFileExtension
				oCatalogueTerminal = CType(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, oTerminalClass.Catalogue, CatalogueTerminalPath), VeltaNoWorkObject)
			Case s
				oCatalogueTerminal = oTerminalClass.Catalogue.CatalogueItem(DefaultPartNumber)
		End Select
		' The parent terminal, not the junction, is replaced by the catalogue item, and only when
		' the junction sits under a terminal on a strip.
		If (oCatalogueTerminal IsNot Nothing) AndAlso (RepresentedJunction IsNot Nothing) AndAlso (RepresentedJunction.ParentTerminal IsNot Nothing) AndAlso (RepresentedJunction.ParentTerminal.ParentTerminalStrip IsNot Nothing) Then _
		 RepresentedJunction.ParentTerminalStrip.ReplaceChildWithCatalogueItem(RepresentedJunction.ParentTerminal, oCatalogueTerminal, Nothing, True)
	End Sub

	''' <summary>
	''' Walks the ParentWorkObject chain from this block's parent and collects location children
	''' level by level, stopping at the first level that has any. Example: if the parent holds none
	''' and the grandparent holds two locations, those two are returned. The list is empty when the
	''' top is reached without one.
	''' </summary>
	Private Function GetNextHigherUpLocations() As List(Of VeltaNoLocation)
		Dim oLocs As New List(Of VeltaNoLocation)

		Dim oObj As VeltaNoWorkObject = ParentWorkObject
		Do Until (oObj Is Nothing)

			For Each oWkObj As VeltaNoWorkObject In oObj.ChildrenWorkObjects.List
				Dim oLoc As VeltaNoLocation = TryCast(oWkObj, VeltaNoLocation)
				If (oLoc IsNot Nothing) Then oLocs.Add(oLoc)
			Next
			If (oLocs.Count > 0) Then Exit Do

			oObj = oObj.ParentWorkObject
		Loop

		Return oLocs
	End Function

	''' <summary>
	''' Same upward walk, but each location contributes all its terminal strips. A level whose
	''' locations hold no strips does not stop the search, and the result count drives the zero, one
	''' or many choice in JustGotPasted.
	''' </summary>
	Private Function GetNextHigherUpTerminalStrips() As List(Of VeltaNoTerminalStrip)
		Dim oTerminalStrips As New List(Of VeltaNoTerminalStrip)

		Dim oObj As VeltaNoWorkObject = ParentWorkObject
		Do Until (oObj Is Nothing)

			For Each oWkObj As VeltaNoWorkObject In oObj.ChildrenWorkObjects.List
				Dim oLoc As VeltaNoLocation = TryCast(oWkObj, VeltaNoLocation)
				If (oLoc IsNot Nothing) Then
					For Each oTerminalStrip As VeltaNoTerminalStrip In oLoc.AllTerminalStrips.List
						oTerminalStrips.Add(oTerminalStrip)
					Next
				End If
			Next
			If (oTerminalStrips.Count > 0) Then Exit Do

			oObj = oObj.ParentWorkObject
		Loop

		Return oTerminalStrips
	End Function

	''' <summary>
	''' Looks only at strips that are direct children of locations that are themselves direct
	''' children of the root; an empty list is returned when there is no root.
	''' </summary>
	Private Function GetRootObjectTerminalStrips() As List(Of VeltaNoTerminalStrip)
		Dim oTerminalStrips As New List(Of VeltaNoTerminalStrip)
		If (RootWorkObject Is Nothing) Then Return oTerminalStrips

		For Each oChild As VeltaNoWorkObject In RootWorkObject.ChildrenWorkObjects.List
			Dim oLoc As VeltaNoLocation = TryCast(oChild, VeltaNoLocation)
			If (oLoc IsNot Nothing) Then
				For Each oWkObj As VeltaNoWorkObject In oLoc.ChildrenWorkObjects.List
					Dim oTerminalStrip As VeltaNoTerminalStrip = TryCast(oWkObj, VeltaNoTerminalStrip)
					If (oTerminalStrip IsNot Nothing) Then oTerminalStrips.Add(oTerminalStrip)
				Next
			End If
		Next

		Return oTerminalStrips
	End Function

	''' <summary>
	''' Creates a junction under the given object using group 0's FlowThrough flag. The block, the
	''' group and connection points 0 and 1 are then tied to the junction and its ports 1 and 2, all
	''' through the one "Represents" link, so at least two connection points are expected.
	''' </summary>
	Private Sub AssignToTerminalStrip(ByVal TerminalStrip As VeltaNoWorkObject)
		If (ConnectionPointGroups.Count = 0) Then Exit Sub
		Dim oConnectionPointGroup As VeltaNoConnectionPointGroup = CType(ConnectionPointGroups.List(0), VeltaNoConnectionPointGroup)

		Dim oTerminalJunction As New VeltaNoTerminalJunction(TerminalStrip, "Terminal junction", "Junction", oConnectionPointGroup.FlowThrough)
		Dim oJuncitonLink As VeltaNoRelationalLink = LinkWith(oTerminalJunction, "Represents")
		oConnectionPointGroup.LinkWith(oTerminalJunction, "Represents", oJuncitonLink)
		Dim oCP1 As VeltaNoConnectionPoint = CType(ConnectionPoints.List(0), VeltaNoConnectionPoint)
		oCP1.LinkWith(oTerminalJunction.ConnectionPort1, "Represents", oJuncitonLink)
		Dim oCP2 As VeltaNoConnectionPoint = CType(ConnectionPoints.List(1), VeltaNoConnectionPoint)
		oCP2.LinkWith(oTerminalJunction.ConnectionPort2, "Represents", oJuncitonLink)
	End Sub

	''' <summary>
	''' Builds one flow-through group with two points one grid step left and right of the origin on
	''' the same row. It then links through JustGotPasted, returning Nothing if the user cancelled
	''' and the symbol was deleted.
	''' </summary>
	Private Function InitialiseNewGraphicalTerminalJunction() As VeltaNoWorkObject
		Dim oConnectionPointGroup As VeltaNoConnectionPointGroup = New VeltaNoConnectionPointGroup(Me, "Junction")
		oConnectionPointGroup.FlowThrough = True
		Dim oConnectionPoint1 As New VeltaNoConnectionPoint(Me, -Environment.GridStep, 0)
		Dim oConnectionPoint2 As New VeltaNoConnectionPoint(Me, Environment.GridStep, 0)
		oConnectionPoint1.LinkWith(oConnectionPointGroup, "GroupedIn")
		oConnectionPoint2.LinkWith(oConnectionPointGroup, "GroupedIn")

		JustGotPasted(New List(Of VeltaNoObject))
		Return RepresentedWorkObject
	End Function

	''' <summary>
	''' Both parameters are ignored; every call builds a new group and points and runs the paste
	''' logic again.
	''' </summary>
	Public Overrides Function CreateWorkObjectIfNeeded(ByVal ParentWorkObject As VeltaNoWorkObject, Optional ByVal ResetLinkToWorkObject As Boolean = False) As VeltaNoWorkObject
		Return InitialiseNewGraphicalTerminalJunction()
	End Function

#Region " Copy "
	''' <summary>
	''' After copying the symbol, its junction's parent terminal is added once to the clipboard's
	''' secondary objects and copied as well, so the terminal travels with the symbol.
	''' </summary>
	Public Overrides Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)
		Session.ClipBoard.Copy(Me, False, ClearCopiedObjectList, ForceCTRLPressed)

		Dim oSecondaryTerminalJunction As VeltaNoTerminalJunction = TryCast(RepresentedWorkObject, VeltaNoTerminalJunction)
		If oSecondaryTerminalJunction IsNot Nothing Then
			If (oSecondaryTerminalJunction.ParentTerminal IsNot Nothing) Then
				If Not (Session.ClipBoard.SecondaryObjects.Contains(oSecondaryTerminalJunction.ParentTerminal)) Then _
				 Session.ClipBoard.SecondaryObjects.Add(oSecondaryTerminalJunction.ParentTerminal)
				oSecondaryTerminalJunction.ParentTerminal.Copy(False, True)
			End If
		End If
	End Sub
#End Region

	Public Overrides Sub DeleteRepresentedWorkObject(ByVal CurrentlyLinkedWorkObject As VeltaNoWorkObject, ByVal RaiseRefresh As Boolean, Optional ByVal ConfirmationMessage As Boolean = True)
		' While the root is modifying a built system, deleting the symbol leaves its represented
		' junction in place.
		If (RootWorkObject IsNot Nothing) AndAlso (RootWorkObject.ModifyBuiltSystem) Then Exit Sub
		MyBase.DeleteRepresentedWorkObject(CurrentlyLinkedWorkObject, RaiseRefresh, ConfirmationMessage)
	End Sub

	Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
		' When the base reports False, the local caches are left untouched and False is passed on.
		If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False

		' Clearing the group and the definition makes FlowThrough and DistributionBlockJunction
		' read again. The cached Booleans keep their old values until that next read.
		_CashedConnectionPointGroup = Nothing
		_CashedDistributionBlockJunctionPropertyDefinition = Nothing
		Return True
	End Function

	''' <summary>
	''' Returns the parent terminal of the linked junction, or an empty dictionary when there is no
	''' such terminal.
	''' </summary>
	Public Overrides Function GetSecondaryObjectsToCopy() As VeltaNoDictionary
		Dim oSecondaryObjects As New VeltaNoDictionary

		If (RepresentedJunction IsNot Nothing) AndAlso (RepresentedJunction.ParentTerminal IsNot Nothing) Then oSecondaryObjects.Add(RepresentedJunction.ParentTerminal)

		Return oSecondaryObjects
	End Function

#Region " LinkWithGraphicalBlock "
	''' <summary>
	''' Acts only when the other block is a junction symbol whose junction belongs to a terminal.
	''' This symbol's junction is cut and then pasted into that terminal.
	''' </summary>
	Public Overrides Sub LinkWithGraphicalBlock(ByVal GraphicalBlockBlockToLinkWith As VeltaNoGraphicalBlock)
		Dim oGraphicalJunction As VeltaNoGraphicalTerminalJunction = TryCast(GraphicalBlockBlockToLinkWith, VeltaNoGraphicalTerminalJunction)
		If (oGraphicalJunction Is Nothing) Then Exit Sub
		If (oGraphicalJunction.RepresentedJunction Is Nothing) Then Exit Sub
		Dim oTerminal As VeltaNoTerminal = oGraphicalJunction.RepresentedJunction.ParentTerminal
		If (oTerminal Is Nothing) Then Exit Sub

		CType(RepresentedJunction, VeltaNoConnectionPortGroup).Cut(False, False, True)

		oTerminal.Paste(False, False, True)
	End Sub
#End Region

	''' <summary>
	''' Returns the first connection point that is not the source; for the two-point symbol this is
	''' the opposite end. Gives Nothing when no other point exists.
	''' </summary>
	Public Function GetOtherConnectionPoint(ByVal SourceConnectionPoint As VeltaNoConnectionPoint) As VeltaNoConnectionPoint
		For Each oConnectionPoint As VeltaNoConnectionPoint In ConnectionPoints.List
			If Not (oConnectionPoint Is SourceConnectionPoint) Then Return oConnectionPoint
		Next
		Return Nothing
	End Function

	Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
		MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
		' When the changed definition is the one cached for distribution blocks, dropping it makes
		' the next read fetch the new value.
		If (ReferencePropertyDefinition Is _CashedDistributionBlockJunctionPropertyDefinition) Then _CashedDistributionBlockJunctionPropertyDefinition = Nothing
	End Sub

#Region " EvaluateQuery "
	Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
		Select Case BaseQuery
			' The cases compare against upper-cased literals, so callers must pass the query name
			' in upper case; both spellings of the terminal-info query are accepted.
			Case "GetRepesentedTerminalInfo".ToUpper, "GetRepresentedTerminalInfo".ToUpper
				QueryResult.MultipleResults = GetRepresentedTerminalInfo

			Case "ShowConnectedSideLabel".ToUpper
				QueryResult.MultipleResults = ShowConnectedSideLabel()

			Case Else
				QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
		End Select
		Return QueryResult
	End Function
#End Region

	''' <summary>
	''' Gives Nothing when the junction is missing or off-strip, and gives the junction itself
	''' unless it is both flow-through and a distribution block junction. Only that last case asks
	''' the strip's DistTerminalIndexFinder.
	''' </summary>
	Public Function GetRepresentedJunction() As VeltaNoTerminalJunction
		Dim oJunction As VeltaNoTerminalJunction = Nothing

		Select Case True
			Case (RepresentedJunction Is Nothing) OrElse (RepresentedJunction.ParentTerminalStrip Is Nothing)
				Return Nothing
			Case Not (RepresentedJunction.FlowThrough) OrElse Not (DistributionBlockJunction)
				Return RepresentedJunction
			Case Else
				Return RepresentedJunction.ParentTerminalStrip.DistTerminalIndexFinder.GetRepresentedGraphicalJunction(Me)
		End Select
	End Function

	''' <summary>
	''' Non-flow-through symbols show the strip label. Flow-through symbols show the index of the
	''' junction from GetRepresentedJunction, falling back to the strip label; for example, a plain
	''' flow-through junction shows its own index. Any exception gives "".
	''' </summary>
	Private Function GetRepresentedTerminalInfo() As String
		Dim oRepresentedTerminalInfo As String = ""

		Try
			If (RepresentedJunction Is Nothing) OrElse (RepresentedJunction.ParentTerminalStrip Is Nothing) Then Return oRepresentedTerminalInfo
			oRepresentedTerminalInfo = RepresentedJunction.ParentTerminalStrip.DisplayedLabel()

			If FlowThrough = False Then Return oRepresentedTerminalInfo
			Dim oJunction As VeltaNoTerminalJunction = GetRepresentedJunction()
			If (oJunction IsNot Nothing) Then Return oJunction.Index()
			If (RepresentedJunction.ParentTerminalStrip IsNot Nothing) Then Return RepresentedJunction.ParentTerminalStrip.DisplayedLabel()
			Return ""

		Catch ex As Exception
			oRepresentedTerminalInfo = ""
		End Try
		Return oRepresentedTerminalInfo
	End Function

	''' <summary>
	''' Inspects only the first connection reached through each point's port and returns the first
	''' such port that is not part of a terminal junction. Gives Nothing for non-flow-through
	''' symbols and on any exception.
	''' </summary>
	Public Function GetSingleConnectedElementPort() As VeltaNoConnectionPort
		Try
			If FlowThrough = False Then Return Nothing
			For Each oConnectionPoint As VeltaNoConnectionPoint In ConnectionPoints.List
				Dim oConnections As VeltaNoDictionary = oConnectionPoint.RepresentedConnectionPort.ConnectedThroughConnections()
				If (oConnections.Count > 0) Then
					Dim oConnectionPort As VeltaNoConnectionPort = TryCast(oConnections.List(0), VeltaNoConnectionPort)
					If (oConnectionPort IsNot Nothing) AndAlso (oConnectionPort.ParentTerminalJunction Is Nothing) Then Return oConnectionPort
				End If
			Next

		Catch ex As Exception
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Gathers every port reached through each point's represented port. Any exception discards the
	''' partial result and returns an empty dictionary.
	''' </summary>
	Public Function GetConnectedElementsThroughSchematics() As VeltaNoDictionary
		Dim oConnectedElements As New VeltaNoDictionary
		Try
			If FlowThrough = False Then Return oConnectedElements
			For Each oConnectionPoint As VeltaNoConnectionPoint In ConnectionPoints.List
				Dim oConnections As VeltaNoDictionary = oConnectionPoint.RepresentedConnectionPort.ConnectedThroughConnections()
				For Each oConnectedPort As VeltaNoConnectionPort In oConnections.List
					oConnectedElements.Add(oConnectedPort)
				Next
			Next

		Catch ex As Exception
			Return New VeltaNoDictionary
		End Try
		Return oConnectedElements
	End Function

	''' <summary>
	''' The base template is filled first, and these tabs are added to it. "Move to position"
	''' targets the parent terminal, and the renumbering tab appears only when the strip allows
	''' renumbering.
	''' </summary>
	Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
		If (UIMenuAndRibbonTemplate Is Nothing) Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate()

		UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

		If (RepresentedJunction IsNot Nothing) Then
			If (RepresentedJunction.ParentTerminal IsNot Nothing) Then
				Dim oTerminalStripTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
				Dim oGeneralSection As VeltaNoRibbonTabSection = oTerminalStripTab.GetOrCreateSection("General")
				oGeneralSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "MoveTerminalToPosition", VeltaNoRibbonItem.Sizes.Large, "Move to position", RepresentedJunction.ParentTerminal, "MoveToPosition", True)
			End If
		End If

		If (RepresentedJunction IsNot Nothing) AndAlso (RepresentedJunction.ParentTerminal IsNot Nothing) AndAlso (RepresentedJunction.ParentTerminalStrip IsNot Nothing) Then
			If RepresentedJunction.ParentTerminalStrip.CanRenumberTerminals Then
				Dim oTerminalStripTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
				oTerminalStripTab.MaxLargeItemsPerColumn = 1

				Dim oTerminalRenumberingSection As VeltaNoRibbonTabSection = oTerminalStripTab.GetOrCreateSection("Terminal renumbering")
				Dim oRenumberButton As VeltaNoRibbonItem = oTerminalRenumberingSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "RenumberTerminals", VeltaNoRibbonItem.Sizes.Large, "Renumber terminals.", RepresentedJunction.ParentTerminalStrip, "RenumberTerminals", False)
			End If
		End If


		Return UIMenuAndRibbonTemplate
	End Function

	''' <summary>
	''' Matching trims and ignores case, so a wanted name "x1 " finds a strip whose WorkID is "X1".
	''' With no match, a new strip is created in the nearest locations and given the name with a
	''' frozen WorkID, so even a lookup can add a strip.
	''' </summary>
	Public Function GetDefaultTerminalStrip() As VeltaNoTerminalStrip
		If (RootWorkObject Is Nothing) Then Return Nothing

		Try
			Dim oDefaultTerminalStrip As VeltaNoTerminalStrip = Nothing

			Dim oCodeWantedDefaultTerminalStripName As String = DefaultTerminalStripName
			If (DefaultTerminalStripName.Trim = "") Then Return Nothing
			For Each oTerminalStrip As VeltaNoTerminalStrip In RootWorkObject.AllTerminalStrips.List
				If (oTerminalStrip.WorkIDProperty IsNot Nothing) AndAlso (oTerminalStrip.WorkIDProperty.GetValue(oTerminalStrip).Trim.ToUpper = oCodeWantedDefaultTerminalStripName.Trim.ToUpper) Then Return oTerminalStrip
			Next

			Dim oLocs As List(Of VeltaNoLocation) = GetNextHigherUpLocations()
			Dim oParentLocations As List(Of VeltaNoLocation) = GetNextHigherUpLocations()

			oDefaultTerminalStrip = RootWorkObject.InitialiseNewTerminalStrip(oParentLocations)
			If (oDefaultTerminalStrip.WorkIDProperty IsNot Nothing) Then
				oDefaultTerminalStrip.WorkIDProperty.SetValue(oDefaultTerminalStrip, oCodeWantedDefaultTerminalStripName)
				oDefaultTerminalStrip.WorkIDFrozen = True

			End If
			Return oDefaultTerminalStrip

		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Applies only to distribution block junctions. Each connected port reports a strip side, and
	''' ports reporting -1 are skipped. Two different sides give "": for example sides -1, A, A give
	''' SideALabel, while A then B give "".
	''' </summary>
	Private Function ShowConnectedSideLabel() As String
		Try
			If Not (DistributionBlockJunction) Then Return ""
			Dim oRepresentedJunction As VeltaNoTerminalJunction = GetRepresentedJunction()
			If (oRepresentedJunction Is Nothing) Then Return ""
			Dim oTerminalStrip As VeltaNoTerminalStrip = oRepresentedJunction.ParentTerminalStrip
			If (oTerminalStrip Is Nothing) Then Return ""
			Dim oActiveSideIndex As Integer = -1
			For Each oConnectedElement As VeltaNoConnectionPort In GetConnectedElementsThroughSchematics.List
				Dim oSideIndex As Integer = oTerminalStrip.DistTerminalIndexFinder.GetConnectedTerminalStripSide(oConnectedElement)
				If (oSideIndex = -1) Then Continue For
				Select Case True
					Case (oActiveSideIndex <> -1) AndAlso (oSideIndex <> oActiveSideIndex)
						Return ""
					Case Else
						oActiveSideIndex = oSideIndex
				End Select
			Next
			' -1 means no side was found. Side A gives SideALabel, any value of 2 or above gives
			' "", and any other value gives SideBLabel.
			Select Case oActiveSideIndex
				Case -1, 2 To Integer.MaxValue
					' None
					Return ""
				Case VeltaNoTerminalStrip.Sides.A
					Return oTerminalStrip.SideALabel
				Case Else
					Return oTerminalStrip.SideBLabel
			End Select

		Catch ex As Exception
			Return ""
		End Try
	End Function

End Class
