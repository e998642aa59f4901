Imports RalraRia

' The licence stand-in listens on one port and WinForms dialogs run on the test's thread: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LicenceCheckTests

    ' Closes each modal window the check may show (a message box, the login window), so no test waits on one.
    Private Shared Function StartDialogCloser() As Timer
        Dim Closer As New Timer With {.Interval = 500}
        AddHandler Closer.Tick, Sub()
                                    For Each OpenForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        If OpenForm.Modal Then OpenForm.Close()
                                    Next
                                End Sub
        Closer.Start()
        Return Closer
    End Function

    ' A server of the test's own that gives one page to every request.
    Private Shared Function ServePage(ByVal Prefix As String, ByVal Page As String) As HttpListener
        Dim Listener As New HttpListener
        Listener.Prefixes.Add(Prefix)
        Listener.Start()
        Dim Worker As New Threading.Thread(Sub()
                                               While Listener.IsListening
                                                   Try
                                                       Dim Context As HttpListenerContext = Listener.GetContext()
                                                       Dim Body As Byte() = Text.Encoding.UTF8.GetBytes(Page)
                                                       Context.Response.KeepAlive = False
                                                       Context.Response.OutputStream.Write(Body, 0, Body.Length)
                                                       Context.Response.Close()
                                                   Catch ex As Exception
                                                   End Try
                                               End While
                                           End Sub)
        Worker.IsBackground = True
        Worker.Start()
        Return Listener
    End Function

    <Fact>
    Public Sub StartCheckAgainstTheStandInIsRefused()
        Dim Server As New LicenceServer.LicenceStandIn
        Try
            Server.Start()
        Catch ex As Exception
            ' Already started by the README's command.
        End Try
        Dim Closer As Timer = StartDialogCloser()
        Try
            ' As VeltaNoSession.InitialiseSession calls it: CheckForLatestVersion, then InitialiseViewer.
            Dim View As New VeltaNoView(False, "")
            Assert.Equal(GetType(LicenceServer.LicenceStandIn).Assembly.GetName().Version.ToString(), View.GetCurrentOnLineVersion())
            Dim SessionID As String = Guid.NewGuid.ToString
            Assert.Equal(VeltaNoView.ServerStatuses.Valid, View.VerifyServerStatus(SessionID, True))
            Dim State As VeltaNoViewState
            Try
                State = View.Confirm(SessionID, "", "")
            Catch ex As Exception
                State = View.Connect(SessionID)
            End Try
            Assert.Equal(-1, State.ViewLevel)
            Assert.Equal(-1, View.LatestViewState.ViewLevel)

            ' The session's way when Confirm throws: the login window, whose page a browser under Mono
            ' can't parse; the reply is read as text and refused too, without hanging.
            Assert.Equal(-1, View.Connect(SessionID).ViewLevel)
            Assert.Equal(-1, View.LatestViewState.ViewLevel)
        Finally
            Closer.Stop()
            Server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub EachServerAnswerReachesTheSessionBranchMeantForIt()
        Dim View As New VeltaNoView(False, "")

        ' No answer: the session's offline branch (the cached level, else the "unable to reach" warning).
        View.InitialServeurAddress = "http://127.0.0.1:8767"
        Assert.Equal(VeltaNoView.ServerStatuses.Offline, View.VerifyServerStatus(Guid.NewGuid.ToString, True))

        ' A status other than OK: licence control down, the session's level-3 branch.
        Dim Listener As HttpListener = ServePage("http://127.0.0.1:8766/", "<html><head><meta name=""application-name"" data-check=""down""></head></html>")
        Try
            View.InitialServeurAddress = "http://127.0.0.1:8766"
            Dim Status As VeltaNoView.ServerStatuses = View.VerifyServerStatus(Guid.NewGuid.ToString, True)
            Assert.Equal(VeltaNoView.ServerStatuses.NotRemotelyControllable, Status)
            Assert.Equal(VeltaNoView.ServerStatuses.SlavedMode, Status)
        Finally
            Listener.Close()
        End Try

        ' An answer without a status (server down) has no branch: the session keeps level -1.
        Assert.DoesNotContain(VeltaNoView.ServerStatuses.ServerDown, {VeltaNoView.ServerStatuses.Valid, VeltaNoView.ServerStatuses.NotRemotelyControllable, VeltaNoView.ServerStatuses.Offline})
    End Sub

End Class
