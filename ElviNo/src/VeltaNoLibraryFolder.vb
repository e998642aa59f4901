' Represents a collapsible folder in a library tree. It lays out and draws its header row and
' those of its expanded subfolders, answers hit tests and selection for the library editor, and
' keeps its thumbnails in three size groups. Small thumbnails are its own graphical children.
' Medium and large ones live under two size-folder children created with the folder and re-linked
' by ID on save, load, snapshot and copy. Vertical placement is computed lazily and cached: Top
' depends on the previous sibling's block bottom or the parent header, so the caches must be
' cleared through ResetCashedValues after layout changes.
Imports System.Drawing.Drawing2D

Partial Public Class VeltaNoLibraryFolder
    Inherits ElviNo.VeltaNoObject
    Implements VeltaNoInterfaces.IVeltaNoUIItem

#Region "Custom New"
    ''' <summary>
    ''' Passes the blank-creation flag straight to the base and creates nothing else, so this
    ''' constructor leaves both size-folder fields unset; the snapshot, copy and load paths below
    ''' are what set them.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' When the base constructor reports a creation error the folder is left without size folders
    ''' or a name. Otherwise both size folders are created as children of this folder before the
    ''' name is written, and the name defaults to empty text.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal Name As String = "", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal ForLoad As Boolean = False)
        MyBase.New(Parent, IsSystem, [ReadOnly])
        If Me.CreationError Then Exit Sub

        AddSizeSubFolders()

        Me.Name = Name
    End Sub
    ''' <summary>
    ''' Name and DisplayAsList look these settings up by these exact texts, so renaming one here
    ''' would break those lookups. Upgrade adds the Display as list setting again for older roots.
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()
        AddSetting("Name", VeltaNoSetting.Types.Text, "", False, False)
        AddSetting("Display as list", VeltaNoSetting.Types.Boolean, "", False, False)
    End Sub
    ''' <summary>
    ''' Both size folders are constructed with this folder as their parent. The private fields keep
    ''' direct references, so thumbnail lookups by size do not have to search Children.
    ''' </summary>
    Private Sub AddSizeSubFolders()
        _MediumThumbnails = New VeltaNoLibraryThumnailSizeFolder(Me, "Medium thumbnails")
        _LargeThumbnails = New VeltaNoLibraryThumnailSizeFolder(Me, "Large thumbnails")

    End Sub
#End Region

#Region "Data Properties"
    ''' <summary>
    ''' Reads and writes the Data of the Name setting on every access, with no local cache, so a
    ''' change made through the setting is seen at once.
    ''' </summary>
    Public Property Name As String
        'Unique per Parent (could be the root object if no parent or an object)
        Get
            Return Me.GetSettingByName("Name").Data
        End Get
        Set(value As String)
            Me.GetSettingByName("Name").Data = value
        End Set
    End Property

    ''' <summary>
    ''' Cache of the folder children in Children order. Nothing means it must be rebuilt.
    ''' ResetCashedValues clears it, and the child-cache add and remove overrides below do not
    ''' update it.
    ''' </summary>
    Private _CashedSubFolders As VeltaNoDictionary = Nothing
    ''' <summary>
    ''' Built on first read by filtering Children down to folder instances. The order matters: Top,
    ''' LowestDecendentBottomValue and LowestSubFolder use list positions to find the previous and
    ''' the last sibling.
    ''' </summary>
    Public ReadOnly Property SubFolders As VeltaNoDictionary
        Get
            If Me._CashedSubFolders Is Nothing Then
                Me._CashedSubFolders = New VeltaNoDictionary
                For Each CurrentVeltaNoObject As VeltaNoObject In Me.Children.List
                    Dim CurrentSubFolder As VeltaNoLibraryFolder = TryCast(CurrentVeltaNoObject, VeltaNoLibraryFolder)
                    If Not CurrentSubFolder Is Nothing Then Me._CashedSubFolders.Add(CurrentSubFolder)
                Next
            End If
            Return Me._CashedSubFolders
        End Get
    End Property


#Region "Placement"
    ''' <summary>
    ''' The flag is set only once the whole computation has succeeded, so a failed attempt is
    ''' retried on the next read. ResetPositions clears it.
    ''' </summary>
    Private _HeaderDisplayedAreaCashed As Boolean = False
    Private _CashedHeaderDisplayedArea As Rectangle
    ''' <summary>
    ''' Starts from the library's header area and narrows it by 15 and by the indent, then places it
    ''' at X = indent + 1 and Y = Top. For example, with a 200-wide library header and an indent of
    ''' 40, the width is 200 - 15 - 40 = 145 and X = 41.
    ''' </summary>
    ReadOnly Property HeaderDisplayedArea As Rectangle
        Get
            If Me._HeaderDisplayedAreaCashed = False Then
                Me._CashedHeaderDisplayedArea = New Rectangle
                Me._CashedHeaderDisplayedArea = Me.ParentLibrary.HeaderDisplayedArea
                Me._CashedHeaderDisplayedArea.Width -= 15
                ' If a step inside the Try fails, the rectangle returned has only the 15-pixel
                ' cut, and because the flag stays False it is rebuilt from scratch on the next
                ' read.
                Try
                    Me._CashedHeaderDisplayedArea.Width -= Me.IndentValue
                    Me._CashedHeaderDisplayedArea.Y = Me.Top
                    Me._CashedHeaderDisplayedArea.X = Me.IndentValue + 1
                    Me._HeaderDisplayedAreaCashed = True
                Catch ex As Exception
                End Try
            End If
            Return Me._CashedHeaderDisplayedArea
        End Get
    End Property

    ''' <summary>
    ''' Cleared by ResetPositions, which forces Top to be recomputed from the current sibling
    ''' layout.
    ''' </summary>
    Private _TopCalculated As Boolean = False

    Private _CalculatedTop As Integer
    ''' <summary>
    ''' A first top-level folder sits at 0 and a first subfolder sits one pixel below its parent's
    ''' header. Any other folder starts where its previous sibling's whole displayed block ends. A
    ''' failure, for instance this folder not being found in the list (IndexOf gives -1, so item -2
    ''' is read), yields 0. The value is cached until ResetPositions, so each layout pass computes
    ''' the chain of Tops once.
    ''' </summary>
    ReadOnly Property Top As Integer
        Get
            If Me._TopCalculated Then
                Return Me._CalculatedTop
            Else
                Dim TopValue As Integer = 0
                Try
                    Dim ParentFolders As VeltaNoDictionary
                    ' Select Case on a Boolean: a folder with no parent folder is placed among the
                    ' library's top-level folders, and otherwise among its parent folder's
                    ' SubFolders.
                    Select Case Me.ParentLibraryFolder Is Nothing
                        Case True
                            ParentFolders = Me.ParentLibrary.LibraryFolders
                            Dim Index As Integer = ParentFolders.List.IndexOf(Me)
                            If Index = 0 Then
                                TopValue = 0
                            Else
                                ' The previous sibling's LowestDecendentBottomValue already
                                ' includes its expanded descendants and its thumbnail viewer, so
                                ' this folder starts directly after all of them.
                                TopValue = DirectCast(ParentFolders.List(Index - 1), VeltaNoLibraryFolder).LowestDecendentBottomValue
                            End If
                        Case Else
                            ParentFolders = Me.ParentLibraryFolder.SubFolders
                            Dim Index As Integer = ParentFolders.List.IndexOf(Me)
                            If Index = 0 Then
                                ' The +1 leaves a one-pixel gap under the parent's header row.
                                TopValue = Me.ParentLibraryFolder.HeaderDisplayedArea.Bottom + 1
                            Else
                                TopValue = DirectCast(ParentFolders.List(Index - 1), VeltaNoLibraryFolder).LowestDecendentBottomValue
                            End If
                    End Select

                Catch ex As Exception
                    TopValue = 0
                End Try
                Me._CalculatedTop = TopValue
                Me._TopCalculated = True
                Return TopValue
            End If
        End Get
    End Property

    ''' <summary>
    ''' Equivalent to the header rectangle's right edge: its left edge plus its width.
    ''' </summary>
    ReadOnly Property Right As Integer
        Get
            Return HeaderDisplayedArea.Left + HeaderDisplayedArea.Width
        End Get
    End Property
    ReadOnly Property Left As Integer
        Get
            Return Me.HeaderDisplayedArea.Left
        End Get
    End Property
    ''' <summary>
    ''' Covers only the header row. Use LowestDecendentBottomValue for the bottom of the folder's
    ''' whole displayed block.
    ''' </summary>
    ReadOnly Property Bottom As Integer
        Get
            Return Me.HeaderDisplayedArea.Bottom
        End Get

    End Property
    ''' <summary>
    ''' Bottom of the whole displayed block. A collapsed folder ends at Top plus the library header
    ''' height. An expanded folder ends at its last subfolder's block bottom when it has subfolders,
    ''' plus its own viewer height unless that is excluded. For example, an expanded folder with Top
    ''' 40, a header height of 20, no subfolders and no stored viewer height gives 40 + 20 + 100 =
    ''' 160, because an expanded viewer reads as at least 100.
    ''' </summary>
    ReadOnly Property LowestDecendentBottomValue(Optional ByVal ExludingOwnThumbnailViewer As Boolean = False) As Integer
        Get
            Dim Element As Integer = Me.Top + Me.ParentLibrary.HeaderHeight
            Select Case Me.Expanded = False
                Case True
                    Return Element
                Case Else
                    ' The recursive call uses the default argument, so the last subfolder's own
                    ' viewer is always counted; the flag drops only this folder's viewer.
                    If Me.SubFolders.Count > 0 Then Element = DirectCast(Me.SubFolders.List.Item(Me.SubFolders.Count - 1), VeltaNoLibraryFolder).LowestDecendentBottomValue
                    If ExludingOwnThumbnailViewer Then
                        Return Element
                    Else
                        Return Element + CurrentThumnailViewerHeight
                    End If

            End Select
        End Get
    End Property
#End Region

#Region "Thumbnails"
    ''' <summary>
    ''' The medium and large size-folder children. They are set at construction, by snapshot reads,
    ''' by copy reference processing and after load. The getters below treat Nothing as having no
    ''' thumbnails of that size.
    ''' </summary>
    Private _MediumThumbnails As VeltaNoLibraryThumnailSizeFolder
    Private _LargeThumbnails As VeltaNoLibraryThumnailSizeFolder
    ' The size folders' IDs read by LoadFromStream, until ProcessReferencesAfterLoad resolves them.
    Private _MediumThumbnailsID As String
    Private _LargeThumbnailsID As String
    Private ReadOnly Property MediumThumbnailsFolder As VeltaNoLibraryThumnailSizeFolder
        Get
            Return _MediumThumbnails
        End Get
    End Property
    Private ReadOnly Property LargeThumbnailsFolder As VeltaNoLibraryThumnailSizeFolder
        Get
            Return _LargeThumbnails
        End Get
    End Property
    ''' <summary>
    ''' Once built, this cache is kept in step by AddObjectToChildrenCashes and
    ''' RemoveObjectFromChildrenCashes, and it is cleared by ResetCashedValues.
    ''' </summary>
    Private _CashedChildrenGraphicalObjects As VeltaNoDictionary
    ''' <summary>
    ''' Filters Children down to graphical objects on first read. For this folder these are the
    ''' small thumbnails; the size folders answer the same property for the medium and large groups.
    ''' </summary>
    ReadOnly Property ChildrenGraphicalObjects As VeltaNoDictionary
        Get
            If Me._CashedChildrenGraphicalObjects Is Nothing Then
                Me._CashedChildrenGraphicalObjects = New VeltaNoDictionary
                For Each CurrentChild As VeltaNoBaseObject In Me.Children.List
                    Dim CurrentGraphicalObject As VeltaNoGraphicalObject = TryCast(CurrentChild, VeltaNoGraphicalObject)
                    If Not CurrentGraphicalObject Is Nothing Then Me._CashedChildrenGraphicalObjects.Add(CurrentGraphicalObject)
                Next
            End If
            Return Me._CashedChildrenGraphicalObjects
        End Get
    End Property

    ''' <summary>
    ''' Small thumbnails are this folder's own graphical children rather than a separate container,
    ''' so moving one to small means pasting it directly under this folder.
    ''' </summary>
    ReadOnly Property SmallThumbnails As VeltaNoDictionary
        Get
            Return ChildrenGraphicalObjects
        End Get
    End Property
    ''' <summary>
    ''' A missing size folder yields a new empty dictionary, so callers can enumerate or test keys
    ''' without a null check. Anything added to that dictionary is discarded.
    ''' </summary>
    ReadOnly Property MediumThumbnails As VeltaNoDictionary
        Get
            If Me.MediumThumbnailsFolder Is Nothing Then
                Return New VeltaNoDictionary
            Else
                Return Me.MediumThumbnailsFolder.ChildrenGraphicalObjects
            End If
        End Get
    End Property
    ''' <summary>
    ''' Uses the same empty-dictionary fallback as MediumThumbnails, here for the large size folder.
    ''' </summary>
    ReadOnly Property LargeThumbnails As VeltaNoDictionary
        Get
            If Me.LargeThumbnailsFolder Is Nothing Then
                Return New VeltaNoDictionary
            Else
                Return Me.LargeThumbnailsFolder.ChildrenGraphicalObjects
            End If
        End Get
    End Property

#End Region

#End Region

#Region "IVeltaNoUIItem"
    ''' <summary>
    ''' The view of a folder is the library editor of its owning library, or Nothing when no library
    ''' is found up the parent chain.
    ''' </summary>
    ReadOnly Property GetView As VeltaNoInterfaces.IVeltaNoView Implements VeltaNoInterfaces.IVeltaNoUIItem.GetView
        Get
            Dim CurrentLibrary As VeltaNoLibrary = Me.ParentLibrary
            If CurrentLibrary Is Nothing Then
                Return Nothing
            Else
                Return CurrentLibrary.ParentLibraryEditor
            End If
        End Get
    End Property
    ''' <summary>
    ''' No owning control is reported for a folder; it draws only through the Graphics passed to
    ''' Draw.
    ''' </summary>
    ReadOnly Property GraphicsOwnerControl As System.Windows.Forms.Control Implements VeltaNoInterfaces.IVeltaNoUIItem.GraphicsOwnerControl
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' A folder hidden by a collapsed ancestor never matches. Otherwise its header is tested first,
    ''' then each subfolder recursively in list order, and the first hit is returned. A point over
    ''' this folder's thumbnail viewer area matches nothing here. SurfaceTest is only passed down.
    ''' </summary>
    Function HitTest(ByVal MousePosition As System.Drawing.Point, Optional ByVal SurfaceTest As Boolean = Nothing) As VeltaNoInterfaces.IVeltaNoUIItem Implements VeltaNoInterfaces.IVeltaNoUIItem.HitTest
        If Me.IsDisplayed Then
            If Me.HeaderDisplayedArea.Contains(MousePosition) Then Return Me
            For Each CurrentFolder As VeltaNoLibraryFolder In Me.SubFolders.List
                Dim HitTestResult As VeltaNoInterfaces.IVeltaNoUIItem = CurrentFolder.HitTest(MousePosition, SurfaceTest)
                If Not HitTestResult Is Nothing Then Return HitTestResult
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Indirect mouse-over is not tracked for folders: the getter always reads False and the setter
    ''' ignores writes.
    ''' </summary>
    Public Property IndirectMouseOver As Boolean Implements VeltaNoInterfaces.IVeltaNoUIItem.IndirectMouseOver
        Get
            Return False
        End Get
        Set(value As Boolean)
            'Nothing
        End Set
    End Property
    ''' <summary>
    ''' Derived from the editor's MouseOverObject by reference comparison. The setter ignores
    ''' writes, so hover state can only change through the editor.
    ''' </summary>
    Property MouseOver As Boolean Implements VeltaNoInterfaces.IVeltaNoUIItem.MouseOver
        Get
            If ParentLibrary.ParentLibraryEditor.MouseOverObject Is Me Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            'Nothing
        End Set
    End Property
    ''' <summary>
    ''' Selection is held in the UI's selected-items collection, not in the folder, and the getter
    ''' reads False when the library has no editor.
    ''' </summary>
    Public Property Selected As Boolean Implements VeltaNoInterfaces.IVeltaNoUIItem.Selected
        Get
            If ParentLibrary.ParentLibraryEditor Is Nothing Then
                Return False
            Else
                If ParentLibrary.ParentLibraryEditor.ParentVeltaNoUI.SelectedVeltaNoUIItems.Contains(Me) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
        Set(value As Boolean)
            ' Setting True goes through AddToSelectedItems. Setting False removes the folder from
            ' the collection directly and invalidates the editor so the header repaints. Any
            ' error, such as a missing library or editor, is swallowed and the setter then does
            ' nothing.
            Try
                Dim ParentUI As VeltaNoInterfaces.IVeltaNoUI
                ParentUI = ParentLibrary.ParentLibraryEditor.ParentVeltaNoUI
                If ParentUI Is Nothing Then
                    Exit Property
                Else
                    If value Then
                        ParentUI.AddToSelectedItems(Me)
                    Else
                        If ParentUI.SelectedVeltaNoUIItems.Contains(Me) Then
                            ParentUI.SelectedVeltaNoUIItems.Remove(Me)
                            Me.ParentLibrary.ParentLibraryEditor.Invalidate()

                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Returns the source object of the first selected UI item, in selection order, whose ID
    ''' belongs to one of this folder's three thumbnail groups, or Nothing. GetAllThumbnails is
    ''' rebuilt on every read.
    ''' </summary>
    ReadOnly Property SelectedThumbnail As VeltaNoGraphicalObject
        Get
            Dim AllThumnails As VeltaNoDictionary = Me.GetAllThumbnails
            For Each SelectedUIItem As VeltaNoInterfaces.IVeltaNoUIItem In Me.ParentLibrary.ParentLibraryEditor.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
                If AllThumnails.ContainsKey(SelectedUIItem.SourceVeltaNoObject.ID) Then Return SelectedUIItem.SourceVeltaNoObject
            Next
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Always False for folders.
    ''' </summary>
    ReadOnly Property SelectedIndirect As Boolean Implements VeltaNoInterfaces.IVeltaNoUIItem.SelectedIndirect
        Get
            Return False
        End Get

    End Property

    ''' <summary>
    ''' A folder is its own source object. That is why selection holds the folder itself and why
    ''' SelectedThumbnail can compare the source IDs of selected items.
    ''' </summary>
    ReadOnly Property SourceVeltaNoObject As VeltaNoObject Implements VeltaNoInterfaces.IVeltaNoUIItem.SourceVeltaNoObject
        Get
            Return Me
        End Get
    End Property
#End Region

#Region "Function Calls"
    ''' <summary>
    ''' Walks up the parent chain to the first VeltaNoLibrary. It starts from the parent, so this
    ''' folder itself is never returned, and it returns Nothing when no library is found.
    ''' </summary>
    ReadOnly Property ParentLibrary As VeltaNoLibrary
        Get
            Dim CurrentObject As VeltaNoObject = Me

            Do
                Dim FoundLibrary As VeltaNoLibrary = TryCast(CurrentObject.Parent, VeltaNoLibrary)
                If FoundLibrary Is Nothing = False Then Return FoundLibrary
                If CurrentObject.Parent Is Nothing = True Then
                    Exit Do
                Else
                    CurrentObject = CurrentObject.Parent
                End If
            Loop
            Return Nothing
        End Get
    End Property

#End Region

#Region "Display And Selection Properties"

    ''' <summary>
    ''' One Arial 9 font is created per folder instance and is used for every header label the
    ''' folder draws.
    ''' </summary>
    Private ReadOnly Property Font As Font
        Get
            Return _Font
        End Get
    End Property
    Private _Font As New Font("Arial", 9)
    ''' <summary>
    ''' Picks the light-grey brush in the session's dark mode and the dark-grey one otherwise. The
    ''' mode is read at every draw, so a mode switch shows on the next repaint.
    ''' </summary>
    Private ReadOnly Property FontBrush As SolidBrush
        Get
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    Return _DarkFontBrush
                Case Else
                    Return Me._StandardFontBrush
            End Select
        End Get
    End Property
    ''' <summary>
    ''' The header label is the Name setting; UseExtendedLabel has no effect here.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return Me.Name
        End Get
    End Property
    Private _StandardFontBrush As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
    Private _DarkFontBrush As New SolidBrush(Color.FromArgb(255, 220, 220, 220))


    ''' <summary>
    ''' The folder icon comes from the session's shared icon table under the key Folder.
    ''' </summary>
    Public Overrides ReadOnly Property IconImage As Image
        Get
            Return Session.SystemIcons("Folder")
        End Get
    End Property
    ''' <summary>
    ''' Chooses the editor's expanded or collapsed icon from Expanded, which already takes the
    ''' ancestors' state into account.
    ''' </summary>
    Public ReadOnly Property CollapsedOrExpandedIcon As Image
        Get
            Dim ImageToBeReturned As Image = Nothing
            Select Case Me.Expanded
                Case True
                    ImageToBeReturned = Me.ParentLibrary.ParentLibraryEditor.ExpendedIcon

                Case Else
                    ImageToBeReturned = Me.ParentLibrary.ParentLibraryEditor.CollapsedIcon
            End Select
            Return ImageToBeReturned
        End Get
    End Property

#End Region

#Region "User Actions Properties"
    Private _HasExpanded As Boolean = False
    ''' <summary>
    ''' Only a change from False to True creates a loading process for this folder and closes it at
    ''' once. Exceptions from that are swallowed, and the flag is stored either way. Setting True
    ''' again triggers nothing, so another first-time load needs the flag to be set back to False
    ''' first.
    ''' </summary>
    Public Property HasExpanded As Boolean
        'Required to expand a first time, required for synchronisation purposes
        Get
            Return _HasExpanded
        End Get
        Set(value As Boolean)
            If value And value <> _HasExpanded Then
                'Expanded has changed from false to true, we need to load the thumbnails and all

                Try
                    Dim VeltaNoLibraryFolderLoadingThreadingProcess As New VeltaNoLibraryFolderLoadingThreadingProcess(Me)
                    VeltaNoLibraryFolderLoadingThreadingProcess.Close()
                Catch ex As Exception

                End Try
            End If
            _HasExpanded = value
        End Set
    End Property
    ''' <summary>
    ''' Always resolves to the library found by walking up the parent chain; assignments are
    ''' ignored.
    ''' </summary>
    Public Overloads Overrides Property CurrentLibrary As VeltaNoLibrary
        'For the moment there is only one value but it might change.
        Get
            Return Me.ParentLibrary
        End Get
        Set(value As VeltaNoLibrary)
            'Nothing
        End Set
    End Property
    ''' <summary>
    ''' Cached setting object. Nothing means the cached Boolean below is stale and must be decoded
    ''' again from the setting text.
    ''' </summary>
    Private _CashedDisplayAsListSetting As VeltaNoSetting = Nothing
    Private _CashedDisplayAsList As Boolean
    ''' <summary>
    ''' The setting object is cached along with its decoded value. The setter clears the setting
    ''' cache so the next read decodes the new text. The value is stored as cstVeltaNoTRUE or
    ''' cstVeltaNoFALSE, and any other text reads as False.
    ''' </summary>
    Public Property DisplayAsList As Boolean
        Get
            ' Lookup and decoding run only while the cached setting is Nothing. If the lookup
            ' fails, False is returned and the cache stays empty, so the next read tries again.
            If Me._CashedDisplayAsListSetting Is Nothing Then
                Try
                    'We do not have a hard coded info on cashed setting to avoid incompatiblity issues relative to the setting code names
                    Me._CashedDisplayAsListSetting = Me.GetSettingByName("Display as list")
                    Dim CurrentValue As String = Me._CashedDisplayAsListSetting.Data
                    Select Case CurrentValue = cstVeltaNoTRUE
                        Case True
                            Me._CashedDisplayAsList = True
                        Case Else
                            Me._CashedDisplayAsList = False
                    End Select

                Catch ex As Exception
                    'If an error is generated, we display the standard layout
                    Return False
                End Try
            End If
            Return Me._CashedDisplayAsList
        End Get
        Set(value As Boolean)

            ' The comparison with the getter skips rewriting the setting when the value would not
            ' change.
            If value = Me.DisplayAsList Then Exit Property
            Me._CashedDisplayAsListSetting = Me.GetSettingByName("Display as list")
            Select Case value
                Case True
                    Me._CashedDisplayAsListSetting.Data = VeltaNoObject.cstVeltaNoTRUE
                Case Else
                    Me._CashedDisplayAsListSetting.Data = VeltaNoObject.cstVeltaNoFALSE
            End Select
            Me._CashedDisplayAsListSetting = Nothing

        End Set
    End Property
#End Region

#Region "Hierarchy"
    ''' <summary>
    ''' The direct parent as a folder, or Nothing when the parent is a library or any other type.
    ''' Layout and indentation code treats Nothing as top level.
    ''' </summary>
    ReadOnly Property ParentLibraryFolder As VeltaNoLibraryFolder
        Get
            Return TryCast(Me.Parent, VeltaNoLibraryFolder)
        End Get
    End Property
    ''' <summary>
    ''' Counts folder ancestors by recursion: a top-level folder is 0, its subfolder 1, their
    ''' subfolder 2. Counting stops at the first parent that is not a folder.
    ''' </summary>
    Public ReadOnly Property IndentIndex As Integer
        Get
            Dim ReturnedIndex As Integer = 0
            If Me.ParentLibraryFolder Is Nothing = False Then ReturnedIndex += Me.ParentLibraryFolder.IndentIndex + 1

            Return ReturnedIndex
        End Get
    End Property
    ''' <summary>
    ''' Horizontal indent in pixels, the depth times the fixed indent offset. HeaderDisplayedArea
    ''' uses it both to shift the header right and to narrow it.
    ''' </summary>
    ReadOnly Property IndentValue As Integer
        Get
            Return Me.IndentIndex * cstFolderIndentOffSet
        End Get
    End Property
    ''' <summary>
    ''' Stored state of this folder alone. The Expanded getter combines it with the ancestors'
    ''' state.
    ''' </summary>
    Private _Expanded As Boolean = False
    ''' <summary>
    ''' A folder reads as expanded only when it and every folder ancestor are expanded, because a
    ''' True flag defers to the parent recursively. A folder under a collapsed parent therefore
    ''' reads as collapsed whatever its own flag.
    ''' </summary>
    Public Property Expanded As Boolean
        Get
            If Me._Expanded Then
                If Me.ParentLibraryFolder Is Nothing = False Then Return Me.ParentLibraryFolder.Expanded 'If parent is collapsed, the child is collapsed too
            End If
            Return Me._Expanded
        End Get
        Set(value As Boolean)
            ' The comparison uses the effective state. Expanding a folder whose parent is
            ' collapsed still stores True and triggers the first-time load, yet the folder reads
            ' as collapsed afterwards.
            If value = Me.Expanded Then Exit Property
            Me._Expanded = value
            ' Collapsing clears this folder's flag and all descendants' flags, so they reopen
            ' collapsed. Expanding sets HasExpanded, which starts the first-time load.
            If Me._Expanded = False Then
                Me.CollapseAll()
            Else
                Me.HasExpanded = True
            End If
            ' Editor refresh is suspended while the library resets its caches with their children
            ' and raises the expanded-folder event, and it is re-enabled afterwards. This orders
            ' the layout reset before the repaint.
            Me.ParentLibrary.ParentLibraryEditor.SuspendRefresh = True
            Me.ParentLibrary.ResetCashedValues(True)
            Me.ParentLibrary.RaiseEvent_ExpandedFolderChanged(Me)
            Me.ParentLibrary.ParentLibraryEditor.SuspendRefresh = False

        End Set
    End Property
    ''' <summary>
    ''' Returns the last subfolder directly under this one when the folder is expanded and has
    ''' subfolders, otherwise this folder itself. It does not descend further, and any error falls
    ''' back to this folder.
    ''' </summary>
    ReadOnly Property LowestSubFolder As VeltaNoLibraryFolder
        Get
            Try
                If Me.Expanded AndAlso Me.SubFolders.Count > 0 Then
                    Return DirectCast(Me.SubFolders.List.Item(Me.SubFolders.Count - 1), VeltaNoLibraryFolder)
                Else
                    Return Me
                End If
            Catch ex As Exception
                Return Me

            End Try
        End Get

    End Property

    Private _CurrentThumbnailTop As Integer
    ''' <summary>
    ''' Set from outside the class. Here it is read only to draw the line down to the thumbnail
    ''' viewer.
    ''' </summary>
    Public Property CurrentThumbnailTop As Integer
        Get
            Return Me._CurrentThumbnailTop
        End Get
        Set(value As Integer)
            Me._CurrentThumbnailTop = value
        End Set
    End Property
    Private _CurrentThumbnailViewerHeight As Integer
    ''' <summary>
    ''' Reads 0 when the folder is effectively collapsed and at least 100 when it is expanded. For
    ''' example, a stored 60 reads as 100 and a stored 250 reads as 250. The stored value itself is
    ''' never altered.
    ''' </summary>
    Public Property CurrentThumnailViewerHeight As Integer
        Get
            If Me.Expanded = False Then
                Return 0
            Else
                If Me._CurrentThumbnailViewerHeight < 100 Then
                    Return 100
                Else
                    Return Me._CurrentThumbnailViewerHeight
                End If
            End If

        End Get
        Set(value As Integer)
            Me._CurrentThumbnailViewerHeight = value
        End Set
    End Property
    ''' <summary>
    ''' Top-level folders are always displayed. A subfolder is displayed only when its parent is
    ''' expanded and the parent is displayed too, checked recursively up to the top. The And
    ''' operator evaluates both sides.
    ''' </summary>
    ReadOnly Property IsDisplayed As Boolean
        Get
            Select Case Me.ParentLibraryFolder Is Nothing
                Case True
                    Return True
                Case Else
                    Return Me.ParentLibraryFolder.Expanded And Me.ParentLibraryFolder.IsDisplayed
            End Select
        End Get
    End Property
#End Region

#Region "Parents"
    ''' <summary>
    ''' Always reports 1 for folders.
    ''' </summary>
    ReadOnly Property InducedParenthoodLevel As Integer Implements VeltaNoInterfaces.IVeltaNoUIItem.InducedParenthoodLevel
        Get
            Return 1
        End Get
    End Property

#End Region

#Region "Pathway"
    ''' <summary>
    ''' Draws this header and, inside DrawHeader, the headers of expanded subfolders recursively.
    ''' Thumbnails are not drawn here.
    ''' </summary>
    Public Sub Draw(ByVal LibraryEditorGraphics As System.Drawing.Graphics)
        Me.DrawHeader(LibraryEditorGraphics)
    End Sub
    ''' <summary>
    ''' Every header gets the editor's contour outline, a 12 by 12 expand icon at (5, 4) inside the
    ''' header, and its label. Only selected or hovered headers get a fill. Any drawing error is
    ''' swallowed, which also skips the subfolders for that pass.
    ''' </summary>
    Private Sub DrawHeader(ByVal LibraryEditorGraphics As System.Drawing.Graphics)
        Try
            Dim BackColor As Color
            ' Select Case True takes the first branch that is true, so selection wins over hover.
            ' Selected headers get an opaque fill and hovered ones a partly transparent fill. The
            ' Else colour is never filled, because filling happens only when selected or hovered.
            Select Case True
                Case Me.Selected
                    BackColor = Color.FromArgb(255, 180, 180, 180)

                Case Me.MouseOver
                    BackColor = Color.FromArgb(200, 180, 180, 180)
                Case Else
                    BackColor = Color.FromArgb(120, 200, 200, 200)
            End Select
            ' The path and the temporary brush are disposed here. The contour pen belongs to the
            ' editor and is left alone.
            Dim GraphicsPath As GraphicsPath = VeltaNoCommonControlTools.GetRoundedRectangleGraphicsPath(Me.HeaderDisplayedArea, 3)
            If Me.Selected Or Me.MouseOver Then
                Dim TemporarayFullBrush As New SolidBrush(BackColor)
                LibraryEditorGraphics.FillPath(TemporarayFullBrush, GraphicsPath)
                TemporarayFullBrush.Dispose()
            End If
            LibraryEditorGraphics.DrawPath(Me.ParentLibrary.ParentLibraryEditor.ContourPen, GraphicsPath)
            GraphicsPath.Dispose()
            Dim IconImageRectangle As New Rectangle()
            IconImageRectangle.X = Me.HeaderDisplayedArea.X + 5
            IconImageRectangle.Y = Me.HeaderDisplayedArea.Y + 4
            IconImageRectangle.Width = 12
            IconImageRectangle.Height = 12

            LibraryEditorGraphics.DrawImage(Me.CollapsedOrExpandedIcon, IconImageRectangle)
            ' The label starts one indent offset right of the header's left edge, which leaves
            ' room for the icon drawn at +5.
            LibraryEditorGraphics.DrawString(Me.DisplayedLabel, Me.Font, Me.FontBrush, New Point(Me.HeaderDisplayedArea.X + cstFolderIndentOffSet, Me.HeaderDisplayedArea.Y + 2))

            If Me.Expanded Then
                For Each CurrentSubFolder As VeltaNoLibraryFolder In Me.SubFolders.List
                    CurrentSubFolder.Draw(LibraryEditorGraphics)
                Next

            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub DrawLineToThumbnailViewer(ByVal LibraryEditorGraphics As System.Drawing.Graphics)
        If Me.Expanded = False Then Exit Sub
        Dim ThumbnailViewerBottom As Integer = Me.CurrentThumbnailTop + Me.CurrentThumnailViewerHeight
        Dim LineOffSet As Integer = 7
        Using LinePen As New System.Drawing.Pen(Color.FromArgb(255, 120, 120, 120), 2)
            LinePen.EndCap = LineCap.Round
            LinePen.StartCap = LineCap.Round
            LibraryEditorGraphics.SmoothingMode = SmoothingMode.AntiAlias
            Dim StartLinePosition As New Point(Me.HeaderDisplayedArea.Left + LineOffSet, Me.HeaderDisplayedArea.Bottom + 5)
            Dim EndLinePosition As New Point(StartLinePosition.X, ThumbnailViewerBottom - 5)
            LibraryEditorGraphics.DrawLine(LinePen, StartLinePosition, EndLinePosition)
        End Using
    End Sub

    ''' <summary>
    ''' The interface drawing and refresh members from here on have no behaviour for folders; header
    ''' painting goes only through Draw.
    ''' </summary>
    Public Sub DrawIndirectSelection(ControlGraphics As Graphics, MousePosition As Point) Implements VeltaNoInterfaces.IVeltaNoUIItem.DrawIndirectSelection

    End Sub

    Public Sub DrawMouseOver(ControlGraphics As Graphics) Implements VeltaNoInterfaces.IVeltaNoUIItem.DrawMouseOver

    End Sub

    Public Sub DrawSelected(GridGraphics As Graphics, BackColor As Color, Optional Delta As Point = Nothing) Implements VeltaNoInterfaces.IVeltaNoUIItem.DrawSelected

    End Sub

    Public Sub Refresh(Optional ByVal Redraw As Boolean = True) Implements VeltaNoInterfaces.IVeltaNoUIItem.Refresh

    End Sub

    Public Sub SetGridToolTip() Implements VeltaNoInterfaces.IVeltaNoUIItem.SetGridToolTip

    End Sub

    ''' <summary>
    ''' Right-button events are ignored. A mouse down or a click toggles the folder. After an
    ''' expand, the session's tooltip manager is asked to show the in-context block generator tip
    ''' for this folder when required.
    ''' </summary>
    Public Sub SubHitTest(MousePosition As Point, MouseAction As VeltaNoInterfaces.MouseActions, MouseButton As MouseButtons) Implements VeltaNoInterfaces.IVeltaNoUIItem.SubHitTest
        If MouseButton = MouseButtons.Right Then Exit Sub
        Select Case MouseAction
            ' The library panel passes the click on a header as a click (on mouse up).
            Case VeltaNoInterfaces.MouseActions.MouseDown, VeltaNoInterfaces.MouseActions.MouseButtonClick
                'Open or close header
                Me.Expanded = Not Me.Expanded

                If Me.Expanded Then VeltaNoGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(VeltaNoTooTipsManager.ToolTipsIDs.BlockGeneratorInContext, Me)
        End Select
    End Sub
#End Region

#Region "Save and load"
    ''' <summary>
    ''' For saving or copying, the size folders are written as their IDs, with empty text for a
    ''' missing one. Otherwise the object references themselves are added. ReadObjectSnapShot must
    ''' read exactly these two items, in this order, after the base items.
    ''' </summary>
    Public Overrides Function MakeObjectSnapShot(Optional ByVal ObjectSnapShot As VeltaNoSnapShot = Nothing, Optional ByVal ForSaveOrCopy As Boolean = False, Optional ByVal VeltaNoMagic As Boolean = False) As VeltaNoSnapShot
        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, VeltaNoMagic)
        If ForSaveOrCopy Then
            If Not Me._MediumThumbnails Is Nothing Then
                ObjectSnapShot.Add(Me._MediumThumbnails.ID)
            Else
                ObjectSnapShot.Add("")
            End If
            If Not Me._LargeThumbnails Is Nothing Then
                ObjectSnapShot.Add(Me._LargeThumbnails.ID)
            Else
                ObjectSnapShot.Add("")
            End If
        Else
            ObjectSnapShot.Add(Me._MediumThumbnails)
            ObjectSnapShot.Add(Me._LargeThumbnails)
        End If

        Return ObjectSnapShot
    End Function
    ''' <summary>
    ''' Reads the two extra items after the base data. In load or copy mode they are IDs, resolved
    ''' through SetReference against the loaded and extended object collections. Otherwise they are
    ''' the stored references and are assigned back directly.
    ''' </summary>
    Public Overrides Function ReadObjectSnapShot(ByVal ObjectSnapShot As VeltaNoSnapShot, ByVal VeltaNoMagic As Boolean, Optional ByVal ForLoadOrCopy As Boolean = False, Optional ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, Optional ByVal ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As ElviNo.VeltaNoSnapShot
        Dim ReturnedSnapShot As VeltaNoSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)
        If ForLoadOrCopy Then
            Dim CurrentKey As String = CStr(ObjectSnapShot.ReadItem)
            Me._MediumThumbnails = Me.SetReference(CurrentKey, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)

            CurrentKey = CStr(ObjectSnapShot.ReadItem)
            Me._LargeThumbnails = Me.SetReference(CurrentKey, LoadedVeltaNoBaseObjects, ExtendedObjectsCollection)
        Else
            Me._MediumThumbnails = ObjectSnapShot.ReadItem
            Me._LargeThumbnails = ObjectSnapShot.ReadItem

        End If

        Return ReturnedSnapShot
    End Function
#End Region

#Region "Export"
#End Region

#Region "Resset Cash Values"
    ''' <summary>
    ''' The folder's own caches are dropped only when the base reports that it reset this object:
    ''' graphical children, the display-as-list setting, subfolders and both layout flags. The
    ''' base's result is passed through, so callers can tell whether anything was reset.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then
            Me._CashedChildrenGraphicalObjects = Nothing
            Me._CashedDisplayAsListSetting = Nothing
            Me._CashedSubFolders = Nothing
            Me.ResetPositions()
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "Copy and paste"
    ''' <summary>
    ''' Merges the small, medium and large groups, in that order, into a new dictionary. Changing
    ''' the result does not change the folder's groups.
    ''' </summary>
    Public Function GetAllThumbnails() As VeltaNoDictionary
        Dim ReturnedDictionary As New VeltaNoDictionary
        For Each CurrentGraphicalObject As VeltaNoGraphicalObject In Me.SmallThumbnails.List
            ReturnedDictionary.Add(CurrentGraphicalObject)
        Next
        For Each CurrentGraphicalObject As VeltaNoGraphicalObject In Me.MediumThumbnails.List
            ReturnedDictionary.Add(CurrentGraphicalObject)
        Next
        For Each CurrentGraphicalObject As VeltaNoGraphicalObject In Me.LargeThumbnails.List
            ReturnedDictionary.Add(CurrentGraphicalObject)
        Next
        Return ReturnedDictionary

    End Function
    ''' <summary>
    ''' List mode overrides size: while DisplayAsList is on, any thumbnail reports List, even one
    ''' that is not in this folder. Otherwise the group holding its ID decides, and Undefined means
    ''' no group holds it.
    ''' </summary>
    Public Function GetThumbnailSize(ByVal CurrentThumbnail As VeltaNoGraphicalObject) As ThumbnailSizes
        If Me.DisplayAsList Then Return ThumbnailSizes.List
        If Me.SmallThumbnails.ContainsKey(CurrentThumbnail.ID) Then Return ThumbnailSizes.Small
        If Me.MediumThumbnails.ContainsKey(CurrentThumbnail.ID) Then Return ThumbnailSizes.Medium
        If Me.LargeThumbnails.ContainsKey(CurrentThumbnail.ID) Then Return ThumbnailSizes.Large

        Return ThumbnailSizes.Undefined
    End Function

    ''' <summary>
    ''' A size change is a cut followed by a paste into the target parent: this folder for small,
    ''' the matching size folder for medium or large. The pasted object is returned, so callers must
    ''' continue with the result. A thumbnail outside this folder, an unchanged size, a List or
    ''' Undefined target, a missing size folder or an empty paste returns the argument.
    ''' </summary>
    Public Function SetThumbnailSize(ByVal Thumbnail As VeltaNoGraphicalObject, ByVal ThumbnailSize As VeltaNoLibraryFolder.ThumbnailSizes) As VeltaNoGraphicalObject
        If Me.GetAllThumbnails.ContainsKey(Thumbnail.ID) = False Then Return Thumbnail
        Dim CurrentThumbnailSize As VeltaNoLibraryFolder.ThumbnailSizes = Me.GetThumbnailSize(Thumbnail)
        If CurrentThumbnailSize = ThumbnailSize Then Return Thumbnail 'Nothing to do

        Dim NewParent As VeltaNoObject = Nothing
        Select Case ThumbnailSize
            Case ThumbnailSizes.Small
                If Me.SmallThumbnails.ContainsKey(Thumbnail.ID) = False Then
                    Thumbnail.Cut(False)
                    NewParent = Me
                End If
            Case ThumbnailSizes.Medium
                If Me.MediumThumbnails.ContainsKey(Thumbnail.ID) = False AndAlso Not Me.MediumThumbnailsFolder Is Nothing Then
                    Thumbnail.Cut(False)
                    NewParent = Me.MediumThumbnailsFolder
                End If
            Case ThumbnailSizes.Large
                If Me.LargeThumbnails.ContainsKey(Thumbnail.ID) = False AndAlso Not Me.LargeThumbnailsFolder Is Nothing Then
                    Thumbnail.Cut(False)

                    NewParent = Me.LargeThumbnailsFolder
                End If
        End Select
        If NewParent Is Nothing Then Return Thumbnail
        ' Paste is called with its default arguments, so it reads the public clipboard. When the
        ' target is this folder, the Paste override below applies its graphical-object and
        ' saved-file checks.
        Dim NewCollection As List(Of VeltaNoObject) = NewParent.Paste
        If NewCollection Is Nothing OrElse NewCollection.Count = 0 Then Return Thumbnail
        Thumbnail = DirectCast(NewCollection(0), VeltaNoGraphicalObject)
        Me.ResetValidationStatus
        Return Thumbnail

    End Function

    ''' <summary>
    ''' Every copied source must be a graphical object with a non-blank file path. At the first one
    ''' that fails, a warning is shown and Nothing is returned. InternalCopy decides whether the
    ''' internal or the public clipboard is checked. After the base paste, the first pasted
    ''' graphical object gets its stored position set to the origin, and the editor is invalidated
    ''' and its thumbnail viewer pointed at this folder.
    ''' </summary>
    Public Overrides Function Paste(Optional ByVal WithOptions As Boolean = False, Optional ByVal InternalCopy As Boolean = False, Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal GraphicalContext As ElviNo.VeltaNoDictionary = Nothing) As List(Of VeltaNoObject)
        Dim CurrentCopiedObjects As VeltaNoCopiedObjects
        Select Case InternalCopy
            Case True
                CurrentCopiedObjects = Session.ClipBoard.InternallyCopiedObjets
            Case Else
                CurrentCopiedObjects = Session.ClipBoard.CopiedObjets
        End Select

        For Each Current As VeltaNoObject In CurrentCopiedObjects.CopiedSourceObjects
            Dim CurrentGraphicalObject As VeltaNoGraphicalObject = TryCast(Current, VeltaNoGraphicalObject)
            If CurrentGraphicalObject Is Nothing Then
                Session.ShowMessage("Only graphical objects can be copied to library.", System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            Else
                If Current.FilePath.Trim = "" Then
                    Session.ShowMessage("Only graphical objects saved to environment can be copied to library.", System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return Nothing
                End If
            End If
        Next

        Dim PastedObjectsCollection As New List(Of VeltaNoObject)
        Dim NewCopiedObjects As List(Of VeltaNoObject)
        Select Case InternalCopy
            Case True
                NewCopiedObjects = Session.ClipBoard.CopiedObjets.CopiedSourceObjects
            Case Else
                NewCopiedObjects = Session.ClipBoard.InternallyCopiedObjets.CopiedSourceObjects

        End Select

        ' The base paste always runs without options and with refresh, whatever the caller passed
        ' for those two arguments.
        PastedObjectsCollection = MyBase.Paste(False, InternalCopy, True, GraphicalContext)
        If Not PastedObjectsCollection Is Nothing Then
            If PastedObjectsCollection.Count > 0 Then
                Dim PastedGraphicalObject As VeltaNoGraphicalObject = TryCast(PastedObjectsCollection(0), VeltaNoGraphicalObject)
                If Not PastedGraphicalObject Is Nothing Then PastedGraphicalObject.StoredPosition = New Point(0, 0)
            End If
        End If

        If Not Me.ParentLibrary.ParentLibraryEditor Is Nothing Then
            Me.ParentLibrary.ParentLibraryEditor.Invalidate()
            ParentLibrary.ParentLibraryEditor.SetThumbnailViewer(Me)

        End If
        Return PastedObjectsCollection
    End Function

#Region "References Processing"
    Public Overrides Function ProcessReferencesAfterReadBasicValues(ByVal ParentLogicalPath As VeltaNoDictionary, ByVal SourceObject As VeltaNoBaseObject, ByVal CopiedSourceObject As VeltaNoObject, ByVal CopiedObjectsCollection As VeltaNoCloningDictionary,
                                                                     ByVal ExternalObjectsCollection As VeltaNoDictionary, ByVal WithOptions As Boolean) As Boolean
        'This is where the first pass copy is carried out
        'Note that there are 3 kind of references: 1- by value, 2-internal references to sub objects,3- External references
        If MyBase.ProcessReferencesAfterReadBasicValues(ParentLogicalPath, SourceObject, CopiedSourceObject, CopiedObjectsCollection, ExternalObjectsCollection, WithOptions) = False Then Return False
        ' After the base pass, both size-folder references are mapped from the source folder's
        ' size folders to their copies through the cloning dictionary, so the copy points at its
        ' own size folders and not at the source's.
        Dim CastSourceObject As VeltaNoLibraryFolder = DirectCast(SourceObject, VeltaNoLibraryFolder)
        Me._MediumThumbnails = CopiedObjectsCollection.ItemByObject(CastSourceObject._MediumThumbnails)
        Me._LargeThumbnails = CopiedObjectsCollection.ItemByObject(CastSourceObject._LargeThumbnails)

        Return True

    End Function
#End Region

#End Region

#Region "Fuction Calls"
    ''' <summary>
    ''' GETCONTENT returns this folder's direct graphical children and size folders. Every other
    ''' query is delegated to the base.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As ElviNo.VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ResultList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "GETCONTENT"
                QueryResult.ResultList = Me.GetContent
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)

        End Select
        Return QueryResult

    End Function
    ''' <summary>
    ''' Keeps Children order and includes the size-folder objects themselves, not the thumbnails
    ''' inside them. Children of any other type are left out.
    ''' </summary>
    Private Function GetContent() As List(Of VeltaNoObject)
        Dim ReturnedList As New List(Of veltaNoObject)
        For Each CurrentChild As veltanoObject In Me.Children.List
            Dim CurrentGraphicalObject As VeltaNoGraphicalObject = TryCast(CurrentChild, VeltaNoGraphicalObject)
            Dim CurrentThumbnailSizeFolder As VeltaNoLibraryThumnailSizeFolder = TryCast(CurrentChild, VeltaNoLibraryThumnailSizeFolder)
            Select Case True
                Case CurrentGraphicalObject Is Nothing = False, CurrentThumbnailSizeFolder Is Nothing = False
                    ReturnedList.Add(CurrentChild)
            End Select
        Next
        Return ReturnedList
    End Function
    ''' <summary>
    ''' Updates the graphical-children cache in place instead of rebuilding it, but only when the
    ''' cache already exists and the ID is not in it yet. The subfolder cache is left for
    ''' ResetCashedValues.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        If Not Me._CashedChildrenGraphicalObjects Is Nothing Then
            Dim CurrentGraphicalObject As VeltaNoGraphicalObject = TryCast(AddedObject, VeltaNoGraphicalObject)
            If Not CurrentGraphicalObject Is Nothing Then
                If Me._CashedChildrenGraphicalObjects.ContainsKey(CurrentGraphicalObject.ID) = False Then Me._CashedChildrenGraphicalObjects.Add(CurrentGraphicalObject)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mirrors the add override: the object is removed only when the cache exists and holds its ID,
    ''' so removing an unknown object does nothing here.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        If Not Me._CashedChildrenGraphicalObjects Is Nothing Then
            Dim CurrentGraphicalObject As VeltaNoGraphicalObject = TryCast(RemovedObject, VeltaNoGraphicalObject)
            If Not CurrentGraphicalObject Is Nothing Then
                If Me._CashedChildrenGraphicalObjects.ContainsKey(CurrentGraphicalObject.ID) Then Me._CashedChildrenGraphicalObjects.Remove(CurrentGraphicalObject)
            End If
        End If
    End Sub
    ''' <summary>
    ''' With confirmation on, the folder label is stored as the FolderID prompt variable before the
    ''' message is shown, and deletion goes ahead only when the answer is Yes. Without confirmation
    ''' the base deletes directly.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional DeleteFromCutOperation As Boolean = False)
        If ConfirmationMessage Then
            Session.Prompts.Variables.Add("FolderID", Me.DisplayedLabel)
            If Session.ShowMessage(VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoLibraryFolder_DeleteObject")) = "Yes" Then
                MyBase.DeleteObject(RaiseRefresh, True, OverrideSystemObject)
            End If
        Else
            MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject)
        End If
    End Sub

    ''' <summary>
    ''' Matches across all three size groups by full file path, trimmed and case-insensitive, and
    ''' returns the first match in small, medium, large order, or Nothing.
    ''' </summary>
    Public Function GetThumbnailByPath(ByVal GraphicalObject As VeltaNoGraphicalObject) As VeltaNoGraphicalObject
        If GraphicalObject Is Nothing Then Return Nothing
        For Each CurrentThumbnail As VeltaNoGraphicalObject In Me.GetAllThumbnails.List
            If CurrentThumbnail.GetFullFilePath(Nothing).Trim.ToUpper = GraphicalObject.GetFullFilePath(Nothing).Trim.ToUpper Then Return CurrentThumbnail
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Matches by catalogue ID value, trimmed and case-insensitive. Thumbnails without a catalogue
    ''' ID property are skipped, and a blank or Nothing name returns Nothing at once.
    ''' </summary>
    Public Function GetThumbnailByName(ByVal GraphicalObjectName As String) As VeltaNoGraphicalObject
        If GraphicalObjectName Is Nothing OrElse GraphicalObjectName.Trim = "" Then Return Nothing
        For Each CurrentThumbnail As VeltaNoGraphicalObject In Me.GetAllThumbnails.List
            If CurrentThumbnail.CatalogueIDProperty Is Nothing = False Then
                If CurrentThumbnail.CatalogueIDProperty.GetValue(CurrentThumbnail, True).Trim.ToUpper = GraphicalObjectName.Trim.ToUpper Then Return CurrentThumbnail
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A folder may always be pasted onto a library; every other target follows the base rules.
    ''' </summary>
    Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses
        Dim VeltaNoLibrary As VeltaNoLibrary = TryCast(ObjectToPasteOn, VeltaNoLibrary)
        If Not VeltaNoLibrary Is Nothing Then
            Return AllowAsChildStatuses.Allow
        Else
            Return MyBase.CanPasteOn(ObjectToPasteOn)
        End If

    End Function
