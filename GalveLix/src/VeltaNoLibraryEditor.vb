' Builds the library editor's controls and holds the state that the display methods use. The
' editor nests a tray container, which holds the folder tray that scrolls. The current library
' drives a file watcher on its file and is cached per root object in Libraries. Theme colours,
' pens and brushes are created lazily and chosen on every read from Session.DarkMode, so a theme
' change shows on the next paint. The drag and auto-scroll fields at the end are set by the tray
' mouse handlers and read by SetAutoScrollDelta and the timer.
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports ElviNo.VeltaNoGlobalStuff
Imports System.Drawing.Drawing2D
Partial Public Class VeltaNoLibraryEditor
    Inherits PictureBox
    Implements IVeltaNoLibraryEditor, IVeltaNoMenuCaller, IVeltaNoScrollableControl

    ''' <summary>
    ''' Fills its parent and nests the tray inside its scrolling container. AllowDrop is set on the
    ''' tray so that the tray's DragDrop handler can fire.
    ''' </summary>
    Public Sub New()
        Me.Dock = DockStyle.Fill
        Font = New System.Drawing.Font("Arial", 9, FontStyle.Bold)
        BackColor = Color.FromArgb(255, 230, 230, 230)
        Me.Controls.Add(_LibraryFolderTrayContainer)
        LibraryFolderTrayContainer.Controls.Add(LibraryFolderTray)
        LibraryFolderTray.AllowDrop = True
    End Sub

    Private ReadOnly Property LibraryFolderTrayContainer As New VeltaNoContainer
    ''' <summary>
    ''' Declared WithEvents so the tray's mouse and paint handlers can bind to it.
    ''' </summary>
    Private WithEvents _LibraryFolderTray As New PictureBox
    Private ReadOnly Property LibraryFolderTray As PictureBox
        Get
            Return _LibraryFolderTray
        End Get
    End Property

    ''' <summary>
    ''' All hover updates pass through here; the property setter then handles the repaint.
    ''' </summary>
    Private Sub SetMouseOverObject(ByVal UIItem As IVeltaNoUIItem)
        MouseOverObject = UIItem
    End Sub

    ''' <summary>
    ''' The getter loads the environment's default library the first time it is read. Because this
    ''' goes through the setter, a plain read can discard the viewers and start the file watcher.
    ''' </summary>
    Public Property CurrentLibrary As VeltaNoLibrary
        Get
            If _CurrentLibrary Is Nothing Then
                ' Me. reaches the setter (inside its own getter the bare name is the return value).
                Me.CurrentLibrary = Session.Environment(True).GetDefaultLibrary
            End If
            Return _CurrentLibrary
        End Get
        Set(ByVal value As VeltaNoLibrary)
            ' Assigning the same library does nothing, so the viewers are not rebuilt needlessly.
            If value Is _CurrentLibrary Then Exit Property
            ' Viewers are keyed by folders of the old library, so they are all removed before the
            ' switch.
            RemoveThumbnailViewers()
            _CurrentLibrary = value
            Session.CurrentLibrary = value
            Try
                If Not _CurrentLibrary Is Nothing Then
                    ' The directory and file-name filter limit the watcher to this library's own
                    ' file. The watcher is switched off when there is no library or when any step
                    ' fails.
                    LibraryFileWatcher.Path = IO.Path.GetDirectoryName(_CurrentLibrary.GetFullFilePath(Nothing))
                    LibraryFileWatcher.Filter = IO.Path.GetFileName(_CurrentLibrary.GetFullFilePath(Nothing))
                    LibraryFileWatcher.EnableRaisingEvents = True
                Else
                    LibraryFileWatcher.Path = ""
                    LibraryFileWatcher.EnableRaisingEvents = False
                End If
            Catch ex As Exception
                LibraryFileWatcher.EnableRaisingEvents = False
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Declared WithEvents so the folder-expanded, children-changed and value-changed handlers
    ''' follow whichever library is assigned.
    ''' </summary>
    Private WithEvents _CurrentLibrary As VeltaNoLibrary = Nothing

    ''' <summary>
    ''' Filled by SetLibrary. Keys are root objects or environment objects, so each one resolves to
    ''' its library again without another lookup.
    ''' </summary>
    Private ReadOnly Property Libraries As New Dictionary(Of VeltaNoObject, VeltaNoLibrary)

    Public Overloads Property Width As Integer Implements IVeltaNoLibraryEditor.Width
        Get
            Return MyBase.Width
        End Get
        Set(value As Integer)
            MyBase.Width = value
        End Set
    End Property

    Public Overrides Property Font As Font Implements IVeltaNoLibraryEditor.Font
        Get
            Return MyBase.Font
        End Get
        Set(value As Font)
            MyBase.Font = value
        End Set
    End Property

    ''' <summary>
    ''' Found from the control hierarchy on each read, so it is Nothing until the editor is placed
    ''' on a form.
    ''' </summary>
    Public ReadOnly Property ParentVeltaNoForm As VeltaNoForm
        Get
            Return VeltaNoControlDisplayTools.GetParentVeltaNoForm(Me)
        End Get
    End Property

    Public ReadOnly Property ParentVeltaNoContainer As VeltaNoContainer
        Get
            Return VeltaNoControlDisplayTools.GetVeltaNoContainer(Me)
        End Get
    End Property

    ''' <summary>
    ''' TryCast returns Nothing when the parent form is of another type. SetThumbnailViewer and
    ''' Refresh depend on this to decide whether to run.
    ''' </summary>
    Public ReadOnly Property ParentVeltaNoEditorForm As VeltaNoEditorForm
        Get
            Return TryCast(ParentVeltaNoForm, VeltaNoEditorForm)
        End Get
    End Property

    Public ReadOnly Property ParentVeltaNoLibrarySelector As VeltaNoLibrarySelector
        Get
            Return TryCast(ParentVeltaNoForm, VeltaNoLibrarySelector)
        End Get
    End Property

    ''' <summary>
    ''' Setting a different item repaints both the editor and the tray, because the hover highlight
    ''' can be in the header or among the folders.
    ''' </summary>
    Private Property MouseOverObject As IVeltaNoUIItem Implements IVeltaNoLibraryEditor.MouseOverObject
        Get
            Return _MouseOverObject
        End Get
        Set(ByVal value As IVeltaNoUIItem)
            If value Is MouseOverObject Then Exit Property
            _MouseOverObject = value
            Me.Invalidate()
            LibraryFolderTray.Invalidate()
        End Set
    End Property
    Private _MouseOverObject As IVeltaNoUIItem

    ''' <summary>
    ''' The hover item if it is a folder, otherwise Nothing; used to select a folder on right-click.
    ''' </summary>
    Public ReadOnly Property MouseOverFolder As VeltaNoLibraryFolder
        Get
            Return TryCast(MouseOverObject, VeltaNoLibraryFolder)
        End Get
    End Property

    Public ReadOnly Property ContourBrush As SolidBrush
        Get
            Select Case Session.DarkMode
                Case Is = True
                    Return _DarkModeContourBrush
                Case Else
                    Return _StandardContourBrush
            End Select
        End Get
    End Property
    Private ReadOnly _StandardContourBrush As New SolidBrush(Color.FromArgb(255, 120, 120, 120))
    Private ReadOnly _DarkModeContourBrush As New SolidBrush(Color.FromArgb(255, 200, 200, 200))

    ''' <summary>
    ''' Both pens are created together when either one is missing, and they are disposed when the
    ''' control is disposed.
    ''' </summary>
    Public ReadOnly Property ContourPen As Pen Implements IVeltaNoLibraryEditor.ContourPen
        Get
            If _StandardContourPen Is Nothing OrElse _DarkModeContourPen Is Nothing Then
                Using ContourBrush As New SolidBrush(Color.FromArgb(255, 120, 120, 120))
                    _StandardContourPen = New Pen(ContourBrush, 1)
                End Using
                Using ContourBrush As New SolidBrush(Color.FromArgb(255, 200, 200, 200))
                    _DarkModeContourPen = New Pen(ContourBrush, 1)
                End Using
            End If
            Select Case Session.DarkMode
                Case Is = True
                    Return _DarkModeContourPen
                Case Else
                    Return _StandardContourPen
            End Select
        End Get
    End Property
    Private _StandardContourPen As Pen
    Private _DarkModeContourPen As Pen

    ''' <summary>
    ''' Created lazily as a pair, like the pens; dark mode uses a light brush so text stays
    ''' readable.
    ''' </summary>
    Public ReadOnly Property FontBrush As SolidBrush Implements IVeltaNoLibraryEditor.FontBrush
        Get
            If _StandardFontBrush Is Nothing OrElse _DarkModeFontBrush Is Nothing Then
                _StandardFontBrush = New SolidBrush(Color.FromArgb(255, 78, 78, 78))
                _DarkModeFontBrush = New SolidBrush(Color.FromArgb(255, 230, 230, 230))
            End If
            Select Case Session.DarkMode
                Case Is = True
                    Return _DarkModeFontBrush
                Case Else
                    Return _StandardFontBrush
            End Select
        End Get
    End Property
    Private _StandardFontBrush As SolidBrush
    Private _DarkModeFontBrush As SolidBrush

    Public ReadOnly Property ParentVeltaNoUI As IVeltaNoUI Implements IVeltaNoControl.ParentVeltaNoUI, IVeltaNoView.ParentVeltaNoUI
        Get
            Return ParentVeltaNoForm
        End Get
    End Property

    ''' <summary>
    ''' Returns the theme background colour. Assignments are ignored, so the colour only follows
    ''' dark mode.
    ''' </summary>
    Public Overrides Property BackColor As Color Implements IVeltaNoLibraryEditor.BackColor
        Get
            Return BackGroundColor
        End Get
        Set(ByVal Value As Color)
            'Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Both icons come from the shared UIIcons table by key.
    ''' </summary>
    Public ReadOnly Property CollapsedIcon As Image Implements IVeltaNoLibraryEditor.CollapsedIcon
        Get
            Return VeltaNoForm.UIIcons.Item("CollapsedRowArrow")
        End Get
    End Property

    Public ReadOnly Property ExpendedIcon As Image Implements IVeltaNoLibraryEditor.ExpendedIcon
        Get
            Return VeltaNoForm.UIIcons.Item("ExpandedRowArrow")
        End Get
    End Property


    ''' <summary>
    ''' Maps each folder to its viewer. Each viewer's ParentVeltaNoContainer is the container added
    ''' to the tray, and the display methods move, hide or dispose that container.
    ''' </summary>
    Public ReadOnly Property ThumbnailViewers As New Dictionary(Of VeltaNoLibraryFolder, VeltaNoThumbnailViewer)

