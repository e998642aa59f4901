' This partial session class covers several session-level jobs: it maps object-creation calls to a
' controlled base class, shows licence messages and ribbon status, times auto-save, keeps text
' settings, runs the exit sequence and manages undo/redo. Undo and redo share state. _UndoStack
' holds one VeltaNoStack of snapshots per action group, and _CurrentUndoDataStack is the group
' being filled. RedoStack holds snapshot queues that Undo fills and Redo replays into a fresh undo
' group. Several helpers store records as CRLF-separated lines with comma or semicolon fields, and
' Raise_SessionExit runs export, saving, disconnect, settings save and logging before raising
' SessionExit.
Imports System.IO
Imports System.Windows.Forms
Imports RalraRia

Partial Public Class VeltaNoSession
    Inherits VeltaNoObject

#Region "Calculated values"

    ''' <summary>
    ''' Rewrites a call such as "CreateObject:X" so its class part becomes the first listed base
    ''' class that X derives from. For example, "CreateSubItem:MyWire", where MyWire subclasses
    ''' Wire, becomes "CreateSubItem:Wire". Nothing returns "". Calls without either token, with no
    ''' colon, or naming an unknown or unlisted class come back unchanged. Only the text before the
    ''' first colon is kept in front of the new class name.
    ''' </summary>
    Private Function GetControledParentClassForObjectCreation(ByVal CreationFunctionCall As String) As String
        If CreationFunctionCall Is Nothing Then Return ""
        If (Not CreationFunctionCall.Contains("CreateObject:")) _
                    AndAlso (Not CreationFunctionCall.Contains("CreateSubItem:")) Then Return CreationFunctionCall
        Dim FunctionCallSeparators As String() = CreationFunctionCall.Split(":")
        If (FunctionCallSeparators.GetUpperBound(0) < 1) Then Return CreationFunctionCall
        ' The class name is always the second colon-separated field, whatever comes after it.
        Dim ClassName As String = FunctionCallSeparators(1)
        Dim CreatedClass As VeltaNoClass
        CreatedClass = Environment.GetClassByName(ClassName)
        ' Select Case True takes the first true case from the top, so a class deriving from both
        ' "System" and "Connector" maps to "System".
        Select Case True
            Case (CreatedClass Is Nothing) : Return CreationFunctionCall
            Case CreatedClass.IsSubClassOf("System", True) : Return CreationFunctionCall.Split(":")(0) & ":System"
            Case CreatedClass.IsSubClassOf("Connector", True) : Return CreationFunctionCall.Split(":")(0) & ":Connector"
            Case CreatedClass.IsSubClassOf("Connector pin", True) : Return CreationFunctionCall.Split(":")(0) & ":Connector pin"
            Case CreatedClass.IsSubClassOf("Connector pin", True) : Return CreationFunctionCall.Split(":")(0) & ":Connector pin"
            Case CreatedClass.IsSubClassOf("Wire", True) : Return CreationFunctionCall.Split(":")(0) & ":Wire"
            Case CreatedClass.IsSubClassOf("Harness", True) : Return CreationFunctionCall.Split(":")(0) & ":Harness"
            Case CreatedClass.IsSubClassOf("Harness element", True) : Return CreationFunctionCall.Split(":")(0) & ":Harness element"
            Case CreatedClass.IsSubClassOf("Layout block", True) : Return CreationFunctionCall.Split(":")(0) & ":Layout block"
            Case CreatedClass.IsSubClassOf("Termiation lug", True) : Return CreationFunctionCall.Split(":")(0) & ":Termiation lug"
            Case Else : Return CreationFunctionCall
        End Select
    End Function

#End Region

#Region "Functions for access control"

    ''' <summary>
    ''' Shows the licence-level message once per session, because LicenceMessageDisplayed latches
    ''' after the first display and later calls return "" without prompting. The prompt variables
    ''' are cleared and refilled before the message lookup so the template can insert the required
    ''' and current licence names.
    ''' </summary>
    Public Function DisplayViewlevelMessage(ByVal RequiredLevel As Integer) As String
        Dim Msg As String = ""
        If Not Me.LicenceMessageDisplayed Then
            Prompts.Variables.Clear()
            Prompts.Variables.Add("RequiredLicence", GetLicenceName(RequiredLevel))
            Prompts.Variables.Add("CurrentLicence", GetLicenceName(ViewLevel))
            Msg = Me.ShowMessage(Messages.GetMessage("VeltaNoSession_GetViewerStatusForFunctionCall"))
            Me.LicenceMessageDisplayed = True
        End If
        Return Msg
    End Function

    ''' <summary>
    ''' Maps a level to a display name: 0 or below and 1 give Standard, 2 gives Advanced, 3 gives
    ''' Pro, and 4 or more gives Premium.
    ''' </summary>
    Private Function GetLicenceName(ByVal LicenceLevel As Integer) As String
        Select Case LicenceLevel
            Case Is < 2 : Return "Standard"
            Case 2 : Return "Advanced"
            Case 3 : Return "Pro"
            Case Else : Return "Premium"
        End Select
    End Function

    ''' <summary>
    ''' Mirrors the PrintToMonochrome flag onto the given ribbon item as Active or Inactive.
    ''' </summary>
    Public Sub SetPrintToMonochromeStatus(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case PrintToMonochrome
            Case True : RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
            Case Else : RibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End Select
    End Sub

    ''' <summary>
    ''' Does nothing until the external-wires ribbon item has been assigned, and otherwise mirrors
    ''' ShowExternalWires onto it.
    ''' </summary>
    Public Sub SetShowExternalWiresStatus()
        If Me.ShowExternalWiresRibbonItem Is Nothing Then Exit Sub
        Select Case ShowExternalWires
            Case True : Me.ShowExternalWiresRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
            Case Else : Me.ShowExternalWiresRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' IsLoadingLibrary is set only around the lookup, so other code can tell that a library load
    ''' is in progress.
    ''' </summary>
    Public Sub LoadLibrary()
        IsLoadingLibrary = True
        CurrentLibrary = Environment.GetLibraryByName(DefaultLibrary)
        IsLoadingLibrary = False
    End Sub

    ''' <summary>
    ''' Stops the timer first so it cannot fire again while the decision is made. When another
    ''' threading process is running, it retries after 1000 ms. Otherwise it creates the save
    ''' process and re-arms the timer for 600000 ms (10 minutes). If neither ShouldAutoSave nor
    ''' Force is set, the timer stays stopped.
    ''' </summary>
    Private Sub LaunchAutoSave(Optional ByVal Force As Boolean = False)
        AutoSaveTimer.Stop()
        If ShouldAutoSave Or Force Then
            If VeltaNoThreadingProcess.ThreadingInProcess Then
                'If the application is already doing something else than auto save then try again in 1 sec
                AutoSaveTimer.Interval = 1000
                AutoSaveTimer.Start()
            Else
                Dim VeltaNoAutoSaveThread As New VeltaNoAutomaticSaveThreadingProcess(VeltaNoGlobalStuff.Session, "Saving...")
                AutoSaveTimer.Interval = 600000
                AutoSaveTimer.Start()
                InvalidateAllOpenedUIViews()
            End If
        End If
    End Sub

    ''' <summary>
    ''' After the base add, restarts the auto-save timer when a work object is added, so the
    ''' countdown begins from the addition. The timer is left stopped when ShouldAutoSave is false.
    ''' </summary>
    Public Overrides Sub AddAsChild(ByVal Child As VeltaNoObject, Optional ByVal MustRaiseChildrenChange As Boolean = True, _
                    Optional ByVal OriginalParent As VeltaNoObject = Nothing, Optional ByVal GraphicalContext As VeltaNoDictionary _
                    = Nothing)
        MyBase.AddAsChild(Child, MustRaiseChildrenChange, OriginalParent, GraphicalContext)
        If Me.AutoSaveTimer IsNot Nothing AndAlso TypeOf Child Is VeltaNoWorkObject Then
            AutoSaveTimer.Stop()
            If ShouldAutoSave Then AutoSaveTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Applies the same auto-save timer restart as AddAsChild when the cloned object is a work
    ''' object.
    ''' </summary>
    Public Overrides Sub AddClonedObjectAsChild(ByVal ClonedObject As VeltaNoObject, Optional ByVal ObjectToReplace As VeltaNoObject = Nothing, Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing, Optional ByVal SkipConfSetting As Boolean = False)
        MyBase.AddClonedObjectAsChild(ClonedObject, ObjectToReplace, GraphicalContext, SkipConfSetting)
        If Me.AutoSaveTimer IsNot Nothing AndAlso TypeOf ClonedObject Is VeltaNoWorkObject Then
            AutoSaveTimer.Stop()
            If ShouldAutoSave Then AutoSaveTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Passes the crash flag to the current view's confirmation together with the session ID and
    ''' viewer token.
    ''' </summary>
    Public Sub SendException(ByVal HardCrashFlag As String)
        ' Tell the Server to stop the session
        CurrentView.Confirm(SessionID, ViewerUserToken, HardCrashFlag)
    End Sub

    Public Sub LogStackTrace(ByVal StackTrace As String)
        CurrentView.LogStackTrace(StackTrace)
    End Sub
    Public Sub LogFunctionCallsUsed(ByVal FunctionCallsToLog As String)
        CurrentView.LogFunctionCallsUsed(FunctionCallsToLog)
    End Sub

#Region "Access control"
    Public Sub SetShowExternalWiresRibbonItemStatus()
        If Me.ShowExternalWiresRibbonItem Is Nothing Then Exit Sub
        If CurrentView IsNot Nothing Then ShowExternalWiresRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        If CurrentView.LatestViewState Is Nothing Then ShowExternalWiresRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        If CurrentView.LatestViewState.ViewLevel < 2 Then ShowExternalWiresRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        Select Case ShowExternalWires
            Case True : Me.ShowExternalWiresRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
            Case Else : Me.ShowExternalWiresRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' LastExplorerSizes holds one "QueryName,Width,Height" line per query, separated by CRLF, and
    ''' a missing query is stored under "None". Every line containing the name anywhere is replaced;
    ''' if none matches, a new line is appended. For example, "None,650,400" with query Parts at
    ''' 800x500 becomes "None,650,400" CRLF "Parts,800,500". Exceptions leave the setting as it was.
    ''' </summary>
    Public Sub SetLastExplorerSize(ByVal DefaultQuery As VeltaNoExplorerQuery, ByVal CurrentSize As System.Drawing.Size)
        Try
            Dim QueryName As String = ""
            If DefaultQuery Is Nothing Then QueryName = "None" Else QueryName = DefaultQuery.Name
            Dim DeplacedString As Boolean = False
            Dim NewString As String = ""
            Dim LastExplorerSizesArray As String() = LastExplorerSizes.Split(New String() {vbCrLf}, StringSplitOptions.None)
            For Each LastExplorerSize As String In LastExplorerSizesArray
                ' The Trim check prevents a leading separator; an empty setting splits into one
                ' empty entry that adds nothing.
                If NewString.Trim <> "" Then NewString += vbCrLf
                If LastExplorerSize.Contains(QueryName) Then
                    DeplacedString = True
                    NewString += QueryName & "," & CurrentSize.Width.ToString & "," & CurrentSize.Height.ToString
                Else
                    NewString += LastExplorerSize
                End If
            Next
            If Not DeplacedString Then
                If NewString.Trim <> "" Then NewString += vbCrLf
                NewString += QueryName & "," & CurrentSize.Width.ToString & "," & CurrentSize.Height.ToString
            End If
            LastExplorerSizes = NewString
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Reads the first line containing the query name and parses fields 1 and 2 as width and
    ''' height. When no line matches, or on any parse or index failure, it returns the default
    ''' 650x400.
    ''' </summary>
    Public Function GetLastExplorerSize(ByVal DefaultQuery As VeltaNoExplorerQuery) As System.Drawing.Size
        Try
            Dim QueryName As String = ""
            If DefaultQuery Is Nothing Then QueryName = "None" Else QueryName = DefaultQuery.Name
            Dim LastExplorerSizesArray As String() = LastExplorerSizes.Split(New String() {vbCrLf}, StringSplitOptions.None)
            For Each LastExplorerSize As String In LastExplorerSizesArray
                If LastExplorerSize.Contains(QueryName) Then
                    Dim Values As String() = LastExplorerSize.Split(",")
                    Return New System.Drawing.Size(CInt(Values(1)), CInt(Values(2)))
                End If
            Next
            Return New System.Drawing.Size(650, 400)
        Catch ex As Exception
            Return New System.Drawing.Size(650, 400)
        End Try
    End Function
    ''' <summary>
    ''' Appends the tab name to the comma-separated RibbonTabOrder only when the text does not
    ''' already contain it. For example, "Home" plus "View" gives "Home,View".
    ''' </summary>
    Public Sub AddToRibbonOrder(ByVal RibbonTabName As String)
        Try
            Dim NewString As String = RibbonTabOrder
            If Not NewString.Contains(RibbonTabName) Then
                If NewString.Trim <> "" Then NewString += ","
                NewString += RibbonTabName
            End If
            RibbonTabOrder = NewString
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Asks every opened UI to redraw its views, for example after an auto-save is launched.
    ''' </summary>
    Public Sub InvalidateAllOpenedUIViews()
        For Each UI As IVeltaNoUI In OpenedUIs
            UI.InvalidateViews()
        Next
    End Sub

    ''' <summary>
    ''' Copies the current view-state date and level into their settings. Raise_SessionExit calls
    ''' this before SaveSessionSettings so the values get persisted.
    ''' </summary>
    Private Sub SaveBeforeAfterValues()
        Dim CheckTimeSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingLastViewLevelCheckDate)
        If CheckTimeSetting IsNot Nothing Then CheckTimeSetting.StringValue = CurrentView.GetCurrentViewStateDate
        Dim CheckLevelSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingLastViewLevelValue)
        If CheckLevelSetting IsNot Nothing Then CheckLevelSetting.StringValue = CurrentView.GetCurrentViewStateLevel
    End Sub

    ''' <summary>
    ''' Formats LoggedFunctionCalls as one "Key;Count" line per entry. On failure it returns a fixed
    ''' error text, which is then logged instead.
    ''' </summary>
    Private Function GetLoggedFunctionCallsString() As String
        Try
            Dim Response As String = ""
            For Each FunctionCalls As KeyValuePair(Of String, Integer) In LoggedFunctionCalls
                If Response <> "" Then Response += vbCrLf
                Response += FunctionCalls.Key & ";" & FunctionCalls.Value.ToString
            Next
            Return Response
        Catch ex As Exception
            Return "Error occured in GetLoggedFunctionCallsString function."
        End Try
    End Function

    ''' <summary>
    ''' Compares full file paths case-insensitively and ignoring surrounding spaces, returning the
    ''' first matching child or Nothing. A blank path never matches.
    ''' </summary>
    Public Function GetLoadedObject(ByVal FilePath As String) As VeltaNoObject
        For Each Child As VeltaNoObject In Children.List
            If FilePath.Trim <> "" AndAlso Child.GetFullFilePath(Nothing).ToUpper.Trim = FilePath.Trim.ToUpper Then Return Child
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps one "PATH;ticks" line per saved part in the LastSavedParts setting. The path is
    ''' trimmed and upper-cased, and the ticks are DateTime ticks of the save time. AddSetting
    ''' receives a type and default, so the setting is obtained even when not yet present. A
    ''' matching line gets its ticks replaced; otherwise a new line is appended.
    ''' </summary>
    Public Sub StoreSavedPartInfoIfNeeded(ByVal SavedWorkObject As VeltaNoWorkObject)
        ' Stores the save time of the given object for a later catalogue export if needed
        Try
            If SavedWorkObject Is Nothing OrElse SavedWorkObject.Class Is Nothing Then Exit Sub
            If SavedWorkObject.CreationError Then Exit Sub
            If Not SavedWorkObject.FitsCreteriasForOnLineCatalogueExport() Then Exit Sub
            Dim LastSavedPartsSetting As VeltaNoSetting = AddSetting(cstVeltaNoSettingLastSavedParts, VeltaNoSetting.Types.Text, "", True, False, False, False)
            If LastSavedPartsSetting Is Nothing Then Exit Sub
            Dim LastSavedParts As String = LastSavedPartsSetting.StringValue
            Dim SavedParts As String() = LastSavedParts.Split(New String() {vbCrLf}, StringSplitOptions.None)
            Dim ItemFound As Boolean = False
            For PartIndex As Integer = 0 To SavedParts.GetUpperBound(0)
                Dim Part As String = SavedParts(PartIndex)
                If Part.Contains(SavedWorkObject.FilePath.Trim.ToUpper) Then
                    ItemFound = True
                    Dim Informations As String() = Part.Split(";")
                    ' A matching line with fewer than two fields ends the method without writing
                    ' the setting.
                    If Informations.GetUpperBound(0) < 1 Then Exit Sub
                    Informations(1) = Now.Ticks.ToString
                    SavedParts(PartIndex) = String.Join(";", Informations)
                End If
            Next
            If Not ItemFound Then
                If LastSavedParts.Trim <> "" Then LastSavedParts += vbCrLf
                LastSavedParts += SavedWorkObject.FilePath.Trim.ToUpper & ";" & Now.Ticks.ToString
            Else
                ' Rebuilds the text from the updated array, joining entries with CRLF and adding
                ' no separator while the text is still blank.
                LastSavedParts = ""
                For Each Part As String In SavedParts
                    If LastSavedParts.Trim <> "" Then LastSavedParts += vbCrLf
                    LastSavedParts += Part
                Next
            End If
            LastSavedPartsSetting.StringValue = LastSavedParts
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sends the first recorded part whose last save is more than 5 days old to the online
    ''' catalogue and removes its line. Exit For limits each call to one part and ends the
    ''' enumeration before the list it walks is read again. Any exception clears the whole setting.
    ''' </summary>
    Private Sub SendPartToCatalogueIfNeeded()
        Try
            Dim LastSavedPartsSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingLastSavedParts)
            If LastSavedPartsSetting Is Nothing Then Exit Sub
            Dim LastSavedParts As String = LastSavedPartsSetting.StringValue
            If LastSavedParts.Trim = "" Then Exit Sub
            Dim SavedParts As List(Of String) = LastSavedParts.Split(New String() {vbCrLf}, StringSplitOptions.None).ToList
            For Each Part As String In SavedParts
                Dim Informations As String() = Part.Split(";")
                ' A line with fewer than two fields ends the method with the setting unchanged.
                If Informations.GetUpperBound(0) < 1 Then Exit Sub
                ' Field 1 holds the DateTime ticks written by StoreSavedPartInfoIfNeeded.
                Dim LastSavedTime As New DateTime(CLng(Informations(1)))
                If Now - LastSavedTime > New TimeSpan(5, 0, 0, 0) Then
                    Environment.SendToOnLineCatalogue(Informations(0))
                    SavedParts.Remove(Part)
                    Exit For
                End If

            Next
            LastSavedParts = ""
            For Each Part As String In SavedParts
                If LastSavedParts.Trim <> "" Then LastSavedParts += vbCrLf
                LastSavedParts += Part
            Next
            LastSavedPartsSetting.StringValue = LastSavedParts
        Catch ex As Exception
            Dim LastSavedPartsSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingLastSavedParts)
            If LastSavedPartsSetting IsNot Nothing Then LastSavedPartsSetting.StringValue = ""
        End Try
    End Sub

    Public Function IsOnLineCatalogueContentFilePresent() As Boolean
        ' Looks for the catalogue content file directly under CurrentEnvironmentsPath.
        If File.Exists(CurrentEnvironmentsPath & Path.DirectorySeparatorChar & "CurrentCatalogueContent.txt") Then Return True
        Return False
    End Function

#Region "GalveLixDisplay"

    ''' <summary>
    ''' Freeze and thaw are forwarded to every opened UI, and callers pair them around bulk display
    ''' changes.
    ''' </summary>
    Public Sub FreezeAllUIGalveLixDisplay()
        For Each UI As IVeltaNoUI In OpenedUIs
            UI.FreezeGalveLixDisplay()
        Next
    End Sub
    Public Sub ThawAllUIGalveLixDisplay()
        For Each UI As IVeltaNoUI In OpenedUIs
            UI.ThawGalveLixDisplay()
        Next
    End Sub

#End Region

#Region "Special initialisation"

    ''' <summary>
    ''' Builds a dark-mode icon dictionary with the same keys as _SystemIcons, converting Bitmap
    ''' entries through GetDarkModeIcon. When there are no system icons, the dark-mode set is
    ''' cleared as well.
    ''' </summary>
    Private Sub InitialiseDarkModeIcons()
        If _SystemIcons Is Nothing Then
            _DarkModeSystemIcons = Nothing
            Exit Sub
        End If
        _DarkModeSystemIcons = New Dictionary(Of String, Image)
        For Each IconKeyValue As KeyValuePair(Of String, Image) In _SystemIcons
            Dim CurrentIcon As Image = IconKeyValue.Value
            Dim CurrentBitmap As Bitmap = TryCast(CurrentIcon, Bitmap)
            Dim DarkModeIcon As Image = Nothing
            If CurrentBitmap IsNot Nothing Then
                DarkModeIcon = VeltaNoCommonControlTools.GetDarkModeIcon(CurrentBitmap)
            Else
                DarkModeIcon = DarkModeIcon
            End If
            _DarkModeSystemIcons.Add(IconKeyValue.Key, DarkModeIcon)
        Next
    End Sub