#End Region

#Region "Upgrand"
    ''' <summary>
    ''' When ShouldUpgrade accepts the given version, the root gets the Display as list setting
    ''' added with the same definition as in DefineSystemSettings.
    ''' </summary>
    Public Overrides Sub Upgrade()
        MyBase.Upgrade()
        If Me.RootObject.ShouldUpgrade("1.2.57") Then AddSetting("Display as list", VeltaNoSetting.Types.Boolean, "", False, False)
    End Sub

#End Region

#Region "Menus and ribbons"
    ''' <summary>
    ''' Adds a Library settings section to the Home tab with two large items bound to this folder:
    ''' the list-display toggle, shown active while DisplayAsList is on, and the add-existing-object
    ''' command. Their function-call constants are routed back through ExecuteFunctionCall.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = Nothing
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        Dim HomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim LibrarySettings As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Library settings")
        Dim DisplayThumbnailAsList As VeltaNoRibbonItem = LibrarySettings.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "ListOfValuesLarge", VeltaNoRibbonItem.Sizes.Large, "Display thumbnails as list", Me, cstDisplayThumbnailsAsList)
        If Me.DisplayAsList Then DisplayThumbnailAsList.Status = VeltaNoRibbonItem.Statuses.Active
        LibrarySettings.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "AddGraphicalBlock", VeltaNoRibbonItem.Sizes.Large, "Add existing graphical object", Me, cstAddExistingGraphicalObject)

        Return UIMenuAndRibbonTemplate

    End Function
    ''' <summary>
    ''' Both ribbon actions are bracketed by InitialiseUserFunctionCall and CloseUserFunctionCall
    ''' with the same constant. CreateLibraryFolder runs without that bracket, and unknown calls go
    ''' to the base.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case "CreateLibraryFolder"
                Me.CreateLibraryFolder()
            Case cstDisplayThumbnailsAsList
                InitialiseUserFunctionCall(cstDisplayThumbnailsAsList)
                Me.DisplayOrNotThumbnailsAsString()
                CloseUserFunctionCall(cstDisplayThumbnailsAsList)

            Case cstAddExistingGraphicalObject
                InitialiseUserFunctionCall(cstAddExistingGraphicalObject)
                Me.AddExistingGraphicalObject()
                CloseUserFunctionCall(cstAddExistingGraphicalObject)

            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub
    Private Sub ListThumbnails()
        For Each CurrentThumbnail As veltanoGraphicalObject In Me.GetAllThumbnails.List
            Console.WriteLine(CurrentThumbnail.FilePath)
        Next
    End Sub

    ''' <summary>
    ''' Loads a file as an object under the session saving folder. If it is graphical, it is copied
    ''' to the internal clipboard and pasted here. The loaded object is then detached from the
    ''' saving folder whether or not it was pasted. Any error ends the action with a warning.
    ''' </summary>
    Private Sub AddExistingGraphicalObject()
        Dim LoadedObject As VeltaNoObject = Nothing
        Try

            ' The file dialog opens in the catalogue folder of the Work block class.
            Dim DefaultFolder As String = DirectCast(Me, VeltaNoObject)(True).GetClassByName("Work block").Catalogue.Path
            Dim FilePath As String = Session.ActiveUI.ShowOpenFileDialog(DefaultFolder, "VeltaNo file |.VeltaNoFile")
            ' A cancelled dialog or a path that does not exist ends the action quietly, with no
            ' message.
            If FilePath Is Nothing OrElse System.IO.File.Exists(FilePath) = False Then Exit Sub
            LoadedObject = VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Session.SavingFolder, FilePath, False, "")
            Dim LoadedGraphicalObject As VeltaNoGraphicalObject = TryCast(LoadedObject, VeltaNoGraphicalObject)

            If Not LoadedGraphicalObject Is Nothing Then
                ' The object is put on the internal clipboard, and Paste with InternalCopy True
                ' reads that same clipboard for its checks and its paste.
                LoadedGraphicalObject.InternalCopy()
                Me.Paste(True, True)
            End If
            If Not LoadedObject Is Nothing Then LoadedObject.RemoveParent(Session.SavingFolder, True)

        Catch ex As Exception
            Try
                ' The detach is repeated in the error path inside its own Try, so a failing detach
                ' cannot hide the original error message.
                If Not LoadedObject Is Nothing Then LoadedObject.RemoveParent(Session.SavingFolder, True)
            Catch
            End Try
            Session.ShowMessage(ex.Message, System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub
    ''' <summary>
    ''' Flips the list display. The DisplayAsList setter writes the setting, which in turn lets
    ''' RaiseEvent_ObjectValueChanged refresh the editor and the ribbon.
    ''' </summary>
    Private Overloads Sub DisplayOrNotThumbnailsAsString()
        Me.DisplayAsList = Not Me.DisplayAsList
    End Sub
    Private Sub CreateLibraryFolder()
        ' Constructing the folder with this folder as its parent is enough to add it, together
        ' with its own size folders, under this one.
        Dim CurrentLibraryFolder As New VeltaNoLibraryFolder(Me, "New folder")


    End Sub

#End Region

#Region "User actions"
    ''' <summary>
    ''' Clears the stored flags directly instead of going through Expanded, so no per-folder events,
    ''' cache resets or refreshes happen; the Expanded setter that calls this does them once.
    ''' </summary>
    Public Sub CollapseAll()
        Me._Expanded = False
        For Each CurrentFolder As VeltaNoLibraryFolder In Me.SubFolders.List
            CurrentFolder.CollapseAll()
        Next

    End Sub
    ''' <summary>
    ''' Only the layout flags are cleared. Top and HeaderDisplayedArea are recomputed on their next
    ''' read.
    ''' </summary>
    Public Sub ResetPositions()
        Me._TopCalculated = False
        Me._HeaderDisplayedAreaCashed = False

    End Sub

    ''' <summary>
    ''' Collapses this folder alone by its flag. Subfolders, caches and events are left as they are.
    ''' </summary>
    Public Sub BackgroundCollapse()
        Me._Expanded = False
    End Sub
