''' <summary>
''' A list header for terminal strips that adds bridge drawing on top of the base list header. Four
''' bridge settings (line colour, line width, dot diameter and overlapping offset) are read lazily
''' from named property definitions and cached. Each cached value is re-read whenever its cached
''' definition reference is Nothing, so the setters, ResetCashedValues and UpdateCashedProperty
''' refresh a value simply by clearing that reference. A lazily built bridge renderer draws and
''' exports the bridges after the base header, and either reset disposes it so it is rebuilt on next
''' use. The header also chooses list item blocks by terminal level count, adopts a pending terminal
''' strip when pasted, and adds terminal strip ribbon tabs.
''' </summary>
Public Class VeltaNoTerminalStripListHeader
    Inherits VeltaNoListHeader

#Region "Constructors"

    ''' <summary>
    ''' Blank construction only forwards the flag to the base, and no child-added event is raised on
    ''' any parent.
    ''' </summary>
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Create a new element, packaging the given VeltaNoGraphicalElement.
    ''' </summary>
    ''' <param name="Parent"></param>
    ''' <param name="SubObjects">Packaged VeltaNoGraphicalElement</param>
    ''' <param name="GraphicalBlockClassName"></param>
    ''' <param name="IsSystem"></param>
    ''' <param name="ReadOnly"></param>
    ''' <param name="FromDerivedClass"></param>
    ''' <remarks></remarks>
    Public Sub New(Parent As VeltaNoObject,
                   SubObjects As List(Of VeltaNoGraphicalObject),
                   ContextGraphicalElement As VeltaNoGraphicalElement,
                   Optional GraphicalBlockClassName As String = "Terminal strip header",
                   Optional IsSystem As Boolean = False,
                   Optional [ReadOnly] As Boolean = False,
                   Optional FromDerivedClass As Boolean = False,
                   Optional ReferencePoint As Point = Nothing)

        ' The seventh base argument is always True rather than the FromDerivedClass value received
        ' here, and the child-added notification is raised below once base construction has
        ' finished.
        MyBase.New(Parent,
                   SubObjects,
                   ContextGraphicalElement,
                   GraphicalBlockClassName,
                   IsSystem,
                   [ReadOnly],
                   True,
                   ReferencePoint)

        ' A derived class passes True and is left to raise the event itself after its own setup.
        ' Parent must not be Nothing on this path.
        If FromDerivedClass = False Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub
#End Region

