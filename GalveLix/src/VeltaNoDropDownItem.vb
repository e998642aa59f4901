' A Label that holds one value, either a string shown as text or a Color painted as a bordered
' swatch, and reports clicks through ItemClicked. It sizes itself from the nearest VeltaNoDropDown
' ancestor each time it gets a parent. On hover it takes MouseOverBackColor and records itself as
' ControlUnderMouse on the form of its nearest VeltaNoContainer ancestor. Mouse-wheel input goes
' to that same container.
Imports ElviNo

Public Class VeltaNoDropDownItem
    Inherits Label
    Implements ElviNo.VeltaNoInterfaces.IVeltaNoScrollableControl


    ''' <summary>
    ''' Value must not be Nothing, because GetType is called on it here and again in SetSize and
    ''' Paint.
    ''' </summary>
    Public Sub New(Value As Object)
        _Value = Value

        If Me.Value.GetType = GetType(String) Then
            Font = New Font("Arial", 9)
            Me.Text = Me.Value
        End If

        ' Turns off mnemonics so an ampersand in a string value is drawn as-is instead of becoming
        ' an access-key underline.
        UseMnemonic = False
        BackColor = Color.White
        TextAlign = ContentAlignment.MiddleLeft
    End Sub

    Dim _Value As Object
    Public ReadOnly Property Value As Object
        Get
            Return _Value
        End Get
    End Property

    Dim _MouseOverBackColor As Color = Color.FromArgb(255, 195, 195, 195)
    Public Property MouseOverBackColor As Color
        Get
            Return _MouseOverBackColor
        End Get
        Set(value As Color)
            _MouseOverBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' The walk starts at Parent, and IsSubclassOf matches only types derived from VeltaNoDropDown,
    ''' not that exact class.
    ''' </summary>
    Private ReadOnly Property ParentDropDown As VeltaNoDropDown
        Get
            If Parent Is Nothing Then Return Nothing

            Dim MyParent As Control = Parent
            Do
                If MyParent.GetType.IsSubclassOf(GetType(VeltaNoDropDown)) Then
                    Return MyParent
                End If
                If MyParent.Parent Is Nothing Then
                    Return Nothing
                End If
                MyParent = MyParent.Parent
            Loop
        End Get
    End Property

    ''' <summary>
    ''' Walks up from Parent like ParentDropDown, but stops at the first type derived from
    ''' VeltaNoContainer; each access repeats the walk.
    ''' </summary>
    Private ReadOnly Property ParentVeltaNoContainer As VeltaNoContainer
        Get
            If Parent Is Nothing Then Return Nothing

            Dim VeltaNoMother As Control = Parent
            Do
                If VeltaNoMother.GetType.IsSubclassOf(GetType(VeltaNoContainer)) Then
                    Return VeltaNoMother
                End If
                If VeltaNoMother.Parent Is Nothing Then
                    Return Nothing
                End If
                VeltaNoMother = VeltaNoMother.Parent
            Loop
        End Get
    End Property

    ''' <summary>
    ''' A string gives itself and a Color gives its ARGB integer as decimal text, so opaque red
    ''' (255,255,0,0) gives "-65536". Any other type gives "", and Nothing gives Nothing.
    ''' </summary>
    Public ReadOnly Property ItemKey As String
        Get
            If Value Is Nothing Then Return Nothing

            Dim SettingKey As String = ""

            Select Case Value.GetType
                Case GetType(String)
                    SettingKey = Value
                Case GetType(Color)
                    SettingKey = CType(Value, Color).ToArgb.ToString
            End Select

            Return SettingKey
        End Get
    End Property

    ''' <summary>
    ''' Unlike ItemKey, any other type falls back to ToString and Nothing gives "". The Color form
    ''' matches the text that VeltaNoDropDownWindow parses back with CInt.
    ''' </summary>
    Public ReadOnly Property BaseStringValue As String
        Get
            If Value Is Nothing Then Return ""

            If Value.GetType = GetType(Color) Then Return CType(Value, Color).ToArgb.ToString
            Return Value.ToString
        End Get
    End Property

    Public Shared Sub DrawColor(ItemGraphics As Graphics, Item As VeltaNoDropDownItem)
        Dim Color As Color = Item.Value
        ' The swatch sits at a fixed origin inset from the item's size, so a 200×20 item gets a
        ' rectangle at (4,6) that is 190×8.
        Dim DisplayRectangle As New Rectangle(4, 6, Item.DisplayRectangle.Width - 10, Item.DisplayRectangle.Height - 12)
        Dim ColorBrush As New SolidBrush(Color)
        Dim BorderPen As New Pen(Color.FromArgb(255, 78, 78, 78), 1)
        ' Any exception while drawing is caught and ignored, and Finally disposes the brush and
        ' pen in every case.
        Try
            ItemGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ItemGraphics.FillRectangle(ColorBrush, DisplayRectangle)
            ItemGraphics.DrawRectangle(BorderPen, DisplayRectangle)
        Catch ex As Exception

        Finally
            ColorBrush.Dispose()
            BorderPen.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' With no argument, the nearest VeltaNoDropDown ancestor is used; if there is none, size is
    ''' left unchanged.
    ''' </summary>
    Public Sub SetSize(Optional ParentDropDown As VeltaNoDropDown = Nothing)
        If ParentDropDown Is Nothing Then
            If Me.ParentDropDown Is Nothing Then Exit Sub
            ParentDropDown = Me.ParentDropDown
        End If

        ' A drop-down 300 wide with a 20-wide icon area gives items 180 wide.
        Width = ParentDropDown.Width - ParentDropDown.DropDownIconArea.Width - 100

        ' Strings get their measured text height plus 4 pixels, Colors a fixed 20, and any other
        ' type keeps its current height.
        Select Case Value.GetType
            Case GetType(String)
                Height = TextRenderer.MeasureText(Value, Font).Height + 4
            Case GetType(Color)
                Height = 20
        End Select
    End Sub

    ''' <summary>
    ''' Required by IVeltaNoScrollableControl; the item has nothing to suspend.
    ''' </summary>
    Public Sub FreezeControlDrawing() Implements VeltaNoInterfaces.IVeltaNoScrollableControl.FreezeControlDrawing

    End Sub

    Public Sub ThawControlDrawing() Implements VeltaNoInterfaces.IVeltaNoScrollableControl.ThawControlDrawing

    End Sub

#Region "Control Events"
    Private Sub VeltaNoDropDownItem_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        Raise_ItemClicked()
    End Sub

    Private Sub VeltaNoDropDownItem_MouseEnter(sender As Object, e As System.EventArgs) Handles Me.MouseEnter
        BackColor = MouseOverBackColor
        If ParentVeltaNoContainer IsNot Nothing Then
            ParentVeltaNoContainer.ParentVeltaNoForm.ControlUnderMouse = Me
        End If
    End Sub

    Private Sub VeltaNoDropDownItem_MouseLeave(sender As Object, e As System.EventArgs) Handles Me.MouseLeave
        ' The leave handler always restores White, not any BackColor set earlier.
        BackColor = Color.White
        If ParentVeltaNoContainer IsNot Nothing Then
            ParentVeltaNoContainer.ParentVeltaNoForm.ControlUnderMouse = Nothing
        End If
    End Sub

    Private Sub VeltaNoDropDownItem_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Color items have no Text, so the swatch is their only content.
        If Value.GetType = GetType(Color) Then DrawColor(e.Graphics, Me)
    End Sub

    Private Sub VeltaNoDropDownItem_ParentChanged(sender As Object, e As System.EventArgs) Handles Me.ParentChanged
        ' Removal from a parent also raises ParentChanged, and no resize is done then.
        If Parent Is Nothing Then Exit Sub
        SetSize()
    End Sub

#End Region

#Region "Raisings"
    Public Event ItemClicked(Item As VeltaNoDropDownItem)
    Public Sub Raise_ItemClicked()
        RaiseEvent ItemClicked(Me)
    End Sub

    Public Sub ReactToMouseScroll(e As System.Windows.Forms.MouseEventArgs) Implements ElviNo.VeltaNoInterfaces.IVeltaNoScrollableControl.ReactToMouseScroll
        ' Forwarding lets the wheel over an item scroll the enclosing container.
        If ParentVeltaNoContainer IsNot Nothing Then ParentVeltaNoContainer.ReactToMouseScroll(e)
    End Sub
#End Region

End Class
