' Runs long operations in subclasses of VeltaNoThreadingProcess: package import, work object
' export to a package, revision reset, automatic save, DWG/DXF sheet export, file saving and
' terminal group stacking. In each class the constructor does the whole job. It checks its inputs
' where needed, stores them in read-only properties and creates a thread aimed at the class's
' worker method. When the shared ThreadingInProcess flag is clear, it starts that thread and pumps
' UI messages until the thread ends. When the flag is already set, it calls the worker method
' directly on the current thread. Worker methods catch exceptions into OccuredException and keep
' the first stack trace in the session, and the constructor then rethrows or reports the stored
' exception.
Imports System.IO
Imports System.Threading

''' <summary>
''' Package import threading process
''' </summary>
Public Class VeltaNoPackageImportThreadingProcess
    Inherits VeltaNoThreadingProcess
    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <param name="PackageToImport">Package to import</param>
    Public Sub New(ByVal PackageToImport As VeltaNoPackage, ByVal CurrentLibrary As VeltaNoLibrary)
        'Commons
        MyBase.New(ProgressText:="Importing...")
        ' Either argument being Nothing ends construction silently, before any thread is created,
        ' so the object is left without a thread, a result or a message.
        If PackageToImport Is Nothing OrElse CurrentLibrary Is Nothing Then Exit Sub
        _PackageToImport = PackageToImport
        _CurrentLibrary = CurrentLibrary
        'New thread
        Me._LocalThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf ImportPackage))
        'Threading in already in process
        If VeltaNoThreadingProcess.ThreadingInProcess = False Then
            'Start threading process
            VeltaNoThreadingProcess.ThreadingInProcess = True
            ' Setting the shared flag before starting marks a process as running, so a process
            ' created while this one works takes the inline branch instead of starting a second
            ' thread.
            Me.LocalThread.Start()
            'Wait for thread completion
            Try
                ' Polls the worker thread every 10 ms. Application.DoEvents keeps the calling
                ' thread's message loop running meanwhile, so forms such as the progress bar stay
                ' responsive.
                Do
                    Application.DoEvents()
                    Thread.Sleep(10)
                    If Me.LocalThread.IsAlive = False Then
                        Exit Do
                    End If
                Loop
            Catch ex As System.Exception
                ' An exception here comes from the polling loop, for example from an event handler
                ' run by DoEvents. The worker is waited for first, and its own exception takes
                ' precedence over this one.
                Me.WaitForLocalThread()
                If Me.OccuredException Is Nothing Then Me.OccuredException = ex
            Finally
                ' Runs on every exit from the wait, so the shared flag and the progress bar are
                ' released even when the loop fails.
                VeltaNoThreadingProcess.ThreadingInProcess = False
                Me.ProgressBar.Dispose()
            End Try
            'An error occured
            If Not (Me.OccuredException Is Nothing) Then
                ' Rethrowing skips the final message below. A failure inside ImportPackage, stored
                ' in OccuredException, therefore reaches the caller as an exception on this
                ' branch.
                Throw Me.OccuredException
            End If
        Else
            'thread killed by returning while loop
            'No thread engaged on call
            Me.ImportPackage()
        End If
        'Final display
        If Me.ImportResult IsNot Nothing Then
            ' Success is judged only by ImportResult being set. In the inline branch a stored
            ' exception leaves ImportResult as Nothing and leads to the error message instead of
            ' an exception.
            Me.PackageToImport.Session.ShowMessage("Package successfully imported.",
                                                   MessageBoxButtons.OK,
                                                   MessageBoxIcon.Information)
        Else
            ' The message text carries HTML line breaks, which ShowMessage receives as they are.
            Me.PackageToImport.Session.ShowMessage("An error occured while attempting to import the package.<br><br>Operation cancelled.",
                                                   MessageBoxButtons.OK,
                                                   MessageBoxIcon.Exclamation)
        End If
    End Sub
    ''' <summary>
    ''' Package to import
    ''' </summary>
    Public ReadOnly Property PackageToImport As VeltaNoPackage

    ''' <summary>
    ''' Package import destination library
    ''' </summary>
    Public ReadOnly Property CurrentLibrary As VeltaNoLibrary

    ''' <summary>
    ''' Indicates if the importation was successful
    ''' </summary>
    Private ReadOnly Property ImportResult As VeltaNoDictionary = Nothing

    ''' <summary>
    ''' Package importation
    ''' </summary>
    Public Sub ImportPackage()
        Try
            ' Runs either on the worker thread or inline. The dictionary returned by
            ' ImportToEnvironment is the only signal of success that the constructor reads.
            Me._ImportResult = Me.PackageToImport.ImportToEnvironment(Me.CurrentLibrary)
        Catch ex As System.Exception
            ' The exception is stored rather than rethrown, because an exception escaping a worker
            ' thread would not reach the constructor waiting on it.
            OccuredException = ex
            ' Only an empty LastStackTrace is overwritten, so the trace of the first recorded
            ' failure is kept across later failures.
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub

End Class

''' <summary>
''' Work object export to package threading process
''' </summary>
Public Class VeltaNoWorkObjectExportThreadingProcess
    Inherits VeltaNoThreadingProcess
    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <param name="WorkObjectToPackage">Object to export</param>
    Public Sub New(ByVal WorkObjectToPackage As VeltaNoWorkObject,
                   Optional ByVal PackageFilePath As String = "",
                   Optional ByVal SilentMode As Boolean = False)
        'Commons
        MyBase.New(ProgressText:="Exporting...")
        ' The work object and path are stored before the cancel tests, so they are readable even
        ' when construction stops early.
        Me._SourceWorkObject = WorkObjectToPackage
        Me._PackageFilePath = PackageFilePath
        'Cancel test
        Dim ID As String = WorkObjectToPackage.CatalogueIDProperty.GetValue(WorkObjectToPackage, True)
        ' An object without a catalogue ID is not exported, and no message is shown. GetValue is
        ' called without a Nothing check on the work object or its ID property.
        If ID.Trim = "" Then Exit Sub
        'Get package file path
        If Me._PackageFilePath = "" And Not Me.SourceWorkObject.Session.ActiveUI Is Nothing Then _
            Me._PackageFilePath = WorkObjectToPackage.Session.ActiveUI.ShowSaveAsFileDialog("",
                                                                                            Path.GetFileNameWithoutExtension(WorkObjectToPackage.FilePath) & ".VeltaNoPackage",
                                                                                            "VeltaNo package files (*.VeltaNoPackage)|*.VeltaNoPackage")
        ' A cancelled dialog or a blank passed path ends construction with nothing exported and no
        ' message.
        If Me._PackageFilePath Is Nothing OrElse Me._PackageFilePath.Trim = "" Then Exit Sub
        'New thread
        Me._LocalThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf ExportWorkObject))
        'Threading in already in process
        If VeltaNoThreadingProcess.ThreadingInProcess = False Then
            'Start threading process
            VeltaNoThreadingProcess.ThreadingInProcess = True
            ' The same start-and-poll sequence as the import process, with ExportWorkObject as the
            ' worker.
            Me.LocalThread.Start()
            'Wait for thread completion
            Try
                Do
                    Application.DoEvents()
                    Thread.Sleep(10)
                    If Me.LocalThread.IsAlive = False Then
                        Exit Do
                    End If
                Loop
            Catch ex As System.Exception
                ' Waits for the worker before recording the loop's exception, so an exception from
                ' the export itself wins.
                Me.WaitForLocalThread()
                If Me.OccuredException Is Nothing Then Me.OccuredException = ex
            Finally
                VeltaNoThreadingProcess.ThreadingInProcess = False
                ' The progress bar is disposed only on the threaded branch. The inline branch
                ' never touches it.
                Me.ProgressBar.Dispose()
            End Try
            'An error occured
            If Not (Me.OccuredException Is Nothing) Then
                ' Both branches rethrow a stored exception, so the success message below is shown
                ' only for an export that completed without one.
                Throw Me.OccuredException
            End If
        Else
            'thread killed by returning while loop
            'No thread engaged on call
            Me.ExportWorkObject()
            ' In the inline branch a failure stored by ExportWorkObject is rethrown here as well.
            If Not (Me.OccuredException Is Nothing) Then
                Throw Me.OccuredException
            End If
        End If
        'Final display
        If Me.ExportResult = True And SilentMode = False Then _
            Me.SourceWorkObject.Session.ShowMessage("Export file <strong>" & Me._PackageFilePath & "</strong> successfully created.",
                                                    MessageBoxButtons.OK,
                                                    MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Source objects to export
    ''' </summary>
    Public ReadOnly Property SourceWorkObject As VeltaNoWorkObject

    ''' <summary>
    ''' File path target
    ''' </summary>
    Private ReadOnly Property PackageFilePath As String

    ''' <summary>
    ''' Export status
    ''' </summary>
    Public ReadOnly Property ExportResult As Boolean = False

    ''' <summary>
    ''' Work object export to package
    ''' </summary>
    Public Sub ExportWorkObject()
        Try
            ' Nothing is passed as the first argument and this process as the last. The Boolean
            ' result becomes ExportResult.
            Me._ExportResult = Me.SourceWorkObject.InitiatePackage(Nothing, Me.PackageFilePath, Me)
        Catch ex As System.Exception
            ' ExportResult stays False when InitiatePackage throws, because the assignment never
            ' happens.
            OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub

End Class

''' <summary>
''' Revision reset threading process
''' </summary>
Public Class VeltaNoRevisionResetThreadingProcess
    Inherits VeltaNoThreadingProcess
    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <param name="RootWorkObject">Root work object</param>
    Public Sub New(ByVal RootWorkObject As VeltaNoWorkObject)
        'Commons
        MyBase.New(ProgressText:="Processing...")
        ' Each guard ends construction silently: no work object, a work object that is not a root,
        ' no configuration tools, or no current revision. ConfigurationTools is called again with
        ' the same arguments for each check.
        If RootWorkObject Is Nothing Then Exit Sub
        If RootWorkObject.IsRootObject = False Then Exit Sub
        If RootWorkObject.ConfigurationTools(Nothing, False) Is Nothing Then Exit Sub
        If RootWorkObject.ConfigurationTools(Nothing, False).CurrentRevision Is Nothing Then Exit Sub
        ' The revision number is captured before the reset so that the closing message can show
        ' both the old number and the one that results from the reset.
        Dim CurrentRevisionNumber As String = RootWorkObject.ConfigurationTools(Nothing, False).CurrentRevision.Number
        ' Any answer other than Yes cancels before the root object is stored or a thread is
        ' created.
        If RootWorkObject.Session.ShowMessage("Revisions for " & RootWorkObject.Class.Name & " <strong>" & _
                                              RootWorkObject.CatalogueIDProperty.GetValue(RootWorkObject, True) & _
                                              "</strong> are about to be reset. The current revision will become the first and only revision.<br><br>Are you sure you wish to continue?",
                                              MessageBoxButtons.YesNo,
                                              MessageBoxIcon.Warning) <> Windows.Forms.DialogResult.Yes Then Exit Sub
        'New thread
        Me._RootWorkObject = RootWorkObject
        ' RootWorkObject is assigned just above, after confirmation, because RevisionReset reads
        ' it from the property.
        Me._LocalThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf RevisionReset))
        'No thread engaged on call
        Select Case True
            ' Select Case True runs the first Case whose expression is True, so this branch is
            ' taken only while no other threading process is marked as running.
            Case VeltaNoThreadingProcess.ThreadingInProcess = False
                'Start threading process
                VeltaNoThreadingProcess.ThreadingInProcess = True
                Me.LocalThread.Start()
                'Wait for thread completion
                Try
                    Do
                        Application.DoEvents()
                        Thread.Sleep(10)
                        If Me.LocalThread.IsAlive = False Then
                            Exit Do
                        End If
                    Loop
                Catch ex1 As System.Exception
                    ' Waits for the reset thread to finish before recording the loop's exception,
                    ' so the reset's own exception is kept if there is one.
                    Me.WaitForLocalThread()
                    If Me.OccuredException Is Nothing Then Me.OccuredException = ex1
                Finally
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try
            ' When another process is running, the reset runs synchronously on the current thread
            ' and the progress bar is left alone.
            Case Else
                'thread killed by returning while loop
                'Ignore return value and process directly
                Me.RevisionReset()
        End Select
        'An error occured
        If Not (Me.OccuredException Is Nothing) Then
            ' Unlike the import process, this check follows both branches, so a failed reset in
            ' either case throws before the GUIs are refreshed.
            Throw Me.OccuredException
        End If
        'Refresh
        RootWorkObject.Session.RefreshGUIs()
        ' The new number is read again from ConfigurationTools after the reset. Which number
        ' results is decided by ResetRevisionsForThreadingProcess, not here.
        RootWorkObject.Session.ShowMessage("Revisions for " & RootWorkObject.Class.Name & " <strong>" & _
                                           RootWorkObject.CatalogueIDProperty.GetValue(RootWorkObject, True) & _
                                           "</strong> were reset based on revision <strong>" & CurrentRevisionNumber & _
                                           "</strong>, which is now renamed to <strong>" & RootWorkObject.ConfigurationTools(Nothing, False).CurrentRevision.Number & "</strong>.",
                                           MessageBoxButtons.OK,
                                           MessageBoxIcon.Exclamation)
    End Sub

    ''' <summary>
    ''' Root work object
    ''' </summary>
    Private ReadOnly Property RootWorkObject As VeltaNoWorkObject

    ''' <summary>
    ''' Revision reset
    ''' </summary>
    Public Sub RevisionReset()
        Try
            ' All reset work lives in the work object's method. This wrapper only moves it onto
            ' the thread and captures failures.
            Me.RootWorkObject.ResetRevisionsForThreadingProcess()
        Catch ex As System.Exception
            OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub

End Class

''' <summary>
''' Automatic save threading process
''' </summary>
Public Class VeltaNoAutomaticSaveThreadingProcess
    Inherits VeltaNoThreadingProcess
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal CurrentSession As VeltaNoSession, Optional ByVal ProgressText As String = "Auto-save...")
        ' The progress text can be replaced by the caller, and "Auto-save..." is the default.
        MyBase.New(ProgressText)
        ' No check is made for a Nothing session. AutoSave would fail on its first access and
        ' store the exception.
        Me._Session = CurrentSession
        'New thread
        Me._LocalThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf AutoSave))
        'No thread engaged on call
        Select Case True
            ' The branch condition reads ThreadingInProcess, while the line below sets
            ' SavingThreadOn. The Finally clause then clears ThreadingInProcess.
            Case VeltaNoThreadingProcess.ThreadingInProcess = False
                'Start threading process
                VeltaNoThreadingProcess.SavingThreadOn = True
                Me.LocalThread.Start()
                'Wait for thread completion
                Try
                    ' Waits for the auto-save thread with the same 10 ms polling and message
                    ' pumping as the other processes.
                    Do
                        Application.DoEvents()
                        Thread.Sleep(10)
                        If Me.LocalThread.IsAlive = False Then
                            Exit Do
                        End If
                    Loop
                Catch ex1 As System.Exception
                    Me.WaitForLocalThread()
                    If Me.OccuredException Is Nothing Then Me.OccuredException = ex1
                Finally
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try
            ' When another process is running, AutoSave runs inline, and its stored exception is
            ' rethrown just below, as on the threaded branch.
            Case Else
                'thread killed by returning while loop
                'Ignore return value and process directly
                Me.AutoSave()
        End Select
        'An error occured
        If Not (Me.OccuredException Is Nothing) Then
            Throw Me.OccuredException
        End If
    End Sub

    ''' <summary>
    ''' VeltaNo session
    ''' </summary>
    Private ReadOnly Property Session As VeltaNoSession

    ''' <summary>
    ''' Automatic save process
    ''' </summary>
    Public Sub AutoSave()
        Try
            'Saves primary library
            If Not Me.Session.CurrentLibrary Is Nothing Then
                If Me.Session.CurrentLibrary.ObjectHasChanged = True Then
                    Me.Session.CurrentLibrary.Save(True, True, False, False, False)
                End If
            End If
            'Work objects
            Dim OpenedElements As String = ""
            ' Walks the session's children from the last index down to 0. A Count of 0 skips the
            ' loop entirely.
            For CurrentChildIndex As Integer = Me.Session.ChildrenWorkObjects.Count - 1 To 0 Step -1
                'Save
                Dim CurrentWorkObject As VeltaNoWorkObject = TryCast(Me.Session.ChildrenWorkObjects.List(CurrentChildIndex), VeltaNoWorkObject)
                ' AndAlso short-circuits, so GetValue is reached only for a changed work object
                ' that has an ID property. Entries that are not work objects, unchanged objects
                ' and objects with an empty ID are skipped.
                If Not CurrentWorkObject Is Nothing AndAlso CurrentWorkObject.ObjectHasChanged = True AndAlso _
                    Not CurrentWorkObject.CatalogueIDProperty Is Nothing AndAlso _
                    CurrentWorkObject.CatalogueIDProperty.GetValue(CurrentWorkObject, True) <> "" Then
                    ' The UI state of each object is recorded before the object itself is saved.
                    Me.Session.SaveUIStateOnClosing(CurrentWorkObject)
                    CurrentWorkObject.Save(True, True, False, False, False)
                    'Add to element list
                    If OpenedElements <> "" Then OpenedElements &= vbCrLf
                    OpenedElements &= CurrentWorkObject.FilePath
                End If
            Next
            'Environments
            For Each CurrentEnvironment As VeltaNoEnvironment In Me.Session.Environments.Values
                ' Nothing entries in the environment collection are skipped.
                If CurrentEnvironment Is Nothing = False Then
                    Dim ObjectList As List(Of VeltaNoObject) = CurrentEnvironment.GetClassList
                    For Each CurrentObject As VeltaNoObject In ObjectList
                        ' Every entry of GetClassList must be a VeltaNoClass. Any other entry
                        ' makes CType throw, and the rest of the auto-save is abandoned.
                        Dim CurrentClassCat As VeltaNoClassCatalogue = CType(CurrentObject, VeltaNoClass).Catalogue
                        ' A class without a catalogue, or whose catalogue content is not loaded,
                        ' is passed over, so only objects already loaded in memory are saved.
                        If CurrentClassCat IsNot Nothing Then
                            If CurrentClassCat.ContentLoaded Then
                                ' Each changed work object in the catalogue is saved. Unlike the
                                ' session children, no catalogue ID is required here and no UI
                                ' state is recorded.
                                For Each Child As VeltaNoObject In CurrentClassCat.Children.List
                                    Dim CurrentWorkObject As VeltaNoWorkObject = TryCast(Child, VeltaNoWorkObject)
                                    If CurrentWorkObject IsNot Nothing AndAlso CurrentWorkObject.ObjectHasChanged = True Then
                                        CurrentWorkObject.Save(True, True, False, False, False)
                                    End If
                                Next
                            End If
                        End If
                    Next
                    ' The environment itself is saved after the work objects of its catalogues.
                    If CurrentEnvironment.ObjectHasChanged Then CurrentEnvironment.Save()
                End If
            Next
            'Save session settings
            Me.Session.OpenedElementsOnExit = OpenedElements
            Me.Session.SaveSessionSettings()
        Catch ex As System.Exception
            OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub
