' Starts an import of a DWG or DXF drawing as soon as it is constructed, and asks for a file
' through the active UI when no path is given. The constructor checks the file, picks the import
' type, builds a VeltaNoDrawingImport in the session saving folder and shows it in an explorer
' view. If any of these steps fails, construction ends quietly. ImportDrawingFile then does the
' work: on a worker thread while the constructor pumps UI events, or directly on the calling
' thread when another threading process already holds the shared flag. The result is exposed
' through ImportedGraphicalBlock, and any failure is kept in OccuredException.
Partial Public Class VeltaNoDWGImportThreadingProcess
       Inherits VeltaNoThreadingProcess

    Private _ImportType As VeltaNoDWGTools.ExportTypes

    Private _FilePath As String

    Private _ImporType As VeltaNoDWGTools.ExportTypes

    Private _DrawingImport As VeltaNoDrawingImport

    Private _ImportedGraphicalBlock As ElviNo.VeltaNoGraphicalBlock

    ' In silent mode the import shows no error message.
    Private _SilentMode As Boolean

    ''' <summary>
    ''' A blank or missing path opens a file dialog, but only when the session has an active UI;
    ''' otherwise the blank path fails the existence check below.
    ''' </summary>
    Sub New(Optional ByVal FilePath As String = "", Optional ByVal SilentMode As Boolean = False)
        MyBase.New("Importing...")
        _SilentMode = SilentMode

        If FilePath.Trim = "" Then

            If VeltaNoGlobalStuff.Session.ActiveUI IsNot Nothing Then
                FilePath = VeltaNoGlobalStuff.Session.ActiveUI.ShowOpenFileDialog("", "", "")
            End If

        End If

        ' A path that names no existing file ends construction here, so _FilePath stays unset and
        ' ImportedGraphicalBlock stays Nothing.
        If System.IO.File.Exists(FilePath) = False Then
            Exit Sub
        End If

        _FilePath = FilePath

        ' Only the message depends on the extension check; whether to stop is decided by
        ' GetImportType below.
        If IsValidDrawingFile(FilePath) = False AndAlso Not _SilentMode Then
            VeltaNoGlobalStuff.Session.ShowMessage("The selected file is not valid." +
                                        "<br><br>" +
                                        "Import process is compitible with DWG or DXF files only.",
                                        System.Windows.Forms.MessageBoxButtons.OK,
                                        System.Windows.Forms.MessageBoxIcon.Exclamation)
        End If

        _ImportType = ElviNo.VeltaNoDWGTools.GetImportType(FilePath)

        ' An Undefined type ends construction without any message, even outside silent mode.
        If ImportType = ElviNo.VeltaNoDWGTools.ExportTypes.Undefined Then
            Exit Sub
        End If

        _DrawingImport = New ElviNo.VeltaNoDrawingImport(VeltaNoGlobalStuff.Session.SavingFolder, FilePath)

        ' A creation error reported by the import object ends construction with nothing imported
        ' and no message shown.
        If DrawingImport.CreationError = True Then
            Exit Sub
        End If

        ' A Nothing result from ShowExplorer ends construction; with no active UI this check is
        ' skipped and the import goes ahead.
        If VeltaNoGlobalStuff.Session.ActiveUI IsNot Nothing AndAlso
           VeltaNoGlobalStuff.Session.ActiveUI.ShowExplorer(DrawingImport,
                                                              VeltaNoInterfaces.VeltaNoViewSetups.List,
                                                              VeltaNoInterfaces.TreeViewSetups.NewTV4,
                                                              "",
                                                              DrawingImport.DefaultQuery,
                                                              True,
                                                              "",
                                                              False,
                                                              False,
                                                              False,
                                                              False) Is Nothing Then
            Exit Sub
        End If

        Select Case True
            ' Another process already holds the shared flag, so the import runs on this thread
            ' with no wait loop, no progress bar disposal and no message; the caller has to read
            ' OccuredException itself.
            Case VeltaNoThreadingProcess.ThreadingInProcess
                ImportDrawingFile()
            Case Else
                VeltaNoThreadingProcess.ThreadingInProcess = True
                _LocalThread = New System.Threading.Thread(AddressOf ImportDrawingFile)
                LocalThread.Start()
                Try
                    ' Polls every 10 ms and calls DoEvents so the UI keeps responding while the
                    ' worker runs; the loop ends once the thread has finished.
                    Do
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(10)
                        If LocalThread.IsAlive = False Then
                            Exit Do
                        End If
                    Loop
                Catch ex As Exception
                    ' WaitForLocalThread is called before anything is recorded, and an exception
                    ' already stored by the worker is kept in preference to this one.
                    WaitForLocalThread()
                    If OccuredException Is Nothing Then OccuredException = ex
                Finally
                    ' The shared flag is cleared on every outcome, so later processes can start
                    ' their own threads.
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                End Try
                ProgressBar.Dispose()
                ' Silent mode suppresses both the exception message and any ErrorMessage text.
                If _SilentMode Then
                ElseIf OccuredException IsNot Nothing Then
                    VeltaNoGlobalStuff.Session.ShowMessage("An error occured while attempting to export to DWG/DXF." + "<br><br>" _
                                                              + "Error detail:" + OccuredException.Message,
                                                          System.Windows.Forms.MessageBoxButtons.OK,
                                                          System.Windows.Forms.MessageBoxIcon.Exclamation)
                Else
                    ' With no exception, a non-blank ErrorMessage set during the import is shown.
                    If ErrorMessage.Trim <> "" Then
                        VeltaNoGlobalStuff.Session.ShowMessage(ErrorMessage,
                                                              System.Windows.Forms.MessageBoxButtons.OK,
                                                              System.Windows.Forms.MessageBoxIcon.Exclamation)
                    End If
                End If
        End Select
    End Sub

    Private ReadOnly Property ImportType As VeltaNoDWGTools.ExportTypes
        Get
            Return _ImportType
        End Get
    End Property

    Private ReadOnly Property FilePath As String
        Get
            Return _FilePath
        End Get
    End Property

    Private ReadOnly Property ImporType As VeltaNoDWGTools.ExportTypes
        Get
            Return _ImporType
        End Get
    End Property

    Private ReadOnly Property DrawingImport As VeltaNoDrawingImport
        Get
            Return _DrawingImport
        End Get
    End Property

    ReadOnly Property ImportedGraphicalBlock As ElviNo.VeltaNoGraphicalBlock
        Get
            Return _ImportedGraphicalBlock
        End Get
    End Property

    ''' <summary>
    ''' Runs the import through a new VeltaNoDWGTools and passes this process along to it. It never
    ''' throws: it stores the exception instead, and records its stack trace in the session only
    ''' when none is recorded yet.
    ''' </summary>
    Sub ImportDrawingFile()

        Try

            Dim CurrentManager As New ElviNo.VeltaNoDWGTools

            _ImportedGraphicalBlock = CurrentManager.ImportDWGFile(DrawingImport,
                                                                   VeltaNoGlobalStuff.Session,
                                                                   ImportType,
                                                                   Me)
        Catch ex As Exception
            OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then
                VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Accepts only the .DWG and .DXF extensions, ignoring case and surrounding spaces; a path that
    ''' GetExtension cannot handle yields False instead of an exception.
    ''' </summary>
    Private Function IsValidDrawingFile(ByVal FilePath As String) As Boolean

        Dim RetVal As Boolean

        Try
            Select Case System.IO.Path.GetExtension(FilePath).Trim.ToUpper
                Case ".DWG", ".DXF"
                    RetVal = True
                Case Else
                    RetVal = False
            End Select
        Catch ex As Exception
            RetVal = False
        End Try

        Return RetVal

    End Function

End Class
