Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' A form used to set up stripped terminal connection properties of VeltaNo contacts
''' </summary>
''' <remarks></remarks>
Partial Public Class VeltaNoTerminalStripStackForm
    ''' <summary>
    ''' The VeltaNo message that triggered this dialog
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(Message As ElviNo.VeltaNoMessage)
        MyBase.New(Message)
    End Sub

#Region "Initialisation"

    ''' <summary>
    ''' Initialises the controls
    ''' </summary>
    ''' <param name="Session"></param>
    ''' <param name="UseWebButtons"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub InitialiseWindow(Session As ElviNo.VeltaNoSession, Optional UseWebButtons As Boolean = False)
        ' The base window is always set up without web buttons, whatever UseWebButtons is passed.
        MyBase.InitialiseWindow(Session, False)

        ' The label font needs at least one loaded private font family, or Families(0) throws.
        _LevelFont = New Font(ElviNo.VeltaNoGlobalStuff.Session.PrivateFonts.Families(0), 20)

        '-----------------------------------------------------------------------------
        'Initialise "Levels" selection

        _TwoLevelPictureBox = New PictureBox()


        ' Assigning the WithEvents field above attaches the Handles clauses, so click, paint and
        ' hover handlers are live from here on.
        Me.Controls.Add(TwoLevelPictureBox)
        TwoLevelPictureBox.BackgroundImageLayout = ImageLayout.Center
        TwoLevelPictureBox.BackgroundImage = ElviNo.VeltaNoGlobalStuff.Session.StandardModeSystemIcons("Level2StackIndicator")
        TwoLevelPictureBox.Location = New Point(200, 150)
        ' The box is sized to its icon, so each icon key must exist or BackgroundImage is Nothing
        ' and this line throws. The boxes start 125 pixels apart, so an icon wider than 125 pixels
        ' overlaps its neighbour.
        TwoLevelPictureBox.Width = TwoLevelPictureBox.BackgroundImage.Width
        TwoLevelPictureBox.Height = TwoLevelPictureBox.BackgroundImage.Height

        _ThreeLevelPictureBox = New PictureBox()


        Me.Controls.Add(ThreeLevelPictureBox)
        ThreeLevelPictureBox.BackgroundImageLayout = ImageLayout.Center
        ThreeLevelPictureBox.BackgroundImage = ElviNo.VeltaNoGlobalStuff.Session.StandardModeSystemIcons("Level3StackIndicator")
        ThreeLevelPictureBox.Location = New Point(325, 150)
        ThreeLevelPictureBox.Width = ThreeLevelPictureBox.BackgroundImage.Width
        ThreeLevelPictureBox.Height = ThreeLevelPictureBox.BackgroundImage.Height

        _FourLevelPictureBox = New PictureBox()


        Me.Controls.Add(FourLevelPictureBox)
        FourLevelPictureBox.BackgroundImageLayout = ImageLayout.Center
        FourLevelPictureBox.BackgroundImage = ElviNo.VeltaNoGlobalStuff.Session.StandardModeSystemIcons("Level4StackIndicator")
        FourLevelPictureBox.Location = New Point(450, 150)
        FourLevelPictureBox.Width = FourLevelPictureBox.BackgroundImage.Width
        FourLevelPictureBox.Height = FourLevelPictureBox.BackgroundImage.Height

        '---------------------------------------------------------------------------------------
        'Initialise "Order" selection

        _SequentialPictureBox = New PictureBox()


        Me.Controls.Add(SequentialPictureBox)
        SequentialPictureBox.BackgroundImageLayout = ImageLayout.Center
        SequentialPictureBox.BackgroundImage = ElviNo.VeltaNoGlobalStuff.Session.StandardModeSystemIcons("SequencialStack")
        SequentialPictureBox.Location = New Point(200, 265)
        SequentialPictureBox.Width = SequentialPictureBox.BackgroundImage.Width
        SequentialPictureBox.Height = SequentialPictureBox.BackgroundImage.Height

        _SplitPictureBox = New PictureBox()

        Me.Controls.Add(SplitPictureBox)
        SplitPictureBox.BackgroundImageLayout = ImageLayout.Center
        SplitPictureBox.BackgroundImage = ElviNo.VeltaNoGlobalStuff.Session.StandardModeSystemIcons("SplitStack")
        SplitPictureBox.Location = New Point(400, 265)
        SplitPictureBox.Width = SplitPictureBox.BackgroundImage.Width
        SplitPictureBox.Height = SplitPictureBox.BackgroundImage.Height

        'Required for mouse over
        _SpecifiedLevel = TwoLevelPictureBox
        _SpecifiedOrder = SequentialPictureBox

        '------------------------------------------
        '"Help" tooltips
        _ToolTipHelp = New ToolTip()
        ' The first change of ToolTipText hides and drops this instance, and later tooltips come
        ' from the timer tick.
        ToolTipHelp.ShowAlways = True
        _ToolTipTimer = New Timer()
        ' The tooltip appears 500 ms after MouseHover fires, and MouseHover itself fires only
        ' after the system hover time.
        ToolTipTimer.Interval = 500

    End Sub
#End Region

#Region "Fields"

    Private ReadOnly Property TwoLevelPictureBox() As PictureBox
        Get
            Return _TwoLevelPictureBox
        End Get
    End Property

    Private ReadOnly Property ThreeLevelPictureBox() As PictureBox
        Get
            Return _ThreeLevelPictureBox
        End Get
    End Property

    Private ReadOnly Property FourLevelPictureBox() As PictureBox
        Get
            Return _FourLevelPictureBox
        End Get
    End Property

    Private ReadOnly Property SplitPictureBox() As PictureBox
        Get
            Return _SplitPictureBox
        End Get
    End Property

    Private ReadOnly Property SequentialPictureBox() As PictureBox
        Get
            Return _SequentialPictureBox
        End Get
    End Property


    Private _LevelFont As Font
    Private Property LevelFont() As Font
        Get
            Return _LevelFont
        End Get
        Set(ByVal value As Font)
            _LevelFont = value
        End Set
    End Property

    ''' <summary>
    ''' Text gto be drawn for label levels
    ''' </summary>
    ''' <remarks></remarks>
    Private _LevelLabelValue As String = "Levels:"
    Private Property LevelLabelValue() As String
        Get
            Return _LevelLabelValue
        End Get
        Set(ByVal value As String)
            _LevelLabelValue = value
        End Set
    End Property

    ''' <summary>
    ''' Text to be drawn as the label for I/O order control
    ''' </summary>
    ''' <remarks></remarks>
    Private _OrderLabelValue As String = "Order:"
    Private Property OrderLabelValue() As String
        Get
            Return _OrderLabelValue
        End Get
        Set(ByVal value As String)
            _OrderLabelValue = value
        End Set
    End Property
#End Region

#Region "Properties"

    ''' <summary>
    ''' The defines the specified level
    ''' </summary>
    ''' <remarks></remarks>
    Private _SpecifiedLevel As PictureBox
    Private Property SpecifiedLevel() As PictureBox
        Get
            Return _SpecifiedLevel
        End Get
        Set(ByVal value As PictureBox)
            _SpecifiedLevel = value
        End Set
    End Property

    ''' <summary>
    ''' The specified order of assigning IO's to the terminal strips
    ''' </summary>
    ''' <remarks></remarks>
    Private _SpecifiedOrder As PictureBox
    Private Property SpecifiedOrder() As PictureBox
        Get
            Return _SpecifiedOrder
        End Get
        Set(ByVal value As PictureBox)
            _SpecifiedOrder = value
        End Set
    End Property

    ''' <summary>
    ''' The values equal the number of levels, so CInt(Levels.Three) gives 3.
    ''' </summary>
    Public Enum Levels
        Two = 2
        Three = 3
        Four = 4
    End Enum

    Public Property IndicatedLavels() As Levels
        Get
            ' Select Case True takes the first case whose test is True, comparing boxes by
            ' reference. Anything that is not the two- or three-level box, Nothing included, reads
            ' as Four.
            Select Case True
                Case SpecifiedLevel Is TwoLevelPictureBox
                    Return Levels.Two
                Case SpecifiedLevel Is ThreeLevelPictureBox
                    Return Levels.Three
                Case Else
                    Return Levels.Four
            End Select
        End Get
        Set(ByVal value As Levels)
            ' Any value other than Two or Three selects four levels. That includes Levels 0, the
            ' default of the enum, and any integer cast into it. Setting does not repaint; the
            ' border moves on the next paint.
            Select Case value
                Case Levels.Two
                    SpecifiedLevel = TwoLevelPictureBox
                Case Levels.Three
                    SpecifiedLevel = ThreeLevelPictureBox
                Case Else
                    SpecifiedLevel = FourLevelPictureBox
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Sequential is 0, so a default Orders value means sequential assignment.
    ''' </summary>
    Public Enum Orders
        Sequential = 0
        Split = 1
    End Enum

    Public Property IndicatedOrder() As Orders
        Get
            ' Only the sequential box reads as Sequential; Nothing or any other box reads as
            ' Split.
            Select Case True
                Case SpecifiedOrder Is SequentialPictureBox
                    Return Orders.Sequential
                Case Else
                    Return Orders.Split
            End Select
        End Get
        Set(ByVal value As Orders)
            Select Case value
                Case Orders.Sequential
                    SpecifiedOrder = SequentialPictureBox
                Case Else
                    SpecifiedOrder = SplitPictureBox
            End Select
        End Set
    End Property

#End Region

#Region "Mouse over"

    Private _MouseOverItem As Object
    Private Property MouseOverItem() As Object
        Get
            Return _MouseOverItem
        End Get
        Set(ByVal value As Object)
            ' The repaint happens only when the hovered item actually changes. Refresh repaints
            ' the form and its child boxes at once, so the old and new hover boxes both update.
            If value Is _MouseOverItem Then Exit Property
            _MouseOverItem = value
            Me.Refresh()
        End Set
    End Property

#End Region

#Region "Item help"

    ''' <summary>
    ''' "Helper" tooltip object - control when and where it shows up 
    ''' </summary>
    ''' <remarks></remarks>
    Private _ToolTipHelp As ToolTip
    Public ReadOnly Property ToolTipHelp() As ToolTip
        Get
            Return _ToolTipHelp
        End Get
    End Property

    ''' <summary>
    ''' Indicates how much time a mouse hover should hold for a tooltip show 
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _ToolTipTimer As Timer
    Private ReadOnly Property ToolTipTimer() As Timer
        Get
            Return _ToolTipTimer
        End Get
    End Property

    ''' <summary>
    ''' Item limit control help tooltip text
    ''' </summary>
    ''' <remarks></remarks>
    Private _ToolTipText As String = ""
    Private Property ToolTipText() As String
        Get
            Return _ToolTipText
        End Get
        Set(ByVal value As String)
            _ToolTipText = value
            ' Changing the text, even to the same value, hides and releases the tooltip, so
            ' leaving a box or entering another removes the shown tip.
            If _ToolTipHelp Is Nothing = False Then
                _ToolTipHelp.Hide(Me)
                _ToolTipHelp.Dispose()
                _ToolTipHelp = Nothing
            End If
        End Set
    End Property
#End Region

#Region "Width and height control property(ies)"

    Protected Overrides Sub SizeWindow(Optional FromDerivedClass As Boolean = False)
        ' The base sizing runs first, then the height is forced to 550. Centring comes after that
        ' so the form is centred at its final size.
        MyBase.SizeWindow(True)
        Me.Height = 550
        CenterForm()
        WindowSized = True
    End Sub

#End Region


#Region "Events and methods"

#Region "Static drawing methods"


#Region "Drawing"


    ''' <summary>
    ''' Draws a border on the selected level
    ''' </summary>
    ''' <param name="PictureBoxGraphics"></param>
    ''' <param name="BorderPath"></param>
    ''' <remarks></remarks>
    Private Sub DrawBorderOnSelectedLevel(PictureBoxGraphics As Graphics, BorderPath As GraphicsPath)
        PictureBoxGraphics.SmoothingMode = SmoothingMode.AntiAlias
        ' This is the same opaque grey as the label text; the hover fill uses it half transparent.
        Dim OuterbBorderPen As New Pen(Color.FromArgb(255, 78, 78, 78), 2)
        PictureBoxGraphics.DrawPath(OuterbBorderPen, BorderPath)
        OuterbBorderPen.Dispose()
    End Sub

    ''' <summary>
    ''' Creates a roundrect graphics path for a form picture box
    ''' </summary>
    ''' <param name="SourcePictureBox"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetBorderPathFromPictureBox(SourcePictureBox As PictureBox) As GraphicsPath
        ' The rectangle is shrunk by 2 and moved to (1, 1) so the 2-pixel border pen stays inside
        ' the box. For example, a 100 x 80 box gives the rectangle (1, 1, 98, 78).
        Dim FirstSliceRectangle As Rectangle = SourcePictureBox.DisplayRectangle
        FirstSliceRectangle.Width -= 2
        FirstSliceRectangle.Height -= 2
        FirstSliceRectangle.X = 1
        FirstSliceRectangle.Y = 1
        Return VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(FirstSliceRectangle, 10)
    End Function

    ''' <summary>
    ''' Calls the corresponding method an a target graphics on mouse over
    ''' </summary>
    ''' <param name="PictureBoxGraphics"></param>
    ''' <remarks></remarks>
    Private Sub DrawItemMouseOver(PictureBoxGraphics As Graphics)
        ' Only a PictureBox gets a hover fill; MouseOverItem is typed Object and anything else is
        ' ignored.
        Dim StandardModeWithMouseOver = TryCast(MouseOverItem, PictureBox)
        If StandardModeWithMouseOver Is Nothing Then Exit Sub
        Dim ItemBorderPath As GraphicsPath = GetBorderPathFromPictureBox(StandardModeWithMouseOver)
        ' Alpha 128 lets the icon show through the grey hover fill. Paint runs after the
        ' background image is drawn, so the fill lies over the icon.
        Dim MouseOverItemBrush As New SolidBrush(Color.FromArgb(128, 78, 78, 78))
        PictureBoxGraphics.SmoothingMode = SmoothingMode.AntiAlias
        PictureBoxGraphics.FillPath(MouseOverItemBrush, ItemBorderPath)
        MouseOverItemBrush.Dispose()
        ItemBorderPath.Dispose()
    End Sub



    ''' <summary>
    ''' Draws the selection rectangle on 2 levels
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _TwoLevelPictureBox_MouseClick(sender As Object, e As MouseEventArgs) Handles _TwoLevelPictureBox.MouseClick
        ' The whole form is refreshed so the previously selected box loses its border as well as
        ' this one gaining it.
        SpecifiedLevel = CType(sender, PictureBox)
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Draws the selection rectangle on 3 levels
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _ThreeLevelPictureBox_MouseClick(sender As Object, e As MouseEventArgs) Handles _ThreeLevelPictureBox.MouseClick
        SpecifiedLevel = CType(sender, PictureBox)
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Draws the selection rectangle on 4 levels
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _FourLevelPictureBox_MouseClick(sender As Object, e As MouseEventArgs) Handles _FourLevelPictureBox.MouseClick
        SpecifiedLevel = CType(sender, PictureBox)
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Draws the selection rectangle on Sequential IO assignment
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _SequentialPictureBox_MouseClick(sender As Object, e As MouseEventArgs) Handles _SequentialPictureBox.MouseClick
        SpecifiedOrder = CType(sender, PictureBox)
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Draws the selection rectangle on Split assignemnt
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _SplitPictureBox_MouseClick(sender As Object, e As MouseEventArgs) Handles _SplitPictureBox.MouseClick
        SpecifiedOrder = CType(sender, PictureBox)
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Draws the mouse over over two levels selector, if selected of draw the mouse over image and the selection image
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _TwoLevelPictureBox_Paint(sender As Object, e As PaintEventArgs) Handles _TwoLevelPictureBox.Paint
        ' The hover fill is drawn before the selection border, so the border stays on top and
        ' fully opaque.
        If MouseOverItem Is sender Then
            DrawItemMouseOver(e.Graphics)
        End If
        Dim ThisPicSourceControl As PictureBox = CType(sender, PictureBox)
        If SpecifiedLevel Is sender Then
            Dim CurrentBorderBath As GraphicsPath = GetBorderPathFromPictureBox(ThisPicSourceControl)
            DrawBorderOnSelectedLevel(e.Graphics, CurrentBorderBath)
            CurrentBorderBath.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Draws the mouse over over three levels selector, if selected of draw the mouse over image and the selection image
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _ThreeLevelPictureBox_Paint(sender As Object, e As PaintEventArgs) Handles _ThreeLevelPictureBox.Paint
        If MouseOverItem Is sender Then
            DrawItemMouseOver(e.Graphics)
        End If
        If SpecifiedLevel Is sender Then
            Dim ThisPicSourceControl As PictureBox = CType(sender, PictureBox)
            Dim CurrentBorderBath As GraphicsPath = GetBorderPathFromPictureBox(ThisPicSourceControl)
            DrawBorderOnSelectedLevel(e.Graphics, CurrentBorderBath)
            CurrentBorderBath.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Draws the mouse over over four levels selector, if selected of draw the mouse over image and the selection image
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _FourLevelPictureBox_Paint(sender As Object, e As PaintEventArgs) Handles _FourLevelPictureBox.Paint
        If MouseOverItem Is sender Then
            DrawItemMouseOver(e.Graphics)
        End If
        If SpecifiedLevel Is sender Then
            Dim ThisPicSourceControl As PictureBox = CType(sender, PictureBox)
            Dim CurrentBorderBath As GraphicsPath = GetBorderPathFromPictureBox(ThisPicSourceControl)
            DrawBorderOnSelectedLevel(e.Graphics, CurrentBorderBath)
            CurrentBorderBath.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Draws the static text
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub VeltaNoTerminalStripStackForm_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim DefaultColourBrush As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
        ' The labels are drawn directly on the form, left of the boxes that start at x = 200. The
        ' y positions sit beside the level row at 150 and the order row at 265.
        e.Graphics.DrawString(LevelLabelValue, LevelFont, DefaultColourBrush, New Point(50, 165))
        e.Graphics.DrawString(OrderLabelValue, LevelFont, DefaultColourBrush, New Point(50, 300))
        DefaultColourBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the mouse over of Sequential IO selector, if selected of draw the mouse over image and the selection image
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _SequentialPictureBox_Paint(sender As Object, e As PaintEventArgs) Handles _SequentialPictureBox.Paint
        If MouseOverItem Is sender Then
            DrawItemMouseOver(e.Graphics)
        End If
        If SpecifiedOrder Is sender Then
            Dim ThisSequentialPicSourceControl As PictureBox = CType(sender, PictureBox)
            Dim CurrentBorderBath As GraphicsPath = GetBorderPathFromPictureBox(ThisSequentialPicSourceControl)
            DrawBorderOnSelectedLevel(e.Graphics, CurrentBorderBath)
            CurrentBorderBath.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Draws the mouse over of Split IO selector, if selected of draw the mouse over image and the selection image
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _SplitPictureBox_Paint(sender As Object, e As PaintEventArgs) Handles _SplitPictureBox.Paint
        If MouseOverItem Is sender Then
            DrawItemMouseOver(e.Graphics)
        End If
        If SpecifiedOrder Is sender Then
            Dim ThisSplitPicSourceControl As PictureBox = CType(sender, PictureBox)
            Dim CurrentBorderBath As GraphicsPath = GetBorderPathFromPictureBox(ThisSplitPicSourceControl)
            DrawBorderOnSelectedLevel(e.Graphics, CurrentBorderBath)
            CurrentBorderBath.Dispose()
        End If
    End Sub

