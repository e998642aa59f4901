' Gathers the session's shared state into one place: preferences, toggles, cached lookups and
' working collections. Most Boolean preferences read a named setting through GetSettingByName,
' treat only cstVeltaNoTRUE (or, for DisplayDimensionUnit, anything but cstVeltaNoFALSE) as on,
' and keep the result in a private field until a setter writes the setting and clears that cache.
' Other toggles keep no value of their own and read the Status of a ribbon item, so they read
' False until the matching item property is assigned. A few setters also push changes out:
' SuspendRefresh refreshes queries and GUIs, ShowExternalWires calls RefreshGUIs, and
' ExtensionAxisSnap resets the ribbons. Library and icon lookups go through Environment and
' DarkMode, so they follow the current environment and theme.
#Region "Imports"

Imports System.IO
Imports System.Collections.Generic
Imports System

Imports WW
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Printing
Imports WW.Cad.Model
Imports System.ComponentModel

#End Region

#Region "Shared Enumerations"

#End Region

#Region "Shared Classes"

#End Region

#Region "VeltaNoObject"

Partial Public Class VeltaNoSession
    Inherits VeltaNoObject

#Region "DragAndDrop"

    ''' <summary>
    ''' Holds the item being dragged from a grid or tree. Reading it returns Nothing, and clears
    ''' the field, once the item has lost its SourceVeltaNoObject.
    ''' </summary>
    Public Property DraggedGridItem As IVeltaNoTreeViewItem
        Get
            ' A stale item is dropped on read, so a caller that checks for Nothing never gets an
            ' item whose source object is gone.
            If _DraggedGridItem IsNot Nothing Then
                If _DraggedGridItem.SourceVeltaNoObject Is Nothing Then
                    _DraggedGridItem = Nothing
                End If
            End If
            Return _DraggedGridItem
        End Get
        Set(value As IVeltaNoTreeViewItem)
            If value Is _DraggedGridItem Then
                Exit Property
            End If
            _DraggedGridItem = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The key is looked up in whichever dictionary SystemIcons picks, so the dark or standard icon
    ''' follows DarkMode. A Dictionary indexer throws KeyNotFoundException if "VeltaNoIcon" is
    ''' missing.
    ''' </summary>
    Public Overrides ReadOnly Property IconImage As Image
        Get
            Return SystemIcons("VeltaNoIcon")
        End Get
    End Property

    ''' <summary>
    ''' Each read goes through GetEnvironment with DefaultEnvironment, so nothing is cached here.
    ''' With the default LoadIfEmpty of True, reading this property may load the environment.
    ''' </summary>
    Public Overrides ReadOnly Property Environment(Optional LoadIfEmpty As Boolean = True) As VeltaNoEnvironment
        Get
            Return GetEnvironment(DefaultEnvironment, LoadIfEmpty)
        End Get
    End Property

#Region "SystemIcons"

    ''' <summary>
    ''' Picks the icon set on every read, so switching DarkMode takes effect at the next lookup
    ''' without rebuilding either dictionary.
    ''' </summary>
    Public ReadOnly Property SystemIcons As Dictionary(Of String, Image)
        Get
            Select Case DarkMode
                Case True
                    Return _DarkModeSystemIcons
                Case Else
                    Return _SystemIcons
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Always returns the light set, whatever DarkMode is, for callers that need the standard icons
    ''' while dark mode is on.
    ''' </summary>
    Public ReadOnly Property StandardModeSystemIcons As Dictionary(Of String, Image)
        Get
            Return _SystemIcons
        End Get
    End Property


#End Region

    Private WithEvents _CurrentLibrary As VeltaNoLibrary
    ''' <summary>
    ''' The current library is stored on the environment, not in the session. The getter reads
    ''' Environment.CurrentLibrary, which goes through the Environment property with loading
    ''' allowed.
    ''' </summary>
    Public Overrides Property CurrentLibrary() As VeltaNoLibrary
        Get
            Return Environment.CurrentLibrary
        End Get
        Set(value As VeltaNoLibrary)
            ' Nothing, or the library that is already current, is ignored, so repeated assignments
            ' do not touch the environment.
            If value Is Nothing OrElse value Is CurrentLibrary Then
                Return
            End If
            ' Only a library that belongs to this session's environment is accepted. A library
            ' from another environment is ignored without an error, and CurrentLibrary stays as it
            ' was.
            If Environment Is value.Environment Then
                Environment.CurrentLibrary = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The session always reports itself valid; both optional arguments are ignored.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid(Optional ByVal FullConf As Boolean = False, Optional ByVal WithoutOverload As Boolean = False) As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The unit text is read once and cached in _CashedUnits. The getter always yields one of "mm",
    ''' "cm", "m" or "in".
    ''' </summary>
    Public ReadOnly Property Units As String
        Get
            If _CashedUnits Is Nothing Then
                Try
                    Dim tUnits As String = GetSettingByName(cstVeltaNoSettingsUnits)(True)
                    ' Normalises the stored text. For example, "in." becomes "in", while "km" or
                    ' an empty value falls back to "mm".
                    Select Case tUnits
                        Case "mm", "cm", "m", "in"
                            _CashedUnits = tUnits
                        Case "in."
                            _CashedUnits = "in"
                        Case Else
                            _CashedUnits = "mm"
                    End Select
                Catch ex As Exception
                    _CashedUnits = "mm"
                End Try
            End If
            Return _CashedUnits
        End Get
    End Property

    Public Overrides ReadOnly Property IsObjectTypeConfigurable As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Picks the user interface in priority order: first any that has focus, then any modal one,
    ''' then the first opened. For example, with three UIs where none has focus and the second is
    ''' modal, the second is returned.
    ''' </summary>
    Public ReadOnly Property ActiveUI As IVeltaNoUI
        Get
            If OpenedUIs Is Nothing Then Return Nothing
            For Each UI As IVeltaNoUI In OpenedUIs
                If UI.HasFocus = True Then Return UI
            Next
            For Each UI As IVeltaNoUI In OpenedUIs
                If UI.Modal = True Then Return UI
            Next
            ' With an empty OpenedUIs list, the result is Nothing, the same as when the list
            ' itself is Nothing.
            If OpenedUIs.Count > 0 Then Return OpenedUIs(0) Else Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' The session is the top of the hierarchy, so its path is empty. A new dictionary is returned
    ''' on each call and UpToObject is ignored.
    ''' </summary>
    Public Overrides ReadOnly Property HierarchicalPathByObjects(Optional UpToObject As VeltaNoObject = Nothing) As VeltaNoDictionary
        Get
            Return New VeltaNoDictionary ''Empty dictionary for the session object.
        End Get
    End Property

    ''' <summary>
    ''' When this is set to False, pending query results are refreshed before RefreshGUIs redraws.
    ''' When it is set to True, the queued query results are discarded.
    ''' </summary>
    Public Property SuspendRefresh As Boolean
        Get
            Return _SuspendRefresh
        End Get
        Set(value As Boolean)
            ' Assigning the same value returns early, so setting False twice does not run a second
            ' refresh.
            If _SuspendRefresh = value Then Exit Property
            _SuspendRefresh = value
            If SuspendRefresh = False Then
                VeltaNoQueryResult.RefreshPendingQueries()
                RefreshGUIs()
            Else
                ' Discarding the queue means results queued while refresh is suspended are
                ' dropped. Only those queued after it is set back to False get refreshed.
                VeltaNoQueryResult.QueryResultsToRefresh.Clear()
            End If
        End Set
    End Property

    Public ReadOnly Property SavingFolder As VeltaNoSessionSavingFolder
        Get
            Return _SavingFolder
        End Get
    End Property

    ''' <summary>
    ''' This is a plain flag with no side effects. Setting and clearing it is up to the code that
    ''' updates connections.
    ''' </summary>
    Public Property UpdateConnectionsInProgress() As Boolean
        Get
            Return _UpdateConnectionsInProgress
        End Get
        Set(value As Boolean)
            _UpdateConnectionsInProgress = value
        End Set
    End Property



    ''' <summary>
    ''' A flag marks the cache as filled. Any stored text other than cstVeltaNoTRUE reads as
    ''' False.
    ''' </summary>
    Public Property ConnectionPointsDisplay As Boolean
        Get
            ' Once the flag is set, the cached value is returned without reading the setting. The
            ' setter clears the flag so the next read reloads it.
            If _ConnectionPointsDisplayCashed = False Then
                Select Case GetSettingByName("Display connection points")(True)
                    Case cstVeltaNoTRUE
                        _CashedConnectionPointsDisplay = True
                    Case Else
                        _CashedConnectionPointsDisplay = False
                End Select
                _ConnectionPointsDisplayCashed = True
            End If
            Return _CashedConnectionPointsDisplay
        End Get
        Set(value As Boolean)
            Select Case value
                Case True
                    GetSettingByName("Display connection points")(True) = cstVeltaNoTRUE
                Case Else
                    GetSettingByName("Display connection points")(True) = cstVeltaNoFALSE
            End Select
            ' The setting is written before the flag is cleared, so the next read picks up the new
            ' text. The setter does not compare with the old value, so each assignment writes the
            ' setting.
            _ConnectionPointsDisplayCashed = False
        End Set
    End Property


    ''' <summary>
    ''' Uses the same pattern as ConnectionPointsDisplay: read once into _CashedShowAttributeNames,
    ''' and only cstVeltaNoTRUE counts as True.
    ''' </summary>
    Public Property ShowAttributeNames As Boolean
        Get
            If _ShowAttributeNamesCashed = False Then
                Select Case GetSettingByName("Show attribute names")(True)
                    Case cstVeltaNoTRUE
                        _CashedShowAttributeNames = True
                    Case Else
                        _CashedShowAttributeNames = False
                End Select
                _ShowAttributeNamesCashed = True
            End If
            Return _CashedShowAttributeNames
        End Get
        Set(value As Boolean)
            ' The cache flag is cleared before the write here, the reverse of
            ' ConnectionPointsDisplay. Either order gives a fresh read next time, because the
            ' getter reads only after both steps are done.
            _ShowAttributeNamesCashed = False
            Select Case value
                Case True
                    GetSettingByName("Show attribute names")(True) = cstVeltaNoTRUE
                Case Else
                    GetSettingByName("Show attribute names")(True) = cstVeltaNoFALSE
            End Select
        End Set
    End Property

    Public ReadOnly Property SplashScreen As IVeltaNoSplashScreen
        Get
            Return _SplashScreen
        End Get
    End Property

    ''' <summary>
    ''' Built lazily from the session's direct children that are VeltaNoCompositionRule instances,
    ''' keyed by ClassName. The getter rebuilds only when _CompositionRules is Nothing.
    ''' </summary>
    Public ReadOnly Property CompositionRules As VeltaNoDictionary
        Get
            If _CompositionRules Is Nothing Then
                _CompositionRules = New VeltaNoDictionary
                For Each VeltaNoObject As VeltaNoObject In Children.List
                    Dim tCompositionRule As VeltaNoCompositionRule = TryCast(VeltaNoObject, VeltaNoCompositionRule)
                    ' The first rule found for a ClassName wins. For example, if two children
                    ' share class "Motor", only the first in Children.List is kept, and the
                    ' duplicate is skipped rather than throwing.
                    If Not tCompositionRule Is Nothing AndAlso Not _CompositionRules.ContainsKey(tCompositionRule.ClassName) Then
                        ' The rule object is passed first and its ClassName second as the key.
                        _CompositionRules.Add(tCompositionRule, tCompositionRule.ClassName)
                    End If
                Next
            End If
            Return _CompositionRules
        End Get
    End Property

    ''' <summary>
    ''' Marks the association block currently being inserted. Assigning Nothing only clears the
    ''' field.
    ''' </summary>
    Public Property AssociationBlockBeingInserted As VeltaNoAssociationBlock
        Get
            Return _AssociationBlockBeingInserted
        End Get
        Set(value As VeltaNoAssociationBlock)
            _AssociationBlockBeingInserted = value
            ' A non-Nothing block is taken out of its top-level parent graphical object's
            ' AssociationBlockList while it is being inserted. The ContainsKey check means a block
            ' that is not in the list is left alone.
            If _AssociationBlockBeingInserted IsNot Nothing Then
                If _AssociationBlockBeingInserted.TopLevelParentGraphicalObject.AssociationBlockList.ContainsKey(_AssociationBlockBeingInserted) Then
                    _AssociationBlockBeingInserted.TopLevelParentGraphicalObject.AssociationBlockList.Remove(_AssociationBlockBeingInserted)
                End If
            End If
        End Set
    End Property

    Public Property SessionExiting As Boolean
        Get
            Return _SessionExiting
        End Get
        Set(value As Boolean)
            _SessionExiting = value
        End Set
    End Property

    Public Property LastCreatedObject As VeltaNoObject
        Get
            Return _LastCreatedObject
        End Get
        Set(value As VeltaNoObject)
            _LastCreatedObject = value
        End Set
    End Property

    Public Property ShowOrHideConnectionPointsItem As VeltaNoValueHolderRibbonItem
        Get
            Return _ShowOrHideConnectionPointsItem
        End Get
        Set(value As VeltaNoValueHolderRibbonItem)
            _ShowOrHideConnectionPointsItem = value
        End Set
    End Property

    Public Property ShowAttributeNamesItem As VeltaNoValueHolderRibbonItem
        Get
            Return _ShowAttributeNamesItem
        End Get
        Set(value As VeltaNoValueHolderRibbonItem)
            _ShowAttributeNamesItem = value
        End Set
    End Property

    Public Property ShowCableIndicatorsItem As VeltaNoRibbonItem
        Get
            Return _ShowCableIndicatorsItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _ShowCableIndicatorsItem = value
        End Set
    End Property

    Public Property EnableExtensionAxisSnapItem As VeltaNoRibbonItem
        Get
            Return _EnableExtensionAxisSnapItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _EnableExtensionAxisSnapItem = value
        End Set
    End Property

    Public Property SpaceOccupationRibbonItem As VeltaNoRibbonItem
        Get
            Return _SpaceOccupationRibbonItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _SpaceOccupationRibbonItem = value
        End Set
    End Property

    ''' <summary>
    ''' Holds no state of its own: the value is the Status of SpaceOccupationRibbonItem. Without
    ''' that item it reads False, and assignments are ignored.
    ''' </summary>
    Public Property ShowSpaceOccupation As Boolean
        Get
            If SpaceOccupationRibbonItem Is Nothing Then Return False
            Select Case SpaceOccupationRibbonItem.Status
                Case VeltaNoRibbonItem.Statuses.Active
                    Return True
                Case Else
                    Return False
            End Select
        End Get
        Set(value As Boolean)
            If SpaceOccupationRibbonItem Is Nothing Then Exit Property
            Select Case value
                Case True
                    SpaceOccupationRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
                Case Else
                    ' False maps to Inactive, so any status other than Active set elsewhere is
                    ' replaced here.
                    SpaceOccupationRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Returns the live set rather than a copy. Callers add and remove elements directly, and an
    ''' element already in the set is not added twice.
    ''' </summary>
    Public ReadOnly Property GraphicalElementsBeingMoved As HashSet(Of VeltaNoGraphicalElement)
        Get
            Return _GraphicalElementsBeingMoved
        End Get
    End Property

    ''' <summary>
    ''' Created with the session object, so Prompts is never Nothing for callers.
    ''' </summary>
    Private _Prompts As New VeltaNoPrompts
    Public ReadOnly Property Prompts As VeltaNoPrompts
        Get
            Return _Prompts
        End Get
    End Property

    ''' <summary>
    ''' Created with the session object, so Messages is never Nothing for callers.
    ''' </summary>
    Private _Messages As New VeltaNoMessages
    Public ReadOnly Property Messages As VeltaNoMessages
        Get
            Return _Messages
        End Get
    End Property

    ''' <summary>
    ''' The language is read once and cached. Only the exact text "Français" selects French;
    ''' anything else, including an empty setting, caches "English".
    ''' </summary>
    Public ReadOnly Property SoftwareLangage() As String
        Get
            If _CashedSoftwareLangage Is Nothing Then
                Select Case GetSettingByName(cstVeltaNoSettingLangage)(True)
                    Case "Français"
                        _CashedSoftwareLangage = "Français"
                    Case Else
                        _CashedSoftwareLangage = "English"
                End Select
            End If
            Return _CashedSoftwareLangage
        End Get
    End Property

    ''' <summary>
    ''' The raw setting text is read and written without caching or conversion.
    ''' </summary>
    Private Property GotItClicked As String
        Get
            Return GetSettingByName(cstVeltaNoSettingGotItClicked)(True)
        End Get
        Set(value As String)
            GetSettingByName(cstVeltaNoSettingGotItClicked)(True) = value
        End Set
    End Property

    Private _UserFunctionCallIndent As Integer
    ''' <summary>
    ''' Negative indents are stored as 0. For example, assigning -1 after a balanced decrement
    ''' leaves 0 rather than a negative depth.
    ''' </summary>
    Public Property UserFunctionCallIndent As Integer
        Get
            Return _UserFunctionCallIndent
        End Get
        Set(value As Integer)
            _UserFunctionCallIndent = value
            If _UserFunctionCallIndent < 0 Then
                _UserFunctionCallIndent = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The colour is stored as its ARGB integer in text form. For example, opaque red gives ToArgb
    ''' -65536, which is stored as "-65536". The getter relies on the implicit String-to-Integer
    ''' conversion, so non-numeric text throws InvalidCastException.
    ''' </summary>
    Public Property LastDrawingLineColor As Drawing.Color
        Get
            Return Drawing.Color.FromArgb(GetSettingByName(cstVeltaNoSettingLastDrawingLineColor)(True))
        End Get
        Set(value As Drawing.Color)
            GetSettingByName(cstVeltaNoSettingLastDrawingLineColor)(True) = value.ToArgb.ToString
        End Set
    End Property

    ''' <summary>
    ''' The width is stored as text and converted back implicitly on read, so a non-numeric stored
    ''' value throws InvalidCastException.
    ''' </summary>
    Public Property LastDrawingLineWidth As Integer
        Get
            Return GetSettingByName(cstVeltaNoSettingLastDrawingLineWidth)(True)
        End Get
        Set(value As Integer)
            GetSettingByName(cstVeltaNoSettingLastDrawingLineWidth)(True) = value.ToString
        End Set
    End Property

    Public Property LastDrawingLineStyle As String
        Get
            Return GetSettingByName(cstVeltaNoSettingLastDrawingLineStyle)(True)
        End Get
        Set(value As String)
            GetSettingByName(cstVeltaNoSettingLastDrawingLineStyle)(True) = value
        End Set
    End Property

    ''' <summary>
    ''' The ARGB text is converted the same way as LastDrawingLineColor, using the OPR potential
    ''' position colour setting.
    ''' </summary>
    Private ReadOnly Property OPRInsertionCircleColor As Drawing.Color
        Get
            Return Drawing.Color.FromArgb(GetSettingByName(cstVeltaNoSettingOPRPotentialPositionColor)(True))
        End Get
    End Property

    Private _OPRInsertionCirclePen As Drawing.Pen
    ''' <summary>
    ''' The pen is created on first read, 2 pixels wide, with the colour current at that moment.
    ''' Later changes to the colour setting do not reach a pen that already exists.
    ''' </summary>
    Public ReadOnly Property OPRInsertionCirclePen As Drawing.Pen
        Get
            If _OPRInsertionCirclePen Is Nothing Then
                _OPRInsertionCirclePen = New Drawing.Pen(OPRInsertionCircleColor, 2)
            End If
            Return _OPRInsertionCirclePen
        End Get
    End Property

    Public ReadOnly Property TopGraphicalObjectsToUpdate As VeltaNoDictionary
        Get
            Return _TopGraphicalObjectsToUpdate
        End Get
    End Property

    ''' <summary>
    ''' The getter passes False to the setting's indexer, while the setter passes True.
    ''' </summary>
    Public Property OpenedElementsOnExit As String
        Get
            Return GetSettingByName(cstVeltaNoSettingOpenedElements)(False)
        End Get
        Set(value As String)
            GetSettingByName(cstVeltaNoSettingOpenedElements)(True) = value
        End Set
    End Property

    ''' <summary>
    ''' This is not cached: each read fetches the setting and returns True only for cstVeltaNoTRUE.
    ''' </summary>
    Public Property OverrideCatalogueItemControl As Boolean
        Get
            Dim tSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingOverrideCatalogueItemControl)
            Select Case tSetting(True)
                Case cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select
        End Get
        Set(value As Boolean)
            Select Case value
                Case True
                    GetSettingByName(cstVeltaNoSettingOverrideCatalogueItemControl)(True) = cstVeltaNoTRUE
                Case Else
                    GetSettingByName(cstVeltaNoSettingOverrideCatalogueItemControl)(True) = cstVeltaNoFALSE
            End Select
        End Set
    End Property


    ''' <summary>
    ''' Reads the ribbon item of VeltaNoGlobalStuff.Session rather than of this instance. It is
    ''' False when that item is Nothing.
    ''' </summary>
    Public ReadOnly Property DisplayCableIndicators() As Boolean
        Get
            If VeltaNoGlobalStuff.Session.ShowCableIndicatorsItem Is Nothing Then
                Return False
            End If
            Select Case VeltaNoGlobalStuff.Session.ShowCableIndicatorsItem.Status
                Case VeltaNoRibbonItem.Statuses.Active
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The getter returns VeltaNoGlobalStuff.StartUpStatus, not the path last assigned. The
    ''' setter turns the path into a status text under SyncLock Me. Tests run top to bottom and
    ''' the first match wins: the default environment's EnvironmentStructure file, then quick
    ''' setup, then library loading, then a quoted file name. For example, "Motor.VeltaNoFile"
    ''' becomes "'Loading Motor'". A Nothing value throws on Trim.
    ''' </summary>
    Public Property FileBeingOpened As String
        Get
            SyncLock Me
                Return VeltaNoGlobalStuff.StartUpStatus
            End SyncLock
        End Get
        Set(value As String)
            ' Holding the lock on Me means two threads reporting opened files cannot interleave
            ' their status updates.
            SyncLock Me
                Select Case True
                    ' Both sides are trimmed and upper-cased, so the environment structure file
                    ' matches whatever its case and surrounding spaces. This case is tested before
                    ' the quick-setup and library flags, so it wins even while they are set.
                    Case value.Trim.ToUpper = (CurrentEnvironmentsPath & IO.Path.DirectorySeparatorChar & DefaultEnvironment & "\EnvironmentStructure.VeltaNoFile").Trim.ToUpper
                        VeltaNoGlobalStuff.StartUpStatus = "Loading Environment"
                    Case IsApplyingQuickSetup
                        VeltaNoGlobalStuff.StartUpStatus = "Configuring environment"
                    Case IsLoadingLibrary
                        VeltaNoGlobalStuff.StartUpStatus = "Loading Libraries"
                    Case Else
                        ' GetFileNameWithoutExtension drops both the folder and the extension. For
                        ' example, "C:\Lib\Motor.VeltaNoFile" gives "Loading Motor".
                        Dim tMessage = "Loading " & IO.Path.GetFileNameWithoutExtension(value)
                        VeltaNoGlobalStuff.StartUpStatus = "'" & tMessage & "'"
                End Select
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Only checked by FileBeingOpened, where it turns any file other than the environment
    ''' structure file into "Configuring environment".
    ''' </summary>
    Private Property IsApplyingQuickSetup As Boolean
        Get
            Return _IsApplyingQuickSetup
        End Get
        Set(value As Boolean)
            _IsApplyingQuickSetup = value
        End Set
    End Property

    ''' <summary>
    ''' Checked by FileBeingOpened after IsApplyingQuickSetup, so when both are set the status reads
    ''' "Configuring environment".
    ''' </summary>
    Public Property IsLoadingLibrary As Boolean
        Get
            Return _IsLoadingLibrary
        End Get
        Set(value As Boolean)
            _IsLoadingLibrary = value
        End Set
    End Property


    ''' <summary>
    ''' One PrintDocument lives for the whole session and is declared WithEvents, so its print
    ''' events reach this class through Handles clauses.
    ''' </summary>
    Private WithEvents _CurrentPrintDocument As New PrintDocument
    Public ReadOnly Property CurrentPrintDocument As PrintDocument
        Get
            Return _CurrentPrintDocument
        End Get
    End Property

    Public ReadOnly Property ObjectsToPrint As List(Of VeltaNoGraphicalObject)
        Get
            Return _ObjectsToPrint
        End Get
    End Property

    ''' <summary>
    ''' Undo entries are VeltaNoStack objects, while redo entries are queues of VeltaNoSnapShot, so
    ''' the two stacks hold different element types.
    ''' </summary>
    Private ReadOnly Property UndoStack As Stack(Of VeltaNoStack)
        Get
            Return _UndoStack
        End Get
    End Property

    Private ReadOnly Property RedoStack As Stack(Of Queue(Of VeltaNoSnapShot))
        Get
            Return _RedoStack
        End Get
    End Property

    Public Property UndoClicked As Boolean
        Get
            Return _UndoClicked
        End Get
        Set(value As Boolean)
            _UndoClicked = value
        End Set
    End Property

    Public Property RedoClicked As Boolean
        Get
            Return _RedoClicked
        End Get
        Set(value As Boolean)
            _RedoClicked = value
        End Set
    End Property

    ''' <summary>
    ''' A plain flag with no side effects. Whether snapshots are actually taken depends on the code
    ''' that reads it.
    ''' </summary>
    Public Property UndoSnapShotCreationEnabled As Boolean
        Get
            Return _UndoSnapShotCreationEnabled
        End Get
        Set(value As Boolean)
            _UndoSnapShotCreationEnabled = value
        End Set
    End Property

    Public Overrides ReadOnly Property ClassLabel() As String
        Get
            Return "VeltaNo Session"
        End Get
    End Property

    Private Property FormattingDefaultEnvironmentValue As Boolean
        Get
            Return _FormattingDefaultEnvironmentValue
        End Get
        Set(value As Boolean)
            _FormattingDefaultEnvironmentValue = value
        End Set
    End Property

