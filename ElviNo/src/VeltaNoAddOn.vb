''' <summary>
''' Abstract base for menu-callable add-ons: subclasses must supply the ribbon template and may
''' override ExecuteFunctionCall, which does nothing by default, while opening and closing a user
''' function call are passed straight to VeltaNoSession.
''' </summary>
Public MustInherit Class VeltaNoAddOn
    Implements VeltaNoInterfaces.IVeltaNoMenuCaller

    Public Overridable Sub ExecuteFunctionCall(RibbonItem As VeltaNoRibbonItem, Optional MultiItems As Boolean = False) Implements VeltaNoInterfaces.IVeltaNoMenuCaller.ExecuteFunctionCall

    End Sub

    Public MustOverride Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate Implements VeltaNoInterfaces.IVeltaNoMenuCaller.GetRibbonTemplate

    ''' <summary>
    ''' The result is whatever VeltaNoSession.SharedInitialiseFunctionCall returns; the add-on
    ''' itself keeps no state about open calls.
    ''' </summary>
    Public Function InitialiseUserFunctionCall(FunctionCall As String, Optional SuspendRefresh As Boolean = False) As Boolean Implements VeltaNoInterfaces.IVeltaNoMenuCaller.InitialiseUserFunctionCall
        Return VeltaNoSession.SharedInitialiseFunctionCall(FunctionCall, SuspendRefresh)
    End Function
    Public Sub CloseUserFunctionCall(FunctionCall As String, Optional ForceRefresh As Boolean = False) Implements VeltaNoInterfaces.IVeltaNoMenuCaller.CloseUserFunctionCall
        VeltaNoSession.SharedCloseFunctionCall(FunctionCall, ForceRefresh)
    End Sub

End Class
