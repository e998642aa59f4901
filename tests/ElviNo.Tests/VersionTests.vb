Imports ElviNo

''' <summary>
''' Version numbers decide which upgrade steps run on a loaded file and whether a newer program
''' is offered: only their first three parts count, compared as numbers.
''' </summary>
Public Class VersionTests

    <Fact>
    Public Sub PartsAreComparedAsNumbers()
        Assert.True(VeltaNoIO.VersionIsOlderThan("1.2.9", "1.2.10"))
        Assert.False(VeltaNoIO.VersionIsOlderThan("1.3.0", "1.2.99"))
        Assert.True(VeltaNoIO.VersionIsOlderThan("1.2.204", "2.0.0"))
    End Sub

    <Fact>
    Public Sub EqualVersionsAreOlderOnlyWhenAskedAndTheFourthPartIsIgnored()
        Assert.False(VeltaNoIO.VersionIsOlderThan("1.2.3.4", "1.2.3.9"))
        Assert.True(VeltaNoIO.VersionIsOlderThan("1.2.3", "1.2.3", True))
    End Sub

    <Fact>
    Public Sub UnreadableVersionsAreNeverOlder()
        ' The parts are read only until they differ: a missing or non-numeric part that has to be
        ' read makes the versions incomparable.
        Assert.False(VeltaNoIO.VersionIsOlderThan("1.2", "1.2", True))
        Assert.False(VeltaNoIO.VersionIsOlderThan("1.x.0", "1.5.0"))
        Assert.False(VeltaNoIO.VersionIsOlderThan(Nothing, "1.0.0"))
    End Sub

End Class
