' Provides a Triple DES string cipher and two classes that each run one HTTP exchange on a worker
' thread while the caller waits. Each request class starts its worker in the constructor and then
' blocks there, pumping Windows messages and checking once a second until the worker ends or a
' limit passes (5 s for the stack-trace post, 10 s for the confirm GET); passing the limit sets
' TimedOut. Both share state with the rest of the program through RalraRiaForm._StreamWebResponse
' and VeltaNoViewState._ViewQueryInProcess, and the latter is held True only while the constructor
' waits. Callers read StreamWebResponse, CurrentException and TimedOut once construction returns.
Option Explicit On

Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Imports System.Net
Imports System.Threading

''' <summary>
''' The key and IV are both derived by hashing fixed input, so two instances built from the same key
''' string encrypt a given text to the same Base64 string and can decrypt each other's output.
''' </summary>
Public NotInheritable Class VeltaNoSimple3Des

Private _TripleDes As New TripleDESCryptoServiceProvider
''' <summary>
''' KeySize and BlockSize are in bits, so \ 8 gives bytes: with the provider's default 192-bit key
''' and 64-bit block, that is a 24-byte key and an 8-byte IV.
''' </summary>
Sub New(ByVal key As String)
    ' Initialize the crypto tools.
    TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
    TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
End Sub

Private ReadOnly Property TripleDes() As TripleDESCryptoServiceProvider
    Get
        Return _TripleDes
    End Get
End Property

