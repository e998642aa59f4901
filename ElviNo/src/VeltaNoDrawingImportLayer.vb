' Presents one DXF layer of an imported drawing as a system, read-only child of a
' VeltaNoDrawingImport. Its label is the layer's name, and its checkbox mirrors the layer's
' Enabled flag. Clicking toggles that flag on the DXF layer itself, then raises the value-changed
' event, which this class extends to refresh the active UI. Its ribbon template hides the
' Catalogue tools tab and several Home sections.
Imports WW.Cad.Model
Public Class VeltaNoDrawingImportLayer
    Inherits VeltaNoObject

    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ParentDrawingImport As VeltaNoDrawingImport, Layer As Tables.DxfLayer)

        ' The two True arguments mark the layer as a system, read-only object; unlike the other
        ' constructors, this one raises no child-added event.
        MyBase.New(ParentDrawingImport, True, True)

        _Layer = Layer

    End Sub


    Private _Layer As Tables.DxfLayer
    Private ReadOnly Property Layer As Tables.DxfLayer
        Get
            Return _Layer
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get

            ' If reading the name throws, for example when no layer was given, the generic "Layer"
            ' is shown instead.
            Try
                Return Layer.Name
            Catch ex As Exception
                Return "Layer"
            End Try


        End Get
    End Property

    Overrides Function CheckBoxValue() As ElviNo.VeltaNoObject.CheckBoxValues

        Select Case Layer.Enabled
            Case True
                Return CheckBoxValues.CheckBoxCheckedGreen
            Case Else
                Return CheckBoxValues.CheckBoxUnchecked
        End Select

    End Function

    Overrides ReadOnly Property IconName As String
        Get
            Return "LayerSmall"
        End Get
    End Property

    Overrides Sub CheckBoxClicked()
        ' The flag is changed on the DXF layer object itself, so CheckBoxValue reflects it at
        ' once; the event call then refreshes the active UI.
        Layer.Enabled = Not Layer.Enabled
        Me.RaiseEvent_ObjectValueChanged()
    End Sub

    Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate

        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        End If

        'Remove the catalogue tools tab and some sections of the Home tab.
        Dim CatalogueToolsTab = UIMenuAndRibbonTemplate.GetRibbonTabByName("Catalogue tools", False)
        If CatalogueToolsTab IsNot Nothing Then
            UIMenuAndRibbonTemplate.Tabs.Remove(CatalogueToolsTab)
        End If
        Dim HomeTab = UIMenuAndRibbonTemplate.GetRibbonTabByName("Home", False)
        If HomeTab IsNot Nothing Then
            'Remove the display section.
            Dim DisplaySection = HomeTab.GetSectionByName("Display")
            If DisplaySection IsNot Nothing Then
                HomeTab.Sections.Remove(DisplaySection)
            End If
            Dim OpenViewSection = HomeTab.GetSectionByName("OpenView")
            If OpenViewSection IsNot Nothing Then
                HomeTab.Sections.Remove(OpenViewSection)
            End If
            Dim UndoRedoSection = HomeTab.GetSectionByName("Undo/Redo")
            If UndoRedoSection IsNot Nothing Then
                HomeTab.Sections.Remove(UndoRedoSection)
            End If
            ' Tabs and sections are removed only when found, and Home becomes the active tab only
            ' when it exists, so a template without them comes back unchanged.
            UIMenuAndRibbonTemplate.ActiveTab = HomeTab
        End If

        Return UIMenuAndRibbonTemplate

    End Function

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As IVeltaNoValueHolder = Nothing)
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
        ' The refresh is skipped when no UI is active.
        If Session.ActiveUI IsNot Nothing Then
            Session.ActiveUI.Refresh()
        End If
    End Sub

End Class
