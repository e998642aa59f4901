' Wraps one Point in Coordinates, built from X and Y, from a Point, or left at its default.
Imports System.Drawing

Public Class VeltaNoPoint

    Public Sub New()

    End Sub

    Public Sub New(ByVal X As Integer, ByVal Y As Integer)
        Coordinates = New Point(X, Y)
    End Sub

    Public Sub New(ByVal SourcePoint As Point)
        Coordinates = SourcePoint
    End Sub

    Public Property Coordinates As Point

End Class
