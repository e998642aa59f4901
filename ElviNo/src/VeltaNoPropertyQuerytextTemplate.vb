''' <summary>
''' A text template that shows a property of the element it is placed on: its value is a single
''' query ("&lt;r:Query&gt;"), evaluated by the text object created from the template, so the text
''' follows the property (a pin name, a title block attribute...). The editor and the title block
''' use the first template of this kind of a class to show that property.
''' </summary>
Public Class VeltaNoPropertyQuerytextTemplate
    Inherits VeltaNoTextTemplate

    Private Const cstQueryStart As String = "<r:"
    Private Const cstQueryEnd As String = ">"

    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' A template of ParentClass showing the result of PropertyQuery (e.g. "GetWorkObject.Pin
    ''' name"); without a query the value stays the name, as for any template.
    ''' </summary>
    Sub New(ByVal ParentClass As VeltaNoClass, Optional ByVal Name As String = "", Optional ByVal PropertyQuery As String = "", Optional ByVal ClassName As String = "Text template")
        MyBase.New(ParentClass, Name, ClassName)
        If CreationError Then Exit Sub
        If PropertyQuery.Trim <> "" Then Me.PropertyQuery = PropertyQuery
    End Sub

    ''' <summary>
    ''' The query shown by the template, without its "&lt;r:" and "&gt;" delimiters; "" when the
    ''' value holds no query. Setting it replaces the whole value by that query.
    ''' </summary>
    Public Property PropertyQuery As String
        Get
            Dim RawValue As String = Value(False)
            If RawValue Is Nothing Then Return ""
            Dim StartPosition As Integer = RawValue.IndexOf(cstQueryStart)
            If StartPosition = -1 Then Return ""
            Dim EndPosition As Integer = RawValue.LastIndexOf(cstQueryEnd)
            If EndPosition <= StartPosition + cstQueryStart.Length - 1 Then Return ""
            Return RawValue.Substring(StartPosition + cstQueryStart.Length, EndPosition - StartPosition - cstQueryStart.Length)
        End Get
        Set(ByVal Query As String)
            Value = cstQueryStart & Query.Trim & cstQueryEnd
        End Set
    End Property

    ''' <summary>
    ''' Creates the text on ParentGraphicalElement like any template, then drops its cached value so
    ''' the query is evaluated from its new place rather than from the template.
    ''' </summary>
    Public Overrides Function GetTextObject(ByVal ParentGraphicalElement As VeltaNoGraphicalElement) As VeltaNoTextObject
        Dim TextObject As VeltaNoTextObject = MyBase.GetTextObject(ParentGraphicalElement)
        If TextObject IsNot Nothing Then TextObject.ResetCashedValues(False)
        Return TextObject
    End Function

End Class
