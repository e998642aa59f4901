' Gathers the session's work around environments, user interface windows and the lifetime of a
' user function call. SharedInitialiseFunctionCall and SharedCloseFunctionCall bracket each user
' action: the first resets per-action flags and opens undo tracking, and the second runs pending
' graphical updates and then refreshes or invalidates the open UIs. They must be called in pairs,
' since they raise and lower UserFunctionCallIndent. Messages and prompts go through the active UI
' when one exists and no threading process runs, and through a plain Windows Forms dialog
' otherwise. GetEnvironment keeps a cache of environments keyed by upper-cased full path, rebuilt
' from the session's children and cleared by ResetCashedValuesForSession.
Imports WW.Cad.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms

Partial Public Class VeltaNoSession
    Inherits VeltaNoObject


    ''' <summary>
    ''' Returns Nothing when the folder dialog is cancelled or when the folder lacks the structure
    ''' file. Otherwise it returns whatever VeltaNoIO loads from that file, cast to an environment.
    ''' </summary>
    Public Function OpenEnvironment(Optional ByVal EnvironmentPath As String = "") As VeltaNoEnvironment
        Dim Environment As VeltaNoEnvironment = Nothing

        Dim EnvironmentStructureFilePath As String

        ' A blank path, including only spaces, asks the user for a folder, starting in
        ' CurrentEnvironmentsPath.
        If EnvironmentPath.Trim = "" Then
            Dim FolderBrowserDiag As FolderBrowserDialog = New FolderBrowserDialog()

            FolderBrowserDiag.Description = "Select the directory corresponding to the VeltaNo Environment you wish to open."

            FolderBrowserDiag.SelectedPath = CurrentEnvironmentsPath

            If Not FolderBrowserDiag.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                EnvironmentPath = FolderBrowserDiag.SelectedPath
            Else
                Return Nothing
            End If

            FolderBrowserDiag.Dispose()
        End If

        EnvironmentStructureFilePath = EnvironmentPath & "\EnvironmentStructure.VeltaNoFile"

        ' A folder counts as an environment only if it holds EnvironmentStructure.VeltaNoFile.
        If Not File.Exists(EnvironmentStructureFilePath) Then
            ShowMessage("The directory you selected does not seem to be a valid VeltaNo Environment folder.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        Environment = CType(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Me, EnvironmentStructureFilePath, False, "", False, False, False), VeltaNoEnvironment)

        Return Environment
    End Function

    ''' <summary>
    ''' Asks every open UI to reapply its highlighting from the current option settings.
    ''' </summary>
    Public Sub ResetUIObjectsPerOptions()
        For Each UI As IVeltaNoUI In OpenedUIs
            UI.SetHighlightPerOption()
        Next
    End Sub

    ''' <summary>
    ''' Does nothing while refresh is suspended, while a threading process runs, or when there is no
    ''' UI list. In each of these cases ClassesToUpdateInUI is left untouched, so the pending
    ''' classes wait for the next refresh that gets through.
    ''' </summary>
    Public Sub RefreshGUIs()
        If SuspendRefresh Then Return

        If VeltaNoThreadingProcess.ThreadingInProcess Then Return

        If OpenedUIs Is Nothing Then Return

        ' Counting down from the last index means that removing the current entry during its
        ' refresh does not shift the indexes still to be visited.
        For i As Integer = OpenedUIs.Count - 1 To 0 Step -1
            Dim UI As IVeltaNoUI = OpenedUIs(i)

            For Each [Class] As VeltaNoClass In ClassesToUpdateInUI.List
                UI.UpdateAllWorkObjectPropertyDisplay([Class])
            Next

            UI.Refresh()
        Next

        ' The list is cleared only after every UI has been given every pending class.
        ClassesToUpdateInUI.Clear()
    End Sub

    ''' <summary>
    ''' Lighter than RefreshGUIs: it only marks the views for redrawing and does not touch the
    ''' pending class list.
    ''' </summary>
    Public Sub InvalidateGUIS()
        For Each UI As IVeltaNoUI In OpenedUIs
            UI.InvalidateViews()
        Next
    End Sub

    ''' <summary>
    ''' Returns True only when GetViewerStatusForFunctionCall reports -1; any other status gives
    ''' False. Callers are expected to end the action with SharedCloseFunctionCall, which reverses
    ''' the indent increment made here.
    ''' </summary>
    Public Shared Function SharedInitialiseFunctionCall(ByVal FunctionCall As String, Optional ByVal SuspendRefresh As Boolean = False) As Boolean
        VeltaNoGraphicalGrouping.IsImplementing = False

        VeltaNoGlobalStuff.Session.ObjectsToPrint.Clear()

        VeltaNoTerminalJunction.StackingOperationInProcess = False

        VeltaNoWorkBlock.ReconnectConnectionsAfterBlockDeletion = False

        VeltaNoGlobalStuff.Session.UnhandledExceptionOccured = False

        DataStructureChanged = False

        If Not VeltaNoGlobalStuff.Session.ActiveUI Is Nothing Then
            VeltaNoGlobalStuff.Session.ActiveUI.UserActionInProcess = True
        End If

        ' An undo or redo click must not open a fresh undo stack, so in that case only the two
        ' click flags are cleared.
        If Not (VeltaNoGlobalStuff.Session.UndoClicked Or VeltaNoGlobalStuff.Session.RedoClicked) Then
            VeltaNoGlobalStuff.Session.InitialiseNewUndoDataStack(False)
        Else
            VeltaNoGlobalStuff.Session.ResetUndoAndRedoClickedFlags()
        End If

        VeltaNoGlobalStuff.Session.UpdateConnectionsInProgress = False

        _LastFunctionCallTime = Now()

        VeltaNoGlobalStuff.Session.LastCreatedObject = Nothing

        ' This counter rises on each call and falls in SharedCloseFunctionCall, so it tracks how
        ' deeply user function calls are nested.
        VeltaNoGlobalStuff.Session.UserFunctionCallIndent += 1

        VeltaNoGlobalStuff.Session.SuspendRefresh = SuspendRefresh

        VeltaNoGlobalStuff.Session.GraphicalElementsBeingMoved.Clear()

        VeltaNoGraphicalObject.CopyInProcess = False

        VeltaNoConnection.ConnectionThumbnailInsertionInProgress = False

        VeltaNoObject.ObjectQueryStackList.Clear()

        LicenceMessageDisplayed = False

        VeltaNoLibrary.LibraryBeingSaved = Nothing

        VeltaNoWorkBlock.DeleteForReplace = False

        Dim CanExecuteFunctionCall As Integer = 1

        Dim ViewerStatus As Integer = VeltaNoGlobalStuff.Session.GetViewerStatusForFunctionCall(FunctionCall, True, CanExecuteFunctionCall)

        Dim Result As Boolean

        ' When the status is not -1 and a UI is active, the requested SuspendRefresh is overridden
        ' to False.
        If ViewerStatus <> -1 Then
            Result = False

            If Not VeltaNoGlobalStuff.Session.ActiveUI Is Nothing Then
                VeltaNoGlobalStuff.Session.SuspendRefresh = False
            End If
        Else
            Result = True
        End If

        ' The call is counted even when Result is False.
        VeltaNoGlobalStuff.Session.LogFunctionCall(FunctionCall)

        VeltaNoConnection.ReplacingConnectionType = False

        VeltaNoGlobalStuff.DrawForPrint = False

        VeltaNoGlobalStuff.Session.PrintForPrintPreview = False

        VeltaNoWorkObject.LastUsedPartsQueriedObject = Nothing

        Return Result
    End Function

    ''' <summary>
    ''' Keeps a per-name call count: the first call for a name stores 1, and each later call adds 1.
    ''' </summary>
    Private Sub LogFunctionCall(FunctionCall As String)
        If LoggedFunctionCalls.ContainsKey(FunctionCall) Then
            LoggedFunctionCalls(FunctionCall) += 1
        Else
            LoggedFunctionCalls.Add(FunctionCall, 1)
        End If
    End Sub

    ''' <summary>
    ''' Usage holds comma-separated counts, and the level is 1-based. For example, "3,0,7" with
    ''' level 2 becomes "3,1,7".
    ''' </summary>
    Public Sub GetIncreasedClickCount(FunctionCallevel As Integer)
        Try
            Dim UsageStrings() As String = CurrentView.LatestViewState.Usage.Split(","c)

            Dim UsageCount As Integer = CInt(UsageStrings(FunctionCallevel - 1))

            UsageCount += 1

            UsageStrings(FunctionCallevel - 1) = UsageCount.ToString

            CurrentView.LatestViewState.Usage = String.Join(",", CType(UsageStrings, String()))
        Catch ex As Exception
            CurrentView.LatestViewState.Usage = "Usage count error occured!"
        End Try
    End Sub

    Public Shared Sub SharedCloseFunctionCall(ByVal FunctionCall As String, Optional ByVal ForceRefresh As Boolean = False)
        VeltaNoQueryResult.ByPassCashedValue = False

        Dim i As Integer = 0

        ' Count is re-read on every pass, so objects added to the list during
        ' AfterUserFunctionUpdates are processed in the same loop before the list is cleared.
        While i <= VeltaNoGlobalStuff.Session.TopGraphicalObjectsToUpdate.Count - 1
            Dim Obj As VeltaNoGraphicalObject = CType(VeltaNoGlobalStuff.Session.TopGraphicalObjectsToUpdate.List(i), VeltaNoGraphicalObject)

            Obj.AfterUserFunctionUpdates()

            i += 1
        End While


        VeltaNoGlobalStuff.Session.TopGraphicalObjectsToUpdate.Clear()

        DataStructureChanged = False

        ' A suspended refresh is only lifted here; no refresh or invalidation happens for this
        ' action. Without suspension, ForceRefresh chooses the full RefreshGUIs over the cheaper
        ' InvalidateGUIS.
        If VeltaNoGlobalStuff.Session.SuspendRefresh Then
            VeltaNoGlobalStuff.Session.SuspendRefresh = False
        Else
            If ForceRefresh Then
                VeltaNoGlobalStuff.Session.RefreshGUIs()
            Else
                VeltaNoGlobalStuff.Session.InvalidateGUIS()
            End If
        End If

        VeltaNoGlobalStuff.Session.UserFunctionCallIndent -= 1

        LastFunctionCallTime = Now()

        VeltaNoGlobalStuff.Session.MoveFromKeyPress = False

        If Not VeltaNoGlobalStuff.Session.ActiveUI Is Nothing Then
            VeltaNoGlobalStuff.Session.ActiveUI.SelectLastCreatedObject()
        End If

        ' Key states are cleared in every open UI, not only in the active one.
        For Each UI As IVeltaNoUI In VeltaNoGlobalStuff.Session.OpenedUIs
            UI.ClearPressedKeys()
        Next

        VeltaNoGraphicalPLCModule.PLCTerminalSymbolAutomaticInsertionInProgress = False

        VeltaNoSetting.DoNotAddToUI = False

        LicenceMessageDisplayed = False

        VeltaNoLibrary.LibraryBeingSaved = Nothing

        VeltaNoQueryResult.QueryresultsRefreshing = False

        VeltaNoGraphicalGrouping.IsImplementing = False
    End Sub

    Public Sub ResetUndoAndRedoClickedFlags()
        UndoClicked = False

        RedoClicked = False
    End Sub

    ''' <summary>
    ''' Returns the VeltaNo folder under the user's temp path, creating it when missing. If creation
    ''' throws, the error is shown and Nothing is returned.
    ''' </summary>
    Public Shared Function GetOrCreateUserTempFolder() As String
        Dim UserTempFolder As String = Path.GetTempPath()

        Dim FolderPath As String = Nothing


        If Directory.Exists(UserTempFolder & "\VeltaNo") Then
            FolderPath = UserTempFolder & "\VeltaNo"
        Else

            Try
                FolderPath = Directory.CreateDirectory(UserTempFolder & "\VeltaNo").FullName

            Catch ex As Exception
                MessageBox.Show("Could not create user temporary folder" & vbCrLf & vbCrLf & _
                                "Error message: " & ex.Message, "VeltaNo", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

        Return FolderPath
    End Function

    ''' <summary>
    ''' The displayed and closed events are raised around the dialog in both branches. A worker
    ''' thread, or a session with no active UI, falls back to a plain MessageBox titled "VeltaNo".
    ''' </summary>
    Public Function ShowMessage(ByVal MessageText As String, ByVal Buttons As MessageBoxButtons, ByVal Icon As MessageBoxIcon) As DialogResult
        Raise_MessageDisplayed()

        Dim Answer As DialogResult = System.Windows.Forms.DialogResult.None

        If Not ActiveUI Is Nothing AndAlso Not VeltaNoThreadingProcess.ThreadingInProcess Then
            Answer = ActiveUI.ShowMessage(MessageText, Buttons, Icon)
        Else
            Answer = MessageBox.Show(MessageText, "VeltaNo", Buttons, Icon)
        End If

        Raise_MessageClosed()

        Return Answer
    End Function

    ''' <summary>
    ''' With no active UI or during threading, nothing is shown, no events are raised and "" is
    ''' returned.
    ''' </summary>
    Public Function ShowMessage(ByVal MessageText As String, ByVal Buttons As List(Of String), ByVal Icon As MessageBoxIcon) As String
        Dim Answer As String = ""

        If Not ActiveUI Is Nothing AndAlso Not VeltaNoThreadingProcess.ThreadingInProcess Then
            Raise_MessageDisplayed()

            Answer = ActiveUI.ShowMessage(MessageText, Buttons, Icon)

            Raise_MessageClosed()
        End If

        Return Answer
    End Function

    Public Function ShowMessage(ByVal Message As VeltaNoMessage) As String
        Dim Answer As String = ""

        Raise_MessageDisplayed()

        ' The displayed event has already been raised when this throws for a missing message.
        If Message Is Nothing Then Throw New Exception("VeltaNoSession.ShowMessage: no message to display")

        If Not ActiveUI Is Nothing AndAlso Not VeltaNoThreadingProcess.ThreadingInProcess Then
            Answer = ActiveUI.ShowMessage(Message)
        Else
            ' The fallback shows only the prompt text looked up by PromptID, with an OK button,
            ' and the answer stays "".
            ShowMessage(Prompts.GetPrompt(Message.PromptID), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        Raise_MessageClosed()

        Return Answer
    End Function

    Public Function GetUserInput_OLD(ByVal MessageText As String, ByVal DefaultResponse As String, _
                                     Optional ByVal Buttons As MessageBoxButtons = MessageBoxButtons.OKCancel, Optional ByVal Icon As MessageBoxIcon = MessageBoxIcon.Question) _
                                    As String
        Dim Answer As String = ""

        If Not ActiveUI Is Nothing Then
            Answer = ActiveUI.GetUserInput(MessageText, DefaultResponse, Buttons, Icon)
        End If

        Return Answer
    End Function

    ''' <summary>
    ''' The named query is looked up on the root object. When it is absent, or the object has no
    ''' queries, Nothing is passed on as the query.
    ''' </summary>
    Public Function GetUserInput(ByVal RootObject As VeltaNoObject, ByVal QueryName As String, _
                                 Optional ByVal Prompt As String = "Enter value:", _
                                 Optional ByVal DefaultValue As String = "") As String

        Dim Queries As Dictionary(Of String, VeltaNoExplorerQuery) = RootObject.ExplorerQueries(Nothing)
        Dim Query As VeltaNoExplorerQuery = Nothing

        If Not Queries Is Nothing Then
            If Queries.ContainsKey(QueryName) Then
                Query = Queries(QueryName)
            End If
        End If

        Return ActiveUI.GetUserInput(RootObject, Query, Prompt, DefaultValue)
    End Function

    Public Function BrowseForFolder(Optional ByVal SelectedPath As String = "", Optional ByVal Prompt As String = "", _
                                    Optional ByVal AllowCreate As Boolean = True) As String

        Dim Path As String = ""

        ' When any UI is open, the first one in OpenedUIs handles the request and its answer is
        ' returned directly. The Windows dialog below is used only when no UI is open.
        For Each UI As IVeltaNoUI In OpenedUIs
            Return UI.BrowseForFolder(SelectedPath, Prompt, AllowCreate)
        Next

        If Prompt.Trim = "" Then Prompt = "Please select the proper folder..."

        Dim FolderDialog As New FolderBrowserDialog()

        FolderDialog.RootFolder = System.Environment.SpecialFolder.MyComputer

        FolderDialog.Description = Prompt

        ' A preset path is applied only if that directory exists; otherwise the dialog opens at
        ' its default root.
        If Not SelectedPath.Trim = "" Then
            If Directory.Exists(SelectedPath) Then
                FolderDialog.SelectedPath = SelectedPath
            End If
        End If

        If AllowCreate Then FolderDialog.ShowNewFolderButton = True


        ' A cancelled dialog returns "".
        If Not FolderDialog.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
            Path = FolderDialog.SelectedPath
        End If

        FolderDialog.Dispose()

        Return Path
    End Function

    ''' <summary>
    ''' The cache key is the environments path plus the name, trimmed and upper-cased. For example,
    ''' a root of "Envs" and a name of "Main" give "ENVS\MAIN", so lookups ignore letter case.
    ''' </summary>
    Public Function GetEnvironment(ByVal EnvironmentName As String, Optional ByVal LoadIfEmpty As Boolean = True) As VeltaNoEnvironment
        If EnvironmentName = "" Then Return Nothing

        Dim Environment As VeltaNoEnvironment = Nothing

        Dim EnvironmentPath As String

        EnvironmentPath = CurrentEnvironmentsPath & Path.DirectorySeparatorChar & EnvironmentName

        ' On a cache miss the dictionary is rebuilt from the environments that are already
        ' children of the session. Only if the name is still absent after the rebuild does loading
        ' from disk happen.
        If _CashedEnvironments Is Nothing OrElse Not _CashedEnvironments.ContainsKey(EnvironmentPath.Trim.ToUpper) Then
            _CashedEnvironments = New Dictionary(Of String, VeltaNoEnvironment)

            For Each Obj As VeltaNoObject In Children.List
                Dim Env As VeltaNoEnvironment = TryCast(Obj, VeltaNoEnvironment)

                If Not Env Is Nothing Then
                    Dim TempPath As String = CurrentEnvironmentsPath & Path.DirectorySeparatorChar & Env.Name

                    ' When two child environments share a name, the first one found is kept.
                    If Not _CashedEnvironments.ContainsKey(TempPath.Trim.ToUpper) Then
                        _CashedEnvironments.Add(TempPath.Trim.ToUpper, Env)
                    End If
                End If
            Next
        End If

        If _CashedEnvironments.ContainsKey(EnvironmentPath.Trim.ToUpper) Then Environment = _CashedEnvironments(EnvironmentPath.Trim.ToUpper)

        If Not Environment Is Nothing Then

        ElseIf LoadIfEmpty Then
            ' A failed load gets one retry, after trying to restore the structure file from the
            ' Time Machine backups.
            Environment = VeltaNoEnvironment.LoadEnvironment(Me, EnvironmentPath)

            If Environment Is Nothing AndAlso RestoreMostRecentTimeMachineEnvironmnetStructureFile(EnvironmentPath) Then
                Environment = VeltaNoEnvironment.LoadEnvironment(Me, EnvironmentPath)
            End If

            If Environment Is Nothing Then
                ' Quit raises the session exit; no environment is cached nor returned.
                ShowMessage("The environment could not load properly. VeltaNo will now close.", MessageBoxButtons.OK, MessageBoxIcon.Error)

                Quit(False, "")
                Return Nothing
            End If

            ' Recreates the cache only if something cleared it while the environment was loading.
            If _CashedEnvironments Is Nothing Then _CashedEnvironments = New Dictionary(Of String, VeltaNoEnvironment)
            If Not _CashedEnvironments.ContainsKey(EnvironmentPath.Trim.ToUpper) Then
                _CashedEnvironments.Add(EnvironmentPath.Trim.ToUpper, Environment)
            End If

            ' Each freshly loaded environment runs the whole chain of post-load upgrade steps in
            ' this fixed order, then refreshes its default text templates, records the version in
            ' use and prunes old Time Machine archives. An environment already found in the cache
            ' skips all of this.
            Environment.UpgradeAfterLoadV1_1_9()

            Environment.UpgradeAfterLoadV_1_1_26()

            Environment.UpgradeAfterLoadV1_1_33()

            Environment.UpgradeAfterLoadV_1_1_53()

            Environment.UpgradeAfterLoadV1_2_14()

            Environment.UpgradeAfterLoadV1_2_21()

            Environment.UpgradeAfterLoadV1_2_22()

            Environment.UpgradeAfterLoadV1_2_28()

            Environment.UpgradeAfterLoadV1_2_30()

            Environment.UpgradeAfterLoadV1_2_63()

            Environment.UpgradeAfterLoadV1_2_75()

            Environment.UpgradeAfterLoadV1_2_88()

            Environment.UpgradeAfterLoadV1_2_91()

            Environment.UpgradeAfterLoadV1_2_94()

            Environment.UpgradeAfterLoadV1_2_96()

            Environment.UpgradeAfterLoadV1_2_105()

            Environment.UpgradeAfterLoadV1_2_152()

            Environment.UpgradeAfterLoadV1_2_204()

            Environment.UpdateDefaultTextTemplates()

            Environment.FlagCurrentVersionUsed()

            Environment.TimeMachine.RemoveOldArchives()

        End If

        Return Environment
    End Function

    ''' <summary>
    ''' Reads TimeMachine\FilesInfo.config, whose child elements each describe one backup. The
    ''' element name is the backup file name, and Last_update holds the backup time as ticks.
    ''' Returns False if the folder, the config file or any structure-file backup is missing, or if
    ''' any step throws.
    ''' </summary>
    Private Function RestoreMostRecentTimeMachineEnvironmnetStructureFile(ByVal FullEnvironmentPath As String) As Boolean
        Dim TimeMachineFolder As String = FullEnvironmentPath & "\TimeMachine"

        If Not Directory.Exists(TimeMachineFolder) Then Return False

        Dim FilesInfoFilePath As String = TimeMachineFolder & "\FilesInfo.config"

        If Not File.Exists(FilesInfoFilePath) Then Return False

        ' We check out the list of backed up files to see if there is an Environment Structure File in there. If yes, if its most recent backup is still there

        Try
            ' We open the XML File containing the list of all objects that have a backup

            Dim FilesInfoXMLFile As New Xml.XmlDocument()

            FilesInfoXMLFile.Load(FilesInfoFilePath)

            ' Starts at the minimum DateTime, so any entry is newer. When two entries have equal
            ' times, the first one found is kept.
            Dim MostRecentEnvironmentStructureFileUpdate As DateTime = Nothing

            Dim MostRecentEnvironmentStructureFileName As String = ""

            ' To be rigorous we should check out all Files to find out the last updated environment structure file

            For Each Node As Xml.XmlElement In FilesInfoXMLFile.DocumentElement.ChildNodes
                Dim ClassNameNode As Xml.XmlElement = Node("Class_name")

                If Not ClassNameNode Is Nothing Then
                    If ClassNameNode.InnerText = "Environment structure" Then
                        Dim UpdateDate As New DateTime(CLng(Node("Last_update").InnerText))

                        If UpdateDate > MostRecentEnvironmentStructureFileUpdate Then
                            MostRecentEnvironmentStructureFileUpdate = UpdateDate

                            MostRecentEnvironmentStructureFileName = Node.Name

                            ' Name should be on the form of EnvironmentStructure.VeltaNoFile.XXXX
                        End If
                    End If
                End If
            Next

            ' Now let's check what backups we have found for Environment structure files

            If MostRecentEnvironmentStructureFileName.Trim = "" Then
                Return False
            Else
                ' We have found a backuped version of the environment structure file
                Dim BackupedEnvironmentStructureFilePath As String = TimeMachineFolder & Path.DirectorySeparatorChar & MostRecentEnvironmentStructureFileName

                ' The current structure file is kept as a .bak, replacing an older .bak, and the
                ' backup is then moved into place. It therefore no longer remains in the
                ' TimeMachine folder.
                If File.Exists(BackupedEnvironmentStructureFilePath) Then
                    ShowMessage("An error occured whole loading the environment structure file.  VeltaNo will attempt to restore the last saved version stored in the Time Machine.", MessageBoxButtons.OK, MessageBoxIcon.Warning)

                    If File.Exists(FullEnvironmentPath & "\EnvironmentStructure.VeltaNoFile") Then
                        ' We backup the corrupted file

                        If File.Exists(FullEnvironmentPath & "\EnvironmentStructure.VeltaNoFile.bak") Then
                            File.Delete(FullEnvironmentPath & "\EnvironmentStructure.VeltaNoFile.bak")
                        End If

                        File.Move(FullEnvironmentPath & "\EnvironmentStructure.VeltaNoFile", FullEnvironmentPath & "\EnvironmentStructure.VeltaNoFile.bak")
                    End If

                    ' We restore the Environment Structure File Backup

                    File.Move(BackupedEnvironmentStructureFilePath, FullEnvironmentPath & "\EnvironmentStructure.VeltaNoFile")
                End If
            End If

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public Sub RefreshUIsSelectedObjects()
        For Each UI As IVeltaNoUI In OpenedUIs
            UI.RefreshSelectedObjects()
        Next
    End Sub

    ''' <summary>
    ''' Walks down from the session one child level per "|"-separated ID. For example, "A|B" finds A
    ''' among the session's children and then B among A's children. It returns Nothing for a blank
    ''' path or as soon as any ID is not found.
    ''' </summary>
    Public Function GetObjectByHierarchicalPath(ByVal HierarchicalPath As String) As VeltaNoObject
        Dim TargetObject As VeltaNoObject = Nothing

        If HierarchicalPath.Trim = "" Then Return TargetObject
        Dim ObjectIDs() As String = HierarchicalPath.Split("|"c)

        Dim i As Integer = 0
        Dim CurrentObject As VeltaNoObject = Me

        While True
            Dim BaseObject As VeltaNoBaseObject = CurrentObject.Children.GetObjectByID(ObjectIDs(i))

            If Not BaseObject Is Nothing Then
                CurrentObject = CType(BaseObject, VeltaNoObject)

                If i = ObjectIDs.GetUpperBound(0) Then
                    TargetObject = CurrentObject
                    Exit While
                Else
                    i += 1
                End If
            Else
                Exit While
            End If
        End While

        Return TargetObject
    End Function

    ''' <summary>
    ''' Returns the result of raising the session exit event with the given arguments.
    ''' </summary>
    Public Function Quit(Optional ByVal ForceSave As Boolean = False, Optional ByVal OpennedDocumentPath As String = "") As Boolean
        Return Raise_SessionExit(ForceSave, OpennedDocumentPath)
    End Function

    ''' <summary>
    ''' Once the session is initialised, a reset that includes children runs through a global
    ''' threading process. A reset before initialisation, or one that skips children, runs directly
    ''' on the session. The result is always True.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' We reset for all objects

        If SessionInitialised AndAlso ResetChildrenCash = True Then
            Dim ResetProcess As New VeltaNoGlobalResetCashedValuesThreadingProcess(Me)

            ResetProcess.Close()
        Else
            ResetCashedValuesForSession(ResetChildrenCash)
        End If

        Return True
    End Function

    Public Sub ResetCashedValuesForSession(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing)
        ' When the base reset returns False, the session-level caches below are left as they are.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Exit Sub

        _ShowAttributeNamesCashed = False

        _ConnectionPointsDisplayCashed = False

        _CashedSoftwareLangage = Nothing

        _CashedDisplayDimensionUnitSetting = Nothing

        _CashedCrossReferenceDisplayModeSetting = Nothing

        _CurrentLibrary = Nothing

        _CashedPrintToMonochromeSetting = Nothing

        _CashedShowExternalWiresSetting = Nothing

        _CashedCSVDelimiterSetting = Nothing

        _CashedAutoRotateSymbolSetting = Nothing

        _CashedUnits = Nothing

        ' Clearing this forces GetEnvironment to rebuild its cache from the session's children on
        ' the next lookup.
        _CashedEnvironments = Nothing

        _CashedOptionTreeViewDisplayedSetting = Nothing

        _ShowRibbonItemTextsCashed = False

        _CashedDarkModeSetting = Nothing
    End Sub

    ''' <summary>
    ''' Two explorer steps: first a class is picked from the environment's "Work field class list"
    ''' query, then an item from that class's "Catalogue" query. Only the first selection of each
    ''' step is used, and Nothing comes back when there is no active UI or a step returns no
    ''' selection.
    ''' </summary>
    Public Function AddFromCatalogue() As VeltaNoWorkObject
        Dim NewObject As VeltaNoWorkObject = Nothing

        If ActiveUI Is Nothing Then Return NewObject

        Dim ClassQuery As VeltaNoExplorerQuery = Environment(True).ExplorerQueries(Nothing)("Work field class list")

        Dim WorkFieldClass As VeltaNoClass

        Dim WorkFieldObjects As List(Of VeltaNoObject) = _
            ActiveUI.ShowExplorer(Environment(True), VeltaNoInterfaces.VeltaNoViewSetups.Explore, TreeViewSetups.Single, "", ClassQuery, True, "", False, False, , False)

        If WorkFieldObjects Is Nothing OrElse WorkFieldObjects.Count = 0 Then Return NewObject

        WorkFieldClass = TryCast(WorkFieldObjects(0), VeltaNoClass)

        Dim ItemQuery As VeltaNoExplorerQuery = WorkFieldClass.ExplorerQueries(Nothing)("Catalogue")

        Dim WorkObjects As List(Of VeltaNoObject) = _
            Session.ActiveUI.ShowExplorer(WorkFieldClass, VeltaNoInterfaces.VeltaNoViewSetups.Insert, TreeViewSetups.Single, "", ItemQuery, True, "", False, False, , False)

        If WorkObjects Is Nothing OrElse WorkObjects.Count = 0 Then Return NewObject

        NewObject = TryCast(WorkObjects(0), VeltaNoWorkObject)

        Return NewObject
    End Function

    ''' <summary>
    ''' With no path given, an open-file dialog starts in the catalogue folder of the required
    ''' class, which defaults to the class named "Project". The folder is remembered in
    ''' LastOpenedFileFolder only for files chosen this way.
    ''' </summary>
    Public Function LoadWorkObject(Optional ByVal FilePath As String = "",
                                   Optional ByVal SkipUIStats As Boolean = False,
                                   Optional RequiredClass As VeltaNoClass = Nothing) As List(Of VeltaNoObject)

        Dim PathDefined As Boolean = False


        If FilePath = "" Then
            If RequiredClass Is Nothing Then RequiredClass = Environment(True).GetClassByName("Project")

            If Not RequiredClass Is Nothing AndAlso Not RequiredClass.Catalogue Is Nothing Then
                FilePath = ActiveUI.ShowOpenFileDialog(RequiredClass.Catalogue.Path, "", "")
            End If
        Else
            PathDefined = True
        End If

        Dim LoadedObjects As New List(Of VeltaNoObject)

        Dim WorkObject As VeltaNoObject = Nothing

        ' A path with no file behind it, an empty one included, returns Nothing rather than an
        ' empty list.
        If File.Exists(FilePath) Then
            WorkObject = VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Me, FilePath, False, "", False, False, False)

            If Not WorkObject Is Nothing Then
                LoadedObjects.Add(WorkObject)

                If Not PathDefined Then LastOpenedFileFolder = Path.GetDirectoryName(FilePath)
            End If
        Else
            Return Nothing
        End If


        Dim NewField As VeltaNoWorkObject = TryCast(WorkObject, VeltaNoWorkObject)

        If Not NewField Is Nothing Then
            If Not NewField Is Nothing Then
                If Not ActiveUI Is Nothing And Not SkipUIStats Then ActiveUI.SetUIStatsForWorkObject(NewField)
            End If
        End If

        ' Undo history is reset after every load that reaches this point, whether or not an object
        ' was loaded.
        ResetUndoStacks()

        Return LoadedObjects
    End Function

    ''' <summary>
    ''' Loads the work object stored at the catalogue item's FilePath under the given parent.
    ''' </summary>
    Public Function LoadWorkObjectFromCatalogue(ByVal Type As VeltaNoIO.VeltaNoIOTypes, ByVal ParentObject As VeltaNoObject, ByVal CatalogueItem As VeltaNoWorkObject) As VeltaNoObject
        Return VeltaNoWorkObject.LoadWorkObject(VeltaNoIO.VeltaNoIOTypes.File, ParentObject, CatalogueItem.FilePath, False, "")
    End Function

    ''' <summary>
    ''' Closes the splash screen and clears its backing field; does nothing when there is none.
    ''' </summary>
    Public Sub ReleaseSplashScreen()
        If SplashScreen Is Nothing Then

        Else
            SplashScreen.Close()

            _SplashScreen = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Pasting works in two passes. First every clipboard source is cloned, and CloningDictionary
    ''' records each original together with its clone. Then every clone's references are resolved
    ''' against that full map, so links between copied objects end up pointing at the new clones. An
    ''' empty clipboard, or one that cannot be pasted here, yields an empty list.
    ''' </summary>
    Public Overrides Function Paste(Optional ByVal WithOptions As Boolean = False, _
                            Optional ByVal InternalCopy As Boolean = False, Optional ByVal RaiseRefresh As Boolean = True, _
                            Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing) As List(Of VeltaNoObject)
        Dim NewObjects As New List(Of VeltaNoObject)

        If ClipBoard.CopiedObjets.CopiedSourceObjects.Count = 0 Then Return NewObjects

        If Not ClipBoard.CheckPasteCompatibility(Me, ClipBoard.CopiedObjets.CopiedSourceObjects) Then Return NewObjects

        Dim CloningDictionary As New VeltaNoCloningDictionary

        Dim CommonIDS As New VeltaNoCommonIDManager


        Dim PreviousParentPath As String = ""

        Dim IsAClass As Boolean = False


        ' Objects outside the copied structure that the clones refer to, as CloneObjectsStructure
        ' collects them.
        Dim ExternalObjects As New VeltaNoDictionary

        For Each OriginalObject As VeltaNoObject In ClipBoard.CopiedObjets.CopiedSourceObjects
            Dim NewObject As VeltaNoBaseObject = _
            OriginalObject.CreateClonedObjects(Me, CommonIDS, CloningDictionary, VeltaNoClipBoard.CloningPurpose.ForCopy, PreviousParentPath, _
                                               IsAClass, OriginalObject, False, WithOptions, ExternalObjects)

            If Not NewObject Is Nothing Then
                NewObjects.Add(CType(NewObject, VeltaNoObject))
            End If
        Next


        Dim InitialisationDictionary As New VeltaNoDictionary
        InitialisationDictionary.Add(Me, "")

        Dim InitialObject As VeltaNoObject = ClipBoard.CopiedObjets.CopiedSourceObjects(0)

        For Each CloningObject As KeyValuePair(Of VeltaNoBaseObject, VeltaNoBaseObject) In CloningDictionary.DictionaryByObject
            Dim OriginalObject As VeltaNoBaseObject = CloningObject.Key

            Dim NewObject As VeltaNoBaseObject = CloningObject.Value

            NewObject.ProcessReferencesAfterReadBasicValues(InitialisationDictionary, OriginalObject, InitialObject, CloningDictionary, Nothing, WithOptions)
        Next

        ' Clones are attached only after all references are fixed, and each one is told about the
        ' complete set of pasted objects.
        For Each NewObject As VeltaNoObject In NewObjects
            AddClonedObjectAsChild(NewObject, Nothing, Nothing, False)

            NewObject.JustGotPasted(NewObjects, False, False)
        Next

        ResetCashedValues(False)

        Return NewObjects
    End Function

    ''' <summary>
    ''' Collects the session's children that are work objects. When a class is given, only objects
    ''' whose Class is that exact instance are kept.
    ''' </summary>
    Public Function OpenedWorkObjects(Optional ByVal ObjectClass As VeltaNoClass = Nothing) As VeltaNoDictionary
        Dim LoadedObjects As New VeltaNoDictionary

        For Each Obj As VeltaNoObject In Children.List
            Dim WorkObject As VeltaNoWorkObject = TryCast(Obj, VeltaNoWorkObject)

            If Not WorkObject Is Nothing Then
                If Not ObjectClass Is Nothing Then
                    If WorkObject.Class Is ObjectClass Then
                        LoadedObjects.Add(WorkObject, "")
                    End If
                Else
                    LoadedObjects.Add(WorkObject, "")
                End If

            End If
        Next

        Return LoadedObjects
    End Function
End Class
