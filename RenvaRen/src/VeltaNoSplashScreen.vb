Imports System.IO
Imports System.IO.Directory
Imports System.Threading.Thread
Imports System.Windows.Forms
Imports System.Globalization.CultureInfo
Imports System.Threading

Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports ElviNo.VeltaNoCommonControlTools

''' <summary>
''' Start-up form. The constructor checks the install and creates the session, Shown starts the
''' loading thread, and the timer spins the shadow until that thread ends, then opens the editor.
''' </summary>
Public Class VeltaNoSplashScreen
    Implements IVeltaNoSplashScreen

#Region "Constants"

    'VeltaNo File names to look for on application startup
    Private Const cstRenvaRenExecutableFileName As String = "\RenvaRen.exe"
    Private Const cstElviNoFileName As String = "\ElviNo.dll"
    Private Const cstGalveLixFileName As String = "\GalveLix.dll"
    Private Const cstRenvaRenExecutableAddOnFileName As String = "\RenvaRenAddOn.dll"
    Private Const cstRenvaRenExecutableViewerFileName As String = "\RalraRia.dll"
    Private Const cstInputDialogLibraryFileName As String = "\InputDialogLibrary.dll"
    Private Const cstWWCadLibraryFileName As String = "\WW.Cad.dll"
    Private Const cstWWLibraryFileName As String = "\WW.dll"
    Private Const cstWWLicenseLibraryFileName As String = "\WW.License.dll"
    Private Const cstVeltaNoRestarterFileName As String = "\VeltaNoRestarter.exe"

    'VeltaNo Font file names to look for on application startup
    Private Const cstEurostileFontNameStandard As String = "\Eurosti.TTF"
    Private Const cstEurostileFontNameBold As String = "\Eurostib.TTF"

#End Region 'Constants

#Region "Class Global Variables"

    'Splashscreen status variables
    Public Property ProgressBarValue As Integer Implements IVeltaNoSplashScreen.ProgressBarValue

    Private _StartUpStatusFont As Font = Nothing
    Private _LastStartUpStatusValue As String = ""
    Private _StartUpStatsArea As Rectangle

    'The thread handling start up (start up status is done in that thread)
    Private _AppLoadingThread As System.Threading.Thread

    'Splash screen timer
    WithEvents _Timer As New System.Windows.Forms.Timer

    'Flag telling the spash screen has been shown
    Private _ShownOnce As Boolean = False

    'Values used to produce and rotate shadows
    Private ShadowAngle As Integer
    ''' <summary>
    ''' Loaded once from resources and drawn on every paint, turned by ShadowAngle.
    ''' </summary>
    Private _ShadowImage As Image = My.Resources.VeltaNoLogoIconMovingShadow

    'This flag is used to confirm that the splash screen is visible.
    'The splash screen can iether be turned off, initialising or in use.
    Public Shared _SplachScreenVisible As Boolean = True

#End Region 'Class Global Variables

#Region "Public centeralised parameters to access thread-protected global variables"

    ''' <summary>
    ''' Read on the UI thread during paint while the loading thread sets the start-up status.
    ''' </summary>
    Private ReadOnly Property StartUpStatus As String
        Get
            SyncLock Me
                Return VeltaNoGlobalStuff.StartUpStatus
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Created on first use and reused for every paint. The 10-point size goes through
    ''' GetRescaledFontSize.
    ''' </summary>
    Private ReadOnly Property StartUpStatusFont As Font
        Get
            If _StartUpStatusFont Is Nothing Then
                _StartUpStatusFont = New Font("Arial", VeltaNoCommonControlTools.GetRescaledFontSize(10))
            End If

            Return _StartUpStatusFont
        End Get
    End Property

    Private Property LastStartUpStatusValue As String
        Get
            Return _LastStartUpStatusValue
        End Get
        Set(ByVal value As String)
            _LastStartUpStatusValue = value
        End Set
    End Property

    Private Property StartUpStatsArea As Rectangle
        Get
            Return _StartUpStatsArea
        End Get
        Set(ByVal value As Rectangle)
            _StartUpStatsArea = value
        End Set
    End Property

    Private ReadOnly Property AppLoadingThread As System.Threading.Thread
        Get
            Return _AppLoadingThread
        End Get
    End Property

    Private ReadOnly Property Timer As System.Windows.Forms.Timer
        Get
            Return _Timer
        End Get
    End Property

    'The visibility of the splash screen can be altered by two different threads (one main thread
    'running all the time, and another that automatically launches and stops when big objects are
    'effectively deployed and then garbage collected).  To avoid cross thread error, the following
    'property is added and will be only accessible by one thread at a time.
    Private Property SplachScreenVisible As Boolean
        Get
            ' The field is shared. VeltaNoStartUpClass writes it from the loading thread when a
            ' session message opens or closes, and RotateShadow reads it here on each tick.
            SyncLock Me
                Return _SplachScreenVisible
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock Me
                _SplachScreenVisible = value
            End SyncLock
        End Set
    End Property

    Private Property ShownOnce As Boolean
        Get
            Return _ShownOnce
        End Get
        Set(ByVal value As Boolean)
            _ShownOnce = value
        End Set
    End Property

