' Implements the main-editor interface on the editor form, so other parts of the program can drive
' this window. Most methods read or write the shared Session object and act through
' MainEditorContainer or MainView, returning early when those are Nothing. ApplyQuickSetupResults
' chooses the default symbol library, resets title-block line numbering and the numbering formats
' of two classes, then stores contact details and a logo in the current environment. Four image
' methods share one pipeline: build an off-screen container holding a graphical display, zoom to
' fit, draw one block into a bitmap, flip it vertically and save it to disk. Two of them go
' further and replace the layout's non-text content with an image object.
Imports ElviNo.VeltaNoGlobalStuff

Partial Public Class VeltaNoEditorForm
    Inherits VeltaNoForm
    Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor

#Region "IVeltaNoMainEditor implementation"

    ''' <summary>
    ''' Updates the logo and state indication in the main form's text.
    ''' </summary>
    Public Overrides Sub UpdateLicenceIndication() Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.UpdateLicenceIndication
        ' The title reads "VeltaNo Electrical (Version <starter version> - <licence label>
        ' license)". It must be called again whenever the licence label of the current view
        ' changes, because the text is not updated on its own.
        Me.Text = "VeltaNo Electrical (Version " & Session.StarterAppVersion & " - " & Session.CurrentView.LicenceDisplayedLabel & " license)"
    End Sub

    ''' <summary>
    ''' Sets the main editor's snap ribbon items status to correspond to Session.DefaultSnapStatus.
    ''' </summary>
    Public Sub SetGridSnapRibbonItemStatus() Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.SetGridSnapRibbonItemStatus
        ' The two snap ribbon items are kept exclusive: SnapToGrid checks only the grid item,
        ' SnapToSubGrid checks only the sub-grid item, and any other status leaves both unchecked.
        Select Case Session.DefaultSnapStatus
            Case ElviNo.VeltaNoGraphicalElement.GridSnapStatuses.SnapToGrid
                Me.GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.UnChecked
                Me.GraphicalDisplaySnapOrUnsnapToGridRibbonItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Checked
            Case ElviNo.VeltaNoGraphicalElement.GridSnapStatuses.SnapToSubGrid
                Me.GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Checked
                Me.GraphicalDisplaySnapOrUnsnapToGridRibbonItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.UnChecked
            Case Else
                Me.GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.UnChecked
                Me.GraphicalDisplaySnapOrUnsnapToGridRibbonItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.UnChecked
        End Select
    End Sub

    ''' <summary>
    ''' Displays the VeltaNo welcome form if neede. 
    ''' </summary>
    ''' <remarks>Also updates VeltaNoGlobalStuff.Session.ShowWelcomeFormAtStartup if needed.</remarks>
    Public Sub ShowWelcomeForm(Optional ByVal ForceDisplay As Boolean = False) Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.ShowWelcomeForm
        ' A forced display also leaves Session.ShowWelcomeFormAtStartup set to True after the
        ' call, not only for this one showing.
        If ForceDisplay Then Session.ShowWelcomeFormAtStartup = True
        If Session.ShowWelcomeFormAtStartup Then
            Dim WelcomeForm As New VeltaNoWelcomeForm(Me)
            ' ShowDialog is modal, so the lines after it run only once the welcome form has been
            ' closed.
            WelcomeForm.ShowDialog()
            ' Pending window messages, such as repaints left by the closed dialog, are processed
            ' before the tooltip request.
            Application.DoEvents()
            ' The tooltip request is made only when the welcome form was shown; whether it
            ' actually appears is left to the tooltips manager.
            Session.ToolTipsManager.DisplayToolTipIfRequired(ElviNo.VeltaNoTooTipsManager.ToolTipsIDs.VeltanoMainAfterWelcomeFormLoad, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Applies the results of a quick setup.
    ''' </summary>
    ''' <param name="QuickSetupResultsToProcess">Pocesses the results provided in this parameter to the current environment.</param>
    ''' <param name="ShowFinalMessage">If set to true, a final message will be shown to confirm if the processing is a success.</param>
    Public Overrides Sub ApplyQuickSetupResults(ByVal QuickSetupResultsToProcess As ElviNo.VeltaNoQuickSetupResults, Optional ByVal ShowFinalMessage As Boolean = True) Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.ApplyQuickSetupResults
        Dim CurrentEnvironment As ElviNo.VeltaNoEnvironment
        Dim CurrentLibrary As ElviNo.VeltaNoLibrary
        Dim NumberingFormatToUse As ElviNo.VeltaNoNumberingFormat
        Dim ClassToSetAsDefault As ElviNo.VeltaNoClass
        Dim CurrentClassFolder As ElviNo.VeltaNoLibraryClassFolder

        ' Nothing and EmptyResults both return at once, with no message and no change to the
        ' session or environment.
        If QuickSetupResultsToProcess Is Nothing Then Exit Sub
        If QuickSetupResultsToProcess.ProcessResult = ElviNo.VeltaNoQuickSetupResults.ProcessResults.EmptyResults Then Exit Sub
        ' The symbol standard picks the library name: IEC, AUS, or "Symbol library" for any other
        ' value. If the chosen library is missing, a message is shown and the method returns
        ' before anything else is changed.
        Select Case QuickSetupResultsToProcess.SymbolStandard
            Case ElviNo.VeltaNoQuickSetupResults.SymbolStandards.IEC
                ' The lookup key is the upper-cased name, while Session.DefaultLibrary receives
                ' the mixed-case name.
                If Session.Environment(True).Libraries.ContainsKey("IEC Symbol library".ToUpper) Then
                    Session.DefaultLibrary = "IEC Symbol library"
                Else
                    ShowMessage("The library named 'IEC Symbol library' could not be found." & "<br><br>" & "Applying quick setup results is cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            Case ElviNo.VeltaNoQuickSetupResults.SymbolStandards.AUS
                If Session.Environment(True).Libraries.ContainsKey("Aus Symbol library".ToUpper) Then
                    Session.DefaultLibrary = "Aus Symbol library"
                Else
                    ShowMessage("The library named 'Aus Symbol library' could not be found." & "<br><br>" & "Applying quick setup results is cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            Case Else
                If Session.Environment(True).Libraries.ContainsKey("Symbol library".ToUpper) Then
                    Session.DefaultLibrary = "Symbol library"
                Else
                    ShowMessage("The library named <strong>Symbol library</strong> could not be found." & "<br><br>" & "Applying quick setup results is cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
        End Select
        ' This runs only after the Select has set Session.DefaultLibrary, so the library editor
        ' switches to the environment's default library as it stands after that choice.
        Me.MainEditorContainer.LibraryEditor.CurrentLibrary = Session.Environment(True).GetDefaultLibrary
        CurrentEnvironment = Session.Environment(True)
        CurrentLibrary = Me.MainEditorContainer.LibraryEditor.CurrentLibrary
        ' ByRung turns line numbers on in every title block and gives components and controls
        ' their by-rung formats. Any other coordinate turns line numbers off and gives both
        ' classes the standard basic format.
        If QuickSetupResultsToProcess.TitleBlockCoordinate = ElviNo.VeltaNoQuickSetupResults.TitleBlockCoordinates.ByRung Then
            For Each CurrentClassFolder In CurrentLibrary.LibraryClassFolders.List
                ' Only the direct children of each class folder are scanned. TryCast yields
                ' Nothing for objects that are not title blocks, and those objects are skipped.
                For Each CurrentGraphicalObject As ElviNo.VeltaNoGraphicalObject In CurrentClassFolder.ChildrenGraphicalObjects.List
                    Dim CurrentTitleBlock As ElviNo.VeltaNoTitleBlock = TryCast(CurrentGraphicalObject, ElviNo.VeltaNoTitleBlock)
                    If CurrentTitleBlock IsNot Nothing Then CurrentTitleBlock.UseLineNumbers = True
                Next
            Next
            ' Formats and classes are looked up by name. GetOrCreateSpecificLibraryClass returns
            ' the library's folder for that class, and the loop variable CurrentClassFolder is
            ' reused to hold it.
            NumberingFormatToUse = CurrentEnvironment.GetNumberingFormatByName("Component by rung numbering format")
            ClassToSetAsDefault = CurrentEnvironment.GetClassByName("Component")
            CurrentClassFolder = CurrentLibrary.GetOrCreateSpecificLibraryClass(ClassToSetAsDefault)
            CurrentClassFolder.NumberingFormat = NumberingFormatToUse
            ' The "Control" class gets the wire by-rung format, while "Component" received the
            ' component format above.
            NumberingFormatToUse = CurrentEnvironment.GetNumberingFormatByName("Wire by rung numbering format")
            ClassToSetAsDefault = CurrentEnvironment.GetClassByName("Control")
            CurrentClassFolder = CurrentLibrary.GetOrCreateSpecificLibraryClass(ClassToSetAsDefault)
            CurrentClassFolder.NumberingFormat = NumberingFormatToUse
        Else
            For Each CurrentClassFolder In CurrentLibrary.LibraryClassFolders.List
                For Each CurrentGraphicalObject As ElviNo.VeltaNoGraphicalObject In CurrentClassFolder.ChildrenGraphicalObjects.List
                    Dim CurrentTitleBlock As ElviNo.VeltaNoTitleBlock = TryCast(CurrentGraphicalObject, ElviNo.VeltaNoTitleBlock)
                    If CurrentTitleBlock IsNot Nothing Then CurrentTitleBlock.UseLineNumbers = False
                Next
            Next
            ' One format object is fetched here and assigned to both the "Component" and "Control"
            ' class folders.
            NumberingFormatToUse = CurrentEnvironment.GetNumberingFormatByName("Standard basic numbering format")
            ClassToSetAsDefault = CurrentEnvironment.GetClassByName("Component")
            CurrentClassFolder = CurrentLibrary.GetOrCreateSpecificLibraryClass(ClassToSetAsDefault)
            CurrentClassFolder.NumberingFormat = NumberingFormatToUse
            ClassToSetAsDefault = CurrentEnvironment.GetClassByName("Control")
            CurrentClassFolder = CurrentLibrary.GetOrCreateSpecificLibraryClass(ClassToSetAsDefault)
            CurrentClassFolder.NumberingFormat = NumberingFormatToUse
        End If
        ' Contact details are copied as given, overwriting the environment's previous values in
        ' either branch.
        CurrentEnvironment.CompanyName = QuickSetupResultsToProcess.CompanyName
        CurrentEnvironment.StreetAddress = QuickSetupResultsToProcess.StreetAddress
        CurrentEnvironment.City = QuickSetupResultsToProcess.City
        CurrentEnvironment.EmailAddress = QuickSetupResultsToProcess.Email
        CurrentEnvironment.PhoneNumber = QuickSetupResultsToProcess.PhoneNumber
        ' The logo is written as PNG to Images\Logo.png under the environment path. Any exception,
        ' including one raised when Logo is Nothing or the folder is missing, is discarded, so the
        ' setup still counts as applied.
        Try
            QuickSetupResultsToProcess.Logo.Save(IO.Path.Combine(CurrentEnvironment.EnvironmentPath, "Images", "Logo.png"), Drawing.Imaging.ImageFormat.Png)
        Catch ex As Exception

        End Try
        ' Repaints the form so the new library and settings show before the confirmation message.
        Me.Refresh()
        If ShowFinalMessage Then ShowMessage("Quick setup was successfully processed!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    ''' <summary>
    ''' Reloads only when both the container and the library editor exist and
    ''' Session.LibraryMustReload is True; otherwise nothing happens.
    ''' </summary>
    Public Overrides Sub ReloadCurrentLibrary() Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.ReloadCurrentLibrary
        If Me.MainEditorContainer Is Nothing Then Exit Sub
        If Me.MainEditorContainer.LibraryEditor Is Nothing Then Exit Sub
        If Session.LibraryMustReload Then Me.MainEditorContainer.LibraryEditor.ReloadLibrary()
    End Sub

    ''' <summary>
    ''' Session.ListViewBeingInserted is cleared before the base class closes the call, so no list
    ''' view insertion stays pending after a user function ends.
    ''' </summary>
    Public Overrides Sub CloseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal ForceRefresh As Boolean = False) Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.CloseUserFunctionCall
        Session.ListViewBeingInserted = Nothing
        MyBase.CloseUserFunctionCall(FunctionCall, ForceRefresh)
    End Sub

    ''' <summary>
    ''' The same field is cleared at the start of a user function call. The base class's Boolean
    ''' result is returned unchanged.
    ''' </summary>
    Public Overrides Function InitialiseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal SuspendRefresh As Boolean = False) As Boolean Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.InitialiseUserFunctionCall
        Session.ListViewBeingInserted = Nothing
        Return MyBase.InitialiseUserFunctionCall(FunctionCall, SuspendRefresh)
    End Function

    ''' <summary>
    ''' Gets the active view of the main editor's view tray.
    ''' </summary>
    Public Overrides Function GetDisplayedView() As ElviNo.VeltaNoInterfaces.IVeltaNoView Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.GetDisplayedView
        ' Returns Nothing when the container or its view tray is missing, so callers must handle a
        ' Nothing view.
        If Me.MainEditorContainer IsNot Nothing Then
            If Me.MainEditorContainer.ViewTray IsNot Nothing Then
                Return Me.MainEditorContainer.ViewTray.ActiveView
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Dispays the main editor options view.
    ''' </summary>
    Public Overrides Sub ShowOptionsView() Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.ShowOptionsView
        ' Both the container and its library/options split container must exist; otherwise the
        ' session flag is left untouched.
        If Me.MainEditorContainer Is Nothing Then Exit Sub
        If Me.MainEditorContainer.LibraryAndOptionsTreeViewSplitContainer Is Nothing Then Exit Sub
        ' The flag is set first because SetOptionViewDisplay applies whatever value
        ' Session.OptionTreeViewDisplayed holds.
        Session.OptionTreeViewDisplayed = True
        Me.MainEditorContainer.SetOptionViewDisplay()
        ' The flag is read again after SetOptionViewDisplay, so the options view is refreshed only
        ' if the flag is still True at that point.
        If Session.OptionTreeViewDisplayed Then Me.MainEditorContainer.OptionsView.Refresh()
    End Sub

    ''' <summary>
    ''' Hides the main editor options view.
    ''' </summary>
    Public Overrides Sub HideOptionsView() Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.HideOptionsView
        ' Uses the same guards as ShowOptionsView. Hiding clears the flag and applies it, with no
        ' refresh.
        If Me.MainEditorContainer Is Nothing Then Exit Sub
        If Me.MainEditorContainer.LibraryAndOptionsTreeViewSplitContainer Is Nothing Then Exit Sub
        Session.OptionTreeViewDisplayed = False
        Me.MainEditorContainer.SetOptionViewDisplay()
    End Sub

    ''' <summary>
    ''' Shows The options view if any currently loaded work objects contains options (and if the option view is not already displayed).
    ''' </summary>
    ''' <remarks>This sub is called when the current domain is changed. It ensures that the option view will be displayed when a domain change occures and if one of the currently loaded work objects contains options. In this case, the option view will give access to these options.</remarks>
    Public Overrides Sub ShowOptionsViewIfNeeded() Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.ShowOptionsViewIfNeeded
        ' Any exception raised during the scan is discarded, and the options view is then simply
        ' not shown.
        Try
            ' The first opened work object whose baseline option has at least one sub-option shows
            ' the options view and ends the scan. Work objects without configuration tools are
            ' skipped.
            For Each CurrentWorkObject As ElviNo.VeltaNoWorkObject In Session.OpenedWorkObjects(Nothing).List
                If CurrentWorkObject.ChildConfigurationTools IsNot Nothing Then
                    If CurrentWorkObject.ChildConfigurationTools.BaseLineOption.SubOptions.Count > 0 Then
                        ShowOptionsView()
                        Exit Sub
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Selects the current session in the main view tree view
    ''' </summary>
    Public Sub SelectSession() Implements IVeltaNoMainEditor.SelectSession
        Try
            ' An exception raised while reaching the root row, for instance when MainView or its
            ' tree view is Nothing, is discarded and nothing is selected.
            Me.MainView.TreeView.RootRow.Selected = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens whatever a list block represents. A block with no work object explores itself.
    ''' Otherwise the work object's class is asked for an explorer query matching the block's query:
    ''' when one is found, a new view with that query is added to the view tray; when none is found,
    ''' the work object is explored with an empty string.
    ''' </summary>
    Public Sub ExploreListBlock(ByVal CurrentListBlock As ElviNo.VeltaNoListBlock) Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.ExploreListBlock
        If CurrentListBlock Is Nothing Then Exit Sub
        ' The view tray is required even on the paths that do not add a view.
        If Me.MainEditorContainer Is Nothing OrElse Me.MainEditorContainer.ViewTray Is Nothing Then Exit Sub
        If CurrentListBlock.RepresentedWorkObject Is Nothing Then
            CurrentListBlock.ExploreForcedOnItself()
        Else
            Dim CurrentExplorerQuery As ElviNo.VeltaNoExplorerQuery = CurrentListBlock.RepresentedWorkObject.Class.GetExplorerQueryByQuery(CurrentListBlock.Query, True)
            If CurrentExplorerQuery Is Nothing Then
                CurrentListBlock.RepresentedWorkObject.Explore("")
            Else
                Me.MainEditorContainer.ViewTray.AddView(CurrentListBlock.RepresentedWorkObject, CurrentExplorerQuery, False, False, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renders a layout block's Layout layer into LayoutImage.jpg inside the given folder. Returns
    ''' False when the block is Nothing, the folder does not exist, or any step throws, and True
    ''' otherwise.
    ''' </summary>
    Public Function MakeLayoutImageForOnLineCatalogue(ByVal LayoutBlock As ElviNo.VeltaNoLayoutBlock, ByVal CataloguePackageTmpFolderPath As String) As Boolean
        If LayoutBlock Is Nothing Then Return False
        If Not IO.Directory.Exists(CataloguePackageTmpFolderPath) Then Return False
        Try
            ' The off-screen container is 1000 by 1000, and the constant 500 used below is half of
            ' that size.
            Dim TmpContainer As New VeltaNoContainer
            Dim TmpGraphicalDisplay As New VeltaNoGraphicalDisplay
            TmpContainer.Width = 1000
            TmpContainer.Height = 1000
            TmpContainer.Controls.Add(TmpGraphicalDisplay)
            TmpGraphicalDisplay.SourceVeltaNoObject = LayoutBlock
            ' ZoomAll runs before ZoomRatio is read, so the drawing uses the zoom it leaves on the
            ' display.
            TmpContainer.ZoomAll(False)
            ' The bitmap takes the display's own width and height, not the container's values.
            Dim TempImage As Drawing.Image = New Drawing.Bitmap(TmpGraphicalDisplay.Width, TmpGraphicalDisplay.Height)
            Dim DG As Drawing.Graphics = Drawing.Graphics.FromImage(TempImage)
            Using SB As New Drawing.SolidBrush(Drawing.Color.White)
                ' The white fill gives the JPEG, which has no transparency, a white background.
                DG.FillRectangle(SB, New Drawing.Rectangle(0, 0, TmpGraphicalDisplay.Width, TmpGraphicalDisplay.Height))
            End Using
            ' Draw takes a dictionary of objects to render, and here it holds only the layout
            ' block.
            Dim LayoutBlockToDraw As New ElviNo.VeltaNoDictionary
            LayoutBlockToDraw.Add(LayoutBlock, "")    'Adds the layout block to the dictionary of object to draw.
            Dim GraphicalDisplayDrawingOrigin As Drawing.Point
            ' The centre of the displayed area, scaled by the zoom, is placed at 500. For example,
            ' X = 100, Width = 200 and ZoomRatio = 2 give (100 + 100) × 2 = 400, so the origin's X
            ' is 500 − 400 = 100.
            GraphicalDisplayDrawingOrigin.X = 500 - CInt((LayoutBlock.DisplayedArea.Width / 2 + LayoutBlock.DisplayedArea.X) * TmpGraphicalDisplay.ZoomRatio)
            GraphicalDisplayDrawingOrigin.Y = 500 - CInt((LayoutBlock.DisplayedArea.Height / 2 + LayoutBlock.DisplayedArea.Y) * TmpGraphicalDisplay.ZoomRatio)
            ' The active layer is set to Layout for drawing and is still Layout when the method
            ' returns.
            LayoutBlock.ActiveLayer = ElviNo.VeltaNoLayoutBlock.Layers.Layout
            LayoutBlock.Draw(LayoutBlockToDraw, DG, TmpGraphicalDisplay.ZoomRatio, False, LayoutBlock.Environment(True).BackColor, GraphicalDisplayDrawingOrigin, True, False, False, 1.0F, New Drawing.Point, New Drawing.Point)
            ' The bitmap is flipped top to bottom before saving, so the file is the vertical
            ' mirror of what Draw produced.
            TempImage.RotateFlip(Drawing.RotateFlipType.RotateNoneFlipY)
            TempImage.Save(CataloguePackageTmpFolderPath & IO.Path.DirectorySeparatorChar & "LayoutImage.jpg", Drawing.Imaging.ImageFormat.Jpeg)
            DG.Dispose()
            TempImage.Dispose()
            TmpGraphicalDisplay.Dispose()
            TmpContainer.Dispose()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Create an image png file with the same name as the graphical block. 
    ''' </summary>
    ''' <param name="GraphicalBlock">The graphical block from which ot create the image.</param>
    ''' <returns>True if ok, false it ther is an error.</returns>
    Public Function MakeImageFromGraphicalBlock(ByVal GraphicalBlock As ElviNo.VeltaNoGraphicalBlock) As Boolean
        ' Unlike the layout methods, this one does not check that the images folder exists; a
        ' missing folder makes Save throw, and the method then returns False.
        If GraphicalBlock Is Nothing Then Return False
        Try
            Dim TmpContainer As New VeltaNoContainer
            Dim TmpGraphicalDisplay As New VeltaNoGraphicalDisplay
            ' The larger 5000 by 5000 container gives a bigger image, and 2500 below is its half
            ' size.
            TmpContainer.Width = 5000
            TmpContainer.Height = 5000
            TmpContainer.Controls.Add(TmpGraphicalDisplay)
            TmpGraphicalDisplay.SourceVeltaNoObject = GraphicalBlock
            TmpContainer.ZoomAll(False)
            Dim TempImage As Drawing.Image = New Drawing.Bitmap(TmpGraphicalDisplay.Width, TmpGraphicalDisplay.Height)
            Dim DG As Drawing.Graphics = Drawing.Graphics.FromImage(TempImage)
            ' A transparent fill, together with the transparent back colour passed to Draw, keeps
            ' the PNG background transparent instead of white.
            Using SB As New Drawing.SolidBrush(Drawing.Color.Transparent)
                DG.FillRectangle(SB, New Drawing.Rectangle(0, 0, TmpGraphicalDisplay.Width, TmpGraphicalDisplay.Height))
            End Using
            Dim GraphicalBlockToDraw As New ElviNo.VeltaNoDictionary
            GraphicalBlockToDraw.Add(GraphicalBlock, "")    'Adds the graphical block to the dictionary of object to draw.
            Dim GraphicalDisplayDrawingOrigin As Drawing.Point
            ' This centres the block the same way as the layout methods, but at 2500. For example,
            ' X = 0, Width = 1000 and ZoomRatio = 4 give 2500 − 2000 = 500.
            GraphicalDisplayDrawingOrigin.X = 2500 - CInt((GraphicalBlock.DisplayedArea.Width / 2 + GraphicalBlock.DisplayedArea.X) * TmpGraphicalDisplay.ZoomRatio)
            GraphicalDisplayDrawingOrigin.Y = 2500 - CInt((GraphicalBlock.DisplayedArea.Height / 2 + GraphicalBlock.DisplayedArea.Y) * TmpGraphicalDisplay.ZoomRatio)
            GraphicalBlock.Draw(GraphicalBlockToDraw, DG, TmpGraphicalDisplay.ZoomRatio, False, Drawing.Color.Transparent, GraphicalDisplayDrawingOrigin, True, False, False, 1.0F, New Drawing.Point, New Drawing.Point)
            TempImage.RotateFlip(Drawing.RotateFlipType.RotateNoneFlipY)
            ' The file is named after the block, so blocks that share a name write to the same
            ' path.
            TempImage.Save(GraphicalBlock.Environment(True).ImagesPath & IO.Path.DirectorySeparatorChar & GraphicalBlock.Name & ".png", Drawing.Imaging.ImageFormat.Png)
            DG.Dispose()
            TempImage.Dispose()
            TmpGraphicalDisplay.Dispose()
            TmpContainer.Dispose()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Makes an image object from the content of the provided layout block and adds it in the layout block.
    ''' </summary>
    ''' <param name="LayoutBlock">The layout bock to add the image object.</param>
    ''' <returns>True if the operation is a success, false if an error has occured.</returns>
    Public Function MakeLayoutImageFromLayoutContent(ByVal LayoutBlock As ElviNo.VeltaNoLayoutBlock) As Boolean
        ' After rendering, this method changes the block: every non-text child is deleted and an
        ' image object pointing at the new PNG is created over the displayed area.
        If LayoutBlock Is Nothing Then Return False
        Try
            Dim TmpContainer As New VeltaNoContainer
            Dim TmpGraphicalDisplay As New VeltaNoGraphicalDisplay
            TmpContainer.Width = 1000
            TmpContainer.Height = 1000
            TmpContainer.Controls.Add(TmpGraphicalDisplay)
            TmpGraphicalDisplay.SourceVeltaNoObject = LayoutBlock
            TmpContainer.ZoomAll(False)
            Dim TempImage As Drawing.Image = New Drawing.Bitmap(TmpGraphicalDisplay.Width, TmpGraphicalDisplay.Height)
            Dim DG As Drawing.Graphics = Drawing.Graphics.FromImage(TempImage)
            Using SB As New Drawing.SolidBrush(Drawing.Color.Transparent)
                DG.FillRectangle(SB, New Drawing.Rectangle(0, 0, TmpGraphicalDisplay.Width, TmpGraphicalDisplay.Height))
            End Using
            Dim LayoutBlockToDraw As New ElviNo.VeltaNoDictionary
            LayoutBlockToDraw.Add(LayoutBlock, "")    'Adds the layout block to the dictionary of object to draw.
            Dim GraphicalDisplayDrawingOrigin As Drawing.Point
            GraphicalDisplayDrawingOrigin.X = 500 - CInt((LayoutBlock.DisplayedArea.Width / 2 + LayoutBlock.DisplayedArea.X) * TmpGraphicalDisplay.ZoomRatio)
            GraphicalDisplayDrawingOrigin.Y = 500 - CInt((LayoutBlock.DisplayedArea.Height / 2 + LayoutBlock.DisplayedArea.Y) * TmpGraphicalDisplay.ZoomRatio)
            LayoutBlock.ActiveLayer = ElviNo.VeltaNoLayoutBlock.Layers.Layout
            LayoutBlock.Draw(LayoutBlockToDraw, DG, TmpGraphicalDisplay.ZoomRatio, False, LayoutBlock.Environment(True).BackColor, GraphicalDisplayDrawingOrigin, True, False, False, 1.0F, New Drawing.Point, New Drawing.Point)
            TempImage.RotateFlip(Drawing.RotateFlipType.RotateNoneFlipY)
            ' A new GUID name is used on each call, so every call writes a separate file in the
            ' environment's images folder.
            Dim TimpImageFileFullPath As String = LayoutBlock.Environment(True).ImagesPath & IO.Path.DirectorySeparatorChar & Guid.NewGuid.ToString & ".png"
            TempImage.Save(TimpImageFileFullPath, Drawing.Imaging.ImageFormat.Png)
            ' The loop walks LayoutContents, a dictionary built from the block's children, rather
            ' than ChildrenGraphicalObjects itself, while DeleteObject removes objects from the
            ' block.
            Dim LayoutContents As New ElviNo.VeltaNoDictionary(LayoutBlock.ChildrenGraphicalObjects)
            For Each CurrentGraphicalObject As ElviNo.VeltaNoGraphicalObject In LayoutContents.List
                Dim CurrentTextObject As ElviNo.VeltaNoTextObject = TryCast(CurrentGraphicalObject, ElviNo.VeltaNoTextObject)
                ' Text objects survive the replacement; every other child object is deleted.
                If CurrentTextObject Is Nothing Then
                    CurrentGraphicalObject.DeleteObject(True, False, False, False)
                End If
            Next
            ' The layer is switched to ElectricalPlan before the image object is created with the
            ' layout block as its parent.
            LayoutBlock.ActiveLayer = ElviNo.VeltaNoLayoutBlock.Layers.ElectricalPlan
            ' The image spans from the displayed area's Left/Bottom corner to its Right/Top
            ' corner, so it covers the same area that was rendered.
            Dim CurrentImageObject As New ElviNo.VeltaNoImageObject(LayoutBlock, New Drawing.Point(LayoutBlock.DisplayedArea.Left, LayoutBlock.DisplayedArea.Bottom), New Drawing.Point(LayoutBlock.DisplayedArea.Right, LayoutBlock.DisplayedArea.Top), "Image object", TimpImageFileFullPath, False, False, False)
            DG.Dispose()
            TempImage.Dispose()
            TmpGraphicalDisplay.Dispose()
            TmpContainer.Dispose()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Makes an image object from the content of the provided layout block and adds it in the layout block.
    ''' </summary>
    ''' <param name="LayoutBlock">The layout bock to add the image object.</param>
    ''' <returns>True if the operation is a success, false if an error has occured.</returns>
    Public Function MakeLayoutImageFromLayoutContentForCALTELIO(ByVal LayoutBlock As ElviNo.VeltaNoLayoutBlock) As Boolean
        If LayoutBlock Is Nothing Then Return False
        ' This variant returns False up front when the images folder is missing.
        If Not IO.Directory.Exists(LayoutBlock.Environment(True).ImagesPath) Then Return False
        Try
            Dim TmpContainer As New VeltaNoContainer
            Dim TmpGraphicalDisplay As New VeltaNoGraphicalDisplay
            ' The container takes the layout block's own width and height instead of a fixed size.
            TmpContainer.Width = LayoutBlock.Width
            TmpContainer.Height = LayoutBlock.Height
            TmpContainer.Controls.Add(TmpGraphicalDisplay)
            TmpGraphicalDisplay.SourceVeltaNoObject = LayoutBlock
            TmpContainer.ZoomAll(False)
            Dim TempImage As Drawing.Image = New Drawing.Bitmap(TmpGraphicalDisplay.Width, TmpGraphicalDisplay.Height)
            Dim DG As Drawing.Graphics = Drawing.Graphics.FromImage(TempImage)
            Using SB As New Drawing.SolidBrush(Drawing.Color.Transparent)
                DG.FillRectangle(SB, New Drawing.Rectangle(0, 0, TmpGraphicalDisplay.Width, TmpGraphicalDisplay.Height))
            End Using
            Dim LayoutBlockToDraw As New ElviNo.VeltaNoDictionary
            LayoutBlockToDraw.Add(LayoutBlock, "")    'Adds the layout block to the dictionary of object to draw.
            Dim GraphicalDisplayDrawingOrigin As Drawing.Point
            ' No centring is done here: the origin is the negated Left/Bottom corner of the
            ' displayed area. For example, Left = −50 and Bottom = 20 give an origin of (50, −20).
            GraphicalDisplayDrawingOrigin.X = 0 - LayoutBlock.DisplayedArea.Left
            GraphicalDisplayDrawingOrigin.Y = 0 - LayoutBlock.DisplayedArea.Bottom
            LayoutBlock.ActiveLayer = ElviNo.VeltaNoLayoutBlock.Layers.Layout
            LayoutBlock.Draw(LayoutBlockToDraw, DG, TmpGraphicalDisplay.ZoomRatio, False, LayoutBlock.Environment(True).BackColor, GraphicalDisplayDrawingOrigin, True, False, False, 1.0F, New Drawing.Point, New Drawing.Point)
            TempImage.RotateFlip(Drawing.RotateFlipType.RotateNoneFlipY)
            Dim TimpImageFileFullPath As String = LayoutBlock.Environment(True).ImagesPath & IO.Path.DirectorySeparatorChar & Guid.NewGuid.ToString & ".png"
            TempImage.Save(TimpImageFileFullPath, Drawing.Imaging.ImageFormat.Png)
            Dim LayoutContents As New ElviNo.VeltaNoDictionary(LayoutBlock.ChildrenGraphicalObjects)
            For Each CurrentGraphicalObject As ElviNo.VeltaNoGraphicalObject In LayoutContents.List
                Dim CurrentTextObject As ElviNo.VeltaNoTextObject = TryCast(CurrentGraphicalObject, ElviNo.VeltaNoTextObject)
                If CurrentTextObject Is Nothing Then
                    ' Only text objects are kept, as in MakeLayoutImageFromLayoutContent.
                    CurrentGraphicalObject.DeleteObject(True, False, False, False)
                End If
            Next
            LayoutBlock.ActiveLayer = ElviNo.VeltaNoLayoutBlock.Layers.ElectricalPlan
            Dim CurrentImageObject As New ElviNo.VeltaNoImageObject(LayoutBlock, New Drawing.Point(LayoutBlock.DisplayedArea.Left, LayoutBlock.DisplayedArea.Bottom), New Drawing.Point(LayoutBlock.DisplayedArea.Right, LayoutBlock.DisplayedArea.Top), "Image object", TimpImageFileFullPath, False, False, False)
            DG.Dispose()
            TempImage.Dispose()
            TmpGraphicalDisplay.Dispose()
            TmpContainer.Dispose()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The base form is frozen first, then MainView, then the container, with each of the last two
    ''' skipped when it is Nothing. ThawGalveLixDisplay undoes this in the same order.
    ''' </summary>
    Public Overrides Sub FreezeGalveLixDisplay() Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.FreezeGalveLixDisplay
        MyBase.FreezeGalveLixDisplay()
        If Me.MainView IsNot Nothing Then Me.MainView.FreezeGalveLixDisplay()
        If Me.MainEditorContainer IsNot Nothing Then Me.MainEditorContainer.FreezeGalveLixDisplay()
    End Sub

    ''' <summary>
    ''' Thawing follows the same sequence as freezing: the base form, then MainView, then
    ''' MainEditorContainer.
    ''' </summary>
    Public Overrides Sub ThawGalveLixDisplay() Implements ElviNo.VeltaNoInterfaces.IVeltaNoMainEditor.ThawGalveLixDisplay
        MyBase.ThawGalveLixDisplay()
        If Me.MainView IsNot Nothing Then Me.MainView.ThawGalveLixDisplay()
        If Me.MainEditorContainer IsNot Nothing Then Me.MainEditorContainer.ThawGalveLixDisplay()
    End Sub


#End Region


End Class
