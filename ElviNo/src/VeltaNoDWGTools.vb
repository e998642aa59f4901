' Converts drawings between the application's objects and WW.Cad models in both directions. On
' export, ExportToDWG has GenerateDWGSheet build a model, set its header variables and line types,
' and hand each object to the Write* function for its exact type; ExportToDWG then writes the
' result as DWG or DXF. On import, ImportDWGFile stores the import settings, creates a block and
' sends each entity on an enabled layer to the matching Import* method, which builds an object in
' that block. All coordinates pass through ScalingFactor. ImportDWGFile must therefore run before
' any Import* method or GetColor reads the settings it stores.
Imports System.Drawing

Public Class VeltaNoDWGTools

#Region "Constants"
    ''' <summary>
    ''' Name of the folder, created beside the exported file, that receives copies of referenced
    ''' images. Image definitions point to it through a relative path.
    ''' </summary>
    Private Const cstImageRelativeFolderPath As String = "Referenced images"
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets or sets the current group of objects that are imported into the API
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CurrentBlockBeingImported As VeltaNoGraphicalBlock = Nothing
    ''' <summary>
    ''' Wraps the folder name in directory separators, e.g. "\Referenced images\" on Windows. It can
    ''' then be appended directly to a parent folder path or put in front of a file name.
    ''' </summary>
    Private ReadOnly Property ImageRelativeFolderPath As String
        Get
            Return System.IO.Path.DirectorySeparatorChar & cstImageRelativeFolderPath & System.IO.Path.DirectorySeparatorChar
        End Get
    End Property
    ''' <summary>
    ''' Cache from a trimmed, upper-cased source image path to the path the image gets beside the
    ''' exported file. GetExportedImagePath adds the entries, and this class never removes them, so
    ''' they carry over between exports made with the same instance.
    ''' </summary>
    Private _ImagePathsCorrespondencies As New Dictionary(Of String, String)
    Private ReadOnly Property ImagePathsCorrespondencies As Dictionary(Of String, String)
        Get
            Return _ImagePathsCorrespondencies
        End Get
    End Property
    ''' <summary>
    ''' Collects every source entity that ImportDWGFile handed to an Import* method. Being a set, it
    ''' holds each entity once, and nothing here clears it between imports.
    ''' </summary>
    Private _ImportedEntities As New HashSet(Of WW.Cad.Model.Entities.DxfEntity)
    ''' <summary>
    ''' Gets the collection of all entities that were imported from the DWG file to make the VeltaNoGraphicalBlock
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ImportedEntities As HashSet(Of WW.Cad.Model.Entities.DxfEntity)
        Get
            Return _ImportedEntities
        End Get
    End Property


    ''' <summary>
    ''' Import settings stored by ImportDWGFile. ScalingFactor reads their drawing units on import
    ''' and GetColor reads their forced color, so both depend on these settings being set first.
    ''' </summary>
    Private ReadOnly Property DrawingImportObject As VeltaNoDrawingImport
#End Region


    ''' <summary>
    ''' Selects the file format for writing, and GetImportType also returns it for reading.
    ''' Undefined makes ExportToDWG write nothing.
    ''' </summary>
    Public Enum ExportTypes
        Undefined = 0
        DWG = 1
        DXF = 2
    End Enum

#Region "Export to DWG"
    ''' <summary>
    ''' Exits silently when there is no path or nothing to export. Otherwise the whole model is
    ''' built in memory first and only then written in the chosen format.
    ''' </summary>
    Public Sub ExportToDWG(ExportedFilePath As String, ExportedObjects As List(Of VeltaNoExportedObject), ExportType As ExportTypes)
        If String.IsNullOrEmpty(ExportedFilePath) = True Then Exit Sub
        If ExportedObjects Is Nothing = True OrElse ExportedObjects.Count = 0 Then Exit Sub

        'Create the new DWG model
        Dim NewDWG As WW.Cad.Model.DxfModel = GenerateDWGSheet(ExportedFilePath, ExportedObjects)
        ' The Finally disposes the model whether writing succeeds, fails, or is skipped because
        ' ExportType is Undefined.
        Try
            Select Case ExportType
                Case ExportTypes.DWG
                    WW.Cad.IO.DwgWriter.Write(ExportedFilePath, NewDWG)
                Case ExportTypes.DXF
                    WW.Cad.IO.DxfWriter.Write(ExportedFilePath, NewDWG)
            End Select

        Catch ex As Exception
            Throw ex
        Finally
            NewDWG.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Builds a new model at DXF version 24, prepares its dictionaries and line types, adds one or
    ''' more entities per exported object, and finally sets the view and units. FilePath is needed
    ''' only so images can be copied next to the output file.
    ''' </summary>
    Private Function GenerateDWGSheet(FilePath As String, ExportedObjects As List(Of VeltaNoExportedObject)) As WW.Cad.Model.DxfModel
        Dim NewDWGFile As New WW.Cad.Model.DxfModel(WW.Cad.Model.DxfVersion.Dxf24)

        'Sets the WipeoutVariable in order to display a mask that hides objects inside a polygon
        Dim NewWipeOutVariable As WW.Cad.Model.Objects.DxfWipeoutVariables = _
            CType(NewDWGFile.DictionaryRoot.Entries.GetFirstValue("ACAD_WIPEOUT_VARS"), WW.Cad.Model.Objects.DxfWipeoutVariables)
        ' The wipeout settings are looked up first and created only when the new model lacks them,
        ' so the entry is never added twice. Hiding the frame leaves wipeouts as plain masks.
        If NewWipeOutVariable Is Nothing Then
            NewWipeOutVariable = New WW.Cad.Model.Objects.DxfWipeoutVariables()
            NewDWGFile.DictionaryRoot.Entries.Add(New WW.Cad.Model.Objects.DxfDictionaryEntry("ACAD_WIPEOUT_VARS", NewWipeOutVariable))
        End If
        NewWipeOutVariable.DisplayFrame = False

        'Sets the Raster variable in order to hide the frame of the images after importation
        Dim NewRasterVariable As WW.Cad.Model.Objects.DxfRasterVariables = CType(NewDWGFile.DictionaryRoot.GetValueByName("ACAD_IMAGE_VARS"), WW.Cad.Model.Objects.DxfRasterVariables)
        ' Same look-up-or-create pattern for the raster settings. Setting the frame flag to None
        ' hides the border around every image that WriteImage writes later.
        If NewRasterVariable Is Nothing Then
            NewRasterVariable = New WW.Cad.Model.Objects.DxfRasterVariables
            NewDWGFile.DictionaryRoot.Entries.Add(New WW.Cad.Model.Objects.DxfDictionaryEntry("ACAD_IMAGE_VARS", NewRasterVariable))
        End If
        NewRasterVariable.ImageDisplayFrameFlag = WW.Cad.Model.Objects.ImageDisplayFrameFlag.None

        'Add custom line styles
        NewDWGFile.LineTypes.Add(New WW.Cad.Model.Tables.DxfLineType(VeltaNoDrawingObject.LineStyles.Dotted.ToString, VeltaNoDrawingObject.LineStyles.Dotted.ToString, New Double() {1.5, -1.5}))
        ' Dash patterns follow the DXF convention of positive lengths for dashes and negative ones
        ' for gaps, so Axis is long dash, gap, short dash, gap. Both line types are named after
        ' the enum values so SetLineType can find them by name.
        NewDWGFile.LineTypes.Add(New WW.Cad.Model.Tables.DxfLineType(VeltaNoDrawingObject.LineStyles.Axis.ToString, VeltaNoDrawingObject.LineStyles.Axis.ToString, New Double() {5, -1.5, 1, -1.5}))


        'Write all the object of the document in the DWG file
        For Each ExportedObject In ExportedObjects
            ' Each object is matched on its exact type, so a subclass of one of these types
            ' matches no case and is skipped. An exception while writing one object skips only
            ' that object, and the loop goes on with the next.
            Try
                Select Case True
                    Case ExportedObject.GetType = GetType(VeltaNoExportedPolyLineObject)
                        NewDWGFile = WritePolyline(NewDWGFile, ExportedObject)
                    Case ExportedObject.GetType = GetType(VeltaNoExportedSplineObject)
                        NewDWGFile = WriteSpline(NewDWGFile, ExportedObject)
                    Case ExportedObject.GetType = GetType(VeltaNoExportedCircleObject)
                        NewDWGFile = WriteCircle(NewDWGFile, ExportedObject)
                    Case ExportedObject.GetType = GetType(VeltaNoExportedEllipsisObject)
                        NewDWGFile = WriteEllipse(NewDWGFile, ExportedObject)
                    Case ExportedObject.GetType = GetType(VeltaNoExportedArcObject)
                        NewDWGFile = WriteArc(NewDWGFile, ExportedObject)
                    Case ExportedObject.GetType = GetType(VeltaNoExportedTextObject)
                        ' Text goes through WriteText_V2, which writes a multi-line text entity
                        ' rather than single-line text.
                        NewDWGFile = WriteText_V2(NewDWGFile, ExportedObject)
                    Case ExportedObject.GetType = GetType(VeltaNoExportedWipeOutObject)
                        NewDWGFile = WriteWipeOut(NewDWGFile, ExportedObject)
                    Case ExportedObject.GetType = GetType(VeltaNoExportedImageObject)
                        ' Only the image writer needs the output path, to copy the image file
                        ' beside it.
                        NewDWGFile = WriteImage(NewDWGFile, ExportedObject, FilePath)
                    Case ExportedObject.GetType = GetType(VeltaNoExportedRevisionCloudObject)
                        NewDWGFile = WriteRevisionCloud(NewDWGFile, ExportedObject)
                End Select

            Catch ex As Exception
                Continue For

            End Try
        Next

        ' Zooming runs after all entities are added, so the initial view covers all of them.
        NewDWGFile.ZoomExtents()
        ' Declares the drawing's insertion unit as the session unit that the coordinates are written in.
        Select Case VeltaNoGlobalStuff.Session.Units
            Case "mm"
                NewDWGFile.Header.InsUnits = WW.Cad.Model.DrawingUnits.Millimeters
            Case "cm"
                NewDWGFile.Header.InsUnits = WW.Cad.Model.DrawingUnits.Centimeters
            Case "m"
                NewDWGFile.Header.InsUnits = WW.Cad.Model.DrawingUnits.Meters
            Case "in"
                NewDWGFile.Header.InsUnits = WW.Cad.Model.DrawingUnits.Inches
            ' Any unit string other than the four listed is declared as microns, while
            ' ScalingFactor leaves such coordinates unscaled with a factor of 1.
            Case Else
                NewDWGFile.Header.InsUnits = WW.Cad.Model.DrawingUnits.Microns
        End Select
        Return NewDWGFile
    End Function
    ''' <summary>
    ''' Writes the points as a 2D polyline whose width at both ends is half the object's line width,
    ''' scaled. For example, LineWidth 4 with session units "mm" gives 4 / 2 * 0.01 = 0.02. A filled
    ''' object also gets a hatch in its fill color whose boundary traces the same vertices.
    ''' </summary>
    Private Function WritePolyline(model As WW.Cad.Model.DxfModel, ExportedObject As VeltaNoExportedObject) As WW.Cad.Model.DxfModel
        Dim NewPolyline As VeltaNoExportedPolyLineObject = TryCast(ExportedObject, VeltaNoExportedPolyLineObject)
        If NewPolyline Is Nothing = True Then Return model

        Dim dicPolyline As New WW.Cad.Model.Entities.DxfPolyline2D
        Dim PointFList As List(Of PointF) = GetScaledPointFCollection(NewPolyline.Points, Purposes.Export)
        For Each CurrentPoint In PointFList
            dicPolyline.Vertices.Add(New WW.Cad.Model.Entities.DxfVertex2D(CurrentPoint.X, CurrentPoint.Y))
        Next

        dicPolyline.DefaultStartWidth = NewPolyline.LineWidth / 2 * Me.ScalingFactor(Purposes.Export)
        dicPolyline.DefaultEndWidth = NewPolyline.LineWidth / 2 * Me.ScalingFactor(Purposes.Export)

        SetLineType(model, dicPolyline, NewPolyline.LineStyle)

        If NewPolyline.Closed = True Then dicPolyline.Closed = True

        'Check if Polyline must be filled to draw hatch with boundary path
        If NewPolyline.Filled = True Then
            ' The hatch is added to the model before the polyline, so the outline is stored after
            ' its fill.
            Dim NewHatch As New WW.Cad.Model.Entities.DxfHatch
            NewHatch.Color = WW.Cad.Model.Entities.EntityColor.CreateFromRgb(NewPolyline.FillColor.R, NewPolyline.FillColor.G, NewPolyline.FillColor.B)
            Dim NewPath As New WW.Cad.Model.Entities.DxfHatch.BoundaryPath
            NewPath.Type = WW.Cad.Model.Entities.BoundaryPathType.Default
            NewHatch.BoundaryPaths.Add(NewPath)
            ' i walks the vertices and j is the index of the following vertex, wrapping to 0 on
            ' the last one, so the edges form a closed loop. With three vertices the edges are
            ' 0-1, 1-2 and 2-0. A single vertex gives one edge from itself to itself, and no
            ' vertices give no edges.
            Dim i As Integer = 0
            Dim j As Integer = 0
            For Each Vertex In dicPolyline.Vertices
                If i = dicPolyline.Vertices.Count - 1 Then
                    j = 0
                Else
                    j += 1
                End If
                Dim NewEdge As New WW.Cad.Model.Entities.DxfHatch.BoundaryPath.LineEdge(New WW.Math.Point2D(dicPolyline.Vertices(i).X, dicPolyline.Vertices(i).Y), New WW.Math.Point2D(dicPolyline.Vertices(j).X, dicPolyline.Vertices(j).Y))
                NewPath.Edges.Add(NewEdge)
                i += 1
            Next
            model.Entities.Add(NewHatch)
        End If

        model.Entities.Add(dicPolyline)
        Return model
    End Function
    ''' <summary>
    ''' Writes the points as control points of a cubic B-spline polyline. The curve is shaped by the
    ''' interior points rather than passing through each of them.
    ''' </summary>
    Private Function WriteSpline(model As WW.Cad.Model.DxfModel, ExportedObject As VeltaNoExportedObject) As WW.Cad.Model.DxfModel
        Dim NewSpline As VeltaNoExportedSplineObject = TryCast(ExportedObject, VeltaNoExportedSplineObject)
        If NewSpline Is Nothing = True Then Return model

        Dim dicSpline As New WW.Cad.Model.Entities.DxfPolyline2DSpline(WW.Cad.Model.Entities.SplineType.CubicBSpline)
        Dim PointFList As List(Of PointF) = GetScaledPointFCollection(NewSpline.Points, Purposes.Export)
        For Each CurrentPoint In PointFList
            dicSpline.ControlPoints.Add(New WW.Cad.Model.Entities.DxfVertex2D(CurrentPoint.X, CurrentPoint.Y))
        Next
        If NewSpline.Closed = True Then dicSpline.Closed = True

        SetLineType(model, dicSpline, NewSpline.LineStyle)
        model.Entities.Add(dicSpline)
        Return model
    End Function
    ''' <summary>
    ''' Writes a circle at the scaled center, with the radius multiplied by the same export factor:
    ''' radius 500 in "mm" gives 5.
    ''' </summary>
    Private Function WriteCircle(model As WW.Cad.Model.DxfModel, ExportedObject As VeltaNoExportedObject) As WW.Cad.Model.DxfModel
        Dim NewCircle As VeltaNoExportedCircleObject = TryCast(ExportedObject, VeltaNoExportedCircleObject)
        If NewCircle Is Nothing = True Then Return model

        Dim PointF As PointF = GetScaledPointFromPoint3D(NewCircle.Center, Purposes.Export)

        Dim sdCircle As New WW.Cad.Model.Entities.DxfCircle(
        New WW.Math.Point2D(CDbl(PointF.X), CDbl(PointF.Y)),
        (NewCircle.Radius * ScalingFactor(Purposes.Export)))

        SetLineType(model, sdCircle, NewCircle.LineStyle)

        'Check if circle must be filled to draw hatch with boundary path
        If NewCircle.Filled = True Then
            Dim NewHatch As New WW.Cad.Model.Entities.DxfHatch
            NewHatch.Color = WW.Cad.Model.Entities.EntityColor.CreateFromRgb(NewCircle.FillColor.R, NewCircle.FillColor.G, NewCircle.FillColor.B)
            Dim NewPath As New WW.Cad.Model.Entities.DxfHatch.BoundaryPath
            NewPath.Type = WW.Cad.Model.Entities.BoundaryPathType.Default
            NewHatch.BoundaryPaths.Add(NewPath)
            ' The fill boundary is a single ellipse edge with a minor-to-major ratio of 1 and a
            ' major axis the length of the circle's radius. Swept counterclockwise from 0 to 2π,
            ' it traces the full circle.
            Dim NewEllipse As New WW.Cad.Model.Entities.DxfHatch.BoundaryPath.EllipseEdge
            NewEllipse.Center = New WW.Math.Point2D(sdCircle.Center.X, sdCircle.Center.Y)
            NewEllipse.MajorAxisEndPoint = New WW.Math.Vector2D(0, sdCircle.Radius)
            NewEllipse.MinorToMajorRatio = 1.0
            NewEllipse.CounterClockWise = True
            NewEllipse.StartAngle = 0.0
            NewEllipse.EndAngle = (Math.PI * 2)
            NewPath.Edges.Add(NewEllipse)
            model.Entities.Add(NewHatch)
        End If

        model.Entities.Add(sdCircle)
        Return model
    End Function
    ''' <summary>
    ''' Arc angles arrive in degrees and are converted to radians, the end angle being start plus
    ''' sweep. For example, start 30 and sweep 90 give 0.524 and 2.094.
    ''' </summary>
    Private Function WriteArc(model As WW.Cad.Model.DxfModel, ExportedObject As VeltaNoExportedObject) As WW.Cad.Model.DxfModel
        Dim NewArc As VeltaNoExportedArcObject = TryCast(ExportedObject, VeltaNoExportedArcObject)
        If NewArc Is Nothing = True Then Return model

        Dim PointF As PointF = GetScaledPointFromPoint3D(NewArc.Center, Purposes.Export)
        Dim sdArc As New WW.Cad.Model.Entities.DxfArc(
        New WW.Math.Point3D(CDbl(PointF.X), CDbl(PointF.Y), 0),
        (NewArc.Radius * ScalingFactor(Purposes.Export)),
          NewArc.StartAngle * (Math.PI / 180), (NewArc.SweepAngle + NewArc.StartAngle) * (Math.PI / 180))

        SetLineType(model, sdArc, NewArc.LineStyle)

        model.Entities.Add(sdArc)
        Return model
    End Function
    ''' <summary>
    ''' Writes single-line text at the scaled first point, using that point as both insertion point
    ''' and second alignment point. The horizontal alignment is copied by numeric value, so it
    ''' relies on both enumerations using the same number for the same alignment. Height is the size
    ''' divided by 15, then scaled.
    ''' </summary>
    Private Function WriteText(model As WW.Cad.Model.DxfModel, ExportedObject As VeltaNoExportedObject) As WW.Cad.Model.DxfModel
        Dim NewText As VeltaNoExportedTextObject = TryCast(ExportedObject, VeltaNoExportedTextObject)
        If NewText Is Nothing = True Then Return model

        Dim TextOffset As Point
        Select Case NewText.HorizontalAlignment
            Case VeltaNoTextObject.TextAlignments.Center
                TextOffset = New Point(0, -25)
            Case VeltaNoTextObject.TextAlignments.Left
                TextOffset = New Point(50, -25)
            Case VeltaNoTextObject.TextAlignments.Right
                TextOffset = New Point(-50, -25)
        End Select
        TextOffset = VeltaNoGraphicalElement.RotatePoint(TextOffset, NewText.Angle)

        Dim TextPoint As Point = NewText.Points(0)
        TextPoint.Offset(TextPoint)
        Dim PointF As PointF = GetScaledPointFromPoint3D(TextPoint, Purposes.Export)

        Dim sdPoint As New WW.Math.Point3D(CDbl(PointF.X), CDbl(PointF.Y), CDbl(0))

        Dim NewTextObject As New WW.Cad.Model.Entities.DxfText(NewText.Value, sdPoint)
        NewTextObject.HorizontalAlignment = CType(CShort(CType(NewText.HorizontalAlignment, Integer)), WW.Cad.Model.Entities.TextHorizontalAlignment)
        NewTextObject.AlignmentPoint2 = sdPoint
        NewTextObject.Rotation = NewText.Angle * (Math.PI / 180)
        NewTextObject.Height = (NewText.Size / 15) * ScalingFactor(Purposes.Export)

        ' Text styles are named after the font and shared. The first text in a given font creates
        ' the style with a .ttf file of the same name, and later texts reuse it.
        Dim NewTextStyle As WW.Cad.Model.Tables.DxfTextStyle = model.TextStyles(NewText.FontName)
        If NewTextStyle Is Nothing Then
            NewTextStyle = New WW.Cad.Model.Tables.DxfTextStyle(NewText.FontName, NewText.FontName & ".ttf")
            model.TextStyles.Add(NewTextStyle)
        End If

        NewTextObject.Style = NewTextStyle

        model.Entities.Add(NewTextObject)
        Return model
    End Function
    ''' <summary>
    ''' Writes multi-line text. The first point is moved by an alignment-dependent offset, rotated
    ''' with the text and then scaled. The attachment point makes the entity hang from the top on
    ''' the same horizontal side the object is aligned to.
    ''' </summary>
    Private Function WriteText_V2(model As WW.Cad.Model.DxfModel, ExportedObject As VeltaNoExportedObject) As WW.Cad.Model.DxfModel
        Dim NewText As VeltaNoExportedTextObject = TryCast(ExportedObject, VeltaNoExportedTextObject)
        If NewText Is Nothing = True Then Return model

        'Define offset to add from the {x, y} reference point of the text entity
        Dim TextOffset As Point
        ' The vertical offset grows with the font size: size 300 gives CInt(300 / 20) = 15. Before
        ' rotation, left text moves by +50, right text by -50, and centered text stays put
        ' horizontally.
        Select Case NewText.HorizontalAlignment
            Case VeltaNoTextObject.TextAlignments.Center
                TextOffset = New Point(0, CInt(NewText.Size / 20))
            Case VeltaNoTextObject.TextAlignments.Left
                TextOffset = New Point(50, CInt(NewText.Size / 20))
            Case VeltaNoTextObject.TextAlignments.Right
                TextOffset = New Point(-50, CInt(NewText.Size / 20))
        End Select
        'Offset is rotated according to the angle of the objet in VeltaNo
        TextOffset = VeltaNoGraphicalElement.RotatePoint(TextOffset, NewText.Angle)

        'The text point, offsetted with TextOffset and scaled in the DWG scale
        Dim TextPoint As Point = NewText.Points(0)
        TextPoint.Offset(TextOffset)
        Dim PointF As PointF = GetScaledPointFromPoint3D(TextPoint, Purposes.Export)

        Dim sdPoint As New WW.Math.Point3D(CDbl(PointF.X), CDbl(PointF.Y), CDbl(0))

        'Creates the graphical DWG object
        Dim NewMText As New WW.Cad.Model.Entities.DxfMText(NewText.Value, sdPoint)

        'Set the attachment point of the DWG object to match with its VeltaNo equivalent
        Select Case NewText.HorizontalAlignment
            Case VeltaNoTextObject.TextAlignments.Left
                NewMText.AttachmentPoint = WW.Cad.Model.Entities.AttachmentPoint.TopLeft
            Case VeltaNoTextObject.TextAlignments.Center
                NewMText.AttachmentPoint = WW.Cad.Model.Entities.AttachmentPoint.TopCenter
            ' Right alignment and any other value end up top-right.
            Case Else
                NewMText.AttachmentPoint = WW.Cad.Model.Entities.AttachmentPoint.TopRight
        End Select

        ' Height is the size divided by 15, then scaled: size 300 in "mm" gives 20 * 0.01 = 0.2.
        NewMText.Height = (NewText.Size / 15) * ScalingFactor(Purposes.Export)

        'Sets the DWG object font
        Dim NewTextStyle As WW.Cad.Model.Tables.DxfTextStyle = model.TextStyles(NewText.FontName)
        If NewTextStyle Is Nothing Then
            NewTextStyle = New WW.Cad.Model.Tables.DxfTextStyle(NewText.FontName, NewText.FontName & ".ttf")
            model.TextStyles.Add(NewTextStyle)
        End If
        NewMText.Style = NewTextStyle

        'Sets the horizontal direction of the DWG object
        Dim XaxisPoint As New PointF(1.0F, 0.0F)
        ' Rotating the unit X vector by the text angle gives the direction of the text baseline.
        ' This multi-line text entity carries its rotation this way, through its X axis.
        Dim TransformedXaxis As PointF = VeltaNoGraphicalElement.RotatePointF(XaxisPoint, NewText.Angle)
        NewMText.XAxis = New WW.Math.Vector3D(CDbl(TransformedXaxis.X), CDbl(TransformedXaxis.Y), CDbl(0))


        model.Entities.Add(NewMText)
        Return model
    End Function
    ''' <summary>
    ''' Writes a wipeout whose polygon is the scaled points of the object. Its frame stays hidden
    ''' because GenerateDWGSheet turned off the wipeout frame display.
    ''' </summary>
    Private Function WriteWipeOut(model As WW.Cad.Model.DxfModel, ExportedObject As VeltaNoExportedObject) As WW.Cad.Model.DxfModel
        Dim NewExportedWipeOut As VeltaNoExportedWipeOutObject = TryCast(ExportedObject, VeltaNoExportedWipeOutObject)
        If NewExportedWipeOut Is Nothing = True Then Return model


        Dim NewDWGWipeOut As New WW.Cad.Model.Entities.DxfWipeout
        Dim WipeOutPoints As New List(Of WW.Math.Point2D)
        Dim PointFList As List(Of PointF) = GetScaledPointFCollection(ExportedObject.Points, Purposes.Export)
        For Each CurrentPoint In PointFList
            WipeOutPoints.Add(New WW.Math.Point2D(CDbl(CurrentPoint.X), CDbl(CurrentPoint.Y)))
        Next

        NewDWGWipeOut.SetWipeoutPolygon(WipeOutPoints)
        model.Entities.Add(NewDWGWipeOut)
        Return model
    End Function
    ''' <summary>
    ''' The displayed width and height are the object's unrotated extents, and the longer one
    ''' becomes the major axis; a longer height also turns the axis by a further 90 degrees. The
    ''' major-axis vector holds half that length in the rotated direction, and the ratio is the
    ''' shorter side over the longer one. Example in "mm" with width 200, height 400 and angle 0:
    ''' RatioHeight 4, RatioWidth 2, angle 90, vector about (0, 2), ratio 0.5. Equal sides take the
    ''' second branch and give ratio 1.
    ''' </summary>
    Private Function WriteEllipse(model As WW.Cad.Model.DxfModel, ExportedObject As VeltaNoExportedObject) As WW.Cad.Model.DxfModel
        Dim NewEllipse As VeltaNoExportedEllipsisObject = TryCast(ExportedObject, VeltaNoExportedEllipsisObject)
        If NewEllipse Is Nothing = True Then Return model

        Dim RatioWidth As Single
        Dim RatioHeight As Single
        Dim EllipsisAngle As Single

        'Applies the following calculations only when the ellipsis' height is bigger than its width(dimensions of the ellipsis don't care about rotation)
        If NewEllipse.DisplayedAreaHeight / NewEllipse.DisplayedAreaWidth > 1 Then
            RatioHeight = NewEllipse.DisplayedAreaHeight * Me.ScalingFactor(Purposes.Export)
            RatioWidth = NewEllipse.DisplayedAreaWidth * Me.ScalingFactor(Purposes.Export)
            EllipsisAngle = NewEllipse.Angle + 90
        Else
            RatioHeight = NewEllipse.DisplayedAreaWidth * Me.ScalingFactor(Purposes.Export)
            RatioWidth = NewEllipse.DisplayedAreaHeight * Me.ScalingFactor(Purposes.Export)
            EllipsisAngle = NewEllipse.Angle
        End If

        '0 and 1 have the same value, the center point of the ellipse's boundaries
        Dim PointFList As List(Of PointF) = GetScaledPointFCollection(NewEllipse.Points, Purposes.Export)
        ' The first point is the center. The ratio passes through Single, so it carries only
        ' single precision.
        Dim NewDWGEllipsis As New WW.Cad.Model.Entities.DxfEllipse(
            New WW.Math.Point3D(PointFList.Item(0).X, PointFList.Item(0).Y, 0),
            New WW.Math.Vector3D(((RatioHeight * Math.Cos(((EllipsisAngle * Math.PI) / 180))) / 2), ((RatioHeight * Math.Sin(((EllipsisAngle * Math.PI) / 180))) / 2), 0),
            CDbl(CSng(RatioWidth / RatioHeight)))

        SetLineType(model, NewDWGEllipsis, NewEllipse.LineStyle)

        'Check if Ellipsis must be filled to draw hatch with boundary path
        If NewEllipse.Filled = True Then
            Dim NewHatch As New WW.Cad.Model.Entities.DxfHatch
            NewHatch.Color = WW.Cad.Model.Entities.EntityColor.CreateFromRgb(NewEllipse.FillColor.R, NewEllipse.FillColor.G, NewEllipse.FillColor.B)
            Dim NewPath As New WW.Cad.Model.Entities.DxfHatch.BoundaryPath
            NewPath.Type = WW.Cad.Model.Entities.BoundaryPathType.Default
            NewHatch.BoundaryPaths.Add(NewPath)
            ' The fill uses the same center, major axis and ratio as the outline, swept over a
            ' full turn.
            Dim NewEllipse2 As New WW.Cad.Model.Entities.DxfHatch.BoundaryPath.EllipseEdge
            NewEllipse2.Center = New WW.Math.Point2D(PointFList.Item(0).X, PointFList.Item(0).Y)
            NewEllipse2.MajorAxisEndPoint = New WW.Math.Vector2D((RatioHeight * Math.Cos((EllipsisAngle * Math.PI) / 180)) / 2, (RatioHeight * Math.Sin((EllipsisAngle * Math.PI) / 180)) / 2)
            NewEllipse2.MinorToMajorRatio = RatioWidth / RatioHeight
            NewEllipse2.CounterClockWise = True
            NewEllipse2.StartAngle = 0.0
            NewEllipse2.EndAngle = (Math.PI * 2)
            NewPath.Edges.Add(NewEllipse2)
            model.Entities.Add(NewHatch)
        End If

        model.Entities.Add(NewDWGEllipsis)
        Return model
    End Function
    ''' <summary>
    ''' Image definitions are shared per file name. The relative path the image would have is
    ''' compared with existing definitions, ignoring case and surrounding spaces. Only when no
    ''' definition matches is the file copied and a new definition added, sized from the original
    ''' image dimensions.
    ''' </summary>
    Private Function WriteImage(model As WW.Cad.Model.DxfModel, ExportedObject As VeltaNoExportedObject, ExportedDWGFilePath As String) As WW.Cad.Model.DxfModel
        Dim NewImage As VeltaNoExportedImageObject = TryCast(ExportedObject, VeltaNoExportedImageObject)
        If NewImage Is Nothing = True Then Return model

        'Creates the path of the image file from which the DWG image object is created
        Dim ExportedImagePath As String = GetExportedImagePath(NewImage.ImageFilePath, ExportedDWGFilePath)
        Dim ImageFileName As String = System.IO.Path.GetFileName(ExportedImagePath)

        Dim ImageRelativePath As String = ImageRelativeFolderPath & ImageFileName

        'Look in the list of the DWG images to check if a similar image has already been created(if yes it is reused)
        Dim NewDWGImage As WW.Cad.Model.Objects.DxfImageDef = Nothing
        For Each CurrentImage In model.Images
            If CurrentImage.Filename.Trim.ToUpper = ImageRelativePath.Trim.ToUpper Then
                NewDWGImage = CurrentImage
                Exit For
            End If
        Next
        'Create a new entry in the tree of images context of the DWG object
        If NewDWGImage Is Nothing = True Then
            NewDWGImage = New WW.Cad.Model.Objects.DxfImageDef(model)
            ' The definition stores the relative path returned by CopyImageFile, which is the same
            ' text the lookup above compares against.
            NewDWGImage.Filename = CopyImageFile(NewImage.ImageFilePath, ExportedDWGFilePath)
            NewDWGImage.Size = New WW.Math.Size2D(NewImage.OriginalImageSize.Width, NewImage.OriginalImageSize.Height)
            NewDWGImage.ImageIsLoaded = True
            model.Images.Add(NewDWGImage)
        End If

        'Set the image container of the new DWG image
        Dim NewDWGImageContainer As New WW.Cad.Model.Entities.DxfImage
        NewDWGImageContainer.ImageDef = NewDWGImage

        'Set the insert point of the image
        Dim PointF As PointF = GetScaledPointFromPoint3D(NewImage.Points.Item(0), Purposes.Export)
        ' The image is built at the origin so the rotation below turns it about its own insertion
        ' corner, and the move to the scaled first point comes last. Moving it first would make
        ' the rotation swing the image around the drawing origin.
        NewDWGImageContainer.InsertionPoint = New WW.Math.Point3D(0, 0, CDbl(0))

        'Used to hide the frame of the image in the DWG
        NewDWGImageContainer.ImageDisplayFlags = CType(WW.Cad.Model.Entities.ImageDisplayFlags.ShowImage + WW.Cad.Model.Entities.ImageDisplayFlags.ShowImageWhenNotAlignedWithScreen, WW.Cad.Model.Entities.ImageDisplayFlags)

        NewDWGImageContainer.SetDefaultBoundaryVertices()

        'Tranforms the image by scaling
        NewDWGImageContainer.XAxis = New WW.Math.Vector3D(NewImage.DisplayedAreaWidth * ScalingFactor(Purposes.Export) / NewDWGImageContainer.Size.X, 0, 0)
        NewDWGImageContainer.YAxis = New WW.Math.Vector3D(0, NewImage.DisplayedAreaHeight * ScalingFactor(Purposes.Export) / NewDWGImageContainer.Size.Y, 0)

        ' The entity is added before it is transformed. The transforms act on the same object, so
        ' the model holds its final placement.
        model.Entities.Add(NewDWGImageContainer)

        'Tranforms the image by rotation
        Dim ImageConfiguration As New WW.Cad.Drawing.TransformConfig
        ' Rotation about the Z axis by the object's angle converted to radians: 45 degrees gives
        ' π/4.
        Dim ImageTransformation As WW.Math.Matrix4D = WW.Math.Transformation4D.RotateZ((NewImage.Angle * Math.PI) / 180)
        NewDWGImageContainer.TransformMe(ImageConfiguration, ImageTransformation)

        'Moves the rotated image
        ImageTransformation = WW.Math.Transformation4D.Translation(CDbl(PointF.X), CDbl(PointF.Y), 0)
        NewDWGImageContainer.TransformMe(ImageConfiguration, ImageTransformation)

        Return model
    End Function
    ''' <summary>
    ''' Copies the image into the image folder beside the exported file, overwriting a file of the
    ''' same name. It returns the path relative to that file's folder, e.g. "\Referenced
    ''' images\logo.png". The relative path is returned even when the source file does not exist and
    ''' nothing is copied. Errors from creating the folder or copying go to the caller, where
    ''' GenerateDWGSheet skips the image.
    ''' </summary>
    Private Function CopyImageFile(ImageFilePath As String, DWGExportedFilePath As String) As String
        Dim Result As String = ""

        Dim NewFolderPath As String = System.IO.Directory.GetParent(DWGExportedFilePath).FullName & ImageRelativeFolderPath
        ' Path.GetFileName keeps only the file name, so images from different folders that share a
        ' name land on the same target file.
        Dim NewImageFileName As String = System.IO.Path.GetFileName(ImageFilePath)

        'Creates the folder if it does not exist
        Try
            System.IO.Directory.CreateDirectory(NewFolderPath)
        Catch ex As Exception
            Throw ex
        End Try

        'Copy the image in the folder
        Try
            Dim NewImagePath As String = NewFolderPath & NewImageFileName
            If IO.File.Exists(ImageFilePath) Then IO.File.Copy(ImageFilePath, NewImagePath, True)
        Catch ex As Exception
            Throw ex
        End Try

        Result = ImageRelativeFolderPath & NewImageFileName
        Return Result
    End Function
    ''' <summary>
    ''' Writes the cloud as a closed lightweight polyline in which every vertex has the same bulge,
    ''' so each segment becomes an arc of the same curvature. The bulge's sign, taken from
    ''' GetRevisionCloudDrawingDirection, decides on which side of each segment the arcs bulge.
    ''' </summary>
    Private Function WriteRevisionCloud(model As WW.Cad.Model.DxfModel, ExportedObject As VeltaNoExportedObject) As WW.Cad.Model.DxfModel
        Dim NewCloud As VeltaNoExportedRevisionCloudObject = TryCast(ExportedObject, VeltaNoExportedRevisionCloudObject)
        If NewCloud Is Nothing = True Then Return model

        Dim PointF2DList As New List(Of WW.Math.Point2D)
        Dim PointFList As List(Of PointF) = GetScaledPointFCollection(NewCloud.Points, Purposes.Export)
        For Each CurrentPoint In PointFList
            PointF2DList.Add(New WW.Math.Point2D(CDbl(CurrentPoint.X), CDbl(CurrentPoint.Y)))
        Next

        ' The lightweight polyline's vertices are created directly from the scaled points, in
        ' order.
        Dim NewPolyline As New WW.Cad.Model.Entities.DxfLwPolyline(PointF2DList)

        ' Direction is computed on the unscaled points. A positive scale factor cannot change the
        ' turning sense, so the sign still fits the scaled vertices.
        Dim Direction As Integer = GetRevisionCloudDrawingDirection(NewCloud.Points)
        'Loops the points in the collection and applies the bulge
        For Each CurrentVertex In NewPolyline.Vertices
            'Sets the bulge of the vertex
            CurrentVertex.Bulge = Direction * 0.52056705
        Next

        'Closes the PolyLine and draws it in the VeltaNoblock
        NewPolyline.Closed = True
        SetLineType(model, NewPolyline, NewCloud.LineStyle)
        model.Entities.Add(NewPolyline)
        Return model
    End Function
    ''' <summary>
    ''' Sums GetAngleBetweenLines over the fan of consecutive point pairs seen from the first point
    ''' and returns the opposite sign of the total. A sum of 270 gives -CInt(270 / 270) = -1, and a
    ''' sum of -270 gives 1. Fewer than three points, or a total of exactly zero, default to 1.
    ''' </summary>
    Private Function GetRevisionCloudDrawingDirection(Points As List(Of Point)) As Integer
        If Points.Count < 3 Then Return 1

        Dim StartingPoint As Point = Points(0)
        Dim ReferencePoint As Point = Points(1)
        Dim Angle As Double = 0
        For i As Integer = 2 To Points.Count - 1
            Dim CurrentPoint As Point = Points(i)
            Angle += VeltaNoGraphicalObject.GetAngleBetweenLines(CurrentPoint, StartingPoint, ReferencePoint, True)
            ReferencePoint = CurrentPoint
        Next

        If Angle = 0 Then Return 1
        Return -CInt(Angle / Math.Abs(Angle))
    End Function
    ''' <summary>
    ''' Looks up a line type whose name equals the enum value's name, the same naming
    ''' GenerateDWGSheet uses when it registers Dotted and Axis. When no line type matches, the
    ''' entity keeps the line type it already had.
    ''' </summary>
    Private Sub SetLineType(Model As WW.Cad.Model.DxfModel, SourceDxfEntity As WW.Cad.Model.Entities.DxfEntity, SourceLineStyle As VeltaNoDrawingObject.LineStyles)
        Dim LineStyle As WW.Cad.Model.Tables.DxfLineType = Nothing
        For Each Line As WW.Cad.Model.Tables.DxfLineType In Model.LineTypes
            If Line.Name = SourceLineStyle.ToString Then
                LineStyle = Line
                Exit For
            End If
        Next
        If LineStyle Is Nothing = False Then SourceDxfEntity.LineType = LineStyle
    End Sub
    ''' <summary>
    ''' Memoizes the target path per source path, keyed by the trimmed, upper-cased path, so
    ''' differences of case or surrounding spaces map to one entry. The target is the source file
    ''' name inside the image folder beside the exported file, which is where CopyImageFile puts the
    ''' copy.
    ''' </summary>
    Private Function GetExportedImagePath(SourceImagePath As String, ExportedDWGFilePath As String) As String
        If ImagePathsCorrespondencies.ContainsKey(SourceImagePath.Trim.ToUpper) = True Then Return ImagePathsCorrespondencies(SourceImagePath.Trim.ToUpper)
        Dim NewPath As String = System.IO.Directory.GetParent(ExportedDWGFilePath).FullName & ImageRelativeFolderPath & System.IO.Path.GetFileName(SourceImagePath)
        ImagePathsCorrespondencies.Add(SourceImagePath.Trim.ToUpper, NewPath)
        Return NewPath
    End Function
#End Region

#Region "Import from DWG"
    ''' <summary>
    ''' Stores the import settings for ScalingFactor and GetColor, names a new block after the
    ''' import label without its extension, and fills the block from the model's entity list.
    ''' Progress advances once per entity, including skipped ones, so it reaches the maximum set
    ''' before the loop. Returns Nothing only when no import settings are given.
    ''' </summary>
    Public Function ImportDWGFile(DrawingImport As VeltaNoDrawingImport, CurrentSession As VeltaNoSession, ImportType As ExportTypes, Optional ImportThreadingProcess As VeltaNoDWGImportThreadingProcess = Nothing) As VeltaNoGraphicalBlock
        _DrawingImportObject = DrawingImport
        If Me.DrawingImportObject Is Nothing Then Return Nothing

        'Defines the new group of objects that will contain the imported objects
        Dim BlockName As String = "Imported block"
        ' Any failure in reading the label keeps the fallback name.
        Try
            BlockName = System.IO.Path.GetFileNameWithoutExtension(DrawingImport.DisplayedLabel(False))
        Catch ex As Exception
            BlockName = "Imported block"
        End Try
        ' The block is created from the session alone. Each Import* method passes this block to
        ' the constructor of the object it creates.
        Dim CurrentGraphicalBlock As VeltaNoGraphicalBlock = VeltaNoGraphicalBlock.CreateBlock(CurrentSession, Nothing, Nothing, Nothing, Nothing)
        CurrentGraphicalBlock.Name = BlockName


        'Create all the graphical objects
        If ImportThreadingProcess Is Nothing = False Then ImportThreadingProcess.MaxProgressValue = DrawingImport.Model.Entities.Count
        For Each CurrentEntity In DrawingImport.Model.Entities
            If ImportThreadingProcess Is Nothing = False Then ImportThreadingProcess.CurrentProgressValue += 1
            'Checks if the layer of the current object is activated before importing the object
            If CurrentEntity.Layer.Enabled = False Then Continue For

            'Creates a VeltaNoDrawingObject corresponding to the selected type of object
            Select Case True
                ' Types are matched exactly. Entities of any other type, such as lightweight
                ' polylines, hatches or images, are neither converted nor recorded in
                ' ImportedEntities.
                Case CurrentEntity.GetType() Is GetType(WW.Cad.Model.Entities.DxfText)
                    ImportDxfText(CurrentGraphicalBlock, CurrentEntity)
                    ' The entity is recorded after its conversion call, even if that call returned
                    ' early without creating anything.
                    ImportedEntities.Add(CurrentEntity)

                Case CurrentEntity.GetType() Is GetType(WW.Cad.Model.Entities.DxfMText)
                    'Adds a mtext object that has its attachment corresponding to the attachment specified for each object
                    ImportDxfMText(CurrentGraphicalBlock, CurrentEntity)
                    ImportedEntities.Add(CurrentEntity)

                Case CurrentEntity.GetType() Is GetType(WW.Cad.Model.Entities.DxfEllipse)
                    ImportDxfEllipse(CurrentGraphicalBlock, CurrentEntity)
                    ImportedEntities.Add(CurrentEntity)

                Case CurrentEntity.GetType() Is GetType(WW.Cad.Model.Entities.DxfLine)
                    ImportDxfLine(CurrentGraphicalBlock, CurrentEntity)
                    ImportedEntities.Add(CurrentEntity)

                Case CurrentEntity.GetType() Is GetType(WW.Cad.Model.Entities.DxfPolyline2D)
                    ImportDxfPolyline2D(CurrentGraphicalBlock, CurrentEntity)
                    ImportedEntities.Add(CurrentEntity)

                Case CurrentEntity.GetType() Is GetType(WW.Cad.Model.Entities.DxfCircle)
                    ImportDxfCircle(CurrentGraphicalBlock, CurrentEntity)
                    ImportedEntities.Add(CurrentEntity)

                Case CurrentEntity.GetType() Is GetType(WW.Cad.Model.Entities.DxfArc)
                    ImportDxfArc(CurrentGraphicalBlock, CurrentEntity)
                    ImportedEntities.Add(CurrentEntity)
            End Select
        Next
        Return CurrentGraphicalBlock
    End Function

    ''' <summary>
    ''' The segment is stored as an absolute start point plus an end point relative to it, and
    ''' coordinates become whole numbers when the points are built. Example with drawing units "mm":
    ''' a line from (1, 2) to (4, 6) scales to (100, 200) and (400, 600). It is stored as start
    ''' (100, 200) and offset (300, 400).
    ''' </summary>
    Public Sub ImportDxfLine(CurrentGraphicalBlock As VeltaNoGraphicalBlock, CurrentEntity As WW.Cad.Model.Entities.DxfEntity)
        If CurrentEntity.Layer.Enabled = False Then Exit Sub
        Dim CurrentLine As WW.Cad.Model.Entities.DxfLine = TryCast(CurrentEntity, WW.Cad.Model.Entities.DxfLine)
        If CurrentLine Is Nothing = True Then Exit Sub
        If CurrentGraphicalBlock Is Nothing = True Then Exit Sub

        Dim PointList As New List(Of Point)
        Dim StartingPoint As New Point(CurrentLine.Start.X * ScalingFactor(Purposes.Import), CurrentLine.Start.Y * ScalingFactor(Purposes.Import))
        PointList.Add(StartingPoint)
        PointList.Add(GetPointRelativeCoordinates(StartingPoint, New Point(CurrentLine.End.X * ScalingFactor(Purposes.Import), CurrentLine.End.Y * ScalingFactor(Purposes.Import))))

        ' The constructor receives the style mapped from the DXF line type and no color; the color
        ' is applied afterwards from GetColor.
        Dim CurrentVeltaNoLine As New VeltaNoLineSegmentObject(CurrentGraphicalBlock, PointList.Item(0), PointList.Item(1), Nothing, GetLineStyleFromDxfEntity(CurrentLine), -1, False, False, False)
        CurrentVeltaNoLine.DrawingLineColor = GetColor(CurrentLine)
    End Sub
    ''' <summary>
    ''' Transforms a Polyline object specified in DWG into a VeltaNoPolyline object
    ''' </summary>
    ''' <param name="CurrentGraphicalBlock"></param>
    ''' <param name="CurrentEntity"></param>
    ''' <remarks></remarks>
    Public Sub ImportDxfPolyline2D(CurrentGraphicalBlock As VeltaNoGraphicalBlock, CurrentEntity As WW.Cad.Model.Entities.DxfEntity)
        ' The first vertex stays absolute and the others become offsets from it before scaling.
        ' For example, vertices (10, 5), (14, 5), (14, 8) become (10, 5), (4, 0), (4, 3), and with
        ' units "mm" (1000, 500), (400, 0), (400, 300). Scaled values are rounded to whole
        ' numbers, and only X and Y of each vertex are read.
        If CurrentEntity.Layer.Enabled = False Then Exit Sub
        Dim PointList As List(Of PointF) = New List(Of PointF)
        Dim CurrentPolyline As WW.Cad.Model.Entities.DxfPolyline2D = TryCast(CurrentEntity, WW.Cad.Model.Entities.DxfPolyline2D)
        If CurrentPolyline Is Nothing = True Then Exit Sub

        Dim i As Integer = 0
        'Gets the list of the vertices of the polyline
        For Each CurrentVertex In CurrentPolyline.Vertices
            If i = 0 Then
                PointList.Add(New PointF(CurrentPolyline.Vertices.Item(i).X, CurrentPolyline.Vertices.Item(i).Y))
            Else
                '*****The substraction allows to set the direction(via slope) of the starting line of the polyline imported
                PointList.Add(New PointF(CurrentPolyline.Vertices.Item(i).X - CurrentPolyline.Vertices.Item(0).X, CurrentPolyline.Vertices.Item(i).Y - CurrentPolyline.Vertices.Item(0).Y))
            End If
            i += 1
        Next

        Dim NewPointList As List(Of Point) = GetScaledPointCollection(PointList, Purposes.Import)

        ' The polyline is built black, then takes its color from GetColor. Its closed state is
        ' changed only when the source is closed.
        Dim PolyLineObject As New VeltaNoPolylineObject(CurrentGraphicalBlock, "Polyline", NewPointList, Color.Black, GetLineStyleFromDxfEntity(CurrentPolyline), 1, False, False, False)
        If CurrentPolyline.Closed = True Then PolyLineObject.Closed = True
        PolyLineObject.DrawingLineColor = GetColor(CurrentEntity)
    End Sub
    ''' <summary>
    ''' The center is scaled and rounded to whole numbers. The radius travels as the X of a point
    ''' whose Y is 0, rounded by CInt: radius 2.5 in "mm" gives 250.
    ''' </summary>
    Public Sub ImportDxfCircle(CurrentGraphicalBlock As VeltaNoGraphicalBlock, CurrentEntity As WW.Cad.Model.Entities.DxfEntity)
        If CurrentEntity.Layer.Enabled = False Then Exit Sub
        Dim CurrentCircle As WW.Cad.Model.Entities.DxfCircle = TryCast(CurrentEntity, WW.Cad.Model.Entities.DxfCircle)
        If CurrentCircle Is Nothing = True Then Exit Sub

        Dim VeltaNoCircle As New VeltaNoCircleRadiusObject(CurrentGraphicalBlock, New Point(CurrentCircle.Center.X * ScalingFactor(Purposes.Import), CurrentCircle.Center.Y * ScalingFactor(Purposes.Import)), New Point(CInt(CurrentCircle.Radius * ScalingFactor(Purposes.Import)), 0), Nothing, GetLineStyleFromDxfEntity(CurrentCircle), 1, False, False, False)
        VeltaNoCircle.DrawingLineColor = GetColor(CurrentEntity)
    End Sub
    ''' <summary>
    ''' Builds the ellipse from its bounding box. There is no layer check here; ImportDWGFile
    ''' filters out disabled layers before calling it.
    ''' </summary>
    Public Sub ImportDxfEllipse(CurrentGraphicalBlock As VeltaNoGraphicalBlock, CurrentEntity As WW.Cad.Model.Entities.DxfEntity)
        Dim DxfEllipse As WW.Cad.Model.Entities.DxfEllipse = TryCast(CurrentEntity, WW.Cad.Model.Entities.DxfEllipse)
        If DxfEllipse Is Nothing Then Exit Sub
        Dim MajorAxisRatio As Double = DxfEllipse.MajorAxis.Length
        Dim MinorAxisRatio As Double = DxfEllipse.MinorAxisRatio
        ' GetAngleXY gives the major-axis direction in radians, used below to test whether the
        ' axis is nearer to vertical.
        Dim MajorAxisDirectionAngle As Double = DxfEllipse.MajorAxis.Direction.GetAngleXY()
        Dim PointF As PointF = GetScaledPointFromPoint3D(New WW.Math.Point3D(DxfEllipse.Center.X, DxfEllipse.Center.Y, 0), Purposes.Import)

        ' The minor semi-axis is the ratio times the major length, scaled: 0.5 * 3 * 100 = 150.
        Dim MinorAxisRadius As Point = New Point((MinorAxisRatio * MajorAxisRatio) * Me.ScalingFactor(Purposes.Import), 0)
        Dim Angle As Point = New Point(MajorAxisDirectionAngle * (180 / Math.PI), 0)
        Dim LineColor As Color
        Dim Filled As Boolean = False
        Dim ShowCenter As Boolean = False
        Dim LineWidth As Integer = 1
        ' The ellipse object is drawn in its bounding box: its position is one corner and its
        ' construction point the opposite corner, relative to it. The box follows the major axis
        ' when that axis is nearer to horizontal, else it is turned by 90 degrees.
        Dim SemiMajorAxis As Integer = CInt(MajorAxisRatio * Me.ScalingFactor(Purposes.Import))
        Dim SemiMinorAxis As Integer = MinorAxisRadius.X
        ' A major axis nearer to vertical swaps the two semi-axes, so the box's first dimension
        ' stays the horizontal extent. Example in "mm": center (10, 10), major axis (0, 3) and
        ' ratio 0.5 give 300 and 150. The axis points up, so they swap to 150 and 300, and the box
        ' starts at (850, 700) with size (300, 600).
        If Math.Abs(Math.Sin(MajorAxisDirectionAngle)) > Math.Abs(Math.Cos(MajorAxisDirectionAngle)) Then
            Dim SwappedAxis As Integer = SemiMajorAxis
            SemiMajorAxis = SemiMinorAxis
            SemiMinorAxis = SwappedAxis
        End If
        Dim Corner As New Point(CInt(PointF.X) - SemiMajorAxis, CInt(PointF.Y) - SemiMinorAxis)
        Dim EllipseObject As New VeltaNoEllipseObject(CurrentGraphicalBlock, Corner, New Point(2 * SemiMajorAxis, 2 * SemiMinorAxis), LineColor, , LineWidth)
    End Sub
    ''' <summary>
    ''' Places the text at the scaled first alignment point, moved by a fixed, alignment-dependent
    ''' offset that is rotated with the text. The rotation is converted from radians to whole
    ''' degrees, so π/2 gives 90. Character size is the height times 1.5, scaled: height 2.5 in "mm"
    ''' gives 375.
    ''' </summary>
    Public Sub ImportDxfText(CurrentGraphicalBlock As VeltaNoGraphicalBlock, CurrentEntity As WW.Cad.Model.Entities.DxfEntity)
        If CurrentEntity.Layer.Enabled = False Then Exit Sub
        Dim CurrentDxfText As WW.Cad.Model.Entities.DxfText = TryCast(CurrentEntity, WW.Cad.Model.Entities.DxfText)
        If CurrentDxfText Is Nothing = True Then Exit Sub
        If CurrentGraphicalBlock Is Nothing = True Then Exit Sub

        'Retrieve the text alignement in the DWG text object
        Dim TextOffset As Point
        Dim TextAlignement As VeltaNoTextObject.TextAlignments
        ' Left and Center map directly; every other horizontal alignment is treated as Right.
        Select Case CurrentDxfText.HorizontalAlignment
            Case WW.Cad.Model.Entities.TextHorizontalAlignment.Center
                TextOffset = New Point(3200, 25)
                TextAlignement = VeltaNoTextObject.TextAlignments.Center
            Case WW.Cad.Model.Entities.TextHorizontalAlignment.Left
                TextOffset = New Point(-50, 25)
                TextAlignement = VeltaNoTextObject.TextAlignments.Left
            Case Else
                TextOffset = New Point(5550, 25)
                TextAlignement = VeltaNoTextObject.TextAlignments.Right
        End Select

        'Creates the offset by rotating the starting offset according to the rotation angle of the text
        TextOffset = VeltaNoGraphicalElement.RotatePoint(TextOffset, CInt(CurrentDxfText.Rotation / (Math.PI / 180)))

        Dim StartingPoint As Point = New Point(CurrentDxfText.AlignmentPoint1.X * ScalingFactor(Purposes.Import), CurrentDxfText.AlignmentPoint1.Y * ScalingFactor(Purposes.Import))
        StartingPoint.Offset(TextOffset)

        Dim CurrentPoint As New Point(StartingPoint.X, StartingPoint.Y)
        Dim ReferencePoint As New Point(CurrentDxfText.AlignmentPoint1.X * ScalingFactor(Purposes.Import), CurrentDxfText.AlignmentPoint1.Y * ScalingFactor(Purposes.Import))
        Dim TextString As String = CurrentDxfText.SimplifiedText
        Dim CharacterSize As Integer = CInt(CurrentDxfText.Height * 1.5 * ScalingFactor(Purposes.Import))

        Dim NewText As New VeltaNoTextObject(CurrentGraphicalBlock, TextString, CurrentPoint, CharacterSize, False, False, False)

        'Set the font of the new VeltaNoText object
        Dim NewFont As New FontFamily(CurrentDxfText.Style.FontFamily.Name)
        NewText.Font = NewFont

        'Set the alignement of the new VeltaNoText object
        NewText.Alignment = TextAlignement

        'Apply the angle of the DWG text to the new VeltaNoText object
        NewText.Angle(Nothing) = CInt(CurrentDxfText.Rotation / (Math.PI / 180))
        ' The color comes from GetColor: the forced import color if one is set, else the layer's
        ' color for a by-layer entity, else the entity's own color.
        NewText.Color = GetColor(CurrentEntity)
    End Sub
    ''' <summary>
    ''' Mirrors ImportDxfText for multi-line text. The nine attachment points collapse to their
    ''' column, so the top, middle and bottom variants of one side get the same offset and
    ''' alignment. The angle comes from the direction of the text's X axis via Atan2, so an X axis
    ''' of (0, 1) gives 90 degrees.
    ''' </summary>
    Public Sub ImportDxfMText(CurrentGraphicalBlock As VeltaNoGraphicalBlock, CurrentEntity As WW.Cad.Model.Entities.DxfEntity)
        If CurrentEntity.Layer.Enabled = False Then Exit Sub
        Dim CurrentDxfMText As WW.Cad.Model.Entities.DxfMText = TryCast(CurrentEntity, WW.Cad.Model.Entities.DxfMText)
        If CurrentDxfMText Is Nothing = True Then Exit Sub
        If CurrentGraphicalBlock Is Nothing = True Then Exit Sub

        'Retrieve the text alignement in the DWG Mtext object
        Dim TextOffset As Point
        Dim TextAlignement As VeltaNoTextObject.TextAlignments
        Select Case CurrentDxfMText.AttachmentPoint
            Case WW.Cad.Model.Entities.AttachmentPoint.TopCenter, WW.Cad.Model.Entities.AttachmentPoint.MiddleCenter, WW.Cad.Model.Entities.AttachmentPoint.BottomCenter
                TextOffset = New Point(-320, -390)
                TextAlignement = VeltaNoTextObject.TextAlignments.Center
            Case WW.Cad.Model.Entities.AttachmentPoint.TopLeft, WW.Cad.Model.Entities.AttachmentPoint.MiddleLeft, WW.Cad.Model.Entities.AttachmentPoint.BottomLeft
                TextOffset = New Point(-220, -400)
                TextAlignement = VeltaNoTextObject.TextAlignments.Left
            Case Else
                TextOffset = New Point(150, -390)
                TextAlignement = VeltaNoTextObject.TextAlignments.Right
        End Select

        'Creates the offset by rotating the starting offset according to the rotation angle of the text
        TextOffset = VeltaNoGraphicalElement.RotatePoint(TextOffset, CInt(Math.Atan2(CurrentDxfMText.XAxis.Y, CurrentDxfMText.XAxis.X) / (Math.PI / 180)))

        ' The offset is added to the scaled insertion point, and the sum is rounded to whole
        ' numbers when the Point is built.
        Dim StartingPoint As PointF = GetScaledPointFromPoint3D(CurrentDxfMText.InsertionPoint, Purposes.Import)
        StartingPoint = New PointF(StartingPoint.X + TextOffset.X, StartingPoint.Y + TextOffset.Y)

        Dim CurrentPoint As New Point(StartingPoint.X, StartingPoint.Y)
        Dim ReferencePoint As New Point(CurrentDxfMText.InsertionPoint.X, CurrentDxfMText.InsertionPoint.Y)
        ' Each "\P" paragraph code left in the simplified text becomes a line break.
        Dim TextString As String = Me.MultyLineConversion(CurrentDxfMText.SimplifiedText, "\P")
        Dim CharacterSize As Integer = CInt(CurrentDxfMText.Height * 1.5 * ScalingFactor(Purposes.Import))

        Dim NewText As New VeltaNoTextObject(CurrentGraphicalBlock, TextString, CurrentPoint, CharacterSize, False, False, False)

        'Set the font of the new VeltaNoText object
        Dim NewFont As New FontFamily(CurrentDxfMText.Style.FontFamily.Name)
        NewText.Font = NewFont

        'Set the alignement of the new VeltaNoText object
        NewText.Alignment = TextAlignement

        'Apply the angle of the DWG text to the new VeltaNoText object
        Dim TextAngle As Integer = CInt(Math.Atan2(CurrentDxfMText.XAxis.Y, CurrentDxfMText.XAxis.X) / (Math.PI / 180))
        NewText.Angle(Nothing) = TextAngle
        NewText.Color = GetColor(CurrentEntity)
    End Sub
    ''' <summary>
    ''' Describes the arc by three points in the new object's terms: the absolute start point, the
    ''' midpoint relative to the start, and the end point relative to the start. Angles are in
    ''' radians, as read from the entity.
    ''' </summary>
    Public Sub ImportDxfArc(CurrentGraphicalBlock As VeltaNoGraphicalBlock, CurrentEntity As WW.Cad.Model.Entities.DxfEntity)
        If CurrentEntity.Layer.Enabled = False Then Exit Sub
        Dim CurrentArc As WW.Cad.Model.Entities.DxfArc = TryCast(CurrentEntity, WW.Cad.Model.Entities.DxfArc)
        If CurrentArc Is Nothing = True Then Exit Sub

        Dim StartX As Integer = CInt(CurrentArc.Center.X * Me.ScalingFactor(Purposes.Import) + (CurrentArc.Radius * Me.ScalingFactor(Purposes.Import)) * Math.Cos(CurrentArc.StartAngle))
        Dim StartY As Integer = CInt(CurrentArc.Center.Y * Me.ScalingFactor(Purposes.Import) + (CurrentArc.Radius * Me.ScalingFactor(Purposes.Import)) * Math.Sin(CurrentArc.StartAngle))

        Dim XMapper As Integer = CInt(CurrentArc.Radius * (Math.Cos(CurrentArc.EndAngle) - Math.Cos(CurrentArc.StartAngle)) * Me.ScalingFactor(Purposes.Import))
        Dim YMapper As Integer = CInt(CurrentArc.Radius * (Math.Sin(CurrentArc.EndAngle) - Math.Sin(CurrentArc.StartAngle)) * Me.ScalingFactor(Purposes.Import))
        ' When the arc crosses angle zero, its start is larger than its end, and moving the start
        ' down by a full turn makes the average angle fall inside the arc. Example: start 350° and
        ' end 10° become -10° and 10°, so the midpoint is at 0° rather than 180° on the opposite
        ' side. This writes the new start angle back onto the source entity. The end offset above
        ' was computed before the change, which sine and cosine do not notice.
        If CurrentArc.StartAngle > CurrentArc.EndAngle Then
            CurrentArc.StartAngle = -((2 * Math.PI) - CurrentArc.StartAngle)
        End If
        Dim ArcAngle As Double = (CurrentArc.StartAngle + CurrentArc.EndAngle) / 2
        Dim XPassage As Integer = CInt((CurrentArc.Radius * ScalingFactor(Purposes.Import)) * (Math.Cos(ArcAngle) - Math.Cos(CurrentArc.StartAngle)))
        Dim YPassage As Integer = CInt((CurrentArc.Radius * ScalingFactor(Purposes.Import)) * (Math.Sin(ArcAngle) - Math.Sin(CurrentArc.StartAngle)))
        Dim NewArc As New VeltaNoArcObject(CurrentGraphicalBlock, New Point(StartX, StartY), New Point(XPassage, YPassage), New Point(XMapper, YMapper), Nothing, GetLineStyleFromDxfEntity(CurrentArc), 1, False, False, False)
        NewArc.DrawingLineColor = GetColor(CurrentEntity)
    End Sub

    ''' <summary>
    ''' Turns each 4D polyline into a polyline object with plain line style. The first scaled point
    ''' is absolute, the rest are offsets from it, and polylines with fewer than two points are
    ''' dropped. Any exception ends the whole conversion without reporting, and the polylines
    ''' already created stay in the block.
    ''' </summary>
    Public Sub CreateVeltaNoPolylineFromDxfPolyline4D(CurrentGraphicalBlock As VeltaNoGraphicalBlock, Polylines As IList(Of WW.Math.Geometry.Polyline4D), SourceEntity As WW.Cad.Model.Entities.DxfEntity)
        Try
            If CurrentGraphicalBlock Is Nothing Then Exit Sub
            Dim CurrentPoints As New List(Of Point)

            Dim StartingPoint As Point
            For Each OnePolyline In Polylines
                CurrentPoints = New List(Of Point)
                For Each CurrentVector In OnePolyline
                    ' Each vector is converted to a 3D point, and only its X and Y are kept after
                    ' scaling.
                    Dim CurrentPoint3D As WW.Math.Point3D = CType(CurrentVector, WW.Math.Point3D)
                    If CurrentPoints.Count = 0 Then
                        Dim NewPoint As PointF = GetScaledPointFromPoint3D(CurrentPoint3D, Purposes.Import)
                        StartingPoint = New Point(NewPoint.X, NewPoint.Y)
                        CurrentPoints.Add(StartingPoint)
                    Else
                        Dim NewPoint As PointF = GetScaledPointFromPoint3D(CurrentPoint3D, Purposes.Import)
                        Dim AddedPoint As New Point(NewPoint.X, NewPoint.Y)
                        CurrentPoints.Add(GetPointRelativeCoordinates(StartingPoint, AddedPoint))
                    End If
                Next

                If CurrentPoints.Count > 1 Then
                    Dim PolylineObject As New VeltaNoPolylineObject(CurrentGraphicalBlock, "Polyline", CurrentPoints, Nothing, VeltaNoDrawingObject.LineStyles.Plain, 1, False, False, False)
                    PolylineObject.Closed = OnePolyline.Closed
                    PolylineObject.DrawingLineColor = GetColor(SourceEntity)
                End If

            Next
        Catch ex As Exception

        End Try
    End Sub

#Region "Utilities"
    ''' <summary>
    ''' Replaces every occurrence of CR with a carriage return and line feed, searching again from
    ''' the start after each replacement. Example: "A\PB" with "\P" finds position 2 and gives "A"
    ''' &amp; vbCrLf &amp; "B". The loop ends because the inserted line break never contains CR. CR
    ''' must not be empty, since InStr finds an empty string at position 1 every time.
    ''' </summary>
    Public Function MultyLineConversion(MText As String, CR As String) As String

        ' MLen is measured once before the loop; replacing the two-character "\P" with the
        ' two-character line break leaves the length unchanged.
        Dim MLen As Integer = Len(MText)
        Dim CRLen As Integer = Len(CR)
        Dim pos As Integer = InStr(MText, CR)

        Do While pos > 0
            MText = Left(MText, pos - 1) & vbCrLf & Right(MText, MLen - pos - CRLen + 1)
            pos = InStr(MText, CR)
        Loop

        Return MText

    End Function
#End Region


    ''' <summary>
    ''' Subtracts the reference from the source, giving the offset form used for every point after
    ''' the first in imported lines and polylines.
    ''' </summary>
    Public Function GetPointRelativeCoordinates(ReferencePoint As Point, SourcePoint As Point) As Point
        Return New Point(SourcePoint.X - ReferencePoint.X, SourcePoint.Y - ReferencePoint.Y)
    End Function
#End Region

#Region "Shared Functions"
    ''' <summary>
    ''' The extension is compared case-insensitively, so "plan.Dwg" gives DWG. A missing or unknown
    ''' extension gives Undefined. A null path also ends in Undefined, because Trim on the null
    ''' extension throws and the catch handles it.
    ''' </summary>
    Public Shared Function GetImportType(FilePath As String) As ExportTypes
        'Checks in file can be imported through DWG tools and returns the way it should be imported
        Try
            Select Case System.IO.Path.GetExtension(FilePath).Trim.ToUpper
                Case ".DWG"
                    Return ExportTypes.DWG
                Case ".DXF"
                    Return ExportTypes.DXF
                Case Else
                    Return ExportTypes.Undefined
            End Select
        Catch ex As Exception
            Return ExportTypes.Undefined
        End Try
    End Function

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Chooses which factor ScalingFactor returns: Export multiplies into drawing units, and Import
    ''' multiplies back into the application's coordinates.
    ''' </summary>
    Public Enum Purposes
        Import = 0
        Export = 1
    End Enum
    ''' <summary>
    ''' Export reads the session units, and Import reads the drawing units of the import settings.
    ''' For the same unit, each import factor is the reciprocal of the export factor, so a round
    ''' trip returns the original value. Example for "mm": an X of 2500 exports as 25 and imports
    ''' back as 2500. "in" imports with 2540, whose reciprocal is the export value 0.0003937. An
    ''' unrecognized unit keeps the factor 1.
    ''' </summary>
    Private ReadOnly Property ScalingFactor(Purpose As Purposes) As Double
        'Returns the scaling that enables to pass from the session unit to the other application at the 1/1 scale
        Get
            Dim Scale As Double = 1
            Select Case Purpose
                Case Purposes.Export
                    Select Case VeltaNoGlobalStuff.Session.Units
                        Case "mm"
                            Scale = 0.01
                        Case "cm"
                            Scale = 0.001
                        Case "m"
                            Scale = 0.00001
                        Case "in"
                            Scale = 0.0003937007874015748
                    End Select
                Case Else
                    Select Case DrawingImportObject.DrawingUnits
                        Case "mm"
                            Scale = 100
                        Case "cm"
                            Scale = 1000
                        Case "m"
                            Scale = 100000
                        Case "in"
                            Scale = 2540.0
                    End Select
            End Select
            Return Scale
        End Get
    End Property
    ''' <summary>
    ''' Overload for integer points. Each Point is widened to a PointF and scaled through the PointF
    ''' overload of GetScaledPointFromPoint3D, so fractions are kept.
    ''' </summary>
    Private Function GetScaledPointFCollection(Points As List(Of Point), Purpose As Purposes) As List(Of PointF)
        Dim ScaledPointFCollection As New List(Of PointF)
        For Each CurrentPoint As PointF In Points
            ScaledPointFCollection.Add(GetScaledPointFromPoint3D(CurrentPoint, Purpose))
        Next

        Return ScaledPointFCollection
    End Function
    Private Function GetScaledPointFCollection(Points As List(Of PointF), Purpose As Purposes) As List(Of PointF)
        Dim ScaledPointFCollection As New List(Of PointF)
        For Each CurrentPoint As PointF In Points
            ScaledPointFCollection.Add(GetScaledPointFromPoint3D(CurrentPoint, Purpose))
        Next

        Return ScaledPointFCollection
    End Function
    ''' <summary>
    ''' Scales each point, then rounds each coordinate to a whole number, so 12.6 becomes 13.
    ''' </summary>
    Private Function GetScaledPointCollection(Points As List(Of PointF), Purpose As Purposes) As List(Of Point)
        Dim ScaledPointCollection As New List(Of Point)
        For Each CurrentPoint As PointF In Points
            Dim NewPoint As PointF = GetScaledPointFromPoint3D(CurrentPoint, Purpose)
            ScaledPointCollection.Add(New Point(NewPoint.X, NewPoint.Y))
        Next

        Return ScaledPointCollection
    End Function
    ''' <summary>
    ''' Z is dropped, and both coordinates are multiplied by the same factor.
    ''' </summary>
    Private Function GetScaledPointFromPoint3D(SourcePoint As WW.Math.Point3D, Purpose As Purposes) As PointF
        Return New PointF(SourcePoint.X * Me.ScalingFactor(Purpose), SourcePoint.Y * Me.ScalingFactor(Purpose))
    End Function
    Private Function GetScaledPointFromPoint3D(SourcePoint As PointF, Purpose As Purposes) As PointF
        Return New PointF(SourcePoint.X * ScalingFactor(Purpose), SourcePoint.Y * ScalingFactor(Purpose))
    End Function

    ''' <summary>
    ''' Compares the text form of the entity's line type with three names and maps them to the
    ''' application's styles. Any other name, or an exception such as a missing line type, gives
    ''' Plain.
    ''' </summary>
    Private Function GetLineStyleFromDxfEntity(SourceDxfEntity As WW.Cad.Model.Entities.DxfEntity) As VeltaNoDrawingObject.LineStyles
        Try
            Select Case SourceDxfEntity.LineType.ToString
                Case "Continuous"
                    Return VeltaNoDrawingObject.LineStyles.Plain
                Case "DASHED"
                    Return VeltaNoDrawingObject.LineStyles.Dotted
                Case "CENTER"
                    Return VeltaNoDrawingObject.LineStyles.Axis
                Case Else
                    Return VeltaNoDrawingObject.LineStyles.Plain
            End Select
        Catch ex As Exception
            Return VeltaNoDrawingObject.LineStyles.Plain
        End Try


    End Function

    ''' <summary>
    ''' A forced import color overrides everything. Otherwise an entity colored by layer takes its
    ''' layer's color, and any other entity takes its own color, both converted from their RGB
    ''' value.
    ''' </summary>
    Private Function GetColor(DXFEntity As WW.Cad.Model.Entities.DxfEntity) As System.Drawing.Color
        'Checks if the DWG is forced to be drawn in a specific color
        If DrawingImportObject.ForceDrawingColor = True Then
            Return DrawingImportObject.ForcedDrawingColor
        End If

        'Verifies if the color is specifically drawn from the layer
        If DXFEntity.Color.ColorIndex = WW.Cad.Model.Color.ByLayer.ColorIndex Then
            Return Color.FromArgb(DXFEntity.Layer.Color.Rgb)
        End If
        Return Color.FromArgb(DXFEntity.Color.Rgb)
    End Function
#End Region
End Class
