' Holds the content and layout of a message shown to the user, built either by parsing a
' semicolon-separated definition line or from literal text with WinForms button and icon choices.
' The line constructor fills the ID, prompt reference, buttons, default response, got-it flag,
' icon and width from fixed field positions, while the other two take literal text and set width
' "500". GetText then prefers literal text over a prompt looked up through PromptID. GotItClicked
' is the only settable property, for callers to record the user's action.
Option Explicit On
Option Strict On

Imports System.Windows.Forms
Public Class VeltaNoMessage

#Region "members"
    Private _ID As String
    Private _PromptID As String = ""
    Private _Buttons As New List(Of String)
    Private _DefaultResponse As String
    Private _GotIt As Boolean = False
    Private _GotItClicked As Boolean
    Private _IconName As String = ""
    ''' <summary>
    ''' Width is kept as text; "500" is also the fallback when the definition line leaves the width
    ''' field blank.
    ''' </summary>
    Private _Width As String = "500"
    Private _MessageText As String = ""
#End Region
#Region "Properties"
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
    Public ReadOnly Property GotIt As Boolean
        Get
            Return _GotIt
        End Get
    End Property

    Public Property GotItClicked As Boolean
        Set(value As Boolean)
            _GotItClicked = value
        End Set
        Get
            Return _GotItClicked
        End Get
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
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Needs at least seven ";"-separated fields: ID, prompt ID, comma-separated captions, default
    ''' response, got-it flag, icon name and width; fewer raise IndexOutOfRangeException. Example:
    ''' "A;B;Yes,No;No;x;Icon;" gives buttons Yes and No, default No, width "500".
    ''' </summary>
    Public Sub New(ByVal MessageIDLine As String)
        Dim TraficInformation As String() = MessageIDLine.Split(CChar(";"))
        _ID = TraficInformation(0)
        _PromptID = TraficInformation(1)
        ' A blank caption field leaves Buttons empty; captions are not trimmed, so "Yes, No"
        ' yields " No".
        If TraficInformation(2).Trim = "" Then
        Else
            Dim CurrentButtons As String() = TraficInformation(2).Split(CChar(","))
            For i As Integer = 0 To CurrentButtons.GetUpperBound(0)
                Buttons.Add(CurrentButtons(i))
            Next
        End If
        _DefaultResponse = TraficInformation(3)
        _GotIt = GetGotIt(TraficInformation(4))
        _IconName = TraficInformation(5)
        _Width = GetMessageWidth(TraficInformation(6))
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
        ' The default response is the first caption, e.g. "Yes" for YesNoCancel; any other button
        ' enum value falls to a single OK.
        _DefaultResponse = Me.Buttons(0)
        ' Icon values not listed, such as None, leave IconName as "".
        Select Case Icon
            Case MessageBoxIcon.Stop, MessageBoxIcon.Warning
                _IconName = "ExclamationIconSmall"
            Case MessageBoxIcon.Information
                _IconName = "InformationIconSmall"
            Case MessageBoxIcon.Question
                _IconName = "QuestionIconSmall"
        End Select
        _Width = "500"
        _MessageText = MessageText
    End Sub
    Public Sub New(ByVal MessageText As String, ByVal Buttons As List(Of String), ByVal Icon As MessageBoxIcon)
        Select Case Icon
            Case MessageBoxIcon.Stop, MessageBoxIcon.Warning
                _IconName = "ExclamationIconSmall"
            Case MessageBoxIcon.Information
                _IconName = "InformationIconSmall"
            Case MessageBoxIcon.Question
                _IconName = "QuestionIconSmall"
        End Select
        ' The caller's list is stored by reference, and DefaultResponse stays Nothing in this
        ' constructor.
        _Buttons = Buttons
        _Width = "500"
        _MessageText = MessageText
    End Sub
#End Region

#Region "Methods"
    Private Function GetGotIt(ByVal GotItMessageElement As String) As Boolean
        ' The field is trimmed and upper-cased before comparison; anything not equal to the
        ' constant gives False.
        Dim MessageText As String = GotItMessageElement.Trim.ToUpper
        Select Case MessageText
            Case VeltaNoObject.cstVeltaNoTRUE
                Return True
            Case Else
                Return False
        End Select
    End Function
    Private Function GetMessageWidth(ByVal MessageWidthElement As String) As String
        ' Only a blank or whitespace width falls back to "500"; any other value is returned
        ' untrimmed and unchecked.
        If MessageWidthElement.Trim = "" Then Return "500"
        Return MessageWidthElement
    End Function
    Public Function GetText() As String
        ' The first true case wins, so literal text overrides PromptID; with both blank the result
        ' is "".
        Select Case True
            Case MessageText.Trim <> ""
                Return MessageText
            Case PromptID.Trim <> ""
                Return VeltaNoGlobalStuff.Session.Prompts.GetPrompt(PromptID)
            Case Else
                Return ""
        End Select
    End Function
#End Region


End Class
