' Loads a DWG or DXF drawing from a file path into a DxfModel and exposes the drawing's layers as
' child VeltaNoDrawingImportLayer objects. The constructor runs a fixed chain of checks: the file
' exists, its type is known, the read succeeds and a model is present. The first failure sets
' _CreationError and stops construction, so layers are only created for a model that was read.
' Import options for units and colour are settings defined in DefineSystemSettings and read back
' through DrawingUnits, ForceDrawingColor and ForcedDrawingColor. Each of these falls back to a
' fixed value when the stored text is unusable. The GETLAYERS query returns the layer children
' found among Children.
Imports System.Drawing
Imports System.IO
Imports WW.Cad.IO
Imports WW.Cad.Model


Public Class VeltaNoDrawingImport
    Inherits VeltaNoObject
#Region "Properties"

    Private ReadOnly Property DrawingFilePath() As String
        Get
            Return Me._DrawingFilePath
        End Get
    End Property
    Private _DrawingFilePath As String

    Public ReadOnly Property Model() As DxfModel
        Get
            Return Me._Model
        End Get
    End Property
    ''' <summary>
    ''' Stays Nothing when the file is missing, its type is undefined or reading fails, so callers
    ''' must check CreationError or Model before using it.
    ''' </summary>
    Private _Model As DxfModel = Nothing

#End Region

