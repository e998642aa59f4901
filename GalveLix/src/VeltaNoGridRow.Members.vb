''' <summary>
''' Members the row's pieces use without declaring them. A row is selected, hit-tested and drawn
''' as a UI item (its pieces implement IVeltaNoUIItem members and hand the row on as one).
''' </summary>
Partial Public Class VeltaNoGridRow
    Implements IVeltaNoUIItem

    ''' <summary>
    ''' The running session, which the row's pieces call Session.
    ''' </summary>
    Private ReadOnly Property Session As VeltaNoSession
        Get
            Return VeltaNoGlobalStuff.Session
        End Get
    End Property

End Class
