' Keeps one saved object structure tied to a file path: one constructor buffers a file's bytes
' into memory, the other writes a root object out to a file. Saving may first clone the root under
' the session's saving folder, clean and prune the clone's sub-objects, then write a version
' number followed by every remaining sub-object and its overloaded objects through a single
' BinaryWriter. Loading happens in two stages: LoadFromFile only copies the file into
' ObjectStructureStream, and GetObjectStructure later reads the version, hands parsing to
' VeltaNoObjectListLoaderV1, then merges, resolves and repairs the loaded objects.
' GetObjectStructure therefore needs a successful load first and must run before Dispose releases
' the stream. The loading stack info and the last saved graphical object are shared by all
' instances.
Imports ElviNo.VeltaNoIO

Public Class VeltaNoLoadedFile
    Implements IDisposable

    ''' <summary>
    ''' Written as the first 4-byte integer of every file SerialiseData produces;
    ''' GetListOfPresetObjectsFromStream reads that integer back and passes it to the loader, and
    ''' versions 1 and 2 can trigger an upgrade that loads the file and saves it again.
    ''' </summary>
    Public Const cstCurrentFileVersion = 7

    Private _FilePath As String
    ''' <summary>
    ''' Only assigned when the write loop fails, to put back the sub-object collection captured
    ''' before the save started.
    ''' </summary>
    Private _SubObjectsCollection As VeltaNoDictionary
    Dim _Instances As New Dictionary(Of String, VeltaNoObject)
    ''' <summary>
    ''' Holds the entire file content after a load; Nothing when every read attempt failed, and
    ''' released by Dispose.
    ''' </summary>
    Private _ObjectStructureStream As IO.MemoryStream
    Private _LastSaveResult As Boolean

    ''' <summary>
    ''' Shared by all instances and cleared at the start of every GetObjectStructure call, so its
    ''' contents cover only the latest load on any instance.
    ''' </summary>
    Private Shared _FileLoadingStackInfo As New List(Of String)

    ''' <summary>
    ''' Set after each successful write when the serialized object is graphical; a save of a
    ''' non-graphical object leaves the previous value in place.
    ''' </summary>
    Private Shared _LastSavedGraphicalObject As VeltaNoGraphicalObject
    Private _RootObject As VeltaNoObject
    ''' <summary>
    ''' For the loading constructor this is LoadFromFile's result; for the saving constructor it
    ''' becomes True only when the save succeeded.
    ''' </summary>
    Private _LoadResult As Boolean = False


    ''' <summary>
    ''' Only buffers the file; no object is built until GetObjectStructure runs. With an empty path
    ''' and ShowDialog, the user picks a file, but _FilePath keeps the empty string passed in
    ''' because LoadFromFile receives its path by value.
    ''' </summary>
    Public Sub New(FilePath As String, Optional ShowDialog As Boolean = False, Optional DefaultFolder As String = "")
        _FilePath = FilePath
        _LoadResult = LoadFromFile(FilePath, ShowDialog, DefaultFolder)
    End Sub

    ''' <summary>
    ''' A blank FilePath falls back to the root's own path. MappedObjects is passed ByRef down to
    ''' SerialiseData, so after a cloning save it holds the map from originals to their clones.
    ''' </summary>
    Public Sub New(
        RootObject As VeltaNoObject,
        FilePath As String,
        Optional ByVal Overwrite As Boolean = False,
        Optional ByVal ShowDialog As Boolean = False,
        Optional ByVal DefaultFolder As String = "",
        Optional ByRef MappedObjects As VeltaNoCloningDictionary = Nothing,
        Optional ForSaveAs As Boolean = False)

        _RootObject = RootObject
        If FilePath.Trim = "" Then
            FilePath = RootObject.FilePath
        End If
        ' CreatePath is passed as True, so missing parent folders are created instead of failing
        ' the save.
        _LastSaveResult = SaveToFile(Me.RootObject, FilePath, Overwrite, ShowDialog, DefaultFolder, True, MappedObjects, ForSaveAs)
        If _LastSaveResult Then
            _LoadResult = True
        End If
        ' Runs whether or not the save succeeded, so the root and this instance always end up
        ' pointing at FilePath.
        RootObject.FilePath = FilePath
        _FilePath = FilePath
    End Sub


    Public ReadOnly Property FilePath As String
        Get
            Return _FilePath
        End Get
    End Property

    Public ReadOnly Property Instances As Dictionary(Of String, VeltaNoObject)
        Get
            Return _Instances
        End Get
    End Property


    Public ReadOnly Property ObjectStructureStream As IO.MemoryStream
        Get
            Return _ObjectStructureStream
        End Get
    End Property

    Public ReadOnly Property RootObject As VeltaNoObject
        Get
            Return _RootObject
        End Get
    End Property

    Public ReadOnly Property LastSaveResult As Boolean
        Get
            Return _LastSaveResult
        End Get
    End Property

    Public Shared Property LastSavedGraphicalObject As VeltaNoGraphicalObject
        Get
            Return _LastSavedGraphicalObject
        End Get
        Set(value As VeltaNoGraphicalObject)
            _LastSavedGraphicalObject = value
        End Set
    End Property

    Public ReadOnly Property LoadResult As Boolean
        Get
            Return _LoadResult
        End Get
    End Property


    Public Shared ReadOnly Property FileLoadingStackInfo As List(Of String)
        Get
            Return _FileLoadingStackInfo
        End Get
    End Property

    ''' <summary>
    ''' Returns False for a blank path, a missing object, an empty clone result, a declined
    ''' overwrite or a failed delete, and rethrows write errors after showing a message. There are
    ''' three routes: objects that must be copied before saving are cloned, cleaned and have their
    ''' IDs reset; a plain save writes the live object; a save-as of other objects clones with the
    ''' save-as purpose but skips the cleaning and ID reset.
    ''' </summary>
    Private Function SerialiseData(ObjectToSave As VeltaNoObject, FilePath As String, Overwrite As Boolean, Optional ByRef ClonedObjectsCollection As VeltaNoCloningDictionary = Nothing, Optional ForSaveAs As Boolean = False) As Boolean
        If FilePath.Trim = "" Then
            Return False
        End If
        If ObjectToSave Is Nothing Then
            Return False
        End If

        If FilePath Is Nothing OrElse FilePath.Trim = "" Then Return False

        Try

            ' Snapshot of the path and sub-objects before anything changes, so the write-loop
            ' handler can restore them.
            Dim TempFilePath As String = ObjectToSave.FilePath
            Dim TempSubObects As VeltaNoDictionary = ObjectToSave.GetSubObjectsCollection(ObjectToSave, Nothing, False, False, True)

            Dim ObjectToSerialize As VeltaNoObject
            Dim NonCloneObjectsCollection As VeltaNoDictionary
            If ObjectToSave.ShouldObjectBeCopiedBeforeSave Then
                Dim Temp As New List(Of VeltaNoObject)
                Temp.Add(ObjectToSave)
                ObjectToSave.InternalCopy()
                ' Because the parameter is ByRef, a map created here reaches the caller through
                ' MappedObjects.
                If ClonedObjectsCollection Is Nothing Then
                    ClonedObjectsCollection = New VeltaNoCloningDictionary
                End If
                Dim SavePurpose As VeltaNoClipBoard.CloningPurpose
                If ForSaveAs Then
                    SavePurpose = VeltaNoClipBoard.CloningPurpose.ForSaveAs
                Else
                    SavePurpose = VeltaNoClipBoard.CloningPurpose.ForSave
                End If
                ' Only the root is passed in, so the first returned object is the root's clone.
                Dim ClonedObjects = VeltaNoClipBoard.CloneObjectsStructure(VeltaNoGlobalStuff.Session.SavingFolder, Temp, SavePurpose, ClonedObjectsCollection, True, False)
                If ClonedObjects.Count = 0 Then
                    Return False
                End If
                ObjectToSerialize = ClonedObjects(0)
                ' The clone is parented under the saving folder only while it is cleaned and
                ' collected, then removed again before writing.
                VeltaNoGlobalStuff.Session.SavingFolder.AddClonedObjectAsChild(ObjectToSerialize, Nothing, Nothing, False)

                Dim WorkObject As VeltaNoWorkObject = TryCast(ObjectToSerialize, VeltaNoWorkObject)
                If WorkObject IsNot Nothing Then
                    WorkObject.CleanSubStructure()
                    WorkObject.ResetPropertyValues(ForSaveAs)
                End If
                ObjectToSerialize.MakeConfigurable(False)

                ' The sub-object list is fetched twice: once for the context and ID reset, then
                ' afresh so the pruning sees the objects after that reset.
                Dim TempList As VeltaNoDictionary = ObjectToSerialize.GetSubObjectsCollection(ObjectToSerialize, Nothing, False, False, False)
                ResetContextObjectAndInstanceIds(TempList)
                NonCloneObjectsCollection = ObjectToSerialize.GetSubObjectsCollection(ObjectToSerialize, Nothing, False, False, False)
                ' Objects marked FromExtRef are dropped first, then those whose ShouldBeSaved is
                ' false; each helper builds a new dictionary and leaves its input unchanged.
                NonCloneObjectsCollection = RemoveInstancesSubObjects(NonCloneObjectsCollection)
                NonCloneObjectsCollection = RemoveUnnecessaryProperties(NonCloneObjectsCollection)
                ObjectToSerialize.FilePath = FilePath
                VeltaNoGlobalStuff.Session.SavingFolder.RemoveChild(ObjectToSerialize, True)
            Else
                NonCloneObjectsCollection = New VeltaNoDictionary
                ' Only the save-as case falls through to the cloning block below; a plain save
                ' handles the live object in the Else branch and jumps past that block to
                ' AfterClone.
                If ForSaveAs Then

                Else
                    ObjectToSerialize = ObjectToSave
                    Dim SavedWorkObject As VeltaNoWorkObject = TryCast(ObjectToSerialize, VeltaNoWorkObject)
                    If SavedWorkObject IsNot Nothing Then SavedWorkObject.ResetPropertyValues(ForSaveAs)
                    NonCloneObjectsCollection = ObjectToSerialize.GetSubObjectsCollection(ObjectToSerialize, Nothing, False, False, True)
                    NonCloneObjectsCollection = RemoveInstancesSubObjects(NonCloneObjectsCollection)
                    NonCloneObjectsCollection = RemoveUnnecessaryProperties(NonCloneObjectsCollection)
                    ' A plain save maps the object to itself, so a caller reading the map still
                    ' finds an entry for the root.
                    If ClonedObjectsCollection IsNot Nothing Then ClonedObjectsCollection.Add(ObjectToSerialize, ObjectToSerialize)
                    GoTo AfterClone
                End If

                Dim Temp As New List(Of VeltaNoObject)
                Temp.Add(ObjectToSave)
                ObjectToSave.InternalCopy()
                ' Reached only when ForSaveAs is set, hence the fixed ForSaveAs purpose.
                Dim ClonedObjects = VeltaNoClipBoard.CloneObjectsStructure(VeltaNoGlobalStuff.Session.SavingFolder, Temp, VeltaNoClipBoard.CloningPurpose.ForSaveAs, ClonedObjectsCollection, True, False)
                If ClonedObjects Is Nothing OrElse ClonedObjects.Count = 0 Then
                    Return False
                End If
                ObjectToSerialize = ClonedObjects(0)
                VeltaNoGlobalStuff.Session.SavingFolder.AddClonedObjectAsChild(ObjectToSerialize, Nothing, Nothing, False)

                Dim WorkObject As VeltaNoWorkObject = TryCast(ObjectToSerialize, VeltaNoWorkObject)
                If WorkObject IsNot Nothing Then WorkObject.ResetPropertyValues(ForSaveAs)
                ObjectToSerialize.MakeConfigurable(False)


                NonCloneObjectsCollection = ObjectToSerialize.GetSubObjectsCollection(ObjectToSerialize, Nothing, False, False, True)
                NonCloneObjectsCollection = RemoveInstancesSubObjects(NonCloneObjectsCollection)
                NonCloneObjectsCollection = RemoveUnnecessaryProperties(NonCloneObjectsCollection)

                ObjectToSerialize.FilePath = FilePath
                VeltaNoGlobalStuff.Session.SavingFolder.RemoveChild(ObjectToSerialize, True)
AfterClone:
            End If
            ' The live object takes the new path even when a clone is what gets written; only a
            ' failure in the write loop puts the old path back.
            ObjectToSave.FilePath = FilePath

            ' FileMode.CreateNew below fails on an existing file, so the old file must be deleted
            ' first; StoreFileInTimeMachine is called on it just before deletion.
            If System.IO.File.Exists(FilePath) Then
                If Overwrite = False Then
                    If VeltaNoGlobalStuff.Session.ShowMessage("The file " & FilePath & " already exists.  Do you wish to overwrite it?", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then
                        Return False
                    End If
                End If
                Try
                    ObjectToSave.StoreFileInTimeMachine()
                    System.IO.File.Delete(FilePath)
                Catch ex As Exception
                    VeltaNoGlobalStuff.Session.ShowMessage("An error occured while trying to delete the file " & FilePath & "" & vbCrLf & vbCrLf & "Error: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try
            End If

            ' CreateNew throws if the file appeared since the check; the outer handler shows the
            ' error and rethrows.
            Dim FileStream As New System.IO.FileStream(FilePath, IO.FileMode.CreateNew)

            Try
                Dim BinaryWriter As New IO.BinaryWriter(FileStream)
                ' Layout: an Int32 version, then, in dictionary order, each sub-object's own
                ' record immediately followed by records for its overloaded objects. The loader
                ' has to read in this same order.
                BinaryWriter.Write(cstCurrentFileVersion)
                Try
                    For Each SubObject In NonCloneObjectsCollection.List
                        SubObject.SaveToFile(BinaryWriter)
                        Dim TempList = TryCast(SubObject, VeltaNoObject)
                        If TempList IsNot Nothing Then
                            For Each CurrentObject In TempList.OverloadedObjects.List
                                CurrentObject.SaveToFile(BinaryWriter)
                            Next
                        End If
                    Next
                Catch ex As Exception
                    ObjectToSave.FilePath = TempFilePath
                    Me._SubObjectsCollection = TempSubObects

                    VeltaNoGlobalStuff.Session.ShowMessage("An error occured while trying to save the file " & FilePath & "" & vbCrLf & vbCrLf & "Error: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Throw
                End Try
            Finally
                FileStream.Close()
                FileStream.Dispose()
            End Try


            ' Reached only after the stream closed without an error, so the changed flag is
            ' cleared only for a completed write.
            ObjectToSave.ResetObjectHasChanged()
            ' Select Case True runs only the first case whose condition holds, so when
            ' ObjectToSerialize is set it alone decides LastSavedGraphicalObject, even if it is
            ' not graphical.
            Select Case True
                Case ObjectToSerialize IsNot Nothing : Dim GraphicalObject As VeltaNoGraphicalObject = TryCast(ObjectToSerialize, VeltaNoGraphicalObject) : If GraphicalObject IsNot Nothing Then LastSavedGraphicalObject = GraphicalObject

                Case ObjectToSave IsNot Nothing : Dim GraphicalObject As VeltaNoGraphicalObject = TryCast(ObjectToSave, VeltaNoGraphicalObject) : If GraphicalObject IsNot Nothing Then LastSavedGraphicalObject = GraphicalObject
                Case Else
            End Select
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("An error occured while trying to save the file " & FilePath & "" & vbCrLf & vbCrLf & "Error: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw
        End Try

        Dim SavedPartWorkObject As VeltaNoWorkObject = TryCast(ObjectToSave, VeltaNoWorkObject)
        ' Runs only after a successful write, and only when the saved object is a work object.
        If SavedPartWorkObject IsNot Nothing Then SavedPartWorkObject.Session.StoreSavedPartInfoIfNeeded(SavedPartWorkObject)

        Return True
    End Function

    ''' <summary>
    ''' Keeps, in their original order, only the sub-objects whose FromExtRef is False.
    ''' </summary>
    Private Function RemoveInstancesSubObjects(SubObjectsCollection As VeltaNoDictionary) As VeltaNoDictionary
        Dim NonInstanceCollection As New VeltaNoDictionary

        For Each SubObject In SubObjectsCollection.List
            If SubObject.FromExtRef = False Then
                NonInstanceCollection.Add(SubObject, "")
            End If
        Next
        Return NonInstanceCollection
    End Function

    ''' <summary>
    ''' Keeps, in their original order, only the sub-objects whose ShouldBeSaved returns True.
    ''' </summary>
    Private Function RemoveUnnecessaryProperties(SubObjectsCollection As VeltaNoDictionary) As VeltaNoDictionary
        Dim NonUnnecessaryCollection As New VeltaNoDictionary

        For Each SubObject In SubObjectsCollection.List
            If SubObject.ShouldBeSaved() Then
                NonUnnecessaryCollection.Add(SubObject, "")
            End If
        Next
        Return NonUnnecessaryCollection
    End Function

    Private Function MakeSureSupersededObjectsAreDeleted(ClonedObjectsCollection As VeltaNoDictionary) As VeltaNoDictionary
        Dim OriginalObjectinArray As VeltaNoObject = ClonedObjectsCollection.List(0)
        Dim OriginalObject As VeltaNoObject = OriginalObjectinArray
        OriginalObject.ResetValidationStatus()
        For Index = ClonedObjectsCollection.Count - 1 To 0 Step -1
            Dim CurrentObject = ClonedObjectsCollection.List(Index)

            Dim Temp As Boolean = CurrentObject(False, False)
            If CurrentObject.IsDeleted Then
                ClonedObjectsCollection.Remove(CurrentObject)
            End If
        Next

        Return ClonedObjectsCollection
    End Function

    ''' <summary>
    ''' The first entry is the context object. Every object whose context is not in the collection
    ''' is re-attached to it. Every object's instance id is reset from the context's instance id. An
    ''' empty collection, or a first entry that is not a VeltaNoObject, changes nothing.
    ''' </summary>
    Private Sub ResetContextObjectAndInstanceIds(ObjectsStructureCollection As VeltaNoDictionary)
        If ObjectsStructureCollection.Count = 0 Then Exit Sub
        Dim ContextObject As VeltaNoObject = TryCast(ObjectsStructureCollection.List(0), VeltaNoObject)
        If ContextObject Is Nothing Then Exit Sub
        Dim ContextInstanceID As String = ContextObject.InstanceID

        For Each SubObject In ObjectsStructureCollection.List
            If ObjectsStructureCollection.ContainsKey(SubObject.ContextObject.ID) = False Then
                SubObject.SetContext(ContextObject)
            End If
            ' ContextInstanceID is read before the loop, so resetting the context object's own ID
            ' here doesn't change the value handed to the objects after it.
            SubObject.ResetInstanceID(ContextInstanceID)
        Next
    End Sub

    ''' <summary>
    ''' With a blank path and ShowDialog, the dialog's file name is used and Overwrite is set, so
    ''' SerialiseData won't ask for a second confirmation. A blank path without the dialog reaches
    ''' SerialiseData, which returns False.
    ''' </summary>
    Public Function SaveToFile(RootObject As VeltaNoObject, ByVal FilePath As String, Optional ByVal Overwrite As Boolean = False, Optional ByVal ShowDialog As Boolean = False, Optional ByVal DefaultFolder As String = "", Optional ByVal CreatePath As Boolean = True, Optional ByRef MappedObjects As VeltaNoCloningDictionary = Nothing, Optional ForSaveAs As Boolean = False) As Boolean
        If FilePath.Trim <> "" Then
            ' GetParent of a file path gives its containing folder; when that folder is missing it
            ' is created, or the save stops if CreatePath is False.
            If IO.Directory.GetParent(FilePath).Exists = False Then
                If CreatePath = False Then
                    VeltaNoGlobalStuff.Session.ShowMessage("The directory " & IO.Directory.GetParent(FilePath).FullName & "does not exist.  Can not save file.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                Else
                    Try
                        IO.Directory.CreateDirectory(IO.Directory.GetParent(FilePath).FullName)
                    Catch ex As Exception
                        VeltaNoGlobalStuff.Session.ShowMessage("Couldn't create directory: '" & IO.Directory.GetParent(FilePath).FullName & "'." & vbCrLf & vbCrLf & "Error message: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End Try
                End If
            End If

        Else
            If ShowDialog = True Then
                Dim SaveFileDialog As New System.Windows.Forms.SaveFileDialog()
                SaveFileDialog.ShowDialog()
                FilePath = SaveFileDialog.FileName
                Overwrite = True
            End If
        End If
        Return SerialiseData(RootObject, FilePath, Overwrite, MappedObjects, ForSaveAs)
    End Function


    ''' <summary>
    ''' Returns True only when the file content was copied into ObjectStructureStream. With a blank
    ''' path and ShowDialog, an open dialog starting in DefaultFolder and defaulting to the .skf
    ''' extension picks the file; Cancel returns False.
    ''' </summary>
    Public Function LoadFromFile(FilePath As String, Optional ByVal ShowDialog As Boolean = False, Optional ByVal DefaultFolder As String = "") As Boolean
        If FilePath.Trim <> "" Then
            If IO.File.Exists(FilePath) = False Then
                If VeltaNoGlobalStuff.Session.ShowMessage("The file " & FilePath & " does not exist.", MessageBoxButtons.OK, MessageBoxIcon.Warning) = DialogResult.OK Then
                    Return False
                End If
            End If
        Else
            If ShowDialog = True Then
                Dim OpenFileDialog1 As New System.Windows.Forms.OpenFileDialog()
                OpenFileDialog1.DefaultExt = ".skf"
                OpenFileDialog1.InitialDirectory = DefaultFolder
                If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    Return False
                End If
                FilePath = OpenFileDialog1.FileName
            End If
        End If

        Dim Result As Boolean = False

        SetStreamFromFile(FilePath)
        If ObjectStructureStream Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Any exception while opening or copying is retried every 500 ms until 10 seconds have passed
    ''' since the first attempt, so a persistently failing file is tried about 20 times before the
    ''' message appears. On timeout the stream is disposed and set to Nothing, which LoadFromFile
    ''' reports as failure. The Finally block closes the file handle after every attempt.
    ''' </summary>
    Private Sub SetStreamFromFile(FilePath As String)
        Dim ReadingFileStream As IO.FileStream = Nothing
        Dim StartTime As Date = Now
        Dim Timeout As New TimeSpan(0, 0, 10) ' 10 seconds
        While True
            Try

                ReadingFileStream = New IO.FileStream(FilePath, IO.FileMode.Open, IO.FileAccess.Read)
                ' After CopyTo the memory stream's position is at its end, which is why readers
                ' set Position back to 0 before reading.
                Me._ObjectStructureStream = New IO.MemoryStream
                ReadingFileStream.CopyTo(Me._ObjectStructureStream)
                Exit While

            Catch ex As Exception
                If Now - StartTime < Timeout Then
                    System.Threading.Thread.Sleep(500)
                    Continue While
                Else
                    VeltaNoGlobalStuff.Session.ShowMessage("An error occured trying to open the file:" & vbCrLf & vbCrLf & FilePath & vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    If Me._ObjectStructureStream IsNot Nothing Then
                        Me._ObjectStructureStream.Dispose()
                        Me._ObjectStructureStream = Nothing
                    End If
                    Exit While
                End If
            Finally
                If ReadingFileStream IsNot Nothing Then
                    ReadingFileStream.Close()
                    ReadingFileStream.Dispose()
                End If
            End Try
        End While
    End Sub


    ''' <summary>
    ''' Rewinds the buffered stream and reads the 4-byte version; the reader is left undisposed,
    ''' since disposing a BinaryReader also closes its underlying stream. For versions 1 and 2, when
    ''' MustUpdgradeFirst is set and no environment is loading, the file is loaded and rewritten in
    ''' place before the object list is built.
    ''' </summary>
    Public Function GetListOfPresetObjectsFromStream(InitialInstanceID As String, MustUpdgradeFirst As Boolean, Optional ByRef CurrentObjectList As VeltaNoFileLoadingDictionnary = Nothing, Optional LoadedInstance As VeltaNoObject = Nothing) As VeltaNoFileLoadingDictionnary
        ObjectStructureStream.Position = 0
        Dim BinaryReader As New IO.BinaryReader(ObjectStructureStream)
        Dim Version As Integer = BinaryReader.ReadInt32()
        Select Case Version
            Case 1, 2
                If MustUpdgradeFirst Then
                    If VeltaNoEnvironment.EnvironmentLoading = False Then LoadAndSaveForDataCleanUp()
                End If
            Case Else
        End Select

        Return VeltaNoObjectListLoaderV1.GetListOfPresetObjectsFromStream(Version, Me, InitialInstanceID, MustUpdgradeFirst, CurrentObjectList, LoadedInstance)
    End Function

    ''' <summary>
    ''' Builds the object list from the stream, merges the parent's overloaded objects into it,
    ''' resolves each object's references, links siblings collected in MissingSiblings, removes link
    ''' placeholders and corrupted objects, then enforces sibling links. Returns the first loaded
    ''' object, or LoadedInstance when one is given, and Nothing when nothing could be loaded.
    ''' </summary>
    Public Function GetObjectStructure(ParentObject As VeltaNoObject, InitialInstanceID As String, Optional FileLoadingThreadingProcess As VeltaNoFileLoadingThreadingProcess = Nothing, Optional ByRef CurrentObjectList As VeltaNoFileLoadingDictionnary = Nothing, Optional LoadedInstance As VeltaNoObject = Nothing) As VeltaNoObject
        Dim RootObject As VeltaNoObject = Nothing

        FileLoadingStackInfo.Clear()

        Dim FileLoadingDictionnary = GetListOfPresetObjectsFromStream(InitialInstanceID, False, CurrentObjectList, LoadedInstance)
        If FileLoadingDictionnary Is Nothing Then Return Nothing
        Dim SubObjects As VeltaNoDictionary = FileLoadingDictionnary.GetVeltaNoDictionnary()

        If SubObjects Is Nothing Then
            Return Nothing
        End If

        ' A loaded entry with the same ID is replaced only by an overloaded object that has no
        ' file path; an overloaded object with a path leaves the loaded one in place; unknown IDs
        ' are appended. The parent's overloaded list is then emptied.
        For Each OverloadedObject In ParentObject.OverloadedObjects.List
            If SubObjects.ContainsKey(OverloadedObject.ID) Then
                If OverloadedObject.FilePath.Trim = "" Then
                    SubObjects.Replace(OverloadedObject, SubObjects(OverloadedObject.ID, -1))
                End If
            Else
                SubObjects.Add(OverloadedObject, "")
            End If

        Next
        ParentObject.OverloadedObjects.Clear()

        If SubObjects Is Nothing Then
            Return Nothing
        End If
        Dim GeneralRelationList As New VeltaNoDictionary
        If FileLoadingThreadingProcess IsNot Nothing Then
            FileLoadingThreadingProcess.MaxProgressValue = SubObjects.Count
        End If
        If SubObjects.Count > 0 Then
            Dim CurrentConfiguration As VeltaNoEnvironment = Nothing
            Dim RootConfigurationObject As VeltaNoObject = Nothing
            ' Shared and reset on every load, before the resolve loop, and read just after it.
            VeltaNoBaseObject.MissingSiblings = New Dictionary(Of String, VeltaNoDictionary)

            ' When loading into an existing instance, the configuration context objects along its
            ' hierarchical path are appended so the loaded objects can resolve references against
            ' them.
            If LoadedInstance IsNot Nothing Then
                Dim PathBypbjects = LoadedInstance.HierarchicalPathByObjects(Nothing)
                Dim ConfigurationContextObjects As VeltaNoDictionary = VeltaNoClipBoard.GetConfigurationContextObjectsFromParentLogicalPath(PathBypbjects)
                For Each ConfigurationContextObject In ConfigurationContextObjects.List
                    SubObjects.Add(ConfigurationContextObject, "")
                Next

            End If

            For Each CurrentObject In SubObjects.List
                ' The first object in the list becomes the root configuration object, and every
                ' ShouldResolveDuringLoad check is made against it.
                If RootConfigurationObject Is Nothing Then
                    RootConfigurationObject = CurrentObject
                    ' Objects of an environment's own file (its text templates) belong to it: it
                    ' isn't in the session yet, so looking it up by name would load it again.
                    CurrentConfiguration = TryCast(CurrentObject, VeltaNoEnvironment)
                End If
                If CurrentObject.ShouldResolveDuringLoad(RootConfigurationObject) Then
                    CurrentObject.ProcessReferencesAfterLoad(SubObjects, ParentObject, CurrentConfiguration)
                    Dim RelationalLink = TryCast(CurrentObject, VeltaNoRelationalLink)
                    If RelationalLink IsNot Nothing Then
                        GeneralRelationList.Add(RelationalLink, "")
                    End If
                    ' Only resolved objects advance the progress counter.
                    If FileLoadingThreadingProcess IsNot Nothing Then
                        FileLoadingThreadingProcess.CurrentProgressValue += 1
                    End If
                End If
            Next

            For Each MissingSiblingKeyValuePair In VeltaNoBaseObject.MissingSiblings
                Dim MissingSiblingCollection = MissingSiblingKeyValuePair.Value
                ' Adjacent entries are linked both ways: for a group A, B, C this pairs A with B
                ' and B with C, but not A with C directly. Groups with a single entry are skipped.
                If MissingSiblingCollection.Count > 1 Then
                    Dim CurrentSibbling As VeltaNoBaseObject = Nothing
                    For Each MissingSibbling In MissingSiblingCollection.List
                        If CurrentSibbling IsNot Nothing Then
                            MissingSibbling.ClonedSiblings.Add(CurrentSibbling, "")
                            CurrentSibbling.ClonedSiblings.Add(MissingSibbling, "")
                        End If
                        CurrentSibbling = MissingSibbling
                    Next
                End If
            Next

            ' Placeholders are cleared only after every reference has been resolved, and before
            ' corrupted objects are deleted.
            ClearLinkPlaceHolders(GeneralRelationList)
            For Each CurrentObject In SubObjects.List
                ' Deleting corrupted objects and enforcing sibling links happen in the same pass,
                ' in list order.
                If CurrentObject.IsCorrupted Then
                    CurrentObject.DeleteFromLoad()
                End If
                CurrentObject.EnforceSibblingLinks()
            Next

            If LoadedInstance Is Nothing Then
                RootObject = SubObjects.List(0)
            Else
                RootObject = LoadedInstance
            End If

        End If

        Return RootObject
    End Function

    ''' <summary>
    ''' The HashSet ensures each source or destination object has its placeholders cleared once,
    ''' even when many links share it. A link without a source is removed with DeleteFromLoad, one
    ''' without a destination with DeleteObject(False).
    ''' </summary>
    Private Sub ClearLinkPlaceHolders(GeneralRelationList As VeltaNoDictionary)
        ''APPELÉ POUR DÉFAIRE LES PLACE HOLDERS CRÉÉS LOADING LINKS
        Dim HashedProcessedObjects As New HashSet(Of VeltaNoObject)
        For Each CurrentLink As VeltaNoRelationalLink In GeneralRelationList.List
            If CurrentLink.Source Is Nothing Then
                CurrentLink.DeleteFromLoad()
            Else
                If HashedProcessedObjects.Contains(CurrentLink.Source) = False Then
                    CurrentLink.Source.ClearRelationPlaceHolders()
                    HashedProcessedObjects.Add(CurrentLink.Source)
                End If
            End If
            If CurrentLink.Destination Is Nothing Then
                CurrentLink.DeleteObject(False)
            Else
                If HashedProcessedObjects.Contains(CurrentLink.Destination) = False Then
                    CurrentLink.Destination.ClearRelationPlaceHolders()
                    HashedProcessedObjects.Add(CurrentLink.Destination)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the whole structure from this file under the session's saving folder, then writes it
    ''' back to the same FilePath.
    ''' </summary>
    Private Sub LoadAndSaveForDataCleanUp()
        Dim RootObject = VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, VeltaNoGlobalStuff.Session.SavingFolder, FilePath, False, "", True, False, False)
        VeltaNoIO.SaveObjectStructure(RootObject, VeltaNoIOTypes.File, FilePath, True, False, True, Nothing, False)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If

            If _ObjectStructureStream IsNot Nothing Then
                _ObjectStructureStream.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Cette méthode est ajoutée par Visual Basic pour mettre en œuvre le modèle Supprimable.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