#End Region 'Special initialisation

#Region "Event raising"

#Region "Session exit event"

    Public Event SessionExit()
    ''' <summary>
    ''' SessionExiting guards re-entry, so a second call during exit returns True at once. If any
    ''' work object's CheckForSave returns False, exit is cancelled: the flag is reset and False is
    ''' returned before the disconnect, settings save or event. Children handled earlier in the loop
    ''' may already have been saved. On success, OpenedElementsOnExit receives the work-object
    ''' paths, or OpennedDocumentPath when one is given.
    ''' </summary>
    Public Function Raise_SessionExit(Optional ByVal ForceSave As Boolean = False, _
            Optional ByVal OpennedDocumentPath As String = "") As Boolean

        ' Controls if the session was sucessfully stoped (saved and closed) or not
        If SessionExiting Then Return True
        SessionExiting = True

        ' Export objects that fits the critreria for catalogue export
        SendPartToCatalogueIfNeeded()

        ' Save all opened WorkObjects (and Environment object)
        Dim OpenedElements As String = ""
        For Each Child As VeltaNoObject In Children.List
            Dim ChildWorkObject As VeltaNoWorkObject = TryCast(Child, VeltaNoWorkObject)
            If ChildWorkObject IsNot Nothing Then
                Dim LibraryCheck As VeltaNoLibrary = TryCast(ChildWorkObject, VeltaNoLibrary)
                Select Case True
                    ' Libraries take this branch first, so they are saved only when changed, are
                    ' never asked CheckForSave, and are not recorded in OpenedElements.
                    Case LibraryCheck IsNot Nothing
                        If LibraryCheck.ObjectHasChanged Then LibraryCheck.Save(True, True, False, False, False)
                    Case Not ChildWorkObject.CheckForSave(ForceSave)
                        SessionExiting = False
                        Return False
                    Case Else
                        If OpenedElements <> "" Then OpenedElements += vbCrLf
                        OpenedElements += ChildWorkObject.FilePath
                End Select
            End If
            Dim ChildEnvironment As VeltaNoEnvironment = TryCast(Child, VeltaNoEnvironment)
            If ChildEnvironment IsNot Nothing Then
                For Each C As VeltaNoClass In ChildEnvironment.GetClassList
                    Dim CLassCAtalogue As VeltaNoClassCatalogue = C.Catalogue
                    ' Catalogue children are only checked when the catalogue content is loaded, so
                    ' unloaded catalogues are left untouched.
                    If CLassCAtalogue IsNot Nothing AndAlso CLassCAtalogue.ContentLoaded Then
                        For Each CCatalogueChild As VeltaNoObject In CLassCAtalogue.Children.List
                            Dim CatalogueWorkObject As VeltaNoWorkObject = TryCast(CCatalogueChild, VeltaNoWorkObject)
                            If CatalogueWorkObject IsNot Nothing AndAlso CatalogueWorkObject.ObjectHasChanged Then CatalogueWorkObject.Save(True, True, False, False, False)
                        Next
                    End If
                Next
                If ChildEnvironment.ObjectHasChanged _
                    Then ChildEnvironment.Save()
            End If
        Next
        VeltaNoExcelApplication.MakeSureCreatedExcelIsClosed()
        If OpennedDocumentPath.Trim = "" Then
            OpenedElementsOnExit = OpenedElements
        Else
            OpenedElementsOnExit = OpennedDocumentPath
        End If

        ' Disconnect from server if connected
        If CurrentView IsNot Nothing Then CurrentView.Disconnect(SessionID, Nothing, "")

        ' Must run before SaveSessionSettings so the licence-check date and level are included in
        ' the saved settings.
        SaveBeforeAfterValues()

        ' Save session settings, the date and level of the last licence check included
        SaveSessionSettings()

        LogFunctionCallsUsed(GetLoggedFunctionCallsString())

        ' The event is raised only after every work object passed CheckForSave and the settings
        ' were saved.
        RaiseEvent SessionExit()
        Return True

    End Function

#End Region 'Session exit event

#Region "Message displayed/closed"

    ''' <summary>
    ''' These events let listeners react when a session message is shown or closed.
    ''' </summary>
    Public Event MessageDisplayed()
    Public Sub Raise_MessageDisplayed()
        RaiseEvent MessageDisplayed()
    End Sub

    Public Event MessageClosed()
    Public Sub Raise_MessageClosed()
        RaiseEvent MessageClosed()
    End Sub

