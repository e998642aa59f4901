' Resolves the connectivity of selected terminal junctions on a worker thread, or inline when
' another threading process is running. The constructor follows the same start, poll, release and
' rethrow sequence as the other VeltaNoThreadingProcess subclasses. Both paths copy a stored
' exception's stack trace into VeltaNoThreadingProcess.ExceptionStackTrace before rethrowing it.
Imports System.Threading

Partial Public Class VeltaNoTStripResolveThreadingProcess
    Inherits VeltaNoThreadingProcess


    Public Sub New(ByVal SelectedJunctions As VeltaNoDictionary)
        MyBase.New("Resolving...")

        _SelectedJunctions = SelectedJunctions

        ' No apartment state is set, so the thread starts as MTA.
        _LocalThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf Me.ResolveConnectivity))

        ' True means another process holds the shared flag, so the work runs on this thread.
        Select Case VeltaNoThreadingProcess.ThreadingInProcess
            Case False
                VeltaNoThreadingProcess.ThreadingInProcess = True
                LocalThread.Start()

                Try
                    ' Polls every 10 ms with DoEvents so the UI stays responsive until the worker
                    ' ends.
                    Do While True
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(10) 'Comment this to see the difference
                        If Not LocalThread.IsAlive Then Exit Do
                    Loop
                Catch ex As Exception
                    WaitForLocalThread()
                    Throw
                Finally
                    ' Released on every exit from the thread path, even when the loop throws.
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try
                If Me.OccuredException IsNot Nothing Then
                    ' Copied before Throw, because throwing the stored object overwrites its
                    ' trace.
                    VeltaNoThreadingProcess.ExceptionStackTrace = Me.OccuredException.StackTrace
                    Throw Me.OccuredException
                End If

            Case True
                ResolveConnectivity()
                ' The inline run stores exceptions the same way, so this path rethrows them as
                ' well.
                If Me.OccuredException IsNot Nothing Then
                    VeltaNoThreadingProcess.ExceptionStackTrace = Me.OccuredException.StackTrace
                    Throw Me.OccuredException
                End If
        End Select

    End Sub


#Region "Methods"

    Private _SelectedJunctions As VeltaNoDictionary
    Public ReadOnly Property SelectedJunctions() As VeltaNoDictionary
        Get
            Return _SelectedJunctions
        End Get
    End Property


    ''' <summary>
    ''' Reports no progress; its only output is each junction's ResolveConnectedTo and a possible
    ''' stored exception.
    ''' </summary>
    Public Sub ResolveConnectivity()
        Try

            ' Every item must be a VeltaNoTerminalJunction. The first exception stops the loop,
            ' leaving the remaining junctions unresolved.
            For Each CurrentTerminalJunction As VeltaNoTerminalJunction In SelectedJunctions.List
                CurrentTerminalJunction.ResolveConnectedTo()
            Next

        Catch ex As Exception
            ' Stored rather than thrown, because an exception on the worker thread would not reach
            ' the constructor.
            Me.OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace

        End Try

    End Sub

#End Region

End Class
