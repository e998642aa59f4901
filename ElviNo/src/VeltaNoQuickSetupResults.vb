''' <summary>
''' Carries the outcome of a setup step: a result code, a symbol standard, a title-block coordinate
''' mode, company contact details and a logo image. Every member is a plain get/set pair over a
''' private field with no validation, so a reader gets whatever was last assigned. The defaults
''' describe a cancelled run with IEEE symbols, standard coordinates, empty strings and no logo.
''' </summary>
Public Class VeltaNoQuickSetupResults

#Region "Private backing fields..."
    ''' <summary>
    ''' Because of this default, an instance that is never filled in reads as Cancelled and, by the
    ''' same value, as EmptyResults.
    ''' </summary>
    Private _ProcessResult As ProcessResults = ProcessResults.Cancelled
    Private _SymbolStandard As SymbolStandards = SymbolStandards.IEEE
    Private _TitleBlockCoordinate As TitleBlockCoordinates = TitleBlockCoordinates.Standard

    Private _CompanyName As String = ""
    Private _StreetAddress As String = ""
    Private _City As String = ""
    Private _Email As String = ""
    Private _PhoneNumber As String = ""

    Private _Logo As Drawing.Image
#End Region ' Private backing fields...

#Region "Public Enums..."
    ''' <summary>
    ''' Aliases share values: ApplySettings, SetupSucceeded and Completed are all 0, and Cancelled
    ''' and EmptyResults are both 2. Comparisons or Select Case cannot tell an alias from its base
    ''' member.
    ''' </summary>
    Public Enum ProcessResults
        ApplySettings
        UseDefaultSettings
        Cancelled
        SetupSucceeded = ApplySettings
        Completed = ApplySettings
        EmptyResults = Cancelled
    End Enum

    Public Enum SymbolStandards
        IEEE
        IEC
        AUSTRALIAN
        ''' <summary>
        ''' AUS is the same value as AUSTRALIAN, 2; IEEE is 0 and IEC is 1.
        ''' </summary>
        AUS = AUSTRALIAN
    End Enum

    Public Enum TitleBlockCoordinates
        Standard
        RungNumbering
        ''' <summary>
        ''' ByRung equals RungNumbering, 1, so either name sets the same mode.
        ''' </summary>
        ByRung = RungNumbering
    End Enum
#End Region ' Public Enums...

#Region "Public Properties..."
    Public Property ProcessResult() As ProcessResults
        Get
            Return _ProcessResult
        End Get
        Set(ByVal value As ProcessResults)
            _ProcessResult = value
        End Set
    End Property

    Public Property SymbolStandard() As SymbolStandards
        Get
            Return _SymbolStandard
        End Get
        Set(ByVal value As SymbolStandards)
            _SymbolStandard = value
        End Set
    End Property

    Public Property TitleBlockCoordinate() As TitleBlockCoordinates
        Get
            Return _TitleBlockCoordinate
        End Get
        Set(ByVal value As TitleBlockCoordinates)
            _TitleBlockCoordinate = value
        End Set
    End Property

    Public Property Logo() As Drawing.Image
        Get
            Return _Logo
        End Get
        Set(ByVal value As Drawing.Image)
            ' Stores the reference as given; Nothing is accepted and is also the starting value.
            _Logo = value
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            Return _CompanyName
        End Get
        Set(ByVal value As String)
            ' Any string is stored as is, including Nothing, which replaces the empty-string
            ' default; the other text properties behave the same way.
            _CompanyName = value
        End Set
    End Property

    Public Property StreetAddress() As String
        Get
            Return _StreetAddress
        End Get
        Set(ByVal value As String)
            _StreetAddress = value
        End Set
    End Property

    Public Property City() As String
        Get
            Return _City
        End Get
        Set(ByVal value As String)
            _City = value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property

    Public Property PhoneNumber() As String
        Get
            Return _PhoneNumber
        End Get
        Set(ByVal value As String)
            _PhoneNumber = value
        End Set
    End Property
#End Region ' Public Properties...

End Class ' VeltaNoQuickSetupResults
