' Builds the session object that becomes VeltaNoGlobalstuff.Session and drives application
' startup. The constructor hands off to InitialiseSession, which loads icons and composition
' rules, insists on a valid environments folder, resets undo state, creates the view, offers a
' newer version and then resolves the licence level through InitialiseViewer. DefineSystemSettings
' reads the saved settings store and registers the settings, most of them with the saved value or
' a default. Several properties then read and write those settings by name, so the names given to
' AddSetting and GetSettingByName must match. Startup stops early, before SessionInitialised is
' set, when no environment folder is chosen or the user opts to download an update.
Imports System.IO

Partial Public Class VeltaNoSession
    Inherits VeltaNoObject

    ''' <summary>
    ''' Shared by every session instance, because the field is Shared; a HashSet holds each element
    ''' at most once.
    ''' </summary>
    Private Shared _GraphicalElementsBeingMoved As New HashSet(Of VeltaNoGraphicalElement)()
    ''' <summary>
    ''' Shared timestamps, so there is one value for the whole process rather than one per session.
    ''' </summary>
    Public Shared Property LastFunctionCallTime As DateTime
    Public Shared Property LastUpdateCallTime As DateTime
    ''' <summary>
    ''' Public shared flag that starts False for the process.
    ''' </summary>
    Public Shared _LicenceMessageDisplayed As Boolean = False
