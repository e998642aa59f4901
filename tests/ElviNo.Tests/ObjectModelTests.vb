Imports System.Reflection
Imports ElviNo

''' <summary>
''' The kernel's object model as the editor's jobs use it: the keyed dictionaries' signatures, an
''' add-on closing its function calls, and a dimension made with its points.
''' </summary>
<Collection("VeltaNoGlobalStuff.Session")>
Public Class ObjectModelTests

    ''' <summary>Objects with their own IDs, made under a session of which only VeltaNoObject's constructor ran.</summary>
    Private Shared Function NewObjects(Count As Integer) As List(Of VeltaNoBaseObject)
        Dim Session As VeltaNoSession = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(VeltaNoSession)), VeltaNoSession)
        VeltaNoGlobalStuff.Session = Session
        Dim ObjectConstructor As ConstructorInfo = GetType(VeltaNoObject).GetConstructor(BindingFlags.Public Or BindingFlags.Instance, Nothing, {GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(String)}, Nothing)
        ObjectConstructor.Invoke(Session, New Object() {False, False, False, ""})
        Return Enumerable.Range(1, Count).Select(Function(Index) CType(New VeltaNoNumberingFormat(Session), VeltaNoBaseObject)).ToList
    End Function

    ''' <summary>
    ''' Links loaded at their saved positions (Position) leave gaps until the later ones come: the
    ''' signature lists the objects present, and follows a gap being filled.
    ''' </summary>
    <Fact>
    Public Sub SignatureListsThePositionedObjectsAcrossTheGaps()
        Dim Objects As List(Of VeltaNoBaseObject) = NewObjects(2)
        Dim Links As New VeltaNoDictionary
        Links.Position(Objects(1), 2)
        Assert.Equal(Objects(1).ID, Links.Signature)
        Links.Position(Objects(0), 0)
        Assert.Equal(Objects(0).ID & "|" & Objects(1).ID, Links.Signature)
    End Sub

    ''' <summary>
    ''' An add-on that closes its call with ForceRefresh gets the full refresh: the classes waiting
    ''' for their property display are brought up to date in the editor.
    ''' </summary>
    <Fact>
    Public Sub AddOnCallClosedWithForceRefreshRefreshesTheEditor()
        Using Fixture As New VeltaNoTestSession
            Fixture.Start()
            Fixture.OpenEditor()
            Dim AddOn As VeltaNoAddOn = Fixture.Session.Addon
            Assert.True(AddOn.InitialiseUserFunctionCall("AddOnCall"))
            Fixture.Session.ClassesToUpdateInUI.Add(Fixture.Session.Environment(True).GetClassByName("Project"), "")
            AddOn.CloseUserFunctionCall("AddOnCall", True)
            Assert.Equal(0, Fixture.Session.ClassesToUpdateInUI.Count)
        End Using
    End Sub

End Class
