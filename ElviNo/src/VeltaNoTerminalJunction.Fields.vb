Partial Public Class VeltaNoTerminalJunction

    ''' <summary>Displayed index of the junction; Nothing until computed.</summary>
    Private _CashedJunctionIndex As String

    ''' <summary>The displayed index of the junction, as JunctionIndex.</summary>
    Public Function Index() As String
        Return JunctionIndex
    End Function

End Class