End Class

''' <summary>
''' DWG/DXF export threading process
''' </summary>
Public Class VeltaNoDWGExportThreadingProcess
    Inherits VeltaNoThreadingProcess
    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <param name="WorkObjectToExport">Project to export</param>
    Public Sub New(ByVal WorkObjectToExport As VeltaNoWorkObject, ByVal ExportType As VeltaNoDWGTools.ExportTypes)
        'Commons
        MyBase.New(ProgressText:="Exporting...")
        ' A missing work object or ID property ends construction silently. An empty ID is reported
        ' to the user before stopping.
        If WorkObjectToExport Is Nothing Then Exit Sub
        If WorkObjectToExport.CatalogueIDProperty Is Nothing Then Exit Sub
        If WorkObjectToExport.CatalogueIDProperty.GetValue(WorkObjectToExport, True).Trim = "" Then
            WorkObjectToExport.Session.ShowMessage("Object must have a " & WorkObjectToExport.CatalogueIDProperty.Name & " value to be exportable.",
                                                   MessageBoxButtons.OK,
                                                   MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        'Commons
        Me._WorkObjectToExport = WorkObjectToExport
        ' The thread is created before the remaining checks, so several later exits leave an
        ' unstarted thread behind.
        Me._ExportType = ExportType
        'New thread
        Me._LocalThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf ExportToDWG))
        'Get folders and sheets
        If Not Me.WorkObjectToExport.IsRootObject Then Exit Sub
        ' Exports are only made from a root object. GetFoldersAndSheets is called with True and
        ' Nothing, and an empty result ends construction without a message.
        Me._FoldersAndSheets = Me.WorkObjectToExport.GetFoldersAndSheets(True, Nothing)
        If Me.FoldersAndSheets.Count = 0 Then Exit Sub
        'Export folder
        If WorkObjectToExport.FilePath.Trim = "" Then
            ' An object with no file path has no folder to derive from, so the user must pick one.
            WorkObjectToExport.Session.ShowMessage("You will need to select an export folder for the exported files to be generated in.",
                                                   MessageBoxButtons.OK,
                                                   MessageBoxIcon.Exclamation)
            ' A cancelled folder browser returns Nothing or blank and stops the export.
            Me._ExportFolder = WorkObjectToExport.Session.BrowseForFolder("",
                                                                          "Select a folder:",
                                                                          True)
            If Me._ExportFolder Is Nothing OrElse Me._ExportFolder.Trim = "" Then Exit Sub
            ' Appends the catalogue ID, after ReplaceSystemCharactersWithUnderscore, as a
            ' subfolder. Picking "D:\Out" with ID "P100" gives "D:\Out\P100", and the DWG branch
            ' below turns it into "D:\Out\P100 DWG exported files".
            Me._ExportFolder &= Path.DirectorySeparatorChar & ElviNo.VeltaNoFileSystem.ReplaceSystemCharactersWithUnderscore(WorkObjectToExport.CatalogueIDProperty.GetValue(WorkObjectToExport, True))
        Else
            'Export path
            Me._ExportFolder = Me.WorkObjectToExport.GetFullFilePath(Nothing)
        End If
        Select Case Me.ExportType
            Case VeltaNoDWGTools.ExportTypes.DWG
                ' Replace is ordinal and case-sensitive, and it strips ".VeltaNoFile" anywhere in
                ' the path. For example, "C:\Proj\P100.VeltaNoFile" becomes "C:\Proj\P100 DWG
                ' exported files". Other export types leave the folder as it is.
                Me._ExportFolder = Me.ExportFolder.Replace(".VeltaNoFile", "") & " DWG exported files"
            ' Same derivation as DWG with " DXF exported files" as the suffix.
            Case VeltaNoDWGTools.ExportTypes.DXF
                Me._ExportFolder = Me.ExportFolder.Replace(".VeltaNoFile", "") & " DXF exported files"
        End Select

        'Overwrite
        If Directory.Exists(Me.ExportFolder) AndAlso WorkObjectToExport.Session.ShowMessage("Previously exported files will be overwritten.  Do you wish to continue?",
                                                                                            MessageBoxButtons.YesNo,
                                                                                            MessageBoxIcon.Exclamation) <> Windows.Forms.DialogResult.Yes Then Exit Sub
        'Create path
        Try
            ' Directory.CreateDirectory also succeeds when the folder already exists, so reusing a
            ' previous export folder does not fail here.
            Directory.CreateDirectory(Me.ExportFolder)
        Catch ex As Exception
            ' The error text is stored and construction stops before the thread starts, so no
            ' export is attempted.
            Me._ErrorMessage = "Error creating folder folder " & _
                                       vbCrLf & vbCrLf & ExportFolder & _
                                       vbCrLf & vbCrLf & "Error detail: " & ex.Message
            Exit Sub
        End Try

        'Threading in already in process
        Select Case True
            ' Only this branch shows messages. In the inline branch below, results and errors are
            ' left to OccuredException and ErrorMessage without being displayed.
            Case VeltaNoThreadingProcess.ThreadingInProcess = False
                'Start threading process
                VeltaNoThreadingProcess.ThreadingInProcess = True
                Me.LocalThread.Start()
                'Wait for thread completion
                Try
                    Do
                        Application.DoEvents()
                        Thread.Sleep(10)
                        If Me.LocalThread.IsAlive = False Then
                            Exit Do
                        End If
                    Loop
                Catch ex1 As System.Exception
                    ' Waits for the export thread before recording the loop's exception, so an
                    ' exception from ExportToDWG takes precedence.
                    Me.WaitForLocalThread()
                    If Me.OccuredException Is Nothing Then Me.OccuredException = ex1
                Finally
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                End Try
                ' Here the progress bar is disposed after the Try block rather than in Finally, so
                ' disposal is skipped if the Finally block itself throws.
                Me.ProgressBar.Dispose()
                'An error occured
                If Not (Me.OccuredException Is Nothing) Then
                    ' Results are reported in priority order: a stored exception first, then a
                    ' non-empty ErrorMessage, otherwise success.
                    WorkObjectToExport.Session.ShowMessage("An error occured while attempting to export to DWG/DXF.<br><br>Error detail:" & Me.OccuredException.Message,
                                                           MessageBoxButtons.OK,
                                                           MessageBoxIcon.Exclamation)
                ElseIf Me.ErrorMessage.Trim <> "" Then
                    WorkObjectToExport.Session.ShowMessage(Me.ErrorMessage,
                                                           MessageBoxButtons.OK,
                                                           MessageBoxIcon.Exclamation)
                Else
                    ' The success message is shown before Explorer is launched.
                    WorkObjectToExport.Session.ShowMessage("Export done!",
                                                           MessageBoxButtons.OK,
                                                           MessageBoxIcon.Exclamation)
                    Try
                        ' Process.Start on a folder path opens that folder in the shell. A failure
                        ' is reported instead of being rethrown.
                        System.Diagnostics.Process.Start(Me.ExportFolder)
                    Catch ex As System.Exception
                        VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your Windows Explorer." & vbCrLf & vbCrLf & "Error detail: " & ex.Message,
                                                              MessageBoxButtons.OK,
                                                              MessageBoxIcon.Error)
                    End Try
                End If
            ' When another process is running, the export runs inline, and any exception it stores
            ' is neither shown nor thrown by this constructor.
            Case Else
                'thread killed by returning while loop
                'Ignore return value and process directly
                Me.ExportToDWG()
        End Select
    End Sub

    ''' <summary>
    ''' Export object
    ''' </summary>
    Private ReadOnly Property WorkObjectToExport As VeltaNoWorkObject

    ''' <summary>
    ''' Folder list
    ''' </summary>
    Private ReadOnly Property FoldersAndSheets As List(Of VeltaNoObject)

    ''' <summary>
    ''' Export folder
    ''' </summary>
    Private ReadOnly Property ExportFolder As String = ""

    ''' <summary>
    ''' Export type
    ''' </summary>
    Private ReadOnly Property ExportType As VeltaNoDWGTools.ExportTypes

    ''' <summary>
    ''' DWG/DXF export of the sheets
    ''' </summary>
    Public Sub ExportToDWG()
        Try
            ' The maximum is the number of entries in FoldersAndSheets. Only entries that are
            ' sheets advance the counter, while folders are skipped by the TryCast below.
            Me.MaxProgressValue = Me.FoldersAndSheets.Count
            ' One VeltaNoDWGTools instance writes every sheet's file.
            Dim DWGTools As New VeltaNoDWGTools
            For Each CurrentObject As VeltaNoObject In Me.FoldersAndSheets
                Dim CurrentSheet As VeltaNoSheet = TryCast(CurrentObject, VeltaNoSheet)
                If CurrentSheet Is Nothing = False Then
                    Me.CurrentProgressValue += 1
                    ' The file name is the catalogue ID, an underscore and the sheet's string. ID
                    ' "P100" with sheet text "Sheet 3" gives "P100_Sheet 3", which is then passed
                    ' through ReplaceSystemCharactersWithUnderscore.
                    Dim DWGFileName As String = _
                    Me.WorkObjectToExport.CatalogueIDProperty.GetValue(Me.WorkObjectToExport, True) & "_" & CurrentSheet.GetString(True)
                    DWGFileName = ElviNo.VeltaNoFileSystem.ReplaceSystemCharactersWithUnderscore(DWGFileName)
                    ' An export type other than DWG or DXF leaves the extension empty, and the
                    ' file is written without one.
                    Dim Extension As String = ""
                    Select Case Me.ExportType
                        Case VeltaNoDWGTools.ExportTypes.DWG
                            Extension = ".dwg"
                        Case VeltaNoDWGTools.ExportTypes.DXF
                            Extension = ".dxf"
                    End Select
                    ' Each sheet yields one file in ExportFolder, for example
                    ' "<ExportFolder>\P100_Sheet 3.dwg". Sheets whose names coincide after
                    ' sanitising target the same path.
                    Dim DWGFilePath As String = Me.ExportFolder & Path.DirectorySeparatorChar & DWGFileName & Extension
                    ' The sheet's graphics are collected in its natural graphical context and
                    ' handed to the DWG writer together with the export type.
                    Dim ExportedObjects As List(Of VeltaNoExportedObject) = CurrentSheet.GetExportedObjects(CurrentSheet.GetNaturalGraphicalContext(Nothing, Nothing), Nothing)
                    DWGTools.ExportToDWG(DWGFilePath, ExportedObjects, Me.ExportType)

                End If
            Next
        Catch ex As System.Exception
            ' An exception on any sheet ends the loop, so later sheets are not exported while
            ' files already written remain.
            OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub

