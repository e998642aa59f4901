' Draws a small sort button in the header of a library editor and handles its clicks; the button
' cycles folder alphabetical ordering through none, A to Z and Z to A. The button has no control
' of its own: the parent editor passes in its Graphics to Draw, a mouse position to HitTest, calls
' Clicked on a press and sets MouseOver. Each drawing member depends on CurrentLibrary and either
' returns early or gets an empty area when it is Nothing. Pens and brushes are created lazily in
' light and dark pairs, and their getters pick one from the session DarkMode flag on each call, so
' a theme switch shows at the next paint.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class VeltaNoLibraryAlphabeticalOrderButton
    Private _MouseOver As Boolean

    Sub New(ParentLibraryEditor As VeltaNoLibraryEditor)
        If ParentLibraryEditor Is Nothing Then Exit Sub
        _ParentLibraryEditor = ParentLibraryEditor
    End Sub

    Private _ParentLibraryEditor As VeltaNoLibraryEditor

    ReadOnly Property ParentLibraryEditor As VeltaNoLibraryEditor
        Get
            Return _ParentLibraryEditor
        End Get
    End Property

    Private _LetterFont As Font = Nothing
    Private _StandardLetterBrush As SolidBrush = Nothing
    Private _DarkModeLetterBrush As SolidBrush = Nothing

    Private ReadOnly Property DisplayedArea As Rectangle
        Get
            Dim Res As Rectangle = New Rectangle
            ' The button is a rectangle twice as wide as it is tall, 4 pixels shorter than the
            ' library header, inset 4 pixels from the editor's right edge and placed at Y = 3. For
            ' a header 24 high in an editor 500 wide this gives height 20, width 40 and X = 456.
            ' Without a current library the area stays an empty rectangle at the origin, so
            ' HitTest matches nothing.
            If ParentLibraryEditor.CurrentLibrary IsNot Nothing Then
                Res.Height = ParentLibraryEditor.CurrentLibrary.HeaderDisplayedArea.Height - 4
                Res.Width = 2 * Res.Height
                Res.X = ParentLibraryEditor.Width - Res.Width - 4
                Res.Y = 3
            End If
            Return Res
        End Get
    End Property

    ''' <summary>
    ''' Shared by all instances: the light and dark brushes are created together on first use and
    ''' then reused, and only the choice between them depends on the current theme.
    ''' </summary>
    Private Shared _StandardMouseOverBrush As SolidBrush = Nothing
    Private Shared _DarkModeMouseOverBrush As SolidBrush = Nothing

    Private ReadOnly Property MouseOverBrush As SolidBrush
        Get
            If _StandardMouseOverBrush Is Nothing OrElse _DarkModeMouseOverBrush Is Nothing Then
                _StandardMouseOverBrush = New SolidBrush(Color.FromArgb(50, 78, 78, 78))
                _DarkModeMouseOverBrush = New SolidBrush(Color.FromArgb(50, 230, 230, 230))
            End If
            Select Case ElviNo.VeltaNoGlobalStuff.Session.DarkMode
                Case True : Return _DarkModeMouseOverBrush
                Case Else : Return _StandardMouseOverBrush
            End Select
        End Get
    End Property

    Private Shared _StandardContourPen As Pen = Nothing
    Private Shared _DarkModeContourPen As Pen = Nothing

    ''' <summary>
    ''' Follows the same lazy shared pattern as MouseOverBrush; these 1 pixel outlines mark the
    ''' button as idle.
    ''' </summary>
    Private ReadOnly Property ContourPen As Pen
        Get
            If _StandardContourPen Is Nothing OrElse _DarkModeContourPen Is Nothing Then
                Using MyBrush As SolidBrush = New SolidBrush(Color.FromArgb(255, 78, 78, 78))
                    _StandardContourPen = New Pen(MyBrush, 1)
                End Using
                Using MyBrush As SolidBrush = New SolidBrush(Color.FromArgb(255, 230, 230, 230))
                    _DarkModeContourPen = New Pen(MyBrush, 1)
                End Using
            End If
            Select Case ElviNo.VeltaNoGlobalStuff.Session.DarkMode
                Case True : Return _DarkModeContourPen
                Case Else : Return _StandardContourPen
            End Select
        End Get
    End Property

    ''' <summary>
    ''' This thicker 2 pixel pair in green tones is used by Draw whenever the ordering is AtoZ or
    ''' ZtoA.
    ''' </summary>
    Private Shared _StandardActiveContourPen As Pen = Nothing
    Private Shared _DarkModeActiveContourPen As Pen = Nothing

    Private ReadOnly Property ActiveContourPen As Pen
        Get
            If _StandardActiveContourPen Is Nothing OrElse _DarkModeActiveContourPen Is Nothing Then
                Using MyBrush As SolidBrush = New SolidBrush(Color.FromArgb(255, 99, 135, 0))
                    _StandardActiveContourPen = New Pen(MyBrush, 2)
                End Using
                Using MyBrush As SolidBrush = New SolidBrush(Color.FromArgb(255, 155, 216, 0))
                    _DarkModeActiveContourPen = New Pen(MyBrush, 2)
                End Using
            End If
            Select Case ElviNo.VeltaNoGlobalStuff.Session.DarkMode
                Case True : Return _DarkModeActiveContourPen
                Case Else : Return _StandardActiveContourPen
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Unlike the shared pens, these brushes belong to each instance. The disabled pair greys the
    ''' arrow when no sort is active, and the enabled pair draws it in a stronger shade when one is.
    ''' </summary>
    Private _StandardDisabledArrowBrush As SolidBrush = Nothing
    Private _DarkModeDisabledArrowBrush As SolidBrush = Nothing
    Private _StandardEnabledArrowBrush As SolidBrush = Nothing
    Private _DarkModeEnabledArrowBrush As SolidBrush = Nothing

    ''' <summary>
    ''' The font is created once per instance on first access and reused for every paint.
    ''' </summary>
    Private ReadOnly Property LetterFont As Font
        Get
            If _LetterFont Is Nothing Then
                _LetterFont = New Font("Arial", 9, FontStyle.Bold)
            End If
            Return _LetterFont
        End Get
    End Property

    Private ReadOnly Property LetterBrush As SolidBrush
        Get
            If _StandardLetterBrush Is Nothing OrElse _StandardLetterBrush Is Nothing Then
                _StandardLetterBrush = New SolidBrush(Color.FromArgb(255, 78, 78, 78))
                _DarkModeLetterBrush = New SolidBrush(Color.FromArgb(255, 230, 230, 230))
            End If
            Select Case ElviNo.VeltaNoGlobalStuff.Session.DarkMode
                Case True : Return _DarkModeLetterBrush
                Case Else : Return _StandardLetterBrush
            End Select
        End Get
    End Property

    Private ReadOnly Property DisabledArrowBrush As SolidBrush
        Get
            If _StandardDisabledArrowBrush Is Nothing OrElse _DarkModeDisabledArrowBrush Is Nothing Then
                _StandardDisabledArrowBrush = New SolidBrush(Color.FromArgb(255, 130, 130, 130))
                _DarkModeDisabledArrowBrush = New SolidBrush(Color.FromArgb(255, 170, 170, 170))
            End If
            Select Case ElviNo.VeltaNoGlobalStuff.Session.DarkMode
                Case True : Return _DarkModeDisabledArrowBrush
                Case Else : Return _StandardDisabledArrowBrush
            End Select
        End Get
    End Property

    Private ReadOnly Property EnabledArrowBrush As SolidBrush
        Get
            If _StandardEnabledArrowBrush Is Nothing OrElse _DarkModeEnabledArrowBrush Is Nothing Then
                _StandardEnabledArrowBrush = New SolidBrush(Color.FromArgb(255, 50, 50, 50))
                _DarkModeEnabledArrowBrush = New SolidBrush(Color.FromArgb(255, 200, 200, 200))
            End If
            Select Case ElviNo.VeltaNoGlobalStuff.Session.DarkMode
                Case True : Return _DarkModeEnabledArrowBrush
                Case Else : Return _StandardEnabledArrowBrush
            End Select
        End Get
    End Property

    Property MouseOver As Boolean
        Get
            Return _MouseOver
        End Get
        Set(value As Boolean)
            ' The button paints onto the editor's own surface, so a real change of hover state
            ' repaints the whole parent editor.
            If value = MouseOver Then Exit Property
            _MouseOver = value
            ParentLibraryEditor.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Paint order matters: the hover fill goes first so that the outline, letter and arrow stay
    ''' visible on top of it. The choice of outline pen signals whether any ordering is active.
    ''' </summary>
    Sub Draw(LibraryEditorGraphics As Graphics)
        If ParentLibraryEditor.CurrentLibrary Is Nothing Then Exit Sub
        DrawMouseOverBackground(LibraryEditorGraphics)
        Using ButtonsGraphicsPath As GraphicsPath = ElviNo.VeltaNoCommonControlTools.GetRoundedRectangleGraphicsPath(DisplayedArea, 3)
            Select Case ParentLibraryEditor.CurrentLibrary.FolderAlphabeticalOrderDisplay
                Case ElviNo.VeltaNoLibrary.AlphabeticalSortValues.None
                    LibraryEditorGraphics.DrawPath(ContourPen, ButtonsGraphicsPath)
                Case Else
                    LibraryEditorGraphics.DrawPath(ActiveContourPen, ButtonsGraphicsPath)
            End Select
        End Using
        DrawALetter(LibraryEditorGraphics)
        DrawSortArrow(LibraryEditorGraphics)
    End Sub

    Private Sub DrawMouseOverBackground(LibraryEditorGraphics As Graphics)
        If MouseOver Then
            Using ButtonsGraphicsPath As GraphicsPath = ElviNo.VeltaNoCommonControlTools.GetRoundedRectangleGraphicsPath(DisplayedArea, 3)
                LibraryEditorGraphics.FillPath(MouseOverBrush, ButtonsGraphicsPath)
            End Using
        End If
    End Sub

    Private Sub DrawALetter(LibraryEditorGraphics As Graphics)
        ' The letter sits 3 pixels right of and 2 pixels below the button's top-left corner, in
        ' the left half; the arrow uses the right half.
        Dim Loc As Point = DisplayedArea.Location
        Loc.Offset(New Point(3, 2))
        LibraryEditorGraphics.DrawString("A", LetterFont, LetterBrush, Loc)
    End Sub

    Private Sub DrawSortArrow(LibraryEditorGraphics As Graphics)
        If ParentLibraryEditor.CurrentLibrary Is Nothing Then Exit Sub
        Dim Pbrush As SolidBrush = Nothing
        Dim Start, Middle, Last As Point
        ' The arrow is a filled triangle in the right half of the button. For None and AtoZ its
        ' flat edge lies 5 pixels below the top and its apex points down to 5 pixels above the
        ' bottom; ZtoA flips it to point up. With an area at X = 100, Y = 3, 40 by 20: Start is
        ' (120, 8), Middle is (137, 8), and Last is at X = 120 + CInt(8.5) = 128, because CInt
        ' rounds halves to even, with Y = 18.
        Select Case ParentLibraryEditor.CurrentLibrary.FolderAlphabeticalOrderDisplay
            Case ElviNo.VeltaNoLibrary.AlphabeticalSortValues.None, ElviNo.VeltaNoLibrary.AlphabeticalSortValues.AtoZ
                Start = New Point(DisplayedArea.Right - CInt(DisplayedArea.Width / 2), DisplayedArea.Y + 5)
                Middle = New Point(DisplayedArea.Right - 3, Start.Y)
                Last = New Point(Start.X + CInt((Middle.X - Start.X) / 2), DisplayedArea.Bottom - 5)
                ' None shares the downward shape but is drawn in the disabled grey so that it
                ' reads as inactive.
                If ParentLibraryEditor.CurrentLibrary.FolderAlphabeticalOrderDisplay = ElviNo.VeltaNoLibrary.AlphabeticalSortValues.None Then
                    Pbrush = DisabledArrowBrush
                Else
                    Pbrush = EnabledArrowBrush
                End If
            Case Else
                Pbrush = EnabledArrowBrush
                Start = New Point(DisplayedArea.Right - CInt(DisplayedArea.Width / 2), DisplayedArea.Bottom - 5)
                Middle = New Point(DisplayedArea.Right - 3, Start.Y)
                Last = New Point(Start.X + CInt((Middle.X - Start.X) / 2), DisplayedArea.Y + 5)
        End Select
        ' CloseFigure adds the third edge, from Last back to Start, before the fill.
        Using ArrowPath As GraphicsPath = New GraphicsPath
            ArrowPath.AddLine(Start, Middle)
            ArrowPath.AddLine(Middle, Last)
            ArrowPath.CloseFigure()
            LibraryEditorGraphics.FillPath(Pbrush, ArrowPath)
        End Using
    End Sub

    Function HitTest(MousePosition As Point) As Boolean
        If DisplayedArea.Contains(MousePosition) Then Return True
        Return False
    End Function

    Sub Clicked()
        If ParentLibraryEditor.CurrentLibrary Is Nothing Then Exit Sub
        ' Each click first collapses all folders and lets the editor hide thumbnail viewers. It
        ' then advances one step through None, AtoZ, ZtoA and back to None, and copies the new
        ' value into the session folder order setting.
        ParentLibraryEditor.CurrentLibrary.CollapseAllFolders()
        ParentLibraryEditor.HideThumbnailViewersIfNeeded()
        'Just run one iteration...
        Select Case ParentLibraryEditor.CurrentLibrary.FolderAlphabeticalOrderDisplay
            Case ElviNo.VeltaNoLibrary.AlphabeticalSortValues.None
                ParentLibraryEditor.CurrentLibrary.FolderAlphabeticalOrderDisplay = ElviNo.VeltaNoLibrary.AlphabeticalSortValues.AtoZ
            Case ElviNo.VeltaNoLibrary.AlphabeticalSortValues.AtoZ
                ParentLibraryEditor.CurrentLibrary.FolderAlphabeticalOrderDisplay = ElviNo.VeltaNoLibrary.AlphabeticalSortValues.ZtoA
            Case ElviNo.VeltaNoLibrary.AlphabeticalSortValues.ZtoA
                ParentLibraryEditor.CurrentLibrary.FolderAlphabeticalOrderDisplay = ElviNo.VeltaNoLibrary.AlphabeticalSortValues.None
        End Select
        'Saves the new settings...
        ElviNo.VeltaNoGlobalStuff.Session.LibraryFolderOrder = ParentLibraryEditor.CurrentLibrary.FolderAlphabeticalOrderDisplay
    End Sub

End Class
