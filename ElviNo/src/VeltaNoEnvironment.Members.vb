Imports System.IO

''' <summary>
''' Loading, path tools, look-ups and the environment commands that the other pieces of the class
''' and their callers use.
''' </summary>
Partial Public Class VeltaNoEnvironment

#Region "Cached fields"
    Private _ChildrenQueryFolders As VeltaNoDictionary
    Private _CashedRootWorkFieldClass As VeltaNoClass
    Private _CashedNumberingOrientationInSheets As NumberingOrientationsPerPage
    Private _CashedCardinalityRules As SortedList(Of String, VeltaNoCardinalityRule)
    Private _CashedGridStep As Integer
    Private _CashedSubGridDevider As Integer
#End Region

#Region "Loading and structure"
    ''' <summary>
    ''' Loads EnvironmentStructure.VeltaNoFile of the folder under the session. Returns Nothing
    ''' when the folder holds no structure file or the file does not load.
    ''' </summary>
    Public Shared Function LoadEnvironment(ByVal ParentSession As VeltaNoSession, ByVal EnvironmentPath As String) As VeltaNoEnvironment
        If Not IsEnvironmentFolder(EnvironmentPath, False) Then Return Nothing
        Dim LoadedEnvironment As VeltaNoEnvironment = Nothing
        EnvironmentLoading = True
        Try
            LoadedEnvironment = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, ParentSession, EnvironmentPath & cstEnvironmentStructureFileName, False, "", False, False, False), VeltaNoEnvironment)
        Finally
            EnvironmentLoading = False
        End Try
        If LoadedEnvironment Is Nothing Then Return Nothing
        LoadedEnvironment.LoadIcons()
        ' The structure steps of versions before 1.3.22 (such as the catalogue upgrade of 1.1.6)
        ' work on the catalogue folders nested as those versions wrote them, so the folders are
        ' flattened after them.
        LoadedEnvironment.ValidateClassStructure()
        LoadedEnvironment.UpgradeEnvironmentFolderStructure()
        Return LoadedEnvironment
    End Function

    ''' <summary>
    ''' Brings the class structure up to date: every structure step runs in version order and
    ''' returns at once when the environment is not older than its version. Then the default
    ''' lists of values, the query documentation and the native queries are made sure of.
    ''' </summary>
    Public Overridable Sub ValidateClassStructure()
        ValidatingClassStructure = True
        Try
            VBETA1040_Upgrade()
            VBETA1066_Upgrade()
            VBETA1068_Upgrade()
            VBETA1071_Upgrade()
            VBETA1073_Upgrade()
            VBETA1081_Upgrade()
            VBETA1086_Upgrade()
            V1_1_6_Upgrade()
            V1_1_23_Upgrade()
            V1_1_25_Upgrade()
            V1_1_26_Upgrade()
            V1_1_30_Upgrade()
            V1_1_31_Upgrade()
            V1_1_35_Upgrade()
            V_1_1_39_Upgrade()
            V1_1_47_Upgrade()
            V1_2_4_Upgrade()
            V1_2_75_Upgrade()
            V1_2_86_Upgrade()
            V1_2_87_Upgrade()
            V1_2_88_Upgrade()
            V1_2_113_Upgrade()
            V1_2_119_Upgrade()
            V1_2_122_Upgrade()
            V1_2_123_Upgrade()
            V1_2_136_Upgrade()
            V1_2_154_Upgrade()
            V1_2_155_Upgrade()
            V1_2_157_Upgrade()
            V1_2_158_Upgrade()
            V1_2_166_Upgrade()
            V1_2_167_Upgrade()
            V1_2_173_Upgrade()
            V1_2_177_Upgrade()
            V1_2_178_Upgrade()
            V1_2_180_Upgrade()
            V1_2_190_Upgrade()
            V1_2_193_Upgrade()
            V1_2_198_Upgrade()
            V1_2_213_Upgrade()
            V1_3_9_Upgrade()
            V1_3_16_Upgrade()
            V1_3_24_Upgrade()
            MakeSureDefaultListOfValuesExist()
            UpdateQueryParameterDocumentations()
            UpdateQueryDocumentations()
            ValidateNativeQueries()
        Finally
            ValidatingClassStructure = False
        End Try
        ResetCashedValues(False)
    End Sub

    ''' <summary>
    ''' Makes every class read its text templates again, so that templates loaded or upgraded
    ''' with the environment are the ones offered.
    ''' </summary>
    Public Overridable Sub UpdateDefaultTextTemplates()
        For Each CurrentClass As VeltaNoClass In ClassList.Values
            CurrentClass.ResetCashedValues(False)
        Next
    End Sub

    ''' <summary>
    ''' The time machine is built again from the files on disk at its next use.
    ''' </summary>
    Public Sub ClearTimeMachineObject()
        _TimeMachine = Nothing
    End Sub

    Public Sub ResetCrossReferenceBlockCashesForAllLibraries()
        For Each CurrentLibrary As VeltaNoLibrary In Libraries.Values
            CurrentLibrary.ResetCrossReferenceBlocksCash()
        Next
    End Sub
