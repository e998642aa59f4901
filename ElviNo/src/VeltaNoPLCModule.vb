' Models a PLC module placed under a PLC: its channels are the connection port groups flagged for
' the PLC wizard, and for generation these are split into per-block groups, either automatically
' from a user-chosen number of blocks per module or from ports the user picks. The module also
' answers a query listing the ports of those channels and tells its parent PLC to reset caches
' when deleted. Through the "Assign to PLC" ribbon item it moves itself to another PLC by clearing
' the clipboard, cutting and pasting. A shared function maps channel-adding ribbon calls to the IO
' classes they create.
Imports WW.Cad.IO
Imports System.Math
Imports WW.Cad.Model

Partial Public Class VeltaNoPLCModule
    Inherits VeltaNoWorkObject

#Region "New"
    ''' <summary>
    ''' Blank-creation constructor: passes the flag to the base and raises no child-added event.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Same pattern as the PLC constructor: stop on CreationError, and raise the parent's
    ''' child-added event only when not called with FromDerivedClass set to True.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject,
                   Optional ByVal ClassName As String = "PLC Module",
                   Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing,
                   Optional ByVal IsSystem As Boolean = False,
                   Optional ByVal [ReadOnly] As Boolean = False,
                   Optional ByVal FromDerivedClass As Boolean = False)

        MyBase.New(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly])
        If CreationError Then Exit Sub
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)

        End If
    End Sub
#End Region

#Region "Parent PLC"
    ''' <summary>
    ''' Nothing when the module sits directly under something other than a PLC.
    ''' </summary>
    Public ReadOnly Property ParentPLC As VeltaNoPLC
        Get
            Return TryCast(Me.Parent, VeltaNoPLC)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Linked work blocks come first, then the layout instance of each child layout block; a layout
    ''' block with no instance brings in instead all layout instances of the parent PLC's layout
    ''' blocks.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects As VeltaNoDictionary
        Get
            Dim List As New VeltaNoDictionary

            For Each linkedWorkBlock As VeltaNoWorkBlock In LinkedWorkBlocks.List
                List.Add(linkedWorkBlock)
            Next
            For Each LinkedLayoutBlock As VeltaNoLayoutBlock In ChildrenLayouts.List
                If LinkedLayoutBlock.LayoutInstance IsNot Nothing Then
                    List.Add(LinkedLayoutBlock.LayoutInstance)
                Else
                    If ParentPLC IsNot Nothing Then
                        For Each ParentPLCLinkedLayoutBlock As VeltaNoLayoutBlock In ParentPLC.ChildrenLayouts.List
                            If ParentPLCLinkedLayoutBlock.LayoutInstance IsNot Nothing Then
                                List.Add(ParentPLCLinkedLayoutBlock.LayoutInstance)
                            End If
                        Next
                    End If

                End If

            Next
            Return List
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt on every read: only connection port groups flagged IsRequiredByPLCWizard count as
    ''' channels.
    ''' </summary>
    Public Overrides ReadOnly Property ChildrenGenericChannels As VeltaNoDictionary
        Get
            Dim PLCChannels As New VeltaNoDictionary

            For Each ConnectionPortGroup As VeltaNoConnectionPortGroup In Me.ConnectionPortGroups.List

                If ConnectionPortGroup.IsRequiredByPLCWizard Then
                    PLCChannels.Add(ConnectionPortGroup)
                End If
            Next
            Return PLCChannels
        End Get
    End Property
    ''' <summary>
    ''' Modules are never locatable on their own.
    ''' </summary>
    Public Overrides ReadOnly Property IsLocatable As Boolean
        Get
            Return False
        End Get
    End Property

#Region "Transferred from PLC Wizard"

    ''' <summary>
    ''' Cases are tested in order and the first equal constant picks a class name looked up in the
    ''' session environment; a function call not listed leaves the result as Nothing.
    ''' </summary>
    Public Shared Function GetIOTypeClassBasedOnFunctionCall(SourceBlockGeneratorObject As VeltaNoWorkObject, ByVal RibbonItemFunctionCall As String) As VeltaNoClass

        Dim IOTypeClass As VeltaNoClass = Nothing
        Dim Session = VeltaNoGlobalStuff.Session
        Select Case True
            Case RibbonItemFunctionCall = cstAddLeftGenericTerminal
                IOTypeClass = Session.Environment.GetClassByName("Generic terminal (Left)")

            Case RibbonItemFunctionCall = cstAddRightGenericTerminal
                IOTypeClass = Session.Environment.GetClassByName("Generic terminal (Right)")

            Case RibbonItemFunctionCall = cstAddFeedCommon
                IOTypeClass = Session.Environment.GetClassByName("Feed common")

            Case RibbonItemFunctionCall = cstAddReturnCommon
                IOTypeClass = Session.Environment.GetClassByName("Return common")

            Case RibbonItemFunctionCall = cstAddDOChannel
                IOTypeClass = Session.Environment.GetClassByName("Digital Output")

            Case RibbonItemFunctionCall = cstAddDIChannel
                IOTypeClass = Session.Environment.GetClassByName("Digital Input")

            Case RibbonItemFunctionCall = cstAddAOChannel
                IOTypeClass = Session.Environment.GetClassByName("Analog Output")

            Case RibbonItemFunctionCall = cstAddAIChannel
                IOTypeClass = Session.Environment.GetClassByName("Analog Input")

            Case RibbonItemFunctionCall = cstAddRelayChannel
                IOTypeClass = Session.Environment.GetClassByName("Relay Output")

            Case RibbonItemFunctionCall = cstAddLeftComPort
                IOTypeClass = Session.Environment.GetClassByName("Communication port (Left)")

            Case RibbonItemFunctionCall = cstAddRightComPort
                IOTypeClass = Session.Environment.GetClassByName("Communication port (Right)")

        End Select

        Return IOTypeClass
    End Function

    ''' <summary>
    ''' Splits the channels into groups holding at most a fixed number of PLC IOs each, so the
    ''' number of groups comes out at no more than NumberOfBlocksPerModule.
    ''' </summary>
    Public Function GetIOGroupsForPLCWizard(ByVal NumberOfBlocksPerModule As BlocksPerModule) As List(Of VeltaNoDictionary)

        ' NumberOfGroups is the rounded-up IO count per group: with 10 IOs and 4 blocks, Floor(10
        ' / 4) = 2, plus 1 for the remainder gives 3, and the loop then builds groups of 3, 3, 3
        ' and 1 IOs.
        Dim NumberOfGroups As Integer = Math.Floor(ChildrenIOs.Count / NumberOfBlocksPerModule)
        If ChildrenIOs.Count Mod NumberOfBlocksPerModule > 0 Then NumberOfGroups += 1

        'A Connection port group is linked to a block.
        Dim IOs As VeltaNoDictionary = ChildrenGenericChannels

        Dim BlockCounter As Integer = 0
        Dim IOGroupList As New List(Of VeltaNoDictionary)
        Dim CurrentIOGroup As New VeltaNoDictionary
        ' The first group is added up front, so the list is never empty and channels before the
        ' first IO land in it.
        IOGroupList.Add(CurrentIOGroup)
        'This dictionary contains the IO associated with the different blocks
        For i = 0 To IOs.Count - 1
            ' Channels that are not VeltaNoPLCIO join the current group without being counted.
            Dim localIO = TryCast(IOs.List(i), VeltaNoPLCIO)
            If localIO IsNot Nothing Then
                BlockCounter += 1
                ' Once the current group holds NumberOfGroups IOs, the next IO starts a new group
                ' and is counted as its first.
                If BlockCounter = NumberOfGroups + 1 Then
                    ' The IO that opens the new group is its first one.
                    BlockCounter = 1
                    CurrentIOGroup = New VeltaNoDictionary
                    IOGroupList.Add(CurrentIOGroup)
                End If
            End If
            CurrentIOGroup.Add(IOs.List(i))

        Next

        Return IOGroupList


    End Function
#End Region

#Region "Queries"

    ''' <summary>
    ''' Only GETCONNECTIONPORTSPERCHANNELS is handled here; every other query goes to the base
    ''' implementation.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult


        Dim PartList As New List(Of VeltaNoObject)

        Select Case BaseQuery

            Case "GETCONNECTIONPORTSPERCHANNELS"
                QueryResult.ResultList = GetConnectionPortsPerChannels()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' Lists every port of every wizard channel, in channel order.
    ''' </summary>
    Private Function GetConnectionPortsPerChannels() As List(Of VeltaNoObject)
        Dim PartList = New List(Of VeltaNoObject)

        For Each ConnectionPortGroup As VeltaNoConnectionPortGroup In ChildrenGenericChannels.List
            For Each ConnectionPort As VeltaNoConnectionPort In ConnectionPortGroup.GroupedConnectionPorts.List
                PartList.Add(ConnectionPort)
            Next
        Next
        Return PartList
    End Function


#End Region

#Region "Delete Object overloading"
    ''' <summary>
    ''' After the base deletion the parent PLC's caches, children included, are reset so its
    ''' ChildrenModules no longer lists this module.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True,
                                    Optional ByVal ConfirmationMessage As Boolean = True,
                                    Optional ByVal OverrideSystemObject As Boolean = False,
                                    Optional ByVal DeleteFromCutOperation As Boolean = False)

        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
        If ParentPLC IsNot Nothing Then
            ParentPLC.ResetCashedValues(True, Nothing)
        End If

    End Sub
