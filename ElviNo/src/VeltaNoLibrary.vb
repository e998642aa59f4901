' Holds a library of graphical objects as a work object. Its direct children are library folders,
' which the library editor draws as a scrollable tray under the library header, and library class
' folders, which tie a class to the graphical objects used for it. Views of those children are
' cached on first read and are sorted when a folder sort is set: top-level folders, folders at
' every depth, class folders, and one cross-reference block per class. ResetCashedValues clears
' these caches, and the add/remove hooks patch them. The Default* properties read the first
' graphical object of the best-fitting class folder, and they write by emptying that folder and
' pasting the new object into it. Upgrade runs a fixed series of steps, each gated by
' ShouldUpgrade, that load catalogue symbols into folders, then runs the base upgrade and applies
' the session's folder order.
Imports RalraRia
Imports System.Drawing.Drawing2D
Imports WW
Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Forms
Imports ElviNo.VeltaNoIO
Partial Public Class VeltaNoLibrary
    Inherits VeltaNoWorkObject
    Implements IVeltaNoUIItem


#Region "    Enums   "

    ''' <summary>
    ''' Symbol standard choices. The SymbolStandard getter only ever yields IEEE or IEC from the
    ''' stored text. Setting Legacy or ANSI16_5_0 stores the IEC text, so those two members are
    ''' never read back.
    ''' </summary>
    Public Enum SymbolStandards
        IEEE
        IEC
        Legacy
        ANSI16_5_0
    End Enum

    ''' <summary>
    ''' Sort order for the top-level folders returned by LibraryFolders. AtoZ and ZtoA have the same
    ''' values as Increasing and Decreasing, so each pair is one value in comparisons and Select
    ''' Case. None is 0 and keeps the children's own order.
    ''' </summary>
    Public Enum AlphabeticalSortValues As Integer
        None
        Increasing
        Decreasing
        AtoZ = Increasing
        ZtoA = Decreasing
    End Enum

#End Region


