''' <summary>
''' Decides whether a one-time help tooltip should be shown for a given ID, gated by session state,
''' a persisted list of already-shown IDs and per-ID conditions on a reference object. The list
''' lives in the session setting "DisplayedToolTips" as enum names joined by ";".
''' DisplayToolTipIfRequired only shows a tooltip; the caller must record it with
''' AddToListOfDisplayedTooTips, or the same tooltip stays eligible. Insertion and expansion
''' counters live in memory per instance and are not persisted. GetURLFotToolTipID maps an ID to an
''' HTML file under the application folder.
''' </summary>
Public Class VeltaNoTooTipsManager

#Region "Tooltips identifiers"
    ''' <summary>
    ''' Both backslashes are needed because the path is joined directly between DirectoryPath and
    ''' the file name.
    ''' </summary>
    Private Const cstToolTipSubDirectory As String = "\ToolTips\"

    ''' <summary>
    ''' The last eight members alias earlier values: Introduction equals UserInterfaceOverview (0),
    ''' so it takes that member's Case. For shared values, .NET does not fix which name ToString
    ''' returns, and that name is what gets stored and used in URLs.
    ''' </summary>
    Enum ToolTipsIDs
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
        CatalogueTools
        BlockGeneratorInContext
        CreatingSymbols
        BlockEditorNoteID
        ResponsabilityID
        DrawingID
        LevelID
        LocationID
        LinkID
        VeltanoMainAfterWelcomeFormLoad
        Grid
        CurrentlySelectedObjectHasName
        ProjectSelection
        ProjectManagement = HowToCreateProject
        Introduction = UserInterfaceOverview
        InsertingAndLinkingOPRs = HowToInsertAndLinkOPRs
        InsertingConnections = HowToInsertConnections
        LinkSymbolsTogether = HowToLinkSymbolsTogether
        ManagingTerminalStrips = ManagingTerminalStrip
        InsertingMulticoreCables = Multicorecables
        BlockGeneratorCustomBlocks = BlockGeneratorInContext
    End Enum