#Region "ACCESSORS"

    Public Property BridgeLineColor As Color
        Get
            ' A Nothing definition reference marks the cached colour as stale, which makes the
            ' value be read again from the property.
            If _CashedBridgeLineColorPropertyDefinition Is Nothing Then
                Try
                    _CashedBridgeLineColorPropertyDefinition = PropertyDefinition("Bridge line color")
                    ' The colour is stored as a whole ARGB integer, which is the same form the
                    ' setter writes.
                    Dim ValueCouleur As Color = Color.FromArgb(CType(_CashedBridgeLineColorPropertyDefinition.GetValue(Me), Integer))
                    ' The dark mode conversion applies only on screen, and printing keeps the
                    ' stored colour. The cached colour is the converted one, so switching dark
                    ' mode or print state changes nothing until the definition reference is
                    ' cleared.
                    If Session.IsPrinting = False Then
                        If Session.DarkMode Then
                            ValueCouleur = VeltaNoCommonControlTools.GetDarkModeColor(ValueCouleur, False)
                        End If
                    End If
                    _CashedBridgeLineColor = ValueCouleur
                Catch ex As Exception
                    ' If the lookup itself fails, the definition stays Nothing and the read is
                    ' retried on every get. If only the conversion fails, the definition is kept,
                    ' so this grey stays cached until a reset.
                    _CashedBridgeLineColor = Color.FromArgb(255, 78, 78, 78)
                End Try
            End If

            Return _CashedBridgeLineColor
        End Get
        Set(value As Color)
            Try
                ' The colour is written as its signed ARGB integer in text, so opaque red becomes
                ' "-65536". Any failure is swallowed and leaves the old cache in place.
                PropertyDefinition("Bridge line color").SetValue(Me, value.ToArgb.ToString)
                ' Clearing the reference makes the next get re-read the stored value and apply the
                ' dark mode conversion again.
                _CashedBridgeLineColorPropertyDefinition = Nothing
            Catch ex As Exception

            End Try
        End Set
    End Property
    ''' <summary>
    ''' Holds the colour after any dark mode conversion and is only meaningful while the matching
    ''' definition reference is set.
    ''' </summary>
    Private _CashedBridgeLineColor As Color
    Dim _CashedBridgeLineColorPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    Public Property BridgeLineWidth As Integer
        Get
            If _CashedBridgeLineWidthPropertyDefinition Is Nothing Then
                Try
                    _CashedBridgeLineWidthPropertyDefinition = PropertyDefinition("Bridge line width")
                    ' This getter uses the same lazy pattern as the colour but has no display
                    ' conversion.
                    _CashedBridgeLineWidth = CType(_CashedBridgeLineWidthPropertyDefinition.GetValue(Me), Integer)
                Catch ex As Exception
                    ' Width used when the definition is missing or its value does not convert to
                    ' Integer.
                    _CashedBridgeLineWidth = 40
                End Try
            End If

            Return _CashedBridgeLineWidth
        End Get
        Set(value As Integer)
            Try
                ' The setter writes the width as text, and a failed write is silently ignored.
                PropertyDefinition("Bridge line width").SetValue(Me, value.ToString)
                _CashedBridgeLineWidthPropertyDefinition = Nothing
            Catch ex As Exception

            End Try
        End Set
    End Property
    Private _CashedBridgeLineWidth As Integer
    Dim _CashedBridgeLineWidthPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    Public Property BridgeDotDiameter As Integer
        Get
            If _CashedBridgeDotDiameterPropertyDefinition Is Nothing Then
                Try
                    _CashedBridgeDotDiameterPropertyDefinition = PropertyDefinition("Bridge dot diameter")
                    ' The dot diameter is read and cached the same way as the width.
                    _CashedBridgeDotDiameter = CType(_CashedBridgeDotDiameterPropertyDefinition.GetValue(Me), Integer)
                Catch ex As Exception
                    ' Diameter used when the read fails.
                    _CashedBridgeDotDiameter = 80
                End Try
            End If

            Return _CashedBridgeDotDiameter
        End Get
        Set(value As Integer)
            Try
                PropertyDefinition("Bridge dot diameter").SetValue(Me, value.ToString)
                _CashedBridgeDotDiameterPropertyDefinition = Nothing
            Catch ex As Exception

            End Try
        End Set
    End Property
    Private _CashedBridgeDotDiameter As Integer
    Dim _CashedBridgeDotDiameterPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    Public Property BridgeOverlappingOffset As Integer
        Get
            If _CashedBridgeOverlappingOffsetPropertyDefinition Is Nothing Then
                Try
                    _CashedBridgeOverlappingOffsetPropertyDefinition = PropertyDefinition("Bridge overlapping offset")
                    ' The overlapping offset is read and cached the same way as the other integer
                    ' settings.
                    _CashedBridgeOverlappingOffset = CType(_CashedBridgeOverlappingOffsetPropertyDefinition.GetValue(Me), Integer)
                Catch ex As Exception
                    ' Offset used when the read fails.
                    _CashedBridgeOverlappingOffset = 80
                End Try
            End If

            Return _CashedBridgeOverlappingOffset
        End Get
        Set(value As Integer)
            Try
                PropertyDefinition("Bridge overlapping offset").SetValue(Me, value.ToString)
                _CashedBridgeOverlappingOffsetPropertyDefinition = Nothing
            Catch ex As Exception

            End Try
        End Set
    End Property
    Private _CashedBridgeOverlappingOffset As Integer
    Dim _CashedBridgeOverlappingOffsetPropertyDefinition As VeltaNoPropertyDefinition = Nothing


    Public ReadOnly Property BridgeRenderer As VeltaNoBridgeRenderer
        Get
            ' The renderer is created on first use for this header and reused until
            ' ResetCashedValues or ResetGraphicalCashes disposes it.
            If _CashedBridgeRenderer Is Nothing Then _CashedBridgeRenderer = New VeltaNoBridgeRenderer(Me)
            Return _CashedBridgeRenderer
        End Get
    End Property
    Private _CashedBridgeRenderer As VeltaNoBridgeRenderer = Nothing


    Public ReadOnly Property RepresentedTerminalStrip As VeltaNoTerminalStrip
        Get
            ' Returns Nothing when there is no represented object or when it is not a terminal
            ' strip.
            Return TryCast(Me.RepresentedWorkObject, VeltaNoTerminalStrip)
        End Get
    End Property
