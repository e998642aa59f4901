' Runs the session's space-occupation graphics path setup, either on a worker thread while the
' caller pumps UI messages, or inline when a threading process is already active. The constructor
' picks the path from ThreadingInProcess. On the worker path, it rethrows any exception that
' StartSpaceOccupation recorded.
Imports System.Threading
Public Class VeltaNoSpaceOccupationThreadIngProcess
    Inherits VeltaNoThreadingProcess


    Public Sub New(CurrentSession As VeltaNoSession)
        MyBase.New("Processing...")
        Me._Session = CurrentSession
        Me._LocalThread = New Thread(AddressOf Me.StartSpaceOccupation)
        Select Case ThreadingInProcess
            Case True
                ' On the inline path, a failure is only recorded in OccuredException.
                Me.StartSpaceOccupation()
            Case Else
                ThreadingInProcess = True
                LocalThread.Start()
                Try
                    Do
                        ' The wait polls every 10 ms until the worker thread finishes.
                        Application.DoEvents()
                        Thread.Sleep(10)
                        If Not LocalThread.IsAlive Then Exit Do
                    Loop
                Catch ex As Exception
                    WaitForLocalThread()
                    Throw
                Finally
                    ' The flag is cleared even on failure, so later processes start their own
                    ' worker.
                    ThreadingInProcess = False
                    ProgressBar.Dispose()
                End Try
                If Me.OccuredException IsNot Nothing Then Throw Me.OccuredException
        End Select

    End Sub
    ''' <summary>
    ''' Returns the Session related to this VeltaNoSpaceOccupationThreadIngProcess.
    ''' </summary>
    Private ReadOnly Property Session As VeltaNoSession
        Get
            Return Me._Session
        End Get
    End Property
    Private _Session As VeltaNoSession

    ''' <summary>
    ''' Will call the corresponding VeltaNoSpaceOccupation.InitiateSpaceOccupationGraphicsPathCollections methods.
    ''' </summary>
    Public Sub StartSpaceOccupation()
        Try
            Me.Session.InitiateSpaceOccupationGraphicsPathCollections(False)
        Catch ex As Exception
            Me.OccuredException = ex
            ' The stack trace is recorded on VeltaNoGlobalStuff.Session, not on the session passed
            ' in.
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub

End Class