#Region "Construction"

    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(Parent As VeltaNoObject, DrawingFilePath As String)
        MyBase.New(Parent, True, True)

        Me._DrawingFilePath = DrawingFilePath

        ' Each failed check sets _CreationError and returns at once; only a read exception also
        ' shows a message to the user.
        If Not File.Exists(Me.DrawingFilePath) Then
            Me._CreationError = True
            Return
        End If

        Dim DrawingImportType As VeltaNoDWGTools.ExportTypes = VeltaNoDWGTools.GetImportType(Me.DrawingFilePath)

        If DrawingImportType = VeltaNoDWGTools.ExportTypes.Undefined Then
            Me._CreationError = True
            Return
        End If

        Try
            ' Only DWG and DXF are read; any other defined type leaves _Model as Nothing, which
            ' the check below turns into a creation error.
            Select Case DrawingImportType
                Case VeltaNoDWGTools.ExportTypes.DWG
                    Me._Model = DwgReader.Read(Me.DrawingFilePath)
                Case VeltaNoDWGTools.ExportTypes.DXF
                    Me._Model = DxfReader.Read(Me.DrawingFilePath)
            End Select
        Catch ex As Exception
            ' Any exception from either reader is reported with the file path and becomes a
            ' creation error instead of leaving the constructor.
            Session.ShowMessage("Error attempting to read the file <strong>" & Me.DrawingFilePath & "</strong>.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me._CreationError = True
            Return
        End Try

        If Me.Model Is Nothing Then
            Me._CreationError = True
            Return
        End If

        ' Also honours a CreationError that was set before this point, so InitialiseLayers runs
        ' only when no error flag is set.
        If Me.CreationError = True Then Return

        Me.InitialiseLayers()

    End Sub

    Private Sub InitialiseLayers()
        Try
            ' Each DxfModel layer gets a VeltaNoDrawingImportLayer built with this object as
            ' parent; the instance is not kept here, and Childrenlayers later finds these layers
            ' by scanning Children. An exception ends the loop silently and leaves the layers
            ' created so far in place.
            For Each Layer In Me.Model.Layers
                Dim DrawingImportlayer As New VeltaNoDrawingImportLayer(Me, Layer)
            Next
        Catch ex As Exception
        End Try
    End Sub

#End Region

    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()
        ' The unit list is CRLF-separated and defaults to the session's last used import units;
        ' DrawingUnits validates whatever value ends up stored.
        Me.AddSetting("Drawing units", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, "mm" & vbCrLf & "cm" & vbCrLf & "m" & vbCrLf & "in", Session.LastDrawingImportUnitsUsed, False, True, True)
        Me.AddSetting("Force drawing color", VeltaNoSetting.Types.Boolean, VeltaNoObject.cstVeltaNoTRUE, False, True, False)
        ' The default colour is stored as the decimal ARGB integer text that ForcedDrawingColor
        ' converts back with Color.FromArgb.
        Me.AddSetting("Forced drawing color", VeltaNoSetting.Types.Color, Session.LastDrawingImportColorUsed.ToArgb.ToString, False, True)
    End Sub

    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Try
                ' Shows only the file name, e.g. "plans\site.dwg" gives "site.dwg"; the fixed
                ' label covers a path that GetFileName rejects.
                Return Path.GetFileName(Me.DrawingFilePath)
            Catch ex As Exception
                Return "Drawing import"
            End Try

        End Get
    End Property

    Private ReadOnly Property Childrenlayers As VeltaNoDictionary
        Get
            ' Built on first read by keeping only the children that cast to
            ' VeltaNoDrawingImportLayer; later reads return the same dictionary without
            ' rescanning.
            If Me._CashedChildrenLayers Is Nothing Then
                Me._CashedChildrenLayers = New VeltaNoDictionary
                For Each Child As VeltaNoObject In Me.Children.List
                    Dim CurrentChildLayer As VeltaNoDrawingImportLayer = TryCast(Child, VeltaNoDrawingImportLayer)
                    If CurrentChildLayer Is Nothing = False Then
                        Me._CashedChildrenLayers.Add(CurrentChildLayer, "")
                    End If
                Next
            End If
            Return Me._CashedChildrenLayers
        End Get
    End Property
    Private _CashedChildrenLayers As VeltaNoDictionary

    Public Overrides ReadOnly Property IconName As String
        Get
            Return "GraphicalObjectsSmall"
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultQuery As VeltaNoExplorerQuery
        Get
            Try
                ' Any failure of the "Layers" lookup yields Nothing rather than an exception.
                Return Me.ExplorerQueries()("Layers")
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property DrawingUnits As String
        Get
            Try
                Dim CurrentUnits As String = Me.GetSettingByName("Drawing units")(True)
                ' Accepts the four listed units, maps "in." to "in", and turns anything else,
                ' including an empty or unreadable setting, into "mm"; e.g. "cm" stays "cm" and
                ' "ft" becomes "mm".
                Select Case CurrentUnits
                    Case "mm", "cm", "m", "in"
                        Return CurrentUnits
                    Case "in."
                        Return "in"
                    Case Else
                        Return "mm"
                End Select
            Catch ex As Exception
                Return "mm"
            End Try
        End Get
    End Property

    Public ReadOnly Property ForceDrawingColor As Boolean
        Get
            Try
                ' Only the exact cstVeltaNoTRUE value counts as true. An unreadable setting forces
                ' the colour.
                Select Case Me.GetSettingByName("Force drawing color")(True)
                    Case VeltaNoObject.cstVeltaNoTRUE
                        Return True
                    Case Else
                        Return False
                End Select
            Catch ex As Exception
                Return True
            End Try
        End Get
    End Property

    Public ReadOnly Property ForcedDrawingColor As Color
        Get
            Try
                ' The stored text must convert to an Integer ARGB value; "-16777216" gives opaque
                ' black, while non-numeric text falls back to an opaque dark grey.
                Return Color.FromArgb(CType(Me.GetSettingByName("Forced drawing color")(True), Integer))
            Catch ex As Exception
                Return Color.FromArgb(255, 78, 78, 78)
            End Try
        End Get
    End Property

    Public Overrides Property [ReadOnly] As Boolean
        Get
            ' Always reports writable and ignores assignments, so the drawing import cannot be
            ' made read-only.
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Overrides Function EvaluateQuery(BaseQuery As String, QueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult

        Select Case BaseQuery
            ' BaseQuery is compared against upper-case names, so callers must pass the query
            ' upper-cased.
            Case "GetLayers".ToUpper
                QueryResult.ResultList = Me.GetLayers
            Case Else
                ' Any other query is looked up only among this object's own settings, with no
                ' fallback to the base implementation. A match adds the setting to the result list
                ' and copies its value into the result; otherwise the value becomes
                ' cstNoSuchQueryError.
                Dim FoundSetting As VeltaNoSetting = CType(Me.Settings(BaseQuery, -1), VeltaNoSetting)

                If FoundSetting Is Nothing = False Then
                    QueryResult.ResultList.Add(FoundSetting)
                    QueryResult(True) = FoundSetting(True)
                Else
                    QueryResult(True) = cstNoSuchQueryError
                End If

        End Select

        Return QueryResult
    End Function

    Private Function GetLayers() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        ' CType cannot fail here because Childrenlayers only ever holds VeltaNoDrawingImportLayer
        ' objects.
        For Each Child In Me.Childrenlayers.List
            Dim CurrentLayer As VeltaNoDrawingImportLayer = CType(Child, VeltaNoDrawingImportLayer)
            Result.Add(CurrentLayer)
        Next
        Return Result
    End Function

    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate

        ' Works on the template passed in or a fresh one. It removes the Catalogue tools tab and
        ' the Display, OpenView and Undo/Redo sections of Home, each only if present, then makes
        ' Home the active tab.
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate

        Dim CatalogueRibbonTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetRibbonTabByName("Catalogue tools")
        If CatalogueRibbonTab Is Nothing = False Then UIMenuAndRibbonTemplate.Tabs.Remove(CatalogueRibbonTab)

        Dim HomeRibbonTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetRibbonTabByName("Home")
        If HomeRibbonTab Is Nothing = False Then

            Dim DisplaySection As VeltaNoRibbonTabSection = HomeRibbonTab.GetSectionByName("Display")
            If DisplaySection Is Nothing = False Then HomeRibbonTab.Sections.Remove(DisplaySection)

            Dim OpenViewSection As VeltaNoRibbonTabSection = HomeRibbonTab.GetSectionByName("OpenView")
            If OpenViewSection Is Nothing = False Then HomeRibbonTab.Sections.Remove(OpenViewSection)

            Dim UndoRedoSection As VeltaNoRibbonTabSection = HomeRibbonTab.GetSectionByName("Undo/Redo")
            If UndoRedoSection Is Nothing = False Then HomeRibbonTab.Sections.Remove(UndoRedoSection)

            UIMenuAndRibbonTemplate.ActiveTab = HomeRibbonTab

        End If
        Return UIMenuAndRibbonTemplate
    End Function

End Class
