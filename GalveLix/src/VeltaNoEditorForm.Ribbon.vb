' Answers questions about the current selection and the active view, and sets ribbon item states
' from session flags, all inside the editor form. Most checks read the shared
' SelectedVeltaNoUIItems collection, then use TryCast to test either the selected UI item itself
' or its SourceVeltaNoObject. A type mismatch returns False or Nothing rather than raising an
' error. Single-object checks first require exactly one selected item. Multi-item checks demand
' that all items match or that any one matches, and which rule applies changes the result for an
' empty selection. View-based checks read MainEditorContainer.ViewTray, and the status setters
' copy VeltaNoGlobalStuff.Session flags onto the ribbon item passed in.
Imports System.Drawing
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

Partial Public Class VeltaNoEditorForm

    ''' <summary>
    ''' Returns the selected connection only when it is the one selected item and it lives in a
    ''' library; otherwise returns Nothing.
    ''' </summary>
    Private Function GetSingleSelectedConnectionFromLibrary() As VeltaNoConnection
        ' Any exception from reading the selection is swallowed here and falls through to the
        ' final Return Nothing, so callers never see it.
        Try
            If SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing

            Dim SelectedConnection As VeltaNoConnection = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject, VeltaNoConnection)
            If SelectedConnection Is Nothing Then Return Nothing

            ' A connection that is not in the library gets no Return here, so control leaves the
            ' Try block and reaches Return Nothing.
            If SelectedConnection.IsInLibrary Then Return SelectedConnection

        Catch ex As Exception
        End Try

        Return Nothing
    End Function

