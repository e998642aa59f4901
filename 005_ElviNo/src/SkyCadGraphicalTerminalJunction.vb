Imports System.Drawing
Imports System.Windows.Forms
Imports RalraRia

''' <summary>
''' Schematic symbol for one terminal junction. It links to a SkyCadTerminalJunction through
''' RepresentedWorkObject, and its connection points map onto that junction's ports.
''' </summary>
Public Class SkyCadGraphicalTerminalJunction
	Inherits SkyCadWorkBlock

#Region " New "
	Public Sub New(ByVal BlankCreationFlag As SkyCadBlankObjectCreationFlag)
		MyBase.New(BlankCreationFlag)
	End Sub

	Public Sub New(ByVal Parent As SkyCadObject, ByVal SubObjects As List(Of SkyCadGraphicalObject), ByVal ContextGraphicalElement As SkyCadGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "Graphical terminal junction", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ReferencePoint As Point = Nothing)
		MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, "Junction", ReferencePoint, Nothing)
		If Not (FromDerivedClass) Then Parent.RaiseEvent_ObjectChildAdded(Me)
	End Sub
#End Region

	Public ReadOnly Property RepresentedJunction() As SkyCadTerminalJunction
		Get
			Return TryCast(RepresentedWorkObject, SkyCadTerminalJunction)
		End Get
	End Property

	''' <summary>
	''' Defaults to True until a connection point group exists. The value is read from the first
	''' group and kept until ResetCashedValues clears the cached group.
	''' </summary>
	Private _CashedFlowThrough As Boolean = True
	Private _CashedConnectionPointGroup As SkyCadConnectionPointGroup = Nothing
	Public ReadOnly Property FlowThrough() As Boolean
		Get
			If (_CashedConnectionPointGroup Is Nothing) Then
				If (ConnectionPointGroups.Count > 0) Then
					_CashedConnectionPointGroup = CType(ConnectionPointGroups.List(0), SkyCadConnectionPointGroup)
					_CashedFlowThrough = _CashedConnectionPointGroup.FlowThrough
				End If
			End If
			Return _CashedFlowThrough
		End Get
	End Property

	Private _CashedDistributionBlockJunction As Boolean
	Private _CashedDistributionBlockJunctionPropertyDefinition As SkyCadPropertyDefinition = Nothing
	''' <summary>
	''' The cache is considered valid only while the property definition is held. If the class has
	''' no such definition, every read looks it up again and returns False.
	''' </summary>
	Public Property DistributionBlockJunction() As Boolean
		Get
			If (_CashedDistributionBlockJunctionPropertyDefinition Is Nothing) Then
				_CashedDistributionBlockJunction = False
				_CashedDistributionBlockJunctionPropertyDefinition = [Class].PropertyDefinitionByName("Distribution block junction", True)
				If (_CashedDistributionBlockJunctionPropertyDefinition IsNot Nothing) Then
					If (_CashedDistributionBlockJunctionPropertyDefinition.GetValue(Me) = SkyCadObject.cstSkyCadTRUE) Then
						_CashedDistributionBlockJunction = True
					End If
				End If
			End If
			Return _CashedDistributionBlockJunction
		End Get
		Set(ByVal value As Boolean)
			Const s As Boolean = True
			' Returns early when the value is unchanged. The cached definition is dropped
			' afterwards, so the next read picks up the stored value.
			If value = DistributionBlockJunction Then Exit Property
			_CashedDistributionBlockJunctionPropertyDefinition = [Class].PropertyDefinitionByName("Distribution block junction", True)
			If (_CashedDistributionBlockJunctionPropertyDefinition IsNot Nothing) Then
				Select Case value
					Case s
						_CashedDistributionBlockJunctionPropertyDefinition.SetValue(Me, SkyCadObject.cstSkyCadTRUE)
					Case Else
						_CashedDistributionBlockJunctionPropertyDefinition.SetValue(Me, SkyCadObject.cstSkyCadFALSE)
				End Select
			End If
			_CashedDistributionBlockJunctionPropertyDefinition = Nothing
		End Set
	End Property

	''' <summary>
	''' Trimmed class property value. Empty when the property is missing or reading it throws.
	''' </summary>
	Private ReadOnly Property DefaultTerminalStripName() As String
		Get
			Try
				Dim oPropDef As SkyCadPropertyDefinition = [Class].PropertyDefinitionByName("Default terminal strip name", True)
				If (oPropDef IsNot Nothing) Then Return oPropDef.GetValue(Me).Trim

			Catch ex As Exception
				Return ""
			End Try
			Return ""
		End Get
	End Property

#Region " GroupPasteIndex "
	''' <summary>
	''' Uses the junction's index only when that junction belongs to a strip. Otherwise, or on any
	''' error, the base value is used.
	''' </summary>
	Public Overrides ReadOnly Property GroupPasteIndex() As Integer
		Get
			Try
				If RepresentedJunction Is Nothing OrElse RepresentedJunction.ParentTerminalStrip Is Nothing Then Return MyBase.GroupPasteIndex
				Return DirectCast(RepresentedJunction, SkyCadTerminalJunction).GroupPasteIndex

			Catch ex As Exception
				Return MyBase.GroupPasteIndex
			End Try
		End Get
	End Property
#End Region

	''' <summary>
	''' Links a freshly placed symbol to a junction. The strip is tried in this order: the default
	''' strip by name, then the current strip, then the strips of the nearest ancestor location. A
	''' symbol inside a library, one without a connection point group, or one that is already linked
	''' is left as it is.
	''' </summary>
	Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of SkyCadObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
		If IsInLibrary Then Exit Sub
		If ConnectionPointGroups.Count = 0 Then Exit Sub
		If RepresentedJunction IsNot Nothing Then Exit Sub

		Dim oTerminalStrip As SkyCadTerminalStrip = Nothing
		Dim oDefaultTerminalStrip As SkyCadTerminalStrip = GetDefaultTerminalStrip()
		If oDefaultTerminalStrip IsNot Nothing Then
			oTerminalStrip = oDefaultTerminalStrip
		Else
			oTerminalStrip = RootWorkObject.CurrentTerminalStrip
		End If

		If (oTerminalStrip Is Nothing) Then
			Dim oTSs As List(Of SkyCadTerminalStrip) = GetNextHigherUpTerminalStrips()
			' With exactly one nearby strip, that strip is used. With none, a strip is created
			' under the nearest locations. With more than one, oTerminalStrip stays Nothing, so
			' the user has to pick below.
			Select Case oTSs.Count
				Case 0
					Dim oLocs As List(Of SkyCadLocation) = GetNextHigherUpLocations()

					RootWorkObject.CurrentTerminalStrip = RootWorkObject.InitialiseNewTerminalStrip(oLocs)
					oTerminalStrip = RootWorkObject.CurrentTerminalStrip
				Case 1
					RootWorkObject.CurrentTerminalStrip = oTSs(0)
					oTerminalStrip = RootWorkObject.CurrentTerminalStrip
			End Select
		End If

		Dim [ShiftKeyDown] As Boolean
		[ShiftKeyDown] = My.Computer.Keyboard.ShiftKeyDown

		Dim oTerminalJunction As SkyCadTerminalJunction = Nothing
		Dim oTerminal As SkyCadTerminal = Nothing

		' Holding Shift always opens the picker, even when a strip was already resolved. The
		' message is shown only when no strip could be found.
		If (oTerminalStrip Is Nothing) Or [ShiftKeyDown] Then
			If Not [ShiftKeyDown] Then
				Session.ShowMessage(Session.Messages.GetMessage("SkyCadGraphicalTerminalJunction_JustGotPasted2"))
			End If

			Dim oQueries As Dictionary(Of String, SkyCadExplorerQuery) = RootWorkObject.Class.AllClassQueries()
			Dim oQueryDefinition As SkyCadExplorerQuery = Nothing
			If oQueries.ContainsKey(("All Terminal strips")) Then oQueryDefinition = oQueries(("All Terminal strips"))

			Dim oWorkObject As SkyCadWorkObject = Nothing

			Dim oObjects As List(Of SkyCadObject) = Session.ActiveUI.ShowExplorer(RootWorkObject, CType(SkyCadInterfaces.SkyCadViewSetups.Schematics, SkyCadInterfaces.SkyCadViewSetups), SkyCadInterfaces.TreeViewSetups.Classes, "", oQueryDefinition, True, "", False, False, False, False)
			' Cancelling the picker or picking nothing removes the symbol, so it never stays
			' unlinked.
			If oObjects Is Nothing OrElse oObjects.Count = 0 Then
				DeleteObject()
				Exit Sub
			End If

			oWorkObject = TryCast(oObjects(0), SkyCadWorkObject)
			' Checks run in order and the first match wins. "Terminal Junction" is tested before
			' "Terminal", so the more specific class takes precedence if both apply.
			Select Case True
				Case oWorkObject.Class.IsSubClassOf("Terminal Strip")
					oTerminalStrip = TryCast(oWorkObject, SkyCadTerminalStrip)
				Case oWorkObject.Class.IsSubClassOf("Terminal Junction")
					oTerminalJunction = TryCast(oWorkObject, SkyCadTerminalJunction)
				Case oWorkObject.Class.IsSubClassOf("Terminal")
					oTerminal = TryCast(oWorkObject, SkyCadTerminal)
				Case Else
					DeleteObject()
					Exit Sub
			End Select
		End If

		' Order matters. oTerminalStrip can still hold the strip resolved before the picker, so an
		' explicitly picked junction or terminal must win over it.
		Select Case True
			Case (oTerminalJunction IsNot Nothing)
				' A junction may be represented by only one symbol, so a second symbol for it is
				' deleted.
				If oTerminalJunction.LinkedWorkBlocks.Count > 0 Then
					Session.ShowMessage("This terminal junction is already represented by a symbol.<br><br>Operation cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
					DeleteObject()
				Else
					LinkWithWorkObject(oTerminalJunction, True)
				End If
				' A picked junction returns here, so no catalogue part is assigned. The terminal
				' and strip cases go on to the catalogue step.
				Exit Sub

			Case (oTerminal IsNot Nothing)
				Dim oTerminalJunction_ As SkyCadTerminalJunction = Nothing
				' Takes the first junction of the terminal that has no symbol yet.
				For Each oJunction As SkyCadTerminalJunction In oTerminal.Junctions.List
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
				' The new terminal's first junction is linked. Renumbering runs only after the
				' link exists. The strip then becomes current, so later placements reuse it.
				Dim oNewTerminal As SkyCadTerminal = oTerminalStrip.CreateNewTerminal(Me)
				Dim oTerminalJunctionKernel As SkyCadTerminalJunction = CType(oNewTerminal.Junctions.List(0), SkyCadTerminalJunction)
				LinkWithWorkObject(oTerminalJunctionKernel, True)
				If (RepresentedJunction IsNot Nothing) Then DirectCast(RepresentedJunction, SkyCadTerminalJunction).Renumber()

				RootWorkObject.CurrentTerminalStrip = oTerminalStrip
		End Select

		' Only for instantiated placements, not for plain pastes.
		If (Instanciated) Then AutoAssignCatalogPartIfRequired()
	End Sub

	''' <summary>
	''' Needs a non-blank DefaultPartNumber. If the catalogue is not loaded, one file is loaded
	''' directly: Catalogue.Path, a separator, the part number with system characters replaced by
	''' underscores, then the SkyCad file extension.
	''' </summary>
	Protected Overrides Sub AutoAssignCatalogPartIfRequired()
		Const s As Boolean = True

		If DefaultPartNumber.Trim = "" Then Exit Sub
		If IsInLibrary Then Exit Sub
		Dim oTerminalClass As SkyCadClass = Environment().GetClassByName("Terminal")
		If (oTerminalClass Is Nothing) Then Exit Sub

		Dim oCatalogueTerminal As SkyCadWorkObject = Nothing
		Select Case oTerminalClass.Catalogue.ContentLoaded
			Case False
				Dim CatalogueTerminalPath = oTerminalClass.Catalogue.Path & System.IO.Path.DirectorySeparatorChar & SkyCadFileSystem.ReplaceSystemCharactersWithUnderscore(DefaultPartNumber) & SkyCadObject.cstSkyCadFileExtension
				oCatalogueTerminal = CType(SkyCadIO.LoadObjectStructure(SkyCadIO.SkyCadIOTypes.File, oTerminalClass.Catalogue, CatalogueTerminalPath), SkyCadWorkObject)
			Case s
				oCatalogueTerminal = oTerminalClass.Catalogue.CatalogueItem(DefaultPartNumber)
		End Select
		' The terminal is replaced in its strip only when the catalogue item, the junction, its
		' terminal and the strip all exist.
		If (oCatalogueTerminal IsNot Nothing) AndAlso (RepresentedJunction IsNot Nothing) AndAlso (RepresentedJunction.ParentTerminal IsNot Nothing) AndAlso (RepresentedJunction.ParentTerminal.ParentTerminalStrip IsNot Nothing) Then _
		 RepresentedJunction.ParentTerminalStrip.ReplaceChildWithCatalogueItem(RepresentedJunction.ParentTerminal, oCatalogueTerminal, Nothing, True)
	End Sub

	''' <summary>
	''' Walks up from the parent. It returns the Location children of the first ancestor that has
	''' any, or an empty list if no ancestor up to the top has any.
	''' </summary>
	Private Function GetNextHigherUpLocations() As List(Of SkyCadLocation)
		Dim oLocs As New List(Of SkyCadLocation)

		Dim oObj As SkyCadWorkObject = ParentWorkObject
		Do Until (oObj Is Nothing)

			For Each oWkObj As SkyCadWorkObject In oObj.ChildrenWorkObjects.List
				Dim oLoc As SkyCadLocation = TryCast(oWkObj, SkyCadLocation)
				If (oLoc IsNot Nothing) Then oLocs.Add(oLoc)
			Next
			If (oLocs.Count > 0) Then Exit Do

			oObj = oObj.ParentWorkObject
		Loop

		Return oLocs
	End Function

	''' <summary>
	''' Stops at the first ancestor whose locations hold at least one strip. A level whose locations
	''' have no strips does not stop the walk.
	''' </summary>
	Private Function GetNextHigherUpTerminalStrips() As List(Of SkyCadTerminalStrip)
		Dim oTerminalStrips As New List(Of SkyCadTerminalStrip)

		Dim oObj As SkyCadWorkObject = ParentWorkObject
		Do Until (oObj Is Nothing)

			For Each oWkObj As SkyCadWorkObject In oObj.ChildrenWorkObjects.List
				Dim oLoc As SkyCadLocation = TryCast(oWkObj, SkyCadLocation)
				If (oLoc IsNot Nothing) Then
					For Each oTerminalStrip As SkyCadTerminalStrip In oLoc.AllTerminalStrips.List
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
	''' Only strips that are direct children of locations directly under the root are included.
	''' </summary>
	Private Function GetRootObjectTerminalStrips() As List(Of SkyCadTerminalStrip)
		Dim oTerminalStrips As New List(Of SkyCadTerminalStrip)
		If (RootWorkObject Is Nothing) Then Return oTerminalStrips

		For Each oChild As SkyCadWorkObject In RootWorkObject.ChildrenWorkObjects.List
			Dim oLoc As SkyCadLocation = TryCast(oChild, SkyCadLocation)
			If (oLoc IsNot Nothing) Then
				For Each oWkObj As SkyCadWorkObject In oLoc.ChildrenWorkObjects.List
					Dim oTerminalStrip As SkyCadTerminalStrip = TryCast(oWkObj, SkyCadTerminalStrip)
					If (oTerminalStrip IsNot Nothing) Then oTerminalStrips.Add(oTerminalStrip)
				Next
			End If
		Next

		Return oTerminalStrips
	End Function

	''' <summary>
	''' Expects at least two connection points. Point 0 maps to port 1 and point 1 to port 2. All
	''' links share the "Represents" link of the junction.
	''' </summary>
	Private Sub AssignToTerminalStrip(ByVal TerminalStrip As SkyCadWorkObject)
		If (ConnectionPointGroups.Count = 0) Then Exit Sub
		Dim oConnectionPointGroup As SkyCadConnectionPointGroup = CType(ConnectionPointGroups.List(0), SkyCadConnectionPointGroup)

		Dim oTerminalJunction As New SkyCadTerminalJunction(TerminalStrip, "Terminal junction", "Junction", oConnectionPointGroup.FlowThrough)
		Dim oJuncitonLink As SkyCadRelationalLink = LinkWith(oTerminalJunction, "Represents")
		oConnectionPointGroup.LinkWith(oTerminalJunction, "Represents", oJuncitonLink)
		Dim oCP1 As SkyCadConnectionPoint = CType(ConnectionPoints.List(0), SkyCadConnectionPoint)
		oCP1.LinkWith(oTerminalJunction.ConnectionPort1, "Represents", oJuncitonLink)
		Dim oCP2 As SkyCadConnectionPoint = CType(ConnectionPoints.List(1), SkyCadConnectionPoint)
		oCP2.LinkWith(oTerminalJunction.ConnectionPort2, "Represents", oJuncitonLink)
	End Sub

	''' <summary>
	''' Builds a flow-through group with two points, one grid step either side of the origin. For
	''' example, GridStep 10 gives (-10,0) and (10,0). The paste logic then runs, which may open the
	''' picker or delete the symbol, leaving RepresentedWorkObject Nothing.
	''' </summary>
	Private Function InitialiseNewGraphicalTerminalJunction() As SkyCadWorkObject
		Dim oConnectionPointGroup As SkyCadConnectionPointGroup = New SkyCadConnectionPointGroup(Me, "Junction")
		oConnectionPointGroup.FlowThrough = True
		Dim oConnectionPoint1 As New SkyCadConnectionPoint(Me, -Environment.GridStep, 0)
		Dim oConnectionPoint2 As New SkyCadConnectionPoint(Me, Environment.GridStep, 0)
		oConnectionPoint1.LinkWith(oConnectionPointGroup, "GroupedIn")
		oConnectionPoint2.LinkWith(oConnectionPointGroup, "GroupedIn")

		JustGotPasted(New List(Of SkyCadObject))
		Return RepresentedWorkObject
	End Function

	''' <summary>
	''' Both parameters are ignored. A new group and points are always built.
	''' </summary>
	Public Overrides Function CreateWorkObjectIfNeeded(ByVal ParentWorkObject As SkyCadWorkObject, Optional ByVal ResetLinkToWorkObject As Boolean = False) As SkyCadWorkObject
		Return InitialiseNewGraphicalTerminalJunction()
	End Function