#End Region 'Public centeralised parameters to access thread-protected global variables

#Region "Constructors"

    ''' <summary>
    ''' The install check runs before the session is created. A failed check or a view level of -1
    ''' ends the process before the form is ever shown. Height is 493 plus the control bar height
    ''' minus 22, so a 22-pixel bar gives 493 by 493 and a 30-pixel bar gives 493 by 501.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        'Get the height of VeltaNo Form's control bar
        Dim ControlBarHeightAdjustment As Integer = VeltaNoCommonControlTools.GetFormControlBarHeight(Me)

        'Size the splashscreen
        Size = New Size(493, 493 + ControlBarHeightAdjustment - 22)

        'Set the splashscreen icon
        Icon = My.Resources.VeltaNoIcon

        'Assign the double buffering by default, to avoid image flickering when zooming
        DoubleBuffered = True

        'Use defined background and shape
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.None

        StartPosition = FormStartPosition.CenterScreen

        'Remove parts of the form
        Dim MyGraphicsPath As New Drawing2D.GraphicsPath
        ' Clips the window to an ellipse inset 10 pixels from the top-left and 23 pixels smaller
        ' than the logo image. A 480-pixel-wide image gives an ellipse from x = 10 to x = 467.
        ' Outside the region the window is neither painted nor reached by the mouse.
        Dim MyRectangle As New Rectangle
        MyRectangle.X += 10
        MyRectangle.Y += 10
        MyRectangle.Width = My.Resources.VeltaNoLogoIconFilled.Width - 23
        MyRectangle.Height = My.Resources.VeltaNoLogoIconFilled.Height - 23
        MyGraphicsPath.AddArc(MyRectangle, 0, 360)
        Region = New System.Drawing.Region(MyGraphicsPath)
        MyGraphicsPath.Dispose()

        ' Re-centred after the size and region are set, so the final size is used.
        CenterToScreen()

        ' End stops the process at once and no form events run.
        If AreAllApplicationFilesPresent() = False Then
            MessageBox.Show("Some application files seem to be missing from the VeltaNo Electrical program files folder.  Something might have gone wrong when installing." & _
                            vbNewLine & vbNewLine & "Please run installation again to try to resolve the issue.", _
                            "VeltaNo Electrical")
            End
        End If

        'Create the session environment
        My.Application.CurrentSession = New VeltaNoSession(False, _
                                                          False, _
                                                          My.Application.Info.Version.ToString)

        'Load the splashscreen timer interval
        Timer.Interval = 30

        ' A view level of -1 ends the application without any message.
        If My.Application.CurrentSession.ViewLevel = -1 Then End

    End Sub

#End Region 'Constructors

