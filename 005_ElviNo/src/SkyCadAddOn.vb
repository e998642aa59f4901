''' <summary>
''' Base for add-ons, where subclasses supply the ribbon template and may override
''' ExecuteFunctionCall.
''' </summary>
Public MustInherit Class SkyCadAddOn
    Implements SkyCadInterfaces.ISkyCadMenuCaller

    ''' <summary>
    ''' The default does nothing.
    ''' </summary>
    Public Overridable Sub ExecuteFunctionCall(RibbonItem As SkyCadRibbonItem, Optional MultiItems As Boolean = False) Implements SkyCadInterfaces.ISkyCadMenuCaller.ExecuteFunctionCall

    End Sub

    Public MustOverride Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As SkyCadMenuAndRibbonTemplate = Nothing) As SkyCadMenuAndRibbonTemplate Implements SkyCadInterfaces.ISkyCadMenuCaller.GetRibbonTemplate

    ''' <summary>
    ''' Delegates to the shared session handler and returns its result.
    ''' </summary>
    Public Function InitialiseUserFunctionCall(FunctionCall As String, Optional SuspendRefresh As Boolean = False) As Boolean Implements SkyCadInterfaces.ISkyCadMenuCaller.InitialiseUserFunctionCall
        Return SkyCadSession.SharedInitialiseFunctionCall(FunctionCall, SuspendRefresh)
    End Function
    Public Sub CloseUserFunctionCall(FunctionCall As String, Optional ForceRefresh As Boolean = False) Implements SkyCadInterfaces.ISkyCadMenuCaller.CloseUserFunctionCall
        SkyCadSession.SharedCloseFunctionCall(FunctionCall, False)
    End Sub

End Class