#Region " Copy "
	''' <summary>
	''' The parent terminal goes along as a secondary object, so pasting can rebuild the strip side.
	''' The Contains check keeps it from being added twice.
	''' </summary>
	Public Overrides Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)
		Session.ClipBoard.Copy(Me, False, ClearCopiedObjectList, ForceCTRLPressed)

		Dim oSecondaryTerminalJunction As SkyCadTerminalJunction = TryCast(RepresentedWorkObject, SkyCadTerminalJunction)
		If oSecondaryTerminalJunction IsNot Nothing Then
			If (oSecondaryTerminalJunction.ParentTerminal IsNot Nothing) Then
				If Not (Session.ClipBoard.SecondaryObjects.Contains(oSecondaryTerminalJunction.ParentTerminal)) Then _
				 Session.ClipBoard.SecondaryObjects.Add(oSecondaryTerminalJunction.ParentTerminal)
				oSecondaryTerminalJunction.ParentTerminal.Copy(False, True)
			End If
		End If
	End Sub
#End Region

	Public Overrides Sub DeleteRepresentedWorkObject(ByVal CurrentlyLinkedWorkObject As SkyCadWorkObject, ByVal RaiseRefresh As Boolean, Optional ByVal ConfirmationMessage As Boolean = True)
		' While the root is modifying a built system, the represented junction is kept.
		If (RootWorkObject IsNot Nothing) AndAlso (RootWorkObject.ModifyBuiltSystem) Then Exit Sub
		MyBase.DeleteRepresentedWorkObject(CurrentlyLinkedWorkObject, RaiseRefresh, ConfirmationMessage)
	End Sub

	Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
		' If the base reports False, the local caches are left untouched.
		If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False

		_CashedConnectionPointGroup = Nothing
		_CashedDistributionBlockJunctionPropertyDefinition = Nothing
		Return True
	End Function

	Public Overrides Function GetSecondaryObjectsToCopy() As SkyCadDictionary
		Dim oSecondaryObjects As New SkyCadDictionary

		If (RepresentedJunction IsNot Nothing) AndAlso (RepresentedJunction.ParentTerminal IsNot Nothing) Then oSecondaryObjects.Add(RepresentedJunction.ParentTerminal)

		Return oSecondaryObjects
	End Function

