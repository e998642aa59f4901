''' <summary>
''' Names of the ribbon tabs and sections the editor builds in GetRibbonTemplate. They are the
''' names the kernel and the other forms give the same tabs and sections, so that their items
''' land together.
''' </summary>
Partial Public Class VeltaNoEditorForm

    Private Const TabHome As String = "Home"
    Private Const TabDrawing As String = "Drawing"
    Private Const TabTerminalStripTools As String = "Terminal strip tools"
    Private Const TabPrint As String = "Print"

    Private Const SectionOpenView As String = "OpenView"
    Private Const SectionSelectMode As String = "Selection"
    Private Const SectionSnap As String = "Snap"
    Private Const SectionDisplaySettings As String = "Display settings"
    Private Const SectionDrawingObjects As String = "Drawing objects"
    Private Const SectionEditions As String = "Edition"
    Private Const SectionConnectionPointsTools As String = "Connection points Tools"

End Class
