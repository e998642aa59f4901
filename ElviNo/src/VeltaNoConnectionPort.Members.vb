Partial Public Class VeltaNoConnectionPort

    ''' <summary>
    ''' The number a connector pin facing this port takes: the number of the port's own connector
    ''' pin when it has one, otherwise the port's label (the terminal or device port number).
    ''' </summary>
    Public ReadOnly Property Number As String
        Get
            If ParentConnectorPin IsNot Nothing Then Return ParentConnectorPin.Number
            Return Label
        End Get
    End Property

End Class