#Region " LinkWithGraphicalBlock "
	''' <summary>
	''' Applies only when the other block is a terminal junction symbol whose junction has a parent
	''' terminal. Otherwise nothing changes.
	''' </summary>
	Public Overrides Sub LinkWithGraphicalBlock(ByVal GraphicalBlockBlockToLinkWith As SkyCadGraphicalBlock)
		Dim oGraphicalJunction As SkyCadGraphicalTerminalJunction = TryCast(GraphicalBlockBlockToLinkWith, SkyCadGraphicalTerminalJunction)
		If (oGraphicalJunction Is Nothing) Then Exit Sub
		If (oGraphicalJunction.RepresentedJunction Is Nothing) Then Exit Sub
		Dim oTerminal As SkyCadTerminal = oGraphicalJunction.RepresentedJunction.ParentTerminal
		If (oTerminal Is Nothing) Then Exit Sub

		CType(RepresentedJunction, SkyCadConnectionPortGroup).Cut(False, False, True)

		oTerminal.Paste(False, False, True)
	End Sub
#End Region

	''' <summary>
	''' With two points this returns the opposite one. It returns Nothing if the only point is the
	''' source.
	''' </summary>
	Public Function GetOtherConnectionPoint(ByVal SourceConnectionPoint As SkyCadConnectionPoint) As SkyCadConnectionPoint
		For Each oConnectionPoint As SkyCadConnectionPoint In ConnectionPoints.List
			If Not (oConnectionPoint Is SourceConnectionPoint) Then Return oConnectionPoint
		Next
		Return Nothing
	End Function

	Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As SkyCadPropertyDefinition)
		MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
		' Drops the cached definition when that definition changes, so the next read re-evaluates.
		If (ReferencePropertyDefinition Is _CashedDistributionBlockJunctionPropertyDefinition) Then _CashedDistributionBlockJunctionPropertyDefinition = Nothing
	End Sub

