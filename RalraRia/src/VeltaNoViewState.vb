''' <summary>
''' Holds one session's login outcome and user details: the token, the view level, the signature
''' check result, the name and e-mail fields, and the license values. Display strings derived from
''' these are built on first read and then cached. The parameterless-style constructor marks a
''' failed login and stores a shared installation ID. The full constructor fills the identity
''' fields. LogFunctionCall keeps a CRLF-separated tally of "name:count" entries, and it stops
''' counting while the shared ViewQueryInProcess flag is set.
''' </summary>
Public Class VeltaNoViewState
    Private _SignatureCheckePassed As Boolean = False
    Private _LogginError As Boolean = False
    Private _UserToken As String = ""
    Private _ViewLevel As Integer
    Private _Usage As String = "0,0,0"
    Private _ServerResponseOK As Boolean = True
    Private _FunctionCallArray As String = ""
    ''' <summary>
    ''' Shared by every instance and written only by the first constructor, so each such
    ''' construction replaces the value that all instances report.
    ''' </summary>
    Private Shared _InstallationID As String = ""
    ''' <summary>
    ''' Shared across instances and public, so code can read or write it directly without going
    ''' through the property's SyncLock.
    ''' </summary>
    Public Shared _ViewQueryInProcess As Boolean = False

    Private _VeltaNoUserName As String = ""
    Private _VeltaNoUserEmail As String = ""
    ''' <summary>
    ''' Nothing means "not yet computed"; the first property read replaces it with a string, which
    ''' is then reused.
    ''' </summary>
    Private _VeltaNoObfuscatedUserEmail As String = Nothing
    Private _VeltaNoPublicDisplayedUserInfo As String = Nothing
    Private _VeltaNoUserFirstName As String = ""
    Private _VeltaNoUserLastName As String = ""
    Private _VeltaNoUserCommunityCatalogueLicense As String = ""

    Private _VeltaNoLicenseNumber As String = ""


    Public Sub New(Optional ByVal InstallationID As String = "")
        ' A True error flag with view level -1 marks an instance that carries no usable login.
        _LogginError = True
        _ViewLevel = -1
        _InstallationID = InstallationID
    End Sub


    ''' <summary>
    ''' This constructor leaves _LogginError False and _Usage at "0,0,0".
    ''' </summary>
    Public Sub New(ByVal UserToken As String,
                   ByVal ViewLevel As Integer,
                   ByVal SignatureCheckePassed As Boolean,
                   ByVal VeltaNoUserName As String,
                   ByVal VeltaNoUserEmail As String,
                   ByVal VeltaNoUserFirstName As String,
                   ByVal VeltaNoUserLastName As String,
                   ByVal VeltaNoUserCommunityCatalogueLicense As String,
                   ByVal LicenseNumber As String)

        _UserToken = UserToken
        _ViewLevel = ViewLevel
        _SignatureCheckePassed = SignatureCheckePassed
        _VeltaNoUserName = VeltaNoUserName
        _VeltaNoUserEmail = VeltaNoUserEmail
        _VeltaNoUserFirstName = VeltaNoUserFirstName
        _VeltaNoUserLastName = VeltaNoUserLastName
        _VeltaNoUserCommunityCatalogueLicense = VeltaNoUserCommunityCatalogueLicense
        _VeltaNoLicenseNumber = LicenseNumber

    End Sub

    Public ReadOnly Property SignatureCheckePassed As Boolean
        Get
            Return _SignatureCheckePassed
        End Get
    End Property
    Public Property LogginError As Boolean
        Get
            Return _LogginError
        End Get
        Set(ByVal value As Boolean)
            _LogginError = value
        End Set
    End Property
    Public Property UserToken As String
        Get
            Return _UserToken

        End Get
        Set(ByVal value As String)
            _UserToken = value
        End Set
    End Property
    Public Property ViewLevel As Integer
        Get
            Return _ViewLevel
        End Get
        Set(ByVal value As Integer)
            _ViewLevel = value
        End Set
    End Property
    Public Shared ReadOnly Property InstallationID As String
        Get
            Return _InstallationID
        End Get
    End Property
    Public Property Usage As String
        Get
            Return _Usage
        End Get
        Set(ByVal value As String)
            _Usage = value
        End Set
    End Property
    Public Property ServerResponseOK As Boolean
        Get
            Return _ServerResponseOK
        End Get
        Set(ByVal value As Boolean)
            _ServerResponseOK = value
        End Set
    End Property
    Public Property ViewQueryInProcess As Boolean
        Get
            SyncLock Me
                Return _ViewQueryInProcess
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock Me
                _ViewQueryInProcess = value
            End SyncLock
        End Set
    End Property
    Private Property FunctionCallArray As String
        Get
            Return _FunctionCallArray
        End Get
        Set(ByVal value As String)
            _FunctionCallArray = value
        End Set
    End Property
    Public ReadOnly Property VeltaNoUserName As String
        Get
            Return _VeltaNoUserName
        End Get
    End Property
    Public ReadOnly Property VeltaNoUserEmail As String
        Get
            Return _VeltaNoUserEmail
        End Get
    End Property
    Public ReadOnly Property VeltaNoObfuscatedUserEmail As String
        Get
            ' The empty string is assigned before any check. As a result, an address without "@",
            ' or one that throws, is cached as "" and not retried.
            If _VeltaNoObfuscatedUserEmail Is Nothing Then
                _VeltaNoObfuscatedUserEmail = ""
                Try
                    ' The VB Trim function turns Nothing into "", so a missing e-mail also yields
                    ' "".
                    If Trim(VeltaNoUserEmail) <> "" Then
                        Dim splitr As String() = VeltaNoUserEmail.Split("@"c)
                        If splitr.GetUpperBound(0) > 0 Then
                            _VeltaNoObfuscatedUserEmail = splitr(0) & "@*********.***"
                        End If
                    End If
                Catch ex As Exception
                    _VeltaNoObfuscatedUserEmail = ""
                End Try
            End If
            Return _VeltaNoObfuscatedUserEmail
        End Get
    End Property
    Public ReadOnly Property VeltaNoPublicDisplayedUserInfo As String
        Get
            If _VeltaNoPublicDisplayedUserInfo Is Nothing Then
                Try
                    Dim Indice As Boolean = True
                    ' Comparing True with the condition makes it plain "both trimmed names are
                    ' non-empty". "Ann" with "Lee" gives "Ann Lee". "Ann" with "" falls back to
                    ' the user name and masked e-mail, for example "ann1 (a@*********.***)".
                    If Indice = (VeltaNoUserFirstName.Trim() <> "" AndAlso
                                  VeltaNoUserLastName.Trim() <> "") Then
                        _VeltaNoPublicDisplayedUserInfo = VeltaNoUserFirstName.Trim() & " " & VeltaNoUserLastName.Trim()
                    Else
                        _VeltaNoPublicDisplayedUserInfo = VeltaNoUserName & " (" & VeltaNoObfuscatedUserEmail & ")"
                    End If

                Catch ex As Exception
                    ' A Nothing first or last name makes Trim throw here, and then "" is cached.
                    _VeltaNoPublicDisplayedUserInfo = ""
                End Try
            End If
            Return _VeltaNoPublicDisplayedUserInfo
        End Get
    End Property
    Public ReadOnly Property VeltaNoUserFirstName As String
        Get
            Return _VeltaNoUserFirstName
        End Get
    End Property
    Public ReadOnly Property VeltaNoUserLastName As String
        Get
            Return _VeltaNoUserLastName
        End Get
    End Property
    Public ReadOnly Property VeltaNoUserCommunityCatalogueLicense As Boolean
        Get
            Dim Indice As Boolean = True
            ' A Nothing value counts as no license.
            If Indice = (_VeltaNoUserCommunityCatalogueLicense Is Nothing) Then
                Return False
            Else
                ' Only the exact text "TRUE", after trimming, gives True; the comparison is
                ' case-sensitive, so "true" gives False.
                If Indice = (_VeltaNoUserCommunityCatalogueLicense.Trim() = "TRUE") Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property VeltaNoLicenseNumber As String
        Get
            Return _VeltaNoLicenseNumber
        End Get
    End Property
    Public Sub LogFunctionCall(ByVal FunctionCall As String)
        ' While any instance has set the shared query flag, calls are not counted.
        If ViewQueryInProcess = True Then
            Exit Sub
        End If

        Dim separ As String() = {vbCrLf}

        ' Splitting the empty starting string yields one empty element. The first append adds a
        ' leading CRLF, so the list always begins with an empty line. For example, the first
        ' "Open" call gives CRLF "Open:1".
        Dim r As String() = _FunctionCallArray.Split(separ, StringSplitOptions.None)
        Dim fpresent As Boolean = False
        For iterator As Integer = 0 To r.Count - 1
            Dim tstr As String = r(iterator)
            ' An entry without ":" splits into a single element, so it can only match on its whole
            ' text.
            Dim s As String() = tstr.Split(":"c)
            If s(0) = FunctionCall Then
                ' The stored count is parsed back to an integer; on a second "Open" call, "Open:1"
                ' becomes "Open:2".
                Dim itc As Integer = CInt(s(1))
                itc = itc + 1
                r(iterator) = FunctionCall & ":" & itc.ToString
                fpresent = True
                ' Only the first matching entry is updated.
                Exit For
            End If

        Next
        If fpresent = False Then
            _FunctionCallArray = _FunctionCallArray & vbCrLf & FunctionCall & ":" & "1"
        Else
            ' The entries are rejoined with the updated line in its original position, so their
            ' order is preserved.
            _FunctionCallArray = Join(r, vbCrLf)
        End If

    End Sub

End Class
