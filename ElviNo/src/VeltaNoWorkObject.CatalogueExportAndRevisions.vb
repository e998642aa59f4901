' Adds catalogue, export, tree-walk and revision helpers to the work object.
' IncrementedCatalogueIDValue renames a catalogue ID so its file won't collide with one on disk.
' Three export methods prepare the online catalogue: FitsCreteriasForOnLineCatalogueExport screens
' an object, and the picture and metadata methods write Picture.png and MetaData.xml into a given
' temporary folder; they do not call each other. Several walks (components, graphical groupings,
' interconnected elements) recurse and pass one dictionary through every level, so callers pass
' Nothing and get one accumulated result. Revision helpers read each sub-system's
' ChildConfigurationTools.CurrentRevision, and ControlSubElementsRevsions warns and refuses a
' close while a direct sub-system revision is open.
Imports System.Windows.Forms

Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject

    ''' <summary>
    ''' Makes the catalogue ID unique against files in the catalogue folder by appending _1, _2, and
    ''' so on. With ID "X", where X and X_1 already exist, the loop tries X_1 (taken), then X_2
    ''' (free), so the ID becomes "X_2". FilePathToReplace then holds the path of X_1, the last
    ''' existing file tested. If the base file does not exist, neither the ID nor FilePathToReplace
    ''' changes. Any exception is swallowed and leaves the ID as far as it got.
    ''' </summary>
    Public Sub IncrementedCatalogueIDValue(Optional ByRef FilePathToReplace As String = "")
        Try
            If Me.CatalogueIDProperty Is Nothing Then Exit Sub
            ' The file name is the catalogue folder path, a separator, then the current ID value;
            ' the extension is added on the next line.
            Dim cstNoExtensionPath As String = Me.Class.Catalogue.Path & System.IO.Path.DirectorySeparatorChar & CatalogueIDProperty.GetValue(Me, True)
            Dim cstFilePath As String = cstNoExtensionPath & cstVeltaNoFileExtension
            Dim cstBasePath As String = cstNoExtensionPath
            If System.IO.File.Exists(cstFilePath) Then
                FilePathToReplace = cstFilePath
                'the file already exists and need to be incremented.
                Dim varIncrementNewFile As Integer = 1
                ' Increments are appended after an underscore to the original base, never to an
                ' earlier increment, so names run X_1, X_2 and not X_1_2.
                cstBasePath = cstBasePath & "_"
                'the number will be incremented
                Do
                    'test if the file whit incremented name does not exists
                    cstNoExtensionPath = cstBasePath & varIncrementNewFile.ToString
                    cstFilePath = cstNoExtensionPath & cstVeltaNoFileExtension
                    If Not System.IO.File.Exists(cstFilePath) Then
                        'the new file does not exists
                        'replace the ID Value by the incremented one by editing the filepath an rewriting the ID property:
                        Me.CatalogueIDProperty.SetValue(Me, System.IO.Path.GetFileNameWithoutExtension(cstFilePath), True, False)
                        Exit Sub
                    Else
                        'the file already exists - test the next one
                        varIncrementNewFile += 1
                        FilePathToReplace = cstFilePath
                    End If
                Loop
            Else
                Exit Sub
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fills child IOs whose value is blank with data from other IOs of a compatible type, then
    ''' deletes each donor IO. With no ExistingIOs, the user picks donor IOs in an explorer.
    ''' Otherwise the given list supplies the donors. It returns False when the viewer status check,
    ''' the missing root, an empty unassigned list, a missing query or an empty selection stops it.
    ''' Otherwise it returns True, even when nothing matched.
    ''' </summary>
    Public Function AssignExistingIOs(Optional ExistingIOs As VeltaNoDictionary = Nothing) As Boolean
        With Session
            Dim cstFunctionName As String = "AssignExistingIOs"
            Dim blnQuiet As Boolean = False
            Dim varTimeOut As Integer = 1
            Dim cstIOselectionQuery As VeltaNoExplorerQuery
            Dim TmpSelectedObjects As List(Of VeltaNoObject)
            Dim blnExplorerExit As Boolean
            ' Any status above -1 from the viewer check blocks the call.
            If .GetViewerStatusForFunctionCall(cstFunctionName, blnQuiet, varTimeOut) > -1 Then Return False
            If Me.RootWorkObject Is Nothing Then Return False
            If ExistingIOs Is Nothing Then
                'if the list of existing IOs has not been created yet -> show an explorer the list of IOs.
                'check if the unassigned IOs list has at least 1 element:
                If Me.RootWorkObject.UnassignedIOs("I-O").Count > 0 Then
                    cstIOselectionQuery = Me.IOSelectionQuery
                    If cstIOselectionQuery Is Nothing Then Return False
                    'prompt to select an element
                    TmpSelectedObjects = Session.ActiveUI.ShowExplorer(Me.RootWorkObject, VeltaNoInterfaces.VeltaNoViewSetups.AllModule, VeltaNoInterfaces.TreeViewSetups.FolderViewer, "", cstIOselectionQuery, True, "", False, False, blnExplorerExit, False)
                    If TmpSelectedObjects Is Nothing OrElse TmpSelectedObjects.Count = 0 Then Return False

                    'for each selected IO, Assign the next missing IO of the same type from the list of existing IOs:
                    For Each ioTmp In TmpSelectedObjects
                        ' Selected objects that are not PLC IOs are ignored.
                        Dim SelectedIO As VeltaNoPLCIO = TryCast(ioTmp, VeltaNoPLCIO)
                        If SelectedIO IsNot Nothing Then
                            For Each varExistingIO As VeltaNoPLCIO In Me.ChildrenIOs.List
                                ' A child IO counts as missing when its value read with True is
                                ' blank after trimming.
                                If varExistingIO(True).Trim = "" Then
                                    Dim IOclass As VeltaNoClass = Me.Environment(True).GetClassByName(varExistingIO.Type)
                                    ' The child IO's class must be a subclass of the selected IO's
                                    ' type, so a more specific child can take data from a general
                                    ' selected IO.
                                    If IOclass.IsSubClassOf(SelectedIO.Type, True) Then
                                        'copy IO informations
                                        varExistingIO.CopyIOInfo(SelectedIO)
                                        ' The donor is deleted only after its data has been
                                        ' copied. Exit For gives each selected IO to at most one
                                        ' child. A selected IO with no matching blank child is
                                        ' kept.
                                        SelectedIO.DeleteObject(True, False, False, False)
                                        Exit For
                                    End If
                                End If
                            Next   'IOs counting
                        End If
                    Next
                End If
            Else
                'if the list of existing IO has been define -> just find for each missing IO an IO of the same type
                For Each varExistingIO As VeltaNoPLCIO In ExistingIOs.List
                    ' For each donor, only the first blank child IO is examined. The Exit For
                    ' below runs whether or not the class matched, so a donor whose type doesn't
                    ' fit that first blank child is left unused.
                    For Each missingIO As VeltaNoPLCIO In Me.ChildrenIOs.List
                        If missingIO(True).Trim = "" Then
                            Dim IOclass As VeltaNoClass = Me.Environment(True).GetClassByName(missingIO.Type)
                            ' The child's class is looked up by name in the environment and tested
                            ' against the donor's type, including subclasses.
                            If IOclass.IsSubClassOf(varExistingIO.Type, True) Then
                                'copy and delete IO from the ExistingIOs list
                                missingIO.CopyIOInfo(varExistingIO)
                                varExistingIO.DeleteObject(True, False, False, False)
                            End If
                            Exit For
                        End If
                    Next
                Next
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Gathers the cables whose wires touch this object. It goes from each connected net to that
    ''' net's connections, then to each connection's wire segments, and takes each wire's parent
    ''' cable. Wires with no parent cable are skipped. Any exception returns an empty dictionary,
    ''' not a partial one.
    ''' </summary>
    Public Function GetConnectedCables() As VeltaNoDictionary
        Try
            Dim TmpDic As New VeltaNoDictionary
            For Each ConnectedNet As VeltaNoEquipotential In Me.GetConnectedNets(Nothing).List
                For Each NetConnection As VeltaNoConnection In ConnectedNet.AssociatedConnections.List
                    For Each WireSegment As VeltaNoWire In NetConnection.AssociatedWires(Nothing).List
                        If Not WireSegment.ParentCable Is Nothing Then
                            ' Cables are the keys, and the values stay empty.
                            TmpDic.Add(WireSegment.ParentCable, "")
                        End If
                    Next
                Next
            Next
            Return TmpDic
        Catch ex As Exception
            Return New VeltaNoDictionary
        End Try
    End Function

    ''' <summary>
    ''' Runs the base undo reset first, then clears cached ID values on the direct parent and on the
    ''' root object, because both may hold values computed from this object's old state.
    ''' </summary>
    Public Overrides Sub ResetAfterUndo(ByRef ResetObjectsSoFar As System.Collections.Generic.HashSet(Of String), Optional ByRef ProcessedObjects As VeltaNoDictionary = Nothing)
        'call parent's method
        MyBase.ResetAfterUndo(ResetObjectsSoFar, ProcessedObjects)

        'Workobjects specific
        If Not Me.Parent(False) Is Nothing Then
            Me.Parent(False).ResetCashedIDValues()
        End If

        If Not Me.RootObject Is Nothing Then
            Me.RootObject.ResetCashedIDValues()
        End If
    End Sub

    ''' <summary>
    ''' Sets only this object's WorkIDFrozen flag. Overrides can extend it to related objects.
    ''' </summary>
    Public Overridable Sub ProcessFreezeOnRelatedObject(Optional Freeze As Boolean = True)
        Me.WorkIDFrozen = Freeze
    End Sub

    ''' <summary>
    ''' Copies the library connection's text offset to every connection of this object with the same
    ''' name, compared after trimming and ignoring case. An exception, including one from a Nothing
    ''' argument, ends the loop silently, and connections updated before it keep their new offset.
    ''' </summary>
    Public Sub ResetConnectiontextPositions(SelectedLibraryConnection As VeltaNoConnection)
        Try
            For Each varConnection As VeltaNoConnection In Me.GetAllConnections(Nothing).List
                If varConnection.Name.Trim.ToUpper = SelectedLibraryConnection.Name.Trim.ToUpper Then
                    varConnection.TextOffSet = SelectedLibraryConnection.TextOffSet
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Recursively lists every descendant work object whose class is a "Component" or a subclass of
    ''' it. Non-component children are searched too, so components under folders or other objects
    ''' are found. Children with no class are skipped and not searched below.
    ''' </summary>
    Public Function AllComponents(Optional AlreadyListedComponents As VeltaNoSortedDictionary = Nothing) As VeltaNoSortedDictionary
        If AlreadyListedComponents Is Nothing Then AlreadyListedComponents = New VeltaNoSortedDictionary
        For Each ChildWorkObject As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
            Select Case ChildWorkObject.Class Is Nothing
                Case True
                Case False
                    Select Case ChildWorkObject.Class.IsSubClassOf("Component", True)
                        Case True
                            AlreadyListedComponents.Add(ChildWorkObject(False), ChildWorkObject)
                            ' Components are searched as well, so nested components are listed.
                            ' All levels share one dictionary keyed by ChildWorkObject(False).
                            AlreadyListedComponents = ChildWorkObject.AllComponents(AlreadyListedComponents)
                        Case False
                            AlreadyListedComponents = ChildWorkObject.AllComponents(AlreadyListedComponents)
                    End Select
            End Select
        Next
        Return AlreadyListedComponents
    End Function

    ''' <summary>
    ''' Lists the graphical groupings found below this object, keyed by their displayed label built
    ''' with "-". Only systems and folders are searched further. A grouping is listed but not
    ''' searched inside, and other child types are neither listed nor searched.
    ''' </summary>
    Public Function AllGraphicalGroupings(Optional AlreadyListedGroupings As VeltaNoSortedDictionary = Nothing) As VeltaNoSortedDictionary
        If AlreadyListedGroupings Is Nothing Then AlreadyListedGroupings = New VeltaNoSortedDictionary
        For Each ChildWorkObject As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
            Dim ChildGrouping As VeltaNoGraphicalGrouping = TryCast(ChildWorkObject, VeltaNoGraphicalGrouping)
            Dim ChildSystem As VeltaNoSystem = TryCast(ChildWorkObject, VeltaNoSystem)
            Dim ChildFolder As VeltaNoFolder = TryCast(ChildWorkObject, VeltaNoFolder)
            ' Select Case True runs the first case whose condition is true, so a child that casts
            ' to several of these types is handled only as the first match.
            Select Case True
                Case Not ChildGrouping Is Nothing
                    AlreadyListedGroupings.Add(ChildGrouping.DisplayedLabelV2(Nothing, True, "-"), ChildGrouping)
                Case Not ChildSystem Is Nothing
                    AlreadyListedGroupings = ChildSystem.AllGraphicalGroupings(AlreadyListedGroupings)
                Case Not ChildFolder Is Nothing
                    AlreadyListedGroupings = ChildFolder.AllGraphicalGroupings(AlreadyListedGroupings)
            End Select
        Next
        Return AlreadyListedGroupings
    End Function

    ''' <summary>
    ''' Runs each version upgrade step in order. Each step checks for itself whether it applies.
    ''' </summary>
    Public Overrides Sub Upgrade()
        Upgrade_V1_2_161()
    End Sub

    Private Sub Upgrade_V1_2_161()
        ' The step runs only on a root object whose stored version still needs the 1.2.161
        ' upgrade.
        If Not Me.IsRootObject Then Exit Sub
        If Not Me.ShouldUpgrade("1.2.161") Then Exit Sub

        'Delete Locatedin links in projects (if any)
        If Not Me.Class Is Nothing AndAlso Me.Class.IsSubClassOf("Project", True) Then
            ' The loop runs over a separate dictionary built from _RelationalLinks, so changes
            ' DeleteFromLoad makes to the original do not disturb the loop.
            Dim BzFakeRelationalLinks As New VeltaNoDictionary(Me._RelationalLinks)
            For Each varRelationalLink As VeltaNoRelationalLink In BzFakeRelationalLinks.List
                ' Only links whose cardinality rule is named exactly "Locatedin" are removed, and
                ' only from objects of the "Project" class or its subclasses.
                If Not varRelationalLink.CardinalityRule Is Nothing AndAlso varRelationalLink.CardinalityRule.Name = "Locatedin" Then
                    varRelationalLink.DeleteFromLoad()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Collects this object and, recursively, everything reachable through its sub-ports into one
    ''' dictionary. Objects not included in a harness are neither added nor searched.
    ''' </summary>
    Public Overridable Function GetInterconnectedElements(Optional AlreadyListedItems As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyListedItems Is Nothing Then AlreadyListedItems = New VeltaNoDictionary
        If Not IncludeInHarness Then Return AlreadyListedItems
        ' An element already present under its ID ends this branch. This stops endless recursion
        ' when ports lead back to each other.
        If AlreadyListedItems.ContainsKey(Me.ID) Then Return AlreadyListedItems
        AlreadyListedItems.Add(Me, "")
        'Carry on with the scanning of sub-ports:
        For Each varSubPort As VeltaNoConnectionPort In Me.AllSubPorts(Nothing).List
            AlreadyListedItems = varSubPort.GetInterconnectedElements(AlreadyListedItems)
        Next
        Return AlreadyListedItems
    End Function

    Public Function GetListOfWorkObjectWithSameCatalogueID(SourceWorkObject As VeltaNoWorkObject) As VeltaNoDictionary
        If SourceWorkObject Is Nothing OrElse SourceWorkObject.CatalogueIDProperty Is Nothing Then Return New VeltaNoDictionary
        ' The lookup key is the source's catalogue ID, trimmed and upper-cased, so IDs that differ
        ' only in case or surrounding spaces share one entry. An unknown key or a source without a
        ' catalogue ID property gives a new empty dictionary.
        Dim strKey As String = SourceWorkObject.CatalogueIDProperty.GetValue(SourceWorkObject, True).Trim.ToUpper
        If Me.WorkObjectListByCatalogueID.ContainsKey(strKey) Then Return Me.WorkObjectListByCatalogueID(strKey)
        Return New VeltaNoDictionary
    End Function

    ''' <summary>
    ''' For a project or system that is not its own root, merges each child location flagged
    ''' TryMergeOnSystemUse into the root's child location of the same name. Names are matched
    ''' through GetChildLocationByName, so case and surrounding spaces are ignored. A flagged
    ''' location with no namesake at the root is left as it is.
    ''' </summary>
    Public Sub TryMergeLocationsOnSystemUse()
        If Me.Class Is Nothing Then Exit Sub
        If Not Me.Class.IsSubClassOf("Project", True) AndAlso Not Me.Class.IsSubClassOf("System", True) Then Exit Sub
        'Get root object:
        Dim Root As VeltaNoWorkObject = Me.RootWorkObject
        If Root Is Nothing OrElse Root Is Me Then Exit Sub
        'Get the list of child locations:
        Dim MergeableLocations As New VeltaNoDictionary
        ' Candidates are collected first, so the merges run only after ChildrenLocations has been
        ' fully read.
        For Each SubLocation As VeltaNoLocation In Me.ChildrenLocations.List
            If SubLocation.TryMergeOnSystemUse Then MergeableLocations.Add(SubLocation, "")
        Next
        For Each ChildLocation As VeltaNoLocation In MergeableLocations.List
            Dim RootLocation As VeltaNoLocation = Root.GetChildLocationByName(ChildLocation.Name)
            If Not RootLocation Is Nothing Then
                ChildLocation.MergeWith(RootLocation)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first direct child location whose trimmed name matches, ignoring case. A blank
    ''' or Nothing name returns Nothing at once, and an exception during the search also gives
    ''' Nothing.
    ''' </summary>
    Public Function GetChildLocationByName(SubLocationName As String) As VeltaNoLocation
        If SubLocationName Is Nothing OrElse SubLocationName.Trim = "" Then Return Nothing
        Try
            Dim strSubLocationName As String = SubLocationName.Trim.ToUpper
            For Each ChildLocation As VeltaNoLocation In Me.ChildrenLocations.List
                If ChildLocation.Name.Trim.ToUpper = strSubLocationName Then Return ChildLocation
            Next
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes Picture.png into the folder, scaled so its longer side is 1000 pixels. A 2000x500
    ''' image gives 1000x250, and a 600x1200 image gives 500x1000. A square image takes the False
    ''' branch and becomes 1000x1000. With no image there is nothing to write and the method returns
    ''' True; it returns False only when scaling or saving throws.
    ''' </summary>
    Public Function MakePictureForOnLineCatalogue(CataloguePackageTmpFolderPath As String) As Boolean
        If Me.WorkObjectImage Is Nothing Then Return True
        Dim NewPicture As System.Drawing.Image = Nothing
        Try
            Select Case Me.WorkObjectImage.Width > Me.WorkObjectImage.Height
                Case True
                    ' The ratio is computed with floating-point division and then rounded by CInt,
                    ' so 500/2000*1000 becomes 250.
                    NewPicture = New System.Drawing.Bitmap(Me.WorkObjectImage, 1000, CInt(Me.WorkObjectImage.Height / Me.WorkObjectImage.Width * 1000))
                Case False
                    NewPicture = New System.Drawing.Bitmap(Me.WorkObjectImage, CInt(Me.WorkObjectImage.Width / Me.WorkObjectImage.Height * 1000), 1000)
            End Select

            'Save image to disk
            NewPicture.Save(CataloguePackageTmpFolderPath & System.IO.Path.DirectorySeparatorChar & "Picture.png", System.Drawing.Imaging.ImageFormat.Png)
            NewPicture.Dispose()
            Return True
        Catch ex As Exception
            ' The bitmap is also disposed when saving fails, so its resources are released either
            ' way.
            If NewPicture IsNot Nothing Then NewPicture.Dispose()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes MetaData.xml with part number, manufacturer, class, description and user token
    ''' entries. It returns False before creating the file if the catalogue ID, class name,
    ''' "Manufacturer" or "Description" value is missing or blank. The user token is written even
    ''' when empty, and it is not trimmed.
    ''' </summary>
    Public Function MakeMetaDataXMLFileForOnLineCataloguePackage(CataloguePackageTmpFolderPath As String) As Boolean
        If Me.CatalogueIDProperty Is Nothing OrElse Me.Class Is Nothing OrElse Me.Class.Name.Trim = "" Then Return False
        Dim cstCatalogueID As String = Me.CatalogueIDProperty.GetValue(Me, True)
        If cstCatalogueID.Trim = "" Then Return False
        Dim cstManufacturerPropertyDefinition As VeltaNoPropertyDefinition = Me.Class("Manufacturer", True)
        If cstManufacturerPropertyDefinition Is Nothing Then Return False
        Dim cstManufacturer As String = cstManufacturerPropertyDefinition.GetValue(Me, True)
        If cstManufacturer.Trim = "" Then Return False
        Dim cstDescriptionPropertyDefinition As VeltaNoPropertyDefinition = Me.Class("Description", True)
        If cstDescriptionPropertyDefinition Is Nothing Then Return False
        Dim cstDescription As String = cstDescriptionPropertyDefinition.GetValue(Me, True)
        If cstDescription.Trim = "" Then Return False
        'Create file and populate with metadata
        Dim cstXMLpath As String = CataloguePackageTmpFolderPath & System.IO.Path.DirectorySeparatorChar & "MetaData.xml"
        Dim streamWriter As System.IO.StreamWriter = Nothing
        Try

            ' The second argument opens the file for overwriting, so any MetaData.xml already in the
            ' folder is replaced by this document.
            streamWriter = My.Computer.FileSystem.OpenTextFileWriter(cstXMLpath, False)
            streamWriter.WriteLine("<?xml version=""1.0""?>")
            streamWriter.WriteLine("<VeltaNoCataloguePartMetaData xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">")
            streamWriter.WriteLine("  <VeltaNoCataloguePartInfo>")
            streamWriter.WriteLine("    <Name>Part Number</Name>")
            ' Each value is escaped before writing, because it goes into element content, and then
            ' trimmed.
            streamWriter.WriteLine("    <Value>" & ReplaceInValidXMLCharacters(cstCatalogueID).Trim & "</Value>")
            streamWriter.WriteLine("  </VeltaNoCataloguePartInfo>")
            streamWriter.WriteLine("  <VeltaNoCataloguePartInfo>")
            streamWriter.WriteLine("    <Name>Manufacturer</Name>")
            streamWriter.WriteLine("    <Value>" & ReplaceInValidXMLCharacters(cstManufacturer).Trim & "</Value>")
            streamWriter.WriteLine("  </VeltaNoCataloguePartInfo>")
            streamWriter.WriteLine("  <VeltaNoCataloguePartInfo>")
            streamWriter.WriteLine("    <Name>Class</Name>")
            streamWriter.WriteLine("    <Value>" & ReplaceInValidXMLCharacters(Me.Class.Name).Trim & "</Value>")
            streamWriter.WriteLine("  </VeltaNoCataloguePartInfo>")
            streamWriter.WriteLine("  <VeltaNoCataloguePartInfo>")
            streamWriter.WriteLine("    <Name>Description</Name>")
            streamWriter.WriteLine("    <Value>" & ReplaceInValidXMLCharacters(cstDescription).Trim & "</Value>")
            streamWriter.WriteLine("  </VeltaNoCataloguePartInfo>")
            streamWriter.WriteLine("  <VeltaNoCataloguePartInfo>")
            streamWriter.WriteLine("    <Name>UserToken</Name>")
            streamWriter.WriteLine("    <Value>" & ReplaceInValidXMLCharacters(Me.Session.ViewerUserToken) & "</Value>")
            streamWriter.WriteLine("  </VeltaNoCataloguePartInfo>")
            'Add other metadata if required.
            streamWriter.WriteLine("</VeltaNoCataloguePartMetaData>")
            ' Close is called here and again in Finally, so the writer is also released when a
            ' write throws.
            streamWriter.Close()
        Catch ex As Exception
            ' The Finally block still runs before this False is returned, so the writer is closed
            ' on failure too.
            Return False
        Finally
            If Not streamWriter Is Nothing Then
                streamWriter.Close()
                streamWriter.Dispose()
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Escapes &amp;, double quote, &lt; and &gt; for use in XML text. Nothing passes through
    ''' unchanged, and other characters are not altered.
    ''' </summary>
    Private Function ReplaceInValidXMLCharacters(SourceValue As String) As String
        If SourceValue Is Nothing Then Return SourceValue
        ' Ampersands must be escaped first, or the "&" inside the entities added below would be
        ' escaped again. For example, A&B<C becomes A&amp;B&lt;C.
        Dim strReturnValue As String = SourceValue.Replace("&", "&amp;")
        strReturnValue = strReturnValue.Replace("""", "&quot;")
        strReturnValue = strReturnValue.Replace("<", "&lt;")
        strReturnValue = strReturnValue.Replace(">", "&gt;")
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Decides whether this object can go into the online catalogue. With True, each
    ''' .Equals(condition) test simply reads as "if the condition is true". Projects, systems,
    ''' graphical elements, objects with a creation error and objects without a class are always
    ''' rejected.
    ''' </summary>
    Public Function FitsCreteriasForOnLineCatalogueExport() As Boolean
        With True
            If .Equals(Me.CreationError) Then Return False
            If .Equals(Me.Class Is Nothing) Then Return False
            If .Equals(Me.Class.IsSubClassOf("Project", True)) Then Return False
            If .Equals(Me.Class.IsSubClassOf("System", True)) Then Return False
            If .Equals(Me.Class.IsSubClassOf("Graphical element", True)) Then Return False
            ' Without an image, having at least one child layout is the only remaining
            ' requirement. The display, virtual-part, assembly and catalogue-field checks below
            ' apply only to objects that have an image.
            If .Equals(Me.WorkObjectImage Is Nothing) Then
                'Checks if there are child layouts to generate an image...
                If Me.ChildrenLayouts.Count = 0 Then Return False
            Else
                If .Equals(Not Me.Displayed) Then Return False
                If .Equals(Me.VirtualPart) Then Return False
                If .Equals(Me.IsAssembly) Then Return False
                ' The catalogue ID, manufacturer and description must all exist and be non-blank,
                ' the same conditions the metadata writer enforces.
                If .Equals(Me.CatalogueIDProperty Is Nothing) OrElse .Equals(Me.CatalogueIDProperty.GetValue(Me, True).Trim = "") OrElse .Equals(Me.Class("Manufacturer", True) Is Nothing) OrElse .Equals(Me.Class("Manufacturer", True).GetValue(Me, True).Trim = "") OrElse .Equals(Me.Class("Description", True) Is Nothing) OrElse .Equals(Me.Class("Description", True).GetValue(Me, True).Trim = "") Then Return False
                ' An imaged object with no layouts passes only if a default picture can be made
                ' for it. The tests run in order, so a class that is both a "Fuse" and a "Terminal
                ' strip element" is accepted because the Fuse test comes first. A class matching
                ' none of the named classes is accepted only when it isn't locatable.
                If .Equals(Me.ChildrenLayouts.Count = 0) Then
                    'Creates default picture for specific classes of element.
                    With True
                        If .Equals(Me.Class.IsSubClassOf("Fuse", True)) Then Return True
                        If .Equals(Me.Class.IsSubClassOf("Sensor", True)) Then Return True
                        If .Equals(Me.Class.IsSubClassOf("Terminal strip element", True)) Then Return False
                        If .Equals(Me.Class.IsSubClassOf("PLC Module", True)) Then Return False
                        If .Equals(Not Me.IsLocatable) Then Return True
                        Return False
                    End With
                End If
            End If
            Return True
        End With
    End Function
    '======================
    '11.0 REVISIONNING.
    '======================
    Public Overridable Sub SetContextualRevisionIfRequired()
        ' A root object has no contextual revision to set. Otherwise the call is passed to its
        ' configuration tools, if it has any.
        If Me.RootObject Is Me Then Exit Sub
        Dim VeltaNoConfigurationTools As VeltaNoConfigurationTools = Me.ChildConfigurationTools
        If VeltaNoConfigurationTools Is Nothing Then Exit Sub
        VeltaNoConfigurationTools.SetContextualCurrentRevision()
    End Sub

    ''' <summary>
    ''' Returns the chain of owning systems above this object, outermost first, because each step
    ''' inserts at index 0. If A is owned by S1, S1 owns itself and its parent system S0 is the
    ''' root, the result is [S0, S1]. The walk ends at the root, at a missing owner or parent
    ''' system, or at once with an empty list when Me.SystemOwner is Nothing.
    ''' </summary>
    Private Function GetOwnerSystems() As List(Of VeltaNoObject)
        Dim TmpList As New List(Of VeltaNoObject)
        If Me.SystemOwner Is Nothing Then Return TmpList
        Dim CurrentProcessedObject As VeltaNoWorkObject = Me
        Do
            With True
                If .Equals(CurrentProcessedObject.IsRootObject) Then
                    Exit Do
                ' An object that is its own system owner would loop on itself, so the walk steps
                ' to its parent system instead.
                ElseIf .Equals(CurrentProcessedObject Is CurrentProcessedObject.SystemOwner) Then
                    If CurrentProcessedObject.ParentSystem Is Nothing Then Exit Do
                    TmpList.Insert(0, CurrentProcessedObject.ParentSystem)
                    CurrentProcessedObject = CurrentProcessedObject.ParentSystem
                ElseIf .Equals(CurrentProcessedObject.SystemOwner Is Nothing) Then
                    Exit Do
                Else
                    TmpList.Insert(0, CurrentProcessedObject.SystemOwner)
                    CurrentProcessedObject = CurrentProcessedObject.SystemOwner
                End If
            End With
        Loop
        Return TmpList
    End Function

    ''' <summary>
    ''' Returns this object's location followed by every enclosing location, outermost first. For
    ''' location L1 inside L0, the result is [L0, L1]. An object with no location gives an empty
    ''' list.
    ''' </summary>
    Private Function GetLocatedInStructure() As List(Of VeltaNoObject)
        Dim TmpList As New List(Of VeltaNoObject)
        Dim CurrentLocation As VeltaNoLocation = Me.LocatedIn(False)
        If CurrentLocation Is Nothing Then Return TmpList
        TmpList.Add(CurrentLocation)
        Do
            With True
                If .Equals(Not CurrentLocation.LocatedIn(False) Is Nothing) Then
                    TmpList.Insert(0, CurrentLocation.LocatedIn(False))
                    CurrentLocation = CurrentLocation.LocatedIn(False)
                Else
                    Exit Do
                End If
            End With
        Loop
        Return TmpList
    End Function

    ''' <summary>
    ''' On a root object only, sets the contextual current revision for each sub-object that uses
    ''' this root as its context object and has a non-blank file path. Objects without configuration
    ''' tools are skipped.
    ''' </summary>
    Public Sub SaveContextualRevisionsOfExternalReferences()
        If Not Me.IsRootObject Then Exit Sub
        For Each SubObject As VeltaNoBaseObject In Me.GetSubObjectsCollection(Me, Nothing, False, False, False).List
            'check if the workobject is an external reference of the above element.
            If SubObject.ContextObject Is Me Then
                'yes -> check if the constraint is satisfied - because doing it for ALL
                Dim objSub As VeltaNoWorkObject = TryCast(SubObject, VeltaNoWorkObject)
                If Not objSub Is Nothing AndAlso Not objSub.FilePath Is Nothing AndAlso Not objSub.FilePath.Trim = "" Then
                    'in descendant such as systems, localtions, ...
                    If Not objSub.ChildConfigurationTools Is Nothing Then
                        objSub.ChildConfigurationTools.SetContextualCurrentRevision()
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' This function governs if a system can close its revision or not.
    ''' It returns TRUE if the system can close or FALSE if it can't.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControlSubElementsRevsions() As Boolean
        ' Only direct child systems are checked, so a sub-system nested deeper is not reported
        ' here.
        Dim OpenRevisionsSubModules As VeltaNoDictionary = Me.ListOpenRevisionSubSystems
        If OpenRevisionsSubModules.Count > 0 Then
            ' The message uses <strong> and <br> markup, and ShowMessage is given it as it is.
            Dim cstMessage As String = "The <strong>" & Me.DisplayedLabel(False) & "</strong>" & Me.Class.Name & " is using open revisions of the following sub-systems:<br><br>"
            Dim cstModulesList As String = ""
            For Each varSystem As VeltaNoSystem In OpenRevisionsSubModules.List
                If cstModulesList <> "" Then cstModulesList += "<br>"
                cstModulesList += "- " & varSystem.DisplayedLabel(False)
                ' A catalogue ID is added in parentheses only when it is non-blank, giving lines
                ' such as "- Pump (P-100)".
                Dim strCatalogueID As String = ""
                If varSystem.CatalogueIDProperty IsNot Nothing Then
                    strCatalogueID = varSystem.CatalogueIDProperty.GetValue(varSystem, True)

                    If strCatalogueID.Trim <> "" Then
                        cstModulesList += " (" & strCatalogueID & ")"
                    End If
                End If
            Next
            cstMessage += "<br><br>" & cstModulesList
            cstMessage += "<br><br>To be able to close the revision of the <strong>" & Me.DisplayedLabel(False) & "</strong> " & Me.Class.Name & ", close it, then close the revision of each sub-system listed above.<br><br>Once all sub-systems' revisions are closed, you will be able to open the <strong>" & Me.DisplayedLabel(False) & "</strong>" & Me.Class.Name & " again and close its revision."
            ' The user is warned and False is returned, which tells the caller that the revision
            ' must not be closed yet.
            Me.Session.ShowMessage(cstMessage, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Collects the direct child systems whose configuration tools have a current revision with
    ''' Open status. Systems without configuration tools or without a current revision are left out.
    ''' </summary>
    Private Function ListOpenRevisionSubSystems() As VeltaNoDictionary  'List all sub-systems who have an open revision.
        Dim TmpDico As New VeltaNoDictionary
        For Each SubSystem As VeltaNoSystem In Me.ChildrenSystems.List
            'Check if the object has the required sub-object (ie: config tool with embedded revision or subpart with revision)
            If Not SubSystem.ChildConfigurationTools Is Nothing Then
                'checks if the revision of the object is open
                If Not SubSystem.ChildConfigurationTools.CurrentRevision Is Nothing AndAlso SubSystem.ChildConfigurationTools.CurrentRevision.Status = VeltaNoRevision.RevisionStatus.Open Then
                    TmpDico.Add(SubSystem, "")
                End If
            End If
        Next
        Return TmpDico
    End Function

    Private Function ListOpenRevisionSimpleSubElements() As Dictionary(Of String, String) 'List all items with open revision in a system that are sub-elemenst but not sub-systems with a ConfigTools.
        Dim TmpDico As New Dictionary(Of String, String)
        For Each SubWorkObject As VeltaNoWorkObject In Me.AllWorkObjects(Nothing, False, False).List
            ' Select Case True runs only the first case whose condition holds. Objects without a
            ' file path or with another context object are skipped before the revision test.
            Select Case True
                Case True = (SubWorkObject.FilePath.Trim = "")
                    Continue For
                Case True = (Not SubWorkObject.ContextObject Is Me)  'ignores sub-systems with a ConfigTools
                    Continue For
                Case True = (Not SubWorkObject.ChildConfigurationTools Is Nothing AndAlso Not SubWorkObject.ChildConfigurationTools.CurrentRevision Is Nothing AndAlso SubWorkObject.ChildConfigurationTools.CurrentRevision.Status = VeltaNoRevision.RevisionStatus.Open)
                    ' The key is the full file path, trimmed and upper-cased, so one file reached
                    ' through several objects is recorded once, with the revision ObjectID of the
                    ' first one found.
                    Dim KeyName As String = SubWorkObject.GetFullFilePath(Nothing).Trim.ToUpper
                    If Not TmpDico.ContainsKey(KeyName) Then
                        'Cashe it
                        If Not TmpDico.ContainsKey(KeyName) Then
                            TmpDico.Add(KeyName, SubWorkObject.ChildConfigurationTools.CurrentRevision.ObjectID)
                        End If
                    End If
            End Select
        Next
        Return TmpDico
    End Function

    ''' <summary>
    ''' Returns the sub-ports whose location is the same object as this object's location. Because
    ''' Is treats two Nothing values as equal, a port with no location is included when this object
    ''' has no location either.
    ''' </summary>
    Public Overridable Function GetPertinentHarnessRepresentedPorts() As VeltaNoDictionary
        Dim TmpDico As New VeltaNoDictionary
        For Each SubPort As VeltaNoConnectionPort In Me.AllSubPorts(Nothing).List
            If SubPort.LocatedIn(False) Is Me.LocatedIn(False) Then
                TmpDico.Add(SubPort, "")
            End If
        Next
        Return TmpDico
    End Function
End Class
