Partial Public Class VeltaNoSetting

    ''' <summary>
    ''' Whether an object may be pasted on another, as CanPasteOn answers it: Yes is Allow, No is
    ''' Disallow.
    ''' </summary>
    Public Enum PasteCompatibility
        Yes = AllowAsChildStatuses.Allow
        No = AllowAsChildStatuses.Disallow
    End Enum

End Class