#Region "Internal management and views"

    ''' <summary>
    ''' The base constructor gets the IsSystem and ReadOnly flags plus fixed False and "" arguments;
    ''' all session-specific setup then runs in InitialiseSession.
    ''' </summary>
    Public Sub New(Optional IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional StarterAppVersion As String = "")
        MyBase.New(IsSystem, [ReadOnly], False, "")
        InitialiseSession(StarterAppVersion)
    End Sub

    Private Sub InitialiseSession(StarterAppVersion As String)
        ' The global reference is set first because later steps, such as the version check's error
        ' message, reach the session through VeltaNoGlobalstuff.Session.
        VeltaNoGlobalstuff.Session = Me

        ' The version is taken from the assembly that defines the runtime type of this object.
        _Version = Reflection.Assembly.GetAssembly(Me.GetType).GetName.Version.ToString

        If ShouldAutoSave Then
            ' The interval is in milliseconds, so 600000 ms gives an autosave every 10 minutes.
            AutoSaveTimer.Interval = 600000
            AutoSaveTimer.Start()
        End If

        ' A blank or whitespace-only argument, such as "  ", falls back to the running
        ' application's version; any other text is stored unchanged.
        If StarterAppVersion.Trim() = "" Then
            _StarterAppVersion = My.Application.Info.Version.ToString()
        Else
            _StarterAppVersion = StarterAppVersion
        End If

        LoadSystemIcons()
        _ClipBoard = New VeltaNoClipBoard(Me)
        DefineSessionCompositionRules()

        Messages.LoadGotItClicked(GotItClicked)

        ' When no usable environment is found, the session is flagged with a creation error and
        ' everything after this point is skipped, including the saving folder, undo stacks and
        ' view.
        If Not CheckForValidDefaultEnvironment() Then
            _CreationError = True
            Exit Sub
        End If

        _SavingFolder = New VeltaNoSessionSavingFolder(Me)
        ' Without an installed printer the page settings cannot be read; the orientation is then
        ' set when a printer is chosen.
        Try
            CurrentPrintDocument.DefaultPageSettings.Landscape = True
        Catch ex As Drawing.Printing.InvalidPrinterException
        End Try

        ' Both undo stacks are emptied before a fresh undo data stack is started, so a new session
        ' never inherits undo history.
        _UndoStack.Clear()
        _CurrentUndoDataStack.Clear()
        InitialiseNewUndoDataStack(False)


        '###################################################
        ' Initialising the view and notifying it of 
        ' the launch
        '###################################################
        _CurrentView = New RalraRia.VeltaNoView(False, "")


        ' A True result means the user chose to download the update, so the viewer is never
        ' initialised and SessionInitialised stays unset.
        If CheckForLatestVersion() Then
            Exit Sub
        End If

        InitialiseViewer()

        ' The view level decides the outcome: -2 does nothing, -1 shows a message and quits, and
        ' any other level keeps the user token from the view state.
        Select Case CurrentView.LatestViewState.ViewLevel
            Case -2
            Case -1
                ShowMessage(Messages.GetMessage("VeltaNoSession_InitialiseSession"))
                Quit(False, "")
            Case Else
                ViewerUserToken = CurrentView.LatestViewState.UserToken
        End Select

        SessionInitialised = True
    End Sub

    ''' <summary>
    ''' Returns True only when the user accepts the download; declining, closing the dialog or
    ''' having no newer version all return False and startup continues.
    ''' </summary>
    Private Function CheckForLatestVersion() As Boolean

        Dim CurrentOnlineVersionNumber As String = CurrentView.GetCurrentOnLineVersion()

        ' The prompt is gated on how the online version compares with the version the user last
        ' declined, which defaults to "0.0.0" in DefineSystemSettings.
        If Not VeltaNoIO.VersionIsOlderThan(CurrentOnlineVersionNumber, LatestVersionDownloadDecline, True) Then

            '###################################################
            ' Check if we have an newer version online, and
            ' ask the user (if needed) to download it.
            '###################################################
            If ShouldUpgrade(CurrentOnlineVersionNumber) Then
                Dim newVersionForm As New VeltaNoNewVersionInfo(My.Application.Info.Version.ToString, CurrentOnlineVersionNumber)
                newVersionForm.ShowDialog()
                Dim userResponse As VeltaNoNewVersionInfo.UserResponses = newVersionForm.UserResponse
                newVersionForm.Dispose()
                Select Case newVersionForm.UserResponse
                    Case VeltaNoNewVersionInfo.UserResponses.Yes
                        Try
                            Process.Start("https://downloads.example/Download")
                        Catch ex As Exception
                            VeltaNoGlobalstuff.Session.ShowMessage("There was an issue starting your default browser to reach our Download page." & vbNewLine & vbNewLine & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)

                        End Try
                        Return True
                    Case VeltaNoNewVersionInfo.UserResponses.No
                        ' Storing the declined online version makes the check above compare later
                        ' online versions against it on the next startup.
                        LatestVersionDownloadDecline = CurrentOnlineVersionNumber
                End Select
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Builds a view state for the installation from the server status and returns True unless its
    ''' level ends up as -1. Statuses other than the three handled here leave the freshly created
    ''' state untouched.
    ''' </summary>
    Private Function InitialiseViewer() As Boolean
        Dim ViewerInitialisationIsCompleted As Boolean = False
        Dim viewerState As New RalraRia.VeltaNoViewState(InstallationID)

        Select Case CurrentView.VerifyServerStatus(SessionID, True)

            Case RalraRia.VeltaNoView.ServerStatuses.Valid
                Try
                    ' The server first tries to confirm the session with the stored user token; if
                    ' that throws, a plain Connect is attempted instead.
                    viewerState = CurrentView.Confirm(SessionID, Session.ViewerUserToken, "")
                Catch ex As Exception
                    '...attempt to connect as the user is unknown to the server
                    Try
                        viewerState = CurrentView.Connect(SessionID)
                    Catch innerException As Exception
                        viewerState = CurrentView.Connect(SessionID)
                        ShowMessage("Loggin error: " & innerException.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try

                End Try

            Case RalraRia.VeltaNoView.ServerStatuses.NotRemotelyControllable, RalraRia.VeltaNoView.ServerStatuses.SlavedMode
                '###################################################
                ' For confidence, we set the level to standard
                '###################################################
                viewerState.ViewLevel = 3

                CurrentView.LatestViewState = viewerState

                '###################################################
                ' We don't remote control
                '###################################################
                CurrentView.StopTimer()

            Case RalraRia.VeltaNoView.ServerStatuses.Offline
                ' We check if any warrenty is yet to run 
                Dim LastValidLevel As Integer = CurrentView.GetLastValidViewLevel(LastLevelCheckDate, LastLevelCheckValue)
                If LastValidLevel = -1 Then
                    MessageBox.Show("VeltaNo Electrical is unable to reach the VeltaNo server to establish your licence level.  Your computer may not have proper internet access." + vbNewLine +
                                     vbNewLine +
                                     "Licence level will be defaulted to 'Standard'.", "VeltaNo Electrical", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    ' A level of -1 from the stored check is replaced by 1 after the warning, so
                    ' an offline start never ends at -1 on this path.
                    LastValidLevel = 1
                End If
                viewerState.ViewLevel = LastValidLevel
                viewerState.UserToken = ViewerUserToken
                CurrentView.LatestViewState = viewerState

                CurrentView.StopTimer()

        End Select

        ' A level of -1 marks a failed initialisation; the state is still stored on the view so
        ' InitialiseSession can read it, and the timer is stopped.
        If viewerState.ViewLevel <> -1 Then
            ViewerInitialisationIsCompleted = True
        Else
            CurrentView.LatestViewState = viewerState
            CurrentView.StopTimer()
        End If

        Return ViewerInitialisationIsCompleted

    End Function
#End Region

#Region "Env / Default paths / Default library  / Settings"
    ''' <summary>
    ''' Registers the session's settings after the base class defines its own. Each value comes from
    ''' the saved store when present, otherwise from the default given in the call. If reading the
    ''' store throws, an empty settings object is used, so every setting falls back to its default.
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()

        Dim savedSettings As VeltaNoSessionSettings
        Try
            savedSettings = ReadSessionSettings()
        Catch ex As Exception
            MessageBox.Show("An error occured trying to load settings.  Settings will be reset to default values.", "VeltaNo",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            savedSettings = New VeltaNoSessionSettings()
        End Try


        Dim shouldDisplayRibbonItemTexText As String = cstVeltaNoTrue

        ' An empty store is treated as a first run: ribbon item texts default to shown there, and
        ' to hidden when any saved settings exist. For example, a Count of 0 keeps the True
        ' default.
        If savedSettings.Count > 0 Then
            shouldDisplayRibbonItemTexText = cstVeltaNoFalse
        End If


        AddSetting("Current Environments Path", VeltaNoSetting.Types.Directory, savedSettings.GetSettingValue(cstVeltaNoSettingsDefaultEnvironmentPathName, "C:\VeltaNo Environments"), False, False, True, False)

        ' This setting is never read from the saved store; it always starts as "Symbol library".
        AddSetting("Current symbol library", VeltaNoSetting.Types.Text, "Symbol library", False, False, False, False)

        AddSetting("Current Environment", VeltaNoSetting.Types.Directory, savedSettings.GetSettingValue(cstVeltaNoSettingsDefaultEnvironmentName, "Standard Environment"), False, False, False, False)

        ' For forced lists, the allowed values are passed as one string, such as the two language
        ' names joined by a new line at the language setting below.
        AddSetting(cstVeltaNoSettingsUnits, VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, cstAvailableUnitsOfMeasure, savedSettings.GetSettingValue(cstVeltaNoSettingsUnits, "mm"), False, False, True, False)

        AddSetting("Display connection points", VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingShowConnectionPoints, cstVeltaNoFalse), False, False, False, False)

        AddSetting("Show attribute names", VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingShowAttributeNames, cstVeltaNoFalse), False, False, False, False)

        AddSetting(cstVeltaNoSettingLangage, VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, "English" & vbNewLine & "Français", savedSettings.GetSettingValue(cstVeltaNoSettingLangage, "English"), False, False, False, False)

        AddSetting(cstVeltaNoSettingGotItClicked, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingGotItClicked, ""), True, False, False, False)

        ' Colours are stored as the text of their ARGB integer; FromArgb(255, 78, 78, 78).ToArgb
        ' gives 0xFF4E4E4E, stored as "-11645362".
        AddSetting(cstVeltaNoSettingLastDrawingLineColor, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingLastDrawingLineColor, System.Drawing.Color.FromArgb(255, 78, 78, 78).ToArgb.ToString), True, False, False, False)

        AddSetting(cstVeltaNoSettingLastDrawingLineWidth, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingLastDrawingLineWidth, "10"), True, False, False, False)

        AddSetting(cstVeltaNoSettingLastDrawingLineStyle, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingLastDrawingLineStyle, "Plain"), True, False, False, False)

        AddSetting(cstVeltaNoSettingOPRPotentialPositionColor, VeltaNoSetting.Types.Color, savedSettings.GetSettingValue(cstVeltaNoSettingOPRPotentialPositionColor, System.Drawing.Color.Blue.ToArgb.ToString), False, False, False, False)

        AddSetting(cstVeltaNoSettingOpenedElements, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingOpenedElements, ""), True, False, False, False)

        AddSetting(cstVeltaNoSettingOverrideCatalogueItemControl, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingOverrideCatalogueItemControl, cstVeltaNoTrue), False, False, False, False)

        ' This local shadows the ViewerUserToken property for the rest of the method. Holding
        ' Shift while settings are defined skips the saved token, so the setting is registered
        ' empty.
        Dim ViewerUserToken As String = ""
        If Not My.Computer.Keyboard.ShiftKeyDown Then
            ViewerUserToken = savedSettings.GetSettingValue(cstVeltaNoSettingViewerUserToken, "")
        End If
        AddSetting(cstVeltaNoSettingViewerUserToken, VeltaNoSetting.Types.Text, ViewerUserToken, False, False, False, False)

        AddSetting(cstVeltaNoSettingCrossReferenceDisplayMode, VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, cstIconCrossReferenceDisplayModes, savedSettings.GetSettingValue(cstVeltaNoSettingCrossReferenceDisplayMode, cstIconCrossReferenceDisplayMode), False, True, True, False)

        AddSetting(cstVeltaNoSettingDimensionUnitDisplay, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingDimensionUnitDisplay, cstVeltaNoTRUE), False, True, True, False)

        AddSetting(cstVeltaNoSettingStretchConnections, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingStretchConnections, cstVeltaNoTrue), False, True, False, False)

        AddSetting(cstVeltaNoSettingPrintInMonochrome, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingPrintInMonochrome, cstVeltaNoFalse), False, True, False, False)

        AddSetting(cstVeltaNoSettingLastOpenedFileFolder, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingLastOpenedFileFolder, ""), False, True, False, False)

        AddSetting(cstVeltaNoSettingShowExternalWires, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingShowExternalWires, cstVeltaNoFalse), False, True, False, False)

        ' A new GUID is generated only when no saved value exists, so an installation keeps the
        ' identifier it was first given once settings are saved.
        AddSetting(cstVeltaNoSettingInstallationID, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingInstallationID, Guid.NewGuid.ToString()), False, True, False, False)

        AddSetting(cstVeltaNoSettingFirstStartUp, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingFirstStartUp, cstVeltaNoTrue), False, True, False, False)

        AddSetting(cstVeltaNoSettingTestDataExportAllowed, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingTestDataExportAllowed, cstVeltaNoFalse), False, True, False, False)

        AddSetting(cstVeltaNoSettingAutoSave, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingAutoSave, cstVeltaNoTrue), False, True, True, False)

        AddSetting(cstVeltaNoSettingExtensionAxisSnap, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingExtensionAxisSnap, cstVeltaNoTRUE), False, True, False, False)

        AddSetting(cstVeltaNoSettingShowRedundantCrossReferences, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingShowRedundantCrossReferences, cstVeltaNoTRUE), False, True, True, False)

        AddSetting(cstVeltaNoSettingCSVDelimiter, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingCSVDelimiter, ","), False, True, True, False)

        AddSetting(cstVeltaNoSettingAutoRotateSymbol, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingAutoRotateSymbol, cstVeltaNoTRUE), False, True, True, False)

        ' The "0.0.0" default means no version counts as declined until the user declines one in
        ' CheckForLatestVersion.
        AddSetting(cstVeltaNoSettingLatestVersionDownloadDecline, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingLatestVersionDownloadDecline, "0.0.0"), False, True, False, False)

        ' Numeric defaults are stored as text: "2" for the snap status and "0" for the grid
        ' display below.
        AddSetting(cstVeltaNoSettingDefaultSnapStatus, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingDefaultSnapStatus, 2.ToString()), False, True, False, False)

        AddSetting(cstVeltaNoSettingDefaultGridDisplay, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingDefaultGridDisplay, 0.ToString()), False, True, False, False)


        AddSetting(cstVeltaNoSettingShowToolTips, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingShowToolTips, cstVeltaNoTRUE), False, True, True, False)

        AddSetting(cstVeltaNoSettingDisplayedToolTips, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingDisplayedToolTips, ""), False, True, False, False)

        AddSetting(cstVeltaNoSettingShowWelcomeForm, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingShowWelcomeForm, cstVeltaNoTRUE), False, True, False, False)

        AddSetting(cstVeltaNoSettingLastExplorerSize, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingLastExplorerSize, ""), False, True, False, False)

        AddSetting(cstVeltaNoSettingRibbonTabOrder, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingRibbonTabOrder, ""), False, True, False, False)

        AddSetting(cstVeltaNoSettingForceGraphicalObjectsDisplay, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingForceGraphicalObjectsDisplay, cstVeltaNoFALSE), False, True, False, False)

        ' The last view level check date and value feed GetLastValidViewLevel when the server is
        ' offline.
        AddSetting(cstVeltaNoSettingLastViewLevelCheckDate, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingLastViewLevelCheckDate, ""), True, True, False, False)

        AddSetting(cstVeltaNoSettingLastViewLevelValue, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingLastViewLevelValue, ""), True, True, False, False)

        AddSetting(cstVeltaNoSettingLastDrawingImportUnitsUsed, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingLastDrawingImportUnitsUsed, "mm"), True, True, False, False)

        AddSetting(cstVeltaNoSettingLastDrawingImportColorUsed, VeltaNoSetting.Types.Color, savedSettings.GetSettingValue(cstVeltaNoSettingLastDrawingImportColorUsed, System.Drawing.Color.FromArgb(255, 78, 78, 78).ToArgb.ToString), True, True, False, False)

        AddSetting(cstVeltaNoSettingShowHiddenCatalogueParts, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingShowHiddenCatalogueParts, cstVeltaNoFALSE), False, True, True, False)

        AddSetting(cstVeltaNoSettingOpenLastOpenedItemsOnStartup, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingOpenLastOpenedItemsOnStartup, cstVeltaNoTrue), False, True, True, False)

        AddSetting(cstVeltaNoSettingShowTerminalForcedNC, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingShowTerminalForcedNC, cstVeltaNoFalse), False, True, False, False)

        AddSetting(cstVeltaNoSettingOptionTreeViewDisplayed, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingOptionTreeViewDisplayed, cstVeltaNoFALSE), False, True, False, False)

        AddSetting(cstVeltaNoSettingLastSavedParts, VeltaNoSetting.Types.Text, savedSettings.GetSettingValue(cstVeltaNoSettingLastSavedParts, ""), True, True, False, False)

        AddSetting(cstVeltaNoSettingShowRibbonItemTexts, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingShowRibbonItemTexts, shouldDisplayRibbonItemTexText), False, True, True, False)

        AddSetting(cstVeltaNoSettingDarkMode, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingDarkMode, cstVeltaNoFalse), False, True, True, False)

        AddSetting(cstVeltaNoSettingLibraryFolderOrderDisplay, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstVeltaNoSettingLibraryFolderOrderDisplay, "0"), False, True, False, False)
        ' "MustInitialise" is the value the keyboard shortcuts setting holds until a saved value
        ' replaces it.
        AddSetting(cstKeyBoardShortcutsSetting, VeltaNoSetting.Types.Boolean, savedSettings.GetSettingValue(cstKeyBoardShortcutsSetting, "MustInitialise"), False, True, False, False)

    End Sub
    ''' <summary>
    ''' Keeps asking for the environments folder until it exists and holds at least one environment
    ''' folder. It returns False at once if the chosen path is blank, and otherwise returns whether
    ''' the default environment inside it is an environment folder.
    ''' </summary>
    Private Function CheckForValidDefaultEnvironment() As Boolean
        ' OrElse stops after the existence check, so IsValidEnvironmentsPath only enumerates
        ' folders that exist.
        While Not Directory.Exists(CurrentEnvironmentsPath) OrElse Not IsValidEnvironmentsPath(CurrentEnvironmentsPath)
            AskForDefaultEnvironmentsPath()

            If CurrentEnvironmentsPath.Trim = "" Then Return False
        End While

        ' The default environment path is the folder plus a separator plus the name, e.g.
        ' "C:\VeltaNo Environments" & "\" & "Standard environment".
        Dim DefaultEnvironmentPath As String = CurrentEnvironmentsPath & System.IO.Path.DirectorySeparatorChar & DefaultEnvironment


        Return VeltaNoEnvironment.IsEnvironmentFolder(DefaultEnvironmentPath, True)
    End Function

    Private Sub AskForDefaultEnvironmentsPath()
        ShowMessage("The default environments path does not seem to be a valid folder path." & vbNewLine &
                    vbNewLine &
                    "Using the following dialog box, please specify the folder where the VeltaNo environments are stored.",
                    MessageBoxButtons.OK, MessageBoxIcon.Warning)

        ' The flag is True only while the folder dialog is open.
        ModifyingEnvironmentPathsOnStartup = True
        ' Assigning the property writes the setting and clears the cached path, so the loop
        ' condition re-reads the new value.
        CurrentEnvironmentsPath = BrowseForFolder("", "", True)
        ModifyingEnvironmentPathsOnStartup = False
    End Sub

    ''' <summary>
    ''' Returns True at the first subfolder that VeltaNoEnvironment accepts; a folder with no
    ''' subfolders, or none accepted, gives False.
    ''' </summary>
    Private Function IsValidEnvironmentsPath(EnvironmentPaths As String) As Boolean
        Dim EnvironmentsInFolder As New List(Of String)(Directory.EnumerateDirectories(EnvironmentPaths))
        For Each currentEnvironmentPath In EnvironmentsInFolder


            If VeltaNoEnvironment.IsEnvironmentFolder(currentEnvironmentPath, False) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' A blank answer from the folder dialog leaves DefaultEnvironment unchanged.
    ''' </summary>
    Private Sub AskForDefaultEnvironment()
        ShowMessage("A default VeltaNo Environment does not seem to be defined." & vbNewLine &
        vbNewLine &
        "Using the following dialog box, please specify the folder corresponding to VeltaNo environments.",
        MessageBoxButtons.OK, MessageBoxIcon.Warning)

        Dim TestedPath As String = BrowseForFolder(CurrentEnvironmentsPath, "", True)

        If TestedPath.Trim = "" Then Exit Sub

        ' Only the last folder name is kept, e.g. "Standard environment" from "C:\VeltaNo
        ' Environments\Standard environment".
        DefaultEnvironment = Path.GetFileName(TestedPath)
    End Sub
#End Region

#Region "System Icons"
    ''' <summary>
    ''' Collects every image resource for the current culture into _SystemIcons under its resource
    ''' name, creating the dictionary on first use; entries whose value is not an Image or whose key
    ''' is not a string are skipped.
    ''' </summary>
    Private Sub LoadSystemIcons()
        If _SystemIcons Is Nothing Then
            _SystemIcons = New Dictionary(Of String, Image)
        End If
        Dim resourceSet As Resources.ResourceSet = My.Resources.ResourceManager.GetResourceSet(System.Globalization.CultureInfo.CurrentCulture, True, True)
        ' OfType(Of Object) turns the non-generic resource set into a sequence; each item is a
        ' DictionaryEntry with the resource name as key.
        For Each EntryObject In resourceSet.OfType(Of Object)()
            Dim Entry As DictionaryEntry = DirectCast(EntryObject, DictionaryEntry)
            Dim _Resource = TryCast(Entry.Value, Image)
            If _Resource IsNot Nothing Then
                Dim ResourceName = TryCast(Entry.Key, String)
                If ResourceName IsNot Nothing Then
                    ' Add throws if a name is already in the dictionary.
                    _SystemIcons.Add(ResourceName, _Resource)
                End If
            End If

        Next
        ' The dark mode icons are set up only after the normal icons are loaded.
        InitialiseDarkModeIcons()



    End Sub
