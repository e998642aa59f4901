' Coordinates saving and loading of VeltaNo object structures and turns package files into
' loadable environments. SaveObjectStructure and LoadObjectStructure wrap the file-system work in
' threading-process objects and keep VeltaNoSession.DataStructureChanged True while they run. Of
' the storage types, only File saves or loads anything. Loading first passes a package through
' ExtractPackageFile, which unzips it, copies it under the current environments path, and checks
' PackageInfo.txt for a file path inside that folder and a version no newer than the running app.
' After a normal load, the new object is attached to the parent, validated and upgraded, and its
' change state is cleared last.
Imports System.IO
Imports System.Windows.Forms
Imports System.IO.Compression

Public Class VeltaNoIO
    ''' <summary>
    ''' True only while the File branch of LoadObjectStructure is running; exposed read-only through
    ''' FileLoading.
    ''' </summary>
    Private Shared _FileLoading As Boolean = False

    Public Shared ReadOnly Property FileLoading As Boolean
        Get
            Return _FileLoading
        End Get
    End Property

    Public Shared Function SaveObjectStructure(ByVal ObjectToSave As VeltaNoObject, Optional ByVal Type As VeltaNoIOTypes = VeltaNoIOTypes.File, Optional ByVal FilePath As String = "", Optional ByVal Overwrite As Boolean = False, Optional ByVal ShowDialog As Boolean = False, Optional ByVal CreatePath As Boolean = False, Optional ByRef MappedObjects As VeltaNoCloningDictionary = Nothing, Optional ByVal ForSaveAs As Boolean = False) As Boolean
        ' The flag stays True for the whole save and is set back to False after the Select,
        ' whatever the outcome.
        VeltaNoSession.DataStructureChanged = True
        Dim IsSaved As Boolean
        Select Case Type
            Case VeltaNoIOTypes.File
                Dim FileSavingThreadingProcess As VeltaNoFileSavingThreadingProcess = New VeltaNoFileSavingThreadingProcess(ObjectToSave, FilePath, Overwrite, ShowDialog, "", CreatePath, MappedObjects, ForSaveAs)
                FileSavingThreadingProcess.Close()
                IsSaved = FileSavingThreadingProcess.SavedStatus

                'This is use with Save As where Invalidate is called right away before we wait for the save
                'to be finished.
                VeltaNoGlobalStuff.Session.InvalidateAllOpenedUIViews()
            ' These storage types report not saved.
            Case VeltaNoIOTypes.MSAccess
                IsSaved = False
            Case VeltaNoIOTypes.SqlServer
                IsSaved = False
            Case VeltaNoIOTypes.Oracle
                IsSaved = False
        End Select
        VeltaNoSession.DataStructureChanged = False

        ' The upgrade marker is cleared only after a successful save, so an object upgraded on
        ' load still counts as upgraded until it is written.
        If IsSaved Then ObjectToSave.HasUpgraded = False

        Return IsSaved
    End Function

    Public Shared Function LoadObjectStructure(ByVal Type As VeltaNoIOTypes, ByVal ParentObject As VeltaNoObject, Optional ByVal FilePath As String = "", Optional ByVal ShowDialog As Boolean = False, Optional ByVal DefaultFolder As String = "", Optional ByVal ForUpgrade As Boolean = False, Optional ByVal ForInstanceLoad As Boolean = False, Optional ByVal ResetID As Boolean = False) As VeltaNoObject
        ' A missing parent returns before the session flag is raised.
        If ParentObject Is Nothing Then Return Nothing

        VeltaNoSession.DataStructureChanged = True
        Dim LoadedFile As VeltaNoObject = Nothing

        'If package, extract and set to environment path
        If IsPackageFile(FilePath) Then
            ' ExtractPackageFile returns the environment file named in PackageInfo.txt, or Nothing
            ' after showing its own error, in which case the flag is lowered and nothing is
            ' loaded.
            FilePath = ExtractPackageFile(FilePath)
            If FilePath Is Nothing Then
                VeltaNoSession.DataStructureChanged = False
                Return Nothing
            End If
        End If

        'Set ID for new instance to load (This feature is for DDE loading files. With normal loading, instance ID will be append)
        Dim NewInstanceID As String = ""
        ' A generated sub-ID is used only when loading under a non-root parent outside
        ' instance-load mode; for a root parent or an instance load the ID stays empty.
        If Not ForInstanceLoad Then
            If Not ParentObject.IsRootObjectParent Then
                NewInstanceID = VeltaNoBaseObject.GenerateSubID
            End If
        End If

        'Load object
        Select Case Type
            Case VeltaNoIOTypes.File
                ' The loading flag brackets the threading process and is reset whether the load
                ' succeeded or reported an error.
                _FileLoading = True
                If ForUpgrade = False Then VeltaNoGlobalStuff.Session.FileBeingOpened = FilePath

                Dim FileLoadingThreadingProcess As VeltaNoFileLoadingThreadingProcess = New VeltaNoFileLoadingThreadingProcess(ParentObject, FilePath, ShowDialog, DefaultFolder, NewInstanceID, ForInstanceLoad)
                FileLoadingThreadingProcess.Close()

                ' ErrorOccured is a shared flag on VeltaNoThreadingProcess, so it is read right
                ' after this load's Close before any other process runs.
                If VeltaNoThreadingProcess.ErrorOccured Then
                    VeltaNoGlobalStuff.Session.ShowMessage(VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoFileSystem_Load"))
                Else
                    LoadedFile = FileLoadingThreadingProcess.LoadedObject
                End If

                _FileLoading = False
            Case VeltaNoIOTypes.MSAccess
                LoadedFile = Nothing
            Case VeltaNoIOTypes.SqlServer
                LoadedFile = Nothing
            Case VeltaNoIOTypes.Oracle
                LoadedFile = Nothing
        End Select

        ' The single-line If runs both statements only when nothing was loaded, so the flag is
        ' lowered before returning.
        If LoadedFile Is Nothing Then VeltaNoSession.DataStructureChanged = False : Return Nothing
        If ParentObject Is Nothing Then Return Nothing

        'Set reset id
        If ResetID Then LoadedFile.ResetObjectID(Nothing)

        LoadedFile.FileLoaded = True

        If Not ForInstanceLoad Then
            ' A normal load attaches the object to the parent first, then resets validation and
            ' runs Upgrade with the shared IsUpgrading flag set around it.
            ParentObject.AddClonedObjectAsChild(LoadedFile, Nothing, Nothing, False)

            LoadedFile.ResetValidationStatus(Nothing, Nothing)
            VeltaNoObject.IsUpgrading = True
            LoadedFile.Upgrade()
            VeltaNoObject.IsUpgrading = False

            If Type = VeltaNoIOTypes.File Then
                ' Only work objects get the checks below. Select Case True runs the first true
                ' case, so a work object without a class is removed from the parent and the load
                ' returns Nothing even if it has a catalogue ID property.
                Dim work As VeltaNoWorkObject = TryCast(LoadedFile, VeltaNoWorkObject)
                If work IsNot Nothing Then
                    Select Case True
                        Case work.Class Is Nothing
                            ParentObject.RemoveChild(work, True)

                            VeltaNoSession.DataStructureChanged = False
                            Return Nothing
                        Case work.CatalogueIDProperty IsNot Nothing
                            ' The catalogue ID is rewritten only when it does not match the file
                            ' name, while the wire texts and the cached work ID are refreshed in
                            ' both cases.
                            If Not work.DoesCatalogueIDValueMatchesFileName(FilePath) Then
                                work.SetCatalogueIDValueFromFileName(FilePath)
                            End If

                            work.UpdateConnectionWireTextsDisplay()
                            work.ForceWorkIDCaching()

                    End Select

                End If
            End If
        Else
            ' An instance load is not attached to the parent and upgrades without setting
            ' IsUpgrading.
            LoadedFile.ResetValidationStatus(Nothing, Nothing)
            LoadedFile.Upgrade()
        End If

        ' The child-added event is raised only when no threading process is in progress.
        If Not VeltaNoThreadingProcess.ThreadingInProcess Then ParentObject.RaiseEvent_ObjectChildAdded(LoadedFile)

        VeltaNoSession.DataStructureChanged = False
        ' Clearing the change state last keeps the load's own upgrade and ID steps from leaving
        ' the object marked as modified.
        LoadedFile.ResetObjectHasChanged()

        Return LoadedFile

    End Function

    ''' <summary>
    ''' The aliases all share File's value, so VeltaNoFile, SCD, Digest and Undefined take the File
    ''' branches above, and an uninitialised value of this type is also File.
    ''' </summary>
    Public Enum VeltaNoIOTypes
        File
        MSAccess
        SqlServer
        Oracle
        VeltaNoFile = File
        SCD = File
        Digest = File
        Undefined = File
    End Enum

    Public Enum VeltaNoLoadedObjectStatuses
        IsRootInstance
        IsStandardSubObject
    End Enum

    Public Shared Function VersionIsOlderThan(ByVal SourceVersion As String, ByVal ComparedToVersion As String, Optional ByVal EqualIsOlder As Boolean = False) As Boolean
        ' A Nothing version on either side gives False.
        If SourceVersion Is Nothing OrElse ComparedToVersion Is Nothing Then
            Return False
        End If

        Try
            Dim VersionSource() = SourceVersion.Split(New Char() {"."c})
            Dim VersionToCompare() = ComparedToVersion.Split(New Char() {"."c})
            Dim i As Int32 = 0
            Do
                Select Case True
                    Case CInt(VersionSource(i)) > CInt(VersionToCompare(i))
                        Return False
                    Case CInt(VersionSource(i)) < CInt(VersionToCompare(i))
                        Return True
                End Select
                i = i + 1
                If i = 3 Then
                    If EqualIsOlder Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Loop
        Catch ex As Exception
            ' A non-numeric part, or running out of parts before a difference is found ('2.1'
            ' against '2.1.0'), lands here and gives False.
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Zips the environment folder with the folder itself as the top-level entry
    ''' (includeBaseDirectory is True), which ExtractPackageFile relies on when it copies each
    ''' top-level folder of the archive. An existing package is deleted first because
    ''' CreateFromDirectory does not overwrite.
    ''' </summary>
    Public Shared Function CreatePackageFile(ByVal EnvironmentPath As String, ByVal PackageFilePath As String) As Boolean
        Try
            If File.Exists(PackageFilePath) Then File.Delete(PackageFilePath)
            ZipFile.CreateFromDirectory(EnvironmentPath, PackageFilePath, CompressionLevel.Optimal, True)
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("An error was encountered trying to copy the file " & PackageFilePath & ".<br><br>Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Return True

    End Function

    Public Shared Function IsPackageFile(ByVal FilePath As String) As Boolean
        ' Case-insensitive, so '.veltanopackage' also matches; a path without an extension gives
        ' False.
        If Path.GetExtension(FilePath).Trim.ToUpper = ".VeltaNoPackage".ToUpper Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function ExtractPackageFile(ByVal PackageFilePath As String) As String
        ' The environment folder is named after the package, so 'Plant.VeltaNoPackage' extracts to
        ' 'Plant_Package' under the current environments path.
        Dim NewEnvironmentName As String = Path.GetFileNameWithoutExtension(PackageFilePath) & "_Package"

        'At the current time, the package file comes as a full VeltaNo user environment in .zip format
        'Extract package to system folder
        Try
            Dim Path1 As String = System.Guid.NewGuid.ToString

            ' A new GUID folder in the temporary folder keeps separate extractions from colliding
            ' (the system folder, whose drive root was used, has no path under Mono).
            Dim TemporaryExtractPath As String = Path.GetTempPath() & Path1
            Directory.CreateDirectory(TemporaryExtractPath)
            ZipFile.ExtractToDirectory(PackageFilePath, TemporaryExtractPath)
            ' Each top-level folder of the archive is copied into the environment folder after any
            ' folder left there by an earlier extraction is deleted; with several top-level
            ' folders, each one replaces the one before.
            Dim SubDirectories() As String = IO.Directory.GetDirectories(TemporaryExtractPath)

            'Copy subdirectory in environment folder
            For Each subdir As String In SubDirectories
                Dim env As String = VeltaNoGlobalStuff.Session.CurrentEnvironmentsPath & Path.DirectorySeparatorChar & NewEnvironmentName
                If Directory.Exists(env) Then
                    Directory.Delete(env, True)
                End If
                My.Computer.FileSystem.CopyDirectory(subdir, env)
                ' Each copied folder is deleted so the temporary folder can then be removed
                ' without recursion.
                Directory.Delete(subdir, True)
            Next
            Directory.Delete(TemporaryExtractPath)
        Catch ex As Exception
            ' Any extraction or copy failure shows the error and returns Nothing, which
            ' LoadObjectStructure treats as nothing to load.
            VeltaNoGlobalStuff.Session.ShowMessage("An error was encountered trying to extract the package file " & PackageFilePath & ".<br><br>Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try

        'Read version of the package. Show error of the version is more recent than the core app version
        Dim envpath As String = VeltaNoGlobalStuff.Session.CurrentEnvironmentsPath & Path.DirectorySeparatorChar & NewEnvironmentName
        Dim packageinfofilepath As String = envpath & Path.DirectorySeparatorChar & "PackageInfo.txt"
        Dim environmentfilepath As String = ""
        Dim sr As StreamReader = Nothing
        Dim packageversion As String = ""
        Try
            sr = New StreamReader(packageinfofilepath)
            environmentfilepath = VeltaNoGlobalStuff.Session.CurrentEnvironmentsPath & Path.DirectorySeparatorChar & NewEnvironmentName & sr.ReadLine
            ' A missing second line leaves the version Nothing, which VersionIsOlderThan treats as
            ' not newer.
            packageversion = sr.ReadLine
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("An error was encountered trying to read the file " & packageinfofilepath & ".<br><br>Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try

        ' The resolved path must lie inside the environment folder; a first line such as
        ' '\..\Other.VeltaNoFile' resolves outside it, so the extracted folder is removed and
        ' nothing is loaded.
        If Not IsPathInsideFolder(environmentfilepath, envpath) Then
            VeltaNoGlobalStuff.Session.ShowMessage("The file " & packageinfofilepath & " refers to a file located outside of the package environment folder." & _
                                            "<br><br>" & _
                                            "Operation cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Try
                ' Cleanup errors are ignored so the cancellation message stays the only report.
                Directory.Delete(envpath, True)
            Catch ex As Exception
            End Try
            Return Nothing
        End If

        ' A package newer than the running app is rejected and its folder removed; equal versions
        ' pass because EqualIsOlder is False.
        If VersionIsOlderThan(VeltaNoGlobalStuff.Session.StarterAppVersion, packageversion, False) Then
            VeltaNoGlobalStuff.Session.ShowMessage("The package you are attempting to open was created with a newer version than your current VeltaNo version." & _
                                            "<br><br>" & _
                                            "Package version: <strong>" & packageversion & "</strong>" & _
                                            "<br>" & _
                                            "Your VeltaNo version: <strong>" & VeltaNoGlobalStuff.Session.StarterAppVersion & "</strong>." & _
                                            "<br><br>" & _
                                            "Operation cancelled." & _
                                            "<br><br>" & _
                                            "You will need to upgrade VeltaNo to be able to open this package.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Try
                Directory.Delete(envpath, True)
            Catch ex As Exception
            End Try
            Return Nothing
        End If

        'Done, return the VeltaNo file to load
        Return environmentfilepath

    End Function

    ''' <summary>
    ''' Both paths are normalised with GetFullPath, so '..' segments are resolved before comparing.
    ''' The folder gets exactly one trailing separator, so a sibling such as 'Plant_Package2' does
    ''' not match 'Plant_Package', and the folder path itself does not count as inside. The test
    ''' ignores case, and a path that GetFullPath rejects gives False.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(ByVal FilePath As String, ByVal FolderPath As String) As Boolean
        Try
            Dim FullFolderPath As String = Path.GetFullPath(FolderPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim FullFilePath As String = Path.GetFullPath(FilePath)
            Return FullFilePath.StartsWith(FullFolderPath & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class


Public Class VeltaNoBlankObjectCreationFlag
    Public Property ForLoad As Boolean = False
End Class
