' Implements a terminal strip work object: a container of terminals, each holding one or more
' stacked terminal junctions, plus junctions placed directly under the strip. Strip-level switches
' (side labels, side inversion, location filter, display flags, numbering) are read from class
' property definitions and cached in fields. ResetCashedValues, UpdateCashedProperty and the
' value-changed event clear those fields, while derived children collections are built lazily and
' patched by the add and remove child-cache hooks. Ribbon items built in GetRibbonTemplate are
' dispatched through ExecuteFunctionCall to toggles, sorting, bridging, renumbering and
' connectivity resolution. Restructuring operations (merging, group stacking, minimal presence,
' relocation) move junctions and terminals by cut and paste through the session clipboard, with a
' shared flag raised around the pastes. Shared state includes a per-root map of associated strips
' and a flag marking junction copies made by the process.
Imports WW.Cad.Drawing
Imports WW.Math
Imports System.IO
Imports ElviNo.VeltaNoTerminalJunction
Imports ElviNo.VeltaNoConnectionPortGroup


Partial Public Class VeltaNoTerminalStrip
    Inherits VeltaNoWorkObject



#Region "Constructor/Destructor"

    ''' <summary>
    ''' Passes the blank-creation flag straight to the base constructor; unlike the other
    ''' constructor it creates no layout block and raises no child-added event.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, _
                   Optional ByVal ClassName As String = "Terminal Strip", _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False)
        ' The class name defaults to the terminal strip class; if the base constructor sets
        ' CreationError, both the layout block and the parent notification are skipped.
        MyBase.New(Parent, ClassName, Nothing, IsSystem, [ReadOnly], True, Nothing, False, Nothing)

        If Me.CreationError Then
            Exit Sub
        End If
        ' A layout block is created only when the strip has none yet, so reaching this again does
        ' not add a second one.
        Me.InitialiseLayout()
        'raise the aprpioate events (not done for classes derived from terminal strips)
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)

    End Sub

#End Region

#Region " *** Properties *** "

    ''' <summary>
    ''' Holds the side A label read from the class property; Nothing means not yet read, so a label
    ''' that reads back as Nothing is fetched again on every access.
    ''' </summary>
    Private _CashedSideALabel As String
    Public Property SideALabel() As String
        Get
            If _CashedSideALabel Is Nothing Then _CashedSideALabel = Me.Class.GetVeltaNoPropertyByName("Side A label", True).GetValue(Me, True)
            Return _CashedSideALabel
        End Get
        Set(ByVal value As String)
            ' Writing goes straight to the class property and leaves _CashedSideALabel untouched;
            ' the cached text is refreshed once UpdateCashedProperty or ResetCashedValues clears
            ' it.
            Me.Class.GetVeltaNoPropertyByName("Side A label", True).SetValue(Me, value, True, False)
        End Set
    End Property

    ''' <summary>
    ''' Mirrors the side A label cache for side B, with the same load-on-first-read and refresh
    ''' rules.
    ''' </summary>
    Private _CashedSideBLabel As String
    Public Property SideBLabel() As String
        Get
            If _CashedSideBLabel Is Nothing Then _CashedSideBLabel = Me.Class.GetVeltaNoPropertyByName("Side B label", True).GetValue(Me, True)
            Return _CashedSideBLabel
        End Get
        Set(ByVal value As String)
            Me.Class.GetVeltaNoPropertyByName("Side B label", True).SetValue(Me, value, True, False)
        End Set
    End Property

    ''' <summary>
    ''' The cached definition doubles as the loaded marker for _CashedInvertSides, since the boolean
    ''' itself has no empty state.
    ''' </summary>
    Private _CashedInvertSidesPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedInvertSides As Boolean
    Public Property InvertSides() As Boolean
        Get
            ' The boolean is reloaded only while the cached definition is Nothing, so clearing
            ' the definition is what invalidates it. Any stored text other than cstVeltaNoTRUE
            ' reads as False.
            If _CashedInvertSidesPropertyDefinition Is Nothing Then
                _CashedInvertSidesPropertyDefinition = Me.Class.GetVeltaNoPropertyByName("Invert sides", True)
                Dim InvertedString As String = _CashedInvertSidesPropertyDefinition.GetValue(Me, True)
                If InvertedString = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedInvertSides = True
                Else
                    _CashedInvertSides = False
                End If
            End If
            Return _CashedInvertSides
        End Get
        Set(ByVal value As Boolean)
            ' The boolean is stored as the text constants cstVeltaNoTRUE and cstVeltaNoFALSE, the
            ' same text the getter compares against.
            Select Case value
                Case True
                    Me.Class.GetVeltaNoPropertyByName("Invert sides", True).SetValue(Me, VeltaNoObject.cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class.GetVeltaNoPropertyByName("Invert sides", True).SetValue(Me, VeltaNoObject.cstVeltaNoFALSE, True, False)
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Same load-on-demand scheme as InvertSides: the boolean is valid only while the definition
    ''' field is set.
    ''' </summary>
    Private _CashedFilterByLocationsPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedFilterByLocations As Boolean
    Public Property FilterByLocations() As Boolean
        Get
            If _CashedFilterByLocationsPropertyDefinition Is Nothing Then
                _CashedFilterByLocationsPropertyDefinition = Me.Class.GetVeltaNoPropertyByName("Filter by locations", True)
                Dim InvertedString As String = _CashedFilterByLocationsPropertyDefinition.GetValue(Me, True)
                If InvertedString = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedFilterByLocations = True
                Else
                    _CashedFilterByLocations = False
                End If
            End If
            Return _CashedFilterByLocations
        End Get
        Set(ByVal value As Boolean)
            ' Reading FilterByLocations here may load the cache first; an unchanged value returns
            ' early without writing the property.
            If value = FilterByLocations Then Exit Property
            Select Case value
                Case True
                    Me.Class.GetVeltaNoPropertyByName("Filter by locations", True).SetValue(Me, VeltaNoObject.cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class.GetVeltaNoPropertyByName("Filter by locations", True).SetValue(Me, VeltaNoObject.cstVeltaNoFALSE, True, False)
            End Select
            ' Clearing the definition forces the next read to load the value just written instead
            ' of returning the old cached boolean.
            _CashedFilterByLocationsPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Follows the FilterByLocations pattern: load on first read, skip writes that change nothing,
    ''' and clear the definition after a write.
    ''' </summary>
    Private _CashedShowUnresolvedConnectivityInfoPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedShowUnresolvedConnectivityInfo As Boolean
    Public Property ShowUnresolvedConnectivityInfo() As Boolean
        Get
            If _CashedShowUnresolvedConnectivityInfoPropertyDefinition Is Nothing Then
                _CashedShowUnresolvedConnectivityInfoPropertyDefinition = Me.Class.GetVeltaNoPropertyByName("Show unresolved connectivity info", True)
                Dim InvertedString As String = _CashedShowUnresolvedConnectivityInfoPropertyDefinition.GetValue(Me, True)
                If InvertedString = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedShowUnresolvedConnectivityInfo = True
                Else
                    _CashedShowUnresolvedConnectivityInfo = False
                End If
            End If
            Return _CashedShowUnresolvedConnectivityInfo
        End Get
        Set(ByVal value As Boolean)
            If value = ShowUnresolvedConnectivityInfo Then Exit Property
            Select Case value
                Case True
                    Me.Class.GetVeltaNoPropertyByName("Show unresolved connectivity info", True).SetValue(Me, VeltaNoObject.cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class.GetVeltaNoPropertyByName("Show unresolved connectivity info", True).SetValue(Me, VeltaNoObject.cstVeltaNoFALSE, True, False)
            End Select
            _CashedShowUnresolvedConnectivityInfoPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Same scheme as FilterByLocations, backed by the "Show '(N/C)' for not connected" class
    ''' property.
    ''' </summary>
    Private _CashedShowNCForNotConnectedPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedShowNCForNotConnected As Boolean
    Public Property ShowNCForNotConnected() As Boolean
        Get
            If _CashedShowNCForNotConnectedPropertyDefinition Is Nothing Then
                _CashedShowNCForNotConnectedPropertyDefinition = Me.Class.GetVeltaNoPropertyByName("Show '(N/C)' for not connected", True)
                Dim InvertedString As String = _CashedShowNCForNotConnectedPropertyDefinition.GetValue(Me, True)
                If InvertedString = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedShowNCForNotConnected = True
                Else
                    _CashedShowNCForNotConnected = False
                End If
            End If
            Return _CashedShowNCForNotConnected
        End Get
        Set(ByVal value As Boolean)
            If value = ShowNCForNotConnected Then Exit Property
            Select Case value
                Case True
                    Me.Class.GetVeltaNoPropertyByName("Show '(N/C)' for not connected", True).SetValue(Me, VeltaNoObject.cstVeltaNoTRUE, True, False)
                Case False
                    Me.Class.GetVeltaNoPropertyByName("Show '(N/C)' for not connected", True).SetValue(Me, VeltaNoObject.cstVeltaNoFALSE, True, False)
            End Select
            _CashedShowNCForNotConnectedPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Direct child terminals only; junctions inside them are reached through each terminal's
    ''' Junctions collection.
    ''' </summary>
    Private _CashedChildrenTerminals As VeltaNoDictionary
    Public ReadOnly Property ChildrenTerminals() As VeltaNoDictionary
        Get
            ' Built once from Children.List in child order; AddObjectToChildrenCashes and
            ' RemoveObjectFromChildrenCashes keep an already built cache current, and
            ' ResetCashedValues discards it.
            If _CashedChildrenTerminals Is Nothing Then
                _CashedChildrenTerminals = New VeltaNoDictionary
                For Each C As VeltaNoObject In Me.Children.List
                    Dim T As VeltaNoTerminal = TryCast(C, VeltaNoTerminal)
                    If T IsNot Nothing Then
                        _CashedChildrenTerminals.Add(T, "")
                    End If
                Next
            End If
            Return _CashedChildrenTerminals
        End Get
    End Property

    ''' <summary>
    ''' Only junctions that are direct children of the strip, not those held by terminals;
    ''' AllSubJunctions covers both kinds.
    ''' </summary>
    Private _CashedChildrenJunctions As VeltaNoDictionary
    Public ReadOnly Property ChildrenJunctions() As VeltaNoDictionary
        Get
            If _CashedChildrenJunctions Is Nothing Then
                _CashedChildrenJunctions = New VeltaNoDictionary
                For Each C As VeltaNoObject In Me.Children.List
                    Dim J As VeltaNoTerminalJunction = TryCast(C, VeltaNoTerminalJunction)
                    If J IsNot Nothing Then
                        _CashedChildrenJunctions.Add(J, "")
                    End If
                Next
            End If
            Return _CashedChildrenJunctions
        End Get
    End Property


#End Region

#Region " *** Functions *** "

    Public Overrides ReadOnly Property LocatedIn(Optional ByVal IncludeItSelf As Boolean = False) As VeltaNoLocation
        Get
            ' Starts from the parent and returns the nearest VeltaNoLocation ancestor, or
            ' Nothing when there is none.
            Dim TestObject As VeltaNoObject = Me.Parent(False)
            ' The IncludeItSelf argument has no effect on this search.
            Do While TestObject IsNot Nothing
                Dim Location As VeltaNoLocation = TryCast(TestObject, VeltaNoLocation)
                If Location IsNot Nothing Then Return Location
                TestObject = TestObject.Parent(False)
            Loop
            Return Nothing

        End Get
    End Property

    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Dim BaseResult As String = ""
            Dim ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder
            ' With a work-object parent, the strip is labelled by its own work ID, then by the
            ' nearest ancestor-or-self with an ID (unless that is the strip itself), then by the
            ' class name property; otherwise the catalogue ID is used.
            If VeltaNoObject.VeltaNoTypeTest(Me.Parent(False), GetType(VeltaNoWorkObject)) Then
                ValueHolder = Me.WorkIDProperty
                If ValueHolder Is Nothing Then
                    ' FirstWorkFieldObjectWithIDUp(True) is evaluated up to three times here; a
                    ' result equal to Me means no other object supplies an ID, so the class name
                    ' is shown.
                    If (Me.FirstWorkFieldObjectWithIDUp(True) IsNot Nothing) AndAlso Not Me.FirstWorkFieldObjectWithIDUp(True) Is Me Then
                        ValueHolder = Me.FirstWorkFieldObjectWithIDUp(True).WorkIDProperty
                    Else
                        ValueHolder = Me.Class.GetVeltaNoPropertyByName("Class name", True)
                    End If
                End If
            Else
                ValueHolder = Me.CatalogueIDProperty
            End If
            ' When no value holder is found, the base label stays an empty string.
            If ValueHolder IsNot Nothing Then BaseResult = ValueHolder.GetValue(Me, True)
            Dim ResultBuilder As String = ""
            ' The extended form prefixes the parent's short label, e.g. parent "L1" and own ID
            ' "X2" give "L1 - X2"; a root object gets no prefix.
            If UseExtendedLabel Then
                If Not Me.IsRootObject Then
                    ResultBuilder += Me.Parent(False).DisplayedLabel(False) & " - "
                End If
            End If
            BaseResult = ResultBuilder & BaseResult
            Return BaseResult
        End Get
    End Property


#Region "Shared Protect World Functions"


    ''' <summary>
    ''' Shared across all strips: for each root work object, maps a source strip to the strip
    ''' created for it by GetAssociatedTerminalStrip.
    ''' </summary>
    Private Shared ReadOnly Property TerminalStripAssociations() As Dictionary(Of VeltaNoWorkObject, Dictionary(Of VeltaNoTerminalStrip, VeltaNoTerminalStrip))
        Get
            Return _TerminalStripAssociations
        End Get
    End Property
    Private Shared _TerminalStripAssociations As New Dictionary(Of VeltaNoWorkObject, Dictionary(Of VeltaNoTerminalStrip, VeltaNoTerminalStrip))

#End Region

#Region "Sub Junctions management"

    Private _CashedSubJunctions As VeltaNoDictionary = Nothing
    ''' <summary>
    ''' Every junction in the strip: direct junction children plus each terminal's junctions, in
    ''' child order and, within a terminal, in level order.
    ''' </summary>
    Public ReadOnly Property AllSubJunctions() As VeltaNoDictionary
        Get
            Try
                If _CashedSubJunctions Is Nothing Then
                    _CashedSubJunctions = New VeltaNoDictionary
                    For Each C As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
                        Dim SubJunction As VeltaNoTerminalJunction = TryCast(C, VeltaNoTerminalJunction)
                        Dim SubTerminal As VeltaNoTerminal = TryCast(C, VeltaNoTerminal)
                        ' Select Case True takes the first matching cast; a child that is neither
                        ' a junction nor a terminal contributes nothing.
                        Select Case True
                            Case SubJunction IsNot Nothing
                                _CashedSubJunctions.Add(SubJunction, "")
                            Case SubTerminal IsNot Nothing
                                For Each J As VeltaNoTerminalJunction In SubTerminal.Junctions.List
                                    _CashedSubJunctions.Add(J, "")
                                Next
                        End Select
                    Next
                End If
            Catch ex As Exception
                ' An exception replaces any partial result with an empty dictionary, which then
                ' stays cached until the next reset because it is no longer Nothing.
                _CashedSubJunctions = New VeltaNoDictionary
            End Try
            Return _CashedSubJunctions
        End Get
    End Property

#End Region

#Region "Stacked Junctions management"

    ''' <summary>
    ''' True as soon as one terminal holds more than one junction; False for a strip without
    ''' terminals.
    ''' </summary>
    Public ReadOnly Property HasStackedTerminals() As Boolean
        Get
            For Each T As VeltaNoTerminal In Me.ChildrenTerminals.List
                If T.Junctions.Count > 1 Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Maps each junction to the bridge family it belongs to, filled by CashBridgeFamily;
    ''' ResetCashedValues empties it except while the root work object is processing equipotentials.
    ''' </summary>
    Private _CashedBridgeFamilies As New Dictionary(Of VeltaNoTerminalJunction, VeltaNoBridgeFamily)
    Public ReadOnly Property CashedBridgeFamilies() As Dictionary(Of VeltaNoTerminalJunction, VeltaNoBridgeFamily)
        Get
            Return _CashedBridgeFamilies
        End Get
    End Property

    Private _CashedAllowTerminalNumberingPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedAllowTerminalNumbering As Boolean
    Public Property AllowTerminalNumbering() As Boolean
        Get
            ' If the class or its definition is missing, the getter returns False without caching
            ' anything, so the lookup is retried on every read.
            If _CashedAllowTerminalNumberingPropertyDefinition Is Nothing Then
                If Me.Class Is Nothing Then Return False
                _CashedAllowTerminalNumberingPropertyDefinition = Me.Class.GetVeltaNoPropertyByName("Allow terminal numbering", True)
                If _CashedAllowTerminalNumberingPropertyDefinition Is Nothing Then Return False
                Dim InvertedString As String = _CashedAllowTerminalNumberingPropertyDefinition.GetValue(Me, True)
                If InvertedString = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedAllowTerminalNumbering = True
                Else
                    _CashedAllowTerminalNumbering = False
                End If
            End If
            Return _CashedAllowTerminalNumbering
        End Get
        Set(ByVal value As Boolean)
            ' Same guards as the getter: no class or no definition means the write is silently
            ' skipped.
            If value = AllowTerminalNumbering Then Exit Property
            If Me.Class Is Nothing Then Exit Property
            _CashedAllowTerminalNumberingPropertyDefinition = Me.Class.GetVeltaNoPropertyByName("Allow terminal numbering", True)
            If _CashedAllowTerminalNumberingPropertyDefinition Is Nothing Then Exit Property
            Select Case value
                Case True
                    _CashedAllowTerminalNumberingPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoTRUE, True, False)
                Case False
                    _CashedAllowTerminalNumberingPropertyDefinition.SetValue(Me, VeltaNoObject.cstVeltaNoFALSE, True, False)
            End Select
            ' Cleared so the next read reloads the stored value rather than the previous cached
            ' boolean.
            _CashedAllowTerminalNumberingPropertyDefinition = Nothing
        End Set
    End Property

#End Region

#Region "Terminals Naming"

    ''' <summary>
    ''' Created on first use for this strip and dropped by ResetCashedValues, so it is rebuilt after
    ''' any reset.
    ''' </summary>
    Private _CashedDistTerminalIndexFinder As VeltaNoDistTerminalIndexFinder = Nothing
    Public ReadOnly Property DistTerminalIndexFinder() As VeltaNoDistTerminalIndexFinder
        Get
            If _CashedDistTerminalIndexFinder Is Nothing Then
                _CashedDistTerminalIndexFinder = New VeltaNoDistTerminalIndexFinder(Me)
            End If
            Return _CashedDistTerminalIndexFinder
        End Get
    End Property

    ''' <summary>
    ''' Process-wide flag, shared by every strip, that EnsureMinimalTerminalPresence raises for the
    ''' duration of its junction cut-and-paste loop.
    ''' </summary>
    Private Shared _JunctionCopyRequestByVeltaNoProcess As Boolean = False
    Public Shared Property JunctionCopyRequestByVeltaNoProcess() As Boolean
        Get
            Return _JunctionCopyRequestByVeltaNoProcess
        End Get
        Set(ByVal value As Boolean)
            _JunctionCopyRequestByVeltaNoProcess = value
        End Set
    End Property

#End Region

#End Region

#Region " *** Base Overrides Procedures *** "

    ''' <summary>
    ''' Returns False without clearing anything when the base reset declines, which also stops the
    ''' cascade through relational links.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedInvertSidesPropertyDefinition = Nothing
        _CashedSideALabel = Nothing
        _CashedSideBLabel = Nothing
        _CashedChildrenTerminals = Nothing
        ' Each object reached through a relational link is reset without its children, passing
        ' along the same AlreadyResetObjects set used by this reset.
        For Each ConnectedElmt As VeltaNoRelationalLink In _RelationalLinks.List
            Dim CE As VeltaNoObject = ConnectedElmt.GetLinkedObject(Me)
            If CE IsNot Nothing Then
                ConnectedElmt.GetLinkedObject(Me).ResetCashedValues(False, AlreadyResetObjects)
            End If
        Next
        _CashedFilterByLocationsPropertyDefinition = Nothing
        _CashedShowUnresolvedConnectivityInfoPropertyDefinition = Nothing
        _CashedShowNCForNotConnectedPropertyDefinition = Nothing
        _CashedSubJunctions = Nothing
        _CashedChildrenJunctions = Nothing

        ' Bridge families are kept while the root is processing equipotentials, so resets
        ' triggered during that processing do not discard families being cached.
        If (Not Me.RootWorkObject Is Nothing) AndAlso (Not Me.RootWorkObject.ProcessingEquipotentials) Then
            If _CashedBridgeFamilies IsNot Nothing Then _CashedBridgeFamilies.Clear()
        End If
        _CashedAllowTerminalNumberingPropertyDefinition = Nothing
        _CashedDistTerminalIndexFinder = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Only caches that have already been built are patched; an unbuilt cache picks up the new
    ''' child when first read. The ID check keeps a child from being added twice.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        If Me._CashedChildrenTerminals IsNot Nothing Then
            Dim AddedTerminal As VeltaNoTerminal = TryCast(AddedObject, VeltaNoTerminal)
            If AddedTerminal IsNot Nothing Then
                If Not Me._CashedChildrenTerminals.ContainsKey(AddedTerminal.ID) Then
                    Me._CashedChildrenTerminals.Add(AddedTerminal, "")
                End If
            End If
        End If
        If Me._CashedChildrenJunctions IsNot Nothing Then
            Dim AddedJunction As VeltaNoTerminalJunction = TryCast(AddedObject, VeltaNoTerminalJunction)
            If AddedJunction IsNot Nothing Then
                If Not Me._CashedChildrenJunctions.ContainsKey(AddedJunction.ID) Then
                    Me._CashedChildrenJunctions.Add(AddedJunction, "")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of AddObjectToChildrenCashes: removes the child from whichever of the terminal and
    ''' junction caches exist and contain its ID.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        If Me._CashedChildrenTerminals IsNot Nothing Then
            Dim RemovedTerminal As VeltaNoTerminal = TryCast(RemovedObject, VeltaNoTerminal)
            If RemovedTerminal IsNot Nothing Then
                If Me._CashedChildrenTerminals.ContainsKey(RemovedTerminal.ID) Then
                    Me._CashedChildrenTerminals.Remove(RemovedTerminal)
                End If
            End If
        End If
        If Me._CashedChildrenJunctions IsNot Nothing Then
            Dim RemovedJunction As VeltaNoTerminalJunction = TryCast(RemovedObject, VeltaNoTerminalJunction)
            If RemovedJunction IsNot Nothing Then
                If Me._CashedChildrenJunctions.ContainsKey(RemovedJunction.ID) Then
                    Me._CashedChildrenJunctions.Remove(RemovedJunction)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any property definition update clears every cached strip property, whichever definition
    ''' changed; the children caches are left as they are.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        _CashedSideALabel = Nothing
        _CashedSideBLabel = Nothing
        _CashedInvertSidesPropertyDefinition = Nothing
        _CashedFilterByLocationsPropertyDefinition = Nothing
        _CashedShowUnresolvedConnectivityInfoPropertyDefinition = Nothing
        _CashedShowNCForNotConnectedPropertyDefinition = Nothing
        _CashedAllowTerminalNumberingPropertyDefinition = Nothing
    End Sub


    'This procedure will allow queries on a specific SkySuperClass to return specific objects.
    'For examples Location object can have 
    '   - Add connector  => and return a terminal object
    '   - GetTerminals =>and return a list of terminal objects
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        ' Query names are matched exactly against upper-case text, so callers must pass them
        ' upper-cased; unknown names fall through to the base evaluation.
        Dim LoResultList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "GETSIDEALABEL"
                QueryResult(True) = Me.GetSideALabel
            Case "GETSIDEBLABEL"
                QueryResult(True) = Me.GetSideBLabel
            Case "GETJUNCTIONS"
                QueryResult.ResultList = Me.GetJunctions
            ' "GetStackedViewElements".ToUpper evaluates to the same upper-case form as the
            ' literal cases above.
            Case "GetStackedViewElements".ToUpper
                QueryResult.ResultList = Me.GetStackedViewElements
            Case "GetFirstJunctionRepresentation".ToUpper
                Dim FirstRepresentation As VeltaNoGraphicalTerminalJunction = Me.GetFirstJunctionRepresentation
                ' When the strip has no graphical junction, ResultList is left as it came in.
                If FirstRepresentation IsNot Nothing Then
                    QueryResult.ResultList.Clear()
                    QueryResult.ResultList.Add(FirstRepresentation)
                End If
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select

        Return QueryResult

    End Function


#Region "Terminal strip view"

    ''' <summary>
    ''' Builds the stacked view list: each terminal is replaced by its junctions in level order, and
    ''' other work-object children appear only when their class derives from "Terminal strip
    ''' element". E.g. children T1 (2 junctions), element E, T2 (1 junction) give J1a, J1b, E, J2a.
    ''' </summary>
    Private Function GetStackedViewElements() As List(Of VeltaNoObject)
        Dim LocStackedViewElmt As New List(Of VeltaNoObject)
        For Each C As VeltaNoBaseObject In Me.Children.List
            Dim ChildTerminal As VeltaNoTerminal = TryCast(C, VeltaNoTerminal)
            Dim ChildWorkObject As VeltaNoWorkObject = TryCast(C, VeltaNoWorkObject)


            Select Case True
                Case ChildTerminal IsNot Nothing
                    For Each Junction As VeltaNoTerminalJunction In ChildTerminal.Junctions.List
                        LocStackedViewElmt.Add(Junction)
                    Next
                Case ChildWorkObject IsNot Nothing
                    If ChildWorkObject.Class IsNot Nothing AndAlso ChildWorkObject.Class.IsSubClassOf("Terminal strip element", True) Then
                        LocStackedViewElmt.Add(ChildWorkObject)
                    End If
            End Select

        Next

        Return LocStackedViewElmt
    End Function


    ''' <summary>
    ''' Junctions held by terminals only, terminal by terminal; junctions placed directly under the
    ''' strip are not included, unlike AllSubJunctions.
    ''' </summary>
    Private Function GetJunctions() As List(Of VeltaNoObject)
        Dim AllJunctions As New List(Of VeltaNoObject)
        For Each Terminal As VeltaNoTerminal In Me.ChildrenTerminals.List
            For Each TJunction As VeltaNoTerminalJunction In Terminal.Junctions.List
                AllJunctions.Add(TJunction)
            Next
        Next
        Return AllJunctions
    End Function

