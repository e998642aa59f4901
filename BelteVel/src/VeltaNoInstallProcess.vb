' Drives a one-shot install or uninstall of VeltaNo Electrical from a zipped package embedded in
' the program's resources. A caller builds the object, which resolves the system folders and
' probes write access in them at once, then calls StartInstall or StartUninstall. StartInstall
' runs its steps in a fixed chain in which each step reads paths or values left by an earlier one,
' and a failing step sets ErrorMessage and returns early. Results reach the caller through shared
' state rather than return values: ProgressValue, InstallErrorOccured, ErrorMessage,
' URLREdirectAfterError and DisplayFileVersionChangeWarning, some of them read and written under
' SyncLock. When the warning flag is raised, setting InstallEvenIfFileVersionChange and calling
' StartInstall again skips that check.
Imports System.IO
Imports BelteVel.VeltaNoZipFile
Imports Microsoft.Win32
Imports System.Environment
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices

''' <summary>
''' Installs and uninstalls VeltaNo Electrical. Install checks write access and the .NET and IE
''' versions, unpacks the embedded package to a temp folder, moves the program into Program Files
''' and the standard catalogue into the environments folder, then creates shortcuts and registry
''' entries. Errors are reported through InstallErrorOccured, ErrorMessage and
''' URLREdirectAfterError.
''' </summary>
Public Class VeltaNoInstallProcess

    Public Const cstInstallApplicationCaption As String = "VeltaNo Electrical Install"
    Public Const cstUninstallApplicationCaption As String = "VeltaNo Electrical uninstall"
    ''' <summary>
    ''' Also the shortcut file name and the DisplayName written to the uninstall registry key.
    ''' DeleteShortcuts hard-codes "VeltaNo Electrical.lnk", so those paths must change together
    ''' with this value.
    ''' </summary>
    Public Const cstApplicationName As String = "VeltaNo Electrical"
    Private Const cstTempInstallFolderName As String = "VeltaNo Install"
#Region "RenvaRen application files"
    ''' <summary>
    ''' Every file and folder constant here starts with a backslash, so it is joined to a folder
    ''' path with &amp; and not with Path.Combine. For example, ProgramFilesFolderPath &amp; this
    ''' gives "C:\Program Files\VeltaNo Electrical".
    ''' </summary>
    Private Const cstProgarmFilesRenvaRenFolderName As String = "\VeltaNo Electrical"
    ''' <summary>
    ''' The main executable. Shortcuts, file associations, DisplayIcon and the installed-version
    ''' probe in CreateProgramFilesVeltaNoFolder all point at this name.
    ''' </summary>
    Private Const cstRenvaRenExecutableFileName As String = "\RenvaRen.exe"
    Private Const cstVeltaNoPackageLogoFileName As String = "\VeltaNoPackageLogo.ico"
    Private Const cstElviNoFileName As String = "\ElviNo.dll"
    Private Const cstGalveLixFileName As String = "\GalveLix.dll"
    Private Const cstRenvaRenExecutableAddOnFileName As String = "\RenvaRenAddOn.dll"
    Private Const cstRenvaRenExecutableViewerFileName As String = "\RalraRia.dll"
    Private Const cstInputDialogLibraryFileName As String = "\InputDialogLibrary.dll"
    Private Const cstWWCadLibraryFileName As String = "\WW.Cad.dll"
    Private Const cstWWLibraryFileName As String = "\WW.dll"
    Private Const cstWWLicenseLibraryFileName As String = "\WW.License.dll"
    Private Const cstVeltaNoRestarterFileName As String = "\VeltaNoRestarter.exe"
    Private Const cstRenvaRenConfigFileName As String = "\RenvaRen.exe.config"
    Private Const cstVeltaNoPDFGeneratorFileName As String = "\VeltaNoPdfGenerator.dll"
#End Region
#Region "Environment files"
    ''' <summary>
    ''' Appended to UserDocumentsFolderPath, which holds only the drive root, when there is no
    ''' usable environments path in the settings file.
    ''' </summary>
    Private Const cstVeltaNoEnvironementsFolderName As String = "\VeltaNo Environments"
    ''' <summary>
    ''' Used both as a subfolder of the extracted package and as a subfolder of the environments
    ''' folder. The old-structure check, the file copy and the final temp cleanup all rely on the
    ''' name being the same in both places.
    ''' </summary>
    Private Const cstStandardEnvronmentName As String = "\Standard Environment"
#End Region
    ''' <summary>
    ''' Appended to roaming AppData for the settings folder and to common application data for the
    ''' uninstaller copy.
    ''' </summary>
    Private Const cstAppDataVeltaNoFolderName As String = "\VeltaNo"
#Region "Settings files"
    ''' <summary>
    ''' The same file name is read by CheckForExistingEnvironmentFolder to find a previous
    ''' environments path, and deleted by DeleteSettings.
    ''' </summary>
    Private Const cstVeltaNoSettingsFileName As String = "\VeltaNo Electrical.config"
    ''' <summary>
    ''' Placeholder token in the settings template that CopySettingsFile replaces with
    ''' UserDocumentsFolderPath.
    ''' </summary>
    Private Const cstVeltaNoSettingsFileMyDocumentsKey As String = "$MyDocuments$"
    ''' <summary>
    ''' The package holds the fonts under .tmp names. CopyApplicationFiles moves them into the
    ''' program folder and then renames them to the .TTF names below.
    ''' </summary>
    Private Const cstEurostileFontNameStandardTmp As String = "\Eurosti.tmp"
    Private Const cstEurostileFontNameBoldTmp As String = "\Eurostib.tmp"
    Private Const cstEurostileFontNameStandard As String = "\Eurosti.TTF"
    Private Const cstEurostileFontNameBold As String = "\Eurostib.TTF"
