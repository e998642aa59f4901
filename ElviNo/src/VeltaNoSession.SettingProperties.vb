' Exposes a VeltaNoSession's preferences as typed properties over named VeltaNoSetting entries,
' each found with GetSettingByName and read or written as text through the setting's True index.
' Booleans are stored as cstVeltaNoTRUE or cstVeltaNoFALSE, enums as their ToString names and
' colors as ARGB integers, and missing or unparsable values fall back to fixed defaults. Many
' getters cache either the setting object, where Nothing means "load on next read", or a value
' plus a loaded flag. The matching setters write the setting and then clear that cache so the next
' read reloads it. The rest is per-session runtime state, some of it shared across sessions, and
' lookups over OpenedUIs.
Imports System.Runtime.CompilerServices
Imports System.Reflection

Partial Public Class VeltaNoSession
    Inherits ElviNo.VeltaNoObject

#Region "Definitions"
    ''' <summary>
    ''' Underlying values are None = 0, ShowMainGrid = 1 and ShowSubGrid = 2. MainGridOnly and
    ''' SubGridOlny are aliases that share values 1 and 2, so they compare equal to ShowMainGrid and
    ''' ShowSubGrid and the properties below treat them the same way.
    ''' </summary>
    Public Enum GridDisplayStatuses
        None
        ShowMainGrid
        ShowSubGrid
        MainGridOnly = ShowMainGrid
        SubGridOlny = ShowSubGrid
    End Enum
#End Region

#Region "Old Variables"
    ''' <summary>
    ''' Every field in this region is marked NonSerialized, so serializing the session leaves them
    ''' out. They are runtime flags, handles and caches, and most of the caches are refilled from
    ''' settings by the properties below.
    ''' </summary>
    <NonSerialized()> Private _UnhandledExceptionOccured As Boolean

    <NonSerialized()> Private _MoveFromKeyPress As Boolean

    ''' <summary>
    ''' Shared, so one value is seen by every session instance in the process, read and written
    ''' through DataStructureChanged.
    ''' </summary>
    <NonSerialized()> Private Shared _DataStructureChanged As Boolean

    ''' <summary>
    ''' This is the value-plus-flag cache. _ShowToolTipsCashed tells whether _CashedShowToolTips
    ''' holds a loaded value, and the ShowToolTips setter resets the flag so the next read goes back
    ''' to the setting.
    ''' </summary>
    <NonSerialized()> Private _CashedShowToolTips As Boolean
    <NonSerialized()> Private _ShowToolTipsCashed As Boolean

    ''' <summary>
    ''' This is the setting-object cache. While the VeltaNoSetting field is Nothing, the getter
    ''' looks the setting up and derives the Boolean beside it. Setters that set the field back to
    ''' Nothing force that reload.
    ''' </summary>
    <NonSerialized()> Private _CashedShowRedundantCrossReferencesSetting As VeltaNoSetting
    <NonSerialized()> Private _CashedShowRedundantCrossReferences As Boolean

    <NonSerialized()> Private _CashedForceGraphicalObjectsDisplaySetting As VeltaNoSetting
    <NonSerialized()> Private _CashedForceGraphicalObjectsDisplay As Boolean

    <NonSerialized()> Private _CashedCSVDelimiterSetting As VeltaNoSetting
    <NonSerialized()> Private _CashedCSVDelimiter As String

    <NonSerialized()> Private _CashedAutoRotateSymbolSetting As VeltaNoSetting
    <NonSerialized()> Private _CashedAutoRotateSymbol As Boolean

    ''' <summary>
    ''' These three start as Nothing and are only stored and returned by their properties below.
    ''' Nothing in this file interprets them.
    ''' </summary>
    <NonSerialized()> Private _ListViewBeingInserted As VeltaNoInterfaces.IVeltaNoGridRowExecutedQuery = Nothing
    <NonSerialized()> Private _InstantViewBeingInserted As VeltaNoInterfaces.IVeltaNoGridRowExecutedQuery = Nothing
    <NonSerialized()> Private _SelectedListBlockColumnResizeHandle As VeltaNoListBlockColumnResizeHandle = Nothing

    ''' <summary>
    ''' These two cache only the setting objects. The text value is read from the cached object on
    ''' every access.
    ''' </summary>
    <NonSerialized()> Private _CashedLastLevelCheckDateSetting As VeltaNoSetting
    <NonSerialized()> Private _CashedLastLevelCheckValueSetting As VeltaNoSetting

    ''' <summary>
    ''' Created with the instance and handed out as this same dictionary by LoggedFunctionCalls, so
    ''' callers update the session's own counts.
    ''' </summary>
    <NonSerialized()> Private _LoggedFunctionCalls As New Dictionary(Of String, Integer)

    <NonSerialized()> Private _CashedShowHiddenCataloguePartsSetting As VeltaNoSetting
    <NonSerialized()> Private _CashedShowHiddenCatalogueParts As Boolean

    <NonSerialized()> Private _CashedShowTerminalForcedNCSetting As VeltaNoSetting
    <NonSerialized()> Private _CashedShowTerminalForcedNC As Boolean

    <NonSerialized()> Private _PrintForPrintPreview As Boolean

    ''' <summary>
    ''' Shared across sessions. This file only reads it, through the Version property.
    ''' </summary>
    <NonSerialized()> Private Shared _Version As String

    ''' <summary>
    ''' A Windows Forms timer created together with the session. WithEvents lets handlers declared
    ''' with Handles receive its Tick events, and AutoSaveTimer exposes it only inside the class.
    ''' </summary>
    <NonSerialized()> Private WithEvents _AutoSaveTimer As New Windows.Forms.Timer

    ''' <summary>
    ''' _CashedTestDataExportAllowed is the loaded flag for _TestDataExportAllowed. Nothing in this
    ''' file resets it, so the setting is read at most once per session.
    ''' </summary>
    <NonSerialized()> Private _TestDataExportAllowed As Boolean
    <NonSerialized()> Private _CashedTestDataExportAllowed As Boolean

    <NonSerialized()> Private _CashedDarkModeSetting As VeltaNoSetting
    <NonSerialized()> Private _CashedDarkMode As Boolean

#End Region

#Region "Contructors And Destructors"
#End Region

#Region "Properties"
    ''' <summary>
    ''' The font collection is built lazily on first access and reused after that. First it checks
    ''' that both font files sit in the application directory, and if one is missing it shows an
    ''' error and calls Raise_SessionExit. It then creates VeltaNoPrivateFonts and adds the two
    ''' files from that directory.
    ''' </summary>
    Public ReadOnly Property PrivateFonts As VeltaNoPrivateFonts
        Get
            If _PrivateFonts Is Nothing Then
                'Verify files are present
                Dim OneOrMoreFileMissing As Boolean = False

                ' Select Case True runs only the first case whose condition is True. If
                ' Eurosti.ttf is missing, the second check is never evaluated, and a single flag
                ' is enough to record that at least one file is absent.
                Select Case True
                    Case Not System.IO.File.Exists(My.Application.Info.DirectoryPath + IO.Path.DirectorySeparatorChar + "Eurosti.ttf")
                        OneOrMoreFileMissing = True
                    Case Not System.IO.File.Exists(My.Application.Info.DirectoryPath + IO.Path.DirectorySeparatorChar + "Eurostib.ttf")
                        OneOrMoreFileMissing = True
                End Select

                If OneOrMoreFileMissing = True Then
                    ShowMessage("ERROR: It seems a system file is missing from the VeltaNo Program Files folder." & vbCrLf & vbCrLf &
                                "Please reinstall VeltaNo to fix this issue." & vbCrLf & vbCrLf &
                                "(If the error happens again, temporarily disable your anti-virus before reinstalling VeltaNo.)", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)

                    Call Raise_SessionExit(False, "")
                End If
                _PrivateFonts = New VeltaNoPrivateFonts()
                _PrivateFonts.AddFontFile(My.Application.Info.DirectoryPath + IO.Path.DirectorySeparatorChar + "Eurosti.ttf")
                _PrivateFonts.AddFontFile(My.Application.Info.DirectoryPath + IO.Path.DirectorySeparatorChar + "Eurostib.ttf")
            End If

            Return _PrivateFonts
        End Get
    End Property

    ''' <summary>
    ''' Only the exact text cstVeltaNoTRUE counts as allowed, and any other value, including empty,
    ''' gives False. The loaded flag is never cleared here, so a later change to the setting is not
    ''' seen by this session.
    ''' </summary>
    Public ReadOnly Property TestDataExportAllowed As Boolean
        Get
            If _CashedTestDataExportAllowed = False Then
                Dim ConfigValue As String = GetSettingByName(cstVeltaNoSettingTestDataExportAllowed)(True)
                If ConfigValue = cstVeltaNoTRUE Then
                    _TestDataExportAllowed = True
                Else
                    _TestDataExportAllowed = False
                End If
                _CashedTestDataExportAllowed = True
            End If

            Return _TestDataExportAllowed
        End Get
    End Property

    Private ReadOnly Property AutoSaveTimer As Windows.Forms.Timer
        Get
            Return _AutoSaveTimer
        End Get
    End Property

    ''' <summary>
    ''' There is no caching here: each call looks the setting up again, so a change is seen
    ''' immediately. The setting must exist, because the lookup result is indexed without a Nothing
    ''' check.
    ''' </summary>
    Public ReadOnly Property ShouldAutoSave As Boolean
        Get
            Dim CurrentSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingAutoSave)
            Dim CurrentSettingValue As String = CurrentSetting(True)

            If CurrentSettingValue = cstVeltaNoTRUE Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shared flag: setting it through one session changes what every other session reads.
    ''' </summary>
    Public Shared Property DataStructureChanged As Boolean
        Get
            Return _DataStructureChanged
        End Get
        Set(value As Boolean)
            _DataStructureChanged = value
        End Set
    End Property

    Public Property UnhandledExceptionOccured As Boolean
        Get
            Return _UnhandledExceptionOccured
        End Get
        Set(value As Boolean)
            _UnhandledExceptionOccured = value
        End Set
    End Property

    Public Property MoveFromKeyPress As Boolean
        Get
            Return _MoveFromKeyPress
        End Get
        Set(value As Boolean)
            _MoveFromKeyPress = value
        End Set
    End Property
    ''' <summary>
    ''' Loaded once and then served from the cache. No setter or reset exists in this file, so the
    ''' value is fixed for the session's lifetime. Any text other than cstVeltaNoTRUE gives False.
    ''' </summary>
    Public ReadOnly Property ShowRedundantCrossReferences As Boolean
        Get
            If _CashedShowRedundantCrossReferencesSetting Is Nothing Then
                _CashedShowRedundantCrossReferencesSetting = GetSettingByName(cstVeltaNoSettingShowRedundantCrossReferences)
                Dim CurrentSettingValue As String = _CashedShowRedundantCrossReferencesSetting(True)

                If CurrentSettingValue = cstVeltaNoTRUE Then
                    _CashedShowRedundantCrossReferences = True
                Else
                    _CashedShowRedundantCrossReferences = False
                End If
            End If

            Return _CashedShowRedundantCrossReferences
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored text unchanged and unvalidated. It is cached after the first read and
    ''' never reloaded here.
    ''' </summary>
    Public ReadOnly Property CSVDelimiter As String
        Get
            If _CashedCSVDelimiterSetting Is Nothing Then
                _CashedCSVDelimiterSetting = GetSettingByName(cstVeltaNoSettingCSVDelimiter)
                _CashedCSVDelimiter = _CashedCSVDelimiterSetting(True)
            End If
            Return _CashedCSVDelimiter
        End Get
    End Property

    ''' <summary>
    ''' Read-write Boolean that uses the setting-object cache. The getter fills
    ''' _CashedAutoRotateSymbol on first read, and the setter invalidates it.
    ''' </summary>
    Public Property AutoRotateSymbol As Boolean
        Get
            If _CashedAutoRotateSymbolSetting Is Nothing Then
                _CashedAutoRotateSymbolSetting = GetSettingByName(cstVeltaNoSettingAutoRotateSymbol)
                Dim CurrentSettingValue As String = _CashedAutoRotateSymbolSetting(True)

                If CurrentSettingValue = cstVeltaNoTRUE Then
                    _CashedAutoRotateSymbol = True
                Else
                    _CashedAutoRotateSymbol = False
                End If
            End If

            Return _CashedAutoRotateSymbol
        End Get
        Set(value As Boolean)
            ' Reading AutoRotateSymbol here loads the cache first if needed. An unchanged value
            ' skips both the write and the invalidation.
            If value <> AutoRotateSymbol Then
                Select Case value
                    Case True
                        GetSettingByName(cstVeltaNoSettingAutoRotateSymbol)(True) = cstVeltaNoTRUE
                    Case Else
                        GetSettingByName(cstVeltaNoSettingAutoRotateSymbol)(True) = cstVeltaNoFALSE
                End Select

                ' Clearing the cached setting makes the next get reread the stored text. For
                ' example, with the cache holding False, setting True writes cstVeltaNoTRUE,
                ' clears the field, and the next get reads and returns True.
                _CashedAutoRotateSymbolSetting = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns True when VeltaNoIO.VersionIsOlderThan, called with False as its third argument,
    ''' judges the running assembly's version (My.Application.Info.Version as text) older than
    ''' VersionToCompareTo.
    ''' </summary>
    Public Overrides ReadOnly Property ShouldUpgrade(VersionToCompareTo As String) As Boolean
        Get
            If VeltaNoIO.VersionIsOlderThan(My.Application.Info.Version.ToString, VersionToCompareTo, False) Then
                Return True
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' An uncached pass-through: each get and set looks the setting up and reads or writes its text
    ''' directly.
    ''' </summary>
    Public Property LatestVersionDownloadDecline As String
        Get
            Dim CurrentSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingLatestVersionDownloadDecline)
            Return CurrentSetting(True)
        End Get
        Set(value As String)
            Dim CurrentSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingLatestVersionDownloadDecline)
            CurrentSetting(True) = value
        End Set
    End Property

    Public ReadOnly Property StarterAppVersion As String

    ''' <summary>
    ''' The enum is stored as the name text from ToString. When read back, only the SnapToMainGrid
    ''' and SnapToSubGrid names map to those values, and empty or unknown text becomes None. The
    ''' setter writes None's name for every other input.
    ''' </summary>
    Public Property DefaultSnapStatus As VeltaNoGraphicalElement.GridSnapStatuses
        Get
            Dim CurrentSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingDefaultSnapStatus)
            Dim CurrentSettingValue As String = CurrentSetting(True)

            Select Case CurrentSettingValue
                Case VeltaNoGraphicalElement.GridSnapStatuses.SnapToMainGrid.ToString
                    Return VeltaNoGraphicalElement.GridSnapStatuses.SnapToMainGrid
                Case VeltaNoGraphicalElement.GridSnapStatuses.SnapToSubGrid.ToString
                    Return VeltaNoGraphicalElement.GridSnapStatuses.SnapToSubGrid
                Case Else
                    Return VeltaNoGraphicalElement.GridSnapStatuses.None
            End Select
        End Get
        Set(value As VeltaNoGraphicalElement.GridSnapStatuses)
            Select Case value
                Case VeltaNoGraphicalElement.GridSnapStatuses.SnapToMainGrid
                    GetSettingByName(cstVeltaNoSettingDefaultSnapStatus)(True) = VeltaNoGraphicalElement.GridSnapStatuses.SnapToMainGrid.ToString
                Case VeltaNoGraphicalElement.GridSnapStatuses.SnapToSubGrid
                    GetSettingByName(cstVeltaNoSettingDefaultSnapStatus)(True) = VeltaNoGraphicalElement.GridSnapStatuses.SnapToSubGrid.ToString
                Case Else
                    GetSettingByName(cstVeltaNoSettingDefaultSnapStatus)(True) = VeltaNoGraphicalElement.GridSnapStatuses.None.ToString
            End Select
        End Set
    End Property
    ''' <summary>
    ''' This works like DefaultSnapStatus. Both directions use the same ToString expression for each
    ''' value, so the text written by the setter matches the text the getter compares against, even
    ''' with the aliased names. Unknown text reads back as None.
    ''' </summary>
    Public Property DefaultGridDisplay As GridDisplayStatuses
        Get
            Dim CurrentSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingDefaultGridDisplay)
            Dim CurrentSettingValue As String = CurrentSetting(True)

            Select Case CurrentSettingValue
                Case GridDisplayStatuses.ShowMainGrid.ToString
                    Return GridDisplayStatuses.ShowMainGrid
                Case GridDisplayStatuses.ShowSubGrid.ToString
                    Return GridDisplayStatuses.ShowSubGrid
                Case Else
                    Return GridDisplayStatuses.None
            End Select
        End Get
        Set(value As GridDisplayStatuses)
            Select Case value
                Case GridDisplayStatuses.ShowMainGrid
                    GetSettingByName(cstVeltaNoSettingDefaultGridDisplay)(True) = GridDisplayStatuses.ShowMainGrid.ToString
                Case GridDisplayStatuses.ShowSubGrid
                    GetSettingByName(cstVeltaNoSettingDefaultGridDisplay)(True) = GridDisplayStatuses.ShowSubGrid.ToString
                Case Else
                    GetSettingByName(cstVeltaNoSettingDefaultGridDisplay)(True) = GridDisplayStatuses.None.ToString
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Uses the value-plus-flag cache. When the setting does not exist yet, tooltips default to
    ''' True, and the flag is still set, so the lookup is not repeated until the setter resets it.
    ''' </summary>
    Public Property ShowToolTips As Boolean
        Get
            If _ShowToolTipsCashed = False Then
                Dim CurrentSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingShowToolTips)
                If CurrentSetting Is Nothing Then
                    _CashedShowToolTips = True
                Else
                    Dim CurrentSettingValue As String = CurrentSetting(True)

                    If CurrentSettingValue = cstVeltaNoTRUE Then
                        _CashedShowToolTips = True
                    Else
                        _CashedShowToolTips = False
                    End If
                End If

                _ShowToolTipsCashed = True
            End If

            Return _CashedShowToolTips
        End Get
        Set(value As Boolean)
            ' Reading ShowToolTips here loads the cached value if needed, so a request that
            ' matches the current state, including the default True for a missing setting, writes
            ' nothing.
            If value = ShowToolTips Then Exit Property      'No change

            Dim CurrentSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingShowToolTips)
            If CurrentSetting Is Nothing Then
                ' The setting is created on first change, so a user who never toggles tooltips has
                ' no stored entry and gets the default of True.
                CurrentSetting = AddSetting(cstVeltaNoSettingShowToolTips, VeltaNoSetting.Types.Boolean, "", False, True, True, False)
            End If

            Select Case value
                Case True
                    CurrentSetting(True) = cstVeltaNoTRUE
                Case Else
                    CurrentSetting(True) = cstVeltaNoFALSE
                    ' The user statistic is recorded only when tooltips are switched off, never
                    ' when they are switched on.
                    VeltaNoGlobalStuff.SetUserStat(VeltaNoGlobalStuff.UserStatsLabels.KillToolTips)
            End Select

            ' Resetting the flag, rather than updating _CashedShowToolTips directly, makes the
            ' next read go back to the stored setting.
            _ShowToolTipsCashed = False
        End Set
    End Property

    ''' <summary>
    ''' Not cached: every read looks the setting up. A missing setting means True. The setter
    ''' creates the setting if absent and records a user statistic only when the form is turned off.
    ''' </summary>
    Public Property ShowWelcomeFormAtStartup As Boolean
        Get
            Dim CurrentSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingShowWelcomeForm)
            If CurrentSetting Is Nothing Then
                Return True
            Else
                Dim CurrentSettingValue As String = CurrentSetting(True)        'Display value

                If CurrentSettingValue = cstVeltaNoTRUE Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
        Set(value As Boolean)
            If value = ShowWelcomeFormAtStartup Then Exit Property      'No change

            Dim CurrentSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingShowWelcomeForm)
            If CurrentSetting Is Nothing Then
                CurrentSetting = AddSetting(cstVeltaNoSettingShowWelcomeForm, VeltaNoSetting.Types.Boolean, "", False, True, True, False)
            End If

            Select Case value
                Case True
                    CurrentSetting(True) = cstVeltaNoTRUE
                Case Else
                    CurrentSetting(True) = cstVeltaNoFALSE
                    VeltaNoGlobalStuff.SetUserStat(VeltaNoGlobalStuff.UserStatsLabels.KillWelcomeWindow)
            End Select
        End Set
    End Property

    Public ReadOnly Property ToolTipsManager As VeltaNoTooTipsManager
        Get
            Return _ToolTipsManager
        End Get
    End Property

    Public Property ToolTipForm As VeltaNoInterfaces.IVeltaNoToolTipForm
        Get
            Return _ToolTipForm
        End Get
        Set(value As VeltaNoInterfaces.IVeltaNoToolTipForm)
            _ToolTipForm = value
        End Set
    End Property

    Public Property LibraryMustReload As Boolean
        Get
            ' The lock is on this session instance, but the value lives in VeltaNoGlobalStuff.
            ' It only orders access that goes through this property.
            SyncLock Me
                Return VeltaNoGlobalStuff.LibraryMustReload
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock Me
                VeltaNoGlobalStuff.LibraryMustReload = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Returns empty text when the setting is missing. The setter never creates the setting, does
    ''' nothing if it is missing, and discards any exception raised by the lookup or the write.
    ''' </summary>
    Private Property LastExplorerSizes As String
        Get
            Dim Founds As String = ""

            Dim FoundSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingLastExplorerSize)
            If FoundSetting IsNot Nothing Then
                Founds = FoundSetting(True)
            End If

            Return Founds
        End Get
        Set(value As String)
            Try
                Dim FoundSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingLastExplorerSize)
                If FoundSetting IsNot Nothing Then
                    FoundSetting(True) = value
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property

    Private _CashedRibbonTabOrderSetting As VeltaNoSetting
    ''' <summary>
    ''' Caches the setting object, which is never cleared. Reads and writes go through that same
    ''' object, so a write is visible to the next read. While the setting is missing, the cache
    ''' stays Nothing: each access repeats the lookup, reads return empty text and writes are
    ''' dropped.
    ''' </summary>
    Public Property RibbonTabOrder As String
        Get
            If _CashedRibbonTabOrderSetting Is Nothing Then
                _CashedRibbonTabOrderSetting = GetSettingByName(cstVeltaNoSettingRibbonTabOrder)
            End If

            If _CashedRibbonTabOrderSetting IsNot Nothing Then
                Return _CashedRibbonTabOrderSetting(True)
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If _CashedRibbonTabOrderSetting Is Nothing Then
                _CashedRibbonTabOrderSetting = GetSettingByName(cstVeltaNoSettingRibbonTabOrder)
            End If

            If _CashedRibbonTabOrderSetting IsNot Nothing Then
                _CashedRibbonTabOrderSetting(True) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' A missing setting reads as False. Because the cached setting then stays Nothing, every read
    ''' repeats the lookup until the setting exists. Once the setting is found, its value is cached
    ''' and never reloaded here.
    ''' </summary>
    Public ReadOnly Property ForceGraphicalObjectsDisplay As Boolean
        Get
            If _CashedForceGraphicalObjectsDisplaySetting Is Nothing Then
                _CashedForceGraphicalObjectsDisplaySetting = GetSettingByName(cstVeltaNoSettingForceGraphicalObjectsDisplay)
                Select Case True
                    Case _CashedForceGraphicalObjectsDisplaySetting Is Nothing
                        _CashedForceGraphicalObjectsDisplay = False
                    Case _CashedForceGraphicalObjectsDisplaySetting(True) = cstVeltaNoTRUE
                        _CashedForceGraphicalObjectsDisplay = True
                    Case Else
                        _CashedForceGraphicalObjectsDisplay = False
                End Select
            End If

            Return _CashedForceGraphicalObjectsDisplay
        End Get
    End Property

    ''' <summary>
    ''' Returns the first opened UI that implements IVeltaNoMainEditor, in OpenedUIs order, or
    ''' Nothing if none does.
    ''' </summary>
    Public ReadOnly Property CurrentEditor As VeltaNoInterfaces.IVeltaNoMainEditor
        Get
            For Each ui In OpenedUIs
                If TypeOf ui Is VeltaNoInterfaces.IVeltaNoMainEditor Then
                    Return ui
                End If
            Next

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list on each call, appending every opened UI's selected items in OpenedUIs
    ''' order. Items selected in more than one UI appear more than once, and changing the returned
    ''' list does not affect any selection.
    ''' </summary>
    Public ReadOnly Property AllUISelectedItems As List(Of VeltaNoInterfaces.IVeltaNoUIItem)
        Get
            Dim ReturnValue As New List(Of VeltaNoInterfaces.IVeltaNoUIItem)

            For Each ui In OpenedUIs
                ReturnValue.AddRange(ui.SelectedVeltaNoUIItems.InnerList)
            Next

            Return ReturnValue
        End Get
    End Property

    Public Property ListViewBeingInserted As VeltaNoInterfaces.IVeltaNoGridRowExecutedQuery
        Get
            Return _ListViewBeingInserted
        End Get
        Set(value As VeltaNoInterfaces.IVeltaNoGridRowExecutedQuery)
            _ListViewBeingInserted = value
        End Set
    End Property

    Public Property InstantViewBeingInserted As VeltaNoInterfaces.IVeltaNoGridRowExecutedQuery
        Get
            Return _InstantViewBeingInserted
        End Get
        Set(value As VeltaNoInterfaces.IVeltaNoGridRowExecutedQuery)
            _InstantViewBeingInserted = value
        End Set
    End Property

    Public Property SelectedListBlockColumnResizeHandle As VeltaNoListBlockColumnResizeHandle
        Get
            Return _SelectedListBlockColumnResizeHandle
        End Get
        Set(value As VeltaNoListBlockColumnResizeHandle)
            _SelectedListBlockColumnResizeHandle = value
        End Set
    End Property

    ''' <summary>
    ''' The getter caches the setting object and indexes it with no Nothing check, so the setting
    ''' must exist. The setter writes through a fresh lookup and then clears the cache, so the next
    ''' get picks up the new object and text.
    ''' </summary>
    Public Property LastLevelCheckDate As String
        Get
            If _CashedLastLevelCheckDateSetting Is Nothing Then
                _CashedLastLevelCheckDateSetting = GetSettingByName(cstVeltaNoSettingLastViewLevelCheckDate)
            End If

            Return _CashedLastLevelCheckDateSetting(True)
        End Get
        Set(value As String)
            GetSettingByName(cstVeltaNoSettingLastViewLevelCheckDate)(True) = value
            _CashedLastLevelCheckDateSetting = Nothing          'Clear CashedSetting
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as LastLevelCheckDate, over the LastViewLevelValue setting.
    ''' </summary>
    Public Property LastLevelCheckValue As String
        Get
            If _CashedLastLevelCheckValueSetting Is Nothing Then
                _CashedLastLevelCheckValueSetting = GetSettingByName(cstVeltaNoSettingLastViewLevelValue)
            End If

            Return _CashedLastLevelCheckValueSetting(True)
        End Get
        Set(value As String)
            GetSettingByName(cstVeltaNoSettingLastViewLevelValue)(True) = value
            _CashedLastLevelCheckValueSetting = Nothing        'Clear Cashed Setting
        End Set
    End Property

    ''' <summary>
    ''' Returns the field itself, not a copy, so any additions or count changes made by callers land
    ''' in the session's dictionary.
    ''' </summary>
    Public ReadOnly Property LoggedFunctionCalls As Dictionary(Of String, Integer)
        Get
            Return _LoggedFunctionCalls
        End Get
    End Property

    ''' <summary>
    ''' Normalizes to one of "mm", "cm", "m" or "in". A stored "in." reads as "in", any other text
    ''' such as "ft" reads as "mm", and a missing setting, whose lookup then fails when indexed,
    ''' also falls back to "mm" through the Catch.
    ''' </summary>
    Public Property LastDrawingImportUnitsUsed As String
        Get
            Try
                Dim Founds As String = GetSettingByName(cstVeltaNoSettingLastDrawingImportUnitsUsed)(True)
                Select Case Founds
                    Case "mm", "cm", "m", "in"
                        Return Founds
                    Case "in."
                        Return "in"
                    Case Else
                        Return "mm"
                End Select
            Catch ex As Exception
                Return "mm"     'If setting is not defined, or is invalid, then default to mm
            End Try
        End Get
        Set(value As String)
            Try
                ' Trimming means " cm " is stored as "cm" and "in. " as "in". A Nothing value
                ' makes Trim throw, the Catch swallows it, and nothing is written.
                Select Case value.Trim()        'To be safe
                    Case "mm", "cm", "m", "in"
                        GetSettingByName(cstVeltaNoSettingLastDrawingImportUnitsUsed)(True) = value.Trim()
                    Case "in."
                        GetSettingByName(cstVeltaNoSettingLastDrawingImportUnitsUsed)(True) = "in"
                    Case Else
                        GetSettingByName(cstVeltaNoSettingLastDrawingImportUnitsUsed)(True) = "mm"
                End Select
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' The color is stored as the decimal text of its ARGB integer. For example, opaque red,
    ''' 0xFFFF0000, is stored as "-65536", and CInt plus Color.FromArgb turn that text back into the
    ''' same color.
    ''' </summary>
    Public Property LastDrawingImportColorUsed As Drawing.Color
        Get
            Dim ReturnValue As Drawing.Color

            Try
                ReturnValue = Drawing.Color.FromArgb(CInt(GetSettingByName(cstVeltaNoSettingLastDrawingImportColorUsed)(True)))
            Catch ex As Exception
                ' Any failure falls back to opaque grey with RGB 78, 78, 78. That covers a missing
                ' setting, empty text or text CInt cannot convert.
                ReturnValue = Drawing.Color.FromArgb(255, 78, 78, 78)
            End Try

            Return ReturnValue
        End Get
        Set(value As Drawing.Color)
            Try
                GetSettingByName(cstVeltaNoSettingLastDrawingImportColorUsed)(True) = value.ToArgb.ToString
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Uses the setting-object cache, and any exception in the getter gives False. If the setting
    ''' is missing, indexing Nothing throws and the cache stays Nothing, so the next read retries
    ''' the lookup.
    ''' </summary>
    Public Property ShowHiddenCatalogueParts As Boolean
        Get
            Try
                If _CashedShowHiddenCataloguePartsSetting Is Nothing Then
                    _CashedShowHiddenCataloguePartsSetting = GetSettingByName(cstVeltaNoSettingShowHiddenCatalogueParts)

                    Dim CurrentSettingValue As String = _CashedShowHiddenCataloguePartsSetting(True)

                    If CurrentSettingValue = cstVeltaNoTRUE Then
                        _CashedShowHiddenCatalogueParts = True
                    Else
                        _CashedShowHiddenCatalogueParts = False
                    End If

                End If

                Return _CashedShowHiddenCatalogueParts
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(value As Boolean)
            Try
                ' The cache field is used here only to hold the looked-up setting while writing.
                ' It is set back to Nothing afterwards so the getter reloads, and an exception
                ' leaves the cached Boolean as it was.
                _CashedShowHiddenCataloguePartsSetting = GetSettingByName(cstVeltaNoSettingShowHiddenCatalogueParts)
                Select Case value
                    Case True
                        _CashedShowHiddenCataloguePartsSetting(True) = cstVeltaNoTRUE
                    Case Else
                        _CashedShowHiddenCataloguePartsSetting(True) = cstVeltaNoFALSE
                End Select

                _CashedShowHiddenCataloguePartsSetting = Nothing
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' The order of the cases matters. Holding Ctrl while this is read returns False even when the
    ''' setting is cstVeltaNoTRUE, a missing setting means True, and any exception also means True.
    ''' </summary>
    Public Property OpenLastOpenedItemsOnStartup As Boolean
        Get
            Try
                Dim CurrentSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingOpenLastOpenedItemsOnStartup)
                Select Case True
                    Case My.Computer.Keyboard.CtrlKeyDown
                        Return False            'Allow bypassing it with Ctrl key
                    Case CurrentSetting Is Nothing
                        Return True
                    Case CurrentSetting(True) = cstVeltaNoTRUE
                        Return True
                    Case Else
                        Return False
                End Select
            Catch ex As Exception
                Return True
            End Try
        End Get
        Set(value As Boolean)
            Try
                Dim CurrentSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingOpenLastOpenedItemsOnStartup)
                ' The setter never creates the setting, so on a missing setting the change is
                ' dropped and the getter keeps returning True.
                If CurrentSetting IsNot Nothing Then
                    Select Case value
                        Case True
                            CurrentSetting(True) = cstVeltaNoTRUE
                        Case Else
                            CurrentSetting(True) = cstVeltaNoFALSE
                    End Select
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same caching and error handling as ShowHiddenCatalogueParts, over the ShowTerminalForcedNC
    ''' setting: errors read as False, and the setter writes and then clears the cached setting.
    ''' </summary>
    Public Property ShowTerminalForcedNC As Boolean
        Get
            Try
                If _CashedShowTerminalForcedNCSetting Is Nothing Then
                    _CashedShowTerminalForcedNCSetting = GetSettingByName(cstVeltaNoSettingShowTerminalForcedNC)

                    Dim CurrentSettingValue As String = _CashedShowTerminalForcedNCSetting(True)

                    If CurrentSettingValue = cstVeltaNoTRUE Then
                        _CashedShowTerminalForcedNC = True
                    Else
                        _CashedShowTerminalForcedNC = False
                    End If

                End If

                Return _CashedShowTerminalForcedNC
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(value As Boolean)
            Try
                _CashedShowTerminalForcedNCSetting = GetSettingByName(cstVeltaNoSettingShowTerminalForcedNC)
                Select Case value
                    Case True
                        _CashedShowTerminalForcedNCSetting(True) = cstVeltaNoTRUE
                    Case Else
                        _CashedShowTerminalForcedNCSetting(True) = cstVeltaNoFALSE
                End Select

                _CashedShowTerminalForcedNCSetting = Nothing
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property PrintForPrintPreview As Boolean
        Get
            Return _PrintForPrintPreview
        End Get
        Set(value As Boolean)
            _PrintForPrintPreview = value
        End Set
    End Property

    ''' <summary>
    ''' Shared and read-only here: it returns the shared _Version field, whatever it currently
    ''' holds.
    ''' </summary>
    Public Shared ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    Private _OptionsViewRootObject As VeltaNoOptionsTreeViewRootObject
    ''' <summary>
    ''' Created on first access with this session passed to it, then the same instance is returned
    ''' on every later call.
    ''' </summary>
    Public ReadOnly Property OptionsViewRootObject As VeltaNoOptionsTreeViewRootObject
        Get
            If _OptionsViewRootObject Is Nothing Then
                _OptionsViewRootObject = New VeltaNoOptionsTreeViewRootObject(Me)
            End If

            Return _OptionsViewRootObject
        End Get
    End Property

    Private _CashedOptionTreeViewDisplayedSetting As VeltaNoSetting
    ''' <summary>
    ''' A read failure, such as a missing setting, returns False and leaves the cached setting as
    ''' Nothing, so the next read retries.
    ''' </summary>
    Public Property OptionTreeViewDisplayed As Boolean
        Get
            Try
                If _CashedOptionTreeViewDisplayedSetting Is Nothing Then
                    _CashedOptionTreeViewDisplayedSetting = GetSettingByName(cstVeltaNoSettingOptionTreeViewDisplayed)
                    Dim CurrentSettingValue As String = _CashedOptionTreeViewDisplayedSetting(True)

                    If CurrentSettingValue = cstVeltaNoTRUE Then
                        _CashedOptionTreeViewDisplayed = True
                    Else
                        _CashedOptionTreeViewDisplayed = False
                    End If
                End If

                Return _CashedOptionTreeViewDisplayed
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(value As Boolean)
            Try
                ' The cache is cleared before the write, so even if the write throws, the next
                ' read goes back to the stored setting.
                _CashedOptionTreeViewDisplayedSetting = Nothing
                Select Case value
                    Case True
                        GetSettingByName(cstVeltaNoSettingOptionTreeViewDisplayed)(True) = cstVeltaNoTRUE
                    Case Else
                        GetSettingByName(cstVeltaNoSettingOptionTreeViewDisplayed)(True) = cstVeltaNoFALSE
                End Select
            Catch ex As Exception

            End Try
        End Set
    End Property

    Private Property ModifyingEnvironmentPathsOnStartup As Boolean

    Public Property LastStackTrace As String

    Private _CashedShowRibbonItemTexts As Boolean
    Private _ShowRibbonItemTextsCashed As Boolean
    ''' <summary>
    ''' A missing setting means True, and the loaded flag is set so that default is kept without
    ''' further lookups. The setter resets the flag after writing.
    ''' </summary>
    Public Property ShowRibbonItemTexts As Boolean
        Get
            If _ShowRibbonItemTextsCashed = False Then
                Dim CurrentSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingShowRibbonItemTexts)
                Select Case True
                    Case CurrentSetting Is Nothing
                        _CashedShowRibbonItemTexts = True
                    Case CurrentSetting(True) = cstVeltaNoTRUE
                        _CashedShowRibbonItemTexts = True
                    Case Else
                        _CashedShowRibbonItemTexts = False
                End Select

                _ShowRibbonItemTextsCashed = True
            End If

            Return _CashedShowRibbonItemTexts
        End Get
        Set(value As Boolean)
            If value = ShowRibbonItemTexts Then Exit Property      'No change

            Dim CurrentSetting As VeltaNoSetting = GetSettingByName(cstVeltaNoSettingShowRibbonItemTexts)
            If CurrentSetting Is Nothing Then
                ' When the setting is missing, a request for False is dropped without writing, and
                ' the getter keeps returning True.
                Exit Property             'This shouldn't happen
            End If

            Select Case value
                Case True
                    CurrentSetting(True) = cstVeltaNoTRUE
                Case Else
                    CurrentSetting(True) = cstVeltaNoFALSE
            End Select

            _ShowRibbonItemTextsCashed = False
        End Set
    End Property

    ''' <summary>
    ''' A missing setting reads as False. As with ForceGraphicalObjectsDisplay, the cache then stays
    ''' Nothing and each read repeats the lookup.
    ''' </summary>
    Public Property DarkMode As Boolean
        Get
            If _CashedDarkModeSetting Is Nothing Then
                _CashedDarkModeSetting = GetSettingByName(cstVeltaNoSettingDarkMode)
                Select Case True
                    Case _CashedDarkModeSetting Is Nothing
                        _CashedDarkMode = False
                    Case _CashedDarkModeSetting(True) = cstVeltaNoTRUE
                        _CashedDarkMode = True
                    Case Else
                        _CashedDarkMode = False
                End Select
            End If

            Return _CashedDarkMode
        End Get
        Set(value As Boolean)
            If value = DarkMode Then Exit Property      'No change

            ' The cache field temporarily holds the freshly looked-up setting for the write. If
            ' the setting is missing, the field is left as Nothing, so the getter keeps retrying
            ' the lookup.
            _CashedDarkModeSetting = GetSettingByName(cstVeltaNoSettingDarkMode)
            If _CashedDarkModeSetting Is Nothing Then
                Exit Property
            End If

            Select Case value
                Case True
                    _CashedDarkModeSetting(True) = cstVeltaNoTRUE
                Case Else
                    _CashedDarkModeSetting(True) = cstVeltaNoFALSE
            End Select

            ' Clearing the field makes the next read reload, so DarkMode returns the value just
            ' written.
            _CashedDarkModeSetting = Nothing
        End Set
    End Property

#End Region

#Region "Methods"

#End Region

#Region "Events And Delegates"
#End Region

End Class