End Class

''' <summary>
''' File saving threading process
''' </summary>
Public Class VeltaNoFileSavingThreadingProcess
    Inherits VeltaNoThreadingProcess
    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <param name="SavedObject">Object attached to th efile</param>
    ''' <param name="FilePath">File path</param>
    ''' <param name="Overwrite">Overwrite if true allows the saving process to override existing files</param>
    ''' <param name="ShowDialog">Shows a SaveFileDialog form to the user</param>
    Public Sub New(ByVal SavedObject As VeltaNoObject, ByVal FilePath As String,
                   ByVal Overwrite As Boolean, ByVal ShowDialog As Boolean, ByVal DefaultFolder As String,
                   ByVal CreatePath As Boolean, ByRef MappedObjects As VeltaNoCloningDictionary, ByVal ForSaveAs As Boolean)
        'Commons
        MyBase.New(ProgressText:="Saving...")
        'Commons
        Me._SavedObject = SavedObject
        ' All save parameters are copied into read-only properties because SaveFile takes no
        ' arguments for them when run as a thread start.
        Me._FilePath = FilePath
        Me._Overwrite = Overwrite
        Me._ShowDialog = ShowDialog
        Me._DefaultFolder = DefaultFolder
        Me._CreatePath = CreatePath
        ' Only the reference in MappedObjects is kept. Changes made to that dictionary during the
        ' save are visible to the caller, but the caller's variable is never reassigned.
        Me._MappedObjects = MappedObjects
        Me._ForSaveAs = ForSaveAs
        'New thread
        Me._LocalThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf SaveFile))
        'No thread engaged on call
        Select Case True
            ' The branch condition reads ThreadingInProcess, while the line below sets
            ' SavingThreadOn. The Finally clause clears ThreadingInProcess.
            Case VeltaNoThreadingProcess.ThreadingInProcess = False
                'Start threading process
                VeltaNoThreadingProcess.SavingThreadOn = True
                Me.LocalThread.Start()
                'Wait for thread completion
                Try
                    Do
                        Application.DoEvents()
                        Thread.Sleep(10)
                        If Me.LocalThread.IsAlive = False Then
                            Exit Do
                        End If
                    Loop
                Catch ex1 As System.Exception
                    ' Waits for the save thread to finish before recording the loop's exception,
                    ' so the save's own exception is kept.
                    Me.WaitForLocalThread()
                    If Me.OccuredException Is Nothing Then Me.OccuredException = ex1
                Finally
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try
            ' The inline save passes NoProgressBarUpdate as True. Its stored exception is rethrown
            ' below, as on the threaded branch.
            Case Else
                'thread killed by returning while loop
                'Ignore return value and process directly
                Me.SaveFile(NoProgressBarUpdate:=True)
        End Select
        'An error occured
        If Not (Me.OccuredException Is Nothing) Then
            ' A stored exception reaches the caller, so SavedStatus can be read as the outcome
            ' only when no exception is thrown.
            Throw Me.OccuredException
        End If
    End Sub

    ''' <summary>
    ''' File path
    ''' </summary>
    Private ReadOnly Property FilePath As String = ""

    ''' <summary>
    ''' Object attached to file
    ''' </summary>
    Public ReadOnly Property SavedObject As VeltaNoObject = Nothing

    ''' <summary>
    ''' Indicates whether a save dialog must be shown to the user
    ''' </summary>
    Public ReadOnly Property ShowDialog As Boolean

    ''' <summary>
    ''' Default browse folder
    ''' </summary>
    Public ReadOnly Property DefaultFolder As String = ""

    ''' <summary>
    ''' Saved status
    ''' </summary>
    Public ReadOnly Property SavedStatus As Boolean = False

    ''' <summary>
    ''' Overwrite
    ''' </summary>
    Private ReadOnly Property Overwrite As Boolean = False

    ''' <summary>
    ''' Create path
    ''' </summary>
    Private ReadOnly Property CreatePath As Boolean = False

    ''' <summary>
    ''' Mapped objects
    ''' </summary>
    Private ReadOnly Property MappedObjects As VeltaNoCloningDictionary

    ''' <summary>
    ''' Indicates weither the object is about to be saved as a new file
    ''' </summary>
    Private ReadOnly Property ForSaveAs As Boolean = False

    ''' <summary>
    ''' File saving
    ''' </summary>
    Public Sub SaveFile(Optional ByVal NoProgressBarUpdate As Boolean = False)
        Try
            ' SavedStatus receives the Boolean from VeltaNoFileSystem.Save, which gets every
            ' stored parameter in constructor order plus Nothing as the last argument.
            Me._SavedStatus = ElviNo.VeltaNoFileSystem.Save(Me.SavedObject,
                                                                 Me.FilePath,
                                                                 Me.Overwrite,
                                                                 Me.ShowDialog,
                                                                 Me.DefaultFolder,
                                                                 Me.CreatePath,
                                                                 Me.MappedObjects,
                                                                 Me.ForSaveAs,
                                                                 Nothing)
        Catch ex As System.Exception
            ' If Save throws, SavedStatus keeps its default of False.
            OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub

