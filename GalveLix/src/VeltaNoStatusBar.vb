Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

''' <summary>
''' Status strip that draws its text as GraphicsPath outlines on SubContainer. Each path is rebuilt
''' only when its value setter runs, and is then filled on every paint, so painting never lays out
''' text.
''' </summary>
Public Class VeltaNoStatusBar
    Inherits PictureBox

    ''' <summary>
    ''' One-pixel strip docked to the top, in the same gray as the control's own background.
    ''' </summary>
    Private _TopPadding As New PictureBox
    Public ReadOnly Property TopPadding As PictureBox
        Get
            Return _TopPadding
        End Get
    End Property
    ''' <summary>
    ''' Declared WithEvents so that its Paint handler below runs. All status text is drawn on this
    ''' control, not on the status bar itself.
    ''' </summary>
    Private WithEvents _SubContainer As New PictureBox
    Public ReadOnly Property SubContainer As PictureBox
        Get
            Return _SubContainer
        End Get
    End Property
    ''' <summary>
    ''' Looked up again on every access. Only ParentExplorer keeps a cached result.
    ''' </summary>
    Private ReadOnly Property ParentVeltaNoForm As VeltaNoForm
        Get
            Return VeltaNoControlDisplayTools.GetParentVeltaNoForm(Me)
        End Get
    End Property

    Private _LastAdjustedMousePosition As Point
    ''' <summary>
    ''' Setting a point splits it into X and Y. Each axis rebuilds its path only when its own value
    ''' changed, so a move from (10,5) to (12,5) rebuilds only the X path.
    ''' </summary>
    Public Property LastAdjustedMousePosition As Point
        Get
            Return _LastAdjustedMousePosition
        End Get
        Set(value As Point)
            _LastAdjustedMousePosition = value
            LastAdjustedXMousePosition = value.X
            LastAdjustedYMousePosition = value.Y
        End Set
    End Property
    Private _LastAdjustedXMousePosition As Integer
    Private Property LastAdjustedXMousePosition As Integer
        Get
            Return _LastAdjustedXMousePosition
        End Get
        Set(value As Integer)
            ' Returning early on an unchanged value skips the string conversion, the path rebuild
            ' and the repaint request.
            If value = _LastAdjustedXMousePosition Then Exit Property
            _LastAdjustedXMousePosition = value
            ResetXCoordinatesPath()
        End Set
    End Property
    Private _LastAdjustedYMousePosition As Integer
    Private Property LastAdjustedYMousePosition As Integer
        Get
            Return _LastAdjustedYMousePosition
        End Get
        Set(value As Integer)
            If value = _LastAdjustedYMousePosition Then Exit Property
            _LastAdjustedYMousePosition = value
            ResetYCoordinatesPath()
        End Set
    End Property
    ''' <summary>
    ''' A new FontStyle is Regular, because that enum member is zero.
    ''' </summary>
    Private ReadOnly Property FontStyle As New FontStyle
    Private ReadOnly Property StringFormat As New StringFormat
    Private ReadOnly Property FontBrush As New SolidBrush(Color.Black)
    Private _LastIdleFunction As String
    ''' <summary>
    ''' Unlike the coordinate and zoom setters, this one rebuilds the path even when the value is
    ''' unchanged.
    ''' </summary>
    Public Property LastIdleFunction As String
        Get
            Return _LastIdleFunction
        End Get
        Set(value As String)
            _LastIdleFunction = value
            ResetIdleFunctionPath()
        End Set
    End Property
    Private Property IdleFunctionPath As New Drawing2D.GraphicsPath
    Private _LastSelectedItem As IVeltaNoUIItem
    Public Property LastSelectedItem As IVeltaNoUIItem
        Get
            Return _LastSelectedItem
        End Get
        Set(value As IVeltaNoUIItem)
            _LastSelectedItem = value
            ResetSelectedItemPath()
        End Set
    End Property
    Private Property SelectedItemPath As New Drawing2D.GraphicsPath
    ''' <summary>
    ''' Left-side items use fixed offsets. The right-side offsets are recomputed from the width in
    ''' the SizeChanged handler.
    ''' </summary>
    Private ReadOnly Property IdleFunctionXPosition As Integer = 2
    Private ReadOnly Property SelectedItemXPosition As Integer = 250
    ''' <summary>
    ''' The path is rebuilt only on change. While CurrentDPmm is still zero, before the first paint,
    ''' the rebuild exits without drawing, so a ratio set then stays hidden until a later change
    ''' arrives after painting.
    ''' </summary>
    Public Property LastZoomRatio As Single
        Get
            Return _LastZoomRatio
        End Get
        Set(value As Single)
            If value = _LastZoomRatio Then Exit Property
            _LastZoomRatio = value
            ResetZoomValuePath()
        End Set
    End Property
    Private _LastZoomRatio As Single
    Private Property ZoomValuePath As New Drawing2D.GraphicsPath
    Private Property ZoomValueXPosition As Integer
    Private Property XCoordinatesXPosition As Integer
    Private Property XCoordinatesValuePath As New Drawing2D.GraphicsPath
    Private Property YCoordinatesXPosition As Integer
    Private Property YCoordinatesValuePath As New Drawing2D.GraphicsPath
    ''' <summary>
    ''' Dots per millimetre, taken from the last paint's horizontal DPI, for example 96 / 25.4 ≈
    ''' 3.78.
    ''' </summary>
    Private Property CurrentDPmm As Double
    Private _ParentForm As VeltaNoForm
    Private _ParentExplorer As VeltaNoExplorerForm
    ''' <summary>
    ''' The parent form is resolved once it is first found and then kept. While no parent is found,
    ''' each access tries again. Any exception yields Nothing, which the draw methods treat as "not
    ''' an explorer".
    ''' </summary>
    Private ReadOnly Property ParentExplorer As VeltaNoExplorerForm
        Get
            Try
                If _ParentForm Is Nothing Then
                    _ParentForm = ParentVeltaNoForm
                    _ParentExplorer = TryCast(_ParentForm, VeltaNoExplorerForm)
                End If
                Return _ParentExplorer
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public Sub New()

        ' TopPadding is added after SubContainer. In WinForms dock layout it is therefore placed
        ' first, and the Fill area starts below the one-pixel strip.
        Controls.Add(SubContainer)
        SubContainer.Dock = DockStyle.Fill
        SubContainer.Font = New Font("Arial", 12)
        SubContainer.BackgroundImageLayout = ImageLayout.Tile
        SubContainer.BackgroundImage = My.Resources.StatusBarBackGround

        Controls.Add(TopPadding)
        TopPadding.Height = 1
        TopPadding.BackColor = Color.FromArgb(255, 78, 78, 78)
        TopPadding.Dock = DockStyle.Top

        Me.BackColor = Color.FromArgb(255, 78, 78, 78)

        StringFormat.Alignment = StringAlignment.Near

        ' Built here so that both "None" labels show before any value is assigned.
        ResetIdleFunctionPath()
        ResetSelectedItemPath()
    End Sub
    ''' <summary>
    ''' The idle and selected labels are always drawn. Coordinates and zoom are drawn only when the
    ''' displayed view is a VeltaNoView whose graphical display is shown and enabled. An exception
    ''' ends the paint quietly, leaving the remaining items undrawn for that pass.
    ''' </summary>
    Private Sub Draw(StatusBarGraphics As Graphics)
        Try
            DrawIdleFunctionName(StatusBarGraphics)
            DrawSelectedItemLabel(StatusBarGraphics)
            Dim CurrentView = TryCast(ParentVeltaNoForm.GetDisplayedView, VeltaNoView)
            If CurrentView Is Nothing Then Exit Sub
            If Not CurrentView.GraphicalDisplayShown Or Not CurrentView.GraphicalDisplay.Enabled Then Exit Sub
            DrawMouseCoordinates(StatusBarGraphics)
            DrawZoomValue(StatusBarGraphics, CurrentView)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub DrawIdleFunctionName(StatusBarGraphics As Graphics)
        StatusBarGraphics.FillPath(FontBrush, IdleFunctionPath)
    End Sub
    Private Sub DrawSelectedItemLabel(StatusBarGraphics As Graphics)
        StatusBarGraphics.FillPath(FontBrush, SelectedItemPath)
    End Sub
    ''' <summary>
    ''' Coordinates and zoom are suppressed whenever the parent form is a VeltaNoExplorerForm.
    ''' </summary>
    Private Sub DrawMouseCoordinates(StatusBarGraphics As Graphics)
        If ParentExplorer IsNot Nothing Then Exit Sub
        StatusBarGraphics.FillPath(FontBrush, XCoordinatesValuePath)
        StatusBarGraphics.FillPath(FontBrush, YCoordinatesValuePath)
    End Sub
    Private Sub DrawZoomValue(StatusBarGraphics As Graphics, CurrentView As VeltaNoView)
        If ParentExplorer IsNot Nothing Then Exit Sub
        StatusBarGraphics.FillPath(FontBrush, ZoomValuePath)
    End Sub
    Private Sub ResetIdleFunctionPath()
        Dim ItemLabel As String = "Idle function: "
        Dim ItemName As String = "None"
        ' In VB string comparison Nothing equals "", so an unset idle function also shows "None".
        Select Case LastIdleFunction
            Case ""

            Case Else
                Dim Item = ParentVeltaNoForm.FormRibbon.GetIdleItemByFunctionCall(LastIdleFunction)
                ItemName = Item.ItemText(True)
        End Select
        Dim CombinedString = ItemLabel + ItemName
        ' Reset clears the previous text so that the outlines do not pile up on top of each other.
        IdleFunctionPath.Reset()
        IdleFunctionPath.AddString(CombinedString, SubContainer.Font.FontFamily, FontStyle, SubContainer.Font.Size, New Point(IdleFunctionXPosition, 2), StringFormat)
        SubContainer.Invalidate()
    End Sub
    Private Sub ResetSelectedItemPath()
        Dim ItemLabel As String = "Selected item: "
        Dim ItemName As String
        ' A label is shown only when the item, its source object and that object's RefreshObject
        ' all exist. Otherwise the text is "None".
        If LastSelectedItem IsNot Nothing AndAlso
            LastSelectedItem.SourceVeltaNoObject IsNot Nothing AndAlso
            LastSelectedItem.SourceVeltaNoObject.RefreshObject IsNot Nothing Then
            ItemName = LastSelectedItem.SourceVeltaNoObject.DisplayedLabel(False)
        Else
            ItemName = "None"
        End If
        Dim CombinedString = ItemLabel + ItemName
        SelectedItemPath.Reset()
        SelectedItemPath.AddString(CombinedString, SubContainer.Font.FontFamily, FontStyle, SubContainer.Font.Size, New Point(SelectedItemXPosition, 2), StringFormat)
        SubContainer.Invalidate()
    End Sub
    Private Sub ResetZoomValuePath()
        ' CurrentDPmm is zero until SubContainer has painted once.
        If CurrentDPmm = 0 Then Exit Sub '* Requesting value if format not displayed
        Try
            Dim ItemLabel As String = "Zoom factor: "
            ' Example: ratio 0.0378 at 96 DPI gives 378 / 3.7795 ≈ 100.01, which CInt rounds to
            ' 100, shown as "Zoom factor: 100 %". An overflow in CInt is absorbed by the Catch,
            ' and the old text stays.
            Dim ItemValue As Integer = CInt(LastZoomRatio * 10000 / CurrentDPmm)
            Dim CombinedString = ItemLabel + (ItemValue).ToString & " %"
            ZoomValuePath.Reset()
            ZoomValuePath.AddString(CombinedString, SubContainer.Font.FontFamily, FontStyle, SubContainer.Font.Size, New Point(ZoomValueXPosition, 2), StringFormat)
            SubContainer.Invalidate()
        Catch ex As Exception
        End Try

    End Sub
    Private Sub ResetXCoordinatesPath()
        Dim ItemLabel As String = "X: "
        ' The integer coordinate goes through the project-unit converter as a string. The
        ' converted text, not the raw number, is shown.
        Dim ItemValue As String = VeltaNoSetting.ConvertMeasurementAccordingToProjectUnit(LastAdjustedXMousePosition.ToString, True)
        Dim CombinedString = ItemLabel + ItemValue
        XCoordinatesValuePath.Reset()
        XCoordinatesValuePath.AddString(CombinedString, SubContainer.Font.FontFamily, FontStyle, SubContainer.Font.Size, New Point(XCoordinatesXPosition, 2), StringFormat)
        SubContainer.Invalidate()
    End Sub
    Private Sub ResetYCoordinatesPath()
        Dim ItemLabel As String = "Y: "
        Dim ItemValue As String = VeltaNoSetting.ConvertMeasurementAccordingToProjectUnit(LastAdjustedYMousePosition.ToString, True)
        Dim CombinedString = ItemLabel + ItemValue
        YCoordinatesValuePath.Reset()
        YCoordinatesValuePath.AddString(CombinedString, SubContainer.Font.FontFamily, FontStyle, SubContainer.Font.Size, New Point(YCoordinatesXPosition, 2), StringFormat)
        SubContainer.Invalidate()
    End Sub
    Private Sub _SubContainer_Paint(sender As Object, e As PaintEventArgs) Handles _SubContainer.Paint
        ' Refreshed on every paint, so the zoom text uses the DPI of the most recent paint.
        CurrentDPmm = e.Graphics.DpiX / 25.4
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        Draw(e.Graphics)
    End Sub

    Private Sub VeltaNoStatusBar_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' The brush and every path are owned by this control and released when it is disposed.
        If FontBrush IsNot Nothing Then FontBrush.Dispose()
        If IdleFunctionPath IsNot Nothing Then IdleFunctionPath.Dispose()
        If SelectedItemPath IsNot Nothing Then SelectedItemPath.Dispose()
        If ZoomValuePath IsNot Nothing Then ZoomValuePath.Dispose()
        If XCoordinatesValuePath IsNot Nothing Then XCoordinatesValuePath.Dispose()
        If YCoordinatesValuePath IsNot Nothing Then YCoordinatesValuePath.Dispose()
    End Sub

    ''' <summary>
    ''' The offsets are measured from the right edge: at width 1000, zoom sits at 600, X at 800 and
    ''' Y at 900. The paths are not rebuilt here, so each item moves only when its own value next
    ''' changes.
    ''' </summary>
    Private Sub VeltaNoStatusBar_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ZoomValueXPosition = Me.Width - 400
        XCoordinatesXPosition = Me.Width - 200
        YCoordinatesXPosition = Me.Width - 100
    End Sub

End Class

''' <summary>
''' Label that paints its BackColor at an adjustable alpha, with its text drawn on top.
''' </summary>
Public Class DarkScreenLabel
    Inherits Windows.Forms.Label

    ''' <summary>
    ''' This extended window style, added in CreateParams, makes the window paint after the siblings
    ''' beneath it, so they show through the translucent fill.
    ''' </summary>
    Private Const WS_EX_TRANSPARENT = &H20
    Public Sub New()
        ' With Opaque set, no background is erased before OnPaint, so the alpha fill is the only
        ' background drawn.
        Me.SetStyle(ControlStyles.Opaque, True)
    End Sub
    Public Sub New(ByVal con As ComponentModel.IContainer)
        con.Add(Me)
    End Sub
    ''' <summary>
    ''' A percentage. The setter clamps it to 0 through 100, so for example -5 is stored as 0 and
    ''' 140 as 100.
    ''' </summary>
    Private _Opacity As Integer = 50
    Public Property Opacity() As Integer
        Get
            Return _Opacity
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then
                value = 0
            ElseIf value > 100 Then
                value = 100
            End If
            _Opacity = value
        End Set
    End Property
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or WS_EX_TRANSPARENT
            Return cp
        End Get
    End Property
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' Alpha is Opacity scaled to 0–255. The default 50 gives 127.5, which CInt rounds to the
        ' even value 128.
        Using brush As New SolidBrush(Color.FromArgb(CInt(Me.Opacity * 255 / 100), Me.BackColor))
            e.Graphics.FillRectangle(brush, Me.ClientRectangle)
        End Using

        ' The base paint runs after the fill, so the label text lands on top of the translucent
        ' rectangle.
        MyBase.OnPaint(e)

    End Sub

End Class
