' Shows a borderless circular window with a spinning reflection image and a ring that tracks how
' far a background process has progressed. A 10 ms timer turns the reflection by 5 degrees on each
' tick and repaints. While the form is hidden, each tick also decides whether to show it, based on
' the owner's thread, the time since construction and the progress. Painting layers the contours,
' a centred caption and the rotated image, then a light arc that covers the unfinished part of the
' ring. The two progress fields are Shared, so every instance reads and writes the same pair.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Public Class VeltaNoProgressBar
    Inherits Form

#Region "Declarations"
    Private _OwnerThreadingProcess As VeltaNoThreadingProcess
    Private _Font As Font = Nothing
    ''' <summary>
    ''' Looked up once per instance, at construction, from the session's icon collection.
    ''' </summary>
    Private _ShadowImage As Image = VeltaNoGlobalStuff.Session.SystemIcons.Item("VeltaNoProgressBarMovingReflexion")
    Private WithEvents _RotationTimer As New Timer
    Private _ShadowAngle As Integer
    Private _FormRectangle As New Rectangle
    ''' <summary>
    ''' Shared by all instances. The constructor resets both, and -1 for the current value means no
    ''' progress arc is drawn.
    ''' </summary>
    Public Shared _MaxProgressValue As Integer = 1
    Public Shared _CurrentProgessValue As Integer = -1
    ''' <summary>
    ''' Reference point for the 500 ms delay before the form may appear.
    ''' </summary>
    Private _StartTime As Date = Now
    Private _AllwaysShow As Boolean = False
#End Region

    ''' <summary>
    ''' The size is fixed at 160 before SetFormShape and before _FormRectangle is filled, so the
    ''' region, the reflection and the rings all agree on the same bounds.
    ''' </summary>
    Public Sub New(ByVal OwnerThreadingProcess As VeltaNoThreadingProcess)
        MyBase.New()
        InitializeComponent()
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.Dpi
        _OwnerThreadingProcess = OwnerThreadingProcess
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        ControlBox = False
        MinimumSize = New Size(1, 1)
        Width = 160
        Height = 160
        StartPosition = FormStartPosition.CenterScreen
        BackColor = Color.FromArgb(255, 240, 240, 240)
        SetFormShape()
        _RotationTimer.Interval = 10
        _FormRectangle.Width = Width
        _FormRectangle.Height = Height
        ' The timer runs from construction, so the visibility check starts before the form is ever
        ' shown.
        _RotationTimer.Start()
        Me.DoubleBuffered = True
        ' The setter forces the current value to 1, so the next line resets it to -1 to keep the
        ' arc hidden.
        MaxProgressValue = 1
        _CurrentProgessValue = -1
    End Sub

#Region "Properties"
    Private ReadOnly Property OwnerThreadingProcess() As VeltaNoThreadingProcess
        Get
            Return _OwnerThreadingProcess
        End Get
    End Property

    Public Overrides Property Font() As Font
        Get
            If _Font Is Nothing Then
                ' Created lazily at size 12 from the first family of the session's private fonts.
                _Font = New Font(VeltaNoGlobalStuff.Session.PrivateFonts.Families(0), 12)
            End If
            Return _Font
        End Get
        Set(ByVal value As Font)
            _Font = value
        End Set
    End Property

    Private ReadOnly Property FormRectangle() As Rectangle
        Get
            Return _FormRectangle
        End Get
    End Property
    Public Property MaxProgressValue() As Integer
        Get
            SyncLock Me
                Return _MaxProgressValue
            End SyncLock
        End Get
        Set(ByVal value As Integer)
            SyncLock Me
                _MaxProgressValue = value
                ' The minimum of 1 keeps the divisions in Progress and DrawProgress away from
                ' zero. For example, 0 is stored as 1.
                If _MaxProgressValue < 1 Then
                    _MaxProgressValue = 1
                End If
                _CurrentProgessValue = 1
            End SyncLock

        End Set
    End Property
    Public ReadOnly Property CurrentProgessValue() As Integer
        Get
            SyncLock Me
                Return _CurrentProgessValue
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property StartTime() As Date
        Get
            Return _StartTime
        End Get
    End Property
    ''' <summary>
    ''' For example, 25 of 100 gives 0.25. While the current value is -1 the result is negative,
    ''' which counts as below 0.25 in CheckIfShouldshow.
    ''' </summary>
    Private ReadOnly Property Progress() As Double
        Get
            Return CurrentProgessValue / MaxProgressValue
        End Get
    End Property
    Public Property AllwaysShow() As Boolean
        Get
            Return _AllwaysShow
        End Get
        Set(ByVal value As Boolean)
            _AllwaysShow = value
        End Set
    End Property
