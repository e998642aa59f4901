Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Quick per-pixel access to a bitmap: its pixels are copied once into an array (32 bpp ARGB),
''' read and written there, and copied back into the bitmap when disposed, unless it was opened
''' read-only.
''' </summary>
Public Class FastPix
    Implements IDisposable

    Private ReadOnly _Bitmap As Bitmap
    Private ReadOnly _ReadOnly As Boolean
    Private ReadOnly _Data As BitmapData
    Private ReadOnly _Pixels() As Integer
    Private _Disposed As Boolean

    Public Sub New(ByVal SourceBitmap As Bitmap, ByVal [ReadOnly] As Boolean)
        _Bitmap = SourceBitmap
        _ReadOnly = [ReadOnly]
        Dim Mode As ImageLockMode = If([ReadOnly], ImageLockMode.ReadOnly, ImageLockMode.ReadWrite)
        _Data = _Bitmap.LockBits(New Rectangle(0, 0, _Bitmap.Width, _Bitmap.Height), Mode, PixelFormat.Format32bppArgb)
        ReDim _Pixels(_Bitmap.Width * _Bitmap.Height - 1)
        ' Stride is the row length in bytes, 4 bytes per pixel plus any padding.
        For Row As Integer = 0 To _Bitmap.Height - 1
            Marshal.Copy(_Data.Scan0 + Row * _Data.Stride, _Pixels, Row * _Bitmap.Width, _Bitmap.Width)
        Next
    End Sub

    Public Function GetPixel(ByVal X As Integer, ByVal Y As Integer) As Color
        Return Color.FromArgb(_Pixels(Y * _Bitmap.Width + X))
    End Function

    Public Sub SetPixel(ByVal X As Integer, ByVal Y As Integer, ByVal PixelColor As Color)
        _Pixels(Y * _Bitmap.Width + X) = PixelColor.ToArgb
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _Disposed Then Exit Sub
        _Disposed = True
        If Not _ReadOnly Then
            For Row As Integer = 0 To _Bitmap.Height - 1
                Marshal.Copy(_Pixels, Row * _Bitmap.Width, _Data.Scan0 + Row * _Data.Stride, _Bitmap.Width)
            Next
        End If
        _Bitmap.UnlockBits(_Data)
    End Sub
End Class
