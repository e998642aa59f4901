''' <summary>
''' Pastes graphical objects into a given display, with a worker thread doing the paste while a
''' progress bar is shown. Construction runs ProcessPaste directly when the shared threading flag is
''' already set or the clipboard asks for a non-asynchronous paste. Otherwise it runs on LocalThread
''' while the constructor pumps UI events. Either way, a failure stored in OccuredException is
''' rethrown to the caller.
''' </summary>
Public Class VeltaNoPasteGraphicalObjectsThreadingProcess
       Inherits VeltaNoThreadingProcess

    Dim _CurrentGraphicalDisplay As VeltaNoInterfaces.IVeltaNoGraphicalDisplay

    Private ReadOnly Property CurrentGraphicalDisplay As VeltaNoInterfaces.IVeltaNoGraphicalDisplay
        Get
            Return _CurrentGraphicalDisplay
        End Get
    End Property

    Public Sub New(ByVal CurrentGraphicalDisplay As VeltaNoInterfaces.IVeltaNoGraphicalDisplay)
        MyBase.New("Pasting...")

        _CurrentGraphicalDisplay = CurrentGraphicalDisplay
        _LocalThread = New System.Threading.Thread(AddressOf ProcessPaste)
        ' Runs synchronously when another process holds the flag or the clipboard requests a
        ' non-asynchronous paste. In those cases the stored exception is thrown after the Select.
        Select Case True
            Case VeltaNoThreadingProcess.ThreadingInProcess = True
                ProcessPaste()
            Case VeltaNoGlobalStuff.Session.ClipBoard.NoneAsynchronusPaste
                ProcessPaste()
            Case Else
                VeltaNoThreadingProcess.ThreadingInProcess = True
                LocalThread.Start()
                Try
                    ' Polls every 10 ms with DoEvents until the paste thread ends.
                    Do
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(10)
                        If LocalThread.IsAlive = False Then
                            Exit Do
                        End If
                    Loop
                Catch ex As Exception
                    ' WaitForLocalThread runs before the rethrow, and the Finally then clears the
                    ' flag and disposes the progress bar.
                    WaitForLocalThread()
                    Throw
                Finally
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                    ProgressBar.Dispose()
                End Try
                If OccuredException IsNot Nothing Then
                    Throw OccuredException
                End If
        End Select
        If OccuredException IsNot Nothing Then Throw OccuredException
    End Sub

    ''' <summary>
    ''' Never throws itself: it records the exception, and records its stack trace in the session
    ''' only when none is recorded yet, for the constructor to rethrow.
    ''' </summary>
    Sub ProcessPaste()

        Try
            CurrentGraphicalDisplay.PasteGraphicalObjects()
        Catch ex As Exception
            OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then
                VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
            End If
        End Try

    End Sub

End Class