#Region "Class Public Methods"

    Public Sub Close() Implements IVeltaNoSplashScreen.Close
        MyBase.Close()
    End Sub

    ''' <summary>
    ''' Declared Shadows, so calls through a Form reference reach Form.Show directly. Both paths
    ''' show the same form.
    ''' </summary>
    Public Shadows Sub Show() Implements IVeltaNoSplashScreen.Show
        MyBase.Show()
    End Sub

    Public Sub UpdateProgressBar() Implements IVeltaNoSplashScreen.UpdateProgressBar

    End Sub

    ''' <summary>
    ''' Runs on each 30 ms tick. While a session message is displayed the splash is hidden and the
    ''' angle is not advanced.
    ''' </summary>
    Public Sub RotateShadow()
        If SplachScreenVisible = False Then
            Hide()
        Else
            Show()

            ' The angle moves in 10-degree steps and wraps from 350 to 0, giving 36 positions. At
            ' the nominal interval that is about one turn every 1.1 seconds.
            ShadowAngle += 10
            If ShadowAngle > 359 Then ShadowAngle = 0
            ' Update paints any pending area now, then Invalidate queues the repaint with the new
            ' angle.
            Update()
            Invalidate()
        End If
    End Sub

#End Region 'Class Public Methods

#Region "Class Private Methods"

    ''' <summary>
    ''' Rotates the coordinate system of CurrentGraphics in place about a pivot and returns the same
    ''' object, so everything drawn afterwards is rotated. The pivot is (position + margin + display
    ''' offset) × scale, shifted one pixel left. Multiplying by a Single and storing the result in a
    ''' Point rounds to whole pixels.
    ''' </summary>
    Private Function ApplyRotation(ByVal CurrentGraphics As Graphics, _
                                   ByVal Angle As Integer, _
                                   ByVal CurrentScale As Single, _
                                   ByVal UnscaledPosition As Point, _
                                   ByVal MarginOffSet As Point, _
                                   ByVal DisplayOffSet As Point) As Graphics
        'Translates the coordinate system to rotate the object in the graphic
        Dim ScaledPosition As Point

        'Get the origin of the unscaled object
        UnscaledPosition.Offset(MarginOffSet)

        'Rescroll according to the acreen scrolls
        UnscaledPosition.Offset(DisplayOffSet)

        'Corretally scale the object according to the current zoom
        ScaledPosition = New Point(UnscaledPosition.X * CurrentScale, _
                                  UnscaledPosition.Y * CurrentScale)

        ' Translate to the pivot, rotate, translate back. The two translations must stay exact
        ' opposites, including the one-pixel shift, or the image drifts as it turns.
        CurrentGraphics.TranslateTransform(CSng(ScaledPosition.X - 1), _
                                 CSng(ScaledPosition.Y))
        CurrentGraphics.RotateTransform(Angle)
        CurrentGraphics.TranslateTransform(-ScaledPosition.X + 1, _
                                           -ScaledPosition.Y)

        Return CurrentGraphics
    End Function

    Private Sub DrawStartUpStatus(ByVal CurrentGraphics As System.Drawing.Graphics)
        Dim StartUpStatusToDisplay As String = ""

        'Create the graphic object drawning the startup status message according to the form size.
        If StartUpStatus <> LastStartUpStatusValue Then
            ' Text is only built when the status differs from LastStartUpStatusValue. Otherwise
            ' StartUpStatusToDisplay stays empty and nothing is drawn on this paint.
            StartUpStatusToDisplay = StartUpStatus & " ..."
            Dim tmpStartUpStatsArea As New Rectangle
            Dim tmpMeasureStartUpStatusToDisplay As SizeF = CurrentGraphics.MeasureString(StartUpStatusToDisplay, StartUpStatusFont)

            'Place the area pointer at the horizontal center of the form
            tmpStartUpStatsArea.Width = tmpMeasureStartUpStatusToDisplay.Width
            tmpStartUpStatsArea.Height = tmpMeasureStartUpStatusToDisplay.Height
            ' Centred on the form width, then moved one pixel right. A 493-pixel form and
            ' 200-pixel text give X = 147, since 146.5 rounds to the even 146 and 1 is added. Y is
            ' fixed at 350.
            tmpStartUpStatsArea.X = CInt((Me.Width - tmpStartUpStatsArea.Width) / 2) + 1
            tmpStartUpStatsArea.Y = 350

            StartUpStatsArea = tmpStartUpStatsArea

        End If

        'Draw the graphic object
        If StartUpStatusToDisplay = "" Then Exit Sub

        'Draw banner text to splash screen
        Using StartUpStatusBrush As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
            CurrentGraphics.DrawString(StartUpStatusToDisplay, StartUpStatusFont, StartUpStatusBrush, StartUpStatsArea.Location)
        End Using

    End Sub

    Private Sub GetExistingRenvaRenProcess()
        Dim NumberOfProcessesRunning As Integer = 0

        'Get the process list according to the address of the main (start-up) module
        For Each ProcessInVeltaNoProcessList As Process In Process.GetProcessesByName("RenvaRen")
            ' The count includes this process, so only a count above one means another instance.
            ' GetProcessesByName takes the name without ".exe".
            NumberOfProcessesRunning += 1
        Next

        If NumberOfProcessesRunning > 1 Then
            MessageBox.Show("Another instance of VeltaNo Electrical is already running.", _
                            "VeltaNo Elecrical", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End
        End If
    End Sub

    ''' <summary>
    ''' Displays the various forms in use: the control panel, editor, etc...
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowEditor()

        'Check if all Application files are present in the installation folder
        If AreAllApplicationFilesPresent() = False Then
            MessageBox.Show("Some application files seem to be missing from the VeltaNo Electrical program files folder.  Something might have gone wrong when installing." & _
                            vbNewLine & vbNewLine & "Please run installation again to try to resolve the issue.", _
                            "VeltaNo Electrical")
            End
        End If


        'Update the splashscreen text.
        Me.Hide()

        'Set the Addon associated to VeltaNo Electrical 
        My.Application.CurrentSession.Addon = New RenvaRenAddon.AddOn()

        'Show the main form
        My.Application.EditorForm = New GalveLix.VeltaNoEditorForm(My.Application.CurrentSession)

        'Indicate that the Application is about to initialise immediately after the main form 
        'has been loaded. This will prevent some objects from being explored twice. Namely 
        'the session sub-objects previously explored when the main form was loaded 
        'ShowEditor() is to be accessed before 
        VeltaNoSession.ApplicationInitialising = True

        'The MainForm was loaded, meaning that all child objects of the work area will be explored.
        'Explore other top level objects
        For Each CurrentViewObject As VeltaNoWorkObject In CType(My.Application.CurrentSession, ElviNo.VeltaNoObject).ChildrenWorkObjects.List
            'Set the stats for that top object
            If TypeOf CurrentViewObject Is VeltaNoLibrary = False Then My.Application.EditorForm.SetUIStatsForWorkObject(CurrentViewObject)

            ' Cached values are reset on every top object, libraries included. Only the UI stats
            ' skip libraries.
            CurrentViewObject.ResetCashedValues(True, Nothing)
        Next CurrentViewObject

        'The application has initialised and all top objects have been explored
        VeltaNoSession.ApplicationInitialising = False


        'Start the collaborative timer if active (after VeltaNo is fully started)
        If VeltaNoGlobalStuff.Session.CollaborativeWorkManager IsNot Nothing Then
            ' Started only after the top objects are explored and ApplicationInitialising is
            ' cleared.
            VeltaNoGlobalStuff.Session.CollaborativeWorkManager.ResetTimer()
        End If

        ' Zoom-all runs after the form is shown, and Refresh repaints with that zoom before the
        ' welcome form opens.
        My.Application.EditorForm.Show()
        My.Application.EditorForm.InitaliseZoomAllForAllViews()
        My.Application.EditorForm.Refresh()

        My.Application.EditorForm.ShowWelcomeForm(False)
    End Sub

    ''' <summary>
    ''' Checks only that the files exist among the top-level files of the install folder. All file
    ''' names are upper-cased and joined into one string, each after a backslash, and each name is
    ''' searched with its leading backslash: "\RENVAREN.EXE\WW.DLL" contains "\WW.DLL". An
    ''' empty folder gives an empty string and returns False.
    ''' </summary>
    Private Function AreAllApplicationFilesPresent() As Boolean
        'Call the program file list
        Dim CurrentProgramFileList() As String = GetFiles(My.Application.Info.DirectoryPath)

        'Extract the list of all files in a single variable
        Dim CurrentVeltaNoProgramFile As String = ""
        For Each File As String In CurrentProgramFileList
            CurrentVeltaNoProgramFile &= "\" & Path.GetFileName(File).ToUpper.Trim
        Next

        'Check for all VeltaNo application files
        'All files must be always present in the folder
        If CurrentVeltaNoProgramFile.Contains(cstRenvaRenExecutableFileName.ToUpper) = False Then Return False
        If CurrentVeltaNoProgramFile.Contains(cstElviNoFileName.ToUpper) = False Then Return False
        If CurrentVeltaNoProgramFile.Contains(cstGalveLixFileName.ToUpper) = False Then Return False
        If CurrentVeltaNoProgramFile.Contains(cstRenvaRenExecutableAddOnFileName.ToUpper) = False Then Return False
        If CurrentVeltaNoProgramFile.Contains(cstRenvaRenExecutableViewerFileName.ToUpper) = False Then Return False
        If CurrentVeltaNoProgramFile.Contains(cstInputDialogLibraryFileName.ToUpper) = False Then Return False
        If CurrentVeltaNoProgramFile.Contains(cstWWCadLibraryFileName.ToUpper) = False Then Return False
        If CurrentVeltaNoProgramFile.Contains(cstWWLibraryFileName.ToUpper) = False Then Return False
        If CurrentVeltaNoProgramFile.Contains(cstWWLicenseLibraryFileName.ToUpper) = False Then Return False
        If CurrentVeltaNoProgramFile.Contains(cstVeltaNoRestarterFileName.ToUpper) = False Then Return False

        Return True
    End Function

    ''' <summary>
    ''' ShowMessage returns the caption of the clicked button, so the Case values must equal the
    ''' captions in the list. Only the path button acts here. The caller ends the process whichever
    ''' button is chosen.
    ''' </summary>
    Private Sub ManageEnhancedMultiUserEnvSharingError()
        Dim ErrorMessage As String = "<strong>Enhanced Multi-User Mode Is Enabled</strong>" & _
                                     "<br><br>Your VeltaNo environment is not properly shared according to the requirements for Enhanced Multi-User functionality." & _
                                     "<br><br>For more information, review these <strong>setup instructions to ensure correct configuration</strong>."

        Dim ExplorerForm As New GalveLix.VeltaNoExplorerForm(CType(My.Application.CurrentSession, ElviNo.VeltaNoObject), , , "", Nothing, "", False, False)
        Dim ChangeEnvPathBtn As String = "Change environments path"
        Dim CloseButn As String = "Close"
        Select Case ExplorerForm.ShowMessage(ErrorMessage, New System.Collections.Generic.List(Of String) From {ChangeEnvPathBtn, CloseButn}, System.Windows.Forms.MessageBoxIcon.Exclamation)
            Case ChangeEnvPathBtn
                My.Application.CurrentSession.AskForDefaultEnvironmentsPath(False)
                ' Settings are saved before the restarter is launched so the new process reads the
                ' new path.
                My.Application.CurrentSession.SaveSessionSettings()
                ErrorMessage = "Environments path changed." & _
                               "<br><br>VeltaNo will now attempt to restart."
                ExplorerForm.ShowMessage(ErrorMessage, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Process.Start does not wait, and the caller ends this process right after.
                Process.Start(My.Application.Info.DirectoryPath & IO.Path.DirectorySeparatorChar & "VeltaNoRestarter.exe")
        End Select

    End Sub

#End Region 'Class Private Methods 

#Region "Splash Screen Control Tools"

    ''' <summary>
    ''' The status is drawn before the rotation is applied, so it stays upright. The transform stays
    ''' on e.Graphics for the rest of this paint.
    ''' </summary>
    Private Sub VeltaNoSplashScreen_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        'Draw the startup status
        DrawStartUpStatus(e.Graphics)

        'Apply the rotation in the display
        Dim InitialPosition As New Point(Size.Width / 2, Size.Height / 2)
        ' The pivot is the form centre. A 493 by 493 form gives (246, 246) after 246.5 rounds to
        ' even, and ApplyRotation moves it to (245, 246).
        ApplyRotation(e.Graphics, ShadowAngle, 1, InitialPosition, New Point(0, 0), New Point(0, 0))

        Dim RotatingShadowPointerImage As New Rectangle
        RotatingShadowPointerImage.Width = _ShadowImage.Width
        RotatingShadowPointerImage.Height = _ShadowImage.Height
        ' Drawn at (0, 0) at its own size and turned about the pivot above.
        e.Graphics.DrawImage(_ShadowImage, RotatingShadowPointerImage)

    End Sub

    Private Sub VeltaNoSplashScreen_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        'Start the start up process through a special process showing
        'the splashscreen status and progress bar.
        If ShownOnce = True Then Exit Sub
        ' The flag keeps a second loading thread from being started.
        ShownOnce = True

        'Initialise the start up class, with the required element to show, if a file path is given to the
        'startup module.
        Dim StartUpClass As VeltaNoStartUpClass
        ' Only the first command-line argument is used, as the element to open.
        If My.Application.CommandLineArgs.Count > 0 Then
            StartUpClass = New VeltaNoStartUpClass(My.Application.CurrentSession, _
                                                  Me, My.Application.CommandLineArgs.Item(0))
        Else
            StartUpClass = New VeltaNoStartUpClass(My.Application.CurrentSession, _
                                                  Me)
        End If

        'Create the thread in charge of the start-up
        _AppLoadingThread = New Threading.Thread(AddressOf StartUpClass.StartSession)

        'Start the splash screen shadow angle rotation timer until the appplication thread is still active
        '(that is, until the application has launched)
        VeltaNoThreadingProcess.ThreadingInProcess = True
        ' The thread is started before the timer. A thread that was never started reports IsAlive
        ' as False, so the first tick would open the editor with nothing loaded.
        _AppLoadingThread.Start()
        _Timer.Start()
    End Sub

    Private Sub _Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Timer.Tick
        'The thread loading the splash screen shadow angle rotation timer until the appplication thread is still active
        'is using the start-up class object.  It must be destroyed before the loading thread itself to avoid some 
        'error if the start-up process is running when the end function is reached

        RotateShadow()
        If AppLoadingThread.IsAlive = False Then
            ' Stopped first because the dialogs and form loading below pump messages, and a
            ' running timer would re-enter this branch.
            _Timer.Stop()
            VeltaNoThreadingProcess.ThreadingInProcess = False

            'Check if the environment is properly configured for enhanced multi-user mode (single env).
            'Shutdown the session if it is not the case
            If My.Application.CurrentSession.Environment(True).EnhancedMultiUserEnvSharingError Then
                'Display a message windows warning the user.
                'The Session object is created only after the main form is called.
                'The session object is destroyed in the MainForm_Closing event
                ManageEnhancedMultiUserEnvSharingError()
                ' End terminates at once, so no closing events run after this line.
                My.Application.CurrentSession.SessionExiting = True
                End
            End If


            ShowEditor()
            ' Undo history is cleared once the editor has loaded.
            My.Application.CurrentSession.ResetUndoStacks()
        End If
    End Sub

#End Region 'Splash Screen Control Tools 

End Class
