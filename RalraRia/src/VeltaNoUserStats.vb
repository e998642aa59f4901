' Tracks a fixed set of boolean flags and turns the ones that are set into a semicolon-separated
' string of labels. Other code sets a flag to True through its property, and later calls
' GetInfoToLog. That call checks each flag in a fixed order, appends the flag's label through
' AddToLoggedInfo, and clears the flag right away. Each set flag is therefore reported once, and a
' second call with no new sets in between returns an empty string. The only state is the private
' fields behind the properties, and GetInfoToLog both reads and resets them.
Option Strict Off
Option Explicit On 


''' <summary>
''' Each instance keeps its own flags, so GetInfoToLog only reports and clears what was set on that
''' same instance.
''' </summary>
Public Class VeltaNoUserStats

    ''' <summary>
    ''' Every field starts False. A field shows up in the log string only after its property has
    ''' been set to True and before the next GetInfoToLog call.
    ''' </summary>
    Private _QuickTourViewed As Boolean = False
    Private _DemoViewed As Boolean = False
    Private _FirstStepsClicked As Boolean = False
    Private _RibbonTutorialLinkedClicked As Boolean = False

    ''' <summary>
    ''' These two are declared welcome-first, but GetInfoToLog checks KillToolTips before
    ''' KillWelcomeWindow. Their labels therefore appear in the opposite order.
    ''' </summary>
    Private _KillWelcomeWindow As Boolean = False
    Private _KillToolTips As Boolean = False

    Private _HowToCreateProject As Boolean = False
    Private _HowToInsertConnections As Boolean = False
    Private _HowToInsertAndLinkOPRs As Boolean = False

    Private _HowToLinkSymbolsTogether As Boolean = False

    Private _AutomaticNumbering As Boolean = False
    Private _MovingConnectionNumbers As Boolean = False

    Private _InsertingSymbols As Boolean = False

    Private _AssigningPartNumbers As Boolean = False

    Private _UsingPLCs As Boolean = False

    Private _ManagingTerminalStrip As Boolean = False

    Private _Multicorecables As Boolean = False

    Private _BlockGenerator As Boolean = False
    Private _BlockGeneratorInContext As Boolean = False

    Private _CatalogueTools As Boolean = False

    ''' <summary>
    ''' The field initializers already make every flag False, so the constructor has nothing left to
    ''' set up.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Each property reads or writes its field directly, with no check and no counting. Setting a
    ''' flag to True several times between two GetInfoToLog calls still yields one label.
    ''' </summary>
    Public Property QuickTourViewed As Boolean
        Get
            Return _QuickTourViewed

        End Get
        Set(value As Boolean)
            _QuickTourViewed = value
        End Set
    End Property

    Public Property DemoViewed As Boolean
        Get
            Return _DemoViewed
        End Get
        Set(value As Boolean)
            _DemoViewed = value
        End Set
    End Property

    Public Property FirstStepsClicked As Boolean
        Get
            Return _FirstStepsClicked
        End Get
        Set(ByVal value As Boolean)
            _FirstStepsClicked = value
        End Set
    End Property


    Public Property RibbonTutorialLinkedClicked As Boolean
        Get
            Return _RibbonTutorialLinkedClicked
        End Get
        Set(ByVal value As Boolean)
            _RibbonTutorialLinkedClicked = value
        End Set
    End Property

    Public Property KillWelcomeWindow As Boolean
        Get
            Return _KillWelcomeWindow
        End Get
        Set(ByVal value As Boolean)
            _KillWelcomeWindow = value
        End Set
    End Property

    Public Property KillToolTips As Boolean
        Get
            Return _KillToolTips
        End Get
        Set(ByVal value As Boolean)
            _KillToolTips = value
        End Set
    End Property

    Public Property HowToCreateProject As Boolean
        Get
            Return _HowToCreateProject
        End Get
        Set(ByVal value As Boolean)
            _HowToCreateProject = value
        End Set
    End Property

    Public Property HowToInsertConnections As Boolean
        Get
            Return _HowToInsertConnections
        End Get
        Set(ByVal value As Boolean)
            _HowToInsertConnections = value
        End Set
    End Property

    Public Property HowToInsertAndLinkOPRs As Boolean
        Get
            Return _HowToInsertAndLinkOPRs
        End Get
        Set(ByVal value As Boolean)
            _HowToInsertAndLinkOPRs = value
        End Set
    End Property

    Public Property HowToLinkSymbolsTogether As Boolean
        Get
            Return _HowToLinkSymbolsTogether
        End Get
        Set(ByVal value As Boolean)
            _HowToLinkSymbolsTogether = value
        End Set
    End Property

    Public Property AutomaticNumbering As Boolean
        Get
            Return _AutomaticNumbering
        End Get
        Set(ByVal value As Boolean)
            _AutomaticNumbering = value
        End Set
    End Property

    Public Property MovingConnectionNumbers As Boolean
        Get
            Return _MovingConnectionNumbers
        End Get
        Set(ByVal value As Boolean)
            _MovingConnectionNumbers = value
        End Set
    End Property

    Public Property InsertingSymbols As Boolean
        Get
            Return _InsertingSymbols
        End Get
        Set(ByVal value As Boolean)
            _InsertingSymbols = value
        End Set
    End Property


    Public Property AssigningPartNumbers As Boolean
        Get
            Return _AssigningPartNumbers
        End Get
        Set(ByVal value As Boolean)
            _AssigningPartNumbers = value
        End Set
    End Property


    Public Property UsingPLCs As Boolean
        Get
            Return _UsingPLCs
        End Get
        Set(ByVal value As Boolean)
            _UsingPLCs = value
        End Set
    End Property


    Public Property ManagingTerminalStrip As Boolean
        Get
            Return _ManagingTerminalStrip
        End Get
        Set(ByVal value As Boolean)
            _ManagingTerminalStrip = value
        End Set
    End Property


    Public Property Multicorecables As Boolean
        Get
            Return _Multicorecables
        End Get
        Set(ByVal value As Boolean)
            _Multicorecables = value
        End Set
    End Property


    Public Property BlockGenerator As Boolean
        Get
            Return _BlockGenerator
        End Get
        Set(ByVal value As Boolean)
            _BlockGenerator = value
        End Set
    End Property

    Public Property BlockGeneratorInContext As Boolean
        Get
            Return _BlockGeneratorInContext
        End Get
        Set(ByVal value As Boolean)
            _BlockGeneratorInContext = value
        End Set
    End Property

    Public Property CatalogueTools As Boolean
        Get
            Return _CatalogueTools
        End Get
        Set(ByVal value As Boolean)
            _CatalogueTools = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and clears the flags in one pass. For example, if only DemoViewed and UsingPLCs are
    ''' True, the result is ";Demo;UsingPLCs" and both flags end up False. With no flags set, the
    ''' result stays "". A non-empty result always starts with ";".
    ''' </summary>
    Public Function GetInfoToLog() As String
        Dim ResultString As String = ""
        ' The order of these checks sets the order of labels in the result. It does not follow the
        ' order in which the flags were set.
        If (QuickTourViewed) Then
            ResultString = AddToLoggedInfo("QuickTour", ResultString)
            ' The flag is cleared only after its label has been added. If the caller throws away
            ' the returned string, this event will not come back on a later call.
            QuickTourViewed = False ' reset flag
        End If
        ' The label is "Demo", not the property name DemoViewed. Labels here are fixed strings, so
        ' any code that reads the log must match these exact spellings.
        If (DemoViewed) Then
            ResultString = AddToLoggedInfo("Demo", ResultString)
            DemoViewed = False ' reset flag
        End If
        If (FirstStepsClicked) Then
            ResultString = AddToLoggedInfo("FirstStepsClicked", ResultString)
            FirstStepsClicked = False ' reset flag
        End If
        ' The label "RibbonTutorials" differs from the property name RibbonTutorialLinkedClicked.
        ' Renaming the property leaves the logged label unchanged.
        If (RibbonTutorialLinkedClicked) Then
            ResultString = AddToLoggedInfo("RibbonTutorials", ResultString)
            RibbonTutorialLinkedClicked = False ' reset flag
        End If
        ' The label is "ToolTipsKilled", with the words reversed from the property KillToolTips.
        ' It comes before "WelcomeKilled" in the result.
        If (KillToolTips) Then
            ResultString = AddToLoggedInfo("ToolTipsKilled", ResultString)
            KillToolTips = False ' reset flag
        End If
        If (KillWelcomeWindow) Then
            ResultString = AddToLoggedInfo("WelcomeKilled", ResultString)
            KillWelcomeWindow = False ' reset flag
        End If
        ' From here on, each label spells the same as its property name, except for the
        ' BlockGeneratorInContext entry further down.
        If (HowToCreateProject) Then
            ResultString = AddToLoggedInfo("HowToCreateProject", ResultString)
            HowToCreateProject = False ' reset flag
        End If
        If (HowToInsertConnections) Then
            ResultString = AddToLoggedInfo("HowToInsertConnections", ResultString)
            HowToInsertConnections = False ' reset flag
        End If
        If (HowToInsertAndLinkOPRs) Then
            ResultString = AddToLoggedInfo("HowToInsertAndLinkOPRs", ResultString)
            HowToInsertAndLinkOPRs = False ' reset flag
        End If
        If (HowToLinkSymbolsTogether) Then
            ResultString = AddToLoggedInfo("HowToLinkSymbolsTogether", ResultString)
            HowToLinkSymbolsTogether = False ' reset flag
        End If
        If (AutomaticNumbering) Then
            ResultString = AddToLoggedInfo("AutomaticNumbering", ResultString)
            AutomaticNumbering = False ' reset flag
        End If

        If (MovingConnectionNumbers) Then
            ResultString = AddToLoggedInfo("MovingConnectionNumbers", ResultString)
            MovingConnectionNumbers = False ' reset flag
        End If

        If (InsertingSymbols) Then
            ResultString = AddToLoggedInfo("InsertingSymbols", ResultString)
            InsertingSymbols = False ' reset flag
        End If

        If (AssigningPartNumbers) Then
            ResultString = AddToLoggedInfo("AssigningPartNumbers", ResultString)
            AssigningPartNumbers = False ' reset flag
        End If

        If (UsingPLCs) Then
            ResultString = AddToLoggedInfo("UsingPLCs", ResultString)
            UsingPLCs = False ' reset flag
        End If

        If (ManagingTerminalStrip) Then
            ResultString = AddToLoggedInfo("ManagingTerminalStrip", ResultString)
            ManagingTerminalStrip = False ' reset flag
        End If

        If (Multicorecables) Then
            ResultString = AddToLoggedInfo("Multicorecables", ResultString)
            Multicorecables = False ' reset flag
        End If

        If (BlockGenerator) Then
            ResultString = AddToLoggedInfo("BlockGenerator", ResultString)
            BlockGenerator = False ' reset flag
        End If

        If (BlockGeneratorInContext) Then
            ' The logged label is "BlockGeneratorinContext" with a lowercase "in". This casing
            ' differs from the property, so anything matching this entry must use this exact text.
            ResultString = AddToLoggedInfo("BlockGeneratorinContext", ResultString)
            BlockGeneratorInContext = False ' reset flag
        End If

        ' This is the last check, so when CatalogueTools is set, its label always closes the
        ' string.
        If (CatalogueTools) Then
            ResultString = AddToLoggedInfo("CatalogueTools", ResultString)
            CatalogueTools = False ' reset flag
        End If


        ' The return value holds only the flags that were True when this call began, because each
        ' flag was reset as its label was added.
        Return ResultString
    End Function

    ''' <summary>
    ''' Puts a ";" before the new label rather than after it, so even the first label gets a leading
    ''' separator. Tracing: "" with "Demo" gives ";Demo", then with "UsingPLCs" gives
    ''' ";Demo;UsingPLCs". CurrentLog is passed ByVal, so GetInfoToLog has to store the returned
    ''' value back into its own variable.
    ''' </summary>
    Private Function AddToLoggedInfo(ByVal InfoToLog As String, ByVal CurrentLog As String) As String
        CurrentLog = CurrentLog & ";"
        CurrentLog = CurrentLog & InfoToLog
        Return CurrentLog
    End Function

End Class