#End Region

#Region "Mouse enter/leave"

    Private Sub _TwoLevelPictureBox_MouseEnter(sender As Object, e As EventArgs) Handles _TwoLevelPictureBox.MouseEnter
        MouseOverItem = sender
    End Sub
    Private Sub _TwoLevelPictureBox_MouseLeave(sender As Object, e As EventArgs) Handles _TwoLevelPictureBox.MouseLeave
        MouseOverItem = Nothing
    End Sub

    Private Sub _ThreeLevelPictureBox_MouseEnter(sender As Object, e As EventArgs) Handles _ThreeLevelPictureBox.MouseEnter
        MouseOverItem = sender
    End Sub
    Private Sub _ThreeLevelPictureBox_MouseLeave(sender As Object, e As EventArgs) Handles _ThreeLevelPictureBox.MouseLeave
        MouseOverItem = Nothing
    End Sub

    Private Sub _FourLevelPictureBox_MouseEnter(sender As Object, e As EventArgs) Handles _FourLevelPictureBox.MouseEnter
        MouseOverItem = sender
    End Sub
    Private Sub _FourLevelPictureBox_MouseLeave(sender As Object, e As EventArgs) Handles _FourLevelPictureBox.MouseLeave
        MouseOverItem = Nothing
    End Sub

    Private Sub _SplitPictureBox_MouseEnter(sender As Object, e As EventArgs) Handles _SplitPictureBox.MouseEnter
        ToolTipText = "Split by levels"
        MouseOverItem = sender
        ' Stopping the timer on entry keeps a count started over another box from showing a tip
        ' before this box is hovered.
        ToolTipTimer.Stop()
    End Sub
    Private Sub _SplitPictureBox_MouseLeave(sender As Object, e As EventArgs) Handles _SplitPictureBox.MouseLeave
        ' Clearing the text also hides the tooltip through the ToolTipText setter.
        ToolTipText = ""
        MouseOverItem = Nothing
    End Sub

    Private Sub _SequentialPictureBox_MouseEnter(sender As Object, e As EventArgs) Handles _SequentialPictureBox.MouseEnter
        ToolTipText = "Sequential"
        MouseOverItem = sender
        ToolTipTimer.Stop()
    End Sub
    Private Sub _SequentialPictureBox_MouseLeave(sender As Object, e As EventArgs) Handles _SequentialPictureBox.MouseLeave
        ToolTipText = ""
        MouseOverItem = Nothing
    End Sub