''' <summary>
''' SHA-1 yields 20 bytes from the UTF-16 key text, and ReDim Preserve then resizes the array to
''' length while keeping the leading bytes, so a 24-byte key gets 4 zero bytes appended and an
''' 8-byte IV keeps the first 8.
''' </summary>
Private Function TruncateHash( _
     ByVal key As String, _
     ByVal length As Integer) As Byte()

    Dim sha1 As New SHA1CryptoServiceProvider

    ' Hash the key. 
    Dim keyBytes() As Byte = _
        System.Text.Encoding.Unicode.GetBytes(key)
    Dim hash() As Byte = sha1.ComputeHash(keyBytes)

    ' Truncate or pad the hash. 
    ReDim Preserve hash(length - 1)
    Return hash
End Function

Function EncryptData( _
     ByVal plaintext As String) As String

    ' Convert the plaintext string to a byte array. 
    Dim plaintextBytes() As Byte = _
        System.Text.Encoding.Unicode.GetBytes(plaintext)

    ' Create the stream. 
    Dim ms As New System.IO.MemoryStream
    ' Create the encoder to write to the stream. 
    Dim encStream As New CryptoStream(ms, _
        TripleDes.CreateEncryptor(), _
        System.Security.Cryptography.CryptoStreamMode.Write)

    ' Use the crypto stream to write the byte array to the stream.
    encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
    ' Writes the final padded block; calling ms.ToArray before this would miss that block and the
    ' ciphertext could not be decrypted.
    encStream.FlushFinalBlock()

    ' Convert the encrypted stream to a printable string. 
    Return Convert.ToBase64String(ms.ToArray)
End Function

''' <summary>
''' Reverses EncryptData. Text that is not Base64 throws FormatException, and ciphertext made with a
''' different key can fail the padding check at FlushFinalBlock; the VeltaNoView callers catch both.
''' </summary>
Function DecryptData( _
    ByVal encryptedtext As String) As String

    ' Convert the encrypted text string to a byte array. 
    Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

    ' Create the stream. 
    Dim ms As New System.IO.MemoryStream
    ' Create the decoder to write to the stream. 
    Dim decStream As New CryptoStream(ms, _
        TripleDes.CreateDecryptor(), _
        System.Security.Cryptography.CryptoStreamMode.Write)

    ' Use the crypto stream to write the byte array to the stream.
    decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
    decStream.FlushFinalBlock()

    ' Convert the plaintext stream to a string. 
    Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
End Function

End Class

Public Class VeltaNoStackTraceLogRequestThread

    Protected _LocalThread As Thread
    Private _SkURL As String = ""
    Private _CurrentException As Exception = Nothing
    Private _TimedOut As Boolean = False

    Private _StackTrace As String

    ''' <summary>
    ''' Blocks the caller while Application.DoEvents keeps the UI responding, and polls the worker
    ''' every 1000 ms, so a finished post is noticed within about a second. IsAlive is tested before
    ''' the 5 s limit, so a worker that ends in time is not reported as timed out; after a timeout
    ''' the worker is left running.
    ''' </summary>
    Public Sub New(ByVal SkURL As String, ByVal StackTrace As String)
        _LocalThread = New Thread(AddressOf LogStackTrace)
        _SkURL = SkURL
        ' Initialize log var
        StreamWebResponse = Nothing
        ViewQueryInProcess = True
        _StackTrace = StackTrace
        ' Started only after _SkURL and _StackTrace are set, since LogStackTrace reads them on the
        ' worker thread.
        LocalThread.Start()
        Dim StartTime As DateTime = Now
        Try
            While (True)
                Application.DoEvents()
                Thread.Sleep(1000)
                If (Not LocalThread.IsAlive) Then Exit While
                If (Now() - StartTime > New TimeSpan(0, 0, 5)) Then
                    _TimedOut = True
                    Exit While
                End If
            End While
        Catch ex As Exception
        Finally
            ' In Finally, so the shared flag returns to False however the wait ends.
            ViewQueryInProcess = False
        End Try
    End Sub

    Public ReadOnly Property LocalThread() As Thread
        Get
            Return _LocalThread
        End Get
    End Property

    ''' <summary>
    ''' Backed by a shared field on RalraRiaForm rather than by this object, so setting it here
    ''' replaces the stream that every other reader of that field sees.
    ''' </summary>
    Public Property StreamWebResponse() As IO.Stream
        Get
            SyncLock (Me)
                Return RalraRiaForm._StreamWebResponse
            End SyncLock
        End Get
        Set(ByVal value As IO.Stream)
            SyncLock (Me)
                RalraRiaForm._StreamWebResponse = value
            End SyncLock
        End Set
    End Property

    Private ReadOnly Property SkURL() As String
        Get
            Return _SkURL
        End Get
    End Property

    Public ReadOnly Property CurrentException() As Exception
        Get
            Return _CurrentException
        End Get
    End Property

    Public ReadOnly Property TimedOut() As Boolean
        Get
            Return _TimedOut
        End Get
    End Property

    Public Property ViewQueryInProcess() As Boolean
        Get
            SyncLock (Me)
                Return VeltaNoViewState._ViewQueryInProcess
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock (Me)
                VeltaNoViewState._ViewQueryInProcess = value
            End SyncLock
        End Set
    End Property
    Public ReadOnly Property StackTrace() As String
        Get
            Return _StackTrace
        End Get
    End Property

    ''' <summary>
    ''' Sends the trace as the raw UTF-8 body of a POST, reads the reply to the end and discards it;
    ''' errors are stored in CurrentException, since nothing else on the worker thread would catch
    ''' them.
    ''' </summary>
    Public Sub LogStackTrace()
        ' Just get and read response stream from URL
        Dim dataStream As IO.Stream
        Dim reader As System.IO.StreamReader
        Dim Response As WebResponse
        Dim data As String
        Try

            ' These ServicePointManager settings are process-wide and affect later requests too:
            ' the callback accepts a certificate only when the platform reports no policy errors,
            ' and TLS 1.2 becomes the only offered protocol.
            ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptAllCertifications
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim tmpStackTrace As String = StackTrace
            Dim Request As HttpWebRequest = DirectCast(WebRequest.Create(SkURL), HttpWebRequest)

            Request.Method = "POST"

            ' TEXT TO SEND should be compatible with ASP.Net Validator
            Dim ByteArray As Byte() = Encoding.UTF8.GetBytes(tmpStackTrace)

            Request.ContentType = "application/x-www-form-urlencoded"
            ' The length is the byte count, not the character count; a non-ASCII character takes
            ' two or more UTF-8 bytes.
            Request.ContentLength = ByteArray.Length

            dataStream = Request.GetRequestStream()
            dataStream.Write(ByteArray, 0, ByteArray.Length)
            dataStream.Close()

            ' Get the response.
            Response = Request.GetResponse()
            dataStream = Response.GetResponseStream()
            reader = New StreamReader(dataStream)
            data = reader.ReadToEnd
            reader.Close()
            dataStream.Close()

            Response.Close()
        Catch ex As Exception
            _CurrentException = ex
        Finally
            If reader IsNot Nothing Then reader.Close()
            If Response IsNot Nothing Then Response.Close()
        End Try
    End Sub

    Public Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

