' Imports I/O definitions from a file into a work object's current library, using a worker thread
' while the caller pumps UI messages. The constructor checks its inputs and asks for a file if
' needed. It then either starts the thread and waits or, when ThreadingInProcess is already set,
' calls ImportIOs directly. ImportIOs stores any exception, and the constructor rethrows it after
' the work ends, so construction either completes the import or throws.
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo.VeltaNoIO
Public Class VeltaNoIOImportThreadingProcess
    Inherits VeltaNoThreadingProcess

    '******************* own properties ******************
    Private ReadOnly Property CurrentWorkObject As VeltaNoWorkObject
        Get
            Return _CurrentWorkObject
        End Get
    End Property
    Private OccuredException As Exception

    '******************* Public properties ******************
    Public ReadOnly Property FilePath As String
        Get
            Return _FilePath
        End Get
    End Property
    Public ReadOnly Property NumberOfImportedIOs As Integer
        Get
            Return _NumberOfImportedIOs
        End Get
    End Property
    '******************* Fields ******************
    Private _CurrentWorkObject As VeltaNoWorkObject
    Private _FilePath As String = ""
    Private _NumberOfImportedIOs As Integer = 0
    '******************* Constructor ******************
    Public Sub New(CurrentWorkObject As VeltaNoWorkObject, Optional FilePath As String = "")
        MyBase.New("Importing...")
        _CurrentWorkObject = CurrentWorkObject
        ' Without a work object or library, the constructor returns silently, no thread starts,
        ' and NumberOfImportedIOs stays 0.
        If Me.CurrentWorkObject Is Nothing Then Exit Sub
        If Me.CurrentWorkObject.CurrentLibrary Is Nothing Then Exit Sub
        ' A path that names no existing file, including the default empty string, opens a file
        ' dialog; a cancelled or nonexistent choice then returns without importing.
        If IO.File.Exists(FilePath) = False Then
            FilePath = Session.ActiveUI.ShowOpenFileDialog("", "", "")
        End If
        If FilePath Is Nothing Then Exit Sub
        If IO.File.Exists(FilePath) = False Then Exit Sub
        _FilePath = FilePath
        _LocalThread = New Threading.Thread(AddressOf ImportIOs)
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
                    ' Passes the error on once the worker thread has finished.
                    WaitForLocalThread()
                    Throw
                Finally
                    ' Runs whether the wait loop ended normally or threw, so the flag is cleared
                    ' and the progress bar disposed in both cases.
                    ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try
                If OccuredException IsNot Nothing Then
                    Throw OccuredException
                End If
            Case True
                ImportIOs()
                If OccuredException IsNot Nothing Then
                    Throw OccuredException
                End If
        End Select
    End Sub

    '******************** Sub routines *************************

    Public Sub ImportIOs()
        Try
            _NumberOfImportedIOs = VeltaNoIOIImporter.ImportIOsFromFile(CurrentWorkObject, CurrentWorkObject.CurrentLibrary, FilePath, Me)
        Catch ex As Exception
            OccuredException = ex
            ' Only the first recorded trace is kept; saving it here matters because Throw
            ' OccuredException in the constructor replaces the exception's stack trace with the
            ' rethrow site.
            If (Session.LastStackTrace.Trim = "") Then
                Session.LastStackTrace = ex.StackTrace
            End If
        End Try
    End Sub


End Class
