' Nests an enum with two configuration change kinds: Activate and Deactivate.
Partial Public Class VeltaNoConfigurationChangeThreadingProcess

    Public Enum ConfigurationChangeTypes
        Activate
        Deactivate
    End Enum

End Class
