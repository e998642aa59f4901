' Nests the BorderDirections enum, whose four members take the values 0 to 3 in their declared
' order.
Partial Public Class VeltaNoLayoutInstance

    Public Enum BorderDirections
        Up
        Down
        Left
        Right
    End Enum

End Class
