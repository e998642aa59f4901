Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public Class VeltaNoTerminalStripStackForm
    Inherits VeltaNoMessageBox

    ''' <summary>
    ''' 2 levels image holder
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _TwoLevelPictureBox As PictureBox

    ''' <summary>
    ''' 3 levels image holder
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _ThreeLevelPictureBox As PictureBox

    ''' <summary>
    ''' 4 levels image holder
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _FourLevelPictureBox As PictureBox

    ''' <summary>
    ''' Split IO stack control
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _SplitPictureBox As PictureBox

    ''' <summary>
    ''' Sequential IO stack control
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _SequentialPictureBox As PictureBox

End Class
