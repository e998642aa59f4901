Imports ElviNo.SkyCadInterfaces
Imports WW.Math
Imports WW.Cad.Geometry2D

''' <summary>
''' Selection that keeps its items under a common parent in the drawing hierarchy.
''' ParenthoodReferenceDictionary holds that parent's path. ParenthoodLevel is how many trailing
''' entries are dropped from an item's path to compare it with that path.
''' </summary>
Public Class SkyCadSelectedUIItemList

#Region "Contained Types"
    Private Enum SelectionTestResults
        AddToSelectedObjects
        ClearSelectionBeforeAddToSelectedObjects
        AddToSelectedObjectsAndResetParenthood
        CancelItemSelection
    End Enum
#End Region

#Region "Contained objects"
    Private _InnerList As New List(Of ISkyCadUIItem)
    Private _ParenthoodReferenceDictionary As New SkyCadDictionary
#End Region

#Region "Contained properties"
    Private _ParenthoodLevel As Integer = 1
#End Region

#Region "Exposed properties"
    Public ReadOnly Property InnerList() As List(Of ISkyCadUIItem)
        Get
            Return _InnerList
        End Get
    End Property

    ''' <summary>
    ''' An index past the end returns Nothing instead of throwing. A negative index still throws.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As ISkyCadUIItem
        Get
            If Index < Me.InnerList.Count Then
                Return Me.InnerList.Item(Index)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return Me.InnerList.Count
        End Get
    End Property

    Private ReadOnly Property ParenthoodReferenceDictionary() As SkyCadDictionary
        Get
            Return _ParenthoodReferenceDictionary
        End Get
    End Property

    ''' <summary>
    ''' Never below 1, so at least the item itself is always dropped from its path.
    ''' </summary>
    Private Property ParenthoodLevel() As Integer
        Get
            Return _ParenthoodLevel
        End Get
        Set(ByVal value As Integer)
            _ParenthoodLevel = value
            If _ParenthoodLevel < 1 Then _ParenthoodLevel = 1
        End Set
    End Property
#End Region

