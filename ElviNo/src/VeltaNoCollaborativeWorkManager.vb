Imports System.IO

''' <summary>
''' Enhanced multi-user mode: the users of one shared environment each keep, in its collaboration
''' folder, a list of the files their session has open (one file per session, rewritten every
''' minute). From the other sessions' lists the editor marks the root objects that several users
''' have open, and those saved since this session opened them.
''' </summary>
Public Class VeltaNoCollaborativeWorkManager

    Private ReadOnly _Session As VeltaNoSession
    Private ReadOnly _FolderPath As String
    Private WithEvents _Timer As New Windows.Forms.Timer With {.Interval = 60000}
    ' Full path of each file this session has open, and its last write time when it was opened.
    Private ReadOnly _OpeningTimes As New Dictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)
    Private _OpenedByOthers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal Session As VeltaNoSession, ByVal FolderPath As String)
        _Session = Session
        _FolderPath = FolderPath
    End Sub

    Private ReadOnly Property OwnListPath As String
        Get
            Return Path.Combine(_FolderPath, _Session.SessionID & ".txt")
        End Get
    End Property

    ''' <summary>
    ''' Refreshes at once, then every minute.
    ''' </summary>
    Public Sub ResetTimer()
        _Timer.Stop()
        Refresh()
        _Timer.Start()
    End Sub

    Private Sub _Timer_Tick(sender As Object, e As EventArgs) Handles _Timer.Tick
        Refresh()
    End Sub

    ''' <summary>
    ''' Writes this session's list and reads the others'. A list not rewritten for two periods was
    ''' left by a session that ended, and is not read.
    ''' </summary>
    Public Sub Refresh()
        Try
            Directory.CreateDirectory(_FolderPath)
            Dim OpenedFiles As New List(Of String)
            For Each CurrentWorkObject As VeltaNoWorkObject In _Session.OpenedWorkObjects(Nothing).List
                Dim FullPath As String = CurrentWorkObject.GetFullFilePath(Nothing)
                If FullPath.Trim = "" OrElse Not File.Exists(FullPath) Then Continue For
                OpenedFiles.Add(FullPath)
                If Not _OpeningTimes.ContainsKey(FullPath) Then _OpeningTimes.Add(FullPath, File.GetLastWriteTime(FullPath))
            Next
            File.WriteAllLines(OwnListPath, OpenedFiles)
            Dim OthersFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each ListPath As String In Directory.GetFiles(_FolderPath, "*.txt")
                If String.Equals(ListPath, OwnListPath, StringComparison.OrdinalIgnoreCase) Then Continue For
                If Now - File.GetLastWriteTime(ListPath) > TimeSpan.FromMilliseconds(2 * _Timer.Interval) Then Continue For
                For Each Line As String In File.ReadAllLines(ListPath)
                    If Line.Trim <> "" Then OthersFiles.Add(Line.Trim)
                Next
            Next
            _OpenedByOthers = OthersFiles
        Catch ex As Exception
            ' An unreachable folder leaves the previous information in place.
        End Try
    End Sub

    Public Function IsObjectOpenBySeveralUsers(ByVal SourceObject As VeltaNoObject) As Boolean
        If SourceObject Is Nothing Then Return False
        Return _OpenedByOthers.Contains(SourceObject.GetFullFilePath(Nothing))
    End Function

    ''' <summary>
    ''' True when the file on disk is newer than it was when this session opened it.
    ''' </summary>
    Public Function WasObjectSavedSinceOpeningIt(ByVal SourceObject As VeltaNoObject) As Boolean
        If SourceObject Is Nothing Then Return False
        Dim FullPath As String = SourceObject.GetFullFilePath(Nothing)
        If Not _OpeningTimes.ContainsKey(FullPath) OrElse Not File.Exists(FullPath) Then Return False
        Return File.GetLastWriteTime(FullPath) > _OpeningTimes(FullPath)
    End Function
End Class
