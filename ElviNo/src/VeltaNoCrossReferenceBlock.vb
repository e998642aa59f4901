' A graphical block that labels itself with its catalogue ID and can be assigned to a connection
' point group class from a ribbon button. GetRibbonTemplate adds a button whose function-call
' constant ExecuteFunctionCall routes to AssignToConnectionPointGroupClass. That method lets the
' user pick a subclass of "Connection point group", removes the class's existing cross-reference
' block, then copies this block and pastes it onto the chosen class. CanPasteOn is what permits
' that paste on such classes. GetExportedObjects shifts the base class's exported geometry by the
' block's position on the drawing.
Imports System.Drawing

Public Class VeltaNoCrossReferenceBlock
    Inherits VeltaNoGraphicalBlock

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        Call MyBase.New(BlankCreationFlag)
    End Sub


    ''' <summary>
    ''' FromDerivedClass lets a subclass constructor skip the child-added event, so the parent is
    ''' told once, after the most derived constructor has finished. The base is always passed True
    ''' so that it does not raise the event itself.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, _
                   ByVal SubObjects As List(Of VeltaNoGraphicalObject), _
                   ByVal ContextGraphicalElement As VeltaNoGraphicalElement, _
                   Optional ByVal GraphicalBlockClassName As String = "Cross-reference block", _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False, _
                   Optional ByVal ReferencePoint As Point = Nothing, _
                   Optional ByVal ParentWorkObject As VeltaNoWorkObject = Nothing)

        Call MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, ReferencePoint)

        If FromDerivedClass = False Then
            Call Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub



    ''' <summary>
    ''' Returns the catalogue ID of the cross-reference block
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            ' The label is the value of the catalogue ID property, and GetFirstLevelDisplayedLabel
            ' returns this same text.
            Return CatalogueIDProperty.GetValue(Me)
        End Get
    End Property

    Public Overrides ReadOnly Property CanScale() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The template is built on the inherited one so base items stay. The GetOrCreate calls reuse
    ''' an existing "Home" tab and section rather than adding duplicates.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate

        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        Dim RibbonTab As VeltaNoRibbonTab

        RibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim RibbonTabSection As VeltaNoRibbonTabSection

        RibbonTabSection = RibbonTab.GetOrCreateSection("Cross-reference block section")

        ' The button carries cstAssignToConnectionPointGroupClass, the same constant that
        ' ExecuteFunctionCall matches to route the click back to this block. Multiple callers are
        ' set to Disallowed.
        Call RibbonTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "AssignToConnectionPointGroup", VeltaNoRibbonItem.Sizes.Large, "Assign to connection point group class", Me, cstAssignToConnectionPointGroupClass)

        Return UIMenuAndRibbonTemplate

    End Function

    ''' <summary>
    ''' Only the assign-to-group call is handled here; every other function call falls through to
    ''' the base class.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstAssignToConnectionPointGroupClass
                AssignToConnectionPointGroupClass()
            Case Else
                Call MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub

    ''' <summary>
    ''' Each early exit (cancel, empty selection, a non-class item, an empty paste or a pasted
    ''' object that is not a cross-reference block) ends the method without the steps that follow
    ''' it.
    ''' </summary>
    Private Sub AssignToConnectionPointGroupClass()

        ' The class is looked up by exact name in the environment. CanPasteOn tests against the
        ' same name, so the two strings must stay in step.
        Dim ConnectionPointGroupClass As VeltaNoClass = Me.Environment(True).GetClassByName("Connection point group")

        Dim ExplorerQuery As VeltaNoExplorerQuery = ConnectionPointGroupClass.ExplorerQueries(Nothing)("SubClassList")

        Dim SelectedClass As VeltaNoClass
        Dim ExplorerResult As List(Of VeltaNoObject)

        ' The explorer opens as a dialog listing the group class's subclasses, and only the first
        ' selected item is used.
        ExplorerResult = Session.ActiveUI.ShowExplorer(ConnectionPointGroupClass, VeltaNoInterfaces.VeltaNoViewSetups.Dialog, VeltaNoInterfaces.TreeViewSetups.ExplorerMode, "", ExplorerQuery, True)

        'Return if no class selected or the cancel button hit
        If ExplorerResult Is Nothing OrElse ExplorerResult.Count = 0 Then
            Exit Sub
        End If

        'Set the class
        SelectedClass = TryCast(ExplorerResult(0), VeltaNoClass)

        If SelectedClass Is Nothing Then
            Exit Sub
        End If

        ' The class's previous block is deleted without a refresh and without a confirmation
        ' message, before the new copy is pasted.
        If SelectedClass.CrossReferenceBlock IsNot Nothing Then
            'Remove the old cross-reference block
            Call SelectedClass.CrossReferenceBlock.DeleteObject(False, False)
        End If

        ' InternalCopy must run before Paste, which produces the new objects from that copy. The
        ' first pasted object is expected to be the new cross-reference block.
        Call InternalCopy()
        Dim NewList As List(Of VeltaNoObject) = SelectedClass.Paste(True, True, True)

        If NewList Is Nothing OrElse NewList.Count = 0 Then
            Exit Sub
        End If

        Dim CrossReferenceBlock As VeltaNoCrossReferenceBlock = TryCast(NewList(0), VeltaNoCrossReferenceBlock)

        If CrossReferenceBlock Is Nothing Then
            Exit Sub
        End If

        CrossReferenceBlock.StoredPosition = Nothing 'To prevent it from having a stored position

    End Sub

    ''' <summary>
    ''' Pasting is allowed on any class that is a subclass of "Connection point group", which is
    ''' what lets the assign action paste onto the chosen class. Every other target gets the base
    ''' class's answer.
    ''' </summary>
    Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses

        Dim ContextualClass As VeltaNoClass = TryCast(ObjectToPasteOn, VeltaNoClass)

        If ContextualClass IsNot Nothing AndAlso ContextualClass.IsSubClassOf("Connection point group") Then
            Return AllowAsChildStatuses.Allow
        Else
            Return MyBase.CanPasteOn(ObjectToPasteOn)
        End If

    End Function


    ''' <summary>
    ''' Returns a base exported objects for this cross-reference.
    ''' </summary>
    ''' <param name="CrossReferencePosition">Gives the position of the cross-ref block</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject), ByVal CrossReferencePosition As Point) As List(Of VeltaNoExportedObject)

        'Get this cross-reference's clas exported objects
        Dim ClassExportedObjectsStartIndex As Integer = AlreadyExportedObjects.Count
        ' The start index is taken before the base call, so only the objects this call appends are
        ' shifted and earlier entries stay put. Example: if the list held 3 objects and the base
        ' appends 2, indices 3 and 4 are offset.
        AlreadyExportedObjects = MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)

        'Process each object exported by this cross-reference and bump its position by the cross-reference's position
        For ClassExportedObjectsIndex As Integer = ClassExportedObjectsStartIndex To AlreadyExportedObjects.Count - 1

            Dim ExportedObject As VeltaNoExportedObject
            ExportedObject = AlreadyExportedObjects(ClassExportedObjectsIndex)

            'Bump each point of this exported object
            For Index As Integer = 0 To ExportedObject.Points.Count - 1
                ' Point is a structure, so Offset changes only the local copy, and writing it back
                ' at the same index is what updates the exported object. Example: a point at (10,
                ' 20) with CrossReferencePosition (100, 50) becomes (110, 70).
                Dim Point As Point = ExportedObject.Points(Index)
                Call Point.Offset(CrossReferencePosition)
                ExportedObject.Points(Index) = Point
            Next

        Next

        Return AlreadyExportedObjects
    End Function

    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        Return DisplayedLabel
    End Function
End Class
