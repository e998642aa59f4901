' Loads the catalogue folder's work-object files, either on the calling thread or on a worker
' thread while the UI keeps processing events. LoadClassCatalogueContent does the work in both
' cases. A failure on one file goes into FilesWithLoadError, and any other failure is stored in
' OccuredException. The constructor rethrows that stored exception once loading ends; otherwise it
' shows one message listing every failed file.
Imports System.IO
''' <summary>
''' Loads every ".VeltaNoFile" file in the catalogue folder. A file that fails to load is listed and
''' reported without stopping the rest.
''' </summary>
Public Class VeltaNoClassCatalogueContentLoadingProcess
    Inherits VeltaNoThreadingProcess

    Public Sub New(ByVal ClassCatalogue As VeltaNoClassCatalogue)

        MyBase.New("Loading...")

        ' Without a catalogue nothing is loaded and no message is shown, but the base constructor
        ' has already run.
        If ClassCatalogue Is Nothing Then Exit Sub
        _ClassCatalogue = ClassCatalogue
        _LocalThread = New Threading.Thread(AddressOf LoadClassCatalogueContent)


        ' Select Case True takes the first branch whose condition is True, so a threaded process
        ' that is already running wins over the paste flag and the load runs inline.
        Select Case True
            Case VeltaNoThreadingProcess.ThreadingInProcess
                Me.LoadClassCatalogueContent()

            ' NoneAsynchronusPaste forces the load to run on the calling thread.
            Case VeltaNoGlobalStuff.Session.ClipBoard.NoneAsynchronusPaste
                Me.LoadClassCatalogueContent()

            Case Else
                VeltaNoThreadingProcess.ThreadingInProcess = True
                LocalThread.Start()

                Try
                    ' Checks every 10 ms, letting the UI process events, until the worker thread
                    ' has finished.
                    Do
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                        If LocalThread.IsAlive = False Then Exit Do
                    Loop
                Catch ex As Exception
                    WaitForLocalThread()
                    Throw
                Finally
                    ' This runs on both success and failure, so the shared flag never stays set
                    ' after this load.
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try

                If Me.OccuredException IsNot Nothing Then
                    Throw OccuredException
                End If

        End Select

        ' This check covers the two inline branches, where the check after the worker thread does
        ' not run.
        If Me.OccuredException IsNot Nothing Then
            Throw OccuredException
        End If

        ' Runs after both the inline and the threaded load. It is skipped when an exception was
        ' rethrown above.
        If Me.FilesWithLoadError.Count > 0 Then
            Dim MessageString As String = ""

            For Each FileName As String In Me.FilesWithLoadError
                ' A newline goes only before the second and later paths. Paths a and b give a,
                ' then a newline, then b.
                If MessageString.Trim <> "" Then
                    MessageString = MessageString + vbNewLine
                End If

                MessageString = MessageString + FileName
            Next

            Me.ClassCatalogue.Session.ShowMessage("An error occured trying to load the following file(s):" & vbNewLine & vbNewLine & MessageString, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

    End Sub

    Private _ClassCatalogue As VeltaNoClassCatalogue
    Private ReadOnly Property ClassCatalogue() As VeltaNoClassCatalogue
        Get
            Return _ClassCatalogue
        End Get
    End Property

    Private ReadOnly Property FilesWithLoadError() As List(Of String)
        Get
            Return _FilesWithLoadError
        End Get
    End Property

    Private _FilesWithLoadError As New List(Of String)
    Public Sub LoadClassCatalogueContent()
        Try
            Dim FolderPath As String = Me.ClassCatalogue.Path
            ' A missing folder loads nothing and reports nothing.
            If Directory.Exists(FolderPath) = False Then Exit Sub

            Dim FilePaths() As String = Directory.GetFiles(FolderPath)

            For Each FilePath As String In FilePaths
                ' The extension comparison ignores case and surrounding spaces.
                If Not Path.GetExtension(FilePath).Trim.ToUpper = ".VeltaNoFile".ToUpper Then Continue For
                Try
                    VeltaNoWorkObject.LoadWorkObject(VeltaNoIO.VeltaNoIOTypes.File, Me.ClassCatalogue, FilePath, False, "")
                Catch ex As Exception
                    Me.FilesWithLoadError.Add(FilePath)
                End Try
            Next
        Catch ex As Exception
            Me.OccuredException = ex
            ' An existing stack trace is not overwritten, so the earliest recorded one is kept.
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub

End Class
