Imports System.ComponentModel
Imports System.IO
Imports WW
Imports WW.Cad.Base
Imports WW.CodeProject.Imaging
Imports WW.CodeProject.Imaging.Codecs
Imports WW.Colors
Imports WW.Cad.Drawing
Imports WW.Math
Imports Rectangle = WW.Math.Rectangle


''' <summary>
''' A class's item catalogue, backed by a folder of item files. Items are loaded on first access
''' to Children.
''' </summary>
Public Class VeltaNoClassCatalogue
    Inherits VeltaNoObject


    ''' <summary>
    ''' blank constructor for Blank new object creation
    ''' </summary>
    ''' <param name="BlankCreationFlag"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, IsSystem, [ReadOnly], True, Nothing, False, "")
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

#Region "Variables and properties"

    Public Overrides ReadOnly Property DefaultQuery() As VeltaNoExplorerQuery
        Get

            ' Returns the "Show content" query when the object offers one, otherwise Nothing.
            Dim AvailableQueries As Dictionary(Of String, VeltaNoExplorerQuery) = CType(Me, VeltaNoObject)(True).GetNativeQueryForObjet(Me)
            If AvailableQueries.ContainsKey("Show content") Then
                Return AvailableQueries("Show content")
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property ContentLoaded As Boolean
        Get
            Return _ContentLoaded
        End Get
    End Property

    Private _ContentLoaded As Boolean = False
    Private _ChildrenWorkObjectCashed As Boolean = False
    Private _CashedChildrenWorkObject As VeltaNoDictionary
    Private _CashedCatalogueItems As VeltaNoDictionary


    Public Overrides ReadOnly Property Children As VeltaNoDictionary
        Get
            If Not ContentLoaded Then
                ' The flag is set before loading, so a Children access made during LoadContent
                ' does not start a second load.
                _ContentLoaded = True
                LoadContent()
            End If
            Return MyBase.Children
        End Get
    End Property

    Public ReadOnly Property ParentClass As VeltaNoClass
        Get
            Return Parent
        End Get
    End Property

    ''' <summary>
    ''' The path is recomputed and checked on disk on every call. For class Pump under class
    ''' Equipment under the environment it is EnvironmentPath\Catalogue\Equipment\Pump. If that
    ''' folder is missing, it falls back to EnvironmentPath\Catalogue\&lt;raw class name&gt;,
    ''' with no parent nesting and no character replacement.
    ''' </summary>
    Public ReadOnly Property Path As String
        Get
            Dim Result = IO.Path.DirectorySeparatorChar & VeltaNoFileSystem.ReplaceSystemCharactersWithUnderscore(ParentClass.Name)
            Dim ParentOfParentClass As VeltaNoObject = ParentClass.Parent
            If VeltaNoTypeTest(ParentOfParentClass, GetType(VeltaNoEnvironment)) Then
                Result = CType(Me, VeltaNoObject)(True).EnvironmentPath & "\Catalogue" & Result
            Else
                Result = CType(ParentOfParentClass, VeltaNoClass).Catalogue.Path & Result
            End If
            If Directory.Exists(Result) Then Return Result
            Result = CType(Me, VeltaNoObject)(True).EnvironmentPath & IO.Path.DirectorySeparatorChar & "Catalogue" & IO.Path.DirectorySeparatorChar & Me.ParentClass.Name

            Return Result
        End Get
    End Property

    Public Overrides ReadOnly Property ObjectHasChanged As Boolean
        Get

            ' A catalogue never reports itself as changed. Item changes are saved through
            ' CheckForSave on the children.
            Return False
        End Get
    End Property