End Class

Public Class VeltaNoConfirmRequestThread

    Protected _LocalThread As Thread
    Private _SkURL As String = ""
    Private _CurrentException As Exception = Nothing
    Private _TimedOut As Boolean = False
    ''' <summary>
    ''' Uses the same wait as the stack-trace class but with a 10 s limit. StreamWebResponse is
    ''' cleared before the worker starts, so it is still Nothing when the wait ends if the request
    ''' failed or has not finished.
    ''' </summary>
    Public Sub New(ByVal SkURL As String, Optional ByVal StackTrace As String = "", Optional CurrentView As VeltaNoView = Nothing)
        _LocalThread = New Thread(AddressOf Confirm)
        _SkURL = SkURL
        ' Initialize log var
        StreamWebResponse = Nothing
        ViewQueryInProcess = True
        LocalThread.Start()
        Dim StartTime As DateTime = Now
        Try
            While (True)
                Application.DoEvents()
                Thread.Sleep(1000)
                If (Not LocalThread.IsAlive) Then Exit While
                If (Now() - StartTime > New TimeSpan(0, 0, 10)) Then
                    _TimedOut = True
                    Exit While
                End If
            End While
        Catch ex As Exception
        Finally
            ViewQueryInProcess = False
        End Try
    End Sub

    Public ReadOnly Property LocalThread() As Thread
        Get
            Return _LocalThread
        End Get
    End Property

    Public Property StreamWebResponse() As IO.Stream
        Get
            SyncLock (Me)
                Return RalraRiaForm._StreamWebResponse
            End SyncLock
        End Get
        Set(ByVal value As IO.Stream)
            SyncLock (Me)
                RalraRiaForm._StreamWebResponse = value
            End SyncLock
        End Set
    End Property

    Private ReadOnly Property SkURL() As String
        Get
            Return _SkURL
        End Get
    End Property

    Public ReadOnly Property CurrentException() As Exception
        Get
            Return _CurrentException
        End Get
    End Property

    Public ReadOnly Property TimedOut() As Boolean
        Get
            Return _TimedOut
        End Get
    End Property

    Public Property ViewQueryInProcess() As Boolean
        Get
            SyncLock (Me)
                Return VeltaNoViewState._ViewQueryInProcess

            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock (Me)

                VeltaNoViewState._ViewQueryInProcess = value
            End SyncLock
        End Set
    End Property

    Public Sub Confirm()

        ' Just get and read response stream from URL
        Dim Response As WebResponse = Nothing
        Try
            ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptAllCertifications
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim Request As HttpWebRequest = DirectCast(WebRequest.Create(SkURL), HttpWebRequest)

            ' HttpWebRequest throws a WebException for error status codes, so such replies end up
            ' in CurrentException with StreamWebResponse left Nothing.
            Response = Request.GetResponse()
            'The reply is kept whole and the response closed, which frees the connection for the next request (Mono frees it only then)
            Dim Reply As New IO.MemoryStream
            Response.GetResponseStream().CopyTo(Reply)
            Response.Close()
            ' CopyTo leaves Reply positioned at its end; without rewinding, a reader of
            ' StreamWebResponse would get an empty string.
            Reply.Position = 0
            StreamWebResponse = Reply
        Catch ex As Exception
            _CurrentException = ex
        Finally
            If Response IsNot Nothing Then Response.Close()
        End Try

    End Sub

    Public Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
End Class