#Region "Multi-Phase Input Control"

    ''' <summary>
    ''' Set by SetMultiPhase to the phase-connection item last chosen.
    ''' </summary>
    Public Property MultiPhaseItem As VeltaNoRibbonItem Implements IVeltaNoLibraryEditor.MultiPhaseItem

    ''' <summary>
    ''' Both view flags always read False, and their setters ignore assignments.
    ''' </summary>
    Public Property GraphicalDisplayShown As Boolean Implements IVeltaNoView.GraphicalDisplayShown
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property TreeViewShown As Boolean Implements IVeltaNoView.TreeViewShown
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property
#End Region

    Public Property ThumbnailLocked As Boolean = False

#Region "Library file watcher"
    ''' <summary>
    ''' Declared WithEvents so the Changed handler binds; the CurrentLibrary setter sets its path
    ''' and filter.
    ''' </summary>
    Private WithEvents _LibraryFileWatcher As New IO.FileSystemWatcher
    Private ReadOnly Property LibraryFileWatcher As IO.FileSystemWatcher
        Get
            Return _LibraryFileWatcher
        End Get
    End Property
#End Region

    ''' <summary>
    ''' -1 marks the base width as not computed yet. Once computed it is cached, while the library's
    ''' indent is added on every read. Example: a scaling ratio of 1.25 gives CInt(268.75) = 269,
    ''' and an indent of 40 gives 309.
    ''' </summary>
    Private _MinimumWidth As Integer = -1
    Public ReadOnly Property MinimumWidth As Integer
        Get
            If _MinimumWidth < 0 Then _MinimumWidth = CInt(215 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio)
            If Not CurrentLibrary Is Nothing Then
                Return _MinimumWidth + CurrentLibrary.CurrentMaxIndentValue
            Else
                Return _MinimumWidth
            End If
        End Get
    End Property

    Public ReadOnly Property MaxThumbnailViewerHeight As Integer
        Get
            Return 300
        End Get
    End Property

    ''' <summary>
    ''' Last tray-local point seen during a captured drag.
    ''' </summary>
    Private Property MouseOverPosition As Point
    ''' <summary>
    ''' Created with this editor. The tray handlers reset it, ask it to move a folder, and draw its
    ''' position line.
    ''' </summary>
    Public ReadOnly Property FolderMovingPosition As New VeltaNoLibraryFolderMovingPosition(Me)

    ''' <summary>
    ''' Changing it repaints only the tray, where the drop target is shown.
    ''' </summary>
    Public Property DraggedOverFolder As VeltaNoLibraryFolder
        Get
            Return _DraggedOverFolder
        End Get
        Set(ByVal value As VeltaNoLibraryFolder)
            If value Is _DraggedOverFolder Then Exit Property
            _DraggedOverFolder = value
            LibraryFolderTray.Invalidate()
        End Set
    End Property
    Private _DraggedOverFolder As VeltaNoLibraryFolder

    ''' <summary>
    ''' A 3 px pen with round caps for the folder-move line, created lazily as a standard and dark
    ''' pair.
    ''' </summary>
    Public ReadOnly Property MovingFolderPen As Pen
        Get
            If _StandardMovingFolderPen Is Nothing OrElse _DarkModeMovingFolderPen Is Nothing Then
                _StandardMovingFolderPen = New Pen(Color.FromArgb(255, 50, 50, 50), 3)
                _StandardMovingFolderPen.EndCap = LineCap.Round
                _StandardMovingFolderPen.StartCap = LineCap.Round
                _DarkModeMovingFolderPen = New Pen(Color.FromArgb(255, 220, 220, 220), 3)
                _DarkModeMovingFolderPen.EndCap = LineCap.Round
                _DarkModeMovingFolderPen.StartCap = LineCap.Round
            End If
            Select Case Session.DarkMode
                Case Is = True
                    Return _DarkModeMovingFolderPen
                Case Else
                    Return _StandardMovingFolderPen
            End Select
        End Get
    End Property
    Private Property _StandardMovingFolderPen As Pen
    Private Property _DarkModeMovingFolderPen As Pen

    Private _LibraryCaptured As Boolean = False
    ''' <summary>
    ''' Cleared on tray mouse-down and set on the first captured move. Mouse-up tries a folder move
    ''' only when it is set, so a click without movement selects an item instead.
    ''' </summary>
    Private Property LibraryCaptured As Boolean
        Get
            Return _LibraryCaptured
        End Get
        Set(ByVal value As Boolean)
            _LibraryCaptured = value
        End Set
    End Property

    Private _SuspendRefresh As Boolean = False
    ''' <summary>
    ''' Clearing it calls Refresh once; setting it to its current value does nothing. Draw and
    ''' Refresh do nothing while it is True.
    ''' </summary>
    Public Property SuspendRefresh As Boolean Implements IVeltaNoLibraryEditor.SuspendRefresh
        Get
            Return _SuspendRefresh
        End Get
        Set(ByVal value As Boolean)
            If _SuspendRefresh = value Then Exit Property
            _SuspendRefresh = value
            If Not value Then Refresh()
        End Set
    End Property

    Private ReadOnly Property AlphabeticalOrderButton As New VeltaNoLibraryAlphabeticalOrderButton(Me)

    ''' <summary>
    ''' Color.FromArgb values are never IsEmpty, so the pair is built only on the first read.
    ''' </summary>
    Private ReadOnly Property BackGroundColor As Color Implements IVeltaNoLibraryEditor.BackGroundColor
        Get
            If _StandardBackGroundColor.IsEmpty OrElse _DarkModeBackGroundColor.IsEmpty Then
                _StandardBackGroundColor = Color.FromArgb(255, 210, 210, 210)
                _DarkModeBackGroundColor = Color.FromArgb(255, 78, 78, 78)
            End If
            Select Case Session.DarkMode
                Case Is = True
                    Return _DarkModeBackGroundColor
                Case Else
                    Return _StandardBackGroundColor
            End Select
        End Get
    End Property
    Private Property _StandardBackGroundColor As Color
    Private Property _DarkModeBackGroundColor As Color

    ''' <summary>
    ''' Alpha 150 makes the selection highlight semi-transparent over what is already drawn.
    ''' </summary>
    Private ReadOnly Property SelectedBackGroundColor As Color Implements IVeltaNoLibraryEditor.SelectedBackGroundColor
        Get
            If _StandardSelectedBackGroundColor.IsEmpty OrElse _DarkModeSelectedBackGroundColor.IsEmpty Then
                _StandardSelectedBackGroundColor = Color.FromArgb(150, 210, 210, 210)
                _DarkModeSelectedBackGroundColor = Color.FromArgb(150, 100, 100, 100)
            End If
            Select Case Session.DarkMode
                Case Is = True
                    Return _DarkModeSelectedBackGroundColor
                Case Else
                    Return _StandardSelectedBackGroundColor
            End Select
        End Get
    End Property

    Private Property _StandardSelectedBackGroundColor As Color
    Private Property _DarkModeSelectedBackGroundColor As Color

    Private ReadOnly Property MouseOverBackGroundColor As Color Implements IVeltaNoLibraryEditor.MouseOverBackGroundColor
        Get
            If _StandardMouseOverBackGroundColor.IsEmpty OrElse _DarkModeMouseOverBackGroundColor.IsEmpty Then
                _StandardMouseOverBackGroundColor = Color.FromArgb(150, 200, 200, 200)
                _DarkModeMouseOverBackGroundColor = Color.FromArgb(150, 90, 90, 90)
            End If
            Select Case Session.DarkMode
                Case Is = True
                    Return _DarkModeMouseOverBackGroundColor
                Case Else
                    Return _StandardMouseOverBackGroundColor
            End Select
        End Get
    End Property

    Private Property _StandardMouseOverBackGroundColor As Color
    Private Property _DarkModeMouseOverBackGroundColor As Color

    ''' <summary>
    ''' Both points are in absolute coordinates: tray Y plus the container's RealArea Y.
    ''' SetAutoScrollDelta compares them for its 5 px dead zone and edge bands.
    ''' </summary>
    Private Property InitialCaptureMousePosition As Point
    Private Property CurrentAbsoluteMousePosition As Point
    ''' <summary>
    ''' Holds +10, -10 or 0 and is passed as the wheel amount of the synthetic scroll events.
    ''' </summary>
    Private Property AutoScrollDelta As Integer
    Private WithEvents _ScrollTimer As New Timer
    Private ReadOnly Property ScrollTimer As Timer
        Get
            Return _ScrollTimer
        End Get
    End Property
    ''' <summary>
    ''' Set by captured tray moves and cleared on tray mouse-up or drop. While it is False,
    ''' auto-scroll stops.
    ''' </summary>
    Private Property DragOccuring As Boolean

End Class
