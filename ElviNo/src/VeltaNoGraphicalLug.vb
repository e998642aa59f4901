''' <summary>
''' Represents a termination lug work object as a graphical block and connects it to a connection
''' port. When a block without a work object is pasted, it creates a lug under the root work object,
''' links it, and asks the lug to connect to a port. Moving the block stretches attached connections
''' before the base move and updates the top-level parent's connections afterward. The ribbon's
''' connect command is labelled according to the lug's subclass, and every variant calls
''' "ConnectLug" on the lug.
''' </summary>
Public Class VeltaNoGraphicalLug
    Inherits VeltaNoWorkBlock

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "Graphical lug", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ReferencePoint As System.Drawing.Point = Nothing)
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, "Termination lug", ReferencePoint)
        If FromDerivedClass = False Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' The first position set on a block with no construction points creates a new connection point
    ''' at that spot. Later calls only overwrite the relative X and Y of Position with a ratio of
    ''' 1.0.
    ''' </summary>
    Public Overrides Sub SetPosition(ByVal NewPosition As System.Drawing.Point, Optional ByVal MustRefresh As Boolean = True)
        If ConstructionPoints.Count = 0 Then
            Dim NewConnectionPoint As New VeltaNoConnectionPoint(Me, NewPosition.X, NewPosition.Y, False, False, Not MustRefresh, True)
        Else
            Position.RelativeX(1.0F, False) = NewPosition.X
            Position.RelativeY(1.0F, False) = NewPosition.Y
        End If
    End Sub

    Public ReadOnly Property RepresentedTerminationLug As VeltaNoTerminationLug
        Get
            Return TryCast(RepresentedWorkObject, VeltaNoTerminationLug)
        End Get
    End Property

    ''' <summary>
    ''' A lug under a connection port reports that parent port; otherwise it reports the port it is
    ''' connected to. Returns Nothing when no lug is represented.
    ''' </summary>
    Public ReadOnly Property ConnectedConnectionPort As VeltaNoConnectionPort
        Get
            If RepresentedTerminationLug Is Nothing Then Return Nothing

            If RepresentedTerminationLug.ParentConnectionPort IsNot Nothing Then
                Return RepresentedTerminationLug.ParentConnectionPort
            Else
                Return RepresentedTerminationLug.ConnectedConnectionPort
            End If
        End Get
    End Property

    ''' <summary>
    ''' A block that already represents a work object only gets the base paste handling; a new lug
    ''' is made only for a block with none.
    ''' </summary>
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional FromCut As Boolean = False)
        If IsInLibrary Then Exit Sub 'Possible pitfall here. This can make serious troubles. For pins case, it only happens during the library assembling process.

        If RepresentedWorkObject IsNot Nothing Then
            MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
            Exit Sub
        End If
        ' The lug class comes from the block's WorkObjectClass name when set, and "Termination
        ' lug" otherwise.
        If RepresentedTerminationLug Is Nothing Then
            Dim LugClassName As String = "Termination lug"
            If WorkObjectClass IsNot Nothing Then LugClassName = WorkObjectClass.Name
            Dim NewTerminationLug As VeltaNoTerminationLug = TryCast(VeltaNoWorkObject.CreateNewWorkObject(RootWorkObject, LugClassName, Nothing, False), VeltaNoTerminationLug)
            If NewTerminationLug Is Nothing Then
                'Should never happen; just here for safety.
                DeleteObject(True, True, False, False)
                Exit Sub
            Else
                LinkWithWorkObject(NewTerminationLug, True, False, False)
            End If
        End If

        ' Passing Nothing to ConnectToPort runs for both a newly created lug and one that was
        ' already linked.
        If RepresentedTerminationLug IsNot Nothing Then RepresentedTerminationLug.ConnectToPort(Nothing)
    End Sub

    Public Overrides Sub Move(ByVal Context As VeltaNoDictionary, ByVal InputRelativeDelta As System.Drawing.Point, ByVal ZoomRatio As Single, ByVal SnapStatus As GridSnapStatuses, Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, Optional ByVal ParentMove As Boolean = False, Optional ByVal MustRaiserefresh As Boolean = True)
        If VeltaNoGraphicalObject.CopyInProcess = False Then 'When CopyInProcess = True, sub connections are not to be considered (they will be moved because the new object is duplicated with its sub-objects and related connections).
            'Stretching all connections before actually moving object so original relationships can be extracted to see if need to adjust direction following type of continuation. Continuations can be from cable, any component, or connectors.
            For Each ConnectionPoint As VeltaNoConnectionPoint In AllSubConnectionPoints.List
                ' Each pair gives a connection together with the point it starts from, which
                ' StretchIfRequired uses with the move delta.
                For Each KeyValuePair As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In ConnectionPoint.GetConnectedConnections(False)
                    Dim LinkedConnection As VeltaNoConnection = KeyValuePair.Value
                    Dim LinkedStartConnectionPoint As VeltaNoConnectionPoint = KeyValuePair.Key
                    LinkedConnection.StretchIfRequired(Context, MovedObjects, LinkedStartConnectionPoint, InputRelativeDelta)
                Next
            Next
        End If
        ' After the base move, the top-level parent's connections are rebuilt only when no user
        ' action is in progress.
        MyBase.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)
        'Now moving object
        If Session.ActiveUI.UserActionInProcess = False Then TopLevelParentGraphicalObject.UpdateConnections()
    End Sub

    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        ' A template is created when none is passed in, so the base class and the section code
        ' below always get a non-null template.
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        If RepresentedTerminationLug IsNot Nothing Then

            Dim RibTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
            Dim RibGroup As VeltaNoRibbonTabSection = RibTab.GetOrCreateSection("Lug functions", "")

            ' Select Case True runs only the first class test that passes, so the harness
            ' subclasses are checked before the generic "Termination lug". A lug matching none of
            ' them gets no connect item.
            Select Case True
                Case RepresentedTerminationLug Is Nothing
                    'Nothing to do
                Case RepresentedTerminationLug.Class.IsSubClassOf("Harness terminal connection", True)
                    ' This entry's item name differs from the others, but all three call
                    ' "ConnectLug" on the lug itself rather than on this block.
                    Dim RibItem As VeltaNoRibbonItem = RibGroup.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ConnectToTerminal", VeltaNoRibbonItem.Sizes.Large, "Select terminal to connect", RepresentedTerminationLug, "ConnectLug", True, False, Nothing, False, "")
                Case RepresentedTerminationLug.Class.IsSubClassOf("Harness connector pin", True)
                    Dim RibItem As VeltaNoRibbonItem = RibGroup.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ConnectLug", VeltaNoRibbonItem.Sizes.Large, "Select connector pin to connect", RepresentedTerminationLug, "ConnectLug", True, False, Nothing, False, "")
                Case RepresentedTerminationLug.Class.IsSubClassOf("Termination lug", True)
                    Dim RibItem As VeltaNoRibbonItem = RibGroup.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ConnectLug", VeltaNoRibbonItem.Sizes.Large, "Connect lug to component terminal", RepresentedTerminationLug, "ConnectLug", True, False, Nothing, False, "")
            End Select
        End If

        Return UIMenuAndRibbonTemplate
    End Function

End Class
