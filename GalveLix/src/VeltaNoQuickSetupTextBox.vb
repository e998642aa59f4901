' Provides an in-place editable field made of two controls stacked on the parent at the same
' position and size. A PictureBox paints the text, or a grey placeholder name with an underline
' when the text is blank, and a TextBox appears only while editing. Double-clicking the picture
' box swaps in the text box with all text selected. Enter keeps the edit and Escape restores the
' text from when editing began, and both swap back. A nested application-wide message filter
' closes the editor on a mouse press outside the text box, and the form's Deactivate does the
' same.
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Environment


Public Class VeltaNoQuickSetupTextBox
    ''' <summary>
    ''' Registered with Application in the constructor and removed when the text box is disposed.
    ''' </summary>
    Private _myFilter As Filter

    Private WithEvents _BackGroundPictureBox As PictureBox
    Private WithEvents _MainTextBox As TextBox
    Private _DisplayName As String
    Private _ForeColor As Color
    Private _EscapePressed As Boolean = False
    Private _PreviousText As String = ""

    Public Sub New(ByVal ParentControl As Control, ByVal BackColor As Color, ByVal DisplayedName As String, _
                   ByVal Width As Integer, ByVal FontSize As Single)
        MyBase.New()
        Me.DisplayName = DisplayedName

        _BackGroundPictureBox = New PictureBox
        ParentControl.Controls.Add(Me.BackGroundPictureBox)
        Me.BackGroundPictureBox.BackColor = Color.Transparent
        Me.BackGroundPictureBox.Visible = True
        ' Placeholder colour, a half-transparent grey used for the display name and its underline.
        Me.ForeColor = Color.FromArgb(128, 120, 120, 120)

        _MainTextBox = New TextBox
        ParentControl.Controls.Add(Me.MainTextBox)
        Me.MainTextBox.BackColor = BackColor
        Me.MainTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.MainTextBox.Font = New Font("Arial", FontSize)
        Me.MainTextBox.ForeColor = Color.FromArgb(255, 78, 78, 78)
        ' The height is measured from the display name in the text box font. The Height and Width
        ' setters resize both controls, so the text box has to exist before these lines.
        Me.Height = TextRenderer.MeasureText(DisplayedName, Me.MainTextBox.Font).Height
        Me.Width = Width
        Me.MainTextBox.Visible = False

        ' The filter is built after the text box has joined the parent, so FindForm can already
        ' locate the owning form.
        myFilter = New Filter(Me._MainTextBox, Me._BackGroundPictureBox)
        Application.AddMessageFilter(myFilter)
    End Sub

    Private Sub _MainTextBox_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _MainTextBox.Disposed
        ' Removes the application-wide filter together with the text box it serves.
        Application.RemoveMessageFilter(myFilter)
    End Sub


    Private Property myFilter() As Filter
        Get
            Return _myFilter
        End Get
        Set(ByVal value As Filter)
            _myFilter = value
        End Set
    End Property

    Private ReadOnly Property BackGroundPictureBox() As PictureBox
        Get
            Return _BackGroundPictureBox
        End Get

    End Property

    Private ReadOnly Property MainTextBox() As TextBox
        Get
            Return _MainTextBox
        End Get
    End Property

    ''' <summary>
    ''' The getters here and in Height, Left and Top read the picture box only. The setters write
    ''' both controls so they stay on top of each other.
    ''' </summary>
    Property Width() As Integer
        Get
            Return Me.BackGroundPictureBox.Width
        End Get
        Set(ByVal value As Integer)
            Me.BackGroundPictureBox.Width = value
            Me.MainTextBox.Width = value
        End Set
    End Property

    Property Height() As Integer
        Get
            Return Me.BackGroundPictureBox.Height
        End Get
        Set(ByVal value As Integer)
            Me.BackGroundPictureBox.Height = value
            Me.MainTextBox.Height = value
        End Set
    End Property

    Property Left() As Integer
        Get
            Return BackGroundPictureBox.Left
        End Get
        Set(ByVal value As Integer)
            BackGroundPictureBox.Left = value
            MainTextBox.Left = value
        End Set
    End Property

    Property Top() As Integer
        Get
            Return BackGroundPictureBox.Top
        End Get
        Set(ByVal value As Integer)
            BackGroundPictureBox.Top = value
            MainTextBox.Top = value
        End Set
    End Property

    Private Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
        Set(ByVal value As String)
            _DisplayName = value
        End Set
    End Property

    Private Property ForeColor() As Color
        Get
            Return _ForeColor
        End Get
        Set(ByVal value As Color)
            _ForeColor = value
        End Set
    End Property


    ReadOnly Property Bottom() As Integer
        Get
            Return Me.Top + Me.Height
        End Get
    End Property

    ReadOnly Property Right() As Integer
        Get
            Return Me.Left + Me.Width
        End Get
    End Property

    Property Text() As String
        Get
            Return MainTextBox.Text
        End Get
        Set(ByVal value As String)
            MainTextBox.Text = value
            ' Repaints the picture box so a new value shows even while the editor is hidden.
            BackGroundPictureBox.Invalidate()
        End Set
    End Property

    Private Sub _BackGroundPictureBox_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _BackGroundPictureBox.DoubleClick
        BackGroundPictureBox.Visible = False
        MainTextBox.Visible = True

        ' Selecting all the text lets the user type over the old value at once.
        MainTextBox.SelectionStart = 0
        MainTextBox.SelectionLength = MainTextBox.TextLength

        MainTextBox.Focus()
    End Sub

    Private Sub _MainTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _MainTextBox.KeyDown
        If (e.KeyCode = Keys.Enter) Or (e.KeyCode = Keys.Escape) Then
            MainTextBox.Visible = False
            BackGroundPictureBox.Visible = True

            ' Stops Enter or Escape from reaching the text box as a key press.
            e.SuppressKeyPress = True

            If e.KeyCode = Keys.Escape Then
                _EscapePressed = True
                ' Restores the text captured by the VisibleChanged handler when editing began.
                MainTextBox.Text = _PreviousText
            Else
                _EscapePressed = False
            End If
        End If
    End Sub

    Private Sub _MainTextBox_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _MainTextBox.VisibleChanged
        If MainTextBox.Visible Then 'Prior to being shown, we note what the currently displayed text is.
            _PreviousText = MainTextBox.Text
        End If
    End Sub

    Private Sub _BackGroundPictureBox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles _BackGroundPictureBox.Paint
        ' Text that is empty or only whitespace counts as blank and shows the placeholder instead.
        Select Case MainTextBox.Text.Trim <> ""
            Case True
                Using MyBrush As New SolidBrush(MainTextBox.ForeColor)
                    Dim TextSize As SizeF = e.Graphics.MeasureString(MainTextBox.Text, MainTextBox.Font)
                    Dim DrawText As New RectangleF()
                    DrawText.Size = TextSize
                    ' The real text is drawn from the top-left corner, shifted 2 left and 1 down,
                    ' and is not centred.
                    DrawText.X = DrawText.X - 2
                    DrawText.Y = DrawText.Y + 1
                    e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                    e.Graphics.DrawString(MainTextBox.Text, MainTextBox.Font, MyBrush, DrawText)
                End Using
            Case Else
                Using MyBrush As New SolidBrush(Me.ForeColor)
                    Dim TextSize As SizeF = e.Graphics.MeasureString(DisplayName, MainTextBox.Font)
                    Dim DrawText As New RectangleF()
                    DrawText.Size = TextSize
                    DrawText = CenterTextDisplayedArea(DrawText)
                    e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                    e.Graphics.DrawString(DisplayName, MainTextBox.Font, MyBrush, DrawText)

                    Using MyPen As New Pen(MyBrush, 1)
                        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                        ' The underline runs along the last pixel row of the picture box, since
                        ' Me.Height reads that box.
                        e.Graphics.DrawLine(MyPen, New Point(0, Me.Height - 1), New Point(Me.Width, Me.Height - 1))
                    End Using
                End Using
        End Select
    End Sub

    Private Function CenterTextDisplayedArea(ByVal SourceArea As RectangleF) As RectangleF
        ' Centres within Width and Height, which come from the picture box. A 200 by 20 box and an
        ' 80 by 18 name give X = 60 and Y = 1.
        SourceArea.X = (Width - SourceArea.Width) / 2
        SourceArea.Y = (Height - SourceArea.Height) / 2

        Return SourceArea
    End Function


    ''' <summary>
    ''' Sees the mouse messages of the whole application thread before they are dispatched, so it
    ''' catches presses on any window, not only on this field.
    ''' </summary>
    Private Class Filter
        Implements IMessageFilter

        Private WithEvents CurrentTextBox As TextBox
        Private WithEvents CurrentPictureBox As PictureBox
        Private WithEvents cntrlsParentForm As Form

        ''' <summary>
        ''' Standard Windows message ids for pressing the left, right and extra mouse buttons.
        ''' </summary>
        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_RBUTTONDOWN As Integer = &H204
        Private Const WM_XBUTTONDOWN As Integer = &H20B

        Public Sub New(ByVal CurrentTextBox As TextBox, ByVal CurrentPictureBox As PictureBox)
            Me.CurrentTextBox = CurrentTextBox
            Me.CurrentPictureBox = CurrentPictureBox

            ' The field is declared WithEvents, so assigning a form here hooks its Deactivate
            ' handler. A text box not yet inside a form gives Nothing, and no Deactivate handling.
            Me.cntrlsParentForm = CurrentTextBox.FindForm
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            If (m.Msg = WM_LBUTTONDOWN OrElse m.Msg = WM_XBUTTONDOWN OrElse m.Msg = WM_RBUTTONDOWN) Then
                If CurrentTextBox.Visible Then
                    ' m.HWnd is the window that received the press. A press on the text box or any
                    ' child of it leaves the editor open; any other press closes it and keeps the
                    ' typed text.
                    If Not SubControlClicked(m.HWnd) And Not m.HWnd = CurrentTextBox.Handle Then
                        CurrentTextBox.Hide()
                        CurrentPictureBox.Show()
                    End If
                End If
            End If

            ' Returning False passes every message on, so the press that closed the editor still
            ' acts on its target.
            Return False
        End Function

        ''' <summary>
        ''' Switching away from the form also ends editing and keeps the typed text.
        ''' </summary>
        Private Sub cntrlsParentForm_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles cntrlsParentForm.Deactivate
            CurrentTextBox.Hide()
            CurrentPictureBox.Show()
        End Sub

        Private Sub cntrl_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CurrentTextBox.ParentChanged
            ' Re-reads the form whenever the text box gets another parent, which moves the
            ' Deactivate hook along with it.
            cntrlsParentForm = CurrentTextBox.FindForm()
        End Sub

        Private Function SubControlClicked(ByVal HWnd As IntPtr) As Boolean
            If IsSubControlOf(HWnd, CurrentTextBox) Then Return True

            Return False
        End Function

        ''' <summary>
        ''' Depth-first search that is true when the handle is the control itself or any descendant
        ''' of it. A press on the text box returns at the first check.
        ''' </summary>
        Private Function IsSubControlOf(ByVal ControlHandle As IntPtr, ByVal ParentCntrl As Control) As Boolean
            If ControlHandle = ParentCntrl.Handle Then Return True
            For Each subcntrl As Control In ParentCntrl.Controls
                If ControlHandle = subcntrl.Handle Then Return True
                If IsSubControlOf(ControlHandle, subcntrl) Then Return True
            Next

            Return False
        End Function

    End Class

End Class
