' Builds the "Block generator" ribbon tab for a block editor. GetRibbonTemplate passes one
' template object through GetStandardItems, GetSpecificItems and AddBlockGeneratorIconIfNeeded,
' then adds the template-block, tutorial and connector sections itself. Every step fetches the tab
' by the same constant name, so all of their sections go onto one tab. Which buttons appear
' depends on the editor's state at call time: the root object of the active view, the IO terminal
' that is selected, and whether connection ports are selected. Icon names and side labels come in
' two sets, one for the IEEE symbol standard and one for every other standard.
Imports ElviNo
Partial Public Class VeltaNoPLCEditorRibbonTemplateGenerator
    Private Const cstRibbonTabName As String = "Block generator"
    ''' <summary>
    ''' Keeps the editor so that most ribbon items can pass it as their target, next to an action
    ''' name string such as "AddComponent".
    ''' </summary>
    Public Sub New(ByVal Editor As VeltaNoEditorForm)
        MyBase.New()
        _CurrentEditor = Editor
    End Sub
    Private ReadOnly Property CurrentEditor() As VeltaNoEditorForm
        Get
            Return _CurrentEditor
        End Get
    End Property
    ''' <summary>
    ''' Read from the session on each access and never cached, so a change of library or standard
    ''' shows up in the next template that is built.
    ''' </summary>
    Private ReadOnly Property SymbolStandard() As VeltaNoLibrary.SymbolStandards
        Get
            Return VeltaNoGlobalStuff.Session.CurrentLibrary.SymbolStandard
        End Get
    End Property
    ''' <summary>
    ''' The image-name properties from here on all follow the same rule: IEEE gets the plain name,
    ''' and any other value of SymbolStandards falls to Case Else and gets the IEC-style variant.
    ''' </summary>
    Private ReadOnly Property AddDOChannelImageName() As String
        Get
            Select Case SymbolStandard
                Case VeltaNoLibrary.SymbolStandards.IEEE
                    Return "AddDOChannel"
                Case Else
                    Return "AddDOChannel_IEC"
            End Select
        End Get
    End Property
    Private ReadOnly Property AddDIChannelImageName() As String
        Get
            Select Case SymbolStandard
                Case VeltaNoLibrary.SymbolStandards.IEEE
                    Return "AddDIChannel"
                Case Else
                    Return "AddDIChannel_IEC"
            End Select
        End Get
    End Property
    Private ReadOnly Property AddAOChannelImageName() As String
        Get
            Select Case SymbolStandard
                Case VeltaNoLibrary.SymbolStandards.IEEE
                    Return "AddAOChannel"
                Case Else
                    Return "AddAOChannel_IEC"
            End Select
        End Get
    End Property
    Private ReadOnly Property AddAIChannelImageName() As String
        Get
            Select Case SymbolStandard
                Case VeltaNoLibrary.SymbolStandards.IEEE
                    Return "AddAIChannel"
                Case Else
                    Return "AddAIChannel_IEC"
            End Select
        End Get
    End Property
    Private ReadOnly Property AddRelayChannelImageName() As String
        Get
            Select Case SymbolStandard
                Case VeltaNoLibrary.SymbolStandards.IEEE
                    Return "AddRelayChannel"
                Case Else
                    Return "AddRelayChannel_IEC"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' For non-IEEE standards, left and right become top and bottom. This matches the labels that
    ''' GetSideDescription produces for the same buttons.
    ''' </summary>
    Private ReadOnly Property AddLeftCommonImageName() As String
        Get
            Select Case SymbolStandard
                Case VeltaNoLibrary.SymbolStandards.IEEE
                    Return "LeftCommon"
                Case Else
                    Return "TopCommon"
            End Select
        End Get
    End Property
    Private ReadOnly Property AddRightCommonImageName() As String
        Get
            Select Case SymbolStandard
                Case VeltaNoLibrary.SymbolStandards.IEEE
                    Return "RightCommon"
                Case Else
                    Return "BottomCommon"
            End Select
        End Get
    End Property
    Private ReadOnly Property AddLeftComPortImageName() As String
        Get
            Select Case SymbolStandard
                Case VeltaNoLibrary.SymbolStandards.IEEE
                    Return "AddLeftComPort"
                Case Else
                    Return "AddTopComPort"
            End Select
        End Get
    End Property
    Private ReadOnly Property AddRightComPortImageName() As String
        Get
            Select Case SymbolStandard
                Case VeltaNoLibrary.SymbolStandards.IEEE
                    Return "AddRightComPort"
                Case Else
                    Return "AddBottomComPort"
            End Select
        End Get
    End Property
    Private ReadOnly Property LeftGenericPLCTerminal() As String
        Get
            Select Case SymbolStandard
                Case VeltaNoLibrary.SymbolStandards.IEEE
                    Return "LeftGenericPLCTerminal"
                Case Else
                    Return "TopGenericPLCTerminal"
            End Select
        End Get
    End Property
    Private ReadOnly Property RightGenericPLCTerminal() As String
        Get
            Select Case SymbolStandard
                Case VeltaNoLibrary.SymbolStandards.IEEE
                    Return "RightGenericPLCTerminal"
                Case Else
                    Return "BottomGenericPLCTerminal"
            End Select
        End Get
    End Property
    Private ReadOnly Property CreateGraphicalPLCModule() As String
        Get
            Select Case SymbolStandard
                Case VeltaNoLibrary.SymbolStandards.IEEE
                    Return "CreateGraphicalPLCModule"
                Case Else
                    Return "CreateGraphicalPLCModule_IEC"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Fills the given template and returns it. The result depends on the editor's selection and
    ''' active view when the call is made, so it has to be rebuilt after either one changes.
    ''' </summary>
    Public Function GetRibbonTemplate(ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate) As VeltaNoMenuAndRibbonTemplate
        ' Each helper returns the same template object it was given; the reassignment only keeps
        ' the chain uniform.
        UIMenuAndRibbonTemplate = Me.GetStandardItems(UIMenuAndRibbonTemplate)
        UIMenuAndRibbonTemplate = Me.GetSpecificItems(UIMenuAndRibbonTemplate)
        UIMenuAndRibbonTemplate = Me.AddBlockGeneratorIconIfNeeded(UIMenuAndRibbonTemplate)
        Dim CurrentTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab(cstRibbonTabName)
        Dim OpenTemplateBlockSection As VeltaNoRibbonTabSection = CurrentTab.GetOrCreateSection("Template block tools", "")
        OpenTemplateBlockSection.GetorCreateRibbonItem(, True, "OpenBlock2", , "Open template block for class", Me.CurrentEditor, "OpenTemplateBlockForClass", , , , False, "Open template block")
        Dim TutorialSection As VeltaNoRibbonTabSection = CurrentTab.GetOrCreateSection("Tutorial", "")
        TutorialSection.GetorCreateRibbonItem(, True, "Tutorial", , "Access the Block Generator's tutorial", Me.CurrentEditor, "AccessBlockGeneratorTutorial", , , , False, "Block Generator's tutorial")

        ' Connector buttons need a selection of connection ports. Only the first selected item
        ' becomes their target, so with several ports selected the actions go to that one port.
        If Me.CurrentEditor.AreSelectedObjectsConnectionPorts Then
            ' TryCast gives Nothing if that first item's source object is not a
            ' VeltaNoConnectionPort, and the section is then skipped.
            Dim Port As VeltaNoConnectionPort = TryCast(Me.CurrentEditor.SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject, VeltaNoConnectionPort)
            If Port IsNot Nothing Then
                Dim ConnectionsSection As VeltaNoRibbonTabSection = CurrentTab.GetOrCreateSection("Connectors", "")
                ConnectionsSection.MaxLargeItemsPerColumn = 2
                ConnectionsSection.GetorCreateRibbonItem(, True, "AssignToConnector", , "Assign to connector", Port, "AssignToConnector", True)
                ConnectionsSection.GetorCreateRibbonItem(, True, "RemoveFromConnector", , "Remove from connector", Port, "RemoveFromConnector", True)
            End If
        End If
        Return UIMenuAndRibbonTemplate
    End Function
    ''' <summary>
    ''' These two General buttons are added on every call, whatever the editor's state.
    ''' </summary>
    Private Function GetStandardItems(ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate) As VeltaNoMenuAndRibbonTemplate
        Dim CurrentTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab(cstRibbonTabName)
        Dim GeneralSection As VeltaNoRibbonTabSection = CurrentTab.GetOrCreateSection("General", "")
        GeneralSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, "AddComponentLarge", , "Add new component", Me.CurrentEditor, "AddComponent", True)
        GeneralSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, "OpenComponent", , "Open component", Me.CurrentEditor, "OpenComponen", True)
        Return UIMenuAndRibbonTemplate
    End Function
    ''' <summary>
    ''' Adds IO-related sections, either for the block shown as the active view's root, for a
    ''' selected IO terminal's channel, or for both.
    ''' </summary>
    Private Function GetSpecificItems(ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate) As VeltaNoMenuAndRibbonTemplate
        ' Can be Nothing. This value alone decides whether the "IO information" section appears
        ' below.
        Dim ChannelTerminal As VeltaNoConnectionPortGroup = Me.CurrentEditor.GetChannelFromSelectedIOTerminal

        Dim CurrentBlock As VeltaNoWorkObject = Nothing
        ' Each link of the container, tray and view chain can be Nothing. The block is only taken
        ' when the tree view is shown, so a view without its tree counts as having no block.
        If Me.CurrentEditor.MainEditorContainer IsNot Nothing AndAlso Me.CurrentEditor.MainEditorContainer.ViewTray IsNot Nothing AndAlso Me.CurrentEditor.MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then
            If Me.CurrentEditor.MainEditorContainer.ViewTray.ActiveView.TreeViewShown Then
                CurrentBlock = TryCast(Me.CurrentEditor.MainEditorContainer.ViewTray.ActiveView.RootObject, VeltaNoWorkObject)
            End If
        End If

        ' Continues only if there is a work-field block or a selected channel terminal. For
        ' example, a selected terminal with no block goes on and adds only the "IO information"
        ' section.
        If (CurrentBlock Is Nothing OrElse CurrentBlock.Class.IsSubClassOf("Work field classes", True) = False) AndAlso ChannelTerminal Is Nothing Then 'If it's not a Work field then no need to continue
            Return UIMenuAndRibbonTemplate
        ElseIf (CurrentBlock Is Nothing AndAlso ChannelTerminal Is Nothing) OrElse TypeOf (CurrentBlock) Is VeltaNoGraphicalElement Then
            Return UIMenuAndRibbonTemplate
        End If

        Dim CurrentTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab(cstRibbonTabName)
        ' Any non-null block that reaches here gets the IO sections, including a block outside the
        ' work field classes when a channel terminal is also selected.
        If CurrentBlock IsNot Nothing Then
            Dim IOCreationSection As VeltaNoRibbonTabSection = CurrentTab.GetOrCreateSection("IO creation", "Add I/O channels")
            IOCreationSection.MaxLargeItemsPerColumn = 3
            ' Select Case True checks the cases in order and runs only the first one that is true.
            ' A class under "DO Module" that can also carry IOs therefore gets only the DO button,
            ' and the five-channel set with communication ports is only for classes that match
            ' none of the four module types.
            Select Case True
                Case CurrentBlock.Class.IsSubClassOf("DO Module", True)
                    IOCreationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddDOChannelImageName, , "Add digital output channel", Me.CurrentEditor, "AddDOChannel", True)
                Case CurrentBlock.Class.IsSubClassOf("DI Module", True)
                    IOCreationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddDIChannelImageName, , "Add digital input channel", Me.CurrentEditor, "AddDIChannel", True)
                Case CurrentBlock.Class.IsSubClassOf("AO Module", True)
                    IOCreationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddAOChannelImageName, , "Add analog output channel", Me.CurrentEditor, "AddAOChannel", True)
                Case CurrentBlock.Class.IsSubClassOf("AI Module", True)
                    IOCreationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddAIChannelImageName, , "Add analog input channel", Me.CurrentEditor, "AddAIChannel", True)
                Case CurrentBlock.Class.CanCarryIOs
                    IOCreationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddDOChannelImageName, , "Add digital output channel", Me.CurrentEditor, "AddDOChannel", True)
                    IOCreationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddDIChannelImageName, , "Add digital input channel", Me.CurrentEditor, "AddDIChannel", True)
                    IOCreationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddAOChannelImageName, , "Add analog output channel", Me.CurrentEditor, "AddAOChannel", True)
                    IOCreationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddAIChannelImageName, , "Add analog input channel", Me.CurrentEditor, "AddAIChannel", True)
                    IOCreationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddRelayChannelImageName, , "Add relay channel", Me.CurrentEditor, "AddRelayChannel", True)
                    Dim ComPortSection As VeltaNoRibbonTabSection = CurrentTab.GetOrCreateSection("Communication ports", "")
                    ComPortSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddLeftComPortImageName, , "Add communication port (" & Me.GetSideDescription(VeltaNoGraphicalIO.ChannelSides.Left) & ")", Me.CurrentEditor, "AddLeftComPort", True)
                    ComPortSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddRightComPortImageName, , "Add communication port (" & Me.GetSideDescription(VeltaNoGraphicalIO.ChannelSides.Right) & ")", Me.CurrentEditor, "AddRightComPort", True)
            End Select
            ' Generic terminals on both sides are offered for every block that reaches here,
            ' whatever its class.
            Dim Section As VeltaNoRibbonTabSection = CurrentTab.GetOrCreateSection("Generic terminals", "")
            Section.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.LeftGenericPLCTerminal, , "Add generic terminal (" & Me.GetSideDescription(VeltaNoGraphicalIO.ChannelSides.Left) & ")", Me.CurrentEditor, "AddLeftGenericTerminal", True)
            Section.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.RightGenericPLCTerminal, , "Add generic terminal (" & Me.GetSideDescription(VeltaNoGraphicalIO.ChannelSides.Right) & ")", Me.CurrentEditor, "AddRightGenericTerminal", True)

            ' Checked on its own, outside the Select, so a PLC module also gets the channel
            ' buttons chosen above.
            If CurrentBlock.Class.IsSubClassOf("PLC Module", True) Then
                Dim CommonSection As VeltaNoRibbonTabSection = CurrentTab.GetOrCreateSection("common creation", "")
                CommonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddLeftCommonImageName, , "Add feed common", Me.CurrentEditor, "AddFeedCommon", True)
                CommonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddRightCommonImageName, , "Add return common", Me.CurrentEditor, "AddReturnCommon", True)
            End If
            ' Uses the same section title and action names as the CanCarryIOs case, so a class
            ' that matches both asks for the same two items a second time through the
            ' get-or-create calls.
            If CurrentBlock.Class.IsSubClassOf("Networking", True) Then
                Dim ComPortSection As VeltaNoRibbonTabSection = CurrentTab.GetOrCreateSection("Communication ports", "")
                ComPortSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddLeftComPortImageName, , "Add communication port (" & Me.GetSideDescription(VeltaNoGraphicalIO.ChannelSides.Left) & ")", Me.CurrentEditor, "AddLeftComPort", True)
                ComPortSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.AddRightComPortImageName, , "Add communication port (" & Me.GetSideDescription(VeltaNoGraphicalIO.ChannelSides.Right) & ")", Me.CurrentEditor, "AddRightComPort", True)
            End If
        End If

        ' The channel itself, not the editor, is the target of the Explore action.
        If ChannelTerminal IsNot Nothing Then
            Dim InfoSection As VeltaNoRibbonTabSection = CurrentTab.GetOrCreateSection("IO information", "")
            InfoSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, "ExploreChannel", , "Explore channel", ChannelTerminal, "Explore", True)
        End If
        Return UIMenuAndRibbonTemplate
    End Function
    ''' <summary>
    ''' Adds the "Generate block" button when the active view's root is a valid work-field block.
    ''' Unlike GetSpecificItems, it does not need the tree view to be shown, it reads the root
    ''' through TreeView.RootRow, and it does not exclude graphical elements.
    ''' </summary>
    Private Function AddBlockGeneratorIconIfNeeded(ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate) As VeltaNoMenuAndRibbonTemplate
        Dim CurrentTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab(cstRibbonTabName)
        Dim CurrentView As VeltaNoView = Nothing
        If Me.CurrentEditor.MainEditorContainer IsNot Nothing AndAlso Me.CurrentEditor.MainEditorContainer.ViewTray IsNot Nothing Then
            CurrentView = Me.CurrentEditor.MainEditorContainer.ViewTray.ActiveView
        End If
        If CurrentView IsNot Nothing Then
            Dim CurentBlock As VeltaNoWorkObject = CurrentView.TreeView.RootRow.SourceVeltaNoWorkObject
            If CurentBlock IsNot Nothing AndAlso CurentBlock.IsValid = True AndAlso CurentBlock.Class.IsSubClassOf("Work field classes", True) Then
                Dim BlockCreatinSection As VeltaNoRibbonTabSection = CurrentTab.GetOrCreateSection("Block creation", "")
                BlockCreatinSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.OnlyOneCaller, True, Me.CreateGraphicalPLCModule, , "Generate graphical block", Me.CurrentEditor, "CreatePLCModuleGraphicalBlock", True, , , , "Generate block")
            End If
        End If

        Return UIMenuAndRibbonTemplate
    End Function
    ''' <summary>
    ''' Example: with IEEE, Left gives "Left", so the button reads "Add communication port (Left)".
    ''' With any other standard it gives "Top". Every side other than Left maps to "Right" or
    ''' "Bottom".
    ''' </summary>
    Private Function GetSideDescription(ByVal Side As VeltaNoGraphicalIO.ChannelSides) As String
        Select Case Me.SymbolStandard
            Case VeltaNoLibrary.SymbolStandards.IEEE
                Select Case Side
                    Case VeltaNoGraphicalIO.ChannelSides.Left
                        Return "Left"
                    Case Else
                        Return "Right"
                End Select
            Case Else
                Select Case Side
                    Case VeltaNoGraphicalIO.ChannelSides.Left
                        Return "Top"
                    Case Else
                        Return "Bottom"
                End Select
        End Select
    End Function
End Class
