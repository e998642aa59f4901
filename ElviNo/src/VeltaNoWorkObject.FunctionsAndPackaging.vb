' Implements user commands on a work object: linking it to functions and unlinking it, converting
' a root project into a System, importing from a package, exporting, and building a package file.
' The assign and unassign commands first refuse objects that belong to a package or whose root is
' revision locked, then let the user pick functions in an explorer dialog. InitiatePackage
' collects the objects, has the environment seed a PackagedObjects dictionary, and has each
' object's Package add itself, its class and its dependencies. That dictionary is passed through
' every Package call, and its first entry is expected to be the VeltaNoPackage being built. The
' package is then saved, given a metadata file, turned into the export file, and its temporary
' folder is deleted.
Imports System.IO
Imports System.IO.Compression.ZipFile

Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject

    ''' <summary>
    ''' Assigns functions chosen in an explorer dialog to the work objects currently selected in the
    ''' UI, not to this object. Every selected work object is linked to every chosen function.
    ''' Nothing changes when the root is packaged or locked, when there is no UI, or when the dialog
    ''' returns nothing.
    ''' </summary>
    Private Sub AssignWorkObjectToFunctions()
        'Check if the object is enclosed in a VeltaNoPackage. If it is, it cannot be modified.
        If RootObject.Environment(True).IsPackage = True Then
            VeltaNoGlobalStuff.Session.ShowMessage(RootObject.DisplayedLabel(False) & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' Only the Locked status blocks the command. The check uses the root object's
        ' configuration tools.
        If IsObjectRevisionLocked(RootObject.ConfigurationTools(Nothing, False), False) = VeltaNoBaseObject.RevisionLockStatuses.Locked Then
            Session.ShowMessage(RootObject.DisplayedLabel(False) & " is revision locked.  Can't unassign from location.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If


        Dim ElementsToAssign As List(Of VeltaNoObject)
        If Session.ActiveUI Is Nothing = True Then Exit Sub
        ' The dialog uses the root object's explorer query named "Functions", so only what that
        ' query returns can be picked.
        Dim FunctionsQuery As VeltaNoExplorerQuery = RootObject.ExplorerQueries(Nothing)("Functions")
        ElementsToAssign = Session.ActiveUI.ShowExplorer(RootObject, VeltaNoInterfaces.VeltaNoViewSetups.Explorer, VeltaNoInterfaces.TreeViewSetups.icons, "", FunctionsQuery, True, "", False, False, False, False)
        ' A Nothing or empty result is treated as a cancelled dialog.
        If ElementsToAssign Is Nothing = True OrElse ElementsToAssign.Count = 0 Then Exit Sub

        Dim SelectedWorkObjects As New VeltaNoDictionary
        ' Each selected UI item is turned into the work object it stands for. Items with no source
        ' object are ignored.
        For Each item As VeltaNoInterfaces.IVeltaNoUIItem In Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
            If Not item.SourceVeltaNoObject Is Nothing Then
                Dim gui As VeltaNoInterfaces.IVeltaNoGraphicalEditorItem = TryCast(item, VeltaNoInterfaces.IVeltaNoGraphicalEditorItem)
                Dim IsGraphicalWork As Boolean = True
                ' IsGraphicalWork is fixed at True, so this branch runs exactly when the item is a
                ' graphical editor item. In that case a selected block contributes the work object
                ' it represents, not the block itself.
                If IsGraphicalWork = (Not gui Is Nothing) Then
                    Dim Block As VeltaNoWorkBlock = TryCast(gui.SourceVeltaNoObject, VeltaNoWorkBlock)
                    If Not Block Is Nothing Then
                        If Not Block.RepresentedWorkObject Is Nothing Then SelectedWorkObjects.Add(Block.RepresentedWorkObject, "")
                    End If
                Else
                    Dim WorkObject As VeltaNoWorkObject = TryCast(item.SourceVeltaNoObject, VeltaNoWorkObject)
                    If WorkObject Is Nothing = False Then SelectedWorkObjects.Add(WorkObject, "")
                End If
            End If
        Next

        ' Explorer results that aren't VeltaNoFunction are skipped. For example, two selected
        ' objects and three chosen functions give six AssignToFunction calls.
        For Each WorkObject As VeltaNoWorkObject In SelectedWorkObjects.List
            For Each ObjectToAsssign As VeltaNoObject In ElementsToAssign
                Dim FunctionToAssign As VeltaNoFunction = TryCast(ObjectToAsssign, VeltaNoFunction)
                If FunctionToAssign Is Nothing = False Then WorkObject.AssignToFunction(FunctionToAssign)
            Next
        Next

        If Not Session.ActiveUI Is Nothing Then Session.ActiveUI.SetRibbon()
    End Sub

    ''' <summary>
    ''' Removes "ImplementedBy" links between this object and its functions, after the same package
    ''' and revision-lock guards as the assign command.
    ''' </summary>
    Private Sub UnassignWorkObjectFromFunction()
        If RootObject.Environment(True).IsPackage = True Then
            VeltaNoGlobalStuff.Session.ShowMessage(RootObject.DisplayedLabel(False) & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        If IsObjectRevisionLocked(RootObject.ConfigurationTools(Nothing, False), False) = VeltaNoBaseObject.RevisionLockStatuses.Locked Then
            Session.ShowMessage(RootObject.DisplayedLabel(False) & " is revision locked.  Can't unassign from location.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Dim ElementsToUnassign As New VeltaNoDictionary

        ' Select Case True takes the first case that is true. With no assigned functions it does
        ' nothing. With exactly one, that function is unlinked without asking. With more, the user
        ' chooses which ones to unlink.
        Select Case True
            Case AssociatedFunctions.Count = 0
                Exit Sub

            Case AssociatedFunctions.Count = 1
                ElementsToUnassign = New VeltaNoDictionary(AssociatedFunctions)

            Case Else
                If Session.ActiveUI Is Nothing = True Then Exit Sub
                ' This query is read from this object's own explorer queries, not the root's. The
                ' dialog is therefore rooted at Me.
                Dim FunctionsQuery As VeltaNoExplorerQuery = ExplorerQueries(Nothing)("Assigned Functions")
                Dim ObjectsToUnassgign As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(Me, VeltaNoInterfaces.VeltaNoViewSetups.Explorer, VeltaNoInterfaces.TreeViewSetups.icons, "", FunctionsQuery, True, "", False, False, False, False)
                If ObjectsToUnassgign Is Nothing = True OrElse ObjectsToUnassgign.Count = 0 Then Exit Sub

                For Each FunctionToUnassgign As VeltaNoObject In ObjectsToUnassgign
                    Dim FunctionObject As VeltaNoFunction = TryCast(FunctionToUnassgign, VeltaNoFunction)
                    If FunctionObject Is Nothing = False Then ElementsToUnassign.Add(FunctionObject, "")
                Next
        End Select

        For Each FunctionToUnassgign As VeltaNoFunction In ElementsToUnassign.List
            ' The link is removed in the TO direction with the "ImplementedBy" role. This must
            ' match the way the assignment was stored for the unlink to find it.
            UnlinkFrom(FunctionToUnassgign, VeltaNoRelationalLink.LinkDirections.TO, "ImplementedBy", True)
        Next

        If Not Session.ActiveUI Is Nothing Then Session.ActiveUI.SetRibbon()
    End Sub

    Private Sub SendToOnLineCatalogue()
        ' Objects with no file path have nothing to send, so the call is skipped.
        If FilePath.Trim = "" Then Exit Sub
        Environment(True).SendToOnLineCatalogue(FilePath)
    End Sub

    ''' <summary>
    ''' Replaces a root object of class "PROJECT" with a new System object. The project's catalogue
    ''' ID, children, configuration tools and linked work blocks are moved to the new System, and
    ''' the project is then removed from the data structure. Any exception is reported to the user.
    ''' </summary>
    Private Sub ConvertProjectToSystem()
        Try
            If Session.ActiveUI Is Nothing = True Then Exit Sub
            ' The class name is compared after trimming and upper-casing, so "Project" and "
            ' project " both qualify.
            If Not IsRootObject = True OrElse [Class] Is Nothing = True OrElse [Class].Name.Trim.ToUpper <> "PROJECT" Then Exit Sub
            Dim CatalogueID As String = CatalogueIDProperty.GetValue(Me, True)
            ' The catalogue ID and linked blocks are captured now, because this object is taken
            ' out of the data structure before the blocks are repointed.
            Dim LinkedBlocks As New VeltaNoDictionary(LinkedWorkBlocks)

            Dim NewSystem As VeltaNoSystem = TryCast(CreateNewWorkObject(Session, "System", Nothing, False), VeltaNoSystem)
            If NewSystem Is Nothing Then Exit Sub
            NewSystem.CatalogueIDProperty.SetValue(NewSystem, CatalogueID, True, False)
            NewSystem.RemoveConfigurationTools()

            Dim TempConfigurationLinks As VeltaNoConfigurationTools = ChildConfigurationTools
            ' The loop runs over a dictionary built from _Children rather than over _Children
            ' itself, because RemoveChildLink is called for each link inside the loop. Each link
            ' is detached from this object, added to the new System and given it as parent.
            Dim Links As New VeltaNoDictionary(_Children)
            For Each link As VeltaNoCompositionLink In Links.List
                RemoveChildLink(link)
                NewSystem.AddToChildrenLinks(link, False, Nothing)
                link.SetParent(NewSystem)
            Next

            ' This walk runs after the links move, so it covers the moved subtree. Only objects
            ' whose context is still this project are re-contexted.
            For Each child As VeltaNoBaseObject In NewSystem.GetSubObjectsCollection(NewSystem, Nothing, False, False, False).List
                If child.ContextObject Is Me Then child.SetContext(NewSystem)
            Next

            NewSystem.SetChildConfigurationTools(TempConfigurationLinks)

            ' The project is removed only after everything it owned has been transferred. The
            ' children-changed event is raised after the removal.
            Session.RemoveChildFromDataStructure(Me)

            Session.RaiseEvent_ObjectChildrenChanged()

            NewSystem.ResetValidationStatus(Nothing, Nothing)

            For Each block As VeltaNoWorkBlock In LinkedBlocks.List
                block.RepresentedWorkObject = NewSystem
            Next

            Session.ActiveUI.ShowMessage("The project <strong>" & CatalogueID & "</strong> was successfully converted to a System.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

        Catch ex As Exception
            Session.ShowMessage("An error was encountered trying to convert the project to a System.<br><br>Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ImportToStandardEnvironment()
        ' Runs only when this object's environment is a package.
        If Environment(True) Is Nothing = True OrElse Environment(True).IsPackage = False Then Exit Sub
        Dim PackageImportThread As VeltaNoPackageImportThreadingProcess = Nothing
        Try
            Dim SourcePackage As VeltaNoPackage = TryCast(Environment(True), VeltaNoPackage)
            ' The import is driven by constructing the process with the source package and the
            ' current library. Close in the Finally block runs whether or not construction throws.
            PackageImportThread = New VeltaNoPackageImportThreadingProcess(SourcePackage, Session.CurrentLibrary)
        Catch ex As Exception
            Session.ShowMessage("An error occured while importing package.<br><br>Error detail:" & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            If PackageImportThread Is Nothing = False Then PackageImportThread.Close()
        End Try
    End Sub

    Public Function ExportWorkObject() As Boolean
        Dim Result As Boolean = False
        ' Export follows the same pattern: construct the process, read ExportResult, then close it
        ' before returning.
        Dim Exporter As New VeltaNoWorkObjectExportThreadingProcess(Me, "", False)
        Result = Exporter.ExportResult
        Exporter.Close()
        Return Result
    End Function

    ''' <summary>
    ''' Builds a package file and returns True only when every stage succeeds. Any argument left out
    ''' is filled in from the UI: the selection for the objects and a save dialog for the path. The
    ''' first object in ObjectsToPackage becomes the reference drawing that every Package call
    ''' receives.
    ''' </summary>
    Public Overloads Function InitiatePackage(Optional ObjectsToPackage As VeltaNoDictionary = Nothing, _
                                 Optional ExportFilePath As String = "", _
                                 Optional PackageThreadingProcess As VeltaNoThreadingProcess = Nothing) As Boolean

        If ObjectsToPackage Is Nothing = True Then
            'Gets all selected drawings
            ObjectsToPackage = New VeltaNoDictionary
            If Session.ActiveUI Is Nothing = True Then Return False
            For Each Item As VeltaNoInterfaces.IVeltaNoUIItem In Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
                Dim Drawing As VeltaNoWorkObject = TryCast(Item.SourceVeltaNoObject, VeltaNoWorkObject)
                ' Selected work objects without a file path are skipped. Those kept are keyed by
                ' their trimmed, upper-cased file path.
                If Drawing Is Nothing = False AndAlso Drawing.FilePath.Trim <> "" Then
                    ObjectsToPackage.Add(Drawing, Drawing.FilePath.Trim.ToUpper)

                    For Each child As VeltaNoGraphicalElement In Drawing.NavigationObjects.List
                        If child.FilePath.Trim <> "" Then
                            Dim childBlock As VeltaNoListBlock = TryCast(child, VeltaNoListBlock)
                            Dim childHeader As VeltaNoListHeader = TryCast(child, VeltaNoListHeader)
                            ' Navigation objects with a file are added as well, unless they are
                            ' list blocks or list headers.
                            If childBlock Is Nothing = True AndAlso childHeader Is Nothing = True Then ObjectsToPackage.Add(child, child.FilePath.Trim.ToUpper)
                        End If
                    Next
                End If
            Next


            If ObjectsToPackage.Count = 0 Then
                'If there are no associated to the current drawing, select the current drawing
                ObjectsToPackage.Add(Me, "")
            End If

        End If

        ' The path dialog is only shown when no path was passed and a UI exists. The suggested
        ' name is this object's file name plus the package extension, and cancelling returns
        ' False.
        If ExportFilePath.Trim = "" AndAlso Session.ActiveUI Is Nothing = False Then
            ExportFilePath = Session.ActiveUI.ShowSaveAsFileDialog("", IO.Path.GetFileNameWithoutExtension(FilePath) & cstVeltaNoPackageFileExtension, "VeltaNo package files (*.VeltaNoPackage)|*.VeltaNoPackage")
            If ExportFilePath Is Nothing OrElse ExportFilePath.Trim = "" Then Return False
        End If

        ' This catches a caller passing an empty dictionary. The default path above always adds at
        ' least Me.
        If ObjectsToPackage.Count = 0 Then Return False

        If PackageThreadingProcess Is Nothing = False Then
            ' The progress maximum is the total count of sub-objects across all objects to
            ' package. The loop at 221 walks the same collections and adds one per sub-object, so
            ' progress ends at the maximum. For example, drawings with 10 and 5 sub-objects give a
            ' maximum of 15, and progress counts from 0 to 15.
            Dim ObjectsCount As Integer = 0
            For Each obj As VeltaNoObject In ObjectsToPackage.List
                Dim p As VeltaNoDictionary = obj.GetSubObjectsCollection(obj, Nothing, False, False, False)
                ObjectsCount = ObjectsCount + p.Count
            Next
            PackageThreadingProcess.MaxProgressValue = ObjectsCount
            PackageThreadingProcess.CurrentProgressValue = 0
        End If

        Dim ThisDrawing As VeltaNoWorkObject = TryCast(ObjectsToPackage.List(0), VeltaNoWorkObject)
        If ThisDrawing Is Nothing Then Return False

        'Add the mimimum objects to the dictionary
        Dim ObjectsPath As String = IO.Path.GetFileNameWithoutExtension(ThisDrawing.FilePath)
        ' ObjectsPath is only used here, to require that the reference drawing has a file name.
        If ObjectsPath.Trim = "" Then Return False
        Dim PackagedObjects As New VeltaNoDictionary
        ' The environment's Package seeds the dictionary. From here on, PackagedObjects.List(0) is
        ' expected to be the package under construction.
        PackagedObjects = Environment(True).Package(ThisDrawing, PackagedObjects)

        Dim packagedWorkObjectsToCopy As New VeltaNoDictionary

        For Each WorkObject As VeltaNoWorkObject In ObjectsToPackage.List
            For Each o As VeltaNoBaseObject In WorkObject.GetSubObjectsCollection(WorkObject, Nothing, False, False, False).List
                If PackageThreadingProcess Is Nothing = False Then PackageThreadingProcess.CurrentProgressValue = PackageThreadingProcess.CurrentProgressValue + 1

                Dim w As VeltaNoWorkObject = TryCast(o, VeltaNoWorkObject)
                Dim rl As VeltaNoRelationalLink = TryCast(o, VeltaNoRelationalLink)

                ' Work objects package themselves. Those with a file that are graphical objects in
                ' the current library are also queued for copying into the package library.
                ' Relational links contribute their cardinality rule, if they have one.
                Select Case True
                    Case Not w Is Nothing
                        w.Package(ThisDrawing, PackagedObjects)

                        If w.FilePath.Trim <> "" Then
                            Dim g As VeltaNoGraphicalObject = TryCast(w, VeltaNoGraphicalObject)
                            If Not g Is Nothing AndAlso CurrentLibrary.IsGraphicalObjectInLibrary(g) = True Then packagedWorkObjectsToCopy.Add(g, "")
                        End If
                    Case Not rl Is Nothing
                        If Not rl.CardinalityRule Is Nothing Then PackagedObjects = rl.CardinalityRule.Package(ThisDrawing, PackagedObjects)
                End Select
            Next
        Next

        Dim newLibrary As VeltaNoLibrary = Nothing
        Dim newFolder As VeltaNoLibraryFolder = Nothing

        'Add the VeltaNo classes
        Dim BasicClasses As VeltaNoClass = Environment(True).GetClassByName("Library")
        If BasicClasses Is Nothing = False Then
            PackagedObjects = BasicClasses.Package(ThisDrawing, PackagedObjects)

            ' The packaged copy of the Library class is looked up by the source class's ID. The
            ' first VeltaNoLibrary in its catalogue is reused as the package library.
            Dim VeltaNoLibraryClass As VeltaNoClass = TryCast(PackagedObjects(BasicClasses.ID, -1), VeltaNoClass)
            If Not VeltaNoLibraryClass Is Nothing Then
                For Each wo As VeltaNoWorkObject In VeltaNoLibraryClass.Catalogue.ChildrenWorkObjects.List
                    newLibrary = TryCast(wo, VeltaNoLibrary)
                    If Not newLibrary Is Nothing Then Exit For
                Next

                ' When the catalogue has no library, one named "Package library" is created in the
                ' package environment and added to PackagedObjects. The environment's default
                ' library name is then set to that library's name.
                If newLibrary Is Nothing Then

                    Dim packageEnvironment As VeltaNoPackage = TryCast(PackagedObjects.List(0), VeltaNoPackage)
                    newLibrary = New VeltaNoLibrary(VeltaNoLibraryClass.Catalogue, "Package library", False, False, False, packageEnvironment)
                    VeltaNoLibraryClass.Environment(True).DefaultLibraryName = "Package library"
                    PackagedObjects.Add(newLibrary, "")
                    VeltaNoLibraryClass.Environment(True).DefaultLibraryName = newLibrary.Name

                End If

                If newLibrary Is Nothing = False Then
                    ' Queued graphical objects go into a "Package blocks" folder, which is reused
                    ' if it exists or created otherwise.
                    newFolder = newLibrary.GetLibraryFolderByName("Package blocks")
                    If newFolder Is Nothing = True Then newFolder = New VeltaNoLibraryFolder(newLibrary, "Package blocks", False, False, False)
                End If
            End If
        End If


        'Create the graphical objects in the package library
        For Each g As VeltaNoGraphicalObject In packagedWorkObjectsToCopy.List
            ' When the Library class wasn't found, newLibrary is Nothing and no graphical objects
            ' are copied. Objects already in the package library are not added a second time.
            If newLibrary Is Nothing = False AndAlso newLibrary.IsGraphicalObjectInLibrary(g) = False Then
                newLibrary.ReplaceOrAddGraphicalObject(g, newFolder, False, "")
            End If
        Next

        Dim package2Build As VeltaNoPackage = TryCast(PackagedObjects.List(0), VeltaNoPackage)
        If package2Build Is Nothing Then Return False

        ' The library is saved before the package itself.
        If Not newLibrary Is Nothing Then
            newLibrary.Save(True, True, False, False, False)
        End If
        package2Build.Save()

        'Create a package metadata file
        Dim PackageInfoFile As StreamWriter = Nothing
        Dim PackageInfoPath As String = ""
        Try
            ' The metadata file sits in the parent folder of the package's main file. Its first
            ' line is the project's path relative to the environment, and its second line is the
            ' session version.
            PackageInfoPath = IO.Directory.GetParent(package2Build.GetFullFilePath(Nothing)).FullName & IO.Path.DirectorySeparatorChar & Me.cstPackageinfoFileName
            Dim ProjectPath As String = Environment(True).GetRelativePath([Class].Catalogue.Path & IO.Path.DirectorySeparatorChar & IO.Path.GetFileName(FilePath))
            PackageInfoFile = New StreamWriter(PackageInfoPath)
            PackageInfoFile.WriteLine(ProjectPath)
            PackageInfoFile.WriteLine(VeltaNoSession.Version)
        Catch ex As Exception
            Session.ShowMessage("An error was encountered trying to write to the file " & PackageInfoPath & ".<br><br>Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Finally
            ' The writer is closed in Finally, so the file is released even when writing fails and
            ' False is returned.
            If PackageInfoFile Is Nothing = False Then PackageInfoFile.Close()
        End Try

        Try
            ' The package's environment folder is turned into the file at ExportFilePath.
            Dim test As Boolean = VeltaNoIO.CreatePackageFile(package2Build.EnvironmentPath, ExportFilePath)
            ' CreatePackageFile has already told the user of the failure.
            If test = False Then Return False
        Catch ex As Exception
            Session.ShowMessage("An error was encountered trying to create package file:" & PackageInfoPath & ".<br><br>Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        ' The temporary package is removed from the data structure scope, then its folder is
        ' deleted recursively. A failed delete reports False after the export file has already
        ' been written.
        package2Build.RemoveFromDataStructureScope()
        Try
            IO.Directory.Delete(package2Build.EnvironmentPath, True)
        Catch ex As Exception
            Session.ShowMessage("An error was encountered trying to delete the package temporary folder package file:" & package2Build.EnvironmentPath & ".<br><br>Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Packages this work object into the shared dictionary and returns it. Its class is packaged
    ''' first, which makes the package entry and the packaged class available. Dependencies are
    ''' added next, and finally this object's file is copied into the package.
    ''' </summary>
    Public Overrides Function Package(ByVal SourceObjectToPackage As VeltaNoWorkObject, Optional ByVal PackagedObjects As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If PackagedObjects Is Nothing Then PackagedObjects = New VeltaNoDictionary
        PackagedObjects = [Class].Package(SourceObjectToPackage, PackagedObjects)
        Dim Package2Build As VeltaNoPackage = TryCast(PackagedObjects.List(0), VeltaNoPackage)
        If Package2Build Is Nothing Then Return PackagedObjects

        SetDependenciesForPackage(PackagedObjects, Me, SourceObjectToPackage)

        If FilePath.Trim <> "" Then
            Dim SourceFilePath As String = GetFullFilePath(Nothing)
            Dim NewFullPath As String = ""
            ' A file relative to the environment keeps its relative location, joined to the
            ' package EnvironmentPath with no separator inserted between them. Any other file is
            ' copied by name alone into the packaged class's catalogue folder.
            If Environment(True).IsFileRelativeToEnvironment(SourceFilePath) Then
                NewFullPath = Package2Build.EnvironmentPath & FilePath
            Else
                Dim NewClass As VeltaNoClass = TryCast(PackagedObjects([Class].ObjectID, -1), VeltaNoClass)
                If NewClass Is Nothing Then Return PackagedObjects
                NewFullPath = NewClass.Catalogue.Path & IO.Path.DirectorySeparatorChar & IO.Path.GetFileName(FilePath)
            End If
            ' A file already present at the target isn't copied again. A copy error is reported to
            ' the user but doesn't change the returned dictionary.
            If IO.File.Exists(NewFullPath) = False Then
                Try
                    IO.Directory.CreateDirectory(IO.Directory.GetParent(NewFullPath).FullName)
                    IO.File.Copy(SourceFilePath, NewFullPath)
                Catch ex As Exception
                    Session.ShowMessage("An error was encountered trying to copy to the file " & NewFullPath & ".<br><br>Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End If

        Return PackagedObjects
    End Function

    ''' <summary>
    ''' For each property of the exported object's class, follows the queries behind the property
    ''' value and behind its "List" setting. Objects those queries pass through are packaged when
    ''' they belong to the exported object's environment. The image is copied last, and the cached
    ''' _CurrentLibrary is cleared.
    ''' </summary>
    Public Overrides Sub SetDependenciesForPackage(ByVal PackagedObjects As ElviNo.VeltaNoDictionary, ByVal SourceBaseObject As ElviNo.VeltaNoBaseObject, Optional ByVal SourceObjectToPackage As ElviNo.VeltaNoWorkObject = Nothing)
        Dim ExportedWorkObject As VeltaNoWorkObject = TryCast(SourceBaseObject, VeltaNoWorkObject)
        If ExportedWorkObject Is Nothing Then Return
        For Each Prop As VeltaNoPropertyDefinition In ExportedWorkObject.Class.AllPropertyDefinitions.List
            Dim CurrentValue As String = Prop.GetValue(ExportedWorkObject, False)
            ' The property's current value is evaluated as queries. Intermediary objects from
            ' another environment are not packaged, and each query result is removed once used.
            Dim Queries As List(Of VeltaNoQueryResult) = VeltaNoSetting.SharedProcessQueriesForValue(ExportedWorkObject, CurrentValue, "", False)
            If Queries Is Nothing = False Then
                For Each query As VeltaNoQueryResult In Queries
                    For Each obj As VeltaNoObject In query.IntermediaryObjects.List
                        If obj.RootObject Is ExportedWorkObject.Environment(True) Then obj.Package(SourceObjectToPackage, PackagedObjects)
                    Next
                    query.Remove()
                Next
            End If

            Dim ListSetting As VeltaNoSetting = Prop.GetSettingByName("List")
            If ListSetting Is Nothing = False Then
                Dim ListValue As String = ListSetting(False)
                If Not ListSetting Is Nothing Then
                    Dim ListQueries As List(Of VeltaNoQueryResult) = VeltaNoSetting.SharedProcessQueriesForValue(ListSetting, ListValue, "", False)
                    If ListQueries Is Nothing = False Then
                        For Each query As VeltaNoQueryResult In ListQueries
                            For Each Obj As VeltaNoObject In query.IntermediaryObjects.List
                                ' The empty branches act as filters. An object is packaged only if
                                ' it belongs to this environment, isn't already keyed in
                                ' PackagedObjects, and isn't itself an environment.
                                If Not Obj.RootObject Is ExportedWorkObject.Environment(True) Then
                                ElseIf PackagedObjects.ContainsKey(Obj.ObjectID) = True Then
                                ElseIf TypeOf Obj Is VeltaNoEnvironment Then
                                Else
                                    Obj.Package(SourceObjectToPackage, PackagedObjects)
                                End If
                            Next
                            query.Remove()
                        Next
                    End If
                End If
            End If
        Next

        CopyImageFileForPackage(PackagedObjects, ExportedWorkObject)
        _CurrentLibrary = Nothing

    End Sub

    ''' <summary>
    ''' Copies the object's image file into the package's image folder. This is skipped when no
    ''' image is defined, when the "Image" property is missing or blank, when the source file is
    ''' absent, or when the target already exists.
    ''' </summary>
    Protected Overridable Sub CopyImageFileForPackage(PackagedObjects As ElviNo.VeltaNoDictionary, SourceWorkObject As ElviNo.VeltaNoWorkObject)
        If SourceWorkObject.HasImageDefined = False Then Exit Sub
        Dim TargetPackage As VeltaNoPackage = TryCast(PackagedObjects.List(0), VeltaNoPackage)
        If TargetPackage Is Nothing Then Exit Sub
        Dim PropertyImage As ElviNo.VeltaNoPropertyDefinition = SourceWorkObject.Class("Image", True)
        If PropertyImage Is Nothing Then Exit Sub
        Dim ImageName As String = PropertyImage.GetValue(SourceWorkObject, True)
        If ImageName.Trim = "" Then Exit Sub
        Dim SourceImagePath As String = SourceWorkObject.Environment(True).ImagesPath & ImageName
        Dim DestinationImagePath As String = TargetPackage.ImagesPath & ImageName
        If IO.File.Exists(SourceImagePath) = True AndAlso IO.File.Exists(DestinationImagePath) = False Then
            Try
                ' Any copy exception is ignored, so a missing or locked image doesn't stop
                ' packaging.
                IO.File.Copy(SourceImagePath, DestinationImagePath, True)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub ResetRevisions()
        ' The revision reset is driven by constructing the process for this object. The instance
        ' isn't referenced afterwards.
        Dim Resetter As New VeltaNoRevisionResetThreadingProcess(Me)
    End Sub

End Class