#End Region

#Region "BASE PROTECTED FUNCTIONS OVERRIDES"
    Protected Overrides Function GetListItemForObject(CurrentObject As VeltaNoObject) As VeltaNoListItem
        Dim CurrentListItem As VeltaNoListItem = Nothing

        'In case we must use ListItemBlock from workobjects instead of listitemblocks defined in the list of listitems defined in the listheader
        Dim CurrentWorkObject = TryCast(CurrentObject, VeltaNoWorkObject)
        ' When this flag is set, a work object's own block takes precedence over the header's
        ' blocks.
        If UseListItemFromWorkObject = True Then
            If CurrentWorkObject.ListItemBlock IsNot Nothing Then Return CurrentWorkObject.ListItemBlock
        End If

        Dim CurrentTerminal = TryCast(CurrentObject, VeltaNoTerminal)

        ' Objects that are not terminals use the base selection.
        If CurrentTerminal Is Nothing Then
            Return MyBase.GetListItemForObject(CurrentObject)
        End If

        'In case the current object is a terminal, better to find the listitem matching with the number of levels of the terminal in the list of listitems defined in the listheader
        For Each CurrentListItem In ListItemBlocks.List
            Dim CurrentListItemAsAListitem = TryCast(CurrentListItem, VeltaNoTerminalListItem)
            If CurrentListItemAsAListitem IsNot Nothing Then
                If CurrentListItemAsAListitem.Levels = CurrentTerminal.Junctions.Count Then Return CurrentListItemAsAListitem
            End If
        Next

        ' A terminal with no matching block gets Nothing, and the base selection is not tried as a
        ' fallback.
        Return Nothing
    End Function
#End Region