#End Region

#Region "Save and load"
    ''' <summary>
    ''' After the base data, two size-folder IDs are written. When _LoadResolved is set or there is
    ''' a context object, the live folders' IDs are written, with empty text for a missing folder.
    ''' Otherwise the IDs read by LoadFromStream are written back as they were. LoadFromStream reads
    ''' exactly these two strings in this order.
    ''' </summary>
    Public Overrides Function SaveToFile(ByRef Writer As System.IO.BinaryWriter) As Boolean
        Dim ReturnedValue As Boolean = MyBase.SaveToFile(Writer)
        If Me._LoadResolved Or Not Me.ContextObject Is Nothing Then
            If Not Me._MediumThumbnails Is Nothing Then
                Writer.Write(Me._MediumThumbnails.ID)
            Else
                Writer.Write("")
            End If
            If Not Me._LargeThumbnails Is Nothing Then
                Writer.Write(Me._LargeThumbnails.ID)
            Else
                Writer.Write("")
            End If
        Else
            If Me._MediumThumbnailsID Is Nothing Then Me._MediumThumbnailsID = ""
            Writer.Write(Me._MediumThumbnailsID)
            If Me._LargeThumbnailsID Is Nothing Then Me._LargeThumbnailsID = ""
            Writer.Write(Me._LargeThumbnailsID)
        End If

        Return ReturnedValue
    End Function
    Public Overrides Function LoadFromStream(ByVal FileVersion As Integer, ByRef Reader As System.IO.BinaryReader, ByVal CurrentInstanceID As String) As VeltaNoIO.VeltaNoLoadedObjectStatuses
        Dim LoadedObjectStatuses As VeltaNoIO.VeltaNoLoadedObjectStatuses = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)
        ' Each stored ID is combined with the current instance ID through AppendIDs. The folder
        ' references stay unset until ProcessReferencesAfterLoad looks these keys up.
        Me._MediumThumbnailsID = AppendIDs(CurrentInstanceID, Reader.ReadString)
        Me._LargeThumbnailsID = AppendIDs(CurrentInstanceID, Reader.ReadString)

        Return LoadedObjectStatuses
    End Function
    Public Overrides Function ProcessReferencesAfterLoad(ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary, ByVal ParentObject As VeltaNoObject, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing) As Boolean
        If MyBase.ProcessReferencesAfterLoad(LoadedVeltaNoBaseObjects, ParentObject, CurrentEnvironment) = False Then Return False
        ' An ID that is not in the loaded-object dictionary leaves that reference as it was,
        ' without an error.
        If LoadedVeltaNoBaseObjects.ContainsKey(Me._MediumThumbnailsID) = True Then Me._MediumThumbnails = DirectCast(LoadedVeltaNoBaseObjects.ItemByKey(Me._MediumThumbnailsID), VeltaNoLibraryThumnailSizeFolder)
        If LoadedVeltaNoBaseObjects.ContainsKey(Me._LargeThumbnailsID) = True Then Me._LargeThumbnails = DirectCast(LoadedVeltaNoBaseObjects.ItemByKey(Me._LargeThumbnailsID), VeltaNoLibraryThumnailSizeFolder)

        ' Both IDs are cleared whether or not they were found.
        Me._MediumThumbnailsID = Nothing
        Me._LargeThumbnailsID = Nothing
        Return True
    End Function
