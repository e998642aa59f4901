' Handlers for the editor's ribbon commands, kept in a partial part of the main editor form. Each
' one reads the current selection (SelectedVeltaNoUIItems) or the root item of the active view,
' asks the user for input through GetUserInput_OLD, ShowMessage or ShowExplorer, and then acts on
' the model: layouts, connections, OPRs, template blocks and library files. Several commands first
' check that the active view shows a layout block through IsShownElementLayoutBlock, and others
' expect a single selected item or act on the first one. The help commands open a page in the
' default browser and report any failure to start it in a message box.
#Region "Official Imports"
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports System.IO
Imports System.Collections.ObjectModel
#End Region

Partial Public Class VeltaNoEditorForm
    Inherits VeltaNoForm
    Implements IVeltaNoMainEditor

#Region "Private Methods"

    ''' <summary>
    ''' Collects the wires to swap from the current selection. A selected connection with exactly
    ''' one associated wire contributes that wire, a selected wire contributes itself, and anything
    ''' else is skipped. With more than two items selected the result is empty, so callers get zero,
    ''' one or two wires; for example, one wire plus one connection with a single wire gives two
    ''' entries.
    ''' </summary>
    Private Function GetSelectedCableWiresToSwap() As ElviNo.VeltaNoDictionary
        Dim ReturnDictionary As New ElviNo.VeltaNoDictionary
        If SelectedVeltaNoUIItems.Count > 2 Then Return ReturnDictionary
        For Each UIItem In SelectedVeltaNoUIItems.InnerList
            Dim CurrentConnection = TryCast(UIItem.SourceVeltaNoObject, ElviNo.VeltaNoConnection)
            Dim CurrentWire = TryCast(UIItem.SourceVeltaNoObject, ElviNo.VeltaNoWire)
            Dim Condition As Boolean = True
            ' Condition is always True, so each branch runs exactly when its parenthesised test is
            ' True; a connection with no wire, or with two or more, is left out.
            If Condition = (CurrentConnection IsNot Nothing AndAlso CurrentConnection.AssociatedWires().Count = 1) Then
                ' Taking the first associated wire is enough, because the count was just checked
                ' to be 1.
                ReturnDictionary.Add(TryCast(CurrentConnection.AssociatedWires().List(0), ElviNo.VeltaNoWire))
            ElseIf Condition = (CurrentWire IsNot Nothing) Then
                ReturnDictionary.Add(CurrentWire)
            End If
        Next
        Return ReturnDictionary
    End Function

    ''' <summary>
    ''' Opens the explorer on the parent location of the shown layout block, using its "Elements
    ''' with no layout" query, to list elements not yet placed. It does nothing unless the active
    ''' view shows a layout block.
    ''' </summary>
    Private Sub ShowElementsWithNotLayout()
        If IsShownElementLayoutBlock() = False Then Exit Sub
        Dim SourceRowBlock = MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.SourceLayoutBlock
        ' The query belongs to the parent location, so a block without one ends the command
        ' quietly.
        If SourceRowBlock.ParentLocation Is Nothing Then Exit Sub
        Dim noLayoutQuery = SourceRowBlock.ParentLocation.ExplorerQueries.Item("Elements with no layout")
        Me.ShowExplorer(SourceRowBlock.ParentLocation, 0, 2,, noLayoutQuery)
    End Sub

    ''' <summary>
    ''' Asks for a connection name, creates a Net sub-class with that name, builds a new Connection
    ''' work object bound to that class and opens it in a new view.
    ''' </summary>
    Private Sub CreateNewConnection()
        Dim NetClass As ElviNo.VeltaNoClass = ElviNo.VeltaNoGlobalStuff.Session.Environment.GetClassByName("Connection")
        'Asking for input
        Dim ConnectionName As String = ""
        ' The prompt repeats until the name is free. The name must match neither an existing
        ' catalogue file name nor any class name, and an empty or cancelled answer ends the
        ' command. When the Connection class has no catalogue, the first name given is accepted.
        Do
            ConnectionName = Me.GetUserInput_OLD("Please enter the name of the connection you wish to create:", "NewConnection", MessageBoxButtons.OKCancel)
            If ConnectionName Is Nothing OrElse ConnectionName.Trim = "" Then Exit Sub 'Cancel!
            If NetClass.Catalogue IsNot Nothing Then
                ' File names are compared against the trimmed, upper-cased input, so "net1"
                ' clashes with a file listed as "NET1".
                If NetClass.Catalogue.GetExistingFileNames.Contains(ConnectionName.Trim.ToUpper) Then
                    Me.ShowMessage("A connection named <strong>" & ConnectionName & "</strong> already exist.  Please choose a different name.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ElseIf NetClass.Environment.GetClassByName(ConnectionName.Trim) IsNot Nothing Then
                    Me.ShowMessage("A class named <strong>" & ConnectionName & "</strong> already exist.  Please choose a different name.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop
        'Creating a connection
        Dim NetClass2 As ElviNo.VeltaNoClass = ElviNo.VeltaNoGlobalStuff.Session.Environment.GetClassByName("Net")
        'Create a new Net class
        If NetClass2 Is Nothing Then Exit Sub
        ' Returns the Net sub-class named after the input, creating it if needed; a failure ends
        ' the command before any connection is built.
        Dim MyNetClass As ElviNo.VeltaNoClass = NetClass2.GetOrCreateClass(ConnectionName)
        If MyNetClass Is Nothing Then Exit Sub

        Dim Connection As ElviNo.VeltaNoConnection = CType(ElviNo.VeltaNoWorkObject.CreateNewWorkObject(ElviNo.VeltaNoGlobalStuff.Session, "Connection", Nothing, False), ElviNo.VeltaNoConnection)
        ' The name comes from the returned class rather than the typed text, so the connection and
        ' its equipotential class carry the same name.
        Connection.Name = MyNetClass.Name
        Connection.EquipotentialClass = MyNetClass
        ' The default decoration is a reference expression to the parent's net number rather than
        ' fixed text.
        Connection.ConnectionText.Value = "<r:Parent.GetNet.Number>" ' Adding a decoration by default!

        If Connection IsNot Nothing Then
            'Adding the new connection to Main Editor!
            MainEditorContainer.ViewTray.AddView(Connection, True)
        End If
    End Sub

    ''' <summary>
    ''' Spaces the selected elements of the shown layout block evenly in the given orientation, at a
    ''' distance the user enters. Every selected item must be a graphical editor item with a source
    ''' graphical object; one that is not stops the command before the prompt appears.
    ''' </summary>
    Private Sub SpaceLayoutObjects(ByVal Orientation As ElviNo.VeltaNoLayoutBlock.SpacingOrientations)
        If IsShownElementLayoutBlock() = False Then Exit Sub
        Dim SourceRowBlock = MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.SourceLayoutBlock
        'Grabbing the (more than one) selected elements.
        Dim ElementsToSpace As New List(Of ElviNo.VeltaNoDictionary)
        For Each UIItem In SelectedVeltaNoUIItems.InnerList
            Dim CurrentChoice = TryCast(UIItem, VeltaNoGraphicalEditorItem)
            If CurrentChoice IsNot Nothing AndAlso CurrentChoice.SourceVeltaNoGraphicalObject IsNot Nothing Then
                ' The layout block receives each item's graphical context, not the editor item
                ' itself.
                ElementsToSpace.Add(CurrentChoice.GraphicalContext)
            Else
                Exit Sub
            End If
        Next
        'Asking for input!
        Dim TheDistance As Integer = 0
        Dim ModifiedValueStr As String = Nothing
        ' The distance is asked in the session's display units. The dialog offers only OK, so
        ' Nothing means it was closed without an answer.
        ModifiedValueStr = Me.GetUserInput_OLD("Please enter required distance (in " & ElviNo.VeltaNoGlobalStuff.Session.Units & "):", "0", MessageBoxButtons.OK)

        If ModifiedValueStr Is Nothing Then
            Exit Sub
        ElseIf ElviNo.VeltaNoSetting.VerifyValueFormat(ModifiedValueStr, ElviNo.VeltaNoSetting.Types.IntegerValue) = False Then
            Me.ShowMessage("Incorrect value entered!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        Else
            TheDistance = CInt(ModifiedValueStr)
            ' Zero is accepted and means no gap between elements; negative values are rejected.
            If TheDistance < 0 Then
                Me.ShowMessage("Incorrect value entered!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If
        ' ConvertMeasurementValue turns the display-unit distance into the value
        ' SpaceObjectsEvenly works in, and CInt rounds the result to a whole number.
        SourceRowBlock.SpaceObjectsEvenly(ElementsToSpace, Orientation, CInt(ElviNo.VeltaNoSetting.ConvertMeasurementValue(TheDistance)))
    End Sub

    ''' <summary>
    ''' Calls ResetLink on each selected item whose source object is a work block; other items are
    ''' skipped, and an empty selection does nothing.
    ''' </summary>
    Private Sub ResetLinkForWorkBlocks()
        For Each CurrentItem In SelectedVeltaNoUIItems.InnerList
            Dim CurrentGraphicalEditorItem = TryCast(CurrentItem, VeltaNoGraphicalEditorItem)
            If CurrentGraphicalEditorItem IsNot Nothing Then
                Dim CurrentWorkBlock = TryCast(CurrentGraphicalEditorItem.SourceVeltaNoObject, ElviNo.VeltaNoWorkBlock)
                If CurrentWorkBlock IsNot Nothing Then
                    CurrentWorkBlock.ResetLink()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the scale of the single selected graphical element from user input, offering its
    ''' current Scale(1) as the default text. Only index 1 of Scale is read or written, and any
    ''' selection other than exactly one item ends the command.
    ''' </summary>
    Private Sub SpecifyScaleFactor()
        If Me.SelectedVeltaNoUIItems.Count <> 1 Then Exit Sub
        Dim CurrentGraphicalObject = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoGraphicalElement)
        If CurrentGraphicalObject Is Nothing Then Exit Sub
        Dim ModifiedValueStr As String = Nothing
        ModifiedValueStr = Me.GetUserInput_OLD("Enter scaling factor", CurrentGraphicalObject.Scale(1).ToString(), MessageBoxButtons.OKCancel)
        ' A cancelled or blank answer leaves the scale unchanged.
        If ModifiedValueStr Is Nothing OrElse ModifiedValueStr.Trim = "" Then
            'Do nothing
            Exit Sub
        Else
            Try
                ' The text passes through GetRegionalisedDecimalValue before CSng, which parses it
                ' with the current culture's number format.
                ModifiedValueStr = ElviNo.VeltaNoProperty.GetRegionalisedDecimalValue(ModifiedValueStr)
                CurrentGraphicalObject.Scale(1) = CSng(ModifiedValueStr)
            Catch ex As Exception
                ' Any failure while converting the text or assigning the scale lands here; if CSng
                ' throws, the assignment never runs and the old scale stays.
                Me.ShowMessage("Incorrect value format for Scale!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Unlinks each selected OPR from every OPR it is linked to, then replaces the selection with
    ''' the root item of the active view.
    ''' </summary>
    Private Sub UnlinkOPRs()
        Dim AllSelection As ElviNo.VeltaNoDictionary = Me.SelectedOPRs()
        ' No selection list means there is nothing to unlink.
        If AllSelection Is Nothing Then Exit Sub
        Dim LayoutBlock As ElviNo.VeltaNoGraphicalObject = Nothing
        For Each CurrentOPR As ElviNo.VeltaNoOPR In AllSelection.List
            If LayoutBlock Is Nothing Then LayoutBlock = CurrentOPR.ParentGraphicalObject
            ' Each OPR is unlinked from its own LinkedOPRs collection, so links to OPRs outside
            ' the selection are removed as well.
            CurrentOPR.UnlinkFromOPRs(CurrentOPR.LinkedOPRs)
        Next
        'Refreshing!
        If MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then
            ' Clearing first and then adding the root item leaves exactly that one item selected,
            ' so no unlinked OPR stays selected.
            Me.SelectedVeltaNoUIItems.Clear()
            Me.AddToSelectedItems(MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem)
        End If
    End Sub

    ''' <summary>
    ''' Sizes the layout block of the active view to fit the elements laid out on it. A missing
    ''' view, root item or layout block ends the command silently.
    ''' </summary>
    Private Sub SetLayoutDimension()
        'Checking if the active view is indeed a VeltaNoLayoutBlock
        If MainEditorContainer.ViewTray.ActiveView Is Nothing Then Exit Sub
        If MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem Is Nothing Then Exit Sub
        Dim SourceLayoutBlock = MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.SourceLayoutBlock
        If SourceLayoutBlock Is Nothing Then Exit Sub
        ' With no children there is nothing to measure, so the user gets a message instead of a
        ' call to SetDimensionsBasedOnContent.
        If SourceLayoutBlock.ChildrenLayoutInstances.Count = 0 Then
            Me.ShowMessage("The layout must have layed out elements on it to be able to evaluated its required dimension.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            SourceLayoutBlock.SetDimensionsBasedOnContent()
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick the insertion point of the selected layout block from a dialog, inside a
    ''' user function call opened for this ribbon item.
    ''' </summary>
    Private Sub SetBlockInsertionPoint(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem)
        ' Both tests are evaluated every time; the TryCast below still guards against a selection
        ' that is not a layout block.
        If Me.IsSelectedGraphicalItemLayoutBlock() Or Me.IsSelectedRowLayoutBlock() Then
            Dim SelectedLayout = TryCast(Me.GetSelectedGraphicalObject(), ElviNo.VeltaNoLayoutBlock)
            If SelectedLayout IsNot Nothing Then
                ' The function call opened here is closed at the end of this block for every
                ' dialog response, so each open has a matching close.
                ElviNo.VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall(RibbonItem.FunctionCall)
                Dim Selector As New VeltaNoLayoutInsertionPointSelector()
                Selector.ShowDialog()
                Dim IsManualDefiniton As Boolean = False
                ' Each preset position and Cancelled set the ribbon item to Disable. Manual only
                ' sets IsManualDefiniton and leaves the ribbon item's status as it was.
                Select Case Selector.Response
                    Case VeltaNoLayoutInsertionPointSelector.Responses.Manual
                        IsManualDefiniton = True
                    Case VeltaNoLayoutInsertionPointSelector.Responses.Cancelled
                        RibbonItem.Status = VeltaNoRibbonItem.Statuses.Disable
                    Case VeltaNoLayoutInsertionPointSelector.Responses.FullCenter
                        SelectedLayout.SetInsertionPoint(ElviNo.VeltaNoLayoutBlock.DefaultInsertionPointPositions.FullCenter)
                        RibbonItem.Status = VeltaNoRibbonItem.Statuses.Disable
                    Case VeltaNoLayoutInsertionPointSelector.Responses.CenterTop
                        SelectedLayout.SetInsertionPoint(ElviNo.VeltaNoLayoutBlock.DefaultInsertionPointPositions.CenterTop)
                        RibbonItem.Status = VeltaNoRibbonItem.Statuses.Disable
                    Case VeltaNoLayoutInsertionPointSelector.Responses.CenterBottom
                        SelectedLayout.SetInsertionPoint(ElviNo.VeltaNoLayoutBlock.DefaultInsertionPointPositions.CenterBottom)
                        RibbonItem.Status = VeltaNoRibbonItem.Statuses.Disable
                    Case VeltaNoLayoutInsertionPointSelector.Responses.CenterLeft
                        SelectedLayout.SetInsertionPoint(ElviNo.VeltaNoLayoutBlock.DefaultInsertionPointPositions.CenterLeft)
                        RibbonItem.Status = VeltaNoRibbonItem.Statuses.Disable
                    Case VeltaNoLayoutInsertionPointSelector.Responses.CenterRight
                        SelectedLayout.SetInsertionPoint(ElviNo.VeltaNoLayoutBlock.DefaultInsertionPointPositions.CenterRight)
                        RibbonItem.Status = VeltaNoRibbonItem.Statuses.Disable
                End Select
                'Refrshing display
                If Selector.Response <> VeltaNoLayoutInsertionPointSelector.Responses.Cancelled And Selector.Response <> VeltaNoLayoutInsertionPointSelector.Responses.Manual Then
                    If MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then
                        MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.ParentVeltaNoContainer.ZoomAll()
                    End If
                End If
                ElviNo.VeltaNoGlobalStuff.Session.CloseUserFunctionCall(RibbonItem.FunctionCall, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the explorer on the Position of the first selected item when that item is a layout
    ''' instance, passing "X" as the fourth argument. Only the first item is used, even when more
    ''' are selected.
    ''' </summary>
    Private Sub SpecifyPosition()
        If Me.SelectedVeltaNoUIItems.Count = 0 Then Exit Sub
        Dim CurrentGraphicalObject = TryCast(Me.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, ElviNo.VeltaNoLayoutInstance)
        If CurrentGraphicalObject Is Nothing Then Exit Sub
        Dim Position = CurrentGraphicalObject.Position
        Me.ShowExplorer(Position, 1, 1, "X")
    End Sub

    ''' <summary>
    ''' Opens the template block for a class. The class is that of the object the selected work
    ''' block represents; otherwise the user picks one from the Component sub-class list. If the
    ''' library's block for that class sits in the folder of another class, it is copied, renamed,
    ''' saved and pasted into a folder for this class; otherwise the existing block is loaded from
    ''' its file. The result is opened in a new view.
    ''' </summary>
    Private Sub OpenTemplateBlockForClass()
        'Create or get a template or open the existing one!
        Dim ClassToCreateTemplateFor As ElviNo.VeltaNoClass = Nothing
        Dim SelectedObject As ElviNo.VeltaNoWorkBlock = TryCast(Me.GetSelectedGraphicalBlock(), ElviNo.VeltaNoWorkBlock)
        If SelectedObject IsNot Nothing AndAlso SelectedObject.RepresentedWorkObject IsNot Nothing Then
            ClassToCreateTemplateFor = SelectedObject.RepresentedWorkObject.Class
        End If

        If ClassToCreateTemplateFor Is Nothing Then
            Dim CoreComponentClass = ElviNo.VeltaNoGlobalStuff.Session.Environment.GetClassByName("Component")
            Dim ComponentClassQuery = CoreComponentClass.ExplorerQueries.Item("SubClassList")
            Dim AllSelection = Me.ShowExplorer(CoreComponentClass, 0, 2,, ComponentClassQuery)
            ' Only the first class chosen in the explorer is used.
            If AllSelection Is Nothing OrElse AllSelection.Count = 0 Then Exit Sub
            ClassToCreateTemplateFor = TryCast(AllSelection(0), ElviNo.VeltaNoClass)
            If ClassToCreateTemplateFor Is Nothing Then Exit Sub
        End If
        If ClassToCreateTemplateFor.Session.CurrentLibrary Is Nothing Then Exit Sub
        ' The library's graphical object for the class must be a graphical block; a class without
        ' one ends the command.
        Dim ExistingTemplateBlock = TryCast(ClassToCreateTemplateFor.Session.CurrentLibrary.GetGraphicalObjectForClass(ClassToCreateTemplateFor), ElviNo.VeltaNoGraphicalBlock)
        If ExistingTemplateBlock Is Nothing Then Exit Sub
        Dim NewTemplateBlock As ElviNo.VeltaNoGraphicalBlock = Nothing
        ' A block found under the folder of a different class, such as a parent class, is not this
        ' class's own template, so a copy is made for it.
        If ExistingTemplateBlock.ParentLibraryClassFolder.ReferencedClass IsNot ClassToCreateTemplateFor Then
            'Copy the block so we can create the template block in designated class folder!
            ExistingTemplateBlock.InternalCopy()
            Dim ColNewObject As List(Of ElviNo.VeltaNoObject) = ClassToCreateTemplateFor.Session.SavingFolder.Paste(False, True)
            If ColNewObject Is Nothing OrElse ColNewObject.Count = 0 Then Exit Sub
            NewTemplateBlock = TryCast(ColNewObject.Item(0), ElviNo.VeltaNoGraphicalBlock)
            If NewTemplateBlock Is Nothing Then Exit Sub
            ' For a class named "Motor" the block is named "TemplateBlockForMotor". Saving writes
            ' its file so the block can be loaded back from its path below.
            NewTemplateBlock.Name = "TemplateBlockFor" & ClassToCreateTemplateFor.Name
            NewTemplateBlock.Save()
            Dim NewLibraryClassFolder As ElviNo.VeltaNoLibraryClassFolder = ClassToCreateTemplateFor.Session.CurrentLibrary.GetOrCreateSpecificLibraryClass(ClassToCreateTemplateFor)
            If NewLibraryClassFolder Is Nothing Then Exit Sub
            ' The saved block is loaded from the environment path joined to its relative file
            ' path, then copied and pasted into the library folder for the class, so the library
            ' holds it too. The loaded object is the one shown in the view.
            Dim ColTemplateBlock As List(Of ElviNo.VeltaNoObject) = ClassToCreateTemplateFor.Session.LoadWorkObject(ClassToCreateTemplateFor.Session.Environment.EnvironmentPath & NewTemplateBlock.FilePath)
            If ColTemplateBlock.Count > 0 Then
                NewTemplateBlock = CType(ColTemplateBlock.Item(0), ElviNo.VeltaNoGraphicalBlock)
                NewTemplateBlock.InternalCopy()
                NewLibraryClassFolder.Paste(False, True)
            End If
        Else
            'Use existing path as file path to read data from!
            Dim ColTemplateBlock As List(Of ElviNo.VeltaNoObject) = ClassToCreateTemplateFor.Session.LoadWorkObject(ClassToCreateTemplateFor.Session.Environment.EnvironmentPath & ExistingTemplateBlock.FilePath)
            ' The existing block is loaded from its file, located the same way through the
            ' environment path.
            If ColTemplateBlock.Count > 0 Then NewTemplateBlock = CType(ColTemplateBlock.Item(0), ElviNo.VeltaNoGraphicalBlock)
        End If
        MainEditorContainer.ViewTray.AddView(NewTemplateBlock, True)
    End Sub

    ''' <summary>
    ''' Deletes from disk every file under the catalogue folders of the graphical object class and
    ''' of its sub-classes, in all subfolders and of any extension, whose path does not belong to an
    ''' object of the current library.
    ''' Nothing is confirmed with the user before deleting.
    ''' </summary>
    Private Sub CleanUnusedBlocks()
        'Preparing a collection of blocks that are in the library!
        If ElviNo.VeltaNoGlobalStuff.Session.CurrentLibrary Is Nothing Then Exit Sub
        ' Holds the full file path of every work object in the library except the library itself.
        ' Separators are normalised and the path is trimmed and upper-cased, so lookups ignore
        ' letter case.
        Dim ColLibFiles As New HashSet(Of String)
        For Each CurrentObject As ElviNo.VeltaNoBaseObject In ElviNo.VeltaNoGlobalStuff.Session.CurrentLibrary.GetSubObjectsCollection(ElviNo.VeltaNoGlobalStuff.Session.CurrentLibrary).List
            Dim CurrentWorkObject = TryCast(CurrentObject, ElviNo.VeltaNoWorkObject)
            ' Objects with a blank file path have no file to keep and are skipped.
            If CurrentWorkObject IsNot Nothing AndAlso CurrentWorkObject IsNot ElviNo.VeltaNoGlobalStuff.Session.CurrentLibrary AndAlso CurrentWorkObject.FilePath.Trim <> "" Then
                ColLibFiles.Add(CurrentWorkObject.GetFullFilePath().Replace("\", Path.DirectorySeparatorChar).Trim.ToUpper)
            End If
        Next
        'deleting all graphical object files that are not present in the library (that may be discarded from the library!)
        Dim GraphicalObjectClass As ElviNo.VeltaNoClass = ElviNo.VeltaNoGlobalStuff.Session.Environment.GetClassByName("Graphical object")
        ' Each class keeps its catalogue in its own folder under Catalogue (a saved block in that of
        ' Work block): the existing folders of the class and of its sub-classes are scanned.
        Dim GraphicalFiles() As String = (From CurrentClass In ElviNo.VeltaNoGlobalStuff.Session.Environment.GetClassList().Cast(Of ElviNo.VeltaNoClass)()
                                          Where CurrentClass.IsSubClassOf(GraphicalObjectClass.Name) AndAlso Directory.Exists(CurrentClass.Catalogue.Path)
                                          From CurrentFile In Directory.GetFiles(CurrentClass.Catalogue.Path, "*", SearchOption.AllDirectories) Select CurrentFile Distinct).ToArray()
        ' With no catalogue files found there is nothing to compare, so the command ends.
        If GraphicalFiles.Count = 0 Then Exit Sub
        For Each CurrentFile In GraphicalFiles
            ' A file is kept only when its trimmed, upper-cased path matches a library entry
            ' exactly; any other file is deleted at once.
            If Not ColLibFiles.Contains(CurrentFile.Trim.ToUpper) Then
                File.Delete(CurrentFile)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens the all-tutorials page in the default browser. A failure to start it is shown together
    ''' with the exception message.
    ''' </summary>
    Private Sub AccessAllTutorials()
        Try
            System.Diagnostics.Process.Start("https://support.example/forums/all-tutorials")
        Catch ex As Exception
            ElviNo.VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser to reach the tutorials page." & vbNewLine & vbNewLine &
                                            "Error detail: " & ex.Message,
                                            MessageBoxButtons.OK,
                                            MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a cross reference to the selected block when that block is a work block or an OPR,
    ''' gives it one construction point at (300, -300), and refreshes the active view. Any other
    ''' selection does nothing.
    ''' </summary>
    Private Sub AddCrossRefToSelectedWorkBlock()
        Dim SelectedBlock = Me.GetSelectedGraphicalBlock()
        If SelectedBlock Is Nothing Then Exit Sub
        Dim SelectedWorkBlock = TryCast(SelectedBlock, ElviNo.VeltaNoWorkBlock)
        Dim SelectedOPR = TryCast(SelectedBlock, ElviNo.VeltaNoOPR)
        If SelectedWorkBlock Is Nothing AndAlso SelectedOPR Is Nothing Then Exit Sub
        ' The cross reference is built from the selected block; the False argument is passed as
        ' given.
        Dim CrossRef As New ElviNo.VeltaNoCrossReference(SelectedBlock, False)
        CrossRef.AddConstructionPoint(New Point(300, -300))
        If MainEditorContainer.ViewTray.ActiveView Is Nothing = False Then
            MainEditorContainer.ViewTray.ActiveView.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' The ribbon item is not read here; the command only redraws the graphical display of the
    ''' active view, and does nothing when no view is open.
    ''' </summary>
    Private Sub ShowOrHideEmptyAttributeNamesForCurrentView(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem)
        If MainEditorContainer.ViewTray.ActiveView Is Nothing Then Exit Sub
        MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.Refresh()
    End Sub

    ''' <summary>
    ''' Lets the user pick a library through the Catalogue query of the Library class, makes it the
    ''' library editor's current library, and then rebuilds the thumbnail viewer and refreshes the
    ''' editor.
    ''' </summary>
    Private Sub OpenLibrary()
        Dim LibraryClass = ElviNo.VeltaNoGlobalStuff.Session.Environment.GetClassByName("Library")
        Dim CatalogueQuery = LibraryClass.ExplorerQueries.Item("Catalogue")
        Dim AllSelection = Me.ShowExplorer(LibraryClass, 1, 2, , CatalogueQuery)
        If AllSelection Is Nothing OrElse AllSelection.Count = 0 Then Exit Sub
        ' Only the first selected object is used, and only when it is a library.
        Dim MainLibrary As ElviNo.VeltaNoLibrary = TryCast(AllSelection(0), ElviNo.VeltaNoLibrary)
        If MainLibrary Is Nothing Then Exit Sub
        MainEditorContainer.LibraryEditor.CurrentLibrary = MainLibrary
        MainEditorContainer.LibraryEditor.SetThumbnailViewer()
        MainEditorContainer.LibraryEditor.Refresh()
    End Sub

    ''' <summary>
    ''' Opens the forum page in the default browser, reporting a failure to start it the same way as
    ''' the tutorial commands.
    ''' </summary>
    Private Sub AccessForum()
        Try
            System.Diagnostics.Process.Start("https://support.example/forums/got-question-got-issue")
        Catch ex As Exception
            ElviNo.VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser to reach the Forum." & vbNewLine & vbNewLine &
                                                               "Error detail: " & ex.Message,
                                                               MessageBoxButtons.OK,
                                                               MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AccessPrintingTutorials()
        ' The tutorial statistic is recorded before the browser starts, so it is counted even if
        ' opening the page fails.
        VeltaNoGlobalStuff.SetUserStat(VeltaNoGlobalStuff.UserStatsLabels.TutorialStat)
        Try
            System.Diagnostics.Process.Start("https://support.example/forums/all-tutorials/printing")
        Catch ex As Exception
            ElviNo.VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser to reach the Tutorials." & vbNewLine & vbNewLine &
                                                               "Error detail: " & ex.Message,
                                                               MessageBoxButtons.OK,
                                                               MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Records the tutorial statistic, then opens the get-flying tutorial page.
    ''' </summary>
    Private Sub AccessGetFlyingTutorials()
        VeltaNoGlobalStuff.SetUserStat(VeltaNoGlobalStuff.UserStatsLabels.TutorialStat)
        Try
            System.Diagnostics.Process.Start("https://support.example/forums/tutorials/get-flying")
        Catch ex As Exception
            ElviNo.VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser to reach the Tutorials." & vbNewLine & vbNewLine &
                                                               "Error detail: " & ex.Message,
                                                               MessageBoxButtons.OK,
                                                               MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Records the tutorial statistic, then opens the get-better tutorial page.
    ''' </summary>
    Private Sub AccessGetBetterTutorials()
        VeltaNoGlobalStuff.SetUserStat(VeltaNoGlobalStuff.UserStatsLabels.TutorialStat)
        Try
            System.Diagnostics.Process.Start("https://support.example/forums/tutorials/get-better")
        Catch ex As Exception
            ElviNo.VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser to reach the Tutorials." & vbNewLine & vbNewLine &
                                                               "Error detail: " & ex.Message,
                                                               MessageBoxButtons.OK,
                                                               MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Records the tutorial statistic, then opens the block generator tutorial page.
    ''' </summary>
    Private Sub AccessBlockGeneratorTutorial()
        VeltaNoGlobalStuff.SetUserStat(VeltaNoGlobalStuff.UserStatsLabels.TutorialStat)
        Try
            System.Diagnostics.Process.Start("https://support.example/forums/all-tutorials/block-generator")
        Catch ex As Exception
            ElviNo.VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser to reach the Tutorials." & vbNewLine & vbNewLine &
                                                               "Error detail: " & ex.Message,
                                                               MessageBoxButtons.OK,
                                                               MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Records the tutorial statistic, then opens the terminal strip tutorial page.
    ''' </summary>
    Private Sub AccessTerminalStripTutorials()
        VeltaNoGlobalStuff.SetUserStat(VeltaNoGlobalStuff.UserStatsLabels.TutorialStat)
        Try
            System.Diagnostics.Process.Start("https://support.example/forums/all-tutorials/managing-terminal-strips")
        Catch ex As Exception
            ElviNo.VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser to reach the Tutorials." & vbNewLine & vbNewLine &
                                                               "Error detail: " & ex.Message,
                                                               MessageBoxButtons.OK,
                                                               MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Records the tutorial statistic, then opens the get-started tutorial page.
    ''' </summary>
    Private Sub AccessGetStartedTutorials()
        VeltaNoGlobalStuff.SetUserStat(VeltaNoGlobalStuff.UserStatsLabels.TutorialStat)
        Try
            System.Diagnostics.Process.Start("https://support.example/forums/tutorials/get-started")
        Catch ex As Exception
            ElviNo.VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser to reach the Tutorials." & vbNewLine & vbNewLine &
                                                               "Error detail: " & ex.Message,
                                                               MessageBoxButtons.OK,
                                                               MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class
