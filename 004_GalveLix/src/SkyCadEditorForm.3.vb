#Region "Imports directives"
Imports System.Windows.Forms
Imports ElviNo
Imports ElviNo.SkyCadInterfaces
Imports ElviNo.SkyCadGlobalStuff

#End Region

Partial Public Class SkyCadEditorForm
    Inherits SkyCadForm
    Implements SkyCadInterfaces.ISkyCadMainEditor

    Public Function CanAddConnectionPointsOnSelectedGraphicalObject() As Boolean
        If SelectedSkyCadUIItems.Count <> 1 Then Return False
        ' Exactly one item must be selected, and it must be a graphical editor item whose source
        ' is a graphical block. The block then decides whether points can be added.
        Dim SkyCadGraphicalEditorItem As SkyCadGraphicalEditorItem = TryCast(SelectedSkyCadUIItems.InnerList(0), SkyCadGraphicalEditorItem)
        If SkyCadGraphicalEditorItem Is Nothing Then Return False
        Dim SkyCadGraphicalBlock As SkyCadGraphicalBlock = TryCast(SkyCadGraphicalEditorItem.SourceSkyCadObject, SkyCadGraphicalBlock)
        If SkyCadGraphicalBlock Is Nothing Then Return False
        Return SkyCadGraphicalBlock.CanAddConnectionPoint

    End Function

    ''' <summary>
    ''' True as soon as any selected item is a work block, even in a mixed selection. Any exception
    ''' is reported as False.
    ''' </summary>
    Private Function IsSelectedObjectWorkBlock() As Boolean
        Try


            For Each SkyCadUIItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                Dim SkyCadGraphicalEditorItem As SkyCadGraphicalEditorItem = TryCast(SkyCadUIItem, SkyCadGraphicalEditorItem)
                If SkyCadGraphicalEditorItem IsNot Nothing Then
                    Dim SkyCadWorkBlock As SkyCadWorkBlock = TryCast(SkyCadGraphicalEditorItem.SourceSkyCadGraphicalObject, SkyCadWorkBlock)
                    If SkyCadWorkBlock IsNot Nothing Then Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Function ShouldDisplayPinOutOptions() As Boolean
        If SelectedSkyCadUIItems.Count <> 1 Then Return False
        With SelectedSkyCadUIItems.InnerList(0)
            'Pins out are only displayed if the selected object is a work object
            Dim SkyCadWorkBlock As SkyCadWorkBlock = TryCast(.SourceSkyCadObject, SkyCadWorkBlock)
            Dim SkyCadWorkObject As SkyCadWorkObject = TryCast(.SourceSkyCadObject, SkyCadWorkObject)
            ' A selected work block stands for the work object it represents, so selecting either
            ' the block or the object leads to the same pin-out checks.
            If SkyCadWorkBlock IsNot Nothing Then SkyCadWorkObject = SkyCadWorkBlock.RepresentedWorkObject
            If SkyCadWorkObject IsNot Nothing Then
                'Disabled if root work object
                Select Case True
                    ' Select Case True stops at the first true case, so a root object never shows
                    ' pin-outs, even if it has sub-ports.
                    Case SkyCadWorkObject.IsRootObject : Return False
                    ' Pin-outs need at least one sub-port. With zero sub-ports this falls through
                    ' to Return False.
                    Case SkyCadWorkObject.AllSubPorts(Nothing).Count > 0 : Return True
                End Select
            End If
            Return False

        End With
    End Function
    ''' <summary>
    ''' True if any selected item's source is a work object. Errors read as False.
    ''' </summary>
    Private Function IsSelectedObjectWorkObject() As Boolean
        Try

            For Each SkyCadUIItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                Dim SkyCadWorkObject As SkyCadWorkObject = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadWorkObject)
                If SkyCadWorkObject IsNot Nothing Then Return True
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Enabled only when the root item is not selected and every selected item is a drawing, text
    ''' or graphical block. One other kind of item disables it. With an empty selection the loop is
    ''' skipped and this returns True.
    ''' </summary>
    Public Function CheckForCreateGraphicalBlock() As Boolean
        ' Expects ActiveView to be a SkyCadView. Otherwise the member access inside the With block
        ' throws.
        With TryCast(ActiveView, SkyCadView)
            If .GraphicalDisplay.RootGraphicalEditorItem Is Nothing Then Return False
            If .GraphicalDisplay.RootGraphicalEditorItem.Selected Then Return False
            For Each SkyCadUIItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                'Must have an graphical element
                Dim Clickable As Boolean = False
                Dim SkyCadDrawingObject As SkyCadDrawingObject = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadDrawingObject)
                Dim SkyCadTextObject As SkyCadTextObject = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadTextObject)
                Dim SkyCadGraphicalBlock As SkyCadGraphicalBlock = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadGraphicalBlock)
                Select Case True
                    Case SkyCadDrawingObject IsNot Nothing : Clickable = True
                    Case SkyCadTextObject IsNot Nothing : Clickable = True
                    Case SkyCadGraphicalBlock IsNot Nothing : Clickable = True
                End Select
                If Not Clickable Then Return False
            Next
            Return True
        End With


    End Function

    ''' <summary>
    ''' An empty selection cannot be grouped. Every item must be a graphical editor item over a
    ''' graphical object that is not a layout instance and has a parent graphical object.
    ''' </summary>
    Public Function CheckForCreateGroupingEnable() As Boolean
        'No selection
        If SelectedSkyCadUIItems.Count < 1 Then Return False
        For Each SkyCadUIItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            'If any selected items is not a graphical object, then return false
            Dim SkyCadGraphicalEditorItem As SkyCadInterfaces.ISkyCadGraphicalEditorItem = TryCast(SkyCadUIItem, SkyCadInterfaces.ISkyCadGraphicalEditorItem)
            If SkyCadGraphicalEditorItem Is Nothing Then Return False
            Dim SkyCadGraphicalObject As SkyCadGraphicalObject = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadGraphicalObject)
            If SkyCadGraphicalObject Is Nothing Then Return False
            'If any sub element of Layout Instance are selected ,cant not group them
            Dim SkyCadLayoutInstance As SkyCadLayoutInstance = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadLayoutInstance)
            If SkyCadLayoutInstance IsNot Nothing Then Return False
            ' An object with no parent graphical object blocks grouping for the whole selection.
            If SkyCadGraphicalObject.ParentGraphicalObject Is Nothing Then Return False
        Next
        'No unclickable items found open item enable
        Return True
    End Function


    ''' <summary>
    ''' Flip uses the AllowRotate flag and inspects only the first selected item. It also refuses
    ''' layout representations, which rotate does not check.
    ''' </summary>
    Public Function CheckForFlipEnable() As Boolean
        Dim RetValue As Boolean = False
        If IsSelectedElementLayoutInstance() Then Return RetValue
        If IsSelectedGraphicalItemLayoutBlock() Then Return RetValue
        ' Reads index 0, so at least one item must be selected.
        Dim SkyCadGraphicalEditorItem As SkyCadGraphicalEditorItem = TryCast(SelectedSkyCadUIItems(0), SkyCadGraphicalEditorItem)
        If SkyCadGraphicalEditorItem Is Nothing Then Return RetValue

        Dim SkyCadGraphicalObject As SkyCadGraphicalObject = TryCast(SkyCadGraphicalEditorItem.SourceSkyCadObject, SkyCadGraphicalObject)
        If SkyCadGraphicalObject Is Nothing Then Return RetValue
        If Not SkyCadGraphicalObject.AllowRotate Then Return RetValue
        Dim SkyCadView As SkyCadView = TryCast(ActiveView, SkyCadView)
        ' Disabled while an object is still being created in the active view.
        If SkyCadView.GraphicalDisplay.ObjectInCreation IsNot Nothing Then Return RetValue
        If IsSelectedElementLayoutRepresentation() Then Return RetValue
        Return True
    End Function

    ''' <summary>
    ''' Rotate needs exactly one selected item. It may be a graphical editor item or a thumbnail
    ''' viewer item.
    ''' </summary>
    Public Function CheckForRotateEnable() As Boolean
        Dim RetValue As Boolean = False
        If SelectedSkyCadUIItems.Count <> 1 Then Return RetValue
        If IsSelectedElementLayoutInstance() Then Return RetValue
        If IsSelectedGraphicalItemLayoutBlock() Then Return RetValue
        Dim SkyCadGraphicalEditorItem As SkyCadGraphicalEditorItem = TryCast(SelectedSkyCadUIItems(0), SkyCadGraphicalEditorItem)
        Dim SkyCadThumbnailViewerItem As SkyCadThumbnailViewerItem = TryCast(SelectedSkyCadUIItems(0), SkyCadThumbnailViewerItem)
        If SkyCadGraphicalEditorItem Is Nothing And SkyCadThumbnailViewerItem Is Nothing Then Return RetValue
        Dim SkyCadGraphicalObject As SkyCadGraphicalObject = TryCast(SkyCadGraphicalEditorItem.SourceSkyCadObject, SkyCadGraphicalObject)
        If SkyCadGraphicalObject Is Nothing Then Return RetValue
        If Not SkyCadGraphicalObject.AllowRotate Then Return RetValue
        Dim SkyCadView As SkyCadView = TryCast(ActiveView, SkyCadView)
        If SkyCadView.GraphicalDisplay.ObjectInCreation IsNot Nothing Then Return RetValue


        Return True
    End Function

    ''' <summary>
    ''' Multi-selection is allowed, but every item must be a graphical editor item whose object
    ''' allows rotation. An empty selection returns True.
    ''' </summary>
    Public Function CheckForRotateOrFlip() As Boolean
        'WorkBlock Cannot be rotate or flipped
        With TryCast(ActiveView, SkyCadView)
            If .GraphicalDisplay.RootGraphicalEditorItem Is Nothing Then Return False
            If .GraphicalDisplay.RootGraphicalEditorItem.Selected Then Return False
            ' A selection made only of thumbnails can never be rotated or flipped.
            If AreSelectedObjectsThumbnails() Then Return False


            For Each SkyCadUIItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                'Disallow rotate if unclickable item
                Dim SkyCadGraphicalEditorItem As ISkyCadGraphicalEditorItem = TryCast(SkyCadUIItem, ISkyCadGraphicalEditorItem)
                If SkyCadGraphicalEditorItem Is Nothing Then Return False
                Dim SkyCadGraphicalObject As SkyCadGraphicalObject = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadGraphicalObject)
                If SkyCadGraphicalObject Is Nothing Then Return False
                If Not SkyCadGraphicalObject.AllowRotate Then Return False
            Next

            Return True

        End With
    End Function
    ''' <summary>
    ''' True on the first text object found. A non-graphical item earlier in the list returns False
    ''' first, so the result depends on selection order.
    ''' </summary>
    Public Function IsSelectedObjectTextObject() As Boolean
        With TryCast(ActiveView, SkyCadView)
            If .GraphicalDisplay.RootGraphicalEditorItem Is Nothing Then Return False
            If .GraphicalDisplay.RootGraphicalEditorItem.Selected Then Return False
            If AreSelectedObjectsThumbnails() Then Return False


            For Each SkyCadUIItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                Dim SkyCadGraphicalEditorItem As ISkyCadGraphicalEditorItem = TryCast(SkyCadUIItem, ISkyCadGraphicalEditorItem)
                If SkyCadGraphicalEditorItem Is Nothing Then Return False
                Dim SkyCadTextObject As SkyCadTextObject = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadTextObject)
                If SkyCadTextObject IsNot Nothing Then Return True
            Next

            Return False
        End With
    End Function

    ''' <summary>
    ''' Returns Nothing unless exactly one graphical editor item is selected and its source is a
    ''' text object.
    ''' </summary>
    Public Function GetSelectedTextObject() As SkyCadTextObject
        With TryCast(ActiveView, SkyCadView)
            If .GraphicalDisplay.RootGraphicalEditorItem Is Nothing Then Return Nothing
            If .GraphicalDisplay.RootGraphicalEditorItem.Selected Then Return Nothing
            If SelectedSkyCadUIItems.Count <> 1 Then Return Nothing
            With SelectedSkyCadUIItems.InnerList(0)
                Dim SkyCadGraphicalEditorItem As ISkyCadGraphicalEditorItem = TryCast(SelectedSkyCadUIItems.InnerList(0), ISkyCadGraphicalEditorItem)
                If SkyCadGraphicalEditorItem Is Nothing Then Return Nothing
                Dim SkyCadTextObject As SkyCadTextObject = TryCast(.SourceSkyCadObject, SkyCadTextObject)
                If SkyCadTextObject IsNot Nothing Then Return SkyCadTextObject
                Return Nothing
            End With
        End With
    End Function
    Public Function IsSelectedGraphicalBlockTopMostGraphicalObject() As Boolean
        If Not IsSelectedObjectGraphicalBloc() Then Return False
        ' This cast cannot fail, because IsSelectedObjectGraphicalBloc has just confirmed a single
        ' selected graphical block.
        Dim SkyCadGraphicalObject As SkyCadGraphicalObject = DirectCast(SelectedSkyCadUIItems.InnerList(0).SourceSkyCadObject, SkyCadGraphicalObject)
        ' A block is topmost when its top-level parent is itself.
        If SkyCadGraphicalObject Is SkyCadGraphicalObject.TopLevelParentGraphicalObject Then Return True
        Return False

    End Function

    ''' <summary>
    ''' True only for a single selected graphical editor item whose source is a graphical object.
    ''' </summary>
    Public Function IsSelectedObjectGraphicalObject() As Boolean
        With TryCast(ActiveView, SkyCadView)
            'Cant rotate if root item is selected
            If .GraphicalDisplay.RootGraphicalEditorItem Is Nothing Then Return False
            If .GraphicalDisplay.RootGraphicalEditorItem.Selected Then Return False
            'Cant rotate thumbnails
            If AreSelectedObjectsThumbnails() Then Return False
            If SelectedSkyCadUIItems.Count <> 1 Then Return False
            With SelectedSkyCadUIItems.InnerList(0)
                'Cant be rotated if unclickable item
                Dim SkyCadGraphicalEditorItem As ISkyCadGraphicalEditorItem = TryCast(SelectedSkyCadUIItems.InnerList(0), ISkyCadGraphicalEditorItem)
                If SkyCadGraphicalEditorItem Is Nothing Then Return False
                Dim SkyCadGraphicalObject As SkyCadGraphicalObject = TryCast(SkyCadGraphicalEditorItem.SourceSkyCadObject, SkyCadGraphicalObject)
                If SkyCadGraphicalObject IsNot Nothing Then Return True
                Return False
            End With
        End With
    End Function

    ''' <summary>
    ''' Every selected item must be a rectangle. An empty selection returns True.
    ''' </summary>
    Public Function IsSelectedObjectRectangleObject() As Boolean
        With TryCast(ActiveView, SkyCadView)
            If .GraphicalDisplay.RootGraphicalEditorItem Is Nothing Then Return False
            If .GraphicalDisplay.RootGraphicalEditorItem.Selected Then Return False
            If AreSelectedObjectsThumbnails() Then Return False


            For Each SkyCadUIItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                'Cant be reshaped if unclickable item
                Dim SkyCadGraphicalEditorItem As ISkyCadGraphicalEditorItem = TryCast(SkyCadUIItem, ISkyCadGraphicalEditorItem)
                If SkyCadGraphicalEditorItem Is Nothing Then Return False
                Dim SkyCadRectangleObject As SkyCadRectangleObject = TryCast(SkyCadUIItem.SourceSkyCadObject, SkyCadRectangleObject)
                If SkyCadRectangleObject Is Nothing Then Return False
            Next

            Return True
        End With

    End Function

    Private Function IsSelectedObjectGraphicalBloc() As Boolean
        If SelectedSkyCadUIItems.Count <> 1 Then Return False
        Dim SkyCadGraphicalBlock As SkyCadGraphicalBlock = TryCast(SelectedSkyCadUIItems(0).SourceSkyCadObject, SkyCadGraphicalBlock)
        If SkyCadGraphicalBlock Is Nothing Then Return False
        Return True
    End Function

    Private Sub SetShowOrHideConnectionPointRibbonItemStatus()
        'Update status if necessary
        Select Case True
            ' The two cases cover both values of ConnectionPointsDisplay, so the ribbon item
            ' always mirrors the session setting.
            Case ElviNo.SkyCadGlobalStuff.Session.ConnectionPointsDisplay = True : ShowConnectionPointRibbonItem.Status = SkyCadRibbonItem.Statuses.Checked
            Case ElviNo.SkyCadGlobalStuff.Session.ConnectionPointsDisplay = False : ShowConnectionPointRibbonItem.Status = SkyCadRibbonItem.Statuses.NotChecked
        End Select
    End Sub
    Public Function IsActiveTabGraphicalElement() As Boolean
        Try
            ' No open tabs means no graphical element. Any exception is also reported as False.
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


            ' An empty selection counts as not thumbnails, so callers that reject thumbnails are
            ' not blocked by it.
            If SelectedSkyCadUIItems.Count = 0 Then Return False
            'Return True only if every selected element is a thumbnail
            For Each SkyCadUIItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                Dim SkyCadThumbnailViewerItem As SkyCadThumbnailViewerItem = TryCast(SkyCadUIItem, SkyCadThumbnailViewerItem)
                If SkyCadThumbnailViewerItem Is Nothing Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Private Function GetRibbonItemToCallOnDoubleClick(ByVal UIMenuAndRibbonTemplate As ElviNo.SkyCadMenuAndRibbonTemplate) As ElviNo.SkyCadRibbonItem

        ' Cases are tried in order. A layout representation opens a view from any view, other
        ' graphical elements open a view only from the main view, and everything else runs
        ' Explore.
        Select Case True
            Case IsSelectedElementLayoutRepresentation() : Return UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("OpenView")
            Case ActiveView Is MainView AndAlso AreSelectedObjectsGraphicalElements() : Return UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("OpenView")
            Case Else
                Return UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Explore")

        End Select

    End Function


End Class
