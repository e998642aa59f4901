' An abstract picture-box control, owned by a tree view, that keeps a sorted list of items with no
' duplicate keys and draws the selected item. On request it builds a container just below itself
' that holds the items stacked vertically. Clicking an item sets SelectedItem, which in combo-box
' mode fills and shows an embedded multi-line text box and then removes the list again. Escape or
' a plain Enter in that text box sets Cancel and EnterKeyedInInTextBox and hides the whole
' control. The text box's visibility changes switch the parent form's KeyPreview, and mouse-wheel
' input is passed to the expanded container while it exists.
Imports ElviNo.VeltaNoInterfaces
Imports ElviNo.VeltaNoCommonControlTools
Imports GalveLix.VeltaNoControlDisplayTools

Public MustInherit Class VeltaNoDropDown : Inherits PictureBox : Implements IVeltaNoScrollableControl

    Private _ParentTreeView As VeltaNoTreeView
    Public ReadOnly Property ParentTreeView As VeltaNoTreeView
        Get
            Return _ParentTreeView
        End Get
    End Property
    ''' <summary>
    ''' The control starts hidden with a transparent background. The text box is added as a child at
    ''' the origin, hidden and borderless, and gets its real size in the SizeChanged handler.
    ''' </summary>
    Sub New(ParentTreeView As VeltaNoTreeView)
        _ParentTreeView = ParentTreeView
        Me.Visible = False
        Me.BackColor = Color.Transparent
        Me.Controls.Add(TextBox)
        TextBox.Multiline = True
        TextBox.ScrollBars = ScrollBars.Vertical
        TextBox.Visible = False
        TextBox.BorderStyle = BorderStyle.None
        TextBox.Left = 0
        TextBox.Top = 0
    End Sub

