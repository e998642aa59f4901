''' <summary>
''' Pastes the clipboard contents into a parent object. The paste runs on the current thread when
''' another threaded process is active or when the clipboard asks for a non-asynchronous paste.
''' Otherwise it runs on a worker thread while the UI pumps messages every 10 ms. Errors from the
''' paste are stored and rethrown by the constructor.
''' </summary>
Public Class VeltaNoUserPasteThreadingProcess
    Inherits VeltaNoThreadingProcess

    Public Sub New(ByVal ParentObject As VeltaNoObject)

        MyBase.New("Pasting...")

        _ParentObject = ParentObject
        _LocalThread = New Threading.Thread(AddressOf ProcessPaste)


        Select Case True
            Case VeltaNoThreadingProcess.ThreadingInProcess
                Me.ProcessPaste()

            ' This case runs the paste inline even when no other process is active, and the shared
            ' flag is not set.
            Case VeltaNoGlobalStuff.Session.ClipBoard.NoneAsynchronusPaste
                Me.ProcessPaste()

            Case Else
                VeltaNoThreadingProcess.ThreadingInProcess = True
                LocalThread.Start()

                Try
                    Do
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                        If LocalThread.IsAlive = False Then Exit Do
                    Loop
                Catch ex As Exception
                    WaitForLocalThread()
                    Throw
                Finally
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try

                If Me.OccuredException IsNot Nothing Then
                    Throw OccuredException
                End If

        End Select
        ' This check raises errors from both inline cases, which would otherwise be held only in
        ' OccuredException.
        If Me.OccuredException IsNot Nothing Then Throw Me.OccuredException

    End Sub

    Private _ParentObject As VeltaNoObject
    Private ReadOnly Property ParentObject() As VeltaNoObject
        Get
            Return _ParentObject
        End Get
    End Property

    Public Sub ProcessPaste()
        Try
            ParentObject.Paste(False, False, True, Nothing)
        Catch ex As Exception
            ' The exception is captured instead of thrown so the constructor can raise it on the
            ' calling thread.
            Me.OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub
End Class
