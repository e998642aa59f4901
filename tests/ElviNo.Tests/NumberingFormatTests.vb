Imports System.Reflection
Imports ElviNo

''' <summary>
''' Numbering formats turn an order number into the text placed in a numbered value: padded to the
''' length of the order number format, after the prefix, at the "&lt;#&gt;" placeholder.
''' </summary>
<Collection("VeltaNoGlobalStuff.Session")>
Public Class NumberingFormatTests

    ' Kernel objects are only valid under a session. The numbering format needs no more of the
    ' session than the object at the root of the tree: only VeltaNoObject's constructor runs
    ' (settings included), not the session's start-up (licence view, environments folder).
    Private Shared Function NewNumberingFormat() As VeltaNoNumberingFormat
        Dim Session As VeltaNoSession = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(VeltaNoSession)), VeltaNoSession)
        VeltaNoGlobalStuff.Session = Session
        Dim ObjectConstructor As ConstructorInfo = GetType(VeltaNoObject).GetConstructor(BindingFlags.Public Or BindingFlags.Instance, Nothing, {GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(String)}, Nothing)
        ObjectConstructor.Invoke(Session, New Object() {False, False, False, ""})
        Return New VeltaNoNumberingFormat(Session)
    End Function

    <Fact>
    Public Sub OrderNumberIsPaddedPrefixedAndPutAtThePlaceholder()
        Dim Format As VeltaNoNumberingFormat = NewNumberingFormat()
        Format.OrderNumberFormat = "0000"
        Format.OrderNumberPrefix = "P-"
        Dim Stored As String = Nothing
        Assert.Equal("K1-P-0007-A", Format.ReplaceOrderNumberWithIncrementValue("K1-<#>-A", 7, Stored))
        Assert.Equal("0007", Stored)
        ' Longer numbers are not cut, and without a placeholder the number is appended.
        Assert.Equal("K1-P-12345", Format.ReplaceOrderNumberWithIncrementValue("K1-", 12345))
        ' No number: the placeholder goes, without the prefix.
        Assert.Equal("K1-", Format.ReplaceOrderNumberWithIncrementValue("K1-<#>", -1))
    End Sub

    <Fact>
    Public Sub AlphabeticalFormatCountsInLetters()
        Dim Format As VeltaNoNumberingFormat = NewNumberingFormat()
        Assert.Equal(1, Format.GetIncrementStartNumber())
        Format.StartNumberValue = "5"
        Assert.Equal(5, Format.GetIncrementStartNumber())
        Format.Type = VeltaNoNumberingFormat.NumberingTypes.Alphabetical
        Format.StartNumberValue = "C"
        Assert.Equal(Asc("C"), Format.GetIncrementStartNumber())
        Assert.Equal("X-D", Format.ReplaceOrderNumberWithIncrementValue("X-<#>", Asc("D")))
    End Sub

End Class
