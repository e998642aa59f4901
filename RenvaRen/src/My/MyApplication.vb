' Extends the application object with a shared editor form and session, and reacts to
' application-level events. When a second instance starts with a file path as its first argument,
' that file is loaded into the running session through ElviNo.VeltaNoIO and the editor window is
' brought forward. A SessionExit raised by the current session ends the process. An unhandled
' exception is classed as a missing-file issue or a crash by scanning its message text. It is
' reported through the session when ViewLevel is 0 or more, shown to the user, and then the
' process ends.
Namespace My

    ' The following events are available for MyApplication:
    ' Startup: Raised when the application starts, before the startup form is created.
    ' Shutdown: Raised after all application forms are closed.  This event is not raised if the application terminates abnormally.
    ' UnhandledException: Raised if the application encounters an unhandled exception.
    ' StartupNextInstance: Raised when launching a single-instance application and the application is already active. 
    ' NetworkAvailabilityChanged: Raised when the network connection is connected or disconnected.
    Partial Friend Class MyApplication

        ''' <summary>
        ''' Kept so StartupNextInstance can bring the editor window to the front after loading a
        ''' file passed to a second instance.
        ''' </summary>
        Private WithEvents _EditorForm As GalveLix.VeltaNoEditorForm
        Public Property EditorForm As GalveLix.VeltaNoEditorForm
            Get
                Return _EditorForm
            End Get
            Set(value As GalveLix.VeltaNoEditorForm)
                _EditorForm = value
            End Set
        End Property

        ''' <summary>
        ''' WithEvents binds _CurrentSession_SessionExit to whichever session is assigned here, so
        ''' replacing the session moves that handler to the new object.
        ''' </summary>
        Private WithEvents _CurrentSession As ElviNo.VeltaNoSession
        Public Property CurrentSession As ElviNo.VeltaNoSession
            Get
                Return _CurrentSession
            End Get
            Set(value As ElviNo.VeltaNoSession)
                _CurrentSession = value
            End Set
        End Property

        Private Sub MyApplication_StartupNextInstance(sender As Object, e As ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            ' Without a running session there is nothing to load into, so the new instance's
            ' arguments are dropped.
            If My.Application.CurrentSession Is Nothing Then Exit Sub
            If e.CommandLine.Count > 0 Then
                ' Only the first argument is used, and only when it names an existing file; any
                ' other arguments are ignored.
                If IO.File.Exists(e.CommandLine(0)) Then
                    ElviNo.VeltaNoIO.LoadObjectStructure(ElviNo.VeltaNoIO.VeltaNoIOTypes.SCD,
                                                              My.Application.CurrentSession,
                                                              e.CommandLine(0),
                                                              False,
                                                              "",
                                                              False,
                                                              False,
                                                              False)
                    If EditorForm IsNot Nothing Then
                        EditorForm.Activate()
                    End If
                End If
            End If
        End Sub

        Private Sub _CurrentSession_SessionExit() Handles _CurrentSession.SessionExit
            ' End terminates the process at once, without raising Shutdown; any exception from it
            ' is swallowed.
            Try
                End
            Catch ex As Exception

            End Try
        End Sub

        Private Sub MyApplication_UnhandledException(sender As Object, e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            ' Worked out once, because the result picks both the text sent to the session and the
            ' message the user sees.
            Dim DllIssue As Boolean = IsErrorCausedByMissingSystemFile(e.Exception)

            ' Reporting happens only when a session exists and its ViewLevel is 0 or higher.
            If CurrentSession IsNot Nothing AndAlso CurrentSession.ViewLevel > -1 Then
                Dim ExceptionMessage As String = ""

                If DllIssue Then
                    ExceptionMessage = "Missing DLL issue."
                Else
                    ExceptionMessage = "Hard crash."
                End If

                CurrentSession.SendException(ExceptionMessage)

                ' Stack traces are logged only for crashes, not for missing-file cases.
                If Not DllIssue Then
                    CurrentSession.LogStackTrace(GetFormatedStackTrace(e.Exception))
                End If
            End If

            ' Before the splash has made the session there is no session to show the message.
            If CurrentSession Is Nothing Then
                ' Shows the exception's own message and ends the process here, so the
                ' session-based code below can rely on CurrentSession being set.
                MessageBox.Show("VeltaNo Electrical seems to have encountered an error, and will need to close." & vbNewLine & vbNewLine & e.Exception.Message, "VeltaNo Electrical", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If

            ' Whichever message is shown, the End after this block terminates the process.
            If Not DllIssue Then
                CurrentSession.ShowMessage("Oops!  That's unfortunate...<br><br>VeltaNo Electrical seems to have encountered an error, and will need to close.",
                                           MessageBoxButtons.OK,
                                           MessageBoxIcon.Error)
            Else
                CurrentSession.ShowMessage("ERROR: It seems a system file is missing from the VeltaNo Program Files folder." & vbCrLf & vbCrLf &
                                           "Please reinstall VeltaNo to fix this issue." & vbCrLf & vbCrLf &
                                           "(If the error happens again, temporarily disable your anti-virus before reinstalling VeltaNo.)",
                                           MessageBoxButtons.OK,
                                           MessageBoxIcon.Error)
            End If

            End
        End Sub
        Private Function IsErrorCausedByMissingSystemFile(CurrentException As Exception) As Boolean
            ' Trimmed and upper-cased so every Contains check below ignores case; for example, a
            ' message mentioning "galvelix.dll" matches the GALVELIX case.
            Dim Msg As String = CurrentException.Message.Trim().ToUpper()

            ' Select Case True runs the first Case whose condition is True, so message text naming
            ' any listed assembly counts as a missing-file issue.
            Select Case True
                Case (Msg.Contains(("InputDialogLibrary").ToUpper()))
                    Return True
                Case (Msg.Contains(("GalveLix").ToUpper()))
                    Return True
                Case (Msg.Contains(("RenvaRenAddOn").ToUpper()))
                    Return True
                Case (Msg.Contains(("ElviNo").ToUpper()))
                    Return True
                Case (Msg.Contains(("RalraRia").ToUpper()))
                    Return True
                Case (Msg.Contains(("VeltaNoRestarter").ToUpper()))
                    Return True
                Case (Msg.Contains(("WW.Cad").ToUpper()))
                    Return True
                Case (Msg.Contains(("WW").ToUpper()))
                    Return True
                Case (Msg.Contains(("WW.License").ToUpper()))
                Case Else
                    Return False
            End Select
        End Function
        Private Function GetFormatedStackTrace(CurrentExeption As Exception) As String
            ' This text is returned only if reading the exception's message throws; a later
            ' failure returns whatever has been built so far, because the Catch swallows it.
            Dim FormatedStackTrace As String = "Error formating stack trace"

            Try
                FormatedStackTrace = CurrentExeption.Message
                FormatedStackTrace &= vbNewLine
                ' A non-blank trace recorded by ElviNo.VeltaNoThreadingProcess goes between the
                ' message and this exception's own stack trace.
                If ElviNo.VeltaNoThreadingProcess.ExceptionStackTrace.Trim() <> "" Then
                    FormatedStackTrace &= ElviNo.VeltaNoThreadingProcess.ExceptionStackTrace
                    FormatedStackTrace &= vbNewLine
                End If
                FormatedStackTrace &= CurrentExeption.StackTrace
                ' A non-empty LastStackTrace is placed first, followed by a dashed separator,
                ' giving: last trace, dashes, message, threading trace, stack trace.
                If CurrentSession.LastStackTrace <> "" Then
                    FormatedStackTrace = CurrentSession.LastStackTrace & vbNewLine & "--------------------------------------------------------" & vbNewLine & FormatedStackTrace
                End If
            Catch ex As Exception

            End Try

            Return FormatedStackTrace
        End Function

    End Class

End Namespace
