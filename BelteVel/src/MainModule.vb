' Runs the installer. The first command-line argument chooses between uninstalling and installing.
' Each path shows a progress form whose work runs on the thread held in _InstallThread, while the
' UI thread pumps messages until that thread ends. Installation first asks for EULA acceptance. It
' then checks the process results for a data-format warning, missing system files or errors before
' offering to launch the installed application. A Yes to the format warning reruns the whole
' install with the EULA skipped and the warning overridden.
Imports System.Reflection
Imports System.Threading


Module MainModule
    Private _InstallForm As VeltaNoInstallForm
    Private _InstallThread As Thread


    Sub Main()



        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)


        If My.Application.CommandLineArgs.Count > 0 Then
            ' Both sides are trimmed and upper-cased, so /uninstall in any letter case matches,
            ' and Trim removes the literal's leading space.
            If My.Application.CommandLineArgs(0).Trim.ToUpper = " /Uninstall".Trim.ToUpper Then
                VeltaNoInstallProcess.Uninstalling = True
            End If
        End If

        Select Case VeltaNoInstallProcess.Uninstalling
            Case True
                StartUninstall()
            Case Else
                StartInstall()
        End Select


    End Sub

    Private Sub StartUninstall()

        ' No all-users choice and no version override are passed. The polling loop below needs
        ' _InstallThread to be assigned and started once the form is constructed.
        _InstallForm = New VeltaNoInstallForm(_InstallThread, False, False)
        _InstallForm.Show()

        Application.DoEvents()

        ' Joining the thread would freeze the form, so the UI thread polls every 100 ms and pumps
        ' messages between checks.
        Do
            Application.DoEvents()
            Thread.Sleep(100)
            If Not _InstallThread.IsAlive Then Exit Do
        Loop

        MessageBox.Show("VeltaNo Electrical uninstalled successfully.", "VeltaNo Electrical uninstall", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    Private Sub StartInstall(Optional ByVal InstallEvenIfFileVersionChange As Boolean = False)

        Dim EULAForm As VeltaNoEULAForm

        EULAForm = New VeltaNoEULAForm

        ' On the rerun after the format warning, the EULA is skipped. EULAForm is still created so
        ' its all-users checkbox can be read below, but it then holds its designer default.
        If InstallEvenIfFileVersionChange = False Then
            EULAForm.ShowDialog()

            ' End terminates the process at once when the EULA is cancelled.
            If EULAForm.CancelClicked Then End
        End If

        _InstallForm = New VeltaNoInstallForm(_InstallThread, EULAForm.InstallForAllUsersCheckBox.Checked, InstallEvenIfFileVersionChange)
        _InstallForm.Show()


        Do
            Application.DoEvents()
            Thread.Sleep(100)

            If _InstallThread.IsAlive = False Then
                Exit Do
            End If
        Loop

        _InstallForm.Hide()

        If _InstallForm.InstallProcess.DisplayFileVersionChangeWarning Then
            Dim WarningMessage As String
            Dim MSGBOX As VeltaNoMessageBox

            WarningMessage = "<p><strong>Important Notice About Compatibility</strong></p>" & _
                             "<p>This new version of the application requires an update to your data files.  After the update, these files will no longer be compatible with previous versions of VeltaNo Electrical.</p>" & _
                             "<p>If you share your environment or projects with other users, please ensure that <strong>all users upgrade to this version.</strong> Mixing different versions will prevent the application from working correctly.</p>" & _
                             "<p>Do you wish to continue with installation?</p>"

            MSGBOX = New VeltaNoMessageBox(WarningMessage, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            MSGBOX.ShowDialog()

            ' Any answer other than Yes falls through to the file checks with this run's results.
            If MSGBOX.Response.Trim.ToUpper = "Yes".ToUpper Then
                _InstallForm.InstallProcess.InstallEvenIfFileVersionChange = True
                ' The recursive call reruns installation with the override set. Return keeps this
                ' outer call from repeating the result checks and its own End.
                StartInstall(True)
                Return
            End If

        End If

        ' Missing system files are treated as fatal whatever InstallErrorOccured says, and the
        ' process ends after the message.
        If Not _InstallForm.InstallProcess.AreAllSystemFilesCopied() Then
            _InstallForm.InstallProcess.ErrorMessage = "An error occured during the installation process.  Installation cancelled." & vbNewLine & vbNewLine & _
                                                       "Please try runing install once again."
            _InstallForm.InstallProcess.URLREdirectAfterError = ""
            _InstallForm.InstallErrorOccured = True
            MessageBox.Show(_InstallForm.InstallProcess.ErrorMessage, "VeltaNo Electrical install", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If

        If _InstallForm.InstallProcess.InstallErrorOccured Then
            MessageBox.Show(_InstallForm.InstallProcess.ErrorMessage, "VeltaNo Electrical uninstall", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            If MessageBox.Show("VeltaNo Electrical was successfully installed.  Do you wish to start the application?", "VeltaNo Electrical install", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                ' Launches the installed application from the folder path held by the install
                ' process.
                _InstallForm.InstallProcess.StartRenvaRen(_InstallForm.InstallProcess.ProgaramFilesVeltaNoFolderPath)
            End If

        End If

        End


    End Sub

End Module
