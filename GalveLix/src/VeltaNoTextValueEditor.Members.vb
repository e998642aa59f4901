''' <summary>
''' Members the editor uses without declaring them.
''' </summary>
Partial Public Class VeltaNoTextValueEditor

    ''' <summary>
    ''' The running session, which the editor calls Session.
    ''' </summary>
    Private ReadOnly Property Session As VeltaNoSession
        Get
            Return VeltaNoGlobalStuff.Session
        End Get
    End Property

End Class
