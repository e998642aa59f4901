Imports System.Drawing.Drawing2D

''' <summary>
''' Holds the dashed preview paths for one graphical element and owns every path it stores.
''' </summary>
Public Class VeltaNoPhantomDrawingObjects
    Implements IDisposable

    'This class implements a GraphicalPath that is displayed on the GraphicalDisplay dynamically
    'It is built specifically for VeltaNoGraphicalElement to design elements that will be aggregated in the current colors and transformations that apply to the said GraphicalElement
    'It also features a dictionary of GraphicsPath that can be used to call for the GraphicalPath design within routines.

    Public Sub New(ByVal ParentGraphicalElement As VeltaNoGraphicalElement)
        _ParentGraphicalElement = ParentGraphicalElement
    End Sub

    Public Enum Purposes
        ForValidConfiguration = 0
        ForAlternativeConfigurations = 1
    End Enum

    ''' <summary>
    ''' Valid paths are kept only for duplicate checks and disposal; Draw never shows them.
    ''' </summary>
    Private ReadOnly Property ExistingAlternativeGraphicsPaths() As New List(Of GraphicsPath)
    Private ReadOnly Property ExistingValidGraphicsPaths() As New List(Of GraphicsPath)

    Public ReadOnly Property ParentGraphicalElement() As VeltaNoGraphicalElement

    Private _LinePen As Pen
    ''' <summary>
    ''' The pen is built once, so a later change of the phantom color is not picked up by this
    ''' instance.
    ''' </summary>
    Private ReadOnly Property LinePen() As Pen
        Get
            If _LinePen Is Nothing Then
                _LinePen = New Pen(ParentGraphicalElement.Environment(True).PhantomObjectsColor, 1)
                _LinePen.DashCap = DashCap.Round
                _LinePen.DashStyle = DashStyle.Dash
            End If
            Return _LinePen
        End Get
    End Property

    ''' <summary>
    ''' A non-empty path passed in is owned from here on: it is either stored and disposed by Clear
    ''' or Dispose, or disposed at once, so the caller must not use it afterwards. An empty path is
    ''' neither stored nor disposed.
    ''' </summary>
    Public Sub AddPathIfNeeded(ByVal CurrentPath As GraphicsPath, ByVal Purpose As Purposes)
        'Optimisation could consist in determining if the new graphicspath surpasses the previous one and remove older ones.
        If CurrentPath.PointCount = 0 Then Exit Sub

        Select Case Purpose
            Case Purposes.ForValidConfiguration
                ' Valid paths are stored without any duplicate check.
                ExistingValidGraphicsPaths.Add(CurrentPath)
            Case Else
                'Verify if the path needs to be added to the list or disposed
                If DoesEquivalentPathExist(CurrentPath, ExistingAlternativeGraphicsPaths) = False And DoesEquivalentPathExist(CurrentPath, ExistingValidGraphicsPaths) = False Then
                    ExistingAlternativeGraphicsPaths.Add(CurrentPath)
                Else
                    CurrentPath.Dispose()
                End If
        End Select

    End Sub
    Private Function DoesEquivalentPathExist(ByVal SourcePath As GraphicsPath, ByVal PathList As List(Of GraphicsPath)) As Boolean
        For Each Path As GraphicsPath In PathList

            'Compare current path with source path
            Dim FoundDifference As Boolean = False
            If PathsAreEqual(Path, SourcePath) Then
                'We have found an equivalent path
                Return True
            End If
        Next
        'None of the current path in the list are the same, return false
        Return False
    End Function
    ''' <summary>
    ''' Exact equality of count, bounds, every point and every point type, with no tolerance, so
    ''' tiny float differences make paths count as different.
    ''' </summary>
    Private Function PathsAreEqual(ByVal path1 As GraphicsPath, ByVal path2 As GraphicsPath) As Boolean

        If path1.PointCount <> path2.PointCount Then Return False
        If path1.GetBounds <> path2.GetBounds Then Return False

        Dim PointList1 As PointF() = path1.PathPoints
        Dim PointList2 As PointF() = path2.PathPoints

        Dim PointTypes1 As Byte() = path1.PathTypes
        Dim PointTypes2 As Byte() = path2.PathTypes
        For CurrentIndex As Integer = 0 To PointList1.Count - 1

            If PointList1(CurrentIndex) <> PointList2(CurrentIndex) Then Return False
            If PointTypes1(CurrentIndex) <> PointTypes2(CurrentIndex) Then Return False
        Next
        Return True

    End Function

    Public Sub Draw(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

        'Use only alternatives because all valid path are displayed elsewhere
        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
        For Each OriginalGraphicsPath As GraphicsPath In ExistingAlternativeGraphicsPaths

            'Draw on the graphics by transfert and transformation from the original path
            Dim CurrentGraphicsPath As GraphicsPath = CType(OriginalGraphicsPath.Clone, GraphicsPath)
            Dim TempScale As Single = RootGraphicalElement.Scale(1) * ZoomRatio
            ' The offset is divided by the zoom, for example 100 at zoom 2 gives 50. A zoom of 0
            ' gives infinity or NaN, and CInt then throws OverflowException.
            Dim DrawingAreaOffsetXFromZoomRatio As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
            Dim DrawingAreaOffsetYFromZoomRatio As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
            Dim TempOffset As New Point(DrawingAreaOffsetXFromZoomRatio, DrawingAreaOffsetYFromZoomRatio)
            CurrentGraphicsPath = RootGraphicalElement.GetScaledAndTranslatedPath(CurrentGraphicsPath, TempScale, ZoomRatio, 0, Nothing, TempOffset)
            CurrentGraphicsPath = RootGraphicalElement.GetPathOffSetted(CurrentGraphicsPath, ZoomRatio * RootGraphicalElement.Scale(1), MarginOffSet)
            GraphicalDisplayGraphics.DrawPath(LinePen, CurrentGraphicsPath)
            CurrentGraphicsPath.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Leaves both lists empty, so the instance can be filled again.
    ''' </summary>
    Public Sub Clear()
        'Dispose of everything
        For Each CurrentGraphicsPath As GraphicsPath In ExistingValidGraphicsPaths
            CurrentGraphicsPath.Dispose()
        Next
        ExistingValidGraphicsPaths.Clear()

        For Each CurrentGraphicsPath As GraphicsPath In ExistingAlternativeGraphicsPaths
            CurrentGraphicsPath.Dispose()
        Next
        ExistingAlternativeGraphicsPaths.Clear()
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        ' Paths are disposed whatever the value of disposing.
        If Not Me.disposedValue Then
            If disposing Then
                If _LinePen IsNot Nothing Then
                    _LinePen.Dispose()
                    _LinePen = Nothing
                End If
            End If

            'Dispose of everything
            For Each CurrentGraphicsPath As GraphicsPath In ExistingValidGraphicsPaths
                CurrentGraphicsPath.Dispose()
            Next

            For Each CurrentGraphicsPath As GraphicsPath In ExistingAlternativeGraphicsPaths
                CurrentGraphicsPath.Dispose()
            Next

        End If
        Me.disposedValue = True

    End Sub

    ' Ce code est ajouté par Visual Basic pour permettre l'implémentation correcte du modèle Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Placez le code de nettoyage (Dispose) dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