#Region "   Constructors    "

    ''' <summary>
    ''' Creates the object through the base's blank-creation path. No name is applied here.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Creates a library under CurrentParent, passing "Library" as the fixed text argument to the
    ''' base along with the system and read-only flags. The given Name is applied only after the
    ''' base constructor succeeds.
    ''' </summary>
    Public Sub New(ByVal CurrentParent As VeltaNoObject, ByVal Name As String, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal ForLoad As Boolean = False, Optional ByVal CurrentEnvironment As VeltaNoEnvironment = Nothing)
        MyBase.New(CurrentParent, "Library", Nothing, IsSystem, [ReadOnly], False, Nothing, False, CurrentEnvironment)

        ' If the base reports CreationError, the constructor returns at once and the object keeps
        ' no name.
        If CreationError Then Exit Sub
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Declares the library's settings and their defaults. "Title block position" is a forced list
    ''' of four vbCrLf-separated choices and defaults to "Lower right corner".
    ''' FlagCurrentVersionUsed is called only after every setting has been added.
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()
        AddSetting("Default Title Block", VeltaNoSetting.Types.VeltaNoObject, "", False, False, True, False)
        AddSetting("Title block position", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, "Lower right corner" & vbCrLf & "Lower left corner" & vbCrLf & "Top right corner" & vbCrLf & "Top left corner", "Lower right corner", False, False, True, False)
        AddSetting("Default Connection", VeltaNoSetting.Types.VeltaNoObject, "", False, False, True, False)
        AddSetting("Last opened folder", VeltaNoSetting.Types.Text, "", False, False, True, False)
        AddSetting("Default Cable indicator", VeltaNoSetting.Types.VeltaNoObject, "", False, False, True, False)
        AddSetting("Default terminal symbol", VeltaNoSetting.Types.VeltaNoObject, "", False, False, True, False)

        AddSetting("Last rail used", VeltaNoSetting.Types.Text, "", False, False, False, False)
        AddSetting("Last wire duct used", VeltaNoSetting.Types.Text, "", False, False, False, False)

        FlagCurrentVersionUsed()
    End Sub

#End Region

#Region "   Properties  "

    ''' <summary>
    ''' -1 means "not measured yet" for both fields. HeaderHeight and ReferenceTextHeight fill them
    ''' lazily, and ResetCashedValues does not reset them.
    ''' </summary>
    Private _HeaderHeight As Integer = -1
    Private _ReferenceTextHeight As Integer = -1
    ''' <summary>
    ''' Header rectangle inset one pixel from the top and left. The width leaves a 3 px margin and
    ''' the height a 2 px margin. Example: editor width 200 and HeaderHeight 21 give (1, 1, 197,
    ''' 19), whose Bottom is 20. An editor must be open when this is read.
    ''' </summary>
    Public ReadOnly Property HeaderDisplayedArea() As Rectangle
        Get
            Return New Rectangle With {.X = 1, .Y = 1, .Width = ParentLibraryEditor.Width - 3, .Height = HeaderHeight - 2}
        End Get
    End Property

    Private _FolderTrayOffSet As Integer
    ''' <summary>
    ''' Vertical scroll offset of the folder tray. The setter keeps it at zero or below, clamps
    ''' out-of-range values instead of rejecting them, and repaints the editor on every change.
    ''' </summary>
    Public Property FolderTrayOffSet() As Integer
        Get
            Return _FolderTrayOffSet
        End Get
        Set(ByVal value As Integer)
            If value = _FolderTrayOffSet Then Exit Property
            ' Select Case True takes the first true case. A positive value snaps to 0. A move
            ' further down is clamped once the last folder's header already sits within one header
            ' height below the library header. Any other value is stored as given.
            Select Case True
                Case value > 0
                    'Means can't push down further
                    _FolderTrayOffSet = 0
                ' The clamp scrolls by all folders but one. Example: 5 top-level folders with
                ' HeaderHeight 21 give -5*21+21 = -84, an offset of four header heights.
                Case value < _FolderTrayOffSet And LastFolderPosition < HeaderDisplayedArea.Bottom + HeaderHeight
                    'Means can't go any lower
                    _FolderTrayOffSet = -1 * LibraryFolders.Count * HeaderHeight + HeaderHeight
                Case Else
                    _FolderTrayOffSet = value
            End Select

            ' Invalidate makes the editor repaint with the new offset. This needs an open editor.
            ParentLibraryEditor.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Folder header height is the text height plus 40 %, rounded by CInt. Example: text height 15
    ''' gives 15 + 6 = 21, and 13 gives 13 + CInt(5.2) = 18. While no editor is reachable it returns
    ''' 1 without caching, so the real value is measured once an editor exists.
    ''' </summary>
    Public ReadOnly Property HeaderHeight() As Integer
        Get
            If ParentLibraryEditor Is Nothing Then
                Return 1
            Else
                If _HeaderHeight = -1 Then
                    _HeaderHeight = ReferenceTextHeight + CInt(0.4 * ReferenceTextHeight)
                End If

                Return _HeaderHeight
            End If
        End Get
    End Property

    ''' <summary>
    ''' Measures "TEST" with TextRenderer in the editor font and caches the height on first success.
    ''' While no editor is reachable it stays -1, and the next read tries again.
    ''' </summary>
    Public ReadOnly Property ReferenceTextHeight() As Integer
        Get
            If _ReferenceTextHeight < 0 Then
                If ParentLibraryEditor IsNot Nothing Then
                    Dim RefSize As Size
                    RefSize = TextRenderer.MeasureText("TEST", ParentLibraryEditor.Font)
                    _ReferenceTextHeight = RefSize.Height
                End If
            End If

            Return _ReferenceTextHeight

        End Get
    End Property


    ''' <summary>
    ''' Y of the last top-level folder's header area, used by the FolderTrayOffSet clamp. Any
    ''' exception while reading it yields 0.
    ''' </summary>
    Private ReadOnly Property LastFolderPosition() As Integer
        Get
            Try
                Dim LastFolder As VeltaNoLibraryFolder = LibraryFolders.List.Item(LibraryFolders.Count - 1)

                Return LastFolder.HeaderDisplayedArea.Y
            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Name, so the value is read and written through the class's "Name" property
    ''' definition on this object. DisplayedLabel, the "Symbol library" delete guards and the header
    ''' text all go through this property.
    ''' </summary>
    Public Shadows Property Name() As String
        Get
            Return [Class].Item("Name", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            [Class].Item("Name", True).SetValue(Me, value, True, False)
        End Set
    End Property

    ''' <summary>
    ''' UseExtendedLabel is ignored. DrawHeader draws this label next to the icon.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Finds the editor from the active UI, preferring the opened library selector's editor over
    ''' the opened editor's. Returns Nothing when there is no UI or neither is open. Many members
    ''' below use it without a check and so need an open editor.
    ''' </summary>
    Public ReadOnly Property ParentLibraryEditor() As VeltaNoInterfaces.IVeltaNoLibraryEditor
        Get
            If Session.ActiveUI Is Nothing Then Return Nothing
            If Session.ActiveUI.GetOpenedLibrarySelector IsNot Nothing Then
                Return Session.ActiveUI.GetOpenedLibrarySelector.LibraryEditor
            Else
                If Session.ActiveUI.GetOpenedEditor IsNot Nothing Then
                    Return Session.ActiveUI.GetOpenedEditor.LibraryEditor
                Else
                    Return Nothing
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Cache of direct child folders. It is built on first read, patched by
    ''' AddObjectToChildrenCashes and RemoveObjectFromChildrenCashes, and dropped by
    ''' ResetCashedValues.
    ''' </summary>
    Private _CashedLibraryFolders As VeltaNoDictionary
    Public ReadOnly Property LibraryFolders() As VeltaNoDictionary
        Get

            ' Only direct children that are VeltaNoLibraryFolder are taken. Nested folders are
            ' collected by AllLibraryFolders instead.
            If _CashedLibraryFolders Is Nothing Then
                _CashedLibraryFolders = New VeltaNoDictionary
                For Each CurrentObject As VeltaNoBaseObject In Children.List
                    Dim CurrentVeltaNoObject As VeltaNoObject
                    CurrentVeltaNoObject = CurrentObject


                    Dim CurrentLibraryFolder As VeltaNoLibraryFolder
                    CurrentLibraryFolder = TryCast(CurrentVeltaNoObject, VeltaNoLibraryFolder)
                    If CurrentLibraryFolder Is Nothing Then Continue For
                    _CashedLibraryFolders.Add(CurrentLibraryFolder, "")
                Next

                ' Folders are keyed by DisplayedLabel for sorting. How two folders with the same
                ' label are handled depends on VeltaNoSortedDictionary.Add.
                If FolderAlphabeticalOrderDisplay <> AlphabeticalSortValues.None Then
                    ' The sorted dictionary's order is used as is for Increasing and reversed for
                    ' Decreasing. A new VeltaNoDictionary built from that list replaces the
                    ' unsorted one.
                    Dim TempSortedFoldres As New VeltaNoSortedDictionary
                    For Each CurrentLibraryFolder As VeltaNoLibraryFolder In _CashedLibraryFolders.List
                        TempSortedFoldres.Add(CurrentLibraryFolder.DisplayedLabel, CurrentLibraryFolder)
                    Next

                    _CashedLibraryFolders = New VeltaNoDictionary(TempSortedFoldres.List)
                    If FolderAlphabeticalOrderDisplay = AlphabeticalSortValues.Decreasing Then _CashedLibraryFolders.List.Reverse()
                End If

            End If


            Return _CashedLibraryFolders
        End Get
    End Property

    ''' <summary>
    ''' Folders at every depth. The accumulating dictionary is passed through each direct child
    ''' folder's GetFolders, and the dictionary it returns is kept. ResetCashedValues drops this
    ''' cache, and so do the add/remove hooks whenever the folder cache exists.
    ''' </summary>
    Private _CashedAllLibraryFolders As VeltaNoDictionary
    Public ReadOnly Property AllLibraryFolders() As VeltaNoDictionary
        Get
            'Look for all children of library or library folder class that are library folders.
            If _CashedAllLibraryFolders Is Nothing Then
                _CashedAllLibraryFolders = New VeltaNoDictionary
                For Each CurrentObject As VeltaNoBaseObject In Children.List
                    Dim CurrentVeltaNoObject As VeltaNoObject
                    CurrentVeltaNoObject = CurrentObject

                    Dim CurrentLibraryFolder As VeltaNoLibraryFolder
                    CurrentLibraryFolder = TryCast(CurrentVeltaNoObject, VeltaNoLibraryFolder)
                    If CurrentLibraryFolder Is Nothing Then Continue For
                    _CashedAllLibraryFolders = CurrentLibraryFolder.GetFolders(_CashedAllLibraryFolders)
                Next
            End If

            Return _CashedAllLibraryFolders
        End Get
    End Property

    ''' <summary>
    ''' Direct children that are VeltaNoLibraryClassFolder, in child order. Every class-folder
    ''' lookup in this class scans this list, so its order decides which folder is found first.
    ''' </summary>
    Private _CashedLibraryClassFolders As VeltaNoDictionary
    Public ReadOnly Property LibraryClassFolders() As VeltaNoDictionary
        Get

            If _CashedLibraryClassFolders Is Nothing Then
                _CashedLibraryClassFolders = New VeltaNoDictionary
                For Each CurrentObject As VeltaNoBaseObject In Children.List
                    Dim CurrentVeltaNoObject As VeltaNoObject
                    CurrentVeltaNoObject = CurrentObject

                    Dim CurrentLibraryClassFolder As VeltaNoLibraryClassFolder
                    CurrentLibraryClassFolder = TryCast(CurrentVeltaNoObject, VeltaNoLibraryClassFolder)
                    If CurrentLibraryClassFolder Is Nothing Then Continue For
                    _CashedLibraryClassFolders.Add(CurrentLibraryClassFolder, "")
                Next
            End If

            Return _CashedLibraryClassFolders
        End Get
    End Property


    ''' <summary>
    ''' The icon comes from the session's shared "Library" entry. DrawHeader scales it to 16 by 16.
    ''' </summary>
    Public Overrides ReadOnly Property IconImage() As System.Drawing.Image
        Get
            Return Session.SystemIcons.Item("Library")
        End Get
    End Property

    ''' <summary>
    ''' The library's view is its editor, so this is Nothing when no editor is open.
    ''' </summary>
    Public ReadOnly Property GetView() As VeltaNoInterfaces.IVeltaNoView Implements VeltaNoInterfaces.IVeltaNoUIItem.GetView
        Get
            Return ParentLibraryEditor
        End Get
    End Property

    ''' <summary>
    ''' The library has no control of its own for graphics, so this returns Nothing.
    ''' </summary>
    Public ReadOnly Property GraphicsOwnerControl() As System.Windows.Forms.Control Implements VeltaNoInterfaces.IVeltaNoUIItem.GraphicsOwnerControl
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Selection is stored in the parent UI's SelectedVeltaNoUIItems, not in this object. Both the
    ''' getter and the setter do nothing when there is no editor or no UI.
    ''' </summary>
    Public Property Selected() As Boolean Implements VeltaNoInterfaces.IVeltaNoUIItem.Selected
        Get
            If ParentLibraryEditor Is Nothing Then Return False
            Dim ParentUi As VeltaNoInterfaces.IVeltaNoUI
            ParentUi = ParentLibraryEditor.ParentVeltaNoUI
            If ParentUi Is Nothing Then Return False
            If ParentUi.SelectedVeltaNoUIItems.Contains(Me) Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If ParentLibraryEditor Is Nothing Then Exit Property
            Dim ParentUi As VeltaNoInterfaces.IVeltaNoUI
            ParentUi = ParentLibraryEditor.ParentVeltaNoUI
            If ParentUi Is Nothing Then Exit Property

            ' Selecting goes through AddToSelectedItems. Deselecting removes the item directly and
            ' invalidates the editor, and only when the item was selected.
            If value Then
                ParentUi.AddToSelectedItems(Me, False, False, False)
            Else
                If ParentUi.SelectedVeltaNoUIItems.Contains(Me) Then
                    ParentUi.SelectedVeltaNoUIItems.Remove(Me)
                    ParentLibraryEditor.Invalidate()
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' The library is never indirectly selected, and setting IndirectMouseOver has no effect.
    ''' </summary>
    Public ReadOnly Property SelectedIndirect() As Boolean Implements VeltaNoInterfaces.IVeltaNoUIItem.SelectedIndirect
        Get
            Return False
        End Get
    End Property

    Public Property IndirectMouseOver() As Boolean Implements VeltaNoInterfaces.IVeltaNoUIItem.IndirectMouseOver
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property


    Private _MouseOver As Boolean = False
    ''' <summary>
    ''' Mouse-over is read from the editor's MouseOverObject. The setter stores nothing, so the
    ''' editor alone decides this state.
    ''' </summary>
    Public Property MouseOver() As Boolean Implements VeltaNoInterfaces.IVeltaNoUIItem.MouseOver
        Get
            If ParentLibraryEditor Is Nothing Then Return False
            If ParentLibraryEditor.MouseOverObject Is Me Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property


    ''' <summary>
    ''' The UI item and its source object are the same library instance.
    ''' </summary>
    Public ReadOnly Property SourceVeltaNoObject() As VeltaNoObject Implements VeltaNoInterfaces.IVeltaNoUIItem.SourceVeltaNoObject
        Get
            Return Me
        End Get
    End Property

#End Region

#Region "   Library Public properties   "

    ''' <summary>
    ''' Resolves the text of the "Default Title Block" setting as a hierarchical path. Any failure,
    ''' or an object that is not a title block, gives Nothing. Updgrade_V1_0_63 uses this to carry
    ''' that default into a Sheet class folder.
    ''' </summary>
    Public ReadOnly Property DefaultTitleBlock_PreviousV1_0_63() As VeltaNoTitleBlock
        Get
            Try
                Return TryCast(Session.GetObjectByHierarchicalPath(GetSettingByName("Default Title Block").Text), VeltaNoTitleBlock)
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Title blocks held by the best-fitting class folder for SheetClass that has graphical
    ''' children. Children that are not VeltaNoTitleBlock are skipped. When no folder fits, the
    ''' result is an empty dictionary, never Nothing.
    ''' </summary>
    Public ReadOnly Property DefaultTitleBlocks(ByVal SheetClass As VeltaNoClass) As VeltaNoDictionary
        Get
            Dim ReturnValue As New VeltaNoDictionary
            Dim SheetLibraryClassFolder As VeltaNoLibraryClassFolder
            SheetLibraryClassFolder = GetLibraryClassFolderForClass(SheetClass, True)
            If SheetLibraryClassFolder IsNot Nothing Then
                For Each CurrentGraphicalObject As VeltaNoGraphicalObject In SheetLibraryClassFolder.ChildrenGraphicalObjects.List
                    Dim CurrentTitleBlock As VeltaNoTitleBlock
                    CurrentTitleBlock = TryCast(CurrentGraphicalObject, VeltaNoTitleBlock)
                    If CurrentTitleBlock Is Nothing Then Continue For
                    ReturnValue.Add(CurrentTitleBlock, "")
                Next
            End If
            Return ReturnValue
        End Get
    End Property

    ''' <summary>
    ''' Default TS header: the first graphical object of the best-fitting class folder for the "TS
    ''' Header" class, cast to VeltaNoTerminalStripListHeader, or Nothing.
    ''' </summary>
    Public Property DefaultTerminalStripHeader() As VeltaNoTerminalStripListHeader
        Get
            Dim TerminalStripHeaderClass As VeltaNoClass
            TerminalStripHeaderClass = Environment.GetClassByName("TS Header")
            Return TryCast(GetGraphicalObjectForClass(TerminalStripHeaderClass), VeltaNoTerminalStripListHeader)
        End Get
        Set(ByVal value As VeltaNoTerminalStripListHeader)
            'Test if identical
            If DefaultTerminalStripHeader IsNot Nothing AndAlso value IsNot Nothing AndAlso DefaultTerminalStripHeader.FilePath.Trim.ToUpper = value.FilePath.Trim.ToUpper Then Exit Property

            'Set value
            Dim TerminalStripHeaderClass As VeltaNoClass
            ' The setter goes on unless the current default and the new value have the same
            ' trimmed, case-insensitive FilePath. The class folder is fetched without requiring
            ' children, so an empty folder is reused. The folder may reference an ancestor class,
            ' because GetLibraryClassFolderForClass picks the deepest folder whose class passes
            ' IsSubClassOf.
            TerminalStripHeaderClass = Environment.GetClassByName("TS Header")
            Dim TerminalStripHeaderClassFolder As VeltaNoLibraryClassFolder
            TerminalStripHeaderClassFolder = GetLibraryClassFolderForClass(TerminalStripHeaderClass, False)

            ' With no folder, a new class folder is created for the class. Otherwise every
            ' graphical child is deleted, with indices running downward so deletions do not shift
            ' the items still to visit. Example: with 3 children, deletion goes through indices 2,
            ' 1 and 0.
            Select Case True
                Case TerminalStripHeaderClassFolder Is Nothing
                    TerminalStripHeaderClassFolder = New VeltaNoLibraryClassFolder(Me, TerminalStripHeaderClass, False)
                Case Else
                    Dim ExistingCount As Integer
                    ExistingCount = TerminalStripHeaderClassFolder.ChildrenGraphicalObjects.Count - 1
                    For n As Integer = ExistingCount To 0 Step -1
                        Dim CurrentObject As VeltaNoGraphicalObject
                        CurrentObject = TerminalStripHeaderClassFolder.ChildrenGraphicalObjects.List.Item(n)
                        CurrentObject.DeleteObject(True, False, False, False)
                    Next

            End Select

            ' Setting Nothing leaves the folder empty. A real value reaches the folder through
            ' InternalCopy followed by Paste on the folder, and the paste relies on the copy made
            ' just before it.
            If value IsNot Nothing Then
                value.InternalCopy()
                TerminalStripHeaderClassFolder.Paste(True, True, True, Nothing)
            End If


        End Set
    End Property

    ''' <summary>
    ''' Default list block: the first graphical object of the best-fitting "List block" class
    ''' folder, cast to VeltaNoListBlock.
    ''' </summary>
    Public Property DefaultListBlock() As VeltaNoListBlock
        Get
            Dim ListBlockClass As VeltaNoClass
            ListBlockClass = Environment.GetClassByName("List block")
            Return TryCast(GetGraphicalObjectForClass(ListBlockClass), VeltaNoListBlock)
        End Get
        Set(ByVal value As VeltaNoListBlock)
            'Test if identical
            If DefaultListBlock IsNot Nothing AndAlso value IsNot Nothing AndAlso DefaultListBlock.FilePath.Trim.ToUpper = value.FilePath.Trim.ToUpper Then Exit Property

            'Set value
            Dim TerminalStripHeaderClass As VeltaNoClass
            ' Same replace sequence as DefaultTerminalStripHeader: skip when the file paths match,
            ' reuse or create the class folder, delete its children from the last index down, then
            ' copy and paste the new value.
            TerminalStripHeaderClass = Environment.GetClassByName("List block")
            Dim TerminalStripHeaderClassFolder As VeltaNoLibraryClassFolder
            TerminalStripHeaderClassFolder = GetLibraryClassFolderForClass(TerminalStripHeaderClass, False)

            Select Case True
                Case TerminalStripHeaderClassFolder Is Nothing
                    TerminalStripHeaderClassFolder = New VeltaNoLibraryClassFolder(Me, TerminalStripHeaderClass, False)
                Case Else
                    Dim ExistingCount As Integer
                    ExistingCount = TerminalStripHeaderClassFolder.ChildrenGraphicalObjects.Count - 1
                    For n As Integer = ExistingCount To 0 Step -1
                        Dim CurrentObject As VeltaNoGraphicalObject
                        CurrentObject = TerminalStripHeaderClassFolder.ChildrenGraphicalObjects.List.Item(n)
                        CurrentObject.DeleteObject(True, False, False, False)
                    Next

            End Select

            If value IsNot Nothing Then
                value.InternalCopy()
                TerminalStripHeaderClassFolder.Paste(True, True, True, Nothing)
            End If


        End Set
    End Property

    ''' <summary>
    ''' Per-class cache for DefaultOPR. Only OPRs that are found get stored, so a miss is looked up
    ''' again on every read. ResetCashedValues does not clear this dictionary.
    ''' </summary>
    Private _CashedDefaultOPRs As New Dictionary(Of VeltaNoClass, VeltaNoOPR)
    ''' <summary>
    ''' On the first read for a class, the first graphical object of its best-fitting class folder
    ''' is fetched. If it is a VeltaNoOPR, it is cached, and later reads for the same class return
    ''' it without searching.
    ''' </summary>
    Public ReadOnly Property DefaultOPR(ByVal OPRSubClass As VeltaNoClass) As VeltaNoOPR
        Get
            If _CashedDefaultOPRs.ContainsKey(OPRSubClass) Then
                Return _CashedDefaultOPRs.Item(OPRSubClass)
            Else
                Dim ReturnedOPR As VeltaNoOPR
                ReturnedOPR = TryCast(GetGraphicalObjectForClass(OPRSubClass), VeltaNoOPR)
                If ReturnedOPR IsNot Nothing Then _CashedDefaultOPRs.Add(OPRSubClass, ReturnedOPR)
                Return ReturnedOPR
            End If
        End Get
    End Property

    ''' <summary>
    ''' Default connection: the first graphical object of the best-fitting "Connection" class
    ''' folder, cast to VeltaNoConnection.
    ''' </summary>
    Public Property DefaultConnection() As VeltaNoConnection
        Get
            Dim ConnectionClass As VeltaNoClass
            ConnectionClass = Environment.GetClassByName("Connection")
            Return TryCast(GetGraphicalObjectForClass(ConnectionClass), VeltaNoConnection)
        End Get
        Set(ByVal value As VeltaNoConnection)
            'Test if identical
            If DefaultConnection IsNot Nothing AndAlso value IsNot Nothing AndAlso DefaultConnection.FilePath.Trim.ToUpper = value.FilePath.Trim.ToUpper Then Exit Property

            'Set value
            Dim ConnectionClass As VeltaNoClass
            ' Same replace sequence as the other defaults, applied to the "Connection" class
            ' folder. The old children are deleted before the new connection is pasted.
            ConnectionClass = Environment.GetClassByName("Connection")
            Dim ConnectionClassFolder As VeltaNoLibraryClassFolder
            ConnectionClassFolder = GetLibraryClassFolderForClass(ConnectionClass, False)

            Select Case True
                Case ConnectionClassFolder Is Nothing
                    ConnectionClassFolder = New VeltaNoLibraryClassFolder(Me, ConnectionClass, False)
                Case Else
                    Dim ExistingCount As Integer
                    ExistingCount = ConnectionClassFolder.ChildrenGraphicalObjects.Count - 1
                    For n As Integer = ExistingCount To 0 Step -1
                        Dim CurrentObject As VeltaNoGraphicalObject
                        CurrentObject = ConnectionClassFolder.ChildrenGraphicalObjects.List.Item(n)
                        CurrentObject.DeleteObject(True, False, False, False)
                    Next

            End Select

            If value IsNot Nothing Then
                value.InternalCopy()
                ConnectionClassFolder.Paste(True, True, True, Nothing)
            End If


        End Set
    End Property
    ''' <summary>
    ''' Default cable indicator: the first graphical object of the best-fitting "Cable indicator"
    ''' class folder.
    ''' </summary>
    Public Property DefaultCableIndicator() As VeltaNoCableIndicator
        Get
            Dim CableIndicatorClass As VeltaNoClass
            CableIndicatorClass = Environment.GetClassByName("Cable indicator")
            Return TryCast(GetGraphicalObjectForClass(CableIndicatorClass), VeltaNoCableIndicator)
        End Get
        Set(ByVal value As VeltaNoCableIndicator)
            'Test if identical
            If DefaultCableIndicator IsNot Nothing AndAlso value IsNot Nothing AndAlso DefaultCableIndicator.FilePath.Trim.ToUpper = value.FilePath.Trim.ToUpper Then Exit Property

            'Set value
            Dim CableIndicatorClass As VeltaNoClass
            ' Same replace sequence as the other defaults, for the "Cable indicator" class folder.
            CableIndicatorClass = Environment.GetClassByName("Cable indicator")
            Dim CableIndicatorClassFolder As VeltaNoLibraryClassFolder
            CableIndicatorClassFolder = GetLibraryClassFolderForClass(CableIndicatorClass, False)

            Select Case True
                Case CableIndicatorClassFolder Is Nothing
                    CableIndicatorClassFolder = New VeltaNoLibraryClassFolder(Me, CableIndicatorClass, False)
                Case Else
                    Dim ExistingCount As Integer
                    ExistingCount = CableIndicatorClassFolder.ChildrenGraphicalObjects.Count - 1
                    For n As Integer = ExistingCount To 0 Step -1
                        Dim CurrentObject As VeltaNoGraphicalObject
                        CurrentObject = CableIndicatorClassFolder.ChildrenGraphicalObjects.List.Item(n)
                        CurrentObject.DeleteObject(True, False, False, False)
                    Next

            End Select

            If value IsNot Nothing Then
                value.InternalCopy()
                CableIndicatorClassFolder.Paste(True, True, True, Nothing)
            End If


        End Set
    End Property

    ''' <summary>
    ''' Default terminal symbol: the first graphical object of the best-fitting "Graphical terminal
    ''' junction" class folder, cast to VeltaNoGraphicalTerminalJunction.
    ''' </summary>
    Public Property DefaultTerminalSymbol() As VeltaNoGraphicalTerminalJunction
        Get
            Dim TerminalSymbol As VeltaNoClass
            TerminalSymbol = Environment.GetClassByName("Graphical terminal junction")
            Return TryCast(GetGraphicalObjectForClass(TerminalSymbol), VeltaNoGraphicalTerminalJunction)
        End Get
        Set(ByVal value As VeltaNoGraphicalTerminalJunction)
            'Test if identical
            If DefaultTerminalSymbol IsNot Nothing AndAlso value IsNot Nothing AndAlso DefaultTerminalSymbol.FilePath.Trim.ToUpper = value.FilePath.Trim.ToUpper Then Exit Property

            'Set value
            Dim TerminalSymbol As VeltaNoClass
            ' Same replace sequence as the other defaults, for the "Graphical terminal junction"
            ' class folder.
            TerminalSymbol = Environment.GetClassByName("Graphical terminal junction")
            Dim TerminalSymbolClassFolder As VeltaNoLibraryClassFolder
            TerminalSymbolClassFolder = GetLibraryClassFolderForClass(TerminalSymbol, False)

            Select Case True
                Case TerminalSymbolClassFolder Is Nothing
                    TerminalSymbolClassFolder = New VeltaNoLibraryClassFolder(Me, TerminalSymbol, False)
                Case Else
                    Dim ExistingCount As Integer
                    ExistingCount = TerminalSymbolClassFolder.ChildrenGraphicalObjects.Count - 1
                    For n As Integer = ExistingCount To 0 Step -1
                        Dim CurrentObject As VeltaNoGraphicalObject
                        CurrentObject = TerminalSymbolClassFolder.ChildrenGraphicalObjects.List.Item(n)
                        CurrentObject.DeleteObject(True, False, False, False)
                    Next

            End Select

            If value IsNot Nothing Then
                value.InternalCopy()
                TerminalSymbolClassFolder.Paste(True, True, True, Nothing)
            End If


        End Set
    End Property

    ''' <summary>
    ''' Cache of one cross-reference block per referenced class ID. ResetCashedValues drops it, and
    ''' ResetCrossReferenceBlocksCash walks it.
    ''' </summary>
    Private _CashedCrossReferenceBlocksPerClass As VeltaNoDictionary
    Public ReadOnly Property CrossReferenceBlocksPerClass() As VeltaNoDictionary
        Get
            ' For each class folder, the first VeltaNoCrossReferenceBlock among its work-object
            ' children is stored under the folder's referenced class ID. Once a class ID is
            ' present, later folders for the same class are skipped. Folders without a referenced
            ' class, or without such a block, add nothing.
            If _CashedCrossReferenceBlocksPerClass Is Nothing Then
                _CashedCrossReferenceBlocksPerClass = New VeltaNoDictionary
                For Each CurrentLibraryClassFolder As VeltaNoLibraryClassFolder In LibraryClassFolders.List
                    If CurrentLibraryClassFolder.ReferencedClass Is Nothing Then Continue For
                    If _CashedCrossReferenceBlocksPerClass.ContainsKey(CurrentLibraryClassFolder.ReferencedClass.ID) Then Continue For
                    For Each CurrentworkObject As VeltaNoWorkObject In CurrentLibraryClassFolder.ChildrenWorkObjects.List
                        Dim CurrentCR As VeltaNoCrossReferenceBlock
                        CurrentCR = TryCast(CurrentworkObject, VeltaNoCrossReferenceBlock)
                        If CurrentCR IsNot Nothing Then
                            _CashedCrossReferenceBlocksPerClass.Add(CurrentCR, CurrentLibraryClassFolder.ReferencedClass.ID)
                            Exit For
                        End If
                    Next
                Next
            End If
            Return _CashedCrossReferenceBlocksPerClass
        End Get
    End Property


    Public Overrides ReadOnly Property LazyLoadAllowed() As Boolean
        Get
            Return True
        End Get
    End Property

    Private _FirstFolderDisplayed As VeltaNoLibraryFolder
    ''' <summary>
    ''' The folder shown first in the tray. It defaults to the first top-level folder and is cached
    ''' from then on. The setter ignores Nothing, so once set it can only change to another folder.
    ''' </summary>
    Public Property FirstFolderDisplayed() As VeltaNoLibraryFolder
        Get
            If _FirstFolderDisplayed Is Nothing Then
                If LibraryFolders.Count > 0 Then _FirstFolderDisplayed = LibraryFolders.List.Item(0)
            End If

            Return _FirstFolderDisplayed
        End Get
        Set(ByVal value As VeltaNoLibraryFolder)
            If value IsNot Nothing Then
                _FirstFolderDisplayed = value

            End If
        End Set
    End Property

    ''' <summary>
    ''' Pixel offset that brings FirstFolderDisplayed to the top of the tray. Example: with the
    ''' third folder (index 2) and HeaderHeight 21 the result is -42. It is 0 when there are no
    ''' folders.
    ''' </summary>
    Public ReadOnly Property LibraryFolderOffSet() As Integer
        Get
            Select Case True
                Case FirstFolderDisplayed Is Nothing
                    Return 0
                Case Else
                    Return -1 * LibraryFolders.List.IndexOf(FirstFolderDisplayed) * HeaderHeight
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Cached wire duct loaded from the "Last wire duct used" path. The setter drops it so the next
    ''' read reloads from the stored path.
    ''' </summary>
    Private _CashedLastUsedWireDuct As VeltaNoWireDuct = Nothing

    Public Property LastUsedWireDuct() As VeltaNoWireDuct
        Get
            ' On a cache miss the setting is recreated if absent. The stored file is loaded when
            ' it exists; otherwise the user is asked to pick from the "Wire duct" class's
            ' "Catalogue" explorer query.
            If _CashedLastUsedWireDuct Is Nothing Then
                Dim CatalogSubClass As VeltaNoClass
                CatalogSubClass = Environment.GetClassByName("Wire duct")
                Dim LastUsedDuctSetting As VeltaNoSetting
                LastUsedDuctSetting = GetSettingByName("Last wire duct used")
                If LastUsedDuctSetting Is Nothing Then
                    AddSetting("Last wire duct used", VeltaNoSetting.Types.Text, "", False, False, False, False)
                    LastUsedDuctSetting = GetSettingByName("Last wire duct used")
                End If
                Dim WireDuctPath As String
                WireDuctPath = LastUsedDuctSetting.Text
                If WireDuctPath.Trim <> "" Then
                    ' The stored path is joined to EnvironmentPath by plain concatenation, so the
                    ' stored text carries its own leading separator. A blank path skips the load
                    ' and goes straight to the prompt.
                    If File.Exists(Environment.EnvironmentPath & WireDuctPath) Then _CashedLastUsedWireDuct = VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Me, Environment.EnvironmentPath & WireDuctPath, False, "", False, False, False)
                End If
                ' With no active UI the property exits, which returns Nothing and caches nothing.
                If _CashedLastUsedWireDuct Is Nothing Then
                    'Show UI to select new Last Used duct
                    If Session.ActiveUI Is Nothing Then Exit Property

                    Dim FoundRail As List(Of VeltaNoObject)
                    FoundRail = Session.ActiveUI.ShowExplorer(CatalogSubClass, VeltaNoInterfaces.VeltaNoViewSetups.CreateNew, VeltaNoInterfaces.TreeViewSetups.ShowClassExplorerQuery, "", CatalogSubClass.ExplorerQueries.Item("Catalogue"), True, "", False, False, False, False)
                    ' If the user cancels, Nothing is returned, nothing is cached, and the next
                    ' read prompts again. Only the first picked object is used, and only if it is
                    ' a VeltaNoWireDuct.
                    If FoundRail Is Nothing OrElse FoundRail.Count = 0 Then Return Nothing

                    _CashedLastUsedWireDuct = TryCast(FoundRail.Item(0), VeltaNoWireDuct)
                    ' The picked duct's FilePath is written back to the setting, so a later cache
                    ' miss loads it from file without prompting.
                    If _CashedLastUsedWireDuct IsNot Nothing Then GetSettingByName("Last wire duct used").Text = _CashedLastUsedWireDuct.FilePath

                End If

            End If


            Return _CashedLastUsedWireDuct

        End Get
        Set(ByVal value As VeltaNoWireDuct)
            ' Stores the new path and drops the cache, so the next read loads that file. value
            ' must not be Nothing.
            GetSettingByName("Last wire duct used").Text = value.FilePath
            _CashedLastUsedWireDuct = Nothing
        End Set
    End Property


    ''' <summary>
    ''' Cached rail loaded from the "Last rail used" path. It behaves like the wire-duct cache.
    ''' </summary>
    Private _CashedLastUsedRail As VeltaNoRail = Nothing

    Public Property LastUsedRail() As VeltaNoRail
        Get
            ' Same flow as LastUsedWireDuct, with the "Rail" class: recreate the setting if
            ' missing, load the stored file if it exists under EnvironmentPath, otherwise prompt
            ' with the "Catalogue" query.
            If _CashedLastUsedRail Is Nothing Then
                Dim CatalogSubClass As VeltaNoClass
                CatalogSubClass = Environment.GetClassByName("Rail")
                Dim LastUsedRailSetting As VeltaNoSetting
                LastUsedRailSetting = GetSettingByName("Last rail used")
                If LastUsedRailSetting Is Nothing Then
                    AddSetting("Last rail used", VeltaNoSetting.Types.Text, "", False, False, False, False)
                    LastUsedRailSetting = GetSettingByName("Last rail used")
                End If
                Dim RailPath As String
                RailPath = LastUsedRailSetting.Text
                If RailPath.Trim <> "" Then
                    If File.Exists(Environment.EnvironmentPath & RailPath) Then _CashedLastUsedRail = VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Me, Environment.EnvironmentPath & RailPath, False, "", False, False, False)
                End If
                ' Without an active UI the getter returns Nothing and nothing is cached, so the
                ' next read tries the file and the prompt again.
                If _CashedLastUsedRail Is Nothing Then
                    'Show UI to select new Last Used rail
                    If Session.ActiveUI Is Nothing Then Exit Property

                    Dim FoundRail As List(Of VeltaNoObject)
                    FoundRail = Session.ActiveUI.ShowExplorer(CatalogSubClass, VeltaNoInterfaces.VeltaNoViewSetups.CreateNew, VeltaNoInterfaces.TreeViewSetups.ShowClassExplorerQuery, "", CatalogSubClass.ExplorerQueries.Item("Catalogue"), True, "", False, False, False, False)
                    ' If the user cancels, Nothing is returned and the next read prompts again.
                    ' Only the first picked object is used, and only if it is a VeltaNoRail.
                    If FoundRail Is Nothing OrElse FoundRail.Count = 0 Then Return Nothing

                    _CashedLastUsedRail = TryCast(FoundRail.Item(0), VeltaNoRail)
                    If _CashedLastUsedRail IsNot Nothing Then GetSettingByName("Last rail used").Text = _CashedLastUsedRail.FilePath

                End If

            End If



            Return _CashedLastUsedRail

        End Get
        Set(ByVal value As VeltaNoRail)
            ' Stores the new rail path and drops the cache so the next read loads that file. value
            ' must not be Nothing.
            GetSettingByName("Last rail used").Text = value.FilePath
            _CashedLastUsedRail = Nothing
        End Set
    End Property

    ''' <summary>
    ''' SymbolStandard caches both the property definition and the parsed value. A Nothing
    ''' definition marks the value as stale, and the setter and UpdateCashedProperty use this to
    ''' force a re-read.
    ''' </summary>
    Private _CashedSymbolStandardPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedSymbolStandard As SymbolStandards

    Public Property SymbolStandard() As SymbolStandards
        Get
            If _CashedSymbolStandardPropertyDefinition Is Nothing Then
                _CashedSymbolStandardPropertyDefinition = [Class].Item("Symbol standard", True)
                Dim CurrentSymbolStandardText As String
                CurrentSymbolStandardText = _CashedSymbolStandardPropertyDefinition.GetValue(Me, True)
                ' Only text equal to the IEEE constant maps to IEEE. Any other stored text is read
                ' as IEC.
                Select Case CurrentSymbolStandardText
                    Case cstIEEESymbolStandard
                        _CashedSymbolStandard = SymbolStandards.IEEE
                    Case Else   'Consider default is IEC
                        _CashedSymbolStandard = SymbolStandards.IEC
                End Select
            End If
            Return _CashedSymbolStandard
        End Get
        Set(ByVal value As SymbolStandards)
            ' Writing the value already in effect is skipped. Example: setting Legacy while the
            ' current value is IEC stores the IEC text, and reading it back still gives IEC.
            If value = SymbolStandard Then Exit Property

            Select Case value
                Case SymbolStandards.IEEE
                    [Class].Item("Symbol standard", True).SetValue(Me, cstIEEESymbolStandard, True, False)
                Case Else 'Consider IEC
                    [Class].Item("Symbol standard", True).SetValue(Me, cstIECSymbolStandard, True, False)
            End Select
            ' Dropping the cached definition makes the next read parse the stored text again.
            _CashedSymbolStandardPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Returns the library itself. The setter ignores any value.
    ''' </summary>
    Public Overrides Property CurrentLibrary() As VeltaNoLibrary
        Get
            'Should never give direct access
            Return Me
        End Get
        Set(ByVal value As VeltaNoLibrary)

        End Set
    End Property

    ''' <summary>
    ''' Shared by all libraries: the last library whose Save ran. Save sets it before calling the
    ''' base save, and nothing in this class clears it.
    ''' </summary>
    Private Shared _LibraryBeingSaved As VeltaNoLibrary = Nothing
    Public Shared Property LibraryBeingSaved() As VeltaNoLibrary
        Get
            Return _LibraryBeingSaved
        End Get
        Set(ByVal value As VeltaNoLibrary)
            _LibraryBeingSaved = value
        End Set
    End Property


    ''' <summary>
    ''' Deepest IndentValue among folders at any depth that are currently displayed. It is 0 when
    ''' none are displayed.
    ''' </summary>
    Public ReadOnly Property CurrentMaxIndentValue() As Integer
        Get
            'Go through each libarary folder and define max indent value
            Dim ReturnValue As Integer = 0
            For Each CurrentLibraryFolder As VeltaNoLibraryFolder In AllLibraryFolders.List
                If CurrentLibraryFolder.IsDisplayed AndAlso CurrentLibraryFolder.IndentValue > ReturnValue Then ReturnValue = CurrentLibraryFolder.IndentValue
            Next

            Return ReturnValue
        End Get
    End Property

    Private _LowerPositionCashed As Boolean = False
    Private _CashedLowerPosition As Integer

    ''' <summary>
    ''' Lowest y used by the folder tray. With no folders it is HeaderHeight; otherwise it is the
    ''' last top-level folder's LowestDecendentBottomValue(False).
    ''' </summary>
    Public ReadOnly Property LowestPosition() As Integer
        Get
            If _LowerPositionCashed = False Then
                _CashedLowerPosition = HeaderHeight
                If LibraryFolders.Count > 0 Then _CashedLowerPosition = CType(LibraryFolders.List.Item(LibraryFolders.Count - 1), VeltaNoLibraryFolder).LowestDecendentBottomValue(False)
            End If
            Return _CashedLowerPosition
        End Get
    End Property

    Public ReadOnly Property InducedParenthoodLevel() As Integer Implements VeltaNoInterfaces.IVeltaNoUIItem.InducedParenthoodLevel
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' Cached sort mode and the property definition it was read from. As with SymbolStandard, a
    ''' Nothing definition marks the mode as stale.
    ''' </summary>
    Private _CachedFolderAlphabeticalOrderDisplay As AlphabeticalSortValues = AlphabeticalSortValues.None
    Private _CachedFolderAlphabeticalOrderDisplayPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Public Property FolderAlphabeticalOrderDisplay() As AlphabeticalSortValues
        Get
            ' The mode is parsed from the "Folder alphabetical sort" property, and unknown text
            ' becomes None. When the class has no such property, None is returned without caching,
            ' so every read looks the property up again.
            If _CachedFolderAlphabeticalOrderDisplayPropertyDefinition Is Nothing Then
                _CachedFolderAlphabeticalOrderDisplayPropertyDefinition = [Class].Item("Folder alphabetical sort", True)
                If _CachedFolderAlphabeticalOrderDisplayPropertyDefinition Is Nothing Then Return AlphabeticalSortValues.None
                Dim CurrentValue As String
                CurrentValue = _CachedFolderAlphabeticalOrderDisplayPropertyDefinition.GetValue(Me, True)
                Select Case CurrentValue
                    Case cstAlphabeticalSortValueIncreasing
                        _CachedFolderAlphabeticalOrderDisplay = AlphabeticalSortValues.Increasing
                    Case cstAlphabeticalSortValueDecreasing
                        _CachedFolderAlphabeticalOrderDisplay = AlphabeticalSortValues.Decreasing
                    Case Else
                        _CachedFolderAlphabeticalOrderDisplay = AlphabeticalSortValues.None
                End Select
            End If

            Return _CachedFolderAlphabeticalOrderDisplay
        End Get
        Set(ByVal value As AlphabeticalSortValues)
            ' The setter does nothing when the value is unchanged or the class lacks the property.
            ' Otherwise it writes the matching constant and drops the definition so the next read
            ' parses it again. LibraryFolders is only rebuilt after ResetCashedValues, which
            ' RaiseEvent_ObjectValueChanged calls for this property's name.
            If value = FolderAlphabeticalOrderDisplay Then Exit Property
            _CachedFolderAlphabeticalOrderDisplayPropertyDefinition = [Class].Item("Folder alphabetical sort", True)
            If _CachedFolderAlphabeticalOrderDisplayPropertyDefinition Is Nothing Then Exit Property

            Select Case value
                Case AlphabeticalSortValues.Increasing
                    _CachedFolderAlphabeticalOrderDisplayPropertyDefinition.SetValue(Me, cstAlphabeticalSortValueIncreasing, True, False)
                Case AlphabeticalSortValues.Decreasing
                    _CachedFolderAlphabeticalOrderDisplayPropertyDefinition.SetValue(Me, cstAlphabeticalSortValueDecreasing, True, False)
                Case Else
                    _CachedFolderAlphabeticalOrderDisplayPropertyDefinition.SetValue(Me, cstAlphabeticalSortValueNone, True, False)
            End Select

            _CachedFolderAlphabeticalOrderDisplayPropertyDefinition = Nothing

        End Set
    End Property

#End Region

#Region "   I draw interface    "

    ''' <summary>
    ''' Draws only the top-level folders, in LibraryFolders order, so sorting also decides the
    ''' drawing order.
    ''' </summary>
    Public Sub DrawFolders(ByVal LibraryEditorGraphics As System.Drawing.Graphics)
        For Each CurrentLibraryFolder As VeltaNoLibraryFolder In LibraryFolders.List
            CurrentLibraryFolder.Draw(LibraryEditorGraphics)
        Next


    End Sub

    ''' <summary>
    ''' Paints the library header. It clears the strip to the editor's back colour, fills a rounded
    ''' rectangle in the state colour, outlines it with the editor's contour pen, then draws the
    ''' icon and the label.
    ''' </summary>
    Public Sub DrawHeader(ByVal LibraryEditorGraphics As System.Drawing.Graphics)
        Dim WholeLineArea As Rectangle
        WholeLineArea = New Rectangle
        ' The strip starts at y = -1 and is HeaderDisplayedArea.Bottom + 2 high, so it covers the
        ' header plus a pixel above and below. Example: HeaderHeight 21 gives Bottom 20 and a
        ' strip from -1 up to 21.
        WholeLineArea.Y = -1
        WholeLineArea.Width = ParentLibraryEditor.Width
        WholeLineArea.Height = HeaderDisplayedArea.Bottom + 2
        Dim LineBackGroudBrush As New SolidBrush(ParentLibraryEditor.BackColor)
        LibraryEditorGraphics.FillRectangle(LineBackGroudBrush, WholeLineArea)
        LineBackGroudBrush.Dispose()

        Dim SourceColor As Color
        ' Selected wins over MouseOver because Select Case True takes the first true case. The
        ' editor's plain background colour is used otherwise.
        Select Case True
            Case Selected
                SourceColor = ParentLibraryEditor.SelectedBackGroundColor
            Case MouseOver
                SourceColor = ParentLibraryEditor.MouseOverBackGroundColor
            Case Else
                SourceColor = ParentLibraryEditor.BackGroundColor
        End Select

        LineBackGroudBrush = New SolidBrush(SourceColor)
        Dim StartRoundedContour As GraphicsPath
        ' The rounded path uses a corner radius of 3. Both the path and the brush are disposed
        ' right after drawing.
        StartRoundedContour = VeltaNoCommonControlTools.GetRoundedRectangleGraphicsPath(HeaderDisplayedArea, 3)
        LibraryEditorGraphics.FillPath(LineBackGroudBrush, StartRoundedContour)
        LibraryEditorGraphics.DrawPath(ParentLibraryEditor.ContourPen, StartRoundedContour)

        StartRoundedContour.Dispose()
        LineBackGroudBrush.Dispose()

        ' The icon sits at (3,3) at 16 by 16, and the label starts at x = 20, just right of the
        ' icon. Neither position depends on HeaderHeight.
        Dim HeaderIconRectangle As New Rectangle
        HeaderIconRectangle.X = 3
        HeaderIconRectangle.Y = 3
        HeaderIconRectangle.Width = 16
        HeaderIconRectangle.Height = 16

        LibraryEditorGraphics.DrawImage(IconImage, HeaderIconRectangle)

        LibraryEditorGraphics.DrawString(DisplayedLabel, ParentLibraryEditor.Font, ParentLibraryEditor.FontBrush, New Point(20, 3))


    End Sub


#End Region

#Region "   Menus and execution    "

    ''' <summary>
    ''' Adds "Add library folder" to the Create/Add tab's "Item creation" section before the base
    ''' adds its items. Afterwards it removes the close function from the Home tab's "Work object
    ''' functions" section, so the library offers no close item.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        ' When no template is passed in, a new one is created before GetOrCreateTab below.
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        Dim CreateSectionTab As VeltaNoRibbonTab
        CreateSectionTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
        Dim ItemCreationSection As VeltaNoRibbonTabSection
        ItemCreationSection = CreateSectionTab.GetOrCreateSection("Item creation", "")
        ItemCreationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "AddFolderLarge", VeltaNoRibbonItem.Sizes.Large, "Add library folder", Me, cstCreateLibraryFolder, True, False, Nothing, False, "")


        'Build base UI menu
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        ' The Home section is looked up only after the base template has been built into
        ' UIMenuAndRibbonTemplate.
        Dim HomeSectionTab As VeltaNoRibbonTab
        HomeSectionTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim WorkObjectFunctionsSection As VeltaNoRibbonTabSection
        WorkObjectFunctionsSection = HomeSectionTab.GetSectionByName("Work object functions")
        WorkObjectFunctionsSection.RemoveRibbonItemByFunctionCall(cstClose)

        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Handles delete and folder creation itself and passes every other function call to the base.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstDelete
                'Can't remove Symbol library
                If Name = "Symbol library" Then
                    Session.ShowMessage("Can't delete ""Symbol"" library.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Session.CloseUserFunctionCall(RibbonItem.FunctionCall, False)
                    Exit Sub
                End If
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)

            Case cstCreateLibraryFolder
                ' Folder creation is bracketed by InitialiseUserFunctionCall and
                ' CloseUserFunctionCall. The close is reported as True even when the user cancels
                ' the name prompt.
                InitialiseUserFunctionCall(cstCreateLibraryFolder, False)
                CreateLibraryFolder(RibbonItem)
                CloseUserFunctionCall(cstCreateLibraryFolder, True)

            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)

        End Select


    End Sub

