Partial Public Class VeltaNoTerminalStripListHeader

    ''' <summary>The property definition of the header's class named Name (inherited ones included).</summary>
    Private ReadOnly Property PropertyDefinition(ByVal Name As String) As VeltaNoPropertyDefinition
        Get
            Return [Class].GetPropertyDefinitionByName(Name, True)
        End Get
    End Property

End Class
