Option Explicit On
Option Strict On


''' <summary>
''' Holds every user message keyed by its ID, filled once from the MessageIDs resource when the
''' instance is built, together with each message's acknowledged state.
''' </summary>
Public Class SkyCadMessages
    'ID are defined as following (without the '*' of course)
    'SkyCadWorkObject_SaveMessage

    'The MessagesList is the core of the messages system
    Private _Messages As New Dictionary(Of String, SkyCadMessage)

    ''' <summary>
    ''' Each new instance reads and parses the resource again; no state is shared between
    ''' instances.
    ''' </summary>
    Public Sub New()
        LoadMessages()
    End Sub

    'The list of Messages comes via MessagesList
    Public ReadOnly Property MessagesList() As Dictionary(Of String, SkyCadMessage)
        Get
            ' Returns the live dictionary, so anything a caller adds or removes changes what
            ' GetMessage and LoadGotItClicked see.
            Return _Messages
        End Get
    End Property

    ''' <summary>
    ''' Lines are split on CRLF only, so the resource text has to keep CRLF line endings to
    ''' yield one message per line.
    ''' </summary>
    Private Sub LoadMessages()
        'Load the MessageIDs from the properties
        'Messages list start on line 1, line 0 is UNKNOWN_MESSAGE_ID and contains the
        'not found message
        'So the ID of eahc line is incremented by one compared to the message list in the properties file
        Dim MessagesTable() As String = My.Resources.MessageIDs.Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim i As Integer
        ' Starting at 1 means index 0 never becomes a message, whatever it holds.
        For i = 1 To MessagesTable.GetUpperBound(0)
            ' Blank or whitespace-only lines are skipped.
            If MessagesTable(i).Trim <> "" Then
                Dim NewMessage As New SkyCadMessage(MessagesTable(i))
                ' When two lines give the same ID, the first one wins and later ones are
                ' dropped without error.
                If Not MessagesList.ContainsKey(NewMessage.ID) Then MessagesList.Add(NewMessage.ID, NewMessage)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each constant has to match an ID in the resource text exactly; an ID missing there makes
    ''' GetMessage return Nothing.
    ''' </summary>
    Public Structure MessageIDsList
        Public Const SkyCadWorkObject_SaveMessage As String = "SkyCadWorkObject_SaveMessage"
        Public Const SkyCadWorkObject_SaveMessage2 As String = "SkyCadWorkObject_SaveMessage2"
        Public Const SkyCadWorkObject_ReplaceChildWithCatalogueItem As String = "SkyCadWorkObject_ReplaceChildWithCatalogueItem"
        Public Const SkyCadWorkObject_LinkWithCompatibleConnectionPort As String = "SkyCadWorkObject_LinkWithCompatibleConnectionPort"
        Public Const SkyCadWorkObject_Navigate As String = "SkyCadWorkObject_Navigate"
        Public Const SkyCadWorkObject_AddWorkObject As String = "SkyCadWorkObject_AddWorkObject"
        Public Const SkyCadWorkObject_CreateTerminalStrip1 As String = "SkyCadWorkObject_CreateTerminalStrip1"
        Public Const SkyCadWorkObject_CreateTerminalStrip2 As String = "SkyCadWorkObject_CreateTerminalStrip2"
        Public Const SkyCadWorkBlock_SetWorkFieldClass As String = "SkyCadWorkBlock_SetWorkFieldClass"
        Public Const SkyCadGraphicalBlock_SetInsertionPoint As String = "SkyCadGraphicalBlock_SetInsertionPoint"
        Public Const SkyCadGraphicalGrouping_SetInsertionPoint As String = "SkyCadGraphicalGrouping_SetInsertionPoint"
        Public Const SkyCadConnection_SetEquipotentialClassAfterCreation As String = "SkyCadConnection_SetEquipotentialClassAfterCreation"
        Public Const SkyCadLibraryFolder_DeleteObject As String = "SkyCadLibraryFolder_DeleteObject"
        Public Const SkyCadSheet_New1 As String = "SkyCadSheet_New1"
        Public Const SkyCadSheet_New2 As String = "SkyCadSheet_New2"
        Public Const SkyCadSheet_DeleteObject As String = "SkyCadSheet_DeleteObject"
        Public Const SkyCadFileSystem_Load As String = "SkyCadFileSystem_Load"
        Public Const SkyCadSession_DisplayVersionInfo As String = "SkyCadSession_DisplayVersionInfo"
        Public Const SkyCadClipBoard_CheckPasteCompatibility As String = "SkyCadClipBoard_CheckPasteCompatibility"
        Public Const SkyCadProperty_ValueHolderChanged As String = "SkyCadProperty_ValueHolderChanged"
        Public Const SkyCadTerminalLevel_BridgeLevels As String = "SkyCadTerminalLevel_BridgeLevels"
        Public Const SkyCadGridCell_ProcessSkyCadObjectDoubleClick As String = "SkyCadGridCell_ProcessSkyCadObjectDoubleClick"
        Public Const SkyCadGraphicalTerminalJunction_JustGotPasted1 As String = "SkyCadGraphicalTerminalJunction_JustGotPasted1"
        Public Const SkyCadGraphicalTerminalJunction_JustGotPasted2 As String = "SkyCadGraphicalTerminalJunction_JustGotPasted2"
        Public Const SkyCadTerminalJunction_BridgeJunctions As String = "SkyCadTerminalJunction_BridgeJunctions"
        Public Const SkyCadTerminalJunction_WireSide As String = "SkyCadTerminalJunction_WireSide"
        Public Const SkyCadTerminalJunction_Split As String = "SkyCadTerminalJunction_Split"
        Public Const SkyCadTerminalStrip_RaiseEvent_ObjectValueChanged As String = "SkyCadTerminalStrip_RaiseEvent_ObjectValueChanged"
        Public Const SkyCadLocation_InsureJunctionPresence As String = "SkyCadLocation_InsureJunctionPresence"
        Public Const SkyCadGridRow_DefineJunctionsForLocation As String = "SkyCadGridRow_DefineJunctionsForLocation"
        Public Const SkyCadGridRow_AssignJunctionToTerminalStrip As String = "SkyCadGridRow_AssignJunctionToTerminalStrip"
        Public Const SkyCadGridRow_StackTerminalStrip As String = "SkyCadGridRow_StackTerminalStrip"
        Public Const SkyCadGridRow_StackTerminalStrip_A As String = "SkyCadGridRow_StackTerminalStrip_A"
        Public Const SkyCadGraphicalPLCModule_JustGotPasted As String = "SkyCadGraphicalPLCModule_JustGotPasted"
        Public Const SkyCadWorkObject_RenumberStructure As String = "SkyCadWorkObject_RenumberStructure"
        Public Const SkyCadWorkObject_ModifyBuiltSystemOn As String = "SkyCadWorkObject_ModifyBuiltSystemOn"
        Public Const SkyCadWorkObject_ModifyBuiltSystemOff As String = "SkyCadWorkObject_ModifyBuiltSystemOff"
        Public Const SkyCadConnectionPointAndPointGroup_MapWithConnectionPortGroupAndPortGroup As String = "SkyCadConnectionPointAndPointGroup_MapWithConnectionPortGroupAndPortGroup"
        Public Const SkyCadGraphicalObject_DeleteObject As String = "SkyCadGraphicalObject_DeleteObject"
        Public Const SkyCadGraphicalPLCModule_DeleteObject As String = "SkyCadGraphicalPLCModule_DeleteObject"
        Public Const SkyCadSession_InitialiseSession As String = "SkyCadSession_InitialiseSession"
        Public Const SkyCadSession_InitialiseSession2 As String = "SkyCadSession_InitialiseSession2"
        Public Const SkyCadSession_GetViewerStatusForFunctionCall As String = "SkyCadSession_GetViewerStatusForFunctionCall"
        Public Const SkyCadRevision_CanRevisionByClosed_1 As String = "SkyCadRevision_CanRevisionByClosed_1"
        Public Const SkyCadRevision_CanRevisionByClosed_2 As String = "SkyCadRevision_CanRevisionByClosed_2"
        Public Const SkyCadLayoutBlock_DeleteObject As String = "SkyCadLayoutBlock_DeleteObject"
        Public Const SkyCadConnectionPointGroup_DeleteObject As String = "SkyCadConnectionPointGroup_DeleteObject"
        Public Const SkyCadMenuAndRibbonTemplate_ExecuteDoubleClick As String = "SkyCadMenuAndRibbonTemplate_ExecuteDoubleClick"
        Public Const SkyCadEditorForm_CreatePLCModuleGraphicalBlock As String = "SkyCadEditorForm_CreatePLCModuleGraphicalBlock"
        Public Const SkyCadGraphicalEditorItem_Save As String = "SkyCadGraphicalEditorItem_Save"
        Public Const SkyCadEditorForm_CreatePLCModuleGraphicalBlock2 As String = "SkyCadEditorForm_CreatePLCModuleGraphicalBlock2"
        Public Const SkyCadClass_DefineClassIcon As String = "SkyCadClass_DefineClassIcon"
        Public Const SkyCadEditorForm_CreatePLCModuleGraphicalBlock3 As String = "SkyCadEditorForm_CreatePLCModuleGraphicalBlock3"
    End Structure

    ''' <summary>
    ''' Lookup is case-sensitive and returns Nothing for an unknown ID, so callers must test the
    ''' result before use.
    ''' </summary>
    Public Function GetMessage(ByVal MessageID As String) As SkyCadMessage
        If MessagesList.ContainsKey(MessageID) Then
            Return MessagesList.Item(MessageID)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' GotItsaved is a semicolon-separated list of IDs. Flags are only ever set to True here,
    ''' never cleared, and unknown IDs are ignored. For example "A;;B" marks A and B and skips
    ''' the empty middle entry.
    ''' </summary>
    Public Sub LoadGotItClicked(GotItsaved As String)
        If GotItsaved.Trim = "" Then Exit Sub
        Dim IDList() As String = GotItsaved.Split(";"c)
        Dim i As Integer
        For i = 0 To IDList.GetUpperBound(0)
            Dim ID As String = IDList(i)
            ' Only the emptiness test trims; the lookup uses the entry as it is, so " A" does
            ' not match "A".
            If ID.Trim <> "" Then
                If MessagesList.ContainsKey(ID) Then
                    MessagesList.Item(ID).GotItClicked = True
                End If
            End If
        Next
    End Sub

End Class