#End Region

#Region "Mouse tooltip"
    ''' <summary>
    ''' Restarts the tooltip timer
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _SplitPictureBox_MouseHover(sender As Object, e As EventArgs) Handles _SplitPictureBox.MouseHover
        ' Stop then Start restarts the 500 ms count from zero on every hover.
        ToolTipTimer.Stop()
        ToolTipTimer.Start()
    End Sub
    ''' <summary>
    ''' Restarts the tooltip timer
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _SequentialPictureBox_MouseHover(sender As Object, e As EventArgs) Handles _SequentialPictureBox.MouseHover
        ToolTipTimer.Stop()
        ToolTipTimer.Start()
    End Sub

    ''' <summary>
    ''' Shows the tooltip
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _ToolTipTimer_Tick(sender As Object, e As EventArgs) Handles _ToolTipTimer.Tick
        ' Stopping the timer makes the tip show once per hover instead of every 500 ms.
        ToolTipTimer.Stop()
        ' MousePosition is in screen coordinates, so subtracting the form's Left and Top gives a
        ' point measured from the form's outer corner, 20 pixels above the cursor. For example, a
        ' cursor at (700, 400) on a form at (500, 300) gives (200, 80).
        Dim CurrentToolTipLocation As New Point(MousePosition.X - Me.Left, MousePosition.Y - 20 - Me.Top)
        ' A fresh ToolTip is built for every show, because the ToolTipText setter hides the
        ' current one and drops it whenever the text changes.
        _ToolTipHelp = New ToolTip()
        ToolTipHelp.Show(ToolTipText, Me, CurrentToolTipLocation)
    End Sub


#End Region

#End Region

#End Region

End Class