#End Region


    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return ParentClass.DisplayedLabel & " class catalogue"
        End Get
    End Property

    Public ReadOnly Property ChildrenWorkObject As VeltaNoDictionary
        Get
            ' Rebuilt when not marked cached or not yet built. Reading Children here can
            ' trigger the catalogue load.
            If Not _ChildrenWorkObjectCashed Or _CashedChildrenWorkObject Is Nothing Then
                _CashedChildrenWorkObject = New VeltaNoDictionary

                For Each Child As VeltaNoObject In Children.List
                    Dim WorkChild As VeltaNoWorkObject = TryCast(Child, VeltaNoWorkObject)
                    If Not WorkChild Is Nothing Then
                        _CashedChildrenWorkObject.Add(WorkChild, "")

                    End If

                Next
                _ChildrenWorkObjectCashed = True

            End If
            Return _CashedChildrenWorkObject


        End Get
    End Property

    Public Overrides ReadOnly Property IconName As String
        Get
            Return "CatalogueSmall"
        End Get
    End Property

    Public ReadOnly Property CatalogueItem(IDPropertyValue As String) As VeltaNoWorkObject
        Get
            ' Keyed by each item's catalogue ID property value, not by object ID. With
            ' duplicate values, the first item wins and later ones cannot be looked up.
            If _CashedCatalogueItems Is Nothing Then
                Dim TheCatalogueItems As New VeltaNoDictionary
                For Each Item As VeltaNoWorkObject In ChildrenWorkObject.List
                    If Not TheCatalogueItems.ContainsKey(Item.CatalogueIDProperty.GetValue(Item)) Then TheCatalogueItems.Add(Item, Item.CatalogueIDProperty.GetValue(Item))
                Next
                _CashedCatalogueItems = New VeltaNoDictionary(TheCatalogueItems)
            End If
            If _CashedCatalogueItems.ContainsKey(IDPropertyValue) Then
                Return CType(_CashedCatalogueItems.Item(IDPropertyValue), VeltaNoWorkObject)
            Else
                Return Nothing
            End If
        End Get

    End Property

    Public Overrides ReadOnly Property IsRootObjectParent As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Path of the original folder, so that we can detect a rename
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Private Property OriginalCataloguePath As String
        Get
            Return _OriginalCataloguePath
        End Get
        Set(ByVal value As String)
            _OriginalCataloguePath = value
        End Set
    End Property
    Private _OriginalCataloguePath As String

    Private Sub LoadContent()
        ' Undo snapshots are off while items load. Afterwards they are set to True regardless
        ' of their earlier state.
        Session.UndoSnapShotCreationEnabled = False
        Dim ContentLoadingProcess As New VeltaNoClassCatalogueContentLoadingProcess(Me)
        ContentLoadingProcess.Close()
        Session.UndoSnapShotCreationEnabled = True
    End Sub

