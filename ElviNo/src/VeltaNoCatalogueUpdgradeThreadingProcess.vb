' Finds every .VeltaNoFile under the root class's catalogue folder and skips those inside the
' Project, System or Library catalogues. Each remaining file is loaded, saved back to its own
' path, and then DeleteObject is called on it. The constructor runs this on a worker thread and
' pumps UI messages until the thread ends, so creating the object blocks until the upgrade is
' done. If ThreadingInProcess is already set, the work runs directly on the calling thread
' instead.
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo.VeltaNoIO
Public Class VeltaNoCatalogueUpdgradeThreadingProcess
    Inherits VeltaNoThreadingProcess
    '******************* own properties ******************
    Private OccuredException As Exception
    '******************* Public properties ******************
    Public ReadOnly Property Environement As VeltaNoEnvironment
        Get
            Return _Environement
        End Get
    End Property
    '******************* Fields ******************
    Private _Environement As VeltaNoEnvironment

    '**************************** Constructor **********************************
    Public Sub New(ByVal EnvironmentToUpdgrade As VeltaNoEnvironment)
        MyBase.New("Upgrading files...")
        _Environement = EnvironmentToUpdgrade
        _LocalThread = New Threading.Thread(AddressOf UpgradeCatalogueFiles)
        ' When False, the flag is raised while the worker runs and cleared afterwards; when True,
        ' the upgrade runs inline with no new thread.
        Select Case ThreadingInProcess
            Case False
                ThreadingInProcess = True
                LocalThread.Start()
                ' Polls every 10 ms and calls DoEvents so the UI stays responsive; the loop ends
                ' only once the worker thread is no longer alive.
                While True
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                    If LocalThread.IsAlive = False Then Exit While
                End While
                ThreadingInProcess = False
                Me.ProgressBar.Dispose()
            Case True
                UpgradeCatalogueFiles()
        End Select
    End Sub
    '***************************** Sub routines ************************
    Public Sub UpgradeCatalogueFiles()
        Dim RootClass As VeltaNoClass = Environement.GetClassByName("Root class")
        ' Collects every .VeltaNoFile below the root catalogue path, including all subfolders.
        Dim AllFiles As List(Of String) = GetAllFiles(RootClass.Catalogue.Path, Nothing)
        Dim ProjectClass As VeltaNoClass = Environement.GetClassByName("Project")
        Dim SystemClass As VeltaNoClass = Environement.GetClassByName("System")
        Dim LibraryClass As VeltaNoClass = Environement.GetClassByName("Library")
        ' The maximum counts every file found, including skipped ones, while the current value
        ' starts at 1 and rises only for processed files, so it can stop short of the maximum.
        MaxProgressValue = AllFiles.Count
        CurrentProgressValue = 1
        Dim ExportedFiles As New List(Of String)
        For Each x As String In AllFiles
            ' This is a case-insensitive substring test on trimmed paths; e.g. with a Project
            ' catalogue at "C:\Cat\Project", the file "c:\cat\project\a.VeltaNoFile" is skipped.
            If x.ToUpper.Trim.Contains(ProjectClass.Catalogue.Path.ToUpper.Trim) Or
           x.ToUpper.Trim.Contains(SystemClass.Catalogue.Path.ToUpper.Trim) Or
           x.ToUpper.Trim.Contains(LibraryClass.Catalogue.Path.ToUpper.Trim) Then
            Else
                Dim ObjectToLoad As VeltaNoObject = LoadObjectStructure(VeltaNoIOTypes.File, Environement.Session.SavingFolder, x, False, "", True, False, False)
                ObjectToLoad.Save(ObjectToLoad.FilePath, True, False, False, False, True)
                ObjectToLoad.DeleteObject(True, False, True, False)
                CurrentProgressValue += 1
            End If
        Next
    End Sub
    Private Function GetAllFiles(ByVal DirectoryPath As String, Optional ExistingFiles As List(Of String) = Nothing) As List(Of String)
        If ExistingFiles Is Nothing Then ExistingFiles = New List(Of String)
        For Each x As String In IO.Directory.GetFiles(DirectoryPath)
            ' The extension test is case-sensitive, so a file ending ".veltanofile" is not
            ' collected; a folder's own files are added before those of its subfolders.
            If IO.Path.GetExtension(x) = ".VeltaNoFile" Then
                ExistingFiles.Add(x)
            End If
        Next
        For Each y As String In IO.Directory.GetDirectories(DirectoryPath)
            ExistingFiles = GetAllFiles(y, ExistingFiles)
        Next
        Return ExistingFiles
    End Function

End Class
