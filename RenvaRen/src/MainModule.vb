Imports System.Threading.Thread
Imports System.Windows.Forms
Imports System.Threading

Imports ElviNo.VeltaNoGlobalStuff

Imports GalveLix

''' <summary>
''' The splash screen field is created when the module is first used, so the install check and
''' session creation in its constructor run at that point.
''' </summary>
Module MainModule 

#Region "Constants"

    'Command line arguments looked for
    Private Const cstUninstallCommandLineArgument As String = "/Uninstall"

    'Other temporary names
    Private Const cstTempUninstallFolderName As String = "VeltaNo Uninstall"
    Private Const cstUninstallApplicationName As String = "\VeltaNoUninstall.exe"

#End Region 'Constants

#Region "Class Global Variables"

    'Session
    Private WithEvents _Session As ElviNo.VeltaNoSession

    'Splash screen timer
    Private WithEvents _Timer As New System.Windows.Forms.Timer

    'Splash screen
    Private _SplashScreen As New VeltaNoSplashScreen

    'Threading variables
    Private _Thread1 As System.Threading.Thread

#End Region 'Class Global Variables

#Region "Public centeralised parameters to access thread-protected global variables"

#End Region 'Public centeralised parameters to access thread-protected global variables

#Region "Class methods"
    Public Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hwnd As Integer) As Integer

    Private Sub GetExistingRenvaRenProcess()
        Dim NumberOfProcessesRunning As Integer = 0

        'Get the process list according to the address of the main (start-up) module
        For Each ProcessInVeltaNoProcessList As Process In Process.GetProcessesByName("RenvaRen")
            ' The count includes this process, so only a count above one means another instance is
            ' running.
            NumberOfProcessesRunning += 1
        Next

        If NumberOfProcessesRunning > 1 Then
            MessageBox.Show("Another instance of VeltaNo Electrical is already running.", _
                            "VeltaNo Elecrical", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End
        End If
    End Sub

    ''' <summary>
    ''' Close the program if the session is closed.  This should be replaced by showing the splash screen
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub _Session_SessionExit() Handles _Session.SessionExit
        ' Raised by the session when it exits. Application.Exit closes all open forms and ends the
        ' message loops.
        Application.Exit()
    End Sub

#End Region 'Class Methods 

End Module