#Region "New children and Save management"
    ''' <summary>
    ''' returns true if the savings is successfull and refresh UI
    ''' </summary>
    ''' <remarks>Save all children</remarks>
    Public Overrides Function CheckForSave(Optional ByVal ForceSave As Boolean = False) As Boolean
        'pass the check for save to it's children
        For Each Child As VeltaNoObject In Children.List

            ' Saving stops at the first child that fails, and later children are not checked.
            If Not Child.CheckForSave(ForceSave) Then Return False

        Next
        Return True
    End Function

    ''' <summary>
    ''' resets all cashedvalues, or all cashed values including children cashed values
    ''' </summary>
    ''' <param name="ResetChildrenCash"></param>
    ''' <returns>True if successful</returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        'Call base method
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _ChildrenWorkObjectCashed = False
        _CashedCatalogueItems = Nothing

        Return True

    End Function

    Public Overrides Sub AddObjectToChildrenCashes(AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        'Add the object to the cashes.  Since cashes exist only if they have been caalculated previously, we don't need to recalculate them here.
        If _ChildrenWorkObjectCashed Then
            Dim AddedVeltaNoWorkObject = TryCast(AddedObject, VeltaNoWorkObject)
            If Not AddedVeltaNoWorkObject Is Nothing Then
                If Not _CashedChildrenWorkObject.ContainsKey(AddedVeltaNoWorkObject.ID) Then _CashedChildrenWorkObject.Add(AddedVeltaNoWorkObject, "")
                _CashedCatalogueItems = Nothing
            End If

        End If
    End Sub


    Public Overrides Sub RemoveObjectFromChildrenCashes(RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        'Remove the base object from the cashes.  Since cashes exist only if they have been caalculated previously, we don't need to recalculate them here.
        If _ChildrenWorkObjectCashed Then
            Dim RemovedVeltaNoWorkObject = TryCast(RemovedObject, VeltaNoWorkObject)
            If Not RemovedVeltaNoWorkObject Is Nothing Then
                If _CashedChildrenWorkObject.ContainsKey(RemovedVeltaNoWorkObject.ID) Then _CashedChildrenWorkObject.Remove(RemovedVeltaNoWorkObject)
                _CashedCatalogueItems = Nothing
            End If

        End If
    End Sub

    Public Sub ResetContentLoaded()
        Me.ResetCashedValues(True)
        ' Clears caches and children. The next Children access reloads the items from disk.
        _Children.Clear()
        _ContentLoaded = False

    End Sub


    Public Overrides Function GetSubObjectsCollection(ByVal RootObject As VeltaNoObject, Optional SubObjectsCollection As VeltaNoDictionary = Nothing, Optional ValidObjectsOnly As Boolean = False, Optional ForSave As Boolean = False, Optional FullConf As Boolean = False) As VeltaNoDictionary

        'Create the dictionnary if needded
        If SubObjectsCollection Is Nothing Then SubObjectsCollection = New VeltaNoDictionary

        ' Only the catalogue itself is added, never its items, and the content is not loaded.
        If Not SubObjectsCollection.ContainsKey(ID) Then SubObjectsCollection.Add(Me, "")


        Return SubObjectsCollection

    End Function

    ''' <summary>
    ''' return the next available item name based on the new file name format (class name + number)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNextAvailableItemName() As String
        ' Names are compared without extension and case. With files "PUMP 1.dat" and "pump
        ' 2.bin" for class Pump, the result is "Pump 3". The loop ends because the file set is
        ' finite.
        Dim i = 1
        Dim AlreadyExistingFiles As HashSet(Of String) = GetExistingFileNames()
        Dim NewItemBaseName = ParentClass.Name
        Do While True
            Dim NewPotentialItemCandidate As String = NewItemBaseName & " " & i.ToString
            If Not AlreadyExistingFiles.Contains(NewPotentialItemCandidate.ToUpper) Then
                Return NewPotentialItemCandidate
            End If
            i += 1
        Loop
    End Function

    ''' <summary>
    ''' returns a hashset with all already existing file names
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetExistingFileNames() As HashSet(Of String)
        Dim ExistingFiles As New HashSet(Of String)
        ' A missing folder gives an empty set, so numbering starts at 1.
        If Directory.Exists(Path) Then
            Dim AllFiles = Directory.GetFiles(Path)
            For i = 0 To AllFiles.Count - 1
                Dim FileName As String = IO.Path.GetFileNameWithoutExtension(AllFiles(i)).ToUpper
                If Not ExistingFiles.Contains(FileName) Then ExistingFiles.Add(FileName)

            Next
        End If

        Return ExistingFiles
    End Function

    Public Sub AddToLoadedItemsIfNeeded(NewlySavedItem As VeltaNoWorkObject)
        Dim NewlySavedItemParentCatalogue As VeltaNoClassCatalogue = TryCast(NewlySavedItem.Parent, VeltaNoClassCatalogue)
        ' Items already inside any catalogue need nothing. Otherwise a loaded catalogue is
        ' reset so the new file appears on the next access.
        If Not NewlySavedItemParentCatalogue Is Nothing Then Return

        If ContentLoaded Then ResetContentLoaded()

    End Sub

    Private Function RemoveOldCatalogueItem(ByVal NewlySavedItem As VeltaNoWorkObject, ByRef ObjectAtPreviousPosition As VeltaNoObject) As VeltaNoObject
        'set the return values
        ObjectAtPreviousPosition = Nothing
        Dim RemovedItem As VeltaNoObject = Nothing

        'remove the replaced item from the catalogue
        For Each Item As VeltaNoObject In Children.List
            ' Items are matched by file path. ObjectAtPreviousPosition is the item just before
            ' the match, Nothing when the match is first, and the last child when nothing
            ' matches.
            If Item.FilePath = NewlySavedItem.FilePath Then
                'item already exist (file was replaced)
                'remove the item and store it's previous place before removing it
                Item.RemoveParent(Me)
                RemovedItem = Item
                ' Enumeration stops right after RemoveParent, so Children is not walked after
                ' it changes.
                Exit For
            Else
                ObjectAtPreviousPosition = Item
            End If
        Next

        'return the updated values
        Return RemovedItem
    End Function


    ''' <summary>
    ''' Every early exit returns True. Only a failed move returns False.
    ''' </summary>
    Public Function RenameCorrespondingFolder() As Boolean
        'If the folder does not exist, exit displaying no error.  The folder will be created on disk when a new item will be entered in the catalogue.
        If OriginalCataloguePath Is Nothing Then Return True

        'If the path has not changed, just exit
        If OriginalCataloguePath.Trim.ToUpper = Path.Trim.ToUpper Then Return True

        'If the folder is actually not the same (path of parent has changed) exit.
        If Not Directory.Exists(Directory.GetParent(Path).FullName) Then Return True

        'If the original folder does not exist, just exit displaying no error.  The eventual new folder will be created on disk when a new item will be entered in the catalogue.
        If Not Directory.Exists(OriginalCataloguePath) Then Return True

        'If the new folder already exists, exit displaying no error.  The eventual new folder will be created on disk when a new item will be entered in the catalogue.
        If Directory.Exists(Path) Then Return True

        'Now rename the folder
        Try
            ' OriginalCataloguePath is updated only after the move succeeds, so a failed
            ' rename is detected again on the next call.
            Directory.Move(OriginalCataloguePath, Path)
            OriginalCataloguePath = Path
            Return True
        Catch ex As Exception
            Session.ShowMessage("Error renaming catalogue folder." & vbCrLf &
                                "Error detail: " & ex.Message,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error
                            )
            Return False
        End Try
    End Function

    Public Overrides Sub Upgrade()
        MyBase.Upgrade()
        ' Records the current path as the baseline that RenameCorrespondingFolder compares
        ' against.
        OriginalCataloguePath = Path
    End Sub

