Imports System.Threading
Imports System.Globalization.CultureInfo


Imports ElviNo
Imports ElviNo.VeltaNoGlobalStuff

''' <summary>
''' Handles the safe update of the Splash Screen status bar depending on start up class status
''' </summary>
''' <remarks></remarks>
Public Class VeltaNoStartUpClass

#Region "Class Global Variables"

    'The current Session
    Private WithEvents _Session As VeltaNoSession

    'Reference toi the required element to open when VeltaNo is started
    Private _RequiredElementToOpen As String

    'The referenced splashscreen
    Private _VeltaNoSplashScreen As VeltaNoSplashScreen

#End Region 'Class Global Variables

#Region "Constructors"

    ''' <summary>
    ''' RequiredElementToOpen is Nothing when no command-line argument was given. It is passed
    ''' unchanged to OpenLastOpenedElements.
    ''' </summary>
    Public Sub New(ByVal CurrentSession As ElviNo.VeltaNoSession, _
                   ByVal CurrentSplashScreen As VeltaNoSplashScreen, _
                   Optional ByVal RequiredElementToOpen As String = Nothing)
        _Session = CurrentSession
        _VeltaNoSplashScreen = CurrentSplashScreen
        _RequiredElementToOpen = RequiredElementToOpen
    End Sub

#End Region 'Constructors

#Region "Public Parameters and Properties"

    Public ReadOnly Property Session As VeltaNoSession
        Get
            Return _Session
        End Get
    End Property

    Public ReadOnly Property RequiredElementToOpen As String
        Get
            Return _RequiredElementToOpen
        End Get
    End Property

    ''' <summary>
    ''' Setting this to Nothing stops the message handlers from changing the splash visibility.
    ''' </summary>
    Public Property VeltaNoSplashScreen As VeltaNoSplashScreen
        Get
            Return _VeltaNoSplashScreen
        End Get
        Set(ByVal value As VeltaNoSplashScreen)
            _VeltaNoSplashScreen = value
        End Set
    End Property

#End Region 'Public Parameters and Properties

#Region "Private Parameters and Properties"


    'The visibility of the splash screen can be altered by two different threads (one main thread
    'running all the time, and another that automatically launches and stops when big objects are
    'effectively deployed and then garbage collected).  To avoid cross thread error, the following
    'property is added and will be only accessible by one thread at a time.
    Private Property SplachScreenVisible As Boolean
        Get
            ' Reads and writes the splash screen's shared field. The form applies the change on
            ' its next timer tick by hiding or showing itself.
            SyncLock Me
                Return VeltaNoSplashScreen._SplachScreenVisible
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock Me
                VeltaNoSplashScreen._SplachScreenVisible = value
            End SyncLock
        End Set
    End Property

#End Region 'Private Parameters and Properties

#Region "Public CLass Methods"

    ''' <summary>
    ''' Loads the control panel, editor, etc... in a different thread from the splash screen.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartSession()
        ' Runs on the loading thread. The splash timer stops waiting once this method returns.
        VeltaNoThreadingProcess.ThreadingInProcess = True

        'The old session data  has just been deleted, update the parameters in the session environment
        Dim CurrentEnvironmentsParams As VeltaNoEnvironment = Session.Environment(True)

        'Build the list of objects to open in the last open form
        Session.OpenLastOpenedElements(RequiredElementToOpen)

        VeltaNoThreadingProcess.ThreadingInProcess = False
    End Sub

#End Region 'Public CLass Methods 

#Region "Form Handling"

    Private Sub _Session_MessageClosed() Handles _Session.MessageClosed
        If VeltaNoSplashScreen IsNot Nothing Then
            SplachScreenVisible = True
        End If
    End Sub

    ''' <summary>
    ''' Raised while a session message is displayed during loading. The splash is hidden until the
    ''' matching MessageClosed shows it again.
    ''' </summary>
    Private Sub _Session_MessageDisplayed() Handles _Session.MessageDisplayed
        If VeltaNoSplashScreen IsNot Nothing Then
            SplachScreenVisible = False
        End If
    End Sub

#End Region 'Form Handling 

End Class
