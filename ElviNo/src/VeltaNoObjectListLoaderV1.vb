Imports System.IO

''' <summary>
''' Reads the object structure of a design file, following references into related files and
''' collecting everything into one loading dictionary.
''' </summary>
Public Class VeltaNoObjectListLoaderV1

    ''' <summary>
    ''' CurrentObjectList is passed ByRef through every nested call, so objects from all followed
    ''' files end up in the same dictionary. The outermost call returns Nothing on failure, while a
    ''' nested call deletes the objects it read (they stay in that dictionary) and rethrows to its
    ''' caller.
    ''' </summary>
    Public Shared Function GetListOfPresetObjectsFromStream(ByVal FileVersion As Integer, ByVal LoadedFile As VeltaNoLoadedFile, ByVal InitialInstanceID As String, ByVal MustUpGradeFirst As Boolean, Optional ByRef CurrentObjectList As VeltaNoFileLoadingDictionnary = Nothing, Optional LoadingInstance As VeltaNoObject = Nothing) As VeltaNoFileLoadingDictionnary
        'Each list is loaded into a separate dictionnary to remain in synchronisation with the stream
        'When a list is loaded, its top most item always refers to the whole list. 
        'And since it is the last item in the list, it is easy to recognise when it is loaded.
        'So, when a TopInstance is loaded, this function is stopped and return the object list.  If the list is just internal, it will be added to the downstream object list. 
        'If it is referenced from another chunk, it will become a property in the calling object list

        If CurrentObjectList Is Nothing Then CurrentObjectList = New VeltaNoFileLoadingDictionnary

        Dim BinaryReader As New BinaryReader(LoadedFile.ObjectStructureStream)
        Dim FirstTopInstance As VeltaNoObject = Nothing
        Dim LastTopInstance As VeltaNoObject = Nothing
        'Initialise the Current Rootlevel info, in case the list actually comes from a LazyLoad Object
        If LoadingInstance IsNot Nothing Then FirstTopInstance = LoadingInstance

        ' The shared stack lists files being loaded; the Contains test on the related path stops a
        ' file that refers back to one already on the stack from being loaded again.
        VeltaNoLoadedFile.FileLoadingStackInfo.Add(LoadedFile.FilePath)
        Dim ReadObjects As New List(Of VeltaNoBaseObject)
        Try

            Do
                Dim CurrentObject As VeltaNoBaseObject = VeltaNoBaseObject.GetPresetObjectFromStream(FileVersion, BinaryReader, InitialInstanceID)
                ReadObjects.Add(CurrentObject)
                ' The first object read becomes the context for the rest unless LoadingInstance
                ' was given. It must be a VeltaNoObject, otherwise the cast throws and the whole
                ' load fails.
                If FirstTopInstance Is Nothing Then FirstTopInstance = CType(CurrentObject, VeltaNoObject)

                'For Property, set correctly the Context
                Dim TempProperty As VeltaNoConfigurationToolsRevisionProperty = TryCast(CurrentObject, VeltaNoConfigurationToolsRevisionProperty)
                If TempProperty IsNot Nothing AndAlso FirstTopInstance IsNot Nothing Then TempProperty.ForceContext(FirstTopInstance)

                'File Path Problem
                Dim TempObject As VeltaNoObject = TryCast(CurrentObject, VeltaNoObject)
                If TempObject IsNot Nothing Then TempObject.FullFilePathOnLoad = LoadedFile.FilePath

                ' LastTopInstance is set only for lazily loaded references, so only objects
                ' following one of those with the same top instance are recorded as its overloads.
                If LastTopInstance IsNot Nothing AndAlso LastTopInstance.GetTopInstanceFromInstanceID = CurrentObject.GetTopInstanceFromInstanceID Then
                    'The Current Object is actually an overload of the last Top instance detected
                    LastTopInstance.OverloadedObjects.Add(CurrentObject, "")

                Else
                    'If it is not an overload, reset the latest to nothing
                    LastTopInstance = Nothing
                End If


                ' An object with a file path that is not the instance being resolved refers to
                ' another file.
                If CurrentObject.InstanceID <> InitialInstanceID And _
                CurrentObject.FilePath <> "" Then
                    If Not FirstTopInstance.LazyLoadAllowed Then
                        Try
                            ' MustUpGradeFirst is a local copy, so once one reference is followed,
                            ' every later related file in this call is also loaded with upgrade
                            ' forced.
                            MustUpGradeFirst = True
                            Dim ActualFilePath As String = ""
                            Dim FullFilePath As String = ""
                            If VeltaNoFileExists(FirstTopInstance, CurrentObject.FilePath, ActualFilePath, FullFilePath) And Not VeltaNoLoadedFile.FileLoadingStackInfo.Contains(FullFilePath) Then
                                If ActualFilePath <> CurrentObject.FilePath Then
                                    CurrentObject.UpdateFilePathForNewEnvStructure(ActualFilePath)
                                End If
                                Dim RelatedFile As VeltaNoLoadedFile = VeltaNoFileSystem.GetLoadedFile(FullFilePath, MustUpGradeFirst)
                                If RelatedFile IsNot Nothing Then
                                    Try
                                        Try
                                            ' Passing the reference's own InstanceID keeps the
                                            ' nested load from treating that same object as a
                                            ' further reference.
                                            CurrentObjectList = RelatedFile.GetListOfPresetObjectsFromStream(CurrentObject.InstanceID, MustUpGradeFirst, CurrentObjectList, Nothing)
                                        Catch ESCE As Exception
                                            CurrentObject.DeleteFromLoad()
                                        End Try
                                    Finally
                                        ' The related file is disposed whether its load succeeded
                                        ' or not.
                                        RelatedFile.Dispose()
                                    End Try
                                Else
                                    CurrentObject.DeleteFromLoad()
                                End If
                                CurrentObjectList.Add(CurrentObject)
                            Else
                                CurrentObject.DeleteFromLoad()
                            End If
                        Catch ESCE As Exception
                            'By Pass, we just don't load that object.  If all goes wrong, we will take it off the parent object
                            CurrentObject.DeleteFromLoad()
                        End Try
                    Else
                        ' With lazy loading the reference is kept as a placeholder and its file is
                        ' not opened now.
                        CurrentObjectList.Add(CurrentObject)
                        LastTopInstance = CType(CurrentObject, VeltaNoObject)
                    End If
                Else
                    CurrentObjectList.Add(CurrentObject)
                End If

                'Check if the end of file is reached or if the EndOfBloc was encountered
                If LoadedFile.ObjectStructureStream.Position = LoadedFile.ObjectStructureStream.Length Then
                    Exit Do
                End If

            Loop

            ' LoadingInstance is added after everything read, keeping the top item last in the
            ' list.
            If LoadingInstance IsNot Nothing Then CurrentObjectList.Add(LoadingInstance)

            'Purge the stack before leaving
            If VeltaNoLoadedFile.FileLoadingStackInfo.Contains(LoadedFile.FilePath) Then VeltaNoLoadedFile.FileLoadingStackInfo.Remove(LoadedFile.FilePath)
            Return CurrentObjectList
        Catch ESCE As Exception

            'Assume that all objects read were corrupted or the list didn't start at the root
            'So delete everything    
            'Purge the stack too: only the calls still loading stay on it
            VeltaNoLoadedFile.FileLoadingStackInfo.Remove(LoadedFile.FilePath)
            If VeltaNoLoadedFile.FileLoadingStackInfo.Count > 0 Then
                For Each ReadObject As VeltaNoBaseObject In ReadObjects
                    If ReadObject IsNot Nothing Then ReadObject.DeleteFromLoad()
                Next
                Throw ESCE
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tries three locations in order: the path as given, the path resolved against the source
    ''' object, then the file name under Catalogue plus its parent folder name. For example
    ''' "X\Lib\Motors\m1" is retried as "\Catalogue\Motors\m1". The ByRef outputs are only
    ''' meaningful when True is returned.
    ''' </summary>
    Public Shared Function VeltaNoFileExists(ByVal SourceObject As VeltaNoObject, ByVal SpecifiedFilePath As String, ByRef CorrectedFilePath As String, ByRef FullFilePath As String) As Boolean
        'First Assume That the SpecifiedFilePath should be the Relative and the Full
        If IO.File.Exists(SpecifiedFilePath) Then
            CorrectedFilePath = SpecifiedFilePath
            FullFilePath = SpecifiedFilePath
            Return True
        End If

        'Then check if the specified path stands if relative to absolute
        Dim TempFile As String = SourceObject.GetFullFilePath(SpecifiedFilePath)
        If IO.File.Exists(TempFile) Then
            CorrectedFilePath = SpecifiedFilePath
            FullFilePath = TempFile
            Return True
        End If

        'Then check if it has not been moved from the catalogue to the library
        CorrectedFilePath = System.IO.Path.DirectorySeparatorChar & "Catalogue" & System.IO.Path.DirectorySeparatorChar & IO.Directory.GetParent(SpecifiedFilePath).Name & System.IO.Path.DirectorySeparatorChar & IO.Path.GetFileName(SpecifiedFilePath)
        TempFile = SourceObject.GetFullFilePath(CorrectedFilePath)
        If IO.File.Exists(TempFile) Then
            FullFilePath = TempFile
            Return True
        End If

        'Then file was not found, return false
        Return False
    End Function

End Class