#End Region

#Region "Get IO from connection port"
    ''' <summary>
    ''' Gives the port's group when that group is a VeltaNoPLCIO, otherwise Nothing.
    ''' </summary>
    Private Function GetIOFromConnectionPort(ByVal ConnectionPort As VeltaNoConnectionPort) As VeltaNoPLCIO
        Dim IO As VeltaNoPLCIO = TryCast(ConnectionPort.AssociatedConnectionPortGroup, VeltaNoPLCIO)
        If IO Is Nothing Then
            Return Nothing
        End If
        Return IO
    End Function

#End Region

#Region "Ribbon actions"
    ''' <summary>
    ''' Returns Nothing when there is no active UI or the user leaves the block count Undefined.
    ''' </summary>
    Public Overrides Function GetChannelsGroupToGenerate() As List(Of VeltaNoDictionary)
        If Session.ActiveUI Is Nothing Then Return Nothing
        Dim NumberOfBlocksPerModule = Session.ActiveUI.ShowPLCBlockPerModulesSelector()

        If NumberOfBlocksPerModule = BlocksPerModule.Undefined Then
            Return Nothing

        End If

        'Else user selected a number of blocks per module
        Dim IOGroupList As List(Of VeltaNoDictionary) = Nothing

        ' In Custom mode the user picks ports in the explorer with the "Terminals per channels"
        ' query, and the groups of those ports form a single group.
        If NumberOfBlocksPerModule = BlocksPerModule.Custom Then
            Dim Query = ExplorerQueries()("Terminals per channels")
            Dim SelectedObjects = Session.ActiveUI.ShowExplorer(Me, VeltaNoInterfaces.VeltaNoViewSetups.PartButtons,
                                                              TreeViewSetups.MultipleSelection, "",
                                                              Query, True, "", False, False, False, False)
            If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Return Nothing
            'Else get the ConnectionPortGroup out of connection ports
            Dim RequiredConnectionPortGroupsDictionary = New VeltaNoDictionary
            For Each SelectedObject In SelectedObjects
                Dim ConnectionPort = TryCast(SelectedObject, VeltaNoConnectionPort)
                ' Selected objects that are not ports, or ports without a group, are skipped; if
                ' none remain the method returns Nothing.
                If ConnectionPort IsNot Nothing AndAlso ConnectionPort.AssociatedConnectionPortGroup IsNot Nothing Then
                    RequiredConnectionPortGroupsDictionary.Add(ConnectionPort.AssociatedConnectionPortGroup)
                End If
            Next
            If RequiredConnectionPortGroupsDictionary.Count = 0 Then Return Nothing
            'Then return
            IOGroupList = New List(Of VeltaNoDictionary) From {RequiredConnectionPortGroupsDictionary}
        Else
            ' Any other choice splits the channels automatically by the chosen number of blocks.
            IOGroupList = GetIOGroupsForPLCWizard(NumberOfBlocksPerModule)
        End If
        'Return
        Return IOGroupList

    End Function


    ''' <summary>
    ''' For a module under a PLC: a paste in the same root keeps the current parent PLC, a different
    ''' root uses that root's current PLC, or one obtained through GetOrCreatePLC; modules without a
    ''' parent PLC use the base rule.
    ''' </summary>
    Public Overrides Function GetSecondaryPasteParent(PrimaryPasteParent As VeltaNoObject) As VeltaNoObject
        If ParentPLC IsNot Nothing Then
            Select Case True
                Case ParentPLC.RootObject Is PrimaryPasteParent.RootObject
                    Return ParentPLC
                Case PrimaryPasteParent.RootWorkObject.CurrentPLC IsNot Nothing
                    Return PrimaryPasteParent.RootWorkObject.CurrentPLC
                Case Else
                    Return PrimaryPasteParent.RootWorkObject.GetOrCreatePLC()

            End Select
        End If
        Return MyBase.GetSecondaryPasteParent(PrimaryPasteParent)
    End Function

    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate

        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        End If



        ' The "Assign to PLC" item goes on the Home tab's PLC section only for modules that are
        ' not root objects; the base then adds its own items to the same template.
        If Not IsRootObject Then

            Dim InsertTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
            'Ribbon Sections
            Dim PLCSection = InsertTab.GetOrCreateSection("PLC section", "")


            PLCSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, cstAssignToPLC, VeltaNoRibbonItem.Sizes.Large, "Assign to PLC", Me, cstAssignToPLC, True, False, Nothing, False, "")

        End If

        Return MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
    End Function

    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        ' Matching uses the elementary function call, and every other call reaches the base with
        ' MultiItems forced to False.
        Select Case RibbonItem.GetElementaryFunctionCall()
            Case cstAssignToPLC
                AssignToPLC()
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, False)
        End Select
    End Sub
    ''' <summary>
    ''' Without a given PLC the user picks one in an explorer opened on the root, using the "All
    ''' PLCs" query when the root defines it.
    ''' </summary>
    Private Sub AssignToPLC(Optional ByVal SelectedPLC As VeltaNoPLC = Nothing)
        If IsRootObject Then Exit Sub

        If SelectedPLC Is Nothing Then

            'Ask user to select the PLC.
            If Session.ActiveUI Is Nothing Then Exit Sub
            Dim Query As VeltaNoExplorerQuery = Nothing
            If Me.RootObject.ExplorerQueries().ContainsKey("All PLCs") Then Query = Me.RootObject.ExplorerQueries()("All PLCs")
            Dim SelectedObjects = Session.ActiveUI.ShowExplorer(Me.RootObject, VeltaNoInterfaces.VeltaNoViewSetups.FullSelection,
                                                          TreeViewSetups.MultipleSelection, "",
                                                          Query, True, "", False, False, False, False)
            If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub
            ' Only the first selected object is used; if it is not a PLC the method ends in the
            ' next check.
            SelectedPLC = TryCast(SelectedObjects(0), VeltaNoPLC)
        End If

        ' Exits too when the chosen PLC is already the parent, so the module is not cut and pasted
        ' back in place.
        If SelectedPLC Is Nothing OrElse SelectedPLC Is Me.ParentPLC Then Exit Sub
        'Else reassign the module to the PLC
        'First cut the module
        Session.ClipBoard.Clear()
        ' The clipboard is cleared first so the paste brings in only this module, and cleared
        ' again afterwards so the module does not stay on it.
        Me.Cut(False, False, True)
        'Then paste the module to the linked PLC.
        SelectedPLC.Paste(False, False, True, Nothing)
        'And clear the clipboard
        Session.ClipBoard.Clear()
    End Sub
#End Region

End Class