#Region " EvaluateQuery "
	Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As SkyCadQueryParameters, ByVal QueryResult As SkyCadQueryResult) As SkyCadQueryResult
		Select Case BaseQuery
			' Both spellings are accepted. BaseQuery is compared in upper case.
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
	''' Returns the linked junction itself unless it is both flow-through and a distribution block
	''' junction. In that case the strip's index finder decides.
	''' </summary>
	Public Function GetRepresentedJunction() As SkyCadTerminalJunction
		Dim oJunction As SkyCadTerminalJunction = Nothing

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
	''' Non flow-through symbols show the strip label. Flow-through symbols show the junction index,
	''' falling back to the strip label. Any error gives "".
	''' </summary>
	Private Function GetRepresentedTerminalInfo() As String
		Dim oRepresentedTerminalInfo As String = ""

		Try
			If (RepresentedJunction Is Nothing) OrElse (RepresentedJunction.ParentTerminalStrip Is Nothing) Then Return oRepresentedTerminalInfo
			oRepresentedTerminalInfo = RepresentedJunction.ParentTerminalStrip.DisplayedLabel()

			If FlowThrough = False Then Return oRepresentedTerminalInfo
			Dim oJunction As SkyCadTerminalJunction = GetRepresentedJunction()
			If (oJunction IsNot Nothing) Then Return oJunction.Index()
			If (RepresentedJunction.ParentTerminalStrip IsNot Nothing) Then Return RepresentedJunction.ParentTerminalStrip.DisplayedLabel()
			Return ""

		Catch ex As Exception
			oRepresentedTerminalInfo = ""
		End Try
		Return oRepresentedTerminalInfo
	End Function

	''' <summary>
	''' Looks only at the first connection of each point and skips ports that belong to a terminal
	''' junction. Errors give Nothing.
	''' </summary>
	Public Function GetSingleConnectedElementPort() As SkyCadConnectionPort
		Try
			If FlowThrough = False Then Return Nothing
			For Each oConnectionPoint As SkyCadConnectionPoint In ConnectionPoints.List
				Dim oConnections As SkyCadDictionary = oConnectionPoint.RepresentedConnectionPort.ConnectedThroughConnections()
				If (oConnections.Count > 0) Then
					Dim oConnectionPort As SkyCadConnectionPort = TryCast(oConnections.List(0), SkyCadConnectionPort)
					If (oConnectionPort IsNot Nothing) AndAlso (oConnectionPort.ParentTerminalJunction Is Nothing) Then Return oConnectionPort
				End If
			Next

		Catch ex As Exception
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Any exception returns an empty dictionary, never a partial one.
	''' </summary>
	Public Function GetConnectedElementsThroughSchematics() As SkyCadDictionary
		Dim oConnectedElements As New SkyCadDictionary
		Try
			If FlowThrough = False Then Return oConnectedElements
			For Each oConnectionPoint As SkyCadConnectionPoint In ConnectionPoints.List
				Dim oConnections As SkyCadDictionary = oConnectionPoint.RepresentedConnectionPort.ConnectedThroughConnections()
				For Each oConnectedPort As SkyCadConnectionPort In oConnections.List
					oConnectedElements.Add(oConnectedPort)
				Next
			Next

		Catch ex As Exception
			Return New SkyCadDictionary
		End Try
		Return oConnectedElements
	End Function

	''' <summary>
	''' "Move to position" needs a parent terminal. Renumbering also needs a strip that allows it.
	''' </summary>
	Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As SkyCadMenuAndRibbonTemplate = Nothing) As SkyCadMenuAndRibbonTemplate
		If (UIMenuAndRibbonTemplate Is Nothing) Then UIMenuAndRibbonTemplate = New SkyCadMenuAndRibbonTemplate()

		UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

		If (RepresentedJunction IsNot Nothing) Then
			If (RepresentedJunction.ParentTerminal IsNot Nothing) Then
				Dim oTerminalStripTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
				Dim oGeneralSection As SkyCadRibbonTabSection = oTerminalStripTab.GetOrCreateSection("General")
				oGeneralSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Disallowed, True, "MoveTerminalToPosition", SkyCadRibbonItem.Sizes.Large, "Move to position", RepresentedJunction.ParentTerminal, "MoveToPosition", True)
			End If
		End If

		If (RepresentedJunction IsNot Nothing) AndAlso (RepresentedJunction.ParentTerminal IsNot Nothing) AndAlso (RepresentedJunction.ParentTerminalStrip IsNot Nothing) Then
			If RepresentedJunction.ParentTerminalStrip.CanRenumberTerminals Then
				Dim oTerminalStripTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
				oTerminalStripTab.MaxLargeItemsPerColumn = 1

				Dim oTerminalRenumberingSection As SkyCadRibbonTabSection = oTerminalStripTab.GetOrCreateSection("Terminal renumbering")
				Dim oRenumberButton As SkyCadRibbonItem = oTerminalRenumberingSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Allowed, False, "RenumberTerminals", SkyCadRibbonItem.Sizes.Large, "Renumber terminals.", RepresentedJunction.ParentTerminalStrip, "RenumberTerminals", False)
			End If
		End If


		Return UIMenuAndRibbonTemplate
	End Function

	''' <summary>
	''' Names are compared trimmed and case-insensitively, so " x1 " matches "X1". If no strip
	''' matches, a new strip is created, given that name and frozen. Calling this method can
	''' therefore add a strip. An empty name returns Nothing.
	''' </summary>
	Public Function GetDefaultTerminalStrip() As SkyCadTerminalStrip
		If (RootWorkObject Is Nothing) Then Return Nothing

		Try
			Dim oDefaultTerminalStrip As SkyCadTerminalStrip = Nothing

			Dim oCodeWantedDefaultTerminalStripName As String = DefaultTerminalStripName
			If (DefaultTerminalStripName.Trim = "") Then Return Nothing
			For Each oTerminalStrip As SkyCadTerminalStrip In RootWorkObject.AllTerminalStrips.List
				If (oTerminalStrip.WorkIDProperty IsNot Nothing) AndAlso (oTerminalStrip.WorkIDProperty.GetValue(oTerminalStrip).Trim.ToUpper = oCodeWantedDefaultTerminalStripName.Trim.ToUpper) Then Return oTerminalStrip
			Next

			Dim oLocs As List(Of SkyCadLocation) = GetNextHigherUpLocations()
			Dim oParentLocations As List(Of SkyCadLocation) = GetNextHigherUpLocations()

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
	''' A side label is shown only when every connected element that maps to a side maps to the same
	''' one. Mixed sides give "". Elements with no side (-1) are ignored.
	''' </summary>
	Private Function ShowConnectedSideLabel() As String
		Try
			If Not (DistributionBlockJunction) Then Return ""
			Dim oRepresentedJunction As SkyCadTerminalJunction = GetRepresentedJunction()
			If (oRepresentedJunction Is Nothing) Then Return ""
			Dim oTerminalStrip As SkyCadTerminalStrip = oRepresentedJunction.ParentTerminalStrip
			If (oTerminalStrip Is Nothing) Then Return ""
			Dim oActiveSideIndex As Integer = -1
			For Each oConnectedElement As SkyCadConnectionPort In GetConnectedElementsThroughSchematics.List
				Dim oSideIndex As Integer = oTerminalStrip.DistTerminalIndexFinder.GetConnectedTerminalStripSide(oConnectedElement)
				If (oSideIndex = -1) Then Continue For
				Select Case True
					Case (oActiveSideIndex <> -1) AndAlso (oSideIndex <> oActiveSideIndex)
						Return ""
					Case Else
						oActiveSideIndex = oSideIndex
				End Select
			Next
			Select Case oActiveSideIndex
				' No side found, or an index of 2 or more, shows no label.
				Case -1, 2 To Integer.MaxValue
					' None
					Return ""
				Case SkyCadTerminalStrip.Sides.A
					Return oTerminalStrip.SideALabel
				Case Else
					Return oTerminalStrip.SideBLabel
			End Select

		Catch ex As Exception
			Return ""
		End Try
	End Function

End Class
