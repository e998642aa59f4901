Partial Public Class VeltaNoCable

    ''' <summary>
    ''' How the wires of a cable are told apart ("Wire numbering type" property).
    ''' </summary>
    Public Enum WireNumberingTypes
        Colors
        Numbers
    End Enum

End Class
