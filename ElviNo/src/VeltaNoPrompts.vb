' Loads prompt texts in two languages from a resource and builds display strings from them.
' GetPrompt looks a prompt up by ID in the session language and replaces [V:name] markers with the
' values the caller put into Variables. It then expands [P:ID] markers by calling itself once for
' each sub-prompt. Variables must therefore be filled just before each GetPrompt call, which
' empties them once a known ID is resolved. VeltaNoPromptsNames gathers prompt IDs as constants.
Imports ElviNo.VeltaNoGlobalStuff

Public Class VeltaNoPrompts

    Public Const cstSubPromptPrefix = "[P:"
    Public Const cstSubPromptSuffix = "]"
    Public Const cstVariablePrefix = "[V:"
    Public Const cstVariableSuffix = "]"

    Public Const cstEnglish = "English"
    Public Const cstFrench = "Français"
    Public Const cstLangageList = cstEnglish & vbCrLf & cstFrench

#Region "Contained objects"
    ''' <summary>
    ''' Maps a prompt ID to a dictionary that maps a language name (cstEnglish or cstFrench) to its
    ''' text.
    ''' </summary>
    Private _PromptList As New Dictionary(Of String, Dictionary(Of String, String))
    Private _PromptVariables As New Dictionary(Of String, String)

#End Region

#Region "Exposed properties"
    Private ReadOnly Property PromptList() As Dictionary(Of String, Dictionary(Of String, String))
        Get
            Return _PromptList
        End Get
    End Property

    Public ReadOnly Property Variables() As Dictionary(Of String, String)
        Get
            Return _PromptVariables
        End Get
    End Property
#End Region

    Public Sub New()
        LoadMessages()

    End Sub

    Private Sub LoadMessages()
        Dim CurrentFileContent = My.Resources.Prompts
        ' Lines are split on CR LF only. Each line needs at least four semicolon fields: the ID, a
        ' second field that is never read, the English text and the French text.
        For Each CurrentFileLine In CurrentFileContent.Split(New String() {vbCrLf}, StringSplitOptions.None)
            Dim TempSplit = CurrentFileLine.Split(";"c)
            ' When an ID is repeated, the first line wins.
            If PromptList.ContainsKey(TempSplit(0)) Then Continue For
            ' An empty ID ends loading, so lines after a blank line are never read.
            If TempSplit(0) = "" Then Exit Sub
            Dim NewMsgDictionnary As New Dictionary(Of String, String)
            NewMsgDictionnary.Add(cstEnglish, TempSplit(2))
            NewMsgDictionnary.Add(cstFrench, TempSplit(3))
            PromptList.Add(TempSplit(0), NewMsgDictionnary)
        Next
    End Sub

    Public Function GetPrompt(ByVal PromptID As String) As String
        ' An unknown ID comes back unchanged, and Variables are left as they were.
        If Not PromptList.ContainsKey(PromptID) Then
            'It's probably an unidentified promptID which must keep the chaine of the original ID...
            Return PromptID
        End If
        ' Session.SoftwareLangage must be one of the two language names loaded above, or the
        ' lookup throws.
        Dim CurrentPrompt As String = PromptList(PromptID)(Session.SoftwareLangage)
        For Each CurrentVariable In Me.Variables
            ' Example: Variables("Count") = "3" turns "[V:Count] items" into "3 items".
            Dim TempKey = cstVariablePrefix & CurrentVariable.Key & "]"
            CurrentPrompt = CurrentPrompt.Replace(TempKey, CurrentVariable.Value)
        Next
        CurrentPrompt = Me.ReplaceSubPrompts(CurrentPrompt)
        Me.Variables.Clear()
        Return CurrentPrompt
    End Function

    ''' <summary>
    ''' Resolves "[P:ID]" markers one at a time. Example: "[P:Save] now" gives StartIndex 0 and
    ''' EndIndex 7, so "[P:Save]" is replaced with GetPrompt("Save"). The marker ends at the first
    ''' "]" after its prefix. A prompt must not reach itself through sub-prompts, or this loop never
    ''' ends.
    ''' </summary>
    Private Function ReplaceSubPrompts(ByVal CurrentPrompt As String) As String
        While True
            If CurrentPrompt.Contains(cstSubPromptPrefix) Then
                Dim StartIndex = CurrentPrompt.IndexOf(cstSubPromptPrefix, 0)
                Dim EndIndex = CurrentPrompt.IndexOf(cstSubPromptSuffix, StartIndex)
                If EndIndex < 0 Then Return CurrentPrompt
                Dim TempToReplace = CurrentPrompt.Substring(StartIndex, EndIndex - StartIndex + 1)
                Dim TempToLookFor = TempToReplace.Substring(cstSubPromptPrefix.Length, TempToReplace.Length - (cstSubPromptPrefix.Length + 1))
                ' The nested GetPrompt clears Variables, so a copy is taken and written back
                ' afterwards. This keeps the values for later markers and for the clearing at the
                ' end of the caller's GetPrompt.
                Dim SavedVariables As New Dictionary(Of String, String)(Me.Variables)
                Dim SubPromptText = GetPrompt(TempToLookFor)
                For Each SavedVariable In SavedVariables
                    Me.Variables(SavedVariable.Key) = SavedVariable.Value
                Next
                CurrentPrompt = CurrentPrompt.Replace(TempToReplace, SubPromptText)
            Else
                Return CurrentPrompt
            End If
        End While
    End Function
End Class

Public Class VeltaNoPromptsNames
    Public Const HomeRibbonTabName = "HomeRibbonTabName"
    Public Const CreateAddRibbonTabName = "CreateAddRibbonTabName"

    Public Const EditRibbonTabSectionName = "EditRibbonTabSectionName"

    Public Const VeltaNoWorkObject_SavePrompt = "VeltaNoWorkObject_SavePrompt"
End Class
