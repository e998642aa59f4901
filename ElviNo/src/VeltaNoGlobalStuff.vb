' Holds process-wide state that any code can read or change: drawing and printing flags, mouse
' offsets, counters, a shared stopwatch and row dictionary, and the running session. It also
' forwards a parsing call to VeltaNoObject and can raise a deliberate exception for testing.
' SetUserStat uses Session to reach the current view and mark a tutorial or help stat as seen, so
' Session must be assigned before it is called. The UserStatsLabels enum gives several labels the
' same value, which SetUserStat relies on to map each alias to one stat.
Imports WW.Math
Imports WW.Cad.Base
''' <summary>
''' Every member is Shared, so each value exists once per process and is seen by every session and
''' view.
''' </summary>
Public Class VeltaNoGlobalStuff
  Public Shared LibraryMustReload As Boolean = False
    Public Shared MouseDelta As Point
    Public Shared ListBlockColumnMouseDelta As Point
    Public Shared DrawForPrint As Boolean = False ' Special flag used when drawing on printer object
    ''' <summary>
    ''' Created once when the type is first used; nothing here starts or resets it, so callers share
    ''' a single timer.
    ''' </summary>
    Public Shared DebugStopWatch As New System.Diagnostics.Stopwatch
    Public Shared FaultyLoadObjectIndex As Integer = 0
    ''' <summary>
    ''' GetGroupedConnectionsCount and GetGroupedConnectionCount are two separate fields, so
    ''' changing one leaves the other as it is.
    ''' </summary>
    Public Shared GetGroupedConnectionsCount As Integer = 0
    Public Shared RowDrawCount As Integer = 0
    ''' <summary>
    ''' One dictionary instance for the whole process, so entries added by one caller are seen by
    ''' every other until someone clears it.
    ''' </summary>
    Public Shared DrawnRows As New VeltaNoDictionary
    Public Shared GetGroupedConnectionCount As Integer = 0
    Public Shared TestControlKeyDown As Boolean = False
    Public Shared NumberOfUpdateConnectionsLoop As Integer
    Public Shared NumberOfRaiseConfigurationChanged As Integer
    Public Shared PropertySaveFinished As Boolean
    Public Shared PropertySaving As Boolean
    Public Shared StartUpStatus As String = ""

    ''' <summary>
    ''' The running session. VeltaNoSession.InitialiseSession sets it first, so that every object
    ''' and view reaches the session through it.
    ''' </summary>
    Public Shared Session As VeltaNoSession

    ''' <summary>
    ''' Same as VeltaNoObject.RetrieveParsedQuotedValue, for callers that reach it from here.
    ''' </summary>
    Public Shared Function RetrieveParsedQuotedValue(ByVal Query As String) As String
        Return VeltaNoObject.RetrieveParsedQuotedValue(Query)
    End Function

    ''' <summary>
    ''' Reading index 2 of an empty list always throws ArgumentOutOfRangeException. This gives a
    ''' real exception to test error handling with.
    ''' </summary>
    Public Shared Sub GenerateException()
        Dim L1 As New List(Of String)
        Dim Dummy As String = L1.Item(2)
    End Sub

    ''' <summary>
    ''' Members up to TutorialsCreatingSymbols count up from 0, so UsingPLCs is 16 and
    ''' TutorialsCreatingSymbols is 24. The members after it reuse earlier values rather than taking
    ''' new ones.
    ''' </summary>
    Public Enum UserStatsLabels
        QuickTourViewed
        DemoViewed
        FirstStepsClicked
        RibbonTutorialLinkedClicked
        KillToolTips
        KillWelcomeWindow
        UserInterfaceOverview
        HowToCreateProject
        HowToCreateSheets
        HowToInsertConnections
        HowToInsertAndLinkOPRs
        HowToLinkSymbolsTogether
        AutomaticNumbering
        MovingConnectionNumbers
        InsertingSymbols
        AssigningPartNumbers
        UsingPLCs
        ManagingTerminalStrip
        Multicorecables
        BlockGenerator
        BlockGeneratorInContext
        CatalogueTools
        TutorialStat
        TutorialWatchedFirstTime
        TutorialsCreatingSymbols
        ''' <summary>
        ''' Each alias shares its value with the named member, so TutorialsUsingPLCs equals
        ''' UsingPLCs (16) and both are the same value to Select Case and to any stored number.
        ''' </summary>
        TutorialsUsingPLCs = UsingPLCs
        TutorialsManagingTerminalStrips = ManagingTerminalStrip
        TutorialsBlockGenerator = BlockGenerator
        TutorialsBlockGeneratorCustomBlocks = BlockGeneratorInContext
        TutorialsCatalogueTools = CatalogueTools
        TutorialsAssigningPartNumbers = AssigningPartNumbers
        TutorialsLinkSymbolsTogether = HowToLinkSymbolsTogether
        TutorialsInsertingSymbols = InsertingSymbols
        TutorialsProjectManagement = HowToCreateProject
        TutorialsAutomaticNumbering = AutomaticNumbering
        TutorialsInsertingAndLinkingOPRs = HowToInsertAndLinkOPRs
        TutorialsInsertingConnections = HowToInsertConnections
        TutorialsInsertingMulticoreCables = Multicorecables
        QuickTourClicks = QuickTourViewed
        DemoClicks = DemoViewed
        FirstStepsClicks = FirstStepsClicked
    End Enum

    ''' <summary>
    ''' Does nothing without a current view with a view state. A stat is only ever set to True here,
    ''' never cleared.
    ''' </summary>
    Public Shared Sub SetUserStat(UserStat As UserStatsLabels)
        ' Session itself is dereferenced here without a check, so calling this before Session is
        ' assigned raises NullReferenceException.
        If Session.CurrentView Is Nothing Then
            Exit Sub
        End If
        ' The stat is written to UserStats, but it is written only when the current view also has
        ' a LatestViewState.
        If Session.CurrentView.LatestViewState Is Nothing Then
            Exit Sub
        End If
        ' Cases compare enum values, so an alias such as TutorialsAutomaticNumbering (12) takes
        ' the AutomaticNumbering branch. UserInterfaceOverview, HowToCreateSheets, TutorialStat,
        ' TutorialWatchedFirstTime and TutorialsCreatingSymbols match no case and leave every stat
        ' unchanged.
        Select Case UserStat
            Case UserStatsLabels.QuickTourViewed
                Session.CurrentView.UserStats.QuickTourViewed = True
            Case UserStatsLabels.DemoViewed
                Session.CurrentView.UserStats.DemoViewed = True
            Case UserStatsLabels.FirstStepsClicked
                Session.CurrentView.UserStats.FirstStepsClicked = True
            Case UserStatsLabels.RibbonTutorialLinkedClicked
                Session.CurrentView.UserStats.RibbonTutorialLinkedClicked = True
            Case UserStatsLabels.KillToolTips
                Session.CurrentView.UserStats.KillToolTips = True
            Case UserStatsLabels.KillWelcomeWindow
                Session.CurrentView.UserStats.KillWelcomeWindow = True
            Case UserStatsLabels.AssigningPartNumbers
                Session.CurrentView.UserStats.AssigningPartNumbers = True
            Case UserStatsLabels.AutomaticNumbering
                Session.CurrentView.UserStats.AutomaticNumbering = True
            Case UserStatsLabels.BlockGenerator
                Session.CurrentView.UserStats.BlockGenerator = True
            Case UserStatsLabels.BlockGeneratorInContext
                Session.CurrentView.UserStats.BlockGeneratorInContext = True
            Case UserStatsLabels.CatalogueTools
                Session.CurrentView.UserStats.CatalogueTools = True
            Case UserStatsLabels.HowToCreateProject
                Session.CurrentView.UserStats.HowToCreateProject = True
            Case UserStatsLabels.HowToInsertAndLinkOPRs
                Session.CurrentView.UserStats.HowToInsertAndLinkOPRs = True
            Case UserStatsLabels.HowToInsertConnections
                Session.CurrentView.UserStats.HowToInsertConnections = True
            Case UserStatsLabels.HowToLinkSymbolsTogether
                Session.CurrentView.UserStats.HowToLinkSymbolsTogether = True
            Case UserStatsLabels.InsertingSymbols
                Session.CurrentView.UserStats.InsertingSymbols = True
            Case UserStatsLabels.ManagingTerminalStrip
                Session.CurrentView.UserStats.ManagingTerminalStrip = True
            Case UserStatsLabels.MovingConnectionNumbers
                Session.CurrentView.UserStats.MovingConnectionNumbers = True
            Case UserStatsLabels.Multicorecables
                Session.CurrentView.UserStats.Multicorecables = True
            Case UserStatsLabels.UsingPLCs
                Session.CurrentView.UserStats.UsingPLCs = True
        End Select
    End Sub
End Class
