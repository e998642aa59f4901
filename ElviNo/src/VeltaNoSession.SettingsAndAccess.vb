' Saves and loads the session's settings as an XML file in the user's application-data folder, and
' holds assorted session actions for printing, drawing, pasting, undo and feature gating.
' SaveSessionSettings and ReadSessionSettings build the same path from the same constants, so the
' file one writes is the file the other reads. Feature gating runs from
' GetViewerStatusForFunctionCall into GetFunctionCallLevel, which turns an action name into a
' required level from 1 to 3. When an action is refused and the user chooses to,
' SendRequestForTrial opens a trial request in the browser.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Partial Public Class VeltaNoSession
    Inherits VeltaNoObject
    Public Sub SaveSessionSettings()
        Try
            Dim LocalVeltaNoMessage As VeltaNoMessage
            Dim LocalApplicationDataFolder As String
            LocalApplicationDataFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
            ' The string is rebuilt from scratch on each save, with every ID preceded by a
            ' semicolon: messages 5 and 9 give ";5;9", and none clicked gives an empty string.
            GotItClicked = ""
            For Each LocalKeyValuePair As KeyValuePair(Of String, VeltaNoMessage) In Messages.MessagesList
                LocalVeltaNoMessage = LocalKeyValuePair.Value
                If LocalVeltaNoMessage.GotItClicked Then
                    GotItClicked = GotItClicked & ";" & LocalVeltaNoMessage.ID
                End If
            Next
            Dim LocalVeltaNoSessionSettings As New VeltaNoSessionSettings
            For Each LocalVeltaNoSetting As VeltaNoSetting In Settings.List
                ' The first-startup setting is forced to the FALSE constant before it is copied,
                ' so the saved file never records this session as a first start.
                If LocalVeltaNoSetting.Name = cstVeltaNoSettingFirstStartUp Then
                    LocalVeltaNoSetting(True) = VeltaNoObject.cstVeltaNoFALSE
                End If
                LocalVeltaNoSessionSettings.Add(LocalVeltaNoSetting.Name, LocalVeltaNoSetting(False))
            Next
            ' A False result from SaveToXML and any thrown exception both end in a message box, so
            ' a failed save never propagates to the caller.
            If Not VeltaNoFileSystem.SaveToXML(LocalVeltaNoSessionSettings, LocalApplicationDataFolder & Path.DirectorySeparatorChar & cstVeltaNoSettingsFolderName & Path.DirectorySeparatorChar & cstVeltaNoSettingsFileName) Then
                ShowMessage("An error occured trying to save settings to disk.", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End If
        Catch ex As Exception
            ShowMessage("An error occured trying to save settings to disk." & vbCrLf & "Error detail:" & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try
    End Sub
    ''' <summary>
    ''' A missing file yields a fresh default settings object rather than an error, so the first run
    ''' works without a settings file on disk.
    ''' </summary>
    Private Function ReadSessionSettings() As VeltaNoSessionSettings
        Dim LocalApplicationDataFolder As String
        LocalApplicationDataFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
        Dim SettingsFile As String = LocalApplicationDataFolder & Path.DirectorySeparatorChar & cstVeltaNoSettingsFolderName & Path.DirectorySeparatorChar & cstVeltaNoSettingsFileName
        If Not File.Exists(SettingsFile) Then
            Return New VeltaNoSessionSettings
        Else
            Return New VeltaNoSessionSettings(SettingsFile)
        End If
    End Function
    ''' <summary>
    ''' Nothing happens when OpenedUIs has never been set; otherwise each opened UI sets its own
    ''' ribbon.
    ''' </summary>
    Private Sub ResetRibbonOnUIs()
        If OpenedUIs Is Nothing Then
            Exit Sub
        End If
        For Each LocalVeltaNoUI As VeltaNoInterfaces.IVeltaNoUI In OpenedUIs
            LocalVeltaNoUI.SetRibbon()
        Next
    End Sub
    ''' <summary>
    ''' With no active UI the work object keeps whatever state it last stored.
    ''' </summary>
    Public Sub SaveUIStateOnClosing(ByVal WorkObject As VeltaNoWorkObject)
        If ActiveUI Is Nothing Then
            Exit Sub
        End If
        WorkObject.UIStateWhenLastClosed = ActiveUI.GetUIStatsForWorkObject(WorkObject)
    End Sub
    ''' <summary>
    ''' Only an empty name opens the dialog, which starts from the current print document's settings
    ''' and copies its settings back once it closes; a non-empty name leaves the settings unchanged.
    ''' </summary>
    Public Sub SetPrinter(Optional ByVal PrinterName As String = "")
        If PrinterName = "" Then
            Dim PrintDialog As New PrintDialog
            PrintDialog.PrinterSettings = CurrentPrintDocument.PrinterSettings
            PrintDialog.ShowDialog()
            CurrentPrintDocument.PrinterSettings = PrintDialog.PrinterSettings
        End If
    End Sub
    Public Sub SetPortraitOrientation()
        ' After the flag changes, the active UI, if there is one, sets its ribbon again.
        CurrentPrintDocument.DefaultPageSettings.Landscape = False
        If ActiveUI IsNot Nothing Then
            ActiveUI.SetRibbon()
        End If
    End Sub
    Public Sub SetLandscapeOrientation()
        CurrentPrintDocument.DefaultPageSettings.Landscape = True
        If ActiveUI IsNot Nothing Then
            ActiveUI.SetRibbon()
        End If
    End Sub
    ''' <summary>
    ''' The graphical element is only checked for Nothing; in that case the Graphics transform is
    ''' left as it was.
    ''' </summary>
    Public Sub InvertGraphicsCoordinates(ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal SourceVeltaNoGraphicalElement As VeltaNoGraphicalElement)
        If SourceVeltaNoGraphicalElement Is Nothing Then
            Exit Sub
        End If
        'Translatemode to correct for the image reversal
        Dim ReverseYMatrix As New Drawing2D.Matrix(1, 0, 0, -1, 0, 0)
        ReverseYMatrix.Translate(0, -GraphicalDisplayGraphics.ClipBounds.Height)
        ' Assigning Transform replaces any transform already set on the Graphics rather than
        ' combining with it.
        GraphicalDisplayGraphics.Transform = ReverseYMatrix
        ReverseYMatrix.Dispose()
    End Sub
    ''' <summary>
    ''' This is the same flip as InvertGraphicsCoordinates, but it uses the page bounds height,
    ''' since printing works against the page rather than a clip region.
    ''' </summary>
    Public Sub InvertGraphicsCoordinatesPrint(ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal PageBounds As System.Drawing.Rectangle)
        'Translatemode to correct for the image reversal
        Dim ReverseYMatrix As New Drawing2D.Matrix(1, 0, 0, -1, 0, 0)
        ReverseYMatrix.Translate(0, -PageBounds.Height)
        GraphicalDisplayGraphics.Transform = ReverseYMatrix
        ReverseYMatrix.Dispose()
    End Sub
    ''' <summary>
    ''' VeltaNoTypeTest's result is matched against True, so a sheet target returns Disallow and any
    ''' other target returns Allow.
    ''' </summary>
    Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses
        Dim IsSheet As Boolean = True
        Select Case VeltaNoTypeTest(ObjectToPasteOn, GetType(VeltaNoSheet))
            Case IsSheet
                Return AllowAsChildStatuses.Disallow
            Case Else
                Return AllowAsChildStatuses.Allow
        End Select
    End Function
#Region "Undo"
    Public Sub CancelLastUserAction()
        Dim CanPartManagerUndoLastAction As Boolean = True
        Undo(CanPartManagerUndoLastAction)
    End Sub
#End Region
    ''' <summary>
    ''' Returns -1 when the action is allowed, and otherwise the level the action needs.
    ''' FunctionCallLevel is ByRef and is always overwritten with the computed level.
    ''' </summary>
    Public Function GetViewerStatusForFunctionCall(ByVal FunctionCall As String, Optional ByVal DisplayMessage As Boolean = False, Optional ByRef FunctionCallLevel As Integer = 1) As Integer
        GetViewerStatusForFunctionCall = -1
        FunctionCallLevel = GetFunctionCallLevel(FunctionCall)
        If DisplayMessage Then
            ' When DisplayMessage is set, the click count is raised on every call, whether or not
            ' the action turns out to be allowed.
            VeltaNoGlobalStuff.Session.GetIncreasedClickCount(FunctionCallLevel)
        End If
        ' View level below 2 blocks every action of level 2 or 3, and view level 2 blocks only
        ' level 3. For example, at view level 2 "ResetRevisions" (level 2) returns -1, while
        ' "OpenSystem" (level 3) returns 3. View level 3 or higher blocks nothing.
        Select Case ViewLevel
            Case Is < 2
                If FunctionCallLevel > 1 Then
                    GetViewerStatusForFunctionCall = FunctionCallLevel
                End If
            Case 2
                If FunctionCallLevel > 2 Then
                    GetViewerStatusForFunctionCall = FunctionCallLevel
                End If
            Case Else
                'No restrictions
        End Select
        If GetViewerStatusForFunctionCall > -1 Then
            If DisplayMessage Then
                ' No dialog is shown while a threaded process runs, and a trial request is sent
                ' only when the dialog returns exactly this button text.
                If Not VeltaNoThreadingProcess.ThreadingInProcess Then
                    If DisplayViewlevelMessage(GetViewerStatusForFunctionCall) = "Request a trial license" Then
                        SendRequestForTrial(FunctionCallLevel)
                    End If
                End If
            End If
        End If
    End Function
    Private Sub SendRequestForTrial(ByVal LicenseLevel As Integer)
        ' Level 2 asks for "Advanced" and any higher level asks for "Pro"; level 1 or less needs
        ' nothing, so the method returns early.
        If LicenseLevel <= 1 Then Exit Sub
        Dim ProVersion As String = ""
        Select Case LicenseLevel
            Case 2
                ProVersion = "Advanced"
            Case Else
                ProVersion = "Pro"
        End Select
        ' The words are joined with plus signs, which a query string reads as spaces.
        Dim Question As String = ProVersion & "+trial+License+Request+From+Within+VeltaNo"
        Try
            If CurrentView Is Nothing OrElse CurrentView.LatestViewState Is Nothing Then
                VeltaNoGlobalStuff.Session.ShowMessage("There was an issue requesting a trial license.", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Exit Sub
            End If
            Dim LocalString As String = Uri.EscapeDataString(CurrentView.LatestViewState.VeltaNoUserEmail)
            ' A missing user name becomes an empty string before escaping. The email and name are
            ' percent-escaped so that characters such as & cannot split the query.
            Dim LocalUserName As String = Uri.EscapeDataString(If(CurrentView.LatestViewState.VeltaNoUserName, ""))
            ' Process.Start opens the address with the system's default handler, normally the web
            ' browser.
            Process.Start("https://trial-requests.example/RequestTrial.php?Name=" & LocalUserName & "&Email=" & LocalString & "&Question=" & Question)
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("There was an issue requesting a trial license." & vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try
    End Sub
    ''' <summary>
    ''' Any name not listed keeps the default level 1. The name is first passed through
    ''' GetControledParentClassForObjectCreation, and only the returned name is matched.
    ''' </summary>
    Private Function GetFunctionCallLevel(ByVal FunctionCall As String) As Integer
        GetFunctionCallLevel = 1
        FunctionCall = GetControledParentClassForObjectCreation(FunctionCall)
        ' The first matching Case wins, so a name listed twice would take the earlier level. For
        ' example, "CreateObject:Connector" gives 2, "CreateObject:Harness" gives 3, and an
        ' unlisted name gives 1.
        Select Case FunctionCall
            Case cstShowSpaceOccupation, "AddSystem", "CreateSubItem:System", cstCreateSystemFromTemplate, "OpenSystem", "DesignBySystem"
                GetFunctionCallLevel = 3
            Case "RenumberConnectorPins"
                GetFunctionCallLevel = 2
            Case "InsertCableIndicator", "SwapCableWires", "RenumberCableWires", "UpdateCabling", "FlipCable"
                GetFunctionCallLevel = 2
            Case "CreateSubItem:Connector", "CreateObject:Connector", "CreateSubItem:Connector pin", "CreateObject:Connector pin"
                GetFunctionCallLevel = 2
            Case "ImportIOList", "AssignExistingIOs", "AutoInsertCommons", "AssignIOsToModule", "AssignIOsToPLCModule", "AssignIO"
                GetFunctionCallLevel = 2
            Case "CreateExcelExport", "CreateCSVExport"
                GetFunctionCallLevel = 2
            Case "CreateSubItem:Wire", "CreateObject:Wire", "CreateObject:System", "EditObject:System"
                GetFunctionCallLevel = 2
            Case "CreateObject:Layout block", "DeleteObject:Layout block", "EditObject:Layout block", "LayoutElement", "SpecifyPosition", "SetLayoutDimension", "LayoutFromCatalogue"
                GetFunctionCallLevel = 2
            Case "AddPinOutAttribute", "InsertInsertPinOutBlock", "InsertLayoutRepresentationOnCurrentSheet"
                GetFunctionCallLevel = 2
            Case "StackTerminalStrip", "MergeTerminals", "UnstackTerminals", "GroupStackTerminals"
                GetFunctionCallLevel = 2
            Case "CreateObject:Option", "EditObject:Option", "Option checkbox clicked", "ActivateDeactivate"
                GetFunctionCallLevel = 3
            Case "Revision CheckBox clicked", "Previous revision selection"
                GetFunctionCallLevel = 3
            Case cstCreateOption, "Exclude", "OptionsToVariants", "DeleteObject:Option"
                GetFunctionCallLevel = 3
            Case "AndOperator", "OrOperator", "StoreConfiguration"
                GetFunctionCallLevel = 3
            Case cstShowExternalConnections
                GetFunctionCallLevel = 2
            Case "ExportWorkObjectToDWG", "ExportWorkObjectToDXF", cstImportDwgOrDxf
                GetFunctionCallLevel = 2
            Case "ResetRevisions"
                GetFunctionCallLevel = 2
            Case "RouteThroughHarness", "CreateObject:Harness branch", "CreateSubItem:Harness branch", "AddSleeving", "ConnectLug"
                GetFunctionCallLevel = 3
            Case "CreateSubItem:Termination lug", "CreateObject:Termination lug", "CreateObject:Harness element", "CreateObject:Harness", "CreateObject:Harness boot", "CreateObject:Grommet", "CreateObject:Cable tie", "CreateObject:Sleeving"
                GetFunctionCallLevel = 3
            Case "WireProcessing", "TransferInTwistedGroup", "FlipWire"
                GetFunctionCallLevel = 2
            Case "ConvertProjectToSystem", "AddGraphicalGroupingToSystemFolder"
                GetFunctionCallLevel = 3
            Case cstForkRevision, cstCreateInternalRevision
                GetFunctionCallLevel = 3
            Case cstHighlightPerOption
                GetFunctionCallLevel = 3
        End Select
    End Function
End Class
