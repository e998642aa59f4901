' Holds a cable's start and end points and turns the span between them into a rounded-rectangle
' path as wide as the parent indicator. The end point may be given at construction or later
' through Close. It must be set before the displayed area is first read, because the area and the
' path built from it are both cached.
Imports System.Drawing.Drawing2D

Public Class VeltaNoCableRepresentation

#Region "Private fields"
    Private _ParentCableIndicator As VeltaNoCableIndicator
    Private _RepresentedCable As VeltaNoCable
    Private _StartPoint As Point
    Private _EndPoint As Point
    Private _DisplayedArea As Rectangle = New Rectangle()
    Private _CableRepresentationPath As GraphicsPath
#End Region

#Region "Public properties"
#End Region

#Region "Private properties"
    Private ReadOnly Property ParentCableIndicator As VeltaNoCableIndicator
        Get
            Return _ParentCableIndicator
        End Get
    End Property

    Public ReadOnly Property RepresentedCable As VeltaNoCable
        Get
            Return _RepresentedCable
        End Get
    End Property

    Private ReadOnly Property StartPoint As Point
        Get
            Return _StartPoint
        End Get
    End Property

    Private ReadOnly Property EndPoint As Point
        Get
            Return _EndPoint
        End Get
    End Property

    Private ReadOnly Property DisplayedArea As Rectangle
        Get

            ' Computed once while still empty. A vertical span expects the end above the start,
            ' and a horizontal one expects the end to the left. Start (50, 200), end (50, 80) and
            ' width 20 give (40, 70, 20, 140); start (300, 40) and end (100, 40) give (90, 30,
            ' 220, 20).
            If _DisplayedArea.IsEmpty Then
                Dim CircleRadius As Integer = ParentCableIndicator.Width / 2

                If StartPoint.X = EndPoint.X Then
                    _DisplayedArea.X = StartPoint.X - CircleRadius
                    _DisplayedArea.Y = EndPoint.Y - CircleRadius
                    _DisplayedArea.Width = ParentCableIndicator.Width
                    _DisplayedArea.Height = StartPoint.Y - EndPoint.Y + ParentCableIndicator.Width
                Else
                    _DisplayedArea.X = EndPoint.X - CircleRadius
                    _DisplayedArea.Y = StartPoint.Y - CircleRadius
                    _DisplayedArea.Width = StartPoint.X - EndPoint.X + ParentCableIndicator.Width
                    _DisplayedArea.Height = ParentCableIndicator.Width
                End If

            End If

            Return _DisplayedArea
        End Get
    End Property

    Private ReadOnly Property CableRepresentationPath As GraphicsPath
        Get

            If _CableRepresentationPath Is Nothing Then
                _CableRepresentationPath = VeltaNoCommonControlTools.GetRoundedRectangleGraphicsPath(DisplayedArea, 200)
            End If

            Return _CableRepresentationPath
        End Get
    End Property

#End Region

#Region "Public methods"
    ''' <summary>
    ''' Frees only the path. The cached area is kept, so the next path read rebuilds the same shape.
    ''' </summary>
    Public Sub Dispose()

        If _CableRepresentationPath IsNot Nothing Then
            _CableRepresentationPath.Dispose()
        End If

        _CableRepresentationPath = Nothing
    End Sub

    ''' <summary>
    ''' Sets the end point only; an area already computed is not recalculated.
    ''' </summary>
    Public Sub Close(ByVal EndPoint As Point)
        _EndPoint = EndPoint
    End Sub

#End Region

#Region "Private methods"
#End Region

#Region "Construction/Destruction"
    ''' <summary>
    ''' Without an end point, the end defaults to (0, 0) until Close is called.
    ''' </summary>
    Sub New(ByVal ParentCableIndicator As VeltaNoCableIndicator, ByVal RepresentedCable As VeltaNoCable, ByVal StartPoint As Point, Optional ByVal EndPoint As Point = Nothing)
        Me._ParentCableIndicator = ParentCableIndicator
        Me._StartPoint = StartPoint
        Me._RepresentedCable = RepresentedCable
        _EndPoint = EndPoint
    End Sub

#End Region


End Class