#End Region

#Region "Save, Load and copy"
    ''' <summary>
    ''' read all relevant values from source obect
    ''' </summary>
    ''' <param name="SourceObject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ReadBasicValuesFromObject(SourceObject As VeltaNoBaseObject) As Boolean
        'base method
        Dim r = MyBase.ReadBasicValuesFromObject(SourceObject)
        'load values
        With CType(SourceObject, VeltaNoClassCatalogue)
            ' A copy keeps the same baseline path, so its renames are detected against the
            ' same folder.
            _OriginalCataloguePath = ._OriginalCataloguePath
        End With
        Return r
    End Function

#End Region

#Region "other methods"
    ''' <summary>
    ''' Change the parent class of all items in this catalogue to the CatalogueToMerge.ParentClass
    ''' </summary>
    ''' <param name="CatalogueToMerge"></param>
    ''' <remarks>Detailed description:
    ''' if the parent class of the item is a system objet = do not allow merging
    ''' </remarks>
    Public Overloads Sub MergeWithClassCatalogue(CatalogueToMerge As VeltaNoClassCatalogue, Optional DisplayMessages As Boolean = True)
        'check input
        If CatalogueToMerge Is Nothing OrElse ParentClass Is Nothing Then Return

        'Catalogue in system classes can not be merged, so exit
        If CatalogueToMerge.ParentClass.IsSystem Then
            ' The warning appears only with DisplayMessages, but the merge is refused either
            ' way.
            If DisplayMessages Then
                Session.ShowMessage("The class " & CatalogueToMerge.ParentClass.Name & " is a system object." & vbCrLf & vbCrLf &
                                    "It's catalogue can't be merged with another one.",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning)
            End If
            Return

        End If

        'Move the catalogue item files of child class  to the folder of this class 
        If Directory.Exists(CatalogueToMerge.Path) Then
            For Each FilePath As String In Directory.EnumerateFiles(CatalogueToMerge.Path)
                ' Files keep their names. A name already present in this catalogue is skipped
                ' and the file stays in the source folder.
                Dim PotentialNewPath As String = Me.Path & IO.Path.DirectorySeparatorChar & IO.Path.GetFileName(FilePath)
                If Not File.Exists(PotentialNewPath) Then
                    Try
                        ' The target folder is created only when there is a file to move.
                        If Not Directory.Exists(Me.Path) Then Directory.CreateDirectory(Me.Path)
                        ' Move failures are ignored and the loop goes on with the next file.
                        File.Move(FilePath, PotentialNewPath)
                    Catch ex As Exception
                        'Can indeed happen if file is captive in VeltaNo or in file system
                    End Try
                End If

            Next
        End If

        'Now delete the old folder
        Try
            ' The folder is deleted only when no item file remains in it, so files skipped
            ' above are kept. Failures are ignored.
            If Directory.GetFiles(CatalogueToMerge.Path).Length = 0 Then Directory.Delete(CatalogueToMerge.Path, True)
        Catch ex As Exception
        End Try
        ' A loaded catalogue reads its folder again, so the moved items are listed at once.
        If ContentLoaded Then ResetContentLoaded()

    End Sub

#End Region

End Class
