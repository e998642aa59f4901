' Base for long operations run on a worker thread behind a progress bar. Shared flags track
' whether any process is running. A process created while ThreadingInProcess is False gets a
' progress bar and sets the maximum progress, while processes created during it get neither.
' Setting ThreadingInProcess freezes or thaws the UI displays only when its state changes.
' WaitForLocalThread waits for the thread held in _LocalThread while keeping messages pumping.
' Close then shuts the bar and redraws the GUIs unless threading is still flagged.
Imports WW.Cad.Base

Public MustInherit Class VeltaNoThreadingProcess

#Region "Contained types"
#End Region

#Region "Contained objects"
    Private _ProgressBar As VeltaNoProgressBar
    ''' <summary>
    ''' Nothing until assigned; WaitForLocalThread needs it set.
    ''' </summary>
    Protected _LocalThread As Threading.Thread 'It allows me to check whether thread is still running or not
#End Region

#Region "Contained properties"
    Protected Shared _ThreadingInProcess As Boolean = False
    ''' <summary>
    ''' Shared by all processes and reset by every constructor, so a new process hides an earlier
    ''' error.
    ''' </summary>
    Protected Shared _ErrorOccured As Boolean = False
    Protected _ErrorMessage As String = ""

    Private _OccuredException As Exception = Nothing

    Private Shared _ExceptionStackTrace As String = ""

    Private Shared _SavingThreadOn As Boolean = False

    ' The process that started the current worker thread; processes started while it runs are
    ' nested in it.
    Protected Shared _CurrentFirstThread As VeltaNoThreadingProcess

#End Region

#Region "Exposed properties"

    Public Shared Property ThreadingInProcess() As Boolean
        Get
            Return _ThreadingInProcess
        End Get
        Set(ByVal value As Boolean)
            ' Freeze and thaw happen only on a real change, so setting True or False repeatedly
            ' does not stack them.
            Select Case True
                Case value AndAlso Not _ThreadingInProcess
                    VeltaNoGlobalStuff.Session.FreezeAllUIGalveLixDisplay()
                Case Not value AndAlso _ThreadingInProcess
                    VeltaNoGlobalStuff.Session.ThawAllUIGalveLixDisplay()
            End Select
            _ThreadingInProcess = value
            If Not value Then
                ' Clearing the flag also ends the saving state.
                _SavingThreadOn = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Progress is stored in shared VeltaNoProgressBar fields, so all instances move the same
    ''' counter. Values at or above MaxProgressValue are ignored: with a max of 10, setting 10 keeps
    ''' the previous value.
    ''' </summary>
    Public Overridable Property CurrentProgressValue() As Integer
        Get
            SyncLock Me
                Return VeltaNoProgressBar._CurrentProgessValue
            End SyncLock
        End Get
        Set(ByVal value As Integer)
            SyncLock Me
                If value < Me.MaxProgressValue Then VeltaNoProgressBar._CurrentProgessValue = value
            End SyncLock
        End Set
    End Property
    Public Property MaxProgressValue() As Integer
        Get
            SyncLock Me
                Return VeltaNoProgressBar._MaxProgressValue
            End SyncLock
        End Get
        Set(ByVal value As Integer)
            ' The maximum is kept at 1 or more, and the current value restarts at 1; e.g. setting
            ' 0 gives a maximum of 1 and a current value of 1.
            SyncLock Me
                VeltaNoProgressBar._MaxProgressValue = value
                If VeltaNoProgressBar._MaxProgressValue < 1 Then VeltaNoProgressBar._MaxProgressValue = 1
                VeltaNoProgressBar._CurrentProgessValue = 1
            End SyncLock
        End Set
    End Property
    Protected ReadOnly Property ShowProcess() As Boolean
        Get
            If Me.ProgressBar IsNot Nothing Then Return True
            Return False
        End Get
    End Property
    Protected ReadOnly Property ProgressBar() As VeltaNoProgressBar
        Get
            Return _ProgressBar
        End Get
    End Property
    Public ReadOnly Property LocalThread() As Threading.Thread
        Get
            Return _LocalThread
        End Get
    End Property
    Public Shared Property ErrorOccured() As Boolean
        Get
            Return _ErrorOccured
        End Get
        Set(ByVal value As Boolean)
            _ErrorOccured = value
        End Set
    End Property
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
    End Property
    Protected Property OccuredException() As Exception
        Get
            Return _OccuredException
        End Get
        Set(ByVal value As Exception)
            _OccuredException = value
        End Set
    End Property

    Public Shared Property ExceptionStackTrace As String
        Get
            Return _ExceptionStackTrace
        End Get
        Set(ByVal value As String)
            _ExceptionStackTrace = value
        End Set
    End Property
    Public Shared Property SavingThreadOn() As Boolean
        Get
            Return _SavingThreadOn
        End Get
        Set(ByVal value As Boolean)
            ' Writes the field rather than ThreadingInProcess, so no freeze or thaw happens here.
            _SavingThreadOn = value
            _ThreadingInProcess = value
        End Set
    End Property
#End Region

    Public Sub New(Optional ByVal ProgressText As String = "Processing...")
        Me.ErrorOccured = False
        ' Only a process created while no threading is flagged, and with non-empty text, gets a
        ' progress bar. Other processes have ShowProcess False.
        If Not Me.ThreadingInProcess AndAlso ProgressText <> "" Then
            _ProgressBar = New VeltaNoProgressBar(Me)
            Me.ProgressBar.Text = ProgressText
        End If
        VeltaNoGlobalStuff.Session.LastStackTrace = ""
    End Sub

    Public Sub New(ByVal ProgressText As String, ByVal MaxProgressValue As Integer)
        Me.New(ProgressText)
        ' A nested process leaves the maximum alone, so it does not reset the running process's
        ' progress.
        If Not Me.ThreadingInProcess Then Me.MaxProgressValue = MaxProgressValue
        VeltaNoGlobalStuff.Session.LastStackTrace = ""
    End Sub

#Region "Exposed methods"

    Public Overridable Sub Close()
        If _ProgressBar IsNot Nothing Then _ProgressBar.Close()
        ' GUIs are redrawn only once no thread is flagged as running, so closing a nested process
        ' does not redraw them.
        If Not ThreadingInProcess Then VeltaNoGlobalStuff.Session.InvalidateGUIS()
    End Sub

    ''' <summary>
    ''' Pumps messages every 10 ms until the worker thread has finished, ignoring what a message
    ''' handler throws, so the flag and progress display stay in place under the running worker.
    ''' </summary>
    Protected Sub WaitForLocalThread()
        ' IsAlive is False for a thread that has not started, so in that case the wait ends at
        ' once.
        While LocalThread.IsAlive
            Try
                Application.DoEvents()
            Catch
            End Try
            Threading.Thread.Sleep(10)
        End While
    End Sub

#End Region

#Region "Private Methods"

#End Region


End Class
