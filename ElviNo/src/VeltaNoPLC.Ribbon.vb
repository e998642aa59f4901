''' <summary>
''' The ribbon items of a PLC: adding its DI, DO, AI and AO modules, which ExecuteFunctionCall
''' handles.
''' </summary>
Partial Public Class VeltaNoPLC

    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        Dim ModulesSection As VeltaNoRibbonTabSection = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add").GetOrCreateSection("PLC modules", "")
        ' Each pair holds a function call constant and its button text, and the constant is passed
        ' twice below, once as the item's name and once as the call to run.
        For Each FunctionCall As String() In {New String() {cstAddDIModule, "Add DI module"}, New String() {cstAddDOModule, "Add DO module"}, New String() {cstAddAIModule, "Add AI module"}, New String() {cstAddAOModule, "Add AO module"}}
            ModulesSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, FunctionCall(0), VeltaNoRibbonItem.Sizes.Large, FunctionCall(1), Me, FunctionCall(0), False, False, Nothing, False, "")
        Next
        ' The base template gets the template only after the PLC modules section is filled, so
        ' both sets of items end up in the one template returned.
        Return MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
    End Function

End Class
