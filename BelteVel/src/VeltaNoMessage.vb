''' <summary>
''' Holds one message for VeltaNoMessageBox: IDs, button captions, default response, icon name,
''' width as a string, and text. The line constructor splits on semicolons: 0 is the ID, 1 the
''' prompt ID, 2 the comma-separated captions, 3 the default, 5 the icon, 6 the width (blank gives
''' "500"). It reads no text, and fewer than seven elements throw IndexOutOfRangeException. So
''' "A;B;Yes,No;Yes;;Q;" gives captions Yes and No. The other constructors either map
''' MessageBoxButtons to captions with the first as default, or keep the caller's list itself with
''' no default. Error maps to the exclamation name, and other unlisted icons leave it empty.
''' </summary>
Public Class VeltaNoMessage

    Private _ID As String
    Private _PromptID As String = ""
    Private _Buttons As New List(Of String)
    Private _DefaultResponse As String
    Private _GotItClicked As Boolean
    Private _IconName As String = ""
    Private _Width As String = "500"
    Private _MessageText As String = ""

    Public Sub New(ByVal MessageIDLine As String)
        Dim MessageElements() As String
        MessageElements = MessageIDLine.Split(New Char() {";"c})
        _ID = MessageElements(0)
        _PromptID = MessageElements(1)
        If MessageElements(2).Trim <> "" Then
            Dim ButtonPrompts() As String = MessageElements(2).Split(New Char() {","c})
            For ButtonIndex = 0 To ButtonPrompts.GetUpperBound(0)
                Buttons.Add(ButtonPrompts(ButtonIndex))
            Next
        End If
        _DefaultResponse = MessageElements(3)
        _IconName = MessageElements(5)
        _Width = GetMessageWidth(MessageElements(6))
    End Sub

    Public Sub New(ByVal MessageText As String, ByVal Buttons As MessageBoxButtons, ByVal Icon As MessageBoxIcon)
        Select Case Buttons

            Case MessageBoxButtons.OKCancel
                Me.Buttons.Add("OK")
                Me.Buttons.Add("Cancel")
            Case MessageBoxButtons.YesNo
                Me.Buttons.Add("Yes")
                Me.Buttons.Add("No")
            Case MessageBoxButtons.YesNoCancel
                Me.Buttons.Add("Yes")
                Me.Buttons.Add("No")
                Me.Buttons.Add("Cancel")
            Case Else
                Me.Buttons.Add("OK")
        End Select
        _DefaultResponse = Me.Buttons(0)

        Select Case Icon
            Case MessageBoxIcon.Exclamation, MessageBoxIcon.Error
                _IconName = VeltaNoMessageBox.MessageBoxIconNames.Exclamation
            Case MessageBoxIcon.Information
                _IconName = VeltaNoMessageBox.MessageBoxIconNames.Information
            Case MessageBoxIcon.Question
                _IconName = VeltaNoMessageBox.MessageBoxIconNames.Question
        End Select
        _Width = "500"
        _MessageText = MessageText
    End Sub

    Public Sub New(ByVal MessageText As String, ByVal Buttons As List(Of String), ByVal Icon As MessageBoxIcon)

        Select Case Icon
            Case MessageBoxIcon.Exclamation, MessageBoxIcon.Error
                _IconName = VeltaNoMessageBox.MessageBoxIconNames.Exclamation
            Case MessageBoxIcon.Information
                _IconName = VeltaNoMessageBox.MessageBoxIconNames.Information
            Case MessageBoxIcon.Question
                _IconName = VeltaNoMessageBox.MessageBoxIconNames.Question
        End Select
        _Buttons = Buttons
        _Width = "500"
        _MessageText = MessageText

    End Sub

    Public ReadOnly Property ID As String
        Get
            Return _ID
        End Get
    End Property

    Public ReadOnly Property PromptID As String
        Get
            Return _PromptID
        End Get
    End Property

    Public ReadOnly Property Buttons As List(Of String)
        Get
            Return _Buttons
        End Get
    End Property

    Public ReadOnly Property DefaultResponse As String
        Get
            Return _DefaultResponse
        End Get
    End Property

    Public Property GotItClicked As Boolean
        Get
            Return _GotItClicked
        End Get
        Set(value As Boolean)
            _GotItClicked = value
        End Set
    End Property

    Public ReadOnly Property IconName As String
        Get
            Return _IconName
        End Get
    End Property

    Public ReadOnly Property Width As String
        Get
            Return _Width
        End Get
    End Property

    Public ReadOnly Property MessageText As String
        Get
            Return _MessageText
        End Get
    End Property

    Private Function GetMessageWidth(ByVal MessageWidthElement As String) As String
        If MessageWidthElement.Trim <> "" Then
            Return MessageWidthElement
        Else
            Return "500"
        End If
    End Function

    Public Function GetText() As String
        Return MessageText
    End Function

End Class
