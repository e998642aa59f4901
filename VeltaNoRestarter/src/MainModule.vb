''' <summary>
''' Waits until VeltaNo Electrical (RenvaRen) has ended, then starts RenvaRen.exe from this
''' program's own folder.
''' </summary>
Module MainModule

    Private Const cstRenvaRenExecutableFileName As String = "RenvaRen.exe"

    Sub Main()
        ' Looked for again every half second: under Mono, WaitForExit does not wait for a process
        ' this one did not start.
        While Process.GetProcesses().Any(AddressOf IsRenvaRen)
            Threading.Thread.Sleep(500)
        End While
        Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, cstRenvaRenExecutableFileName))
    End Sub

    ''' <summary>
    ''' RenvaRen runs under its own name on Windows; under Mono the process is mono, and RenvaRen.exe
    ''' is one of the arguments of its command line.
    ''' </summary>
    Private Function IsRenvaRen(CurrentProcess As Process) As Boolean
        Try
            If CurrentProcess.ProcessName = Path.GetFileNameWithoutExtension(cstRenvaRenExecutableFileName) Then Return True
            Dim CommandLineFile As String = "/proc/" & CurrentProcess.Id & "/cmdline"
            If Not File.Exists(CommandLineFile) Then Return False
            Return File.ReadAllText(CommandLineFile).Split(ChrW(0)).Any(Function(Argument) Path.GetFileName(Argument) = cstRenvaRenExecutableFileName)
        Catch ex As Exception
            ' The process ended while it was looked at.
            Return False
        End Try
    End Function

End Module
