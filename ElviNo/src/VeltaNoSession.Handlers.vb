' Session-level event handlers that keep the session's cached state, the open user interfaces and
' the print queue in step with what changes. A change to a setting arrives through
' RaiseEvent_ObjectValueChanged and the ObjectValueChanged handler. Both clear the cached setting
' fields to Nothing or False, reset ribbons and refresh the GUIs. Printing takes graphical objects
' one per page from the front of ObjectsToPrint. The view-control, logging-error and
' autosave-timer events each forward to a single session routine.
Imports WW.Cad.Drawing.GDI
Imports System.Windows.Forms.Application

Partial Public Class VeltaNoSession
    Inherits VeltaNoObject

    ''' <summary>
    ''' Only direct children that are work objects are visited. Within each one, only graphical
    ''' objects flagged as top level have their connection points relisted, by position, into their
    ''' own ConnectionPointList. Any other kind of child is skipped.
    ''' </summary>
    Private Sub RecalculateConnectionPointsByLocationOnTopLevelGraphicalObject()
        For Each currentVeltaNoObject As VeltaNoObject In Children.List
            Dim currentWorkObject As VeltaNoWorkObject = TryCast(currentVeltaNoObject, VeltaNoWorkObject)
            If currentWorkObject IsNot Nothing Then
                Dim l As VeltaNoDictionary = currentWorkObject.GetSubVeltaNoObjectsCollection(Nothing, False, False)
                For Each currentObj As VeltaNoObject In l.List
                    Dim currentVeltaNoGraphicalObject As VeltaNoGraphicalObject = TryCast(currentObj, VeltaNoGraphicalObject)
                    If currentVeltaNoGraphicalObject IsNot Nothing AndAlso currentVeltaNoGraphicalObject.IsTopLevelGraphicalObject = True Then
                        currentVeltaNoGraphicalObject.ListConnectionPointsByPosition(currentVeltaNoGraphicalObject.ConnectionPointList)
                    End If
                Next
            End If
        Next
    End Sub

#Region "UNDO REDO"
    ''' <summary>
    ''' Discards the newest undo entry without applying it. An empty stack is left as it is, and any
    ''' exception is swallowed.
    ''' </summary>
    Public Sub CancelLastUndoStack()
        Try
            If _UndoStack.Count > 0 Then
                _UndoStack.Pop()
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Left empty, so a session ignores this call.
    ''' </summary>
    Public Overrides Sub AssignToCurrentRev(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools)
    End Sub

    ''' <summary>
    ''' Left empty as well, so a session ignores the active leaf options whatever Reset is.
    ''' </summary>
    Public Overrides Sub AssignToActiveLeafOptions(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools, Optional ByVal Reset As Boolean = True)
    End Sub


#Region "Handling user settings"
    ''' <summary>
    ''' Handles the effects of the changed values on the settings
    ''' </summary>
    ''' <param name="SourceObject">Object which value was changed, should always be a VeltaNoSession! if not -> Put a breakpoint in here to see why...</param>
    ''' <param name="ValueHolder">The value holder that provoked the event</param>
    ''' <remarks></remarks>
    Private Sub VeltaNoSession_ObjectValueChanged(ByVal SourceObject As VeltaNoObject, ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder) Handles Me.ObjectValueChanged
        ' Setting names are trimmed and upper-cased on both sides before matching, so case and
        ' surrounding spaces do not affect which branch runs.
        Dim ValueHolderAsSetting As VeltaNoSetting = TryCast(ValueHolder, VeltaNoSetting)
        If ValueHolderAsSetting IsNot Nothing Then
            Select Case ValueHolderAsSetting.Name.Trim.ToUpper
                Case cstVeltaNoSettingsDefaultEnvironmentPathName.Trim.ToUpper
                    ' While ModifyingEnvironmentPathsOnStartup is set, the warning is skipped and
                    ' the new value stands. Otherwise answering No calls Undo(True) to put back
                    ' the previous value.
                    If ModifyingEnvironmentPathsOnStartup = False Then
                        If ShowMessage("Modifying this value could result in your VeltaNo installation not running properly.  Are you sure you wish to continue?", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.No Then
                            'Restore previous setting value
                            Undo(True)
                        End If
                    End If
                Case "DEFAULT ENVIRONMENT"
                    If FormattingDefaultEnvironmentValue = True Then
                        Exit Sub
                    End If
                    ' A folder that is not a VeltaNo environment is rejected by restoring the
                    ' previous value.
                    If VeltaNoEnvironment.IsEnvironmentFolder(ValueHolderAsSetting.Value(True), True) = False Then
                        'Not a VeltaNo environment. Undo the operation
                        Undo(True)
                    Else
                        FormattingDefaultEnvironmentValue = True
                        ' Keeps only the last path segment of the chosen folder, so a value ending
                        ' in \Envs\Main is stored as Main.
                        ValueHolderAsSetting.Value(True) = System.IO.Path.GetFileName(ValueHolderAsSetting.Value(True))
                        FormattingDefaultEnvironmentValue = False
                    End If
                Case cstVeltaNoSettingOPRPotentialPositionColor.Trim.ToUpper
                    ' Disposes of the pen built from the old colour and leaves the field Nothing.
                    If _OPRInsertionCirclePen IsNot Nothing Then
                        _OPRInsertionCirclePen.Dispose()
                        _OPRInsertionCirclePen = Nothing
                    End If
                Case cstVeltaNoSettingCrossReferenceDisplayMode.Trim.ToUpper
                    ' Clearing the cached value makes the next read fetch the new setting, and
                    ' RefreshGUIs then redraws with it.
                    _CashedCrossReferenceDisplayModeSetting = Nothing
                    RefreshGUIs()
                Case cstVeltaNoSettingDimensionUnitDisplay.Trim.ToUpper
                    _CashedDisplayDimensionUnitSetting = Nothing
                    RefreshGUIs()
                Case cstVeltaNoSettingPrintInMonochrome.Trim.ToUpper
                    ' The monochrome setting only triggers a ribbon rebuild on every opened UI.
                    For Each ui As VeltaNoInterfaces.IVeltaNoUI In OpenedUIs
                        ui.SetRibbon()
                    Next
                Case cstVeltaNoSettingShowExternalWires.Trim.ToUpper
                    'Refresh the value of the cashed values depending on status
                    SetShowExternalWiresStatus()
                Case cstVeltaNoSettingShowRedundantCrossReferences.ToUpper
                    _CashedShowRedundantCrossReferencesSetting = Nothing
                    RefreshGUIs()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Names are matched exactly here, with no trimming or case change. Each case that ends in Exit
    ''' Sub never reaches MyBase.RaiseEvent_ObjectValueChanged. Only the CSV delimiter, hidden
    ''' catalogue parts, ribbon item texts and option tree view (when there is no ActiveUI) cases,
    ''' plus unlisted names, carry on to the base call.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        ' A Nothing value holder does nothing at all, not even the base call.
        If ValueHolder IsNot Nothing Then
            Select Case ValueHolder.Name
                Case cstVeltaNoSettingsUnits, "Show attribute names", "Display connection points", cstVeltaNoSettingLangage
                    ResetCashedValues(False)
                    ResetCashedValuesOnOpenedWorkObjects()
                    ResetRibbonOnUIs()
                    RefreshGUIs()
                    Exit Sub
                Case cstVeltaNoSettingStretchConnections
                    _CashedStretchConnectionSetting = Nothing
                    ResetRibbonOnUIs()
                    Exit Sub
                Case cstVeltaNoSettingExtensionAxisSnap
                    ResetRibbonOnUIs()
                    Exit Sub
                Case cstVeltaNoSettingCSVDelimiter
                    ResetCashedValues(False)
                Case cstVeltaNoSettingDefaultGridDisplay, cstVeltaNoSettingDefaultSnapStatus, cstVeltaNoSettingShowExternalWires
                    'Nothing to be done here for these settings
                    Exit Sub
                Case cstVeltaNoSettingShowToolTips
                    _ShowToolTipsCashed = False
                    RefreshGUIs()
                    Exit Sub
                Case cstVeltaNoSettingAutoRotateSymbol
                    _CashedAutoRotateSymbolSetting = Nothing
                    RefreshGUIs()
                    Exit Sub
                Case cstVeltaNoSettingAutoSave
                    ' ShouldAutoSave decides whether the timer runs. The timer may not exist, so
                    ' it is checked for Nothing in both branches.
                    If ShouldAutoSave() = True Then
                        If AutoSaveTimer IsNot Nothing Then
                            AutoSaveTimer.Start()
                        End If
                    Else
                        If AutoSaveTimer IsNot Nothing Then
                            AutoSaveTimer.Stop()
                        End If
                    End If
                    RefreshGUIs()
                    Exit Sub
                Case cstVeltaNoSettingShowHiddenCatalogueParts
                    _CashedShowHiddenCataloguePartsSetting = Nothing
                Case cstVeltaNoSettingOptionTreeViewDisplayed
                    ' With no ActiveUI, this case does not exit and falls through to the base
                    ' call.
                    If ActiveUI IsNot Nothing Then
                        ActiveUI.SetRibbon()
                        Exit Sub
                    End If
                Case cstVeltaNoSettingLastOpenedFileFolder
                    Exit Sub
                Case cstVeltaNoSettingOpenedElements
                    Exit Sub
                Case cstVeltaNoSettingLastSavedParts
                    Exit Sub
                Case cstVeltaNoSettingShowRibbonItemTexts
                    _ShowRibbonItemTextsCashed = False
                    ' Setting the flag to False makes the cached value be read again. Each opened
                    ' UI then rebuilds its ribbon settings before the base call runs.
                    If OpenedUIs IsNot Nothing AndAlso OpenedUIs.Count > 0 Then
                        For Each currentUI As VeltaNoInterfaces.IVeltaNoUI In OpenedUIs
                            currentUI.ResetRibbonSettings()
                        Next
                    End If
                ' These settings only need the cached values cleared. No GUI refresh or base call
                ' follows.
                Case cstVeltaNoSettingLatestVersionDownloadDecline, cstVeltaNoSettingDisplayedToolTips, cstVeltaNoSettingShowWelcomeForm, cstVeltaNoSettingLastExplorerSize, cstVeltaNoSettingRibbonTabOrder, cstVeltaNoSettingForceGraphicalObjectsDisplay, cstVeltaNoSettingLastDrawingImportUnitsUsed, cstVeltaNoSettingLastDrawingImportColorUsed, cstKeyBoardShortcutsSetting, cstVeltaNoSettingLibraryFolderOrderDisplay
                    ResetCashedValues(False)
                    Exit Sub
            End Select


            MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
            ' Dark mode is handled only after the base call has run, so the refresh uses the value
            ' already passed on.
            If ValueHolder.Name = cstVeltaNoSettingDarkMode Then
                RefreshGUIs()
                ResetRibbonOnUIs()
            End If
        End If
    End Sub