#Region "Item List"

    ''' <summary>
    ''' Items are keyed by ItemKey, so enumeration follows key order, and ExpandList stacks the
    ''' items in that same order.
    ''' </summary>
    Private _ItemList As New SortedList(Of String, VeltaNoDropDownItem)
    Protected ReadOnly Property ItemList As SortedList(Of String, VeltaNoDropDownItem)
        Get
            Return _ItemList
        End Get
    End Property

    ''' <summary>
    ''' Each call wraps the object in a new item. If that key already exists, the new wrapper is
    ''' dropped and the first one is kept.
    ''' </summary>
    Public Sub AddItem(Item As Object)
        Dim DropDownListItem As New VeltaNoDropDownItem(Item)
        If Not Me.ItemList.ContainsKey(DropDownListItem.ItemKey) Then
            Me.ItemList.Add(DropDownListItem.ItemKey, DropDownListItem)
        End If
    End Sub

    Protected _SelectedItem As VeltaNoDropDownItem

    ''' <summary>The selected item.</summary>
    Public Overridable Property SelectedItem As VeltaNoDropDownItem
        Get
            If _SelectedItem Is Nothing Then
                Return Nothing
            Else
                Return _SelectedItem
            End If
        End Get
        Set(value As VeltaNoDropDownItem)
            ' The setter stores the value first. In combo-box mode a String value is copied into
            ' the text box and the text box is shown, while any other value, or Nothing, hides it.
            ' CollapseList then runs every time, so clicking an item closes the list.
            _SelectedItem = value
            If Me.ComboBox Then
                If SelectedItem IsNot Nothing AndAlso SelectedItem.Value.GetType = GetType(String) Then
                    Me.TextBox.Text = SelectedItem.Value
                    ShowTextBox()
                Else
                    Me.TextBox.Visible = False
                End If
            End If
            CollapseList()
        End Set
    End Property

#End Region

#Region "Drop Down"

    Private _Expanded As Boolean = False
    Protected Property Expanded As Boolean
        Get
            Return _Expanded
        End Get
        Set(value As Boolean)
            _Expanded = value
        End Set
    End Property

    Private _ExpandedView As VeltaNoContainer
    Public Property ExpandedView As VeltaNoContainer
        Get
            Return _ExpandedView
        End Get
        Set(value As VeltaNoContainer)
            _ExpandedView = value
        End Set
    End Property

    ''' <summary>
    ''' This is the default 100-pixel height cap for the expanded container. The width given to
    ''' MaximumSize is 0, which leaves the width unbounded.
    ''' </summary>
    Private _ExpandedViewMaxHeight As Integer = 100
    Private Property ExpandedViewMaxHeight As Integer
        Get
            Return _ExpandedViewMaxHeight
        End Get
        Set(value As Integer)
            _ExpandedViewMaxHeight = value
        End Set
    End Property

    ''' <summary>
    ''' Every call creates a fresh container at Y = Me.Height, just below the control's current
    ''' area. Each item's top is the previous item's Bottom. For example, two 20-pixel items sit at
    ''' tops 0 and 20, and the container is asked for a height of 40, which MaximumSize caps at 100.
    ''' </summary>
    Protected Sub ExpandList()
        _ExpandedView = New VeltaNoContainer
        _ExpandedView.RoundedCorners = False
        _ExpandedView.MaximumSize = New Size(0, Me.ExpandedViewMaxHeight)
        _ExpandedView.Location = New Point(0, Me.Height)
        Me.Controls.Add(_ExpandedView)
        Dim ThisItemTop As Integer
        For Each ListItem In Me.ItemList
            Dim Item As VeltaNoDropDownItem = ListItem.Value
            _ExpandedView.Controls.Add(Item)
            Dim ItemLeft As Integer = 0
            Dim ItemIndex As Integer = Me.ItemList.IndexOfKey(Item.ItemKey)
            Dim ItemTop As Integer = ThisItemTop
            Item.Location = New Point(ItemLeft, ItemTop)
            ThisItemTop = Item.Bottom
            ' Removing the handler before adding it keeps repeated expansions from wiring
            ' ItemClicked to the same item more than once.
            RemoveHandler Item.ItemClicked, AddressOf ItemClicked
            AddHandler Item.ItemClicked, AddressOf ItemClicked
        Next
        Me.ExpandedView.Width = Me.Width
        Me.ExpandedView.Height = ThisItemTop
        SizeControlBasedOnContent(Me, False)
        Me.Expanded = True
        If Me.ComboBox Then
            ShowTextBox()
        End If
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' The SelectedItem setter calls this even when the list was never expanded, so the container
    ''' may be Nothing here.
    ''' </summary>
    Protected Sub CollapseList()
        Me.Controls.Remove(_ExpandedView)
        If _ExpandedView IsNot Nothing Then
            ' Clearing RealArea's children before Dispose detaches them, so they are not disposed
            ' together with the container. The items stay in ItemList for the next ExpandList.
            _ExpandedView.RealArea.Controls.Clear()
            _ExpandedView.Dispose()
        End If
        _ExpandedView = Nothing
        SizeControlBasedOnContent(Me, False)
        Me.Expanded = False
        Me.Invalidate()
    End Sub

#End Region

