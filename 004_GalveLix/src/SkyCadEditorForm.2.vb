Imports ElviNo
Imports ElviNo.SkyCadInterfaces
Imports ElviNo.SkyCadCollections
Imports GalveLix.SkyCadExplorerControls

Partial Public Class SkyCadEditorForm
	Inherits SkyCadForm
	Implements ISkyCadMainEditor

#Region "Ribbon implementation"

	''' <summary>
	''' Gets the form's ribbon template.
	''' </summary>
	''' <param name="UIMenuAndRibbonTemplate">The template from where to generate a new one including this one, must be Nothing to generate a new one.</param>
	''' <returns>The final template.</returns>
	Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As ElviNo.SkyCadMenuAndRibbonTemplate = Nothing) As ElviNo.SkyCadMenuAndRibbonTemplate
		' Builds the whole context ribbon in one pass. The Home, Drawing, schematic, layout,
		' terminal strip, I/O, catalogue, import and tutorial content is added according to
		' the selection and the active view, and the same template is returned. A template is
		' only created and attached to FormRibbon when the caller passes none; a template
		' passed in by a caller is extended but never attached here.
		If UIMenuAndRibbonTemplate Is Nothing Then
			UIMenuAndRibbonTemplate = New SkyCadMenuAndRibbonTemplate
			FormRibbon.RibbonTemplate = UIMenuAndRibbonTemplate
		End If


		' Everything below reads MainEditorContainer.ViewTray, so without a container the
		' template is returned with no items added by this form.
		If MainEditorContainer Is Nothing Then
			Return UIMenuAndRibbonTemplate
		End If


		Dim HomeSection As SkyCadRibbonTabSection
		Dim HomeTab As SkyCadRibbonTab
		HomeTab = UIMenuAndRibbonTemplate.GetOrCreateTab(TabHome)
		' The Home tab is requested before MyBase.GetRibbonTemplate fills the template. All
		' later Home sections are added through this HomeTab reference.
		UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)


		Dim ConfigurationManagementTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Configuration Management")
		Dim ConfigurationManagementQueriesSection = ConfigurationManagementTab.GetOrCreateSection("Queries")

		Dim QueryOptionTreeRibbonItem = ConfigurationManagementQueriesSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "OptionTree", SkyCadRibbonItem.Sizes.Large, "Show or hide Option view", Me, cstShowOrHideOptionView)
		' The option view item's status is synchronised with the current option view state on
		' each build.
		SetOptionViewStatus(QueryOptionTreeRibbonItem)

		HomeSection = HomeTab.GetOrCreateSection(SectionOpenView)


		' Opening in a new tab needs exactly one selected item that is not a library. And
		' evaluates both operands.
		If Not IsSelectedObjectLibrary() And SelectedSkyCadUIItems.Count = 1 Then
			Dim ViewOpenerRibbonItem = HomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "AddViewTabLarge", SkyCadRibbonItem.Sizes.Normal, "Open in new tab", Me, cstOpenView)
			' "Send to Explorer" targets the active tab's view, not this form, so it exists
			' only while a view tab is active.
			If MainEditorContainer.ViewTray.ViewTabTray.ActiveTab IsNot Nothing Then
				'Add reopen view on explorer
				Dim SendToExplorerRibbonItem = HomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "NewExplorerView", SkyCadRibbonItem.Sizes.Normal, "Send to Explorer view", MainEditorContainer.ViewTray.ViewTabTray.ActiveTab.View, cstSendToExplorer)
			End If


			If (MainEditorContainer IsNot Nothing AndAlso MainEditorContainer.ViewTray IsNot Nothing AndAlso MainEditorContainer.ViewTray.ViewTabTray IsNot Nothing) Then
				Dim PreviousTabRibbonItem = HomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "PreviousTab", SkyCadRibbonItem.Sizes.Large, "Reach previously viewed tab", Me, cstDisplayPreviousTab, , , , , "Previous tab")
				Dim NextTabRibbonItem = HomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "NextTab", SkyCadRibbonItem.Sizes.Large, "Reach next viewed tab", Me, cstDisplayNextTab, , , , , "Next tab")

				SetNextAndPreviousTabRibbonItemStatues(PreviousTabRibbonItem, NextTabRibbonItem)
			End If
		End If

		Dim SelectionSection = HomeTab.GetOrCreateSection(SectionSelectMode)
		Dim MouseCursorRibbonItem = SelectionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "MouseCursor", SkyCadRibbonItem.Sizes.Large, "Selection mode", Me, cstSelectionMode)

		'If there are no SkyCad Graphical Objects, turn off drawing tab
		For Each SelectedUiItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
			Dim SelectedGraphicalObject As SkyCadGraphicalObject = TryCast(SelectedUiItem.SourceSkyCadObject, SkyCadGraphicalObject)
			If SelectedGraphicalObject Is Nothing Then
				' The Drawing tab is removed as soon as one selected item is not a graphical
				' object, and the loop stops after the first removal. When the active tab
				' shows a graphical element, GetOrCreateTab(TabDrawing) further down adds a
				' Drawing tab to the template again, so this removal must stay before that
				' block.
				Dim DrawingTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetRibbonTabByName(TabDrawing)
				If DrawingTab.Name = TabDrawing Then
					UIMenuAndRibbonTemplate.Tabs.Remove(DrawingTab)
					Exit For
				End If
			End If
		Next

		RemovePasteIfNeeded(UIMenuAndRibbonTemplate)

		ReplaceDeleteForRootObjectIfNeeded(UIMenuAndRibbonTemplate)

		If IsActiveTabGraphicalElement() Then
			Dim SkyCadElementDrawingTab = UIMenuAndRibbonTemplate.GetOrCreateTab(TabDrawing)
			Dim SkyCadElementDrawingSnapSection = SkyCadElementDrawingTab.GetOrCreateSection(SectionSnap)
			' Allows up to three large items per column in the Snap section.
			SkyCadElementDrawingSnapSection.MaxLargeItemsPerColumn = 3

			Dim GridItemCreated As Boolean = False
			' The snap and display items live on the form or the session and are kept between
			' rebuilds. They are created only on the first build and re-added to each fresh
			' section afterwards, so their toggled and enabled state carries over.
			' GridItemCreated becomes True if either the grid or the sub-grid item is new on
			' this call, which tells SetShowGridRibbonItemStatus that it is initialising
			' rather than refreshing.
			If GraphicalDisplayShowOrHideGridRibbonItem Is Nothing Then
				GridItemCreated = True
				GraphicalDisplayShowOrHideGridRibbonItem = SkyCadElementDrawingSnapSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "ShowGrid", SkyCadRibbonItem.Sizes.Normal, "Show Grid", Me, cstShowOrHideGrid, False, True)
			Else
				SkyCadElementDrawingSnapSection.AddToRibbonItems(GraphicalDisplayShowOrHideGridRibbonItem)
			End If

			' The show-grid item is re-enabled on every rebuild, whether it was just created
			' or reused.
			GraphicalDisplayShowOrHideGridRibbonItem.Enabled = True

			If GraphicalDisplaySnapOrUnsnapToGridRibbonItem Is Nothing Then
				GraphicalDisplaySnapOrUnsnapToGridRibbonItem = SkyCadElementDrawingSnapSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "SnapToGrid", SkyCadRibbonItem.Sizes.Normal, "Snap to grid", Me, cstSnapOrUnsnapToGrid, , True)
			Else
				SkyCadElementDrawingSnapSection.AddToRibbonItems(GraphicalDisplaySnapOrUnsnapToGridRibbonItem)
			End If

			If GraphicalDisplayShowOrHideSubGridRibbonItem Is Nothing Then
				GridItemCreated = True
				GraphicalDisplayShowOrHideSubGridRibbonItem = SkyCadElementDrawingSnapSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "ShowSubGrid", SkyCadRibbonItem.Sizes.Normal, "Show Sub-Grid", Me, cstShowOrHideSubGrid, , True)
			Else
				SkyCadElementDrawingSnapSection.AddToRibbonItems(GraphicalDisplayShowOrHideSubGridRibbonItem)
			End If

			SetShowGridRibbonItemStatus(GridItemCreated)

			If GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem Is Nothing Then
				GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem = SkyCadElementDrawingSnapSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "SnapToSubGrid", SkyCadRibbonItem.Sizes.Normal, "Snap to sub-grid", Me, cstSnapOrUnsnapToSubGrid, , True)
			Else
				SkyCadElementDrawingSnapSection.AddToRibbonItems(GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem)
			End If

			SetGridSnapRibbonItemStatus()

			' This item is stored on the session rather than on the form, so every editor
			' sharing SkyCadGlobalStuff.Session reuses one item and one toggle state. Its
			' function target is the session, not Me.
			If SkyCadGlobalStuff.Session.EnableExtensionAxisSnapItem Is Nothing Then
				SkyCadGlobalStuff.Session.EnableExtensionAxisSnapItem = SkyCadElementDrawingSnapSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "ExtensionAxisSnap", SkyCadRibbonItem.Sizes.Normal, "Extension axis snap", SkyCadGlobalStuff.Session, cstEnableExtensionAxisSnap, True, , , , "Axis snap")
			Else
				SkyCadElementDrawingSnapSection.AddToRibbonItems(SkyCadGlobalStuff.Session.EnableExtensionAxisSnapItem)
			End If

			SetExtensionAxisSnapItemStatus(SkyCadGlobalStuff.Session.EnableExtensionAxisSnapItem)

			Dim DisplaySettingsSection = SkyCadElementDrawingTab.GetOrCreateSection(SectionDisplaySettings)

			If SkyCadGlobalStuff.Session.ShowOrHideConnectionPointsItem Is Nothing Then
				Dim DisplayConnectionPointsSetting As SkyCadSetting = SkyCadGlobalStuff.Session.GetSettingByName("Display connection points")
				' The item is bound to the session setting "Display connection points". When
				' the returned item is not a SkyCadValueHolderRibbonItem, TryCast stores
				' Nothing and the next rebuild creates the item again.
				SkyCadGlobalStuff.Session.ShowOrHideConnectionPointsItem = TryCast(DisplaySettingsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "DisplayConnectionPoints", SkyCadRibbonItem.Sizes.Normal, "Show/Hide connection points", SkyCadGlobalStuff.Session, cstShowOrHideConnectionPoints, , DisplayConnectionPointsSetting, SkyCadGlobalStuff.Session, True, , , "Show connection points"), SkyCadValueHolderRibbonItem)
			Else
				DisplaySettingsSection.AddToRibbonItems(SkyCadGlobalStuff.Session.ShowOrHideConnectionPointsItem)
			End If

			' The show-attribute-names item belongs to the active view. The view creates it
			' the first time and it is reused afterwards.
			If MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then
				If MainEditorContainer.ViewTray.ActiveView.ShowEmptyTextNamesRibbonItem Is Nothing Then
					MainEditorContainer.ViewTray.ActiveView.InitialiseShowAttributeNamesItem(DisplaySettingsSection)
				Else
					DisplaySettingsSection.AddToRibbonItems(MainEditorContainer.ViewTray.ActiveView.ShowEmptyTextNamesRibbonItem)
				End If
			End If

			If DisplayLargeCursorCrossItem Is Nothing Then
				DisplayLargeCursorCrossItem = DisplaySettingsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "LargeCursorCross", SkyCadRibbonItem.Sizes.Normal, "Display large cursor cross", Me, cstDisplayLargeCursorCross, , True, , , "large cursor cross")
			Else
				DisplaySettingsSection.AddToRibbonItems(DisplayLargeCursorCrossItem)
			End If
			' The drawing object tools are withheld when the selection is thumbnails.
			If Not AreSelectedObjectsThumbnails() Then
				Dim DrawingObjectsSection = SkyCadElementDrawingTab.GetOrCreateSection(SectionDrawingObjects)

				Dim SegmentRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "Segment", SkyCadRibbonItem.Sizes.Normal, "Add line segment", Me, cstCreateLineSegment, True, True, , True, "Line segment")
				Dim RectangleRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "Rectangle", SkyCadRibbonItem.Sizes.Normal, "Add rectangle", Me, cstCreateRectangle, True, True, , True, "Rectangle")
				Dim EllipseFromDiameterRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "CircleDiameter", SkyCadRibbonItem.Sizes.Normal, "Add circle (diameter)", Me, cstCreateCircleDiameter, True, True, , True, "Circle (diameter)")
				Dim CircleFromRadiusRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "CircleRadius", SkyCadRibbonItem.Sizes.Normal, "Add circle (radius)", Me, cstCreateCircleRadius, True, True, , True, "Circle (radius)")
				Dim PolylineRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "Polyline", SkyCadRibbonItem.Sizes.Normal, "Add polyline", Me, cstCreatePolyline, True, True, , True, "Polyline")
				Dim SplineRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "Spline", SkyCadRibbonItem.Sizes.Normal, "Add spline", Me, cstCreateSpline, True, True, , True, "Spline")
				Dim ArcRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "ArcWithThreePoints", SkyCadRibbonItem.Sizes.Normal, "Add Arc", Me, cstCreateArc, True, True, , True, "Arc")
				Dim EllipseRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "Ellipse", SkyCadRibbonItem.Sizes.Normal, "Add ellipse", Me, cstCreateEllipse, True, True, , True, "Ellipse")
				Dim TextRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "Text", SkyCadRibbonItem.Sizes.Normal, "Add text", Me, cstCreateText, True, True, , True, "Text")
				' This item has no image or text and is hidden. It exists in the section with
				' cstCreateLayoutRepresentation as its function, but it is not displayed.
				Dim LayoutRepresentationRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, , SkyCadRibbonItem.Sizes.Normal, "", Me, cstCreateLayoutRepresentation, True, True, , True, "")
				LayoutRepresentationRibbonItem.Displayed = False
				' "Component property" requires text templates on the selection and is
				' withheld for connections.
				If HasSelectedObjectTextTemplates Then
					If Not IsSelectedObjectConnection() Then
						Dim SpecialTextRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "TextTemplateSmall", SkyCadRibbonItem.Sizes.Normal, "Show component property", Me, cstShowSpecificProperty, True, False, , , "Component property")
					End If
				End If
				Dim ImageRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "Image", SkyCadRibbonItem.Sizes.Normal, "Add image", Me, cstCreateImage, True, True, , True, "Image")
				Dim DimensionRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "DimensionSmall", SkyCadRibbonItem.Sizes.Normal, "Add dimension", Me, cstCreateDimension, True, True, , True, "Dimension")

				Dim RevisionCloudRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "RevisionCloud", SkyCadRibbonItem.Sizes.Normal, "Add revision cloud", Me, cstCreateRevisionCloud, True, True, , True, "Revision cloud")

				Dim ActualView As SkyCadView = TryCast(ActiveView, SkyCadView)

				If ActualView IsNot Nothing Then
					' Edition tools are built only while no object is being drawn in the
					' active view.
					If ActualView.GraphicalDisplay.ObjectInCreation Is Nothing Then
						Dim EditionSection = SkyCadElementDrawingTab.GetOrCreateSection(SectionEditions)
						If CheckForRotateEnable() Then
							Dim Rotate90LeftRibbonItem = EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "Flip90Left", SkyCadRibbonItem.Sizes.Normal, "Rotate 90 left", Me, cstRotate90Left, True, )
							Dim Rotate90RightRibbonItem = EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "Flip90Right", SkyCadRibbonItem.Sizes.Normal, "Rotate 90 right", Me, cstRotate90Right, True, )
							EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "Rotate", SkyCadRibbonItem.Sizes.Normal, "Rotate object", Me, cstRotateObject, True, True, , True)
						End If
						If Not IsSelectedObjectTextObject() AndAlso CheckForFlipEnable() Then
							Dim FlipHorizontallyRibbonItem = EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "FlipHorizontally", SkyCadRibbonItem.Sizes.Normal, "Flip Horizontally", Me, cstFlipHorizontally, True, )
							Dim FlipVerticallyRibbonItem = EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, cstFlipVertically, SkyCadRibbonItem.Sizes.Normal, "Flip Vertically", Me, cstFlipVertically, True, )
						End If
						' The grouping item is cached on the form and its Enabled state is
						' recomputed each time it is placed.
						If CheckForCreateGroupingEnable() Then
							If GraphicalDisplayCreateGroupingItem IsNot Nothing Then
								EditionSection.AddToRibbonItems(GraphicalDisplayCreateGroupingItem)
							Else
								GraphicalDisplayCreateGroupingItem = EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, cstCreateGraphicalGrouping, SkyCadRibbonItem.Sizes.Normal, "Create graphical grouping", Me, cstCreateGraphicalGrouping, True, , , True)
							End If
							GraphicalDisplayCreateGroupingItem.Enabled = CheckForCreateGroupingEnable()
						End If
						If CheckForCreateGraphicalBlock() Then
							EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, cstCreateGraphicalBlock, SkyCadRibbonItem.Sizes.Normal, "Create graphical block", Me, cstCreateGraphicalBlock, True, True, , True)
							EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, cstCreateTitleBlock, SkyCadRibbonItem.Sizes.Normal, "Create Title block", Me, cstCreateTitleBlock, True, True, , True)

						End If
						If CanAddConnectionPointsOnSelectedGraphicalObject() Then
							ActualView.GraphicalDisplay.AddConnectionPointItem = EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "ConnectionPoint", SkyCadRibbonItem.Sizes.Normal, "Add connection point", Me, "AddConnectionPoint", True, True, , True)
							Dim AddCrossRefRibbonItem = EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "AddCrossRef", SkyCadRibbonItem.Sizes.Normal, "Add cross-reference text", Me, "AddCrossRef", True, False)
						End If
						If IsSelectedObjectGraphicalBloc() AndAlso IsSelectedGraphicalBlockTopMostGraphicalObject() Then
							EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "DefineInsertionPointLarge", SkyCadRibbonItem.Sizes.Normal, "Reset insertion point", Me, cstSetBlockInsertionPoint, True, True, , True)
						End If
						If IsSelectedObjectRectangleObject() Then
							' The chamfer item is cached on the graphical display and reused
							' while a rectangle stays selected.
							If ActualView.GraphicalDisplay.ChamferCornersItem IsNot Nothing Then
								EditionSection.AddToRibbonItems(ActualView.GraphicalDisplay.ChamferCornersItem)
							Else
								ActualView.GraphicalDisplay.ChamferCornersItem = EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "ChamferedCorners", SkyCadRibbonItem.Sizes.Normal, "Chamfer rectangle corners", Me, cstChamferCorners, True, True, , True)
							End If
						Else
							' Clearing the cached item whenever the selection is not a
							' rectangle means the next rectangle selection gets a newly
							' created chamfer item.
							ActualView.GraphicalDisplay.ChamferCornersItem = Nothing
						End If
						If SelectedObjectsCanScale() Then
							Dim ScaleFactorSection = SkyCadElementDrawingTab.GetOrCreateSection("Scalefactor")
							' ScalingItem and ScalingFactorItem are cached as a pair on the
							' graphical display. Only ScalingItem is tested, so both must
							' always be assigned together.
							If ActualView.GraphicalDisplay.ScalingItem IsNot Nothing Then
								ScaleFactorSection.AddToRibbonItems(ActualView.GraphicalDisplay.ScalingItem)
								ScaleFactorSection.AddToRibbonItems(ActualView.GraphicalDisplay.ScalingFactorItem)
							Else
								Dim ScalingRibbonItem = ScaleFactorSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "Scaling", SkyCadRibbonItem.Sizes.Large, "Scale with mouse scroll", Me, cstScale, True, True, , True)
								ActualView.GraphicalDisplay.ScalingItem = ScalingRibbonItem
								Dim ScalingFactorRibbonItem = ScaleFactorSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, cstScaleFactor, SkyCadRibbonItem.Sizes.Large, "Specify scale factor", Me, cstScaleFactor, True, , , True)
								ActualView.GraphicalDisplay.ScalingFactorItem = ScalingFactorRibbonItem
							End If
						End If
						'Ajouter format painter si selection d'objets dessinés
						If IsSelectedObjectGraphicalObject() AndAlso Not IsSelectedElementLayoutInstance() AndAlso Not IsSelectedGraphicalItemLayoutBlock() Then
							' The format painter item is cached on the graphical display. It
							' is offered for drawn objects other than layout instances and
							' layout blocks.
							If ActualView.GraphicalDisplay.FormatPainterItem IsNot Nothing Then
								EditionSection.AddToRibbonItems(ActualView.GraphicalDisplay.FormatPainterItem)
							Else
								ActualView.GraphicalDisplay.FormatPainterItem = EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "FormatPainterSmall", SkyCadRibbonItem.Sizes.Normal, "Format painter", Me, cstFormatPainter, True, True, , True)
							End If
						End If
						If Not AreSelectedObjectsThumbnails() AndAlso SelectedSkyCadUIItems.Count > 0 Then
							Dim SelectedGraphicalBlock As SkyCadGraphicalBlock = TryCast(SelectedSkyCadUIItems(0).SourceSkyCadObject, SkyCadGraphicalBlock)
							Dim SelectedConnection As SkyCadConnection = TryCast(SelectedSkyCadUIItems(0).SourceSkyCadObject, SkyCadConnection)
							Dim SelectedText As SkyCadTextObject = TryCast(SelectedSkyCadUIItems(0).SourceSkyCadObject, SkyCadTextObject)
							' Only the first selected item is tested. "Link with" is offered
							' for three cases: a non-connection graphical block nested inside
							' another element, meaning it is not its own top-level parent; a
							' text object; or a cable connection. Terminal junctions are
							' excluded by the check below.
							If (SelectedConnection Is Nothing AndAlso SelectedGraphicalBlock IsNot Nothing AndAlso Not SelectedGraphicalBlock.TopLevelParentGraphicalElement Is SelectedGraphicalBlock) Or SelectedText IsNot Nothing Or (Not SelectedConnection Is Nothing AndAlso SelectedConnection.IsCableConnection) Then
								If TryCast(SelectedGraphicalBlock, SkyCadGraphicalTerminalJunction) Is Nothing Then
									Dim GraphicalBlockFunctionsSection = HomeTab.GetOrCreateSection("Graphical block functions")
									Dim LinkGraphicalBlockToWorkBlockRibbonItem = GraphicalBlockFunctionsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, cstLink, SkyCadRibbonItem.Sizes.Large, "Link with", Me, cstLinkWith, True, True, , True)
								End If
							End If
							Dim WorkBlock As SkyCadWorkBlock = TryCast(SelectedSkyCadUIItems(0).SourceSkyCadObject, SkyCadWorkBlock)
							' "Reset link" needs a work block placed on a sheet whose
							' represented work object is linked to more than one work block.
							' For example, two blocks representing the same object give a
							' count of 2 and show the item.
							If WorkBlock IsNot Nothing AndAlso TryCast(WorkBlock.Parent(), SkyCadSheet) IsNot Nothing AndAlso WorkBlock.RepresentedWorkObject IsNot Nothing AndAlso WorkBlock.RepresentedWorkObject.LinkedWorkBlocks.Count > 1 Then
								Dim GraphicalBlockFunctionsSection = HomeTab.GetOrCreateSection("Graphical block functions")
								Dim LinkGraphicalBlockToWorkBlockRibbonItem = GraphicalBlockFunctionsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "UnLink", SkyCadRibbonItem.Sizes.Large, "Reset link", Me, cstResetLink, True)
							End If
							' WorkBlock is reassigned from GetSelectedWorkBlock, so the layout
							' check below can match a work block that the direct cast of the
							' first item did not.
							WorkBlock = GetSelectedWorkBlock()
							'WorkBlock with Layout can be laid out on a given sheet
							If WorkBlock IsNot Nothing AndAlso TryCast(WorkBlock.Parent(), SkyCadSheet) IsNot Nothing AndAlso WorkBlock.RepresentedWorkObject IsNot Nothing AndAlso WorkBlock.RepresentedWorkObject.ChildrenLayouts.Count > 0 Then
								Dim GraphicalBlockFunctionsSection = HomeTab.GetOrCreateSection("Graphical block functions")
								Dim LinkGraphicalBlockToWorkBlockRibbonItem = GraphicalBlockFunctionsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "LayoutReference", SkyCadRibbonItem.Sizes.Large, "Insert layout on current sheet", Me, cstInsertLayoutRepresentationOnCurrentSheet, True, , , , "Insert layout")
							End If

						End If
						If SelectedOPRs.Count > 0 Then
							Dim GraphicalBlockFunctionsSection = HomeTab.GetOrCreateSection("Graphical block functions")
							Dim UnLinkOPRsRibbonItem = GraphicalBlockFunctionsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "UnLink", SkyCadRibbonItem.Sizes.Large, "Unlink OPR(s)", Me, cstUnlinkOPRs)
						End If
						' Aligning objects needs at least two selected graphical elements.
						If AreSelectedObjectsGraphicalElements() And SelectedSkyCadUIItems.Count > 1 Then
							EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "AlignObjectsSmall", SkyCadRibbonItem.Sizes.Normal, "Align objects", Me, cstAlignObjects, True, True, , True)
						End If

						' Schematic tools appear only when the root element shown in the
						' active view has a top-level parent with at least one connection.
						If MainEditorContainer.ViewTray.ActiveView IsNot Nothing AndAlso MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem IsNot Nothing AndAlso MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.SourceSkyCadGraphicalElement IsNot Nothing Then
							If MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.SourceSkyCadGraphicalElement.TopLevelParentGraphicalObject.ConnectionList.Count > 0 Then
								Dim SchematicToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Schematic tools")
								' One large item per column in the Schematic tools tab.
								SchematicToolsTab.MaxLargeItemsPerColumn = 1

								Dim SchematicToolsSection = SchematicToolsTab.GetOrCreateSection("Schematic tools")
								Dim StretchConnectionsRibbonItem = SchematicToolsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "StretchConnections", SkyCadRibbonItem.Sizes.Large, "Stretch connections", SkyCadGlobalStuff.Session, cstStretchConnections, , True)
								SetStretchConnectionStatus(StretchConnectionsRibbonItem)
								If MoveConnectionNumberOnAxisShouldShow() Then
									Dim InsertSymbolsOnAxisRibbonItem = SchematicToolsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "NumbersOnAxis", SkyCadRibbonItem.Sizes.Large, "Move connection text on axis", Me, cstMoveConnectionTextOnAxis, True, True)
								End If

								' The OPR insertion item is cached on the form and placed in
								' the Home tab's "Graphical block functions" section, even
								' though it is only offered when schematic tools are shown.
								If OPRInsertionProcessItem IsNot Nothing Then
									Dim GraphicalBlockFunctionsSection = HomeTab.GetOrCreateSection("Graphical block functions")
									GraphicalBlockFunctionsSection.AddToRibbonItems(OPRInsertionProcessItem)
								Else
									Dim GraphicalBlockFunctionsSection = HomeTab.GetOrCreateSection("Graphical block functions")
									OPRInsertionProcessItem = GraphicalBlockFunctionsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "LinkOPRs", SkyCadRibbonItem.Sizes.Large, "Insert and link OPRs", Me, cstLinkOPRs, , True)
								End If

								If OrientedConnectionsProcessItem IsNot Nothing Then
									SchematicToolsSection.AddToRibbonItems(OrientedConnectionsProcessItem)
								Else
									OrientedConnectionsProcessItem = SchematicToolsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "OrientedConnections", SkyCadRibbonItem.Sizes.Large, "Orient connections", Me, cstOrientConnections, , True)
								End If
								If SkyCadGlobalStuff.Session.ShowExternalWiresRibbonItem IsNot Nothing Then
									SchematicToolsSection.AddToRibbonItems(SkyCadGlobalStuff.Session.ShowExternalWiresRibbonItem)
								Else
									SkyCadGlobalStuff.Session.ShowExternalWiresRibbonItem = SchematicToolsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "ShowExternalWires", SkyCadRibbonItem.Sizes.Large, "Show external wires in dotted line", SkyCadGlobalStuff.Session, cstShowOrHideExternalConnection)
								End If
								' The external-wires status is refreshed on every build,
								' because the item is shared through the session.
								SkyCadGlobalStuff.Session.SetShowExternalWiresRibbonItemStatus()
							End If
						End If

						If IsShownElementLayoutBlock() Then
							Dim ActualLayoutBlock As SkyCadLayoutBlock = MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.SourceLayoutBlock
							Dim LayoutToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Layout tools")

							Dim EditLayoutSection = LayoutToolsTab.GetOrCreateSection("Layout block functions")
							EditLayoutSection.MaxLargeItemsPerColumn = 3
							EditLayoutSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "LayoutElement", SkyCadRibbonItem.Sizes.Large, "Layout element", Me, cstLayoutElement, True)
							If IsSelectedElementLayoutInstance() Then
								EditLayoutSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "LayoutAccessory", SkyCadRibbonItem.Sizes.Large, "Layout sub-parts", Me, cstLayoutSubPart, True)
							End If
							EditLayoutSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "AddRail", SkyCadRibbonItem.Sizes.Large, "Add rail", Me, cstAddRail, True, True, , True)
							EditLayoutSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "AddWireDuct", SkyCadRibbonItem.Sizes.Large, "Add wire duct", Me, cstAddWireDuct, True, True, , True)
							EditLayoutSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "ElementsWithNoLayout", SkyCadRibbonItem.Sizes.Large, "Show elements that can't be laid out.", Me, cstShowElementsWithNoLayout, True, , , , "Parts with no layout")
							EditLayoutSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "TransferOnOtherLayout", SkyCadRibbonItem.Sizes.Large, "Transfer to other layout", Me, cstTransferOnOtherLayout)
							EditLayoutSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "LayoutFromCatalogue", SkyCadRibbonItem.Sizes.Large, "Add part from catalogue", Me, cstAddPartFromCatalogue, True, , , , )

							Dim LayoutToolsBlockSection = LayoutToolsTab.GetOrCreateSection("Layout block views")
							Dim ClearanceSection = LayoutToolsTab.GetOrCreateSection("Layout clearance")

							' DirectCast assumes the displayed graphical object is a
							' SkyCadLayoutBlock and throws otherwise.
							' IsShownElementLayoutBlock above is the guard this relies on.
							Dim ActualLayoutBlockObject As SkyCadLayoutBlock = DirectCast(MainEditorContainer.ViewTray.GetDisplayedGraphicalObject(), SkyCadLayoutBlock)
							' The three layer view items are created together and stored on
							' the layout block, so each layout block keeps its own
							' active-layer state. Only MainViewRibbonItem is tested, so all
							' three must always be assigned as a set.
							If ActualLayoutBlockObject.MainViewRibbonItem Is Nothing Then
								ActualLayoutBlockObject.MainViewRibbonItem = LayoutToolsBlockSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "LayoutMainView", SkyCadRibbonItem.Sizes.Large, "Activate main view", ActualLayoutBlockObject, cstMainviewLayerFromRibbonItem, , True, , , "Main view")
								ActualLayoutBlockObject.BackgroundViewRibbonItem = LayoutToolsBlockSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "LayoutBackgroundView", SkyCadRibbonItem.Sizes.Large, "Activate background view", ActualLayoutBlockObject, cstBackgroundLayerFromRibbonItem, , True, , , "Background view")
								ActualLayoutBlockObject.DrillHolePatternViewRibbonItem = LayoutToolsBlockSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "DrillHolePattern", SkyCadRibbonItem.Sizes.Large, "Activate drill hole pattern view", ActualLayoutBlockObject, cstDrillHolePatternLayerFromRibbonItem, , True, , , "Cutout view")
								ActualLayoutBlockObject.SetLayoutViewItemsStatus()
							Else
								LayoutToolsBlockSection.AddToRibbonItems(ActualLayoutBlockObject.MainViewRibbonItem)
								LayoutToolsBlockSection.AddToRibbonItems(ActualLayoutBlockObject.BackgroundViewRibbonItem)
								LayoutToolsBlockSection.AddToRibbonItems(ActualLayoutBlockObject.DrillHolePatternViewRibbonItem)
							End If
							If SkyCadGlobalStuff.Session.DisplayLayoutBlockClearanceRibbonItem Is Nothing Then
								SkyCadGlobalStuff.Session.DisplayLayoutBlockClearanceRibbonItem = ClearanceSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "Clearance", SkyCadRibbonItem.Sizes.Large, "Display parts clearance", Me, cstDisplayOrHideClearance, , True, , , "Parts clearance")
							Else
								ClearanceSection.AddToRibbonItems(SkyCadGlobalStuff.Session.DisplayLayoutBlockClearanceRibbonItem)
							End If
							' The clearance item is hidden only for a layout block that has no
							' child layout instances. It is shown in every other case,
							' including when ActualLayoutBlock is Nothing.
							If ActualLayoutBlock IsNot Nothing AndAlso ActualLayoutBlock.ChildrenLayoutInstances.Count = 0 Then
								SkyCadGlobalStuff.Session.DisplayLayoutBlockClearanceRibbonItem.Displayed = False
							Else
								SkyCadGlobalStuff.Session.DisplayLayoutBlockClearanceRibbonItem.Displayed = True
							End If


							If IsSelectedRowLayoutInstance() Then
								Dim PositioningLayoutInstanceSection = LayoutToolsTab.GetOrCreateSection("Positioning")
								PositioningLayoutInstanceSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "SpecifyPosition", SkyCadRibbonItem.Sizes.Large, "Specify position", Me, cstSpecifyPosition, True)
							End If

							Dim SelectedLayoutInstance As SkyCadLayoutInstance = TryCast(SelectedSkyCadUIItems(0).SourceSkyCadObject, SkyCadLayoutInstance)
							If SelectedLayoutInstance IsNot Nothing Then
								Dim LayoutLinkSection = LayoutToolsTab.GetOrCreateSection("Link with")
								Dim LinkLayoutInstanceRibbonItem = LayoutLinkSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, cstLink, SkyCadRibbonItem.Sizes.Large, "Link with", Me, cstLinkWith, True, True, , True)

								' Rotation items are added here for a selected layout instance
								' whether or not CheckForRotateEnable allowed them above.
								EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "Flip90Left", SkyCadRibbonItem.Sizes.Normal, "Rotate 90 left", Me, cstRotate90Left, True, )
								EditionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "Flip90Right", SkyCadRibbonItem.Sizes.Normal, "Rotate 90 right", Me, cstRotate90Right, True, )
							End If

							If AreSelectedElementsLinkedLayoutInstances() Then
								Dim LayoutLinkSection = LayoutToolsTab.GetOrCreateSection("Link with")
								Dim UnLinkLayoutInstanceRibbonItem = LayoutLinkSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, cstLink, SkyCadRibbonItem.Sizes.Large, "Unlink", Me, cstUnlinkLayoutInstances, True, True, , True)
							End If

							Dim LayoutDimensionSection = LayoutToolsTab.GetOrCreateSection("Set dimension")
							Dim LayoutDrawContourRibbonItem = LayoutDimensionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "DrawContour", SkyCadRibbonItem.Sizes.Large, "Show layout contour line.", ActualLayoutBlock, cstDrawContour, True)
							' The contour item shows as toggled while the layout block draws
							' its contour.
							If ActualLayoutBlock.DrawContour Then LayoutDrawContourRibbonItem.Status = SkyCadRibbonItem.Statuses.Toggled

							Dim LayoutDimensionRibbonItem = LayoutDimensionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "ShowDimensions", SkyCadRibbonItem.Sizes.Large, "Show dimensions", ActualLayoutBlock, cstShowDimensions, True, True)
							ActualLayoutBlock.SetShowDimensionItemStatus(LayoutDimensionRibbonItem)


							If ActualLayoutBlock.ParentLocation IsNot Nothing Then
								' "Set layout dimension based on content" is offered only when
								' the top-most parent location has a blank file path.
								If ActualLayoutBlock.ParentLocation.TopMostLocation.FilePath.Trim = "" Then
									Dim LayoutContentDimensionRibbonItem = LayoutDimensionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "SetLayoutDimension", SkyCadRibbonItem.Sizes.Large, "Set layout dimension based on content.", Me, cstSetLayoutDimension, True)
								End If
							End If
							' Spacing needs at least two selected graphical objects.
							If SelectedGraphicaObjects.Count > 1 Then
								Dim SpacingObjectsSection = LayoutToolsTab.GetOrCreateSection("Spacing")
								SpacingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "SpaceHorizontally", SkyCadRibbonItem.Sizes.Large, "Space selected elements horizontally.", Me, cstSpaceHorzontally, True)
								SpacingObjectsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "SpaceVertically", SkyCadRibbonItem.Sizes.Large, "Space selected elements vertically.", Me, cstSpaceVertically, True)
							End If
							Dim LayoutRepresentationSection = LayoutToolsTab.GetOrCreateSection("Layout representation")
							LayoutRepresentationSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstLayoutReference, SkyCadRibbonItem.Sizes.Large, "Insert layout on sheet", Me, cstInsertLayoutRepresentation, True, , , , "Insert layout")

							Dim PinOutAttributesSection = LayoutToolsTab.GetOrCreateSection("Pin-out attributes")
							PinOutAttributesSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "AddPinOutAttribute", SkyCadRibbonItem.Sizes.Large, "Add pin-out attribute", Me, cstAddPinOutAttribute, True)

							Dim PinOutTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Pin-out info")
							Dim PinOutInfoAttributesSection = PinOutTab.GetOrCreateSection("Pin-out attributes")
							PinOutInfoAttributesSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "AddPinOutAttribute", SkyCadRibbonItem.Sizes.Large, "Add pin-out attribute", Me, cstAddPinOutAttributeFromPinOutInfoTab, True)

						End If

						If AreSelectedObjectGraphicalConnectorPins() Then
							Dim OpenTableViewRibbonItem = HomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "ConnectorPinTable", SkyCadRibbonItem.Sizes.Large, "Open connector table view", Me, cstOpenConnectorTableView, , , , , "Connector table")
						End If
						If IsSelectedObjectConnector() Then
							Dim OpenTableViewRibbonItem = HomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "ConnectorPinTable", SkyCadRibbonItem.Sizes.Large, "Open connector table view", Me, cstOpenConnectorTableView, , , , , "Connector table")
						End If


						If AreSelectedObjectGraphicalTerminalJunctions() Then
							Dim OpenTableViewRibbonItem2 = HomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "ViewTerminalStrip", SkyCadRibbonItem.Sizes.Large, "Open terminal strip view", Me, cstOpenTerminalStripView)
						End If
						If AreSelectedObjectGraphicalTerminalJunctions() Then
							Dim OpenTableViewRibbonItem2 = HomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "ViewTerminalStrip", SkyCadRibbonItem.Sizes.Large, "Open terminal strip view", Me, cstOpenTerminalStripView)
							UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick = OpenTableViewRibbonItem2
						End If
						If IsSelectedObjectTerminalStripHeader Then
							Dim OpenTableViewRibbonItem2 = HomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "ViewTerminalStrip", SkyCadRibbonItem.Sizes.Large, "Open terminal strip view", Me, cstOpenTerminalStripView)
							UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick = OpenTableViewRibbonItem2
						End If

						Dim SelectedCable As SkyCadCable = GetSelectedCable()
						If SelectedCable IsNot Nothing Then
							Dim OpenCablesWishListRibbonItem = HomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "WireList", SkyCadRibbonItem.Sizes.Large, "Open Cable's wire list view", Me, cstOpenWireListView, , , , , "Cable's wire list")
						End If

						' I/O generation is offered only when the selection contains no
						' unassigned I/Os and the selected item is a work block that is
						' neither the root object nor a PLC I/O.
						If GetSelectedUnassignedIOs().Count = 0 Then
							If IsSelectedObjectWorkBlock AndAlso Not IsSelectedObjectRootObject() AndAlso Not IsSelectedGraphicalItemPLCIO() Then
								Dim IOMAnagementTab = UIMenuAndRibbonTemplate.GetOrCreateTab("I/O management")
								IOMAnagementTab.MaxLargeItemsPerColumn = 1

								Dim GenerateSection = IOMAnagementTab.GetOrCreateSection("I/O generation")


								Dim AutoInsertCommonsNodeRibbonItem = GenerateSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "AutoInsertCommons", SkyCadRibbonItem.Sizes.Large, "Insert commons", Me, cstAutoInsertCommons, True)
								Dim AssignIOsToPLCModuleRibbonItem = GenerateSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "AssignIOsToPLCModule", SkyCadRibbonItem.Sizes.Large, "Assign I/Os to device", Me, cstAssignIOsToPLCModule, True)
								Dim AddChannelsToBlockRibbonItem = GenerateSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "AddChannelToBlock", SkyCadRibbonItem.Sizes.Large, "Add channels to block", Me, cstAddChannelsToBlock, True)


							End If
						End If

						' A selected PLC I/O gets the single-channel assignment instead of the
						' generation tools.
						If IsSelectedGraphicalItemPLCIO() Then
							Dim IOMAnagementTab = UIMenuAndRibbonTemplate.GetOrCreateTab("I/O management")
							IOMAnagementTab.MaxLargeItemsPerColumn = 1

							Dim PLCSection = IOMAnagementTab.GetOrCreateSection("PLC Section")

							Dim AssignSingleIORibbonItem = PLCSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "AssignSingleIO", SkyCadRibbonItem.Sizes.Large, "Assign I/O to channel", Me, cstAssignIo, True)

						End If
					End If
				End If

			End If

			Dim TutorialSection = SkyCadElementDrawingTab.GetOrCreateSection("Tutorial")
			TutorialSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "Tutorial", SkyCadRibbonItem.Sizes.Large, "Access Drawing tools tutorial", Me, cstAccessDrawingToolsTutorial)
		End If

		If AreSelectedObjectsConnectorPins() Then
			Dim SwapConnectorPinsSection = HomeTab.GetOrCreateSection("Process functions")
			SwapConnectorPinsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "SwapConnectorPins", SkyCadRibbonItem.Sizes.Large, "Swap connector pins", Me, cstSwapConductives)
		End If

		If AreSelectedObjectsCableWire() Then
			Dim SwapCableWiresSection = HomeTab.GetOrCreateSection("Process functions")
			SwapCableWiresSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "SwapCableWires", SkyCadRibbonItem.Sizes.Large, "Swap wires", Me, cstSwapConductives)
		End If

		If AreSelectedObjectsThumbnails() Then
			Dim SelectedConnectionPointHolderSection = HomeTab.GetOrCreateSection("Insert symbols on axis")
			If SymbolsOnAxisItem Is Nothing Then
				' The item is written through the _SymbolsOnAxisItem field and read through
				' SymbolsOnAxisItem, so it is created once and reused on later builds.
				_SymbolsOnAxisItem = SelectedConnectionPointHolderSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, False, "SymbolsOnAxis", SkyCadRibbonItem.Sizes.Large, "Insert Symbols on axis", Me, cstInsertSymbolsOnAxis, True, True)
			Else
				SelectedConnectionPointHolderSection.AddToRibbonItems(SymbolsOnAxisItem)
			End If
		End If
		'Get other objects specific ribbon template
		For Each SelectedSkyCadUiItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
			' Each selected UI item then extends the same template with its own items, so
			' these come after everything the form added above. DirectCast requires every
			' selected UI item to implement ISkyCadMenuCaller, otherwise it throws
			' InvalidCastException.
			UIMenuAndRibbonTemplate = DirectCast(SelectedSkyCadUiItem, ISkyCadMenuCaller).GetRibbonTemplate(UIMenuAndRibbonTemplate)
		Next

		Dim WorkObjectFunctionsSection = HomeTab.GetOrCreateSection("Work object functions")
		Dim SaveAllRibbonItem = WorkObjectFunctionsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "SaveAll", SkyCadRibbonItem.Sizes.Large, "Save all", SkyCadGlobalStuff.Session, cstSaveAll)

		If IsSelectedObjectConnection() Then
			Dim ConnectionToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Connection tools")
			Dim ConnectionCreationToolsSection = ConnectionToolsTab.GetOrCreateSection("Connection creaton tools")
			ConnectionCreationToolsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstCreateNewConnection, SkyCadRibbonItem.Sizes.Large, "Create new connection", Me, cstCreateNewConnection)
			' Moving the section to index 0 puts connection creation first in the Connection
			' tools tab, ahead of sections contributed by the selected items.
			ConnectionToolsTab.MoveSection(ConnectionCreationToolsSection, 0)
		End If

		Dim ExplorerRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall(cstExplore)

		' Falls back to a default double-click item only when none was set earlier. Earlier
		' sources are the terminal strip branches above and the selected items' own templates.
		If UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick Is Nothing Then
			UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick = GetRibbonItemToCallOnDoubleClick(UIMenuAndRibbonTemplate)
		End If

		If MainEditorContainer.ViewTray.ActiveView.TreeViewShown Then
			Dim SheetContainerObject As SkyCadWorkObject = TryCast(MainEditorContainer.ViewTray.ActiveView.TreeView.RootRow.SourceSkyCadObject, SkyCadWorkObject)

			If SheetContainerObject IsNot Nothing Then
				' "Insert list block" needs a root object that exposes a "Sheets" explorer
				' query and at least one executed query with rows. Exit For adds the item
				' once.
				If Not SheetContainerObject.RootObject Is Nothing AndAlso SheetContainerObject.RootObject.ExplorerQueries().ContainsKey("Sheets") Then
					For Each ExecutedQuery As SkyCadGridRowExecutedQuery In MainEditorContainer.ViewTray.ActiveView.TreeView.RootRow.ExecutedQueries
						If ExecutedQuery.Rows.Count > 0 Then
							Dim GridFunctionSection = HomeTab.GetOrCreateSection("Grid functions")
							GridFunctionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "InsertListBlock", SkyCadRibbonItem.Sizes.Large, "Insert list block", Me, cstInsertListBlock)
							Exit For
						End If
					Next
				End If
			End If
		End If

		If CanSelectedObjectSplit() Then
			Dim GridFunctionSection As SkyCadRibbonTabSection
			Dim SpliltListBlockRibbonItem As SkyCadRibbonItem = Nothing
			' A split on a terminal strip header goes to the Terminal strip tools tab; any
			' other split goes to Home.
			Select Case IsSelectedObjectTerminalStripHeader()
				Case True
					Dim TerminalStripToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab(TabTerminalStripTools)
					GridFunctionSection = TerminalStripToolsTab.GetOrCreateSection("Grid functions")
					SpliltListBlockRibbonItem = GridFunctionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "SplitTerminalStrip", SkyCadRibbonItem.Sizes.Large, "Split Terminal Strip Layout View", Me, cstSplitListBlock, True, True, , True)
				Case Else
					GridFunctionSection = HomeTab.GetOrCreateSection("Grid functions")
					SpliltListBlockRibbonItem = GridFunctionSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstSplitListBlock, SkyCadRibbonItem.Sizes.Large, "Split list block", Me, cstSplitListBlock, True, True, , True)
			End Select

		End If

		Dim ActualTerminalStrip As SkyCadTerminalStrip = GetShownTerminalStrip()
		' A terminal strip shown in the view takes precedence over one that is only selected.
		If ActualTerminalStrip Is Nothing Then ActualTerminalStrip = GetSelectedTerminalStrip()
		If ActualTerminalStrip IsNot Nothing Then
			Dim TerminalStripToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab(TabTerminalStripTools)
			Dim DisplayFilterToolsSection = TerminalStripToolsTab.GetOrCreateSection("Connectivity display filter")
			Dim ShowTBDTerminalStripItem As SkyCadRibbonItem = DisplayFilterToolsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, False, "FilterOnTBD", SkyCadRibbonItem.Sizes.Large, "Show unresolved connectivity info.", ActualTerminalStrip, "ShowOrHideUnresolvedConnectivityInfo", True)
			' The unresolved-info item shows as toggled while the strip displays unresolved
			' connectivity.
			If ActualTerminalStrip.ShowUnresolvedConnectivityInfo Then ShowTBDTerminalStripItem.Status = SkyCadRibbonItem.Statuses.Toggled

			Dim ShowNC As SkyCadRibbonItem = DisplayFilterToolsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, False, "ShowNotConnected", SkyCadRibbonItem.Sizes.Large, "Show '(N/C)' for not connected.", ActualTerminalStrip, cstShowOrHideNCForNotConnected, True)
			Dim ShowNCForcedTerminalStripItem As SkyCadRibbonItem
			' The forced-N/C item is offered only while N/C display is on for this strip. Its
			' toggle state comes from the session, and its function target is the form, not
			' the strip.
			If ActualTerminalStrip.ShowNCForNotConnected Then
				ShowNC.Status = SkyCadRibbonItem.Statuses.Toggled
				ShowNCForcedTerminalStripItem = DisplayFilterToolsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, False, "ShowForcedNotConnected", SkyCadRibbonItem.Sizes.Large, "Show '*(N/C)' for forced not connected.", Me, cstShowOrHideForcedNC, True)
				If SkyCadGlobalStuff.Session.ShowTerminalForcedNC Then ShowNCForcedTerminalStripItem.Status = SkyCadRibbonItem.Statuses.Toggled
			End If


			Dim LayoutTerminalStripSection = TerminalStripToolsTab.GetOrCreateSection("Lay out")
			Dim LayoutTerminalStripItem = LayoutTerminalStripSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "TerminalStripLayout", SkyCadRibbonItem.Sizes.Large, "Lay out terminal strip", Me, cstLayoutTerminalStrip)
		End If
		If ShouldDisplayPinOutOptions() Then
			Dim PinOutTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Pin-out info")
			Dim PinOutSection = PinOutTab.GetOrCreateSection("Pin-out")
			PinOutSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "PinOutTableBlock", SkyCadRibbonItem.Sizes.Large, "Insert pin-out table for selected item", Me, cstInsertPinOutTable)
			PinOutSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "PinOutBlock2", SkyCadRibbonItem.Sizes.Large, "Insert pin-out block for selected item", Me, cstInsertInsertPinOutBlock)

		End If


		If AreSelectedObjectsSystemSubDiagram() Then
			Dim SubDiagramSection = HomeTab.GetOrCreateSection("Sub-Diagram section")
			SubDiagramSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstInsertSystemSubSchematic, SkyCadRibbonItem.Sizes.Large, "Insert system's sub-schematic", Me, cstInsertSystemSubSchematic, True, , , True)

		End If
		If AreSelectedRowsLayoutBlocks() Then
			' DirectCast assumes the first selected row is a SkyCadLayoutBlock, as
			' AreSelectedRowsLayoutBlocks has just checked. Insertion is withheld when its
			' parent work object is the root object.
			Dim ActualLayoutBlock As SkyCadLayoutBlock = DirectCast(SelectedSkyCadUIItems.InnerList(0).SourceSkyCadObject, SkyCadLayoutBlock)
			If Not ActualLayoutBlock.ParentWorkObject.IsRootObject Then
				Dim SchematicToolsSection = HomeTab.GetOrCreateSection("Layout representation")
				SchematicToolsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstLayoutReference, SkyCadRibbonItem.Sizes.Large, "Insert layout on sheet", Me, cstInsertLayoutRepresentation, True, , , , "Insert layout")
			End If
		Else
			If SelectedWorkObjectHasLayout() Then
				Dim OpenLayoutRibbonItem = HomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "ViewLayout", SkyCadRibbonItem.Sizes.Large, "Open layout view", Me, cstOpenLayoutView, , , , , )
			End If
		End If

		Dim SelectedConnectionPoints As SkyCadDictionary = GetSelectedConnectionPoints()

		' Grouping needs two or more connection points. The NO, NC and PWR-NO contact
		' definitions appear only when exactly two are selected.
		If SelectedConnectionPoints.Count > 1 Then
			Dim ConnectionPointsToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Drawing")
			Dim ConnectionPointsSection = ConnectionPointsToolsTab.GetOrCreateSection(SectionConnectionPointsTools)
			Dim GroupConnectionPointsRibbonItem = ConnectionPointsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, cstGroupConnectionPoints, SkyCadRibbonItem.Sizes.Large, "Group connection points together", Me, cstGroupConnectionPoints, True)
			If SelectedConnectionPoints.Count = 2 Then
				Dim AddNOContactRibbonItem = ConnectionPointsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "AddNOContact", SkyCadRibbonItem.Sizes.Large, "Define as NO contact", Me, cstCreateNoContact, True)
				Dim AddNCContactRibbonItem = ConnectionPointsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "AddNCContact", SkyCadRibbonItem.Sizes.Large, "Define as NC contact", Me, cstCreateNcContact, True)
				Dim AddPWRNOContactRibbonItem = ConnectionPointsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "AddPWRNOContact", SkyCadRibbonItem.Sizes.Large, "Define as PWR-NO contact", Me, cstCreatePwrNoContact, True)
			End If
		End If

		' The PLC editor adds its own tabs first. "Catalogue tools" is then positioned last
		' before its sections are filled.
		UIMenuAndRibbonTemplate = PLCEditorRibbonGenerator.GetRibbonTemplate(UIMenuAndRibbonTemplate)
		UIMenuAndRibbonTemplate.PositionTabLast("Catalogue tools")

		Dim CatalogueToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Catalogue tools")


		Dim ClassToolsSection = CatalogueToolsTab.GetOrCreateSection("Class tools")
		ClassToolsSection.MaxLargeItemsPerColumn = 2
		ClassToolsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstOpenClass, SkyCadRibbonItem.Sizes.Large, "Open catalogue class", Me, cstOpenClass)

		' Exploring a class applies only to a selected work block or work object.
		If IsSelectedObjectWorkBlock() OrElse IsSelectedObjectWorkObject() Then ClassToolsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstExploreClass, SkyCadRibbonItem.Sizes.Large, "Explore selected element's class", Me, cstExploreClass)

		If MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then
			' Class tools appear only when the active view's root object is a catalogue class,
			' and they act on that class rather than on the form.
			Dim ActiveClass As SkyCadClass = TryCast(MainEditorContainer.ViewTray.ActiveView.RootObject, SkyCadClass)
			If ActiveClass IsNot Nothing Then

				Dim ClassToolSection = CatalogueToolsTab.GetOrCreateSection("Class tool")
				ClassToolSection.MaxLargeItemsPerColumn = 3
				ClassToolSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "DefineIcon", SkyCadRibbonItem.Sizes.Large, "Define class icon", ActiveClass, cstDefineIcon, True)
				ClassToolSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "CreatePropertyDefinition", SkyCadRibbonItem.Sizes.Large, "Create property definition", ActiveClass, cstCreatePropertyDefinition, True)
				ClassToolSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "MergeClasses", SkyCadRibbonItem.Sizes.Large, "Merge a class with selected class.", ActiveClass, cstMergeClasses, True)
			End If
		End If

		Dim PartSection = CatalogueToolsTab.GetOrCreateSection("Part section")
		PartSection.MaxLargeItemsPerColumn = 2
		PartSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "AddComponentLarge", SkyCadRibbonItem.Sizes.Large, "Add new catalogue part", Me, cstCreateNewComponent, , , , )
		PartSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "OpenComponent", SkyCadRibbonItem.Sizes.Large, "Open catalogue part", Me, cstOpenCataloguePart, , , , )
		PartSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "CatalogueLarge", SkyCadRibbonItem.Sizes.Large, "Browse class catalogue content", Me, cstBrowseClassCatalogue, , , , )
		PartSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "ImportPackageToCatalogue", SkyCadRibbonItem.Sizes.Large, "Import packaged part to catalogue.", Me, cstImportPackagedPartToCatalogue, , , , )

		Dim ManufacturerSection = CatalogueToolsTab.GetOrCreateSection("Manufacturer list")
		ManufacturerSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "ManufacturerList", SkyCadRibbonItem.Sizes.Large, "Edit manufacturers list", Me, cstEditManufacturersList, , , , )


		Dim CatalogTutorialSection = CatalogueToolsTab.GetOrCreateSection("Tutorial")
		CatalogTutorialSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "Tutorial", SkyCadRibbonItem.Sizes.Large, "Access Catalogue tools tutorial", Me, cstAccessCatalogueToolsTutorial)

		Dim SelectedClassSetting = GetSelectedClassSetting()
		If SelectedClassSetting IsNot Nothing Then
			Dim DeleteSectionSetting = CatalogueToolsTab.GetOrCreateSection("Delete Setting")
			' The delete action targets the selected class setting itself.
			DeleteSectionSetting.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "DeleteSetting", SkyCadRibbonItem.Sizes.Large, "Delete setting", SelectedClassSetting, "DeleteSetting")
		End If

		Dim TutorialsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Tutorials/Support")
		' One large item per column in the Tutorials/Support tab.
		TutorialsTab.MaxLargeItemsPerColumn = 1
		Dim WelcomeSection = TutorialsTab.GetOrCreateSection("Tutorials")
		WelcomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "GettingStarted", SkyCadRibbonItem.Sizes.Large, "Get started", Me, cstAccessGetStartedTutorials, , , , , )
		WelcomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "GettingBetter", SkyCadRibbonItem.Sizes.Large, "Get better", Me, cstAccessGetBetterTutorials, , , , )
		WelcomeSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "SuperHero", SkyCadRibbonItem.Sizes.Large, "Get flying", Me, cstAccessGetFlyingTutorials, , , , )

		Dim AllTutorialsSection = TutorialsTab.GetOrCreateSection("All tutorials")
		AllTutorialsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "ListAllTutorials", SkyCadRibbonItem.Sizes.Large, "Show all tutorials", Me, cstAccessAllTutorials, , , , )

		Dim ForumsSection = TutorialsTab.GetOrCreateSection("Forum")
		ForumsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "Forum", SkyCadRibbonItem.Sizes.Large, "Reach the SkyCAD Forum", Me, cstAccessForums, , , , )

		Dim QuickTourSection = TutorialsTab.GetOrCreateSection("Welcome window")
		QuickTourSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "QuickTourIcon", SkyCadRibbonItem.Sizes.Large, "Display welcome window.", Me, cstDisplayWelcomeWindow)

		If IsSelectedObjectLibrary() Then
			Dim OpenEditabledSection = HomeTab.GetOrCreateSection("Open library")
			Dim OpenEditableLibrary = OpenEditabledSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstOpenLibrary, SkyCadRibbonItem.Sizes.Large, "Open library", Me, cstOpenLibrary)
		End If

		If Not IsSelectedObjectRootObject() Then
			Dim SelectedGraphicalObject As SkyCadGraphicalObject = GetSelectedGraphicalObject()
			' "Open block" is offered only for a non-root selection whose graphical object has
			' a non-blank FilePath.
			If SelectedGraphicalObject IsNot Nothing AndAlso SelectedGraphicalObject.FilePath.Trim <> "" Then
				Dim OpenEditableObjectSection = HomeTab.GetOrCreateSection("Edit block")
				Dim OpenEditableGraphicalObject = OpenEditableObjectSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "OpenBlock2", SkyCadRibbonItem.Sizes.Large, "Open block", Me, cstOpenEditableGraphicalObject)
			End If
		End If

		Dim ImportExportTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Import/Export")
		ImportExportTab.MaxLargeItemsPerColumn = 1
		Dim ImportExportSection = ImportExportTab.GetOrCreateSection("DWG/DXF")
		ImportExportSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "ImportDwgDxf", SkyCadRibbonItem.Sizes.Large, "Import DWG or DXF drawing.", Me, cstImportDwgOrDxf)

		' Tutorials are attached only when the Terminal strip tools tab is already present in
		' the template.
		Dim TerminalStripToolsTab2 = UIMenuAndRibbonTemplate.GetRibbonTabByName(TabTerminalStripTools, True)
		If TerminalStripToolsTab2 IsNot Nothing Then
			Dim TerminalStripTutorialsSection = TerminalStripToolsTab2.GetOrCreateSection("Tutorials")
			TerminalStripTutorialsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "Tutorial", SkyCadRibbonItem.Sizes.Large, "Access Terminal strip tutorials.", Me, cstAccessTerminalStipTutorials)
		End If

		' Tutorials are attached only when the Print tab is already present in the template.
		Dim PrintTab = UIMenuAndRibbonTemplate.GetRibbonTabByName(TabPrint, True)
		If PrintTab IsNot Nothing Then
			Dim PrintTutorialsSection = PrintTab.GetOrCreateSection("Tutorials")
			PrintTutorialsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, "Tutorial", SkyCadRibbonItem.Sizes.Large, "Access printing tutorial.", Me, cstAccessPrintingTutorial)
		End If

		If IsSelectedObjectSession() Then
			Dim QuickFixSection = HomeTab.GetOrCreateSection("Quick setup")
			Dim SkyCadQuickSetupRibbonItem = QuickFixSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.NonSpecific, True, "QuickSetupLarge", SkyCadRibbonItem.Sizes.Large, "Run quick setup.", Me, cstRunQuickSetup)
		End If


		Dim SelectedLibraryConnection = GetSingleSelectedConnectionFromLibrary()

		If SelectedLibraryConnection IsNot Nothing Then
			' Resetting connection text positions needs a single library connection and at
			' least one opened work object.
			If SkyCadGlobalStuff.Session.OpenedWorkObjects.Count > 0 Then
				Dim ConnectionToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Connection tools")
				Dim ConnectionCreationToolsSection = ConnectionToolsTab.GetOrCreateSection("Reset connection positions")
				ConnectionCreationToolsSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, cstResetConnectionPositions, SkyCadRibbonItem.Sizes.Large, "Reset connection texts positions", Me, cstResetConnectionPosition, True, , , )
			End If
		End If

		If SkyCadGlobalStuff.Session.IsOnLineCatalogueContentFilePresent Then
			Dim OnLineUploadSection = HomeTab.GetOrCreateSection("On-line catalogue mass-upload")
			Dim OnLineCatalogueRibbonItem = OnLineUploadSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.Specific, True, cstOnLineCatalogueModule, SkyCadRibbonItem.Sizes.Large, "On-line catalogue mass-upload", Me, cstOnLineCatalogueMassUpload)
		End If

		Dim AutomaticRenumberingTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
		Dim SelectedSkyCadUIItemsAutomaticNumberingSection = AutomaticRenumberingTab.GetSectionByName("Selected Items renumbering process")
		' Removing a section and adding it again moves it to the end of the tab. Running the
		' three moves in this order leaves "Selected Items renumbering process" first, then
		' "Freeze/Thaw tags", then "Modififcation state" last.
		If SelectedSkyCadUIItemsAutomaticNumberingSection IsNot Nothing Then
			AutomaticRenumberingTab.Sections.Remove(SelectedSkyCadUIItemsAutomaticNumberingSection)
			AutomaticRenumberingTab.Sections.Add(SelectedSkyCadUIItemsAutomaticNumberingSection)
		End If
		Dim FreezeTagSection = AutomaticRenumberingTab.GetSectionByName("Freeze/Thaw tags")
		If FreezeTagSection IsNot Nothing Then
			AutomaticRenumberingTab.Sections.Remove(FreezeTagSection)
			AutomaticRenumberingTab.Sections.Add(FreezeTagSection)
		End If

		' GetOrCreateSection creates this section when it is missing, so "Modififcation state"
		' always ends up as the last section of the Renumbering process tab.
		Dim ModificationSection = AutomaticRenumberingTab.GetOrCreateSection("Modififcation state")
		If ModificationSection IsNot Nothing Then
			AutomaticRenumberingTab.Sections.Remove(ModificationSection)
			AutomaticRenumberingTab.Sections.Add(ModificationSection)
		End If

		Return UIMenuAndRibbonTemplate
	End Function

#End Region

End Class