#End Region

#Region "Paths"
    ''' <summary>
    ''' A path inside the environment folder comes back relative to it, starting with "\" as the
    ''' catalogue paths do ("\Catalogue\Motor\M1.VeltaNoFile"); any other path comes back as it is.
    ''' </summary>
    Public Function GetRelativePath(ByVal FilePath As String) As String
        If FilePath Is Nothing Then Return ""
        If Not IsFileRelativeToEnvironment(FilePath) Then Return FilePath
        Return FilePath.Trim.Substring(EnvironmentPath.Length).Replace(Path.DirectorySeparatorChar, "\"c)
    End Function

    Public Function IsFileRelativeToEnvironment(ByVal FilePath As String) As Boolean
        If FilePath Is Nothing OrElse EnvironmentPath = "" Then Return False
        Dim TestedPath As String = FilePath.Trim.Replace("/"c, "\"c).ToUpper
        Dim Folder As String = EnvironmentPath.Replace("/"c, "\"c).ToUpper
        Return TestedPath.StartsWith(Folder & "\")
    End Function

    ''' <summary>
    ''' Catalogue paths of the structure older than 1.3.22 ("\Catalogue\Root class\...\Motor\M1")
    ''' point to the folder the structure cleaner keeps: the last folder directly under
    ''' Catalogue ("\Catalogue\Motor\M1"). Other paths come back as they are.
    ''' </summary>
    Public Function GetUpdatedFilePathIfNeeded(ByVal FilePath As String) As String
        If FilePath Is Nothing Then Return ""
        If FilePath.Trim = "" OrElse Not VeltaNoFileSystem.IsCatalogueRelativePath(FilePath) Then Return FilePath
        Dim Parts() As String = FilePath.Trim.Split("\"c)
        ' "", "Catalogue", folder, file: already in the current structure.
        If Parts.Length <= 4 Then Return FilePath
        Return "\" & Parts(1) & "\" & Parts(Parts.Length - 2) & "\" & Parts(Parts.Length - 1)
    End Function

    ''' <summary>
    ''' The name of the environment folder that holds the file, when the file lies under the
    ''' session's environments folder; "" otherwise.
    ''' </summary>
    Public Shared Function GetEnvironmentNameFromPath(ByVal FullFilePath As String) As String
        If FullFilePath Is Nothing OrElse FullFilePath.Trim = "" Then Return ""
        If VeltaNoGlobalStuff.Session Is Nothing Then Return ""
        Dim EnvironmentsFolder As String = VeltaNoGlobalStuff.Session.CurrentEnvironmentsPath.Trim.Replace("/"c, "\"c).TrimEnd("\"c).ToUpper & "\"
        Dim TestedPath As String = FullFilePath.Trim.Replace("/"c, "\"c)
        If Not TestedPath.ToUpper.StartsWith(EnvironmentsFolder) Then Return ""
        Dim RemainingPath As String = TestedPath.Substring(EnvironmentsFolder.Length)
        If Not RemainingPath.Contains("\") Then Return ""
        Return RemainingPath.Substring(0, RemainingPath.IndexOf("\"c))
    End Function

    ''' <summary>
    ''' Only extensions in the "Allowed file extensions" list of values may be opened from a
    ''' property; the comparison ignores case.
    ''' </summary>
    Public Function IsFileExtensionAllowed(ByVal Extension As String) As Boolean
        If Extension Is Nothing OrElse Extension.Trim = "" Then Return False
        Dim AllowedExtensions As VeltaNoListOfValues = GetListOfValuesByName("Allowed file extensions")
        If AllowedExtensions Is Nothing Then Return False
        Return AllowedExtensions.ValuesArray.Contains(Extension.Trim, StringComparer.InvariantCultureIgnoreCase)
    End Function
#End Region

#Region "Enhanced multi-user"
    ''' <summary>
    ''' The environment's "Enhanced multi-user" setting; off when the environment has none.
    ''' </summary>
    Public ReadOnly Property EnhancedMultiUser As Boolean
        Get
            Dim MultiUserSetting As VeltaNoSetting = GetSettingByName("Enhanced multi-user")
            Return MultiUserSetting IsNot Nothing AndAlso MultiUserSetting.Value(True) = cstVeltaNoTRUE
        End Get
    End Property

    Public ReadOnly Property CollaborationFolderPath As String
        Get
            Return EnvironmentPath & Path.DirectorySeparatorChar & "Collaboration"
        End Get
    End Property

    ''' <summary>
    ''' In enhanced multi-user mode every user must be able to write in the environment's
    ''' collaboration folder; True when this one cannot.
    ''' </summary>
    Public ReadOnly Property EnhancedMultiUserEnvSharingError As Boolean
        Get
            If Not EnhancedMultiUser Then Return False
            Try
                Directory.CreateDirectory(CollaborationFolderPath)
                Dim TestFilePath As String = Path.Combine(CollaborationFolderPath, Guid.NewGuid.ToString & ".tmp")
                File.WriteAllText(TestFilePath, "")
                File.Delete(TestFilePath)
                Return False
            Catch ex As Exception
                Return True
            End Try
        End Get
    End Property
#End Region

#Region "Look-ups"
    Public Function GetNumberingFormatByName(ByVal Name As String) As VeltaNoNumberingFormat
        Dim Result As VeltaNoNumberingFormat = Nothing
        NumberingFormats.TryGetValue(Name, Result)
        Return Result
    End Function

    Public Function GetListOfValuesByName(ByVal Name As String) As VeltaNoListOfValues
        Dim Result As VeltaNoListOfValues = Nothing
        ListOfValues.TryGetValue(Name, Result)
        Return Result
    End Function

    Public Function GetDefaultLibrary() As VeltaNoLibrary
        Return GetLibraryByName(DefaultLibraryName)
    End Function

    ''' <summary>
    ''' Records that an element's old ID now stands for another element (classes merged), in the
    ''' "IDCorrepdondencies" setting read by IDCorrepdondencies ("old,new;old,new").
    ''' </summary>
    Public Sub AddIDCorrespondency(ByVal OldID As String, ByVal NewID As String)
        If OldID Is Nothing OrElse NewID Is Nothing OrElse OldID.Trim = "" OrElse NewID.Trim = "" Then Exit Sub
        If IDCorrepdondencies.ContainsKey(OldID.Trim) Then Exit Sub
        Dim CorrespondencySetting As VeltaNoSetting = GetSettingByName("IDCorrepdondencies")
        If CorrespondencySetting Is Nothing Then CorrespondencySetting = AddSetting("IDCorrepdondencies", VeltaNoSetting.Types.Text, "", True, True, False, False)
        Dim StoredValue As String = CorrespondencySetting.Value(True)
        If StoredValue.Trim <> "" Then StoredValue &= ";"
        CorrespondencySetting.Value(True) = StoredValue & OldID.Trim & "," & NewID.Trim
        IDCorrepdondencies.Add(OldID.Trim, NewID.Trim)
        _EnvironmentElementsByID = Nothing
    End Sub
#End Region

#Region "Settings and saving"
    ''' <summary>
    ''' The environment's own settings are written with an inherit flag: True for the settings the
    ''' user sees and edits (grid, colours, company details), False for internal ones. It gives
    ''' the Displayed flag of the general AddSetting, as the upgrade steps that add the same
    ''' settings pass it.
    ''' </summary>
    Private Overloads Function AddSetting(ByVal Name As String, ByVal Type As VeltaNoSetting.Types, ByVal DefaultValue As String, ByVal inherit As Boolean, Optional ByVal [ReadOnly] As Boolean = False) As VeltaNoSetting
        Return AddSetting(Name, Type, DefaultValue, [ReadOnly], False, inherit, False)
    End Function

    Private Overloads Function AddSetting(ByVal Name As String, ByVal Type As VeltaNoSetting.Types, ByVal ListType As VeltaNoSetting.ListTypes, ByVal RawList As String, ByVal DefaultValue As String, ByVal inherit As Boolean, Optional ByVal [ReadOnly] As Boolean = False) As VeltaNoSetting
        Return AddSetting(Name, Type, ListType, RawList, DefaultValue, [ReadOnly], False, inherit, False)
    End Function

    ''' <summary>
    ''' Saves the structure file where it was loaded from or created.
    ''' </summary>
    Public Overloads Function Save() As Boolean
        Return Save(FilePath, True, False, False, False, False)
    End Function
#End Region

#Region "Packages and on-line catalogue"
    ' Where the server of the program takes on-line catalogue parts, after its address.
    Private Const OnLineCatalogueUploadPath As String = "/catalogue/upload"

    ''' <summary>
    ''' Sends a catalogue part to the on-line catalogue: the part file, its picture, the layout
    ''' image drawn by the editor and its metadata are zipped and posted to the program's server
    ''' (the address the licence view uses). False when the part does not fit the on-line
    ''' catalogue's criteria or the upload fails.
    ''' </summary>
    Public Function SendToOnLineCatalogue(ByVal FilePath As String) As Boolean
        If FilePath Is Nothing OrElse FilePath.Trim = "" Then Return False
        If Session.CurrentView Is Nothing Then Return False
        Dim FullFilePath As String = GetFullFilePath(FilePath)
        If Not File.Exists(FullFilePath) Then Return False
        Dim AlreadyOpened As VeltaNoObject = Session.GetLoadedObject(FullFilePath)
        Dim Part As VeltaNoWorkObject = TryCast(AlreadyOpened, VeltaNoWorkObject)
        If Part Is Nothing Then
            Dim LoadedObjects As List(Of VeltaNoObject) = Session.LoadWorkObject(FullFilePath, True, Nothing)
            If LoadedObjects Is Nothing OrElse LoadedObjects.Count = 0 Then Return False
            Part = TryCast(LoadedObjects(0), VeltaNoWorkObject)
        End If
        Dim PackageFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
        Dim PackageFile As String = PackageFolder & ".zip"
        Try
            If Part Is Nothing OrElse Not Part.FitsCreteriasForOnLineCatalogueExport() Then Return False
            Directory.CreateDirectory(PackageFolder)
            File.Copy(FullFilePath, Path.Combine(PackageFolder, Path.GetFileName(FullFilePath)))
            If Not Part.MakePictureForOnLineCatalogue(PackageFolder) Then Return False
            If Not Part.MakeMetaDataXMLFileForOnLineCataloguePackage(PackageFolder) Then Return False
            ' The layout image is drawn by the editor, a UI class reached late-bound.
            Dim Editor As Object = Session.CurrentEditor
            If Editor IsNot Nothing AndAlso Part.ChildrenLayouts.Count > 0 Then Editor.MakeLayoutImageForOnLineCatalogue(Part.ChildrenLayouts.List(0), PackageFolder)
            System.IO.Compression.ZipFile.CreateFromDirectory(PackageFolder, PackageFile)
            Using Client As New System.Net.WebClient
                Client.UploadFile(Session.CurrentView.InitialServeurAddress & OnLineCatalogueUploadPath, "POST", PackageFile)
            End Using
            Return True
        Catch ex As Exception
            Return False
        Finally
            Try
                If Directory.Exists(PackageFolder) Then Directory.Delete(PackageFolder, True)
                If File.Exists(PackageFile) Then File.Delete(PackageFile)
            Catch ex As Exception
            End Try
            ' A part loaded only to be sent is closed again.
            If AlreadyOpened Is Nothing AndAlso Part IsNot Nothing Then Session.RemoveChild(Part, True)
        End Try
    End Function

    ''' <summary>
    ''' Starts a package: a new package environment, in a temporary folder under the environments
    ''' path (InitiatePackage zips it into the package file and deletes it), becomes the first entry
    ''' of PackagedObjects, where the classes, lists and work objects packaged after it look for
    ''' it. A dictionary already started keeps its package.
    ''' </summary>
    Public Overrides Function Package(ByVal SourceObjectToPackage As VeltaNoWorkObject, Optional ByVal PackagedObjects As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If PackagedObjects Is Nothing Then PackagedObjects = New VeltaNoDictionary
        If PackagedObjects.Count > 0 AndAlso TypeOf PackagedObjects.List(0) Is VeltaNoPackage Then Return PackagedObjects
        Dim NewPackage As New VeltaNoPackage(Guid.NewGuid.ToString)
        If NewPackage.CreationError Then Return PackagedObjects
        PackagedObjects.Add(NewPackage, "")
        Return PackagedObjects
    End Function

    Public Function PackageWorkObject(ByVal WorkObject As VeltaNoWorkObject, ByVal PackageFilePath As String, ByVal PackagingProcess As VeltaNoThreadingProcess) As Boolean
        If WorkObject Is Nothing Then Return False
        Return WorkObject.InitiatePackage(Nothing, PackageFilePath, PackagingProcess)
    End Function
#End Region

#Region "Environment commands"
    Private Sub CreateNumberingFormat(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim NewName As String = ""
TryAgain:
        NewName = Session.GetUserInput_OLD("Enter name for new numbering format:", NewName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        If String.IsNullOrWhiteSpace(NewName) Then Exit Sub
        If NumberingFormats.ContainsKey(NewName) Then
            Session.ShowMessage("A numbering format named '" & NewName & "' already exists.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            GoTo TryAgain
        End If
        Dim NewNumberingFormat As New VeltaNoNumberingFormat(Me, False)
        NewNumberingFormat.Name = NewName
    End Sub

    Private Sub CreateListOfValues(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim NewName As String = ""
TryAgain:
        NewName = Session.GetUserInput_OLD("Enter name for new list of values:", NewName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        If String.IsNullOrWhiteSpace(NewName) Then Exit Sub
        If ListOfValues.ContainsKey(NewName) Then
            Session.ShowMessage("A list of values named '" & NewName & "' already exists.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            GoTo TryAgain
        End If
        Dim NewListOfValues As New VeltaNoListOfValues(Me, False)
        NewListOfValues.Name = NewName
    End Sub

    Private Sub CreateCardinalityRule(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim NewName As String = ""
TryAgain:
        NewName = Session.GetUserInput_OLD("Enter name for new cardinality rule:", NewName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        If String.IsNullOrWhiteSpace(NewName) Then Exit Sub
        If CardinalityRules.ContainsKey(NewName) Then
            Session.ShowMessage("A cardinality rule named '" & NewName & "' already exists.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            GoTo TryAgain
        End If
        Dim NewCardinalityRule As New VeltaNoCardinalityRule(Me, NewName)
        _CashedCardinalityRules = Nothing
    End Sub

    ''' <summary>
    ''' The user picks an Excel workbook; its parts are created or updated in the catalogues.
    ''' </summary>
    Private Sub ImportCatalogueFromExcel()
        If Session.ActiveUI Is Nothing Then Exit Sub
        Dim FilePath As String = Session.ActiveUI.ShowOpenFileDialog(EnvironmentPath, "", "Excel files (*.xlsx;*.xls)|*.xlsx;*.xls")
        If FilePath Is Nothing OrElse Not File.Exists(FilePath) Then Exit Sub
        Dim CatalogueImport As New VeltaNoCatalogueImportFromExcel(FilePath, Me)
    End Sub

    Private Sub CreateNewSheetSize()
        Dim SheetSizeCreator As New VeltaNoSheetSizeCreator(Me)
        Try
            If SheetSizeCreator.CreateSheetSize() Then ResetCashedValues(False)
        Finally
            ' The creator is a temporary child, never saved.
            SheetSizeCreator.DeleteObject(False, False, True, False)
        End Try
    End Sub
#End Region

End Class
