' Tracks where a view tab being dragged would be dropped in its tray, and performs the reorder.
' Reset(CursorPosition) probes 30 px on either side of the cursor to find the neighbouring tabs.
' PositionLine turns those neighbours into a vertical marker, which DrawPositionLine paints with
' the tray's pen. ExecuteMoveViewTab then moves the tray's MouseOverTab within Tabs. The neighbour
' fields must be set by Reset(CursorPosition) before drawing or executing, and Reset() clears
' them.
Imports System.Drawing

Public Class VeltaNoViewTabMovingPosition

#Region "Constructors"

    Public Sub New(ByVal ViewTabTray As VeltaNoViewTabTray)

        _ParentViewTabTray = ViewTabTray

    End Sub

#End Region

#Region "Private Var"

    Private Const cstPositionLineOffSet As Integer = 4

    ''' <summary>
    ''' Holds the tabs found left and right of the cursor; both are Nothing when no drop position is
    ''' set.
    ''' </summary>
    Private _ViewTabBefore As VeltaNoViewTab
    Private _ViewTabAfter As VeltaNoViewTab
    Private _ParentViewTabTray As VeltaNoViewTabTray
    Private _PositionLine As List(Of Point)

#End Region

#Region "Properties"

    Public ReadOnly Property ViewTabBefore As VeltaNoViewTab
        Get
            Return _ViewTabBefore
        End Get
    End Property

    Public ReadOnly Property ViewTabAfter As VeltaNoViewTab
        Get
            Return _ViewTabAfter
        End Get
    End Property

    Public ReadOnly Property ParentViewTabTray As VeltaNoViewTabTray
        Get
            Return _ParentViewTabTray
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on every read from the neighbours' current areas and shifted by half the tray's
    ''' TabOffSet, so the line sits in the gap between tabs. With both neighbours it sits left of
    ''' ViewTabAfter and spans ViewTabBefore's height; with one neighbour it sits on that tab's free
    ''' side. Example: a TabOffSet of 6 gives an offset of 3, so an after-tab with Left 100 puts the
    ''' line at X 97. Returns Nothing when no neighbour is set.
    ''' </summary>
    Public ReadOnly Property PositionLine As List(Of Point)
        Get

            Dim Offset As Integer = CInt(ParentViewTabTray.TabOffSet / 2)

            Select Case True

                Case ViewTabBefore IsNot Nothing And ViewTabAfter IsNot Nothing
                    'SINGLE LINE

                    _PositionLine = New List(Of Point)
                    _PositionLine.Add(New Point(ViewTabAfter.DisplayedArea.Left - Offset, ViewTabBefore.DisplayedArea.Top))
                    _PositionLine.Add(New Point(ViewTabAfter.DisplayedArea.Left - Offset, ViewTabBefore.DisplayedArea.Bottom))

                Case ViewTabBefore Is Nothing And ViewTabAfter IsNot Nothing
                    'SINGLE LINE

                    _PositionLine = New List(Of Point)
                    _PositionLine.Add(New Point(ViewTabAfter.DisplayedArea.Left - Offset, ViewTabAfter.DisplayedArea.Top))
                    _PositionLine.Add(New Point(ViewTabAfter.DisplayedArea.Left - Offset, ViewTabAfter.DisplayedArea.Bottom))

                Case ViewTabAfter Is Nothing And ViewTabBefore IsNot Nothing
                    'SINGLE LINE

                    _PositionLine = New List(Of Point)
                    _PositionLine.Add(New Point(ViewTabBefore.DisplayedArea.Right + Offset, ViewTabBefore.DisplayedArea.Top))
                    _PositionLine.Add(New Point(ViewTabBefore.DisplayedArea.Right + Offset, ViewTabBefore.DisplayedArea.Bottom))

                Case Else

                    _PositionLine = Nothing

            End Select

            Return _PositionLine

        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Set the view position between two views
    ''' </summary>
    ''' <param name="CursorPosition">Current position of the Mouse</param>
    ''' <returns>True if we need to draw the Moving line</returns>
    Public Function Reset(ByVal CursorPosition As Point) As Boolean

        'Test a view on the left
        _ViewTabBefore = ParentViewTabTray.HitTest(New Point(CursorPosition.X - 30, CursorPosition.Y))

        'Test a view on the right
        _ViewTabAfter = ParentViewTabTray.HitTest(New Point(CursorPosition.X + 30, CursorPosition.Y))

        ' Both probes hitting the same tab gives no gap, so the position is cleared; this happens
        ' with the cursor well inside one tab, or with both probes over empty space.
        If ViewTabBefore Is ViewTabAfter Then
            _ViewTabBefore = Nothing
            _ViewTabAfter = Nothing
            Return False
        End If

        ' Refresh repaints at once so the marker follows the cursor; the result tells the caller
        ' whether there is a line to draw.
        If ViewTabBefore IsNot Nothing Or ViewTabAfter IsNot Nothing Then
            'Invalidate refresh the Control form Only but we want to have the ribbon also refreshed
            ParentViewTabTray.Refresh()
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reset the position (no position line displayed)
    ''' </summary>
    ''' <returns></returns>
    Public Function Reset() As Boolean

        ' Clears the position so no marker is drawn and ExecuteMoveViewTab does nothing; always
        ' returns True.
        _ViewTabAfter = Nothing
        _ViewTabBefore = Nothing
        _PositionLine = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Draw The position Line
    ''' </summary>
    ''' <param name="TreeViewGraphics"></param>
    Public Sub DrawPositionLine(ByVal TreeViewGraphics As Graphics)

        ' Read once into a local because each read of PositionLine rebuilds the list.
        Dim MovePositionLine As List(Of Point) = PositionLine

        If MovePositionLine Is Nothing Then
            'No position
            Exit Sub
        End If

        TreeViewGraphics.DrawLine(ParentViewTabTray.MovingViewTabPen, MovePositionLine.Item(0), MovePositionLine.Item(1))

    End Sub

    ''' <summary>
    ''' Get the previous view tab from the current position
    ''' </summary>
    ''' <returns></returns>
    Public Function GetPositionBefore() As VeltaNoViewTab

        ' Returns the tab the dragged tab would land in front of; Nothing means either a drop at
        ' the end (only a left neighbour) or no position set.
        Dim Res As VeltaNoViewTab = Nothing

        Select Case True

            Case ViewTabAfter IsNot Nothing
                Res = ViewTabAfter

            Case ViewTabBefore IsNot Nothing
                Res = Nothing

        End Select

        Return Res

    End Function

    ''' <summary>
    ''' Execute a view move
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ExecuteMoveViewTab()

        ' These guards abandon the move and clear the marker when there is no drop position or no
        ' dragged tab. They do the same when the dragged tab is itself a neighbour, since its
        ' order would not change.
        Select Case True

            Case ViewTabBefore Is Nothing AndAlso ViewTabAfter Is Nothing
                Reset()
                ParentViewTabTray.Invalidate()
                Exit Sub

            Case ParentViewTabTray.MouseOverTab Is Nothing
                'Useless
                Reset()
                ParentViewTabTray.Invalidate()
                Exit Sub

            Case ViewTabBefore Is ParentViewTabTray.MouseOverTab
                'Useless
                Reset()
                ParentViewTabTray.Invalidate()
                Exit Sub

            Case ViewTabAfter Is ParentViewTabTray.MouseOverTab
                'Useless
                Reset()
                ParentViewTabTray.Invalidate()
                Exit Sub

        End Select

        ' A neighbour without a ParentTabTray ends the call without clearing the position or
        ' repainting.
        If ViewTabBefore IsNot Nothing Then
            If ViewTabBefore.ParentTabTray Is Nothing Then
                Exit Sub
            End If
        End If

        If ViewTabAfter IsNot Nothing Then
            If ViewTabAfter.ParentTabTray Is Nothing Then
                Exit Sub
            End If
        End If

        Select Case True

            Case ViewTabBefore Is Nothing AndAlso ViewTabAfter IsNot Nothing
                'Move to the first position

                If ParentViewTabTray.Tabs.Contains(ParentViewTabTray.MouseOverTab) Then

                    ' No tab to the left of the cursor means the tab is moved to index 0; a
                    ' dragged tab missing from Tabs is never moved.
                    ParentViewTabTray.Tabs.Remove(ParentViewTabTray.MouseOverTab)

                    ParentViewTabTray.Tabs.Insert(0, ParentViewTabTray.MouseOverTab)

                End If

            Case ViewTabBefore IsNot Nothing AndAlso ViewTabAfter Is Nothing
                'Move to the last position

                If ParentViewTabTray.Tabs.Contains(ParentViewTabTray.MouseOverTab) Then

                    ParentViewTabTray.Tabs.Remove(ParentViewTabTray.MouseOverTab)

                    ParentViewTabTray.Tabs.Add(ParentViewTabTray.MouseOverTab)

                End If

            Case ViewTabBefore IsNot Nothing AndAlso ViewTabAfter IsNot Nothing
                'Move in the middle of both views

                If ParentViewTabTray.Tabs.Contains(ParentViewTabTray.MouseOverTab) Then

                    ParentViewTabTray.Tabs.Remove(ParentViewTabTray.MouseOverTab)
                    ' The index is read after the removal so it matches the shortened list.
                    ' Example: with Tabs A, B, C, D and A dropped between C and D, removing A
                    ' leaves B, C, D; IndexOf(D) is 2, and inserting there gives B, C, A, D.
                    Dim ViewTabIndex As Integer = ParentViewTabTray.Tabs.IndexOf(ViewTabAfter)

                    ParentViewTabTray.Tabs.Insert(ViewTabIndex, ParentViewTabTray.MouseOverTab)

                End If

        End Select

        'Delete move position object
        Reset()

        ' Repaints the tray in its new order after Reset has removed the marker.
        ParentViewTabTray.Invalidate()

    End Sub

#End Region

End Class
