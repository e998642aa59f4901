' Keeps the current selection of UI items and decides, from the hierarchical paths of their source
' objects, whether a new item joins the selection, replaces it or is refused. The reference path
' is the first selected item's path trimmed by ParenthoodLevel levels. An item whose path, trimmed
' the same way, has the same Signature joins. Add asks CheckParenthoodCompatibility, changes the
' list, then rebuilds the reference from the single item whenever the list holds exactly one.
' Clear also calls Remove on each graphical editor item and resets the reference and level.
Imports ElviNo.VeltaNoInterfaces
Imports WW.Math
Imports WW.Cad.Geometry2D

Public Class VeltaNoSelectedUIItemList

#Region "Contained Types"
    Private Enum SelectionTestResults
        AddToSelectedObjects
        ClearSelectionBeforeAddToSelectedObjects
        AddToSelectedObjectsAndResetParenthood
        CancelItemSelection
    End Enum
#End Region

#Region "Contained objects"
    Private _InnerList As New List(Of IVeltaNoUIItem)
    ''' <summary>
    ''' The selection's reference path, compared by Signature with each candidate's trimmed path.
    ''' </summary>
    Private _ParenthoodReferenceDictionary As New VeltaNoDictionary
#End Region

#Region "Contained properties"
    ''' <summary>
    ''' How many trailing levels are trimmed from paths before they are compared.
    ''' </summary>
    Private _ParenthoodLevel As Integer = 1
#End Region

#Region "Exposed properties"
    Public ReadOnly Property InnerList() As List(Of IVeltaNoUIItem)
        Get
            Return _InnerList
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As IVeltaNoUIItem
        Get
            ' An index at or past Count gives Nothing; a negative index still throws from the
            ' list.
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

    Private ReadOnly Property ParenthoodReferenceDictionary() As VeltaNoDictionary
        Get
            Return _ParenthoodReferenceDictionary
        End Get
    End Property

    Private Property ParenthoodLevel() As Integer
        Get
            Return _ParenthoodLevel
        End Get
        Set(ByVal value As Integer)
            _ParenthoodLevel = value
            ' The setter keeps the level at 1 or more. The code below that writes _ParenthoodLevel
            ' directly skips this floor.
            If _ParenthoodLevel < 1 Then _ParenthoodLevel = 1
        End Set
    End Property
#End Region

#Region "Exposed methods"
    Public Sub Add(ByVal Item As IVeltaNoUIItem, Optional ByVal MultiSelect As Boolean = True)
        ' Without MultiSelect the item always replaces the whole selection.
        If MultiSelect Then
            Select Case Me.CheckParenthoodCompatibility(Item)
                Case SelectionTestResults.AddToSelectedObjects
                    _InnerList.Add(Item)
                Case SelectionTestResults.ClearSelectionBeforeAddToSelectedObjects
                    _InnerList.Clear()
                    _InnerList.Add(Item)
                ' A refused item leaves the list as it was.
                Case SelectionTestResults.CancelItemSelection
                Case SelectionTestResults.AddToSelectedObjectsAndResetParenthood
                    If Item.SourceVeltaNoObject IsNot Nothing Then
                        Me.SetParenthoodHierarchy(Item.SourceVeltaNoObject.HierarchicalPathByObjects())
                    Else
                        _InnerList.Clear()
                    End If
                    _InnerList.Add(Item)
            End Select
        Else
            _InnerList.Clear()
            _InnerList.Add(Item)
        End If

        ' A selection of exactly one item, whether newly added or left after a refusal, defines
        ' the reference path and level.
        If _InnerList.Count = 1 Then
            Me.SetParenthoodHierarchy()
        End If

    End Sub

    Public Sub Clear()
        ' Walking from the end keeps lower indexes valid if an item's Remove takes it out of this
        ' list.
        For Index = Me.Count - 1 To 0 Step -1
            Dim CurrentItem = Me.InnerList(Index)
            Dim TempEditorItem As IVeltaNoGraphicalEditorItem = TryCast(CurrentItem, IVeltaNoGraphicalEditorItem)
            If TempEditorItem IsNot Nothing Then
                TempEditorItem.Remove()
            End If
        Next
        _InnerList.Clear()
        _ParenthoodReferenceDictionary.Clear()
        _ParenthoodLevel = 1
    End Sub

    Public Sub Remove(ByVal Item As IVeltaNoUIItem)
        ' Only the list changes; the reference path and level stay until the next single-item Add
        ' or Clear.
        Me.InnerList.Remove(Item)
    End Sub

    Public Function Contains(ByVal Item As IVeltaNoUIItem) As Boolean
        Return Me.InnerList.Contains(Item)
    End Function

    Public Function ContainsVeltaNoObject(ByVal CurrentObject As VeltaNoObject) As Boolean
        For Each CurrentItem In Me.InnerList
            ' Matches by reference identity, not by equality.
            If CurrentItem.SourceVeltaNoObject Is CurrentObject Then Return True
        Next
        Return False
    End Function
