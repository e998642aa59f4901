' Models a terminal that belongs to a terminal strip and holds one or more junction children,
' which carry its wiring, bridging and graphical links. Most members work through the lazily built
' Junctions cache, and several act only on its first entry. The junction cache and the fused flag
' are shared state. ResetCashedValues clears them, and the child add and remove hooks patch them,
' also resetting the parent strip's caches so strip-level labels and indices are rebuilt. Ribbon
' commands arrive through ExecuteFunctionCall and queries through EvaluateQuery. Copy, paste,
' split, unstack and delete reorganise junctions between terminals while keeping each terminal
' inside a strip.
Imports WW.Cad

Public Class VeltaNoTerminal
    Inherits VeltaNoWorkObject

#Region "CONSTRUCTION 1"
    ''' <summary>
    ''' Blank construction passes the flag straight to the base; no junction is created and no
    ''' child-added event is raised.
    ''' </summary>
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

#End Region

#Region "CONSTRUCTION 2"
    ''' <summary>
    ''' The base is always given Nothing as its third argument. When FromDerivedClass is True the
    ''' parent's ObjectChildAdded event is not raised here.
    ''' </summary>
    Public Sub New(Parent As VeltaNoObject, Optional ClassName As String = "Terminal", Optional ReferenceGraphicalTerminalJunction As VeltaNoGraphicalTerminalJunction = Nothing, Optional IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional FromDerivedClass As Boolean = False, Optional SkipJunctionCreation As Boolean = False)
        MyBase.New(Parent, ClassName, Nothing, IsSystem, [ReadOnly])
        ' When the base flags a creation error, neither the junction nor the event is produced.
        If Me.CreationError Then Exit Sub
        InitialiseNewTerminal(SkipJunctionCreation, ReferenceGraphicalTerminalJunction)
        If Not (FromDerivedClass) Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    ''' <summary>
    ''' Select Case True takes the first matching case in order. The Nothing test must come first
    ''' because the second case reads the reference's class. Without a reference, a plain junction
    ''' is made with flow-through True. A reference whose class is or derives from "Ground terminal
    ''' junction" yields a ground junction bound to it. Any other reference yields a plain junction
    ''' copying its FlowThrough.
    ''' </summary>
    Private Sub InitialiseNewTerminal(SkipJunctionCreation As Boolean, Optional ReferenceGraphicalTerminalJunction As VeltaNoGraphicalTerminalJunction = Nothing)
        If Not SkipJunctionCreation Then
            Dim WorkJunction As VeltaNoTerminalJunction = Nothing
            Select Case True
                Case ReferenceGraphicalTerminalJunction Is Nothing
                    WorkJunction = New VeltaNoTerminalJunction(Me, "Terminal junction", "Junction", True)
                Case ReferenceGraphicalTerminalJunction.WorkObjectClass.IsSubClassOf("Ground terminal junction", True)
                    WorkJunction = New VeltaNoGroundTerminalJunction(Me, "Ground terminal junction", True, ReferenceWorkBlock:=ReferenceGraphicalTerminalJunction)
                Case Else
                    WorkJunction = New VeltaNoTerminalJunction(Me, "Terminal junction", "Junction", ReferenceGraphicalTerminalJunction.FlowThrough, ReferenceWorkBlock:=ReferenceGraphicalTerminalJunction)
            End Select
        End If
    End Sub

#End Region

#Region "METHOD OVERRIDES"
    ''' <summary>
    ''' Inside a strip, the label is the junction work IDs joined by "/", or the one-based position
    ''' when that is empty. Example: the fifth terminal with no junction IDs and two junctions gives
    ''' "5" plus cstStackedLabelSuffix. The extended form prefixes the strip's work ID and " - ".
    ''' Outside a strip the catalogue ID is used, and any exception yields "".
    ''' </summary>
    Public Overloads Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Try
                Dim WorkString As String = ""
                If Me.ParentTerminalStrip IsNot Nothing Then
                    WorkString = Me.GetJunctionsLabel
                    If WorkString = "" Then
                        ' TerminalIndex is zero-based, so index 4 is shown as "5".
                        WorkString = (Me.TerminalIndex + 1).ToString
                    End If
                    ' The suffix marks a stacked terminal, which is one holding more than one
                    ' junction.
                    If Me.Junctions.Count > 1 Then
                        WorkString &= cstStackedLabelSuffix
                    End If
                    If UseExtendedLabel Then
                        WorkString = Me.ParentTerminalStrip.WorkIDProperty.GetValue(Me.ParentTerminalStrip, True) & " - " & WorkString
                    End If
                Else
                    WorkString = Me.CatalogueIDProperty.GetValue(Me, True)
                End If
                Return WorkString
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property


    ''' <summary>
    ''' The source port is the first connection port. It is Nothing when there are no ports or when
    ''' that entry is not a VeltaNoConnectionPort.
    ''' </summary>
    Public ReadOnly Property SourcePort() As VeltaNoConnectionPort
        Get
            If Me.ConnectionPorts.Count > 0 Then
                Return TryCast(Me.ConnectionPorts.List(0), VeltaNoConnectionPort)
            Else
                Return Nothing
            End If
        End Get
    End Property


    ''' <summary>
    ''' The destination port is the second connection port, and it is Nothing with fewer than two
    ''' ports.
    ''' </summary>
    Public ReadOnly Property DestinationPort() As VeltaNoConnectionPort
        Get
            If Me.ConnectionPorts.Count > 1 Then
                Return TryCast(Me.ConnectionPorts.List(1), VeltaNoConnectionPort)
            Else
                Return Nothing
            End If
        End Get
    End Property


    ''' <summary>
    ''' A value of Nothing means the cache must be rebuilt on the next read of Junctions.
    ''' ResetCashedValues clears it, and the child add and remove hooks patch it in place only once
    ''' it exists.
    ''' </summary>
    Private _CashedJunctions As VeltaNoDictionary
    ''' <summary>
    ''' On first read, the children are scanned in order and only VeltaNoTerminalJunction instances
    ''' are kept, ground junctions included. The returned dictionary is the cache instance itself.
    ''' </summary>
    Public ReadOnly Property Junctions() As VeltaNoDictionary
        Get
            If _CashedJunctions Is Nothing Then
                _CashedJunctions = New VeltaNoDictionary
                For Each element As VeltaNoBaseObject In Me.ChildrenWorkObjects.List
                    Dim CastedObject As VeltaNoTerminalJunction = TryCast(element, VeltaNoTerminalJunction)
                    If CastedObject IsNot Nothing Then
                        _CashedJunctions.Add(CastedObject, "")
                    End If
                Next
            End If
            Return _CashedJunctions
        End Get
    End Property


    ''' <summary>
    ''' Returns the position among the strip's ChildrenTerminals plus StartIndex, or -1 when the
    ''' terminal has no strip.
    ''' </summary>
    Public ReadOnly Property TerminalIndex(Optional ByVal StartIndex As Integer = 0) As Integer
        Get
            If Me.ParentTerminalStrip Is Nothing Then Return -1
            Return Me.ParentTerminalStrip.ChildrenTerminals.List.IndexOf(Me) + StartIndex
        End Get
    End Property


    ''' <summary>
    ''' Flattens each junction's navigation objects, keeping junction order and then each junction's
    ''' own order.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects() As VeltaNoDictionary
        Get
            Dim JunctionsNavigationObjects As New VeltaNoDictionary
            For Each JunctionElement As VeltaNoTerminalJunction In Me.Junctions.List
                For Each element As VeltaNoGraphicalElement In JunctionElement.NavigationObjects.List
                    JunctionsNavigationObjects.Add(element, "")
                Next
            Next
            Return JunctionsNavigationObjects
        End Get
    End Property


    ''' <summary>
    ''' The bitmap used to display the object in the explorer.
    ''' </summary>
    Public Overrides ReadOnly Property IconImage() As System.Drawing.Image
        Get
            ' The count is compared right after incrementing, so equality is first reached on a
            ' ground junction, and GndJunction is then not Nothing. The ground icon is used only
            ' when every junction is a ground junction. Example: with two junctions, both ground,
            ' the check passes on the second one. With no junctions the loop is skipped and the
            ' base icon is returned.
            Dim GndExists As Integer = 0
            For Each SubElement As VeltaNoTerminalJunction In Me.Junctions.List
                Dim GndJunction As VeltaNoGroundTerminalJunction = TryCast(SubElement, VeltaNoGroundTerminalJunction)
                If GndJunction IsNot Nothing Then GndExists += 1
                If GndExists = Me.Junctions.Count Then Return GndJunction.IconImage
            Next

            Return MyBase.IconImage
        End Get
    End Property


    ''' <summary>
    ''' Holds the last computed fused state. It is meaningful only while _IsFusedCashed is True.
    ''' </summary>
    Private _CashedIsFused As Boolean
    ''' <summary>
    ''' This flag is set only when a fuse is found. A negative result is therefore never marked as
    ''' cached, and the children are scanned again on every read while no fuse child exists.
    ''' </summary>
    Private _IsFusedCashed As Boolean = False
    Public ReadOnly Property IsFused() As Boolean
        Get
            If Not _IsFusedCashed Then
                _CashedIsFused = False
                ' A terminal counts as fused when any child's class is or derives from "Fuse", and
                ' the scan stops at the first such child.
                For Each FuseElement As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
                    If FuseElement.Class.IsSubClassOf("Fuse", True) Then
                        _CashedIsFused = True
                        _IsFusedCashed = True
                        Exit For
                    End If
                Next
            End If
            Return _CashedIsFused
        End Get
    End Property


    ''' <summary>
    ''' Inside a strip, the group paste index is the zero-based terminal position. Without a strip,
    ''' or on any error, the base value is used.
    ''' </summary>
    Public Overrides ReadOnly Property GroupPasteIndex() As Integer
        Get
            Try
                If Me.ParentTerminalStrip Is Nothing Then Return MyBase.GroupPasteIndex
                Return Me.TerminalIndex
            Catch ex As Exception
                Return MyBase.GroupPasteIndex
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Terminals report themselves as not locatable, and Locate below does nothing.
    ''' </summary>
    Public Overrides ReadOnly Property IsLocatable() As Boolean
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Dispatches on the ribbon item's FunctionCall text, and each branch opens and closes a user
    ''' function call under the same name. The wiring commands go through Session and close with
    ''' True. The move and clear commands close with False, and the clear commands open and close
    ''' through this object rather than Session. Unknown calls go to the base.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(RibbonItem As VeltaNoRibbonItem, Optional MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case "DefineWireSideA"
                Session.InitialiseUserFunctionCall("DefineWireSideA", True)
                ' Wiring and wire removal act on the first junction only; see WireSide and
                ' RemoveWireForSide.
                Me.WireSide(VeltaNoTerminalStrip.Sides.A)
                Session.CloseUserFunctionCall("DefineWireSideA", True)
            Case "DefineWireSideB"
                Session.InitialiseUserFunctionCall("DefineWireSideB", True)
                Me.WireSide(VeltaNoTerminalStrip.Sides.B)
                Session.CloseUserFunctionCall("DefineWireSideB", True)
            Case "RemoveWiresSideA"
                Session.InitialiseUserFunctionCall("RemoveWiresSideA", True)
                Me.RemoveWireForSide(VeltaNoTerminalStrip.Sides.A)
                Session.CloseUserFunctionCall("RemoveWiresSideA", True)
            Case "RemoveWiresSideB"
                Session.InitialiseUserFunctionCall("RemoveWiresSideB", True)
                Me.RemoveWireForSide(VeltaNoTerminalStrip.Sides.B)
                Session.CloseUserFunctionCall("RemoveWiresSideB", True)
            Case cstMoveToPosition
                Session.InitialiseUserFunctionCall(cstMoveToPosition, True)
                Me.MoveToPosition()
                Session.CloseUserFunctionCall(cstMoveToPosition, False)
            Case "ClearSavedConnectionInfoSideA"
                Me.InitialiseUserFunctionCall("ClearSavedConnectionInfoSideA", True)
                ' The single-side clear affects only this terminal's first junction.
                Me.ClearForcedConnectionInfoForSide(VeltaNoTerminalStrip.Sides.A)
                Me.CloseUserFunctionCall("ClearSavedConnectionInfoSideA", False)
            Case "ClearSavedConnectionInfoSideB"
                Me.InitialiseUserFunctionCall("ClearSavedConnectionInfoSideB", True)
                Me.ClearForcedConnectionInfoForSide(VeltaNoTerminalStrip.Sides.B)
                Me.CloseUserFunctionCall("ClearSavedConnectionInfoSideB", False)
            Case "ClearSavedConnectionInfoOnBothSides"
                Me.InitialiseUserFunctionCall("ClearSavedConnectionInfoOnBothSides", True)
                ' No set is passed, so this clears both sides on every terminal currently selected
                ' in the active UI, not only on this one.
                Me.ClearForcedConnectionInfoForBothSides()
                Me.CloseUserFunctionCall("ClearSavedConnectionInfoOnBothSides", False)
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub

    ''' <summary>
    ''' When no set is given, the set is gathered from the active UI selection, keeping items whose
    ''' source object is a VeltaNoTerminal. Every junction of each terminal then has sides A and B
    ''' cleared. Exceptions are swallowed, and changes made before a failure remain.
    ''' </summary>
    Private Sub ClearForcedConnectionInfoForBothSides(Optional ByVal SelectedTerminals As VeltaNoDictionary = Nothing)
        Try
            If SelectedTerminals Is Nothing Then
                SelectedTerminals = New VeltaNoDictionary
                For Each SelectedItem As VeltaNoInterfaces.IVeltaNoUIItem In Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
                    Dim SelectedTerminal As VeltaNoTerminal = TryCast(SelectedItem.SourceVeltaNoObject, VeltaNoTerminal)
                    If SelectedTerminal IsNot Nothing Then
                        SelectedTerminals.Add(SelectedTerminal, "")
                    End If
                Next
            End If
            For Each SelectedTerminal As VeltaNoTerminal In SelectedTerminals.List
                For Each Element As VeltaNoTerminalJunction In SelectedTerminal.Junctions.List
                    Element.ClearForcedConnectionInfoForSide(VeltaNoTerminalStrip.Sides.A)
                    Element.ClearForcedConnectionInfoForSide(VeltaNoTerminalStrip.Sides.B)
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only the first junction is cleared. Having no junction, a non-junction first entry, or any
    ''' exception leaves the method without effect.
    ''' </summary>
    Private Sub ClearForcedConnectionInfoForSide(ByVal Side As VeltaNoTerminalStrip.Sides)
        Try
            If Me.Junctions.Count = 0 Then Exit Sub
            Dim Junction As VeltaNoTerminalJunction = TryCast(Me.Junctions.List(0), VeltaNoTerminalJunction)
            If Junction Is Nothing Then Exit Sub
            Junction.ClearForcedConnectionInfoForSide(Side)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Asks for a one-based position, using the current one as the default, and treats a Nothing
    ''' reply as a cancel. Input that CInt cannot convert shows a message, while a decimal entry is
    ''' rounded by CInt rather than rejected. The value is made zero-based and clamped to the range
    ''' from 0 to count-1.
    ''' </summary>
    Private Sub MoveToPosition()
        If Session.ActiveUI Is Nothing Then Exit Sub
        Dim WorkString As String = Session.GetUserInput_OLD("Enter new position:",
                                               (Me.TerminalIndex + 1).ToString,
                                               Windows.Forms.MessageBoxButtons.OKCancel,
                                               Windows.Forms.MessageBoxIcon.None)
        If WorkString Is Nothing Then Exit Sub
        Dim DestinationPosition As Integer
        Try
            DestinationPosition = CInt(WorkString)
        Catch ex As Exception
            Session.ShowMessage("Incorrect value entered!",
                           Windows.Forms.MessageBoxButtons.OK,
                           Windows.Forms.MessageBoxIcon.Exclamation)
            Exit Sub
        End Try
        'Make sure we have a zero based position
        DestinationPosition -= 1
        'Make sure the new position is not to far
        If DestinationPosition > Me.ParentTerminalStrip.ChildrenTerminals.Count - 1 Then DestinationPosition = Me.ParentTerminalStrip.ChildrenTerminals.Count - 1
        If DestinationPosition < 0 Then DestinationPosition = 0
        ' The current zero-based index is compared with the clamped destination to decide whether
        ' a move is needed and in which direction.
        Dim ActualPosition As Integer = Me.ParentTerminalStrip.ChildrenTerminals.List.IndexOf(Me)
        'Nothing should be done if destination = actual
        Select Case True
            Case DestinationPosition = ActualPosition
                Exit Sub
            ' MoveChild places this terminal before the destination element, so a downward move
            ' targets the element one further on. Example: with five terminals, this at index 1
            ' and the user entering 4, the steps give 3, then 4. The terminal is placed before the
            ' element at index 4 and ends at index 3 once it leaves index 1. Entering 5 gives 5
            ' after the adjustment, which is past the end, so DestinationElement stays Nothing for
            ' the last position.
            Case DestinationPosition > ActualPosition
                'Elements are placed after the move in the actual position
                'Therefore the index has to be increased if the new position is after the old one
                DestinationPosition += 1
        End Select
        Dim DestinationElement As VeltaNoTerminal = Nothing
        If DestinationPosition <= Me.ParentTerminalStrip.ChildrenTerminals.Count - 1 Then
            DestinationElement = TryCast(Me.ParentTerminalStrip.ChildrenTerminals.List(DestinationPosition), VeltaNoTerminal)
        End If
        If DestinationElement Is Me Then Exit Sub
        ' The final argument is False. The strip's caches are then reset recursively so values
        ' derived from terminal order are rebuilt.
        Me.ParentTerminalStrip.MoveChild(Me, DestinationElement, False)
        Me.ParentTerminalStrip.ResetCashedValues(True)
    End Sub

    ''' <summary>
    ''' Only the first junction is wired, and a terminal with no junctions is left unchanged.
    ''' </summary>
    Private Sub WireSide(ByVal Side As VeltaNoTerminalStrip.Sides)
        If Me.Junctions.Count = 0 Then Exit Sub
        Dim Junction As VeltaNoTerminalJunction = Me.Junctions.List(0)
        Junction.WireSide(Side, False)
    End Sub

    ''' <summary>
    ''' Only the first junction's wires on the given side are removed, and a terminal with no
    ''' junctions is left unchanged.
    ''' </summary>
    Private Sub RemoveWireForSide(ByVal Side As VeltaNoTerminalStrip.Sides)
        If Me.Junctions.Count = 0 Then Exit Sub
        Dim Junction As VeltaNoTerminalJunction = Me.Junctions.List(0)
        Junction.RemoveWireForSide(Side)
    End Sub


    ''' <summary>
    ''' Creates a template when none is supplied. Strip tools are added only for a terminal in a
    ''' strip with exactly one junction, so stacked terminals get none of them. Bridge and flip
    ''' items target that junction, while clear and move items target the terminal. The base then
    ''' adds its own items to the same template.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        If Me.Junctions.Count = 1 Then
            Dim UniqueJunction As VeltaNoTerminalJunction = Me.Junctions.List(0)
            If Me.ParentTerminalStrip IsNot Nothing Then
                Dim DedicatedJunctionsTabMain As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
                Dim DedicatedJunctionsCCSet As VeltaNoRibbonTabSection = DedicatedJunctionsTabMain.GetOrCreateSection("General", "")
                ' Three large items fit per column in the "General" section.
                DedicatedJunctionsCCSet.MaxLargeItemsPerColumn = 3

                DedicatedJunctionsCCSet.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Compulsory,
                                                              True,
                                                              "CreateTerminalBridge",
                                                              VeltaNoRibbonItem.Sizes.Large,
                                                              "Add bridge",
                                                              UniqueJunction,
                                                              "BridgeJunctions")
                DedicatedJunctionsCCSet.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed,
                                                              True,
                                                              "ClearForcedConnectedInfo",
                                                              VeltaNoRibbonItem.Sizes.Large,
                                                              "Clear forced connection information for the entire terminal.",
                                                              Me,
                                                              "ClearSavedConnectionInfoOnBothSides",
                                                              DefaultImageTextName:="Clear connection for terminal")
                DedicatedJunctionsCCSet.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed,
                                                              True,
                                                              "FlipJunction",
                                                              VeltaNoRibbonItem.Sizes.Large,
                                                              "Flip terminal",
                                                              UniqueJunction,
                                                              "FlipJunction")
                DedicatedJunctionsCCSet.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed,
                                                              True,
                                                              "MoveTerminalToPosition",
                                                              VeltaNoRibbonItem.Sizes.Large,
                                                              "Move to position",
                                                              Me,
                                                              cstMoveToPosition)
                ' "Remove bridge" is offered only when the single junction reports itself as
                ' bridged.
                If UniqueJunction.IsBridged(True) Then
                    DedicatedJunctionsCCSet.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed,
                                                                  True,
                                                                  "RemoveTerminalBridge",
                                                                  VeltaNoRibbonItem.Sizes.Large,
                                                                  "Remove bridge",
                                                                  UniqueJunction,
                                                                  "RemoveBridge")
                End If
            End If
        End If
        Return MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
    End Function


    ''' <summary>
    ''' The case labels are uppercase, the same form as the literal cases. List-type queries replace
    ''' or extend ResultList, while value queries go through SetValue(True). Any other query is
    ''' passed to the base with the same result object.
    ''' </summary>
    Public Overrides Function EvaluateQuery(BaseQuery As String, QueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim WorkElementsList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "GETSOURCEPORT"
                ' The port is added even when it is Nothing, so the result list can contain a
                ' Nothing entry.
                QueryResult.ResultList.Add(Me.SourcePort)

            Case "GETDESTINATIONPORT"
                QueryResult.ResultList.Add(Me.DestinationPort)

            Case "GETJUNCTION"
                QueryResult.ResultList = Me.GetJunction(QueryParameters)

            Case "GETJUNCTIONS"
                QueryResult.ResultList = Me.GetJunctions()

            Case "GetTerminalIndex".ToUpper
                QueryResult.SetValue(True) = Me.GetTerminalIndex

            Case "IsFused".ToUpper
                ' Boolean.ToString is used here, so this query answers "True" or "False". The
                ' side-connection queries instead return cstVeltaNoTRUE or cstVeltaNoFALSE.
                QueryResult.SetValue(True) = Me.IsFused.ToString

            Case "GetWorkBlocks".ToUpper
                QueryResult.ResultList = Me.GetGraphicalRepresentations()

            Case "IsSideAConnected".ToUpper
                QueryResult.SetValue(True) = Me.IsSideConnection(VeltaNoTerminalStrip.Sides.A)

            Case "IsSideBConnected".ToUpper
                QueryResult.SetValue(True) = Me.IsSideConnection(VeltaNoTerminalStrip.Sides.B)

            ' Both query names return the same identifier.
            Case "TerminalID".ToUpper, "GetTerminalID".ToUpper()
                QueryResult.SetValue(True) = Me.GetTerminalID()

            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function
    ''' <summary>
    ''' Returns the non-extended label with the stacked suffix removed, so a stacked terminal yields
    ''' the same text as an unstacked one.
    ''' </summary>
    Private Function GetTerminalID() As String
        Dim IDString As String = Me.DisplayedLabel(False)
        Return IDString.Replace(cstStackedLabelSuffix, "")
    End Function

    ''' <summary>
    ''' Copies the junctions into a new list in cache order, so callers can change the result
    ''' without touching the cache.
    ''' </summary>
    Private Function GetJunctions() As List(Of VeltaNoObject)
        Dim WorkElementsList As New List(Of VeltaNoObject)
        For Each element As VeltaNoTerminalJunction In Me.Junctions.List
            WorkElementsList.Add(element)
        Next
        Return WorkElementsList
    End Function

    ''' <summary>
    ''' A side counts as connected when any junction fills WorkString with a non-empty description
    ''' for that side, and the loop stops at the first one. An exception keeps whatever value had
    ''' been reached.
    ''' </summary>
    Private Function IsSideConnection(ByVal Side As VeltaNoTerminalStrip.Sides) As String
        Dim Returnvalue As String = VeltaNoObject.cstVeltaNoFALSE
        Try
            For Each element As VeltaNoTerminalJunction In Me.Junctions.List
                Dim WorkString As String = ""
                element.GetConnectedTo(Side, WorkString, vbCrLf)
                If WorkString <> "" Then
                    Returnvalue = VeltaNoObject.cstVeltaNoTRUE
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        Return Returnvalue
    End Function

    ''' <summary>
    ''' Builds the same flattened junction navigation objects as NavigationObjects, but as a list
    ''' for query results.
    ''' </summary>
    Public Overrides Function GetGraphicalRepresentations() As List(Of VeltaNoObject)
        Dim GraphicalRepresentationsList As New List(Of VeltaNoObject)
        For Each JunctionElement As VeltaNoTerminalJunction In Me.Junctions.List
            For Each element As VeltaNoGraphicalElement In JunctionElement.NavigationObjects.List
                GraphicalRepresentationsList.Add(element)
            Next
        Next
        Return GraphicalRepresentationsList
    End Function