#Region "Exposed methods"
    ''' <summary>
    ''' With MultiSelect False the selection is always replaced. Whenever one item is left, the
    ''' reference path is rebuilt from it.
    ''' </summary>
    Public Sub Add(ByVal Item As ISkyCadUIItem, Optional ByVal MultiSelect As Boolean = True)
        If MultiSelect Then
            Select Case Me.CheckParenthoodCompatibility(Item)
                Case SelectionTestResults.AddToSelectedObjects
                    _InnerList.Add(Item)
                Case SelectionTestResults.ClearSelectionBeforeAddToSelectedObjects
                    _InnerList.Clear()
                    _InnerList.Add(Item)
                Case SelectionTestResults.CancelItemSelection
                Case SelectionTestResults.AddToSelectedObjectsAndResetParenthood
                    ' The reference is narrowed to the common ancestor of the current parent and
                    ' the new item. An item without a source object replaces the selection
                    ' instead.
                    If Item.SourceSkyCadObject IsNot Nothing Then
                        Me.SetParenthoodHierarchy(Item.SourceSkyCadObject.HierarchicalPathByObjects())
                    Else
                        _InnerList.Clear()
                    End If
                    _InnerList.Add(Item)
            End Select
        Else
            _InnerList.Clear()
            _InnerList.Add(Item)
        End If

        If _InnerList.Count = 1 Then
            Me.SetParenthoodHierarchy()
        End If

    End Sub

    ''' <summary>
    ''' Graphical editor items get Remove before the list, the reference path and the level are
    ''' reset.
    ''' </summary>
    Public Sub Clear()
        For Index = Me.Count - 1 To 0 Step -1
            Dim CurrentItem = Me.InnerList(Index)
            Dim TempEditorItem As ISkyCadGraphicalEditorItem = TryCast(CurrentItem, ISkyCadGraphicalEditorItem)
            If TempEditorItem IsNot Nothing Then
                TempEditorItem.Remove()
            End If
        Next
        _InnerList.Clear()
        _ParenthoodReferenceDictionary.Clear()
        _ParenthoodLevel = 1
    End Sub

    ''' <summary>
    ''' Does not recompute the reference path or the level.
    ''' </summary>
    Public Sub Remove(ByVal Item As ISkyCadUIItem)
        Me.InnerList.Remove(Item)
    End Sub

    Public Function Contains(ByVal Item As ISkyCadUIItem) As Boolean
        Return Me.InnerList.Contains(Item)
    End Function

    Public Function ContainsSkyCadObject(ByVal CurrentObject As SkyCadObject) As Boolean
        For Each CurrentItem In Me.InnerList
            If CurrentItem.SourceSkyCadObject Is CurrentObject Then Return True
        Next
        Return False
    End Function
#End Region

#Region "Private methods"

    ''' <summary>
    ''' Order matters. PLC I/O, groupings, layout blocks, connection ports and non-editor sheets are
    ''' always added. Text objects are added freely only while every selected item is text.
    ''' Everything else goes through the path test. Any exception means replacing the selection.
    ''' </summary>
    Private Function CheckParenthoodCompatibility(ByVal ItemToList As ISkyCadUIItem) As SelectionTestResults
        Try
            Select Case True
                Case ItemToList.SourceSkyCadObject Is Nothing : Return SelectionTestResults.ClearSelectionBeforeAddToSelectedObjects
                Case TypeOf ItemToList.SourceSkyCadObject Is SkyCadPLCIO : Return SelectionTestResults.AddToSelectedObjects
                Case TypeOf ItemToList.SourceSkyCadObject Is SkyCadGraphicalGrouping : Return SelectionTestResults.AddToSelectedObjects
                Case TypeOf ItemToList.SourceSkyCadObject Is SkyCadLayoutBlock : Return SelectionTestResults.AddToSelectedObjects
                Case TryCast(ItemToList, ISkyCadGraphicalEditorItem) Is Nothing AndAlso TryCast(ItemToList.SourceSkyCadObject, SkyCadSheet) IsNot Nothing : Return SelectionTestResults.AddToSelectedObjects
                Case TypeOf ItemToList.SourceSkyCadObject Is SkyCadConnectionPort : Return SelectionTestResults.AddToSelectedObjects
                Case TypeOf ItemToList.SourceSkyCadObject Is SkyCadTextObject
                    Dim NonTextItemFound As Boolean = False
                    For Each CurrentItem In _InnerList
                        If TryCast(CurrentItem.SourceSkyCadObject, SkyCadTextObject) Is Nothing Then
                            NonTextItemFound = True
                            Exit For
                        End If
                    Next
                    If Not NonTextItemFound Then Return SelectionTestResults.AddToSelectedObjects
            End Select


            ' Example: the path [Project, Sheet, Group, Item] with level 1 becomes [Project,
            ' Sheet, Group], which is then compared with the reference by Signature.
            Dim TempDictionary As SkyCadDictionary = ItemToList.SourceSkyCadObject.HierarchicalPathByObjects
            If TempDictionary.Count = 0 Then Return SelectionTestResults.ClearSelectionBeforeAddToSelectedObjects
            For Index = 1 To Me.ParenthoodLevel
                If TempDictionary.Count > 0 Then TempDictionary.Remove(TempDictionary.Count - 1)
            Next
            If TempDictionary.Signature = Me.ParenthoodReferenceDictionary.Signature Then
                Return SelectionTestResults.AddToSelectedObjects
            ElseIf Me.ParenthoodReferenceDictionary.Count > 0 AndAlso _
                TempDictionary.Count > Me.ParenthoodReferenceDictionary.Count AndAlso _
                TempDictionary.Signature.Contains(Me.ParenthoodReferenceDictionary.Signature) Then
                Return SelectionTestResults.CancelItemSelection
            ElseIf Me.InnerList.Count = 1 Then  'If another item from another parent is already present in the list...
                Dim ExistingUIItem As ISkyCadUIItem = Me.InnerList.Item(0)
                If ExistingUIItem.SourceSkyCadObject IsNot Nothing Then
                    Dim ExistingUIItemHierarchy = ExistingUIItem.SourceSkyCadObject.HierarchicalPathByObjects
                    Dim ItemToAddHierarchy = ItemToList.SourceSkyCadObject.HierarchicalPathByObjects
                    If ExistingUIItemHierarchy.Count <> ItemToAddHierarchy.Count Then
                        Return SelectionTestResults.ClearSelectionBeforeAddToSelectedObjects
                    ElseIf ExistingUIItemHierarchy.List.Item(0) Is Me.ParenthoodReferenceDictionary.List.Item(0) Then
                        Return SelectionTestResults.AddToSelectedObjectsAndResetParenthood
                    End If

                End If

            End If
            Return SelectionTestResults.ClearSelectionBeforeAddToSelectedObjects
        Catch ex As Exception
            Return SelectionTestResults.ClearSelectionBeforeAddToSelectedObjects
        End Try
    End Function

    ''' <summary>
    ''' The given path is trimmed to the reference's length. Reference entries that differ are then
    ''' dropped from the end. Example: reference [A,B,C] and path [A,B,D,E] trim to [A,B,D], the
    ''' reference becomes [A,B], and the level becomes 3-2+1 = 2. The given dictionary is modified.
    ''' </summary>
    Private Sub SetParenthoodHierarchy(Optional ByVal ReferenceDictionary As SkyCadDictionary = Nothing)
        Try
            If ReferenceDictionary IsNot Nothing Then
                Dim Difference = ReferenceDictionary.Count - _ParenthoodReferenceDictionary.Count
                For Index = 1 To Difference
                    ReferenceDictionary.Remove(ReferenceDictionary.List.Item(ReferenceDictionary.Count - Index))
                Next
                Dim TempDictionary As New SkyCadDictionary
                For Index = _ParenthoodReferenceDictionary.Count - 1 To 0 Step -1
                    If ReferenceDictionary.List.Item(Index) IsNot _ParenthoodReferenceDictionary.List.Item(Index) Then
                        TempDictionary.Add(_ParenthoodReferenceDictionary.List.Item(Index), "")
                    Else
                        Exit For
                    End If
                Next
                For Each CurrentSkyCadObject In TempDictionary.List
                    _ParenthoodReferenceDictionary.Remove(CurrentSkyCadObject)
                Next
                If ReferenceDictionary.Count > _ParenthoodReferenceDictionary.Count Then
                    _ParenthoodLevel = ReferenceDictionary.Count - _ParenthoodReferenceDictionary.Count + 1
                End If
            Else
                ' Without an argument, the reference is the first item's path minus
                ' InducedParenthoodLevel trailing entries. Any failure leaves the reference empty.
                If _InnerList.Count = 0 Then
                    _ParenthoodReferenceDictionary.Clear()
                    Exit Sub
                End If
                Dim CurrentUIItem As ISkyCadUIItem = _InnerList.Item(0)
                _ParenthoodLevel = CurrentUIItem.InducedParenthoodLevel
                If CurrentUIItem Is Nothing OrElse CurrentUIItem.SourceSkyCadObject Is Nothing Then _ParenthoodReferenceDictionary.Clear()

                _ParenthoodReferenceDictionary = CurrentUIItem.SourceSkyCadObject.HierarchicalPathByObjects
                For Index = 1 To Me.ParenthoodLevel
                    If _ParenthoodReferenceDictionary.Count > 0 Then _ParenthoodReferenceDictionary.Remove(_ParenthoodReferenceDictionary.Count - 1)
                Next
            End If
        Catch ex As Exception
            _ParenthoodReferenceDictionary.Clear()
        End Try
    End Sub

#End Region


End Class
