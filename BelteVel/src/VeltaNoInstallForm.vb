' Shows a borderless, round window that runs an install or uninstall on a worker thread while
' spinning a shadow image and printing progress. The constructor creates the
' VeltaNoInstallProcess, starts the worker thread and passes it back through its ByRef argument,
' then blocks until the process reports that its fonts are installed. The label font comes from
' those private fonts. After the form is shown, a timer turns the shadow and repaints, and it
' hides the form once the worker thread has ended. On error the constructor reports the message
' and ends the application before the form is ever shown.
Imports System.Drawing.Drawing2D


Partial Public Class VeltaNoInstallForm
    Inherits Form
    ''' <summary>
    ''' WithEvents is what lets _RotateTimer_Tick attach to this timer through its Handles clause.
    ''' </summary>
    Private WithEvents _RotateTimer As New Windows.Forms.Timer
    Private _InstallThread As System.Threading.Thread

    Private _InstallLabelFont As System.Drawing.Font
    Private _ShadowAngle As Int32
    Private _ShadowImage As Image = My.Resources.VeltaNoLogoIconMovingShadow
    ''' <summary>
    ''' A single opaque dark grey brush is kept and reused on every paint instead of being created
    ''' on each pass.
    ''' </summary>
    Private _InstallFontBrush As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
    Private _InstallProcess As VeltaNoInstallProcess
    Public Sub New(ByRef InstallThread As Threading.Thread, ByVal InstallForAllUsers As Boolean, Optional ByVal InstallEvenIfFileVersionChange As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()
        Me.Size = New Size(493, 510)
        Me.Icon = My.Resources.VeltaNoIcon
        Me.DoubleBuffered = True
        Me.FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        Dim myPath As New GraphicsPath()
        Dim myRectangle As New Rectangle()
        ' The rectangle starts at the origin, so it ends up at (10, 10), and it is 23 pixels
        ' narrower and shorter than the background image; a 500 by 500 background would give an
        ' ellipse from 10 to 487 on each axis.
        With myRectangle
            .X += 10
            .Y += 10
            .Width = My.Resources.VeltaNoInstallBackGroundScreen.Width - 23
            .Height = My.Resources.VeltaNoInstallBackGroundScreen.Height - 23
        End With
        ' A full 360 degree arc traces the ellipse that fits inside the rectangle; setting it as
        ' the Region clips drawing and mouse input to that ellipse.
        myPath.AddArc(myRectangle, 0, 360)
        Me.Region = New Region(myPath)
        myPath.Dispose()

        ' The process is created first because both branches below start one of its methods on the
        ' worker thread.
        _InstallProcess = New VeltaNoInstallProcess(InstallForAllUsers)
        ' Uninstalling is a shared flag on VeltaNoInstallProcess. The first Case that is True
        ' wins.
        Select Case True
            Case VeltaNoInstallProcess.Uninstalling
                Call Uninstall(InstallThread)
            Case Else
                Call Install(InstallThread, InstallEvenIfFileVersionChange)
        End Select
        ' This waits on the calling thread in 100 ms steps before the form is shown, since
        ' InstallLabelFont reads PrivateFonts.Families(0) and would fail before the fonts exist.
        While InstallProcess.FontsInstalled = False
            System.Threading.Thread.Sleep(100)
        End While
        ' Only errors flagged by the time the fonts are ready are caught here; the redirect opens
        ' only when it is not blank, and End then terminates the whole application.
        If InstallErrorOccured Then
            Call ShowMessage(InstallProcess.ErrorMessage)
            If _InstallProcess.URLREdirectAfterError.Trim() <> "" Then
                System.Diagnostics.Process.Start(InstallProcess.URLREdirectAfterError)
            End If
            End
        End If

    End Sub
    Private ReadOnly Property RotateTimer() As Windows.Forms.Timer
        Get
            Return _RotateTimer
        End Get
    End Property
    Private ReadOnly Property InstallThread() As System.Threading.Thread
        Get
            Return _InstallThread
        End Get
    End Property
    Private ReadOnly Property InstallLabelFont() As System.Drawing.Font
        Get
            ' The font is built once and cached: 60 points for installs, 40 points when the shared
            ' Uninstalling flag is set, so a later change to the flag does not resize it.
            If _InstallLabelFont Is Nothing Then
                Select Case True
                    Case InstallProcess Is Nothing, Not VeltaNoInstallProcess.Uninstalling
                        _InstallLabelFont = New System.Drawing.Font(InstallProcess.PrivateFonts.Families(0), 60)
                    Case Else
                        _InstallLabelFont = New System.Drawing.Font(InstallProcess.PrivateFonts.Families(0), 40)

                End Select
            End If
            Return _InstallLabelFont
        End Get
    End Property
    Private Property ShadowAngle() As Int32
        Get
            Return _ShadowAngle
        End Get
        Set(ByVal Value As Int32)
            _ShadowAngle = Value
        End Set
    End Property
    Private ReadOnly Property ShadowImage() As Image
        Get
            Return _ShadowImage
        End Get
    End Property
    Public Property ProgressValue() As Double
        Get
            ' The value lives in a shared field of VeltaNoInstallProcess, so every form instance
            ' reads and writes the same progress; the lock taken is on this form object.
            SyncLock Me
                Return VeltaNoInstallProcess._ProgressValue
            End SyncLock
        End Get
        Set(ByVal Value As Double)
            SyncLock Me
                VeltaNoInstallProcess._ProgressValue = Value
            End SyncLock
        End Set
    End Property
    Private ReadOnly Property ProgressStringValue() As String
        Get
            ' CInt rounds half to even, so a progress of 42.5 shows "42 %" and 43.5 shows "44 %";
            ' during an uninstall the fixed text replaces the number.
            Select Case True
                Case InstallProcess Is Nothing, Not VeltaNoInstallProcess.Uninstalling ' returns progress during installs, updating software and uninstalling setting files
                    Return CInt(InstallProcess.ProgressValue).ToString() & " %"
                Case Else
                    Return "Uninstalling..."
            End Select
        End Get
    End Property
    Private ReadOnly Property ProgressValueArea() As Rectangle
        Get
            Dim _ProgressValueArea As New Rectangle

            Dim _MyProgressSize As Size = TextRenderer.MeasureText(ProgressStringValue, InstallLabelFont)
            _ProgressValueArea.Size = _MyProgressSize
            ' The text is centred across the form width, and the Double result is rounded when
            ' assigned: a 493 wide form with 200 wide text gives 146.5, which is stored as 146.
            _ProgressValueArea.X = (Me.Width - _ProgressValueArea.Width) / 2
            ' The vertical position is fixed, so the label does not follow the form's height.
            _ProgressValueArea.Y = 275
            Return _ProgressValueArea
        End Get
    End Property
    Private ReadOnly Property InstallFontBrush() As SolidBrush
        Get
            Return _InstallFontBrush
        End Get
    End Property

    Public ReadOnly Property InstallProcess() As VeltaNoInstallProcess
        Get
            Return _InstallProcess
        End Get
    End Property

    Public Property InstallErrorOccured() As Boolean
        Get
            SyncLock Me
                ' The error flag is kept on the process object, so the worker and this form read
                ' and write the same value.
                Return InstallProcess._InstallErrorOccured
            End SyncLock
        End Get
        Set(ByVal Value As Boolean)
            SyncLock Me
                InstallProcess._InstallErrorOccured = Value

            End SyncLock
        End Set
    End Property

    Public Sub RotateShadow()
        ' The angle steps by 5 degrees per tick and wraps from 355 to 0 instead of reaching 360.
        ShadowAngle += 5
        If ShadowAngle > 359 Then ShadowAngle = 0
        ' Update first paints any region that is already pending, and Invalidate then marks the
        ' whole form for the next paint.
        Me.Update()
        Me.Invalidate()
    End Sub
    Private Function ApplyRotation(ByVal CurrentGraphics As System.Drawing.Graphics, _
                       ByVal Angle As Integer, _
                       ByVal CurrentScale As Single, _
                       ByVal UnscaledPosition As Point, _
                       ByVal MarginOffSet As Point, _
                       ByVal DisplayOffSet As Point) As Graphics

        ' Point is a structure passed ByVal, so these offsets change only the local copy and not
        ' the caller's point.
        UnscaledPosition.Offset(MarginOffSet)
        UnscaledPosition.Offset(DisplayOffSet)

        Dim ScaledPosition As Point = _
        New Point(UnscaledPosition.X * CurrentScale, _
                  UnscaledPosition.Y * CurrentScale)
        ' Translating to the pivot, rotating and translating back makes all later drawing on this
        ' Graphics turn about the scaled point, moved one pixel to the left.
        CurrentGraphics.TranslateTransform(ScaledPosition.X - 1, _
                                    ScaledPosition.Y)
        CurrentGraphics.RotateTransform(Angle)
        CurrentGraphics.TranslateTransform(-ScaledPosition.X + 1, _
                                 -ScaledPosition.Y)
        ' The same Graphics object is changed in place and returned, so the rotation stays in
        ' effect for the rest of the paint pass.
        Return CurrentGraphics
    End Function

    Private Sub Draw(ByVal InstallFormGraphics As Graphics)
        ' The progress text is drawn before the reflection because the reflection leaves a
        ' rotation on the Graphics that would otherwise tilt the text.
        DrawProgress(InstallFormGraphics)
        DrawReflection(InstallFormGraphics)
    End Sub


    Private Sub DrawProgress(ByVal InstallFormGraphics As Graphics)
        ' Nothing is drawn until the fonts exist, because the label font depends on them.
        If InstallProcess.FontsInstalled = True Then
            InstallFormGraphics.DrawString(ProgressStringValue, _
                                    InstallLabelFont, _
                                    InstallFontBrush, _
                                    ProgressValueArea)
        End If

    End Sub

    Private Sub DrawReflection(ByVal InstallFormGraphics As Graphics)

        ' The pivot is the centre of the display area; a 493 by 510 area gives (246, 255) once
        ' 246.5 is rounded to even.
        Dim ImageRotationPoint As New Point(DisplayRectangle.Width / 2, DisplayRectangle.Height / 2)

        ApplyRotation(InstallFormGraphics, ShadowAngle, 1, ImageRotationPoint, New Point(0, 0), New Point(0, 0))
        ' The shadow image is stretched over the whole display rectangle and turned by ShadowAngle
        ' about its centre.
        InstallFormGraphics.DrawImage(ShadowImage, DisplayRectangle)

    End Sub


    Private Sub Install(ByRef InstallThread As System.Threading.Thread, ByVal InstallEvenIfFileVersionChange As Boolean)
        _InstallThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf _InstallProcess.StartInstall))
        ' The caller receives the same thread object through the ByRef argument, so it can wait on
        ' or watch the worker.
        InstallThread = _InstallThread
        ' The flag is set before Start so the worker reads it from its very first step.
        _InstallProcess.InstallEvenIfFileVersionChange = InstallEvenIfFileVersionChange
        _InstallThread.Start()
    End Sub

    Private Sub Uninstall(ByRef InstallThread As System.Threading.Thread)
        Dim UninstallForm As New VeltaNoUninstallForm
        ' The uninstall dialog is modal; choosing cancel ends the application at once, and no
        ' worker thread is started.
        UninstallForm.ShowDialog()

        If UninstallForm.CancelClicked Then End
        ' The checkbox is read before Dispose, and the flag is set before the thread starts so
        ' StartUninstall sees it.
        If UninstallForm.EnvironmentAndSettingsCheckBox.CheckState = Windows.Forms.CheckState.Checked Then
            _InstallProcess.WithEnvironmentAndSttings = True
        End If
        UninstallForm.Dispose()

        _InstallThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf _InstallProcess.StartUninstall))
        InstallThread = _InstallThread
        _InstallThread.Start()
    End Sub

    Public Sub ShowMessage(ByVal MessageText As String)
        MessageBox.Show(MessageText, "VeltaNo Electrical Install", MessageBoxButtons.OK, MessageBoxIcon.Hand)
    End Sub

    Private Sub VeltaNoInstallForm_Paint(ByVal sender As Object, _
                                          ByVal e As System.Windows.Forms.PaintEventArgs) _
                                          Handles Me.Paint
        ' Anti-aliasing is turned on for both shapes and text before any drawing happens in this
        ' pass.
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        Draw(e.Graphics)
    End Sub
    Private Sub _RotateTimer_Tick(sender As System.Object, e As System.EventArgs) Handles _RotateTimer.Tick
        Me.RotateShadow()
        ' The shadow is turned once more before the check, and when the worker thread has ended
        ' the form is hidden and the timer stopped, but the form is not closed.
        If InstallThread.IsAlive = False Then
            Me.Hide()
            RotateTimer.Stop()
        End If
    End Sub

    Private Sub VeltaNoInstallForm_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        ' The timer starts only once the form is shown, so no tick arrives before the worker
        ' thread that the tick checks has been set by the constructor.
        RotateTimer.Interval = 10
        RotateTimer.Start()
    End Sub
End Class
