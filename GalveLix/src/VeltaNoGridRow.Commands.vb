' Command handlers for a grid row. They act on the row's source object or on the rows selected in
' the parent form: hiding catalogue items, inserting terminal strip elements, saving and closing,
' adding PLC modules, systems, sheets and cables, and regrouping terminals. Most handlers follow
' one path: read the selection through GetView, call a model method on the source object, then
' look up a ribbon query item by its "ExecuteQuery|..." function-call string and invoke it,
' usually only when that item's status is ItemClicked. Holding Ctrl makes InsertInTerminalStrip
' and AddSystem ask how many items to create. Save and SaveAs also use the session-wide
' SuspendRefresh flag, and Close and AddPLCModule open and close a user function call with the
' same name.
Option Explicit On
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports ElviNo
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo.VeltaNoInterfaces

Partial Public Class VeltaNoGridRow
    Implements IVeltaNoGridRowItem, IVeltaNoMenuCaller

#Region "Methods to act on source objects"

    ''' <summary>
    ''' Sets "Displayed in catalogue" to false on each selected row's work object and removes the
    ''' row. Any exception ends the loop with a warning, and rows already handled stay hidden and removed.
    ''' </summary>
    Private Sub HideSelectedItemsFromCatalogue()

        ' One Try covers the whole loop, so the first failure stops processing of the remaining
        ' rows.
        Try

            Dim CurrentForm As VeltaNoForm = TryCast(GetView.ParentVeltaNoUI, VeltaNoForm)
            If CurrentForm Is Nothing Then Exit Sub

            ' Iterates over a copy of the selection because currentrow.Remove() can change the
            ' selection while the loop runs.
            For Each item As IVeltaNoUIItem In New List(Of IVeltaNoUIItem)(CurrentForm.SelectedVeltaNoUIItems.InnerList)

                Dim currentrow As VeltaNoGridRow = TryCast(item, VeltaNoGridRow)

                If currentrow IsNot Nothing Then

                    If currentrow.SourceVeltaNoWorkObject IsNot Nothing Then

                        ' Rows whose class has no "Displayed in catalogue" property are skipped:
                        ' they are neither changed nor removed.
                        Dim prop As VeltaNoPropertyDefinition = currentrow.SourceVeltaNoWorkObject.Class.GetPropertyDefinitionByName("Displayed in catalogue", True)

                        If prop IsNot Nothing Then

                            prop.SetValue(currentrow.SourceVeltaNoWorkObject, VeltaNoObject.cstVeltaNoFALSE, True)
                            ' The row is removed only after the property write returns, so a row
                            ' whose write throws stays in the grid.
                            currentrow.Remove()

                        End If

                    End If

                End If

            Next

        Catch ex As Exception

            VeltaNoGlobalStuff.Session.ShowMessage("Not all selected items could be hidden from the catalogue: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End Try

    End Sub

    ''' <summary>
    ''' Creates one or more terminal strip elements of the named class in the source object's parent
    ''' strip and places each one by calling MoveChild against the source object.
    ''' </summary>
    Private Sub InsertInTerminalStrip(ByVal TerminalStripElementSubClassName As String)

        ' Leaves unless the selected object is a terminal strip element, so the source always has
        ' a parent strip to insert into.
        If IsSelectedObjectTerminalStripElement() = False Then Exit Sub

        Dim MyTerminalStrip As VeltaNoTerminalStrip

        If SourceVeltaNoWorkObject IsNot Nothing Then MyTerminalStrip = SourceVeltaNoWorkObject.ParentTerminalStrip Else Exit Sub

        Dim HasGroundTerminal As Boolean = False

        ' The pseudo-class "Ground terminal" is matched after trimming and upper-casing, so "
        ' ground terminal" also matches. It is created as a plain "Terminal", and the flag adds a
        ' ground junction below.
        If TerminalStripElementSubClassName.Trim.ToUpper = "GROUND TERMINAL" Then
            TerminalStripElementSubClassName = "Terminal"
            HasGroundTerminal = True
        End If

        Dim TerminalStripElementVeltaNoClass As VeltaNoClass

        TerminalStripElementVeltaNoClass = SourceVeltaNoWorkObject.Environment.GetClassByName(TerminalStripElementSubClassName)

        ' The subclass check runs only when the class lookup succeeds. An unknown name still
        ' reaches CreateNewWorkObject and may yield Nothing, which ends the loop below.
        If TerminalStripElementVeltaNoClass IsNot Nothing Then
            If TerminalStripElementVeltaNoClass.IsSubClassOf("Terminal strip element", True) = False Then Exit Sub
        End If

        Dim itemcount As Integer = 1
        Dim numberofitems As Integer = 1

        ' Holding Ctrl asks for a count; otherwise exactly one element is created.
        If My.Computer.Keyboard.CtrlKeyDown Then

            ' Repeats the prompt until the text converts with CInt. Cancel returns Nothing and
            ' abandons the whole insert.
            Do

                Dim prompt As String = VeltaNoGlobalStuff.Session.GetUserInput_OLD("Enter number of items you wish to create: ", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)

                If prompt Is Nothing Then
                    Exit Sub
                Else
                    Try
                        ' CInt rounds rather than truncates, so "2.6" gives 3. Zero or a negative
                        ' number makes the For loop below run no times.
                        numberofitems = CInt(prompt)
                        Exit Do
                    Catch ex As Exception
                        VeltaNoGlobalStuff.Session.ShowMessage(VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoWorkObject_AddWorkObject"))
                    End Try
                End If

            Loop

        End If

        ' With numberofitems = 3 the loop creates three elements, and each is moved against the
        ' same source object.
        For itemcount = 1 To numberofitems

            Dim NewWorkObject As VeltaNoWorkObject = VeltaNoWorkObject.CreateNewWorkObject(MyTerminalStrip, TerminalStripElementSubClassName, Nothing, HasGroundTerminal)

            If HasGroundTerminal Then

                ' TryCast yields Nothing when creation failed, so no junction is built in that
                ' case.
                Dim NewTerminal As VeltaNoTerminal = TryCast(NewWorkObject, VeltaNoTerminal)
                If NewTerminal IsNot Nothing Then Dim newjunction As VeltaNoGroundTerminalJunction = New VeltaNoGroundTerminalJunction(NewTerminal, "Ground terminal junction", True, False, False, False, Nothing)

            End If

            ' A failed creation ends the method at once and skips ResetCashedValues.
            If NewWorkObject Is Nothing Then Exit Sub
            MyTerminalStrip.MoveChild(NewWorkObject, SourceVeltaNoWorkObject, True)

        Next

        ' Clears the strip's cached values after the children have changed.
        MyTerminalStrip.ResetCashedValues()

    End Sub

    ''' <summary>
    ''' Runs the general cabling update for any source work object, then the cable-specific
    ''' UpdateCablingV2 only when the source is a cable.
    ''' </summary>
    Private Sub UpdateCabling()

        If SourceVeltaNoWorkObject IsNot Nothing Then SourceVeltaNoWorkObject.UpdateCabling()

        Dim currentcable As VeltaNoCable = TryCast(SourceVeltaNoWorkObject, VeltaNoCable)
        If currentcable IsNot Nothing Then currentcable.UpdateCablingV2()

    End Sub


#End Region

#Region "Methods to act on the Grid treeview"

    ''' <summary>
    ''' Closes the root row. For catalogue items it only hides the selected objects; otherwise it
    ''' offers to save changes and then detaches the root object from its parent.
    ''' </summary>
    Public Sub Close()

        Dim view As VeltaNoView = TryCast(GetView, VeltaNoView)
        If view Is Nothing Then Exit Sub

        Dim parentform As VeltaNoForm = view.ParentVeltaNoForm
        If parentform Is Nothing Then Exit Sub

        ' Opened here and closed in each branch below under the same name, so both paths close it
        ' before the form refresh.
        InitialiseUserFunctionCall("Treeview RootRow Close", True)

        ' Catalogue branch: sets Displayed to False on every selected row's work object but
        ' removes no rows. HideSelectedItemsFromCatalogue writes a property and removes rows
        ' instead.
        If IsShownFromCatalogue() Then

            VeltaNoGlobalStuff.Session.ShowMessage("The selected items will not be deleted, be rather hidden from the catalogue. Thus they will no longer show in the catalogue, but they will still be available for existing projects referencing these files.", MessageBoxButtons.OK, MessageBoxIcon.Information)

            For Each item As IVeltaNoUIItem In parentform.SelectedVeltaNoUIItems.InnerList

                Dim currentrow As VeltaNoGridRow = TryCast(item, VeltaNoGridRow)

                If currentrow IsNot Nothing Then

                    If currentrow.SourceVeltaNoWorkObject IsNot Nothing Then

                        currentrow.SourceVeltaNoWorkObject.Displayed = False

                    End If

                End If

            Next

            CloseUserFunctionCall("Treeview RootRow Close", True)

        Else

            ' prompt keeps its default value (DialogResult.None) when nothing changed, so an
            ' unchanged object is closed without being asked.
            Dim prompt As DialogResult

            If SourceVeltaNoObject.RootObject.ObjectHasChanged Then

                prompt = GetView.ParentVeltaNoUI.ShowMessage("Save changes for " & SourceVeltaNoObject.RootObject.DisplayedLabel(False) & "?", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)

                ' "No" saves nothing but still closes. Only "Cancel" keeps the object open.
                If prompt = DialogResult.Yes Then

                    ' A root row goes through this row's Save(True); for a nested row the root
                    ' work object saves itself.
                    If SourceVeltaNoObject.IsRootObject Then

                        Save(True)

                    Else

                        If SourceVeltaNoObject.RootWorkObject IsNot Nothing Then SourceVeltaNoObject.RootWorkObject.Save(True, True, True)

                    End If

                End If

            End If

            ' Detaching the root from its own parent removes it from the tree. Cancel is the only
            ' answer that skips this.
            If prompt <> DialogResult.Cancel Then SourceVeltaNoObject.RootObject.RemoveParent(SourceVeltaNoObject.RootObject.Parent, True)

            CloseUserFunctionCall("Treeview RootRow Close", True)

        End If

        ' Reached on both branches, after the early exits for a missing view or form.
        parentform.Refresh()

    End Sub

    ''' <summary>
    ''' Saves the source work object. In an editor it also stores a graphical object in the current
    ''' library, asking for a folder only when the object is not yet in the library.
    ''' </summary>
    Private Sub Save(Optional ByVal Overwrite As Boolean = False)

        'Save connection
        Dim savedconnectionstartpos, savedconnectionendpos As Point

        ' A connection's start and end positions are captured before the save and written back
        ' afterwards, so the save and row refresh leave them unchanged.
        Dim currentconnection As VeltaNoConnection = TryCast(SourceVeltaNoObject, VeltaNoConnection)

        If currentconnection IsNot Nothing Then
            savedconnectionstartpos = currentconnection.Position.StoredPosition
            savedconnectionendpos = currentconnection.Point1.StoredPosition
        End If

        'Check if the graphicalobject belongs to the library
        Dim CurrentLibraryFolder As VeltaNoLibraryFolder = Nothing
        Dim ItemBelongsToLibrary As Boolean = False
        Dim EditorForm As VeltaNoEditorForm = TryCast(GetView.ParentVeltaNoUI, VeltaNoEditorForm)
        Dim currentgraphicalobject As VeltaNoGraphicalObject = TryCast(SourceVeltaNoObject, VeltaNoGraphicalObject)

        ' Library handling applies only inside an editor form with a graphical source object.
        ' Otherwise CurrentLibraryFolder stays Nothing.
        If EditorForm IsNot Nothing AndAlso currentgraphicalobject IsNot Nothing Then
            ItemBelongsToLibrary = EditorForm.MainEditorContainer.LibraryEditor.CurrentLibrary.IsGraphicalObjectInLibrary(currentgraphicalobject)
            ' An object already in the library keeps a Nothing folder, which is what
            ' ReplaceOrAddGraphicalObject receives below.
            If ItemBelongsToLibrary = False Then
                ParentQuery.ParentTreeView.GetView.ParentVeltaNoForm.ShowMessage(SourceVeltaNoObject.Session.Messages.GetMessage("VeltaNoGraphicalEditorItem_Save"))
                CurrentLibraryFolder = EditorForm.AskForLibraryFolder()
            End If
        End If

        ' Refresh is suspended for the whole save and re-enabled at the end. An exception in
        ' between would leave it suspended.
        SourceVeltaNoObject.Session.SuspendRefresh = True
        Dim prompt As Boolean = False

        Dim currentworkobject As VeltaNoWorkObject = TryCast(SourceVeltaNoObject, VeltaNoWorkObject)
        If currentworkobject IsNot Nothing Then

            ' prompt stays False for a source that is not a work object, so neither the save nor
            ' the library update happens.
            prompt = currentworkobject.Save(Overwrite, True, True)

            If SourceVeltaNoObject IsNot Nothing Then SourceVeltaNoObject.RootWorkObject.ResetValidationStatus()

            ' Refreshes this row and its validation state after the save.
            Refresh(True)

        End If

        'Restore connection coordinates
        currentconnection = TryCast(SourceVeltaNoObject, VeltaNoConnection)
        If currentconnection IsNot Nothing Then
            currentconnection.Position.StoredPosition = savedconnectionstartpos
            currentconnection.Point1.StoredPosition = savedconnectionendpos
        End If

        'Replace graphicalobject in library
        If prompt = True Then

            ' The library is updated only when the save reported success (prompt True).
            If EditorForm IsNot Nothing AndAlso currentgraphicalobject IsNot Nothing Then

                EditorForm.MainEditorContainer.LibraryEditor.CurrentLibrary.ReplaceOrAddGraphicalObject(currentgraphicalobject, CurrentLibraryFolder, False)

            End If

        End If

        SourceVeltaNoObject.Session.SuspendRefresh = False

    End Sub

    ''' <summary>
    ''' Like Save, but it calls SaveAs on the work object and always asks for a library folder in
    ''' the editor, even when the object is already in the library.
    ''' </summary>
    Private Sub SaveAs()

        'Save connection
        Dim savedconnectionstartpos, savedconnectionendpos As Point

        Dim currentconnection As VeltaNoConnection = TryCast(SourceVeltaNoObject, VeltaNoConnection)

        If currentconnection IsNot Nothing Then
            savedconnectionstartpos = currentconnection.Position.StoredPosition
            savedconnectionendpos = currentconnection.Point1.StoredPosition
        End If

        'Check if the graphicalobject belongs to the library
        Dim CurrentLibraryFolder As VeltaNoLibraryFolder = Nothing
        Dim EditorForm As VeltaNoEditorForm = TryCast(GetView.ParentVeltaNoUI, VeltaNoEditorForm)
        Dim currentgraphicalobject As VeltaNoGraphicalObject = TryCast(SourceVeltaNoObject, VeltaNoGraphicalObject)

        If EditorForm IsNot Nothing AndAlso currentgraphicalobject IsNot Nothing Then
            ParentQuery.ParentTreeView.GetView.ParentVeltaNoForm.ShowMessage(SourceVeltaNoObject.Session.Messages.GetMessage("VeltaNoGraphicalEditorItem_Save"))
            CurrentLibraryFolder = EditorForm.AskForLibraryFolder()
        End If

        Dim currentworkobject As VeltaNoWorkObject = TryCast(SourceVeltaNoObject, VeltaNoWorkObject)
        Dim prompt As Boolean = False

        If currentworkobject IsNot Nothing Then

            prompt = currentworkobject.SaveAs(True)

            ' Validation reset and row refresh happen only when SaveAs succeeded, unlike Save,
            ' which does them unconditionally.
            If prompt = True Then

                If currentgraphicalobject IsNot Nothing Then
                    currentgraphicalobject.RootWorkObject.ResetValidationStatus()
                End If

                Refresh(True)

            End If

        End If

        'Restore connection coordinates
        currentconnection = TryCast(SourceVeltaNoObject, VeltaNoConnection)
        If currentconnection IsNot Nothing Then
            currentconnection.Position.StoredPosition = savedconnectionstartpos
            currentconnection.Point1.StoredPosition = savedconnectionendpos
        End If

        'Replace graphicalobject in library
        If prompt = True Then

            If EditorForm IsNot Nothing AndAlso currentgraphicalobject IsNot Nothing Then

                EditorForm.MainEditorContainer.LibraryEditor.CurrentLibrary.ReplaceOrAddGraphicalObject(currentgraphicalobject, CurrentLibraryFolder, False)

            End If

        End If

        ' Sets the session flag to False at the end, as Save does.
        SourceVeltaNoObject.Session.SuspendRefresh = False

    End Sub

    ''' <summary>
    ''' Maps the ribbon item's function call to a PLC module class name. An unmatched call adds
    ''' nothing but still opens and closes the user function call.
    ''' </summary>
    Private Sub AddPLCModule(ByVal RibbonItem As VeltaNoRibbonItem)

        Dim plc As VeltaNoPLC = GetSelectedPLC()

        If plc Is Nothing Then Exit Sub

        InitialiseUserFunctionCall(RibbonItem.FunctionCall, False)

        Select Case RibbonItem.FunctionCall

            Case "AddDOModule"
                plc.AddModule("DO Module")

            Case "AddDIModule"
                plc.AddModule("DI Module")

            Case "AddAOModule"
                plc.AddModule("AO Module")

            Case "AddAIModule"
                plc.AddModule("AI Module")

        End Select

        CloseUserFunctionCall(RibbonItem.FunctionCall, False)

        Dim view As VeltaNoView = TryCast(GetView, VeltaNoView)
        If view Is Nothing Then Exit Sub

        ' After adding a module, the "Modules" query item is invoked only if it is in the
        ' ItemClicked state.
        Dim modulesqueryribbonitem As VeltaNoRibbonItem = view.ParentVeltaNoForm.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Modules")

        If modulesqueryribbonitem IsNot Nothing Then

            If modulesqueryribbonitem.Status = VeltaNoRibbonItem.Statuses.ItemClicked Then

                modulesqueryribbonitem.IconOrMenuClicked()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Loads a saved System file one or more times as children of the source object, renumbering
    ''' each copy and merging its locations.
    ''' </summary>
    Private Sub AddSystem(ByVal RibbonItem As VeltaNoRibbonItem)

        Dim SystemClass As VeltaNoClass

        SystemClass = SourceVeltaNoObject.Environment.GetClassByName("System")

        If SystemClass Is Nothing Then Exit Sub

        Dim HasGroundTerminal As Boolean = False

        ' Here the Ctrl state only decides whether a count is asked. It is checked both before and
        ' after the file dialog, so holding Ctrl at either moment is enough.
        If My.Computer.Keyboard.CtrlKeyDown Then HasGroundTerminal = True

        Dim KSPathAndFile As String

        KSPathAndFile = SourceVeltaNoObject.Session.ActiveUI.ShowOpenFileDialog(SystemClass.Catalogue.Path)

        ' A cancelled file dialog returns Nothing and ends the command.
        If KSPathAndFile Is Nothing Then Exit Sub

        'Check that the file is a sub-project file
        Dim LoadClassName As String = VeltaNoFileSystem.GetClassNameForSavedFile(KSPathAndFile)

        Dim loadok As Boolean

        ' Select Case True takes the first case whose expression is True. Only a trimmed class
        ' name of exactly "ElviNo.VeltaNoSystem" sets loadok.
        Select Case True

            Case LoadClassName Is Nothing, LoadClassName.Trim = ""
                loadok = False

            Case LoadClassName.Trim = "ElviNo.VeltaNoSystem"
                loadok = True

            Case Else
                loadok = False

        End Select

        If loadok = False Then

            VeltaNoGlobalStuff.Session.ShowMessage("The file you selected is invalid.  It must be a <b>System</b>.", MessageBoxButtons.OK, MessageBoxIcon.Warning)

        Else

            If My.Computer.Keyboard.CtrlKeyDown Then HasGroundTerminal = True

            Dim itemcount As Integer = 1
            Dim numberofitems As Integer = 1

            ' Same count prompt as InsertInTerminalStrip: repeats until CInt succeeds, and Cancel
            ' leaves before anything is loaded.
            If HasGroundTerminal Then

                Do

                    Dim prompt As String = SourceVeltaNoObject.Session.GetUserInput_OLD("Enter number of items you wish to create: ", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)

                    If prompt Is Nothing Then
                        Exit Sub
                    Else
                        Try
                            numberofitems = CInt(prompt)
                            Exit Do
                        Catch ex As Exception
                            SourceVeltaNoObject.Session.ShowMessage(SourceVeltaNoObject.Session.Messages.GetMessage("VeltaNoWorkObject_AddWorkObject"))
                        End Try
                    End If

                Loop

            End If

            For itemcount = 1 To numberofitems

                Dim NewVeltaNoSystem As VeltaNoObject

                ' Each pass reloads the same file, so a count of 3 gives three separate System
                ' copies under the source object.
                NewVeltaNoSystem = VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.Undefined, SourceVeltaNoObject, KSPathAndFile, False, "", False, False, False)

                Dim NewWorkObject As VeltaNoSystem = TryCast(NewVeltaNoSystem, VeltaNoSystem)

                If NewWorkObject IsNot Nothing Then

                    NewWorkObject.Renumber()
                    NewWorkObject.TryMergeLocationsOnSystemUse()

                Else

                    ' The warning appears once for each failed copy, and a loaded object that is
                    ' not a System is removed with DeleteFromLoad.
                    SourceVeltaNoObject.Session.ShowMessage("An error occured trying to add the sub-system element.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    If NewVeltaNoSystem IsNot Nothing Then NewVeltaNoSystem.DeleteFromLoad()

                End If

            Next itemcount

            Dim subprojectsqueryribbonitem As VeltaNoRibbonItem = RibbonItem.ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Sheets")

            If subprojectsqueryribbonitem IsNot Nothing Then

                If subprojectsqueryribbonitem.Status = VeltaNoRibbonItem.Statuses.ItemClicked Then

                    subprojectsqueryribbonitem.IconOrMenuClicked()

                End If

                ' Rows are expanded only when the "Sheets" query item exists.
                SubRowsExpanded = True

            End If

        End If

    End Sub

    ''' <summary>
    ''' Imports connectivity into the single selected work object, then invokes the "Wiring list"
    ''' query item whatever its status.
    ''' </summary>
    Private Sub ImportConnectivity()

        Dim view As VeltaNoView = TryCast(GetView, VeltaNoView)
        If view Is Nothing Then Exit Sub

        ' Zero or several selected items end the command without importing.
        If view.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count <> 1 Then Exit Sub

        Dim workobject As VeltaNoWorkObject = TryCast(view.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, VeltaNoWorkObject)
        If workobject Is Nothing Then Exit Sub

        workobject.ImportConnectivity()

        Dim wiringlistqueryribbonitem As VeltaNoRibbonItem = view.ParentVeltaNoForm.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Wiring list")

        If wiringlistqueryribbonitem IsNot Nothing Then

            wiringlistqueryribbonitem.IconOrMenuClicked()

        End If

    End Sub

    Private Sub AddAssemblySubPart()

        If SourceVeltaNoWorkObject Is Nothing Then Exit Sub

        SourceVeltaNoWorkObject.AddAssemblySubPart()

        ' The ribbon is reached through the parent query's tree view container rather than through
        ' GetView.
        Dim subpartsqueryribbonitem As VeltaNoRibbonItem = ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Sub parts")

        If subpartsqueryribbonitem IsNot Nothing AndAlso subpartsqueryribbonitem.Status = VeltaNoRibbonItem.Statuses.ItemClicked Then

            subpartsqueryribbonitem.IconOrMenuClicked()

        End If

    End Sub

    ''' <summary>
    ''' Creates sheets under the source work object, opens a view for each sheet in the editor tray,
    ''' and selects the root item of the last view opened.
    ''' </summary>
    Private Sub CreateSheet(ByVal RibbonItem As VeltaNoRibbonItem)

        If SourceVeltaNoWorkObject Is Nothing Then Exit Sub

        Dim newworkobjects As VeltaNoDictionary = SourceVeltaNoWorkObject.CreateSheets()

        If newworkobjects Is Nothing Then Exit Sub

        Dim currentview As VeltaNoView = Nothing

        ' Runs backwards, so currentview ends as the view for index 0. With three new sheets the
        ' views open for indices 2, 1, 0, and sheet 0's view is selected at the end.
        For i As Integer = newworkobjects.Count - 1 To 0 Step -1

            Dim newsheet As VeltaNoSheet = TryCast(newworkobjects.List(i), VeltaNoSheet)

            If newsheet IsNot Nothing Then

                Dim UIView As VeltaNoView = CType(GetView, VeltaNoView)

                ' Outside an editor form no view is opened and currentview stays Nothing, so
                ' nothing is selected below.
                If UIView.ParentVeltaNoEditorForm IsNot Nothing Then currentview = UIView.ParentVeltaNoEditorForm.MainEditorContainer.ViewTray.AddView(newsheet, False)

            End If

        Next

        Dim sheetsqueryribbonitem As VeltaNoRibbonItem = RibbonItem.ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Sheets")

        ' When more than one sheet was created and the "Sheets" query item is ItemNotClicked, it
        ' is invoked here.
        If newworkobjects.Count > 1 AndAlso sheetsqueryribbonitem IsNot Nothing AndAlso sheetsqueryribbonitem.Status = VeltaNoRibbonItem.Statuses.ItemNotClicked Then

            sheetsqueryribbonitem.IconOrMenuClicked()

        End If

        ' The status is read again after any invocation above, and the item is invoked again if it
        ' is now ItemClicked.
        If sheetsqueryribbonitem IsNot Nothing AndAlso sheetsqueryribbonitem.Status = VeltaNoRibbonItem.Statuses.ItemClicked Then

            sheetsqueryribbonitem.IconOrMenuClicked()

        End If

        SubRowsExpanded = True

        If currentview IsNot Nothing Then currentview.GraphicalDisplay.RootGraphicalEditorItem.Selected = True

    End Sub

    ''' <summary>
    ''' Imports an I/O list from the session's current library into the one selected project or
    ''' system and reports how many new I/O were added.
    ''' </summary>
    Private Sub ImportPLCIOList()

        Dim ok As Boolean = IsSelectedObjectProjectOrSystem()
        If ok = False Then Exit Sub

        Dim view As VeltaNoView = TryCast(GetView, VeltaNoView)
        If view Is Nothing Then Exit Sub

        If view.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count <> 1 Then Exit Sub

        Dim workobject As VeltaNoWorkObject = TryCast(view.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, VeltaNoWorkObject)
        If workobject Is Nothing Then Exit Sub

        ' The returned count is the number shown in the closing message.
        Dim itemscount As Integer = workobject.ImportIOList(VeltaNoGlobalStuff.Session.CurrentLibrary)

        Dim unassignediosqueryribbonitem As VeltaNoRibbonItem = view.ParentVeltaNoForm.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|UnassignedIOs")

        If unassignediosqueryribbonitem IsNot Nothing Then

            If unassignediosqueryribbonitem.Status = VeltaNoRibbonItem.Statuses.ItemClicked Then

                unassignediosqueryribbonitem.IconOrMenuClicked()

            End If

        End If

        CloseUserFunctionCall("ImportIOList", False)

        VeltaNoGlobalStuff.Session.ShowMessage("I/O import process completed.<br><br><strong>" & itemscount.ToString() & "</strong> new I/O were successfully imported.", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    ''' <summary>
    ''' Builds a new cable under the root work object of the first selected wire and places every
    ''' selected wire in it.
    ''' </summary>
    Private Sub CreateCable()

        If AreSelectedObjectsWires() = False Then Exit Sub

        ' The selection guard runs first, so the CType casts in the loop below operate on the
        ' wires that guard checked.
        Dim PrimaryWO As VeltaNoWorkObject = GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject.RootWorkObject
        If PrimaryWO Is Nothing Then Exit Sub

        Dim NewCable As New VeltaNoCable(PrimaryWO, "Cable", Nothing, False, False, False, Nothing)

        Dim ConnectionsList As New VeltaNoDictionary

        'Put the selected wires in a VeltaNoDictionary
        For Each uiitem As IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList

            Dim currentwire As VeltaNoWire = CType(uiitem.SourceVeltaNoObject, VeltaNoWire)
            ConnectionsList.Add(currentwire, "")

        Next

        ' The loop variable is reassigned for cabled wires, which only changes the object that
        ' Renumber receives.
        For Each uiitem As VeltaNoWire In ConnectionsList.List

            ' A wire already in a cable is copied, pasted into the new cable, and replaced by that
            ' copy. A free wire is moved into the new cable directly.
            If uiitem.ParentCable IsNot Nothing Then

                'Clone the connection
                uiitem.InternalCopy()
                Dim newwires As List(Of VeltaNoObject) = NewCable.Paste(True, True, True)

                ' An empty paste calls the session Undo and ends the command before the change
                ' event and display reset.
                If newwires Is Nothing OrElse newwires.Count = 0 Then
                    VeltaNoGlobalStuff.Session.Undo(True)
                    Exit Sub
                End If

                'Replace the connection with the clone, now a wire
                Dim NewWire As VeltaNoWire = CType(newwires(0), VeltaNoWire)
                uiitem.ReplaceWith(NewWire)
                uiitem = NewWire

            Else

                NewCable.AddAsChild(uiitem, False, uiitem.Parent)

            End If

            ' Each wire now in the new cable, whether pasted or moved, is renumbered.
            uiitem.Renumber()

        Next

        ' One children-changed event and one tree reset cover the whole batch.
        PrimaryWO.RaiseEvent_ObjectChildrenChanged()
        ParentQuery.ParentTreeView.ResetDisplay(False)

    End Sub

    ''' <summary>
    ''' Removes the link in one direction only, from the first selected object to the second, so
    ''' selection order decides which link is removed.
    ''' </summary>
    Private Sub ResetLinkedObjects()

        If AreSelectedObjectsLinked() = False Then Exit Sub

        Dim view As VeltaNoView = TryCast(GetView, VeltaNoView)
        If view Is Nothing Then Exit Sub

        Dim firstVeltaNoObject As VeltaNoObject = view.ParentVeltaNoUI.SelectedVeltaNoUIItems(0).SourceVeltaNoObject
        Dim secondVeltaNoObject As VeltaNoObject = view.ParentVeltaNoUI.SelectedVeltaNoUIItems(1).SourceVeltaNoObject

        firstVeltaNoObject.UnlinkFrom(secondVeltaNoObject, VeltaNoRelationalLink.LinkDirections.FirstObjectToSecondObject, "", True)

    End Sub

    ''' <summary>
    ''' Moves the selected terminal rows together next to the first selected terminal, provided the
    ''' query allows moving children.
    ''' </summary>
    Private Sub GroupSelectedTerminals()

        If GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count < 1 Then Exit Sub
        Dim mygridrow As VeltaNoGridRow = TryCast(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0), VeltaNoGridRow)
        If mygridrow Is Nothing Then Exit Sub
        Dim firstTerminal As VeltaNoTerminal = TryCast(mygridrow.SourceVeltaNoObject, VeltaNoTerminal)
        If firstTerminal Is Nothing Then Exit Sub
        Dim currentquery As VeltaNoGridRowExecutedQuery = mygridrow.ParentQuery
        If currentquery.AllowMoveChildren = False Then Exit Sub

        'Check that all selected items are terminals
        For Each selecteduiitem As IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList

            ' Every selected item must be a row of the same query with a terminal source. One
            ' mismatch ends the command before anything has moved.
            Dim gridrow As VeltaNoGridRow = TryCast(selecteduiitem, VeltaNoGridRow)

            If gridrow Is Nothing OrElse gridrow.ParentQuery IsNot currentquery Then Exit Sub

            Dim currentterminal As VeltaNoTerminal = TryCast(gridrow.SourceVeltaNoObject, VeltaNoTerminal)
            If currentterminal Is Nothing Then Exit Sub

        Next

        Dim selectettedrowsparent As VeltaNoObject = mygridrow.SourceVeltaNoObject.Parent
        Dim targetobject As VeltaNoObject = mygridrow.SourceVeltaNoObject
        Dim currentobject As VeltaNoObject

        ' Works from the last selected item to the first, and each moved object becomes the target
        ' of the next move. For a selection A, B, C: C moves against A, then B against C, then A
        ' against B.
        For index As Integer = GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count - 1 To 0 Step -1

            currentobject = GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(index).SourceVeltaNoObject
            ' All moves go through the parent of the first row's object.
            selectettedrowsparent.MoveChild(currentobject, targetobject, True)
            targetobject = currentobject

        Next

        ' Clears the cached values of the first terminal's strip after the moves.
        firstTerminal.ParentTerminalStrip.ResetCashedValues()

    End Sub

    ''' <summary>
    ''' Selects every row in this row's query whose terminal shares this terminal's equipotential.
    ''' </summary>
    Public Sub SelectTerminalsBasedOnNet()

        Dim Terminal1 As VeltaNoTerminal = TryCast(SourceVeltaNoObject, VeltaNoTerminal)
        If Terminal1 Is Nothing Then Exit Sub

        ' Only a terminal with exactly one junction is used. Rows with zero or several junctions
        ' are skipped the same way in the loop.
        If Terminal1.Junctions.Count <> 1 Then Exit Sub

        Dim TerminalJunction1 As VeltaNoTerminalJunction = CType(Terminal1.Junctions.List(0), VeltaNoTerminalJunction)

        Dim currentEquipotential As VeltaNoEquipotential = TerminalJunction1.GetEquipotential()
        If currentEquipotential Is Nothing Then Exit Sub

        Dim myview As VeltaNoView = TryCast(GetView, VeltaNoView)

        ' The selection is cleared before the loop, and this row is added back when it matches its
        ' own equipotential.
        myview.ParentVeltaNoForm.SelectedVeltaNoUIItems.Clear()

        For Each gridrow As VeltaNoGridRow In ParentQuery.Rows

            Terminal1 = TryCast(gridrow.SourceVeltaNoObject, VeltaNoTerminal)
            If Terminal1 Is Nothing Then Continue For
            If Terminal1.Junctions.Count <> 1 Then Continue For
            Dim CurrentTerminalJunction As VeltaNoTerminalJunction = CType(Terminal1.Junctions.List(0), VeltaNoTerminalJunction)

            ' Comparison uses Is, so rows match only when their junction returns the same
            ' equipotential object.
            If CurrentTerminalJunction.GetEquipotential() Is currentEquipotential Then
                myview.ParentVeltaNoForm.AddToSelectedItems(gridrow, True, True)
            End If

        Next

        ' Rebuilds the ribbon so it reflects the new selection.
        myview.ParentVeltaNoForm.SetRibbon()

    End Sub

    ''' <summary>
    ''' Creates a terminal strip under a project or system source and invokes the "Terminal Strips"
    ''' query item when it is ItemClicked.
    ''' </summary>
    Public Sub CreateTerminalStrip()

        Dim currentworkobject As VeltaNoWorkObject = TryCast(SourceVeltaNoObject, VeltaNoWorkObject)
        ' Any class that is neither a "Project" nor a "System" subclass ends the command before
        ' the strip is created.
        If currentworkobject.Class.IsSubClassOf("Project", True) = False AndAlso currentworkobject.Class.IsSubClassOf("System", True) = False Then Exit Sub

        currentworkobject.CreateTerminalStrip()

        Dim view As VeltaNoView = TryCast(GetView, VeltaNoView)
        Dim termstripsqueryribbonitem As VeltaNoRibbonItem = view.ParentVeltaNoForm.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Terminal Strips")

        If termstripsqueryribbonitem IsNot Nothing Then

            If termstripsqueryribbonitem.Status = VeltaNoRibbonItem.Statuses.ItemClicked Then

                termstripsqueryribbonitem.IconOrMenuClicked()

            End If

        End If

    End Sub

#End Region

End Class
