Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

''' <summary>
''' The view members every form overrides: the base works on the form's main view, opening a
''' view is left to each form (the editor opens tabs, the explorer hands on to its caller).
''' </summary>
Partial Public Class VeltaNoForm

    ''' <summary>
    ''' Zooms the main view to its content and closes the "Zoom all" call.
    ''' </summary>
    Protected Overridable Sub ZoomAll() Implements IVeltaNoUI.ZoomAll
        If MainView IsNot Nothing Then MainView.GraphicalDisplayZoomAll(True)
        VeltaNoGlobalStuff.Session.CloseUserFunctionCall("Zoom all")
    End Sub

    ''' <summary>
    ''' The next two clicks in the main view's display give the zoom window.
    ''' </summary>
    Protected Overridable Sub ZoomWindow(ByVal RibbonItem As VeltaNoRibbonItem)
        If MainView IsNot Nothing Then MainView.GraphicalDisplay.SetZoomWindow(RibbonItem)
    End Sub

    Protected Overridable Sub InvalidateViews() Implements IVeltaNoUI.InvalidateViews
        If MainView IsNot Nothing Then MainView.Invalidate()
    End Sub

    Public MustOverride Function OpenView(ByVal SourceObject As VeltaNoObject, Optional ByVal ApplyFullZoom As Boolean = False, Optional ByVal SkipRootSelection As Boolean = False) As IVeltaNoView Implements IVeltaNoUI.OpenView

    Public MustOverride Function OpenView(ByVal SourceGraphicalElement As VeltaNoGraphicalElement) As IVeltaNoView Implements IVeltaNoUI.OpenView

    Public MustOverride Function OpenView(ByVal FullFilePath As String) As IVeltaNoView Implements IVeltaNoUI.OpenView

    ''' <summary>
    ''' Closing the main view closes the form; other views are left to the form that holds them.
    ''' </summary>
    Public Overridable Sub CloseView(ByVal CurrentView As VeltaNoView)
        If CurrentView Is MainView Then Close()
    End Sub

    ''' <summary>
    ''' The main view's tree gets its width plus a 20-pixel margin, at least 200.
    ''' </summary>
    Public Overridable Sub SizeMainViewWidthAccordingToTreeView(ByVal TreeView As VeltaNoTreeView)
        If MainView Is Nothing OrElse TreeView.GetView IsNot MainView Then Exit Sub
        MainView.SplitterDistance = Math.Max(TreeView.Width + 20, 200)
    End Sub

End Class
