' Unstacks a set of terminals on a worker thread, or inline when another threading process holds
' the shared flag. A failure stops at the first terminal that throws and is stored in
' OccuredException. The constructor rethrows it after either path ends.
Imports System.Threading

Partial Public Class VeltaNoUnstackThreadingProcess
    Inherits VeltaNoThreadingProcess

    Public Sub New(ByVal TerminalsToUnstack As VeltaNoDictionary)
        MyBase.New("Unstacking...")

        _TerminalsToUnstack = TerminalsToUnstack

        ' No apartment state is set, so the thread runs as MTA.
        _LocalThread = New Threading.Thread(New System.Threading.ThreadStart(AddressOf GroupStack))

        Select Case VeltaNoThreadingProcess.ThreadingInProcess
            Case False
                VeltaNoThreadingProcess.ThreadingInProcess = True
                LocalThread.Start()

                Try


                    Do While True
                        System.Windows.Forms.Application.DoEvents()
                        ' The 10 ms sleep with DoEvents keeps the UI responsive until the worker
                        ' ends.
                        System.Threading.Thread.Sleep(10) 'Comment this to see the difference
                        If Not LocalThread.IsAlive Then Exit Do
                    Loop


                Catch ex As Exception
                    WaitForLocalThread()
                    Throw
                Finally
                    ' Always released on the thread path, so later processes are not forced
                    ' inline.
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try

            Case True
                GroupStack()
        End Select

        ' Placed after the Select, so it covers both the thread and the inline path.
        If Me.OccuredException IsNot Nothing Then Throw Me.OccuredException

    End Sub

#Region "Terminals stacking"

    Private _TerminalsToUnstack As VeltaNoDictionary
    Private ReadOnly Property TerminalsToUnstack As VeltaNoDictionary
        Get
            Return _TerminalsToUnstack
        End Get
    End Property

    Public Sub GroupStack()
        Try
            ' The maximum is set here, on whichever thread runs the work, rather than in the
            ' constructor.
            Me.MaxProgressValue = Me.TerminalsToUnstack.Count

            ' Every item must be a VeltaNoTerminal, or the cast throws into the Catch. Terminals
            ' handled before a failure stay unstacked.
            For Each Item As VeltaNoTerminal In Me.TerminalsToUnstack.List
                Item.Unstack()
                Me.CurrentProgressValue += 1
            Next

        Catch ex As Exception
            Me.OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace

        End Try

    End Sub

#End Region

End Class
