''' <summary>
''' The add-on of VeltaNo Electrical (RenvaRen), set on the session when the editor opens. While a
''' session has an add-on its objects may be edited (VeltaNoOption.IsObjectEditableForUser); without
''' one they are all read-only. It adds no ribbon items of its own: the template it is handed is
''' filled by the forms and objects that ask for it, and comes back as it is.
''' </summary>
Public Class AddOn
    Inherits ElviNo.VeltaNoAddOn

    ''' <summary>
    ''' As every IVeltaNoMenuCaller does: with no template passed, a new one is made.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As ElviNo.VeltaNoMenuAndRibbonTemplate = Nothing) As ElviNo.VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New ElviNo.VeltaNoMenuAndRibbonTemplate
        Return UIMenuAndRibbonTemplate
    End Function

End Class
