''' <summary>
''' A graphical block that represents a work object (a component, a junction, a pin, a PLC
''' module...). The block is linked FROM itself TO the work object under "Represents"; its
''' connection point groups and connection points map onto the port groups and ports of that work
''' object, and its child work blocks onto the child work objects. The class of work object a
''' block stands for is the hierarchical path held by its "Work object class" property.
''' </summary>
Public Class VeltaNoWorkBlock
    Inherits VeltaNoGraphicalBlock
    Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier

    ''' <summary>
    ''' How a block's item structure is applied to a work object whose item structure differs
    ''' (a catalogue item): Override creates the missing ports and port groups on the work object,
    ''' Expand maps only what matches. Undefined lets the first mismatch decide.
    ''' </summary>
    Public Enum OverrideItemStructureStatuses
        Undefined
        Override
        Expand
    End Enum

    ''' <summary>
    ''' Raised only around a delete that replaces a block or a work object (explode, catalogue
    ''' replace): the represented work object and the connection point blocks are then kept.
    ''' </summary>
    Public Shared DeleteForReplace As Boolean = False
    ''' <summary>
    ''' Per-command flag, lowered when each user command starts.
    ''' </summary>
    Public Shared ReconnectConnectionsAfterBlockDeletion As Boolean = False

#Region "Construction"
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' WorkFieldClassName names the class of work object the block represents when its class
    ''' does not say otherwise ("Junction", "PLC IO"...). Derived classes pass FromDerivedClass and
    ''' raise the child-added event themselves.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "Work block", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal WorkFieldClassName As String = "", Optional ByVal ReferencePoint As Point = Nothing, Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing)
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, ReferencePoint)
        If CreationError Then Exit Sub

        If WorkFieldClassName.Trim <> "" Then SetWorkFieldClassAfterCreation(WorkFieldClassName)

        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' Gives the block the work object class named WorkFieldClassName, unless its class already
    ''' names one.
    ''' </summary>
    Protected Overridable Sub SetWorkFieldClassAfterCreation(ByVal WorkFieldClassName As String)
        If WorkObjectClass IsNot Nothing Then Exit Sub
        If Environment(True) Is Nothing Then Exit Sub
        Dim WorkFieldClass As VeltaNoClass = Environment(True).GetClassByName(WorkFieldClassName)
        If WorkFieldClass IsNot Nothing Then WorkObjectClass = WorkFieldClass
    End Sub
#End Region

#Region "Represented work object"
    Private _RepresentedWorkObject As VeltaNoWorkObject
    ''' <summary>
    ''' The first work object linked FROM this block under "Represents". Setting Nothing removes
    ''' the link; setting an object links the block (and its items) with it, keeping the work object
    ''' represented before.
    ''' </summary>
    Public Property RepresentedWorkObject As VeltaNoWorkObject
        Get
            If _RepresentedWorkObject Is Nothing Then
                For Each LinkedObject As VeltaNoObject In GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "Represents")
                    _RepresentedWorkObject = TryCast(LinkedObject, VeltaNoWorkObject)
                    If _RepresentedWorkObject IsNot Nothing Then Exit For
                Next
            End If
            Return _RepresentedWorkObject
        End Get
        Set(ByVal Value As VeltaNoWorkObject)
            If Value Is RepresentedWorkObject Then Exit Property
            If Value Is Nothing Then
                ResetLink()
            Else
                LinkWithWorkObject(Value, True, False, True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Links the block with WorkObjectToLinkTo and returns the "Represents" link. With no work
    ''' object the user picks one in the explorer; cancelling deletes a block that represents
    ''' nothing yet. The work object represented before is unlinked and, unless
    ''' SkipWorkObjectDeletion, deleted when no other block represents it. Unless
    ''' TopMostWorkObjectOnly, the connection point groups, connection points and child work blocks
    ''' are then mapped onto the work object.
    ''' </summary>
    Public Overridable Function LinkWithWorkObject(Optional ByVal WorkObjectToLinkTo As VeltaNoWorkObject = Nothing, Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal TopMostWorkObjectOnly As Boolean = False, Optional ByVal SkipWorkObjectDeletion As Boolean = False) As VeltaNoRelationalLink
        If WorkObjectToLinkTo Is Nothing Then
            If RootWorkObject Is Nothing Then Return Nothing
            Dim SelectedObjects As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(RootWorkObject, VeltaNoInterfaces.VeltaNoViewSetups.SingleSelectionMode, VeltaNoInterfaces.TreeViewSetups.SimpleTreeView, "", Nothing, True, "", False, False, False, False)
            If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then
                If RepresentedWorkObject Is Nothing Then DeleteObject(True, True, False, False)
                Return Nothing
            End If
            WorkObjectToLinkTo = TryCast(SelectedObjects(0), VeltaNoWorkObject)
            If WorkObjectToLinkTo Is Nothing Then Return Nothing
        End If

        ' A block limited to a class only represents objects of that class.
        If WorkObjectClass IsNot Nothing AndAlso WorkObjectToLinkTo.Class IsNot Nothing AndAlso Not WorkObjectToLinkTo.Class.IsSubClassOf(WorkObjectClass.Name, True) Then
            Session.ShowMessage("You must select a " & WorkObjectClass.Name & ".", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End If

        Dim PreviousWorkObject As VeltaNoWorkObject = RepresentedWorkObject
        If PreviousWorkObject Is WorkObjectToLinkTo Then
            Dim ExistingLinks As VeltaNoDictionary = GetLinksWithObject(WorkObjectToLinkTo, VeltaNoRelationalLink.LinkDirections.FROM, "Represents")
            If ExistingLinks.Count > 0 Then Return TryCast(ExistingLinks.List(0), VeltaNoRelationalLink)
        ElseIf PreviousWorkObject IsNot Nothing Then
            ResetLink()
            If Not SkipWorkObjectDeletion Then DeleteRepresentedWorkObject(PreviousWorkObject, RaiseRefresh, False)
        End If

        Dim Link As VeltaNoRelationalLink = LinkWith(WorkObjectToLinkTo, "Represents")
        _RepresentedWorkObject = Nothing

        If Link IsNot Nothing AndAlso Not TopMostWorkObjectOnly Then
            Dim OverrideItemStructure As OverrideItemStructureStatuses = OverrideItemStructureStatuses.Undefined
            ' A first pass that stops on a structure mismatch has set how to go on; the second
            ' pass applies it.
            If WorkObjectToLinkTo.MapWithWorkBlock(Me, False, OverrideItemStructure) Is Nothing AndAlso OverrideItemStructure <> OverrideItemStructureStatuses.Undefined Then
                WorkObjectToLinkTo.MapWithWorkBlock(Me, False, OverrideItemStructure)
            End If
        End If

        If Parent(False) IsNot Nothing Then Parent(False).ResetCashedValues(True)
        If RaiseRefresh Then Raise_UIRefresh()
        Return Link
    End Function

    ''' <summary>
    ''' Removes the "Represents" links of the block, of its connection point groups and of its
    ''' connection points. The work objects stay.
    ''' </summary>
    Public Sub ResetLink()
        Dim CurrentWorkObject As VeltaNoWorkObject = RepresentedWorkObject
        If CurrentWorkObject Is Nothing Then Exit Sub

        For Each ConnectionPointGroup As VeltaNoConnectionPointGroup In AllSubConnectionPointGroups.List
            If ConnectionPointGroup.RepresentedConnectionPortGroup IsNot Nothing Then ConnectionPointGroup.UnlinkFrom(ConnectionPointGroup.RepresentedConnectionPortGroup, VeltaNoRelationalLink.LinkDirections.NONE, "Represents", False)
        Next
        For Each ConnectionPoint As VeltaNoConnectionPoint In AllSubConnectionPoints.List
            If ConnectionPoint.RepresentedConnectionPort IsNot Nothing Then ConnectionPoint.UnlinkFrom(ConnectionPoint.RepresentedConnectionPort, VeltaNoRelationalLink.LinkDirections.NONE, "Represents", False)
        Next
        For Each LinkToDelete As VeltaNoRelationalLink In GetLinksWithObject(CurrentWorkObject, VeltaNoRelationalLink.LinkDirections.FROM, "Represents").List
            LinkToDelete.DeleteObject(False)
        Next

        _RepresentedWorkObject = Nothing
        ResetCachedLinksAndObjects()
        CurrentWorkObject.ResetCachedLinksAndObjects()
        CurrentWorkObject.ResetCashedValues(False)
        ResetCashedValues(True)
    End Sub

    ''' <summary>
    ''' Deletes CurrentlyLinkedWorkObject once the block no longer stands for it, unless another
    ''' block still represents it, it is a root object, or the block is a representation block.
    ''' </summary>
    Public Overridable Sub DeleteRepresentedWorkObject(ByVal CurrentlyLinkedWorkObject As VeltaNoWorkObject, ByVal RaiseRefresh As Boolean, Optional ByVal ConfirmationMessage As Boolean = True)
        If CurrentlyLinkedWorkObject Is Nothing Then Exit Sub
        If RepresentationBlock Then Exit Sub
        If CurrentlyLinkedWorkObject.IsRootObject Then Exit Sub
        If Not CurrentlyLinkedWorkObject.IsValid Then Exit Sub

        CurrentlyLinkedWorkObject.ResetCachedLinksAndObjects()
        For Each OtherWorkBlock As VeltaNoWorkBlock In CurrentlyLinkedWorkObject.LinkedWorkBlocks.List
            If OtherWorkBlock IsNot Me AndAlso OtherWorkBlock.IsValid Then Exit Sub
        Next

        CurrentlyLinkedWorkObject.DeleteObject(RaiseRefresh, ConfirmationMessage)
    End Sub

    ''' <summary>
    ''' Returns the represented work object, creating one of WorkObjectClass under
    ''' ParentWorkObject when there is none. ResetLinkToWorkObject creates a new one in any case.
    ''' </summary>
    Public Overridable Function CreateWorkObjectIfNeeded(ByVal ParentWorkObject As VeltaNoWorkObject, Optional ByVal ResetLinkToWorkObject As Boolean = False) As VeltaNoWorkObject
        If RepresentedWorkObject IsNot Nothing AndAlso Not ResetLinkToWorkObject Then Return RepresentedWorkObject
        If WorkObjectClass Is Nothing OrElse ParentWorkObject Is Nothing Then Return RepresentedWorkObject

        If RepresentedWorkObject IsNot Nothing Then ResetLink()
        ' The new object maps itself onto this block (MapWithWorkBlock) while it is built.
        VeltaNoWorkObject.CreateNewWorkObject(ParentWorkObject, WorkObjectClass.Name, Me, False)
        _RepresentedWorkObject = Nothing
        Return RepresentedWorkObject
    End Function

    Private _KeepRepresentedWorkObject As Boolean = False
    ''' <summary>
    ''' Deletes the block on behalf of its represented work object, which is being deleted itself.
    ''' </summary>
    Public Sub DeleteFromRepresentedWorkObject(Optional ByVal RaiseRefresh As Boolean = True)
        _KeepRepresentedWorkObject = True
        Try
            DeleteObject(RaiseRefresh, True)
        Finally
            _KeepRepresentedWorkObject = False
        End Try
    End Sub

    ''' <summary>
    ''' After the block is deleted, the work object it represented is deleted too (see
    ''' DeleteRepresentedWorkObject), except on a cut, a replace, or a delete coming from the work
    ''' object itself.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        Dim CurrentWorkObject As VeltaNoWorkObject = RepresentedWorkObject

        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)

        ' A refused delete (system, locked...) leaves the block valid.
        If IsValid Then Exit Sub
        If CurrentWorkObject Is Nothing Then Exit Sub
        If _KeepRepresentedWorkObject OrElse DeleteForReplace OrElse DeleteFromCutOperation Then Exit Sub
        If Session.ClipBoard IsNot Nothing AndAlso Session.ClipBoard.DeleteFromCut Then Exit Sub

        DeleteRepresentedWorkObject(CurrentWorkObject, RaiseRefresh, ConfirmationMessage)
    End Sub

    ''' <summary>
    ''' Deletes the block alone, as a graphical block: the represented work object is kept. Derived
    ''' blocks that replace DeleteObject call it to delete themselves without going through the
    ''' overridden DeleteObject again.
    ''' </summary>
    Protected Sub DeleteBlockOnly(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
    End Sub

    ''' <summary>
    ''' Copies the block for a grouping being created around it: it is cut, so the pasted copy keeps
    ''' the links with the work objects it represents.
    ''' </summary>
    Public Sub CopyForGroupingCreation()
        Session.ClipBoard.Cut(Me, True, False, False)
    End Sub

    ''' <summary>
    ''' The click on another block that ends "Link with": this block then represents the work
    ''' object that block represents (a contact its coil's component).
    ''' </summary>
    Public Overrides Sub LinkWithGraphicalBlock(ByVal GraphicalBlockBlockToLinkWith As VeltaNoGraphicalBlock)
        Dim OtherWorkBlock As VeltaNoWorkBlock = TryCast(GraphicalBlockBlockToLinkWith, VeltaNoWorkBlock)
        If OtherWorkBlock Is Nothing OrElse OtherWorkBlock Is Me OrElse OtherWorkBlock.RepresentedWorkObject Is Nothing Then Exit Sub
        LinkWithWorkObject(OtherWorkBlock.RepresentedWorkObject)
    End Sub

    ''' <summary>
    ''' Navigating from the block (or its cross references) goes to the other blocks representing
    ''' the same work object, as a connection navigates through its cable.
    ''' </summary>
    Public Overrides Sub Navigate(Optional ByVal SourceBlock As VeltaNoGraphicalElement = Nothing)
        If RepresentedWorkObject Is Nothing Then
            MyBase.Navigate(SourceBlock)
        Else
            RepresentedWorkObject.Navigate(Me)
        End If
    End Sub
#End Region

#Region "Work object class"
    Private _CashedWorkObjectClassPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedWorkObjectClass As VeltaNoClass
    ''' <summary>
    ''' The class given by the hierarchical path held in the "Work object class" property, or
    ''' Nothing when the path does not lead to a class.
    ''' </summary>
    Public Property WorkObjectClass As VeltaNoClass
        Get
            If _CashedWorkObjectClassPropertyDefinition Is Nothing Then
                _CashedWorkObjectClass = Nothing
                _CashedWorkObjectClassPropertyDefinition = Me.Class("Work object class", True)
                If _CashedWorkObjectClassPropertyDefinition Is Nothing Then Return Nothing
                _CashedWorkObjectClass = TryCast(Session.GetObjectByHierarchicalPath(_CashedWorkObjectClassPropertyDefinition.GetValue(Me, True)), VeltaNoClass)
            End If
            Return _CashedWorkObjectClass
        End Get
        Set(ByVal Value As VeltaNoClass)
            Dim Definition As VeltaNoPropertyDefinition = Me.Class("Work object class", True)
            If Definition Is Nothing Then Exit Property
            If Value Is Nothing Then
                Definition.SetValue(Me, "", True, False)
            Else
                Definition.SetValue(Me, Value.HierarchicalPathByString, True, False)
            End If
            _CashedWorkObjectClassPropertyDefinition = Nothing
        End Set
    End Property
#End Region

#Region "Block properties"
    Private _CashedDefaultPartNumberPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Catalogue ID given to the work object created for the block; "" without the property.
    ''' </summary>
    Public Property DefaultPartNumber As String
        Get
            If _CashedDefaultPartNumberPropertyDefinition Is Nothing Then _CashedDefaultPartNumberPropertyDefinition = Me.Class("Default part number", True)
            If _CashedDefaultPartNumberPropertyDefinition Is Nothing Then Return ""
            Return _CashedDefaultPartNumberPropertyDefinition.GetValue(Me, True)
        End Get
        Set(ByVal Value As String)
            If _CashedDefaultPartNumberPropertyDefinition Is Nothing Then _CashedDefaultPartNumberPropertyDefinition = Me.Class("Default part number", True)
            If _CashedDefaultPartNumberPropertyDefinition IsNot Nothing Then _CashedDefaultPartNumberPropertyDefinition.SetValue(Me, Value, True, False)
        End Set
    End Property

    ''' <summary>
    ''' Reads a TRUE/FALSE class property of the block; a missing property gives DefaultValue.
    ''' </summary>
    Private Function GetBooleanProperty(ByVal PropertyName As String, ByVal DefaultValue As Boolean) As Boolean
        Dim Definition As VeltaNoPropertyDefinition = Me.Class(PropertyName, True)
        If Definition Is Nothing Then Return DefaultValue
        Return Definition.GetValue(Me, True).Trim.ToUpper = cstVeltaNoTRUE
    End Function

    Private Sub SetBooleanProperty(ByVal PropertyName As String, ByVal Value As Boolean)
        Dim Definition As VeltaNoPropertyDefinition = Me.Class(PropertyName, True)
        If Definition Is Nothing Then Exit Sub
        If Value Then
            Definition.SetValue(Me, cstVeltaNoTRUE, True, False)
        Else
            Definition.SetValue(Me, cstVeltaNoFALSE, True, False)
        End If
    End Sub

    ''' <summary>
    ''' A representation block (a list, a view) shows a work object without standing for it: it is
    ''' not counted as its drawing and deleting it keeps the work object.
    ''' </summary>
    Public Overridable Property RepresentationBlock As Boolean
        Get
            Return GetBooleanProperty("Representation block", False)
        End Get
        Set(ByVal Value As Boolean)
            SetBooleanProperty("Representation block", Value)
        End Set
    End Property

    ''' <summary>
    ''' Blocks of single line diagrams carry no ports: their connection points are not mapped.
    ''' </summary>
    Public ReadOnly Property SingleLineDiagramBlock As Boolean
        Get
            Return GetBooleanProperty("Single line diagram block", False)
        End Get
    End Property

    ''' <summary>
    ''' Wire numbers pass through the block from a connection point to the opposed one.
    ''' </summary>
    Public ReadOnly Property WireNumberingFollowThrough As Boolean
        Get
            Return GetBooleanProperty("Wire numbering follow through", False)
        End Get
    End Property

    ''' <summary>
    ''' Whether a connection may run from one of the block's connection points to a point inside
    ''' the block.
    ''' </summary>
    Public Overridable Function AllowsInternalConnections(ByVal Connection As VeltaNoConnection) As Boolean
        Return GetBooleanProperty("Allow internal connections", True)
    End Function

    ''' <summary>
    ''' Connection points are drawn while the session shows them.
    ''' </summary>
    Protected Overridable ReadOnly Property DrawConnectionPoints As Boolean
        Get
            Return Session.ConnectionPointsDisplay
        End Get
    End Property

    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        If DrawConnectionPoints And Not ForThumbnail And Displayed Then DrawTheConnectionPoints(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
    End Sub

    ''' <summary>Draws the block's connection points, each in the block's context.</summary>
    Protected Sub DrawTheConnectionPoints(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, ByVal DrawingAreaOffSet As Point, ByVal ConsiderScale As Boolean, ByVal ShowEmptyAttributeNames As Boolean, ByVal SourceScale As Single, ByVal SourcePosition As Point, ByVal MarginOffSet As Point)
        For Each ConnectionPoint As VeltaNoConnectionPoint In ConnectionPoints.List
            Dim ObjectContext As New VeltaNoDictionary(Context)
            ObjectContext.Add(ConnectionPoint, "")
            ConnectionPoint.Draw(ObjectContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, False, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        Next
    End Sub
#End Region

#Region "Structure"
    ''' <summary>The work block this block is nested in, if any.</summary>
    Public ReadOnly Property ParentWorkBlock As VeltaNoWorkBlock
        Get
            Return TryCast(Parent(False), VeltaNoWorkBlock)
        End Get
    End Property

    ''' <summary>The work block or other carrier this block is nested in, if any.</summary>
    Public ReadOnly Property ParentConnectionPointCarrier As VeltaNoInterfaces.IVeltaNoConnectionPointCarrier Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.ParentConnectionPointCarrier
        Get
            Return TryCast(Parent(False), VeltaNoInterfaces.IVeltaNoConnectionPointCarrier)
        End Get
    End Property

    ''' <summary>The user adds connection points to a block (symbol authoring).</summary>
    Public Overrides ReadOnly Property CanAddConnectionPoint As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A new connection point of the block where the user clicked, stored relative to the block's
    ''' position as an OPR stores its points (ScaledMousePosition is in the sheet's coordinates).
    ''' </summary>
    Public Sub AddConnectionPoint(ByVal ScaledMousePosition As Point) Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.AddConnectionPoint
        Dim NewConnectionPoint As New VeltaNoConnectionPoint(Me, ScaledMousePosition.X - Position.StoredPosition.X, ScaledMousePosition.Y - Position.StoredPosition.Y, False, False, False, True)
    End Sub

    Private _CashedConnectionPoints As VeltaNoDictionary
    ''' <summary>The connection points that are direct children of the block.</summary>
    Public ReadOnly Property ConnectionPoints As VeltaNoDictionary Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.ConnectionPoints
        Get
            If _CashedConnectionPoints Is Nothing Then
                _CashedConnectionPoints = New VeltaNoDictionary
                For Each ChildObject As VeltaNoObject In Children.List
                    Dim ChildConnectionPoint As VeltaNoConnectionPoint = TryCast(ChildObject, VeltaNoConnectionPoint)
                    If ChildConnectionPoint IsNot Nothing Then _CashedConnectionPoints.Add(ChildConnectionPoint, "")
                Next
            End If
            Return _CashedConnectionPoints
        End Get
    End Property

    ''' <summary>The block's own connection points join those of what it holds (the sheet lists them by position).</summary>
    Public Overrides Function ListAllConnectionPoints(Optional ByVal CurrentList As List(Of VeltaNoConnectionPoint) = Nothing) As List(Of VeltaNoConnectionPoint)
        CurrentList = MyBase.ListAllConnectionPoints(CurrentList)
        CurrentList.AddRange(ConnectionPoints.List.Cast(Of VeltaNoConnectionPoint))
        Return CurrentList
    End Function

    Private _CashedConnectionPointGroups As VeltaNoDictionary
    ''' <summary>The connection point groups that are direct children of the block.</summary>
    Public ReadOnly Property ConnectionPointGroups As VeltaNoDictionary
        Get
            If _CashedConnectionPointGroups Is Nothing Then
                _CashedConnectionPointGroups = New VeltaNoDictionary
                For Each ChildObject As VeltaNoObject In Children.List
                    Dim ChildConnectionPointGroup As VeltaNoConnectionPointGroup = TryCast(ChildObject, VeltaNoConnectionPointGroup)
                    If ChildConnectionPointGroup IsNot Nothing Then _CashedConnectionPointGroups.Add(ChildConnectionPointGroup, "")
                Next
            End If
            Return _CashedConnectionPointGroups
        End Get
    End Property

    ''' <summary>
    ''' The connection points of the block, its own and those of the groupings and connection point
    ''' carriers it holds. Points of child work blocks belong to those blocks (and to the child work
    ''' objects they represent), so they are not included; channel symbols (VeltaNoGraphicalIO) are
    ''' the block's own channels and are.
    ''' </summary>
    Public Overrides ReadOnly Property AllSubConnectionPoints As VeltaNoDictionary Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.AllSubConnectionPoints
        Get
            Dim Result As New VeltaNoDictionary(ConnectionPoints)
            For Each ChildGraphicalObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
                If TypeOf ChildGraphicalObject Is VeltaNoWorkBlock AndAlso TypeOf ChildGraphicalObject IsNot VeltaNoGraphicalIO Then Continue For
                Dim ChildGrouping As VeltaNoGraphicalGrouping = TryCast(ChildGraphicalObject, VeltaNoGraphicalGrouping)
                Dim ChildCarrier As VeltaNoInterfaces.IVeltaNoConnectionPointCarrier = TryCast(ChildGraphicalObject, VeltaNoInterfaces.IVeltaNoConnectionPointCarrier)
                Dim SubConnectionPoints As VeltaNoDictionary = Nothing
                Select Case True
                    Case ChildGrouping IsNot Nothing
                        SubConnectionPoints = ChildGrouping.AllSubConnectionPoints
                    Case ChildCarrier IsNot Nothing
                        SubConnectionPoints = ChildCarrier.AllSubConnectionPoints
                End Select
                If SubConnectionPoints Is Nothing Then Continue For
                For Each SubConnectionPoint As VeltaNoConnectionPoint In SubConnectionPoints.List
                    If Not Result.ContainsKey(SubConnectionPoint.ID) Then Result.Add(SubConnectionPoint, "")
                Next
            Next
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' The connection point groups of the block and the groups its sub connection points are
    ''' grouped in.
    ''' </summary>
    Public ReadOnly Property AllSubConnectionPointGroups As VeltaNoDictionary
        Get
            Dim Result As New VeltaNoDictionary(ConnectionPointGroups)
            For Each SubConnectionPoint As VeltaNoConnectionPoint In AllSubConnectionPoints.List
                Dim Group As VeltaNoConnectionPointGroup = SubConnectionPoint.AssociatedConnectionPointGroup
                If Group IsNot Nothing AndAlso Not Result.ContainsKey(Group.ID) Then Result.Add(Group, "")
            Next
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' The connection point of the block met from SourceConnectionPoint along the direction
    ''' Orientation (degrees, display coordinates). With a Connection, the search goes away from
    ''' that connection, through the block. The nearest aligned point wins; Nothing when none.
    ''' </summary>
    Public Function GetOpposedConnectionPoint(ByVal Connection As VeltaNoConnection, ByVal SourceConnectionPoint As VeltaNoConnectionPoint, ByVal Orientation As Single) As VeltaNoConnectionPoint
        If SourceConnectionPoint Is Nothing Then Return Nothing
        Dim RootElement As VeltaNoGraphicalElement = TopLevelParentGraphicalElement
        If RootElement Is Nothing Then RootElement = Me
        Dim SourcePosition As Point = SourceConnectionPoint.DisplayedPosition(RootElement, False, True, 0)

        Dim SearchAngle As Double = Orientation
        If Connection IsNot Nothing Then
            ' The search runs away from the far end of the connection.
            Dim FarEnd As Point = Connection.Position.DisplayedPosition(RootElement, False, True, 0)
            If FarEnd = SourcePosition Then FarEnd = Connection.Point1.DisplayedPosition(RootElement, False, True, 0)
            If FarEnd <> SourcePosition Then SearchAngle = VeltaNoGraphicalObject.GetAngleBetweenLines(New Point(SourcePosition.X + 1000, SourcePosition.Y), SourcePosition, FarEnd) + 180
        End If
        SearchAngle = SearchAngle Mod 360
        If SearchAngle < 0 Then SearchAngle += 360

        Dim OpposedConnectionPoint As VeltaNoConnectionPoint = Nothing
        Dim OpposedDistance As Double = Double.MaxValue
        For Each CandidateConnectionPoint As VeltaNoConnectionPoint In AllSubConnectionPoints.List
            If CandidateConnectionPoint Is SourceConnectionPoint Then Continue For
            Dim CandidatePosition As Point = CandidateConnectionPoint.DisplayedPosition(RootElement, False, True, 0)
            If CandidatePosition = SourcePosition Then Continue For
            Dim CandidateAngle As Double = VeltaNoGraphicalObject.GetAngleBetweenLines(New Point(SourcePosition.X + 1000, SourcePosition.Y), SourcePosition, CandidatePosition)
            Dim AngleGap As Double = Math.Abs(CandidateAngle - SearchAngle)
            If AngleGap > 180 Then AngleGap = 360 - AngleGap
            If AngleGap > 0.5 Then Continue For
            Dim Distance As Double = VeltaNoGraphicalObject.GetDistanceBetweenPoints(SourcePosition, CandidatePosition)
            If Distance < OpposedDistance Then
                OpposedDistance = Distance
                OpposedConnectionPoint = CandidateConnectionPoint
            End If
        Next
        Return OpposedConnectionPoint
    End Function

#End Region

#Region "Paste"
    ''' <summary>
    ''' A block pasted outside a library gets the work object it represents: a new one of its work
    ''' object class when it represents none, under the parent work object, or under the root work
    ''' object (project, system) when that parent is a drawing such as a sheet. An instantiated
    ''' paste then takes the default catalogue part.
    ''' </summary>
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
        If IsInLibrary Then Exit Sub
        If TypeOf Parent(False) Is VeltaNoClass Then Exit Sub
        If TypeOf Parent(False) Is VeltaNoLibraryClassFolder Then Exit Sub
        If Parent(False) Is Session.SavingFolder Then Exit Sub
        ' Nested blocks are mapped with the block they sit in.
        If ParentWorkBlock IsNot Nothing Then Exit Sub

        If RepresentedWorkObject Is Nothing AndAlso WorkObjectClass IsNot Nothing Then
            Dim ParentObject As VeltaNoWorkObject = ParentWorkObject
            If ParentObject Is Nothing OrElse TypeOf ParentObject Is VeltaNoGraphicalElement Then ParentObject = RootWorkObject
            CreateWorkObjectIfNeeded(ParentObject, False)
        End If

        If Instanciated Then AutoAssignCatalogPartIfRequired()
    End Sub

    ''' <summary>
    ''' Replaces the represented work object with the catalogue item named by DefaultPartNumber.
    ''' When the catalogue content is not loaded, only that item's file is loaded.
    ''' </summary>
    Protected Overridable Sub AutoAssignCatalogPartIfRequired()
        If DefaultPartNumber.Trim = "" Then Exit Sub
        If IsInLibrary Then Exit Sub
        Dim CurrentWorkObject As VeltaNoWorkObject = RepresentedWorkObject
        If CurrentWorkObject Is Nothing OrElse CurrentWorkObject.ParentWorkObject Is Nothing Then Exit Sub
        If CurrentWorkObject.Class Is Nothing OrElse CurrentWorkObject.Class.Catalogue Is Nothing Then Exit Sub

        Dim CatalogueItem As VeltaNoWorkObject = Nothing
        If CurrentWorkObject.Class.Catalogue.ContentLoaded Then
            CatalogueItem = CurrentWorkObject.Class.Catalogue.CatalogueItem(DefaultPartNumber)
        Else
            Dim CatalogueItemPath As String = CurrentWorkObject.Class.Catalogue.Path & System.IO.Path.DirectorySeparatorChar & VeltaNoFileSystem.ReplaceSystemCharactersWithUnderscore(DefaultPartNumber) & VeltaNoObject.cstVeltaNoFileExtension
            CatalogueItem = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, CurrentWorkObject.Class.Catalogue, CatalogueItemPath), VeltaNoWorkObject)
        End If
        If CatalogueItem Is Nothing Then Exit Sub

        CurrentWorkObject.ParentWorkObject.ReplaceChildWithCatalogueItem(CurrentWorkObject, CatalogueItem)
    End Sub
#End Region

#Region "Queries"
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Select Case BaseQuery
            Case "WORKOBJECT", "GetWorkObject".ToUpper
                Dim Result As New List(Of VeltaNoObject)
                If RepresentedWorkObject IsNot Nothing Then Result.Add(RepresentedWorkObject)
                QueryResult.ResultList = Result
            Case "GetConnectionPoints".ToUpper
                Dim Result As New List(Of VeltaNoObject)
                For Each CurrentConnectionPoint As VeltaNoConnectionPoint In ConnectionPoints.List
                    Result.Add(CurrentConnectionPoint)
                Next
                QueryResult.ResultList = Result
            Case "GetRepresentationIndex".ToUpper
                QueryResult.MultipleResults = GetRepresentationIndex()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' Position (from 1) of the block among the blocks that represent the same work object, in
    ''' sheet order; "" when the block represents nothing.
    ''' </summary>
    Private Function GetRepresentationIndex() As String
        If RepresentedWorkObject Is Nothing Then Return ""
        Dim SortedBlocks As VeltaNoDictionary = VeltaNoGraphicalObject.SortGraphicalObjectsBasedOnGlobalGraphicalPosition(RepresentedWorkObject.LinkedWorkBlocks)
        Dim Index As Integer = SortedBlocks.List.IndexOf(Me)
        If Index < 0 Then Return ""
        Return (Index + 1).ToString
    End Function
#End Region

#Region "Caches"
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        _RepresentedWorkObject = Nothing
        _CashedWorkObjectClassPropertyDefinition = Nothing
        _CashedDefaultPartNumberPropertyDefinition = Nothing
        _CashedConnectionPoints = Nothing
        _CashedConnectionPointGroups = Nothing
        Return True
    End Function

    Public Overrides Sub AddToLinkCash(ByVal LinkToAdd As VeltaNoRelationalLink)
        MyBase.AddToLinkCash(LinkToAdd)
        _RepresentedWorkObject = Nothing
    End Sub

    Public Overrides Sub RemoveFromLinkCash(ByVal LinkToRemove As VeltaNoRelationalLink)
        MyBase.RemoveFromLinkCash(LinkToRemove)
        _RepresentedWorkObject = Nothing
    End Sub

    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        If TypeOf AddedObject Is VeltaNoConnectionPoint Then _CashedConnectionPoints = Nothing
        If TypeOf AddedObject Is VeltaNoConnectionPointGroup Then _CashedConnectionPointGroups = Nothing
    End Sub

    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        If TypeOf RemovedObject Is VeltaNoConnectionPoint Then _CashedConnectionPoints = Nothing
        If TypeOf RemovedObject Is VeltaNoConnectionPointGroup Then _CashedConnectionPointGroups = Nothing
    End Sub

    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        If ReferencePropertyDefinition Is _CashedWorkObjectClassPropertyDefinition Then _CashedWorkObjectClassPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CashedDefaultPartNumberPropertyDefinition Then _CashedDefaultPartNumberPropertyDefinition = Nothing
    End Sub
#End Region

End Class