#End Region

#Region "Private methods"

    Private Function CheckParenthoodCompatibility(ByVal ItemToList As IVeltaNoUIItem) As SelectionTestResults
        Try
            Select Case True
                ' Items without a source object always start a new selection. PLC IOs, groupings,
                ' layout blocks, connection ports, and sheets shown by non-editor items always
                ' join.
                Case ItemToList.SourceVeltaNoObject Is Nothing : Return SelectionTestResults.ClearSelectionBeforeAddToSelectedObjects
                Case TypeOf ItemToList.SourceVeltaNoObject Is VeltaNoPLCIO : Return SelectionTestResults.AddToSelectedObjects
                Case TypeOf ItemToList.SourceVeltaNoObject Is VeltaNoGraphicalGrouping : Return SelectionTestResults.AddToSelectedObjects
                Case TypeOf ItemToList.SourceVeltaNoObject Is VeltaNoLayoutBlock : Return SelectionTestResults.AddToSelectedObjects
                Case TryCast(ItemToList, IVeltaNoGraphicalEditorItem) Is Nothing AndAlso TryCast(ItemToList.SourceVeltaNoObject, VeltaNoSheet) IsNot Nothing : Return SelectionTestResults.AddToSelectedObjects
                Case TypeOf ItemToList.SourceVeltaNoObject Is VeltaNoConnectionPort : Return SelectionTestResults.AddToSelectedObjects
                Case TypeOf ItemToList.SourceVeltaNoObject Is VeltaNoTextObject
                    ' A text object joins when every selected item is a text object, including
                    ' when the list is empty. Otherwise it goes through the path test below.
                    Dim NonTextItemFound As Boolean = False
                    For Each CurrentItem In _InnerList
                        If TryCast(CurrentItem.SourceVeltaNoObject, VeltaNoTextObject) Is Nothing Then
                            NonTextItemFound = True
                            Exit For
                        End If
                    Next
                    If Not NonTextItemFound Then Return SelectionTestResults.AddToSelectedObjects
            End Select


            Dim TempDictionary As VeltaNoDictionary = ItemToList.SourceVeltaNoObject.HierarchicalPathByObjects
            If TempDictionary.Count = 0 Then Return SelectionTestResults.ClearSelectionBeforeAddToSelectedObjects
            ' Applies the same trimming that SetParenthoodHierarchy applies to the reference, so
            ' the two Signatures compare paths cut at the same level.
            For Index = 1 To Me.ParenthoodLevel
                If TempDictionary.Count > 0 Then TempDictionary.Remove(TempDictionary.Count - 1)
            Next
            If TempDictionary.Signature = Me.ParenthoodReferenceDictionary.Signature Then
                Return SelectionTestResults.AddToSelectedObjects
            ElseIf Me.ParenthoodReferenceDictionary.Count > 0 AndAlso _
                TempDictionary.Count > Me.ParenthoodReferenceDictionary.Count AndAlso _
                TempDictionary.Signature.Contains(Me.ParenthoodReferenceDictionary.Signature) Then
                ' A longer trimmed path whose Signature contains the reference Signature is
                ' refused, and the selection stays as it is.
                Return SelectionTestResults.CancelItemSelection
            ElseIf Me.InnerList.Count = 1 Then  'If another item from another parent is already present in the list...
                ' With one item selected from another parent, unequal path lengths restart the
                ' selection. If the existing item's first path entry is the reference's first
                ' entry, both items are kept and the reference is recomputed.
                Dim ExistingUIItem As IVeltaNoUIItem = Me.InnerList.Item(0)
                If ExistingUIItem.SourceVeltaNoObject IsNot Nothing Then
                    Dim ExistingUIItemHierarchy = ExistingUIItem.SourceVeltaNoObject.HierarchicalPathByObjects
                    Dim ItemToAddHierarchy = ItemToList.SourceVeltaNoObject.HierarchicalPathByObjects
                    If ExistingUIItemHierarchy.Count <> ItemToAddHierarchy.Count Then
                        Return SelectionTestResults.ClearSelectionBeforeAddToSelectedObjects
                    ElseIf ExistingUIItemHierarchy.List.Item(0) Is Me.ParenthoodReferenceDictionary.List.Item(0) Then
                        Return SelectionTestResults.AddToSelectedObjectsAndResetParenthood
                    End If

                End If

            End If
            Return SelectionTestResults.ClearSelectionBeforeAddToSelectedObjects
        Catch ex As Exception
            ' Any failure in the tests restarts the selection with the new item alone.
            Return SelectionTestResults.ClearSelectionBeforeAddToSelectedObjects
        End Try
    End Function

    Private Sub SetParenthoodHierarchy(Optional ByVal ReferenceDictionary As VeltaNoDictionary = Nothing)
        Try
            If ReferenceDictionary IsNot Nothing Then
                ' Trims the passed dictionary in place to the reference's length, then drops
                ' trailing reference entries until the two agree at an index, leaving their common
                ' part. Example: with reference [R, A, B] and path [R, A, C, X], X is cut and B is
                ' dropped because it differs from C. A matches, so the reference becomes [R, A]
                ' and the level becomes 3 - 2 + 1 = 2.
                Dim Difference = ReferenceDictionary.Count - _ParenthoodReferenceDictionary.Count
                For Index = 1 To Difference
                    ReferenceDictionary.Remove(ReferenceDictionary.List.Item(ReferenceDictionary.Count - 1))
                Next
                Dim TempDictionary As New VeltaNoDictionary
                For Index = _ParenthoodReferenceDictionary.Count - 1 To 0 Step -1
                    If ReferenceDictionary.List.Item(Index) IsNot _ParenthoodReferenceDictionary.List.Item(Index) Then
                        TempDictionary.Add(_ParenthoodReferenceDictionary.List.Item(Index), "")
                    Else
                        Exit For
                    End If
                Next
                For Each CurrentVeltaNoObject In TempDictionary.List
                    _ParenthoodReferenceDictionary.Remove(CurrentVeltaNoObject)
                Next
                If ReferenceDictionary.Count > _ParenthoodReferenceDictionary.Count Then
                    _ParenthoodLevel = ReferenceDictionary.Count - _ParenthoodReferenceDictionary.Count + 1
                End If
            Else
                If _InnerList.Count = 0 Then
                    _ParenthoodReferenceDictionary.Clear()
                    Exit Sub
                End If
                Dim CurrentUIItem As IVeltaNoUIItem = _InnerList.Item(0)
                ' Takes the level from the item itself and assigns the field directly, so the
                ' property setter's floor of 1 does not apply.
                _ParenthoodLevel = CurrentUIItem.InducedParenthoodLevel
                If CurrentUIItem Is Nothing OrElse CurrentUIItem.SourceVeltaNoObject Is Nothing Then _ParenthoodReferenceDictionary.Clear()

                ' The reference is replaced by the item's path, then cut by ParenthoodLevel
                ' trailing levels.
                _ParenthoodReferenceDictionary = CurrentUIItem.SourceVeltaNoObject.HierarchicalPathByObjects
                For Index = 1 To Me.ParenthoodLevel
                    If _ParenthoodReferenceDictionary.Count > 0 Then _ParenthoodReferenceDictionary.Remove(_ParenthoodReferenceDictionary.Count - 1)
                Next
            End If
        Catch ex As Exception
            ' Any failure leaves an empty reference.
            _ParenthoodReferenceDictionary.Clear()
        End Try
    End Sub

#End Region


End Class
