''' <summary>
''' Closes open revisions for a set of files, where each dictionary entry maps a file path to the
''' object ID of a revision. The constructor checks and stores its inputs. If another threaded
''' process is already active, it runs the closing loop on the current thread. Otherwise it starts
''' the loop on a worker thread and keeps the UI responsive until the worker ends. The loop loads
''' each file's work object, finds the revision by ID, stamps and closes it if it is open, then
''' saves and closes the object. Errors are stored in OccuredException and rethrown by the
''' constructor on the caller's thread. The shared ThreadingInProcess flag and _CurrentFirstThread
''' let nested processes run inline, and only the outermost process advances the progress bar.
''' </summary>
Public Class VeltaNoClosingSubElementsRevisionThreadingProcess
    Inherits VeltaNoThreadingProcess

    Public Sub New(ByVal FilePaths As Dictionary(Of String, String), _
                   ByVal CallingObject As VeltaNoWorkObject, _
                   ByVal RevisionApprovedBy As String, _
                   ByVal RevDescription As String)

        MyBase.New("Closing" & vbCrLf & "revision...")

        ' Missing or blank input makes the constructor return quietly after base construction,
        ' with no thread created, no revision touched and no exception.
        If FilePaths Is Nothing OrElse FilePaths.Count = 0 OrElse _
           CallingObject Is Nothing OrElse _
           RevisionApprovedBy Is Nothing OrElse RevisionApprovedBy.Trim = "" OrElse _
           RevDescription Is Nothing OrElse RevDescription.Trim = "" Then Exit Sub

        _FilePaths = FilePaths
        ' The maximum is one step per file, and it is set only by the outermost process, because
        ' only that process advances the bar in the loop.
        If VeltaNoThreadingProcess.ThreadingInProcess = False Then Me.MaxProgressValue = FilePaths.Count
        _CallingObject = CallingObject
        _RevApprovedBy = RevisionApprovedBy
        _RevDescription = RevDescription
        _LocalThread = New Threading.Thread(AddressOf CloseSubElementsRevision)


        ' When another process is already running, the work runs inline on the current thread and
        ' its stored exception is rethrown there. Otherwise it runs on a worker while the UI
        ' thread pumps messages every 10 ms until the worker ends.
        Select Case True
            Case VeltaNoThreadingProcess.ThreadingInProcess
                Me.CloseSubElementsRevision()
                If Me.OccuredException IsNot Nothing Then Throw Me.OccuredException

            Case Else
                VeltaNoThreadingProcess.ThreadingInProcess = True
                ' Registering as the first thread makes "CurrentFirstThread Is Me" true inside the
                ' loop. A nested process that runs inline does not replace this registration.
                VeltaNoThreadingProcess._CurrentFirstThread = Me
                LocalThread.Start()

                Try
                    Do
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                        If LocalThread.IsAlive = False Then Exit Do
                    Loop
                Catch ex As Exception
                    ' An exception raised while pumping messages, for example from a DoEvents
                    ' handler, goes through WaitForLocalThread before it is rethrown.
                    WaitForLocalThread()
                    Throw
                Finally
                    ' The shared flag is cleared and the progress bar disposed on every path, so a
                    ' later process can start its own worker again.
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try

                ' The worker cannot throw to the caller, so its stored exception is raised here
                ' once the thread has ended.
                If Me.OccuredException IsNot Nothing Then
                    Throw OccuredException
                End If
        End Select

    End Sub

    ' ************************************************************************************************
    ' Description:
    '   - FilePaths: List of path of files for which the revision has to be closed on their sub elements.
    ' ************************************************************************************************
    Private _FilePaths As Dictionary(Of String, String)
    Private _CallingObject As VeltaNoWorkObject
    Private _RevApprovedBy As String
    Private _RevDescription As String
    Private ReadOnly Property FilePaths() As Dictionary(Of String, String)
        Get
            Return _FilePaths
        End Get
    End Property
    Private ReadOnly Property CallingObject() As VeltaNoWorkObject
        Get
            Return _CallingObject
        End Get
    End Property

    Private ReadOnly Property RevDescription() As String
        Get
            Return _RevDescription
        End Get
    End Property
    Private ReadOnly Property RevApprovedBy() As String
        Get
            Return _RevApprovedBy
        End Get
    End Property

    Private ReadOnly Property CurrentFirstThread() As VeltaNoThreadingProcess
        Get
            Return _CurrentFirstThread
        End Get
    End Property


    Public Sub CloseSubElementsRevision()
        Try
            For Each de As KeyValuePair(Of String, String) In FilePaths
                ' For example, with three files the bar goes 1, 2, 3 and reaches the
                ' MaxProgressValue of 3.
                If CurrentFirstThread Is Me Then Me.CurrentProgressValue += 1
                Dim FilePath As String = de.Key
                Dim RevisionID As String = de.Value
                Dim LoadedObjects As List(Of VeltaNoObject) = VeltaNoGlobalStuff.Session.LoadWorkObject(FilePath, True, Nothing)
                Dim TargetWorkObject As VeltaNoWorkObject = Nothing

                If LoadedObjects IsNot Nothing AndAlso LoadedObjects.Count > 0 Then
                    ' Only the first loaded object is considered. If it is not a work object or
                    ' has no configuration tools, that file is skipped without error.
                    TargetWorkObject = TryCast(LoadedObjects(0), VeltaNoWorkObject)

                    If TargetWorkObject IsNot Nothing AndAlso TargetWorkObject.ChildConfigurationTools IsNot Nothing Then
                        Dim Rev As VeltaNoRevision = TargetWorkObject.ChildConfigurationTools.GetRevisionByObjectID(RevisionID)

                        ' A revision that is missing or not Open is left alone, and its file is
                        ' then neither saved nor closed.
                        If Rev IsNot Nothing AndAlso Rev.Status = VeltaNoRevision.RevisionStatus.Open Then
                            Rev.ClosedDate = Now
                            Rev.ApprovedBy = RevApprovedBy
                            Rev.Description = RevDescription
                            Rev.Status = VeltaNoRevision.RevisionStatus.Closed


                            TargetWorkObject.Save(True, True, False, False, False)
                            TargetWorkObject.CloseObject(False)
                        End If
                    End If
                End If

            Next
        Catch ex As Exception
            ' The first failure ends the whole loop, while files already handled stay saved.
            ' LastStackTrace is written only when it is empty, so the earliest trace is kept.
            Me.OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try

    End Sub

End Class
