Partial Public MustInherit Class VeltaNoGraphicalObject

    ''' <summary>Value of the "Allow rotate" setting, valid while _AllowRotateCashed is True.</summary>
    Private _CashedAllowRotate As Boolean
    ''' <summary>The construction points among the children; Nothing until listed.</summary>
    Private _CashedConstructionPoints As VeltaNoDictionary

End Class
