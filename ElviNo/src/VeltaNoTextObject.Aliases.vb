''' <summary>
''' Names under which callers read the outline and the position of a text.
''' </summary>
Partial Public Class VeltaNoTextObject

    ''' <summary>
    ''' Indexing a text with (ListItemCash, ShowEmptyAttributesNames) gives its outline, as
    ''' TextGraphicsPath; with a root element it still gives the displayed position.
    ''' </summary>
    Default Public Overloads ReadOnly Property DisplayedPosition(ByVal ListItemCash As Boolean, ByVal ShowEmptyAttributesNames As Boolean) As Drawing2D.GraphicsPath
        Get
            Return TextGraphicsPath(ListItemCash, ShowEmptyAttributesNames)
        End Get
    End Property

    ''' <summary>The outline of the text, as TextGraphicsPath.</summary>
    Public ReadOnly Property GeneratedGraphicsPath(Optional ByVal ListItemCash As Boolean = False, Optional ByVal ShowEmptyAttributesNames As Boolean = False) As Drawing2D.GraphicsPath
        Get
            Return TextGraphicsPath(ListItemCash, ShowEmptyAttributesNames)
        End Get
    End Property

    ''' <summary>Position of the text's construction point in the coordinates of RootGraphicalElement.</summary>
    Public ReadOnly Property ConstructionPoint(ByVal RootGraphicalElement As VeltaNoGraphicalElement, Optional ByVal NoRotation As Boolean = False, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0) As Point
        Get
            Return DisplayedPosition(RootGraphicalElement, NoRotation, ConsiderScale, SourceAngle)
        End Get
    End Property

    ''' <summary>
    ''' The short form of a numbered value (sheet, row or column number): the leading zeros are
    ''' removed ("007" gives "7"); a value made only of zeros keeps its last one ("00" gives "0").
    ''' </summary>
    Public Shared Function RemoveLeadingCharacter(ByVal SourceString As String) As String
        If String.IsNullOrEmpty(SourceString) Then Return SourceString
        Dim Result As String = RemoveLeadingCharacter(SourceString, "0"c)
        If Result.Length = 0 Then Return "0"
        Return Result
    End Function

End Class