#Region "     Ribbon item    "

    ''' <summary>
    ''' Asks the user for a name, and Nothing or blank input creates nothing. The folder is created
    ''' with an empty name, then named, then moved by MoveChild relative to the library's current
    ''' first child.
    ''' </summary>
    Private Sub CreateLibraryFolder(ByVal RibbonItem As VeltaNoRibbonItem)

        Dim NewName As String
        NewName = Session.GetUserInput_OLD("Enter new library folder name:", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Information)
        If NewName Is Nothing OrElse NewName.Trim = "" Then Exit Sub

        Dim NewLibraryFolder As New VeltaNoLibraryFolder(Me, "", False, False, False)

        NewLibraryFolder.Name = NewName

        Dim ChildAsVeltaNoObject As VeltaNoObject
        ChildAsVeltaNoObject = TryCast(Children.List(0), VeltaNoObject)


        MoveChild(NewLibraryFolder, ChildAsVeltaNoObject, True)


    End Sub

#End Region

#End Region

#Region "   Object management   "

    ''' <summary>
    ''' The library named "Symbol library" is never deleted. For any other library, the base delete
    ''' always gets True for ConfirmationMessage and False for DeleteFromCutOperation, whatever the
    ''' caller passed. RaiseRefresh and OverrideSystemObject are passed through unchanged.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        If Name = "Symbol library" Then Exit Sub
        MyBase.DeleteObject(RaiseRefresh, True, OverrideSystemObject, False)
    End Sub

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        'Prevent deep loop with duplicate depth categorization
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        ' Only the child-derived caches are dropped here. The default OPR, last rail, last wire
        ' duct and first-displayed-folder caches are kept.
        _CashedLibraryFolders = Nothing
        _CashedLibraryClassFolders = Nothing
        _CashedCrossReferenceBlocksPerClass = Nothing
        _CashedSymbolStandardPropertyDefinition = Nothing
        _CashedAllLibraryFolders = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Resets positions of folders at every depth by going through AllLibraryFolders.
    ''' </summary>
    Public Sub ResetPositions()
        For Each CurrentLibraryFolder As VeltaNoLibraryFolder In AllLibraryFolders.List
            CurrentLibraryFolder.ResetPositions()
        Next

    End Sub

    ''' <summary>
    ''' Patches only caches that have already been built; an unbuilt cache is simply built later on
    ''' first read. When the folder cache exists, AllLibraryFolders is discarded rather than
    ''' patched.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)

        'Add object to cashes
        If _CashedLibraryFolders IsNot Nothing Then
            _CashedAllLibraryFolders = Nothing
            Dim LibraryObjectFolder As VeltaNoLibraryFolder
            LibraryObjectFolder = TryCast(AddedObject, VeltaNoLibraryFolder)
            ' The ID check keeps a folder from being added twice when the hook fires for an object
            ' already cached.
            If LibraryObjectFolder IsNot Nothing AndAlso _CashedLibraryFolders.ContainsKey(LibraryObjectFolder.ID) = False Then _CashedLibraryFolders.Add(LibraryObjectFolder, "")
        End If

        If _CashedLibraryClassFolders IsNot Nothing Then
            Dim LibraryClassFolder As VeltaNoLibraryClassFolder
            LibraryClassFolder = TryCast(AddedObject, VeltaNoLibraryClassFolder)
            If LibraryClassFolder IsNot Nothing AndAlso _CashedLibraryClassFolders.ContainsKey(LibraryClassFolder.ID) = False Then _CashedLibraryClassFolders.Add(LibraryClassFolder, "")
        End If

    End Sub
    ''' <summary>
    ''' Mirrors AddObjectToChildrenCashes for removal. Each cache is touched only if built, and an
    ''' object is removed only when its ID is present.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)

        'Remove object from cashes
        If _CashedLibraryFolders IsNot Nothing Then
            _CashedAllLibraryFolders = Nothing
            Dim LibraryObjectFolder As VeltaNoLibraryFolder
            LibraryObjectFolder = TryCast(RemovedObject, VeltaNoLibraryFolder)
            If LibraryObjectFolder IsNot Nothing AndAlso _CashedLibraryFolders.ContainsKey(LibraryObjectFolder.ID) Then _CashedLibraryFolders.Remove(LibraryObjectFolder)
        End If

        If _CashedLibraryClassFolders IsNot Nothing Then
            Dim LibraryClassFolder As VeltaNoLibraryClassFolder
            LibraryClassFolder = TryCast(RemovedObject, VeltaNoLibraryClassFolder)
            If LibraryClassFolder IsNot Nothing AndAlso _CashedLibraryClassFolders.ContainsKey(LibraryClassFolder.ID) Then _CashedLibraryClassFolders.Remove(LibraryClassFolder)
        End If

    End Sub

#End Region

#Region "   UI    "

    ''' <summary>
    ''' These interface members draw nothing for the library. DrawHeader already picks the header
    ''' colour from Selected and MouseOver.
    ''' </summary>
    Public Sub DrawIndirectSelection(ByVal ControlGraphics As Graphics, ByVal MousePosition As Point) Implements VeltaNoInterfaces.IVeltaNoUIItem.DrawIndirectSelection

    End Sub


    Public Sub DrawMouseOver(ByVal ControlGraphics As Graphics) Implements VeltaNoInterfaces.IVeltaNoUIItem.DrawMouseOver

    End Sub

    Public Sub DrawSelected(ByVal GridGraphics As Graphics, ByVal BackColor As System.Drawing.Color, Optional ByVal Delta As System.Drawing.Point = Nothing) Implements VeltaNoInterfaces.IVeltaNoUIItem.DrawSelected

    End Sub

    ''' <summary>
    ''' Returns the first folder hit, in LibraryFolders order. SurfaceTest is not passed on; folders
    ''' are always tested with False. The library header is tested separately by HeaderHitTest.
    ''' </summary>
    Public Function HitTest(ByVal MousePosition As System.Drawing.Point, Optional ByVal SurfaceTest As Boolean = False) As VeltaNoInterfaces.IVeltaNoUIItem Implements VeltaNoInterfaces.IVeltaNoUIItem.HitTest
        For Each CurrentLibraryFolder As VeltaNoLibraryFolder In LibraryFolders.List
            Dim ReturnedObject As VeltaNoInterfaces.IVeltaNoUIItem
            ReturnedObject = CurrentLibraryFolder.HitTest(MousePosition, False)
            If ReturnedObject IsNot Nothing Then Return ReturnedObject
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' A hit only counts inside HeaderDisplayedArea, not in the wider strip that DrawHeader clears.
    ''' </summary>
    Public Function HeaderHitTest(ByVal MousePosition As System.Drawing.Point) As VeltaNoInterfaces.IVeltaNoUIItem
        If HeaderDisplayedArea.Contains(MousePosition) Then Return Me
        Return Nothing
    End Function

    ''' <summary>
    ''' Redraw is ignored; the whole editor is invalidated.
    ''' </summary>
    Public Sub Refresh(Optional ByVal Redraw As Boolean = True) Implements VeltaNoInterfaces.IVeltaNoUIItem.Refresh
        ParentLibraryEditor.Invalidate()
    End Sub

    Public Sub SetGridToolTip() Implements VeltaNoInterfaces.IVeltaNoUIItem.SetGridToolTip

    End Sub

    Public Sub SubHitTest(ByVal MousePosition As System.Drawing.Point, ByVal MouseAction As VeltaNoInterfaces.MouseActions, ByVal MouseButton As System.Windows.Forms.MouseButtons) Implements VeltaNoInterfaces.IVeltaNoUIItem.SubHitTest

    End Sub

#End Region

#Region "   Graphical object accessor   "

    ''' <summary>
    ''' Replaces library copies of a graphical object with a reload of NewObject's file. This covers
    ''' matching folder thumbnails, an optional new thumbnail in SpecifiedFolder and matching
    ''' objects in class folders, and caches are reset at the end. A Nothing NewObject does nothing.
    ''' </summary>
    Public Sub ReplaceOrAddGraphicalObject(ByVal NewObject As VeltaNoGraphicalObject, Optional ByVal SpecifiedFolder As VeltaNoLibraryFolder = Nothing, Optional ByVal AddIfExists As Boolean = False, Optional ByVal FilePathToReplace As String = "")

        If NewObject Is Nothing Then Exit Sub

        ' An empty FilePathToReplace means NewObject's own path is replaced. A given path is first
        ' made relative, so it compares with stored FilePath values.
        If FilePathToReplace.Trim = "" Then
            FilePathToReplace = NewObject.FilePath
        Else
            FilePathToReplace = Environment.GetRelativePath(FilePathToReplace)
        End If

        'Look for graphical objects in library folder that has the same ID
        Dim GraphicalObjecToReplace As VeltaNoGraphicalObject
        ' GetGraphicalObjectByPath searches only top-level folder thumbnails. When it finds
        ' nothing, ReplaceGraphicalObject falls back to matching NewObject's own path.
        GraphicalObjecToReplace = GetGraphicalObjectByPath(FilePathToReplace)
        ReplaceGraphicalObject(NewObject, GraphicalObjecToReplace)

        'Replace also in current UI

        If SpecifiedFolder IsNot Nothing Then
            ' A thumbnail is added to SpecifiedFolder only when none with NewObject's path exists
            ' there and a UI is active. Without a UI, control jumps straight to the class-folder
            ' step.
            If SpecifiedFolder.GetThumbnailByPath(NewObject) Is Nothing Then
                'Means new thumbnail, so need to create underlying object
                Dim CurrentUI As VeltaNoInterfaces.IVeltaNoUI
                CurrentUI = Session.ActiveUI
                If CurrentUI Is Nothing Then GoTo NextStep
                If SpecifiedFolder IsNot Nothing Then LoadThumbnail(NewObject, SpecifiedFolder)
            End If
        End If

