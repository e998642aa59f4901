' Builds the ribbon template for the main editor form from the current selection, the active view
' and session state, and returns it. The method either starts a new template and attaches it to
' FormRibbon, or extends a template passed in by a caller. Base-class items are added first, then
' Home, Drawing, layout, schematic, I/O and terminal strip items depending on the selection. After
' that, every selected UI item, then PLCEditorRibbonGenerator, adds its own items, and the
' catalogue, tutorial and renumbering tabs are settled last. Many items are kept on the form, the
' session, the active view's graphical display or a layout block, so later builds re-add the same
' objects instead of creating new ones.
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

Partial Public Class VeltaNoEditorForm
	Inherits VeltaNoForm
	Implements IVeltaNoMainEditor

#Region "Ribbon implementation"

	''' <summary>
	''' Gets the form's ribbon template.
	''' </summary>
	''' <param name="UIMenuAndRibbonTemplate">The template from where to generate a new one including this one, must be Nothing to generate a new one.</param>
	''' <returns>The final template.</returns>
	Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As ElviNo.VeltaNoMenuAndRibbonTemplate = Nothing) As ElviNo.VeltaNoMenuAndRibbonTemplate
		' With no template given, a new one is created and also assigned to
		' FormRibbon.RibbonTemplate, so the form's own ribbon shows this build. When a caller
		' passes a template, FormRibbon is left alone and only the caller's template is extended.
		If UIMenuAndRibbonTemplate Is Nothing Then
			UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
			FormRibbon.RibbonTemplate = UIMenuAndRibbonTemplate
		End If


		' Without an editor container there is nothing to base the items on, so the template goes
		' back as it is: new and empty, or unchanged from the caller. MyBase.GetRibbonTemplate is
		' not reached in that case.
		If MainEditorContainer Is Nothing Then
			Return UIMenuAndRibbonTemplate
		End If


		Dim HomeSection As VeltaNoRibbonTabSection
		Dim HomeTab As VeltaNoRibbonTab
		' The Home tab is fetched before the base class contributes its items. HomeTab is then the
		' target for every Home section added through the rest of the method, including sections
		' requested long after the base call.
		HomeTab = UIMenuAndRibbonTemplate.GetOrCreateTab(TabHome)
		' The base form adds its own items, and the template it returns replaces the local
		' reference, so all later additions go into that result.
		UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)


		Dim ConfigurationManagementTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Configuration Management")
		' The Queries section of the Configuration Management tab is requested on every build past
		' the container check, whatever the selection is.
		Dim ConfigurationManagementQueriesSection = ConfigurationManagementTab.GetOrCreateSection("Queries")

		Dim QueryOptionTreeRibbonItem = ConfigurationManagementQueriesSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "OptionTree", VeltaNoRibbonItem.Sizes.Large, "Show or hide Option view", Me, cstShowOrHideOptionView)
		' The option view toggle's state is set right after the item is fetched or created, so a
		' rebuilt ribbon reflects whether the option view is currently shown.
		SetOptionViewStatus(QueryOptionTreeRibbonItem)

		HomeSection = HomeTab.GetOrCreateSection(SectionOpenView)


		' Open-view items need exactly one selected item that is not a library. VB's And is not
		' short-circuiting, so IsSelectedObjectLibrary is evaluated even when the count is not 1.
		' For example, with two items selected, nothing in this block is added.
		If Not IsSelectedObjectLibrary() And SelectedVeltaNoUIItems.Count = 1 Then
			' The item targets this form with cstOpenView. It is Specific to the selected item,
			' unlike the tab navigation items below, which are NonSpecific.
			Dim ViewOpenerRibbonItem = HomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "AddViewTabLarge", VeltaNoRibbonItem.Sizes.Normal, "Open in new tab", Me, cstOpenView)
			' Send to Explorer acts on the view of the active tab, so it is added only when a tab
			' is active. Its function target is that tab's View with
			' VeltaNoView.cstSendToExplorer, not this form.
			If MainEditorContainer.ViewTray.ViewTabTray.ActiveTab IsNot Nothing Then
				'Add reopen view on explorer
				Dim SendToExplorerRibbonItem = HomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "NewExplorerView", VeltaNoRibbonItem.Sizes.Normal, "Send to Explorer view", MainEditorContainer.ViewTray.ViewTabTray.ActiveTab.View, VeltaNoView.cstSendToExplorer)
			End If


			' MainEditorContainer was already checked at the top. This extra guard makes sure
			' ViewTray and ViewTabTray exist before the previous and next tab items are built.
			If (MainEditorContainer IsNot Nothing AndAlso MainEditorContainer.ViewTray IsNot Nothing AndAlso MainEditorContainer.ViewTray.ViewTabTray IsNot Nothing) Then
				Dim PreviousTabRibbonItem = HomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "PreviousTab", VeltaNoRibbonItem.Sizes.Large, "Reach previously viewed tab", Me, cstDisplayPreviousTab, , , , , "Previous tab")
				Dim NextTabRibbonItem = HomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "NextTab", VeltaNoRibbonItem.Sizes.Large, "Reach next viewed tab", Me, cstDisplayNextTab, , , , , "Next tab")

				' Both navigation items are handed over together once both exist, so their
				' statuses can be set from the same view tab tray state.
				SetNextAndPreviousTabRibbonItemStatues(PreviousTabRibbonItem, NextTabRibbonItem)
			End If
		End If

		Dim SelectionSection = HomeTab.GetOrCreateSection(SectionSelectMode)
		' Selection mode is added to Home on every build that gets past the container check,
		' independent of the selection.
		Dim MouseCursorRibbonItem = SelectionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "MouseCursor", VeltaNoRibbonItem.Sizes.Large, "Selection mode", Me, cstSelectionMode)

		'If there are no VeltaNo Graphical Objects, turn off drawing tab
		For Each SelectedUiItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
			' The loop stops at the first selected item whose source is not a
			' VeltaNoGraphicalObject. With an empty selection the loop never runs and the Drawing
			' tab stays. For example, a graphical object plus a work object selected: the second
			' fails the cast, the Drawing tab is removed and the loop exits.
			Dim SelectedGraphicalObject As VeltaNoGraphicalObject = TryCast(SelectedUiItem.SourceVeltaNoObject, VeltaNoGraphicalObject)
			If SelectedGraphicalObject Is Nothing Then
				Dim DrawingTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetRibbonTabByName(TabDrawing)
				' The tab is removed only if the tab returned for TabDrawing really carries that
				' name. A Drawing tab removed here can still be recreated further down by
				' GetOrCreateTab(TabDrawing) when the active tab is a graphical element.
				If DrawingTab.Name = TabDrawing Then
					UIMenuAndRibbonTemplate.Tabs.Remove(DrawingTab)
					Exit For
				End If
			End If
		Next

		' Paste and delete adjustments run at this point, after the base items exist but before
		' the selected UI items add their own templates further down. Items those templates add
		' are therefore not touched by these two calls.
		RemovePasteIfNeeded(UIMenuAndRibbonTemplate)

		ReplaceDeleteForRootObjectIfNeeded(UIMenuAndRibbonTemplate)

		' Everything in the Drawing tab, including editing, layout, schematic and I/O items, is
		' built only while the active tab shows a graphical element.
		If IsActiveTabGraphicalElement() Then
			Dim VeltaNoElementDrawingTab = UIMenuAndRibbonTemplate.GetOrCreateTab(TabDrawing)
			Dim VeltaNoElementDrawingSnapSection = VeltaNoElementDrawingTab.GetOrCreateSection(SectionSnap)
			' The Snap section stacks up to three large items per column.
			VeltaNoElementDrawingSnapSection.MaxLargeItemsPerColumn = 3

			' GridItemCreated records whether the show grid or the show sub-grid item was created
			' during this call. The snap items do not affect it. On a first build both items are
			' Nothing, so it becomes True; on later builds both are cached and it stays False.
			Dim GridItemCreated As Boolean = False
			' The grid items are kept in form fields. A cached item is re-added to the new section
			' rather than recreated, so it is the same object with whatever status it already had.
			If GraphicalDisplayShowOrHideGridRibbonItem Is Nothing Then
				GridItemCreated = True
				GraphicalDisplayShowOrHideGridRibbonItem = VeltaNoElementDrawingSnapSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "ShowGrid", VeltaNoRibbonItem.Sizes.Normal, "Show Grid", Me, cstShowOrHideGrid, False, True)
			Else
				VeltaNoElementDrawingSnapSection.AddToRibbonItems(GraphicalDisplayShowOrHideGridRibbonItem)
			End If

			' Enabled is forced to True on every build, whether the item was just created or
			' reused from an earlier build.
			GraphicalDisplayShowOrHideGridRibbonItem.Enabled = True

			If GraphicalDisplaySnapOrUnsnapToGridRibbonItem Is Nothing Then
				GraphicalDisplaySnapOrUnsnapToGridRibbonItem = VeltaNoElementDrawingSnapSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "SnapToGrid", VeltaNoRibbonItem.Sizes.Normal, "Snap to grid", Me, cstSnapOrUnsnapToGrid, , True)
			Else
				VeltaNoElementDrawingSnapSection.AddToRibbonItems(GraphicalDisplaySnapOrUnsnapToGridRibbonItem)
			End If

			If GraphicalDisplayShowOrHideSubGridRibbonItem Is Nothing Then
				GridItemCreated = True
				GraphicalDisplayShowOrHideSubGridRibbonItem = VeltaNoElementDrawingSnapSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "ShowSubGrid", VeltaNoRibbonItem.Sizes.Normal, "Show Sub-Grid", Me, cstShowOrHideSubGrid, , True)
			Else
				VeltaNoElementDrawingSnapSection.AddToRibbonItems(GraphicalDisplayShowOrHideSubGridRibbonItem)
			End If

			' Runs after both show items exist, because it receives whether either of them is new.
			SetShowGridRibbonItemStatus(GridItemCreated)

			If GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem Is Nothing Then
				GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem = VeltaNoElementDrawingSnapSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "SnapToSubGrid", VeltaNoRibbonItem.Sizes.Normal, "Snap to sub-grid", Me, cstSnapOrUnsnapToSubGrid, , True)
			Else
				VeltaNoElementDrawingSnapSection.AddToRibbonItems(GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem)
			End If

			' By this point all four grid and snap items exist in the form fields, so their
			' statuses can be set together.
			SetGridSnapRibbonItemStatus()

			' This item is stored on the session rather than on the form, so every editor
			' sharing VeltaNoGlobalStuff.Session reuses one item and one toggle state. Its
			' function target is the session, not Me.
			If VeltaNoGlobalStuff.Session.EnableExtensionAxisSnapItem Is Nothing Then
				VeltaNoGlobalStuff.Session.EnableExtensionAxisSnapItem = VeltaNoElementDrawingSnapSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "ExtensionAxisSnap", VeltaNoRibbonItem.Sizes.Normal, "Extension axis snap", VeltaNoGlobalStuff.Session, cstEnableExtensionAxisSnap, True, , , , "Axis snap")
			Else
				VeltaNoElementDrawingSnapSection.AddToRibbonItems(VeltaNoGlobalStuff.Session.EnableExtensionAxisSnapItem)
			End If

			' The session item's status is refreshed on every build, including when it was only
			' re-added.
			SetExtensionAxisSnapItemStatus(VeltaNoGlobalStuff.Session.EnableExtensionAxisSnapItem)

			' Display settings holds the connection points toggle, the view's attribute names item
			' and the large cursor cross.
			Dim DisplaySettingsSection = VeltaNoElementDrawingTab.GetOrCreateSection(SectionDisplaySettings)

			If VeltaNoGlobalStuff.Session.ShowOrHideConnectionPointsItem Is Nothing Then
				Dim DisplayConnectionPointsSetting As VeltaNoSetting = VeltaNoGlobalStuff.Session.GetSettingByName("Display connection points")
				' The item is bound to the session setting "Display connection points". When
				' the returned item is not a VeltaNoValueHolderRibbonItem, TryCast stores
				' Nothing and the next rebuild creates the item again.
				VeltaNoGlobalStuff.Session.ShowOrHideConnectionPointsItem = TryCast(DisplaySettingsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "DisplayConnectionPoints", VeltaNoRibbonItem.Sizes.Normal, "Show/Hide connection points", VeltaNoGlobalStuff.Session, cstShowOrHideConnectionPoints, False, DisplayConnectionPointsSetting, VeltaNoGlobalStuff.Session, True, , , "Show connection points"), VeltaNoValueHolderRibbonItem)
			Else
				DisplaySettingsSection.AddToRibbonItems(VeltaNoGlobalStuff.Session.ShowOrHideConnectionPointsItem)
			End If

			' The show names item belongs to the active view. Creating it is left to the view,
			' which is given the section to put it in. Once the item exists, later builds only
			' re-add it.
			If MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then
				If MainEditorContainer.ViewTray.ActiveView.ShowEmptyTextNamesRibbonItem Is Nothing Then
					MainEditorContainer.ViewTray.ActiveView.InitialiseShowAttributeNamesItem(DisplaySettingsSection)
				Else
					DisplaySettingsSection.AddToRibbonItems(MainEditorContainer.ViewTray.ActiveView.ShowEmptyTextNamesRibbonItem)
				End If
			End If

			' Kept on the form like the grid items: created once, then re-added on each build.
			If DisplayLargeCursorCrossItem Is Nothing Then
				DisplayLargeCursorCrossItem = DisplaySettingsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "LargeCursorCross", VeltaNoRibbonItem.Sizes.Normal, "Display large cursor cross", Me, cstDisplayLargeCursorCross, , True, , , "large cursor cross")
			Else
				DisplaySettingsSection.AddToRibbonItems(DisplayLargeCursorCrossItem)
			End If
			' Drawing creation tools and all editing tools below are skipped while the selection
			' consists of thumbnails.
			If Not AreSelectedObjectsThumbnails() Then
				Dim DrawingObjectsSection = VeltaNoElementDrawingTab.GetOrCreateSection(SectionDrawingObjects)

				' Each creation item targets this form with its own cstCreate constant and passes
				' the same flag pattern. Only the image, tooltip, constant and caption differ
				' between them.
				Dim SegmentRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "Segment", VeltaNoRibbonItem.Sizes.Normal, "Add line segment", Me, cstCreateLineSegment, True, True, , True, "Line segment")
				Dim RectangleRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "Rectangle", VeltaNoRibbonItem.Sizes.Normal, "Add rectangle", Me, cstCreateRectangle, True, True, , True, "Rectangle")
				Dim EllipseFromDiameterRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "CircleDiameter", VeltaNoRibbonItem.Sizes.Normal, "Add circle (diameter)", Me, cstCreateCircleDiameter, True, True, , True, "Circle (diameter)")
				Dim CircleFromRadiusRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "CircleRadius", VeltaNoRibbonItem.Sizes.Normal, "Add circle (radius)", Me, cstCreateCircleRadius, True, True, , True, "Circle (radius)")
				Dim PolylineRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "Polyline", VeltaNoRibbonItem.Sizes.Normal, "Add polyline", Me, cstCreatePolyline, True, True, , True, "Polyline")
				Dim SplineRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "Spline", VeltaNoRibbonItem.Sizes.Normal, "Add spline", Me, cstCreateSpline, True, True, , True, "Spline")
				Dim ArcRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "ArcWithThreePoints", VeltaNoRibbonItem.Sizes.Normal, "Add Arc", Me, cstCreateArc, True, True, , True, "Arc")
				Dim EllipseRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "Ellipse", VeltaNoRibbonItem.Sizes.Normal, "Add ellipse", Me, cstCreateEllipse, True, True, , True, "Ellipse")
				Dim TextRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "Text", VeltaNoRibbonItem.Sizes.Normal, "Add text", Me, cstCreateText, True, True, , True, "Text")
				' This item has no image, tooltip or caption and is hidden straight after
				' creation. It sits in the section with its cstCreateLayoutRepresentation call but
				' shows no visible button.
				Dim LayoutRepresentationRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, , VeltaNoRibbonItem.Sizes.Normal, "", Me, cstCreateLayoutRepresentation, True, True, , True, "")
				LayoutRepresentationRibbonItem.Displayed = False
				' The component property item needs a selection that has text templates and is not
				' a connection.
				If HasSelectedObjectTextTemplates Then
					If Not IsSelectedObjectConnection() Then
						Dim SpecialTextRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "TextTemplateSmall", VeltaNoRibbonItem.Sizes.Normal, "Show component property", Me, cstShowSpecificProperty, True, False, , , "Component property")
					End If
				End If
				Dim ImageRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "Image", VeltaNoRibbonItem.Sizes.Normal, "Add image", Me, cstCreateImage, True, True, , True, "Image")
				Dim DimensionRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "DimensionSmall", VeltaNoRibbonItem.Sizes.Normal, "Add dimension", Me, cstCreateDimension, True, True, , True, "Dimension")

				Dim RevisionCloudRibbonItem = DrawingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "RevisionCloud", VeltaNoRibbonItem.Sizes.Normal, "Add revision cloud", Me, cstCreateRevisionCloud, True, True, , True, "Revision cloud")

				' Editing tools need the active view as a VeltaNoView, because they read and store
				' items on its GraphicalDisplay.
				Dim ActualView As VeltaNoView = TryCast(ActiveView, VeltaNoView)

				If ActualView IsNot Nothing Then
					' While an object is being created in the display, the whole editing, layout,
					' schematic, table and I/O block is left out.
					If ActualView.GraphicalDisplay.ObjectInCreation Is Nothing Then
						Dim EditionSection = VeltaNoElementDrawingTab.GetOrCreateSection(SectionEditions)
						' The rotate items target this form and appear only when
						' CheckForRotateEnable allows it.
						If CheckForRotateEnable() Then
							Dim Rotate90LeftRibbonItem = EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "Flip90Left", VeltaNoRibbonItem.Sizes.Normal, "Rotate 90 left", Me, cstRotate90Left, True, )
							Dim Rotate90RightRibbonItem = EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "Flip90Right", VeltaNoRibbonItem.Sizes.Normal, "Rotate 90 right", Me, cstRotate90Right, True, )
							EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "Rotate", VeltaNoRibbonItem.Sizes.Normal, "Rotate object", Me, cstRotateObject, True, True, , True)
						End If
						' Text objects never get flip items, even when CheckForFlipEnable would
						' allow them.
						If Not IsSelectedObjectTextObject() AndAlso CheckForFlipEnable() Then
							Dim FlipHorizontallyRibbonItem = EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "FlipHorizontally", VeltaNoRibbonItem.Sizes.Normal, "Flip Horizontally", Me, cstFlipHorizontally, True, )
							Dim FlipVerticallyRibbonItem = EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, cstFlipVertically, VeltaNoRibbonItem.Sizes.Normal, "Flip Vertically", Me, cstFlipVertically, True, )
						End If
						' The grouping item is cached on the form. Enabled is set again from a
						' fresh CheckForCreateGroupingEnable call, so a reused item takes the
						' current answer instead of the value from an earlier build.
						If CheckForCreateGroupingEnable() Then
							If GraphicalDisplayCreateGroupingItem IsNot Nothing Then
								EditionSection.AddToRibbonItems(GraphicalDisplayCreateGroupingItem)
							Else
								GraphicalDisplayCreateGroupingItem = EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, cstCreateGraphicalGrouping, VeltaNoRibbonItem.Sizes.Normal, "Create graphical grouping", Me, cstCreateGraphicalGrouping, True, , , True)
							End If
							GraphicalDisplayCreateGroupingItem.Enabled = CheckForCreateGroupingEnable()
						End If
						' The graphical block and title block items are added together under the
						' same condition.
						If CheckForCreateGraphicalBlock() Then
							EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, cstCreateGraphicalBlock, VeltaNoRibbonItem.Sizes.Normal, "Create graphical block", Me, cstCreateGraphicalBlock, True, True, , True)
							EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, cstCreateTitleBlock, VeltaNoRibbonItem.Sizes.Normal, "Create Title block", Me, cstCreateTitleBlock, True, True, , True)

						End If
						If CanAddConnectionPointsOnSelectedGraphicalObject() Then
							' The connection point item is stored on the display's
							' AddConnectionPointItem, while the cross-reference item is not kept
							' anywhere.
							ActualView.GraphicalDisplay.AddConnectionPointItem = EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "ConnectionPoint", VeltaNoRibbonItem.Sizes.Normal, "Add connection point", Me, "AddConnectionPoint", True, True, , True)
							Dim AddCrossRefRibbonItem = EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "AddCrossRef", VeltaNoRibbonItem.Sizes.Normal, "Add cross-reference text", Me, "AddCrossRef", True, False)
						End If
						' Resetting the insertion point is offered only for a graphical block that
						' is its own top-most graphical object.
						If IsSelectedObjectGraphicalBloc() AndAlso IsSelectedGraphicalBlockTopMostGraphicalObject() Then
							EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "DefineInsertionPointLarge", VeltaNoRibbonItem.Sizes.Normal, "Reset insertion point", Me, cstSetBlockInsertionPoint, True, True, , True)
						End If
						' The chamfer item is cached on the display only while a rectangle is
						' selected. Any other selection clears it to Nothing, so the next
						' rectangle selection creates a new item.
						If IsSelectedObjectRectangleObject() Then
							If ActualView.GraphicalDisplay.ChamferCornersItem IsNot Nothing Then
								EditionSection.AddToRibbonItems(ActualView.GraphicalDisplay.ChamferCornersItem)
							Else
								ActualView.GraphicalDisplay.ChamferCornersItem = EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "ChamferedCorners", VeltaNoRibbonItem.Sizes.Normal, "Chamfer rectangle corners", Me, cstChamferCorners, True, True, , True)
							End If
						Else
							' Clearing the field here forces the next rectangle selection to take
							' the creation branch above.
							ActualView.GraphicalDisplay.ChamferCornersItem = Nothing
						End If
						' The scaling items go into their own Scalefactor section of the Drawing
						' tab.
						If SelectedObjectsCanScale() Then
							Dim ScaleFactorSection = VeltaNoElementDrawingTab.GetOrCreateSection("Scalefactor")
							' Only ScalingItem is tested, but both items are created and stored in
							' the same branch, so ScalingFactorItem is expected to be set whenever
							' ScalingItem is.
							If ActualView.GraphicalDisplay.ScalingItem IsNot Nothing Then
								ScaleFactorSection.AddToRibbonItems(ActualView.GraphicalDisplay.ScalingItem)
								ScaleFactorSection.AddToRibbonItems(ActualView.GraphicalDisplay.ScalingFactorItem)
							Else
								Dim ScalingRibbonItem = ScaleFactorSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "Scaling", VeltaNoRibbonItem.Sizes.Large, "Scale with mouse scroll", Me, cstScale, True, True, , True)
								ActualView.GraphicalDisplay.ScalingItem = ScalingRibbonItem
								Dim ScalingFactorRibbonItem = ScaleFactorSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, cstScaleFactor, VeltaNoRibbonItem.Sizes.Large, "Specify scale factor", Me, cstScaleFactor, True, , , True)
								ActualView.GraphicalDisplay.ScalingFactorItem = ScalingFactorRibbonItem
							End If
						End If
						'Ajouter format painter si selection d'objets dessinés
						If IsSelectedObjectGraphicalObject() AndAlso Not IsSelectedElementLayoutInstance() AndAlso Not IsSelectedGraphicalItemLayoutBlock() Then
							If ActualView.GraphicalDisplay.FormatPainterItem IsNot Nothing Then
								EditionSection.AddToRibbonItems(ActualView.GraphicalDisplay.FormatPainterItem)
							Else
								ActualView.GraphicalDisplay.FormatPainterItem = EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "FormatPainterSmall", VeltaNoRibbonItem.Sizes.Normal, "Format painter", Me, cstFormatPainter, True, True, , True)
							End If
						End If
						' Only the first selected item is looked at in this block. The count check
						' guards the index 0 access.
						If Not AreSelectedObjectsThumbnails() AndAlso SelectedVeltaNoUIItems.Count > 0 Then
							Dim SelectedGraphicalBlock As VeltaNoGraphicalBlock = TryCast(SelectedVeltaNoUIItems(0).SourceVeltaNoObject, VeltaNoGraphicalBlock)
							Dim SelectedConnection As VeltaNoConnection = TryCast(SelectedVeltaNoUIItems(0).SourceVeltaNoObject, VeltaNoConnection)
							Dim SelectedText As VeltaNoTextObject = TryCast(SelectedVeltaNoUIItems(0).SourceVeltaNoObject, VeltaNoTextObject)
							' The link item is shown for a nested graphical block that is not a
							' connection, for a text object, or for a cable connection. VB's Or
							' evaluates all three parts, and each part is guarded by its own
							' AndAlso.
							If (SelectedConnection Is Nothing AndAlso SelectedGraphicalBlock IsNot Nothing AndAlso Not SelectedGraphicalBlock.TopLevelParentGraphicalElement Is SelectedGraphicalBlock) Or SelectedText IsNot Nothing Or (Not SelectedConnection Is Nothing AndAlso SelectedConnection.IsCableConnection) Then
								' TryCast of Nothing gives Nothing, so in the text and cable
								' cases, where SelectedGraphicalBlock is Nothing, this check
								' passes. Only terminal junction blocks are excluded.
								If TryCast(SelectedGraphicalBlock, VeltaNoGraphicalTerminalJunction) Is Nothing Then
									Dim GraphicalBlockFunctionsSection = HomeTab.GetOrCreateSection("Graphical block functions")
									Dim LinkGraphicalBlockToWorkBlockRibbonItem = GraphicalBlockFunctionsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, cstLink, VeltaNoRibbonItem.Sizes.Large, "Link with", Me, cstLinkWith, True, True, , True)
								End If
							End If
							Dim WorkBlock As VeltaNoWorkBlock = TryCast(SelectedVeltaNoUIItems(0).SourceVeltaNoObject, VeltaNoWorkBlock)
							' Reset link needs a work block placed on a sheet whose represented
							' work object has more than one linked work block. For example, a
							' count of 2 adds the item and a count of 1 does not.
							If WorkBlock IsNot Nothing AndAlso TryCast(WorkBlock.Parent(), VeltaNoSheet) IsNot Nothing AndAlso WorkBlock.RepresentedWorkObject IsNot Nothing AndAlso WorkBlock.RepresentedWorkObject.LinkedWorkBlocks.Count > 1 Then
								Dim GraphicalBlockFunctionsSection = HomeTab.GetOrCreateSection("Graphical block functions")
								Dim LinkGraphicalBlockToWorkBlockRibbonItem = GraphicalBlockFunctionsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "UnLink", VeltaNoRibbonItem.Sizes.Large, "Reset link", Me, cstResetLink, True)
							End If
							' WorkBlock is re-read through GetSelectedWorkBlock, so this test can
							' find a work block that the direct cast of the first selected item
							' missed.
							WorkBlock = GetSelectedWorkBlock()
							'WorkBlock with Layout can be laid out on a given sheet
							If WorkBlock IsNot Nothing AndAlso TryCast(WorkBlock.Parent(), VeltaNoSheet) IsNot Nothing AndAlso WorkBlock.RepresentedWorkObject IsNot Nothing AndAlso WorkBlock.RepresentedWorkObject.ChildrenLayouts.Count > 0 Then
								Dim GraphicalBlockFunctionsSection = HomeTab.GetOrCreateSection("Graphical block functions")
								Dim LinkGraphicalBlockToWorkBlockRibbonItem = GraphicalBlockFunctionsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "LayoutReference", VeltaNoRibbonItem.Sizes.Large, "Insert layout on current sheet", Me, cstInsertLayoutRepresentationOnCurrentSheet, True, , , , "Insert layout")
							End If

						End If
						' The unlink item appears whenever at least one OPR is selected,
						' independent of the first item checks above.
						If SelectedOPRs.Count > 0 Then
							Dim GraphicalBlockFunctionsSection = HomeTab.GetOrCreateSection("Graphical block functions")
							Dim UnLinkOPRsRibbonItem = GraphicalBlockFunctionsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "UnLink", VeltaNoRibbonItem.Sizes.Large, "Unlink OPR(s)", Me, cstUnlinkOPRs)
						End If
						' Aligning needs more than one selected item, all judged graphical
						' elements. VB's And evaluates both sides.
						If AreSelectedObjectsGraphicalElements() And SelectedVeltaNoUIItems.Count > 1 Then
							EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "AlignObjectsSmall", VeltaNoRibbonItem.Sizes.Normal, "Align objects", Me, cstAlignObjects, True, True, , True)
						End If

						' Each link of the chain down to SourceVeltaNoGraphicalElement is checked
						' before TopLevelParentGraphicalObject is read on the next line.
						If MainEditorContainer.ViewTray.ActiveView IsNot Nothing AndAlso MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem IsNot Nothing AndAlso MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement IsNot Nothing Then
							' Schematic tools appear only when the top-level graphical object
							' shown in the active view has at least one connection. With zero
							' connections the tab is not requested.
							If MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.TopLevelParentGraphicalObject.ConnectionList.Count > 0 Then
								Dim SchematicToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Schematic tools")
								SchematicToolsTab.MaxLargeItemsPerColumn = 1

								Dim SchematicToolsSection = SchematicToolsTab.GetOrCreateSection("Schematic tools")
								' Stretch connections targets the session, so the action and its
								' status are shared across editors. Its status is set right after
								' it is fetched.
								Dim StretchConnectionsRibbonItem = SchematicToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "StretchConnections", VeltaNoRibbonItem.Sizes.Large, "Stretch connections", VeltaNoGlobalStuff.Session, cstStretchConnections, , True)
								SetStretchConnectionStatus(StretchConnectionsRibbonItem)
								If MoveConnectionNumberOnAxisShouldShow() Then
									Dim InsertSymbolsOnAxisRibbonItem = SchematicToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "NumbersOnAxis", VeltaNoRibbonItem.Sizes.Large, "Move connection text on axis", Me, cstMoveConnectionTextOnAxis, True, True)
								End If

								' The OPR insertion item is cached on the form. It is placed in
								' Home's Graphical block functions section, not in the Schematic
								' tools tab, even though its condition is the same.
								If OPRInsertionProcessItem IsNot Nothing Then
									Dim GraphicalBlockFunctionsSection = HomeTab.GetOrCreateSection("Graphical block functions")
									GraphicalBlockFunctionsSection.AddToRibbonItems(OPRInsertionProcessItem)
								Else
									Dim GraphicalBlockFunctionsSection = HomeTab.GetOrCreateSection("Graphical block functions")
									OPRInsertionProcessItem = GraphicalBlockFunctionsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "LinkOPRs", VeltaNoRibbonItem.Sizes.Large, "Insert and link OPRs", Me, cstLinkOPRs, , True)
								End If

								' The orient connections item is cached on the form and re-added
								' to Schematic tools on later builds.
								If OrientedConnectionsProcessItem IsNot Nothing Then
									SchematicToolsSection.AddToRibbonItems(OrientedConnectionsProcessItem)
								Else
									OrientedConnectionsProcessItem = SchematicToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "OrientedConnections", VeltaNoRibbonItem.Sizes.Large, "Orient connections", Me, cstOrientConnections, , True)
								End If
								' The external wires item lives on the session and targets it. Its
								' status is refreshed by the session after each placement.
								If VeltaNoGlobalStuff.Session.ShowExternalWiresRibbonItem IsNot Nothing Then
									SchematicToolsSection.AddToRibbonItems(VeltaNoGlobalStuff.Session.ShowExternalWiresRibbonItem)
								Else
									VeltaNoGlobalStuff.Session.ShowExternalWiresRibbonItem = SchematicToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "ShowExternalWires", VeltaNoRibbonItem.Sizes.Large, "Show external wires in dotted line", VeltaNoGlobalStuff.Session, cstShowOrHideExternalConnection)
								End If
								VeltaNoGlobalStuff.Session.SetShowExternalWiresRibbonItemStatus()
							End If
						End If

						' Layout tools are built only when the shown element is a layout block.
						If IsShownElementLayoutBlock() Then
							' This block is read from the root editor item's SourceLayoutBlock.
							' The view items further down use the displayed graphical object
							' instead.
							Dim ActualLayoutBlock As VeltaNoLayoutBlock = MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.SourceLayoutBlock
							Dim LayoutToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Layout tools")

							Dim EditLayoutSection = LayoutToolsTab.GetOrCreateSection("Layout block functions")
							' The layout functions section stacks up to three large items per
							' column.
							EditLayoutSection.MaxLargeItemsPerColumn = 3
							EditLayoutSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "LayoutElement", VeltaNoRibbonItem.Sizes.Large, "Layout element", Me, cstLayoutElement, True)
							' Laying out sub-parts is offered only when a layout instance is
							' selected. The other layout functions are added for any shown layout
							' block.
							If IsSelectedElementLayoutInstance() Then
								EditLayoutSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "LayoutAccessory", VeltaNoRibbonItem.Sizes.Large, "Layout sub-parts", Me, cstLayoutSubPart, True)
							End If
							EditLayoutSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "AddRail", VeltaNoRibbonItem.Sizes.Large, "Add rail", Me, cstAddRail, True, True, , True)
							EditLayoutSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "AddWireDuct", VeltaNoRibbonItem.Sizes.Large, "Add wire duct", Me, cstAddWireDuct, True, True, , True)
							EditLayoutSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "ElementsWithNoLayout", VeltaNoRibbonItem.Sizes.Large, "Show elements that can't be laid out.", Me, cstShowElementsWithNoLayout, True, , , , "Parts with no layout")
							EditLayoutSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "TransferOnOtherLayout", VeltaNoRibbonItem.Sizes.Large, "Transfer to other layout", Me, cstTransferOnOtherLayout)
							EditLayoutSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "LayoutFromCatalogue", VeltaNoRibbonItem.Sizes.Large, "Add part from catalogue", Me, cstAddPartFromCatalogue, True, , , , )

							Dim LayoutToolsBlockSection = LayoutToolsTab.GetOrCreateSection("Layout block views")
							Dim ClearanceSection = LayoutToolsTab.GetOrCreateSection("Layout clearance")

							' DirectCast assumes the displayed graphical object is a
							' VeltaNoLayoutBlock and throws otherwise.
							' IsShownElementLayoutBlock above is the guard this relies on.
							Dim ActualLayoutBlockObject As VeltaNoLayoutBlock = DirectCast(MainEditorContainer.ViewTray.GetDisplayedGraphicalObject(), VeltaNoLayoutBlock)
							' The three layer view items are stored on the layout block object and
							' target it. They are created together and their statuses are set only
							' on creation; later builds re-add the same three items unchanged.
							If ActualLayoutBlockObject.MainViewRibbonItem Is Nothing Then
								ActualLayoutBlockObject.MainViewRibbonItem = LayoutToolsBlockSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "LayoutMainView", VeltaNoRibbonItem.Sizes.Large, "Activate main view", ActualLayoutBlockObject, cstMainviewLayerFromRibbonItem, , True, , , "Main view")
								ActualLayoutBlockObject.BackgroundViewRibbonItem = LayoutToolsBlockSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "LayoutBackgroundView", VeltaNoRibbonItem.Sizes.Large, "Activate background view", ActualLayoutBlockObject, cstBackgroundLayerFromRibbonItem, , True, , , "Background view")
								ActualLayoutBlockObject.DrillHolePatternViewRibbonItem = LayoutToolsBlockSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "DrillHolePattern", VeltaNoRibbonItem.Sizes.Large, "Activate drill hole pattern view", ActualLayoutBlockObject, cstDrillHolePatternLayerFromRibbonItem, , True, , , "Cutout view")
								ActualLayoutBlockObject.SetLayoutViewItemsStatus()
							Else
								LayoutToolsBlockSection.AddToRibbonItems(ActualLayoutBlockObject.MainViewRibbonItem)
								LayoutToolsBlockSection.AddToRibbonItems(ActualLayoutBlockObject.BackgroundViewRibbonItem)
								LayoutToolsBlockSection.AddToRibbonItems(ActualLayoutBlockObject.DrillHolePatternViewRibbonItem)
							End If
							' The clearance item lives on the session, so every editor shows and
							' toggles the same item.
							If VeltaNoGlobalStuff.Session.DisplayLayoutBlockClearanceRibbonItem Is Nothing Then
								VeltaNoGlobalStuff.Session.DisplayLayoutBlockClearanceRibbonItem = ClearanceSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "Clearance", VeltaNoRibbonItem.Sizes.Large, "Display parts clearance", Me, cstDisplayOrHideClearance, , True, , , "Parts clearance")
							Else
								ClearanceSection.AddToRibbonItems(VeltaNoGlobalStuff.Session.DisplayLayoutBlockClearanceRibbonItem)
							End If
							' Clearance is hidden when the layout block has no child layout
							' instances and shown otherwise. It is also shown when
							' ActualLayoutBlock is Nothing. For example, a block with 0 instances
							' hides it, and one with 4 shows it.
							If ActualLayoutBlock IsNot Nothing AndAlso ActualLayoutBlock.ChildrenLayoutInstances.Count = 0 Then
								VeltaNoGlobalStuff.Session.DisplayLayoutBlockClearanceRibbonItem.Displayed = False
							Else
								VeltaNoGlobalStuff.Session.DisplayLayoutBlockClearanceRibbonItem.Displayed = True
							End If


							' Specify position is offered only when the selected row is a layout
							' instance.
							If IsSelectedRowLayoutInstance() Then
								Dim PositioningLayoutInstanceSection = LayoutToolsTab.GetOrCreateSection("Positioning")
								PositioningLayoutInstanceSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "SpecifyPosition", VeltaNoRibbonItem.Sizes.Large, "Specify position", Me, cstSpecifyPosition, True)
							End If

							' The If operator evaluates only the chosen branch, so index 0 is read
							' only when something is selected.
							Dim SelectedLayoutInstance As VeltaNoLayoutInstance = If(SelectedVeltaNoUIItems.Count > 0, TryCast(SelectedVeltaNoUIItems(0).SourceVeltaNoObject, VeltaNoLayoutInstance), Nothing)
							If SelectedLayoutInstance IsNot Nothing Then
								Dim LayoutLinkSection = LayoutToolsTab.GetOrCreateSection("Link with")
								Dim LinkLayoutInstanceRibbonItem = LayoutLinkSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, cstLink, VeltaNoRibbonItem.Sizes.Large, "Link with", Me, cstLinkWith, True, True, , True)

								' For a selected layout instance, the rotate items are also
								' requested in the Edition section, whether or not
								' CheckForRotateEnable allowed them earlier.
								EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "Flip90Left", VeltaNoRibbonItem.Sizes.Normal, "Rotate 90 left", Me, cstRotate90Left, True, )
								EditionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "Flip90Right", VeltaNoRibbonItem.Sizes.Normal, "Rotate 90 right", Me, cstRotate90Right, True, )
							End If

							' Unlink is placed in the same Link with section and uses the same
							' cstLink image as the link item, but calls cstUnlinkLayoutInstances.
							If AreSelectedElementsLinkedLayoutInstances() Then
								Dim LayoutLinkSection = LayoutToolsTab.GetOrCreateSection("Link with")
								Dim UnLinkLayoutInstanceRibbonItem = LayoutLinkSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, cstLink, VeltaNoRibbonItem.Sizes.Large, "Unlink", Me, cstUnlinkLayoutInstances, True, True, , True)
							End If

							Dim LayoutDimensionSection = LayoutToolsTab.GetOrCreateSection("Set dimension")
							' The contour and dimension items target the layout block itself, not
							' this form.
							Dim LayoutDrawContourRibbonItem = LayoutDimensionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "DrawContour", VeltaNoRibbonItem.Sizes.Large, "Show layout contour line.", ActualLayoutBlock, cstDrawContour, True)
							' Toggled is set only when DrawContour is true. Otherwise the item
							' keeps whatever status it was created or fetched with.
							If ActualLayoutBlock.DrawContour Then LayoutDrawContourRibbonItem.Status = VeltaNoRibbonItem.Statuses.Toggled

							Dim LayoutDimensionRibbonItem = LayoutDimensionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "ShowDimensions", VeltaNoRibbonItem.Sizes.Large, "Show dimensions", ActualLayoutBlock, cstShowDimensions, True, True)
							' The layout block sets the dimension item's status itself.
							ActualLayoutBlock.SetShowDimensionItemStatus(LayoutDimensionRibbonItem)


							If ActualLayoutBlock.ParentLocation IsNot Nothing Then
								' Setting the dimension from content is offered only when the
								' top-most location's FilePath is blank after Trim. A path of only
								' spaces counts as blank.
								If ActualLayoutBlock.ParentLocation.TopMostLocation.FilePath.Trim = "" Then
									Dim LayoutContentDimensionRibbonItem = LayoutDimensionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "SetLayoutDimension", VeltaNoRibbonItem.Sizes.Large, "Set layout dimension based on content.", Me, cstSetLayoutDimension, True)
								End If
							End If
							' Spacing needs at least two selected graphical objects, since one
							' item cannot be spaced against anything.
							If SelectedGraphicaObjects.Count > 1 Then
								Dim SpacingObjectsSection = LayoutToolsTab.GetOrCreateSection("Spacing")
								SpacingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "SpaceHorizontally", VeltaNoRibbonItem.Sizes.Large, "Space selected elements horizontally.", Me, cstSpaceHorzontally, True)
								SpacingObjectsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "SpaceVertically", VeltaNoRibbonItem.Sizes.Large, "Space selected elements vertically.", Me, cstSpaceVertically, True)
							End If
							Dim LayoutRepresentationSection = LayoutToolsTab.GetOrCreateSection("Layout representation")
							LayoutRepresentationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstLayoutReference, VeltaNoRibbonItem.Sizes.Large, "Insert layout on sheet", Me, cstInsertLayoutRepresentation, True, , , , "Insert layout")

							Dim PinOutAttributesSection = LayoutToolsTab.GetOrCreateSection("Pin-out attributes")
							PinOutAttributesSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "AddPinOutAttribute", VeltaNoRibbonItem.Sizes.Large, "Add pin-out attribute", Me, cstAddPinOutAttribute, True)

							' The Pin-out info tab gets an add attribute item with the same image
							' and tooltip, but it calls cstAddPinOutAttributeFromPinOutInfoTab.
							Dim PinOutTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Pin-out info")
							Dim PinOutInfoAttributesSection = PinOutTab.GetOrCreateSection("Pin-out attributes")
							PinOutInfoAttributesSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "AddPinOutAttribute", VeltaNoRibbonItem.Sizes.Large, "Add pin-out attribute", Me, cstAddPinOutAttributeFromPinOutInfoTab, True)

						End If

						' Connector pins and a connector both lead to the same connector table
						' item.
						If AreSelectedObjectGraphicalConnectorPins() Then
							Dim OpenTableViewRibbonItem = HomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "ConnectorPinTable", VeltaNoRibbonItem.Sizes.Large, "Open connector table view", Me, cstOpenConnectorTableView, , , , , "Connector table")
						End If
						If IsSelectedObjectConnector() Then
							Dim OpenTableViewRibbonItem = HomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "ConnectorPinTable", VeltaNoRibbonItem.Sizes.Large, "Open connector table view", Me, cstOpenConnectorTableView, , , , , "Connector table")
						End If


						' Selected terminal junctions get the terminal strip view item.
						If AreSelectedObjectGraphicalTerminalJunctions() Then
							Dim OpenTableViewRibbonItem2 = HomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "ViewTerminalStrip", VeltaNoRibbonItem.Sizes.Large, "Open terminal strip view", Me, cstOpenTerminalStripView)
						End If
						If AreSelectedObjectGraphicalTerminalJunctions() Then
							Dim OpenTableViewRibbonItem2 = HomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "ViewTerminalStrip", VeltaNoRibbonItem.Sizes.Large, "Open terminal strip view", Me, cstOpenTerminalStripView)
							' Making it the double-click item here takes priority over the
							' fallback near the end, which runs only while
							' RibbonItemToCallForDoubleClick is still Nothing.
							UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick = OpenTableViewRibbonItem2
						End If
						' A selected terminal strip header also gets the strip view item and makes
						' it the double-click action.
						If IsSelectedObjectTerminalStripHeader Then
							Dim OpenTableViewRibbonItem2 = HomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "ViewTerminalStrip", VeltaNoRibbonItem.Sizes.Large, "Open terminal strip view", Me, cstOpenTerminalStripView)
							UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick = OpenTableViewRibbonItem2
						End If

						' The wire list item appears only when GetSelectedCable finds a cable.
						Dim SelectedCable As VeltaNoCable = GetSelectedCable()
						If SelectedCable IsNot Nothing Then
							Dim OpenCablesWishListRibbonItem = HomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "WireList", VeltaNoRibbonItem.Sizes.Large, "Open Cable's wire list view", Me, cstOpenWireListView, , , , , "Cable's wire list")
						End If

						' I/O generation items are left out as soon as any unassigned I/O is
						' selected. Otherwise they need a work block that is neither the root
						' object nor a PLC I/O.
						If GetSelectedUnassignedIOs().Count = 0 Then
							If IsSelectedObjectWorkBlock AndAlso Not IsSelectedObjectRootObject() AndAlso Not IsSelectedGraphicalItemPLCIO() Then
								Dim IOMAnagementTab = UIMenuAndRibbonTemplate.GetOrCreateTab("I/O management")
								' The I/O management tab holds one large item per column.
								IOMAnagementTab.MaxLargeItemsPerColumn = 1

								Dim GenerateSection = IOMAnagementTab.GetOrCreateSection("I/O generation")


								Dim AutoInsertCommonsNodeRibbonItem = GenerateSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "AutoInsertCommons", VeltaNoRibbonItem.Sizes.Large, "Insert commons", Me, cstAutoInsertCommons, True)
								Dim AssignIOsToPLCModuleRibbonItem = GenerateSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "AssignIOsToPLCModule", VeltaNoRibbonItem.Sizes.Large, "Assign I/Os to device", Me, cstAssignIOsToPLCModule, True)
								Dim AddChannelsToBlockRibbonItem = GenerateSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "AddChannelToBlock", VeltaNoRibbonItem.Sizes.Large, "Add channels to block", Me, cstAddChannelsToBlock, True)


							End If
						End If

						' A PLC I/O selection gets the single-channel assign item in its own PLC
						' Section, instead of the generation items above.
						If IsSelectedGraphicalItemPLCIO() Then
							Dim IOMAnagementTab = UIMenuAndRibbonTemplate.GetOrCreateTab("I/O management")
							IOMAnagementTab.MaxLargeItemsPerColumn = 1

							Dim PLCSection = IOMAnagementTab.GetOrCreateSection("PLC Section")

							Dim AssignSingleIORibbonItem = PLCSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "AssignSingleIO", VeltaNoRibbonItem.Sizes.Large, "Assign I/O to channel", Me, cstAssignIo, True)

						End If
					End If
				End If

			End If

			' The Drawing tab's tutorial item is added whenever the active tab is a graphical
			' element, regardless of the selection tests nested above.
			Dim TutorialSection = VeltaNoElementDrawingTab.GetOrCreateSection("Tutorial")
			TutorialSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "Tutorial", VeltaNoRibbonItem.Sizes.Large, "Access Drawing tools tutorial", Me, cstAccessDrawingToolsTutorial)
		End If

		' Connector pin and cable wire swaps share the Process functions section on Home.
		If AreSelectedObjectsConnectorPins() Then
			Dim SwapConnectorPinsSection = HomeTab.GetOrCreateSection("Process functions")
			SwapConnectorPinsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "SwapConnectorPins", VeltaNoRibbonItem.Sizes.Large, "Swap connector pins", Me, cstSwapConductives)
		End If

		If AreSelectedObjectsCableWire() Then
			Dim SwapCableWiresSection = HomeTab.GetOrCreateSection("Process functions")
			SwapCableWiresSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "SwapCableWires", VeltaNoRibbonItem.Sizes.Large, "Swap wires", Me, "SwapCableWires")
		End If

		' I/Os of the I/O list that no PLC holds yet: their schematics are generated.
		If SelectedVeltaNoUIItems.Count > 0 AndAlso AreSelectedItemsPendingIOs() Then
			' The tab and section are fetched or created in one chain. This is the only item here
			' with MulipleCallersStatuses.Allowed.
			UIMenuAndRibbonTemplate.GetOrCreateTab("I/O management").GetOrCreateSection("I/O generation").GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "GeneratePLCSchematics", VeltaNoRibbonItem.Sizes.Large, "Generate PLC schematics", Me, cstGeneratePLCSchematics)
		End If

		' A thumbnail selection gets the insert symbols on axis item instead of the drawing
		' creation tools skipped above.
		If AreSelectedObjectsThumbnails() Then
			Dim SelectedConnectionPointHolderSection = HomeTab.GetOrCreateSection("Insert symbols on axis")
			If SymbolsOnAxisItem Is Nothing Then
				' The new item is stored in _SymbolsOnAxisItem. Later builds re-add whatever
				' SymbolsOnAxisItem returns.
				_SymbolsOnAxisItem = SelectedConnectionPointHolderSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, False, "SymbolsOnAxis", VeltaNoRibbonItem.Sizes.Large, "Insert Symbols on axis", Me, cstInsertSymbolsOnAxis, True, True)
			Else
				SelectedConnectionPointHolderSection.AddToRibbonItems(SymbolsOnAxisItem)
			End If
		End If
		'Get other objects specific ribbon template
		For Each SelectedVeltaNoUiItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
			' Each selected UI item then extends the same template with its own items, so
			' these come after everything the form added above. DirectCast requires every
			' selected UI item to implement IVeltaNoMenuCaller, otherwise it throws
			' InvalidCastException.
			UIMenuAndRibbonTemplate = DirectCast(SelectedVeltaNoUiItem, IVeltaNoMenuCaller).GetRibbonTemplate(UIMenuAndRibbonTemplate)
		Next

		' Save all targets the session and is added on every build that gets past the container
		' check, after the selected items' templates.
		Dim WorkObjectFunctionsSection = HomeTab.GetOrCreateSection("Work object functions")
		Dim SaveAllRibbonItem = WorkObjectFunctionsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "SaveAll", VeltaNoRibbonItem.Sizes.Large, "Save all", VeltaNoGlobalStuff.Session, cstSaveAll)

		' Connection creation items come after the selected items' contributions, so this section
		' may join a Connection tools tab that already has sections.
		If IsSelectedObjectConnection() Then
			Dim ConnectionToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Connection tools")
			Dim ConnectionCreationToolsSection = ConnectionToolsTab.GetOrCreateSection("Connection creaton tools")
			ConnectionCreationToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstCreateNewConnection, VeltaNoRibbonItem.Sizes.Large, "Create new connection", Me, cstCreateNewConnection)
			' Moving the section to index 0 makes connection creation the first section of the
			' tab, ahead of any sections that were already there.
			ConnectionToolsTab.MoveSection(ConnectionCreationToolsSection, 0)
		End If

		Dim ExplorerRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall(cstExplore)

		' The fallback is asked only when no double-click item was set earlier, either by the
		' terminal strip items above or by a selected item's own template.
		If UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick Is Nothing Then
			UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick = GetRibbonItemToCallOnDoubleClick(UIMenuAndRibbonTemplate)
		End If

		' Insert list block requires the tree view to be shown in the active view and its root row
		' to come from a work object.
		If MainEditorContainer.ViewTray.ActiveView IsNot Nothing AndAlso MainEditorContainer.ViewTray.ActiveView.TreeViewShown Then
			Dim SheetContainerObject As VeltaNoWorkObject = TryCast(MainEditorContainer.ViewTray.ActiveView.TreeView.RootRow.SourceVeltaNoObject, VeltaNoWorkObject)

			If SheetContainerObject IsNot Nothing Then
				' The root object must have an explorer query named "Sheets" before the executed
				' queries are examined.
				If Not SheetContainerObject.RootObject Is Nothing AndAlso SheetContainerObject.RootObject.ExplorerQueries().ContainsKey("Sheets") Then
					' The item is added once, for the first executed query that has rows. For
					' example, with queries of 0 and 3 rows, the second adds the item and the loop
					' exits.
					For Each ExecutedQuery As VeltaNoGridRowExecutedQuery In MainEditorContainer.ViewTray.ActiveView.TreeView.RootRow.ExecutedQueries
						If ExecutedQuery.Rows.Count > 0 Then
							Dim GridFunctionSection = HomeTab.GetOrCreateSection("Grid functions")
							GridFunctionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "InsertListBlock", VeltaNoRibbonItem.Sizes.Large, "Insert list block", Me, VeltaNoGridRow.cstInsertListBlock)
							Exit For
						End If
					Next
				End If
			End If
		End If

		If CanSelectedObjectSplit() Then
			Dim GridFunctionSection As VeltaNoRibbonTabSection
			Dim SpliltListBlockRibbonItem As VeltaNoRibbonItem = Nothing
			' The Boolean Select Case picks the tab. A terminal strip header gets the split item
			' in Terminal strip tools, and anything else gets it in Home's Grid functions, the
			' same section as the list block item.
			Select Case IsSelectedObjectTerminalStripHeader()
				Case True
					Dim TerminalStripToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab(TabTerminalStripTools)
					GridFunctionSection = TerminalStripToolsTab.GetOrCreateSection("Grid functions")
					SpliltListBlockRibbonItem = GridFunctionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "SplitTerminalStrip", VeltaNoRibbonItem.Sizes.Large, "Split Terminal Strip Layout View", Me, cstSplitListBlock, True, True, , True)
				Case Else
					GridFunctionSection = HomeTab.GetOrCreateSection("Grid functions")
					SpliltListBlockRibbonItem = GridFunctionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstSplitListBlock, VeltaNoRibbonItem.Sizes.Large, "Split list block", Me, cstSplitListBlock, True, True, , True)
			End Select

		End If

		' A terminal strip shown in the view takes precedence over a selected one. The selected
		' strip is only a fallback.
		Dim ActualTerminalStrip As VeltaNoTerminalStrip = GetShownTerminalStrip()
		If ActualTerminalStrip Is Nothing Then ActualTerminalStrip = GetSelectedTerminalStrip()
		If ActualTerminalStrip IsNot Nothing Then
			Dim TerminalStripToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab(TabTerminalStripTools)
			Dim DisplayFilterToolsSection = TerminalStripToolsTab.GetOrCreateSection("Connectivity display filter")
			' The display filter items target the strip object, so toggling changes that strip's
			' settings rather than the form's.
			Dim ShowTBDTerminalStripItem As VeltaNoRibbonItem = DisplayFilterToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, False, "FilterOnTBD", VeltaNoRibbonItem.Sizes.Large, "Show unresolved connectivity info.", ActualTerminalStrip, "ShowOrHideUnresolvedConnectivityInfo", True)
			If ActualTerminalStrip.ShowUnresolvedConnectivityInfo Then ShowTBDTerminalStripItem.Status = VeltaNoRibbonItem.Statuses.Toggled

			Dim ShowNC As VeltaNoRibbonItem = DisplayFilterToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, False, "ShowNotConnected", VeltaNoRibbonItem.Sizes.Large, "Show '(N/C)' for not connected.", ActualTerminalStrip, cstShowOrHideNCForNotConnected, True)
			Dim ShowNCForcedTerminalStripItem As VeltaNoRibbonItem
			' The forced N/C item is offered only while N/C is shown for not connected. Its toggle
			' state comes from the session, not from the strip, and its target is this form.
			If ActualTerminalStrip.ShowNCForNotConnected Then
				ShowNC.Status = VeltaNoRibbonItem.Statuses.Toggled
				ShowNCForcedTerminalStripItem = DisplayFilterToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, False, "ShowForcedNotConnected", VeltaNoRibbonItem.Sizes.Large, "Show '*(N/C)' for forced not connected.", Me, cstShowOrHideForcedNC, True)
				If VeltaNoGlobalStuff.Session.ShowTerminalForcedNC Then ShowNCForcedTerminalStripItem.Status = VeltaNoRibbonItem.Statuses.Toggled
			End If


			' The terminal strip layout item is added whenever a strip was found, whatever its
			' filter settings are.
			Dim LayoutTerminalStripSection = TerminalStripToolsTab.GetOrCreateSection("Lay out")
			Dim LayoutTerminalStripItem = LayoutTerminalStripSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "TerminalStripLayout", VeltaNoRibbonItem.Sizes.Large, "Lay out terminal strip", Me, cstLayoutTerminalStrip)
		End If
		' The Pin-out info tab here may already exist from the layout tools block, in which case
		' the Pin-out section is added next to its attribute section.
		If ShouldDisplayPinOutOptions() Then
			Dim PinOutTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Pin-out info")
			Dim PinOutSection = PinOutTab.GetOrCreateSection("Pin-out")
			PinOutSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "PinOutTableBlock", VeltaNoRibbonItem.Sizes.Large, "Insert pin-out table for selected item", Me, cstInsertPinOutTable)
			PinOutSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "PinOutBlock2", VeltaNoRibbonItem.Sizes.Large, "Insert pin-out block for selected item", Me, cstInsertInsertPinOutBlock)

		End If


		' The sub-diagram section on Home appears only when AreSelectedObjectsSystemSubDiagram
		' returns true.
		If AreSelectedObjectsSystemSubDiagram() Then
			Dim SubDiagramSection = HomeTab.GetOrCreateSection("Sub-Diagram section")
			SubDiagramSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstInsertSystemSubSchematic, VeltaNoRibbonItem.Sizes.Large, "Insert system's sub-schematic", Me, cstInsertSystemSubSchematic, True, , , True)

		End If
		If AreSelectedRowsLayoutBlocks() Then
			' DirectCast assumes the first selected row is a VeltaNoLayoutBlock, as
			' AreSelectedRowsLayoutBlocks has just checked. Insertion is withheld when its
			' parent work object is the root object.
			Dim ActualLayoutBlock As VeltaNoLayoutBlock = DirectCast(SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, VeltaNoLayoutBlock)
			If Not ActualLayoutBlock.ParentWorkObject.IsRootObject Then
				Dim SchematicToolsSection = HomeTab.GetOrCreateSection("Layout representation")
				SchematicToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstLayoutReference, VeltaNoRibbonItem.Sizes.Large, "Insert layout on sheet", Me, cstInsertLayoutRepresentation, True, , , , "Insert layout")
			End If
		Else
			' Open layout view is considered only when the selected rows are not layout blocks.
			If SelectedWorkObjectHasLayout() Then
				Dim OpenLayoutRibbonItem = HomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "ViewLayout", VeltaNoRibbonItem.Sizes.Large, "Open layout view", Me, cstOpenLayoutView, , , , , )
			End If
		End If

		' Connection point tools depend on how many connection points are selected.
		Dim SelectedConnectionPoints As VeltaNoDictionary = GetSelectedConnectionPoints()

		' More than one point gives the group item, and exactly two also give the three contact
		' definitions. For example, 3 points give only the group item, and 2 give the group item
		' plus NO, NC and PWR-NO.
		If SelectedConnectionPoints.Count > 1 Then
			Dim ConnectionPointsToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Drawing")
			Dim ConnectionPointsSection = ConnectionPointsToolsTab.GetOrCreateSection(SectionConnectionPointsTools)
			Dim GroupConnectionPointsRibbonItem = ConnectionPointsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, cstGroupConnectionPoints, VeltaNoRibbonItem.Sizes.Large, "Group connection points together", Me, cstGroupConnectionPoints, True)
			If SelectedConnectionPoints.Count = 2 Then
				Dim AddNOContactRibbonItem = ConnectionPointsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "AddNOContact", VeltaNoRibbonItem.Sizes.Large, "Define as NO contact", Me, cstCreateNoContact, True)
				Dim AddNCContactRibbonItem = ConnectionPointsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "AddNCContact", VeltaNoRibbonItem.Sizes.Large, "Define as NC contact", Me, cstCreateNcContact, True)
				Dim AddPWRNOContactRibbonItem = ConnectionPointsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "AddPWRNOContact", VeltaNoRibbonItem.Sizes.Large, "Define as PWR-NO contact", Me, cstCreatePwrNoContact, True)
			End If
		End If

		' The PLC editor generator extends the template after everything above. Its returned
		' template replaces the local reference.
		UIMenuAndRibbonTemplate = PLCEditorRibbonGenerator.GetRibbonTemplate(UIMenuAndRibbonTemplate)
		' The catalogue tab is moved to the end at this point, after the PLC generator and before
		' the tabs below are requested.
		UIMenuAndRibbonTemplate.PositionTabLast("Catalogue tools")

		Dim CatalogueToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Catalogue tools")


		Dim ClassToolsSection = CatalogueToolsTab.GetOrCreateSection("Class tools")
		' The catalogue class tools are arranged two large items per column.
		ClassToolsSection.MaxLargeItemsPerColumn = 2
		ClassToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstOpenClass, VeltaNoRibbonItem.Sizes.Large, "Open catalogue class", Me, cstOpenClass)

		' Exploring a class is offered for a selected work block or work object. OrElse skips the
		' second test when the first is true.
		If IsSelectedObjectWorkBlock() OrElse IsSelectedObjectWorkObject() Then ClassToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstExploreClass, VeltaNoRibbonItem.Sizes.Large, "Explore selected element's class", Me, cstExploreClass)

		If MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then
			' Class editing items appear only when the active view's root object is a
			' VeltaNoClass. They target that class, not this form.
			Dim ActiveClass As VeltaNoClass = TryCast(MainEditorContainer.ViewTray.ActiveView.RootObject, VeltaNoClass)
			If ActiveClass IsNot Nothing Then

				Dim ClassToolSection = CatalogueToolsTab.GetOrCreateSection("Class tool")
				ClassToolSection.MaxLargeItemsPerColumn = 3
				ClassToolSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "DefineIcon", VeltaNoRibbonItem.Sizes.Large, "Define class icon", ActiveClass, cstDefineIcon, True)
				ClassToolSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "CreatePropertyDefinition", VeltaNoRibbonItem.Sizes.Large, "Create property definition", ActiveClass, cstCreatePropertyDefinition, True)
				ClassToolSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "MergeClasses", VeltaNoRibbonItem.Sizes.Large, "Merge a class with selected class.", ActiveClass, cstMergeClasses, True)
			End If
		End If

		Dim PartSection = CatalogueToolsTab.GetOrCreateSection("Part section")
		' The part items are fixed: they do not depend on the selection.
		PartSection.MaxLargeItemsPerColumn = 2
		PartSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "AddComponentLarge", VeltaNoRibbonItem.Sizes.Large, "Add new catalogue part", Me, cstCreateNewComponent, , , , )
		PartSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "OpenComponent", VeltaNoRibbonItem.Sizes.Large, "Open catalogue part", Me, cstOpenCataloguePart, , , , )
		PartSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "CatalogueLarge", VeltaNoRibbonItem.Sizes.Large, "Browse class catalogue content", Me, cstBrowseClassCatalogue, , , , )
		PartSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "ImportPackageToCatalogue", VeltaNoRibbonItem.Sizes.Large, "Import packaged part to catalogue.", Me, cstImportPackagedPartToCatalogue, , , , )

		Dim ManufacturerSection = CatalogueToolsTab.GetOrCreateSection("Manufacturer list")
		ManufacturerSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "ManufacturerList", VeltaNoRibbonItem.Sizes.Large, "Edit manufacturers list", Me, cstEditManufacturersList, , , , )


		Dim CatalogTutorialSection = CatalogueToolsTab.GetOrCreateSection("Tutorial")
		CatalogTutorialSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "Tutorial", VeltaNoRibbonItem.Sizes.Large, "Access Catalogue tools tutorial", Me, cstAccessCatalogueToolsTutorial)

		' Delete setting targets the selected class setting itself with the "DeleteSetting" call.
		' It is shown only when a setting is selected.
		Dim SelectedClassSetting = GetSelectedClassSetting()
		If SelectedClassSetting IsNot Nothing Then
			Dim DeleteSectionSetting = CatalogueToolsTab.GetOrCreateSection("Delete Setting")
			DeleteSectionSetting.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "DeleteSetting", VeltaNoRibbonItem.Sizes.Large, "Delete setting", SelectedClassSetting, "DeleteSetting")
		End If

		Dim TutorialsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Tutorials/Support")
		' The tutorials tab holds one large item per column.
		TutorialsTab.MaxLargeItemsPerColumn = 1
		Dim WelcomeSection = TutorialsTab.GetOrCreateSection("Tutorials")
		WelcomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "GettingStarted", VeltaNoRibbonItem.Sizes.Large, "Get started", Me, cstAccessGetStartedTutorials, , , , , )
		WelcomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "GettingBetter", VeltaNoRibbonItem.Sizes.Large, "Get better", Me, cstAccessGetBetterTutorials, , , , )
		WelcomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "SuperHero", VeltaNoRibbonItem.Sizes.Large, "Get flying", Me, cstAccessGetFlyingTutorials, , , , )

		Dim AllTutorialsSection = TutorialsTab.GetOrCreateSection("All tutorials")
		AllTutorialsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "ListAllTutorials", VeltaNoRibbonItem.Sizes.Large, "Show all tutorials", Me, cstAccessAllTutorials, , , , )

		Dim ForumsSection = TutorialsTab.GetOrCreateSection("Forum")
		ForumsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "Forum", VeltaNoRibbonItem.Sizes.Large, "Reach the VeltaNo Forum", Me, cstAccessForums, , , , )

		Dim QuickTourSection = TutorialsTab.GetOrCreateSection("Welcome window")
		QuickTourSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "QuickTourIcon", VeltaNoRibbonItem.Sizes.Large, "Display welcome window.", Me, cstDisplayWelcomeWindow)

		' A selected library gets open and clean unused blocks items on Home.
		If IsSelectedObjectLibrary() Then
			Dim OpenEditabledSection = HomeTab.GetOrCreateSection("Open library")
			Dim OpenEditableLibrary = OpenEditabledSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, cstOpenLibrary, VeltaNoRibbonItem.Sizes.Large, "Open library", Me, cstOpenLibrary)
			OpenEditabledSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "DeleteIcon", VeltaNoRibbonItem.Sizes.Large, "Clean unused blocks", Me, cstCleanUnusedBlocks)
		End If

		' Open block needs a non-root selection whose graphical object has a FilePath that is not
		' blank after Trim.
		If Not IsSelectedObjectRootObject() Then
			Dim SelectedGraphicalObject As VeltaNoGraphicalObject = GetSelectedGraphicalObject()
			If SelectedGraphicalObject IsNot Nothing AndAlso SelectedGraphicalObject.FilePath.Trim <> "" Then
				Dim OpenEditableObjectSection = HomeTab.GetOrCreateSection("Edit block")
				Dim OpenEditableGraphicalObject = OpenEditableObjectSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "OpenBlock2", VeltaNoRibbonItem.Sizes.Large, "Open block", Me, cstOpenEditableGraphicalObject)
			End If
		End If

		Dim ImportExportTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Import/Export")
		' The Import/Export tab holds one large item per column, with DWG or DXF import in its
		' only section here.
		ImportExportTab.MaxLargeItemsPerColumn = 1
		Dim ImportExportSection = ImportExportTab.GetOrCreateSection("DWG/DXF")
		ImportExportSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "ImportDwgDxf", VeltaNoRibbonItem.Sizes.Large, "Import DWG or DXF drawing.", Me, cstImportDwgOrDxf)

		' With the second argument, the lookup can return Nothing. The tutorials section is added
		' only to a Terminal strip tools tab that already exists, and no new tab is created here.
		Dim TerminalStripToolsTab2 = UIMenuAndRibbonTemplate.GetRibbonTabByName(TabTerminalStripTools, True)
		If TerminalStripToolsTab2 IsNot Nothing Then
			Dim TerminalStripTutorialsSection = TerminalStripToolsTab2.GetOrCreateSection("Tutorials")
			TerminalStripTutorialsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "Tutorial", VeltaNoRibbonItem.Sizes.Large, "Access Terminal strip tutorials.", Me, cstAccessTerminalStipTutorials)
		End If

		' The print tutorials follow the same rule: they are added only when a print tab is
		' already in the template.
		Dim PrintTab = UIMenuAndRibbonTemplate.GetRibbonTabByName(TabPrint, True)
		If PrintTab IsNot Nothing Then
			Dim PrintTutorialsSection = PrintTab.GetOrCreateSection("Tutorials")
			PrintTutorialsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, "Tutorial", VeltaNoRibbonItem.Sizes.Large, "Access printing tutorial.", Me, cstAccessPrintingTutorial)
		End If

		' Quick setup is offered only when the session itself is selected.
		If IsSelectedObjectSession() Then
			Dim QuickFixSection = HomeTab.GetOrCreateSection("Quick setup")
			Dim VeltaNoQuickSetupRibbonItem = QuickFixSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.NonSpecific, True, "QuickSetupLarge", VeltaNoRibbonItem.Sizes.Large, "Run quick setup.", Me, cstRunQuickSetup)
		End If


		Dim SelectedLibraryConnection = GetSingleSelectedConnectionFromLibrary()

		' Resetting connection text positions needs a single connection selected from a library
		' and at least one opened work object.
		If SelectedLibraryConnection IsNot Nothing Then
			If VeltaNoGlobalStuff.Session.OpenedWorkObjects.Count > 0 Then
				Dim ConnectionToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Connection tools")
				Dim ConnectionCreationToolsSection = ConnectionToolsTab.GetOrCreateSection("Reset connection positions")
				ConnectionCreationToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, cstResetConnectionPositions, VeltaNoRibbonItem.Sizes.Large, "Reset connection texts positions", Me, cstResetConnectionPosition, True, , , )
			End If
		End If

		' The mass-upload section appears only while the session reports that the on-line
		' catalogue content file is present.
		If VeltaNoGlobalStuff.Session.IsOnLineCatalogueContentFilePresent Then
			Dim OnLineUploadSection = HomeTab.GetOrCreateSection("On-line catalogue mass-upload")
			Dim OnLineCatalogueRibbonItem = OnLineUploadSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Specific, True, cstOnLineCatalogueModule, VeltaNoRibbonItem.Sizes.Large, "On-line catalogue mass-upload", Me, cstOnLineCatalogueMassUpload)
		End If

		Dim AutomaticRenumberingTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
		Dim SelectedVeltaNoUIItemsAutomaticNumberingSection = AutomaticRenumberingTab.GetSectionByName("Selected Items renumbering process")
		' Removing and re-adding a section moves it behind the tab's other sections.
		If SelectedVeltaNoUIItemsAutomaticNumberingSection IsNot Nothing Then
			AutomaticRenumberingTab.Sections.Remove(SelectedVeltaNoUIItemsAutomaticNumberingSection)
			AutomaticRenumberingTab.Sections.Add(SelectedVeltaNoUIItemsAutomaticNumberingSection)
		End If
		' The Freeze/Thaw tags section is moved after the renumbering section, if it exists.
		Dim FreezeTagSection = AutomaticRenumberingTab.GetSectionByName("Freeze/Thaw tags")
		If FreezeTagSection IsNot Nothing Then
			AutomaticRenumberingTab.Sections.Remove(FreezeTagSection)
			AutomaticRenumberingTab.Sections.Add(FreezeTagSection)
		End If

		' GetOrCreateSection makes sure the modification state section exists. Moving it last
		' leaves the tab ending with renumbering, freeze/thaw and modification state, in that
		' order.
		Dim ModificationSection = AutomaticRenumberingTab.GetOrCreateSection("Modififcation state")
		If ModificationSection IsNot Nothing Then
			AutomaticRenumberingTab.Sections.Remove(ModificationSection)
			AutomaticRenumberingTab.Sections.Add(ModificationSection)
		End If

		' The returned template holds every contribution made above, and it is the same object
		' assigned to FormRibbon when no template was passed in.
		Return UIMenuAndRibbonTemplate
	End Function

#End Region

End Class
