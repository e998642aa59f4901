''' <summary>
''' The library editor is also a kernel IVeltaNoControl: its FreezeControlDrawing,
''' ThawControlDrawing, Invalidate and ParentVeltaNoUI name that interface.
''' </summary>
Partial Public Class VeltaNoLibraryEditor
    Implements IVeltaNoControl
End Class
