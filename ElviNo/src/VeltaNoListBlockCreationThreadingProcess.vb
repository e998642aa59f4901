' Builds a list block from a grid-row query, either on a worker thread while the UI stays
' responsive, or inline when another threading process is already running. The constructor picks
' the path from ThreadingInProcess. MakeListBlock does the work and stores the result in
' ResultListBlock. On the worker path, any failure caught there is rethrown by the constructor.
Imports System.Threading
Public Class VeltaNoListBlockCreationThreadingProcess
    Inherits VeltaNoThreadingProcess


    Public Sub New(GridRowExecutedQuery As VeltaNoInterfaces.IVeltaNoGridRowExecutedQuery, ParentGraphicalObject As VeltaNoGraphicalObject)
        MyBase.New("Processing...")
        Me._GridRowExecutedQuery = GridRowExecutedQuery
        Me._ParentGraphicalObject = ParentGraphicalObject
        Me._LocalThread = New Thread(AddressOf Me.MakeListBlock)
        ' Nested calls run inline on the caller's thread, and a failure there is only recorded in
        ' OccuredException.
        Select Case ThreadingInProcess
            Case True
                Me.MakeListBlock()
            Case Else
                ' The flag is set before Start, so a process created while this one runs takes the
                ' inline path instead of starting a second worker.
                ThreadingInProcess = True
                LocalThread.Start()
                Try
                    ' Pumps window messages every 10 ms until the worker thread ends, so the UI
                    ' and progress display keep updating during the query.
                    Do
                        Application.DoEvents()
                        Thread.Sleep(10)
                        If Not LocalThread.IsAlive Then Exit Do
                    Loop
                Catch ex As Exception
                    WaitForLocalThread()
                    Throw
                Finally
                    ' The flag is reset in Finally, so an exception during the wait does not leave
                    ' later processes forced onto the inline path.
                    ThreadingInProcess = False
                    ProgressBar.Dispose()
                End Try
                ' On the calling thread, this rethrows the exception that MakeListBlock caught on
                ' the worker.
                If Me.OccuredException IsNot Nothing Then Throw Me.OccuredException
        End Select

    End Sub

    ''' <summary>
    ''' Returns the VeltaNoInterfaces.IVeltaNoGridRowExecutedQuery interface related to this VeltaNoListBlockCreationThreadingProcess.
    ''' </summary>
    Private ReadOnly Property GridRowExecutedQuery As VeltaNoInterfaces.IVeltaNoGridRowExecutedQuery
        Get
            Return Me._GridRowExecutedQuery
        End Get
    End Property
    Private _GridRowExecutedQuery As VeltaNoInterfaces.IVeltaNoGridRowExecutedQuery
    ''' <summary>
    ''' Returns the ParentGraphicalObject related to this VeltaNoListBlockCreationThreadingProcess.
    ''' </summary>
    Private ReadOnly Property ParentGraphicalObject As VeltaNoGraphicalObject
        Get
            Return Me._ParentGraphicalObject
        End Get
    End Property
    Private _ParentGraphicalObject As VeltaNoGraphicalObject
    ''' <summary>
    ''' Returns the ResultListBlock related to this VeltaNoListBlockCreationThreadingProcess.
    ''' </summary>
    Public ReadOnly Property ResultListBlock As VeltaNoListBlock
        Get
            Return Me._ResultListBlock
        End Get
    End Property
    Private _ResultListBlock As VeltaNoListBlock

    ''' <summary>
    ''' Will create the corresponding VeltaNoListBlock.
    ''' </summary>
    Public Sub MakeListBlock()
        Try
            Me._ResultListBlock = Me.GridRowExecutedQuery.GetCorrespondingListBlock()
        Catch ex As Exception
            Me.OccuredException = ex
            ' Only the first stack trace is kept, because a non-blank LastStackTrace is left as it
            ' is.
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub

End Class