#Region "HighLighting"

    Public Property HighLightWiredConnectionsItem As VeltaNoRibbonItem
        Get
            Return _HighLightWiredConnectionsItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _HighLightWiredConnectionsItem = value
        End Set
    End Property

    ''' <summary>
    ''' Holds no state of its own: True only when HighLightWiredConnectionsItem exists and its
    ''' Status is Active.
    ''' </summary>
    Public ReadOnly Property HighlightWiredConnections As Boolean
        Get
            If HighLightWiredConnectionsItem Is Nothing Then Return False
            Select Case HighLightWiredConnectionsItem.Status
                Case VeltaNoRibbonItem.Statuses.Active
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns -1 when there is no current view, when the view has no latest state, or when reading
    ''' the level throws, so callers can compare against -1 instead of catching exceptions.
    ''' </summary>
    Public ReadOnly Property ViewLevel As Integer
        Get
            Try
                If CurrentView Is Nothing Then Return -1
                If CurrentView.LatestViewState Is Nothing Then Return -1
                Return CurrentView.LatestViewState.ViewLevel
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property

    Public ReadOnly Property SessionID As String
        Get
            Return _SessionID
        End Get
    End Property

    Private WithEvents _CurrentView As RalraRia.VeltaNoView
    Public ReadOnly Property CurrentView As RalraRia.VeltaNoView
        Get
            Return _CurrentView
        End Get
    End Property

    ''' <summary>
    ''' Setting failures are swallowed: the getter returns an empty string and the setter does
    ''' nothing.
    ''' </summary>
    Public Property ViewerUserToken As String
        Get
            Try
                Return GetSettingByName(cstVeltaNoSettingViewerUserToken)(True)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Try
                GetSettingByName(cstVeltaNoSettingViewerUserToken)(True) = value
            Catch ex As Exception

            End Try

        End Set
    End Property

    Public Property DisplayLayoutBlockClearanceRibbonItem() As VeltaNoRibbonItem
        Get
            Return _DisplayLayoutBlockClearanceRibbonItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _DisplayLayoutBlockClearanceRibbonItem = value
        End Set
    End Property

    Public Property ShowExternalWiresRibbonItem() As VeltaNoRibbonItem
        Get
            Return _ShowExternalWiresRibbonItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _ShowExternalWiresRibbonItem = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing for DisplayLayoutBlockClearanceRibbonItem gives False. Otherwise only an Active
    ''' status gives True.
    ''' </summary>
    Public ReadOnly Property DisplayLayoutBlockClearance As Boolean
        Get
            If True = (DisplayLayoutBlockClearanceRibbonItem Is Nothing) Then Return False
            If DisplayLayoutBlockClearanceRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active Then Return True Else Return False
        End Get
    End Property

    ''' <summary>
    ''' The setting object itself is cached alongside the decoded mode. Only
    ''' cstIconCrossReferenceDisplayMode selects Icon; any other text, including an empty one,
    ''' selects Text.
    ''' </summary>
    Public Property CrossReferenceDisplayMode As CrossReferenceDisplayModes
        Get
            If _CashedCrossReferenceDisplayModeSetting Is Nothing Then
                _CashedCrossReferenceDisplayModeSetting = GetSettingByName(cstVeltaNoSettingCrossReferenceDisplayMode)
                Select Case _CashedCrossReferenceDisplayModeSetting(True)
                    Case cstIconCrossReferenceDisplayMode
                        _CashedCrossReferenceDisplayMode = CrossReferenceDisplayModes.Icon
                    Case Else
                        _CashedCrossReferenceDisplayMode = CrossReferenceDisplayModes.Text
                End Select
            End If
            Return _CashedCrossReferenceDisplayMode
        End Get
        Set(value As CrossReferenceDisplayModes)
            ' The comparison uses the mode cached at the last read, so assigning that same mode
            ' writes nothing.
            If value = _CashedCrossReferenceDisplayMode Then
                Return
            End If
            Select Case value
                Case CrossReferenceDisplayModes.Icon
                    GetSettingByName(cstVeltaNoSettingCrossReferenceDisplayMode)(True) = cstIconCrossReferenceDisplayMode
                Case Else
                    GetSettingByName(cstVeltaNoSettingCrossReferenceDisplayMode)(True) = cstTextCrossReferenceDisplayMode
            End Select
            ' Clearing the cached setting makes the next read fetch and decode the setting again,
            ' which updates _CashedCrossReferenceDisplayMode.
            _CashedCrossReferenceDisplayModeSetting = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other toggles, this one defaults to True: only an explicit cstVeltaNoFALSE
    ''' turns it off.
    ''' </summary>
    Public Property DisplayDimensionUnit As Boolean
        Get
            If _CashedDisplayDimensionUnitSetting Is Nothing Then
                _CashedDisplayDimensionUnitSetting = GetSettingByName(cstVeltaNoSettingDimensionUnitDisplay)
                Select Case _CashedDisplayDimensionUnitSetting(True)
                    Case cstVeltaNoFALSE
                        _CashedDisplayDimensionUnit = False
                    Case Else
                        _CashedDisplayDimensionUnit = True
                End Select
            End If
            Return _CashedDisplayDimensionUnit
        End Get
        Set(value As Boolean)
            ' An assignment equal to the cached value returns early. Otherwise the setting is
            ' written and the cached setting is cleared, so the next read reloads it.
            If value = _CashedDisplayDimensionUnit Then
                Return
            End If
            Select Case value
                Case True
                    GetSettingByName(cstVeltaNoSettingDimensionUnitDisplay)(True) = cstVeltaNoTRUE
                Case Else
                    GetSettingByName(cstVeltaNoSettingDimensionUnitDisplay)(True) = cstVeltaNoFALSE
            End Select
            _CashedDisplayDimensionUnitSetting = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Marks the session as the parent of root objects. It has no root above it, which is why
    ''' RootObject returns Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property IsRootObjectParent As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property RootObject() As VeltaNoObject
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same cached-setting pattern. Anything other than cstVeltaNoTRUE reads as False, and
    ''' writing clears the cache.
    ''' </summary>
    Public Property StretchConnection As Boolean
        Get
            If _CashedStretchConnectionSetting Is Nothing Then
                _CashedStretchConnectionSetting = GetSettingByName(cstVeltaNoSettingStretchConnections)
                Select Case _CashedStretchConnectionSetting(True)
                    Case cstVeltaNoTRUE
                        _CashedStretchConnection = True
                    Case Else
                        _CashedStretchConnection = False
                End Select
            End If
            Return _CashedStretchConnection
        End Get
        Set(value As Boolean)
            ' Returns early when the value equals the cached flag. Otherwise it writes
            ' cstVeltaNoTRUE or cstVeltaNoFALSE and clears the cached setting.
            If value = _CashedStretchConnection Then
                Return
            End If
            Select Case value
                Case True
                    GetSettingByName(cstVeltaNoSettingStretchConnections)(True) = cstVeltaNoTRUE
                Case Else
                    GetSettingByName(cstVeltaNoSettingStretchConnections)(True) = cstVeltaNoFALSE
            End Select
            _CashedStretchConnectionSetting = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Same cached-setting pattern. Only cstVeltaNoTRUE enables monochrome printing.
    ''' </summary>
    Public Property PrintToMonochrome As Boolean
        Get
            If _CashedPrintToMonochromeSetting Is Nothing Then
                _CashedPrintToMonochromeSetting = GetSettingByName(cstVeltaNoSettingPrintInMonochrome)
                Select Case _CashedPrintToMonochromeSetting(True)
                    Case cstVeltaNoTRUE
                        _CashedPrintToMonochrome = True
                    Case Else
                        _CashedPrintToMonochrome = False
                End Select
            End If
            Return _CashedPrintToMonochrome
        End Get
        Set(value As Boolean)
            ' Returns early when the value equals the cached flag. Otherwise the next read fetches
            ' the setting again after the write.
            If value = _CashedPrintToMonochrome Then
                Return
            End If
            Select Case value
                Case True
                    GetSettingByName(cstVeltaNoSettingPrintInMonochrome)(True) = cstVeltaNoTRUE
                Case Else
                    GetSettingByName(cstVeltaNoSettingPrintInMonochrome)(True) = cstVeltaNoFALSE
            End Select
            _CashedPrintToMonochromeSetting = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Printing state comes only from the contents of ObjectsToPrint: a non-empty list means
    ''' printing, and an empty list or Nothing means not printing.
    ''' </summary>
    Public ReadOnly Property IsPrinting As Boolean
        Get
            If ObjectsToPrint IsNot Nothing AndAlso ObjectsToPrint.Count > 0 Then Return True Else Return False
        End Get
    End Property

#Region "DialogBoxes"

    Public Property LastOpenedFileFolder As String
        Get
            ' Unlike the indexer-based properties, this reads through GetValue with the session as
            ' the first argument.
            Dim tResult As String = GetSettingByName(cstVeltaNoSettingLastOpenedFileFolder).GetValue(Me, True)
            ' A blank stored folder falls back to the catalogue path of the environment's
            ' "Project" class. If there is no such class, the blank text is returned as it is.
            If tResult.Trim = "" Then
                Dim tProjectClass As VeltaNoClass = Environment.GetClassByName("Project")
                If Not tProjectClass Is Nothing Then
                    tResult = tProjectClass.Catalogue.Path
                End If
            End If
            Return tResult
        End Get
        Set(value As String)
            ' The folder is written through SetValue with the session as owner. No cache is kept,
            ' so the next read sees it at once.
            GetSettingByName(cstVeltaNoSettingLastOpenedFileFolder).SetValue(Me, value, True, False)
        End Set
    End Property

#End Region

    Public Property ShowExternalWires As Boolean
        Get
            ' Below view level 2 the result is False whatever the setting says. For example, at
            ' level 1 it reads False even when the setting holds cstVeltaNoTRUE. The cache is
            ' consulted only from level 2 up.
            If CurrentView.LatestViewState.ViewLevel < 2 Then Return False
            If _CashedShowExternalWiresSetting Is Nothing Then
                _CashedShowExternalWiresSetting = GetSettingByName(cstVeltaNoSettingShowExternalWires)
                Select Case _CashedShowExternalWiresSetting(True)
                    Case cstVeltaNoTRUE
                        _CashedShowExternalWires = True
                    Case Else
                        _CashedShowExternalWires = False
                End Select
            End If
            Return _CashedShowExternalWires
        End Get
        Set(value As Boolean)
            ' The setter still writes the setting at any view level, so the stored choice applies
            ' again once the view level reaches 2.
            If value = _CashedShowExternalWires Then
                Return
            End If
            Select Case value
                Case True
                    GetSettingByName(cstVeltaNoSettingShowExternalWires)(True) = cstVeltaNoTRUE
                Case Else
                    GetSettingByName(cstVeltaNoSettingShowExternalWires)(True) = cstVeltaNoFALSE
            End Select
            _CashedShowExternalWiresSetting = Nothing
            ' The GUIs are redrawn at once so wires appear or vanish without waiting for another
            ' refresh.
            RefreshGUIs()
        End Set
    End Property

#Region "ExtensionAxisSnap"
    ''' <summary>
    ''' Uses the same cached-setting pattern: only cstVeltaNoTRUE reads as True, and the setting
    ''' object is cached until a change.
    ''' </summary>
    Public Property ExtensionAxisSnap As Boolean
        Get
            If _CashedExtensionAxisSnapSetting Is Nothing Then
                _CashedExtensionAxisSnapSetting = GetSettingByName(cstVeltaNoSettingExtensionAxisSnap)
                Select Case _CashedExtensionAxisSnapSetting(True)
                    Case cstVeltaNoTRUE
                        _CashedExtensionAxisSnap = True
                    Case Else
                        _CashedExtensionAxisSnap = False
                End Select
            End If
            Return _CashedExtensionAxisSnap
        End Get
        Set(value As Boolean)
            If value = _CashedExtensionAxisSnap Then
                Return
            End If
            Select Case value
                Case True
                    GetSettingByName(cstVeltaNoSettingExtensionAxisSnap)(True) = cstVeltaNoTRUE
                Case Else
                    GetSettingByName(cstVeltaNoSettingExtensionAxisSnap)(True) = cstVeltaNoFALSE
            End Select
            _CashedExtensionAxisSnapSetting = Nothing
            ' Resets the ribbons on the open UIs after the write, so ribbon items show the new
            ' snap state.
            ResetRibbonOnUIs()
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns the live dictionary, not a copy, so entries added by callers are seen by whatever
    ''' processes it.
    ''' </summary>
    Public ReadOnly Property ClassesToUpdateInUI() As VeltaNoDictionary
        Get
            Return _ClassesToUpdateInUI
        End Get
    End Property


#Region "Usings"


    ''' <summary>
    ''' Shared, so one flag covers every session in the process: once it is set, no session shows
    ''' the licence message again until it is cleared.
    ''' </summary>
    Public Shared Property LicenceMessageDisplayed As Boolean
        Get
            Return _LicenceMessageDisplayed
        End Get
        Set(value As Boolean)
            _LicenceMessageDisplayed = value
        End Set
    End Property

    ''' <summary>
    ''' No caching: each read fetches the setting, so a value written elsewhere is seen at once.
    ''' </summary>
    Public ReadOnly Property InstallationID As String
        Get
            Return GetSettingByName(cstVeltaNoSettingInstallationID)(True)
        End Get
    End Property

    ''' <summary>
    ''' True only when the setting holds exactly cstVeltaNoTRUE.
    ''' </summary>
    Public ReadOnly Property FirstStartUp As Boolean
        Get
            Select Case GetSettingByName(cstVeltaNoSettingFirstStartUp)(True)
                Case cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

#End Region


End Class

#End Region

#Region "Private Classes"

#End Region
