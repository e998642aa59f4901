' Represents a package, a special environment that always reports itself as resolved and as a
' package. ImportToEnvironment copies its content into the environment of a given library in this
' order: classes, lists of values, cardinality rules, thumbnails of the first library in its
' "Library" class catalogue, then the images and icons directories. IsFileVeltaNoPackageFile
' decides by file extension alone whether a path names a package.
Imports WW.Cad
Imports WW.Cad.Graph
Imports WW.Cad.Model
Imports WW.Cad.Model.Entities
Imports WW.Cad.Base
Imports WW.Math
Imports WW.Cad.Drawing
Imports WW.Cad.IO

Public Class VeltaNoPackage
    Inherits VeltaNoEnvironment

    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    Public Sub New(ByVal Name As String, _
                   Optional ByVal FromDerivedClass As Boolean = False)
        ' The package's parent is the global session, and it is placed under the session's current
        ' environments path.
        MyBase.New(VeltaNoGlobalStuff.Session, Name, VeltaNoGlobalStuff.Session.CurrentEnvironmentsPath, False, False, True, FromDerivedClass)

        ' When FromDerivedClass is True, the child-added event is not raised here.
        If FromDerivedClass = False Then
            'Raise child created event
            Parent(False).RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub
    ''' <summary>
    ''' The setter ignores assignments, so a package always reads as load-resolved.
    ''' </summary>
    Public Overrides Property LoadResolved As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property
    Public Overrides ReadOnly Property IsPackage As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Sub ValidateClassStructure()
        MyBase.ValidateClassStructure()
        ' Native queries are validated only after the base class structure has been validated.
        ValidateNativeQueries()
    End Sub
    ''' <summary>
    ''' Left empty so that no default text templates are updated for a package.
    ''' </summary>
    Public Overrides Sub UpdateDefaultTextTemplates()
        'do nothing
    End Sub
    Public Function ImportToEnvironment(ByVal ActiveLibrary As VeltaNoLibrary) As VeltaNoDictionary
        Try
            ' A missing library or environment returns Nothing rather than an empty dictionary, so
            ' callers must handle both results.
            If ActiveLibrary Is Nothing Then Return Nothing

            Dim ActiveEnvironment As VeltaNoEnvironment = ActiveLibrary.Environment(True)
            If ActiveEnvironment Is Nothing Then Return Nothing

            Dim ImportedObjects As New VeltaNoDictionary

            'If we get here return
            If ActiveEnvironment Is Nothing Then Return ImportedObjects

            'Copy classes
            For Each ClassToImport As VeltaNoClass In ChildrenClasses.List
                ' Each class writes what it imports into the shared ImportedObjects dictionary,
                ' which is also the function's result.
                ClassToImport.ImportToEnvironment(ActiveEnvironment, ImportedObjects)
            Next

            For Each NewListOfValues As VeltaNoListOfValues In ListOfValues.Values
                ' An existing list of values with the same name wins and is left unchanged; values
                ' are not merged.
                If ActiveEnvironment.ListOfValues.ContainsKey(NewListOfValues.Name) = False Then
                    ' The new list takes this package's ReadOnly flag, not the source list's.
                    Dim NewLOV As New VeltaNoListOfValues(ActiveEnvironment, False, [ReadOnly], False)
                    NewLOV.Name = NewListOfValues.Name
                    NewLOV.Values = NewListOfValues.Values
                End If
            Next

            For Each NewCardinalityRule As VeltaNoCardinalityRule In CardinalityRules.Values
                If ActiveEnvironment.CardinalityRules.ContainsKey(NewCardinalityRule.Name) = False Then
                    ' The copied rule keeps the source rule's ReadOnly flag and ObjectID; lists of
                    ' values and rules are not added to ImportedObjects.
                    Dim NewCR As New VeltaNoCardinalityRule(ActiveEnvironment, _
                                                            NewCardinalityRule.Name, _
                                                            NewCardinalityRule.SourceCardinality, _
                                                            NewCardinalityRule.DestinationCardinality, _
                                                            False, _
                                                            NewCardinalityRule.ReadOnly, _
                                                            False, _
                                                            NewCardinalityRule.ObjectID)
                End If
            Next

            Dim LibraryClass As VeltaNoClass = GetClassByName("Library")
            If LibraryClass IsNot Nothing AndAlso ActiveLibrary IsNot Nothing Then
                Dim ImportedLibrary As VeltaNoLibrary = Nothing
                ' Only the first VeltaNoLibrary in the Library catalogue is imported.
                For Each LibInstance As VeltaNoObject In LibraryClass.Catalogue.Children.List
                    ImportedLibrary = TryCast(LibInstance, VeltaNoLibrary)
                    If ImportedLibrary IsNot Nothing Then Exit For
                Next

                If ImportedLibrary IsNot Nothing Then
                    ' An existing "Imported items" folder is reused; otherwise one is created only
                    ' when the first missing thumbnail needs a place.
                    Dim ImportedItemsFolder As VeltaNoLibraryFolder = ActiveLibrary.GetLibraryFolderByName("Imported items")

                    'Check if the thumbnail in the imported library are present
                    'in our active library
                    For Each aThumbnail As VeltaNoGraphicalObject In ImportedLibrary.GetAllThumbnails().List
                        ' The thumbnail path is remapped for the target environment; an empty
                        ' result means the thumbnail is skipped.
                        Dim NewObjectPath As String = ActiveLibrary.Environment(True).GetUpdatedFilePathIfNeeded(aThumbnail.FilePath)

                        'Check if the thumbnail is present in this library and if not add
                        If NewObjectPath.Trim = "" Then Continue For
                        If ActiveLibrary.IsGraphicalObjectInLibrary(NewObjectPath, False) = True Then Continue For

                        'If the library folder is not created then create it
                        If ImportedItemsFolder Is Nothing Then ImportedItemsFolder = New VeltaNoLibraryFolder(ActiveLibrary, _
                                                                                                              "Imported items", _
                                                                                                              False, _
                                                                                                              False, _
                                                                                                              False)
                        If ImportedItemsFolder IsNot Nothing Then ActiveLibrary.LoadThumbnailFromFilePathIfNeeded(NewObjectPath, _
                                                                                                                 ImportedItemsFolder)

                    Next
                End If
            End If

            'Now copy Images and Icons
            Dim NewImagesPath As String = ActiveLibrary.Environment(True).EnvironmentPath & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileName(ImagesPath)
            ' Existing files are overwritten. The target is the environment path plus the last
            ' segment of the package's images path, so a package folder ending in "Images" is
            ' copied to "<environment>/Images".
            My.Computer.FileSystem.CopyDirectory(ImagesPath, NewImagesPath, True)

            Dim NewIconsPath As String = ActiveLibrary.Environment(True).EnvironmentPath & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileName(IconsPath)
            My.Computer.FileSystem.CopyDirectory(IconsPath, NewIconsPath, True)

            Return ImportedObjects
        Catch ex As Exception
            ' Rethrowing keeps the original stack trace, but steps already done, such as copied
            ' classes or files, are not undone.
            Throw
        End Try

    End Function

    Public Shared Function IsFileVeltaNoPackageFile(ByVal FilePath As String) As Boolean
        If FilePath Is Nothing OrElse FilePath.Trim = "" Then Return False
        ' Both sides are trimmed and upper-cased, so the match ignores case and the spaces around
        ' the constant.
        If System.IO.Path.GetExtension(FilePath).Trim.ToUpper = cstVeltaNoPackageFileExtension.Trim.ToUpper Then Return True
        Return False
    End Function
End Class