#End Region 'Message displayed/closed

#End Region 'Event raising

#Region "UndoStack management"

    ''' <summary>
    ''' The snapshot group currently being filled; it is also the top of _UndoStack after
    ''' InitialiseNewUndoDataStack.
    ''' </summary>
    Public ReadOnly Property CurrentUndoDataStack As VeltaNoStack
        Get
            Return _CurrentUndoDataStack
        End Get
    End Property
    ''' <summary>
    ''' The redo queue most recently created by Undo or taken by Redo.
    ''' </summary>
    Public ReadOnly Property CurrentRedoDataQueue As Queue(Of VeltaNoSnapShot)
        Get
            Return _CurrentRedoDataQueue
        End Get
    End Property
    ''' <summary>
    ''' Ignored until a group has been initialised, so changes recorded before the first
    ''' InitialiseNewUndoDataStack are not undoable.
    ''' </summary>
    Public Sub AddToUndoDataStack(ByVal ObjectSnapShot As VeltaNoSnapShot)
        If _CurrentUndoDataStack Is Nothing Then Exit Sub
        _CurrentUndoDataStack.Push(ObjectSnapShot)
    End Sub
    Public Sub AddToRedoDataQueue(ByVal ObjectSnapShot As VeltaNoSnapShot)
        If _CurrentRedoDataQueue Is Nothing Then Exit Sub
        _CurrentRedoDataQueue.Enqueue(ObjectSnapShot)
    End Sub

    ''' <summary>
    ''' Returns early when the top group is still empty, so repeated calls without recorded changes
    ''' reuse that group instead of stacking empty ones, and redo history is kept in that case.
    ''' Otherwise a normal action clears redo history, while Redo passes True to keep the remaining
    ''' redo queues.
    ''' </summary>
    Public Sub InitialiseNewUndoDataStack(Optional ByVal FromRedoOrUndo As Boolean = False)
        If _UndoStack.Count > 0 AndAlso _UndoStack.Peek.Count = 0 Then Exit Sub
        If Not FromRedoOrUndo Then RedoStack.Clear()
        _CurrentUndoDataStack = New VeltaNoStack
        _UndoStack.Push(_CurrentUndoDataStack)
    End Sub
    Private Sub InitialiseNewRedoDataQueue()
        _CurrentRedoDataQueue = New Queue(Of VeltaNoSnapShot)
        RedoStack.Push(_CurrentRedoDataQueue)
    End Sub

    ''' <summary>
    ''' Discards empty groups from the top until a non-empty one is found, and does nothing if none
    ''' remains. Snapshots are applied in reverse order of recording. For each one,
    ''' ReadObjectSnapShot returns the object's state before the change, which is queued so Redo can
    ''' restore it. For example, with A then B recorded, B is undone first and the redo queue holds
    ''' B's state, then A's.
    ''' </summary>
    Public Sub Undo(Optional ByVal NoRedo As Boolean = False)
        ' Controls that at least one object is in the undo stack
        Do
            If _UndoStack.Count = 0 Then Exit Sub
            If _UndoStack.Peek.Count = 0 Then
                _UndoStack.Pop()
            Else
                _CurrentUndoDataStack = _UndoStack.Pop
                Exit Do
            End If
        Loop

        Dim UpdatedChildren As New VeltaNoDictionary
        If Not NoRedo Then InitialiseNewRedoDataQueue()

        ' Undo for each object
        Dim NumberOfActionsToUndo As Integer = _CurrentUndoDataStack.Count
        For ActionCount As Integer = 1 To NumberOfActionsToUndo

            Dim Snapshot As VeltaNoSnapShot = _CurrentUndoDataStack.Pop
            Dim UpdatedChild As VeltaNoBaseObject = Snapshot(0)
            ' The updated objects are collected so post-processing runs only after every snapshot
            ' has been applied.
            UpdatedChildren.Add(UpdatedChild, "")

            ' Redo current object state, save it in a temporary redo data
            Dim RedoSnapshot As VeltaNoSnapShot = UpdatedChild.ReadObjectSnapShot(Snapshot, False, False, Nothing, Nothing, "", Nothing)
            If Not NoRedo Then AddToRedoDataQueue(RedoSnapshot)
        Next

        Dim HarnessWiresBeingEditionToUpdate As HashSet(Of String) = Nothing
        Dim NewLinkedToHarness As New VeltaNoDictionary
        For Each UpdatedChild As VeltaNoBaseObject In UpdatedChildren.List
            ' All objects share one NewLinkedToHarness dictionary, and the wire set is passed in
            ' as Nothing.
            UpdatedChild.ResetAfterUndo(HarnessWiresBeingEditionToUpdate, NewLinkedToHarness)
        Next

        ' Reset selected object with the new selection
        For Each UI As IVeltaNoUI In OpenedUIs
            UI.SelectAlternativeSelectedObjectIfRequired()
        Next

        ' Cached query results are cleared because restored objects can change their outcome, and
        ' the ribbon is refreshed to match.
        LastFunctionCallTime = Now : VeltaNoQueryResult.CashedQueryResults.Clear() : If ActiveUI IsNot Nothing Then ActiveUI.SetRibbon()
    End Sub

    ''' <summary>
    ''' Replays the latest redo queue in first-in order. Each ReadObjectSnapShot result is pushed
    ''' into a new undo group, so an Undo right after a Redo reverses it. Passing True keeps the
    ''' older redo queues available. If the top undo group was empty, that group is reused.
    ''' </summary>
    Public Sub Redo()
        ' Nothing undone since the last action: nothing to redo.
        If RedoStack.Count = 0 Then Exit Sub

        ' Add an undo data stack so it will be possible to initiate an undo after a redo
        InitialiseNewUndoDataStack(True)

        ' Get existing redo data if any
        If RedoStack.Count > 0 Then _CurrentRedoDataQueue = RedoStack.Pop

        ' Redo for each object
        Dim NumberOfActionsToRedo As Integer = _CurrentRedoDataQueue.Count
        Dim UpdatedChildren As New VeltaNoDictionary
        ' The count is read before dequeuing, so exactly the snapshots present when the loop
        ' started are replayed.
        For ActionCount As Integer = 1 To NumberOfActionsToRedo
            Dim Snapshot As VeltaNoSnapShot = _CurrentRedoDataQueue.Dequeue
            Dim UpdatedChild As VeltaNoBaseObject = Snapshot(0)
            UpdatedChildren.Add(UpdatedChild, "")
            ' Redo current object state, save it in a temporary undo data
            AddToUndoDataStack(UpdatedChild.ReadObjectSnapShot(Snapshot, False, False, Nothing, Nothing, "", Nothing))
        Next

        Dim HarnessWiresBeingEditionToUpdate As HashSet(Of String) = Nothing
        Dim NewLinkedToHarness As New VeltaNoDictionary
        ' Redo uses the same post-processing as Undo, with a shared NewLinkedToHarness dictionary.
        For Each UpdatedChild As VeltaNoBaseObject In UpdatedChildren.List
            UpdatedChild.ResetAfterUndo(HarnessWiresBeingEditionToUpdate, NewLinkedToHarness)
        Next

        LastFunctionCallTime = Now : VeltaNoQueryResult.CashedQueryResults.Clear() : If ActiveUI IsNot Nothing Then ActiveUI.SetRibbon()

    End Sub

    ''' <summary>
    ''' Drops all undo and redo history, for example when the session's content is replaced.
    ''' </summary>
    Public Sub ResetUndoStacks()
        UndoStack.Clear()
        RedoStack.Clear()
    End Sub

#End Region 'UndoStack management

End Class
