' Adds catalogue and component editing commands to the main editor form: opening tutorials,
' opening or creating work field classes, opening components and PLC modules from catalogue files,
' adding channels, generating graphical blocks and creating new PLC and I/O modules. Most commands
' first pick a source object from the current selection, an explorer dialog or a file dialog. They
' then open that object in a new view through MainEditorContainer.ViewTray.AddView, and may click
' a query ribbon item ("Displayed Property Definitions" or "Terminals per channels") if the ribbon
' template has it and it is enabled. Channel and module creation calls CloseUserFunctionCall with
' the ribbon item's function call when it finishes, and AddComponentChannel also calls
' InitialiseUserFunctionCall first. GenerateGraphicalBlock relies on
' GetCurrentBlockGeneratorObject to return both the generator object and, by reference, the
' channel groups taken from the selection.
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports System.Windows.Forms
Imports ElviNo.VeltaNoGlobalStuff
Imports System.IO

Partial Public Class VeltaNoEditorForm
    Inherits VeltaNoForm
    Implements IVeltaNoMainEditor


    ''' <summary>
    ''' Records the tutorial stat before trying to open the browser, so the stat is set even when
    ''' the launch fails. A launch failure is shown to the user with the exception message instead
    ''' of being thrown.
    ''' </summary>
    Private Sub AccessCatalogueToolsTutorial()
        SetUserStat(UserStatsLabels.TutorialWatchedFirstTime)
        Try
            Process.Start("https://tutorials.example/forums/all-tutorials/catalogue-tools")
        Catch ex As Exception
            Session.ShowMessage("There was an issue starting your default browser to reach the Tutorials." _
             & vbNewLine & vbNewLine & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Works the same way as the catalogue tutorial and records the same stat label; only the page
    ''' that is opened differs.
    ''' </summary>
    Private Sub AccessDrawingToolsTutorial()
        SetUserStat(UserStatsLabels.TutorialWatchedFirstTime)
        Try
            Process.Start("https://tutorials.example/forums/all-tutorials/drawing-tools-overview")
        Catch ex As Exception
            Session.ShowMessage("There was an issue starting your default browser to reach the Tutorials." _
             & vbNewLine & vbNewLine & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Select Case True tests the cases in order, so the second case is reached only when
    ''' CurrentBlock is not Nothing. If the selection is not a work block, the selected work
    ''' object's class is opened. If it is a work block that represents no work object, nothing
    ''' happens.
    ''' </summary>
    Private Sub ExploreClass()
        Dim CurrentBlock As VeltaNoWorkBlock = TryCast(GetSelectedGraphicalBlock, VeltaNoWorkBlock)
        Select Case True
            Case CurrentBlock Is Nothing
                Dim CurrentObject As VeltaNoWorkObject = GetSelectedWorkObject()
                If CurrentObject IsNot Nothing Then
                    OpenClass(CurrentObject.Class)
                End If
            Case CurrentBlock.RepresentedWorkObject IsNot Nothing
                OpenClass(CurrentBlock.RepresentedWorkObject.Class)
        End Select
    End Sub

    ''' <summary>
    ''' With no class passed in, the user picks one in an explorer that runs the environment's "Work
    ''' field class list" query. Only the first selected object is used, and cancelling or picking
    ''' something that is not a class ends the method without opening a view.
    ''' </summary>
    Private Sub OpenClass(Optional SourceClass As VeltaNoClass = Nothing)
        If SourceClass Is Nothing Then
            Dim ExplorerFlag As Boolean = False
            Dim SelectedObects As List(Of VeltaNoObject) = ShowExplorer(Session.Environment, VeltaNoInterfaces.VeltaNoViewSetups.None, VeltaNoInterfaces.TreeViewSetups.RestrictDown, "",
                                                                       CType(Session.Environment, VeltaNoObject).ExplorerQueries()("Work field class list"),
                                                                       True, "", False, False, ExplorerFlag, False)
            If SelectedObects Is Nothing OrElse SelectedObects.Count = 0 Then
                Exit Sub
            Else
                SourceClass = TryCast(SelectedObects(0), VeltaNoClass)
                If SourceClass Is Nothing Then Exit Sub
            End If
        End If
        Dim SourceView As VeltaNoView = MainEditorContainer.ViewTray.AddView(SourceClass, Nothing, False, False, False)
        ' Expands the fields of the root row so the class settings are visible at once. The query
        ' below is then run against this new view.
        SourceView.TreeView.RootRow.FieldsExpanded = True
        Dim SourceRibbonItem As VeltaNoRibbonItem = FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Displayed Property Definitions")
        ' When the ribbon template lacks this function call or the item is disabled, the view
        ' stays open with no query applied.
        If SourceRibbonItem IsNot Nothing AndAlso SourceRibbonItem.Status = VeltaNoRibbonItem.Statuses.Enabled Then
            SourceRibbonItem.IconOrMenuClicked()
        End If
    End Sub

    ''' <summary>
    ''' Holding Shift lets the user pick the parent class in an explorer; otherwise the parent is
    ''' "Component". Either way the parent must descend from "Work field classes", or nothing is
    ''' created.
    ''' </summary>
    Protected Overrides Sub CreateComponentClass()
        Dim TargetClass As VeltaNoClass = Nothing
        If My.Computer.Keyboard.ShiftKeyDown Then 'User is asking for a subclass.
            Dim ExplorerFlag As Boolean = False
            Dim SelectedObects As List(Of VeltaNoObject) =
                    ShowExplorer(Session.Environment, VeltaNoInterfaces.VeltaNoViewSetups.None, VeltaNoInterfaces.TreeViewSetups.RestrictDown, "",
                                 CType(Session.Environment, VeltaNoObject).ExplorerQueries()("Work field class list"),
                                 True, "", False, False, ExplorerFlag, False)
            If SelectedObects Is Nothing OrElse SelectedObects.Count = 0 Then
                Exit Sub
            Else
                TargetClass = TryCast(SelectedObects(0), VeltaNoClass)
            End If
        Else
            TargetClass = Session.Environment.GetClassByName("Component")
        End If
        If TargetClass Is Nothing OrElse TargetClass.IsSubClassOf("Work field classes", True) = False Then Exit Sub
        Dim NewName As String = ""
        ' The prompt repeats until the name is not a key in the environment's class list. Each
        ' retry is prefilled with the rejected name, and a blank entry or cancel ends the method.
        ' Example: entering an existing "Motor" shows the warning, then the prompt reappears
        ' holding "Motor".
        While True
            NewName = TargetClass.Session.GetUserInput_OLD("Enter name for new class:", NewName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
            If String.IsNullOrWhiteSpace(NewName) Then Exit Sub
            'Check if name is already used:
            If CType(TargetClass, VeltaNoObject).Environment.ClassList.ContainsKey(NewName) = False Then
                Exit While
            Else
                TargetClass.Session.ShowMessage("A class named '" & NewName & "' already exists.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End While
        Dim NewComponentClass As New VeltaNoClass(TargetClass, NewName, False, False, False, "")
        ' Every class created here gets the two string settings "Root" and "IEC Root" before it is
        ' shown.
        NewComponentClass.AddSetting("Root", VeltaNoSetting.Types.String, "", False, False, True, False)
        NewComponentClass.AddSetting("IEC Root", VeltaNoSetting.Types.String, "", False, False, True, False)

        ' Opens the new class in a view the same way OpenClass does, so its settings can be edited
        ' straight away.
        Dim SourceView As VeltaNoView = MainEditorContainer.ViewTray.AddView(NewComponentClass, Nothing, False, False, False)
        SourceView.TreeView.RootRow.FieldsExpanded = True
        Dim SourceRibbonItem As VeltaNoRibbonItem = FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Displayed Property Definitions")
        If SourceRibbonItem IsNot Nothing AndAlso SourceRibbonItem.Status = VeltaNoRibbonItem.Statuses.Enabled Then
            SourceRibbonItem.IconOrMenuClicked()
        End If
    End Sub

    ''' <summary>
    ''' Only opens an existing "Manufacturers" list of values; if the environment has none, the
    ''' method returns without creating one.
    ''' </summary>
    Private Sub EditManufacturersList()
        Dim ManufacturersList As VeltaNoListOfValues = Nothing
        If Session.Environment.ListOfValues.ContainsKey("Manufacturers") Then
            ManufacturersList = Session.Environment.ListOfValues("Manufacturers")
        Else 'If the user has no list of manufacturers, we'll not help them create one.
            Exit Sub
        End If
        Dim SourceView As VeltaNoView = MainEditorContainer.ViewTray.AddView(ManufacturersList, Nothing, False, False, False)
        SourceView.TreeView.RootRow.FieldsExpanded = True
    End Sub

    ''' <summary>
    ''' Needs a "PLC Module" class, whose catalogue path is the starting folder of the file dialog.
    ''' A cancelled or blank path ends the method.
    ''' </summary>
    Private Sub OpenPLCModule()
        Dim ComponentClass As VeltaNoClass = Session.Environment.GetClassByName("PLC Module")
        If ComponentClass Is Nothing Then Exit Sub
        Dim FilePath As String = ShowOpenFileDialog(ComponentClass.Catalogue.Path, "", "")
        If FilePath Is Nothing OrElse FilePath.Trim = "" Then Exit Sub

        ' A file that loads as anything other than a VeltaNoPLCModule is ignored. The module is
        ' opened in a view and the "Terminals per channels" query is run on it when that ribbon
        ' item is enabled.
        Dim LoadedPLCModule As VeltaNoPLCModule = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.VeltaNoFile, Session, FilePath, False, "", False, False, False), VeltaNoPLCModule)
        If LoadedPLCModule Is Nothing Then Exit Sub
        Dim SourceView As VeltaNoView = MainEditorContainer.ViewTray.AddView(LoadedPLCModule, Nothing, True, False, False)
        Dim SourceRibbonItem As VeltaNoRibbonItem = FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Terminals per channels")
        If SourceRibbonItem IsNot Nothing AndAlso SourceRibbonItem.Status = VeltaNoRibbonItem.Statuses.Enabled Then
            SourceRibbonItem.IconOrMenuClicked()
        End If

    End Sub

    ''' <summary>
    ''' Works out which catalogue file to load, then opens it in a view and runs "Terminals per
    ''' channels" on it.
    ''' </summary>
    Private Sub OpenComponent()
        Dim FilePath As String = ""
        'Looking if we're working with an open Block:
        Dim SourceWorkObject As VeltaNoWorkObject = GetSelectedWorkObject()
        Dim SelectedWorkBlock As VeltaNoWorkBlock = TryCast(SourceWorkObject, VeltaNoWorkBlock)
        ' Cases are tried in order. First, a selected block whose represented object was saved
        ' opens that object's file, while an unsaved one is refused with a message. Second, a
        ' selected saved work field element opens its own file. Third, a block with a default part
        ' number and a class opens a file built from them. Otherwise the user chooses the file.
        Select Case True
            Case SelectedWorkBlock IsNot Nothing AndAlso SelectedWorkBlock.RepresentedWorkObject IsNot Nothing
                If SelectedWorkBlock.RepresentedWorkObject.FilePath.Trim <> "" Then
                    FilePath = SelectedWorkBlock.RepresentedWorkObject.GetFullFilePath(Nothing)
                Else
                    ShowMessage("This component is not saved to catalogue.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            ' ShouldOpenSelectedElementForBlockGenerator returns True only for a non-Nothing work
            ' object with a file path, so reading SourceWorkObject.Class here is reached only in
            ' that case.
            Case ShouldOpenSelectedElementForBlockGenerator(SourceWorkObject) 'A work field class has been selected in tree view.
                If SourceWorkObject.Class.IsSubClassOf("Work field classes", True) Then
                    FilePath = SourceWorkObject.GetFullFilePath(Nothing)
                Else
                    ShowMessage("This element can not be opened through this feature.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            ' Builds the path from the class catalogue folder, the part number and the
            ' ".VeltaNoFile" extension. Example: folder "Cat" and part number "AB-12" give "Cat" &
            ' separator & "AB-12.VeltaNoFile".
            Case SelectedWorkBlock IsNot Nothing AndAlso SelectedWorkBlock.DefaultPartNumber <> "" AndAlso SelectedWorkBlock.WorkObjectClass IsNot Nothing
                'This case may happen when user copy/paste a generator.
                FilePath = SelectedWorkBlock.WorkObjectClass.Catalogue.Path & Path.DirectorySeparatorChar & SelectedWorkBlock.DefaultPartNumber & ".VeltaNoFile"
            ' The user first picks a subclass of "Component" through its "SubClassList" query,
            ' then a file in that subclass's catalogue folder. Cancelling either step ends the
            ' method.
            Case Else 'Let the user chose a component to open:
                Dim ComponentClass As VeltaNoClass = Session.Environment.GetClassByName("Component")
                If ComponentClass Is Nothing Then Exit Sub
                Dim ExplorerFlag As Boolean = False
                Dim SelectedObjects As List(Of VeltaNoObject) = ShowExplorer(ComponentClass, VeltaNoInterfaces.VeltaNoViewSetups.None, VeltaNoInterfaces.TreeViewSetups.RestrictDown, "",
                                                                            ComponentClass.ExplorerQueries()("SubClassList"),
                                                                            True, "", False, False, ExplorerFlag, False)
                If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then
                    Exit Sub
                Else
                    Dim SelectedClass As VeltaNoClass = TryCast(SelectedObjects(0), VeltaNoClass)
                    If SelectedClass Is Nothing Then Exit Sub
                    FilePath = ShowOpenFileDialog(SelectedClass.Catalogue.Path, "", "")
                    If FilePath Is Nothing OrElse FilePath.Trim = "" Then
                        Exit Sub
                    End If
                End If
        End Select

        ' If the file does not load as a work object, no view is opened.
        Dim LoadedWorkObject As VeltaNoWorkObject = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.VeltaNoFile, Session, FilePath, False, "", False, False, False), VeltaNoWorkObject)
        If LoadedWorkObject Is Nothing Then Exit Sub
        Dim SourceView As VeltaNoView = MainEditorContainer.ViewTray.AddView(LoadedWorkObject, Nothing, True, False, False)
        Dim SourceRibbonItem As VeltaNoRibbonItem = FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Terminals per channels")
        If SourceRibbonItem IsNot Nothing AndAlso SourceRibbonItem.Status = VeltaNoRibbonItem.Statuses.Enabled Then
            SourceRibbonItem.IconOrMenuClicked()
        End If

    End Sub

    ''' <summary>
    ''' Returns True only for a work object that has a non-blank file path and whose class descends
    ''' from "Work field classes" but not from "Project" or "System". Nothing, a blank path, and
    ''' "Project" or "System" classes are caught by the first case and return False.
    ''' </summary>
    Private Function ShouldOpenSelectedElementForBlockGenerator(SourceWorkObject As VeltaNoWorkObject) As Boolean
        Select Case True
            Case SourceWorkObject Is Nothing, SourceWorkObject.FilePath.Trim = "", SourceWorkObject.Class.IsSubClassOf("Project", True), _
                 SourceWorkObject.Class.IsSubClassOf("System", True)
                Return False
            Case SourceWorkObject.Class.IsSubClassOf("Work field classes", True)
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' The target is the root object of the active view, and only while that view shows its tree
    ''' view. Without one, the method returns before any user function call is initialised.
    ''' </summary>
    Private Sub AddComponentChannel(RibbonItem As VeltaNoRibbonItem)
        Dim SelectedPLC As VeltaNoWorkObject = Nothing
        If MainEditorContainer.ViewTray IsNot Nothing AndAlso MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then
            If MainEditorContainer.ViewTray.ActiveView.TreeViewShown Then
                SelectedPLC = TryCast(MainEditorContainer.ViewTray.ActiveView.RootObject, VeltaNoWorkObject)
            End If
        End If
        If SelectedPLC Is Nothing Then Exit Sub
        Dim NumberOfChannelsToAdd As Integer = 1
        InitialiseUserFunctionCall(RibbonItem.FunctionCall, True)

        ' Holding Shift asks for a terminal count, except for the left and right com port calls,
        ' which always add one. Non-numeric input shows a warning and asks again. A blank entry or
        ' cancel closes the function call and exits without adding anything.
        If My.Computer.Keyboard.ShiftKeyDown AndAlso RibbonItem.FunctionCall <> "AddLeftComPort" AndAlso RibbonItem.FunctionCall <> "AddRightComPort" Then
            Dim SelectedNumberOfTerminals As String
            While True
                SelectedNumberOfTerminals = GetUserInput_OLD("Enter number of terminals required:", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If String.IsNullOrWhiteSpace(SelectedNumberOfTerminals) = False Then
                    Try
                        ' CInt converts the text to an Integer, for example "4" gives 4; text it
                        ' cannot convert throws, which leads to the retry above.
                        NumberOfChannelsToAdd = CInt(SelectedNumberOfTerminals)
                    Catch ex As Exception
                        ShowMessage("You must enter a number!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Continue While
                    End Try
                    Exit While
                Else
                    CloseUserFunctionCall(RibbonItem.FunctionCall, False)
                    Exit Sub
                End If
            End While
        End If


        ' AddChannel creates the group from the function call name. The loop then adds ports until
        ' the group holds the requested count. Example: a new group with 1 port and a count of 4
        ' runs X = 1 to 3 and ends with 4 ports. If the group already holds the count or more, the
        ' loop adds none and no port is removed.
        Dim NewGroupedConnectionPort As VeltaNoConnectionPortGroup = SelectedPLC.AddChannel(RibbonItem.FunctionCall)
        If NewGroupedConnectionPort IsNot Nothing Then
            Dim PreviousNumberOfConnectionPorts As Integer = NewGroupedConnectionPort.GroupedConnectionPorts.Count
            For X As Integer = PreviousNumberOfConnectionPorts To NumberOfChannelsToAdd - 1
                NewGroupedConnectionPort.AddConnectionPort()
            Next
        End If
        ' The function call is closed whether or not AddChannel returned a group. The query is
        ' then refreshed to show the new terminals.
        CloseUserFunctionCall(RibbonItem.FunctionCall, False)
        Dim SourceRibbonItem As VeltaNoRibbonItem = FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Terminals per channels")
        If SourceRibbonItem IsNot Nothing AndAlso SourceRibbonItem.Status = VeltaNoRibbonItem.Statuses.Enabled Then
            SourceRibbonItem.IconOrMenuClicked()
        End If

    End Sub

    ''' <summary>
    ''' Creates one graphical block per channel group of the current generator object and adds each
    ''' to a library folder the user chooses. Afterwards it saves the generator and offers to delete
    ''' it.
    ''' </summary>
    Private Sub GenerateGraphicalBlock()
        Dim SourceBlockGeneratorObject As VeltaNoWorkObject = Nothing
        Dim ConnectionPortGroupDictionaryList As List(Of VeltaNoDictionary) = Nothing
        SourceBlockGeneratorObject = GetCurrentBlockGeneratorObject(ConnectionPortGroupDictionaryList)
        If SourceBlockGeneratorObject Is Nothing Then Exit Sub
        ' A catalogue ID property is required because it supplies the default block name and the
        ' "CatalogueID" prompt variable set further down.
        If SourceBlockGeneratorObject.CatalogueIDProperty Is Nothing Then
            ShowMessage("No CatalogueID property defined for " & SourceBlockGeneratorObject.Class.Name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Dim NewBlockObjectName As String = SourceBlockGeneratorObject.GetFilePathOrNameFromCatalogueID(True)
        NewBlockObjectName = Session.GetUserInput_OLD("Enter block's name:", NewBlockObjectName, MessageBoxButtons.OKCancel, MessageBoxIcon.None)
        ' Only a cancelled prompt, which returns Nothing, stops here; the typed name is trimmed
        ' when it is applied to each block.
        If NewBlockObjectName Is Nothing Then Exit Sub
        ' When the generator came from the view's root row, GetCurrentBlockGeneratorObject leaves
        ' the list as Nothing, so the groups are asked of the generator itself. An empty result
        ' ends the method.
        If ConnectionPortGroupDictionaryList Is Nothing Then ConnectionPortGroupDictionaryList = SourceBlockGeneratorObject.GetChannelsGroupToGenerate()
        If ConnectionPortGroupDictionaryList Is Nothing OrElse ConnectionPortGroupDictionaryList.Count = 0 Then Exit Sub

        ShowMessage(VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoEditorForm_CreatePLCModuleGraphicalBlock2"))

        Dim SourceVeltaNoFolder As VeltaNoLibraryFolder = AskForLibraryFolder()
        If SourceVeltaNoFolder Is Nothing Then Exit Sub
        ' With more than one group, each block name gets a position suffix. Example: name "PLC-1"
        ' and 3 groups give "PLC-1 (1 of 3)", "PLC-1 (2 of 3)" and "PLC-1 (3 of 3)". If a block
        ' cannot be generated, the method ends, and blocks already saved and added stay in the
        ' library.
        For X As Integer = 1 To ConnectionPortGroupDictionaryList.Count
            Dim NewPLCGraphicalBlock As VeltaNoWorkBlock = SourceBlockGeneratorObject.GenerateGraphicalBlock(ConnectionPortGroupDictionaryList(X - 1))
            If NewPLCGraphicalBlock Is Nothing Then Exit Sub
            NewPLCGraphicalBlock.Name = NewBlockObjectName.Trim
            If ConnectionPortGroupDictionaryList.Count > 1 Then NewPLCGraphicalBlock.Name &= " (" & X.ToString & " of " & ConnectionPortGroupDictionaryList.Count.ToString & ")"
            NewPLCGraphicalBlock.Description = NewPLCGraphicalBlock.Name
            Dim NewString As String = ""
            ' NewString is filled by IncrementedCatalogueIDValue and then passed to
            ' ReplaceOrAddGraphicalObject, so this call must stay before that one.
            NewPLCGraphicalBlock.IncrementedCatalogueIDValue(NewString)
            NewPLCGraphicalBlock.Save(True, False, False, False, False)
            MainEditorContainer.LibraryEditor.CurrentLibrary.ReplaceOrAddGraphicalObject(NewPLCGraphicalBlock, SourceVeltaNoFolder, False, NewString)
        Next

        ' Stores the generator's trimmed catalogue ID in the session prompt variables under
        ' "CatalogueID" just before the message is shown.
        Session.Prompts.Variables.Add("CatalogueID", SourceBlockGeneratorObject.CatalogueIDProperty.GetValue(SourceBlockGeneratorObject, True).Trim)
        Session.ShowMessage(VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoEditorForm_CreatePLCModuleGraphicalBlock"))

        SourceBlockGeneratorObject.Save(True, True, False, False, False)
        ' The generator is saved before the question, so it is already stored when the user
        ' answers. It is deleted only when the answer is "YES".
        Select Case ShowMessage(VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoEditorForm_CreatePLCModuleGraphicalBlock3"))
            Case "YES"
                SourceBlockGeneratorObject.DeleteObject(True, False, False, False)
        End Select
    End Sub

    ''' <summary>
    ''' If the active view's root row holds a work field class object and that row is selected, the
    ''' root object is returned and the ByRef list is left untouched. Otherwise the connection port
    ''' groups of all selected ports are gathered into one dictionary, passed back as a single-entry
    ''' list. The parent of the last such port is returned, and Nothing is returned when no selected
    ''' port belongs to a group.
    ''' </summary>
    Private Function GetCurrentBlockGeneratorObject(ByRef IOChannelsToGenerate As List(Of VeltaNoDictionary)) As VeltaNoWorkObject

        Dim CurrentView As VeltaNoView = MainEditorContainer.ViewTray.ActiveView
        If CurrentView IsNot Nothing Then
            Dim RootObject As VeltaNoWorkObject = CurrentView.TreeView.RootRow.SourceVeltaNoWorkObject
            If RootObject IsNot Nothing AndAlso RootObject.Class.IsSubClassOf("Work field classes", True) Then
                If CurrentView.TreeView.RootRow.Selected Then Return RootObject
            End If
        End If

        Dim SelectedSourceParentWorkObject As VeltaNoWorkObject = Nothing
        Dim IOChannelsGroupToGenerate As New VeltaNoDictionary
        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim CurrentConnectionPort As VeltaNoConnectionPort = TryCast(Item.SourceVeltaNoObject, VeltaNoConnectionPort)
            If CurrentConnectionPort IsNot Nothing Then
                If CurrentConnectionPort.AssociatedConnectionPortGroup IsNot Nothing Then
                    SelectedSourceParentWorkObject = CurrentConnectionPort.ParentWorkObject
                    IOChannelsGroupToGenerate.Add(CurrentConnectionPort.AssociatedConnectionPortGroup, "")
                End If
            End If
        Next
        If IOChannelsGroupToGenerate.Count > 0 Then
            IOChannelsToGenerate = New List(Of VeltaNoDictionary)
            IOChannelsToGenerate.Add(IOChannelsGroupToGenerate)
            Return SelectedSourceParentWorkObject
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns a module only when exactly one UI item is selected and its source object is a
    ''' VeltaNoPLCModule; any other selection gives Nothing.
    ''' </summary>
    Private Function GetSelectedPLCModule() As VeltaNoPLCModule
        If SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing
        Dim ComponentModule As VeltaNoPLCModule = TryCast(SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, VeltaNoPLCModule)
        If ComponentModule IsNot Nothing Then Return ComponentModule Else Return Nothing

    End Function

    ''' <summary>
    ''' Creates a fresh "PLC" work object, opens it in a view, and then closes the "AddPLC" user
    ''' function call.
    ''' </summary>
    Private Sub CreateNewPLC()
        Dim NewPLC As VeltaNoWorkObject = VeltaNoWorkObject.CreateNewWorkObject(Session, "PLC", Nothing, False)
        Dim SourceView As VeltaNoView = MainEditorContainer.ViewTray.AddView(NewPLC, Nothing, True, False, False)
        CloseUserFunctionCall("AddPLC", False)
    End Sub

    ''' <summary>
    ''' The user picks a work field class in an explorer, then enters a part number. Cancelling
    ''' either step, or leaving the part number blank, ends the method before any object is created.
    ''' </summary>
    Private Sub AddComponent()
        If Session.Environment Is Nothing Then Exit Sub
        Dim ExplorerFlag As Boolean = False
        Dim SelectedObects As List(Of VeltaNoObject) = ShowExplorer(Session.Environment, VeltaNoInterfaces.VeltaNoViewSetups.None, VeltaNoInterfaces.TreeViewSetups.RestrictDown, "",
                                                                   CType(Session.Environment, VeltaNoObject).ExplorerQueries()("Work field class list"),
                                                                   True, "", False, False, ExplorerFlag, False)
        If SelectedObects Is Nothing OrElse SelectedObects.Count = 0 Then Exit Sub
        Dim TargetWorkFieldClass As VeltaNoClass = TryCast(SelectedObects(0), VeltaNoClass)
        If TargetWorkFieldClass Is Nothing Then Exit Sub
        Dim CatalogueID As String = GetUserInput_OLD("Please enter the part number for this " & TargetWorkFieldClass.Name & ":", "", MessageBoxButtons.OKCancel, MessageBoxIcon.None)
        If String.IsNullOrWhiteSpace(CatalogueID) Then Exit Sub

        Dim NewComponentWorkObject As VeltaNoWorkObject = VeltaNoWorkObject.CreateNewWorkObject(Session, TargetWorkFieldClass.Name, Nothing, False)
        If NewComponentWorkObject Is Nothing Then Exit Sub

        ' When the class defines a catalogue ID property, the part number becomes the catalogue ID before the view opens.
        If NewComponentWorkObject.CatalogueIDProperty IsNot Nothing Then NewComponentWorkObject.CatalogueIDProperty.SetValue(NewComponentWorkObject, CatalogueID, True, False)
        Dim SourceView As VeltaNoView = MainEditorContainer.ViewTray.AddView(NewComponentWorkObject, Nothing, True, False, False)
    End Sub

    ''' <summary>
    ''' Each ribbon function call is mapped to the class whose new work object is created: DO, DI,
    ''' AO and AI modules, with "AddGenericModule" creating a plain "PLC Module". The object is
    ''' opened in a view and the function call is closed.
    ''' </summary>
    Private Sub CreateIOModule(RibbonItem As VeltaNoRibbonItem)
        Dim NewIOModule As VeltaNoWorkObject = Nothing
        Select Case RibbonItem.FunctionCall
            Case "AddDOModule"
                NewIOModule = VeltaNoWorkObject.CreateNewWorkObject(Session, "DO Module", Nothing, False)
            Case "AddDIModule"
                NewIOModule = VeltaNoWorkObject.CreateNewWorkObject(Session, "DI Module", Nothing, False)
            Case "AddAOModule"
                NewIOModule = VeltaNoWorkObject.CreateNewWorkObject(Session, "AO Module", Nothing, False)
            Case "AddAIModule"
                NewIOModule = VeltaNoWorkObject.CreateNewWorkObject(Session, "AI Module", Nothing, False)
            Case "AddGenericModule"
                NewIOModule = VeltaNoWorkObject.CreateNewWorkObject(Session, "PLC Module", Nothing, False)
        End Select
        Dim SourceView As VeltaNoView = MainEditorContainer.ViewTray.AddView(NewIOModule, Nothing, True, False, False)
        CloseUserFunctionCall(RibbonItem.FunctionCall, False)
    End Sub

    ''' <summary>
    ''' Runs only when AreSelectedItemsPendingIOs returns True. The source object of every selected
    ''' UI item becomes a key in the dictionary, and further work is left to
    ''' VeltaNoPLCGenerationThreadingProcess, which receives it in its constructor.
    ''' </summary>
    Private Sub GeneratePLCSchematics()
        If Not AreSelectedItemsPendingIOs() Then Exit Sub
        Dim PendingIOsToConnect As New VeltaNoDictionary
        For Each UIItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            PendingIOsToConnect.Add(UIItem.SourceVeltaNoObject, "")
        Next
        Dim PLCThreading As New VeltaNoPLCGenerationThreadingProcess(PendingIOsToConnect)
    End Sub

    ''' <summary>
    ''' Runs only when CanSelectedObjectSplit allows it. It stores the first selected item's source
    ''' object as ListBlockToSplit; TryCast leaves the field Nothing if that object is not a work
    ''' block.
    ''' </summary>
    Private Sub InitialiseSplitListBlock()
        If CanSelectedObjectSplit() = False Then Exit Sub
        ListBlockToSplit = TryCast(SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, VeltaNoWorkBlock)
    End Sub

#Region "Contextual Help File system"

    ''' <summary>
    ''' Collects, waits for pending finalizers, then collects again, so objects released by those
    ''' finalizers are reclaimed in the second pass.
    ''' </summary>
    Private Sub MemoryClean()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

#End Region

End Class
