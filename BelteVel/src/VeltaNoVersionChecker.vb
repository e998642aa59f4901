Imports Microsoft.Win32

''' <summary>
''' Reads the installed .NET Framework and Internet Explorer versions from the local machine hive.
''' Every failure path returns 0 instead of throwing.
''' </summary>
Public Class VeltaNoVersionChecker
    Public Function GetDotNetVersion() As Single
        Try
            Dim release As Integer = GetDotNetReleaseKey()
            ' The only results are 4.7 and 0. An older 4.x release, a missing key and a read error
            ' all look the same to callers.
            If IsAtLeast47(release) Then
                Return 4.7
            End If

        Catch ex As Exception
            Return 0.0
        End Try

        Return 0.0
    End Function

    ''' <summary>
    ''' Checks the registry for something called release, and attemps to return it
    ''' </summary>
    ''' <returns>
    ''' This number (any positive whole number essentially comes from the Registry and attemps to pull something called release). Returns 0 if not found
    ''' </returns>
    ''' <remarks>
    ''' I got this snippet of code off the internet, thanks...
    ''' http://msdn.microsoft.com/en-us/library/hh925568(v=vs.110).aspx
    ''' </remarks>
    Private Function GetDotNetReleaseKey() As Integer
        Using ndpKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
            If (ndpKey IsNot Nothing) AndAlso (ndpKey.GetValue("Release") IsNot Nothing) Then
                ' A non-numeric Release value throws here. GetDotNetVersion catches that and
                ' returns 0.
                Return Convert.ToInt32(ndpKey.GetValue("Release"))
            End If
        End Using

        Return 0
    End Function

    ''' <summary>
    ''' Based on Release object returns true if at least 4.7
    ''' </summary>
    ''' <param name="releaseKey"></param>
    ''' <returns>bool</returns>
    ''' <remarks>
    ''' I got this off the internet too...
    ''' http://msdn.microsoft.com/en-us/library/hh925568(v=vs.110).aspx
    ''' </remarks>
    Private Function IsAtLeast47(ByVal releaseKey As Integer) As Boolean
        ' Release keys grow with each version, so any value at or above this bound counts as 4.7
        ' or later.
        Return releaseKey >= 460798
    End Function

    Public Function GetIEVersion() As Single
        Try
            ' The local machine's hive (OpenRemoteBaseKey with an empty machine name, which Mono lacks).
            Using _mainKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Default).OpenSubKey("SOFTWARE\Microsoft\Internet Explorer")
                If _mainKey Is Nothing Then
                    Return 0.0
                End If

                Dim _SubString As String
                Try
                    ' The "" default makes a missing value fail in CInt below. A non-string value
                    ' fails in DirectCast. Both paths return 0.
                    _SubString = DirectCast(_mainKey.GetValue("svcUpdateVersion", ""), String)
                Catch ex As Exception
                    Return 0.0
                End Try

                Dim _FirstNumber() As String = _SubString.Split(New Char() {"."c})
                ' Only the major part is kept, e.g. "11.0.9600" gives 11.
                Return CInt(_FirstNumber(0))
            End Using
        Catch ex As Exception
            Return 0.0
        End Try

    End Function
End Class
