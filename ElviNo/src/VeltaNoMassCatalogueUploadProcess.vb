''' <summary>
''' Uploads catalogue files from the current environment to the on-line catalogue and skips names
''' already recorded as present. Construction starts MassUpload, which reads
''' CurrentCatalogueContent.txt (a part count line followed by upper-cased file names). It walks
''' every file under the environment's Catalogue folder, sends each new file whose folder names an
''' eligible class, and writes the updated name set back to the same file. The count from the first
''' line caps the progress range and is written back unchanged. When the upload runs on its own
''' thread, the constructor reports how many files were left unvisited; failures are rethrown from
''' OccuredException.
''' </summary>
Public Class VeltaNoMassCatalogueUploadProcess
      Inherits VeltaNoThreadingProcess

    Private _FilesRemaining As Integer

    Property FilesRemaining As Integer
        Get
            Return _FilesRemaining
        End Get
        Set(ByVal value As Integer)
            _FilesRemaining = value
        End Set
    End Property

    Public Sub New()
        MyBase.New("Uploading...")

        ' Without the content file nothing is started and no message is shown.
        If VeltaNoGlobalStuff.Session.IsOnLineCatalogueContentFilePresent = False Then
            Exit Sub
        End If

        _LocalThread = New System.Threading.Thread(AddressOf MassUpload)
        ' If another process already holds the flag, the upload runs on the calling thread. In
        ' that case no completion message is shown and an exception stored in OccuredException
        ' is rethrown.
        If VeltaNoThreadingProcess.ThreadingInProcess = True Then
            MassUpload()
            If OccuredException IsNot Nothing Then
                Throw OccuredException
            End If
        Else
            VeltaNoThreadingProcess.ThreadingInProcess = True
            LocalThread.Start()
            Try
                ' Polls every 10 ms with DoEvents so the UI stays responsive until the worker
                ' thread ends.
                Do
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(10)
                    If LocalThread.IsAlive = False Then
                        Exit Do
                    End If
                Loop
            Catch ex As Exception
                ' WaitForLocalThread runs before the rethrow, and before the Finally clears the
                ' shared flag.
                WaitForLocalThread()
                Throw
            Finally
                VeltaNoThreadingProcess.ThreadingInProcess = False
                ProgressBar.Dispose()
            End Try
            If OccuredException IsNot Nothing Then
                Throw OccuredException
            Else
                Dim Message As String = "Mass upload finished."

                Message += "<br><br>"

                ' FilesRemaining is only reported when positive; a run that visited every file
                ' leaves it at -1 and so reports none remaining.
                If FilesRemaining > 0 Then
                    Message += FilesRemaining.ToString + " remaining files to process for this environment."
                Else
                    Message += "No remaining files to process for this environment."
                End If


                VeltaNoGlobalStuff.Session.ShowMessage(Message,
                                                      System.Windows.Forms.MessageBoxButtons.OK,
                                                      System.Windows.Forms.MessageBoxIcon.Asterisk)
            End If
        End If
    End Sub

    Public Sub MassUpload()

        Try

            Dim FileContentArray As String() = GetFileContentArray()

            ' Content with no CRLF splits into a single element, the count line alone, so nothing
            ' is uploaded.
            If FileContentArray.GetUpperBound(0) = 0 Then
                Exit Sub
            End If

            ' The first line must parse as a number; otherwise CInt throws and the Catch below
            ' stores the exception.
            Dim NumberOfPartsExisting As Integer = CInt(FileContentArray(0))

            If NumberOfPartsExisting < 1 Then
                Exit Sub
            End If

            ' Progress counts successful uploads against this number, not against the number of
            ' files found.
            MaxProgressValue = NumberOfPartsExisting

            ' Check files that already exist on-line.
            ' We will only upload those that do not exist.
            Dim ExistingFilesHashSet As HashSet(Of String) = GetExistingFilesHashSet(FileContentArray)

            Dim FilePaths() As String = System.IO.Directory.GetFiles(VeltaNoGlobalStuff.Session.Environment.EnvironmentPath + System.IO.Path.DirectorySeparatorChar + "Catalogue",
                                                                     "*",
                                                                     IO.SearchOption.AllDirectories)

            Dim CurrentDirectoryListIndex As Integer = 0

            Dim FilesRemainingUpperBound As Integer = FilePaths.GetUpperBound(0)

            For Each FilePath As String In FilePaths

                ' Matching uses the upper-cased file name without extension, so same-named files
                ' in different class folders or with different extensions count as one.
                If HasFileBeenUploadedAlready(ExistingFilesHashSet, FilePath) = True Then
                    CurrentDirectoryListIndex += 1
                    Continue For
                End If

                If MayBeValidPart(FilePath) = True Then
                    ' Only a True result counts as uploaded; a failed send leaves the name out of
                    ' the set, so the file is tried again on the next run.
                    If VeltaNoGlobalStuff.Session.Environment.SendToOnLineCatalogue(FilePath) = True Then
                        CurrentProgressValue += 1
                        ' Adding the name also stops a later file with the same name from being
                        ' sent in this run.
                        ExistingFilesHashSet.Add(System.IO.Path.GetFileNameWithoutExtension(FilePath).Trim.ToUpper)
                        ' The run stops one upload short of the count: with a count of 5 it exits
                        ' after the fourth successful upload.
                        If Me.CurrentProgressValue = MaxProgressValue - 1 Then
                            Exit For
                        End If
                    End If
                End If

                CurrentDirectoryListIndex += 1

            Next

            ' The index counts visited files, except the one that triggered Exit For. With 10
            ' files (upper bound 9) and an exit at the fourth file, the index is 3, giving 6
            ' remaining; a full pass ends with index 10 and a value of -1.
            FilesRemaining = FilesRemainingUpperBound - CurrentDirectoryListIndex

            ' Writes to CurrentEnvironmentsPath\CurrentCatalogueContent.txt the part count and the files
            ' that exist when upload process is finished. This is meant to improve performance by avoiding
            ' redundant checks.
            WriteFileContentInfo(ExistingFilesHashSet, NumberOfPartsExisting)

        Catch ex As Exception
            OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then
                VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Recreates the file from scratch, deleting the old copy so the append-mode writer starts
    ''' empty. It writes the count first, then one name per line in HashSet order, and skips blank
    ''' names such as the empty entry left by a trailing line break.
    ''' </summary>
    Private Sub WriteFileContentInfo(ByVal ExistingOnLineCatalogueFilesHashSet As HashSet(Of String),
                                     ByVal NumberOfPartsToUpload As Integer)

        Try

            Dim CurrentFilePath As String = VeltaNoGlobalStuff.Session.CurrentEnvironmentsPath + System.IO.Path.DirectorySeparatorChar + "CurrentCatalogueContent.txt"

            If IO.File.Exists(CurrentFilePath) = True Then
                IO.File.Delete(CurrentFilePath)
            End If

            Dim SW As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(CurrentFilePath, True)
            SW.WriteLine(NumberOfPartsToUpload.ToString)

            For Each CurrentLine As String In ExistingOnLineCatalogueFilesHashSet
                If CurrentLine.Trim <> "" Then
                    SW.WriteLine(CurrentLine)
                End If
            Next CurrentLine

            SW.Close()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole content file and splits it on CRLF, keeping empty entries, so the first
    ''' element is the count line and a trailing line break yields a final empty element.
    ''' </summary>
    Private Function GetFileContentArray() As String()

        Try
            Dim FileContent As String = My.Computer.FileSystem.ReadAllText(VeltaNoGlobalStuff.Session.CurrentEnvironmentsPath + System.IO.Path.DirectorySeparatorChar + "CurrentCatalogueContent.txt")
            Return FileContent.Split(New String() {vbCrLf}, StringSplitOptions.None)
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Decides eligibility from the name of the file's immediate parent folder, which is looked up
    ''' as a class name in the current environment; unknown classes are rejected.
    ''' </summary>
    Private Function MayBeValidPart(ByVal FilePath As String) As Boolean

        Dim ClassName As String = System.IO.Directory.GetParent(FilePath).Name

        Dim SearchedClass As ElviNo.VeltaNoClass = VeltaNoGlobalStuff.Session.Environment.GetClassByName(ClassName)

        If SearchedClass Is Nothing Then
            Return False
        End If

        ' Order matters: a class under Project, System or Graphical Object is rejected before the
        ' accepted branches are tested, even if it also falls under one of them.
        Select Case True

            Case SearchedClass.IsSubClassOf("Project", True)
                Return False

            Case SearchedClass.IsSubClassOf("System", True)
                Return False

            Case SearchedClass.IsSubClassOf("Graphical Object", True)
                Return False

            Case SearchedClass.IsSubClassOf("Work field classes", True)
                Return True

            Case SearchedClass.IsSubClassOf("Cable", True)
                Return True

            Case SearchedClass.IsSubClassOf("Connector pin", True)
                Return True

            Case SearchedClass.IsSubClassOf("Single wire", True)
                Return True

            Case Else
                Return False

        End Select


    End Function

    ''' <summary>
    ''' Collects every line after the first, trimmed and upper-cased, so the set uses the same key
    ''' form as HasFileBeenUploadedAlready.
    ''' </summary>
    Private Function GetExistingFilesHashSet(ByVal OnLineCatalogueContentArray As String()) As HashSet(Of String)

        Dim ReturnHashSet As New HashSet(Of String)


        Dim FirstLineIsSkipped As Boolean = False

        For Each CurrentLine As String In OnLineCatalogueContentArray
            If FirstLineIsSkipped = True Then
                Dim FileName As String = CurrentLine.Trim.ToUpper
                If ReturnHashSet.Contains(FileName) = False Then
                    ReturnHashSet.Add(FileName)
                End If
            End If
            FirstLineIsSkipped = True
        Next

        Return ReturnHashSet

    End Function

    Private Function HasFileBeenUploadedAlready(ByVal OnLineCatalogueContentArray As HashSet(Of String),
                               ByVal FilePath As String) As Boolean

        Dim FileName As String = System.IO.Path.GetFileNameWithoutExtension(FilePath).Trim.ToUpper

        If OnLineCatalogueContentArray.Contains(FileName) = True Then
            Return True
        Else
            Return False
        End If

    End Function


End Class
