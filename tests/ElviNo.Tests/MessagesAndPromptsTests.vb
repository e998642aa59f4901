' Checks the message list and the prompt texts the program shows, reading the real MessageIDs and
' Prompts resources through VeltaNoMessages, VeltaNoMessage and VeltaNoPrompts. A message names
' its prompt (PromptID) and its buttons, and each button is itself a prompt ID; one theory checks
' that all of them resolve to text in English and in French. Prompt lookups depend on the
' session's language, so UseLanguage puts a bare session into the global
' VeltaNoGlobalStuff.Session before prompts are read. The shared collection attribute keeps these
' tests from running in parallel with the other tests that replace that global.
Imports System.Reflection
Imports ElviNo

''' <summary>
''' The message and prompt lists the program shows come from the MessageIDs and Prompts text
''' resources of ElviNo; these tests read the real resources through the program's own parsers.
''' </summary>
<Collection("VeltaNoGlobalStuff.Session")>
Public Class MessagesAndPromptsTests

    ' A prompt is shown in the session's language; the session here is only that language, set in
    ' the field its SoftwareLangage property caches it in.
    Private Shared Sub UseLanguage(Language As String)
        ' GetUninitializedObject makes the session without running any constructor, so none of its
        ' start-up runs; only the language field is filled in afterwards.
        Dim Session As VeltaNoSession = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(VeltaNoSession)), VeltaNoSession)
        GetType(VeltaNoSession).GetField("_CashedSoftwareLangage", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Session, Language)
        ' The global session is replaced outright and is not put back, so a later test in the
        ' collection sees this bare session until it sets its own.
        VeltaNoGlobalStuff.Session = Session
    End Sub

    <Fact>
    Public Sub MessageListSkipsItsHeaderAndReadsButtonsDefaultsAndGotIt()
        Dim Messages As New VeltaNoMessages
        ' An unknown ID gives Nothing rather than an exception.
        Assert.Null(Messages.GetMessage("UNKNOWN_MESSAGE_ID"))
        Dim Question As VeltaNoMessage = Messages.GetMessage(VeltaNoMessages.MessageIDsList.VeltaNoConnectionPointGroup_DeleteObject)
        ' Its caller deletes the grouped points only on the answer "YES".
        Assert.Equal(New String() {"YES", "NO"}, Question.Buttons.ToArray())
        Assert.Equal("NO", Question.DefaultResponse)
        Assert.False(Question.GotIt)
        ' Width is kept as text, not as a number.
        Assert.Equal("500", Question.Width)
        Assert.True(Messages.GetMessage(VeltaNoMessages.MessageIDsList.VeltaNoWorkObject_SaveMessage).GotIt)
    End Sub

    <Fact>
    Public Sub MessageLineNeedsSevenFieldsAndKeepsButtonNamesAsWritten()
        ' The line is split on ';' and the buttons on ',' with no trimming, hence " No" with its
        ' space; with an empty seventh field the width read is "500".
        Dim Message As New VeltaNoMessage("M1;P1;Yes, No;No;true;QuestionIconSmall;")
        Assert.Equal(New String() {"Yes", " No"}, Message.Buttons.ToArray())
        Assert.True(Message.GotIt)
        Assert.Equal("500", Message.Width)
        Assert.Equal("P1", Message.PromptID)
        ' Only four fields: reading a later field throws IndexOutOfRangeException, so a short line
        ' is refused, not padded.
        Assert.Throws(Of IndexOutOfRangeException)(Function() New VeltaNoMessage("M1;P1;OK;OK"))
    End Sub

    <Fact>
    Public Sub GotItListMarksOnlyTheListedMessages()
        Dim Messages As New VeltaNoMessages
        ' Empty entries and an ID that names no message are passed over without error; only
        ' VeltaNoSheet_New1 is marked.
        Messages.LoadGotItClicked(";" & VeltaNoMessages.MessageIDsList.VeltaNoSheet_New1 & ";;NotAMessage")
        Assert.True(Messages.GetMessage(VeltaNoMessages.MessageIDsList.VeltaNoSheet_New1).GotItClicked)
        Assert.False(Messages.GetMessage(VeltaNoMessages.MessageIDsList.VeltaNoSheet_New2).GotItClicked)
    End Sub

    <Theory>
    <InlineData("English")>
    <InlineData("Français")>
    Public Sub EveryMessageAndButtonHasItsTextInBothLanguages(Language As String)
        UseLanguage(Language)
        Dim Prompts As New VeltaNoPrompts
        Dim Messages As Dictionary(Of String, VeltaNoMessage).ValueCollection = New VeltaNoMessages().MessagesList.Values
        Assert.NotEmpty(Messages)
        For Each Message As VeltaNoMessage In Messages
            ' A missing prompt comes back as its own ID (see "NoSuchPrompt" below), so NotEqual
            ' catches a message without text in this language.
            Dim Text As String = Prompts.GetPrompt(Message.PromptID)
            Assert.NotEqual(Message.PromptID, Text)
            ' No resolved text may still contain cstSubPromptPrefix; the message ID is passed as
            ' the failure text.
            Assert.False(Text.Contains(VeltaNoPrompts.cstSubPromptPrefix), Message.ID)
            For Each Button As String In Message.Buttons
                Assert.NotEqual("", Prompts.GetPrompt(Button).Trim)
            Next
        Next
    End Sub

    <Fact>
    Public Sub PromptTakesTheSessionLanguageAndItsVariablesOnce()
        UseLanguage("Français")
        Dim Prompts As New VeltaNoPrompts
        ' The variables are used up by the next GetPrompt: the dictionary is empty afterwards, so
        ' the English call below shows the "[V:SheetID]" placeholder unreplaced.
        Prompts.Variables.Add("SheetID", "F-12")
        Dim Text As String = Prompts.GetPrompt(VeltaNoMessages.MessageIDsList.VeltaNoSheet_DeleteObject)
        Assert.Contains("F-12", Text)
        Assert.Contains("feuille", Text)
        Assert.Empty(Prompts.Variables)
        UseLanguage("English")
        Assert.Contains("[V:SheetID]", Prompts.GetPrompt(VeltaNoMessages.MessageIDsList.VeltaNoSheet_DeleteObject))
        Assert.Equal("NoSuchPrompt", Prompts.GetPrompt("NoSuchPrompt"))
    End Sub

End Class