#Region "VIRTUAL OVERRIDES"

    ''' <summary>
    ''' Set the represented terminal strip when the header object represents a terminal strip
    ''' </summary>
    ''' <param name="PastedObjects"></param>
    ''' <param name="Instanciated"></param>
    ''' <param name="FromCut"></param>
    ''' <remarks></remarks>
    Public Overrides Sub JustGotPasted(PastedObjects As List(Of VeltaNoObject), Optional Instanciated As Boolean = False, Optional FromCut As Boolean = False)
        'Case the listheader still hasn't any representedobject, check if a new terminal strip must be layed out. This is the case if Me is a internal temporary listheader for a terminal strip on the process of being pasted
        If RootWorkObject IsNot Nothing AndAlso Me.RepresentedWorkObject Is Nothing Then
            ' The pending strip is taken and cleared in one step, so only one pasted header adopts
            ' it. This happens before the base call so the base sees the represented object.
            If RootWorkObject.TerminalStripBeingLayedOut IsNot Nothing Then
                RepresentedWorkObject = RootWorkObject.TerminalStripBeingLayedOut
                RootWorkObject.TerminalStripBeingLayedOut = Nothing
            End If
        End If
        MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
    End Sub

    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' When the base reports False, the bridge caches are left untouched and False is passed
        ' on.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False

        ' Clearing only the definition references is enough, because each getter re-reads its
        ' value the next time it runs.
        _CashedBridgeLineColorPropertyDefinition = Nothing
        _CashedBridgeLineWidthPropertyDefinition = Nothing
        _CashedBridgeDotDiameterPropertyDefinition = Nothing
        _CashedBridgeOverlappingOffsetPropertyDefinition = Nothing

        ' The old renderer is disposed before it is dropped, and BridgeRenderer builds a new one
        ' on next access.
        If _CashedBridgeRenderer IsNot Nothing Then
            _CashedBridgeRenderer.Dispose()
        End If
        _CashedBridgeRenderer = Nothing

        Return True
    End Function

    ''' <summary>
    ''' A graphical reset drops only the renderer and keeps the four cached bridge settings.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) = False Then Return False

        If _CashedBridgeRenderer IsNot Nothing Then
            _CashedBridgeRenderer.Dispose()
        End If
        _CashedBridgeRenderer = Nothing

        Return True
    End Function


    Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)

        ' The definitions are compared by reference, and only the cache tied to the changed
        ' definition is cleared.
        If ReferencePropertyDefinition Is _CashedBridgeLineColorPropertyDefinition Then
            _CashedBridgeLineColorPropertyDefinition = Nothing
        End If

        If ReferencePropertyDefinition Is _CashedBridgeLineWidthPropertyDefinition Then
            _CashedBridgeLineWidthPropertyDefinition = Nothing
        End If

        If ReferencePropertyDefinition Is _CashedBridgeDotDiameterPropertyDefinition Then
            _CashedBridgeDotDiameterPropertyDefinition = Nothing
        End If
        If ReferencePropertyDefinition Is _CashedBridgeOverlappingOffsetPropertyDefinition Then
            _CashedBridgeOverlappingOffsetPropertyDefinition = Nothing
        End If
    End Sub


    Public Overrides Sub Draw(Context As VeltaNoDictionary,
                              GraphicalDisplayGraphics As System.Drawing.Graphics,
                              ZoomRatio As Single,
                              ShowGrid As Boolean,
                              BackColor As Color,
                              Optional DrawingAreaOffSet As Point = Nothing,
                              Optional ConsiderScale As Boolean = True,
                              Optional ForThumbnail As Boolean = False,
                              Optional ShowEmptyAttributeNames As Boolean = False,
                              Optional SourceScale As Single = 1.0!,
                              Optional SourcePosition As Point = Nothing,
                              Optional MarginOffSet As Point = Nothing)

        ' When drawing for print, a non-printable header draws neither itself nor its bridges.
        If Printable = False AndAlso VeltaNoGlobalStuff.DrawForPrint = True Then
            Exit Sub
        End If

        Dim Drawingarea = DisplayedArea

        ' The bridges are drawn after the base header so they appear on top of it.
        MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)

        BridgeRenderer.DrawBridges(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, 0, SourceScale, SourcePosition, MarginOffSet)
    End Sub

    Public Overrides Function GetExportedObjects(GraphicalContext As VeltaNoDictionary, Optional AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        AlreadyExportedObjects = MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)

        ' A non-printable header still exports the base objects but adds no bridges, although its
        ' bridges are still drawn on screen.
        If Printable = False Then
            Return AlreadyExportedObjects
        End If

        ' The renderer appends its bridge objects to the list the base returned.
        AlreadyExportedObjects = BridgeRenderer.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)

        Return AlreadyExportedObjects
    End Function

    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        ' A new template is created when none is given, so the base and this override add to the
        ' same template.
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        ' Terminal strip tools appear only when the represented object is a terminal strip, and
        ' their commands target that strip.
        If RepresentedTerminalStrip IsNot Nothing Then
            Dim OutSideTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
            Dim TabSubSection As VeltaNoRibbonTabSection

            TabSubSection = OutSideTab.GetOrCreateSection("General", "")
            TabSubSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "FlipTerminalStripLarge", VeltaNoRibbonItem.Sizes.Large, "Flip terminal strip", RepresentedTerminalStrip, "FlipTerminalStrip")

            TabSubSection = OutSideTab.GetOrCreateSection("Connectivity display filter", "")


            Dim ShowUnresolvedRibbonItem As VeltaNoRibbonItem = TabSubSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "FilterOnTBD", VeltaNoRibbonItem.Sizes.Large, "Show unresolved connectivity info.", RepresentedTerminalStrip, "ShowOrHideUnresolvedConnectivityInfo", True, True)
            ' The toggle is shown as active to match the strip's current setting.
            If RepresentedTerminalStrip.ShowUnresolvedConnectivityInfo = True Then
                ShowUnresolvedRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
            End If

            Dim ShowNotConnectedRibbonItem As VeltaNoRibbonItem = TabSubSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "ShowNotConnected", VeltaNoRibbonItem.Sizes.Large, "Show '(N/C)' for not connected.", RepresentedTerminalStrip, "cstShowOrHideNCForNotConnected", True, True)
            ' Same approach for the not-connected marker toggle.
            If RepresentedTerminalStrip.ShowNCForNotConnected = True Then
                ShowNotConnectedRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
            End If

        End If

        ' The renumbering tab is separate and also needs the strip to allow renumbering.
        If RepresentedTerminalStrip IsNot Nothing AndAlso RepresentedTerminalStrip.CanRenumberTerminals = True Then
            Dim OutSideTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")


            Dim TabSubSection As VeltaNoRibbonTabSection
            TabSubSection = OutSideTab.GetOrCreateSection("Terminal renumbering", "")

            TabSubSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "RenumberTerminals", VeltaNoRibbonItem.Sizes.Large, "Renumber terminals.", RepresentedTerminalStrip, "RenumberTerminals")

        End If

        Return UIMenuAndRibbonTemplate
    End Function
#End Region

End Class
