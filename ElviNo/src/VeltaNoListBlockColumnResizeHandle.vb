' Places a square resize grip at the right end of a list block column's header and hit-tests
' points against it. The grip's strokes come from one shared path that is built on first use. The
' area is cached per handle, so ResetCashedValues must be called after column or header sizes
' change.
Imports System.Drawing.Drawing2D

Public Class VeltaNoListBlockColumnResizeHandle


    Public Sub New(ByVal ParentColumn As VeltaNoListBlockColumn)
        _ParentColumn = ParentColumn
    End Sub

    Private _ParentColumn As VeltaNoListBlockColumn
    Public ReadOnly Property ParentColumn() As VeltaNoListBlockColumn
        Get
            Return _ParentColumn
        End Get
    End Property

    ''' <summary>
    ''' This path is shared by every handle and built only once.
    ''' </summary>
    Private Shared _ResizerPath As GraphicsPath
    Public Shared ReadOnly Property ResizerPath() As GraphicsPath
        Get
            If _ResizerPath Is Nothing Then
                _ResizerPath = GetResizerPath()
            End If

            Return _ResizerPath
        End Get
    End Property

    Private _CashedDisplayedArea As Rectangle
    Public ReadOnly Property DisplayedArea() As Rectangle
        Get
            'This area is cashed, so that for any check (for up to million of objects AND clicks), 
            'we don't determine its dimensions over and over. We reset cashed Values for a new check.
            If _CashedDisplayedArea.IsEmpty Then
                ' For example, a header height of 200 and a column Right of 1000 give X=800,
                ' Y=-200 and W=H=200, which spans X 800..1000 and Y -200..0. A zero header height
                ' leaves the area empty, so it is recomputed on every read.
                _CashedDisplayedArea.Width = ParentColumn.ParentListBlock.HeaderHeight

                _CashedDisplayedArea.Height = _CashedDisplayedArea.Width

                _CashedDisplayedArea.X = ParentColumn.Right - _CashedDisplayedArea.Width
                _CashedDisplayedArea.Y = -_CashedDisplayedArea.Height
            End If

            Return _CashedDisplayedArea
        End Get
    End Property


    ''' <summary>
    ''' Builds three parallel diagonal strokes of falling length. Each one starts its own figure so
    ''' the strokes are not joined.
    ''' </summary>
    Private Shared Function GetResizerPath() As GraphicsPath
        Dim ResultingPath As New GraphicsPath

        Dim RefP1 As New Point(-200, 40)
        Dim RefP2 As New Point(-40, 200)
        ResultingPath.AddLine(RefP1, RefP2)
        ResultingPath.StartFigure()

        Dim RefP3 As New Point(-130, 40)
        Dim RefP4 As New Point(-40, 130)
        ResultingPath.AddLine(RefP3, RefP4)
        ResultingPath.StartFigure()

        Dim RefP5 As New Point(-60, 40)
        Dim RefP6 As New Point(-40, 60)
        ResultingPath.AddLine(RefP5, RefP6)
        ResultingPath.StartFigure()

        Return ResultingPath
    End Function

    Public Function Contains(ByVal SourcePoint As Point) As Boolean
        Return Me.DisplayedArea.Contains(SourcePoint)
    End Function


    Public Sub ResetCashedValues()
        ' Assigning Nothing to the structure gives an empty Rectangle, which makes the next
        ' DisplayedArea read recompute it.
        _CashedDisplayedArea = Nothing
    End Sub




End Class