NextStep:

        'Replace in class folders
        Dim ClassFolderObjects As New VeltaNoDictionary
        ' Matching class-folder objects are collected first and handled in a second loop, because
        ' handling each one detaches it from its parent. The match is trimmed and
        ' case-insensitive.
        For Each CurrentClassFolder As VeltaNoLibraryClassFolder In LibraryClassFolders.List
            For Each CurrentGraphicalObject As VeltaNoGraphicalObject In CurrentClassFolder.ChildrenGraphicalObjects.List
                If CurrentGraphicalObject.FilePath.Trim.ToUpper = FilePathToReplace.Trim.ToUpper Then ClassFolderObjects.Add(CurrentGraphicalObject, "")
            Next
        Next

        ' Each match is detached from its class folder, and NewObject's file is loaded into that
        ' same folder, so the replacement stays under the same class.
        For n As Integer = ClassFolderObjects.Count - 1 To 0 Step -1
            Dim CurrentVeltaNoObject As VeltaNoGraphicalObject
            CurrentVeltaNoObject = TryCast(ClassFolderObjects.List.Item(n), VeltaNoGraphicalObject)
            If CurrentVeltaNoObject IsNot Nothing Then
                Dim ParentLIbraryFolder As VeltaNoObject
                ParentLIbraryFolder = CurrentVeltaNoObject.Parent
                CurrentVeltaNoObject.RemoveParent(ParentLIbraryFolder, True)
                LoadThumbnail(NewObject, ParentLIbraryFolder)
            End If

        Next

        ' Caches are reset last, so later reads of folders and class folders see the reloaded
        ' objects.
        ResetCashedValues(True)  'Give sooner chance to reset
    End Sub

    ''' <summary>
    ''' Loads NewObject's FilePath under Parent and returns the result cast to
    ''' VeltaNoGraphicalObject, which is Nothing when the load yields another type.
    ''' </summary>
    Private Function LoadThumbnail(ByVal NewObject As VeltaNoGraphicalObject, ByVal Parent As VeltaNoObject) As VeltaNoGraphicalObject
        Dim NewThumbNail As VeltaNoGraphicalObject
        NewThumbNail = TryCast(LoadObjectStructure(VeltaNoIOTypes.File, Parent, NewObject.FilePath, False, "", False, False, False), VeltaNoGraphicalObject)


        Return NewThumbNail

    End Function

    ''' <summary>
    ''' Returns the folder's existing thumbnail whose path matches, trimmed and case-insensitive,
    ''' and otherwise loads the file into ParentFolder. A blank path, a missing folder or any
    ''' exception gives Nothing.
    ''' </summary>
    Public Function LoadThumbnailFromFilePathIfNeeded(ByVal FilePath As String, ByVal ParentFolder As VeltaNoLibraryFolder) As VeltaNoGraphicalObject
        If FilePath Is Nothing OrElse FilePath.Trim = "" Then
            Return Nothing
        End If


        If ParentFolder Is Nothing Then
            Exit Function
        End If

        Try
            For Each CurrentItem As VeltaNoGraphicalObject In ParentFolder.GetAllThumbnails.List
                If CurrentItem.FilePath.Trim.ToUpper = FilePath.Trim.ToUpper Then Return CurrentItem
            Next
            'If not in list, it may already be there but just not loaded
            Dim LoadedSymbol As VeltaNoGraphicalObject
            LoadedSymbol = TryCast(LoadObjectStructure(VeltaNoIOTypes.File, ParentFolder, FilePath, False, "", False, False, False), VeltaNoGraphicalObject)
            Return LoadedSymbol

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reloads every top-level folder thumbnail, small, medium and large, whose FilePath equals the
    ''' target's exactly; case and spaces count here. The result comes from the last replacement
    ''' attempted, and it is False when nothing matched.
    ''' </summary>
    Private Function ReplaceGraphicalObject(ByVal NewGraphicalObject As VeltaNoGraphicalObject, ByVal GraphicalObjecToReplace As VeltaNoGraphicalObject) As Boolean
        Dim ReturnedResult As Boolean = False
        If NewGraphicalObject Is Nothing Then Return False
        If GraphicalObjecToReplace Is Nothing Then GraphicalObjecToReplace = NewGraphicalObject
        For Each CurrentLibraryFolder As VeltaNoLibraryFolder In LibraryFolders.List
            'Small thumbnails
            For n As Integer = CurrentLibraryFolder.SmallThumbnails.Count - 1 To 0 Step -1
                Dim CurrentThumbnail As VeltaNoGraphicalObject
                CurrentThumbnail = CurrentLibraryFolder.SmallThumbnails.List.Item(n)
                If GraphicalObjecToReplace.FilePath = CurrentThumbnail.FilePath Then ReturnedResult = ReplaceGraphicalItem(CurrentThumbnail, NewGraphicalObject)
            Next

            'Medium thumbnails
            For n As Integer = CurrentLibraryFolder.MediumThumbnails.Count - 1 To 0 Step -1
                Dim CurrentThumbnail As VeltaNoGraphicalObject
                CurrentThumbnail = CurrentLibraryFolder.MediumThumbnails.List.Item(n)
                If GraphicalObjecToReplace.FilePath = CurrentThumbnail.FilePath Then ReturnedResult = ReplaceGraphicalItem(CurrentThumbnail, NewGraphicalObject)
            Next

            'Large thumbnails
            For n As Integer = CurrentLibraryFolder.LargeThumbnails.Count - 1 To 0 Step -1
                Dim CurrentThumbnail As VeltaNoGraphicalObject
                CurrentThumbnail = CurrentLibraryFolder.LargeThumbnails.List.Item(n)
                If GraphicalObjecToReplace.FilePath = CurrentThumbnail.FilePath Then ReturnedResult = ReplaceGraphicalItem(CurrentThumbnail, NewGraphicalObject)
            Next
        Next

        Return ReturnedResult
    End Function

    ''' <summary>
    ''' This overload checks folder thumbnails only and never searches class folders. A Nothing
    ''' object gives False.
    ''' </summary>
    Public Function IsGraphicalObjectInLibrary(ByVal SourceGraphicalObject As VeltaNoGraphicalObject) As Boolean
        Dim ReturnValue As Boolean = False
        If SourceGraphicalObject Is Nothing Then Return False
        Return IsGraphicalObjectInLibrary(SourceGraphicalObject.FilePath, False)
    End Function

    ''' <summary>
    ''' Each thumbnail path goes through Environment.GetUpdatedFilePathIfNeeded before a trimmed,
    ''' case-insensitive compare. The optional class-folder search compares raw FilePath values. A
    ''' blank path returns False at once.
    ''' </summary>
    Public Function IsGraphicalObjectInLibrary(ByVal SourceGraphicalObjectPath As String, Optional ByVal IncludeClassFolders As Boolean = False) As Boolean
        Dim ReturnValue As Boolean = False

        If SourceGraphicalObjectPath.Trim = "" Then Return False
        For Each CurrentLibraryFolder As VeltaNoLibraryFolder In LibraryFolders.List
            'Small thumbnails
            For n As Integer = CurrentLibraryFolder.SmallThumbnails.Count - 1 To 0 Step -1
                Dim CurrentThumbnail As VeltaNoGraphicalObject
                CurrentThumbnail = CurrentLibraryFolder.SmallThumbnails.List.Item(n)
                If SourceGraphicalObjectPath.Trim.ToUpper = Environment.GetUpdatedFilePathIfNeeded(CurrentThumbnail.FilePath).Trim.ToUpper Then Return True
            Next

            'Medium thumbnails
            For n As Integer = CurrentLibraryFolder.MediumThumbnails.Count - 1 To 0 Step -1
                Dim CurrentThumbnail As VeltaNoGraphicalObject
                CurrentThumbnail = CurrentLibraryFolder.MediumThumbnails.List.Item(n)
                If SourceGraphicalObjectPath.Trim.ToUpper = Environment.GetUpdatedFilePathIfNeeded(CurrentThumbnail.FilePath).Trim.ToUpper Then Return True
            Next

            'Large thumbnails
            For n As Integer = CurrentLibraryFolder.LargeThumbnails.Count - 1 To 0 Step -1
                Dim CurrentThumbnail As VeltaNoGraphicalObject
                CurrentThumbnail = CurrentLibraryFolder.LargeThumbnails.List.Item(n)
                If SourceGraphicalObjectPath.Trim.ToUpper = Environment.GetUpdatedFilePathIfNeeded(CurrentThumbnail.FilePath).Trim.ToUpper Then Return True
            Next
        Next

        If IncludeClassFolders Then
            'Look in class folders
            For Each CurrentLibraryClassFolder As VeltaNoLibraryClassFolder In LibraryClassFolders.List
                For Each CurrentGraphicalObject As VeltaNoGraphicalObject In CurrentLibraryClassFolder.ChildrenGraphicalObjects.List
                    If CurrentGraphicalObject.FilePath.Trim.ToUpper = SourceGraphicalObjectPath.Trim.ToUpper Then Return True
                Next
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Collects the thumbnails of top-level folders only, for each folder in the order small,
    ''' medium, large. Nested folders are not included.
    ''' </summary>
    Public Function GetAllThumbnails() As VeltaNoDictionary
        Dim ReturnValue As New VeltaNoDictionary

        For Each CurrentLibraryFolder As VeltaNoLibraryFolder In LibraryFolders.List
            For Each CurrentThumbnail As VeltaNoGraphicalObject In CurrentLibraryFolder.SmallThumbnails.List
                ReturnValue.Add(CurrentThumbnail, "")
            Next

            'Medium thumbnails
            For Each CurrentThumbnail As VeltaNoGraphicalObject In CurrentLibraryFolder.MediumThumbnails.List
                ReturnValue.Add(CurrentThumbnail, "")
            Next

            'Large thumbnails
            For Each CurrentThumbnail As VeltaNoGraphicalObject In CurrentLibraryFolder.LargeThumbnails.List
                ReturnValue.Add(CurrentThumbnail, "")
            Next
        Next

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Swaps one thumbnail for a fresh load of NewGraphicalObject's full file path and keeps its
    ''' place among the parent's children.
    ''' </summary>
    Private Function ReplaceGraphicalItem(ByVal GraphicalObjectToreplace As VeltaNoGraphicalObject, ByVal NewGraphicalObject As VeltaNoGraphicalObject) As Boolean
        Dim ReturnedValue As Boolean = False
        Try
            'Get Index location of original item
            Dim ParentLibraryFolder As VeltaNoObject
            ParentLibraryFolder = GraphicalObjectToreplace.Parent
            Dim ObjectIndex As Integer
            ' The position is recorded before the link is removed. Example: with children A, B, C
            ' and B replaced, the index is 1. If removing the link drops B, index 1 then holds C,
            ' and the new load is moved relative to C.
            ObjectIndex = ParentLibraryFolder.Children.List.IndexOf(GraphicalObjectToreplace)

            'Get composition link with parent object
            Dim NextCompositionLinkCollection As VeltaNoDictionary
            NextCompositionLinkCollection = GraphicalObjectToreplace.GetParentLink(GraphicalObjectToreplace.Parent)
            ' Only the first parent link is used. With no link, or a first link that is not a
            ' VeltaNoCompositionLink, the item is left in place and False is returned.
            If NextCompositionLinkCollection Is Nothing OrElse NextCompositionLinkCollection.Count = 0 Then Return False
            Dim LibraryFolderToGraphicalObjectLink As VeltaNoCompositionLink
            LibraryFolderToGraphicalObjectLink = TryCast(NextCompositionLinkCollection.List.Item(0), VeltaNoCompositionLink)
            If LibraryFolderToGraphicalObjectLink Is Nothing Then Return False

            'Delete composition link
            LibraryFolderToGraphicalObjectLink(False).RemoveChildFromDataStructure(LibraryFolderToGraphicalObjectLink)

            'Get current child
            Dim ExistingNextObject As VeltaNoObject
            ExistingNextObject = Nothing
            ' When the replaced item was the last child, there is no next child to read and no
            ' move is made.
            If ObjectIndex < ParentLibraryFolder.Children.Count Then
                ExistingNextObject = ParentLibraryFolder.Children.List.Item(ObjectIndex)

            End If

            'Create new item
            Dim NewGraphicalObjectParent As VeltaNoObject
            NewGraphicalObjectParent = LoadObjectStructure(VeltaNoIOTypes.File, ParentLibraryFolder, NewGraphicalObject.GetFullFilePath(Nothing), False, "", False, False, False)
            ' A failed load returns False after the old item's link has already been removed.
            If NewGraphicalObjectParent Is Nothing Then Return False
            If ExistingNextObject IsNot Nothing Then ParentLibraryFolder.MoveChild(NewGraphicalObjectParent, ExistingNextObject, True)
            ' Any exception along the way leaves the result False.
            ReturnedValue = True
        Catch ex As Exception

        End Try


        Return ReturnedValue
    End Function

#End Region

#Region "    Searchs    "

    ''' <summary>
    ''' "GETFOLDERS" and "GETCLASSFOLDERS" are answered here. The match is case-sensitive, and every
    ''' other query goes to the base, which may also replace QueryResult.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim UpdatedList As New List(Of VeltaNoObject)

        Select Case BaseQuery
            Case "GETFOLDERS"
                QueryResult.ResultList = GetFolders()
            Case "GETCLASSFOLDERS"
                QueryResult.ResultList = GetClassFolders()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)

        End Select


        Return QueryResult
    End Function

    ''' <summary>
    ''' Copies the cached folders into a new list, so callers can change the result without altering
    ''' the cache.
    ''' </summary>
    Private Function GetFolders() As List(Of VeltaNoObject)
        Dim UpdatedList As New List(Of VeltaNoObject)
        For Each CurrentFolder As VeltaNoLibraryFolder In LibraryFolders.List
            UpdatedList.Add(CurrentFolder)
        Next

        Return UpdatedList
    End Function
    ''' <summary>
    ''' Same copy as GetFolders, taken from the class-folder cache.
    ''' </summary>
    Private Function GetClassFolders() As List(Of VeltaNoObject)
        Dim UpdatedList As New List(Of VeltaNoObject)
        For Each CurrentFolder As VeltaNoLibraryClassFolder In LibraryClassFolders.List
            UpdatedList.Add(CurrentFolder)
        Next

        Return UpdatedList
    End Function

#End Region

#Region "   Updgrade    "

    ''' <summary>
    ''' Runs the upgrade steps in a fixed order, then the base upgrade, then applies the session's
    ''' folder order. Each step asks ShouldUpgrade with its own version text whether to run.
    ''' </summary>
    Public Overrides Sub Upgrade()
        ' The settings added in these two steps are among those DefineSystemSettings declares, so
        ' libraries that lack them gain them here.
        If ShouldUpgrade("1.0.10") Then
            AddSetting("Default Connection", VeltaNoSetting.Types.VeltaNoObject, "", False, False, True, False)
            AddSetting("Last opened folder", VeltaNoSetting.Types.Text, "", False, False, True, False)
        End If

        If ShouldUpgrade("1.0.11") Then
            AddSetting("Default Cable indicator", VeltaNoSetting.Types.VeltaNoObject, "", False, False, True, False)
            AddSetting("Default terminal symbol", VeltaNoSetting.Types.VeltaNoObject, "", False, False, True, False)
        End If

        Updgrade_V1_0_63()

        ' Moves the two last-used settings from the environment onto this library and keeps their
        ' text. The library setting is created with empty text when the environment has none.
        If ShouldUpgrade("1.1.2.0") Then
            Dim LastRailUsed As String = ""
            Dim LastRailSetting As VeltaNoSetting = Environment.GetSettingByName("Last rail used")
            If LastRailSetting IsNot Nothing Then
                LastRailUsed = LastRailSetting.Text(False)
                LastRailSetting.DeleteFromLoad()
            End If

            Dim LastWireDuctUsed As String = ""
            Dim LastWireDuctSetting As VeltaNoSetting = Environment.GetSettingByName("Last wire duct used")
            If LastWireDuctSetting IsNot Nothing Then
                LastWireDuctUsed = LastWireDuctSetting.Text(False)
                LastWireDuctSetting.DeleteFromLoad()
            End If

            AddSetting("Last rail used", VeltaNoSetting.Types.Text, LastRailUsed, False, False, False, False)
            AddSetting("Last wire duct used", VeltaNoSetting.Types.Text, LastWireDuctUsed, False, False, False, False)
        End If

        ' Order matters where steps share folders. For example, the 1.2.167 step recreates the
        ' Harness folder that the 1.3.4 and 1.3.5 steps then add to.
        Upgrade_V1_1_4()
        UpgradeV1_1_24()
        Upgrade_V1_1_26()
        Upgrade_V1_2_27()

        Upgrade_V1_2_63()
        Upgrade_V1_2_64()
        Upgrade_V1_2_82()

        Upgrade_V1_2_91()
        Upgrade_V1_2_100()
        Upgrade_V1_2_158()
        Upgrade_V1_2_167()
        Upgrade_V1_2_178()

        Upgrade_V1_3_4()
        Upgrade_V1_3_5()

        MyBase.Upgrade()
        For Each CurrentLIbraryClassFolder As VeltaNoLibraryClassFolder In LibraryClassFolders.List
            For Each CurrentThumbnail As VeltaNoGraphicalObject In CurrentLIbraryClassFolder.ChildrenGraphicalObjects.List
                Dim ChildNumer As Integer
                ChildNumer = CurrentThumbnail.Children.Count
            Next
        Next

        'Assure alphabetical display upgrade works
        Try
            ' Copies Session.LibraryFolderOrder into the stored sort, and an exception there
            ' stores None instead. The setter writes only when the value differs from the current
            ' one.
            FolderAlphabeticalOrderDisplay = Session.LibraryFolderOrder
        Catch ex As Exception
            FolderAlphabeticalOrderDisplay = AlphabeticalSortValues.None
        End Try

    End Sub

    ''' <summary>
    ''' Loads two Harness connector pin symbols into the Harness folder, each only when no thumbnail
    ''' there already has a path containing the listed path.
    ''' </summary>
    Private Sub Upgrade_V1_3_5()
        If Not ShouldUpgrade("1.3.5") Then Exit Sub
        'Copy over new thumbnail
        Try
            Dim HarnessLibraryFolder As VeltaNoLibraryFolder
            HarnessLibraryFolder = GetOrCreateLibraryFolderByName("Harness")
            If HarnessLibraryFolder Is Nothing Then Exit Sub
            'Add/remove specific thumbnails
            Dim ThumbNailsToRemove As New List(Of String)
            ThumbNailsToRemove.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical lug\Harness connector pin left.VeltaNoFile")
            ThumbNailsToRemove.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical lug\Harness connector pin right.VeltaNoFile")

            For Each CurrentThumbNail As String In ThumbNailsToRemove
                Dim HarnessLibraryFolderIsAlreadyCreated As Boolean = False
                ' Backslashes are turned into the platform separator before matching and loading.
                CurrentThumbNail = CurrentThumbNail.Replace("\", Path.DirectorySeparatorChar)
                For Each CurrentHarnessThumbnail As VeltaNoGraphicalObject In HarnessLibraryFolder.GetAllThumbnails.List
                    ' The match is a trimmed, case-insensitive substring test, so a stored path
                    ' that ends with the listed relative path still counts as present.
                    If CurrentHarnessThumbnail.FilePath Is Nothing OrElse Not CurrentHarnessThumbnail.FilePath.ToUpper.Trim.Contains(CurrentThumbNail.ToUpper.Trim) Then Continue For
                    HarnessLibraryFolderIsAlreadyCreated = True
                    Exit For
                Next
                If HarnessLibraryFolderIsAlreadyCreated Then Continue For
                'Means could not be found, so try to load thumbnail if exists
                Dim ThumbnailToLoadPath As String
                ThumbnailToLoadPath = Environment.EnvironmentPath & CurrentThumbNail
                ' Missing files are skipped silently, and any exception ends the whole step
                ' quietly.
                If File.Exists(ThumbnailToLoadPath) Then VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, HarnessLibraryFolder, ThumbnailToLoadPath, False, "", False, False, False)

            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same check-and-load as the 1.3.5 step, for four Harness symbols: the terminal strip, the
    ''' location and the two terminal connections.
    ''' </summary>
    Private Sub Upgrade_V1_3_4()
        If Not ShouldUpgrade("1.3.4") Then Exit Sub
        'Copy over new thumbnail
        Try
            Dim HarnessLibraryFolder As VeltaNoLibraryFolder
            HarnessLibraryFolder = GetOrCreateLibraryFolderByName("Harness")
            If HarnessLibraryFolder Is Nothing Then Exit Sub
            'Add/remove specific thumbnails
            Dim ThumbNailsToCopy As New List(Of String)
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Harness terminal Strip.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Harness Location.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical lug\Terminal harness connection left.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical lug\Terminal harness connection right.VeltaNoFile")

            For Each CurrentThumbNail As String In ThumbNailsToCopy
                CurrentThumbNail = CurrentThumbNail.Replace("\", Path.DirectorySeparatorChar)
                Dim HarnessLibraryFolderIsAlreadyCreated As Boolean = False
                For Each CurrentHarnessThumbnail As VeltaNoGraphicalObject In HarnessLibraryFolder.GetAllThumbnails.List
                    If CurrentHarnessThumbnail.FilePath Is Nothing OrElse Not CurrentHarnessThumbnail.FilePath.ToUpper.Trim.Contains(CurrentThumbNail.ToUpper.Trim) Then Continue For
                    HarnessLibraryFolderIsAlreadyCreated = True
                    Exit For
                Next
                If HarnessLibraryFolderIsAlreadyCreated Then Continue For
                'Means could not be found, so try to load thumbnail if exists
                Dim ThumbnailToLoadPath As String
                ThumbnailToLoadPath = Environment.EnvironmentPath & CurrentThumbNail
                If File.Exists(ThumbnailToLoadPath) Then VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, HarnessLibraryFolder, ThumbnailToLoadPath, False, "", False, False, False)

            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Makes sure the PLC Coupler class folder holds a symbol whose class derives from "Graphical
    ''' PLC Module". If none does, the coupler template for the current SymbolStandard is loaded.
    ''' </summary>
    Private Sub Upgrade_V1_2_178()
        If Not ShouldUpgrade("1.2.178") Then Exit Sub
        'Copy  PLC Coupler
        Dim PLCCoupler As VeltaNoClass
        Try
            PLCCoupler = Environment.GetClassByName("PLC Coupler")
            If PLCCoupler Is Nothing Then Exit Sub
            Dim PLCCouperLibrary As VeltaNoLibraryClassFolder
            PLCCouperLibrary = GetOrCreateSpecificLibraryClass(PLCCoupler)
            If PLCCouperLibrary Is Nothing Then Exit Sub
            Dim CouplerModuleIncluded As Boolean = False
            For Each CurrentGraphicalObject As VeltaNoGraphicalObject In PLCCouperLibrary.ChildrenGraphicalObjects.List
                If CurrentGraphicalObject.Class.IsSubClassOf("Graphical PLC Module", True) Then
                    'Found a graphical PLC module, so no need to add one
                    CouplerModuleIncluded = True
                    Exit For
                End If

            Next

            If Not CouplerModuleIncluded Then
                'Need to add a component
                Dim CopuerFileName As String = ""
                ' SymbolStandard only yields IEC or IEEE, so one of the two template names is
                ' always chosen.
                Select Case SymbolStandard
                    Case SymbolStandards.IEC
                        CopuerFileName = "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical PLC Module\TemplatePLCCoupler_IEC.VeltaNoFile"
                    Case SymbolStandards.IEEE
                        CopuerFileName = "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical PLC Module\TemplatePLCCoupler.VeltaNoFile"
                End Select
                Dim PlcCouplerSymbolPath As String
                PlcCouplerSymbolPath = Environment.EnvironmentPath & CopuerFileName
                ' When the template file is missing the step ends quietly, and exceptions are
                ' swallowed as well.
                If Not File.Exists(PlcCouplerSymbolPath) Then Exit Sub
                VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, PLCCouperLibrary, PlcCouplerSymbolPath, False, "", False, False, False)

            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds the Harness folder. It deletes any existing one, creates it again, places it next
    ''' to "Multicore Cabling", loads the listed harness symbols, then makes sure a Splice symbol is
    ''' in "Connections".
    ''' </summary>
    Private Sub Upgrade_V1_2_167()
        If Not ShouldUpgrade("1.2.167") Then Exit Sub
        Dim HarnessLibraryFolder As VeltaNoLibraryFolder
        Dim MulticoreLibraryFolder As VeltaNoLibraryFolder
        Try
            'Remove old HArness Library FOlder
            HarnessLibraryFolder = GetLibraryFolderByName("Harness")
            ' Because the old folder is deleted first, the new folder starts empty, and every
            ' listed file that exists is loaded.
            If HarnessLibraryFolder IsNot Nothing Then HarnessLibraryFolder.DeleteObject(True, False, True, False)

            'Create new Folder
            HarnessLibraryFolder = GetOrCreateLibraryFolderByName("Harness")
            If HarnessLibraryFolder Is Nothing Then Exit Sub
            MulticoreLibraryFolder = GetOrCreateLibraryFolderByName("Multicore Cabling")
            ' The two MoveChild calls reorder the Harness and Multicore Cabling folders relative
            ' to each other.
            MoveChild(HarnessLibraryFolder, MulticoreLibraryFolder, True)
            MoveChild(MulticoreLibraryFolder, HarnessLibraryFolder, True)

            'Add/remove specific thumbnails
            Dim ThumbNailsToCopy As New List(Of String)
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\Connection\Harness branch.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Connector Left-Harness.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Connector Right-Harness.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\Connection\Wire Harness branch.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Harness block\Splice.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Harness block\Sleeving.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Harness boot block\Harness boot block 1.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\HarnessComponent.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Harness block\CableTie.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical lug\Harness lug Left.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical lug\Harness lug Right.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical lug\Harness lug Left 2.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical lug\Harness lug Right 2.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical lug\Harness unterminated wire left.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical lug\Harness unterminated wire Right.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Harness block\Grommet - Left.VeltaNoFile")
            ThumbNailsToCopy.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Harness block\Grommet - Right.VeltaNoFile")

            For Each CurrentThumbNail As String In ThumbNailsToCopy
                Dim HarnessLibraryFolderIsAlreadyCreated As Boolean = False
                For Each CurrentHarnessThumbnail As VeltaNoGraphicalObject In HarnessLibraryFolder.GetAllThumbnails.List
                    ' Unlike the 1.3.x steps, this substring match is case-sensitive and uses the
                    ' listed path with backslashes as written.
                    If CurrentHarnessThumbnail.FilePath Is Nothing OrElse Not CurrentHarnessThumbnail.FilePath.Contains(CurrentThumbNail) Then Continue For
                    HarnessLibraryFolderIsAlreadyCreated = True
                Next
                If HarnessLibraryFolderIsAlreadyCreated Then Continue For
                'Means could not be found, so try to load thumbnail if exists
                Dim ThumbnailToLoadPath As String
                ThumbnailToLoadPath = Environment.EnvironmentPath & CurrentThumbNail
                If File.Exists(ThumbnailToLoadPath) Then VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, HarnessLibraryFolder, ThumbnailToLoadPath, False, "", False, False, False)

            Next

            'Move splice back to connections
            'Create Connection LibraryFolder
            Dim ConnectionLibraryFolder As VeltaNoLibraryFolder
            ' GetOrCreateLibraryFolderByName always returns a folder, reused or new, so no Nothing
            ' check follows.
            ConnectionLibraryFolder = GetOrCreateLibraryFolderByName("Connections")

            'Add/remove specific thumbnails
            Dim Thumbnail As String = "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Splice.VeltaNoFile"
            Dim SpliceAlreadyExists As Boolean
            SpliceAlreadyExists = False
            For Each CurrentConnectionToCopy As VeltaNoGraphicalObject In ConnectionLibraryFolder.GetAllThumbnails.List
                If CurrentConnectionToCopy.FilePath Is Nothing OrElse Not CurrentConnectionToCopy.FilePath.Contains(Thumbnail) Then Continue For
                SpliceAlreadyExists = True
            Next

            If Not SpliceAlreadyExists Then
                Dim ThumbnailToLoadPath As String
                ThumbnailToLoadPath = Environment.EnvironmentPath & Thumbnail
                If File.Exists(ThumbnailToLoadPath) Then VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, ConnectionLibraryFolder, ThumbnailToLoadPath, False, "", False, False, False)

            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Copies the default Component symbol into the Accessory class folder through the session
    ''' clipboard, then clears the clipboard. A missing environment, class, folder or symbol ends
    ''' the step.
    ''' </summary>
    Private Sub Upgrade_V1_2_158()
        If Not ShouldUpgrade("1.2.158") Then Exit Sub
        If Environment Is Nothing Then Exit Sub
        'Copy over new thumbnail
        Dim AccessoryClass As VeltaNoClass
        AccessoryClass = Environment.GetClassByName("Accessory")
        If AccessoryClass Is Nothing Then Exit Sub
        'Get/create accessory library classe folder
        Dim AccessoryLibraryFolder As VeltaNoLibraryClassFolder
        AccessoryLibraryFolder = GetOrCreateSpecificLibraryClass(AccessoryClass)
        If AccessoryLibraryFolder Is Nothing Then Exit Sub

        'Get last accessory added
        Dim ComponentClass As VeltaNoClass
        ComponentClass = Environment.GetClassByName("Component")
        Dim LastComponentSymbol As VeltaNoGraphicalObject = GetGraphicalObjectForClass(ComponentClass)
        If LastComponentSymbol Is Nothing Then Exit Sub

        'Copy and paste
        LastComponentSymbol.Copy(False, False)
        ' The paste relies on the Copy made just before it. Clearing afterwards leaves the session
        ' clipboard empty.
        AccessoryLibraryFolder.Paste(False, False, True, Nothing)
        Session.ClipBoard.Clear()

    End Sub

    ''' <summary>
    ''' Fills a new "Single line diagram" folder. IEC libraries get the IEC symbol list; every other
    ''' standard gets the second list.
    ''' </summary>
    Private Sub Upgrade_V1_2_100()
        If Not ShouldUpgrade("1.2.100") Then Exit Sub
        'Copy over new thumbnail
        Try
            Dim SingleLineFiles As New List(Of String)
            If SymbolStandard = SymbolStandards.IEC Then
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\Connection\SingleLineConnection.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\opr\Horizontal-Left OPR\SingleLineConductorDetails.VeltaNoFile")

                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Disconnector-SLD (IEC).VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Circuit Breaker-SLD  (IEC).VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Fuse Holder-SLD (IEC).VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Voltmeter-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Surge Supressor-SLD (IEC).VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\CT - Ring Type-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\CT - Primary Wound-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Ammeter-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Power Supply-SLD (IEC).VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Transformer-SLD (IEC).VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Contactor-SLD (IEC).VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Overload-SLD (IEC).VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Motor-SLD (IEC).VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Line Reactor-SLD (IEC).VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Solenoid Valve-SLD (IEC).VeltaNoFile")
            Else
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\Connection\SingleLineConnection.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\opr\Horizontal-Left OPR\SingleLineConductorDetails.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\DISCONNECT1P-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\CIRCUITBREAKER1P-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Fuse Holder-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Voltmeter-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\SURGESUPRESSOR-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Transformer-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Power Supply-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\CT - Ring Type-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\CT - Primary Wound-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Ammeter-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Power Contacts-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Contactor Coil-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Overload-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Motor-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Pilot Light-SLD.VeltaNoFile")
                SingleLineFiles.Add("\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Solenoid-SLD.VeltaNoFile")
            End If

            'Create single line diagram folder
            Dim SingleLineDiagramFolder As VeltaNoLibraryFolder
            SingleLineDiagramFolder = GetOrCreateLibraryFolderByName("Single line diagram")
            If SingleLineDiagramFolder Is Nothing Then Exit Sub
            ' Exiting when the folder already has thumbnails keeps a rerun from loading the list
            ' twice.
            If SingleLineDiagramFolder.GetAllThumbnails.Count > 0 Then Exit Sub 'Could have been re-running upgrade

            Dim FirstFolder As VeltaNoObject
            ' The folder is moved relative to the library's first child before loading. Files that
            ' do not exist are skipped, and exceptions end the step quietly.
            FirstFolder = TryCast(Children.List(0), VeltaNoObject)
            If FirstFolder Is Nothing Then Exit Sub
            MoveChild(SingleLineDiagramFolder, FirstFolder, True)
            For Each SLDThumbNail As String In SingleLineFiles

                Dim SLDSymbolPath As String
                SLDSymbolPath = Environment.EnvironmentPath & SLDThumbNail

                If Not File.Exists(SLDSymbolPath) Then Continue For
                VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, SingleLineDiagramFolder, SLDSymbolPath, False, "", False, False, False)
            Next


        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Replaces the contents of the generic left and right terminal class folders with the files
    ''' for the current standard. IEEE uses the left/right files and IEC the top/bottom files.
    ''' </summary>
    Private Sub Upgrade_V1_2_91()
        If Not ShouldUpgrade("1.2.91") Then Exit Sub
        Dim LeftTerminalPath As String = ""
        Dim RightTerminalPath As String = ""
        Dim Extension As String = "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical I-O"

        Select Case SymbolStandard
            Case SymbolStandards.IEEE
                LeftTerminalPath = Environment.EnvironmentPath & Extension & "\GenericLeftTerminal_3.VeltaNoFile"
                RightTerminalPath = Environment.EnvironmentPath & Extension & "\GenericRightTerminal_3.VeltaNoFile"

            Case SymbolStandards.IEC
                LeftTerminalPath = Environment.EnvironmentPath & Extension & "\GenericTopTerminal_3.VeltaNoFile"
                RightTerminalPath = Environment.EnvironmentPath & Extension & "\GenericBottomTerminal_3.VeltaNoFile"
        End Select

        'Reload Left and Right Terminals of I-O block
        Dim NumberPass As Integer = 0
        Dim CurrentClass As VeltaNoClass = Nothing
        Dim CurrentPath As String = ""
        ' Two passes. Pass 0 handles "Generic terminal (Left)" with the left path, pass 1 handles
        ' "Generic terminal (Right)" with the right path, and the loop then exits.
        Do
            If NumberPass = 0 Then
                CurrentClass = Environment.GetClassByName("Generic terminal (Left)")
                CurrentPath = LeftTerminalPath
            Else
                CurrentClass = Environment.GetClassByName("Generic terminal (Right)")
                CurrentPath = RightTerminalPath
            End If

            If CurrentClass IsNot Nothing Then
                Dim Source1 As VeltaNoLibraryClassFolder
                Source1 = GetLibraryClassFolderForClass(CurrentClass, True)
                If Source1 IsNot Nothing Then
                    ' The folder is cleared only when the target file exists, so a missing file
                    ' leaves the old symbols in place.
                    If File.Exists(CurrentPath) Then
                        Dim ThumbnailAlreadyLoaded As Boolean = False
                        ' Every child whose full path differs from the target is deleted, and
                        ' matching children are kept. Indices run downward because of the
                        ' deletions.
                        For n As Integer = Source1.ChildrenGraphicalObjects.Count - 1 To 0 Step -1
                            Dim CurrentEmbeddedBlock As VeltaNoGraphicalObject
                            CurrentEmbeddedBlock = TryCast(Source1.ChildrenGraphicalObjects.List(n), VeltaNoGraphicalObject)
                            If CurrentEmbeddedBlock Is Nothing Then Continue For
                            If CurrentEmbeddedBlock.GetFullFilePath(Nothing).Trim.ToUpper = CurrentPath.Trim.ToUpper Then
                                ThumbnailAlreadyLoaded = True
                            Else
                                CurrentEmbeddedBlock.DeleteObject(True, False, True, False)
                            End If
                        Next

                        ' Load errors are swallowed, so the second pass still runs.
                        If Not ThumbnailAlreadyLoaded Then
                            Try
                                VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, Source1, CurrentPath, False, "", False, False, False)
                            Catch ex As Exception

                            End Try

                        End If
                    End If
                End If

            End If

            If NumberPass = 1 Then Exit Do
            NumberPass = NumberPass + 1
        Loop
    End Sub

    Private Sub Upgrade_V1_2_82()

    End Sub

    ''' <summary>
    ''' Loads "Main list block" into the List block class folder when no child's path contains that
    ''' name, compared case-insensitively. The class folder is created if needed.
    ''' </summary>
    Private Sub Upgrade_V1_2_64()
        If Not ShouldUpgrade("1.2.64") Then Exit Sub

        Dim ListBlockClass = Environment.GetClassByName("List block")

        If ListBlockClass IsNot Nothing Then
            Dim ListBlockLibraryClass As VeltaNoLibraryClassFolder
            ListBlockLibraryClass = GetOrCreateSpecificLibraryClass(ListBlockClass)

            If ListBlockLibraryClass IsNot Nothing Then
                'Find Main list block
                Dim MainListBlock As VeltaNoListBlock = Nothing
                For Each CurrentGraphicalObject As VeltaNoGraphicalObject In ListBlockLibraryClass.ChildrenGraphicalObjects.List
                    If CurrentGraphicalObject.FilePath.ToUpper.Contains("Main list block.VeltaNoFile".ToUpper) Then
                        MainListBlock = TryCast(CurrentGraphicalObject, VeltaNoListBlock)
                        Exit For
                    End If
                Next

                If MainListBlock Is Nothing Then
                    Dim ThumbnailPath As String
                    ThumbnailPath = Environment.EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\List block\Main list block.VeltaNoFile"

                    'Copy symbol from system to UI 
                    If File.Exists(ThumbnailPath) Then
                        VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, ListBlockLibraryClass, ThumbnailPath, False, "", False, False, False)
                    End If

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Makes sure two DB terminal symbols are in "Terminals/Connectors", then replaces the TS
    ''' Header class folder's contents with the V2 header.
    ''' </summary>
    Private Sub Upgrade_V1_2_63()
        If Not ShouldUpgrade("1.2.63") Then Exit Sub

        Dim TerminalLibraryFolder As VeltaNoLibraryFolder
        TerminalLibraryFolder = GetLibraryFolderByName("Terminals/Connectors")

        ' The lookup is tried before GetOrCreateLibraryFolderByName, so a new folder is only
        ' created when the name is absent.
        If TerminalLibraryFolder Is Nothing Then TerminalLibraryFolder = GetOrCreateLibraryFolderByName("Terminals/Connectors")

        If TerminalLibraryFolder IsNot Nothing Then
            'Check if Symbol is already loaded
            Dim TerminalWithWireNumber As VeltaNoGraphicalObject = Nothing
            ' Each symbol is loaded only when no thumbnail path already contains its file name,
            ' compared case-insensitively, and only when the file exists.
            For Each CurrentGraphicalObject As VeltaNoGraphicalObject In TerminalLibraryFolder.GetAllThumbnails.List
                If CurrentGraphicalObject.FilePath.ToUpper.Contains("DB Terminal showing TS info.VeltaNoFile".ToUpper) Then
                    TerminalWithWireNumber = CurrentGraphicalObject
                    'Found, no need to load again
                    Exit For

                End If
            Next

            If TerminalWithWireNumber Is Nothing Then
                Dim ThumbnailPath As String
                ThumbnailPath = Environment.EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical terminal junction\DB Terminal showing TS info.VeltaNoFile"

                'Copy symbol from system to UI 
                If File.Exists(ThumbnailPath) Then
                    VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, TerminalLibraryFolder, ThumbnailPath, False, "", False, False, False)
                End If

            End If


            'Find symbol with Wire number
            Dim TerminalWithTS As VeltaNoGraphicalObject = Nothing
            For Each CurrentGraphicalObject As VeltaNoGraphicalObject In TerminalLibraryFolder.GetAllThumbnails.List
                If CurrentGraphicalObject.FilePath.ToUpper.Contains("DB Terminal showing Wire number.VeltaNoFile".ToUpper) Then
                    TerminalWithTS = CurrentGraphicalObject
                    'Found, no need to load again
                    Exit For

                End If
            Next

            If TerminalWithTS Is Nothing Then
                Dim ThumbnailPath As String
                ThumbnailPath = Environment.EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical terminal junction\DB Terminal showing Wire number.VeltaNoFile"

                'Copy symbol from system to UI 
                If File.Exists(ThumbnailPath) Then
                    VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, TerminalLibraryFolder, ThumbnailPath, False, "", False, False, False)
                End If

            End If

        End If


        Dim TerminalStripClass = Environment.GetClassByName("TS Header")
        If TerminalStripClass IsNot Nothing Then
            Dim TerminalStripHeaderLibraryClass As VeltaNoLibraryClassFolder
            ' The TS Header folder is updated only when one already exists. All its graphical
            ' children are deleted before the V2 file is loaded.
            TerminalStripHeaderLibraryClass = GetLibraryClassFolderForClass(TerminalStripClass, False)
            If TerminalStripHeaderLibraryClass IsNot Nothing Then
                'Delete existing symbols
                For n As Integer = TerminalStripHeaderLibraryClass.ChildrenGraphicalObjects.Count - 1 To 0 Step -1
                    Dim CurrentGraphicalObject As VeltaNoGraphicalObject
                    CurrentGraphicalObject = TryCast(TerminalStripHeaderLibraryClass.ChildrenGraphicalObjects.List.Item(n), VeltaNoGraphicalObject)
                    If CurrentGraphicalObject Is Nothing Then Continue For
                    CurrentGraphicalObject.DeleteObject(True, False, True, False)
                Next

                'Load new symbol
                Dim NewSymbol As String
                NewSymbol = Environment.EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\list header\TS Header\TS Header V2.VeltaNoFile"
                If File.Exists(NewSymbol) Then
                    VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, TerminalStripHeaderLibraryClass, NewSymbol, False, "", False, False, False)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Adds Ground to "Connections", connector pins to the terminal folder, and the cable indicator
    ''' and Shield symbols to "Multicore cabling". Each is added only when absent and present on
    ''' disk.
    ''' </summary>
    Private Sub Upgrade_V1_2_27()
        If Not ShouldUpgrade("1.2.27") Then Exit Sub
        'Create Connection LibraryFolder
        Dim ConnectionLibraryFolder As VeltaNoLibraryFolder
        ConnectionLibraryFolder = GetLibraryFolderByName("Connections")

        If ConnectionLibraryFolder Is Nothing Then ConnectionLibraryFolder = GetOrCreateLibraryFolderByName("Connections")

        If ConnectionLibraryFolder IsNot Nothing Then
            'Check if Symbol is already loaded
            Dim GroundSymbol As VeltaNoGraphicalObject = Nothing
            For Each CurrentGraphicalObject As VeltaNoGraphicalObject In ConnectionLibraryFolder.GetAllThumbnails.List
                If CurrentGraphicalObject.FilePath.ToUpper.Contains("Ground.VeltaNoFile".ToUpper) Then
                    GroundSymbol = CurrentGraphicalObject
                    'Found, no need to load again
                    Exit For

                End If
            Next

            If GroundSymbol Is Nothing Then
                If File.Exists(Environment.EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\Connection\Ground.VeltaNoFile") Then
                    VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, ConnectionLibraryFolder, Environment.EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\Connection\Ground.VeltaNoFile", False, "", False, False, False)

                End If
            End If

        End If
        Dim Connector1 As String = "Connector pin (Male-Female).VeltaNoFile"
        Dim Connector2 As String = "Connector pin (Female-Male).VeltaNoFile"


        Dim TerminalLibraryFolder As VeltaNoLibraryFolder
        TerminalLibraryFolder = GetLibraryFolderByName("Terminals/Connectors")

        ' Without a "Terminals/Connectors" folder, a folder named "Terminals" is fetched or
        ' created. The rename further down gives it the combined name.
        If TerminalLibraryFolder Is Nothing Then TerminalLibraryFolder = GetOrCreateLibraryFolderByName("Terminals")

        If TerminalLibraryFolder IsNot Nothing Then
            'Check if Symbol is already loaded
            Dim TerminalSymbol As VeltaNoGraphicalObject = Nothing
            For Each CurrentGraphicalObject As VeltaNoGraphicalObject In TerminalLibraryFolder.GetAllThumbnails.List
                If CurrentGraphicalObject.FilePath.ToUpper.Contains(Connector1.ToUpper) Then
                    TerminalSymbol = CurrentGraphicalObject
                    Exit For

                End If
            Next

            If TerminalSymbol Is Nothing Then
                Dim PathLibrary As String = Environment.EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical connector pin\" & Connector1
                If File.Exists(PathLibrary) Then
                    VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, TerminalLibraryFolder, PathLibrary, False, "", False, False, False)
                End If

            End If


            TerminalSymbol = Nothing
            For Each CurrentGraphicalObject As VeltaNoGraphicalObject In TerminalLibraryFolder.GetAllThumbnails.List
                If CurrentGraphicalObject.FilePath.ToUpper.Contains("Connector pin (right).VeltaNoFile".ToUpper) Then
                    TerminalSymbol = CurrentGraphicalObject
                    Exit For

                End If
            Next

            If TerminalSymbol Is Nothing Then
                Dim PathLibrary As String = Environment.EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\work block\Graphical connector pin\" & Connector2
                If File.Exists(PathLibrary) Then
                    VeltaNoIO.LoadObjectStructure(VeltaNoIOTypes.File, TerminalLibraryFolder, PathLibrary, False, "", False, False, False)
                End If

            End If

        End If

        ' The rename happens whether the folder was found or created.
        ' GetOrCreateLibraryFolderByName never returns Nothing, so a folder always exists here.
        TerminalLibraryFolder.Name = "Terminals/Connectors"

        Dim CableFolder As VeltaNoLibraryFolder
        CableFolder = GetOrCreateLibraryFolderByName("Multicore cabling")


        If CableFolder IsNot Nothing Then
            Dim EmbeddedCableIndicator As VeltaNoGraphicalObject = Nothing

            For Each CurrentGraphicalObject As VeltaNoGraphicalObject In CableFolder.GetAllThumbnails.List
                If CurrentGraphicalObject.FilePath.ToUpper.Contains("Cable indicator.VeltaNoFile".ToUpper) Then
                    EmbeddedCableIndicator = CurrentGraphicalObject
                    Exit For

                End If
            Next

            ' Both substring checks in this folder uppercase each side, so they ignore case.
            If EmbeddedCableIndicator Is Nothing AndAlso File.Exists(Environment.EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\Cable indicator\Cable indicator.VeltaNoFile") Then LoadObjectStructure(VeltaNoIOTypes.File, CableFolder, Environment.EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\Cable indicator\Cable indicator.VeltaNoFile", False, "", False, False, False)

            Dim ShieldConnection As VeltaNoGraphicalObject = Nothing

            For Each CurrentGraphicalObject As VeltaNoGraphicalObject In CableFolder.GetAllThumbnails.List
                If CurrentGraphicalObject.FilePath.ToUpper.Contains("Shield.VeltaNoFile".ToUpper) Then
                    ShieldConnection = CurrentGraphicalObject
                    Exit For

                End If
            Next

            If ShieldConnection Is Nothing AndAlso File.Exists(Environment.EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\Connection\Shield.VeltaNoFile") Then LoadObjectStructure(VeltaNoIOTypes.File, CableFolder, Environment.EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\Connection\Shield.VeltaNoFile", False, "", False, False, False)


        End If

    End Sub

    ''' <summary>
    ''' Creates class folders for the left and right communication ports and loads their files from
    ''' the "Graphical I-O" class catalogue path. Existing folders for these classes are not checked
    ''' first.
    ''' </summary>
    Private Sub Upgrade_V1_1_26()

        If Not ShouldUpgrade("1.1.26") Then Exit Sub

        Dim GraphicalIO As VeltaNoClass = Environment.GetClassByName("Graphical I-O")
        Dim PathToComPortLeft As String = GraphicalIO.Catalogue.Path & "\ComPortLeft.VeltaNoFile"
        Dim ComPortLeftClass As VeltaNoClass = Environment.GetClassByName("Communication port (Left)")
        Dim ComPortLeftWorkBlock As New VeltaNoLibraryClassFolder(Me, ComPortLeftClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, ComPortLeftWorkBlock, PathToComPortLeft, False, "", False, False, False)

        Dim PathToComPortRight As String = GraphicalIO.Catalogue.Path & "\ComPortRight.VeltaNoFile"
        Dim ComPortRightClass As VeltaNoClass = Environment.GetClassByName("Communication port (Right)")
        Dim ComPortRightWorkBlock As New VeltaNoLibraryClassFolder(Me, ComPortRightClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, ComPortRightWorkBlock, PathToComPortRight, False, "", False, False, False)

    End Sub

    ''' <summary>
    ''' Moves the old default settings into class folders and loads the OPR templates. It removes
    ''' the old I/O and PLC module class folders, then creates the contactor cross-reference,
    ''' component, PLC module, channel and terminal class folders from catalogue templates.
    ''' </summary>
    Private Sub Upgrade_V1_1_4()
        If Not ShouldUpgrade("1.1.4") Then Exit Sub

        Dim FIRSTTerminalStripHeader As VeltaNoSetting
        ' Each old default setting is resolved as a hierarchical path. A resolved object is copied
        ' into a new class folder for its class, and the setting is deleted whether or not the
        ' object resolved.
        FIRSTTerminalStripHeader = GetSettingByName("Default Terminal strip header")
        If FIRSTTerminalStripHeader IsNot Nothing Then
            Dim TerminalStripHeader As VeltaNoTerminalStripListHeader
            TerminalStripHeader = TryCast(Session.GetObjectByHierarchicalPath(FIRSTTerminalStripHeader.Text), VeltaNoTerminalStripListHeader)
            If TerminalStripHeader IsNot Nothing Then
                'Copy Symbol
                Dim TSClass As VeltaNoClass
                TSClass = Environment.GetClassByName("TS Header")
                Dim SourceLibraryClassFolder As New VeltaNoLibraryClassFolder(Me, TSClass, False)
                TerminalStripHeader.InternalCopy()
                SourceLibraryClassFolder.Paste(True, True, True, Nothing)
            End If

            FIRSTTerminalStripHeader.DeleteObject(True, False, True, False)

        End If
        Dim FirstTerminalSymbol As VeltaNoSetting
        FirstTerminalSymbol = GetSettingByName("Default terminal symbol")
        If FirstTerminalSymbol IsNot Nothing Then
            Dim SourceTerminalSymbol As VeltaNoGraphicalTerminalJunction
            SourceTerminalSymbol = TryCast(Session.GetObjectByHierarchicalPath(FirstTerminalSymbol.Text), VeltaNoGraphicalTerminalJunction)
            If SourceTerminalSymbol IsNot Nothing Then
                'Copy Symbol
                Dim SourceClass As VeltaNoClass
                SourceClass = Environment.GetClassByName("Graphical terminal junction")
                Dim SourceLibraryClassFolder As New VeltaNoLibraryClassFolder(Me, SourceClass, False)
                SourceTerminalSymbol.InternalCopy()
                SourceLibraryClassFolder.Paste(True, True, True, Nothing)
            End If

            FirstTerminalSymbol.DeleteObject(True, False, True, False)

        End If

        Dim FirstDefaultConnection As VeltaNoSetting
        FirstDefaultConnection = GetSettingByName("Default Connection")
        If FirstDefaultConnection IsNot Nothing Then
            Dim SourceConnection As VeltaNoConnection
            SourceConnection = TryCast(Session.GetObjectByHierarchicalPath(FirstDefaultConnection.Text), VeltaNoConnection)
            If SourceConnection IsNot Nothing Then
                'Copy Symbol
                Dim SourceClass As VeltaNoClass
                SourceClass = Environment.GetClassByName("Connection")
                Dim SourceLibraryClassFolder As New VeltaNoLibraryClassFolder(Me, SourceClass, False)
                SourceConnection.InternalCopy()
                SourceLibraryClassFolder.Paste(True, True, True, Nothing)
            End If

            FirstDefaultConnection.DeleteObject(True, False, True, False)

        End If

        Dim FirstTitleBlock As VeltaNoTitleBlock
        ' The old title-block default is found by object ID among the thumbnails. That helper
        ' deletes the setting itself when it finds a match.
        FirstTitleBlock = GetDefaultTitleBlockPreviousV1_1_9()
        If FirstTitleBlock IsNot Nothing Then
            Dim Sheet As VeltaNoClass
            Sheet = Environment.GetClassByName("Title Block")
            Dim LibraryClassFolder As VeltaNoLibraryClassFolder
            LibraryClassFolder = New VeltaNoLibraryClassFolder(Me, Sheet, False)
            Dim TitleBlockCopy As VeltaNoTitleBlock
            ' A match is reloaded from its full file path into a new Title Block class folder.
            TitleBlockCopy = TryCast(LoadObjectStructure(VeltaNoIOTypes.File, LibraryClassFolder, FirstTitleBlock.GetFullFilePath(Nothing), False, "", False, False, False), VeltaNoTitleBlock)

        End If

        ' Each OPR direction gets a new class folder loaded with its "1" template from the class's
        ' catalogue path.
        Dim HorizontalLeftOPRClass As VeltaNoClass
        HorizontalLeftOPRClass = Environment.GetClassByName("Horizontal-Left OPR")
        Dim HorizontalLeftOPRClassFolder As VeltaNoLibraryClassFolder
        HorizontalLeftOPRClassFolder = New VeltaNoLibraryClassFolder(Me, HorizontalLeftOPRClass, False)
        Dim HorizontalLeftOPR As VeltaNoOPR
        HorizontalLeftOPR = TryCast(LoadObjectStructure(VeltaNoIOTypes.File, HorizontalLeftOPRClassFolder, HorizontalLeftOPRClass.Catalogue.Path & "\Horizontal-Left OPR 1.VeltaNoFile", False, "", False, False, False), VeltaNoOPR)

        Dim HorizontalRightOPRClass As VeltaNoClass
        HorizontalRightOPRClass = Environment.GetClassByName("Horizontal-Right OPR")
        Dim HorizontalRightOPRClassFolder As VeltaNoLibraryClassFolder
        HorizontalRightOPRClassFolder = New VeltaNoLibraryClassFolder(Me, HorizontalRightOPRClass, False)
        Dim HorizontalRightOPR As VeltaNoOPR
        HorizontalRightOPR = TryCast(LoadObjectStructure(VeltaNoIOTypes.File, HorizontalRightOPRClassFolder, HorizontalRightOPRClass.Catalogue.Path & "\Horizontal-Right OPR 1.VeltaNoFile", False, "", False, False, False), VeltaNoOPR)

        Dim VerticalTopOPRClass As VeltaNoClass
        VerticalTopOPRClass = Environment.GetClassByName("Vertical-Top OPR")
        Dim VerticalTopOPRClassFolder As VeltaNoLibraryClassFolder
        VerticalTopOPRClassFolder = New VeltaNoLibraryClassFolder(Me, VerticalTopOPRClass, False)
        Dim VerticalTopOPR As VeltaNoOPR
        VerticalTopOPR = TryCast(LoadObjectStructure(VeltaNoIOTypes.File, VerticalTopOPRClassFolder, VerticalTopOPRClass.Catalogue.Path & "\Vertical-Top OPR 1.VeltaNoFile", False, "", False, False, False), VeltaNoOPR)

        Dim VerticalBottomOPRClass As VeltaNoClass
        VerticalBottomOPRClass = Environment.GetClassByName("Vertical-Bottom OPR")
        Dim VerticalBottomOPRClassFolder As VeltaNoLibraryClassFolder
        VerticalBottomOPRClassFolder = New VeltaNoLibraryClassFolder(Me, VerticalBottomOPRClass, False)
        Dim VerticalBottomOPR As VeltaNoOPR
        VerticalBottomOPR = TryCast(LoadObjectStructure(VeltaNoIOTypes.File, VerticalBottomOPRClassFolder, VerticalBottomOPRClass.Catalogue.Path & "\Vertical-Bottom OPR 1.VeltaNoFile", False, "", False, False, False), VeltaNoOPR)

        ' Indices run downward because deleting a class folder may remove it from
        ' LibraryClassFolders. Names are matched as case-sensitive substrings of the referenced
        ' class name.
        For n As Integer = LibraryClassFolders.Count - 1 To 0 Step -1
            Dim CurrentLibraryClassFolder As VeltaNoLibraryClassFolder
            CurrentLibraryClassFolder = CType(LibraryClassFolders.List.Item(n), VeltaNoLibraryClassFolder)

            Select Case True
                Case CurrentLibraryClassFolder.ReferencedClass.Name.Contains("Digital Input")
                    CurrentLibraryClassFolder.DeleteObject(True, False, True, False)
                Case CurrentLibraryClassFolder.ReferencedClass.Name.Contains("Digital Output")
                    CurrentLibraryClassFolder.DeleteObject(True, False, True, False)
                Case CurrentLibraryClassFolder.ReferencedClass.Name.Contains("Analog Input")
                    CurrentLibraryClassFolder.DeleteObject(True, False, True, False)
                Case CurrentLibraryClassFolder.ReferencedClass.Name.Contains("Analog Output")
                    CurrentLibraryClassFolder.DeleteObject(True, False, True, False)
                Case CurrentLibraryClassFolder.ReferencedClass.Name.Contains("Graphical PLC Module")
                    CurrentLibraryClassFolder.DeleteObject(True, False, True, False)
            End Select
        Next


        Dim NOContactorClass As VeltaNoClass
        NOContactorClass = Environment.GetClassByName("NO - Contactor")
        Dim ContactorClassFolder As VeltaNoLibraryClassFolder
        ' The NO - Contactor folder is reused only when it already has graphical children.
        ' Otherwise a new folder is loaded with the NO cross-ref block and its caches are reset,
        ' so ChildrenGraphicalObjects includes the load.
        ContactorClassFolder = GetLibraryClassFolderForClass(NOContactorClass, True)
        If ContactorClassFolder Is Nothing Then
            ContactorClassFolder = New VeltaNoLibraryClassFolder(Me, NOContactorClass, False)
            Dim CrossrefSubClass As VeltaNoClass
            CrossrefSubClass = Environment.GetClassByName("Cross-reference block")
            Dim CrossRefPath As String
            CrossRefPath = CrossrefSubClass.Catalogue.Path & "\NO Cross-ref block.VeltaNoFile"
            LoadObjectStructure(VeltaNoIOTypes.File, ContactorClassFolder, CrossRefPath, False, "", False, False, False)
            ContactorClassFolder.ResetCashedValues(True)
        End If

        ' The first graphical child of the contactor folder is copied into a new "NO" class
        ' folder. The NC block below follows the same steps.
        If ContactorClassFolder.ChildrenGraphicalObjects.Count > 0 Then
            Dim NOClassFolder As New VeltaNoLibraryClassFolder(Me, Environment.GetClassByName("NO"), False)
            Dim NOGraphicalObject As VeltaNoGraphicalObject
            NOGraphicalObject = CType(ContactorClassFolder.ChildrenGraphicalObjects.List.Item(0), VeltaNoGraphicalObject)
            NOGraphicalObject.InternalCopy()
            NOClassFolder.Paste(True, True, True, Nothing)
        End If

        Dim NCContactorClass As VeltaNoClass
        NCContactorClass = Environment.GetClassByName("NC - Contactor")
        Dim NCContactorClassFolder As VeltaNoLibraryClassFolder
        NCContactorClassFolder = GetLibraryClassFolderForClass(NCContactorClass, True)
        If NCContactorClassFolder Is Nothing Then
            NCContactorClassFolder = New VeltaNoLibraryClassFolder(Me, NCContactorClass, False)
            Dim CrossrefSubClass As VeltaNoClass
            CrossrefSubClass = Environment.GetClassByName("Cross-reference block")
            Dim CrossRefPath As String
            CrossRefPath = CrossrefSubClass.Catalogue.Path & "\NC Cross-ref block.VeltaNoFile"
            LoadObjectStructure(VeltaNoIOTypes.File, NCContactorClassFolder, CrossRefPath, False, "", False, False, False)
        End If

        If NCContactorClassFolder.ChildrenGraphicalObjects.Count > 0 Then
            Dim NCClassFolder As New VeltaNoLibraryClassFolder(Me, Environment.GetClassByName("NC"), False)
            Dim NCGraphicalObject As VeltaNoGraphicalObject
            NCGraphicalObject = CType(NCContactorClassFolder.ChildrenGraphicalObjects.List.Item(0), VeltaNoGraphicalObject)
            NCGraphicalObject.InternalCopy()
            NCClassFolder.Paste(True, True, True, Nothing)
        End If

        ' PWR - NO only gets its cross-ref folder; no copy into another class follows.
        Dim PowerContactorNOClass As VeltaNoClass
        PowerContactorNOClass = Environment.GetClassByName("PWR - NO")
        Dim PowerNOClassFolder As VeltaNoLibraryClassFolder
        PowerNOClassFolder = GetLibraryClassFolderForClass(PowerContactorNOClass, True)
        If PowerNOClassFolder Is Nothing Then
            PowerNOClassFolder = New VeltaNoLibraryClassFolder(Me, PowerContactorNOClass, False)
            Dim CrossrefSubClass As VeltaNoClass
            CrossrefSubClass = Environment.GetClassByName("Cross-reference block")
            Dim CrossRefPath As String
            CrossRefPath = CrossrefSubClass.Catalogue.Path & "\Pwr NO Cross-Ref block.VeltaNoFile"
            LoadObjectStructure(VeltaNoIOTypes.File, PowerNOClassFolder, CrossRefPath, False, "", False, False, False)
        End If

        ' "Template component block" is read from the "Work block" class catalogue path and goes
        ' into a new Component class folder.
        Dim GraphicalObjectClass As VeltaNoClass
        GraphicalObjectClass = Environment.GetClassByName("Component")
        Dim ComponentClassFolder As New VeltaNoLibraryClassFolder(Me, GraphicalObjectClass, False)
        Dim WorkBlockClass As VeltaNoClass
        WorkBlockClass = Environment.GetClassByName("Work block")
        Dim PathToComponent As String
        PathToComponent = WorkBlockClass.Catalogue.Path & "\Template component block.VeltaNoFile"
        LoadObjectStructure(VeltaNoIOTypes.File, ComponentClassFolder, PathToComponent, False, "", False, False, False)

        Dim GraphicalPLCModule As VeltaNoClass
        GraphicalPLCModule = Environment.GetClassByName("Graphical PLC Module")
        Dim PathToPLCModule As String
        PathToPLCModule = GraphicalPLCModule.Catalogue.Path & "\TemplatePLCModule.VeltaNoFile"

        Dim ModuleClass As VeltaNoClass
        ModuleClass = Environment.GetClassByName("PLC Module")
        Dim ModuleClassFolder As New VeltaNoLibraryClassFolder(Me, ModuleClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, ModuleClassFolder, PathToPLCModule, False, "", False, False, False)

        ' One input template fills both the AI and DI module folders, and one output template
        ' fills both the AO and DO module folders.
        Dim PathToInputModule As String
        PathToInputModule = GraphicalPLCModule.Catalogue.Path & "\TemplateInputPLCModule.VeltaNoFile"

        Dim AIModuleClass As VeltaNoClass
        AIModuleClass = Environment.GetClassByName("AI Module")
        Dim AIModuleClassFolder As New VeltaNoLibraryClassFolder(Me, AIModuleClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, AIModuleClassFolder, PathToInputModule, False, "", False, False, False)


        Dim DIModuleClass As VeltaNoClass
        DIModuleClass = Environment.GetClassByName("DI Module")
        Dim DIModuleClassFolder As New VeltaNoLibraryClassFolder(Me, DIModuleClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, DIModuleClassFolder, PathToInputModule, False, "", False, False, False)

        Dim PathToOutputModule As String
        PathToOutputModule = GraphicalPLCModule.Catalogue.Path & "\TemplateOutputPLCModule.VeltaNoFile"

        Dim AOModuleClass As VeltaNoClass
        AOModuleClass = Environment.GetClassByName("AO Module")
        Dim AOModuleClassFolder As New VeltaNoLibraryClassFolder(Me, AOModuleClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, AOModuleClassFolder, PathToOutputModule, False, "", False, False, False)


        Dim DOModuleClass As VeltaNoClass
        DOModuleClass = Environment.GetClassByName("DO Module")
        Dim DOModuleClassFolder As New VeltaNoLibraryClassFolder(Me, DOModuleClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, DOModuleClassFolder, PathToOutputModule, False, "", False, False, False)


        Dim GraphicalIOClass As VeltaNoClass
        GraphicalIOClass = Environment.GetClassByName("Graphical I-O")
        ' LeftChannel fills Analog input and Digital input. RightChannel fills Analog output,
        ' Digital output and Relay output.
        Dim PathToInputChannel As String
        PathToInputChannel = GraphicalIOClass.Catalogue.Path & "\LeftChannel.VeltaNoFile"

        Dim AIClass As VeltaNoClass
        AIClass = Environment.GetClassByName("Analog input")
        Dim AIClassFolder As New VeltaNoLibraryClassFolder(Me, AIClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, AIClassFolder, PathToInputChannel, False, "", False, False, False)

        Dim DIClass As VeltaNoClass
        DIClass = Environment.GetClassByName("Digital input")
        Dim DIClassFolder As New VeltaNoLibraryClassFolder(Me, DIClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, DIClassFolder, PathToInputChannel, False, "", False, False, False)

        Dim PathToOutputChannel As String
        PathToOutputChannel = GraphicalIOClass.Catalogue.Path & "\RightChannel.VeltaNoFile"

        Dim AOClass As VeltaNoClass
        AOClass = Environment.GetClassByName("Analog output")
        Dim AOClassFolder As New VeltaNoLibraryClassFolder(Me, AOClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, AOClassFolder, PathToOutputChannel, False, "", False, False, False)

        Dim DOClass As VeltaNoClass
        DOClass = Environment.GetClassByName("Digital output")
        Dim DOClassFolder As New VeltaNoLibraryClassFolder(Me, DOClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, DOClassFolder, PathToOutputChannel, False, "", False, False, False)

        Dim RelayOutputClass As VeltaNoClass
        RelayOutputClass = Environment.GetClassByName("Relay output")
        Dim ROClassFolder As New VeltaNoLibraryClassFolder(Me, RelayOutputClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, ROClassFolder, PathToOutputChannel, False, "", False, False, False)

        ' These generic terminal files are the ones the 1.2.91 step later replaces with the
        ' versions for each standard.
        Dim PathToLeftTerminal As String
        PathToLeftTerminal = GraphicalIOClass.Catalogue.Path & "\GenericLeftTerminal.VeltaNoFile"

        Dim LeftTerminalClass As VeltaNoClass
        LeftTerminalClass = Environment.GetClassByName("Generic terminal (Left)")
        Dim LeftTerminalFolder As New VeltaNoLibraryClassFolder(Me, LeftTerminalClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, LeftTerminalFolder, PathToLeftTerminal, False, "", False, False, False)


        Dim PathToRightTerminal As String
        PathToRightTerminal = GraphicalIOClass.Catalogue.Path & "\GenericRightTerminal.VeltaNoFile"

        Dim RightTerminalClass As VeltaNoClass
        RightTerminalClass = Environment.GetClassByName("Generic terminal (Right)")
        Dim RightTerminalFolder As New VeltaNoLibraryClassFolder(Me, RightTerminalClass, False)
        LoadObjectStructure(VeltaNoIOTypes.File, RightTerminalFolder, PathToRightTerminal, False, "", False, False, False)

    End Sub

    ''' <summary>
    ''' Makes sure "Multicore cabling" and "Connections" exist and reorders them with two MoveChild
    ''' calls. It adds the cable connection symbol to both folders and four multicore junction
    ''' symbols to the cable folder.
    ''' </summary>
    Private Sub UpgradeV1_1_24()

        If Not ShouldUpgrade("1.1.24") Then Exit Sub


        'Move multicore cabling folder in connections folder and add some thumbnails
        Dim CableFolder As VeltaNoLibraryFolder
        CableFolder = GetLibraryFolderByName("Multicore cabling")
        ' The folder is created with New directly, using the same arguments
        ' GetOrCreateLibraryFolderByName passes.
        If CableFolder Is Nothing Then CableFolder = New VeltaNoLibraryFolder(Me, "Multicore cabling", False, False, False)


        Dim ConnectionClass As VeltaNoClass
        ConnectionClass = Environment.GetClassByName("Connection")

        MakeSureThumbnailExists(CableFolder, ConnectionClass.Catalogue.Path & System.IO.Path.DirectorySeparatorChar & "\Cable connection.VeltaNoFile")

        Dim ConnectionLibraryFolder As VeltaNoLibraryFolder
        ConnectionLibraryFolder = GetLibraryFolderByName("Connections")

        If ConnectionLibraryFolder Is Nothing Then
            ConnectionLibraryFolder = New VeltaNoLibraryFolder(Me, "Connections", False, False, False)
        End If

        MoveChild(CableFolder, ConnectionLibraryFolder, True)
        MoveChild(ConnectionLibraryFolder, CableFolder, True)

        MakeSureThumbnailExists(ConnectionLibraryFolder, ConnectionClass.Catalogue.Path & System.IO.Path.DirectorySeparatorChar & "\Cable connection.VeltaNoFile")


        Dim MultiCoreJunctionClass As VeltaNoClass
        MultiCoreJunctionClass = Environment.GetClassByName("Multicore cable junction")

        Dim MulticoreJunctionLink As VeltaNoOPR
        MulticoreJunctionLink = TryCast(MakeSureThumbnailExists(CableFolder, MultiCoreJunctionClass.Catalogue.Path & "\DownwardLeftMCJ.VeltaNoFile"), VeltaNoOPR)
        MakeSureThumbnailExists(CableFolder, MultiCoreJunctionClass.Catalogue.Path & "\DownwardRightMCJ.VeltaNoFile")
        MakeSureThumbnailExists(CableFolder, MultiCoreJunctionClass.Catalogue.Path & "\UpwardLeftMCJ.VeltaNoFile")
        MakeSureThumbnailExists(CableFolder, MultiCoreJunctionClass.Catalogue.Path & "\UpwardRightMCJ.VeltaNoFile")

    End Sub

    ''' <summary>
    ''' Loads ThumbnailPath into LibraryFolder unless a thumbnail there already has that full path,
    ''' trimmed and case-insensitive. It returns only a newly loaded object, so Nothing can mean
    ''' already present, file missing, or a loaded object that is not graphical.
    ''' </summary>
    Private Function MakeSureThumbnailExists(ByVal LibraryFolder As VeltaNoLibraryFolder, ByVal ThumbnailPath As String) As VeltaNoGraphicalObject
        'Make sure thumbnail exists 
        Dim ThumbnailExists As Boolean = False
        For Each CurrentGraphicalObject As VeltaNoGraphicalObject In LibraryFolder.GetAllThumbnails.List
            If CurrentGraphicalObject.GetFullFilePath(Nothing).Trim.ToUpper = ThumbnailPath.Trim.ToUpper Then
                ThumbnailExists = True
                Exit For
            End If
        Next

        Dim NewSymbol As VeltaNoGraphicalObject
        NewSymbol = Nothing

        If Not ThumbnailExists Then
            If File.Exists(ThumbnailPath) Then
                NewSymbol = TryCast(LoadObjectStructure(VeltaNoIOTypes.File, LibraryFolder, ThumbnailPath, False, "", False, False, False), VeltaNoGraphicalObject)

            End If
        End If

        Return NewSymbol
    End Function

    ''' <summary>
    ''' Reads an object ID from the old "Default Title Block" setting and searches all thumbnails
    ''' for it. On a match the setting is deleted before returning, even when the match is not a
    ''' VeltaNoTitleBlock. A blank setting or ID returns Nothing and keeps the setting.
    ''' </summary>
    Private Function GetDefaultTitleBlockPreviousV1_1_9() As VeltaNoTitleBlock
        Dim FIRSTDefaultSetting As VeltaNoSetting
        FIRSTDefaultSetting = GetSettingByName("Default Title Block")
        If FIRSTDefaultSetting IsNot Nothing AndAlso FIRSTDefaultSetting.Text.Trim <> "" Then
            Dim SourceObjectID As String
            SourceObjectID = VeltaNoBaseObject.GetObjectIDFromID(FIRSTDefaultSetting.Text)
            If SourceObjectID.Trim = "" Then Return Nothing
            Dim AllTitleBlocks As VeltaNoDictionary
            AllTitleBlocks = GetAllThumbnails()
            For Each CurrentTitleBlock As VeltaNoGraphicalObject In AllTitleBlocks.List
                If CurrentTitleBlock.ObjectID = SourceObjectID Then
                    'Found the right object
                    FIRSTDefaultSetting.DeleteObject(True, False, True, False)
                    Return TryCast(CurrentTitleBlock, VeltaNoTitleBlock)

                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' For every thumbnail of every top-level folder, removes through DeleteFromLoad each graphical
    ''' work object that has no Position, then resets the validation status.
    ''' </summary>
    Private Sub DeleteCorruptedElements()
        For Each CurrentLibraryFolder As VeltaNoLibraryFolder In LibraryFolders.List
            For Each CurrentthumbNail As VeltaNoGraphicalObject In CurrentLibraryFolder.GetAllThumbnails.List
                For Each CurrentLibraryWorkObject As VeltaNoWorkObject In CurrentthumbNail.AllWorkObjects(Nothing, False, False).List
                    Dim CurrentGraphicalObjectt As VeltaNoGraphicalObject
                    CurrentGraphicalObjectt = TryCast(CurrentLibraryWorkObject, VeltaNoGraphicalObject)
                    If CurrentGraphicalObjectt Is Nothing Then Continue For
                    If CurrentGraphicalObjectt.Position Is Nothing Then CurrentGraphicalObjectt.DeleteFromLoad()
                Next

            Next
        Next

        ResetValidationStatus()

    End Sub

    ''' <summary>
    ''' Copies the title block named by the old default setting into a new Sheet class folder by
    ''' InternalCopy and Paste. Nothing happens when the setting does not resolve to a title block.
    ''' </summary>
    Private Sub Updgrade_V1_0_63()
        If Not ShouldUpgrade("1.0.63") Then Exit Sub
        'Set default title block as a sheet
        Dim TitleBlock As VeltaNoTitleBlock
        TitleBlock = DefaultTitleBlock_PreviousV1_0_63
        If TitleBlock Is Nothing Then Exit Sub
        Dim SheetClass As New VeltaNoLibraryClassFolder(Me, Environment.GetClassByName("Sheet"), False)
        TitleBlock.InternalCopy()
        SheetClass.Paste(True, True, True, Nothing)
    End Sub

#End Region

#Region "    Save management    "

    ''' <summary>
    ''' LibraryBeingSaved is set before the base save runs, so the shared property already names
    ''' this library while the save is in progress.
    ''' </summary>
    Public Overrides Function Save(Optional ByVal Overwrite As Boolean = True, Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ShowMessageSavedOK As Boolean = True, Optional ByVal ForSaveAs As Boolean = False, Optional ByVal SkipReplace As Boolean = False) As Boolean
        LibraryBeingSaved = Me

        Return MyBase.Save(Overwrite, RaiseRefresh, ShowMessageSavedOK, ForSaveAs, SkipReplace)

    End Function

    ''' <summary>
    ''' Builds CrossReferenceBlocksPerClass if needed and resets each block's caches, including its
    ''' children. Any exception stops the loop without being reported.
    ''' </summary>
    Public Sub ResetCrossReferenceBlocksCash()
        Try
            For Each CurrentCrossremferenceBlock As VeltaNoCrossReferenceBlock In CrossReferenceBlocksPerClass.List
                CurrentCrossremferenceBlock.ResetCashedValues(True)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the first work block of a class folder whose referenced class is exactly
    ''' SourceClass, by identity rather than subclass. When WorkBlockClass is given, the block's
    ''' class must also be exactly that class. Returns Nothing when nothing matches.
    ''' </summary>
    Public Function GetWorkBlockAssociatedToClass(ByVal SourceClass As VeltaNoClass, Optional ByVal WorkBlockClass As VeltaNoClass = Nothing) As VeltaNoWorkBlock
        'Creates the  variable that will hold the returned value.
        Dim ReturnedValue As VeltaNoWorkBlock
        ReturnedValue = Nothing

        'Search for the first work block that applies.
        For Each CurrentLibraryClassFolder As VeltaNoLibraryClassFolder In LibraryClassFolders.List
            If CurrentLibraryClassFolder.ReferencedClass Is SourceClass Then
                For Each CurrentWorkObject As VeltaNoWorkBlock In CurrentLibraryClassFolder.ChildrenWorkBlocks.List
                    Select Case True
                        Case WorkBlockClass Is Nothing
                            Return CurrentWorkObject
                        Case WorkBlockClass Is CurrentWorkObject.Class
                            Return CurrentWorkObject
                    End Select
                Next
            End If
        Next

        'If no found, returns nothing
        Return ReturnedValue

    End Function

    ''' <summary>
    ''' Matches the value of the catalogue ID property, not Name, trimmed and case-insensitive,
    ''' across top-level folder thumbnails. Objects without that property are skipped.
    ''' </summary>
    Public Function GetGraphicalObjectByName(ByVal SourceName As String) As VeltaNoGraphicalObject
        For Each CurrentLibraryFolder As VeltaNoLibraryFolder In LibraryFolders.List
            For Each CurrentGraphicalObject As VeltaNoGraphicalObject In CurrentLibraryFolder.GetAllThumbnails.List
                If CurrentGraphicalObject.CatalogueIDProperty IsNot Nothing AndAlso CurrentGraphicalObject.CatalogueIDProperty.GetValue(CurrentGraphicalObject, True).Trim.ToUpper = SourceName.Trim.ToUpper Then Return CurrentGraphicalObject
            Next

        Next

        Return Nothing

    End Function

    Public Function GetFolderContainingGraphicalObject(ByVal GraphicalObjectName As String) As VeltaNoLibraryFolder
        ' Walks the sub-objects from GetSubObjectsCollection on this library. Objects with a blank
        ' FilePath are skipped before the file name is compared.
        For Each CurrentGraphicalObject As VeltaNoBaseObject In GetSubObjectsCollection(Me, Nothing, False, False, False).List
            ' Compares the file name without extension. Example: "...\Ground.VeltaNoFile" matches
            ' "ground". Matches with no parent library folder are skipped and the search goes on.
            If CurrentGraphicalObject.FilePath.Trim <> "" AndAlso System.IO.Path.GetFileNameWithoutExtension(CurrentGraphicalObject.FilePath).Trim.ToUpper = GraphicalObjectName.Trim.ToUpper Then
                Dim FoundGraphicalObject As VeltaNoGraphicalObject
                FoundGraphicalObject = TryCast(CurrentGraphicalObject, VeltaNoGraphicalObject)
                If FoundGraphicalObject IsNot Nothing Then
                    Dim ThumbnailFolder As VeltaNoLibraryFolder
                    ThumbnailFolder = FoundGraphicalObject.ParentLibraryFolder
                    If ThumbnailFolder IsNot Nothing Then Return ThumbnailFolder
                End If
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Converts SourcePath to its relative form, then scans top-level folder thumbnails for a
    ''' trimmed, case-insensitive match. A blank stored path never matches.
    ''' </summary>
    Public Function GetGraphicalObjectByPath(ByVal SourcePath As String) As VeltaNoGraphicalObject
        SourcePath = Environment.GetRelativePath(SourcePath)
        For Each CurrentLibraryFolder As VeltaNoLibraryFolder In LibraryFolders.List
            For Each CurrentGraphicalObject As VeltaNoGraphicalObject In CurrentLibraryFolder.GetAllThumbnails.List
                If CurrentGraphicalObject.FilePath <> "" AndAlso CurrentGraphicalObject.FilePath.Trim.ToUpper = SourcePath.Trim.ToUpper Then Return CurrentGraphicalObject
            Next

        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' First graphical child of the best-fitting class folder that has graphical children. Because
    ''' that folder must have children, List(0) exists whenever a folder is found. A Nothing class
    ''' gives Nothing.
    ''' </summary>
    Public Function GetGraphicalObjectForClass(ByVal SourceClass As VeltaNoClass) As VeltaNoGraphicalObject
        Dim ReturnedGraphicalObject As VeltaNoGraphicalObject
        ReturnedGraphicalObject = Nothing
        If SourceClass Is Nothing Then Return Nothing
        Dim SourceLibraryClassFolder As VeltaNoLibraryClassFolder
        SourceLibraryClassFolder = GetLibraryClassFolderForClass(SourceClass, True)
        If SourceLibraryClassFolder Is Nothing Then Return Nothing
        Return TryCast(SourceLibraryClassFolder.ChildrenGraphicalObjects.List(0), VeltaNoGraphicalObject)

    End Function
    ''' <summary>
    ''' Among the class folders whose referenced class passes SourceClass.IsSubClassOf, returns the
    ''' one with the greatest HierarchicalDepth. Ties keep the first found, because the comparison
    ''' is strict. Example: two passing folders at depths 3 and 5 give the depth-5 folder. With
    ''' WithSubGraphicalObjectsOnly True, empty folders are ignored. SourceClass must not be
    ''' Nothing.
    ''' </summary>
    Public Function GetLibraryClassFolderForClass(ByVal SourceClass As VeltaNoClass, Optional ByVal WithSubGraphicalObjectsOnly As Boolean = True) As VeltaNoLibraryClassFolder
        Dim BestFit As VeltaNoLibraryClassFolder
        BestFit = Nothing

        For Each CurrentlibraryClassFolder As VeltaNoLibraryClassFolder In LibraryClassFolders.List
            If CurrentlibraryClassFolder.ReferencedClass Is Nothing Then Continue For
            If SourceClass.IsSubClassOf(CurrentlibraryClassFolder.ReferencedClass.Name, True) Then
                If CurrentlibraryClassFolder.ChildrenGraphicalObjects.Count > 0 Or Not WithSubGraphicalObjectsOnly Then
                    If BestFit Is Nothing Then BestFit = CurrentlibraryClassFolder
                    If BestFit.ReferencedClass.HierarchicalDepth < CurrentlibraryClassFolder.ReferencedClass.HierarchicalDepth Then BestFit = CurrentlibraryClassFolder
                End If
            End If
        Next

        Return BestFit
    End Function

    ''' <summary>
    ''' Searches top-level folders only, with a trimmed, case-insensitive name match; the first
    ''' match wins.
    ''' </summary>
    Public Function GetLibraryFolderByName(ByVal SourceName As String) As VeltaNoLibraryFolder
        For Each CurrentLibraryFolder As VeltaNoLibraryFolder In LibraryFolders.List
            If CurrentLibraryFolder.Name.Trim.ToUpper = SourceName.Trim.ToUpper Then Return CurrentLibraryFolder

        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Never returns Nothing. A missing folder is created under this library with SourceName.
    ''' </summary>
    Public Function GetOrCreateLibraryFolderByName(ByVal SourceName As String) As VeltaNoLibraryFolder
        Dim ReturnedValue As VeltaNoLibraryFolder
        ReturnedValue = GetLibraryFolderByName(SourceName)
        If ReturnedValue Is Nothing Then ReturnedValue = New VeltaNoLibraryFolder(Me, SourceName, False, False, False)
        Return ReturnedValue

    End Function

    ''' <summary>
    ''' Matches the class folder's ReferencedClass by exact identity, unlike
    ''' GetLibraryClassFolderForClass. Creates a new class folder when none references SourceClass.
    ''' </summary>
    Public Function GetOrCreateSpecificLibraryClass(SourceClass As VeltaNoClass) As VeltaNoLibraryClassFolder
        For Each CurrentLibraryClassFolder As VeltaNoLibraryClassFolder In LibraryClassFolders.List
            If CurrentLibraryClassFolder.ReferencedClass Is SourceClass Then Return CurrentLibraryClassFolder

        Next

        Return New VeltaNoLibraryClassFolder(Me, SourceClass, False)
    End Function

    ''' <summary>
    ''' When the updated definition is one of the two cached here, it is dropped so the next read of
    ''' SymbolStandard or FolderAlphabeticalOrderDisplay parses the stored text again.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        If ReferencePropertyDefinition Is _CashedSymbolStandardPropertyDefinition Then _CashedSymbolStandardPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CachedFolderAlphabeticalOrderDisplayPropertyDefinition Then _CachedFolderAlphabeticalOrderDisplayPropertyDefinition = Nothing
    End Sub

    ''' <summary>
    ''' Finds the deepest class folder that has a NumberingFormat and whose class SourceClass passes
    ''' IsSubClassOf for, then weighs it against CurrentReferenceClass.
    ''' </summary>
    Public Function GetNumberingFormatForClass(ByVal SourceClass As VeltaNoClass, Optional ByVal CurrentReferenceClass As VeltaNoClass = Nothing) As VeltaNoNumberingFormat
        Dim BestFit As VeltaNoLibraryClassFolder
        BestFit = Nothing

        For Each CurrentlibraryClassFolder As VeltaNoLibraryClassFolder In LibraryClassFolders.List
            If CurrentlibraryClassFolder.ReferencedClass Is Nothing Then Continue For

            If SourceClass.IsSubClassOf(CurrentlibraryClassFolder.ReferencedClass.Name, True) Then
                If CurrentlibraryClassFolder.NumberingFormat IsNot Nothing Then
                    If BestFit Is Nothing Then BestFit = CurrentlibraryClassFolder
                    If BestFit.ReferencedClass.HierarchicalDepth < CurrentlibraryClassFolder.ReferencedClass.HierarchicalDepth Then BestFit = CurrentlibraryClassFolder
                End If
            End If
        Next

        ' Four cases. With neither found the result is Nothing, with only the folder it is the
        ' folder's format, and with only the reference class it is that class's
        ' GetNumberingFormat. With both, the reference class wins when it passes IsSubClassOf on
        ' the folder class's name with False; otherwise the folder's format is used.
        Select Case True
            Case BestFit Is Nothing And CurrentReferenceClass Is Nothing
                Return Nothing
            Case BestFit IsNot Nothing And CurrentReferenceClass Is Nothing
                Return BestFit.NumberingFormat

            Case BestFit Is Nothing And CurrentReferenceClass IsNot Nothing
                Return CurrentReferenceClass.GetNumberingFormat
            Case BestFit IsNot Nothing And CurrentReferenceClass IsNot Nothing
                'Test which one should be used (if same depth, use the current ref class only)
                If CurrentReferenceClass IsNot Nothing AndAlso CurrentReferenceClass.IsSubClassOf(BestFit.ReferencedClass.Name, False) Then
                    Return CurrentReferenceClass.GetNumberingFormat
                Else
                    Return BestFit.NumberingFormat
                End If
            Case Else
                'If no found, returns nothing
                Return Nothing
        End Select

    End Function


    ''' <summary>
    ''' Calls BackgroundCollapse on each top-level folder. Nested folders are left to their parents.
    ''' </summary>
    Public Sub CollapseAllFolders()
        For Each CurrentLibraryFolder As VeltaNoLibraryFolder In LibraryFolders.List
            CurrentLibraryFolder.BackgroundCollapse()
        Next
    End Sub


    Public Event ExpandedFolderChanged(ByVal SourceLibraryFolder As VeltaNoLibraryFolder)
    ''' <summary>
    ''' Raises ExpandedFolderChanged to its handlers first, then invalidates the editor. An editor
    ''' must be open.
    ''' </summary>
    Public Sub RaiseEvent_ExpandedFolderChanged(ByVal SourceLibraryFolder As VeltaNoLibraryFolder)
        RaiseEvent ExpandedFolderChanged(SourceLibraryFolder)
        ParentLibraryEditor.Invalidate()
    End Sub

    ''' <summary>
    ''' After the base handling, a deletion under a library folder makes the editor show that folder
    ''' in its thumbnail viewer.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectDeleted(ByVal ParentObject As VeltaNoObject)
        MyBase.RaiseEvent_ObjectDeleted(ParentObject)
        Dim SourceFolder As VeltaNoLibraryFolder
        SourceFolder = TryCast(ParentObject, VeltaNoLibraryFolder)
        If SourceFolder IsNot Nothing Then ParentLibraryEditor.SetThumbnailViewer(SourceFolder)
    End Sub

    ''' <summary>
    ''' A change to "Folder alphabetical sort" (name trimmed and compared case-insensitively) resets
    ''' the caches, so LibraryFolders is rebuilt in the new order. The base handler runs for every
    ''' change.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As IVeltaNoValueHolder = Nothing)
        If ValueHolder IsNot Nothing Then
            Select Case ValueHolder.Name.Trim.ToUpper
                Case "Folder alphabetical sort".ToUpper
                    ResetCashedValues(True)

            End Select
        End If

        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)

    End Sub
#End Region

End Class
