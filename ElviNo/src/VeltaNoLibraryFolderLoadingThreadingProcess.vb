' Walks every thumbnail of a library folder, reading its Children and setting its Angle to zero,
' behind a progress bar that is forced to show. As with the other processes, the work runs on a
' worker thread while the constructor pumps UI messages, or inline when ThreadingInProcess is
' already set. LibraryFolderContentLoading is True during the walk and reset whether it completes
' or fails. Any exception is captured and rethrown by the constructor.
Imports ElviNo.VeltaNoGlobalStuff
Public Class VeltaNoLibraryFolderLoadingThreadingProcess
    Inherits VeltaNoThreadingProcess
    ''' <summary>
    ''' Shared, so one value is seen by every instance and, being Friend, by the rest of the
    ''' assembly.
    ''' </summary>
    Friend Shared _LibraryFolderContentLoading As Boolean = False
    Public Property LibraryFolderContentLoading As Boolean
        Get
            SyncLock Me
                Return _LibraryFolderContentLoading
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock Me
                _LibraryFolderContentLoading = value
            End SyncLock
        End Set
    End Property
    Private ReadOnly Property SourceLibraryFolder As VeltaNoLibraryFolder
        Get
            Return _SourceLibraryFolder
        End Get
    End Property
    Private _SourceLibraryFolder As VeltaNoLibraryFolder
    Private OccuredException As Exception
    Public Sub New(ByVal SourceLibraryFolder As VeltaNoLibraryFolder)
        MyBase.New("Loading...")
        If Me.ProgressBar IsNot Nothing Then Me.ProgressBar.AllwaysShow = True
        _SourceLibraryFolder = SourceLibraryFolder
        _LocalThread = New Threading.Thread(AddressOf LoadThumbnails)
        ' GetAllThumbnails is called here for the count and again in LoadThumbnails for the items,
        ' so the maximum matches the walked list only if the folder is unchanged in between.
        MaxProgressValue = Me.SourceLibraryFolder.GetAllThumbnails.Count
        Select Case ThreadingInProcess
            Case False
                ThreadingInProcess = True
                LocalThread.Start()
                Try
                    While True
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                        If LocalThread.IsAlive = False Then Exit While
                    End While
                Catch ex As Exception
                    WaitForLocalThread()
                    Throw
                Finally
                    ThreadingInProcess = False
                    If Me.ProgressBar IsNot Nothing Then Me.ProgressBar.Dispose()
                End Try
                If OccuredException IsNot Nothing Then
                    Throw OccuredException
                End If
            Case True
                LoadThumbnails()
                If OccuredException IsNot Nothing Then
                    Throw OccuredException
                End If
        End Select
    End Sub
    Private Sub LoadThumbnails()
        Try
            LibraryFolderContentLoading = True
            For Each x As VeltaNoGraphicalObject In SourceLibraryFolder.GetAllThumbnails.List
                ' Progress advances before each thumbnail's work, so after n thumbnails the
                ' counter has risen by n.
                CurrentProgressValue += 1
                Dim dict As VeltaNoDictionary = x.Children
                x.Angle(Nothing) = 0
            Next
            LibraryFolderContentLoading = False
        Catch ex As Exception
            OccuredException = ex
            ' Cleared on the failure path as well, so an exception does not leave the flag set.
            LibraryFolderContentLoading = False
            If Session.LastStackTrace.Trim() = "" Then
                Session.LastStackTrace = ex.StackTrace
            End If
        End Try
    End Sub
End Class