#End Region

#Region "METHODS"
    ''' <summary>
    ''' Returns the one-based position as text. A terminal outside any strip has index -1, so it
    ''' gives "0".
    ''' </summary>
    Private Function GetTerminalIndex() As String
        Return (Me.TerminalIndex + 1).ToString
    End Function

    ''' <summary>
    ''' Level counts back from the last junction: 1 is the last and a Level equal to the count is
    ''' the first. Example: with three junctions and Level 2, the item at index 1 is returned. A
    ''' missing or unparsable Level, or Nothing parameters, falls back to 1. Levels of zero or
    ''' below, or above the count, give an empty list.
    ''' </summary>
    Public Function GetJunction(ByVal QueryParameters As VeltaNoQueryParameters) As List(Of VeltaNoObject)
        Dim WorkElementsList As New List(Of VeltaNoObject)
        Dim Level As Integer = 1
        Try
            Level = CInt(QueryParameters.Level.Trim)
        Catch ex As Exception
            Level = 1
        End Try
        If Level > 0 AndAlso Not Me.Junctions.Count < Level Then
            WorkElementsList.Add(Me.Junctions.List.Item(Me.Junctions.Count - Level))
        End If
        Return WorkElementsList
    End Function

    ''' <summary>
    ''' When the base reports False, this object's caches are left untouched and False is passed on.
    ''' Otherwise the junction cache and the fused flag are dropped so both are rebuilt on their
    ''' next read.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        If Not (MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects)) Then Return False
        _CashedJunctions = Nothing
        _IsFusedCashed = False
        Return True
    End Function
    ''' <summary>
    ''' When the cache is not built yet, nothing is done, because the next read of Junctions builds
    ''' it from the children. A new junction is added once, keyed by ID. The strip's caches are then
    ''' reset non-recursively because the label and stacking state may have changed.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        If _CashedJunctions Is Nothing Then Exit Sub
        Dim CastedAddedObject As VeltaNoTerminalJunction = TryCast(AddedObject, VeltaNoTerminalJunction)
        If CastedAddedObject IsNot Nothing And Not _CashedJunctions.ContainsKey(AddedObject.ID) Then
            _CashedJunctions.Add(CastedAddedObject, "")
            If Me.ParentTerminalStrip IsNot Nothing Then Me.ParentTerminalStrip.ResetCashedValues(False)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the add hook. A junction held in the cache is removed, and the strip's caches are
    ''' reset non-recursively.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        If _CashedJunctions Is Nothing Then Exit Sub
        Dim CastedRemovedObject As VeltaNoTerminalJunction = TryCast(RemovedObject, VeltaNoTerminalJunction)
        If CastedRemovedObject IsNot Nothing And _CashedJunctions.ContainsKey(RemovedObject.ID) Then
            _CashedJunctions.Remove(CastedRemovedObject)
            If Me.ParentTerminalStrip IsNot Nothing Then Me.ParentTerminalStrip.ResetCashedValues(False)
        End If
    End Sub

    ''' <summary>
    ''' Splits by cloning. This terminal is copied internally and pasted into its strip, and the
    ''' first pasted object is taken as the clone. The clone is moved right after this terminal. Its
    ''' first junction's bridge port is then linked with "ConnectedTo" to this terminal's first
    ''' junction bridge port. Nothing is returned when the terminal has no strip or junction, when
    ''' the paste yields nothing, or when the first pasted object is not a terminal.
    ''' </summary>
    Public Function Split() As VeltaNoTerminal
        ' Terminals split can only be effective if terminals have been "become a bridge" for instance
        'SO the parent should be a terminal strip... if not we are not able to split the terminal with this method
        If Me.ParentTerminalStrip Is Nothing Then Return Nothing
        'Then we cannot split terminal without a junction
        If Me.Junctions.Count = 0 Then Return Nothing
        'saving the existing junction to re-connect it later
        Dim ExistingJunction As VeltaNoTerminalJunction = Me.Junctions.List(0)
        'Copying the Terminal to a clipboard
        Me.InternalCopy()
        'Pasting the terminal from the clipboard's content : the pasted object is the cloned terminal (new child of terminal strip = destination of the junction to split)
        Dim ClonedTerminalList As List(Of VeltaNoObject) = Me.ParentTerminalStrip.Paste(False, True, False)
        If ClonedTerminalList.Count = 0 Then Return Nothing
        'Saving the cloned terminal instance to re-connect junctions afterwards
        Dim ClonedTerminal As VeltaNoTerminal = TryCast(ClonedTerminalList.Item(0), VeltaNoTerminal)
        If ClonedTerminal Is Nothing Then Return Nothing
        'Getting the cloned junction by using saved cloned terminal
        Dim ClonedJunction As VeltaNoTerminalJunction = ClonedTerminal.Junctions.List(0)
        Dim ReferenceTerminal As VeltaNoObject = Nothing
        ' The next sibling in the parent's Children list is the reference. When this terminal is
        ' last, the reference stays Nothing for the end position.
        Dim CurrentIndex As Integer = Me.Parent.Children.List.IndexOf(Me)
        If CurrentIndex < Me.Parent.Children.Count - 1 Then ReferenceTerminal = Me.Parent.Children.List(CurrentIndex + 1)
        Me.Parent.MoveChild(ClonedTerminal, ReferenceTerminal, False)
        'Connecting junctions from split terminals
        ClonedJunction.BridgeConnectionPort.LinkWith(ExistingJunction.BridgeConnectionPort, "ConnectedTo")
        'Return the cloned terminal
        Return ClonedTerminal
    End Function

    ''' <summary>
    ''' Outside a strip, the primary parent is kept. Within the same root, this terminal's own strip
    ''' is used. A graphical grouping is kept as given. Any other target gets the strip associated
    ''' with this terminal's strip inside the target's root work object.
    ''' </summary>
    Public Overrides Function GetSecondaryPasteParent(PrimaryPasteParent As VeltaNoObject) As VeltaNoObject
        'GroupedToTerminal will be the terminal strip, associated to the PrimaryPasteParent if the copied object was a terminal copy the result will be the primaryPasteParent
        If Me.ParentTerminalStrip Is Nothing Then
            Return PrimaryPasteParent
        Else
            If PrimaryPasteParent.RootObject Is Me.RootObject Then Return Me.ParentTerminalStrip
            Select Case True
                Case TypeOf PrimaryPasteParent Is VeltaNoGraphicalGrouping
                    Return PrimaryPasteParent
                Case Else
                    Return VeltaNoTerminalStrip.GetAssociatedTerminalStrip(PrimaryPasteParent.RootWorkObject, Me.ParentTerminalStrip)
            End Select
        End If
    End Function

    ''' <summary>
    ''' Below view level 2, pasting is refused with a message unless
    ''' JunctionCopyRequestByVeltaNoProcess is set. The refusal returns Nothing rather than an empty
    ''' list.
    ''' </summary>
    Public Overrides Function Paste(Optional WithOptions As Boolean = False, Optional InternalCopy As Boolean = False, Optional RaiseRefresh As Boolean = True, Optional GraphicalContext As VeltaNoDictionary = Nothing) As List(Of VeltaNoObject)
        If Session.ViewLevel < 2 AndAlso Not VeltaNoTerminalStrip.JunctionCopyRequestByVeltaNoProcess Then
            Session.DisplayViewlevelMessage(1)
            Return Nothing
        End If
        Return MyBase.Paste(WithOptions, InternalCopy, RaiseRefresh, GraphicalContext)
    End Function

    ''' <summary>
    ''' A terminal pasted directly onto a sheet is moved into a strip. The root's current strip is
    ''' used when it has one. Otherwise, with no strips found, a new one is created at the nearest
    ''' locations, and with exactly one strip, that strip is adopted. With two or more strips, or
    ''' when creation returns Nothing, the user picks one through the "Terminal Strips" query. A
    ''' cancelled or non-strip selection deletes this terminal.
    ''' </summary>
    Public Overrides Sub JustGotPasted(PastedObjects As Collections.Generic.List(Of VeltaNoObject), Optional Instanciated As Boolean = False, Optional FromCut As Boolean = False)
        If TypeOf Me.Parent Is VeltaNoSheet Then
            Dim WorkTerminalStrip As VeltaNoTerminalStrip = Me.RootWorkObject.CurrentTerminalStrip
            If WorkTerminalStrip Is Nothing Then
                Dim ExistingTerminalStrips As List(Of VeltaNoTerminalStrip) = Me.GetRootObjectTerminalStrips
                Select Case ExistingTerminalStrips.Count
                    Case 0
                        Dim NearestLocations As List(Of VeltaNoLocation) = Me.GetNextHigherUpLocations
                        Me.RootWorkObject.CurrentTerminalStrip = Me.RootWorkObject.InitialiseNewTerminalStrip(NearestLocations)
                        WorkTerminalStrip = Me.RootWorkObject.CurrentTerminalStrip
                    Case 1
                        Me.RootWorkObject.CurrentTerminalStrip = ExistingTerminalStrips.Item(0)
                        WorkTerminalStrip = Me.RootWorkObject.CurrentTerminalStrip
                End Select
            End If
            If WorkTerminalStrip Is Nothing Then
                ' Reached when no strip could be chosen automatically, before the explorer is
                ' shown.
                Session.ShowMessage(Session.Messages.GetMessage("VeltaNoGraphicalTerminalJunction_JustGotPasted2"))
                Dim AllQueries As Collections.Generic.Dictionary(Of String, VeltaNoExplorerQuery) = Me.RootWorkObject.Class.AllClassQueries
                Dim TerminalStripQuery As VeltaNoExplorerQuery = Nothing
                If AllQueries.ContainsKey("Terminal Strips") Then TerminalStripQuery = AllQueries.Item("Terminal Strips")
                Dim TerminalStripSelection As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(Me.RootWorkObject,
                                                                                                    VeltaNoInterfaces.VeltaNoViewSetups.SETUP_UNDEFINED,
                                                                                                    VeltaNoInterfaces.TreeViewSetups.SETUP_UNDEFINED,
                                                                                                    "",
                                                                                                    TerminalStripQuery,
                                                                                                    True)
                If TerminalStripSelection Is Nothing OrElse TerminalStripSelection.Count = 0 Then
                    Me.DeleteObject()
                    Exit Sub
                End If
                Dim WorkObject As VeltaNoWorkObject = TryCast(TerminalStripSelection.Item(0), VeltaNoWorkObject)
                If WorkObject.Class.IsSubClassOf("Terminal Strip", True) Then
                    WorkTerminalStrip = TryCast(WorkObject, VeltaNoTerminalStrip)
                Else
                    Me.DeleteObject()
                    Exit Sub
                End If
            End If
            If WorkTerminalStrip IsNot Nothing Then
                WorkTerminalStrip.AddAsChild(Me)
            End If
        End If
        ' Junctions are notified only once the terminal sits in a strip, and always before the
        ' base handling runs.
        If Me.ParentTerminalStrip IsNot Nothing Then
            For Each Element As VeltaNoTerminalJunction In Me.Junctions.List
                Element.JustGotPasted(PastedObjects, Instanciated, FromCut)
            Next
        End If
        MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
        ' When any junction is a ground junction, the root's ground is fetched or created and
        ' reset once; Exit For prevents repeats.
        For Each Junction As VeltaNoTerminalJunction In Me.Junctions.List
            Dim GroundJunction As VeltaNoGroundTerminalJunction = TryCast(Junction, VeltaNoGroundTerminalJunction)
            If GroundJunction IsNot Nothing Then
                Dim Ground As VeltaNoGround = Me.RootWorkObject.GetOrCreateGround
                Ground.ResetCashedValues(True)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Walks up from this object through ParentWorkObject. At each level it collects the direct
    ''' children that are locations, and it stops at the first level with any. It returns an empty
    ''' list when no level up to the top has a location.
    ''' </summary>
    Private Function GetNextHigherUpLocations() As List(Of VeltaNoLocation)
        Dim WorkList As New List(Of VeltaNoLocation)
        Dim WorkParent As VeltaNoWorkObject = Me
        Do While WorkParent IsNot Nothing
            For Each SubItem As VeltaNoWorkObject In WorkParent.ChildrenWorkObjects.List
                Dim SubLocation As VeltaNoLocation = TryCast(SubItem, VeltaNoLocation)
                If SubLocation IsNot Nothing Then WorkList.Add(SubLocation)
            Next
            If WorkList.Count > 0 Then
                Exit Do
            End If
            WorkParent = WorkParent.ParentWorkObject
        Loop
        Return WorkList
    End Function
    ''' <summary>
    ''' Searches exactly two levels down: locations directly under the root, and strips directly
    ''' under those locations. Strips placed elsewhere are not counted.
    ''' </summary>
    Private Function GetRootObjectTerminalStrips() As List(Of VeltaNoTerminalStrip)
        Dim WorkList As New List(Of VeltaNoTerminalStrip)
        If Me.RootWorkObject Is Nothing Then Return WorkList
        For Each SubItem As VeltaNoWorkObject In Me.RootWorkObject.ChildrenWorkObjects.List
            Dim SubLocation As VeltaNoLocation = TryCast(SubItem, VeltaNoLocation)
            If SubLocation IsNot Nothing Then
                For Each SubSubItem As VeltaNoWorkObject In SubLocation.ChildrenWorkObjects.List
                    Dim SubSubTerminalStrip As VeltaNoTerminalStrip = TryCast(SubSubItem, VeltaNoTerminalStrip)
                    If SubSubTerminalStrip IsNot Nothing Then WorkList.Add(SubSubTerminalStrip)
                Next
            End If
        Next
        Return WorkList
    End Function

    Public Overrides Sub DeleteObject(Optional RaiseRefresh As Boolean = True, Optional ConfirmationMessage As Boolean = True, Optional OverrideSystemObject As Boolean = False, Optional DeleteFromCutOperation As Boolean = False)
        ' Captured before the base delete so the former strip can still be reset afterwards.
        Dim PreviousParent As VeltaNoTerminalStrip = Me.ParentTerminalStrip
        If Not DeleteFromCutOperation Then
            ' Junctions whose linked graphical terminal junction is flagged
            ' DistributionBlockJunction are cut to a freshly cleared clipboard. They are then
            ' pasted back into the strip so they are not deleted with this terminal. Iterating by
            ' index from the end keeps the remaining indices valid while cuts remove junctions
            ' from the cache.
            If Me.ParentTerminalStrip IsNot Nothing AndAlso Not VeltaNoWorkBlock.DeleteForReplace Then
                Session.ClipBoard.Clear()
                For i As Integer = Me.Junctions.Count - 1 To 0 Step -1
                    Dim JunctionElt As VeltaNoTerminalJunction = TryCast(Me.Junctions.List(i), VeltaNoTerminalJunction)
                    If JunctionElt IsNot Nothing Then
                        For Each WorkBlock As VeltaNoWorkBlock In JunctionElt.LinkedWorkBlocks.List
                            Dim WorkTerminalJunction As VeltaNoGraphicalTerminalJunction = TryCast(WorkBlock, VeltaNoGraphicalTerminalJunction)
                            If WorkTerminalJunction IsNot Nothing AndAlso WorkTerminalJunction.DistributionBlockJunction Then
                                JunctionElt.Cut(False, True, False)
                            End If
                        Next
                    End If
                Next
                Me.ParentTerminalStrip.Paste()
            End If
            ' Every junction still present has its linked work blocks deleted, working backwards
            ' for the same index reason.
            For i As Integer = Me.Junctions.Count - 1 To 0 Step -1
                Dim Junction As VeltaNoTerminalJunction = Me.Junctions.List(i)
                Junction.DeleteLinkedWorkBlocks(False)
            Next
        End If
        ' Cut operations skip both junction steps above and go straight to the base delete.
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
        If PreviousParent IsNot Nothing Then
            PreviousParent.ResetCashedValues(True)
        End If
    End Sub

    ''' <summary>
    ''' Calls the base delete directly, with refresh, no confirmation and system override, so the
    ''' junction preservation and work-block cleanup above are skipped. ParentTerminalStrip is read
    ''' after the delete, so the reset runs only if a strip is still reported then.
    ''' </summary>
    Public Sub DeleteTerminalAfterLastJunctionDeleted()
        MyBase.DeleteObject(True, False, True, False)
        If Me.ParentTerminalStrip IsNot Nothing Then
            Me.ParentTerminalStrip.ResetCashedValues(True)
        End If
    End Sub

    ''' <summary>
    ''' Gives each junction its own new terminal. With fewer than two junctions it returns an empty
    ''' set and changes nothing. The junctions are first copied to a separate dictionary because
    ''' each cut removes one from the Junctions cache during the loop.
    ''' </summary>
    Public Function Unstack() As VeltaNoDictionary
        Dim ConvertedTerminalSet As New VeltaNoDictionary
        If Me.Junctions.Count < 2 Then Return ConvertedTerminalSet
        Dim WorkJunctions As New VeltaNoDictionary
        For Each JunctionElt As VeltaNoTerminalJunction In Me.Junctions.List
            WorkJunctions.Add(JunctionElt, "")
        Next
        ' This flag stays raised for the whole cut-and-paste sequence and is lowered before this
        ' terminal is deleted.
        VeltaNoTerminalJunction.StackingOperationInProcess = True
        For Each JunctionElt As VeltaNoTerminalJunction In WorkJunctions.List
            ' For each junction, a new terminal is created in the strip and the junction is cut
            ' and pasted into it. The new terminal is then placed relative to this one with
            ' MoveChild's third argument True.
            Dim NewTerminal As VeltaNoTerminal = VeltaNoWorkObject.CreateNewWorkObject(Me.ParentTerminalStrip, "Terminal", Nothing, True)
            JunctionElt.Cut(False, False, False)
            NewTerminal.Paste()
            ConvertedTerminalSet.Add(NewTerminal, "")
            Me.ParentTerminalStrip.MoveChild(NewTerminal, Me, True)
        Next
        VeltaNoTerminalJunction.StackingOperationInProcess = False
        ' Deletes this terminal, which is now emptied, without a confirmation message.
        Me.DeleteObject(True, False)
        Return ConvertedTerminalSet
    End Function

    ''' <summary>
    ''' After the base upgrade, each connection port of every ground junction gets a "GroupedIn"
    ''' link to that junction. Only missing links are added, so running the upgrade again creates no
    ''' duplicates. Errors are swallowed.
    ''' </summary>
    Public Overrides Sub Upgrade()
        MyBase.Upgrade()
        Try
            For Each Element As VeltaNoTerminalJunction In Me.Junctions.List
                Dim JunctionAsGroundJunction As VeltaNoGroundTerminalJunction = TryCast(Element, VeltaNoGroundTerminalJunction)
                If JunctionAsGroundJunction IsNot Nothing Then
                    For Each ConnectionPortElt As VeltaNoConnectionPort In JunctionAsGroundJunction.ConnectionPorts.List
                        Dim GroupingList As List(Of VeltaNoObject) = ConnectionPortElt.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "GroupedIn")
                        If Not GroupingList.Contains(JunctionAsGroundJunction) Then ConnectionPortElt.LinkWith(JunctionAsGroundJunction, "GroupedIn")
                    Next
                End If
            Next
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns "" when the strip does not allow terminal renumbering, so DisplayedLabel falls back
    ''' to the position. Otherwise the junction work IDs are joined with "/", for example "1" and
    ''' "2" give "1/2". A separator is added only after non-blank text, so a blank first ID followed
    ''' by "7" gives "7". DisplayedLabel calls this only when a strip exists, and errors yield "".
    ''' </summary>
    Private Function GetJunctionsLabel() As String
        Try
            If Not Me.ParentTerminalStrip.CanRenumberTerminals Then Return ""
            Dim Returnvalue As String = ""
            For Each JunctionItem As VeltaNoTerminalJunction In Me.Junctions.List
                If JunctionItem.WorkIDProperty IsNot Nothing Then
                    If Not Returnvalue.Trim = "" Then
                        Returnvalue &= "/"
                    End If
                    Returnvalue &= JunctionItem.WorkIDProperty.GetValue(JunctionItem, True)
                End If
            Next
            Return Returnvalue
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Left empty, consistent with IsLocatable returning False.
    ''' </summary>
    Public Overrides Sub Locate(SourceLocation As VeltaNoLocation)
    End Sub

    ''' <summary>
    ''' The first-level label is the short label, without the strip prefix.
    ''' </summary>
    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        Return Me.DisplayedLabel(False)
    End Function

    ''' <summary>
    ''' After the base raises the event, the strip's caches are reset recursively so labels and
    ''' stacking derived from the children are recomputed.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectChildAdded(ChildObject As VeltaNoObject)
        MyBase.RaiseEvent_ObjectChildAdded(ChildObject)
        If Me.ParentTerminalStrip IsNot Nothing Then Me.ParentTerminalStrip.ResetCashedValues(True)
    End Sub
#End Region

#Region "INTERFACE IMPLEMENTATIONS"
#End Region

End Class
