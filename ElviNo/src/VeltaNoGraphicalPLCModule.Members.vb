Partial Public Class VeltaNoGraphicalPLCModule

    ''' <summary>
    ''' The PLC module this symbol represents: its represented work object when that is a PLC module,
    ''' Nothing otherwise (not linked yet, or a coupler or other work object).
    ''' </summary>
    Public ReadOnly Property RepresentedPLCModule As VeltaNoPLCModule
        Get
            Return TryCast(RepresentedWorkObject, VeltaNoPLCModule)
        End Get
    End Property

End Class