#End Region


    ''' <summary>
    ''' Counters start at 0 for each manager and advance only in the cases that read them.
    ''' </summary>
    Public Property ConnectionInsertionCount As Integer = 0
    Public Property LargeBlocksLibraryExpandCount As Integer = 0
    Public Property WorkBlockInsertionCount As Integer = 0


    Public Sub New(ByVal CurrentSession As VeltaNoSession)
        _CurrentSession = CurrentSession
    End Sub

    Private ReadOnly Property CurrentSession As VeltaNoSession

    ''' <summary>
    ''' Each get or set looks the setting up by name. A missing setting reads as "", and the first
    ''' write creates it as a Text setting.
    ''' </summary>
    Private Property AlreadyDisplayedToolTips As String
        Get
            Dim TTSetting As VeltaNoSetting = Me.CurrentSession.GetSettingByName("DisplayedToolTips")
            If TTSetting Is Nothing Then Return ""
            Return TTSetting.Value(True)
        End Get
        Set(value As String)
            Dim TTSetting As VeltaNoSetting = Me.CurrentSession.GetSettingByName("DisplayedToolTips")
            If TTSetting Is Nothing Then
                TTSetting = Me.CurrentSession.AddSetting("DisplayedToolTips", VeltaNoSetting.Types.Text, "", False, True, False, False)
            End If
            TTSetting.Value(True) = value
        End Set
    End Property


    ''' <summary>
    ''' Returns True only when ShowToolTip returns True in a matching Case. IDs without a Case, such
    ''' as Grid or LinkID, always return False.
    ''' </summary>
    Public Function DisplayToolTipIfRequired(ByVal ToolTipID As ToolTipsIDs, Optional ByVal ReferenceObject As Object = Nothing) As Boolean
        DisplayToolTipIfRequired = False

        If Me.CurrentSession Is Nothing Then Exit Function
        If Me.CurrentSession.ActiveUI Is Nothing Then Exit Function
        If Me.CurrentSession.ActiveUI.ToolTipShown = True Then Exit Function
        If Me.CurrentSession.ShowToolTips = False Then Exit Function
        If Me.CurrentSession.CurrentView Is Nothing = True Then Exit Function
        ' The server response is checked only when a view state exists; without one, the method
        ' carries on.
        If Me.CurrentSession.CurrentView.LatestViewState Is Nothing = False Then
            If Me.CurrentSession.CurrentView.LatestViewState.ServerResponseOK = False Then Exit Function
        End If

        ' The ID name is compared against each list entry.
        If Array.IndexOf(Me.AlreadyDisplayedToolTips.Split(";"c), ToolTipID.ToString) >= 0 Then Exit Function


        ' Counters below are incremented only after every earlier gate passed, so a suppressed or
        ' already-shown tooltip does not count.
        Select Case ToolTipID
            Case ToolTipsIDs.UserInterfaceOverview
                DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
            Case ToolTipsIDs.HowToCreateProject
                DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
            Case ToolTipsIDs.HowToInsertConnections
                Dim LocalConnection As VeltaNoConnection = TryCast(ReferenceObject, VeltaNoConnection)
                ' Any connection qualifies.
                If LocalConnection IsNot Nothing Then DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
            Case ToolTipsIDs.Multicorecables
                Dim LocalConnection As VeltaNoConnection = TryCast(ReferenceObject, VeltaNoConnection)
                If LocalConnection IsNot Nothing Then
                    ' Only connections whose class is a subclass of "Cable".
                    If LocalConnection.WorkObjectClass IsNot Nothing AndAlso LocalConnection.WorkObjectClass.IsSubClassOf("Cable", True) Then
                        DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
                    End If
                End If
            ' This Case is empty, so this tooltip is never shown here.
            Case ToolTipsIDs.HowToCreateSheets

            Case ToolTipsIDs.HowToLinkSymbolsTogether
                Dim LocalWorkBlock As VeltaNoWorkBlock = TryCast(ReferenceObject, VeltaNoWorkBlock)
                If LocalWorkBlock IsNot Nothing Then
                    ' Only the first group is tested. Or evaluates all four checks, and a Nothing
                    ' Class would throw.
                    If LocalWorkBlock.ConnectionPointGroups.Count > 0 Then
                        Dim LocalConnectionPointGroup As VeltaNoConnectionPointGroup = TryCast(LocalWorkBlock.ConnectionPointGroups.List(0), VeltaNoConnectionPointGroup)
                        If LocalConnectionPointGroup IsNot Nothing Then
                            If LocalConnectionPointGroup.Class.IsSubClassOf("NO", True) Or
                                LocalConnectionPointGroup.Class.IsSubClassOf("NC", True) Or
                                LocalConnectionPointGroup.Class.IsSubClassOf("NO - Contactor", True) Or
                                LocalConnectionPointGroup.Class.IsSubClassOf("NC - Contactor", True) Then
                                DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
                            End If
                        End If
                    End If
                End If
            Case ToolTipsIDs.HowToInsertAndLinkOPRs
                Dim LocalConnection As VeltaNoConnection = TryCast(ReferenceObject, VeltaNoConnection)
                If LocalConnection IsNot Nothing Then
                    ' The first ten qualifying calls only count from 0 to 10; from the eleventh
                    ' on, the tooltip is shown and the count stays at 10.
                    If Me.ConnectionInsertionCount < 10 Then
                        Me.ConnectionInsertionCount += 1
                    Else
                        DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
                    End If
                End If
            Case ToolTipsIDs.AutomaticNumbering
                Dim LocalRibbonTab As VeltaNoRibbonTab = TryCast(ReferenceObject, VeltaNoRibbonTab)
                ' The tab name must match exactly, case included.
                If LocalRibbonTab IsNot Nothing AndAlso LocalRibbonTab.Name = "Renumbering process" Then
                    DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
                End If
            Case ToolTipsIDs.MovingConnectionNumbers
                DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
            Case ToolTipsIDs.InsertingSymbols
                Dim LocalWorkBlock As VeltaNoWorkBlock = TryCast(ReferenceObject, VeltaNoWorkBlock)
                If LocalWorkBlock IsNot Nothing Then
                    ' The same pattern with a limit of 5, so the sixth work block insertion shows
                    ' it.
                    If Me.WorkBlockInsertionCount < 5 Then
                        Me.WorkBlockInsertionCount += 1
                    Else
                        DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
                    End If
                End If
            Case ToolTipsIDs.AssigningPartNumbers
                Dim LocalPropertyDefinition As VeltaNoPropertyDefinition = TryCast(ReferenceObject, VeltaNoPropertyDefinition)
                ' Shown only for the property definition named exactly "Part number".
                If LocalPropertyDefinition IsNot Nothing AndAlso LocalPropertyDefinition.Name = "Part number" Then
                    DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
                End If
            Case ToolTipsIDs.UsingPLCs
                Dim LocalWorkBlock As VeltaNoWorkBlock = TryCast(ReferenceObject, VeltaNoWorkBlock)
                If LocalWorkBlock IsNot Nothing Then
                    Dim LocalPLC As VeltaNoPLC = TryCast(LocalWorkBlock.RepresentedWorkObject, VeltaNoPLC)
                    Dim LocalPLCModule As VeltaNoPLCModule = TryCast(LocalWorkBlock.RepresentedWorkObject, VeltaNoPLCModule)
                    ' Qualifies when the block represents either a PLC or a PLC module.
                    If LocalPLC IsNot Nothing Or LocalPLCModule IsNot Nothing Then
                        DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
                    End If
                End If
            Case ToolTipsIDs.ManagingTerminalStrip
                Dim LocalGraphicalTerminalJunction As VeltaNoGraphicalTerminalJunction = TryCast(ReferenceObject, VeltaNoGraphicalTerminalJunction)
                If LocalGraphicalTerminalJunction IsNot Nothing Then
                    DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
                End If
            Case ToolTipsIDs.BlockGenerator
                Dim LocalRibbonTab As VeltaNoRibbonTab = TryCast(ReferenceObject, VeltaNoRibbonTab)
                If LocalRibbonTab IsNot Nothing AndAlso LocalRibbonTab.Name = "Block generator" Then
                    DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
                End If
            Case ToolTipsIDs.CatalogueTools
                Dim LocalRibbonTab As VeltaNoRibbonTab = TryCast(ReferenceObject, VeltaNoRibbonTab)
                If LocalRibbonTab IsNot Nothing AndAlso LocalRibbonTab.Name = "Catalogue tools" Then
                    DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)
                End If
            Case ToolTipsIDs.BlockGeneratorInContext

                If IsLargeBlockLibraryFolder(ReferenceObject) = True Then
                    ' CBool(1) is True, so this is simply count < 5: the sixth expansion of a
                    ' listed folder shows the tooltip.
                    If CBool(1) = (Me.LargeBlocksLibraryExpandCount < 5) Then
                        Me.LargeBlocksLibraryExpandCount += 1
                    Else
                        DisplayToolTipIfRequired = Me.CurrentSession.ActiveUI.ShowToolTip(ToolTipID)

                    End If
                End If
        End Select

    End Function

    ''' <summary>
    ''' No duplicate check is made: "" becomes "Grid", then "Grid;LinkID". Each &amp;= reads and
    ''' rewrites the setting.
    ''' </summary>
    Public Sub AddToListOfDisplayedTooTips(ByVal ToolTipID As ToolTipsIDs)
        If Me.AlreadyDisplayedToolTips.Trim <> "" Then Me.AlreadyDisplayedToolTips &= ";"
        Me.AlreadyDisplayedToolTips &= ToolTipID.ToString
    End Sub


    Public Shared Function GetURLFotToolTipID(ByVal ToolTipID As ToolTipsIDs) As String
        ' Built as the application folder, then "\ToolTips\", then the ID name with ".html", e.g.
        ' "<app>\ToolTips\Grid.html". It is Shared and needs no session.
        Return My.Application.Info.DirectoryPath & cstToolTipSubDirectory & ToolTipID.ToString & ".html"
    End Function

    Public Sub ResetDisplayedToolTips()
        ' Every tooltip becomes eligible again, while the in-memory counters keep their values.
        ' The setting is created if it is missing.
        Me.AlreadyDisplayedToolTips = ""
    End Sub

    Private Function IsLargeBlockLibraryFolder(ByVal ReferenceObject As Object) As Boolean

        Dim LocalLibraryFolder As VeltaNoLibraryFolder = TryCast(ReferenceObject, VeltaNoLibraryFolder)


        If LocalLibraryFolder Is Nothing Then Return False


        ' Case-sensitive exact names; any other folder returns False.
        Select Case LocalLibraryFolder.Name
            Case "Drives", "PLC's", "DI Modules", "DO Modules", "AI Modules", "AO Modules", "Generic PLC Modules", "Soft starter"
                Return True
        End Select

        Return False

    End Function

End Class
