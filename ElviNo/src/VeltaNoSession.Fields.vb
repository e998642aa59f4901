
''' <summary>
''' The backing fields the other pieces of the session read and write, and the members the
''' start-up program calls.
''' </summary>
Partial Public Class VeltaNoSession

#Region "Backing fields"
    <NonSerialized()> Private _SessionID As String = Guid.NewGuid.ToString()
    <NonSerialized()> Private _SessionInitialised As Boolean
    <NonSerialized()> Private _SessionExiting As Boolean
    <NonSerialized()> Private _SplashScreen As IVeltaNoSplashScreen
    <NonSerialized()> Private _ClipBoard As VeltaNoClipBoard
    <NonSerialized()> Private _SavingFolder As VeltaNoSessionSavingFolder
    <NonSerialized()> Private _DefaultQuery As VeltaNoExplorerQuery
    <NonSerialized()> Private _OpenedUIs As New List(Of IVeltaNoUI)
    <NonSerialized()> Private _ToolTipsManager As VeltaNoTooTipsManager = New VeltaNoTooTipsManager(Me)
    <NonSerialized()> Private _ToolTipForm As IVeltaNoToolTipForm
    <NonSerialized()> Private _PrivateFonts As VeltaNoPrivateFonts
    <NonSerialized()> Private _SystemIcons As Dictionary(Of String, Image)
    <NonSerialized()> Private _DarkModeSystemIcons As Dictionary(Of String, Image)
    <NonSerialized()> Private _CashedEnvironments As Dictionary(Of String, VeltaNoEnvironment)
    <NonSerialized()> Private _CashedCurrentEnvironmentPath As String
    <NonSerialized()> Private _CompositionRules As VeltaNoDictionary
    <NonSerialized()> Private _ClassesToUpdateInUI As New VeltaNoDictionary
    <NonSerialized()> Private _TopGraphicalObjectsToUpdate As New VeltaNoDictionary
    <NonSerialized()> Private _ObjectsToPrint As New List(Of VeltaNoGraphicalObject)
    <NonSerialized()> Private _DraggedGridItem As IVeltaNoTreeViewItem
    <NonSerialized()> Private _AssociationBlockBeingInserted As VeltaNoAssociationBlock
    <NonSerialized()> Private _LastCreatedObject As VeltaNoObject
    <NonSerialized()> Private _SuspendRefresh As Boolean
    <NonSerialized()> Private _UpdateConnectionsInProgress As Boolean
    <NonSerialized()> Private _IsApplyingQuickSetup As Boolean
    <NonSerialized()> Private _IsLoadingLibrary As Boolean
    <NonSerialized()> Private _FormattingDefaultEnvironmentValue As Boolean

    ' Undo and redo: one VeltaNoStack of snapshots per user action, one queue per undone action.
    <NonSerialized()> Private _UndoStack As New Stack(Of VeltaNoStack)
    <NonSerialized()> Private _RedoStack As New Stack(Of Queue(Of VeltaNoSnapShot))
    ' Exists from the start: InitialiseSession clears it before the first one is pushed.
    <NonSerialized()> Private _CurrentUndoDataStack As New VeltaNoStack
    <NonSerialized()> Private _CurrentRedoDataQueue As Queue(Of VeltaNoSnapShot)
    <NonSerialized()> Private _UndoClicked As Boolean
    <NonSerialized()> Private _RedoClicked As Boolean
    ' Callers switch it off around bulk work and back on afterwards, so it starts on.
    <NonSerialized()> Private _UndoSnapShotCreationEnabled As Boolean = True

    ' Ribbon items the session keeps to read or set their status.
    <NonSerialized()> Private _ShowOrHideConnectionPointsItem As VeltaNoValueHolderRibbonItem
    <NonSerialized()> Private _ShowAttributeNamesItem As VeltaNoValueHolderRibbonItem
    <NonSerialized()> Private _ShowCableIndicatorsItem As VeltaNoRibbonItem
    <NonSerialized()> Private _EnableExtensionAxisSnapItem As VeltaNoRibbonItem
    <NonSerialized()> Private _SpaceOccupationRibbonItem As VeltaNoRibbonItem
    <NonSerialized()> Private _HighLightWiredConnectionsItem As VeltaNoRibbonItem
    <NonSerialized()> Private _DisplayLayoutBlockClearanceRibbonItem As VeltaNoRibbonItem
    <NonSerialized()> Private _ShowExternalWiresRibbonItem As VeltaNoRibbonItem

    ' Cached setting values; Nothing (or a False "...Cashed" flag) means "read the setting again".
    <NonSerialized()> Private _CashedUnits As String
    <NonSerialized()> Private _CashedSoftwareLangage As String
    <NonSerialized()> Private _CashedKeyboardShortcutsSetting As VeltaNoSetting
    <NonSerialized()> Private _ConnectionPointsDisplayCashed As Boolean
    <NonSerialized()> Private _CashedConnectionPointsDisplay As Boolean
    <NonSerialized()> Private _ShowAttributeNamesCashed As Boolean
    <NonSerialized()> Private _CashedShowAttributeNames As Boolean
    <NonSerialized()> Private _CashedCrossReferenceDisplayModeSetting As VeltaNoSetting
    <NonSerialized()> Private _CashedCrossReferenceDisplayMode As CrossReferenceDisplayModes
    <NonSerialized()> Private _CashedDisplayDimensionUnitSetting As VeltaNoSetting
    <NonSerialized()> Private _CashedDisplayDimensionUnit As Boolean
    <NonSerialized()> Private _CashedStretchConnectionSetting As VeltaNoSetting
    <NonSerialized()> Private _CashedStretchConnection As Boolean
    <NonSerialized()> Private _CashedPrintToMonochromeSetting As VeltaNoSetting
    <NonSerialized()> Private _CashedPrintToMonochrome As Boolean
    <NonSerialized()> Private _CashedShowExternalWiresSetting As VeltaNoSetting
    <NonSerialized()> Private _CashedShowExternalWires As Boolean
    <NonSerialized()> Private _CashedExtensionAxisSnapSetting As VeltaNoSetting
    <NonSerialized()> Private _CashedExtensionAxisSnap As Boolean
    <NonSerialized()> Private _CashedOptionTreeViewDisplayed As Boolean
