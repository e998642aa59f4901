' Checks that a cached view level, kept as an encrypted date and an encrypted level, is read back
' only while that date is at most seven days old, and otherwise comes back as -1. The Encrypt
' helper keys the cipher with the machine's MAC address followed by the installation ID.
Imports RalraRia

Public Class LicenceLevelCacheTests

    Private Shared Function Encrypt(View As VeltaNoView, Text As String) As String
        Return New VeltaNoSimple3Des(View.GetMacAddress() & VeltaNoViewState.InstallationID).EncryptData(Text)
    End Function

    <Fact>
    Public Sub StoredLevelIsReadBackWithinSevenDays()
        Dim View As New VeltaNoView(False, "")
        Assert.Equal(2, View.GetLastValidViewLevel(View.GetCurrentViewStateDate(), Encrypt(View, "2")))
        ' Today minus seven days, written as yyyy-MM-dd, is the oldest date still accepted; minus
        ' eight days, in the next test, gives -1.
        Assert.Equal(2, View.GetLastValidViewLevel(Encrypt(View, Today.AddDays(-7).ToString("yyyy-MM-dd")), Encrypt(View, "2")))
    End Sub

    <Fact>
    Public Sub StoredLevelOlderThanSevenDaysGivesNoLevel()
        Dim View As New VeltaNoView(False, "")
        Assert.Equal(-1, View.GetLastValidViewLevel(Encrypt(View, Today.AddDays(-8).ToString("yyyy-MM-dd")), Encrypt(View, "2")))
    End Sub

    <Fact>
    Public Sub UnreadableDateOrLevelGivesNoLevel()
        Dim View As New VeltaNoView(False, "")
        ' Text that cannot be decrypted gives -1 rather than throwing.
        Assert.Equal(-1, View.GetLastValidViewLevel("not a stored date", Encrypt(View, "2")))
        Assert.Equal(-1, View.GetLastValidViewLevel(View.GetCurrentViewStateDate(), "not a stored level"))
    End Sub

    <Fact>
    Public Sub TripleDesRoundTripNeedsTheSameKey()
        Dim Cipher As String = New VeltaNoSimple3Des("key A").EncryptData("2026-12-15")
        Assert.NotEqual("2026-12-15", Cipher)
        Assert.Equal("2026-12-15", New VeltaNoSimple3Des("key A").DecryptData(Cipher))
        ' Decrypting under a different key must throw.
        Assert.ThrowsAny(Of Exception)(Function() New VeltaNoSimple3Des("key B").DecryptData(Cipher))
    End Sub

End Class
