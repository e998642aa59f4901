''' <summary>
''' Executes an explorer query for a tree view, or for one of its rows, on a worker thread while the
''' calling thread pumps UI messages. The tree view and its rows belong to the UI; they are reached
''' through their kernel interfaces. When another process is already running, the query runs on the
''' calling thread.
''' </summary>
Public Class VeltaNoTreeViewQueryExecutionThreadingProcess
    Inherits VeltaNoThreadingProcess

    ''' <summary>
    ''' Fills a tree view with the rows of its root query.
    ''' </summary>
    Public Sub New(ByVal TreeView As VeltaNoInterfaces.IVeltaNoTreeView,
                   ByVal RootObject As VeltaNoObject,
                   ByVal InitialQuery As VeltaNoExplorerQuery,
                   ByVal InitialGridViewSetup As VeltaNoInterfaces.TreeViewSetups)
        MyBase.New("Loading...")
        If TreeView Is Nothing Then Exit Sub
        _TreeView = TreeView
        _RootObject = RootObject
        _SourceQuery = InitialQuery
        _InitialGridViewSetup = InitialGridViewSetup
        Run()
    End Sub

    ''' <summary>
    ''' Adds the executed query to a row; the executed query is then in ReturnValue.
    ''' </summary>
    Public Sub New(ByVal GridRow As VeltaNoInterfaces.IVeltaNoGridRowItem, ByVal SourceQuery As VeltaNoExplorerQuery)
        MyBase.New("Loading...")
        If GridRow Is Nothing Then Exit Sub
        _GridRow = GridRow
        _SourceQuery = SourceQuery
        Run()
    End Sub

    Private _TreeView As VeltaNoInterfaces.IVeltaNoTreeView
    Private _GridRow As VeltaNoInterfaces.IVeltaNoGridRowItem
    Private _RootObject As VeltaNoObject
    Private _SourceQuery As VeltaNoExplorerQuery
    Private _InitialGridViewSetup As VeltaNoInterfaces.TreeViewSetups
    Private _ReturnValue As Object

    ''' <summary>
    ''' The executed query added to the row; Nothing for a tree view or when the query failed.
    ''' </summary>
    Public ReadOnly Property ReturnValue As Object
        Get
            Return _ReturnValue
        End Get
    End Property

    Private Sub Run()
        _LocalThread = New Threading.Thread(AddressOf ExecuteQuery)
        Select Case True
            Case VeltaNoThreadingProcess.ThreadingInProcess
                Me.ExecuteQuery()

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
    End Sub

    Public Sub ExecuteQuery()
        Try
            If _GridRow IsNot Nothing Then
                _ReturnValue = _GridRow.AddExecutedQuery(_SourceQuery)
            Else
                ' The tree view's AddExecutedQuery is a member of the UI class, not of the interface.
                Dim TreeViewObject As Object = _TreeView
                TreeViewObject.AddExecutedQuery(_RootObject, _SourceQuery, _InitialGridViewSetup)
            End If
        Catch ex As Exception
            Me.OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub
End Class
