' Saves and loads VeltaNo object trees through VeltaNoLoadedFile, and groups the file and path
' helpers used around those operations. Save resolves the path against the root object, lets a
' VeltaNoLoadedFile perform the write, and records the path on the root only when that write
' succeeds. Load checks the extension and opens the file through GetLoadedFile. It then builds the
' object structure under the parent, using an instance ID derived from the parent's, and fixes up
' root bookkeeping and the stored file path. The remaining shared methods copy folders, clean file
' names, serialize to XML and read the class name stored at the start of a saved file.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports WW
Imports System.IO.Compression


Public Class VeltaNoFileSystem
    ''' <summary>
    ''' A single process-wide set; the property below returns this same instance, so additions made
    ''' through it are seen by every caller, and no method in this class clears it.
    ''' </summary>
    Private Shared _UpgradedVeltaNoObjects As HashSet(Of String) = New HashSet(Of String)

    Public Shared ReadOnly Property UpgradedVeltaNoObjects As HashSet(Of String)
        Get
            Return _UpgradedVeltaNoObjects
        End Get
    End Property

    Public Shared Function Save(ByVal RootObject As VeltaNoObject, ByVal FilePath As String, Optional ByVal Overwrite As Boolean = False, Optional ByVal ShowDialog As Boolean = False, Optional ByVal DefaultFolder As String = "", Optional ByVal CreatePath As Boolean = False, Optional ByRef MappedObjects As VeltaNoCloningDictionary = Nothing, Optional ByVal ForSaveAs As Boolean = False, Optional ByVal FileSavingThreadingProcess As VeltaNoFileSavingThreadingProcess = Nothing) As Boolean
        ' Relative paths are resolved against the root object first, so both the file written and
        ' the path stored on success are full paths.
        FilePath = RootObject.GetFullFilePath(FilePath)
        Dim SavedFile As VeltaNoLoadedFile = New VeltaNoLoadedFile(RootObject, FilePath, Overwrite, ShowDialog, DefaultFolder, MappedObjects, ForSaveAs)
        ' A failed save leaves the root's previous file path in place.
        If SavedFile.LastSaveResult Then
            RootObject.FilePath = FilePath
        End If
        Save = SavedFile.LastSaveResult
        SavedFile.Dispose()
    End Function

    Public Shared Function Load(ByVal ParentObject As VeltaNoObject, ByVal FilePath As String, Optional ByVal ShowDialog As Boolean = False, Optional ByVal DefaultFolder As String = "", Optional ByVal NewInstanceID As String = "", Optional ByVal FileLoadingThreadingProcess As VeltaNoFileLoadingThreadingProcess = Nothing, Optional ByVal ForInstanceLoad As Boolean = False) As VeltaNoObject
        Dim FileExtension As String = Path.GetExtension(FilePath)

        'Verify file extension
        If FileExtension.Trim.ToUpper <> ".VeltaNoFile".Trim.ToUpper Then
            'Check for package file
            If FileExtension.Trim.ToUpper <> ".VeltaNoPackage".Trim.ToUpper Then
                ' The extension test trims and upper-cases both sides, so '.veltanofile' or
                ' '.VELTANOPACKAGE' is accepted; any other extension shows this warning and yields
                ' Nothing.
                Call VeltaNoGlobalStuff.Session.ShowMessage("VeltaNo Electrical can not open '" & FileExtension & "' files.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If
        End If

        FilePath = ParentObject.GetFullFilePath(FilePath)
        Dim ForInstanceRootLoad As Boolean = False
        ' A parent other than the root-object parent means the file is loaded as an instance
        ' inside an existing tree, and this flag is passed to GetLoadedFile as its
        ' MustUpgradeFirst argument.
        If Not ParentObject.IsRootObjectParent Then
            ForInstanceRootLoad = True
        End If

        Dim LoadedFile As VeltaNoLoadedFile = GetLoadedFile(FilePath, ForInstanceRootLoad)
        If LoadedFile Is Nothing Then Return Nothing

        Dim ClonedDictionary As VeltaNoDictionary = Nothing
        Dim RootLoadedObject As VeltaNoObject = Nothing

        ' The instance ID seeds the objects read from the file: it is either the parent's own ID,
        ' when the parent itself becomes the loaded root, or the parent's ID combined with
        ' NewInstanceID.
        Dim InstanceID As String = ""
        If ForInstanceLoad Then     'This mode is for the first root instance load option. Used to create representative object. The souce object remains in Right click "Create" tracking option
            RootLoadedObject = ParentObject
            InstanceID = RootLoadedObject.InstanceID
        Else
            InstanceID = VeltaNoBaseObject.AppendIDs(ParentObject.InstanceID, NewInstanceID)  'Building InstanceID exists for DDE loading definition and container file loading.
        End If

        'Load object structure
        Dim FLDictionary As VeltaNoFileLoadingDictionnary = New VeltaNoFileLoadingDictionnary

        ' FLDictionary is filled while the structure is read, and RootLoadedObject is Nothing
        ' except in instance-load mode, where the parent itself is passed in as the object to
        ' fill.
        Dim LoadedObject As VeltaNoObject = LoadedFile.GetObjectStructure(ParentObject, InstanceID, FileLoadingThreadingProcess, FLDictionary, RootLoadedObject)
        LoadedFile.Dispose()

        ' A failed structure read returns before any root list or file path is set.
        If LoadedObject Is Nothing Then Return Nothing

        ' Only a load directly under the root-object parent gets the collected dictionary as its
        ' root list and a fresh, empty set of loaded instances.
        If ParentObject.IsRootObjectParent Then
            LoadedObject.RootObjectList = FLDictionary.GetVeltaNoDictionnary
            LoadedObject.LoadedInstances = New HashSet(Of String)
        Else
        End If

        'Set FilePath
        If Not VeltaNoEnvironment.IsEnvironmentFile(LoadedFile.FilePath) Then
            ' Environment files keep their full path, while other files are stored relative to
            ' ParentObject(True).
            LoadedObject.FilePath = ParentObject(True).GetRelativePath(LoadedFile.FilePath)
        Else
            LoadedObject.FilePath = LoadedFile.FilePath
        End If

        Return LoadedObject

    End Function


    Public Shared Function GetLoadedFile(ByVal FilePath As String, ByVal MustUpgradeFirst As Boolean) As VeltaNoLoadedFile
        ' Surrounding spaces are removed so padded paths still open.
        FilePath = FilePath.Trim
        ' Constructing with these arguments opens and reads the file, and LoadResult reports
        ' whether that worked; a failed read yields Nothing, so callers only test for Nothing.
        Dim LoadedFile As VeltaNoLoadedFile = New VeltaNoLoadedFile(FilePath, False, "")
        If LoadedFile.LoadResult Then
            Return LoadedFile
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Copies depth-first: the files of the current folder are copied first, then each subfolder is
    ''' copied by a recursive call when copySubDirs is True.
    ''' </summary>
    Public Shared Sub DirectoryCopy(ByVal sourceDirName As String, ByVal destDirName As String, Optional ByVal copySubDirs As Boolean = True)
        ' Get the subdirectories for the specified directory.
        Dim dir As DirectoryInfo = New DirectoryInfo(sourceDirName)
        Dim dirs As DirectoryInfo() = dir.GetDirectories()

        If Not dir.Exists Then
            Throw New DirectoryNotFoundException("Source directory does not exist or could not be found: " + sourceDirName)
        End If

        ' If the destination directory doesn't exist, create it.
        If Not Directory.Exists(destDirName) Then
            Directory.CreateDirectory(destDirName)
        End If

        ' Get the files in the directory and copy them to the new location.
        Dim files As FileInfo() = dir.GetFiles()
        For Each subfile In files
            Dim temppath As String = Path.Combine(destDirName, subfile.Name)
            ' Overwrite is False, so a file already present at the destination raises an
            ' IOException and stops the copy part-way, keeping whatever was already copied.
            subfile.CopyTo(temppath, False)
        Next

        ' If copying subdirectories, copy them and their contents to new location.
        If copySubDirs Then
            For Each subdir In dirs
                Dim temppath As String = Path.Combine(destDirName, subdir.Name)
                DirectoryCopy(subdir.FullName, temppath, copySubDirs)
            Next
        End If
    End Sub

    Public Shared Function GetBasicFileName(ByVal FilePath As String) As String
        Return Path.GetFileNameWithoutExtension(FilePath)
    End Function

    Public Shared Function GetParentDirectoryName(ByVal FilePath As String) As String
        Return Path.GetDirectoryName(FilePath)
    End Function

    Public Shared Function IsVeltaNoObjectAlreadyOpen(ByVal ParentObject As VeltaNoObject, ByVal FilePath As String, Optional ByVal ShowMessage As Boolean = True) As Boolean
        Dim LoadedObject As VeltaNoObject

        'Check if the file is already loaded
        For Each Child As VeltaNoObject In ParentObject.Children.List
            LoadedObject = Child

            ' Only direct children are checked, and children with a blank path are skipped; the
            ' comparison ignores case and surrounding spaces, so ' c:\A.VeltaNoFile' matches
            ' 'C:\a.veltanofile'.
            If LoadedObject.FilePath.Trim <> "" And LoadedObject.FilePath.Trim.ToUpper = FilePath.Trim.ToUpper Then
                If ShowMessage Then Call VeltaNoGlobalStuff.Session.ShowMessage("The file '" & FilePath & "' is already open.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' The first matching child ends the search.
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Writes the object with an XmlSerializer built for its runtime type; folder creation, file
    ''' creation and serialization each show their own error message, and True comes back only when
    ''' serialization finishes.
    ''' </summary>
    Public Shared Function SaveToXML(ByVal ObjectToSave As Object, ByVal FilePath As String) As Boolean
        ' A Nothing object returns False without any message.
        If ObjectToSave Is Nothing Then Return False
        Dim Result As Boolean = False

        Dim FullTypeName As String = ""

        'Create the file directory path
        Try
            FullTypeName = Directory.CreateDirectory(Path.GetDirectoryName(FilePath)).FullName()
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("An error occured trying to save to XML." & vbCrLf & "Error detail:" & vbCrLf & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Result = False
        End Try

        'Create file
        Dim stream As FileStream = Nothing

        Try
            ' FileMode.Create truncates an existing file, so a previous XML at this path is
            ' replaced.
            stream = New FileStream(FilePath, FileMode.Create)
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("An error occured trying to save to XML." & vbCrLf & "Error detail:" & vbCrLf & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Result = False
            If stream IsNot Nothing Then stream.Close()
        End Try

        'Save
        Try
            Dim serializer As New XmlSerializer(ObjectToSave.GetType)
            serializer.Serialize(stream, ObjectToSave)
            Result = True
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("An error occured trying to save to XML." & vbCrLf & "Error detail:" & vbCrLf & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Result = False
        Finally
            ' Closing here covers both a completed write and a serializer exception.
            If stream IsNot Nothing Then stream.Close()
        End Try

        Return Result
    End Function


    Public Shared Function IsCatalogueRelativePath(ByVal FilePath As String) As Boolean
        ' A blank or all-space path counts as catalogue-relative.
        If FilePath.Trim = "" Then Return True

        ' The prefix check is case-insensitive, so "\catalogue\Motors\M1.VeltaNoFile" returns True,
        ' but "Catalogue\M1.VeltaNoFile" without the leading backslash returns False.
        If FilePath.Length >= "\Catalogue\".Length AndAlso FilePath.Substring(0, "\Catalogue\".Length).ToUpper = "\Catalogue\".ToUpper Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Each character the platform disallows in file names is replaced one for one with an
    ''' underscore, so the length is kept; for example 'Motor/1' becomes 'Motor_1'. Nothing and
    ''' empty strings come back unchanged.
    ''' </summary>
    Public Shared Function ReplaceSystemCharactersWithUnderscore(ByVal SourceString As String) As String
        If String.IsNullOrEmpty(SourceString) Then
            Return SourceString
        End If

        ' The set comes from the running platform, so a character such as ':' is replaced on
        ' Windows but may be kept on other systems.
        Dim invalidChars() As Char = Path.GetInvalidFileNameChars
        Dim Chars() As Char = SourceString.ToCharArray()
        Dim NewString As String = ""

        For Each Character As Char In Chars
            If invalidChars.Contains(Character) Then
                NewString = NewString & "_"
            Else
                NewString = NewString & Character
            End If
        Next

        Return NewString
    End Function

    ''' <summary>
    ''' Reads only the start of a saved object structure: a 32-bit integer that is skipped, followed
    ''' by a length-prefixed string that is taken as the class name.
    ''' </summary>
    Public Shared Function GetClassNameForSavedFile(ByVal FilePath As String) As String
        ' Nothing or blank paths yield Nothing, while a missing file or any read failure yields an
        ' empty string, so callers must handle both results.
        If FilePath Is Nothing OrElse FilePath.Trim = "" Then Return Nothing

        Dim ClassName As String = ""

        If File.Exists(FilePath) Then
            Dim LoadedFile As VeltaNoLoadedFile = Nothing
            Try
                LoadedFile = New VeltaNoLoadedFile(FilePath, False, "")
                ' The stream is rewound because the header is read from its first byte.
                LoadedFile.ObjectStructureStream.Position = 0
                Dim Reader As BinaryReader = New BinaryReader(LoadedFile.ObjectStructureStream)

                Dim IDRandom = Reader.ReadInt32     'Random ID
                ClassName = Reader.ReadString()
            Catch ex As Exception
                ClassName = ""
            Finally
                ' Disposing in Finally releases the file even when reading the header fails.
                If LoadedFile IsNot Nothing Then LoadedFile.Dispose()
            End Try
        End If

        Return ClassName
    End Function
End Class