#Region "Set status of ribbon items"

    ''' <summary>
    ''' Enables the back and forward tab items according to whether the tab tray has activated-tab
    ''' history in each direction.
    ''' </summary>
    Private Sub SetNextAndPreviousTabRibbonItemStatues(ByVal PreviousTabItem As VeltaNoRibbonItem, ByVal NextTabItem As VeltaNoRibbonItem)
        Try

            ' If either item or any link in the MainEditorContainer.ViewTray.ViewTabTray chain is
            ' missing, this exits and leaves both items' Enabled state as it was.
            If PreviousTabItem Is Nothing OrElse NextTabItem Is Nothing Then Exit Sub
            If MainEditorContainer Is Nothing Then Exit Sub
            If MainEditorContainer.ViewTray Is Nothing Then Exit Sub
            If MainEditorContainer.ViewTray.ViewTabTray Is Nothing Then Exit Sub
            ' Each item is enabled exactly when its history is not empty. For example, an empty
            ' previous history with a non-empty next history disables the back item and enables
            ' the forward item.
            If MainEditorContainer.ViewTray.ViewTabTray.PreviousActivatedTabsIsEmpty = True Then
                PreviousTabItem.Enabled = False
            Else
                PreviousTabItem.Enabled = True
            End If

            If MainEditorContainer.ViewTray.ViewTabTray.NextActivatedTabsIsEmpty = True Then
                NextTabItem.Enabled = False
            Else
                NextTabItem.Enabled = True
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the session's option tree flag onto the item as Checked or UnChecked; unlike the tab
    ''' setter, there is no null guard on the item.
    ''' </summary>
    Private Sub SetOptionViewStatus(ByVal OptionViewItem As VeltaNoRibbonItem)
        If VeltaNoGlobalStuff.Session.OptionTreeViewDisplayed = True Then OptionViewItem.Status = VeltaNoRibbonItem.Statuses.Checked Else OptionViewItem.Status = VeltaNoRibbonItem.Statuses.UnChecked
    End Sub

    ''' <summary>
    ''' Returns the single selected setting, and only when its Parent is a class. Note that it
    ''' returns the setting itself, not the parent class.
    ''' </summary>
    Private Function GetSelectedClassSetting() As VeltaNoSetting
        Try
            If SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing

            Dim SelectedSetting As VeltaNoSetting = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject, VeltaNoSetting)
            If SelectedSetting Is Nothing Then Return Nothing

            ' A setting whose parent is anything other than a VeltaNoClass is rejected, even
            ' though the setting itself was found.
            Dim SelectedClass As VeltaNoClass = TryCast(SelectedSetting.Parent, VeltaNoClass)
            If SelectedClass Is Nothing Then Return Nothing

            Return SelectedSetting

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function AreSelectedElementsLinkedLayoutInstances() As Boolean
        Dim TestResult As Boolean = False
        ' Only a selection of exactly two items can pass. Both of their source objects must be
        ' layout instances before the result is returned.
        If SelectedVeltaNoUIItems.Count <> 2 Then Return False

        Dim FirstLayoutInstance As VeltaNoLayoutInstance = TryCast(SelectedVeltaNoUIItems.Item(0).SourceVeltaNoObject, VeltaNoLayoutInstance)
        Dim SecondLayoutInstance As VeltaNoLayoutInstance = TryCast(SelectedVeltaNoUIItems.Item(1).SourceVeltaNoObject, VeltaNoLayoutInstance)
        If FirstLayoutInstance Is Nothing OrElse SecondLayoutInstance Is Nothing Then Return False

        Return TestResult
    End Function


    ''' <summary>
    ''' Collects the OPRs behind the selection as dictionary keys, each with an empty-string value.
    ''' A selected cross reference contributes its parent OPR instead of itself.
    ''' </summary>
    Private Function SelectedOPRs() As VeltaNoDictionary
        Dim TestResult As New VeltaNoDictionary

        For Each SelectedElement As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim SelectedOPR As VeltaNoOPR = TryCast(SelectedElement.SourceVeltaNoObject, VeltaNoOPR)
            If SelectedOPR IsNot Nothing Then
                TestResult.Add(SelectedOPR, "")
            Else
                Dim SelectedCrossReference As VeltaNoCrossReference = TryCast(SelectedElement.SourceVeltaNoObject, VeltaNoCrossReference)
                If SelectedCrossReference IsNot Nothing AndAlso SelectedCrossReference.ParentOPR IsNot Nothing Then
                    TestResult.Add(SelectedCrossReference.ParentOPR, "")
                Else
                    ' The result is all-or-nothing: one item that is neither an OPR nor a cross
                    ' reference with a parent OPR discards everything gathered so far. For
                    ' example, OPR A plus a cross reference of OPR B gives {A, B}, but adding any
                    ' third kind of item gives an empty dictionary.
                    Return New VeltaNoDictionary
                End If
            End If

        Next

        Return TestResult
    End Function

    ''' <summary>
    ''' True only for a single selection whose source object reports IsRootObject; a null source
    ''' object gives False instead of failing.
    ''' </summary>
    Public Function IsSelectedObjectRootObject() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        If SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject IsNot Nothing Then
            Return SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject.IsRootObject
        Else
            Return False
        End If
    End Function

    Private Function IsSelectedObjectSession() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        ' Compares by reference to the session object, so only the session instance itself
        ' matches.
        If SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject Is VeltaNoGlobalStuff.Session Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Finds the connection port group for a single selected port. The port may be selected
    ''' directly, or through a grid cell whose parent row is a port.
    ''' </summary>
    Public Function GetChannelFromSelectedIOTerminal() As VeltaNoConnectionPortGroup
        If SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing

        Dim SelectedConnectionPort As VeltaNoConnectionPort = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject, VeltaNoConnectionPort)
        Dim SelectedGridCell As VeltaNoGridCell = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0), VeltaNoGridCell)

        ' Select Case True runs the first branch whose test is true, so a cell whose own source
        ' object is a port takes the first branch. A cell whose row source is not a port falls
        ' through to Return Nothing.
        Select Case True
            Case SelectedConnectionPort IsNot Nothing
                Return SelectedConnectionPort.AssociatedConnectionPortGroup
            Case SelectedGridCell IsNot Nothing
                SelectedConnectionPort = TryCast(SelectedGridCell.ParentRow.SourceVeltaNoObject, VeltaNoConnectionPort)
                If SelectedConnectionPort IsNot Nothing Then
                    Return SelectedConnectionPort.AssociatedConnectionPortGroup
                End If
        End Select

        Return Nothing
    End Function

    Public Function IsSelectedObjectPLCModule() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        If TypeOf SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject Is VeltaNoPLCModule Then Return True Else Return False
    End Function

    Public Function IsSelectedObjectConnectionPort() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        If TypeOf SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject Is VeltaNoConnectionPort Then Return True Else Return False
    End Function

    Public Function IsSelectedObjectPLC() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        If TypeOf SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject Is VeltaNoPLC Then Return True Else Return False
    End Function

    ''' <summary>
    ''' The item must be a graphical editor item, so an OPR selected as a grid row returns False
    ''' here.
    ''' </summary>
    Public Function IsSelectedGraphicalObjectOPR() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False

        Dim SelectedItem As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0), VeltaNoGraphicalEditorItem)
        If SelectedItem Is Nothing Then Return False

        If TypeOf SelectedItem.SourceVeltaNoObject Is VeltaNoOPR Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Every selected item must be a grid row for a PLC I/O that has no parent PLC. An empty
    ''' selection passes the loop and returns True.
    ''' </summary>
    Private Function AreSelectedItemsPendingIOs() As Boolean
        For Each SelectedElement As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim SelectedGridRow As VeltaNoGridRow = TryCast(SelectedElement, VeltaNoGridRow)
            If SelectedGridRow Is Nothing Then Return False

            Dim SelectedItemObject As VeltaNoPLCIO = TryCast(SelectedGridRow.SourceVeltaNoObject, VeltaNoPLCIO)
            If SelectedItemObject Is Nothing Then Return False
            If SelectedItemObject.ParentPLC IsNot Nothing Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Tule kunnis ainostaan bloki litistää ja listaheaderi puretaan eli luodaan objecteja
    ''' </summary>
    ''' <returns></returns>
    Private Function CanSelectedObjectSplit() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False

        Dim SelectedItem As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0), VeltaNoGraphicalEditorItem)
        If SelectedItem Is Nothing Then Return False

        ' A list header is accepted at once; only when the source is not a header does the list
        ' block cast decide the result.
        Dim SelectedListHeader As VeltaNoListHeader = TryCast(SelectedItem.SourceVeltaNoObject, VeltaNoListHeader)
        If SelectedListHeader Is Nothing Then
            Dim SelectedListBlock As VeltaNoListBlock = TryCast(SelectedItem.SourceVeltaNoObject, VeltaNoListBlock)
            If SelectedListBlock Is Nothing Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Only a graphical editor item whose source is a terminal strip list header passes, so grid
    ''' selections return False.
    ''' </summary>
    Private Function IsSelectedObjectTerminalStripHeader() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False

        Dim SelectedItem As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0), VeltaNoGraphicalEditorItem)
        If SelectedItem Is Nothing Then Return False

        Dim SelectedTerminalStrip As VeltaNoTerminalStripListHeader = TryCast(SelectedItem.SourceVeltaNoObject, VeltaNoTerminalStripListHeader)
        If SelectedTerminalStrip Is Nothing Then Return False

        Return True
    End Function

    Private Function SelectedObjectsCanScale() As Boolean
        'Kaikk, mitä valinta sisältää, tulee olla skaalattavaa
        'Tästä syystä piiri- tai laitteistynäkymästä tehty valinta ei voi olla skaalattavaa
        For Each SelectedElement As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            ' Each item must pass three tests: it is a graphical editor item, its element reports
            ' CanScale, and its class defines the cstScale property as writable for that element.
            ' An empty selection returns True.
            Dim SelectedGraphicalItem As VeltaNoGraphicalEditorItem = TryCast(SelectedElement, VeltaNoGraphicalEditorItem)
            If SelectedGraphicalItem Is Nothing Then Return False

            If SelectedGraphicalItem.SourceVeltaNoGraphicalElement.CanScale = False Then Return False

            Dim ScalePropertyDefinition As VeltaNoPropertyDefinition = SelectedGraphicalItem.SourceVeltaNoGraphicalElement.Class.GetPropertyDefinitionByName(cstScale)
            If ScalePropertyDefinition Is Nothing Then Return False
            ' Read-only status is asked per element, so the same property definition can allow
            ' scaling for one selected element and block it for another.
            If ScalePropertyDefinition.IsReadOnlyProperty(SelectedGraphicalItem.SourceVeltaNoGraphicalElement) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Copies the session's extension-axis snap flag onto the item as Checked or UnChecked.
    ''' </summary>
    Private Sub SetExtensionAxisSnapItemStatus(ByVal ExtensionAxisSnapItem As VeltaNoRibbonItem)
        Select Case VeltaNoGlobalStuff.Session.ExtensionAxisSnap
            Case True
                ExtensionAxisSnapItem.Status = VeltaNoRibbonItem.Statuses.Checked
            Case Else
                ExtensionAxisSnapItem.Status = VeltaNoRibbonItem.Statuses.UnChecked
        End Select
    End Sub

    ''' <summary>
    ''' Copies the session's stretch-connection flag onto the item in the same way.
    ''' </summary>
    Private Sub SetStretchConnectionStatus(ByVal StretchConnectionRibbonItem As VeltaNoRibbonItem)
        Select Case VeltaNoGlobalStuff.Session.StretchConnection
            Case True
                StretchConnectionRibbonItem.Status = VeltaNoRibbonItem.Statuses.Checked
            Case Else
                StretchConnectionRibbonItem.Status = VeltaNoRibbonItem.Statuses.UnChecked
        End Select
    End Sub

    ''' <summary>
    ''' All selected sources must be graphical connector pins that have a represented pin. An empty
    ''' selection returns True.
    ''' </summary>
    Private Function AreSelectedObjectGraphicalConnectorPins() As Boolean
        For Each SelectedElement As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ConnectorPin As VeltaNoGraphicalConnectorPin = TryCast(SelectedElement.SourceVeltaNoObject, VeltaNoGraphicalConnectorPin)
            If ConnectorPin Is Nothing OrElse ConnectorPin.RepresentedPin Is Nothing Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Unlike the all-items checks nearby, this returns True as soon as any one item qualifies, and
    ''' False for an empty selection.
    ''' </summary>
    Private Function AreSelectedObjectGraphicalTerminalJunctions() As Boolean
        Dim Result As Boolean = False

        For Each SelectedElement As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim GraphicalTerminalJunction As VeltaNoGraphicalTerminalJunction = TryCast(SelectedElement.SourceVeltaNoObject, VeltaNoGraphicalTerminalJunction)
            If GraphicalTerminalJunction IsNot Nothing AndAlso GraphicalTerminalJunction.RepresentedJunction IsNot Nothing Then Return True
            ' A connection point block also counts when its child connection point's represented
            ' port belongs to a terminal junction. Each null link along that chain gives no match
            ' for the item.
            Dim ConnectionPointBlock As VeltaNoConnectionPointBlock = TryCast(SelectedElement.SourceVeltaNoObject, VeltaNoConnectionPointBlock)
            If ConnectionPointBlock IsNot Nothing AndAlso ConnectionPointBlock.ChildConnectionPoint IsNot Nothing AndAlso ConnectionPointBlock.ChildConnectionPoint.RepresentedConnectionPort IsNot Nothing Then
                If ConnectionPointBlock.ChildConnectionPoint.RepresentedConnectionPort.ParentTerminalJunction IsNot Nothing Then Return True
            End If

        Next

        Return False
    End Function

    ''' <summary>
    ''' Accepts zero to two selected items and defers the real test to
    ''' GetSelectedConnectorPinsToSwap. A null or empty result gives False.
    ''' </summary>
    Private Function AreSelectedObjectsConnectorPins() As Boolean
        If SelectedVeltaNoUIItems.Count > 2 Then Return False
        Dim TestResult As VeltaNoDictionary = GetSelectedConnectorPinsToSwap()
        If TestResult Is Nothing OrElse TestResult.Count = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Follows the same pattern as the connector pin check, but uses GetSelectedCableWiresToSwap.
    ''' </summary>
    Private Function AreSelectedObjectsCableWire() As Boolean
        If SelectedVeltaNoUIItems.Count > 2 Then Return False
        Dim TestResult As VeltaNoDictionary = GetSelectedCableWiresToSwap()
        If TestResult Is Nothing OrElse TestResult.Count = 0 Then Return False
        Return True
    End Function

    Private Function IsSelectedObjectConnection() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        Dim TestResult As VeltaNoConnection = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject, VeltaNoConnection)
        If TestResult IsNot Nothing Then Return True Else Return False
    End Function


    ''' <summary>
    ''' A selected work block counts when the object it represents is a connector, and a connector
    ''' selected directly also counts.
    ''' </summary>
    Private Function IsSelectedObjectConnector() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        Dim TestResult As VeltaNoWorkBlock = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject, VeltaNoWorkBlock)
        Dim TestConnector As VeltaNoConnector = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject, VeltaNoConnector)
        Select Case True
            ' When a work block represents something other than a connector, this branch ends
            ' without returning, and the final Return False applies.
            Case TestResult IsNot Nothing
                If TestResult.RepresentedWorkObject IsNot Nothing Then
                    TestConnector = TryCast(TestResult.RepresentedWorkObject, VeltaNoConnector)
                    If TestConnector IsNot Nothing Then Return True
                End If
            Case TestConnector IsNot Nothing
                Return True
            Case Else
                Return False
        End Select

        Return False
    End Function


    ''' <summary>
    ''' A single graphical connection counts when its AssociatedEquipotential is a cable. Grid
    ''' selections return False because the item must be a graphical editor item.
    ''' </summary>
    Private Function IsSelectedObjectCableConnection() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        Dim SelectedGraphicalItem As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0), VeltaNoGraphicalEditorItem)
        If SelectedGraphicalItem Is Nothing Then Return False
        Dim SelectedConnection As VeltaNoConnection = TryCast(SelectedGraphicalItem.SourceVeltaNoObject, VeltaNoConnection)
        If SelectedConnection Is Nothing Then Return False

        Dim SelectedCable As VeltaNoCable = TryCast(SelectedConnection.AssociatedEquipotential, VeltaNoCable)
        If SelectedCable IsNot Nothing Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Every selected source must be a terminal strip list header, whether it is graphical or not.
    ''' An empty selection returns True.
    ''' </summary>
    Private Function AreSelectedObjectTerminalStripHeaders() As Boolean
        For Each SelectedElement As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim SelectedTerminalStrip As VeltaNoTerminalStripListHeader = TryCast(SelectedElement.SourceVeltaNoObject, VeltaNoTerminalStripListHeader)
            If SelectedTerminalStrip Is Nothing Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns the first cable reachable from the selection, in selection order: from a cable
    ''' connection, from a cable indicator, or from a cable selected directly.
    ''' </summary>
    Private Function GetSelectedCable() As VeltaNoCable
        For Each SelectedElement As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim SelectedConnection As VeltaNoConnection = TryCast(SelectedElement.SourceVeltaNoObject, VeltaNoConnection)
            Dim SelectedCableIndicator As VeltaNoCableIndicator = TryCast(SelectedElement.SourceVeltaNoObject, VeltaNoCableIndicator)
            Dim SelectedCable As VeltaNoCable = TryCast(SelectedElement.SourceVeltaNoObject, VeltaNoCable)

            Select Case True
                Case SelectedConnection IsNot Nothing
                    ' A connection that is not a cable connection does not end the search; the
                    ' loop moves on to the next item.
                    If SelectedConnection.IsCableConnection Then Return SelectedConnection.RepresentedCable
                Case SelectedCableIndicator IsNot Nothing
                    Return SelectedCableIndicator.RepresentedCable
                Case SelectedCable IsNot Nothing
                    Return SelectedCable
            End Select
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' True when the single selected work object has at least one child layout. A selected work
    ''' block is swapped for the work object it represents before counting.
    ''' </summary>
    Private Function SelectedWorkObjectHasLayout() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        Dim Element As VeltaNoWorkObject = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject, VeltaNoWorkObject)
        If Element Is Nothing Then Return False

        Dim WorkBlock As VeltaNoWorkBlock = TryCast(Element, VeltaNoWorkBlock)
        If WorkBlock IsNot Nothing Then
            Element = WorkBlock.RepresentedWorkObject
            ' A work block with no represented work object gives False rather than checking the
            ' block's own layouts.
            If Element Is Nothing Then Return False
        End If

        If Element.ChildrenLayouts.Count > 0 Then Return True

        Return False
    End Function

    Private Function IsSelectedElementLayoutInstance() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        Dim TestResult As VeltaNoLayoutInstance = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject, VeltaNoLayoutInstance)
        If TestResult Is Nothing Then Return False
        Return True
    End Function

    Private Function IsSelectedElementLayoutRepresentation() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        Dim TestResult As VeltaNoLayoutRepresentation = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject, VeltaNoLayoutRepresentation)
        If TestResult Is Nothing Then Return False
        Return True
    End Function

    Public Function IsSelectedGraphicalItemLayoutBlock() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False

        Dim SelectedGraphicalElement As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0), VeltaNoGraphicalEditorItem)
        If SelectedGraphicalElement Is Nothing Then Return False

        Dim LayoutBlock As VeltaNoLayoutBlock = TryCast(SelectedGraphicalElement.SourceVeltaNoObject, VeltaNoLayoutBlock)
        If LayoutBlock Is Nothing Then Return False

        Return True
    End Function

    Public Function IsSelectedGraphicalItemPLCModule() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False

        Dim SelectedGraphicalElement As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0), VeltaNoGraphicalEditorItem)
        If SelectedGraphicalElement Is Nothing Then Return False

        Dim PLCModuleBlock As VeltaNoGraphicalPLCModule = TryCast(SelectedGraphicalElement.SourceVeltaNoObject, VeltaNoGraphicalPLCModule)
        If PLCModuleBlock Is Nothing Then Return False

        If PLCModuleBlock.RepresentedPLCModule Is Nothing Then Return False

        Return True
    End Function

    ''' <summary>
    ''' First tries the graphical I/O route, including a connection point block's parent I/O, which
    ''' needs a represented channel. Failing that, a single work block whose class is a subclass of
    ''' "I-O" counts.
    ''' </summary>
    Public Function IsSelectedGraphicalItemPLCIO() As Boolean
        Dim SelectedGraphicalIO As VeltaNoGraphicalIO = GetSelectedGraphicalIO()
        If SelectedGraphicalIO IsNot Nothing AndAlso SelectedGraphicalIO.RepresentedChannel IsNot Nothing Then Return True
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False

        Dim SelectedGraphicalElement As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0), VeltaNoGraphicalEditorItem)
        If SelectedGraphicalElement Is Nothing Then Return False

        Dim PLCIOBlock As VeltaNoWorkBlock = TryCast(SelectedGraphicalElement.SourceVeltaNoObject, VeltaNoWorkBlock)
        If PLCIOBlock IsNot Nothing AndAlso PLCIOBlock.WorkObjectClass IsNot Nothing AndAlso PLCIOBlock.WorkObjectClass.IsSubClassOf("I-O") Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Returns the graphical I/O when it is selected directly, or the parent I/O of a selected
    ''' connection point block; otherwise returns Nothing.
    ''' </summary>
    Private Function GetSelectedGraphicalIO() As VeltaNoGraphicalIO
        If SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing

        Dim SelectedGraphicalItem As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0), VeltaNoGraphicalEditorItem)
        If SelectedGraphicalItem Is Nothing Then Return Nothing

        Dim GraphicalIo As VeltaNoGraphicalIO = TryCast(SelectedGraphicalItem.SourceVeltaNoObject, VeltaNoGraphicalIO)
        If GraphicalIo IsNot Nothing Then Return GraphicalIo

        Dim ConnectionPointBlock As VeltaNoConnectionPointBlock = TryCast(SelectedGraphicalItem.SourceVeltaNoObject, VeltaNoConnectionPointBlock)
        If ConnectionPointBlock IsNot Nothing AndAlso ConnectionPointBlock.ParentGraphicalIO IsNot Nothing Then Return ConnectionPointBlock.ParentGraphicalIO

        Return Nothing
    End Function

    ''' <summary>
    ''' An any-match check: True as soon as one selected grid row holds a layout block. Items that
    ''' are not grid rows are skipped rather than failing the check.
    ''' </summary>
    Public Function AreSelectedRowsLayoutBlocks() As Boolean
        If SelectedVeltaNoUIItems.Count < 1 Then Return False

        For Each SelectedElement As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim SelectedRow As VeltaNoGridRow = TryCast(SelectedElement, VeltaNoGridRow)
            If SelectedRow IsNot Nothing Then
                Dim LayoutBlock As VeltaNoLayoutBlock = TryCast(SelectedRow.SourceVeltaNoObject, VeltaNoLayoutBlock)
                If LayoutBlock IsNot Nothing Then Return True
            End If
        Next

        Return False
    End Function

    Public Function IsSelectedRowLayoutBlock() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False

        Dim SelectedGridRow As VeltaNoGridRow = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0), VeltaNoGridRow)
        If SelectedGridRow Is Nothing Then Return False

        Dim LayoutBlock As VeltaNoLayoutBlock = TryCast(SelectedGridRow.SourceVeltaNoObject, VeltaNoLayoutBlock)
        If LayoutBlock Is Nothing Then Return False

        Return True
    End Function


    ''' <summary>
    ''' Only the source object is tested, so a single non-row item whose source is a layout instance
    ''' also returns True.
    ''' </summary>
    Public Function IsSelectedRowLayoutInstance() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False


        Dim LayoutInstance As VeltaNoLayoutInstance = TryCast(SelectedVeltaNoUIItems.InnerList.Item(0).SourceVeltaNoObject, VeltaNoLayoutInstance)
        If LayoutInstance Is Nothing Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Returns the first executed query on the active view's tree root row that is displayed as
    ''' grid rows. Nothing is returned when there is no active view or root object, or when no query
    ''' matches.
    ''' </summary>
    Private Function GetShownListView() As VeltaNoGridRowExecutedQuery
        If MainEditorContainer.ViewTray.ActiveView Is Nothing Then Return Nothing
        If MainEditorContainer.ViewTray.ActiveView.RootObject Is Nothing Then Return Nothing
        For Each ExecutedQuery As VeltaNoGridRowExecutedQuery In MainEditorContainer.ViewTray.ActiveView.TreeView.RootRow.ExecutedQueries
            If ExecutedQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow Then
                Return ExecutedQuery
            End If
        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the active view's root object only when it is a terminal strip that reports IsValid.
    ''' </summary>
    Private Function GetShownTerminalStrip() As VeltaNoTerminalStrip
        If MainEditorContainer.ViewTray.ActiveView Is Nothing Then Return Nothing
        If MainEditorContainer.ViewTray.ActiveView.RootObject Is Nothing Then Return Nothing
        Dim TerminalStrip As VeltaNoTerminalStrip = TryCast(MainEditorContainer.ViewTray.ActiveView.RootObject, VeltaNoTerminalStrip)
        If TerminalStrip Is Nothing Then Return Nothing
        If TerminalStrip.IsValid = False Then Return Nothing

        Return TerminalStrip
    End Function


    ''' <summary>
    ''' Checks the graphical object currently displayed in the view tray; any exception on the way
    ''' is swallowed and reported as False.
    ''' </summary>
    Private Function IsShownElementLayoutBlock() As Boolean
        Try
            Dim Element As VeltaNoGraphicalObject = MainEditorContainer.ViewTray.GetDisplayedGraphicalObject
            If Element Is Nothing Then Return False

            Dim LayoutBlock As VeltaNoLayoutBlock = TryCast(Element, VeltaNoLayoutBlock)
            If LayoutBlock Is Nothing Then Return False

            If LayoutBlock.IsValid = False Then Return False
            Return True
        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Every selected source must be a graphical grouping that has a parent system and no parent
    ''' sheet. An empty selection returns True.
    ''' </summary>
    Private Function AreSelectedObjectsSystemSubDiagram() As Boolean
        For Each SelectedElement As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim Element As VeltaNoGraphicalGrouping = TryCast(SelectedElement.SourceVeltaNoObject, VeltaNoGraphicalGrouping)
            If Element Is Nothing Then Return False
            If Element.ParentSheet IsNot Nothing OrElse Element.ParentSystem Is Nothing Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Reads the first item through the collection's default indexer rather than InnerList. The
    ''' answer comes from the work object's class, not from the object itself.
    ''' </summary>
    Private Function HasSelectedObjectTextTemplates() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False

        Dim SelectedBaseObject As VeltaNoWorkObject = TryCast(SelectedVeltaNoUIItems(0).SourceVeltaNoObject, VeltaNoWorkObject)
        If SelectedBaseObject Is Nothing Then Return False
        If SelectedBaseObject.Class.HasTextTemplates = True Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns False while the active view's graphical display has an object in creation, and True
    ''' otherwise.
    ''' </summary>
    Private Function MoveConnectionNumberOnAxisShouldShow() As Boolean
        Dim ActiveSkyView As VeltaNoView = TryCast(Me.ActiveView, VeltaNoView)
        If ActiveSkyView.GraphicalDisplay.ObjectInCreation IsNot Nothing Then
            Return False
        Else
            Return True
        End If

    End Function

    Private Function IsSelectedObjectLibrary() As Boolean
        Try
            For Each SelectedElement As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                ' The UI item itself is cast to a library, not its source object, and one matching
                ' item is enough to return True.
                Dim RelevantLibrary As VeltaNoLibrary = TryCast(SelectedElement, VeltaNoLibrary)
                If RelevantLibrary IsNot Nothing Then Return True
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function IsSelectedObjectTerminalStrip() As Boolean
        Try
            For Each SelectedElement As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                ' Returns True when any selected grid row has a terminal strip as its source. Any
                ' exception during the scan gives False.
                Dim TerminalStripRow As VeltaNoGridRow = TryCast(SelectedElement, VeltaNoGridRow)
                If TerminalStripRow IsNot Nothing Then
                    Dim TerminalRow As VeltaNoTerminalStrip = TryCast(TerminalStripRow.SourceVeltaNoObject, VeltaNoTerminalStrip)
                    If TerminalRow IsNot Nothing Then Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function


#End Region


End Class
