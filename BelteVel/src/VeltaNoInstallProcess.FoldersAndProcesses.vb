Imports System.IO
Imports Microsoft.Win32
Imports System.Environment

Partial Public Class VeltaNoInstallProcess

    ''' <summary>
    ''' The folder as the system gives it. Outside Windows (Mono) ProgramFiles, CommonDesktopDirectory
    ''' and CommonStartMenu come back empty: they are then read where Windows keeps them in the
    ''' registry, which the Windows host stand-in (stubs/WindowsHost/setup) fills on this machine.
    ''' </summary>
    Private Shared Function GetHostFolderPath(ByVal Folder As SpecialFolder) As String
        Dim FolderPath As String = Environment.GetFolderPath(Folder)
        If FolderPath <> "" Then Return FolderPath

        Const cstCurrentVersionKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion"
        Select Case Folder
            Case SpecialFolder.ProgramFiles
                Return CStr(Registry.GetValue(cstCurrentVersionKey, "ProgramFilesDir", ""))
            Case SpecialFolder.CommonDesktopDirectory
                Return CStr(Registry.GetValue(cstCurrentVersionKey & "\Explorer\Shell Folders", "Common Desktop", ""))
            Case SpecialFolder.CommonStartMenu
                Return CStr(Registry.GetValue(cstCurrentVersionKey & "\Explorer\Shell Folders", "Common Start Menu", ""))
        End Select

        Return FolderPath
    End Function

    ''' <summary>
    ''' Moves the files the package holds beside the ones CopyApplicationFiles names (the libraries
    ''' the build puts beside RenvaRen.exe), and their folders except the Standard Environment,
    ''' into the program folder.
    ''' </summary>
    Private Sub MoveOtherApplicationFiles(ByVal TempInstallationFolderPath As String, ByVal ProgramFilesVeltaNoFolderPath As String)
        For Each FilePath As String In Directory.GetFiles(TempInstallationFolderPath)
            File.Move(FilePath, ProgramFilesVeltaNoFolderPath & "\" & Path.GetFileName(FilePath))
        Next

        For Each FolderPath As String In Directory.GetDirectories(TempInstallationFolderPath)
            If Path.GetFileName(FolderPath) = cstStandardEnvronmentName.TrimStart("\"c) Then Continue For
            Directory.Move(FolderPath, ProgramFilesVeltaNoFolderPath & "\" & Path.GetFileName(FolderPath))
        Next
    End Sub

    ''' <summary>
    ''' The running RenvaRen processes. Under Mono a program runs as a "mono" process, so the name
    ''' matches none: there the processes whose command line runs RenvaRen.exe count too.
    ''' </summary>
    Private Shared Function GetRenvaRenProcesses() As Process()
        Dim RenvaRenProcesses As New List(Of Process)(Process.GetProcessesByName("RenvaRen", My.Computer.Name))

        For Each CurrentProcess As Process In Process.GetProcesses()
            Try
                Dim CommandLine() As String = File.ReadAllText("/proc/" & CurrentProcess.Id & "/cmdline").Split(ChrW(0))
                If CommandLine.Any(Function(Argument) Path.GetFileName(Argument.Replace("\"c, "/"c)).Equals("RenvaRen.exe", StringComparison.OrdinalIgnoreCase)) Then
                    RenvaRenProcesses.Add(CurrentProcess)
                End If
            Catch ex As Exception
                ' No /proc (Windows), or the process has ended meanwhile.
            End Try
        Next

        Return RenvaRenProcesses.ToArray
    End Function

End Class