#End Region

#Region "OPENED WORK OBJECTs"
    Public Sub ResetCashedValuesOnOpenedWorkObjects()
        ' Each work object from OpenedWorkObjects(Nothing) clears its own caches with
        ' ResetCashedValues(True).
        For Each currentWorkObject As VeltaNoWorkObject In OpenedWorkObjects(Nothing).List
            currentWorkObject.ResetCashedValues(True)
        Next
    End Sub
#End Region

#Region "Printing"
    ''' <summary>
    ''' Prints the first queued object on each page. Outside print preview, that object is removed
    ''' and HasMorePages is set while objects remain. In preview, the queue is left intact and
    ''' HasMorePages keeps its default of False, so only the first object is shown.
    ''' </summary>
    Private Sub _SessionPrintDocument_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles _CurrentPrintDocument.PrintPage
        Try
            If ObjectsToPrint.Count = 0 Then
                Exit Sub
            End If
            Dim CurrentGraphicalObject As VeltaNoGraphicalObject = CType(ObjectsToPrint.Item(0), VeltaNoGraphicalObject)
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            'Set the right margins
            Dim _PrintablePagePrintArea As RectangleF
            ' In landscape the printable width and height are swapped and X and Y are kept. A
            ' portrait area of 800 by 1050 becomes 1050 by 800.
            If e.PageSettings.Landscape = False Then
                _PrintablePagePrintArea = e.PageSettings.PrintableArea
            Else
                _PrintablePagePrintArea.X = e.PageSettings.PrintableArea.X
                _PrintablePagePrintArea.Y = e.PageSettings.PrintableArea.Y
                _PrintablePagePrintArea.Width = e.PageSettings.PrintableArea.Height
                _PrintablePagePrintArea.Height = e.PageSettings.PrintableArea.Width
            End If
            ' Mono reports an empty printable area: the paper, turned as the page is, stands for it.
            If e.PageSettings.PrintableArea.IsEmpty Then
                _PrintablePagePrintArea = New RectangleF(0, 0, e.PageSettings.PaperSize.Width, e.PageSettings.PaperSize.Height)
                If e.PageSettings.Landscape Then _PrintablePagePrintArea = New RectangleF(0, 0, e.PageSettings.PaperSize.Height, e.PageSettings.PaperSize.Width)
            End If

            ' Rectangle takes integers, so the Single values are converted to whole numbers here.
            Dim _PrintablePagePrintBounds As New Rectangle(_PrintablePagePrintArea.X, _PrintablePagePrintArea.Y, _PrintablePagePrintArea.Width, _PrintablePagePrintArea.Height)
            InvertGraphicsCoordinatesPrint(e.Graphics, _PrintablePagePrintBounds)
            ' Cached values are cleared before and after drawing, so values cached for print are
            ' not reused on screen and screen values are not reused for print.
            CurrentGraphicalObject.ResetCashedValues(True)
            ' The global print flag is raised only around the Print call. The Catch block also
            ' lowers it, so a failed page cannot leave it set.
            VeltaNoGlobalStuff.DrawForPrint = True
            'OK receieved request to print an object
            CurrentGraphicalObject.Print(e.Graphics, _PrintablePagePrintBounds, e.PageBounds)
            VeltaNoGlobalStuff.DrawForPrint = False
            CurrentGraphicalObject.ResetCashedValues(True)
            If PrintForPrintPreview = False Then
                ObjectsToPrint.Remove(CurrentGraphicalObject)
                e.HasMorePages = (ObjectsToPrint.Count > 0)
            End If

            ' Called after printing, with the object printed on this page.
            InvertGraphicsCoordinates(e.Graphics, CurrentGraphicalObject)

        Catch ex As Exception
            VeltaNoGlobalStuff.DrawForPrint = False
            ' Any error drops the rest of the queue. If another page event still follows, it
            ' leaves at the empty-queue check.
            ObjectsToPrint.Clear()
        End Try
    End Sub

#End Region

#Region "Current View Handling code"
    ''' <summary>
    ''' Quits VeltaNo
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub _CurrentView_LogginErrorOccured() Handles _CurrentView.LogginErrorOccured
        ' A logging error from the current view quits the application through Quit(False, "").
        Quit(False, "")
    End Sub

    ''' <summary>
    ''' Updates the controls having to do with the currentview handling
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub _CurrentView_ViewControlled() Handles _CurrentView.ViewControlled
        ' Each opened UI refreshes its licence indication. The session then records the date and
        ' level reported by CurrentView.
        For Each ui As VeltaNoInterfaces.IVeltaNoUI In OpenedUIs
            ui.UpdateLicenceIndication()
        Next
        LastLevelCheckDate = CurrentView.GetCurrentViewStateDate()
        LastLevelCheckValue = CurrentView.GetCurrentViewStateLevel()
    End Sub
#End Region

    Private Sub _AutoSaveTimer_Tick(sender As Object, e As EventArgs) Handles _AutoSaveTimer.Tick
        ' Each tick calls LaunchAutoSave(False). The timer is started and stopped by the autosave
        ' setting case in RaiseEvent_ObjectValueChanged.
        LaunchAutoSave(False)
    End Sub

End Class
