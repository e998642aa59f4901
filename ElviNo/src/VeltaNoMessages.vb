' Loads a table of user messages from an embedded resource when an instance is built, keyed by
' message ID. Callers can look messages up and mark them as acknowledged. The constructor fills
' the dictionary once through LoadMessages, and GetMessage and LoadGotItClicked then read and
' change entries in that same dictionary. MessageIDsList gathers the ID strings that callers pass
' to GetMessage.
Option Explicit On
Option Strict On


Public Class VeltaNoMessages
    'ID are defined as following (without the '*' of course)
    'VeltaNoWorkObject_SaveMessage

    'The MessagesList is the core of the messages system
    Private _Messages As New Dictionary(Of String, VeltaNoMessage)

    Public Sub New()
        LoadMessages()
    End Sub

    'The list of Messages comes via MessagesList
    Public ReadOnly Property MessagesList() As Dictionary(Of String, VeltaNoMessage)
        Get
            ' Returns the field itself rather than a copy, so a caller that adds, removes or edits
            ' entries changes what GetMessage and LoadGotItClicked see.
            Return _Messages
        End Get
    End Property

    ''' <summary>
    ''' Builds one VeltaNoMessage per resource line and keys it by the ID that message reports.
    ''' Lines must be separated by the exact CR LF pair, because that is the only separator the
    ''' split uses.
    ''' </summary>
    Private Sub LoadMessages()
        'Load the MessageIDs from the properties
        'Messages list start on line 1, line 0 is UNKNOWN_MESSAGE_ID and contains the
        'not found message
        'So the ID of eahc line is incremented by one compared to the message list in the properties file
        Dim MessagesTable() As String = My.Resources.MessageIDs.Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim i As Integer
        For i = 1 To MessagesTable.GetUpperBound(0)
            ' Empty or whitespace-only lines, such as the empty piece after a trailing CR LF, are
            ' skipped before any message is built.
            If MessagesTable(i).Trim <> "" Then
                Dim NewMessage As New VeltaNoMessage(MessagesTable(i))
                ' When two lines produce the same ID, the first one read is kept and later ones
                ' are dropped, so no duplicate-key exception is raised.
                If Not MessagesList.ContainsKey(NewMessage.ID) Then MessagesList.Add(NewMessage.ID, NewMessage)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each constant's value equals its own name. GetMessage finds a message for one of them only
    ''' if some resource line produced that exact ID.
    ''' </summary>
    Public Structure MessageIDsList
        Public Const VeltaNoWorkObject_SaveMessage As String = "VeltaNoWorkObject_SaveMessage"
        Public Const VeltaNoWorkObject_SaveMessage2 As String = "VeltaNoWorkObject_SaveMessage2"
        Public Const VeltaNoWorkObject_ReplaceChildWithCatalogueItem As String = "VeltaNoWorkObject_ReplaceChildWithCatalogueItem"
        Public Const VeltaNoWorkObject_LinkWithCompatibleConnectionPort As String = "VeltaNoWorkObject_LinkWithCompatibleConnectionPort"
        Public Const VeltaNoWorkObject_Navigate As String = "VeltaNoWorkObject_Navigate"
        Public Const VeltaNoWorkObject_AddWorkObject As String = "VeltaNoWorkObject_AddWorkObject"
        Public Const VeltaNoWorkObject_CreateTerminalStrip1 As String = "VeltaNoWorkObject_CreateTerminalStrip1"
        Public Const VeltaNoWorkObject_CreateTerminalStrip2 As String = "VeltaNoWorkObject_CreateTerminalStrip2"
        Public Const VeltaNoWorkBlock_SetWorkFieldClass As String = "VeltaNoWorkBlock_SetWorkFieldClass"
        Public Const VeltaNoGraphicalBlock_SetInsertionPoint As String = "VeltaNoGraphicalBlock_SetInsertionPoint"
        Public Const VeltaNoGraphicalGrouping_SetInsertionPoint As String = "VeltaNoGraphicalGrouping_SetInsertionPoint"
        Public Const VeltaNoConnection_SetEquipotentialClassAfterCreation As String = "VeltaNoConnection_SetEquipotentialClassAfterCreation"
        Public Const VeltaNoLibraryFolder_DeleteObject As String = "VeltaNoLibraryFolder_DeleteObject"
        Public Const VeltaNoSheet_New1 As String = "VeltaNoSheet_New1"
        Public Const VeltaNoSheet_New2 As String = "VeltaNoSheet_New2"
        Public Const VeltaNoSheet_DeleteObject As String = "VeltaNoSheet_DeleteObject"
        Public Const VeltaNoFileSystem_Load As String = "VeltaNoFileSystem_Load"
        Public Const VeltaNoSession_DisplayVersionInfo As String = "VeltaNoSession_DisplayVersionInfo"
        Public Const VeltaNoClipBoard_CheckPasteCompatibility As String = "VeltaNoClipBoard_CheckPasteCompatibility"
        Public Const VeltaNoProperty_ValueHolderChanged As String = "VeltaNoProperty_ValueHolderChanged"
        Public Const VeltaNoTerminalLevel_BridgeLevels As String = "VeltaNoTerminalLevel_BridgeLevels"
        Public Const VeltaNoGridCell_ProcessVeltaNoObjectDoubleClick As String = "VeltaNoGridCell_ProcessVeltaNoObjectDoubleClick"
        Public Const VeltaNoGraphicalTerminalJunction_JustGotPasted1 As String = "VeltaNoGraphicalTerminalJunction_JustGotPasted1"
        Public Const VeltaNoGraphicalTerminalJunction_JustGotPasted2 As String = "VeltaNoGraphicalTerminalJunction_JustGotPasted2"
        Public Const VeltaNoTerminalJunction_BridgeJunctions As String = "VeltaNoTerminalJunction_BridgeJunctions"
        Public Const VeltaNoTerminalJunction_WireSide As String = "VeltaNoTerminalJunction_WireSide"
        Public Const VeltaNoTerminalJunction_Split As String = "VeltaNoTerminalJunction_Split"
        Public Const VeltaNoTerminalStrip_RaiseEvent_ObjectValueChanged As String = "VeltaNoTerminalStrip_RaiseEvent_ObjectValueChanged"
        Public Const VeltaNoLocation_InsureJunctionPresence As String = "VeltaNoLocation_InsureJunctionPresence"
        Public Const VeltaNoGridRow_DefineJunctionsForLocation As String = "VeltaNoGridRow_DefineJunctionsForLocation"
        Public Const VeltaNoGridRow_AssignJunctionToTerminalStrip As String = "VeltaNoGridRow_AssignJunctionToTerminalStrip"
        Public Const VeltaNoGridRow_StackTerminalStrip As String = "VeltaNoGridRow_StackTerminalStrip"
        Public Const VeltaNoGridRow_StackTerminalStrip_A As String = "VeltaNoGridRow_StackTerminalStrip_A"
        Public Const VeltaNoGraphicalPLCModule_JustGotPasted As String = "VeltaNoGraphicalPLCModule_JustGotPasted"
        Public Const VeltaNoWorkObject_RenumberStructure As String = "VeltaNoWorkObject_RenumberStructure"
        Public Const VeltaNoWorkObject_ModifyBuiltSystemOn As String = "VeltaNoWorkObject_ModifyBuiltSystemOn"
        Public Const VeltaNoWorkObject_ModifyBuiltSystemOff As String = "VeltaNoWorkObject_ModifyBuiltSystemOff"
        Public Const VeltaNoConnectionPointAndPointGroup_MapWithConnectionPortGroupAndPortGroup As String = "VeltaNoConnectionPointAndPointGroup_MapWithConnectionPortGroupAndPortGroup"
        Public Const VeltaNoGraphicalObject_DeleteObject As String = "VeltaNoGraphicalObject_DeleteObject"
        Public Const VeltaNoGraphicalPLCModule_DeleteObject As String = "VeltaNoGraphicalPLCModule_DeleteObject"
        Public Const VeltaNoSession_InitialiseSession As String = "VeltaNoSession_InitialiseSession"
        Public Const VeltaNoSession_InitialiseSession2 As String = "VeltaNoSession_InitialiseSession2"
        Public Const VeltaNoSession_GetViewerStatusForFunctionCall As String = "VeltaNoSession_GetViewerStatusForFunctionCall"
        Public Const VeltaNoRevision_CanRevisionByClosed_1 As String = "VeltaNoRevision_CanRevisionByClosed_1"
        Public Const VeltaNoRevision_CanRevisionByClosed_2 As String = "VeltaNoRevision_CanRevisionByClosed_2"
        Public Const VeltaNoLayoutBlock_DeleteObject As String = "VeltaNoLayoutBlock_DeleteObject"
        Public Const VeltaNoConnectionPointGroup_DeleteObject As String = "VeltaNoConnectionPointGroup_DeleteObject"
        Public Const VeltaNoMenuAndRibbonTemplate_ExecuteDoubleClick As String = "VeltaNoMenuAndRibbonTemplate_ExecuteDoubleClick"
        Public Const VeltaNoEditorForm_CreatePLCModuleGraphicalBlock As String = "VeltaNoEditorForm_CreatePLCModuleGraphicalBlock"
        Public Const VeltaNoGraphicalEditorItem_Save As String = "VeltaNoGraphicalEditorItem_Save"
        Public Const VeltaNoEditorForm_CreatePLCModuleGraphicalBlock2 As String = "VeltaNoEditorForm_CreatePLCModuleGraphicalBlock2"
        Public Const VeltaNoClass_DefineClassIcon As String = "VeltaNoClass_DefineClassIcon"
        Public Const VeltaNoEditorForm_CreatePLCModuleGraphicalBlock3 As String = "VeltaNoEditorForm_CreatePLCModuleGraphicalBlock3"
    End Structure

    ''' <summary>
    ''' The lookup uses the dictionary's default string comparer, so it is exact and case-sensitive.
    ''' Any unknown ID returns Nothing rather than an exception, so callers must check the result.
    ''' </summary>
    Public Function GetMessage(ByVal MessageID As String) As VeltaNoMessage
        If MessagesList.ContainsKey(MessageID) Then
            Return MessagesList.Item(MessageID)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Restores acknowledgement flags from a saved semicolon-separated list. For example, "A;;B"
    ''' splits into "A", "" and "B"; the empty piece is skipped, and A and B get GotItClicked set if
    ''' they exist. Flags are only set to True here, never cleared.
    ''' </summary>
    Public Sub LoadGotItClicked(GotItsaved As String)
        ' An empty or whitespace-only string leaves every flag as it was.
        If GotItsaved.Trim = "" Then Exit Sub
        Dim IDList() As String = GotItsaved.Split(";"c)
        Dim i As Integer
        For i = 0 To IDList.GetUpperBound(0)
            Dim ID As String = IDList(i)
            ' Only this emptiness test trims the piece; the lookup below uses it as written, so "
            ' A" does not match the key "A".
            If ID.Trim <> "" Then
                If MessagesList.ContainsKey(ID) Then
                    MessagesList.Item(ID).GotItClicked = True
                End If
            End If
        Next
    End Sub

End Class
