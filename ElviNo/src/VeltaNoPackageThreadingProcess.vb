' Writes a work object to a package file through its environment's PackageWorkObject on a worker
' thread, recording success in PackageReturnStatus. The constructor needs a non-empty catalogue ID
' and a path, taken either from the argument or from a save dialog. Without either, it returns
' with the status False and no thread started. Otherwise it starts the thread and pumps UI
' messages until it ends, or calls Package directly when ThreadingInProcess is already set.
' Package captures any exception, which the constructor rethrows afterwards.
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo.VeltaNoIO
Public Class VeltaNoPackageThreadingProcess
    Inherits VeltaNoThreadingProcess

    '******************* own properties ******************
    Private OccuredException As Exception
    '******************* Public properties ******************
    Public ReadOnly Property SourceWorkObject As VeltaNoWorkObject
        Get
            Return _SourceWorkObject
        End Get
    End Property
    Private ReadOnly Property PackageFilePath As String
        Get
            Return _PackageFilePath
        End Get
    End Property
    Public ReadOnly Property PackageReturnStatus As Boolean
        Get
            Return _PackageReturnStatus
        End Get
    End Property
    '******************* Fields ******************
    Private _SourceWorkObject As VeltaNoWorkObject
    Private _PackageFilePath As String
    Private _PackageReturnStatus As Boolean = False
    '**************************** Constructor **********************************
    Public Sub New(ByVal WorkObjectToPackage As VeltaNoWorkObject, Optional PackageFilePath As String = "")
        MyBase.New("Packaging...")
        _SourceWorkObject = WorkObjectToPackage
        _PackageFilePath = PackageFilePath
        ' A work object without a catalogue ID is not packaged; the constructor returns before any
        ' dialog, leaving PackageReturnStatus False.
        Dim CatalogueID As String = WorkObjectToPackage.CatalogueIDProperty.GetValue(WorkObjectToPackage, True)
        If CatalogueID.Trim = "" Then
            Exit Sub
        End If
        ' The save dialog appears only when no path was passed and a UI exists. It proposes the
        ' work object's file name with the package extension, e.g. a FilePath ending "Pump.xyz"
        ' gives "Pump.VeltaNoPackage".
        If _PackageFilePath = "" And SourceWorkObject.Session.ActiveUI IsNot Nothing Then
            _PackageFilePath = WorkObjectToPackage.Session.ActiveUI.ShowSaveAsFileDialog("", IO.Path.GetFileNameWithoutExtension(WorkObjectToPackage.FilePath) & ".VeltaNoPackage", "VeltaNo package files (*.VeltaNoPackage)|*.VeltaNoPackage")
        End If
        ' A cancelled dialog can give Nothing or an empty string, and with no UI and no path
        ' passed the path stays empty; each case ends here without packaging.
        If _PackageFilePath Is Nothing Then Exit Sub
        If _PackageFilePath.Trim = "" Then Exit Sub
        _LocalThread = New Threading.Thread(AddressOf Package)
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
                    ' Keep waiting for the worker before the progress display is disposed.
                    WaitForLocalThread()
                    Throw
                Finally
                    ' Runs after a normal end or an error in the wait loop, so the flag is cleared
                    ' and the progress bar disposed either way.
                    ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try
                If OccuredException IsNot Nothing Then
                    Throw OccuredException
                End If
            Case True
                Package()
                If OccuredException IsNot Nothing Then
                    Throw OccuredException
                End If
        End Select
    End Sub

    '***************************** Sub routines ************************
    Public Sub Package()
        Try
            ' Passes this process along with the work object and path; if an exception is caught,
            ' PackageReturnStatus keeps its initial False.
            _PackageReturnStatus = SourceWorkObject.Environment(True).PackageWorkObject(SourceWorkObject, PackageFilePath, Me)
        Catch ex As Exception
            OccuredException = ex
            ' Only the first trace is kept, because the constructor's Throw OccuredException
            ' replaces the exception's original stack trace.
            If (Session.LastStackTrace.Trim = "") Then
                Session.LastStackTrace = ex.StackTrace
            End If
        End Try
    End Sub
End Class
