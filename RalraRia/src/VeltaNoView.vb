' Checks the user's licence level against a server. URLs are built from the MAC address, a fresh
' challenge GUID, the session ID and, where given, a token and usage, then fetched and parsed by
' RalraRiaForm into a VeltaNoViewState that is kept as LatestViewState. Connect opens a session,
' Confirm rechecks it (also on every timer tick) and Disconnect ends it; Connect and Confirm start
' the timer when the new state has a level other than -1 and no login error. When Confirm gets no
' state, VerifyServerStatus decides between reconnecting, a local level-3 state, keeping the
' previous state if a level saved within 7 days decrypts, or level 1. Saved dates and levels are
' Triple DES strings keyed on MAC address plus installation ID, and optional logging appends to a
' text file in the temp folder.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security.Permissions
Imports System.Windows.Forms

Public Class VeltaNoView
    Implements IDisposable

    Private Const cstVeltaNoServerAddress As String = "veltano.example"
    Private Const cstViewConnect As String = "/scan/"
    Private Const cstConfirmConnect As String = "/scan/verify_token"
    Private Const cstConfirmDisconnect As String = "/scan/logout"
    Private Const cstVerifyServerStatus As String = "/scan/verify_server_status/"
    Private Const cstAltVerifyServerStatus As String = cstVerifyServerStatus
    Private Const cstLogFileName As String = "VeltaNoLicenceControlLog.txt"
    Private Const cstOnLineVersionURL As String = "/CurrentVersion.htm"

    Public Const cstDownloadPageURL As String = "https://veltano.example/Download"
    Private Const cstLogStackTraceURL As String = "/ClientLogs/LogStackTrace.php"
    Private Const cstLogFunctionCallsURL As String = "/ClientLogs/LogFunctionCalls.php"
    Private Const cstTrialLicenseRequestURL As String = "http://veltano.example/SendContactForm.php"

    Private _FallOffViewState As VeltaNoViewState
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so timer-driven Confirm calls and their
    ''' message boxes run there.
    ''' </summary>
    Private WithEvents _SessionStatusTimer As New Windows.Forms.Timer
    Private WithEvents _ViewBrowser As New WebBrowser
    ''' <summary>
    ''' Fixed for this instance and used only by the timer's Confirm calls; other callers pass their
    ''' own session ID.
    ''' </summary>
    Private _SessionGUID As String = System.Guid.NewGuid.ToString
    Private _DocumentLoaded As Boolean = False
    Private _ViewerForm As New RalraRiaForm(Me)
    Private _LatestViewState As VeltaNoViewState
    Private _CurrentMacAddress As String = ""
    Private _InitialServeurAddress As String = My.MySettings.Default.LicenceServerAddress
    Private _LogEnabled As Boolean = False
    Private _InstallationID As String = ""
    Private _WebRequestThread As VeltaNoConfirmRequestThread
    Private _InitialLogPassed As Boolean = False
    Private _UserStats As New VeltaNoUserStats
    Private _LastViewLevelDate As String
    Private _LastViewLevelValue As String
    ''' <summary>
    ''' Shared, so every VeltaNoView uses the same HttpClient instance.
    ''' </summary>
    Private Shared _CurrentHttpClient As New System.Net.Http.HttpClient

    ''' <summary>
    ''' Sets the timer interval to 30 * 1000 = 30,000 ms with logging or 10 * 60 * 1000 = 600,000 ms
    ''' without; the timer is not started here, only in Connect and Confirm.
    ''' </summary>
    Sub New(Optional EnableLog As Boolean = False, Optional InstallationID As String = "")

        CurrentMacAddress = GetMacAddress()

        Select Case EnableLog
            Case True
                SessionStatusTimer.Interval = 30 * 1000
            Case Else
                SessionStatusTimer.Interval = 10 * 60 * 1000
        End Select

        _InstallationID = InstallationID

        ' LogEnabled takes ResetLogFile's result, so logging stays off when the old file can't be
        ' deleted or a new one can't be written, while the 30 s interval set above remains.
        If EnableLog = True Then _LogEnabled = ResetLogFile()

    End Sub

    Private ReadOnly Property ViewQueryInProcess As Boolean
        Get
            SyncLock Me
                Return VeltaNoViewState._ViewQueryInProcess
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Built on first read as a level-3 state and reused afterwards.
    ''' </summary>
    Private ReadOnly Property FallOffViewState As VeltaNoViewState
        Get
            If _FallOffViewState Is Nothing Then
                _FallOffViewState = New VeltaNoViewState("")
                _FallOffViewState.ViewLevel = 3
            End If
            Return _FallOffViewState
        End Get
    End Property

    Private ReadOnly Property SessionStatusTimer As Windows.Forms.Timer
        Get
            Return _SessionStatusTimer
        End Get
    End Property

    Private ReadOnly Property ViewBrowser As WebBrowser
        Get
            Return _ViewBrowser
        End Get
    End Property

    Private ReadOnly Property SessionGUID As String
        Get
            Return _SessionGUID
        End Get
    End Property

    Private Property DocumentLoaded As Boolean
        Get
            Return _DocumentLoaded
        End Get
        Set(value As Boolean)
            _DocumentLoaded = value
        End Set
    End Property

    Private ReadOnly Property ViewerForm As RalraRiaForm
        Get
            Return _ViewerForm
        End Get
    End Property

    ''' <summary>
    ''' The getter first waits while WebRequestThread's worker is alive, sleeping 100 ms and pumping
    ''' messages each round, for at most about 5 s; with no thread set, or one already finished, it
    ''' returns at once.
    ''' </summary>
    Public Property LatestViewState As VeltaNoViewState
        Get
            Dim StartTime As Date = Now
            Do
                If WebRequestThread IsNot Nothing _
                            AndAlso WebRequestThread.LocalThread IsNot Nothing _
                            AndAlso WebRequestThread.LocalThread.IsAlive Then
                    System.Threading.Thread.Sleep(100)
                    System.Windows.Forms.Application.DoEvents()
                Else
                    Exit Do
                End If
                If Now - StartTime > New TimeSpan(0, 0, 5) Then Exit Do
            Loop
            Return _LatestViewState
        End Get
        Set(value As VeltaNoViewState)
            _LatestViewState = value
            ' The first state with a level above -1 sets InitialLogPassed True and nothing sets it
            ' back; Confirm's catch depends on it.
            If _LatestViewState IsNot Nothing AndAlso _LatestViewState.ViewLevel > -1 Then InitialLogPassed = True
        End Set
    End Property

    Private Property CurrentMacAddress As String
        Get
            Return _CurrentMacAddress
        End Get
        Set(value As String)
            _CurrentMacAddress = value
        End Set
    End Property

    Public Property InitialServeurAddress As String
        Get
            Return _InitialServeurAddress
        End Get
        Set(value As String)
            _InitialServeurAddress = value
        End Set
    End Property

    Public ReadOnly Property LogEnabled As Boolean
        Get
            Return _LogEnabled
        End Get
    End Property

    ''' <summary>
    ''' GetTempPath ends with a directory separator, so plain concatenation gives a valid file path.
    ''' </summary>
    Public ReadOnly Property LogFilePath As String
        Get
            Dim TempPath As String = System.IO.Path.GetTempPath
            Return TempPath & cstLogFileName
        End Get
    End Property

    Public ReadOnly Property InstallationID As String
        Get
            Return _InstallationID
        End Get
    End Property

    ''' <summary>
    ''' Each LatestViewState read can wait on the request thread; levels other than 2 and 3, such as
    ''' -1 or 1, show "Standard".
    ''' </summary>
    Public ReadOnly Property LicenceDisplayedLabel As String
        Get
            If LatestViewState Is Nothing Then Return "Standard"
            Select Case LatestViewState.ViewLevel
                Case 2
                    Return "Advanced"
                Case 3
                    Return "Pro"
            End Select
            Return "Standard"
        End Get
    End Property

    Public Property WebRequestThread As VeltaNoConfirmRequestThread
        Get
            Return _WebRequestThread
        End Get
        Set(value As VeltaNoConfirmRequestThread)
            _WebRequestThread = value
        End Set
    End Property

    Private Property InitialLogPassed As Boolean
        Get
            Return _InitialLogPassed
        End Get
        Set(value As Boolean)
            _InitialLogPassed = value
        End Set
    End Property

    Public ReadOnly Property CurrentHttpClient As System.Net.Http.HttpClient
        Get
            Return _CurrentHttpClient
        End Get
    End Property

    Public ReadOnly Property UserStats As VeltaNoUserStats
        Get
            Return _UserStats
        End Get
    End Property

    Private Property LastViewLevelDate As String
        Get
            Return _LastViewLevelDate
        End Get
        Set(value As String)
            _LastViewLevelDate = value
        End Set
    End Property

    Private Property LastViewLevelValue As String
        Get
            Return _LastViewLevelValue
        End Get
        Set(value As String)
            _LastViewLevelValue = value
        End Set
    End Property


    Public Sub LogStackTrace(ByVal StackTrace As String)
        ' Any failure, network or otherwise, is swallowed so that logging never interrupts the
        ' caller.
        Try
            Using UploadWebClient As New System.Net.WebClient
                Dim Parameters As New System.Collections.Specialized.NameValueCollection()
                Parameters("StackTrace") = StackTrace
                Dim StackTraceURL As String = InitialServeurAddress & cstLogStackTraceURL & "?MAC=" & CurrentMacAddress & "&VERSION=V" & My.Application.Info.Version.ToString.Replace(".", "_")
                UploadWebClient.UploadValues(StackTraceURL, Parameters)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Public Sub LogFunctionCallsUsed(ByVal FunctionCallsToLog As String)
        Try
            ' Blank input sends nothing; Nothing throws at Trim and is swallowed by the Catch.
            If FunctionCallsToLog.Trim = "" Then Return

            Using UploadWebClient1 As New System.Net.WebClient
                Dim Parameters1 As New System.Collections.Specialized.NameValueCollection()
                Parameters1("FunctionCallsToLog") = FunctionCallsToLog
                Dim FunctionCallsURL As String = InitialServeurAddress & cstLogFunctionCallsURL & "?MAC=" & CurrentMacAddress
                UploadWebClient1.UploadValues(FunctionCallsURL, Parameters1)
            End Using
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Fetches the version page through VeltaNoConfirmRequestThread, which blocks for up to about
    ''' 10 s, and returns the text inside the TITLE tags; no reply or any parsing error gives
    ''' "0.0.0".
    ''' </summary>
    Public Function GetCurrentOnLineVersion() As String
        Dim CurrentOnLineVersion As String = "0.0.0"
        Try

            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            Dim VersionWebReq As New VeltaNoConfirmRequestThread(InitialServeurAddress & cstOnLineVersionURL, "", Nothing)

            If VersionWebReq.StreamWebResponse Is Nothing Then Return CurrentOnLineVersion

            Dim Respsr As New System.IO.StreamReader(VersionWebReq.StreamWebResponse)

            Dim OnLineDocText As String = Respsr.ReadToEnd
            Dim StartPointVersionString As Integer = OnLineDocText.IndexOf("<TITLE>")
            Dim EndPointVersionString As Integer = OnLineDocText.IndexOf("</TITLE>")

            ' 7 is the length of "<TITLE>": for "<TITLE>2.1</TITLE>", start is 0 and end is 10, so
            ' Substring(7, 3) gives "2.1". IndexOf is case-sensitive, so a lowercase title gives
            ' -1 and the resulting Substring error returns "0.0.0".
            CurrentOnLineVersion = OnLineDocText.Substring(StartPointVersionString + 7, EndPointVersionString - StartPointVersionString - 7)

            Return CurrentOnLineVersion

        Catch ex1 As Exception
        End Try

        Return CurrentOnLineVersion

    End Function

    ''' <summary>
    ''' Refreshes the MAC address and sends a new challenge with the session ID to the connect URL;
    ''' RalraRiaForm.AttemptView fetches the answer and parses it into a state.
    ''' </summary>
    Public Function Connect(SessionID As String) As VeltaNoViewState

        Dim NewVeltaNoViewState As VeltaNoViewState = Nothing
        Dim CurrentChallenge As String = ""

        CurrentMacAddress = GetMacAddress()

        CurrentChallenge = System.Guid.NewGuid.ToString
        DocumentLoaded = False
        Dim ConnectURL As String = InitialServeurAddress & cstViewConnect
        ConnectURL = CompleteURLWithSwitches(ConnectURL, CurrentChallenge, SessionID)
        If LogEnabled Then LogInfo("Connect attempt", ConnectURL)

        NewVeltaNoViewState = ViewerForm.AttemptView(ConnectURL)

        ' True when no state came back, the state reports a login error, or its level is -1; the
        ' event is raised and Nothing returned only when logging is on.
        If Not (Not NewVeltaNoViewState Is Nothing AndAlso Not NewVeltaNoViewState.LogginError) _
                        OrElse NewVeltaNoViewState.ViewLevel = -1 Then
            If LogEnabled Then
                LogInfo("Login status", "Login Error occured.  Closing VeltaNo.")
                RaiseEvent_LogginErrorOccured()
                Return Nothing
            End If
        End If

        ' A level of -1 or a login error leaves periodic confirmation stopped.
        If NewVeltaNoViewState.ViewLevel <> -1 And Not NewVeltaNoViewState.LogginError Then
            SessionStatusTimer.Start()
        End If

        ' Storing the state here can set InitialLogPassed through the property setter.
        LatestViewState = NewVeltaNoViewState

        RaiseEvent_ViewControlled()

        Return NewVeltaNoViewState

    End Function

    ''' <summary>
    ''' Stops the timer for the length of the call, since the waits inside pump messages and a tick
    ''' could otherwise start a nested Confirm; the return paths below start it again for a usable
    ''' or cached state.
    ''' </summary>
    Public Function Confirm(SessionID As String, Optional CurrentUserToken As String = "", _
                            Optional Usage As String = "") As VeltaNoViewState

        Dim NewVeltaNoViewState As VeltaNoViewState = Nothing
        SessionStatusTimer.Stop()
        ' Captured before any request, because the catch returns this state.
        Dim CurrentViewState As VeltaNoViewState = LatestViewState
        Dim CurrentChallenge As String = ""

        Try

            CurrentChallenge = System.Guid.NewGuid.ToString
            DocumentLoaded = False

            ' With no token passed, the token and usage come from the latest state and
            ' UserStats.GetInfoToLog is appended to the usage; when a token is passed, the usage
            ' is sent as given.
            If CurrentUserToken.Trim = "" AndAlso Not LatestViewState Is Nothing Then
                CurrentUserToken = LatestViewState.UserToken
                Usage = LatestViewState.Usage
                Usage = Usage & UserStats.GetInfoToLog
            End If

            ' Skips the request when the combined usage trims to "0,0,0", a state exists and
            ' logging is off; for example, a state usage of "0,0,0" plus an empty stats string
            ' sends nothing and returns the current state.
            If Usage.Trim = "0,0,0" AndAlso LatestViewState IsNot Nothing AndAlso Not LogEnabled Then
                'Nothing change to confirm
                SessionStatusTimer.Start()
                Return LatestViewState
            End If

            Dim ConfirmURL As String = InitialServeurAddress & cstConfirmConnect
            ConfirmURL = CompleteURLWithSwitches(ConfirmURL, CurrentChallenge, SessionID, CurrentUserToken)
            ConfirmURL = ConfirmURL & "&Usage=" & Usage
            If LogEnabled Then LogInfo("Confirm attempt", ConfirmURL)

            NewVeltaNoViewState = ViewerForm.GetConfirmRequest(ConfirmURL)


            ' No state means the confirm request or its parsing failed, so the server's status
            ' chooses the replacement.
            If NewVeltaNoViewState Is Nothing Then
                Select Case VerifyServerStatus(SessionID)
                    Case ServerStatuses.ServerOK
                        If LogEnabled Then LogInfo("Login status", "Login Error occured.  Attempting through standard User login.")
                        NewVeltaNoViewState = Connect(SessionID)
                    Case ServerStatuses.LicenceControlDown
                        If LogEnabled Then LogInfo("Login status", "Licence control down.")
                        ' The licence control is down, so a level-3 state is made locally and
                        ' flagged as not coming from a server reply.
                        NewVeltaNoViewState = New VeltaNoViewState("")
                        NewVeltaNoViewState.ViewLevel = 3
                        NewVeltaNoViewState.ServerResponseOK = False
                    Case ServerStatuses.Undefined
                        If LogEnabled Then LogInfo("Login status", "Can't reach server.")
                        'Returning nothing means this is a temporary situation.  Keep previous viewstate for now

                        Dim ValidViewLevel As Integer = -1
                        If Not LatestViewState Is Nothing Then
                            ' The saved level only decides whether the previous state may be kept:
                            ' any value other than -1 keeps LatestViewState. A value of -1 comes
                            ' from a missing state, a saved date more than 7 days old or values
                            ' that fail to decrypt, and it leads to the warning and a level-1
                            ' state.
                            ValidViewLevel = GetLastValidViewLevel(LastViewLevelDate, LastViewLevelValue)
                            NewVeltaNoViewState = LatestViewState
                            ' NewVeltaNoViewState and LatestViewState are the same object here, so
                            ' this writes the token into the stored state itself.
                            NewVeltaNoViewState.UserToken = CurrentUserToken
                        End If
                        If ValidViewLevel = -1 Then
                            Dim UnreachableMessage As String = "VeltaNo Electrical is unable to reach the VeltaNo server to establish your " & _
                                "licence level.  Your computer may not have proper internet access." & vbNewLine & vbNewLine & _
                                "Licence level will be defaulted to 'Standard'."
                            ' Modal, so a timer-driven Confirm waits here until the user dismisses
                            ' it.
                            Windows.Forms.MessageBox.Show(UnreachableMessage, "VeltaNo Electrical", _
                                                          Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            NewVeltaNoViewState = New VeltaNoViewState("")
                            NewVeltaNoViewState.ViewLevel = 1
                            NewVeltaNoViewState.ServerResponseOK = False
                        End If
                End Select

            End If

            If NewVeltaNoViewState.ViewLevel <> -1 And Not NewVeltaNoViewState.LogginError Then
                SessionStatusTimer.Start()
            End If

            LatestViewState = NewVeltaNoViewState

            RaiseEvent_ViewControlled()

            Return NewVeltaNoViewState

        Catch ex As Exception

            'THIS WOULD HAVE KILLED EXCEL.  BUT there may be a few connection issue that can occur over time 
            'and we want to try to avoid any eventual shutdown if the issue is automatically corrected.  
            'The user will be warned when no connection is possible on server's side by the absence of 
            'Saves on the background, but at least we will not have killed their Excel.  

            If InitialLogPassed Then
                ' Once a usable state has been stored, errors are absorbed: the timer restarts and
                ' the state captured at entry is returned. Before that, the exception reaches the
                ' caller.
                SessionStatusTimer.Start()
                Return CurrentViewState
            End If

            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Stops periodic confirmation and does not restart it; whatever GetDisconnectRequest returns,
    ''' Nothing included, becomes LatestViewState.
    ''' </summary>
    Public Function Disconnect(SessionID As String, Optional LastViewState As VeltaNoViewState = Nothing, Optional Usage As String = "") As VeltaNoViewState

        SessionStatusTimer.Stop()

        Dim NewVeltaNoViewState As VeltaNoViewState = Nothing
        Dim CurrentChallenge As String = ""

        If Not LastViewState Is Nothing Then LatestViewState = LastViewState

        CurrentChallenge = System.Guid.NewGuid.ToString
        ' A passed Usage is sent only when there is no latest state; otherwise the state's usage
        ' plus UserStats info replaces it.
        If Not LatestViewState Is Nothing Then
            Usage = LatestViewState.Usage
            Usage = Usage & UserStats.GetInfoToLog
        End If
        DocumentLoaded = False
        Dim CurrentToken As String = ""
        If LatestViewState IsNot Nothing Then CurrentToken = LatestViewState.UserToken

        Dim DisconnectURL As String = InitialServeurAddress & cstConfirmDisconnect
        DisconnectURL = CompleteURLWithSwitches(DisconnectURL, CurrentChallenge, SessionID, CurrentToken)
        DisconnectURL = DisconnectURL & "&Usage=" & Usage
        If LogEnabled Then LogInfo("Disconnect attempt", DisconnectURL)

        NewVeltaNoViewState = ViewerForm.GetDisconnectRequest(DisconnectURL)

        LatestViewState = NewVeltaNoViewState

        Return NewVeltaNoViewState

    End Function

    ''' <summary>
    ''' Asks once and, on any answer other than ServerOK, asks a second time with the same
    ''' challenge; PassiveMode adds mod=p to both URLs.
    ''' </summary>
    Public Function VerifyServerStatus(SessionID As String, Optional PassiveMode As Boolean = False) As ServerStatuses

        Dim NewServerStatus As ServerStatuses = ServerStatuses.LicenceControlDown
        Dim CurrentChallenge As String = ""

        CurrentChallenge = System.Guid.NewGuid.ToString
        DocumentLoaded = False
        Dim VerifyServerURL As String = InitialServeurAddress & cstVerifyServerStatus
        VerifyServerURL = CompleteURLWithSwitchesForVerifyServer(VerifyServerURL, CurrentChallenge, SessionID)
        If PassiveMode Then VerifyServerURL = VerifyServerURL & "&mod=p"
        If LogEnabled Then LogInfo("Verify_server_status attempt", VerifyServerURL)

        NewServerStatus = ViewerForm.GetServerStatusRequest(VerifyServerURL)

        If NewServerStatus = ServerStatuses.ServerOK Then
            If LogEnabled Then LogInfo("Server status", "ServerOK")
        Else
            'May be a DNS resolution issue where the alternate address would work.  Verify this before throwing in the towell
            If LogEnabled Then LogInfo("Server status", "Server down, start Alt verification...")

            VerifyServerURL = InitialServeurAddress & cstAltVerifyServerStatus
            VerifyServerURL = CompleteURLWithSwitchesForVerifyServer(VerifyServerURL, CurrentChallenge, SessionID)
            If PassiveMode Then VerifyServerURL = VerifyServerURL & "&mod=p"

            NewServerStatus = ViewerForm.GetServerStatusRequest(VerifyServerURL)
            If NewServerStatus = ServerStatuses.ServerOK Then
                If LogEnabled Then LogInfo("Server status", "ServerOK on Alt verification.")
            Else
                If LogEnabled Then LogInfo("Server status", "Server down.")
            End If
        End If

        Return NewServerStatus

    End Function

    Public Sub QueryIEVersion()
        Dim BrowserIDVerificationPageURL As String = "https://www.whatismybrowser.com/"
        ViewerForm.QueryCurrentIEVersion(BrowserIDVerificationPageURL)
    End Sub

    ''' <summary>
    ''' Takes the first interface with a non-empty physical address and inserts a colon after each
    ''' pair of hex digits. For "001A2B3C4D5E" the bound is 12 + 4 - 1 = 15 and StrCount runs 2, 5,
    ''' 8, 11, 14, giving "00:1A:2B:3C:4D:5E". With no such interface the result is empty.
    ''' </summary>
    Public Function GetMacAddress() As String
        Dim MacAddresses As String = ""
        Dim MacAddressArry As System.Net.NetworkInformation.NetworkInterface() = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

        For Each CurrentInterface As System.Net.NetworkInformation.NetworkInterface In MacAddressArry
            MacAddresses = CurrentInterface.GetPhysicalAddress.ToString
            If MacAddresses.Trim <> "" Then

                ' The bound is computed once, from the original length, and each insert lengthens
                ' the string by one, so positions step by 3.
                For StrCount As Integer = 2 To MacAddresses.Length + CInt(MacAddresses.Length / 3) - 1 Step 3
                    MacAddresses = MacAddresses.Insert(StrCount, ":")
                Next
                Exit For
            End If
        Next CurrentInterface

        Return MacAddresses

    End Function


    Public Sub SubViewCheck()
        _SessionStatusTimer.Stop()
    End Sub

    ''' <summary>
    ''' Deletes any old log, then writes a header whose date uses the current culture's short date
    ''' format and whose time is 24-hour; each failure is shown to the user and returns False.
    ''' </summary>
    Private Function ResetLogFile() As Boolean
        Try
            If IO.File.Exists(LogFilePath) Then IO.File.Delete(LogFilePath)
        Catch ex As Exception
            MessageBox.Show("Could not delete log file." & vbNewLine & vbNewLine & "Log file path: " & LogFilePath _
                            & vbNewLine & vbNewLine & "Error detail: " & ex.Message)
            Return False
        End Try

        Try
            Dim LogFileCreationDateString As String = Now.Date.ToString("d")
            Dim LogFileCreationTimeString As String = Now.ToString("HH:mm:ss")

            Using LogFileCreator As IO.StreamWriter = IO.File.AppendText(LogFilePath)
                LogFileCreator.WriteLine("VeltaNo licence control log file  --  Created on " & LogFileCreationDateString & _
                                                " " & LogFileCreationTimeString)
                LogFileCreator.WriteLine("")

            End Using
        Catch ex1 As Exception
            MessageBox.Show("Could not create new log file." & vbNewLine & vbNewLine & "Log file path: " & LogFilePath _
                            & vbNewLine & vbNewLine & "Error detail: " & ex1.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Appends one block per call, headed by a 24-hour time and closed by an end marker; a failed
    ''' write shows a message box rather than throwing.
    ''' </summary>
    Public Sub LogInfo(ByVal InfoName As String, ByVal InfoToLog As String)
        Try
            Dim InfoLogTimeString As String = Now.ToString("HH:mm:ss")
            Using LogFileCreator As IO.StreamWriter = IO.File.AppendText(LogFilePath)
                LogFileCreator.WriteLine(InfoLogTimeString & ":" & InfoName)
                LogFileCreator.WriteLine("")
                LogFileCreator.WriteLine(InfoToLog)
                LogFileCreator.WriteLine("")
                LogFileCreator.WriteLine("---------------End log of " & InfoName & "--------------- ")
                LogFileCreator.WriteLine("")
                LogFileCreator.WriteLine("")
            End Using
        Catch ex As Exception
            MessageBox.Show("Could not log " & InfoName & "." & vbNewLine & vbNewLine & "Error detail: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends mac, challenge, session and application version, then software_id only when
    ''' VeltaNoViewState.InstallationID is not blank and token only when one is given. The software
    ''' ID comes from VeltaNoViewState, not from this object's InstallationID property.
    ''' </summary>
    Private Function CompleteURLWithSwitches(ByVal SourceURL As String, ByVal Challenge As String, ByVal SessionID As String, _
                                             Optional ByVal UserToken As String = "") As String
        Dim CompletedURL As String = SourceURL
        CompletedURL = CompletedURL & "?mac=" & CurrentMacAddress
        CompletedURL = CompletedURL & "&challenge=" & Challenge
        CompletedURL = CompletedURL & "&session=" & SessionID
        CompletedURL = CompletedURL & "&application-version=" & My.Application.Info.Version.ToString
        If VeltaNoViewState.InstallationID.Trim <> "" Then
            CompletedURL = CompletedURL & "&software_id=" & VeltaNoViewState.InstallationID
        End If
        If UserToken <> "" Then
            CompletedURL = CompletedURL & "&token=" & UserToken
        End If

        Return CompletedURL
    End Function

    ''' <summary>
    ''' A shorter variant for the status check that appends only mac, challenge and session.
    ''' </summary>
    Private Function CompleteURLWithSwitchesForVerifyServer(ByVal SourceURL As String, ByVal Challenge As String, ByVal SessionID As String) As String
        Dim CompletedURL As String = SourceURL
        CompletedURL = CompletedURL & "?mac=" & CurrentMacAddress
        CompletedURL = CompletedURL & "&challenge=" & Challenge
        CompletedURL = CompletedURL & "&session=" & SessionID

        Return CompletedURL
    End Function

    Public Function VerifyServerSignature(ByVal ChallengeSignature As String) As Boolean
        Return True
    End Function

    Public Sub StopTimer()
        SessionStatusTimer.Stop()
    End Sub

    ''' <summary>
    ''' Encrypts today's date, keeps it in LastViewLevelDate for Confirm's offline fallback, and
    ''' returns it; any failure gives an empty string.
    ''' </summary>
    Public Function GetCurrentViewStateDate() As String
        Try
            ' The key is rebuilt from the current first MAC address on each call; if another
            ' interface comes first later, stored values no longer decrypt to the same text and
            ' the readers fall back.
            Dim DateKey As String = GetMacAddress() & VeltaNoViewState.InstallationID
            Dim Enc3Des As VeltaNoSimple3Des = New VeltaNoSimple3Des(DateKey)
            ' GetLastValidViewLevel splits this text on "-" into year, month and day, so this
            ' format and that split must change together.
            Dim DateToStore As String = Today.ToString("yyyy-MM-dd")
            Dim EncryptedDate As String = Enc3Des.EncryptData(DateToStore)
            LastViewLevelDate = EncryptedDate
            Return EncryptedDate
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function GetLastViewStateDate(ByVal StoredDate As String) As String
        Try
            Dim DateKey As String = GetMacAddress() & VeltaNoViewState.InstallationID
            Dim Enc3Des As VeltaNoSimple3Des = New VeltaNoSimple3Des(DateKey)
            Dim DecryptedDate As String = Enc3Des.DecryptData(StoredDate)
            Return DecryptedDate
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Encrypts the latest level, or 1 when no state exists, keeps it in LastViewLevelValue and
    ''' returns it; on failure the plain text "1" is returned.
    ''' </summary>
    Public Function GetCurrentViewStateLevel() As String
        Try
            Dim StoredLevel As Integer = 1
            If LatestViewState IsNot Nothing Then StoredLevel = LatestViewState.ViewLevel
            Dim DateKey As String = GetMacAddress() & VeltaNoViewState.InstallationID
            Dim Enc3Des As VeltaNoSimple3Des = New VeltaNoSimple3Des(DateKey)
            Dim EncryptedLevel As String = Enc3Des.EncryptData(StoredLevel.ToString)
            LastViewLevelValue = EncryptedLevel
            Return EncryptedLevel
        Catch ex As Exception
            Return "1"
        End Try

    End Function


    ''' <summary>
    ''' Any failure in decryption or in converting the text with CInt returns -1.
    ''' </summary>
    Public Function GetLastViewStateLevel(ByVal StoredLevel As String) As Integer
        Try
            Dim NoLevel As Integer = 1
            Dim DateKey As String = GetMacAddress() & VeltaNoViewState.InstallationID
            Dim Enc3Des As VeltaNoSimple3Des = New VeltaNoSimple3Des(DateKey)
            Dim DecryptedLevel As Integer = CInt(Enc3Des.DecryptData(StoredLevel))
            Return DecryptedLevel
        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' If the saved date can't be decrypted or split into three numbers, StoredDate keeps
    ''' Date.MinValue, so the test below returns -1.
    ''' </summary>
    Public Function GetLastValidViewLevel(ByVal LastSavedDate As String, ByVal LastSavedLevel As String) As Integer
        Dim StoredDate As Date
        Try
            Dim LastDateString As String = GetLastViewStateDate(LastSavedDate)
            Dim DateStringPartsArry As String() = LastDateString.Split("-"c)
            StoredDate = New Date(CInt(DateStringPartsArry(0)), CInt(DateStringPartsArry(1)), CInt(DateStringPartsArry(2)))
        Catch ex As Exception
            'Do  nothing, the default value of StoredDate = 12:00:00 AM, 1 January of the year 1, on the proleptic Gregorian calendar
        End Try


        ' The test is strictly greater, so a date saved on day D still passes on D + 7 and the
        ' level is decrypted, while on D + 8 the result is -1.
        If Today - StoredDate > New TimeSpan(7, 0, 0, 0) Then
            Return -1
        Else
            Return GetLastViewStateLevel(LastSavedLevel)
        End If
    End Function

    ''' <summary>
    ''' Only stops the timer; the browser is released by Dispose.
    ''' </summary>
    Public Sub Close()
        SessionStatusTimer.Stop()
    End Sub

    ''' <summary>
    ''' Each request method sets DocumentLoaded False first; this handler and the Navigated handler
    ''' set it True.
    ''' </summary>
    Private Sub _LicencingWebBrowser_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) _
        Handles _ViewBrowser.DocumentCompleted
        DocumentLoaded = True
        If LogEnabled Then LogInfo("Document loaded", ViewBrowser.DocumentText)
    End Sub

    Private Sub _LicencingWebBrowser_Navigated(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserNavigatedEventArgs) _
            Handles _ViewBrowser.Navigated
        DocumentLoaded = True
    End Sub


    ''' <summary>
    ''' Stops first so no tick fires while Confirm runs; Confirm starts the timer again on its
    ''' return paths.
    ''' </summary>
    Private Sub _SessionStatusTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _SessionStatusTimer.Tick
        SessionStatusTimer.Stop()
        Confirm(SessionGUID)
    End Sub

    Public Event ViewControlled()

    Private Sub RaiseEvent_ViewControlled()
        RaiseEvent ViewControlled()
    End Sub

    Public Event LogginErrorOccured()

    ''' <summary>
    ''' Handlers run before ViewerForm.StopTokensDIVUpdated is called.
    ''' </summary>
    Public Sub RaiseEvent_LogginErrorOccured()
        RaiseEvent LogginErrorOccured()
        ViewerForm.StopTokensDIVUpdated()
    End Sub

    ''' <summary>
    ''' ServerOK is 0 and the next three count up from it, so LicenceControlDown is 1, ServerDown 2
    ''' and Undefined 3; the aliases below reuse these values and compare equal to them.
    ''' </summary>
    Enum ServerStatuses
        ServerOK = 0
        LicenceControlDown
        ServerDown
        Undefined
        ' The session's names for the same answers: status OK, licence control down (level 3), no answer.
        Valid = ServerOK
        NotRemotelyControllable = LicenceControlDown
        SlavedMode = LicenceControlDown
        Offline = Undefined
    End Enum

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)

        ' disposedValue makes only the first call dispose the browser; later calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
            End If

            If _ViewBrowser IsNot Nothing Then _ViewBrowser.Dispose()
        End If
        Me.disposedValue = True

    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
