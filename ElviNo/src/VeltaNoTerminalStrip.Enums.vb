Partial Public Class VeltaNoTerminalStrip

    ''' <summary>
    ''' The two sides of a terminal strip. SideA and SideB are other names of A and B.
    ''' </summary>
    Public Enum Sides
        A = 0
        B = 1
        SideA = A
        SideB = B
    End Enum

    ''' <summary>
    ''' How stacked terminals are numbered: one after the other, or split over the levels.
    ''' </summary>
    Public Enum TerminalStackingMethods
        Sequential
        Split
    End Enum

End Class