#End Region


    ''' <summary>
    ''' Returns the label shown on side A: when InvertSides is set the stored B label comes back,
    ''' e.g. A "Field" and B "Panel" inverted give "Panel".
    ''' </summary>
    Public Function GetSideALabel() As String
        Select Case InvertSides
            Case True
                Return SideBLabel
            Case False
                Return SideALabel
        End Select
    End Function

    ''' <summary>
    ''' Counterpart of GetSideALabel; together the two return the two stored labels in opposite
    ''' order.
    ''' </summary>
    Public Function GetSideBLabel() As String
        Select Case InvertSides
            Case True
                Return SideALabel
            Case False
                Return SideBLabel
        End Select
    End Function

    ''' <summary>
    ''' Builds the strip's ribbon on top of any template passed in, creating one when none is given;
    ''' the strip's own items are added before the base class adds its items.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate

        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        Dim LocRibbonTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")

        Dim LocRibbonTabSection As VeltaNoRibbonTabSection = LocRibbonTab.GetOrCreateSection("General", "")
        LocRibbonTabSection.MaxLargeItemsPerColumn = 3
        Dim FilterByLocationsItem As VeltaNoRibbonItem = LocRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, _
                                            Me.cstFilterOnLocations, _
                                            VeltaNoRibbonItem.Sizes.Large, "Filter by locations", _
                                            Me, cstFilterOnLocations, False, True, Nothing, False, "")
        ' The filter item is set to Active or Inactive explicitly, while the two display items
        ' below are only set Active when their switch is on.
        If Me.FilterByLocations Then
            FilterByLocationsItem.Status = VeltaNoRibbonItem.Statuses.Active
        Else
            FilterByLocationsItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End If
        Dim FlipTerminalStripItem As VeltaNoRibbonItem = LocRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, _
                                            "FlipTerminalStripLarge", _
                                            VeltaNoRibbonItem.Sizes.Large, "Flip terminal strip", _
                                            Me, cstFlipTerminalStrip, False, False, Nothing, False, "")
        '/////////////////////////////////////////////////////////////
        'Connectivity display filter section of the ribbon
        '/////////////////////////////////////////////////////////////
        Dim LocTSViewOptionsSection As VeltaNoRibbonTabSection = LocRibbonTab.GetOrCreateSection("Connectivity display filter", "")
        Dim ShowUnresolvedConnectivityInfoItem As VeltaNoRibbonItem = LocTSViewOptionsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, _
                                            "FilterOnTBD", _
                                            VeltaNoRibbonItem.Sizes.Large, "Show unresolved connectivity info.", _
                                            Me, cstShowOrHideUnresolvedConnectivityInfo, True, True, Nothing, False, "")
        If Me.ShowUnresolvedConnectivityInfo Then ShowUnresolvedConnectivityInfoItem.Status = VeltaNoRibbonItem.Statuses.Active
        Dim ShowNotConnectedItem As VeltaNoRibbonItem = LocTSViewOptionsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, _
                                            "ShowNotConnected", _
                                            VeltaNoRibbonItem.Sizes.Large, "Show '(N/C)' for not connected.", _
                                            Me, cstShowOrHideNCForNotConnected, True, True, Nothing, False, "")
        If Me.ShowNCForNotConnected Then ShowNotConnectedItem.Status = VeltaNoRibbonItem.Statuses.Active
        LocRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, _
                                            "BridgeJunctions", _
                                            VeltaNoRibbonItem.Sizes.Large, "Bridge junctions with same wire number.", _
                                            Me, cstBridgeJunctionsWithSameNet, False, False, Nothing, False, "")

        LocRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, _
                                            "SortByWireNumber", _
                                            VeltaNoRibbonItem.Sizes.Large, "Sort based on wire number.", _
                                            Me, cstSortTerminalsByWireNumber, False, False, Nothing, False, "")
        '/////////////////////////////////////////////////////////////////////////////////////////////////////////////
        'Only add the sorting based on ModelPort / DevicePort when the terminal strip only has one level of terminals.
        '/////////////////////////////////////////////////////////////////////////////////////////////////////////////
        Select Case Me.CurrentTerminalLevels
            ' CurrentTerminalLevels is 1 only when terminals exist and each has exactly one
            ' junction; for stacked, mixed (-1) or empty (0) strips the side sort items are
            ' omitted.
            Case 1
                ' Item captions use the side labels after inversion, so flipping the strip swaps
                ' which label appears on which sort item.
                Dim SideALabel As String = GetSideALabel()
                Dim SideBLabel As String = GetSideBLabel()
                Dim SortAccordingToSideAItem As VeltaNoRibbonItem = LocRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, _
                                                    "SortExteriorElement", _
                                                    VeltaNoRibbonItem.Sizes.Large, "Sort based on " & SideALabel & " elements", _
                                                    Me, cstSortAccordingToSideAItems, False, False, Nothing, False, "")
                Dim SortAccordingToSideBItem As VeltaNoRibbonItem = LocRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, _
                                                    "SortInteriorElement", _
                                                    VeltaNoRibbonItem.Sizes.Large, "Sort based on " & SideBLabel & " elements", _
                                                    Me, cstSortAccordingToSideBItems, False, False, Nothing, False, "")
        End Select
        '********************************************************************************************
        'As a terminal strip should not support "Unassign from location", we remove from the ribbon.
        '********************************************************************************************
        Dim UnassignFromLocationItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall(cstUnassignFromLocation)
        ' The removal only affects what the template holds at this point, before
        ' MyBase.GetRibbonTemplate runs.
        If UnassignFromLocationItem IsNot Nothing Then
            UnassignFromLocationItem.ParentRibbonTabSection.RemoveRibbonItemByFunctionCall(cstUnassignFromLocation)
        End If

        LocRibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, _
                                            "ResolveConnectedTo", _
                                            VeltaNoRibbonItem.Sizes.Large, "Resolve connectivity", _
                                            Me, cstResolveConnectedToOnTerminals, True, False, Nothing, False, "")
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        ' The renumbering tab follows CanRenumberTerminals, which needs both a junction class with
        ' a work ID and numbering allowed on the strip.
        If Me.CanRenumberTerminals Then
            Dim LocRenumberingRibbonTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
            LocRenumberingRibbonTab.MaxLargeItemsPerColumn = 1
            Dim RenumberTerminalsSection As VeltaNoRibbonTabSection = LocRenumberingRibbonTab.GetOrCreateSection("Terminal renumbering", "")
            Dim LocRibbonItem As VeltaNoRibbonItem = RenumberTerminalsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, _
                                    False, cstRenumberTerminals, VeltaNoRibbonItem.Sizes.Large, "Renumber terminals for selected terminals strips.", _
                                    Me, cstRenumberTerminals, False, False, Nothing, False, "")
        End If
        Return UIMenuAndRibbonTemplate

    End Function

    ''' <summary>
    ''' Requires the environment's "Terminal junction" class to exist with a work ID property, then
    ''' defers to AllowTerminalNumbering.
    ''' </summary>
    Public Function CanRenumberTerminals() As Boolean
        Dim JunctionClass As VeltaNoClass = Me.Environment(True).GetClassByName("Terminal junction")
        If JunctionClass Is Nothing OrElse Not JunctionClass.WorkIDPropertyExists() Then Return False
        If Me.AllowTerminalNumbering Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Dispatches on the ribbon item's elementary function call. Most actions are bracketed by
    ''' Session.InitialiseUserFunctionCall and CloseUserFunctionCall; the filter toggle is not
    ''' bracketed, and renumbering uses the object's own bracketing methods. Unknown calls go to the
    ''' base with MultiItems forced to False.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.GetElementaryFunctionCall()
            Case cstFlipTerminalStrip
                Session.InitialiseUserFunctionCall(cstFlipTerminalStrip, True)
                Me.FlipTerminalStrip()
                Session.CloseUserFunctionCall(cstFlipTerminalStrip, False)
            Case cstFilterOnLocations
                Me.FilterByLocations = Not Me.FilterByLocations
            Case cstRenumberTerminals
                Me.InitialiseUserFunctionCall(cstRenumberTerminals, True)
                Me.RenumberStructure(Nothing)
                Me.CloseUserFunctionCall(cstRenumberTerminals, False)
            Case cstBridgeJunctionsWithSameNet
                Session.InitialiseUserFunctionCall(cstBridgeJunctionsWithSameNet, True)
                Me.BridgeTerminalWithSameNetOnTerminalStrip()
                Session.CloseUserFunctionCall(cstBridgeJunctionsWithSameNet, False)
            Case cstSortTerminalsByWireNumber
                Session.InitialiseUserFunctionCall(cstSortTerminalsByWireNumber, True)
                Me.SortAccordingToWireNumber()
                Session.CloseUserFunctionCall(cstSortTerminalsByWireNumber, True)
            Case cstSortAccordingToSideAItems
                Session.InitialiseUserFunctionCall(cstSortAccordingToSideAItems, True)
                Me.SortAccordingToSideAItems()
                Session.CloseUserFunctionCall(cstSortAccordingToSideAItems, True)
            Case cstSortAccordingToSideBItems
                Session.InitialiseUserFunctionCall(cstSortAccordingToSideBItems, True)
                Me.SortAccordingToSideBItems()
                Session.CloseUserFunctionCall(cstSortAccordingToSideBItems, True)
            Case cstShowOrHideUnresolvedConnectivityInfo
                Session.InitialiseUserFunctionCall(cstShowOrHideUnresolvedConnectivityInfo, True)
                Me.ShowOrHideUnresolvedConnectivityInfo()
                Session.CloseUserFunctionCall(cstShowOrHideUnresolvedConnectivityInfo, False)
            Case cstShowOrHideNCForNotConnected
                Session.InitialiseUserFunctionCall(cstShowOrHideNCForNotConnected, True)
                Me.ShowOrHideNCForNotConnected()
                Session.CloseUserFunctionCall(cstShowOrHideNCForNotConnected, False)
            Case cstResolveConnectedToOnTerminals
                Session.InitialiseUserFunctionCall(cstResolveConnectedToOnTerminals, True)
                Me.ResolveConnectedToOnTerminals()
                Session.CloseUserFunctionCall(cstResolveConnectedToOnTerminals, True)
            Case cstAddGroundTerminal
                Session.InitialiseUserFunctionCall(cstAddGroundTerminal, True)
                Me.AddGroundTerminal()
                Session.CloseUserFunctionCall(cstAddGroundTerminal, False)
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, False)
        End Select
    End Sub

    ''' <summary>
    ''' Creates a plain terminal and a ground junction under it; any exception is swallowed, so a
    ''' failure after the first step can leave the new terminal without that junction.
    ''' </summary>
    Private Sub AddGroundTerminal()
        Try
            Dim NewTerminal As New VeltaNoTerminal(Me, "Terminal", Nothing, False, False, False, True)
            Dim NewTerminalJunction As New VeltaNoGroundTerminalJunction(NewTerminal, "Ground terminal junction", True, False, False, False, Nothing)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Hands every sub junction to the resolve process and closes the process straight after
    ''' constructing it.
    ''' </summary>
    Private Sub ResolveConnectedToOnTerminals()
        Dim RelationMapProcess As New VeltaNoTStripResolveThreadingProcess(Me.AllSubJunctions)
        RelationMapProcess.Close()
    End Sub

    Private Sub ShowOrHideNCForNotConnected()
        Me.ShowNCForNotConnected = Not Me.ShowNCForNotConnected
    End Sub

    Private Sub ShowOrHideUnresolvedConnectivityInfo()
        Me.ShowUnresolvedConnectivityInfo = Not Me.ShowUnresolvedConnectivityInfo
    End Sub

    ''' <summary>
    ''' Wire-number sorting needs single-level terminals; stacked, mixed or empty strips get a
    ''' warning instead.
    ''' </summary>
    Private Sub SortAccordingToWireNumber()
        If Me.CurrentTerminalLevels <> 1 Then
            Session.ShowMessage("Sorting based on wire numbers cannot be processed for terminal strip containing stacked terminals.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            SortTerminalsByNet(Me.ChildrenTerminals)
        End If
    End Sub

    ''' <summary>
    ''' Side sorts exit silently when the strip is not single-level, in line with the ribbon, which
    ''' omits these items in that case.
    ''' </summary>
    Private Sub SortAccordingToSideAItems()
        If Me.CurrentTerminalLevels <> 1 Then Exit Sub
        SortTerminalsByConnectedComponent(Me.ChildrenTerminals, Sides.A)
    End Sub

    Private Sub SortAccordingToSideBItems()
        If Me.CurrentTerminalLevels <> 1 Then Exit Sub
        SortTerminalsByConnectedComponent(Me.ChildrenTerminals, Sides.B)
    End Sub

    ''' <summary>
    ''' Bridges across every terminal of the strip; if any terminal is stacked, the validation in
    ''' BridgeTerminalWithSameNet shows a message and nothing is bridged. The strip's own caches and
    ''' its linked work blocks are reset afterwards.
    ''' </summary>
    Private Sub BridgeTerminalWithSameNetOnTerminalStrip()

        Dim SelectedObjects As New VeltaNoDictionary
        For Each T As VeltaNoTerminal In Me.ChildrenTerminals.List
            SelectedObjects.Add(T, "")
        Next

        BridgeTerminalWithSameNet(SelectedObjects)

        Me.ResetCashedValues(False)
        Me.ResetCashedValuesForLinkedWorkBlocks()

    End Sub


    ''' <summary>
    ''' Flipping toggles InvertSides only; the stored labels stay as they are while GetSideALabel
    ''' and GetSideBLabel swap their results.
    ''' </summary>
    Public Sub FlipTerminalStrip()
        Me.InvertSides = Not Me.InvertSides
    End Sub


#End Region

#Region " *** Terminal Strip Terminals Functions *** "

    ''' <summary>
    ''' Zero-based position of the junction when terminals are read in order and each terminal's
    ''' junctions in level order; e.g. T1 with 2 junctions then T2 gives T2's first junction index
    ''' 2. Returns -1 when absent, including for junctions placed directly under the strip.
    ''' </summary>
    Public Function GetSequentialJunctionIndex(ByVal SourceJunction As VeltaNoTerminalJunction) As Integer
        Dim CurrentIndex As Integer = 0
        For Each T As VeltaNoTerminal In Me.ChildrenTerminals.List
            For Each J As VeltaNoTerminalJunction In T.Junctions.List
                If J Is SourceJunction Then
                    Return CurrentIndex
                Else
                    CurrentIndex += 1
                End If
            Next
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Level index of the junction inside its own terminal, found by ID and then located by
    ''' reference; -1 when no terminal holds it.
    ''' </summary>
    Public Function GetJunctionIndexByTerminal(ByVal SourceJunction As VeltaNoTerminalJunction) As Integer
        For Each T As VeltaNoTerminal In Me.ChildrenTerminals.List
            If T.Junctions.ContainsKey(SourceJunction.ID) Then Return T.Junctions.List.IndexOf(SourceJunction)
        Next
        Return -1
    End Function

#Region "Terminal Strip Structure"


    ''' <summary>
    ''' Returns the junction count shared by all terminals, -1 as soon as two terminals differ, and
    ''' 0 for a strip without terminals. E.g. counts 2,2,2 give 2; counts 2,3 give -1.
    ''' </summary>
    Public Function CurrentTerminalLevels() As Integer
        Dim CurrentResult As Integer = 0
        Dim IsFirst As Boolean = False
        For Each T As VeltaNoTerminal In Me.ChildrenTerminals.List
            Dim LocJunctionCount As Integer = T.Junctions.Count
            ' IsFirst is False only for the first terminal, which sets the reference count without
            ' any comparison.
            If Not LocJunctionCount = CurrentResult And IsFirst Then
                Return -1
            End If
            CurrentResult = T.Junctions.Count
            IsFirst = True
        Next
        Return CurrentResult
    End Function


    ''' <summary>
    ''' Creates the terminal directly under this strip, optionally based on a graphical junction.
    ''' </summary>
    Public Function CreateNewTerminal(Optional ByVal ReferenceJunctionWorkBlock As VeltaNoGraphicalTerminalJunction = Nothing) As VeltaNoTerminal

        Return New VeltaNoTerminal(Me, "Terminal", ReferenceJunctionWorkBlock, False, False, False, False)


    End Function

    Public Overrides Function MoveChild(ByVal Child As VeltaNoObject, ByVal ObjectAtRequestedPosition As VeltaNoObject, Optional ByVal RefreshUI As Boolean = True) As Boolean
        Dim MoveResult As Boolean = MyBase.MoveChild(Child, ObjectAtRequestedPosition, RefreshUI)
        ' With RefreshUI set, a successful move resets the cached values of every block linked to
        ' every junction of the strip. Callers that batch several moves, such as
        ' SortTerminalsByNet, pass False and raise ObjectChildrenChanged once at the end.
        If MoveResult And RefreshUI Then
            For Each Terminal As VeltaNoTerminal In Me.ChildrenTerminals.List
                For Each Junction As VeltaNoTerminalJunction In Terminal.Junctions.List
                    For Each Block As VeltaNoWorkBlock In Junction.LinkedWorkBlocks.List
                        Block.ResetCashedValues(True)
                    Next
                Next
            Next
        End If
        Return MoveResult
    End Function

    Public Overrides Function Paste(Optional ByVal WithOptions As Boolean = False, Optional ByVal InternalCopy As Boolean = False,
                                    Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing) As List(Of VeltaNoObject)
        ' Adds no behaviour of its own to the base paste.
        Return MyBase.Paste(WithOptions, InternalCopy, RaiseRefresh, GraphicalContext)

    End Function

    ''' <summary>
    ''' Moves the whole strip by cutting it to the session clipboard and pasting into the target
    ''' location, so the clipboard's previous content is lost. Nothing happens when the location is
    ''' Nothing or already holds the strip.
    ''' </summary>
    Public Overrides Sub Locate(SourceLocation As VeltaNoLocation)
        If SourceLocation Is Nothing Then Exit Sub
        If Me.LocatedIn(False) Is SourceLocation Then Exit Sub
        Session.ClipBoard.Clear()
        Me.Cut(False, False, False)
        SourceLocation.Paste(False, False, True, Nothing)
    End Sub

    Public Function MergeWithExistingTermialStrip(SourceLocation As VeltaNoLocation) As Boolean

        If SourceLocation Is Nothing Then Return False

        ' IDs are compared trimmed and upper-cased, so " x1 " matches "X1". The first strip in the
        ' location with a matching ID receives all of this strip's terminals through the
        ' clipboard, and the method returns True.
        Dim CurrentTerminalStripIDString As String = Me.WorkIDProperty.GetValue(Me, True).Trim.ToUpper()
        For Each TerminalStrip As VeltaNoTerminalStrip In SourceLocation.ChildrenTerminalStrips.List
            Dim LocalTerminalStripIDString As String = TerminalStrip.WorkIDProperty.GetValue(TerminalStrip, True).Trim.ToUpper
            If CurrentTerminalStripIDString = LocalTerminalStripIDString Then
                Session.ClipBoard.Clear()
                For Each T As VeltaNoTerminal In Me.ChildrenTerminals.List
                    T.Cut(False, True, False)
                Next
                TerminalStrip.Paste(True, False, True, Nothing)
                Return True
            End If
        Next

        Return False

    End Function

#End Region


#End Region


#Region "Initialisation Layout"
    ''' <summary>
    ''' Each step runs only when the root object reports that its data predates the given version:
    ''' older strips get their layout block, and the first layout block is later flagged as a system
    ''' object.
    ''' </summary>
    Public Overrides Sub Upgrade()
        MyBase.Upgrade()
        If Me.RootObject IsNot Nothing Then
            If Me.RootObject.ShouldUpgrade("1.2.48") Then
                Me.InitialiseLayout()
            End If
            If Me.RootObject.ShouldUpgrade("1.2.122") Then
                If ChildrenLayouts.Count > 0 Then
                    Dim LayoutBlock As VeltaNoLayoutBlock = TryCast(ChildrenLayouts.List(0), VeltaNoLayoutBlock)
                    If LayoutBlock IsNot Nothing Then
                        LayoutBlock.IsSystem = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates the strip's layout block when none exists; exceptions during creation are swallowed,
    ''' leaving the strip without one.
    ''' </summary>
    Private Sub InitialiseLayout()
        Dim OldParent As VeltaNoObject = Me.Parent(False)
        Try
            If Me.ChildrenLayouts.Count = 0 Then
                Dim TS As New VeltaNoLayoutBlock(Me, 100, 4000, "Layout block", True, False, False, Nothing, Nothing)
            End If

        Catch ex As Exception

        End Try
    End Sub
#End Region


#Region "Shared Functions (Eventually to Move to Session"


    ''' <summary>
    ''' Returns the strip associated with SourceTerminalStrip under the given root, creating it on
    ''' the first request through InitialiseNewTerminalStrip; later calls with the same pair return
    ''' that same strip. A Nothing root returns Nothing and records nothing.
    ''' </summary>
    Public Shared Function GetAssociatedTerminalStrip(ByVal ParentRootWorkObject As VeltaNoWorkObject, _
                                                      ByVal SourceTerminalStrip As VeltaNoTerminalStrip) As VeltaNoTerminalStrip
        If ParentRootWorkObject Is Nothing Then Return Nothing
        Dim AssociatedTerminalStrip As VeltaNoTerminalStrip = Nothing

        If Not VeltaNoTerminalStrip.TerminalStripAssociations.ContainsKey(ParentRootWorkObject) Then
            Dim NewAssociation As New Dictionary(Of VeltaNoTerminalStrip, VeltaNoTerminalStrip)
            VeltaNoTerminalStrip.TerminalStripAssociations.Add(ParentRootWorkObject, NewAssociation)
        End If
        Dim CurrentAssociation As Dictionary(Of VeltaNoTerminalStrip, VeltaNoTerminalStrip) = VeltaNoTerminalStrip.TerminalStripAssociations(ParentRootWorkObject)
        If CurrentAssociation.ContainsKey(SourceTerminalStrip) Then
            AssociatedTerminalStrip = CurrentAssociation(SourceTerminalStrip)
        Else
            Dim NewTerminalStrip As VeltaNoTerminalStrip = ParentRootWorkObject.InitialiseNewTerminalStrip(Nothing)
            CurrentAssociation.Add(SourceTerminalStrip, NewTerminalStrip)
            AssociatedTerminalStrip = NewTerminalStrip
        End If

        Return AssociatedTerminalStrip

    End Function


    ''' <summary>
    ''' Stacks the junctions of two or more terminals of this strip into one new terminal placed at
    ''' the first terminal's position; fewer than two terminals, or any terminal from another strip,
    ''' makes it return without changes.
    ''' </summary>
    Public Sub MergeTerminals(ByVal TerminalsToMerge As VeltaNoDictionary)

        If TerminalsToMerge.Count < 2 Then
            Exit Sub
        End If

        For Each SourceTerminal As VeltaNoTerminal In TerminalsToMerge.List
            If Not SourceTerminal.ParentTerminalStrip Is Me Then
                Exit Sub
            End If
        Next

        Dim StartingTerminal As VeltaNoTerminal = TerminalsToMerge.List(0)

        Dim DestinationCreatedTerminal As VeltaNoTerminal = VeltaNoWorkObject.CreateNewWorkObject(Me, "Terminal", Nothing, True)


        Me.MoveChild(DestinationCreatedTerminal, StartingTerminal, True)


        For I As Integer = 0 To TerminalsToMerge.Count - 1
            Dim CurrentTerminal As VeltaNoTerminal = TerminalsToMerge.List(I)
            ' Junctions are taken from last to first so the indexes still to be visited stay valid
            ' if cutting removes a junction from the list. StackingOperationInProcess is set only
            ' around each paste.
            For IJ As Integer = CurrentTerminal.Junctions.Count - 1 To 0 Step -1
                Dim Jx As VeltaNoTerminalJunction = CurrentTerminal.Junctions.List(IJ)
                Jx.Cut(False, False, False)
                VeltaNoTerminalJunction.StackingOperationInProcess = True
                DestinationCreatedTerminal.Paste(False, False, True, Nothing)
                VeltaNoTerminalJunction.StackingOperationInProcess = False
            Next
        Next

    End Sub
    ''' <summary>
    ''' Rebuilds the selected single-level terminals into new terminals with Levels junctions each,
    ''' moves the new terminals to where the selection ended and returns them. Any failed check
    ''' shows a message and returns Nothing; a supplied progress process advances once per placement
    ''' step.
    ''' </summary>
    Public Function GroupStackTerminals(ByVal TerminalsToStack As VeltaNoDictionary, _
                                        ByVal Levels As Integer, _
                                        ByVal StackingMethod As TerminalStackingMethods, _
                                        Optional ByVal ThreadingProcess As VeltaNoGroupStackThreadingProcess = Nothing) As VeltaNoDictionary
        '*******************************************************
        'Check if the constraint of the grouped stacked process
        ' are respected or not (@ only terminals selected)
        '*******************************************************
        If Levels < 2 Then
            Session.ShowMessage("Number of levels must be greater than 1.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End If
        For Each Obj As VeltaNoBaseObject In TerminalsToStack.List
            Dim Ter As VeltaNoTerminal = TryCast(Obj, VeltaNoTerminal)
            If Ter Is Nothing Then
                Session.ShowMessage("Only terminals should be selected when attempting a group stack operation.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return Nothing
            End If
            If Not Ter.Junctions.Count = 1 Then
                Session.ShowMessage("Only single level terminals should be selected when attempting a group stack operation.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return Nothing
            End If
            If Not Ter.ParentTerminalStrip Is Me Then
                Session.ShowMessage("Only terminals that belong to the same terminal strip can be group stacked.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return Nothing
            End If
        Next
        '**********************************************************************
        ' Get the all the Terminals that should be pasted after the last
        ' terminal in value terminal selection
        '**********************************************************************
        Dim SuyccessorTerminals As New VeltaNoDictionary
        ' The anchor is the child that follows the last selected terminal in the strip; if that
        ' terminal is the last child, the anchor stays Nothing.
        Dim IndexOfTerminalToPaste As Integer = Me.Children.List.IndexOf(TerminalsToStack.List(TerminalsToStack.Count - 1))
        Dim PasteDestinationObject As VeltaNoObject = Nothing
        If IndexOfTerminalToPaste < Me.Children.Count - 1 Then
            PasteDestinationObject = Me.Children.List(IndexOfTerminalToPaste + 1)
        End If
        '***********************************************************************************
        'Proceed with the grouped stacking procedure
        ' If the operation is "sequential" is just a one to one cut and paste operation.
        ' If the operation is "alternate", all terminals should be pased
        '*********************************************************************************
        Dim SourceCreatedTerminal As VeltaNoTerminal = Nothing
        Select Case StackingMethod
            Case VeltaNoTerminalStrip.TerminalStackingMethods.Sequential
                Dim LastIndexProcessed As Integer = 0
                Dim CurrentCreatedTerminal As VeltaNoTerminal = Nothing
                Dim CreatedTerminalCount As Integer = 0
                For Each SourceTerminal As VeltaNoTerminal In TerminalsToStack.List
                    ' Sequential method: consecutive terminals fill one new terminal before the
                    ' next is started. E.g. 5 terminals with Levels 2 give new terminals holding
                    ' S1,S2 / S3,S4 / S5.
                    If CreatedTerminalCount Mod Levels = 0 Then
                        CurrentCreatedTerminal = VeltaNoWorkObject.CreateNewWorkObject(Me, "Terminal", Nothing, True)
                    End If
                    Session.ClipBoard.Clear()
                    Dim sourceJx As VeltaNoTerminalJunction = SourceTerminal.Junctions.List(0)
                    sourceJx.Cut(True, True, False)
                    '-------------------------------------------------------------------
                    VeltaNoTerminalJunction.StackingOperationInProcess = True
                    '-------------------------------------------------------------------
                    CurrentCreatedTerminal.Paste(True, False, True, Nothing)
                    '-------------------------------------------------------------------
                    VeltaNoTerminalJunction.StackingOperationInProcess = False
                    '-------------------------------------------------------------------
                    ' Add the newly created terminals to the terminal list
                    '-------------------------------------------------------------------
                    SuyccessorTerminals.Add(CurrentCreatedTerminal, "")
                    CreatedTerminalCount += 1
                    If Not ThreadingProcess Is Nothing Then
                        ThreadingProcess.CurrentProgressValue = ThreadingProcess.CurrentProgressValue + 1
                    End If
                    SourceCreatedTerminal = CurrentCreatedTerminal
                Next



            Case Else
                ' Alternate method: MaxLoop = ceiling(count / Levels) destinations are filled one
                ' level at a time, so source k goes to destination k mod MaxLoop at level k \
                ' MaxLoop. E.g. 5 terminals, Levels 2: MaxLoop 3, level 0 takes S1,S2,S3, level 1
                ' takes S4,S5, and destination 3 gets a new empty junction.
                Dim MaxLoop As Integer = Math.Ceiling(TerminalsToStack.Count / Levels)
                Dim CurrentCheckSourceTerminalListIndex As Integer = 0
                '...for each level
                For LevelIndex As Integer = 0 To Levels - 1 Step 1
                    Dim NewTerminalIndex As Integer = 0
                    '...create terminals
                    For TerminalIndex As Integer = 0 To MaxLoop - 1 Step 1

                        Dim DestinationTerminal As VeltaNoTerminal = Nothing

                        ' Destinations are created during the first level and reused on later
                        ' levels by their position in SuyccessorTerminals.
                        If SuyccessorTerminals.Count - 1 < NewTerminalIndex Then
                            DestinationTerminal = VeltaNoWorkObject.CreateNewWorkObject(Me, "Terminal", Nothing, True)

                            SuyccessorTerminals.Add(DestinationTerminal, "")
                        End If
                        DestinationTerminal = SuyccessorTerminals.List(NewTerminalIndex)
                        '-------------------------------------------------------------------
                        Dim SourceTerminal As VeltaNoTerminal = Nothing
                        '-------------------------------------------------------------------
                        If CurrentCheckSourceTerminalListIndex < TerminalsToStack.Count Then
                            SourceTerminal = TerminalsToStack.List(CurrentCheckSourceTerminalListIndex)
                            Dim Jx As VeltaNoTerminalJunction = SourceTerminal.Junctions.List(0)
                            Jx.Cut(True, True, False)
                            '-------------------------------------------------------------------
                            VeltaNoTerminalJunction.StackingOperationInProcess = True
                            '-------------------------------------------------------------------
                            DestinationTerminal.Paste(True, False, True, Nothing)
                            '-------------------------------------------------------------------
                            VeltaNoTerminalJunction.StackingOperationInProcess = False
                            '-------------------------------------------------------------------
                        Else

                            ' Once the sources run out, empty junctions are created so each
                            ' destination still gains a junction at this level.
                            VeltaNoWorkObject.CreateNewWorkObject(DestinationTerminal, "Terminal junction", Nothing, False)

                        End If
                        NewTerminalIndex += 1
                        CurrentCheckSourceTerminalListIndex += 1
                        If Not ThreadingProcess Is Nothing Then
                            ThreadingProcess.CurrentProgressValue = ThreadingProcess.CurrentProgressValue + 1
                        End If
                        SourceCreatedTerminal = DestinationTerminal
                    Next

                Next
        End Select
        '*************************************************
        ' Create leftOver junctions for any extra level
        '*************************************************
        For TerminalLevel As Integer = SourceCreatedTerminal.Junctions.Count To Levels - 1
            ' Only the last destination used is topped up with empty junctions up to Levels; in
            ' the sequential example above it receives one extra junction beside S5.
            VeltaNoWorkObject.CreateNewWorkObject(SourceCreatedTerminal, "Terminal junction", Nothing, False)
        Next
        '*********************************************
        ' Proceed to move the Terminals after the last
        ' stacked terminal  to the end of the terminal
        ' strip queue
        '********************************************************
        For Each SuyccessorTerminal As VeltaNoTerminal In SuyccessorTerminals.List

            ' Each new terminal is moved to the anchor's position in turn; with a Nothing anchor,
            ' the placement is whatever MoveChild does for Nothing.
            Me.MoveChild(SuyccessorTerminal, PasteDestinationObject, True)
        Next
        Return SuyccessorTerminals

    End Function

#End Region

#Region "Standard Overriden Functions"

    ''' <summary>
    ''' Chooses where a pasted strip should also land: under the topmost location of a located
    ''' layout block, or under this strip's own location when pasting on a sheet of the same root;
    ''' other targets follow the base rule.
    ''' </summary>
    Public Overrides Function GetSecondaryPasteParent(ByVal PrimaryPasteParent As VeltaNoObject) As VeltaNoObject
        Dim PrimaryPasteParentAsLayoutBlock As VeltaNoLayoutBlock = TryCast(PrimaryPasteParent, VeltaNoLayoutBlock)
        Dim PrimaryPasteParentAsSheet As VeltaNoSheet = TryCast(PrimaryPasteParent, VeltaNoSheet)
        Select Case True
            Case PrimaryPasteParentAsLayoutBlock IsNot Nothing AndAlso PrimaryPasteParentAsLayoutBlock.LocatedIn(False) IsNot Nothing
                Return PrimaryPasteParentAsLayoutBlock.LocatedIn(False).TopMostLocation
            Case PrimaryPasteParentAsSheet IsNot Nothing AndAlso Me.LocatedIn(False) IsNot Nothing AndAlso Me.LocatedIn(False).RootWorkObject Is PrimaryPasteParentAsSheet.RootWorkObject
                'For Copy / Cut / Paste operation, we paste inside the right location under terminal strip objects
                Return Me.LocatedIn(False)
            Case Else
                Return MyBase.GetSecondaryPasteParent(PrimaryPasteParent)
        End Select
    End Function

    Public Overrides Function ReplaceChildWithCatalogueItem(ByVal Child As VeltaNoWorkObject, ByVal CatalogueItem As VeltaNoWorkObject, _
                                                            Optional ByVal MappedObjects As Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject) = Nothing, _
                                                            Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ForSaveInContext As Boolean = False) As VeltaNoWorkObject
        Dim VetoReplace As Boolean = False
        ' Checks run only for normal replacements. A terminal cannot be replaced by a
        ' non-terminal (silently) or by a terminal with fewer levels (with a message). A veto
        ' returns Nothing, and the base is called with the caller's ForSaveInContext.
        If Not ForSaveInContext Then
            Dim ChildAsTerminal As VeltaNoTerminal = TryCast(Child, VeltaNoTerminal)
            If Not ChildAsTerminal Is Nothing Then
                Dim CatAsTerminal As VeltaNoTerminal = TryCast(CatalogueItem, VeltaNoTerminal)
                If CatAsTerminal Is Nothing Then
                    VetoReplace = True
                Else
                    ' E.g. replacing a 3-level terminal with a 2-level catalogue terminal is
                    ' refused, while a 3- or 4-level one is accepted.
                    If CatAsTerminal.Junctions.Count < ChildAsTerminal.Junctions.Count Then
                        VetoReplace = True
                        Session.ShowMessage("The terminal part you selected does not have enough levels.  You must select a terminal with at least <b>" & ChildAsTerminal.Junctions.Count.ToString & "</b> levels.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                End If
            End If
        End If

        If Not VetoReplace Then
            Return MyBase.ReplaceChildWithCatalogueItem(Child, CatalogueItem, MappedObjects, RaiseRefresh, ForSaveInContext)
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "Net Based functions"

    ''' <summary>
    ''' Gives a terminal of its own to each junction placed directly under the strip that needs one,
    ''' by cutting the junction into a newly created terminal.
    ''' </summary>
    Public Sub EnsureMinimalTerminalPresence()
        '**************************************
        'Gets all nets going through
        '**************************************
        Dim AdditionalTerminalJunctions As New VeltaNoDictionary
        Dim NetsGoingThrough As VeltaNoDictionary = Me.GetAllNetsGoingThrough


        For Each TJunction As VeltaNoTerminalJunction In Me.ChildrenJunctions.List
            Dim JunctionEquipotential As VeltaNoEquipotential = TJunction.GetEquipotential
            Dim AllNonDBO As Boolean = True
            ' AllNonDBO ends False when any navigation object is a graphical terminal junction
            ' that is not a distribution block junction.
            For Each C As VeltaNoGraphicalElement In TJunction.NavigationObjects.List
                Dim AsTerminalJunction As VeltaNoGraphicalTerminalJunction = TryCast(C, VeltaNoGraphicalTerminalJunction)
                If AsTerminalJunction IsNot Nothing AndAlso Not AsTerminalJunction.DistributionBlockJunction Then
                    AllNonDBO = False
                    Exit For
                End If
            Next
            ' A junction is selected if it has such a representation, is not flow-through, or
            ' carries a net that no terminal-held junction carries; the first matching case adds
            ' it once.
            Select Case True
                Case Not AllNonDBO
                    AdditionalTerminalJunctions.Add(TJunction, "")
                Case Not TJunction.FlowThrough
                    AdditionalTerminalJunctions.Add(TJunction, "")
                Case (JunctionEquipotential IsNot Nothing) AndAlso Not NetsGoingThrough.ContainsKey(JunctionEquipotential.ID)
                    AdditionalTerminalJunctions.Add(TJunction, "")
            End Select
        Next

        ' The shared flag stays raised across the whole cut-and-paste loop and is lowered after
        ' it.
        VeltaNoTerminalStrip.JunctionCopyRequestByVeltaNoProcess = True

        For Each JunctionToCopy As VeltaNoTerminalJunction In AdditionalTerminalJunctions.List

            Dim CreatedTerminal As New VeltaNoTerminal(Me, "Terminal", Nothing, False, False, False, True)


            If Not CreatedTerminal Is Nothing Then
                JunctionToCopy.Cut(True, False, False)
                CreatedTerminal.Paste(False, False, True, Nothing)
            End If

        Next

        VeltaNoTerminalStrip.JunctionCopyRequestByVeltaNoProcess = False

    End Sub

    ''' <summary>
    ''' Collects the nets of junctions held by terminals only, keyed by equipotential.
    ''' </summary>
    Private Function GetAllNetsGoingThrough() As VeltaNoDictionary
        Dim LocList As New VeltaNoDictionary
        For Each Terminal As VeltaNoTerminal In Me.ChildrenTerminals.List
            For Each J As VeltaNoTerminalJunction In Terminal.Junctions.List
                Dim JEquipotential As VeltaNoEquipotential = J.GetEquipotential
                If JEquipotential IsNot Nothing Then LocList.Add(JEquipotential, "")
            Next
        Next
        Return LocList
    End Function


#End Region

#Region "Sorting Functions"

    ''' <summary>
    ''' Sorts single-level terminals by the comma-joined labels of their first junction's nets, e.g.
    ''' "W1,W2"; if building the keys fails, a message is shown and nothing moves.
    ''' </summary>
    Public Sub SortTerminalsByNet(ByVal SelectedTerminals As VeltaNoDictionary)
        If Not AreSelectedObjectsChildrenTerminals(SelectedTerminals, True) Then Exit Sub
        Dim SortedTer As New VeltaNoSortedDictionary
        Try
            For Each T As VeltaNoTerminal In SelectedTerminals.List
                Dim CurrentTotalSort As String = ""
                Dim LocSourceJunction As VeltaNoTerminalJunction = T.Junctions.List(0)
                Dim ContentWires As List(Of VeltaNoObject) = LocSourceJunction.GetNets
                For Each Net As VeltaNoEquipotential In ContentWires
                    If CurrentTotalSort <> "" Then CurrentTotalSort &= ","
                    CurrentTotalSort &= Net.DisplayedLabel(False)
                Next
                SortedTer.Add(CurrentTotalSort, T)
            Next
        Catch ex As Exception
            Session.ShowMessage("An error occured trying to sort terminals.  The operation was cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End Try
        ' Two passes over the keys in reverse order, each terminal moved to the position of the
        ' previously moved one starting from the first selected terminal: first terminals whose
        ' junction is not a distribution block junction, then those whose junction is.
        Dim Forth As Boolean = True
        Dim SortedChildren As List(Of VeltaNoBaseObject) = SortedTer.List
        SortedChildren.Reverse()
        Dim LastChildMove As VeltaNoTerminal = SelectedTerminals.List(0)
        Do
            For Each T As VeltaNoTerminal In SortedChildren
                Dim J As VeltaNoTerminalJunction = T.Junctions.List(0)
                Select Case True
                    Case Forth AndAlso Not J.IsDistributionBlockJunction
                        ' RefreshUI is False for each move; the single ObjectChildrenChanged at
                        ' the end refreshes the strip.
                        Me.MoveChild(T, LastChildMove, False)
                        LastChildMove = T
                    Case Not Forth AndAlso J.IsDistributionBlockJunction
                        Me.MoveChild(T, LastChildMove, False)
                        LastChildMove = T
                End Select
            Next
            If Forth Then
                Forth = Not Forth
            Else
                Exit Do
            End If
        Loop
        Me.RaiseEvent_ObjectChildrenChanged()
    End Sub

    ''' <summary>
    ''' Groups the selected terminals' junctions by equipotential and bridges each group as a chain:
    ''' J1 with J2, J2 with J3, and so on. Junctions without an equipotential are left unbridged.
    ''' </summary>
    Public Sub BridgeTerminalWithSameNet(ByVal SelectedObjects As VeltaNoDictionary)
        If Not AreSelectedObjectsChildrenTerminals(SelectedObjects, True) Then Exit Sub
        Dim SortedTerminals As New Dictionary(Of VeltaNoEquipotential, VeltaNoDictionary)
        For Each T As VeltaNoTerminal In SelectedObjects.List
            For Each TJ As VeltaNoTerminalJunction In T.Junctions.List
                Dim JunctionEquipotential As VeltaNoEquipotential = TJ.GetEquipotential
                If JunctionEquipotential IsNot Nothing Then
                    If Not SortedTerminals.ContainsKey(JunctionEquipotential) Then
                        SortedTerminals.Add(JunctionEquipotential, New VeltaNoDictionary)
                    End If
                    SortedTerminals(JunctionEquipotential).Add(TJ, "")
                End If
            Next
        Next
        For Each Entr As KeyValuePair(Of VeltaNoEquipotential, VeltaNoDictionary) In SortedTerminals
            Dim PreviousTerminalJunction As VeltaNoTerminalJunction = Nothing
            For Each J As VeltaNoTerminalJunction In Entr.Value.List
                If PreviousTerminalJunction Is Nothing Then
                    PreviousTerminalJunction = J
                Else
                    PreviousTerminalJunction.BridgeWithJunction(J)
                    PreviousTerminalJunction = J
                End If
            Next
        Next
        ' The ribbon is reapplied only when a UI is active.
        If Session.ActiveUI Is Nothing Then Exit Sub
        Session.ActiveUI.SetRibbon()
    End Sub


    ''' <summary>
    ''' Accepts a selection only if every item is a single-level terminal of this strip; the first
    ''' failing item shows its message and returns False, and an empty selection passes. The
    ''' flow-through check applies only when AllowNoneFlowThrough is False, which none of the calls
    ''' in this class pass.
    ''' </summary>
    Private Function AreSelectedObjectsChildrenTerminals(ByVal SelectedObjects As VeltaNoDictionary, _
                                                         Optional ByVal AllowNoneFlowThrough As Boolean = True) As Boolean
        For Each SelO As VeltaNoBaseObject In SelectedObjects.List
            Dim SelOAsT As VeltaNoTerminal = TryCast(SelO, VeltaNoTerminal)
            Select Case True
                Case SelOAsT Is Nothing
                    Session.ShowMessage("All selected elements must be single level terminals.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return False
                Case Not SelOAsT.ParentTerminalStrip Is Me
                    Session.ShowMessage("All selected terminals must belong to the same terminal strip.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return False
                Case Not SelOAsT.Junctions.Count = 1
                    Session.ShowMessage("All selected elements must be single level terminals.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return False
                Case Else
                    Dim SelOFirstJunction As VeltaNoTerminalJunction = SelOAsT.Junctions.List(0)
                    If Not SelOFirstJunction.FlowThrough And Not AllowNoneFlowThrough Then
                        Session.ShowMessage("All selected terminals must be 'flow through' terminals.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return False
                    End If
            End Select
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds one key per terminal from the text GetConnectedTo leaves in CurrentTotalSort for the
    ''' chosen side, joined with "/", then applies the sorted order through SetChildrenOrder. An
    ''' exception while building keys is ignored and the terminals keyed so far are ordered.
    ''' </summary>
    Public Sub SortTerminalsByConnectedComponent(ByVal SelectedTerminals As VeltaNoDictionary, Side As Sides)
        If Not AreSelectedObjectsChildrenTerminals(SelectedTerminals, True) Then Exit Sub
        Dim SortedTer As New VeltaNoSortedDictionary
        Try
            For Each T As VeltaNoTerminal In SelectedTerminals.List
                Dim CurrentTotalSort As String = ""
                Dim J As VeltaNoTerminalJunction = T.Junctions.List(0)
                J.GetConnectedTo(Side, CurrentTotalSort, "/")
                SortedTer.Add(CurrentTotalSort, T)
            Next
        Catch ex As Exception
        End Try
        Dim FirstTerminal As VeltaNoTerminal = SelectedTerminals.List(0)
        Dim SortedChildren As New VeltaNoDictionary(SortedTer.List)

        Me.SetChildrenOrder(SortedChildren)
        Me.RaiseEvent_ObjectChildrenChanged()
    End Sub

#End Region

#Region "Port Extraction Functions"

    ''' <summary>
    ''' Returns the ports of sub junctions whose through-connections reach any port of the group by
    ''' ID; each junction port is added at most once. An empty or Nothing group gives an empty
    ''' result.
    ''' </summary>
    Public Function GetJunctionPortsByConnectedPortGroup(ByVal ConnectedPortGroup As VeltaNoDictionary) As VeltaNoDictionary
        Dim ResultPorts As New VeltaNoDictionary
        If ConnectedPortGroup Is Nothing OrElse ConnectedPortGroup.Count = 0 Then Return ResultPorts
        For Each TJ As VeltaNoTerminalJunction In Me.AllSubJunctions.List
            For Each JP As VeltaNoConnectionPort In TJ.ConnectionPorts.List
                Dim JPConnectedIDs As VeltaNoDictionary = JP.ConnectedThroughConnections(True, False)
                If JPConnectedIDs.Count > 0 Then
                    For Each P As VeltaNoConnectionPort In ConnectedPortGroup.List
                        If JPConnectedIDs.ContainsKey(P.ID) Then
                            ResultPorts.Add(JP, "")
                            Exit For
                        End If
                    Next

                End If
            Next

        Next
        Return ResultPorts
    End Function

#End Region

#Region "Cashed Bridge Families"

    ''' <summary>
    ''' Returns Nothing when the junction has no cached family.
    ''' </summary>
    Public Function GetCashedBridgeFamily(ByVal SourceJunction As VeltaNoTerminalJunction) As VeltaNoBridgeFamily
        Dim AssociatedBridgeFamily As VeltaNoBridgeFamily = Nothing
        If Me.CashedBridgeFamilies.ContainsKey(SourceJunction) Then
            AssociatedBridgeFamily = Me.CashedBridgeFamilies(SourceJunction)
        End If
        Return AssociatedBridgeFamily
    End Function

    ''' <summary>
    ''' Points every junction of the family at it, replacing any family previously cached for that
    ''' junction.
    ''' </summary>
    Public Sub CashBridgeFamily(ByVal SourceBridgeFamily As VeltaNoBridgeFamily)
        For Each J As VeltaNoTerminalJunction In SourceBridgeFamily.List
            If Me.CashedBridgeFamilies.ContainsKey(J) Then Me.CashedBridgeFamilies.Remove(J)
            Me.CashedBridgeFamilies.Add(J, SourceBridgeFamily)
        Next
    End Sub

#End Region


#Region "Standard Functions Overrides"

    ''' <summary>
    ''' Adds no behaviour of its own to the base notification.
    ''' </summary>
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As System.Collections.Generic.List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
    End Sub

    ''' <summary>
    ''' Clears the work ID of each junction whose ID exists and is not frozen, then renumbers them,
    ''' so no unfrozen junction still carries its old ID while renumbering runs. Any exception is
    ''' swallowed and ends the process, which can leave some IDs blank.
    ''' </summary>
    Public Overrides Sub RenumberStructure(Optional ByVal RenumberStageName As String = Nothing)
        Try
            Dim AllJunctionsToRenumber As New VeltaNoDictionary
            For Each J As VeltaNoTerminalJunction In Me.AllSubJunctions.List
                If Not J.WorkIDProperty Is Nothing AndAlso Not J.WorkIDFrozen Then
                    J.WorkIDProperty.SetValue(J, "", False, False)
                    AllJunctionsToRenumber.Add(J, "")
                End If
            Next
            For Each J As VeltaNoTerminalJunction In AllJunctionsToRenumber.List
                J.Renumber(Nothing, Nothing)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Renumbers the strip through the base, then its junctions, returning the base result.
    ''' </summary>
    Public Overrides Function Renumber(Optional ReferenceObject As VeltaNoWorkObject = Nothing, _
                                       Optional CurrentNumberingFormat As VeltaNoNumberingFormat = Nothing) As String
        Dim R As String = MyBase.Renumber(ReferenceObject, CurrentNumberingFormat)
        Me.RenumberStructure(Nothing)
        Return R
    End Function

    ''' <summary>
    ''' Returns the first graphical terminal junction among linked blocks, in AllSubJunctions order,
    ''' or Nothing.
    ''' </summary>
    Private Function GetFirstJunctionRepresentation() As VeltaNoGraphicalTerminalJunction
        For Each J As VeltaNoTerminalJunction In Me.AllSubJunctions.List
            For Each W As VeltaNoWorkBlock In J.LinkedWorkBlocks.List
                Dim Gtj As VeltaNoGraphicalTerminalJunction = TryCast(W, VeltaNoGraphicalTerminalJunction)
                If Gtj IsNot Nothing Then Return Gtj
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Enabling naming applies the initial column layouts for both views and renumbers. Disabling
    ''' writes back the layout the getter returns; with numbering now off CanRenumberTerminals is
    ''' False, so both the read and the write use the class setting.
    ''' </summary>
    Private Sub SetTerminalNaming(ByVal Allow As Boolean)
        Select Case Allow
            Case True
                Me.SetTreeViewColumnOrderAndDisplay("Single level view", Me.cstSingleLevelViewInitialDisplayColumns)
                Me.SetTreeViewColumnOrderAndDisplay("Terminal junctions", Me.cstTerminalJunctionsViewInitialDisplayColumns)
                Me.RenumberStructure(Nothing)
            Case False
                Dim DefaultTreeViewColumnOrderAndDisplay As String = Me.GetTreeViewColumnOrderAndDisplay("Single level view")
                Me.SetTreeViewColumnOrderAndDisplay("Single level view", DefaultTreeViewColumnOrderAndDisplay)
        End Select
    End Sub

    ''' <summary>
    ''' Returns the class layout for the view unless renumbering is allowed and the per-object
    ''' setting holds non-blank text, in which case the view's entry comes from that setting. An
    ''' empty view name goes to the base.
    ''' </summary>
    Public Overrides Function GetTreeViewColumnOrderAndDisplay(ByVal ExplorerQueryName As String) As String
        If ExplorerQueryName = "" Then Return MyBase.GetTreeViewColumnOrderAndDisplay(ExplorerQueryName)
        Dim LocResult As String = Me.Class.GetTreeViewColumnOrderAndDisplay(ExplorerQueryName)
        If Me.CanRenumberTerminals Then
            Dim LocTreeViewOrderSetting As VeltaNoSetting = Me.GetSettingByName("TreeViewColumnOrderAndDisplay")
            If LocTreeViewOrderSetting IsNot Nothing AndAlso LocTreeViewOrderSetting.Value(True).Trim <> "" Then
                LocResult = VeltaNoObject.GenericGetTreeViewColumnOrderAndDisplay(LocTreeViewOrderSetting.Value(True), ExplorerQueryName)
            End If
        End If
        Return LocResult
    End Function

    ''' <summary>
    ''' When renumbering is allowed, layouts are stored in the object's own setting, created on
    ''' first write; otherwise, or if the setting cannot be created, they go to the class.
    ''' </summary>
    Public Overrides Sub SetTreeViewColumnOrderAndDisplay(ByVal ExplorerQueryName As String, ByVal Value As String)
        If ExplorerQueryName = "" Then
            Me.Class.SetTreeViewColumnOrderAndDisplay(ExplorerQueryName, Value)
        Else
            If Me.CanRenumberTerminals Then
                Dim LocTreeViewOrderSetting As VeltaNoSetting = Me.GetSettingByName("TreeViewColumnOrderAndDisplay")
                If LocTreeViewOrderSetting Is Nothing Then
                    LocTreeViewOrderSetting = Me.AddSetting("TreeViewColumnOrderAndDisplay", VeltaNoSetting.Types.Text, "", False, False, False, False)
                End If
                If LocTreeViewOrderSetting IsNot Nothing Then
                    VeltaNoObject.GenericSetTreeViewColumnOrderAndDisplay(LocTreeViewOrderSetting, ExplorerQueryName, Value)
                    Exit Sub
                End If

            End If
            Me.Class.SetTreeViewColumnOrderAndDisplay(ExplorerQueryName, Value)
        End If

    End Sub

#End Region

#Region " *** Ports Managements Functions *** "

    ''' <summary>
    ''' True when any sub junction's stored connection on either side equals the port's ID.
    ''' </summary>
    Public Function IsPortStoredConnected(ByVal Port As VeltaNoConnectionPort) As Boolean
        For Each TerminalJunction As VeltaNoTerminalJunction In Me.AllSubJunctions.List
            Select Case True
                Case (TerminalJunction.GetStoredConnectedTo(Sides.A) = Port.ID)
                    Return True
                Case (TerminalJunction.GetStoredConnectedTo(Sides.B) = Port.ID)
                    Return True
            End Select
        Next
        Return False
    End Function


    ''' <summary>
    ''' Skips junctions placed directly under the strip; for the rest, both sides are checked and
    ''' the port of the side whose connections include the given port is returned.
    ''' </summary>
    Public Function GetJunctionPortConnectedTo(ByVal ConnectedConnectionPort As VeltaNoConnectionPort) As VeltaNoConnectionPort
        If ConnectedConnectionPort Is Nothing Then Return Nothing
        For Each PortJunction As VeltaNoTerminalJunction In Me.AllSubJunctions.List
            If PortJunction.Parent(False) Is PortJunction.ParentTerminalStrip Then Continue For
            ' The loop visits every Sides value from A through B.
            For Side As Sides = Sides.A To Sides.B
                Dim ConnectedToObjects As List(Of VeltaNoObject) = PortJunction.GetConnectedTo(Side, "", vbCrLf)
                If ConnectedToObjects.Contains(ConnectedConnectionPort) Then Return PortJunction.GetSidePort(Side)
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a junction side of this strip connected to a port that sits on the source port's strip
    ''' and shares its net; with SkipFirst set, the first such match is passed over and the next one
    ''' returned. Returns Nothing when the source port is not on a junction of a strip.
    ''' </summary>
    Public Function GetJunctionPortConnectedToOtherTerminalStrip(ByVal SourceConnectedPort As VeltaNoConnectionPort, ByVal SkipFirst As Boolean) As VeltaNoConnectionPort
        If SourceConnectedPort.ParentTerminalJunction Is Nothing OrElse _
            SourceConnectedPort.ParentTerminalJunction.ParentTerminalStrip Is Nothing Then Return Nothing
        Dim SourceParentTerminalStrip As VeltaNoTerminalStrip = SourceConnectedPort.ParentTerminalJunction.ParentTerminalStrip
        Dim SourceNet As VeltaNoEquipotential = SourceConnectedPort.ConnectedNet()
        Dim SkipFirstResult As Boolean = SkipFirst
        For Each Terminal As VeltaNoTerminal In Me.ChildrenTerminals.List
            For Each TerminalJunction As VeltaNoTerminalJunction In Terminal.Junctions.List
                Dim ConnectedToObjects As List(Of VeltaNoObject)
                For Side As Sides = Sides.A To Sides.B
                    ConnectedToObjects = TerminalJunction.GetConnectedTo(Side, "", vbCrLf)
                    ' Every connected object is cast to VeltaNoConnectionPort; an object of
                    ' another type throws InvalidCastException.
                    For Each CPort As VeltaNoConnectionPort In ConnectedToObjects
                        If CPort.ParentTerminalJunction IsNot Nothing AndAlso _
                            CPort.ParentTerminalJunction.ParentTerminalStrip IsNot Nothing Then
                            If CPort.ParentTerminalJunction.ParentTerminalStrip Is SourceParentTerminalStrip Then
                                If CPort.ConnectedNet() Is SourceNet Then
                                    If Not SkipFirstResult Then
                                        Return TerminalJunction.GetSidePort(Side)
                                    Else
                                        SkipFirstResult = False
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next

            Next
        Next
        Return Nothing
    End Function

#End Region


#Region "Assign From Catalogue Functions"

    '***************************************************
    'Replace Ports Based On OLD and New Object
    '***************************************************
    Public Sub ReplaceStoredConnectivityInfoAfterAssignFromCatalogue(ByVal MappedObjects As Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject))
        ' Each sub junction rewrites its stored connectivity using the old-to-new object map.
        For Each J As VeltaNoTerminalJunction In Me.AllSubJunctions.List
            J.ReplaceConnectivityInformation(MappedObjects)
        Next
    End Sub

#End Region


    ''' <summary>
    ''' Keeps the strip's sub ports that appear as keys in the root work object's wire list by
    ''' connected ports.
    ''' </summary>
    Public Overrides Function GetPertinentHarnessRepresentedPorts() As VeltaNoDictionary
        Dim LocHarnessPorts As New VeltaNoDictionary
        For Each P As VeltaNoConnectionPort In Me.AllSubPorts(Nothing).List
            If Me.RootWorkObject.WireListByConnectedPorts.ContainsKey(P) Then
                LocHarnessPorts.Add(P, "")
            End If
        Next
        Return LocHarnessPorts
    End Function

    ''' <summary>
    ''' Any value other than A maps to A.
    ''' </summary>
    Public Shared Function GetOtherTerminalStripSide(ByVal Side As VeltaNoTerminalStrip.Sides) As Sides
        Select Case Side
            Case Sides.A
                Return Sides.B
            Case Else
                Return Sides.A
        End Select
    End Function

#Region "Raising Events"
    'When a terminal strip property gets changed, the related terminal junctions
    'should be considered as potentially affected
    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        ' After the base notification, reacts by property name; names not listed here trigger
        ' nothing more.
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
        Dim LocVeltaNoProperty As VeltaNoProperty = TryCast(ValueHolder, VeltaNoProperty)
        If LocVeltaNoProperty IsNot Nothing Then
            Select Case LocVeltaNoProperty.Name
                Case "Side A label", "Side B label", "Invert sides"
                    Me.ResetCashedValues(True)
                    Me.RaiseEvent_ObjectChildrenChanged()
                    Session.RefreshGUIs()
                ' Changing these is refused while the strip has terminals: the message is filled
                ' with the property name and the last user action is cancelled. With no terminals
                ' the change stands and caches are reset.
                Case "Junction numbering method", "Levels"
                    If Me.ChildrenTerminals.Count > 0 Then
                        Session.Prompts.Variables.Clear()
                        Session.Prompts.Variables.Add("PropertyName", LocVeltaNoProperty.Name)
                        Session.ShowMessage(Session.Messages.GetMessage("VeltaNoTerminalStrip_RaiseEvent_ObjectValueChanged"))
                        Session.CancelLastUserAction()
                    Else
                        Me.ResetCashedValues(True)
                        Session.RefreshGUIs()
                    End If

                ' Also reapplies the ribbon so the toggle states match the new values, when a UI
                ' is active.
                Case "Filter by locations", "Show unresolved connectivity info", "Show '(N/C)' for not connected"
                    Me.ResetCashedValues(True)
                    Me.RaiseEvent_ObjectChildrenChanged()
                    If Session.ActiveUI IsNot Nothing Then
                        Session.RefreshGUIs()
                        Session.ActiveUI.SetRibbon()
                    End If
                Case "Allow terminal numbering"
                    'The new value is already set
                    If Me.AllowTerminalNumbering Then
                        Me.SetTerminalNaming(True)
                    Else
                        Me.SetTerminalNaming(False)
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Every navigation object is reset with its children, then the strip resets its own caches,
    ''' including the children collections.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectChildrenChanged()
        MyBase.RaiseEvent_ObjectChildrenChanged()

        For Each NE As VeltaNoGraphicalElement In Me.NavigationObjects.List
            NE.ResetCashedValues(True)
        Next
        Me.ResetCashedValues(True)
    End Sub

#End Region

End Class
