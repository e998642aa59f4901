''' <summary>
''' Resets the cached values of a session. The work runs on the current thread when another threaded
''' process is active. Otherwise it runs on a worker thread while the UI thread pumps messages every
''' 10 ms. Any error from the reset is stored and rethrown by the constructor on the caller's
''' thread.
''' </summary>
Public Class VeltaNoGlobalResetCashedValuesThreadingProcess
    Inherits VeltaNoThreadingProcess

    Public Sub New(ByVal Session As VeltaNoSession)
        MyBase.New("Processing...")

        _Session = Session
        ' With no session the constructor returns without creating a thread or resetting anything.
        If Me.Session Is Nothing Then Exit Sub
        _LocalThread = New Threading.Thread(AddressOf ResetGlobalCachedValues)


        Select Case True
            Case VeltaNoThreadingProcess.ThreadingInProcess
                Me.ResetGlobalCachedValues()
                If Me.OccuredException IsNot Nothing Then Throw Me.OccuredException

            Case Else
                ' This process sets the shared flag but does not register itself in
                ' _CurrentFirstThread.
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

    End Sub


    Private _Session As VeltaNoSession
    Private ReadOnly Property Session() As VeltaNoSession
        Get
            Return _Session
        End Get
    End Property

    Public Sub ResetGlobalCachedValues()
        Try
            Me.Session.ResetCashedValuesForSession(True, Nothing)
        Catch ex As Exception
            ' The exception is captured instead of thrown, because on the worker thread it would
            ' not reach the caller. The constructor raises it once the thread has ended.
            Me.OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub
End Class
