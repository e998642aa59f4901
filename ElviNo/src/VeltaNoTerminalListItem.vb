' Draws a list item for a terminal, exposes its cached Levels property and finds the terminal
' strip header the item belongs to. Levels loads its property definition once and caches both the
' definition and the value. A cache reset, a child being added or removed, or an update of that
' definition clears the definition so the next read reloads both. Drawing registers the source
' terminal with the header's bridge renderer. GetBridgeBasePosition reads bridge anchor positions
' from child texts whose names carry a junction index.
Imports System.Drawing
Imports RalraRia

Public Class VeltaNoTerminalListItem
    Inherits VeltaNoListItem

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "Terminal List item", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ReferencePoint As Drawing.Point = Nothing)
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, ReferencePoint)
        ' The child-added event is raised on Parent only when the call does not come from a
        ' derived class.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' The definition cache acts as the validity flag: while it is Nothing, both the definition and
    ''' the value are reloaded, and CInt throws if the stored value isn't numeric. The setter writes
    ''' through the class definition but does not clear the cache itself.
    ''' </summary>
    Public Property Levels As Integer
        Get
            If _CashedLevelsPropertyDefinition Is Nothing Then
                _CashedLevelsPropertyDefinition = [Class]("Levels", True)
                _CashedLevels = CInt(_CashedLevelsPropertyDefinition.GetValue(Me, True))
            End If
            Return _CashedLevels
        End Get
        Set(value As Integer)
            [Class]("Levels", True).SetValue(Me, value.ToString, True, False)
        End Set
    End Property
    Private _CashedLevels As Integer
    Private _CashedLevelsPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    ''' <summary>
    ''' Uses the parent list header when it is a terminal strip header. Otherwise it takes the first
    ''' terminal strip header among the work blocks linked to the parent terminal's strip, or
    ''' returns Nothing. The result is not cached, so each access repeats the search, and Draw reads
    ''' it twice.
    ''' </summary>
    Public ReadOnly Property ReferenceTerminalStripHeader As VeltaNoTerminalStripListHeader
        Get
            Dim TerminalStripConfigHeader As VeltaNoTerminalStripListHeader = TryCast(ParentListHeader, VeltaNoTerminalStripListHeader)
            If TerminalStripConfigHeader IsNot Nothing Then Return TerminalStripConfigHeader
            'at this point ParentListHeader isn't a TerminalStripConfigHeader
            'see if the parent terminal is linked to the terminal strip
            Dim ParentTerminal As VeltaNoTerminal = TryCast(ParentWorkObject, VeltaNoTerminal)
            If ParentTerminal IsNot Nothing AndAlso _
               ParentTerminal.ParentTerminalStrip IsNot Nothing Then
                For Each ChildWorkBlock As VeltaNoWorkBlock In ParentTerminal.ParentTerminalStrip.LinkedWorkBlocks.List
                    TerminalStripConfigHeader = TryCast(ChildWorkBlock, VeltaNoTerminalStripListHeader)
                    If TerminalStripConfigHeader IsNot Nothing Then Return TerminalStripConfigHeader
                Next
            End If
            Return Nothing
        End Get
    End Property

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        ' Only the definition is cleared. _CashedLevels keeps its old number but is reloaded on
        ' the next read because the definition is Nothing.
        _CashedLevelsPropertyDefinition = Nothing
        Return True
    End Function

    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        ' Adding or removing a child also forces Levels to reload.
        _CashedLevelsPropertyDefinition = Nothing
    End Sub

    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        _CashedLevelsPropertyDefinition = Nothing
    End Sub

    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        ' Only an update to the exact definition object cached for Levels invalidates it.
        If ReferencePropertyDefinition Is _CashedLevelsPropertyDefinition Then _CashedLevelsPropertyDefinition = Nothing
    End Sub

    ''' <summary>
    ''' Left empty so format painting never changes terminal list items.
    ''' </summary>
    Public Overrides Sub FormatPainterPaste(ByVal SourceGraphicalObject As VeltaNoGraphicalObject)
        'do nothing
    End Sub

    Public Overrides Sub Draw(ByVal SourceObject As VeltaNoObject, ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ItemUnscaledOffSet As Integer = 1, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As System.Drawing.Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)
        ' SourceAngle, SourceScale and SourcePosition are not forwarded, so the base uses its own
        ' defaults for them.
        MyBase.Draw(SourceObject, Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ItemUnscaledOffSet, ConsiderScale, , , , MarginOffSet)
        ' index the terminal in its terminal strip
        If ReferenceTerminalStripHeader IsNot Nothing Then
            Dim SourceTerminal As VeltaNoTerminal = TryCast(SourceObject, VeltaNoTerminal)
            If SourceTerminal IsNot Nothing Then
                ' Indexing happens only for a terminal source with a header found, and it uses the
                ' same unscaled offset that was passed to drawing.
                ReferenceTerminalStripHeader.BridgeRenderer.IndexTerminal(SourceTerminal, Me, ItemUnscaledOffSet)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans child texts whose name contains cstBridgePositionTextName. Removing that marker must
    ''' leave an integer, which is compared with JunctionIndex. For example, the marker followed by
    ''' "3" answers index 3, and the first match returns that text's stored position. Names that
    ''' fail to convert are skipped. No match, or any error during the scan, yields an empty Point.
    ''' </summary>
    Public Function GetBridgeBasePosition(ByVal JunctionIndex As Integer) As Point
        GetBridgeBasePosition = New Point()
        Try
            For Each GraphicalObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
                Dim BaseText As VeltaNoTextObject = TryCast(GraphicalObject, VeltaNoTextObject)
                If BaseText IsNot Nothing Then
                    If BaseText.Name(True).Contains(cstBridgePositionTextName) Then
                        'this is the right text
                        Try
                            Dim ReadJunctionIndex As Integer = CInt(BaseText.Name(True).Replace(cstBridgePositionTextName, ""))
                            If ReadJunctionIndex = JunctionIndex Then Return BaseText.StoredPosition
                        Catch ex As Exception
                            'bad name, just discard it
                        End Try
                    End If
                End If
            Next
        Catch ex As Exception
            Return New Point()
        End Try
    End Function

End Class
