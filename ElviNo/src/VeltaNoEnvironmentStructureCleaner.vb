Imports System.Windows.Forms

Partial Public Class VeltaNoEnvironmentStructureCleaner

    'Nivel de directorio
    'Directorio con todos los objetos catalogo
    'Los subdirectorios que contengan archivos VeltaNoFile serán objetos Catalogo que mapeen a un archivo Catalogo in-File
    'Los contenedores intermedios que no contengan archivos pueden aparecer en cualquier nivel y los contenedores en cualquier nivel podran contener
    'indistintamente archivos Catalogo y contenedores

    'Buscar todos los contenedores VeltaNoFile en el directorio de entorno
    'Los subdirectorios que contengan archivos deberán tener solo archivos y quedar en el nivel directo del directorio catalogo, configurado

    Public Sub New(ByVal Environment As VeltaNoEnvironment)

        ' Without an environment nothing is listed or moved, and the instance does nothing.
        If Environment Is Nothing Then Exit Sub
        _Environment = Environment

        ' Listing must come first, because MoveCatalogueFolders only walks the folders collected
        ' here.
        ListEnvDirectories()
        MoveCatalogueFolders()

    End Sub

    Private _Environment As VeltaNoEnvironment
    Private ReadOnly Property Environment() As VeltaNoEnvironment
        Get
            Return _Environment
        End Get
    End Property


    'Lista de directorios a desplazar con su profundidad
    Private _CatalogueSubDirectories As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Keys are folder paths below the catalogue root, compared without case. Values are the depth of a
    ''' catalogue file inside them, one more than the folder's own depth.
    ''' </summary>
    Private ReadOnly Property CatalogueSubDirectories() As Dictionary(Of String, Integer)
        Get
            Return _CatalogueSubDirectories
        End Get
    End Property


    ''' <summary>
    ''' Deepest stored value, or 0 when nothing was listed.
    ''' </summary>
    Private ReadOnly Property MaxHieraechicalLevel() As Integer

        Get
            Dim MaxLvl As Integer = 0
            Dim s As Integer
            For Each s In CatalogueSubDirectories.Values
                If s > MaxLvl Then
                    MaxLvl = s
                End If
            Next s
            Return MaxLvl
        End Get

    End Property

    'Obtener la ruta del directorio catalogo
    Private ReadOnly Property EnvironmentCatalogueFolder() As String

        Get
            If Environment Is Nothing Then Return ""
            ' Trimmed like the paths collected in ListEnvDirectories, its case kept to read the disk.
            EnvironmentCatalogueFolder = String.Concat(Environment.EnvironmentPath, "\Catalogue").Trim()
        End Get

    End Property


    Private ReadOnly Property CatalogueHierarchicalLevel() As Integer

        Get

            ' Without an environment the cache stays -1 and is returned unchanged.
            If EnvironmentCatalogueFolder = "" Then Return _CachedCatalogueHierarchicalLevel

            ' -1 means not computed yet. The level is fixed for the environment, so it is computed
            ' once.
            If _CachedCatalogueHierarchicalLevel = -1 Then
                _CachedCatalogueHierarchicalLevel = GetHierarchyLevel(EnvironmentCatalogueFolder)
            End If

            Return _CachedCatalogueHierarchicalLevel

        End Get

    End Property

    Private _CachedCatalogueHierarchicalLevel As Integer = -1

    'Get the path to  hierarchyLevel from path
    Public Function GetHierarchyLevel(ByVal path As String) As Integer

        ' Counts parent steps up to the root, working from the string alone, so the folder need
        ' not exist. Example: C:\ENV\CATALOGUE gives 2 (ENV, then C:\), and a drive root gives 0.
        Dim subdir As IO.DirectoryInfo = New IO.DirectoryInfo(path)
        Dim lvl As Integer = 0
        Do Until subdir.Parent Is Nothing
            lvl += 1
            subdir = subdir.Parent
        Loop
        Return lvl

    End Function

    'Determina los directorios que requieren desplazamiento
    Private Sub ListEnvDirectories()

        'Extrae todos los objetos catalogo y si son mas profundos que la carpeta de catalogos esta sujeta a desplazamiento
        Dim s As String
        ' Searches the whole tree. A catalogue file directly in the catalogue root has the root's
        ' level and is left in place.
        For Each s In IO.Directory.GetFiles(EnvironmentCatalogueFolder, "*.VeltaNoFile", IO.SearchOption.AllDirectories)

            s = s.Trim()
            Dim t As String = IO.Directory.GetParent(s).FullName

            'Calcular profundidad - si es mas profunda que la raiz del catalogo se incluye como directorio a evacuar ...
            Dim lvl As Integer = GetHierarchyLevel(t)
            If lvl > CatalogueHierarchicalLevel Then
                If Not CatalogueSubDirectories.ContainsKey(t) Then
                    ' Only the first file seen in each folder is recorded. All files in one folder
                    ' share the same depth, so it does not matter which one.
                    CatalogueSubDirectories.Add(t, GetHierarchyLevel(s))
                End If
            End If

        Next s


    End Sub

    'Clona la ruta del directorio en la ruta catalogo
    'El nombre del directorio destino debe ser distinto al de otros en el directorio raiz.
    Private Function CloneDirectoryOnCatalogueRoot(ByVal CurrentDirectoryPath As String) As String

        If CurrentDirectoryPath Is Nothing OrElse CurrentDirectoryPath.Trim() = "" Then Return ""
        If Not IO.Directory.Exists(CurrentDirectoryPath) Then Return ""

        ' Only the last path segment is kept, so nested folders with the same name land in the
        ' same root folder.
        Dim CurrentDirectoryName As String = IO.Path.GetFileName(CurrentDirectoryPath)
        Dim NewFolderPath As String = String.Concat(EnvironmentCatalogueFolder, IO.Path.DirectorySeparatorChar, CurrentDirectoryName)
        ' An existing folder is reused, and contents are merged into it.
        If IO.Directory.Exists(NewFolderPath) Then Return NewFolderPath

        Try
            IO.Directory.CreateDirectory(NewFolderPath)
        Catch ex As Exception
            Environment.Session.ShowMessage(String.Concat("Error trying to create directory: ", NewFolderPath, vbCrLf,
                                                          "Error detail: ", ex.Message), MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' "" signals failure. The caller then skips the moves but still runs the empty-folder
            ' check.
            Return ""
        End Try

        Return NewFolderPath

    End Function

    'Mueve un archivo a un directorio de destino
    Private Function MoveFile(ByVal FilePath As String, ByVal NewDirectory As String) As Boolean

        If FilePath Is Nothing OrElse FilePath.Trim() = "" OrElse NewDirectory Is Nothing OrElse NewDirectory.Trim() = "" Then Return False
        If Not IO.File.Exists(FilePath) OrElse Not IO.Directory.Exists(NewDirectory) Then Return False

        Dim NewPath As String = String.Concat(NewDirectory, IO.Path.DirectorySeparatorChar, IO.Path.GetFileName(FilePath))

        'El archivo ya esta en el directorio de destino
        If String.Equals(IO.Path.GetFullPath(NewPath), IO.Path.GetFullPath(FilePath), StringComparison.OrdinalIgnoreCase) Then Return True

        Try
            ' File.Move throws when the target exists, so a same-named file at the destination is
            ' deleted first and replaced by the moved one.
            If IO.File.Exists(NewPath) Then IO.File.Delete(NewPath)
        Catch ex As Exception
            Environment.Session.ShowMessage(String.Concat("Error trying to delete file: ", NewPath, vbCrLf,
                                                          "Error detail: ", ex.Message), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Try
            IO.File.Move(FilePath, NewPath)
        Catch ex As Exception
            Environment.Session.ShowMessage(String.Concat("Error trying to move file to path: ", NewPath, vbCrLf,
                                                          "Error detail: ", ex.Message), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Return True

    End Function


    'Mueve un subdirectorio a un directorio de destino y existe el dir origen
    Private Function MoveSubFolder(ByVal FolderPath As String, ByVal NewFolderParentPath As String) As String

        If FolderPath Is Nothing OrElse FolderPath.Trim() = "" OrElse NewFolderParentPath Is Nothing OrElse NewFolderParentPath.Trim() = "" Then Return ""
        If Not IO.Directory.Exists(FolderPath) Then Return ""

        Dim NewPath As String = String.Concat(NewFolderParentPath, IO.Path.DirectorySeparatorChar, IO.Path.GetFileName(FolderPath))

        ' Directory.Move cannot merge into an existing folder. In that case nothing moves and the
        ' source keeps its content, so the caller's emptiness check keeps it too.
        If IO.Directory.Exists(NewPath) Then Return NewPath

        'Mover el directorio al nuevo directorio padre
        Try
            IO.Directory.Move(FolderPath, NewPath)
        Catch ex As Exception
            Environment.Session.ShowMessage(String.Concat("Error trying to move folder : ", FolderPath, " to ", NewPath, vbCrLf,
                                                          "Error detail: ", ex.Message), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End Try

        Return NewPath

    End Function

    'Move up hierarchy levels the subfolders higher than CatalogueHierarchicalLevel
    Private Sub MoveCatalogueFolders()

        'Leer todos los subcatálogos levantando los niveles de profundidad > Catalogo

        Dim ProcessedRoots As New List(Of String)

        'El nivel mas profundo trabaja hacia arriba de lvl a lvl
        Dim i As Integer
        Dim j As Integer
        j = CatalogueHierarchicalLevel

        ' Deepest folders are handled first, so nested catalogue folders are emptied and removed
        ' before their parents' subfolders are moved up. Stored values are at least the catalogue
        ' level plus two, so the last passes match nothing.
        For i = MaxHieraechicalLevel To j Step -1

            Dim s As KeyValuePair(Of String, Integer)
            For Each s In CatalogueSubDirectories

                If s.Value = i Then

                    Dim NewCatalogueRoot As String = Me.CloneDirectoryOnCatalogueRoot(s.Key)

                    'El nuevo subcatalogo
                    If NewCatalogueRoot.Trim() <> "" Then

                        'Mover todos los archivos al directorio ampliado
                        Dim u As String
                        For Each u In IO.Directory.GetFiles(s.Key)

                            Me.MoveFile(u, NewCatalogueRoot)

                        Next u

                        'Mover todos los subdirectorios al nuevo directorio padre
                        Dim v As String
                        For Each v In IO.Directory.GetDirectories(s.Key)

                            Me.MoveSubFolder(v, NewCatalogueRoot)

                        Next

                    End If

                    ' Runs even when cloning failed. A folder is deleted only when it has no files
                    ' and no subfolders, so anything that could not be moved keeps its folder.
                    If IO.Directory.GetFiles(s.Key).Count = 0 AndAlso IO.Directory.GetDirectories(s.Key).Count = 0 Then
                        Try
                            'Eliminar el directorio sin contenido
                            IO.Directory.Delete(s.Key, True)
                        Catch ex As Exception
                            Environment.Session.ShowMessage(String.Concat("Error trying to delete folder : ", s.Key, vbCrLf,
                                                     "Error detail: ", ex.Message), MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                    ProcessedRoots.Add(s.Key)
                    ' Every listed folder has been handled, and the remaining shallower passes
                    ' would match nothing.
                    If ProcessedRoots.Count = CatalogueSubDirectories.Count Then Exit Sub

                End If
            Next s

        Next i


    End Sub


End Class
