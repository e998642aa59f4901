Imports ElviNo

''' <summary>
''' WriteStandardEnvironment FOLDER (run under Xvfb): creates FOLDER/Standard Environment with the
''' kernel's own environment creation (VeltaNoSession.CreateEnvironment: the environment's default
''' settings, class structure, structure file, icons and images folders) and its content
''' (VeltaNoStandardEnvironment.Fill). The installer moves that folder into the user's environments
''' folder; the program itself never creates one.
''' </summary>
Module WriteStandardEnvironment

    Private Const cstStandardEnvironmentName As String = "Standard Environment"

    Function Main(ByVal Arguments() As String) As Integer
        Dim EnvironmentsPath As String = Path.GetFullPath(Arguments(0)).TrimEnd(Path.DirectorySeparatorChar)
        Directory.CreateDirectory(EnvironmentsPath)

        ' A user of its own, with no settings yet, so that nothing of the one who builds is read.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), "WriteStandardEnvironment-" & Guid.NewGuid.ToString))

        ' With no environment anywhere yet, the session's start asks where the environments are
        ' (a message, then a folder dialog): both are closed, as a user cancelling would, and the
        ' start stops there, before the licence check. The warning on changing the environments
        ' path is closed the same way, which keeps the new path.
        Dim Closer As New Timer With {.Interval = 200}
        AddHandler Closer.Tick, Sub()
                                    For Each OpenForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        If OpenForm.Modal Then OpenForm.Close()
                                    Next
                                End Sub
        Closer.Start()
        Dim Session As New VeltaNoSession(False, False, "")
        Session.CurrentEnvironmentsPath = EnvironmentsPath
        Dim StandardEnvironment As VeltaNoEnvironment = Session.CreateEnvironment(cstStandardEnvironmentName, True)
        If Not StandardEnvironment.CreationError Then VeltaNoStandardEnvironment.Fill(StandardEnvironment)
        Closer.Stop()
        If StandardEnvironment.CreationError OrElse Not VeltaNoEnvironment.IsEnvironmentFolder(Path.Combine(EnvironmentsPath, cstStandardEnvironmentName), False) Then
            Console.Error.WriteLine("The Standard Environment could not be created in " & EnvironmentsPath)
            Return 1
        End If
        Return 0
    End Function

End Module