#Region "Draw Items"

    Protected WithEvents _TextBox As New TextBox
    Public ReadOnly Property TextBox As TextBox
        Get
            Return _TextBox
        End Get
    End Property

    Protected Overridable Sub ShowCurrentItemValue()

    End Sub

    ''' <summary>
    ''' Only String and Color values are drawn, and a value of any other type draws nothing.
    ''' </summary>
    Private Sub DrawSelectedItem(DropDownGraphics As Graphics)
        If Me.SelectedItem Is Nothing Then Exit Sub
        Dim SelectedItemType As Type = Me.SelectedItem.Value.GetType
        If SelectedItemType = GetType(String) Then
            DrawSelectedItemString(Me.SelectedItem.Value, DropDownGraphics)
        ElseIf SelectedItemType = GetType(Color) Then
            VeltaNoDropDownItem.DrawColor(DropDownGraphics, Me.SelectedItem)
        End If
    End Sub

    Private Sub DrawSelectedItemString(StringValue As String, DropDownGraphics As Graphics)
        DropDownGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim TextBrush As New SolidBrush(Me.SelectedItem.ForeColor)
        Try
            ' The text is drawn at offset (2, 3). Drawing exceptions are swallowed, and the brush
            ' is disposed in the Finally block either way.
            DropDownGraphics.DrawString(StringValue, Me.SelectedItem.Font, TextBrush, New PointF(2, 3))
        Catch ex As Exception
        Finally
            TextBrush.Dispose()
        End Try
    End Sub
    Protected _ComboBox As Boolean
    Public ReadOnly Property ComboBox As Boolean
        Get
            Return _ComboBox
        End Get
    End Property
    ''' <summary>
    ''' Only the visibility changes here; the caller, such as the SelectedItem setter, supplies the
    ''' text.
    ''' </summary>
    Protected Overridable Sub ShowTextBox()
        Dim SelectedItemDisplayValue As String = ""
        Me.TextBox.Visible = True
    End Sub

    Protected _DropDownIconArea As New Rectangle
    ''' <summary>
    ''' This is a 20-pixel strip on the right edge, as tall as the control. The value is recomputed
    ''' on each read, so it follows resizes. With Width 150 and Height 25, X is 130 and Y is (25 -
    ''' 20) / 2 = 2.5, which rounds to 2 when stored as an Integer.
    ''' </summary>
    Public ReadOnly Property DropDownIconArea As Rectangle
        Get
            _DropDownIconArea.X = Me.Width - 20
            _DropDownIconArea.Y = (Me.Height - 20) / 2
            _DropDownIconArea.Width = 20
            _DropDownIconArea.Height = Me.Height
            Return _DropDownIconArea
        End Get
    End Property

#End Region

#Region "Handlers to monitor update"

    ''' <summary>
    ''' Escape sets this to True, a plain Enter sets it to False, and hiding the text box without an
    ''' Enter sets it to True.
    ''' </summary>
    Private _Cancel As Boolean = False
    Public Property Cancel As Boolean
        Get
            Return _Cancel
        End Get
        Set(value As Boolean)
            _Cancel = value
        End Set
    End Property
    Private _EnterKeyedInInTextBox As Boolean = False
    Protected Property EnterKeyedInInTextBox As Boolean
        Get
            Return _EnterKeyedInInTextBox
        End Get
        Set(value As Boolean)
            _EnterKeyedInInTextBox = value
        End Set
    End Property

#End Region

#Region "Mouse Scroll"

    ''' <summary>
    ''' The wheel is forwarded only while the list is expanded; otherwise it is ignored.
    ''' </summary>
    Public Sub ReactToMouseScroll(e As MouseEventArgs) Implements IVeltaNoScrollableControl.ReactToMouseScroll
        If Me.ExpandedView IsNot Nothing Then
            Me.ExpandedView.ReactToMouseScroll(e)
        End If
    End Sub

#End Region

#Region "Freeze Control Drawing"

    Public Sub FreezeControlDrawing() Implements IVeltaNoScrollableControl.FreezeControlDrawing

    End Sub

    Public Sub ThawControlDrawing() Implements IVeltaNoScrollableControl.ThawControlDrawing

    End Sub


#End Region

#Region "Events"

    ''' <summary>
    ''' A press inside the icon strip only raises DropDownIconClicked. Whether the list expands is
    ''' left to whoever handles that event.
    ''' </summary>
    Private Sub VeltaNoDropDown_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If HitTest(e.Location, Me.DropDownIconArea) Then
            Raise_DropDownIconClicked()
        End If
    End Sub

    Private Sub VeltaNoDropDown_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint

        If Me.GetType = GetType(VeltaNoDropDown) Then
            Dim BorderRectangle As New Rectangle(0, 0, Me.Width - Me.DropDownIconArea.Width - 1, 19)
            Dim BorderPen As New Pen(Color.FromArgb(255, 78, 78, 78), 1)
            Try
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                e.Graphics.DrawRectangle(BorderPen, BorderRectangle)
                ' The selected item is drawn only while the text box is hidden, so the two do not
                ' overlap.
                If TextBox.Visible = False Then
                    DrawSelectedItem(e.Graphics)
                End If
            Catch ex As Exception
            Finally
                BorderPen.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The selected item and every listed item are resized to this control, and the expanded
    ''' container keeps the same width. The text box sits one pixel down and stops short of the icon
    ''' strip. With Width 150 the text box is 150 - 20 - 1 = 129 wide.
    ''' </summary>
    Private Sub VeltaNoDropDown_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        If SelectedItem IsNot Nothing Then
            SelectedItem.SetSize(Me)
        End If
        For Each ListItem As KeyValuePair(Of String, VeltaNoDropDownItem) In ItemList
            Dim Item As VeltaNoDropDownItem = ListItem.Value
            Item.SetSize(Me)
        Next
        If ExpandedView IsNot Nothing Then
            ExpandedView.Width = Me.Width
        End If
        TextBox.Location = New Point(0, 1)
        TextBox.Height = Me.Height - 1
        TextBox.Width = Me.Width - Me.DropDownIconArea.Width - 1
        Me.Invalidate()
    End Sub

    Private Sub ItemClicked(Item As VeltaNoDropDownItem)
        Me.SelectedItem = Item
    End Sub

#End Region

#Region "Handlers to monitor update"

    ''' <summary>
    ''' Both keys hide the entire control, not just the text box. Shift+Enter is let through, so the
    ''' multi-line box receives a new line.
    ''' </summary>
    Private Sub _TextBox_KeyDown(sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _TextBox.KeyDown
        If e.KeyCode = Keys.Escape Then
            Cancel = True
            e.Handled = False
            Visible = False
        End If

        If e.KeyCode = Keys.Enter Then
            If Not My.Computer.Keyboard.ShiftKeyDown Then
                Cancel = False
                e.Handled = False
                ' The flag is set before Visible is set to False. Hiding the control fires the
                ' text box's VisibleChanged handler, which would otherwise mark the edit as
                ' cancelled.
                EnterKeyedInInTextBox = True
                Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The current text is measured with word wrap at the box's width, and a vertical scrollbar is
    ''' shown only when the text is taller than the box. For example, text measuring 60 pixels in a
    ''' 19-pixel box gets Vertical.
    ''' </summary>
    Private Sub _TextBox_SizeChanged(sender As Object, e As EventArgs) Handles _TextBox.SizeChanged
        Try
            Dim StringSize As Size = TextRenderer.MeasureText(TextBox.Text, TextBox.Font, New Size(TextBox.Width, Integer.MaxValue), TextFormatFlags.WordBreak Or TextFormatFlags.TextBoxControl)
            TextBox.ScrollBars = CType(IIf(StringSize.Height > TextBox.Height, ScrollBars.Vertical, ScrollBars.None), ScrollBars)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' While this control is visible, the form's KeyPreview is off, so keys reach the text box
    ''' before the form, and the Enter flag is reset for the new edit. When the control is hidden,
    ''' KeyPreview is turned back on. Nothing happens without a parent form.
    ''' </summary>
    Private Sub _TextBox_VisibleChanged(sender As Object, e As EventArgs) Handles _TextBox.VisibleChanged
        If GetParentVeltaNoForm(Me) Is Nothing Then Exit Sub

        If Me.Visible Then
            EnterKeyedInInTextBox = False
            GetParentVeltaNoForm(Me).KeyPreview = False
        Else
            GetParentVeltaNoForm(Me).KeyPreview = True
        End If

        If SelectedItem Is Nothing Then Exit Sub
        Select Case TextBox.Visible
            Case True

            Case False
                ' Hiding the text box while an item is selected marks the edit as cancelled,
                ' unless a plain Enter committed it.
                If Not EnterKeyedInInTextBox Then Cancel = True
        End Select

    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' This event is raised only from the MouseDown handler, when the press falls inside
    ''' DropDownIconArea.
    ''' </summary>
    Public Event DropDownIconClicked()
    Protected Sub Raise_DropDownIconClicked()
        RaiseEvent DropDownIconClicked()
    End Sub

#End Region

End Class
