''' <summary>
''' Members the row's pieces use without declaring them.
''' </summary>
Partial Public Class VeltaNoGridRow

    ''' <summary>
    ''' The running session, which the row's pieces call Session.
    ''' </summary>
    Private ReadOnly Property Session As VeltaNoSession
        Get
            Return VeltaNoGlobalStuff.Session
        End Get
    End Property

End Class
