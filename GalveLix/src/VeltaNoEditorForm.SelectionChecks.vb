' Answers yes/no questions about what the current editor selection allows, such as connection
' points, pin-out options, grouping, rotating, flipping, reshaping and text editing, and picks the
' ribbon item a double-click should trigger. Every check reads the shared SelectedVeltaNoUIItems
' list, casts each UI item and its source object to specific editor and model types, and returns
' as soon as one cast or property decides the answer. Many checks also require the active view's
' graphical display to have a root editor item that is not itself selected. Helpers such as
' AreSelectedObjectsThumbnails and IsSelectedObjectGraphicalBloc are reused as guards by the
' public checks.
#Region "Imports directives"
Imports System.Windows.Forms
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports ElviNo.VeltaNoGlobalStuff

#End Region

Partial Public Class VeltaNoEditorForm
    Inherits VeltaNoForm
    Implements VeltaNoInterfaces.IVeltaNoMainEditor

    ''' <summary>
    ''' Needs exactly one selected item, which must be a graphical editor item whose source object
    ''' is a graphical block; only then does the block's own CanAddConnectionPoint decide. For
    ''' example, two selected blocks give False even if each could accept a point.
    ''' </summary>
    Public Function CanAddConnectionPointsOnSelectedGraphicalObject() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        Dim VeltaNoGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems.InnerList(0), VeltaNoGraphicalEditorItem)
        If VeltaNoGraphicalEditorItem Is Nothing Then Return False
        Dim VeltaNoGraphicalBlock As VeltaNoGraphicalBlock = TryCast(VeltaNoGraphicalEditorItem.SourceVeltaNoObject, VeltaNoGraphicalBlock)
        If VeltaNoGraphicalBlock Is Nothing Then Return False
        Return VeltaNoGraphicalBlock.CanAddConnectionPoint

    End Function

    ''' <summary>
    ''' Returns True on the first selected graphical editor item backed by a work block, so a mixed
    ''' selection containing one work block counts. It tests SourceVeltaNoGraphicalObject rather
    ''' than SourceVeltaNoObject, and any exception during the scan yields False.
    ''' </summary>
    Private Function IsSelectedObjectWorkBlock() As Boolean
        Try


            For Each VeltaNoUIItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                Dim VeltaNoGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(VeltaNoUIItem, VeltaNoGraphicalEditorItem)
                If VeltaNoGraphicalEditorItem IsNot Nothing Then
                    Dim VeltaNoWorkBlock As VeltaNoWorkBlock = TryCast(VeltaNoGraphicalEditorItem.SourceVeltaNoGraphicalObject, VeltaNoWorkBlock)
                    If VeltaNoWorkBlock IsNot Nothing Then Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Single selection only. The source may be a work object itself or a work block, and in either
    ''' case the work object's root status and sub-ports decide the answer.
    ''' </summary>
    Private Function ShouldDisplayPinOutOptions() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        With SelectedVeltaNoUIItems.InnerList(0)
            'Pins out are only displayed if the selected object is a work object
            Dim VeltaNoWorkBlock As VeltaNoWorkBlock = TryCast(.SourceVeltaNoObject, VeltaNoWorkBlock)
            Dim VeltaNoWorkObject As VeltaNoWorkObject = TryCast(.SourceVeltaNoObject, VeltaNoWorkObject)
            ' When the source is a work block, the block's represented work object replaces
            ' whatever the direct work-object cast produced.
            If VeltaNoWorkBlock IsNot Nothing Then VeltaNoWorkObject = VeltaNoWorkBlock.RepresentedWorkObject
            If VeltaNoWorkObject IsNot Nothing Then
                'Disabled if root work object
                Select Case True
                    Case VeltaNoWorkObject.IsRootObject : Return False
                    Case VeltaNoWorkObject.AllSubPorts(Nothing).Count > 0 : Return True
                End Select
            End If
            Return False

        End With
    End Function
    ''' <summary>
    ''' Any selected item whose source is a work object gives True; unlike
    ''' IsSelectedObjectWorkBlock, the item need not be a graphical editor item. Exceptions give
    ''' False.
    ''' </summary>
    Private Function IsSelectedObjectWorkObject() As Boolean
        Try

            For Each VeltaNoUIItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                Dim VeltaNoWorkObject As VeltaNoWorkObject = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoWorkObject)
                If VeltaNoWorkObject IsNot Nothing Then Return True
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function CheckForCreateGraphicalBlock() As Boolean
        ' Expects ActiveView to be a VeltaNoView. Otherwise the member access inside the With block
        ' throws.
        With TryCast(ActiveView, VeltaNoView)
            If .GraphicalDisplay.RootGraphicalEditorItem Is Nothing Then Return False
            If .GraphicalDisplay.RootGraphicalEditorItem.Selected Then Return False
            ' Every selected item's source must be a drawing object, text object or graphical
            ' block. An empty selection skips the loop and returns True.
            For Each VeltaNoUIItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                'Must have an graphical element
                Dim Clickable As Boolean = False
                Dim VeltaNoDrawingObject As VeltaNoDrawingObject = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoDrawingObject)
                Dim VeltaNoTextObject As VeltaNoTextObject = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoTextObject)
                Dim VeltaNoGraphicalBlock As VeltaNoGraphicalBlock = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoGraphicalBlock)
                Select Case True
                    Case VeltaNoDrawingObject IsNot Nothing : Clickable = True
                    Case VeltaNoTextObject IsNot Nothing : Clickable = True
                    Case VeltaNoGraphicalBlock IsNot Nothing : Clickable = True
                End Select
                ' Clickable stays False only when none of the three casts succeeded, which ends
                ' the whole check.
                If Not Clickable Then Return False
            Next
            Return True
        End With


    End Function

    ''' <summary>
    ''' Every item must be a graphical editor item backed by a graphical object that is not a layout
    ''' instance and has a parent graphical object.
    ''' </summary>
    Public Function CheckForCreateGroupingEnable() As Boolean
        'No selection
        If SelectedVeltaNoUIItems.Count < 1 Then Return False
        For Each VeltaNoUIItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            'If any selected items is not a graphical object, then return false
            Dim VeltaNoGraphicalEditorItem As VeltaNoInterfaces.IVeltaNoGraphicalEditorItem = TryCast(VeltaNoUIItem, VeltaNoInterfaces.IVeltaNoGraphicalEditorItem)
            If VeltaNoGraphicalEditorItem Is Nothing Then Return False
            Dim VeltaNoGraphicalObject As VeltaNoGraphicalObject = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoGraphicalObject)
            If VeltaNoGraphicalObject Is Nothing Then Return False
            'If any sub element of Layout Instance are selected ,cant not group them
            Dim VeltaNoLayoutInstance As VeltaNoLayoutInstance = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoLayoutInstance)
            If VeltaNoLayoutInstance IsNot Nothing Then Return False
            ' Objects without a parent graphical object cannot be grouped, so one such item in the
            ' selection blocks grouping.
            If VeltaNoGraphicalObject.ParentGraphicalObject Is Nothing Then Return False
        Next
        'No unclickable items found open item enable
        Return True
    End Function


    ''' <summary>
    ''' Unlike CheckForRotateEnable, the selection count is not checked: only item 0 is inspected,
    ''' so any further items are ignored. Flipping reuses the AllowRotate flag.
    ''' </summary>
    Public Function CheckForFlipEnable() As Boolean
        Dim RetValue As Boolean = False
        If IsSelectedElementLayoutInstance() Then Return RetValue
        If IsSelectedGraphicalItemLayoutBlock() Then Return RetValue
        Dim VeltaNoGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems(0), VeltaNoGraphicalEditorItem)
        If VeltaNoGraphicalEditorItem Is Nothing Then Return RetValue

        Dim VeltaNoGraphicalObject As VeltaNoGraphicalObject = TryCast(VeltaNoGraphicalEditorItem.SourceVeltaNoObject, VeltaNoGraphicalObject)
        If VeltaNoGraphicalObject Is Nothing Then Return RetValue
        If Not VeltaNoGraphicalObject.AllowRotate Then Return RetValue
        ' The member access on the next line expects ActiveView to be a VeltaNoView, because the
        ' result of this cast is not tested for Nothing.
        Dim VeltaNoView As VeltaNoView = TryCast(ActiveView, VeltaNoView)
        If VeltaNoView.GraphicalDisplay.ObjectInCreation IsNot Nothing Then Return RetValue
        ' The layout representation test runs last, after the cheaper cast and property checks
        ' have passed.
        If IsSelectedElementLayoutRepresentation() Then Return RetValue
        Return True
    End Function

    ''' <summary>
    ''' Needs exactly one item and, unlike flipping, also accepts a thumbnail viewer item as well as
    ''' a graphical editor item.
    ''' </summary>
    Public Function CheckForRotateEnable() As Boolean
        Dim RetValue As Boolean = False
        If SelectedVeltaNoUIItems.Count <> 1 Then Return RetValue
        If IsSelectedElementLayoutInstance() Then Return RetValue
        If IsSelectedGraphicalItemLayoutBlock() Then Return RetValue
        Dim VeltaNoGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems(0), VeltaNoGraphicalEditorItem)
        Dim VeltaNoThumbnailViewerItem As VeltaNoThumbnailViewerItem = TryCast(SelectedVeltaNoUIItems(0), VeltaNoThumbnailViewerItem)
        ' And evaluates both sides, which is harmless here; the item is rejected only when both
        ' casts failed.
        If VeltaNoGraphicalEditorItem Is Nothing And VeltaNoThumbnailViewerItem Is Nothing Then Return RetValue
        Dim VeltaNoGraphicalObject As VeltaNoGraphicalObject = TryCast(SelectedVeltaNoUIItems(0).SourceVeltaNoObject, VeltaNoGraphicalObject)
        If VeltaNoGraphicalObject Is Nothing Then Return RetValue
        If Not VeltaNoGraphicalObject.AllowRotate Then Return RetValue
        Dim VeltaNoView As VeltaNoView = TryCast(ActiveView, VeltaNoView)
        ' Guarded with IsNot Nothing, so when the active view is not a VeltaNoView the
        ' object-in-creation test is skipped and rotation can still be allowed.
        If VeltaNoView IsNot Nothing AndAlso VeltaNoView.GraphicalDisplay.ObjectInCreation IsNot Nothing Then Return RetValue


        Return True
    End Function

    Public Function CheckForRotateOrFlip() As Boolean
        'WorkBlock Cannot be rotate or flipped
        With TryCast(ActiveView, VeltaNoView)
            If .GraphicalDisplay.RootGraphicalEditorItem Is Nothing Then Return False
            If .GraphicalDisplay.RootGraphicalEditorItem.Selected Then Return False
            ' A selection made up entirely of thumbnails is rejected; an empty selection is not
            ' counted as thumbnails, so it reaches the loop and returns True.
            If AreSelectedObjectsThumbnails() Then Return False


            ' Any item that is not a graphical editor item, lacks a graphical source object or
            ' disallows rotation makes the whole selection ineligible.
            For Each VeltaNoUIItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                'Disallow rotate if unclickable item
                Dim VeltaNoGraphicalEditorItem As IVeltaNoGraphicalEditorItem = TryCast(VeltaNoUIItem, IVeltaNoGraphicalEditorItem)
                If VeltaNoGraphicalEditorItem Is Nothing Then Return False
                Dim VeltaNoGraphicalObject As VeltaNoGraphicalObject = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoGraphicalObject)
                If VeltaNoGraphicalObject Is Nothing Then Return False
                If Not VeltaNoGraphicalObject.AllowRotate Then Return False
            Next

            Return True

        End With
    End Function
    Public Function IsSelectedObjectTextObject() As Boolean
        With TryCast(ActiveView, VeltaNoView)
            If .GraphicalDisplay.RootGraphicalEditorItem Is Nothing Then Return False
            If .GraphicalDisplay.RootGraphicalEditorItem.Selected Then Return False
            If AreSelectedObjectsThumbnails() Then Return False


            ' Items are checked in order, so position matters: a selection of [text,
            ' non-graphical] returns True, while [non-graphical, text] returns False before the
            ' text item is reached.
            For Each VeltaNoUIItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                Dim VeltaNoGraphicalEditorItem As IVeltaNoGraphicalEditorItem = TryCast(VeltaNoUIItem, IVeltaNoGraphicalEditorItem)
                If VeltaNoGraphicalEditorItem Is Nothing Then Return False
                Dim VeltaNoTextObject As VeltaNoTextObject = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoTextObject)
                If VeltaNoTextObject IsNot Nothing Then Return True
            Next

            Return False
        End With
    End Function

    Public Function GetSelectedTextObject() As VeltaNoTextObject
        With TryCast(ActiveView, VeltaNoView)
            If .GraphicalDisplay.RootGraphicalEditorItem Is Nothing Then Return Nothing
            If .GraphicalDisplay.RootGraphicalEditorItem.Selected Then Return Nothing
            ' Same view preconditions as IsSelectedObjectTextObject, but it demands exactly one
            ' item and returns that item's text object, or Nothing.
            If SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing
            With SelectedVeltaNoUIItems.InnerList(0)
                ' The With target and this cast both refer to InnerList(0); the cast only confirms
                ' the item is a graphical editor item.
                Dim VeltaNoGraphicalEditorItem As IVeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems.InnerList(0), IVeltaNoGraphicalEditorItem)
                If VeltaNoGraphicalEditorItem Is Nothing Then Return Nothing
                Dim VeltaNoTextObject As VeltaNoTextObject = TryCast(.SourceVeltaNoObject, VeltaNoTextObject)
                If VeltaNoTextObject IsNot Nothing Then Return VeltaNoTextObject
                Return Nothing
            End With
        End With
    End Function
    Public Function IsSelectedGraphicalBlockTopMostGraphicalObject() As Boolean
        ' The DirectCast on the next line relies on this guard having confirmed exactly one item
        ' whose source is a graphical block.
        If Not IsSelectedObjectGraphicalBloc() Then Return False
        Dim VeltaNoGraphicalObject As VeltaNoGraphicalObject = DirectCast(SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, VeltaNoGraphicalObject)
        ' Reference comparison: the block counts as top-most only when it is its own top-level
        ' parent graphical object.
        If VeltaNoGraphicalObject Is VeltaNoGraphicalObject.TopLevelParentGraphicalObject Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Passes only for a single graphical editor item backed by a graphical object, after the
    ''' root-item and thumbnail guards.
    ''' </summary>
    Public Function IsSelectedObjectGraphicalObject() As Boolean
        With TryCast(ActiveView, VeltaNoView)
            'Cant rotate if root item is selected
            If .GraphicalDisplay.RootGraphicalEditorItem Is Nothing Then Return False
            If .GraphicalDisplay.RootGraphicalEditorItem.Selected Then Return False
            'Cant rotate thumbnails
            If AreSelectedObjectsThumbnails() Then Return False
            If SelectedVeltaNoUIItems.Count <> 1 Then Return False
            With SelectedVeltaNoUIItems.InnerList(0)
                'Cant be rotated if unclickable item
                Dim VeltaNoGraphicalEditorItem As IVeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems.InnerList(0), IVeltaNoGraphicalEditorItem)
                If VeltaNoGraphicalEditorItem Is Nothing Then Return False
                Dim VeltaNoGraphicalObject As VeltaNoGraphicalObject = TryCast(VeltaNoGraphicalEditorItem.SourceVeltaNoObject, VeltaNoGraphicalObject)
                If VeltaNoGraphicalObject IsNot Nothing Then Return True
                Return False
            End With
        End With
    End Function

    Public Function IsSelectedObjectRectangleObject() As Boolean
        With TryCast(ActiveView, VeltaNoView)
            If .GraphicalDisplay.RootGraphicalEditorItem Is Nothing Then Return False
            If .GraphicalDisplay.RootGraphicalEditorItem.Selected Then Return False
            If AreSelectedObjectsThumbnails() Then Return False


            ' Every selected item must be a graphical editor item backed by a rectangle object. An
            ' empty selection passes the loop and returns True.
            For Each VeltaNoUIItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                'Cant be reshaped if unclickable item
                Dim VeltaNoGraphicalEditorItem As IVeltaNoGraphicalEditorItem = TryCast(VeltaNoUIItem, IVeltaNoGraphicalEditorItem)
                If VeltaNoGraphicalEditorItem Is Nothing Then Return False
                Dim VeltaNoRectangleObject As VeltaNoRectangleObject = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoRectangleObject)
                If VeltaNoRectangleObject Is Nothing Then Return False
            Next

            Return True
        End With

    End Function

    ''' <summary>
    ''' Unlike CanAddConnectionPointsOnSelectedGraphicalObject, this does not require the item to be
    ''' a graphical editor item; only the source object's type is tested.
    ''' </summary>
    Private Function IsSelectedObjectGraphicalBloc() As Boolean
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False
        Dim VeltaNoGraphicalBlock As VeltaNoGraphicalBlock = TryCast(SelectedVeltaNoUIItems(0).SourceVeltaNoObject, VeltaNoGraphicalBlock)
        If VeltaNoGraphicalBlock Is Nothing Then Return False
        Return True
    End Function

    Private Sub SetShowOrHideConnectionPointRibbonItemStatus()
        'Update status if necessary
        Select Case True
            Case ElviNo.VeltaNoGlobalStuff.Session.ConnectionPointsDisplay = True : ShowConnectionPointRibbonItem.Status = VeltaNoRibbonItem.Statuses.Checked
            Case ElviNo.VeltaNoGlobalStuff.Session.ConnectionPointsDisplay = False : ShowConnectionPointRibbonItem.Status = VeltaNoRibbonItem.Statuses.NotChecked
        End Select
    End Sub
    Public Function IsActiveTabGraphicalElement() As Boolean
        Try
            ' True only when at least one tab exists and the active tab's view has a root
            ' graphical editor item. An exception anywhere in this chain of member accesses gives
            ' False.
            If MainEditorContainer.ViewTray.ViewTabTray.Tabs.Count = 0 Then Return False
            If MainEditorContainer.ViewTray.ViewTabTray.ActiveTab IsNot Nothing AndAlso _
                MainEditorContainer.ViewTray.ViewTabTray.ActiveTab.View.GraphicalDisplay.RootGraphicalEditorItem IsNot Nothing _
                Then Return True


            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Function AreSelectedObjectsThumbnails() As Boolean

        Try


            ' An empty selection returns False, so callers treat "nothing selected" as not
            ' thumbnails and continue with their other checks.
            If SelectedVeltaNoUIItems.Count = 0 Then Return False
            'Return True only if every selected element is a thumbnail
            For Each VeltaNoUIItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                Dim VeltaNoThumbnailViewerItem As VeltaNoThumbnailViewerItem = TryCast(VeltaNoUIItem, VeltaNoThumbnailViewerItem)
                If VeltaNoThumbnailViewerItem Is Nothing Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The first matching case wins: a selected layout representation, or graphical elements
    ''' selected in the main view, both map to the OpenView item; every other case maps to Explore.
    ''' Ribbon items are looked up by their function-call name string.
    ''' </summary>
    Private Function GetRibbonItemToCallOnDoubleClick(ByVal UIMenuAndRibbonTemplate As ElviNo.VeltaNoMenuAndRibbonTemplate) As ElviNo.VeltaNoRibbonItem

        Select Case True
            Case IsSelectedElementLayoutRepresentation() : Return UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("OpenView")
            Case ActiveView Is MainView AndAlso AreSelectedObjectsGraphicalElements() : Return UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("OpenView")
            Case Else
                Return UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Explore")

        End Select

    End Function


End Class
