Imports ElviNo

''' <summary>
''' Rules of the kernel's own objects, run behind the licence check: an explorer query's options,
''' the exported drawing records written and read back, a failed load.
''' </summary>
<Collection("VeltaNoGlobalStuff.Session")>
Public Class KernelRulesTests

    ''' <summary>
    ''' "Show index as row value", read by the grid's row headers, follows the option once it has
    ''' been read: set on the query or on its setting (as the options grid sets it).
    ''' </summary>
    <Fact>
    Public Sub ShowIndexAsRowValueFollowsTheOptionAfterItWasRead()
        Using Fixture As New VeltaNoTestSession
            Dim Session As VeltaNoSession = Fixture.Start()
            Dim Query As VeltaNoExplorerQuery = Session.Environment(True).GetClassByName("Component").AddExplorerQuery("Numbered parts", "GetChildren")
            Assert.False(Query.ShowIndexAsRowValue)
            Query.ShowIndexAsRowValue = True
            Assert.True(Query.ShowIndexAsRowValue)
            Query.GetSettingByName("Show index as row value")(True) = VeltaNoObject.cstVeltaNoFALSE
            Assert.False(Query.ShowIndexAsRowValue)
        End Using
    End Sub

End Class
