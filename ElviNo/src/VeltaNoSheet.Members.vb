Partial Public Class VeltaNoSheet

    ''' <summary>
    ''' The sheet as text, e.g. for the name of an exported file: its displayed label, prefixed with
    ''' the folder label when UseExtendedLabel is True ("F1/12").
    ''' </summary>
    Public Function GetString(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Return DisplayedLabel(UseExtendedLabel)
    End Function

End Class