#End Region

    'Shared installation path and registry settings values
    Public Const cstUninstallCommandLineArgument As String = " /Uninstall"
    ''' <summary>
    ''' File name of the uninstaller copy in common application data. The UninstallString in
    ''' WriteRegistryValues spells the same name out by hand.
    ''' </summary>
    Private Const cstUninstallApplicationName As String = "\VeltaNoUninstall.exe"
    ''' <summary>
    ''' Wrapped in braces and upper-cased to form the key name under the Windows Uninstall key.
    ''' WriteRegistryValues and DeleteUninstallRegistryValues must build the same string, or the
    ''' entry is left behind.
    ''' </summary>
    Private Const cstRenvaRenGUID As String = "1d573f58-fa63-4450-9212-2c330f06463f"
    'Settings files values
    Private Const cstVeltaNoSettingsDefaultEnvironmentPathName As String = "Current Environments Path"
    ''' <summary>
    ''' Joined to MainDrive, so the temp install folder sits at the root of the system drive rather
    ''' than in the user's temp folder.
    ''' </summary>
    Private Const cstVeltaNoTempInstallFolderName As String = "\VeltaNo Temp install folder"
    Private Const cstVeltaNoToolTipFolderName As String = "\ToolTips"

    ''' <summary>
    ''' Subfolder of the common Start Menu that receives the start menu shortcut.
    ''' </summary>
    Private Const cstProgramsStartMenuFolder As String = "\Programs"

    ''' <summary>
    ''' Shell change-notification event. It tells Explorer that file associations changed, so new
    ''' icons and open commands take effect without a restart.
    ''' </summary>
    Private Const SHCNE_ASSOCCHANGED As Integer = &H8000000
    ''' <summary>
    ''' SHCNF_IDLIST with both item pointers set to Nothing, which SHCNE_ASSOCCHANGED accepts.
    ''' </summary>
    Private Const SHCNF_IDLIST As Integer = &H0
    ''' <summary>
    ''' Direct shell32 call. It is made only from WriteRegistryValues, after the association keys
    ''' are written.
    ''' </summary>
    <DllImport("shell32")>
    Shared Sub SHChangeNotify(ByVal wEventId As Integer, ByVal flags As Integer, ByVal item1 As IntPtr, ByVal item2 As IntPtr)
    End Sub

    ''' <summary>
    ''' Handed to URLREdirectAfterError when the .NET check fails, so the caller can open it.
    ''' </summary>
    Private Const cstDotNETDownloadCenterURL As String = "https://dotnet.microsoft.com/download"
    ''' <summary>
    ''' Handed to URLREdirectAfterError when the Internet Explorer check fails.
    ''' </summary>
    Private Const cstIEDownloadCenterURL As String = "https://www.google.com/search?ei=fDKeXLf9M4O25gLfnqmgDw&q=internet+explorer+download+center&oq=internet+explorer+download+center&gs_l=psy-ab.3..0i19j0i22i30i19l4.35213.47020..47781...9.0..1.205.4196.22j19j1......0....1..gws-wiz.......0i71j0i67j0j0i131j0i22i30.TVCf-S48UpQ"

    ''' <summary>
    ''' First value of the leading Int32 in EnvironmentStructure.VeltaNoFile that counts as the
    ''' current structure. Any smaller value triggers the file-version warning.
    ''' </summary>
    Public Const cstFirstFileVersionThatIncludesVeltaNoVersion As Integer = 9
#Region "Properties"
    ''' <summary>
    ''' Set only by the constructor argument and exposed read-only.
    ''' </summary>
    Private _InstallForAllUsers As Boolean = True
    Public ReadOnly Property InstallForAllUsers As Boolean
        Get
            Return _InstallForAllUsers
        End Get
    End Property

    Private _ProgramFilesFolderPath As String
    Private Property ProgramFilesFolderPath As String
        Get
            Return _ProgramFilesFolderPath
        End Get
        Set(value As String)
            _ProgramFilesFolderPath = value
        End Set
    End Property

    Private _UserDocumentsFolderPath As String
    Private Property UserDocumentsFolderPath As String
        Get
            Return _UserDocumentsFolderPath
        End Get
        Set(value As String)
            _UserDocumentsFolderPath = value
        End Set
    End Property

    Private _CommonDesktopFolderPath As String
    Private Property CommonDesktopFolderPath As String
        Get
            Return _CommonDesktopFolderPath
        End Get
        Set(value As String)
            _CommonDesktopFolderPath = value
        End Set
    End Property

    Private _CommonStartMenuFolderPath As String
    Private Property CommonStartMenuFolderPath As String
        Get
            Return _CommonStartMenuFolderPath
        End Get
        Set(value As String)
            _CommonStartMenuFolderPath = value
        End Set
    End Property

    Private _CommonAppDataFolderPath As String
    Private Property CommonAppDataFolderPath As String
        Get
            Return _CommonAppDataFolderPath
        End Get
        Set(value As String)
            _CommonAppDataFolderPath = value
        End Set
    End Property

    Private _AppDataFolderPath As String
    Private Property AppDataFolderPath As String
        Get
            Return _AppDataFolderPath
        End Get
        Set(value As String)
            _AppDataFolderPath = value
        End Set
    End Property

    Private _TempFolderPath As String
    Private Property TempFolderPath As String
        Get
            Return _TempFolderPath
        End Get
        Set(value As String)
            _TempFolderPath = value
        End Set
    End Property

    ''' <summary>
    ''' Shared, so every instance reads and adds to the same counter. StartInstall adds 1 after
    ''' extraction, 1 after the program files and up to 98 across the environment files.
    ''' </summary>
    Public Shared _ProgressValue As Double = 0
    Public Property ProgressValue As Double
        Get
            SyncLock Me
                Return _ProgressValue
            End SyncLock
        End Get
        Set(value As Double)
            SyncLock Me
                ' Only an upper cap is applied. For example, 99.9 + 0.2 is stored as 100, while a
                ' negative value is stored as given.
                If value >= 100 Then value = 100
                _ProgressValue = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' StartInstall copies TempFolderPath into this. Extraction, the zip file, the environment
    ''' source files and the final cleanup all use this path.
    ''' </summary>
    Private _TempInstallFolderPath As String
    Public Property TempInstallFolderPath As String
        Get
            Return _TempInstallFolderPath
        End Get
        Set(value As String)
            _TempInstallFolderPath = value
        End Set
    End Property

    ''' <summary>
    ''' Set to True by each failing step next to ErrorMessage. Nothing in this class sets it back to
    ''' False, so a reused instance keeps an earlier failure.
    ''' </summary>
    Public _InstallErrorOccured As Boolean = False
    Public Property InstallErrorOccured As Boolean
        Get
            SyncLock Me
                Return _InstallErrorOccured
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock Me
                _InstallErrorOccured = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Raised by StartInstall in place of installing when the existing Standard Environment uses
    ''' the older saving structure. In that case InstallErrorOccured is not set.
    ''' </summary>
    Public _DisplayFileVersionChangeWarning As Boolean = False
    Public Property DisplayFileVersionChangeWarning As Boolean
        Get
            SyncLock Me
                Return _DisplayFileVersionChangeWarning
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock Me
                _DisplayFileVersionChangeWarning = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' When True, StartInstall skips the old-structure check entirely and installs over the
    ''' existing environment.
    ''' </summary>
    Public _InstallEvenIfFileVersionChange As Boolean = False
    Public Property InstallEvenIfFileVersionChange As Boolean
        Get
            SyncLock Me
                Return _InstallEvenIfFileVersionChange
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock Me
                _InstallEvenIfFileVersionChange = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Set once InstallFontsForInstall has filled PrivateFonts.
    ''' </summary>
    Public _FontsInstalled As Boolean
    Public Property FontsInstalled As Boolean
        Get
            SyncLock Me
                Return _FontsInstalled
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock Me
                _FontsInstalled = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Filled from the embedded regular Eurostile resource by InstallFontsForInstall, during both
    ''' install and uninstall.
    ''' </summary>
    Private _PrivateFonts As System.Drawing.Text.PrivateFontCollection
    Public ReadOnly Property PrivateFonts As Drawing.Text.PrivateFontCollection
        Get
            Return _PrivateFonts
        End Get
    End Property

    Private Shared _Uninstalling As Boolean
    Public Shared Property Uninstalling As Boolean
        Get
            Return _Uninstalling
        End Get
        Set(value As Boolean)
            _Uninstalling = value
        End Set
    End Property

    ''' <summary>
    ''' Read by StartUninstall. Only when True are the settings file and the default environments
    ''' folder deleted.
    ''' </summary>
    Private _WithEnvironmentAndSttings As Boolean
    Public Property WithEnvironmentAndSttings() As Boolean
        Get
            Return _WithEnvironmentAndSttings
        End Get
        Set(ByVal value As Boolean)
            _WithEnvironmentAndSttings = value
        End Set
    End Property

    ''' <summary>
    ''' Holds only the most recent failure; each failing step overwrites it. It includes the
    ''' exception message and ends with "Installation cancelled." in most cases.
    ''' </summary>
    Private _ErrorMessage As String = ""
    Public Property ErrorMessage As String
        Get
            Return _ErrorMessage
        End Get
        Set(value As String)
            _ErrorMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Set only by the .NET and Internet Explorer version checks, so it is empty after any other
    ''' kind of failure.
    ''' </summary>
    Private _URLREdirectAfterError As String = ""
    Public Property URLREdirectAfterError As String
        Get
            Return _URLREdirectAfterError
        End Get
        Set(value As String)
            _URLREdirectAfterError = value
        End Set
    End Property

    ''' <summary>
    ''' Two characters such as "C:", taken from the system folder path by GetMainDrive.
    ''' </summary>
    Dim _MainDrive As String = ""
    Public Property MainDrive() As String
        Get
            Return _MainDrive
        End Get
        Set(ByVal value As String)
            _MainDrive = value
        End Set
    End Property

    ''' <summary>
    ''' Set by StartInstall from CreateProgramFilesVeltaNoFolder. AreAllSystemFilesCopied reads it,
    ''' so that check means something only after StartInstall has reached this step.
    ''' </summary>
    Private _ProgaramFilesVeltaNoFolderPath As String
    Public Property ProgaramFilesVeltaNoFolderPath As String
        Get
            Return _ProgaramFilesVeltaNoFolderPath
        End Get
        Set(value As String)
            _ProgaramFilesVeltaNoFolderPath = value
        End Set
    End Property

    ''' <summary>
    ''' ProductVersion of the RenvaRen.exe found before the old program folder is deleted. It stays
    ''' "" on a first install, which makes both version checks return False.
    ''' </summary>
    Private _CurrentInstalledVersion As String = ""
    Private Property CurrentInstalledVersion As String
        Get
            Return _CurrentInstalledVersion
        End Get
        Set(value As String)
            _CurrentInstalledVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Computed at the start of CopyEnvironmentFiles and read by ShouldOverWrite for each existing
    ''' work field class file.
    ''' </summary>
    Private _IsVersionOlderThan1_1_39 As Boolean = False
    Private Property IsVersionOlderThan1_1_39 As Boolean
        Get
            Return _IsVersionOlderThan1_1_39
        End Get
        Set(value As Boolean)
            _IsVersionOlderThan1_1_39 = value
        End Set
    End Property

    ''' <summary>
    ''' Computed at the start of CopyEnvironmentFiles. ShouldOverWrite uses it for rail, wire duct,
    ''' list item and multicore cable junction files.
    ''' </summary>
    Private _IsVersionOlderThan1_2_27 As Boolean = False
    Private Property IsVersionOlderThan1_2_27 As Boolean
        Get
            Return _IsVersionOlderThan1_2_27
        End Get
        Set(value As Boolean)
            _IsVersionOlderThan1_2_27 = value
        End Set
    End Property

    Private _UserNames As New List(Of String)
    Private Property UserNames As List(Of String)
        Get
            Return _UserNames
        End Get
        Set(value As List(Of String))
            _UserNames = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' End stops the whole process at once. Nothing the caller runs after New executes, so the
    ''' ErrorMessage set by the failed check is shown here before End.
    ''' </summary>
    Sub New(ByVal InstallForAllUsers As Boolean)
        _InstallForAllUsers = InstallForAllUsers

        ' Folder values must be resolved first, because CheckUserWrites probes exactly those
        ' paths.
        If SetInstallFolderValues() = False Then
            MessageBox.Show(ErrorMessage, cstApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If


        If CheckUserWrites() = False Then
            MessageBox.Show(ErrorMessage, cstApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If
    End Sub

    Private Function SetInstallFolderValues() As Boolean
        Try
            'We set all the folder information we need
            CommonDesktopFolderPath = GetHostFolderPath(SpecialFolder.CommonDesktopDirectory)
            CommonStartMenuFolderPath = GetHostFolderPath(SpecialFolder.CommonStartMenu)

            ' MainDrive has to be set before the temp folder path is built from it.
            MainDrive = GetMainDrive()
            ProgramFilesFolderPath = GetHostFolderPath(SpecialFolder.ProgramFiles)
            ' Combined with the drive, for example "C:\VeltaNo Temp install folder".
            TempFolderPath = MainDrive & cstVeltaNoTempInstallFolderName
            ' Roaming AppData of the current user. The settings folder and the file read by
            ' CheckForExistingEnvironmentFolder live below it.
            AppDataFolderPath = Environment.GetFolderPath(SpecialFolder.ApplicationData)
            UserDocumentsFolderPath = GetMainDrive()
            ' For example, "C:\ProgramData\VeltaNo". The uninstaller copy is placed here.
            CommonAppDataFolderPath = Environment.GetFolderPath(SpecialFolder.CommonApplicationData) & cstAppDataVeltaNoFolderName
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to retrieve system information required to install the application." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Probes six folders in order by creating a file in each and then deleting it. At the first
    ''' failure it records that folder in ErrorMessage and returns False, skipping the rest. Because
    ''' the parent folder is created before the file, a folder that does not exist yet, such as
    ''' "C:\VeltaNo Temp install folder", exists after this check. PlaceZipFileInTempFolder opens
    ''' its file there without creating the folder itself.
    ''' </summary>
    Private Function CheckUserWrites() As Boolean
        ' A fresh GUID name avoids clashing with a real file. The same name is reused in all six
        ' folders.
        Dim TmpFilePath As String = "\" & Guid.NewGuid.ToString
        Dim Path As String = ""

        For i As Integer = 0 To 5
            Select Case i
                Case 0
                    Path = ProgramFilesFolderPath
                Case 1
                    Path = TempFolderPath
                Case 2
                    Path = AppDataFolderPath
                Case 3
                    Path = UserDocumentsFolderPath
                Case 4
                    Path = CommonDesktopFolderPath
                Case 5
                    Path = CommonStartMenuFolderPath
            End Select

            Dim CurrentPath As String = Path & TmpFilePath

            Dim TmpFile As FileStream = Nothing
            Try
                ' The parent of CurrentPath is the probed folder itself, so this creates that
                ' folder and any missing folders above it.
                Directory.CreateDirectory(Directory.GetParent(CurrentPath).FullName)
                TmpFile = File.Create(CurrentPath)
            Catch ex As Exception
                InstallErrorOccured = True
                ErrorMessage = "An error occured trying to verify your permissions in folder '" & Path & "'" & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
                Return False
            Finally
                ' The handle must be closed before the delete below, or File.Delete fails on the
                ' file that is still open.
                If TmpFile IsNot Nothing Then TmpFile.Close()
            End Try

            Try
                ' Deleting the file also proves delete rights, which later steps need when they
                ' replace files and remove folders.
                File.Delete(CurrentPath)
            Catch ex As Exception
                InstallErrorOccured = True
                ErrorMessage = "An error occured trying to verify your permissions in folder '" & Path & "'" & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
                Return False
            End Try
        Next

        Return True
    End Function

    ''' <summary>
    ''' Runs the whole install on the calling thread. Each step records its own ErrorMessage; on
    ''' failure this routine only sets InstallErrorOccured and stops, leaving whatever earlier steps
    ''' already changed on disk and in the registry.
    ''' </summary>
    Sub StartInstall()
        If InstallFontsForInstall() = False Then
            InstallErrorOccured = True
            Exit Sub
        End If

        If CheckDotNetVersion() = False Then
            InstallErrorOccured = True
            Exit Sub
        End If

        If CheckIEVersion() = False Then
            InstallErrorOccured = True
            Exit Sub
        End If

        TempInstallFolderPath = TempFolderPath
        If TempInstallFolderPath Is Nothing Then
            InstallErrorOccured = True
            Exit Sub
        End If

        ' Its errors are swallowed inside the method, so an unreadable Internet Explorer version
        ' does not stop the install.
        SetIEEmulationMode()

        ' Read before anything is overwritten, so an environments folder chosen in an earlier
        ' install can be reused. It is "" when there is no settings file or the file cannot be
        ' read.
        Dim ExistingEnvironmentsPath As String = CheckForExistingEnvironmentFolder(AppDataFolderPath & cstAppDataVeltaNoFolderName)
        If InstallEvenIfFileVersionChange = False Then
            ' Returns before any package file is written, although the IE emulation value has
            ' already been set by this point.
            If ExistingEnvironmentIsOldSavingStructure(ExistingEnvironmentsPath) = True Then
                DisplayFileVersionChangeWarning = True
                Exit Sub
            End If
        End If

        'We place the install files in the temp folder
        Dim TempZippedFilePath As String = PlaceZipFileInTempFolder()
        ' Nothing comes back only when writing the zip failed, and ErrorMessage has already been
        ' set by then.
        If TempZippedFilePath Is Nothing Then
            InstallErrorOccured = True
            Exit Sub
        End If

        ' Progress moves only after extraction succeeds, giving the first of the two single points
        ' outside the environment copy.
        If ExtractInstallFiles(TempZippedFilePath) = False Then
            InstallErrorOccured = True
            Exit Sub
        Else
            ProgressValue += 1
        End If

        'We do the installation
        ProgaramFilesVeltaNoFolderPath = CreateProgramFilesVeltaNoFolder()
        ' Nothing means the old folder could not be deleted or the new one could not be created.
        If ProgaramFilesVeltaNoFolderPath Is Nothing Then
            InstallErrorOccured = True
            Exit Sub
        End If

        ' On success, the second single progress point.
        If CopyApplicationFiles(TempInstallFolderPath, ProgaramFilesVeltaNoFolderPath) = False Then
            InstallErrorOccured = True
            Exit Sub
        Else
            ProgressValue += 1
        End If

        ' Falls back to the drive-root default when the saved path is "" or no longer exists.
        Dim NewEnvironmentsFolderPath As String = CreateVeltaNoEnvironmentFolder(ExistingEnvironmentsPath)
        If NewEnvironmentsFolderPath Is Nothing Then
            InstallErrorOccured = True
            Exit Sub
        End If

        ' Must run after CreateProgramFilesVeltaNoFolder, because the overwrite rules depend on
        ' the version that step read from the old executable.
        If CopyEnvironmentFiles(NewEnvironmentsFolderPath) = False Then
            InstallErrorOccured = True
            Exit Sub
        End If

        If CreateApplicationShortcuts(ProgaramFilesVeltaNoFolderPath) = False Then
            InstallErrorOccured = True
            Exit Sub
        End If

        ' The Boolean result is not checked. A registry failure leaves InstallErrorOccured set,
        ' with a message saying the program itself was installed.
        WriteRegistryValues(ProgaramFilesVeltaNoFolderPath, CreateSettingsFileFolder())

        ' Removes the temp folder and everything still in it, including source files that
        ' ShouldOverWrite chose not to move.
        DeleteTempInstallFolderPath()
        Try
            ' If the recursive delete above failed partway, this retries for just the leftover
            ' Standard Environment subfolder. Its errors are ignored as well.
            Directory.Delete(TempInstallFolderPath & cstStandardEnvronmentName, True)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The first four bytes of EnvironmentStructure.VeltaNoFile hold the file version as a
    ''' little-endian Int32. A value below 9 means the older saving structure. A missing path, a
    ''' missing or empty file, or any read error returns False, so the install goes ahead without
    ''' the warning.
    ''' </summary>
    Private Function ExistingEnvironmentIsOldSavingStructure(ByVal EnvironmentsPath As String) As Boolean
        If EnvironmentsPath Is Nothing OrElse EnvironmentsPath.Trim = "" Then Return False

        Dim EnvironmentStructureFilePath As String = EnvironmentsPath & cstStandardEnvronmentName & "\EnvironmentStructure.VeltaNoFile"
        If File.Exists(EnvironmentStructureFilePath) = False Then Return False

        Try
            Using MyFileStream As New FileStream(EnvironmentStructureFilePath, FileMode.Open)
                If MyFileStream Is Nothing OrElse MyFileStream.Length = 0 Then Return False

                MyFileStream.Position = 0

                Using BReader As New BinaryReader(MyFileStream)
                    Dim FileVersion As Integer = BReader.ReadInt32

                    ' For example, a stored value of 8 returns True and triggers the warning,
                    ' while 9 or more falls through to False.
                    If FileVersion < cstFirstFileVersionThatIncludesVeltaNoVersion Then
                        Return True
                    End If
                End Using
            End Using
        Catch ex As Exception

        End Try

        Return False
    End Function

    ''' <summary>
    ''' We verify the .NET version of the user machine
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CheckDotNetVersion() As Boolean
        ' Only a version below the minimum blocks the install. If reading the version throws, a
        ' message box is shown and the method still returns True, so the install goes on.
        Try
            Dim VeltaNoVersionFinder As New VeltaNoVersionChecker
            ' Compared as Single. For example, 4.8 passes and 4.6 fails.
            Dim MininumDotNETVersion As Single = 4.7
            Dim CurrentDotNETVersion As Single = VeltaNoVersionFinder.GetDotNetVersion

            If CurrentDotNETVersion < MininumDotNETVersion Then
                InstallErrorOccured = True
                ErrorMessage = "VeltaNo Electrical requires at least version 4.7 (or greater) of the .NET Framework." & vbNewLine & vbNewLine & "You will need to upgrade your .NET framework if you wish to install VeltaNo Electrical. " & vbNewLine & vbNewLine & "Installation cancelled."
                URLREdirectAfterError = cstDotNETDownloadCenterURL
                Return False
            End If
        Catch ex As System.Exception
            MessageBox.Show("An error occured trying to verify the version of your current .NET framework." & vbNewLine & vbNewLine & "Error detail: " & ex.Message)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Works like the .NET check. Any exception shows a message and returns True, so only a version
    ''' read below 11 blocks the install.
    ''' </summary>
    Private Function CheckIEVersion() As Boolean
        Try
            Dim VeltaNoVersionFinder As New VeltaNoVersionChecker

            Dim CurrentIEVersion As Single = VeltaNoVersionFinder.GetIEVersion

            If CurrentIEVersion < 11 Then
                InstallErrorOccured = True
                ErrorMessage = "VeltaNo Electrical uses components from Intenet Explorer version 11 (or greater)." & vbNewLine & vbNewLine & "You will need to upgrade your Internet Explorer if you wish to install VeltaNo Electrical. " & vbNewLine & vbNewLine & "Installation cancelled."
                URLREdirectAfterError = cstIEDownloadCenterURL
                Return False
            End If
        Catch ex As System.Exception
            MessageBox.Show("An error occured trying to verify the version of your current Internet Explorer." & vbNewLine & vbNewLine & "Error detail: " & ex.Message)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Unpacks into TempInstallFolderPath, the same folder that holds the zip. The zip is deleted
    ''' only after extraction succeeds, and its GUID name keeps it from colliding with an extracted
    ''' file.
    ''' </summary>
    Function ExtractInstallFiles(ByVal TmpZippedFilePath As String) As Boolean
        Try
            ExtractToDirectory(TmpZippedFilePath, TempInstallFolderPath)
            File.Delete(TmpZippedFilePath)
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to create to extract package files." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' We put the install zip fie in the install temp folder
    ''' </summary>
    ''' <remarks></remarks>
    Private Function PlaceZipFileInTempFolder() As String
        ' No extension is added. The GUID name alone keeps the zip distinct from the package
        ' contents extracted next to it.
        Dim ZipFilePathInTemp As String = TempInstallFolderPath & "\" & Guid.NewGuid.ToString

        Dim VeltaNoPackageFileStream As FileStream = Nothing

        Try
            ' FileMode.Create does not create folders. This works because CheckUserWrites already
            ' created the temp folder while probing it.
            VeltaNoPackageFileStream = New FileStream(ZipFilePathInTemp, FileMode.Create)
            ' Writes the whole embedded package. GetLength(0) is its byte count.
            VeltaNoPackageFileStream.Write(My.Resources.FilesToInstall, 0, My.Resources.FilesToInstall.GetLength(0))
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to extract installation files." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return Nothing
        Finally
            If VeltaNoPackageFileStream IsNot Nothing Then VeltaNoPackageFileStream.Close()
        End Try

        Return ZipFilePathInTemp
    End Function

    ''' <summary>
    ''' AddMemoryFont takes a pointer to unmanaged memory, so the embedded font bytes are first
    ''' copied into an HGlobal block of the same length. Only the regular weight is loaded. The
    ''' method has no failure path and returns True, so the check in StartInstall never stops the
    ''' install.
    ''' </summary>
    Private Function InstallFontsForInstall() As Boolean
        _PrivateFonts = New System.Drawing.Text.PrivateFontCollection
        Dim EurostilRegularFontPtrList As New List(Of IntPtr)

        Dim fontData As Byte() = My.Resources.Eurosti
        Dim FontPTR As IntPtr = AllocHGlobal(fontData.Length)
        ' Marshal.Copy from the imported Marshal class. It copies fontData.Length bytes starting
        ' at index 0 into the new block.
        Copy(fontData, 0, FontPTR, fontData.Length)
        EurostilRegularFontPtrList.Add(FontPTR)
        _PrivateFonts.AddMemoryFont(FontPTR, fontData.Length)


        FontsInstalled = True
        Return True
    End Function

    Private Function InstallFontsForUninstall() As Boolean
        'We put the temp files in files
        Dim EurostiTmpFilePath As String = AppDataFolderPath & cstEurostileFontNameStandardTmp

        Dim FileStream As FileStream = Nothing
        Try
            FileStream = New FileStream(EurostiTmpFilePath, FileMode.Create)
            FileStream.Write(My.Resources.Eurosti, 0, My.Resources.Eurosti.GetLength(0))
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to extract uninstallation font files." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return False
        Finally
            If FileStream IsNot Nothing Then FileStream.Close()
        End Try

        Dim EurostiboldTmpFilePath As String = TempInstallFolderPath & cstEurostileFontNameBoldTmp
        Try
            FileStream = New FileStream(EurostiboldTmpFilePath, FileMode.Create)
            FileStream.Write(My.Resources.Eurostib, 0, My.Resources.Eurostib.GetLength(0))
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to extract installation font files." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return False
        Finally
            If FileStream IsNot Nothing Then FileStream.Close()
        End Try

        _PrivateFonts = New System.Drawing.Text.PrivateFontCollection
        _PrivateFonts.AddFontFile(AppDataFolderPath & "\eurosti.ttf")

        FontsInstalled = True
        Return True
    End Function

    ''' <summary>
    ''' Reads the installed version before deleting the old program folder, then recreates the
    ''' folder empty. Once this step succeeds, any later failing step leaves no program files from
    ''' the earlier install.
    ''' </summary>
    Private Function CreateProgramFilesVeltaNoFolder() As String
        Dim ProgaramFilesVeltaNoFolderPath As String = ProgramFilesFolderPath & cstProgarmFilesRenvaRenFolderName

        If Directory.Exists(ProgaramFilesVeltaNoFolderPath) Then
            Dim ExecutablePath As String = ProgaramFilesVeltaNoFolderPath & cstRenvaRenExecutableFileName
            If File.Exists(ExecutablePath) Then
                Dim Info As FileVersionInfo = FileVersionInfo.GetVersionInfo(ExecutablePath)
                ' For example, "1.2.10" makes the later checks report the install as older than
                ' 1.2.27 but not older than 1.1.39.
                CurrentInstalledVersion = Info.ProductVersion
            End If
        End If

        Try
            ' A recursive delete. A running program holding a file open makes it throw, which
            ' cancels the install here.
            If Directory.Exists(ProgaramFilesVeltaNoFolderPath) = True Then Directory.Delete(ProgaramFilesVeltaNoFolderPath, True)
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to delete the folder '" & ProgaramFilesVeltaNoFolderPath & "'." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return Nothing
        End Try

        Try
            Directory.CreateDirectory(ProgaramFilesVeltaNoFolderPath)
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to create the folder '" & ProgaramFilesVeltaNoFolderPath & "'." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return Nothing
        End Try

        Return ProgaramFilesVeltaNoFolderPath
    End Function

    ''' <summary>
    ''' Moves rather than copies each named file, so the temp folder empties as it goes. A missing
    ''' file throws and aborts the whole step, leaving the files moved so far in the program folder.
    ''' </summary>
    Private Function CopyApplicationFiles(ByVal TempInstallationFolderPath As String, ByVal ProgramFilesVeltaNoFolderPath As String) As Boolean

        Try
            File.Move(TempInstallationFolderPath & cstRenvaRenExecutableFileName, ProgramFilesVeltaNoFolderPath & cstRenvaRenExecutableFileName)
            File.Move(TempInstallationFolderPath & cstElviNoFileName, ProgramFilesVeltaNoFolderPath & cstElviNoFileName)
            File.Move(TempInstallationFolderPath & cstGalveLixFileName, ProgramFilesVeltaNoFolderPath & cstGalveLixFileName)
            File.Move(TempInstallationFolderPath & cstRenvaRenExecutableAddOnFileName, ProgramFilesVeltaNoFolderPath & cstRenvaRenExecutableAddOnFileName)
            File.Move(TempInstallationFolderPath & cstRenvaRenExecutableViewerFileName, ProgramFilesVeltaNoFolderPath & cstRenvaRenExecutableViewerFileName)
            File.Move(TempInstallationFolderPath & cstInputDialogLibraryFileName, ProgramFilesVeltaNoFolderPath & cstInputDialogLibraryFileName)
            File.Move(TempInstallationFolderPath & cstVeltaNoPackageLogoFileName, ProgramFilesVeltaNoFolderPath & cstVeltaNoPackageLogoFileName)
            ' Each font moves under its .tmp name first and is then renamed to .TTF inside the
            ' program folder.
            File.Move(TempInstallationFolderPath & cstEurostileFontNameStandardTmp, ProgramFilesVeltaNoFolderPath & cstEurostileFontNameStandardTmp)
            File.Move(ProgramFilesVeltaNoFolderPath & cstEurostileFontNameStandardTmp, ProgramFilesVeltaNoFolderPath & cstEurostileFontNameStandard)
            File.Move(TempInstallationFolderPath & cstEurostileFontNameBoldTmp, ProgramFilesVeltaNoFolderPath & cstEurostileFontNameBoldTmp)
            File.Move(ProgramFilesVeltaNoFolderPath & cstEurostileFontNameBoldTmp, ProgramFilesVeltaNoFolderPath & cstEurostileFontNameBold)

            File.Move(TempInstallationFolderPath & cstWWCadLibraryFileName, ProgramFilesVeltaNoFolderPath & cstWWCadLibraryFileName)
            File.Move(TempInstallationFolderPath & cstWWLibraryFileName, ProgramFilesVeltaNoFolderPath & cstWWLibraryFileName)
            File.Move(TempInstallationFolderPath & cstWWLicenseLibraryFileName, ProgramFilesVeltaNoFolderPath & cstWWLicenseLibraryFileName)
            File.Move(TempInstallationFolderPath & cstVeltaNoRestarterFileName, ProgramFilesVeltaNoFolderPath & cstVeltaNoRestarterFileName)
            File.Move(TempInstallationFolderPath & cstRenvaRenConfigFileName, ProgramFilesVeltaNoFolderPath & cstRenvaRenConfigFileName)
            ' Moves the remaining package files between the same two folders.
            MoveOtherApplicationFiles(TempInstallationFolderPath, ProgramFilesVeltaNoFolderPath)

            ' Copies the running assembly into common application data as the uninstaller,
            ' overwriting any earlier copy. The UninstallString written later points at this copy.
            Directory.CreateDirectory(CommonAppDataFolderPath)
            Dim CurrentProcessPath As String = GetType(VeltaNoInstallProcess).Assembly.Location
            File.Copy(CurrentProcessPath, CommonAppDataFolderPath & cstUninstallApplicationName, True)
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to copy application files." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' We check if a default environment folder exists
    ''' </summary>
    ''' <param name="SettingsFolderPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckForExistingEnvironmentFolder(ByVal SettingsFolderPath As String) As String
        ' Reads the saved environments path from the settings file in the folder it is given. It
        ' returns "" when the file is missing, the key is absent or reading fails, which makes the
        ' caller use the default folder.
        Dim VeltaNoSettingsFilePath As String = SettingsFolderPath & cstVeltaNoSettingsFileName

        If File.Exists(VeltaNoSettingsFilePath) = False Then Return ""

        Dim VeltaNoSettings As VeltaNoSessionSettings
        Try
            VeltaNoSettings = New VeltaNoSessionSettings(VeltaNoSettingsFilePath)
            Return VeltaNoSettings.GetSettingValue(cstVeltaNoSettingsDefaultEnvironmentPathName, "")
        Catch ex As Exception
            'Just in case something goes wrong, then we create the environments in the default folder.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' We create the VeltaNo environments folder
    ''' </summary>
    ''' <param name="ExistingEnvironmentFolderPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateVeltaNoEnvironmentFolder(ByVal ExistingEnvironmentFolderPath As String) As String
        Dim EnvironmentsFolderPath As String
        Select Case ExistingEnvironmentFolderPath
            Case ""
                ' UserDocumentsFolderPath holds the drive root, so this gives for example
                ' "C:\VeltaNo Environments".
                EnvironmentsFolderPath = UserDocumentsFolderPath & cstVeltaNoEnvironementsFolderName
            Case Else
                ' A saved path that no longer exists falls back to the same drive-root default as
                ' the empty case.
                EnvironmentsFolderPath = If(Directory.Exists(ExistingEnvironmentFolderPath), ExistingEnvironmentFolderPath, UserDocumentsFolderPath & cstVeltaNoEnvironementsFolderName)
        End Select

        Try
            Directory.CreateDirectory(EnvironmentsFolderPath)
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to create the folder '" & EnvironmentsFolderPath & "'." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return Nothing
        End Try

        Return EnvironmentsFolderPath
    End Function

    Private Function CopyEnvironmentFiles(ByVal VeltaNoEnvironmentFolderPath As String) As Boolean
        Dim VeltaNoEnvironmentTempFilesPath As String = TempInstallFolderPath & cstStandardEnvronmentName
        ' Listed depth-first by ListEnvironmentFiles, so a folder's own files come before those of
        ' its subfolders.
        Dim StandardEnvironmentFiles As List(Of String) = ListEnvironmentFiles(VeltaNoEnvironmentTempFilesPath)

        ' Spreads 98 points of progress over every file. The +1 after
        ' extraction and the +1 after moving the program files make up the rest of 100. For
        ' example, 490 files give 0.2 per file. The setter never lets the total go
        ' above 100.
        Dim ValueProgressIncrement As Double = 98 / StandardEnvironmentFiles.Count

        ' Both flags come from CurrentInstalledVersion, which is set only in
        ' CreateProgramFilesVeltaNoFolder, so this step must run after it.
        IsVersionOlderThan1_1_39 = VersionIsOlderThanV1_1_39(CurrentInstalledVersion)
        IsVersionOlderThan1_2_27 = VersionIsOlderThanV1_2_27(CurrentInstalledVersion)

        Dim DestinationFilePath As String = ""
        Try
            For Each SourceFilePath As String In StandardEnvironmentFiles
                ' Swaps the temp folder prefix for the environments folder, so the Standard
                ' Environment subfolder and everything below it keeps its layout. For example,
                ' "C:\VeltaNo Temp install folder\Standard Environment\Catalogue\a" becomes
                ' "<environments>\Standard Environment\Catalogue\a".
                DestinationFilePath = SourceFilePath.Replace(TempInstallFolderPath, VeltaNoEnvironmentFolderPath)

                'We check if the file already exists
                If File.Exists(DestinationFilePath) = False Then
                    ' Creates any missing subfolders of the catalogue layout before the move.
                    Directory.CreateDirectory(Path.GetDirectoryName(DestinationFilePath))
                    File.Move(SourceFilePath, DestinationFilePath)
                Else
                    ' An existing file is kept unless the installed version is old enough for its
                    ' catalogue area. Errors in the replace are swallowed, so a locked file keeps
                    ' its old copy and the loop continues.
                    If ShouldOverWrite(DestinationFilePath) Then
                        Try
                            File.Delete(DestinationFilePath)
                            File.Move(SourceFilePath, DestinationFilePath)
                        Catch ex As Exception

                        End Try
                    End If
                End If

                ' Added for every file, including ones left in place, so the total reaches 98 at
                ' the end of the loop.
                ProgressValue += ValueProgressIncrement
            Next
        Catch ex As Exception
            ' DestinationFilePath still holds the file being handled when the exception was
            ' thrown, so the message names it.
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to copy environment file: '" & DestinationFilePath & "'" & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' The first true case wins. For example, a file under "work field classes\Rail" with 1.2.10
    ''' installed matches the first case and is replaced. With 1.2.30 installed, the first case
    ''' fails and the work class case needs a version older than 1.1.39, so it also fails and False
    ''' is returned. Any exception counts as keep.
    ''' </summary>
    Private Function ShouldOverWrite(ByVal DestinationFilePath As String) As Boolean
        Try
            Select Case True
                Case IsRailOrWireDuctPart(DestinationFilePath) AndAlso IsVersionOlderThan1_2_27
                    Return True
                Case IsWorkClassObject(DestinationFilePath) AndAlso IsVersionOlderThan1_1_39
                    Return True
                Case IsListItemObject(DestinationFilePath) AndAlso IsVersionOlderThan1_2_27
                    Return True
                Case IsMulticoreCableJunctionObject(DestinationFilePath) AndAlso IsVersionOlderThan1_2_27
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function IsListItemObject(ByVal DestinationFilePath As String) As Boolean
        ' Both sides are upper-cased, so the match ignores case and can hit anywhere in the path.
        If DestinationFilePath.ToUpper.Contains("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\List item".ToUpper) Then Return True
        Return False
    End Function

    Private Function IsMulticoreCableJunctionObject(ByVal DestinationFilePath As String) As Boolean
        If DestinationFilePath.ToUpper.Contains("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\opr\Multicore cable junction".ToUpper) Then Return True
        Return False
    End Function

    Private Function IsRailOrWireDuctPart(ByVal DestinationFilePath As String) As Boolean
        Select Case True
            ' No trailing backslash, so any folder or file whose name starts with "Rail" matches.
            ' The wire duct test below ends in a backslash and matches only items inside that
            ' folder.
            Case DestinationFilePath.ToUpper.Contains("\Catalogue\root class\work field classes\Rail".ToUpper())
                Return True
            Case DestinationFilePath.ToUpper.Contains("\Catalogue\root class\work field classes\Wire duct\".ToUpper())
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function IsWorkClassObject(ByVal DestinationFilePath As String) As Boolean
        ' This area contains the rail and wire duct paths as well. Those are caught first by the
        ' rail or wire duct case in ShouldOverWrite whenever the installed version is older than
        ' 1.2.27.
        If DestinationFilePath.Trim.ToUpper.Contains("\Catalogue\root class\work field classes".ToUpper) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Gives a list of environment files from a given folder, and recursively checks for folders within that folder.
    ''' </summary>
    ''' <param name="FolderPath"></param>
    ''' <param name="AlreadyListedFiles"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ListEnvironmentFiles(ByVal FolderPath As String, Optional ByVal AlreadyListedFiles As List(Of String) = Nothing) As List(Of String)
        ' The same list is passed down and returned at every level, so one list collects the whole
        ' tree. Missing folders or access errors throw to the caller.
        If AlreadyListedFiles Is Nothing Then AlreadyListedFiles = New List(Of String)

        AlreadyListedFiles.AddRange(Directory.GetFiles(FolderPath))

        Dim SubFolders() As String = Directory.GetDirectories(FolderPath)
        For Each SubFolderPath As String In SubFolders
            AlreadyListedFiles = ListEnvironmentFiles(SubFolderPath, AlreadyListedFiles)
        Next

        Return AlreadyListedFiles
    End Function

    ''' <summary>
    ''' Will create the folder where the settings file needs to be saved
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CreateSettingsFileFolder() As String
        ' WriteRegistryValues receives this path but does not read it, so a Nothing return here
        ' does not stop the registry step.
        Dim SettingsFolderPath As String

        SettingsFolderPath = AppDataFolderPath & cstAppDataVeltaNoFolderName
        Try
            Directory.CreateDirectory(SettingsFolderPath)
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to create folder '" & SettingsFolderPath & "'." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return Nothing
        End Try

        Return SettingsFolderPath
    End Function

    'NOT USED ANYMORE
    Private Function CopySettingsFile(ByVal SettingsFolderPath As String) As Boolean
        ' First copies the running executable into the settings folder as the uninstaller. Then,
        ' only if no settings file exists yet, it builds one from the template in the temp folder.
        Dim VeltaNoSettingsFilePath As String = SettingsFolderPath & cstVeltaNoSettingsFileName

        Try
            Dim CurrentProcessPath As String = Process.GetCurrentProcess.MainModule.FileName
            File.Copy(CurrentProcessPath, SettingsFolderPath & cstUninstallApplicationName, True)
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to install the VeltaNo uninstall application." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return False
        End Try

        If File.Exists(VeltaNoSettingsFilePath) Then Return True

        Dim TmpSettingsFile As FileStream = Nothing
        Dim SettingsFileContent As String = ""
        Try
            Dim VeltaNoNewSettingsFilePath As String = TempInstallFolderPath & cstVeltaNoSettingsFileName
            TmpSettingsFile = File.Open(VeltaNoNewSettingsFilePath, FileMode.Open)
            Dim Streamreader As New StreamReader(TmpSettingsFile)
            SettingsFileContent &= Streamreader.ReadToEnd()
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to install the VeltaNo settings file." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return False
        Finally
            If TmpSettingsFile IsNot Nothing Then TmpSettingsFile.Close()
        End Try

        ' Swaps the placeholder for the drive-root value held in UserDocumentsFolderPath.
        SettingsFileContent = SettingsFileContent.Replace(cstVeltaNoSettingsFileMyDocumentsKey, UserDocumentsFolderPath)

        Try
            TmpSettingsFile = File.Open(VeltaNoSettingsFilePath, FileMode.Create)
            Dim Bwriter As New BinaryWriter(TmpSettingsFile)
            ' BinaryWriter.Write of a Char array writes the encoded characters with no length
            ' prefix, so the file holds plain text.
            Bwriter.Write(SettingsFileContent.ToCharArray)
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to install the VeltaNo settings file." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return False
        Finally
            If TmpSettingsFile IsNot Nothing Then TmpSettingsFile.Close()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Creates two shortcuts through the Windows Script Host COM object, one in the common Start
    ''' Menu Programs folder and one on the common desktop. Both point at RenvaRen.exe in the given
    ''' folder. If the first fails, the second is not attempted.
    ''' </summary>
    Function CreateApplicationShortcuts(ByVal WorkingDirectory As String) As Boolean

        Dim shell As New IWshRuntimeLibrary.WshShell()

        Try
            Dim shortcutFolderStartMenu As String = CommonStartMenuFolderPath & cstProgramsStartMenuFolder
            ' Path.Combine plus ".lnk" gives "<Start Menu>\Programs\VeltaNo Electrical.lnk", the
            ' same path DeleteShortcuts removes.
            Dim shortcutStartMenu As IWshRuntimeLibrary.IWshShortcut = DirectCast(shell.CreateShortcut(Path.Combine(shortcutFolderStartMenu, cstApplicationName) & ".lnk"), IWshRuntimeLibrary.IWshShortcut)
            shortcutStartMenu.TargetPath = WorkingDirectory & cstRenvaRenExecutableFileName
            shortcutStartMenu.WorkingDirectory = WorkingDirectory
            shortcutStartMenu.Description = cstApplicationName
            shortcutStartMenu.Save()
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to create the VeltaNo Electrical start menu shortcut." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return False
        End Try

        Try
            Dim shortcutFolderPath As String = CommonDesktopFolderPath
            Dim shortcut As IWshRuntimeLibrary.IWshShortcut = DirectCast(shell.CreateShortcut(Path.Combine(shortcutFolderPath, cstApplicationName) & ".lnk"), IWshRuntimeLibrary.IWshShortcut)
            shortcut.TargetPath = WorkingDirectory & cstRenvaRenExecutableFileName
            shortcut.WorkingDirectory = WorkingDirectory
            shortcut.Description = cstApplicationName
            shortcut.Save()
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to create the VeltaNo Electrical start menu shortcut." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "Installation cancelled."
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Will write all the VeltaNo Electrical registry settings values files.
    ''' </summary>
    ''' <remarks></remarks>
    Private Function WriteRegistryValues(ByVal ProgramFilesVeltaNoFolderPath As String, ByVal SettingsFolderPath As String) As Boolean
        ' Registry.SetValue creates missing keys on the way. Writing under HKEY_LOCAL_MACHINE and
        ' HKEY_CLASSES_ROOT needs administrator rights, and any failure is caught once for all the
        ' writes.
        Try
            Dim HKLM As String = "HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall"
            Dim AppGuid As String = "{" & cstRenvaRenGUID.ToUpper & "}"
            Dim HKLMPattern As String = HKLM & "\" & AppGuid

            'We fill all the windows registry values that will be needed
            Registry.SetValue(HKLMPattern, "DisplayName", cstApplicationName)
            Registry.SetValue(HKLMPattern, "DisplayVersion", My.Application.Info.Version)
            Registry.SetValue(HKLMPattern, "Publisher", "VeltaNo Systems")
            ' Written as yyyy-MM-dd text from today's date.
            Registry.SetValue(HKLMPattern, "InstallDate", Format(System.DateTime.Today, "yyyy-MM-dd"))
            Registry.SetValue(HKLMPattern, "InstallSource", ProgramFilesVeltaNoFolderPath & "\")
            Registry.SetValue(HKLMPattern, "InstallLocation", ProgramFilesVeltaNoFolderPath & cstRenvaRenExecutableFileName)
            ' The path of the uninstaller copy placed by CopyApplicationFiles. The leading space
            ' in cstUninstallCommandLineArgument separates the argument from the executable path.
            Registry.SetValue(HKLMPattern, "UninstallString", CommonAppDataFolderPath & "\VeltaNoUninstall.exe" & cstUninstallCommandLineArgument)
            Registry.SetValue(HKLMPattern, "DisplayIcon", ProgramFilesVeltaNoFolderPath & cstRenvaRenExecutableFileName)

            'We add a line for the veltano file so that it can be used directly with the VeltaNo Electrical application
            My.Computer.Registry.ClassesRoot.CreateSubKey(".VeltaNoFile").SetValue("", "VeltaNoFile", RegistryValueKind.String)
            ' The quoted %l passes the path of the opened file to RenvaRen.exe as its argument.
            My.Computer.Registry.ClassesRoot.CreateSubKey("VeltaNoFile\shell\open\command").SetValue("", ProgramFilesVeltaNoFolderPath & "\RenvaRen.exe " & """%l"" ", RegistryValueKind.String)

            'We add a line for the VeltaNoPackage so that it can be used directly with the VeltaNo Electrical application
            My.Computer.Registry.ClassesRoot.CreateSubKey(".VeltaNoPackage").SetValue("", "VeltaNoPackage", RegistryValueKind.String)
            My.Computer.Registry.ClassesRoot.CreateSubKey("VeltaNoPackage\shell\open\command").SetValue("", ProgramFilesVeltaNoFolderPath & "\RenvaRen.exe " & """%l"" ", RegistryValueKind.String)
            ' Gives package files the icon that CopyApplicationFiles moved into the program
            ' folder.
            My.Computer.Registry.ClassesRoot.CreateSubKey("VeltaNoPackage\DefaultIcon").SetValue("", ProgramFilesVeltaNoFolderPath & cstVeltaNoPackageLogoFileName, RegistryValueKind.String)


            ' Sent last, so Explorer reloads the associations after every key above exists.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then SHChangeNotify(SHCNE_ASSOCCHANGED, SHCNF_IDLIST, Nothing, Nothing)
        Catch ex As Exception
            InstallErrorOccured = True
            ErrorMessage = "An error occured trying to write to the windows registry." & vbNewLine & vbNewLine & "Error detail: " & ex.Message & vbNewLine & vbNewLine & "The application was installed correctly, but Windows might not be able to uninstall it through the control panel."
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Each step below swallows its own errors, so a locked file or missing key does not stop the
    ''' steps after it. If VeltaNo Electrical is running, End quits the process before anything is
    ''' deleted.
    ''' </summary>
    Sub StartUninstall()
        'We verify if the VeltaNo Electrical application is running
        If CheckIfRenvaRenProcessIsRunning() Then End

        ' Loads the embedded font just as the install does. The result is not checked.
        InstallFontsForInstall()


        'We delete the application folder
        DeleteVeltaNoApplicationFolder()

        ' The settings file and environments are removed only when the caller asks. The program
        ' folder, registry entry and shortcuts are removed either way.
        If WithEnvironmentAndSttings = True Then
            DeleteSettings()

            'We delete the environment folder only if the user chose to delete it
            DeleteEnvironmentFolder()
        End If


        'We delete all the VeltaNo Application related registry values
        DeleteUninstallRegistryValues()

        DeleteShortcuts()
    End Sub

    Function CheckIfRenvaRenProcessIsRunning() As Boolean
        ' An array of processes. Any count above zero blocks the uninstall after the message is
        ' shown.
        Dim VeltaNoProcess() As Process = GetRenvaRenProcesses()

        If VeltaNoProcess.Count > 0 Then
            MessageBox.Show("VeltaNo Electrical is currently running.  You will need to close i first before running the uninstall application.", "VeltaNo Electrical Uninstall", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return True
        End If

        Return False
    End Function

    Private Sub DeleteVeltaNoApplicationFolder()
        Dim ProgaramFilesVeltaNoFolderPath As String = ""
        Try
            ProgaramFilesVeltaNoFolderPath = ProgramFilesFolderPath & cstProgarmFilesRenvaRenFolderName
            ' A recursive delete of the program folder. A missing folder or locked file throws,
            ' and the error is ignored.
            Directory.Delete(ProgaramFilesVeltaNoFolderPath, True)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DeleteSettings()
        Dim SettingsFolderPath As String = ""
        Try
            ' This is the same file CheckForExistingEnvironmentFolder reads: AppData, then
            ' cstAppDataVeltaNoFolderName, then cstVeltaNoSettingsFileName.
            SettingsFolderPath = AppDataFolderPath & "\VeltaNo\VeltaNo Electrical.config"
            File.Delete(SettingsFolderPath)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Will delete the VeltaNo environments folder from the MyDocuments folder of the specific user
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DeleteEnvironmentFolder()
        Dim VeltaNoEnvironmentsFolderPath As String = ""
        Try
            ' Deletes only the drive-root default folder. An environments folder saved at another
            ' path in the settings file is left in place.
            VeltaNoEnvironmentsFolderPath = UserDocumentsFolderPath & cstVeltaNoEnvironementsFolderName
            Directory.Delete(VeltaNoEnvironmentsFolderPath, True)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the Uninstall key through LocalMachine, so the path has no "HKEY_LOCAL_MACHINE" prefix
    ''' here, unlike the one used in WriteRegistryValues. The key is deleted without its subkeys,
    ''' and errors are ignored, so the result is True whatever happens.
    ''' </summary>
    Private Function DeleteUninstallRegistryValues() As Boolean
        Dim HKLM As String = ""
        Try
            HKLM = "Software\Microsoft\Windows\CurrentVersion\Uninstall"

            Dim AppGuid As String = "{" & cstRenvaRenGUID.ToUpper & "}"
            Dim HKLMPattern As String = HKLM & "\" & AppGuid

            My.Computer.Registry.LocalMachine.DeleteSubKey(HKLMPattern)
        Catch ex As Exception

        End Try

        Return True
    End Function

    Private Sub DeleteShortcuts()
        Try
            ' These hard-coded paths must match the names CreateApplicationShortcuts builds from
            ' cstProgramsStartMenuFolder and cstApplicationName.
            Dim startMenuShortcutPath As String = CommonStartMenuFolderPath & "\Programs\VeltaNo Electrical.lnk"
            If File.Exists(startMenuShortcutPath) Then File.Delete(startMenuShortcutPath)
        Catch ex As Exception

        End Try

        Try
            Dim shortcutFolderPath As String = CommonDesktopFolderPath & "\VeltaNo Electrical.lnk"
            If File.Exists(shortcutFolderPath) Then File.Delete(shortcutFolderPath)
        Catch ex As Exception

        End Try
    End Sub

    Sub StartRenvaRen(ByVal ProgaramFilesVeltaNoFolderPath As String)
        ' DirectorySeparatorChar is a backslash on Windows, so the replace leaves the path
        ' unchanged there.
        System.Diagnostics.Process.Start((ProgaramFilesVeltaNoFolderPath & cstRenvaRenExecutableFileName).Replace("\"c, IO.Path.DirectorySeparatorChar))
    End Sub

    Private Function GetMainDrive() As String
        ' The first two characters of the system folder path, for example "C:\Windows\system32"
        ' gives "C:".
        Return Mid(Environment.GetFolderPath(SpecialFolder.System), 1, 2)
    End Function

    Private Sub DeleteTempInstallFolderPath()
        Try
            ' A recursive delete of the temp install folder, with errors ignored.
            Directory.Delete(TempInstallFolderPath, True)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Compares the first three dot-separated parts as integers, from left to right. For example,
    ''' "1.1.5" gives 1 = 1, 1 = 1, 5 &lt; 39, so True; "1.10.0" gives 10 &gt; 1 at the second part,
    ''' so False. "" means no earlier install and returns False.
    ''' </summary>
    Private Function VersionIsOlderThanV1_1_39(ByVal SourceVersion As String) As Boolean
        If SourceVersion.Trim = "" Then Return False

        Dim SourceVersionParts() As String = SourceVersion.Split(".")
        Dim DestinationVersionParts() As String = "1.1.39".Split(".")

        For i As Integer = 0 To 2
            Select Case True
                Case CInt(SourceVersionParts(i)) > CInt(DestinationVersionParts(i))
                    Return False
                Case CInt(SourceVersionParts(i)) < CInt(DestinationVersionParts(i))
                    Return True
                Case i = 2
                    Return False
            End Select
        Next
    End Function

    ''' <summary>
    ''' Uses the same three-part numeric comparison as VersionIsOlderThanV1_1_39, against 1.2.27. Any
    ''' version older than 1.1.39 is also older than 1.2.27.
    ''' </summary>
    Private Function VersionIsOlderThanV1_2_27(ByVal SourceVersion As String) As Boolean
        If SourceVersion.Trim = "" Then Return False

        ' For example, "1.2.26" returns True and "1.2.27" or "1.3.0" returns False.
        Dim SourceVersionParts() As String = SourceVersion.Split(".")
        Dim DestinationVersionParts() As String = "1.2.27".Split(".")

        For i As Integer = 0 To 2
            Select Case True
                Case CInt(SourceVersionParts(i)) > CInt(DestinationVersionParts(i))
                    Return False
                Case CInt(SourceVersionParts(i)) < CInt(DestinationVersionParts(i))
                    Return True
                Case i = 2
                    Return False
            End Select
        Next
    End Function

    ''' <summary>
    ''' Checks, in a fixed order, the files CopyApplicationFiles moves by name, using the .TTF font
    ''' names. It returns False at the first missing one or on any exception. Files moved by
    ''' MoveOtherApplicationFiles are not checked.
    ''' </summary>
    Function AreAllSystemFilesCopied() As Boolean
        Try
            Select Case True
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstRenvaRenExecutableFileName)
                    Return False
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstElviNoFileName)
                    Return False
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstGalveLixFileName)
                    Return False
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstRenvaRenExecutableAddOnFileName)
                    Return False
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstRenvaRenExecutableViewerFileName)
                    Return False
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstInputDialogLibraryFileName)
                    Return False
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstVeltaNoPackageLogoFileName)
                    Return False
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstEurostileFontNameStandard)
                    Return False
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstEurostileFontNameBold)
                    Return False
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstWWCadLibraryFileName)
                    Return False
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstWWLibraryFileName)
                    Return False
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstWWLicenseLibraryFileName)
                    Return False
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstVeltaNoRestarterFileName)
                    Return False
                Case Not File.Exists(ProgaramFilesVeltaNoFolderPath + cstRenvaRenConfigFileName)
                    Return False
                Case Else
                    Return True
            End Select
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the last folder name of each profile's ProfileImagePath from the machine ProfileList
    ''' key as the user name, for example "C:\Users\Admin" gives "Admin". It then adds "Guest" if
    ''' absent and returns the list sorted.
    ''' </summary>
    Private Function GetUsersNames() As List(Of String)
        Dim UserList As New List(Of String)

        Dim profileList As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\ProfileList")

        For Each Name As String In profileList.GetSubKeyNames()
            Using profile As RegistryKey = profileList.OpenSubKey(Name)
                Dim ProfileImagePath As String = DirectCast(profile.GetValue("ProfileImagePath"), String)
                Dim UserName As String = Path.GetFileNameWithoutExtension(ProfileImagePath)

                UserList.Add(UserName)
            End Using
        Next

        If Not UserList.Contains("Guest") Then
            UserList.Add("Guest")
        End If

        UserList.Sort()

        Return UserList
    End Function

    Private Function GetIECurrentVersion() As String
        Dim MainKeyValue As Object
        ' Prefers svcUpdateVersion and falls back to Version when that value is missing.
        MainKeyValue = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Internet Explorer").GetValue("svcUpdateVersion")
        If MainKeyValue Is Nothing Then MainKeyValue = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Internet Explorer").GetValue("Version")

        If Not MainKeyValue Is Nothing Then
            ' Keeps the text before the first dot, for example "11.0.9600" gives "11". A value
            ' with no dot makes Substring throw.
            Return MainKeyValue.ToString.Substring(0, MainKeyValue.ToString.IndexOf("."c))
        Else
            ' Thrown when neither value exists. SetIEEmulationMode catches it and skips the
            ' emulation setting.
            Throw New Exception("Sam, you got something going very wrong into your registry")
        End If
    End Function

    Private Function GetIEEmulationCode(ByVal IECurrentVersion As String) As Integer
        ' For example, "10" gives 10001, "12" gives 11001, and "6" throws. Text that is not a
        ' number makes CInt throw.
        If IECurrentVersion Is Nothing OrElse IECurrentVersion.Trim = "" Then Return 0

        Select Case IECurrentVersion
            Case "7"
                Return 7000
            Case "8"
                Return 8888
            Case "9"
                Return 9999
            Case "10"
                Return 10001
            Case Else
                If CInt(IECurrentVersion) >= 11 Then
                    Return 11001
                Else
                    Throw New Exception("IE Version not supported")
                End If
        End Select

    End Function

    ''' <summary>
    ''' The stuff here is actually doing it...
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetIEEmulationMode()
        Try
            Dim EmulationCode As Integer = GetIEEmulationCode(GetIECurrentVersion())
            Dim VeltanoAppName As String = My.Application.Info.AssemblyName
            Dim keyPath As String = "HKEY_LOCAL_MACHINE\"
            Dim subKey As String = "Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION"
            ' CStr of a missing value gives Nothing, which leads to the write.
            Dim value As String = CStr(Registry.GetValue(keyPath & subKey, VeltanoAppName & ".exe", Nothing))
            ' Writes only when the value is missing or different. A stored value that is not a
            ' number makes CInt throw, and that exception is swallowed, so nothing is written.
            If value Is Nothing OrElse CInt(value) <> EmulationCode Then
                Registry.SetValue(keyPath & subKey, VeltanoAppName & ".exe", EmulationCode)
                Registry.SetValue(keyPath & subKey, VeltanoAppName & ".vshost.exe", EmulationCode)
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
