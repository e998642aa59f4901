' Creates a new environment on disk. The public constructor builds the structure file path and
' calls CreateEnvironement, which checks the parent folder, asks for a name if it is blank, and
' confirms an overwrite. It then detaches any same-named environment from the session, deletes and
' recreates the folder, saves the structure file, and adds icon and image subfolders. A refusal or
' failure sets the creation error flag, and the constructor then removes the object from its
' parent.
Imports WW.Cad.Model
Imports RalraRia
Imports System.IO

<Serializable()> Public Class VeltaNoEnvironment
    Inherits VeltaNoObject

#Region "Shared fields"

    Private Shared _EnvironmentLoading As Boolean = False

#End Region

#Region "Instance fields"

    Private _StandardIcons As New Dictionary(Of String, Image)
    Private _DarkModeIcons As New Dictionary(Of String, Image)
    Private _CashedLibraries As SortedDictionary(Of String, VeltaNoLibrary) = Nothing
    Private _EnvironmentElementsByID As VeltaNoDictionary = Nothing
    Private _GridStepCashed As Boolean = False
    Private _SubGridDeviderCashed As Boolean = False
    Private _CashedMultiPhaseSpacing As Integer = 2
    Private _MultiPhaseSpacingCashed As Boolean = False
    Private _CashedNativeQueries As New Dictionary(Of String, Dictionary(Of String, VeltaNoExplorerQuery))
    Private _ValidatingClassStructure As Boolean = False
    Private _NumberingOrientationInSheetsCashed As Boolean = False
    Private _IDCorrepdondencies As Dictionary(Of String, String) = Nothing
    Private _CashedClassList As SortedList(Of String, VeltaNoClass) = Nothing

#End Region

#Region "Constructors"

    'Blank constructor used for cloning
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' When FromDerivedClass is True, the parent's child-added event is not raised here.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal EnvName As String, ByVal EnvironmentPath As String, Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal Overwrite As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, IsSystem, [ReadOnly], True, Nothing, False, "")
        ' FilePath is built from the EnvName argument before CreateEnvironement runs, so a name
        ' typed in later at the prompt does not change it.
        FilePath = EnvironmentPath & Path.DirectorySeparatorChar & EnvName & VeltaNoObject.cstEnvironmentStructureFileName
        CreateEnvironement(EnvName, EnvironmentPath, Overwrite)
        ' CreationError comes from CreateEnvironement; the remaining steps below still run after
        ' the removal.
        If CreationError Then Me.Parent.RemoveChild(Me, True)
        If Not Session Is Nothing Then Session.LastCreatedObject = Me
        FlagCurrentVersionUsed()
        If Not FromDerivedClass Then
            If Not Me.Parent Is Nothing Then Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    ''' <summary>
    ''' Each early exit here stops creation; the paths that also set _CreationError lead the
    ''' constructor to drop this object.
    ''' </summary>
    Private Sub CreateEnvironement(ByVal EnvName As String, ByVal ParentDirectory As String, Optional ByVal Overwrite As Boolean = False)
        'Verify to ensure that the parent directory exists
        If Not IO.Directory.Exists(ParentDirectory) Then
            Session.ShowMessage("The environment path does not exist.  Can't create environment.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            _CreationError = True
            Exit Sub
        End If
        'Prompt the user for an environment name if necessary
        If EnvName.Trim = "" Then
            EnvName = InputBox("Please enter a name for the environment to create:", "VeltaNo")
            ' InputBox returns an empty string on Cancel as well, so cancelling aborts creation.
            If EnvName = "" Then _CreationError = True : Exit Sub
        End If
        'Verify if the environment directory already exists
        If IO.Directory.Exists(ParentDirectory & Path.DirectorySeparatorChar & EnvName) Then
            ' With Overwrite set to True, an existing folder is replaced without asking.
            If Not Overwrite Then
                If Session.ShowMessage("The directory named " & EnvName & " already exists.  Do you wish to overwrite it?", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then _
                    _CreationError = True : Exit Sub
            End If
        End If
        ' The session's environment list is keyed by name, so a different environment with this
        ' name is detached from the parent before its folder is wiped.
        If Session.Environments.ContainsKey(EnvName) Then
            Dim ExistingEnvironment As VeltaNoEnvironment = Session.Environments.Item(EnvName)
            If Not ExistingEnvironment Is Me Then
                ExistingEnvironment.RemoveParent(Parent, True)
            End If
        End If
        'Delete the environment directory and all its sub directories if it alread exists
        Try
            ' The recursive delete removes all files and subfolders of the old environment.
            If IO.Directory.Exists(ParentDirectory & Path.DirectorySeparatorChar & EnvName) Then _
                IO.Directory.Delete(ParentDirectory & Path.DirectorySeparatorChar & EnvName, True)
        Catch ex As Exception
            ' A failed delete is reported; answering No flags a creation error.
            If Session.ShowMessage("The directory named " & EnvName & " could not be deleted. <br><br>Error detail:" & ex.Message, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then _
                _CreationError = True : Exit Sub
        End Try
        'Create the environment directory
        IO.Directory.CreateDirectory(ParentDirectory & Path.DirectorySeparatorChar & EnvName)
        ' System settings and the class structure are prepared before the first save so the
        ' structure file contains them.
        DefineSystemSettings()
        ValidateClassStructure()
        ' If this first save to the explicit path fails, the method returns without creating the
        ' subfolders, loading icons or saving again.
        If Not Save(ParentDirectory & Path.DirectorySeparatorChar & EnvName & cstEnvironmentStructureFileName, True, False, False, False, False) Then Exit Sub
        CreateEnvStructure()
        LoadIcons()
        ' A second save runs after the folder structure exists and the icons are loaded.
        Save()
    End Sub

    ''' <summary>
    ''' With no argument, the object's own EnvironmentPath is used, and the folder constants are
    ''' appended to it directly.
    ''' </summary>
    Private Sub CreateEnvStructure(Optional ByVal EnvironmentPath As String = Nothing)
        If EnvironmentPath Is Nothing Then EnvironmentPath = Me.EnvironmentPath
        ' CreateDirectory does nothing for a folder that already exists, so calling this again on
        ' an existing environment is harmless.
        IO.Directory.CreateDirectory(EnvironmentPath & cstIconsPath)
        IO.Directory.CreateDirectory(EnvironmentPath & cstImagesPath)
    End Sub

#End Region

End Class