#End Region

#Region "Exports"
#End Region

#Region "Events"
    ''' <summary>
    ''' Any child change on an expanded folder under a library is reported to the library as an
    ''' expand change of this folder. Collapsed folders, and folders with no library, raise nothing.
    ''' </summary>
    Private Sub VeltaNoLibraryFolder_ObjectChildrenChanged(ByVal SourceObject As ElviNo.VeltaNoObject) Handles MyClass.ObjectChildrenChanged
        If Me.ParentLibrary Is Nothing Then Exit Sub
        If Me.Expanded Then Me.ParentLibrary.RaiseEvent_ExpandedFolderChanged(Me)
    End Sub

    ''' <summary>
    ''' Every value change of the folder is forwarded to its library. A change to the Display as
    ''' list setting, matched trimmed and upper-cased, also refreshes the editor and, when there is
    ''' an active UI, rebuilds the ribbon so the toggle shows its new state.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
        If Not Me.ParentLibrary Is Nothing Then Me.ParentLibrary.RaiseEvent_ObjectValueChanged()
        If Not ValueHolder Is Nothing Then
            Select Case ValueHolder.Name.Trim.ToUpper
                Case "Display as list".ToUpper
                    If Not Me.ParentLibrary Is Nothing AndAlso Not Me.ParentLibrary.ParentLibraryEditor Is Nothing Then
                        Me.ParentLibrary.ParentLibraryEditor.Refresh
                        If Not Session.ActiveUI Is Nothing Then Session.ActiveUI.SetRibbon
                    End If
            End Select
        End If
    End Sub

#End Region

#Region "Utilities"
    ''' <summary>
    ''' Lists this folder and all its subfolders at every depth, depth-first with each parent before
    ''' its children, whatever their expanded state. One dictionary is passed down the recursion and
    ''' collects all of them.
    ''' </summary>
    Public Function GetFolders(Optional AlreadyListedFoldes As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyListedFoldes Is Nothing Then AlreadyListedFoldes = New VeltaNoDictionary
        AlreadyListedFoldes.Add(Me)
        For Each CurrentSubFolder As VeltaNoLibraryFolder In Me.SubFolders.List
            AlreadyListedFoldes = CurrentSubFolder.GetFolders(AlreadyListedFoldes)
        Next
        Return AlreadyListedFoldes
    End Function

#End Region

End Class