#End Region
#Region "Methods"
    Public Sub RotateShadow()
        ' A full turn takes 72 ticks. The angle wraps back to 0 instead of growing without bound.
        _ShadowAngle += 5
        If _ShadowAngle > 359 Then
            _ShadowAngle = 0
        End If
        Update()
        Invalidate()
    End Sub

    Private Sub SetFormShape()
        Try
            Dim GraphicPath As New Drawing2D.GraphicsPath
            Dim myRectangle As New Rectangle
            myRectangle.Width = Width
            myRectangle.Height = Height
            ' A full 360-degree arc over the form bounds gives an ellipse, which is a circle here,
            ' so the window region becomes round.
            GraphicPath.AddArc(myRectangle, 0, 360)
            Region = New Region(GraphicPath)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DrawContour(ByVal FormGraphics As Graphics)
        Try
            Using ContourPen As New Pen(Color.FromArgb(255, 78, 78, 78), 1)
                Dim rect As New Rectangle
                rect.X = 2
                rect.Y = 2
                rect.Width = Width - 4
                rect.Height = Height - 4
                FormGraphics.DrawArc(ContourPen, rect, 0, 360)
            End Using
        Catch ex As Exception
        End Try
    End Sub
    Private Sub DrawProcessContour(ByVal FormGraphics As Graphics)
        Try
            Using ProcessContourPen As New Pen(Color.FromArgb(255, 78, 78, 78), 10)
                Dim rect As New Rectangle
                rect.X = 11
                rect.Y = 11
                rect.Width = Width - 22
                rect.Height = Height - 22
                FormGraphics.DrawArc(ProcessContourPen, rect, 0, 360)
            End Using
        Catch ex As Exception
        End Try
    End Sub
    Private Sub DrawProgress(ByVal FormGraphics As Graphics)
        Try
            If CurrentProgessValue = -1 Then Exit Sub
            Using ProgressPen As New Pen(Color.FromArgb(255, 240, 240, 240), 12)
                Dim rect As New Rectangle
                rect.X = 11
                rect.Y = 11
                rect.Width = Width - 22
                rect.Height = Height - 22
                ' Gives the part still left to do. For example, 30 of 120 gives 90 done, so angle
                ' is 270. Starting at 12 o'clock and sweeping -270 counterclockwise, the
                ' background-coloured 12 px pen covers the 10 px dark ring everywhere except the
                ' finished quarter clockwise from the top. When the task is complete the angle is
                ' 0 and nothing is covered.
                Dim angle As Integer = 360 - CInt(((CurrentProgessValue / MaxProgressValue) * 360))
                FormGraphics.DrawArc(ProgressPen, rect, -90, -angle)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DrawText(ByVal FormGraphics As Graphics)
        Try
            Dim rectText As New Rectangle
            Dim TextSize As SizeF = FormGraphics.MeasureString(Text, Font)
            rectText.Width = CInt(TextSize.Width)
            rectText.Height = CInt(TextSize.Height)
            ' Centres the measured text, with a one-pixel nudge to the right.
            rectText.X = CInt((Width - rectText.Width) / 2) + 1
            rectText.Y = CInt((Height - rectText.Height) / 2)
            Using SolidBrush As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
                FormGraphics.DrawString(Text, Font, SolidBrush, rectText.Location)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Function DrawReflection(ByVal CurrentGraphics As Graphics) As Graphics
        Try
            Dim CenterPoint As New Point(CInt(FormRectangle.Width / 2), CInt(FormRectangle.Height / 2))
            ' Rotates about the centre, shifted one pixel left, then draws the image stretched to
            ' the form rectangle. The last three steps undo the rotation so later drawing is not
            ' rotated.
            CurrentGraphics.TranslateTransform(CenterPoint.X - 1, CenterPoint.Y)
            CurrentGraphics.RotateTransform(_ShadowAngle)
            CurrentGraphics.TranslateTransform(-CenterPoint.X + 1, -CenterPoint.Y)
            CurrentGraphics.DrawImage(_ShadowImage, FormRectangle)
            CurrentGraphics.TranslateTransform(CenterPoint.X - 1, CenterPoint.Y)
            CurrentGraphics.RotateTransform(-_ShadowAngle)
            CurrentGraphics.TranslateTransform(-CenterPoint.X + 1, -CenterPoint.Y)
        Catch ex As Exception
        End Try
        Return CurrentGraphics
    End Function
    Private Sub CheckIfShouldshow()
        ' No check happens while there is no thread or after it has finished.
        If OwnerThreadingProcess.LocalThread Is Nothing Then Exit Sub
        If Not OwnerThreadingProcess.LocalThread.IsAlive Then Exit Sub
        ' The 500 ms grace keeps short tasks from flashing the window. After that, the form
        ' appears when AllwaysShow is set or progress is under a quarter. DoEvents lets it paint
        ' at once.
        If (Now - StartTime).TotalMilliseconds > 500 Then
            If AllwaysShow Or Progress < 0.25 Then Show() : Application.DoEvents()
        End If
    End Sub
#End Region
#Region "Events"
    Private Sub VeltaNoProgressBar_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Stopping the timer keeps ticks from repainting a disposed form.
        _RotationTimer.Stop()
        _RotationTimer.Dispose()
    End Sub
    Private Sub VeltaNoProgressBar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' The order sets the layering: the reflection covers the text and contours, and the
            ' progress arc is drawn last over everything.
            DrawContour(e.Graphics)
            DrawProcessContour(e.Graphics)
            DrawText(e.Graphics)
            Dim CenterPoint As New Point(CInt(Width / 2), CInt(Height / 2))
            DrawReflection(e.Graphics)
            DrawProgress(e.Graphics)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub _RotationTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _RotationTimer.Tick
        RotateShadow()
        ' Only a hidden form runs the check. Once shown, the tick just keeps rotating.
        If Not Visible Then CheckIfShouldshow()
    End Sub
#End Region

    Private Sub VeltaNoProgressBar_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

    End Sub
End Class