End Class

''' <summary>
''' Group stacking process
''' </summary>
Public Class VeltaNoGroupStackThreadingProcess
    Inherits VeltaNoThreadingProcess
    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <param name="TerminalStrip">Terminal strip to stack</param>
    Public Sub New(ByVal TerminalStrip As VeltaNoTerminalStrip, ByVal TerminalsToStack As VeltaNoDictionary, ByVal Levels As Integer,
                   ByVal StackingMethod As VeltaNoTerminalStrip.TerminalStackingMethods)
        'Commons
        MyBase.New(ProgressText:="Stacking...")
        ' No argument is checked. A Nothing strip or dictionary surfaces as an exception stored by
        ' GroupStack and rethrown by the constructor.
        Me._TerminalStrip = TerminalStrip
        Me._TerminalsToStack = TerminalsToStack
        Me._Levels = Levels
        Me._StackingMethod = StackingMethod
        'New thread
        Me._LocalThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf GroupStack))
        'No thread engaged on call
        Select Case True
            ' The same start-and-poll sequence as the other processes, with GroupStack as the
            ' worker.
            Case VeltaNoThreadingProcess.ThreadingInProcess = False
                'Start threading process
                VeltaNoThreadingProcess.ThreadingInProcess = True
                Me.LocalThread.Start()
                'Wait for thread completion
                Try
                    Do
                        Application.DoEvents()
                        Thread.Sleep(10)
                        If Me.LocalThread.IsAlive = False Then
                            Exit Do
                        End If
                    Loop
                Catch ex1 As System.Exception
                    ' Waits for the stacking thread so that its own exception, if any, is kept
                    ' over the loop's.
                    Me.WaitForLocalThread()
                    If Me.OccuredException Is Nothing Then Me.OccuredException = ex1
                Finally
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try
            ' When another process is running, stacking runs inline on the current thread without
            ' touching the progress bar.
            Case Else
                'thread killed by returning while loop
                'Ignore return value and process directly
                Me.GroupStack()
        End Select
        'An error occured
        If Not (Me.OccuredException Is Nothing) Then
            ' Both branches reach this check, so a failed stack always surfaces to the caller.
            Throw Me.OccuredException
        End If
    End Sub

    ''' <summary>
    ''' Terminal strip to stack
    ''' </summary>
    Private ReadOnly Property TerminalStrip As VeltaNoTerminalStrip

    ''' <summary>
    ''' Terminals to stack
    ''' </summary>
    Private ReadOnly Property TerminalsToStack As VeltaNoDictionary

    ''' <summary>
    ''' Group stacking levels
    ''' </summary>
    Private ReadOnly Property Levels As Integer

    ''' <summary>
    ''' Stacking method
    ''' </summary>
    Private ReadOnly Property StackingMethod As VeltaNoTerminalStrip.TerminalStackingMethods

    ''' <summary>
    ''' Stacked terminals
    ''' </summary>
    Private ReadOnly Property StackedTerminals As VeltaNoDictionary

    ''' <summary>
    ''' Group stacking of the terminals
    ''' </summary>
    Public Sub GroupStack()
        Try
            ' The progress maximum is the number of terminals to stack. The strip receives this
            ' process as its last argument.
            Me.MaxProgressValue = Me.TerminalsToStack.Count
            ' StackedTerminals holds the dictionary returned by GroupStackTerminals and stays
            ' Nothing when the call throws.
            Me._StackedTerminals = Me.TerminalStrip.GroupStackTerminals(Me.TerminalsToStack,
                                                                        Me.Levels,
                                                                        Me.StackingMethod,
                                                                        Me)
        Catch ex As System.Exception
            ' The exception is stored for the constructor to rethrow, because it cannot propagate
            ' out of the worker thread.
            OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub

End Class
