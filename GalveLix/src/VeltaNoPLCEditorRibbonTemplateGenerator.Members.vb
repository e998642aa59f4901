''' <summary>
''' The field behind CurrentEditor, set by the constructor.
''' </summary>
Partial Public Class VeltaNoPLCEditorRibbonTemplateGenerator

    Private _CurrentEditor As VeltaNoEditorForm

End Class