#End Region


#Region "Class composition rules"
    ''' <summary>
    ''' Creates two composition rules, for the "Project" and "System" classes; both allow user
    ''' creation and use the "Work Objects" editor query. The rules are not stored here; the session
    ''' is passed to each constructor.
    ''' </summary>
    Private Sub DefineSessionCompositionRules()
        Dim compositionRule As New VeltaNoCompositionRule(Me, False, False, False)
        compositionRule.GetSettingByName("Class Name").SettingValue(True) = "Project"
        compositionRule.GetSettingByName(cstIconCrossReferenceDisplayMode).SettingValue(True) = "AddProjectLarge"
        compositionRule.GetSettingByName("Editor query").SettingValue(True) = "Work Objects"
        compositionRule.GetSettingByName("Allow user creation").SettingValue(True) = cstVeltaNoTRUE

        Dim compositionRule3 As New VeltaNoCompositionRule(Me, False, False, False)
        compositionRule3.GetSettingByName("Class Name").SettingValue(True) = "System"
        compositionRule3.GetSettingByName(cstIconCrossReferenceDisplayMode).SettingValue(True) = "AddSystem"
        compositionRule3.GetSettingByName("Editor query").SettingValue(True) = "Work Objects"
        compositionRule3.GetSettingByName("Allow user creation").SettingValue(True) = cstVeltaNoTRUE
        compositionRule3.GetSettingByName("Ribbon Tab Section").SettingValue(True) = "System creation"

    End Sub
#End Region


    ''' <summary>
    ''' Reopens work objects at startup. Nothing opens unless OpenLastOpenedItemsOnStartup is True,
    ''' even when an element is named explicitly.
    ''' </summary>
    Public Sub OpenLastOpenedElements(Optional RequiredElementToOpen As String = Nothing)
        Try


            If Not OpenLastOpenedItemsOnStartup Then
                Exit Sub
            End If

            ' Select Case True takes the first true case: an explicit element wins over the saved
            ' list, and an empty saved list does nothing.
            Select Case True
                Case RequiredElementToOpen IsNot Nothing
                    LoadWorkObject(RequiredElementToOpen, False, Nothing)
                Case OpenedElementsOnExit.Trim() <> ""
                    ' The saved list holds one entry per line.
                    Dim ElementsToLoad() As String = OpenedElementsOnExit.Split({vbNewLine}, StringSplitOptions.None)
                    For Each relativeElementPath In ElementsToLoad
                        ' Entries inside the environment are saved relative to it ("\Catalogue\...");
                        ' others are full paths.
                        LoadWorkObject(GetFullFilePath(relativeElementPath), False, Nothing)
                    Next
                Case Else
                    Exit Sub
            End Select

        Catch ex As Exception
            ' Any exception, including one from a single element, ends the loop, so later elements
            ' in the list are not loaded; validation status is then reset.
            ResetValidationStatus(Nothing, Nothing)
        End Try

    End Sub
    ''' <summary>
    ''' The path is cached after the first read; Nothing means not yet read. The setter writes the
    ''' setting and clears the cache, so the next read fetches the new value.
    ''' </summary>
    Public Property CurrentEnvironmentsPath As String
        Get
            If _CashedCurrentEnvironmentPath Is Nothing Then
                _CashedCurrentEnvironmentPath = GetSettingByName("Current Environments Path").SettingValue(True)
            End If
            Return _CashedCurrentEnvironmentPath
        End Get
        Set(value As String)
            GetSettingByName("Current Environments Path").SettingValue(True) = value
            _CashedCurrentEnvironmentPath = Nothing
        End Set
    End Property

    Public Property DefaultLibrary As String
        Get
            Return GetSettingByName("Current symbol Library").SettingValue(True)
        End Get
        Set(value As String)
            GetSettingByName("Current symbol Library").SettingValue(True) = value
            ' Changing the default library also updates the library name on Environment(True),
            ' keeping the environment in step with the setting.
            Environment(True).DefaultLibraryName = value
        End Set
    End Property

    Public Property DefaultEnvironment As String
        Get
            Return GetSettingByName("Current Environment").SettingValue(True)
        End Get
        Set(value As String)
            GetSettingByName("Current Environment").SettingValue(True) = value
        End Set
    End Property

    Public ReadOnly Property Environments As Dictionary(Of String, VeltaNoEnvironment)
        Get
            ' The dictionary is rebuilt on every call. Only objects of exactly type
            ' VeltaNoEnvironment are taken, not subclasses, and unnamed ones are skipped.
            Dim _LocalEnvironments As New Dictionary(Of String, VeltaNoEnvironment)
            ' A duplicate name makes Add throw; the error is shown and the dictionary is returned
            ' holding only the entries added before it.
            Try
                Dim displayedEnvironment As VeltaNoEnvironment
                For Each env In Children.List
                    If env.GetType() Is GetType(VeltaNoEnvironment) Then
                        displayedEnvironment = CType(env, VeltaNoEnvironment)
                        If displayedEnvironment.Name IsNot Nothing Then
                            _LocalEnvironments.Add(displayedEnvironment.Name, displayedEnvironment)
                        End If
                    End If
                Next

            Catch ex As Exception
                MessageBox.Show("Error in class VeltaNoEnvironment, method 'Environments': " &
                                ex.Message, "VeltaNo", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            Return _LocalEnvironments

        End Get
    End Property

    Public ReadOnly Property ClipBoard As VeltaNoClipBoard
        Get
            Return _ClipBoard
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultQuery As VeltaNoExplorerQuery
        Get
            Return _DefaultQuery
        End Get
    End Property

    ''' <summary>
    ''' Always returns "VeltaNo", whatever the value of UseExtendedLabel.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return "VeltaNo"
        End Get
    End Property

    ''' <summary>
    ''' The add-on is excluded from serialisation, and WithEvents lets this class handle its events.
    ''' </summary>
    <NonSerialized>
    Private WithEvents _CurrentAddOn As VeltaNoAddOn
    Public Property Addon As VeltaNoAddOn
        Get
            Return _CurrentAddOn
        End Get
        Set(value As VeltaNoAddOn)
            _CurrentAddOn = value
        End Set
    End Property

    ''' <summary>
    ''' The number of entries on the undo stack, which InitialiseSession empties at startup.
    ''' </summary>
    Public ReadOnly Property UndoStackCount As Integer
        Get
            Return _UndoStack.Count
        End Get
    End Property

    ''' <summary>
    ''' Read from RedoStack, not from a private field as the undo count is.
    ''' </summary>
    Public ReadOnly Property RedoStackCount As Integer
        Get
            Return RedoStack.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the list object itself, so callers that change it change the session's own list.
    ''' </summary>
    Public ReadOnly Property OpenedUIs As List(Of IVeltaNoUI)
        Get
            Return _OpenedUIs
        End Get
    End Property

End Class
