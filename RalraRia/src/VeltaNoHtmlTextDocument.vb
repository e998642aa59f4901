''' <summary>
''' The reply's HTML read as text, where the WebBrowser can't parse a page (under Mono its Document
''' stays Nothing). It offers the members the licence answers are read with: the tags of a name and
''' their attributes.
''' </summary>
Public Class VeltaNoHtmlTextDocument
    Private ReadOnly _Html As String

    Public Sub New(ByVal Html As String)
        _Html = If(Html, "")
    End Sub

    Public Function GetElementsByTagName(ByVal TagName As String) As List(Of VeltaNoHtmlTextElement)
        Dim Elements As New List(Of VeltaNoHtmlTextElement)
        For Each TagMatch As Match In Regex.Matches(_Html, "<" & TagName & "\b[^>]*>", RegexOptions.IgnoreCase)
            Elements.Add(New VeltaNoHtmlTextElement(TagMatch.Value))
        Next
        Return Elements
    End Function
End Class

Public Class VeltaNoHtmlTextElement
    Private ReadOnly _Attributes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property OuterHtml As String

    Public Sub New(ByVal Tag As String)
        OuterHtml = Tag
        For Each AttributeMatch As Match In Regex.Matches(Tag, "([\w\-:]+)\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s""'>]+))")
            Dim Value As String = AttributeMatch.Groups(2).Value & AttributeMatch.Groups(3).Value & AttributeMatch.Groups(4).Value
            _Attributes(AttributeMatch.Groups(1).Value) = Net.WebUtility.HtmlDecode(Value)
        Next
    End Sub

    ''' <summary>The attribute's value, "" when the tag has none (as HtmlElement.GetAttribute).</summary>
    Public Function GetAttribute(ByVal AttributeName As String) As String
        Dim Value As String = ""
        _Attributes.TryGetValue(AttributeName, Value)
        Return If(Value, "")
    End Function
End Class