#End Region

    <NonSerialized()> Private _CollaborativeWorkManager As VeltaNoCollaborativeWorkManager

    ''' <summary>
    ''' Nothing unless the current environment is in enhanced multi-user mode.
    ''' </summary>
    Public ReadOnly Property CollaborativeWorkManager As VeltaNoCollaborativeWorkManager
        Get
            Dim CurrentEnvironment As VeltaNoEnvironment = Environment(False)
            If CurrentEnvironment Is Nothing OrElse Not CurrentEnvironment.EnhancedMultiUser Then Return Nothing
            If _CollaborativeWorkManager Is Nothing Then _CollaborativeWorkManager = New VeltaNoCollaborativeWorkManager(Me, CurrentEnvironment.CollaborationFolderPath)
            Return _CollaborativeWorkManager
        End Get
    End Property

    Public Sub RefreshCollaborativeInfo()
        If CollaborativeWorkManager IsNot Nothing Then CollaborativeWorkManager.Refresh()
    End Sub

    ''' <summary>
    ''' When set, copied configurations point at the copies of the options they name instead of
    ''' the original options (VeltaNoConfigurationCarrier.LoadFromConfigurationCarrier). Nothing in
    ''' the program sets it yet, so references are kept as they are.
    ''' </summary>
    Public Shared Property TargetsOptionReferenceAtContentLevel As Boolean

    ''' <summary>
    ''' True while the start-up program explores the top objects right after the editor is built,
    ''' so that they are not explored twice.
    ''' </summary>
    Public Shared Property ApplicationInitialising As Boolean

    ''' <summary>
    ''' Asks for the environments folder. The start-up program calls it with False when the user
    ''' already chose to change the folder, so the warning is left out.
    ''' </summary>
    Public Sub AskForDefaultEnvironmentsPath(ShowWarning As Boolean)
        If ShowWarning Then
            AskForDefaultEnvironmentsPath()
            Exit Sub
        End If
        ModifyingEnvironmentPathsOnStartup = True
        CurrentEnvironmentsPath = BrowseForFolder("", "", True)
        ModifyingEnvironmentPathsOnStartup = False
    End Sub

End Class
