Imports System.IO.Packaging
Imports System.Resources
Imports BelteVel

''' <summary>
''' Install and uninstall on this machine, where the Windows host stand-in
''' (stubs/WindowsHost/setup, run first) puts Program Files, the desktop and the start menu.
''' One class, so the tests run one after the other.
''' </summary>
Public Class InstallTests

    Private Const cstUninstallKey As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\{1D573F58-FA63-4450-9212-2C330F06463F}"

    Shared Sub New()
        Dim Setup As String = Path.Combine(Path.GetDirectoryName(GetType(InstallTests).Assembly.Location), "../../../../../stubs/WindowsHost/setup")
        Using HostSetup As Process = Process.Start(New ProcessStartInfo("bash", """" & Path.GetFullPath(Setup) & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            HostSetup.StandardOutput.ReadToEnd()
            HostSetup.WaitForExit()
        End Using
        ' A user of its own, so no earlier settings file chooses another environments folder.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), "BelteVel.Tests-" & Guid.NewGuid.ToString))
    End Sub

    Private Shared ReadOnly Property ProgramFolderPath As String
        Get
            Return CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion", "ProgramFilesDir", "")) & "\VeltaNo Electrical"
        End Get
    End Property

    ''' <summary>
    ''' The default environments folder: the root of the main drive, which Mono gives as "".
    ''' </summary>
    Private Shared ReadOnly Property StandardEnvironmentPath As String
        Get
            Return Mid(Environment.GetFolderPath(Environment.SpecialFolder.System), 1, 2) & "\VeltaNo Environments\Standard Environment"
        End Get
    End Property

    Private Shared Function IsRegistered() As Boolean
        Using UninstallKey As RegistryKey = Registry.LocalMachine.OpenSubKey(cstUninstallKey)
            Return UninstallKey IsNot Nothing AndAlso CStr(UninstallKey.GetValue("DisplayName")) = "VeltaNo Electrical"
        End Using
    End Function

    ''' <summary>
    ''' The program files the installer's package holds, under their installed names.
    ''' </summary>
    Private Shared Function GetPackagedProgramFiles() As List(Of String)
        Dim Resources As New ResourceManager("BelteVel.Resources", GetType(VeltaNoInstallProcess).Assembly)
        Dim PackageFilePath As String = Path.GetTempFileName()
        File.WriteAllBytes(PackageFilePath, DirectCast(Resources.GetObject("FilesToInstall"), Byte()))
        Try
            Using Opc As Package = Package.Open(PackageFilePath, FileMode.Open, FileAccess.Read)
                Return Opc.GetParts().
                    Select(Function(Part) Uri.UnescapeDataString(Part.Uri.OriginalString).TrimStart("/"c)).
                    Where(Function(Name) Not Name.StartsWith("Standard Environment/")).
                    Select(Function(Name) If(Name.EndsWith(".tmp"), Path.GetFileNameWithoutExtension(Name) & ".TTF", Name)).
                    ToList()
            End Using
        Finally
            File.Delete(PackageFilePath)
        End Try
    End Function

    <Fact>
    Public Sub InstallPutsProgramEnvironmentAndUninstallEntryInPlaceAndUninstallRemovesThem()
        Dim Install As New VeltaNoInstallProcess(True)
        Install.StartInstall()

        Assert.False(Install.InstallErrorOccured, Install.ErrorMessage)
        Assert.True(Install.AreAllSystemFilesCopied(), "a program file is missing in " & Install.ProgaramFilesVeltaNoFolderPath)
        For Each ProgramFile As String In GetPackagedProgramFiles()
            Assert.True(File.Exists(ProgramFolderPath & "\" & ProgramFile), ProgramFile & " is not installed")
        Next
        Assert.True(File.Exists(StandardEnvironmentPath & "\EnvironmentStructure.VeltaNoFile"), "no Standard Environment")
        Assert.True(IsRegistered(), "no uninstall entry")

        ' A running RenvaRen makes the uninstall refuse in a message box (and end): close it.
        Dim Watching As Boolean = True
        Dim Watcher As New Threading.Thread(Sub()
                                                While Watching
                                                    Xdotool("search --name ""^VeltaNo Electrical Uninstall$"" windowfocus --sync key Return", False)
                                                    Threading.Thread.Sleep(500)
                                                End While
                                            End Sub) With {.IsBackground = True}
        Watcher.Start()
        Dim Uninstall As New VeltaNoInstallProcess(True) With {.WithEnvironmentAndSttings = True}
        Uninstall.StartUninstall()
        Watching = False

        Assert.False(Directory.Exists(ProgramFolderPath), "the program folder is left")
        Assert.False(Directory.Exists(StandardEnvironmentPath), "the Standard Environment is left")
        Assert.False(IsRegistered(), "the uninstall entry is left")
    End Sub

    ''' <summary>
    ''' The installer runs as a user starts it; Escape on its licence agreement declines.
    ''' </summary>
    <Fact>
    Public Sub DecliningTheLicenceAgreementInstallsNothing()
        Dim ProgramFolderWritten As Date = Directory.GetLastWriteTimeUtc(ProgramFolderPath)
        Dim WasRegistered As Boolean = IsRegistered()

        Using Installer As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(VeltaNoInstallProcess).Assembly.Location & """") With {.UseShellExecute = False})
            Try
                Dim Window As String = Xdotool("search --sync --onlyvisible --name ""^VeltaNo Electrical End user licence agreement$""").Split(ChrW(10))(0)
                Xdotool("windowfocus --sync " & Window & " key Escape")
                Assert.True(Installer.WaitForExit(30000), "the installer did not end")
            Finally
                If Not Installer.HasExited Then Installer.Kill()
            End Try
        End Using

        Assert.Equal(ProgramFolderWritten, Directory.GetLastWriteTimeUtc(ProgramFolderPath))
        Assert.Equal(WasRegistered, IsRegistered())
    End Sub

    ''' <summary>
    ''' A user whose settings name an environments folder agrees and installs; Yes to starting the
    ''' application starts the installed program, which ends in its licence refusal.
    ''' </summary>
    <Fact>
    Public Sub YesAfterInstallStartsTheInstalledProgram()
        Dim UserFolder As String = Path.Combine(Path.GetTempPath(), "BelteVel.Tests-" & Guid.NewGuid.ToString)
        Directory.CreateDirectory(Path.Combine(UserFolder, "Environments"))
        Directory.CreateDirectory(Path.Combine(UserFolder, "VeltaNo"))
        File.WriteAllText(Path.Combine(UserFolder, "VeltaNo", "VeltaNo Electrical.config"), "<Settings><Setting><Name>Current Environments Path</Name><Value>" & Path.Combine(UserFolder, "Environments") & "</Value></Setting></Settings>")
        Dim StartInfo As New ProcessStartInfo("mono", """" & GetType(VeltaNoInstallProcess).Assembly.Location & """") With {.UseShellExecute = False}
        StartInfo.EnvironmentVariables("XDG_CONFIG_HOME") = UserFolder

        Using Installer As Process = Process.Start(StartInfo)
            Try
                ' Agree, Yes, then the installed program's licence refusal, answered: the program quits.
                ' The key goes on its own to the focused window: aimed at a window that closes on
                ' the press, its release is lost and the key repeats into the next window.
                For Each Title As String In {"VeltaNo Electrical End user licence agreement", "VeltaNo Electrical install", "VeltaNo"}
                    Xdotool("search --sync --onlyvisible --name ""^" & Title & "$"" windowfocus --sync")
                    Xdotool("key Return")
                Next
                Assert.True(Installer.WaitForExit(30000), "the installer did not end")
            Finally
                If Not Installer.HasExited Then Installer.Kill()
                Directory.Delete(UserFolder, True)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The uninstaller's question, as a user answers it: a right click on OK leaves it open; Tab
    ''' to OK and Space confirm the uninstall.
    ''' </summary>
    <Fact>
    Public Sub OnlyAPressOfOKConfirmsTheUninstall()
        Using Question As New VeltaNoUninstallForm
            Dim RightClickLeftItOpen As Boolean = False
            Dim User As New Threading.Thread(Sub()
                                                 Dim Window As String = Xdotool("search --sync --onlyvisible --name ""^VeltaNoUninstallForm$""", False).Split(ChrW(10))(0)
                                                 ' The OK button lies at 301,162 (106 x 34) in the window.
                                                 Xdotool("mousemove --window " & Window & " 354 179 click 3", False)
                                                 Threading.Thread.Sleep(2000)
                                                 RightClickLeftItOpen = Xdotool("search --onlyvisible --name ""^VeltaNoUninstallForm$""", False) = Window
                                                 Xdotool("windowfocus --sync " & Window & " key Tab space", False)
                                                 ' Left open, it is cancelled with Escape, so no test waits on it.
                                                 Threading.Thread.Sleep(2000)
                                                 If Xdotool("search --onlyvisible --name ""^VeltaNoUninstallForm$""", False) = Window Then Xdotool("windowfocus --sync " & Window & " key Escape", False)
                                             End Sub) With {.IsBackground = True}
            User.Start()
            Question.ShowDialog()
            User.Join()

            Assert.True(RightClickLeftItOpen, "a right click on OK answered the question")
            Assert.False(Question.CancelClicked, "Tab and Space on OK did not confirm")
        End Using
    End Sub

    Private Shared Function Xdotool(ByVal Arguments As String, Optional ByVal MustSucceed As Boolean = True) As String
        ' A window that closes while xdotool walks the window tree ends it with BadWindow: a command
        ' that must succeed is run again, up to three times.
        For Attempt As Integer = 1 To 3
            Using Tool As Process = Process.Start(New ProcessStartInfo("timeout", "30 xdotool " & Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
                Dim Output As String = Tool.StandardOutput.ReadToEnd()
                Tool.WaitForExit()
                If Tool.ExitCode = 0 OrElse Not MustSucceed Then Return Output.Trim
            End Using
        Next
        Assert.True(False, "xdotool " & Arguments & " failed")
        Return ""
    End Function

End Class
