' Looks up classes, libraries and environment elements; copies images and icons into the
' environment folders and converts their paths; builds the environment's built-in explorer queries
' and ribbon commands. Lookups share caches held by the environment: _CashedClassList for classes,
' _EnvironmentElementsByID for elements by ID, CashedNativeQueries for queries per object type,
' and Icons for loaded icon images. ValidateNativeQueries creates one system query folder per .NET
' type name, and GetSystemQueryFolderForObject and GetNativeQueryForObjet later resolve those
' names against an object's type. GetRibbonTemplate adds command items whose function-call
' constants ExecuteFunctionCall dispatches, and whose AssociatedQueryName values must match query
' names created in ValidateNativeQueries.
Imports System.Collections.Generic
Imports System.IO
Imports System.Drawing
Imports System.IO.Compression
Imports System.Windows.Forms

Partial Public Class VeltaNoEnvironment
    Inherits VeltaNoObject

#Region "Class List"
    ''' <summary>
    ''' Walks the child tree depth-first, pre-order, adding each VeltaNoClass by name. For root
    ''' children A (with child B) and C, the visit order is A, B, C. When two classes share a name,
    ''' ignoring case, the first one visited is kept. Only the outermost call, the one that receives
    ''' no TmpClassList, stores the result in the cache. Recursive calls pass the same list down
    ''' through the ByRef parameter.
    ''' </summary>
    Protected Function ListClasses(Optional ByVal Parent As VeltaNoObject = Nothing, Optional ByRef TmpClassList As Collections.Generic.SortedList(Of String, VeltaNoClass) = Nothing) As Collections.Generic.SortedList(Of String, VeltaNoClass)
        'Parses all classes contained in the root class and returns it as a collections.generic.SortedList
        '---------------------------------------------------------------------------------------------
        Dim DoCash As Boolean
        ' Once the cache is filled, it is returned at once, before Parent or TmpClassList are
        ' looked at.
        If _CashedClassList IsNot Nothing Then
            Return _CashedClassList
        End If
        DoCash = False
        ' A missing TmpClassList marks the outermost call. That call creates the case-insensitive
        ' list that all recursive calls then fill.
        If TmpClassList Is Nothing Then
            DoCash = True
            TmpClassList = New Collections.Generic.SortedList(Of String, VeltaNoClass)(StringComparer.OrdinalIgnoreCase)
        End If
        If Parent Is Nothing Then Parent = Me
        ' Only VeltaNoClass children are added and descended into. Other child objects and their
        ' subtrees are skipped.
        For Each SubObject As VeltaNoObject In Parent.Children.List
            If VeltaNoTypeTest(SubObject, GetType(VeltaNoClass)) Then
                Dim CurrentClass As VeltaNoClass = CType(SubObject, VeltaNoClass)
                If Not TmpClassList.ContainsKey(CurrentClass.Name) Then
                    TmpClassList.Add(CurrentClass.Name, CurrentClass)
                End If
                ' The recursion happens even when the class name was already present. The
                ' sub-classes of a duplicate-named class are still listed.
                TmpClassList = ListClasses(CurrentClass, TmpClassList)
            End If
        Next
        If DoCash Then
            ' The cache is built as a new SortedList copied from the working list with its own
            ' case-insensitive comparer. Later changes to the list returned to the caller
            ' therefore do not reach the cache.
            _CashedClassList = New Collections.Generic.SortedList(Of String, VeltaNoClass)(TmpClassList, StringComparer.OrdinalIgnoreCase)
        End If
        Return TmpClassList
    End Function

    Public Function GetClassByName(ClassName As String) As VeltaNoClass
        'Returns the class whose name is <ClassName>
        '-------------------------------------------
        Dim ecl As VeltaNoClass = Nothing
        Dim csl As Collections.Generic.SortedList(Of String, VeltaNoClass) = ClassList
        ' The key is tested trimmed and upper-cased but read with the trimmed name only. Both
        ' succeed only if the ClassList comparer ignores case. A missing name returns Nothing.
        If csl.ContainsKey(ClassName.Trim.ToUpper) Then ecl = csl.Item(ClassName.Trim)
        Return ecl
    End Function
#End Region

#Region "Libraries list"
    ''' <summary>
    ''' Resolves a library name to the loaded VeltaNoLibrary in Libraries. When no library file of
    ''' that name is in the Library class catalogue folder, Session.DefaultLibrary is resolved
    ''' instead. The result is Nothing when neither name is a key of Libraries.
    ''' </summary>
    Public Function GetLibraryByName(LibraryName As String) As VeltaNoLibrary
        'Returns the library whose name is <LibraryName>
        '----------------------------------------------
        Dim Element As VeltaNoLibrary = Nothing
        ' Expects a class named "Library" whose Catalogue.Path is the folder holding library
        ' files.
        Dim ClassLibraries As VeltaNoClass = GetClassByName("Library")
        ' Expected file path, for example the catalogue folder, then the separator, then "Pumps"
        ' followed by cstVeltaNoFileExtension. Only its file-name part is compared in the check
        ' that follows.
        Dim DefaultLibrary As String = ClassLibraries.Catalogue.Path & System.IO.Path.DirectorySeparatorChar & LibraryName.Trim() & cstVeltaNoFileExtension
        ' When no file for the name exists in the Library class catalogue folder, the session's
        ' default library is looked up instead. Libraries is keyed by the trimmed, upper-cased
        ' name, so the file is matched by its name in any case, as on Windows.
        If Not (Directory.Exists(ClassLibraries.Catalogue.Path) AndAlso Directory.GetFiles(ClassLibraries.Catalogue.Path).Any(Function(Found) String.Equals(System.IO.Path.GetFileName(Found), System.IO.Path.GetFileName(DefaultLibrary), StringComparison.OrdinalIgnoreCase))) Then LibraryName = Session.DefaultLibrary


        ' The lookup key is trimmed and upper-cased, so it matches only if Libraries was filled
        ' with keys in that form.
        If Libraries.ContainsKey(LibraryName.Trim().ToUpper()) Then Element = Libraries.Item(LibraryName.Trim.ToUpper())

        Return Element
    End Function


    ''' <summary>
    ''' Makes a dated backup next to the library file when that file exists. The copy gets no
    ''' extension: the name is LibraryName, then "_Copied_on_", then today's date as yyyy-MM-dd.
    ''' Overwrite is True, so a second backup on the same day replaces the first. Any failure,
    ''' including a missing Library class, is reported in a message box and not rethrown.
    ''' </summary>
    Private Sub CopyRequiredLibraryIfFileExist(ByVal LibraryName As String)
        Dim ClassLibraries As VeltaNoClass
        Dim PresetCatalog As String
        Try
            ClassLibraries = GetClassByName("Library")
            ' Here the path is joined with a literal backslash, while GetLibraryByName uses
            ' Path.DirectorySeparatorChar.
            PresetCatalog = ClassLibraries.Catalogue.Path & "\" & LibraryName & cstVeltaNoFileExtension
            If System.IO.File.Exists(PresetCatalog) Then
                System.IO.File.Copy(PresetCatalog, ClassLibraries.Catalogue.Path & "\" & LibraryName & "_Copied_on_" & Format(Today.Date, "yyyy-MM-dd"), True)
            End If

        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("A problem occured trying to make a backup copy of the library " & LibraryName & "." & vbCrLf & "No copy was made." & vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try

    End Sub
    ''' <summary>
    ''' Disposes every cached icon image and then calls RemoveParent with Parent(False). Icons must
    ''' not be used after this call.
    ''' </summary>
    Public Sub Close()

        For Each kvp As KeyValuePair(Of String, Image) In Icons
            kvp.Value.Dispose()
        Next
        ' RemoveParent receives the current parent, obtained through Parent(False), with True as
        ' its second argument.
        RemoveParent(Parent(False), True)
    End Sub
#End Region

#Region "Folder tools functions"
    ''' <summary>
    ''' Reports whether the environment structure file exists in the folder. When it does not and
    ''' ShowErrorMessage is True, a message is also shown to the user.
    ''' </summary>
    Public Shared Function IsEnvironmentFolder(ByVal FolderPath As String, Optional ByVal ShowErrorMessage As Boolean = True) As Boolean
        'Checks if the folder at path <FolderPath> contains a VeltaNoStructure
        '--------------------------------------------------------------------
        Dim IsFolder As Boolean = True
        ' The folder path and file name are joined with no separator. FolderPath must therefore
        ' end where cstEnvironmentStructureFileName can be appended directly.
        If Not File.Exists(FolderPath & cstEnvironmentStructureFileName) Then
            IsFolder = False
        End If
        If Not IsFolder And ShowErrorMessage Then
            VeltaNoGlobalStuff.Session.ShowMessage("The folder " & FolderPath & " is not a valid VeltaNo environment folder.", MessageBoxButtons.OK, MessageBoxIcon.Stop)

        End If
        Return IsFolder
    End Function

    ''' <summary>
    ''' Only a case-insensitive substring test on the path, with no file access. Any path containing
    ''' the structure file name, in any folder, returns True.
    ''' </summary>
    Public Shared Function IsEnvironmentFile(ByVal FilePath As String) As Boolean
        'Checks if the file is FilePath is a VeltaNoStructure file
        '--------------------------------------------------------
        If FilePath.Trim.ToUpper.Contains(cstEnvironmentStructureFileName.Trim.ToUpper) Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

    ''' <summary>
    ''' Looks an ID up in three stages. It first tries the current dictionary. It then adds
    ''' old-to-new ID aliases and tries again. Finally, only while ValidatingClassStructure is set,
    ''' it rebuilds the whole dictionary from the object tree and tries once more. A blank or
    ''' all-space ID returns Nothing at once, but a non-blank ID is looked up untrimmed.
    ''' </summary>
    Public Function GetEnvironmentElementByID(ClassID As String) As VeltaNoBaseObject
        'Returns the VeltaNoObject at tath whose Id is <ClassID> in the current environment
        '-----------------------------------------------------------------------------------------
        If ClassID.Trim = "" Then Return Nothing
        If EnvironmentElementsByID.ContainsKey(ClassID) Then
            Return EnvironmentElementsByID(ClassID, -1)
        Else

            ' Alias entries are added to the stored dictionary itself. They stay there for later
            ' lookups, so this stage only adds entries that are not yet present.
            _EnvironmentElementsByID = AddOldIDCorrespondencies(_EnvironmentElementsByID)
            If EnvironmentElementsByID.ContainsKey(ClassID) Then
                Return EnvironmentElementsByID(ClassID, -1)
            End If
            If ValidatingClassStructure Then

                ' Rebuilding the full sub-object collection is the costly path. It runs only
                ' during structure validation and replaces the stored dictionary, which loses the
                ' alias entries just added.
                _EnvironmentElementsByID = GetSubObjectsCollection(Me, Nothing, False, False, False)

                If EnvironmentElementsByID.ContainsKey(ClassID) Then
                    Return EnvironmentElementsByID(ClassID, -1)
                End If
            End If

            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' For each pair in IDCorrepdondencies, the object stored under the pair's Value is also
    ''' registered under the pair's Key. For example, the pair ("A1", "B7"), with B7 mapping to
    ''' object X and A1 absent, adds A1 mapping to X. Pairs whose Value is unknown, or whose Key is
    ''' already present, are skipped. The passed dictionary is changed in place and returned.
    ''' </summary>
    Private Function AddOldIDCorrespondencies(_EnvironmentElementsByID As VeltaNoDictionary) As VeltaNoDictionary
        For Each kvp As KeyValuePair(Of String, String) In IDCorrepdondencies
            Dim NewOrOldObject As VeltaNoBaseObject = Nothing
            If _EnvironmentElementsByID.ContainsKey(kvp.Value) Then
                NewOrOldObject = _EnvironmentElementsByID(kvp.Value, -1)
            End If
            If NewOrOldObject IsNot Nothing AndAlso Not _EnvironmentElementsByID.ContainsKey(kvp.Key) Then
                ' This Add takes the object first and the key second.
                _EnvironmentElementsByID.Add(NewOrOldObject, kvp.Key)
            End If
        Next
        Return _EnvironmentElementsByID
    End Function


#Region "Cardinalities and composition rules"
    Public Function GetCardinalityRuleByName(ByVal Name As String) As VeltaNoCardinalityRule
        Dim scl As Collections.Generic.SortedList(Of String, VeltaNoCardinalityRule) = CardinalityRules
        Dim Rule As VeltaNoCardinalityRule = Nothing
        ' TryGetValue leaves Rule as Nothing when the name is absent, so a missing rule returns
        ' Nothing and does not throw.
        scl.TryGetValue(Name, Rule)
        Return Rule
    End Function

#End Region

#Region "Icons and images related functions"
    ''' <summary>
    ''' The result depends on the case. A blank input comes back as given. A non-image file returns
    ''' "". Files already under the images or environment folder return their path with ImagesPath
    ''' removed. Otherwise the file is copied into ImagesPath, after an overwrite prompt when a file
    ''' of that name is already there, and its path relative to ImagesPath is returned. A copy
    ''' failure returns Nothing after a message.
    ''' </summary>
    Public Function CopyImageFileToEnvironment(ByVal ImagePath As String) As String
        'Copy image at path <ImagePath to environment's image library and 
        'returns the file relative path to the ImagesDirectory
        '---------------------------------------------------------------------------
        Dim ImageFileName As String
        Dim NewPath As String
        NewPath = ImagePath
        If ImagePath.Trim = "" Then Return NewPath 'No image required
        ' The image check comes before any folder test, so an unsupported file is rejected even if
        ' it already lies in the environment.
        If Not VeltaNoImageObject.IsImageFile(ImagePath) Then Return ""
        ' This Contains test is case-sensitive. The next test catches the same folder in any case,
        ' through EnvironmentPath.
        If NewPath.Contains(Environment(True).ImagesPath) Then Return TruncateImageEnvPathFromFilePath(NewPath) 'Image already part of Catalogue
        'File should be copied to the image library >> first reset the path of image in the environment folder
        ImageFileName = System.IO.Path.GetFileName(ImagePath)
        ' A file anywhere in the environment folder is not copied. If it lies outside ImagesPath,
        ' the truncation returns its full path unchanged.
        If ImagePath.ToUpper.Contains(EnvironmentPath.ToUpper) Then 'image already in catalogue folder
            Return TruncateImageEnvPathFromFilePath(NewPath)
        End If

        ' The images folder is enumerated and compared by exact, case-sensitive string equality
        ' with the folder path, the separator and the file name. A name that differs only in case
        ' does not trigger the prompt.
        If IO.Directory.EnumerateFiles(Environment(True).ImagesPath).Contains(Environment(True).ImagesPath & IO.Path.DirectorySeparatorChar & ImageFileName) Then


            ' Answering No keeps the existing file and returns its relative path, so the caller
            ' ends up pointing at the image already in the library and not at the one chosen.
            If VeltaNoGlobalStuff.Session.ShowMessage("A file named " & ImageFileName & " already exists in the directory " & Environment(True).ImagesPath & "." & vbCrLf & vbCrLf & "Do you wish to overwrite it?", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = System.Windows.Forms.DialogResult.No Then

                Return TruncateImageEnvPathFromFilePath(Environment(True).ImagesPath & IO.Path.DirectorySeparatorChar & ImageFileName)
            End If


        End If

        NewPath = Environment(True).ImagesPath & IO.Path.DirectorySeparatorChar & ImageFileName
        Try
            ' Overwrite is True. This path is reached either when no file of that name existed or
            ' when the user agreed to replace it.
            File.Copy(ImagePath, NewPath, True)
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("A problem occured trying to copy the file " & ImagePath & " to the directory " & Environment(True).ImagesPath & "." & vbCrLf & "Operation is canceled." & vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Return Nothing

        End Try

        ' Returns the copied file's path relative to ImagesPath. It starts with the separator, for
        ' example "\pump.png".
        Return TruncateImageEnvPathFromFilePath(NewPath)
    End Function

    ''' <summary>
    ''' ImagesPath is found whatever its case and removed; the rest keeps its case, which a
    ''' case-sensitive file system (Mono) needs to find the file again. For example, with ImagesPath
    ''' "C:\Env\Images", "C:\Env\Images\pump.png" becomes "\pump.png". Paths outside ImagesPath come
    ''' back unchanged.
    ''' </summary>
    Public Function TruncateImageEnvPathFromFilePath(ByVal FilePath As String) As String
        'Removes the catalogue path if it exists in the <FilePath>, meaning that the file is in the catalogue's folder
        '------------------------------------------------------------------------------------------------------
        If Not FilePath.Trim.ToUpper.Contains(Environment(True).ImagesPath.Trim.ToUpper) Then Return FilePath
        ' Regex.Escape is needed because the backslashes and dots in a path are regex
        ' metacharacters. Every occurrence is removed, and the input is trimmed first.
        Return System.Text.RegularExpressions.Regex.Replace(FilePath.Trim, System.Text.RegularExpressions.Regex.Escape(Environment(True).ImagesPath.Trim), "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Copies an icon file into IconsPath, refreshes its entry in Icons and returns the bare file
    ''' name, not a path. ForceOverwrite skips the overwrite prompt. A refusal at the prompt, or any
    ''' copy or load failure, returns Nothing. A blank path returns "".
    ''' </summary>
    Public Function CopyIconFileToEnvironment(ByVal IconPath As String, Optional ByVal ForceOverwrite As Boolean = False) As String
        'Copy icon's file at path <IconPath> to environment's image library and 
        'returns the file relative path to the IconsDirectory.
        'It user is asked if the file should be overwritten.
        'Icon is added to the environment and can be retrieved from the icons collection
        '----------------------------------------------------------------------------------------------
        Dim IconFileName As String
        Dim NewPath As String = ""
        If IconPath.Trim = "" Then Return NewPath 'No image required
        If NewPath.Contains(Environment(True).ImagesPath) Then Return NewPath 'Image already part of Catalogue
        'File should be copied to the image library >> first reset the path of image in the environment folder
        IconFileName = System.IO.Path.GetFileName(IconPath)
        ' An icon already inside the environment folder is neither copied nor loaded into Icons.
        ' Only its file name is returned.
        If IconPath.ToUpper.Contains(EnvironmentPath.ToUpper) Then 'icon already in catalogue folder
            Return IconFileName
        End If
        If Not ForceOverwrite Then
            ' As for images, the test is an exact, case-sensitive match against the enumerated
            ' full paths.
            If IO.Directory.EnumerateFiles(Environment(True).IconsPath).Contains(Environment(True).IconsPath & IO.Path.DirectorySeparatorChar & IconFileName) Then
                If VeltaNoGlobalStuff.Session.ShowMessage("A file named " & IconFileName & " already exists in the directory " & Environment(True).IconsPath & "." & vbCrLf & vbCrLf & "Do you wish to overwrite it?", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = System.Windows.Forms.DialogResult.No Then
                    Return Nothing
                End If
            End If
        End If

        NewPath = Environment(True).IconsPath & IO.Path.DirectorySeparatorChar & IconFileName
        Try
            File.Copy(IconPath, NewPath, True)
            ' The previous entry is removed so that the Add below cannot fail with a duplicate key
            ' after an overwrite.
            If Icons.ContainsKey(IconFileName) Then
                Icons.Remove(IconFileName)
            End If
            ' Image.FromFile keeps the file locked until it is disposed. Copying it into a new
            ' Bitmap and disposing the original inside Using releases the file while the cached
            ' icon stays usable.
            Using z As Image = Image.FromFile(NewPath)
                Icons.Add(IconFileName, New Bitmap(z))
            End Using

        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("A problem occured trying to copy the file " & IconPath & " to the directory " & Environment(True).IconsPath & "." & vbCrLf & "Operation is canceled." & vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Return Nothing

        End Try

        Return IconFileName


    End Function
    ''' <summary>
    ''' Turns a stored image path back into a full path. A path that contains ImagesPath, or that
    ''' names an existing file, is returned as is. Otherwise the environment's ImagesPath is
    ''' prepended without a separator. This matches the output of TruncateImageEnvPathFromFilePath:
    ''' "\pump.png" with ImagesPath "C:\Env\Images" gives "C:\Env\Images\pump.png".
    ''' </summary>
    Public Function GetFullyNormalisedImagedPath(ByVal InputPath As String) As String
        'Returns the full path for image file
        '------------------------------------
        Dim resp As Boolean = True
        ' resp is always True, so each test reads "if the condition is True, return InputPath".
        If resp = InputPath.Contains(ImagesPath) Then Return InputPath
        If resp = File.Exists(InputPath) Then Return InputPath
        Return Environment(True).ImagesPath & InputPath
    End Function
    ''' <summary>
    ''' Removes every occurrence of the environment path from FilePath, ignoring case. With
    ''' EnvironmentPath "C:\Env", "c:\env\Catalogue\a.xml" becomes "\Catalogue\a.xml". Paths outside
    ''' the environment come back unchanged. Unlike the image version, the input is not trimmed.
    ''' </summary>
    Public Function TruncateEnvironmentPathFromFilePath(ByVal FilePath As String) As String
        'Removes the catalogue path if it exists in the <FilePath>, meaning that the file is in the catalogue's folder
        '------------------------------------------------------------------------------------------------------
        If Not FilePath.Trim.ToUpper.Contains(Environment(True).EnvironmentPath.Trim.ToUpper) Then Return FilePath
        ' The arguments mean: Start 1 keeps the whole string, Count -1 replaces all occurrences,
        ' and CompareMethod.Text ignores case.
        Return Replace(FilePath, Environment(True).EnvironmentPath.Trim, "", 1, -1, CompareMethod.Text)
    End Function
#End Region

#Region "NativeQueries"
    ''' <summary>
    ''' Ensures that each built-in query exists in the system query folder of its object type. Each
    ''' folder key is a full .NET type name, which GetSystemQueryFolderForObject later resolves with
    ''' Type.GetType in the object's own assembly, so each string must be a real type name there.
    ''' Query names must stay as written, since ribbon items and SetDefaultQuery refer to them by
    ''' name.
    ''' </summary>
    Protected Sub ValidateNativeQueries()
        Dim DefaultValue As Boolean = True
        'Class native queries
        Dim CurrentFolder As VeltaNoSystemQueryFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoPropertyDefinition")
        CurrentFolder.GetOrCreateQuery("Settings", "GetSettings", "Show object settings", "SettingLarge", DefaultValue, "Show", "General", False, False, False, "")

        ' Queries in this folder apply to VeltaNoClass objects and to any object that passes
        ' VeltaNoTypeTest against that type.
        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoClass")
        Dim ClassesQuery As VeltaNoExplorerQuery = CurrentFolder.GetOrCreateQuery("Classes", "GetClasses", "Show sub-classes tree.", "ClassTreeLarge", False, "Show", "General", False, False, False, "")
        ' The default query is set by name, so the string must match the name given to
        ' GetOrCreateQuery above.
        CurrentFolder.SetDefaultQuery("Classes")
        CurrentFolder.GetOrCreateQuery("SubClassList", "GetSubClassList", "Show sub-classes list.", "ClassListLarge", False, "Show", "General", False, False, False, "")
        CurrentFolder.GetOrCreateQuery("Property Definitions", "GetPropertyDefinitions", "Show property definitions.", "PropertyDefinitions", True, "Show", "General", False, False, False, "MovePropertyDefinition")
        CurrentFolder.GetOrCreateQuery("Composition rules", "GetCompositionRules", "Show composition rules.", "CompositionRulesLarge", True, "Show", "General", False, False, False, "")
        CurrentFolder.GetOrCreateQuery("Explorer queries", "GetExplorerQueries", "Show Explorer Queries.", "TreeViewQueryLarge", True, "Show", "General", False, False, False, "")
        CurrentFolder.GetOrCreateQuery("Custom Queries", "GetUserQueries", "Displays class custom queries.", "CustomQueriesLarge", True, "Show", "General", False, False, False, "")
        CurrentFolder.GetOrCreateQuery("Text templates", "GetTextTemplates(SortBy:DisplayedLabel)", "Show text templates.", "TextTemplate", False, "Show", "General", False, False, False, "")
        CurrentFolder.GetOrCreateQuery("Catalogue", "GetCatalogueContent", "Show Catalogue content.", "CatalogueLarge", True, "Show", "General", False, False, False, "")
        ' This query and the "Displayed Property Definitions" query are created but marked Hidden
        ' right after.
        Dim OverLoadableSettingsQuery As VeltaNoExplorerQuery = CurrentFolder.GetOrCreateQuery("Overloadable settings", "GetOverloadableSettings", "Shows overloadable settings.", "SettingLarge", True, "Show", "General", True, True, False, "")
        OverLoadableSettingsQuery.Hidden = True
        Dim NFQuery As VeltaNoExplorerQuery = CurrentFolder.GetOrCreateQuery("Assigned numbering format", "GetAssignedNumberingFormat", "Show assigned numbering format.", "NumberingFormatLarge", True, "Show", "General", False, False, False, "")
        CurrentFolder.GetOrCreateQuery("Compatible classes", "GetCompatibleClasses", "Show classes for which parts can by used as sub-assembly parts.", "SubAssemblyParts", False, "Show", "General", False, False, False, "")
        ' A query still under the misspelt name "Associated graphial blocks" is removed before the
        ' correctly named one is ensured, so a folder does not end up with both.
        Dim PossibleGraphicalBlockQuery As VeltaNoExplorerQuery = CurrentFolder.GetQueryByName("Associated graphial blocks")
        If PossibleGraphicalBlockQuery IsNot Nothing Then
            CurrentFolder.RemoveChild(PossibleGraphicalBlockQuery, True)
        End If
        CurrentFolder.GetOrCreateQuery("Associated graphical blocks", "GetGraphicalBlocks", "Show graphical blocks associated to class.", "GraphicalObjectsLarge", False, "Show", "General", False, False, False, "")
        CurrentFolder.GetOrCreateQuery("Class queries", "GetClassQueries", "Shows the list of queries compatible with that class.", "QueryDoc", True, "Show", "General", False, False, False, "")
        Dim DisplayedPropertyDefinitionsQuery As VeltaNoExplorerQuery = CurrentFolder.GetOrCreateQuery("Displayed Property Definitions", "GetPropertyDefinitions(Where:Displayed=True)", "Show displayed property definitions.", "PropertyDefinitions", True, "Show", "General", False, False, False, "MovePropertyDefinition")
        DisplayedPropertyDefinitionsQuery.Hidden = True
        'Session native queries
        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoSession")
        CurrentFolder.GetOrCreateQuery("Work Objects", "Work Objects", "Displays all work objects that are open in the current VeltaNo Session.", "ShowProjects", False, "Show", "General", False, False, False, "")
        CurrentFolder.GetOrCreateQuery("Environments", "Environments", "Displays all VeltaNo available environments.", "EnvironmentLarge", False, "Show", "General", False, False, False, "")

        'Revisions
        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoRevision")
        Dim RevisionQuery As VeltaNoExplorerQuery = CurrentFolder.GetOrCreateQuery("Sub-revisions", "GetImmediateRevisionList", "Displays sub-revisions.", "RevisionLarge", False, "Show", "General", False, False, False, "")
        RevisionQuery.Hidden = True


        'Environment native queries
        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoEnvironment")
        CurrentFolder.GetOrCreateQuery("ClassTree", "GetClasses", "Displays classes tree.", "ClassTreeLarge", False, "Show", "General", False, False, False, "")
        CurrentFolder.SetDefaultQuery("ClassTree")
        CurrentFolder.GetOrCreateQuery("ClassList", "GetClassList", "Displays classes list.", "ClassListLarge", False, "Show", "General", False, False, False, "")
        CurrentFolder.GetOrCreateQuery("Work field class list", "GetCataloguePartClassList", "Displays classes for which parts can be saved to catalogue.", "WorkFieldClassListLarge", False, "Show", "General", False, False, False, "")
        CurrentFolder.GetOrCreateQuery("Numbering Formats", "GetNumberingFormats", "Displays environments numbering formats.", "NumberingFormatLarge", False, "Show", "General", False, False, False, "")
        CurrentFolder.GetOrCreateQuery("List Of Values", "GetListOfValues", "Displays environments lists of values.", "ListOfValuesLarge", False, "Show", "General", False, False, False, "")
        Dim CardinalityRulesQuery As VeltaNoExplorerQuery = CurrentFolder.GetOrCreateQuery("Cardinality rules", "GetCardinalityRules", "Displays cardinality rules.", "CardinalityRuleLarge", False, "Show", "General", False, False, False, "")
        CardinalityRulesQuery.Hidden = True
        ' The old "Catalogues" query is deleted only when ShouldUpgrade reports that the 1.1.45
        ' upgrade step applies.
        If ShouldUpgrade("1.1.45") Then
            Dim CatalogueQuery As VeltaNoExplorerQuery = CurrentFolder.GetQueryByName("Catalogues")
            If CatalogueQuery IsNot Nothing Then
                CatalogueQuery.DeleteObject(True, False, True, False)
            End If
        End If
        Dim SheetSizeQuery As VeltaNoExplorerQuery = CurrentFolder.GetOrCreateQuery("Sheet sizes", "GetSheetSizes", "Displays available sheet sizes.", "SheetSizes", True, "Show", "General", False, False, False, "MoveSheetClass")
        ' A "Size" cell that uses GetSheetSize is added to the sheet size query.
        SheetSizeQuery.AddQueryCell("Size", "GetSheetSize", "")
        CurrentFolder.GetOrCreateQuery("Time machine", "GetTimeMachine", "Displays environment's time machine.", "TimeMachineLarge", False, "Show", "General", False, False, False, "")

        'VeltaNoconfig templates
        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoConfigurationTools")
        ' A multi-line call with the same argument order as the one-line calls above. Its
        ' properties are set on the returned query afterwards.
        Dim OptionsQuery As VeltaNoExplorerQuery = CurrentFolder.GetOrCreateQuery("Options tree",
                                                                               "GetOptions",
                                                                               "Displays the options to the current object.",
                                                                               "OptionTree",
                                                                               False,
                                                                               "Configuration Management",
                                                                               "Queries",
                                                                               False,
                                                                               False,
                                                                               False,
                                                                               "")
        OptionsQuery.ExpandTree = True
        OptionsQuery.Hidden = True
        OptionsQuery.RowMovingFunction = "MoveOption"
        CurrentFolder.SetDefaultQuery("Options tree")
        Dim RevisionListQuery As VeltaNoExplorerQuery = CurrentFolder.GetOrCreateQuery("Revisions",
                                                                               "GetImmediateRevisionList(Scope:All)",
                                                                               "Displays the revisions specific to the current object.",
                                                                               "RevisionLarge",
                                                                               False,
                                                                               "Show",
                                                                               "Revisions",
                                                                               False,
                                                                               False,
                                                                               False,
                                                                               "")


        RevisionListQuery.ExpandTree = True
        CurrentFolder.GetOrCreateQuery("Stored configurations",
                                       "GetStoredConfigurations",
                                       "Displays the list of stored configurations.",
                                       "StoredConfigurationLarge",
                                       False,
                                       "Configuration Management",
                                       "Queries",
                                       False,
                                       False,
                                       False,
                                       "")

        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoExcelExport")
        CurrentFolder.GetOrCreateQuery("Cell value setting",
                                       "GetCellValues",
                                       "Shows all export cell value settings.",
                                       "ExcelCellValueSetting",
                                       False,
                                       "Show",
                                       "General",
                                       False,
                                       False,
                                       False,
                                       "")
        CurrentFolder.SetDefaultQuery("Cell value setting")

        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoClassCatalogue")
        CurrentFolder.GetOrCreateQuery("Show content",
                                       "GetChildren",
                                       "Show class catalogue content",
                                       "CatalogueContentLarge",
                                       True,
                                       "Show",
                                       "General",
                                       False,
                                       False,
                                       False,
                                       "")

        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoExplorerQuery")
        CurrentFolder.GetOrCreateQuery("Show export formats",
                                       "GetExportFormats",
                                       "Show export formats associated to current query.",
                                       "DocumentExportIcon",
                                       True,
                                       "Show",
                                       "General",
                                       False,
                                       False,
                                       False,
                                       "")

        CurrentFolder.GetOrCreateQuery("Show Query cells",
                                       "GetqueryCells",
                                       "Show query cells defined to that tree view query.",
                                       "QueryCell",
                                       True,
                                       "Show",
                                       "General",
                                       False,
                                       False,
                                       False,
                                       "")


        'Library objects
        '---------------
        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoLibraryFolder")
        CurrentFolder.GetOrCreateQuery("Show content", "GetContent", "Show graphical objects contained in folder.", "GraphicalObjets", False, "Show", "General", False, False, False, "")

        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoLibraryThumnailSizeFolder")
        CurrentFolder.GetOrCreateQuery("Show content", "GetContent", "Show graphical objects contained in folder.", "GraphicalObjets", False, "Show", "General", False, False, False, "")

        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoOPR")
        CurrentFolder.GetOrCreateQuery("Linked OPRs", "GetLinkedOPRs", "Show linked OPRs.", "LinkedOPRs", False, "Show", "General", False, False, False, "")

        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoLibraryClassFolder")
        ' The same clean-up of the misspelt graphical block query as for VeltaNoClass, done here
        ' with DeleteObject.
        PossibleGraphicalBlockQuery = CurrentFolder.GetQueryByName("Associated graphial blocks")
        If PossibleGraphicalBlockQuery IsNot Nothing Then
            PossibleGraphicalBlockQuery.DeleteObject(True, False, True, False)
        End If

        CurrentFolder.GetOrCreateQuery("Associated graphical blocks", "GetGraphicalBlocks", "Show graphical blocks associated to class.", "GraphicalObjectsLarge", False, "Show", "General", False, False, False, "")

        'drawing to graphical block native queries
        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoDrawingImport")

        ' Only this query in the drawing import folder has its tree expanded.
        Dim LayerQuery As VeltaNoExplorerQuery = CurrentFolder.GetOrCreateQuery("Layers", "GetLayers", "Show drawing layers.", "LayersLarge", False, "Show", "General", False, False, False, "")
        LayerQuery.ExpandTree = True

        'Time machine native queries
        '---------------------------
        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoTimeMachine")
        Dim StoredFilesQuery As VeltaNoExplorerQuery = CurrentFolder.GetOrCreateQuery("Stored files", "GetStoredFiles", "Show Time machine's stored files.", "TimeMachineStoredFile", True, "Show", "General", False, False, False, "")

        'VeltaNooptionTreeView

        CurrentFolder = GetOrCreateSystemQueryFolder("ElviNo.VeltaNoOptionsTreeViewRootObject")
        ' The icon argument is empty for this query, unlike the others.
        Dim ConfigurationsQuery As VeltaNoExplorerQuery = CurrentFolder.GetOrCreateQuery("Configurations",
                                                                                        "GetLoadedWorkObjectsConfigurations",
                                                                                        "Displays loaded items' configuration tree.",
                                                                                        "",
                                                                                        False,
                                                                                        "Show",
                                                                                        "General",
                                                                                        False,
                                                                                        False,
                                                                                        False,
                                                                                        "")

        ConfigurationsQuery.ExpandTree = True
        ConfigurationsQuery.Hidden = True
        ' Set as the folder's default query even though it is marked Hidden above.
        CurrentFolder.SetDefaultQuery("Configurations")

    End Sub
    ''' <summary>
    ''' Linear scan of the environment's direct children for the first system query folder whose
    ''' ClassName equals the given name. The match is ordinal and case-sensitive. When none is
    ''' found, a new folder is constructed with this environment and the class name.
    ''' </summary>
    Private Function GetOrCreateSystemQueryFolder(ByVal ClassName As String) As VeltaNoSystemQueryFolder
        'Retturns the SkyQuery Folder for <ClassName> or creates it if it does not exist
        '-------------------------------------------------------------------------------
        Dim Folder As VeltaNoSystemQueryFolder = Nothing
        For Each Child As VeltaNoObject In Children.List
            Dim sq As VeltaNoSystemQueryFolder = TryCast(Child, VeltaNoSystemQueryFolder)
            If sq IsNot Nothing Then
                If sq.ClassName = ClassName Then
                    Folder = sq
                    Exit For
                End If
            End If
        Next
        If Folder Is Nothing Then Folder = New VeltaNoSystemQueryFolder(Me, ClassName)
        Return Folder
    End Function

    ''' <summary>
    ''' Returns the native queries for an object's type, keyed by query name, and caches the
    ''' dictionary by the type's full name. On a cache hit the cached instance is returned and
    ''' QuerySoFar is ignored. Callers share that instance. The result is cached only when a folder
    ''' was found; otherwise QuerySoFar, or a new empty dictionary, comes back uncached.
    ''' </summary>
    Public Function GetNativeQueryForObjet(ByVal Currentobject As VeltaNoObject, Optional ByVal QuerySoFar As Dictionary(Of String, VeltaNoExplorerQuery) = Nothing) As Dictionary(Of String, VeltaNoExplorerQuery)
        'Retuns the list of native queries associated to <CurrentObject>
        '--------------------------------------------------
        Dim NativeFolder As VeltaNoSystemQueryFolder
        If CashedNativeQueries.ContainsKey(Currentobject.GetType.FullName) Then Return CashedNativeQueries(Currentobject.GetType.FullName)

        If QuerySoFar Is Nothing Then QuerySoFar = New Dictionary(Of String, VeltaNoExplorerQuery)
        NativeFolder = GetSystemQueryFolderForObject(Currentobject)
        If NativeFolder IsNot Nothing Then
            For Each Child As VeltaNoObject In NativeFolder.Children.List
                Dim nq As VeltaNoExplorerQuery = TryCast(Child, VeltaNoExplorerQuery)
                If nq IsNot Nothing Then
                    ' Names already present in QuerySoFar win. A query passed in by the caller
                    ' therefore hides a folder query of the same name.
                    If Not QuerySoFar.ContainsKey(nq.Name) Then 'we privilege queries lower in the hierachy
                        QuerySoFar.Add(nq.Name, nq)
                    End If
                End If
            Next
            ' The stored dictionary includes any entries that the caller passed in QuerySoFar.
            CashedNativeQueries.Add(Currentobject.GetType.FullName, QuerySoFar)
        End If

        Return QuerySoFar
    End Function

    ''' <summary>
    ''' Finds the system query folder that applies to an object's type. The search runs from the
    ''' last folder in ChildrenQueryFolders to the first and returns the first folder whose type
    ''' test passes. When several folders match, for example a base type and a derived type, the
    ''' folder at the highest index wins.
    ''' </summary>
    Public Function GetSystemQueryFolderForObject(ByVal Currentobject As VeltaNoObject) As VeltaNoSystemQueryFolder
        Try
            For i As Integer = ChildrenQueryFolders.List.Count - 1 To 0 Step -1
                Dim Folder As VeltaNoSystemQueryFolder = CType(ChildrenQueryFolders.List(i), VeltaNoSystemQueryFolder)
                ' The type name is qualified with the object's own assembly, for example
                ' "ElviNo.VeltaNoClass, " followed by that assembly's full name. A folder naming a
                ' type from another assembly resolves to Nothing in Type.GetType.
                If VeltaNoTypeTest(Currentobject, Type.GetType(Folder.ClassName & ", " & Currentobject.GetType.Assembly.FullName)) Then Return Folder
            Next
        Catch ex As Exception
        End Try

        ' Reached when no folder matches, or when any exception ends the search early, such as a
        ' failed cast.
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Extends the ribbon built by the base class with a "Create/Add" tab. A template is created
    ''' when none is passed, so the base call and the added items always have a template to fill.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        Dim Tab As VeltaNoRibbonTab
        Dim TabSection As VeltaNoRibbonTabSection
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        End If
        ' The base items are added first; the environment's items are appended to the same
        ' template.
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        Tab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
        ' Lays out one large button per column on this tab.
        Tab.MaxLargeItemsPerColumn = 1

        TabSection = Tab.GetOrCreateSection("Create", "")
        Dim RibbonItem As VeltaNoRibbonItem
        ' Each item's function-call constant is handled by ExecuteFunctionCall. Its
        ' AssociatedQueryName must equal a query name created in ValidateNativeQueries, here
        ' "Numbering Formats".
        RibbonItem = TabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "CreateNumberingFormatLarge", VeltaNoRibbonItem.Sizes.Large, "Create numbering format", Me, cstCreateNumberingFormat, True, False, Nothing, False, "")
        RibbonItem.AssociatedQueryName = "Numbering Formats"

        RibbonItem = TabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, cstCreateListOfValues, VeltaNoRibbonItem.Sizes.Large, "Create list of values", Me, cstCreateListOfValues, True, False, Nothing, False, "")
        RibbonItem.AssociatedQueryName = "List Of Values"

        RibbonItem = TabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "NewSheetSize", VeltaNoRibbonItem.Sizes.Large, "Create new sheet size", Me, cstCreateSheetSize, True, False, Nothing, False, "")
        RibbonItem.AssociatedQueryName = "Sheet sizes"
        ' The dispatcher's other two commands (ExecuteFunctionCall) get their items here too.
        RibbonItem = TabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, cstCreateCardinalityRule, VeltaNoRibbonItem.Sizes.Large, "Create cardinality rule", Me, cstCreateCardinalityRule, True, False, Nothing, False, "")
        RibbonItem.AssociatedQueryName = "Cardinality rules"
        ' The Excel import item is given no AssociatedQueryName.
        TabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, cstImportCatalogueFromExcel, VeltaNoRibbonItem.Sizes.Large, "Import catalogue parts from Excel", Me, cstImportCatalogueFromExcel, True, False, Nothing, False, "")


        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Detects the older folder layout from the presence of EnvironmentPath\Catalogue\Root class.
    ''' Only the directory's existence is checked; its contents are not.
    ''' </summary>
    Private Function IsEnvironmentFolderStructureOlderThanV1_3_22() As Boolean
        'Returns true if the environment folder uses the structure older than version 1.3.22
        '---------------------------------------------------------------
        Dim oldEnvironmentPath As String = EnvironmentPath & System.IO.Path.DirectorySeparatorChar & "Catalogue" & System.IO.Path.DirectorySeparatorChar & "Root class"

        If System.IO.Directory.Exists(oldEnvironmentPath) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Handles this environment's five ribbon commands, each placed between
    ''' InitialiseUserFunctionCall and CloseUserFunctionCall with the same constant. Any other
    ''' function call goes to the base class.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(RibbonItem As VeltaNoRibbonItem, Optional MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstCreateNumberingFormat
                InitialiseUserFunctionCall(cstCreateNumberingFormat, False)

                CreateNumberingFormat(RibbonItem)
                CloseUserFunctionCall(cstCreateNumberingFormat, False)

            Case cstCreateListOfValues
                InitialiseUserFunctionCall(cstCreateListOfValues, False)
                CreateListOfValues(RibbonItem)
                CloseUserFunctionCall(cstCreateListOfValues, False)

            Case cstCreateCardinalityRule
                InitialiseUserFunctionCall(cstCreateCardinalityRule, False)
                CreateCardinalityRule(RibbonItem)
                CloseUserFunctionCall(cstCreateCardinalityRule, False)

            Case cstImportCatalogueFromExcel
                ' Only the Excel import opens with True as the second argument; every other
                ' command here passes False.
                InitialiseUserFunctionCall(cstImportCatalogueFromExcel, True)
                ImportCatalogueFromExcel()
                CloseUserFunctionCall(cstImportCatalogueFromExcel, False)

            Case cstCreateSheetSize
                InitialiseUserFunctionCall(cstCreateSheetSize, False)
                CreateNewSheetSize()
                CloseUserFunctionCall(cstCreateSheetSize, False)


            ' Function calls not listed above are passed to the base class together with
            ' MultiItems.
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)


        End Select

    End Sub

    ''' <summary>
    ''' Does nothing unless the old "Catalogue\Root class" layout is present.
    ''' </summary>
    Private Sub UpgradeEnvironmentFolderStructure()
        If Not IsEnvironmentFolderStructureOlderThanV1_3_22() Then
            Exit Sub
        End If
        ' The upgrade is left to VeltaNoEnvironmentStructureCleaner, constructed with this
        ' environment.
        Dim CleanEnv As New VeltaNoEnvironmentStructureCleaner(Me)

    End Sub
End Class
