Imports RalraRia
Imports System.Collections.Generic
Imports System.Windows.Forms

''' <summary>
''' Folder; the glue to hierarchical objects
''' </summary>
''' <remarks></remarks>
Public Class VeltaNoFolder
    Inherits VeltaNoWorkObject

    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Create a new folder
    ''' </summary>
    ''' <param name="Parent"></param>
    ''' <param name="ClassName"></param>
    ''' <param name="ReferenceWorkBlock"></param>
    ''' <param name="IsSystem"></param>
    ''' <param name="ReadOnly"></param>
    ''' <param name="FromDerivedClass"></param>
    ''' <remarks></remarks>
    Sub New(ByVal Parent As VeltaNoObject,
            Optional ByVal ClassName As String = "Folder",
            Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing,
            Optional ByVal IsSystem As Boolean = False,
            Optional ByVal [ReadOnly] As Boolean = False,
            Optional ByVal FromDerivedClass As Boolean = False)
        ' The closing True keeps the base constructor from raising the child-added event; this
        ' constructor raises it instead.
        MyBase.New(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], True)

        If MyBase.CreationError Then Exit Sub

        'Raise Child Added event
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    Private _CashedName As String
    Private _CashedNamePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Public Property Name() As String
        Get
            ' The cache is keyed on the property definition, not on the value, so a Nothing
            ' name is cached like any other value.
            If _CashedNamePropertyDefinition Is Nothing Then
                _CashedNamePropertyDefinition = [Class]("Name")
                _CashedName = _CashedNamePropertyDefinition.GetValue(Me)
            End If
            Return _CashedName
        End Get
        Set(ByVal value As String)
            ' Clearing the definition makes the next read fetch the newly set value.
            [Class]("Name").SetValue(Me, value)
            _CashedNamePropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Returns parent folder (Nothing if does not exist)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ParentFolder() As VeltaNoFolder
        Get
            Return TryCast(Parent, VeltaNoFolder)
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            ' Only one level of parent is added, because the parent's label is read without
            ' the extended flag. For folders A/B/C, C shows "B/C".
            If ParentFolder IsNot Nothing And UseExtendedLabel Then
                Return ParentFolder.DisplayedLabel & "/" & Name
            Else
                Return Name
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns a collection of child sheets.
    ''' Similar to children works objects but cashed to only include VeltaNoSheets
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _ChildrenSheets As VeltaNoDictionary
    Public ReadOnly Property ChildrenSheets() As VeltaNoDictionary
        Get
            ' Built once from ChildrenWorkObjects, keeping only sheets. After that it is kept
            ' up to date by the add and remove overrides and dropped by ResetCashedValues.
            If _ChildrenSheets Is Nothing Then
                _ChildrenSheets = New VeltaNoDictionary
                For Each Child As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim ChildSheet As VeltaNoSheet = TryCast(Child, VeltaNoSheet)
                    If ChildSheet IsNot Nothing Then _ChildrenSheets.Add(ChildSheet)
                Next
            End If
            Return _ChildrenSheets
        End Get
    End Property

    ''' <summary>
    ''' Returns a collection of child folders.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _ChildrenFolders As VeltaNoDictionary
    Public ReadOnly Property ChildrenFolders() As VeltaNoDictionary
        Get
            ' Built lazily in the same way as ChildrenSheets, keeping only folders.
            If _ChildrenFolders Is Nothing Then
                _ChildrenFolders = New VeltaNoDictionary
                For Each Child As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim ChildFolder As VeltaNoFolder = TryCast(Child, VeltaNoFolder)
                    If ChildFolder IsNot Nothing Then _ChildrenFolders.Add(ChildFolder)
                Next
            End If
            Return _ChildrenFolders
        End Get
    End Property

    ''' <summary>
    ''' Obtain the work object object corresponding to this object's folder parent
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ParentSystem() As VeltaNoSystem
        Get
            'Recursivelly get parent folder until not folder is found
            Dim Obj As VeltaNoObject = Parent
            ' Climbs through folders only. The first ancestor that is neither a folder nor a
            ' system, or a missing parent, ends the walk with Nothing.
            While True
                Dim ParentSys As VeltaNoSystem = TryCast(Obj, VeltaNoSystem)
                If ParentSys IsNot Nothing Then Return ParentSys
                Dim ParentF As VeltaNoFolder = TryCast(Obj, VeltaNoFolder)
                If ParentF IsNot Nothing Then Obj = ParentF.Parent Else Exit While
            End While

            'If not in a system or root folder is system, then no system then return nothing.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reset cached property
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        ' If the base reset fails, return False and leave the local caches as they are.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        ' Dropping the definition forces Name to be read again; the child lists are rebuilt on
        ' their next access.
        _CashedNamePropertyDefinition = Nothing
        _ChildrenFolders = Nothing
        _ChildrenSheets = Nothing

        ' A non-root folder also resets its absolute parent, without children, and shares
        ' AlreadyResetObjects with it.
        If Not IsRootObject Then
            'Reset the absolute parent caches
            Me.AbsoluteParent.ResetCashedValues(False, AlreadyResetObjects)
        End If
        Return True
    End Function

    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        ' Only a change to the Name definition this folder cached invalidates the name.
        If ReferencePropertyDefinition Is _CashedNamePropertyDefinition Then _CashedNamePropertyDefinition = Nothing
    End Sub

    ''' <summary>
    ''' Adds the specified object to children cash
    ''' </summary>
    ''' <param name="AddedObject"></param>
    ''' <remarks></remarks>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        ' Only lists that are already built are patched; an unbuilt list picks up the object
        ' when it is first read. The ID check keeps an object from being added twice.
        If _ChildrenFolders IsNot Nothing Then
            Dim AddedFolder As VeltaNoFolder = TryCast(AddedObject, VeltaNoFolder)
            If AddedFolder IsNot Nothing Then
                If Not _ChildrenFolders.ContainsKey(AddedFolder.ID) Then _ChildrenFolders.Add(AddedFolder)
            End If
        End If
        If _ChildrenSheets IsNot Nothing Then
            Dim AddedSheet As VeltaNoSheet = TryCast(AddedObject, VeltaNoSheet)
            If AddedSheet IsNot Nothing Then
                If Not _ChildrenSheets.ContainsKey(AddedSheet.ID) Then _ChildrenSheets.Add(AddedSheet)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Remove the specified object from cash
    ''' </summary>
    ''' <param name="RemovedObject"></param>
    ''' <remarks></remarks>
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        ' As with adding, unbuilt lists are left alone, and objects not present are ignored.
        If _ChildrenFolders IsNot Nothing Then
            Dim RemovedFolder As VeltaNoFolder = TryCast(RemovedObject, VeltaNoFolder)
            If RemovedFolder IsNot Nothing Then
                If _ChildrenFolders.ContainsKey(RemovedFolder.ID) Then _ChildrenFolders.Remove(RemovedFolder)
            End If
        End If

        If _ChildrenSheets IsNot Nothing Then
            Dim RemovedSheet As VeltaNoSheet = TryCast(RemovedObject, VeltaNoSheet)
            If RemovedSheet IsNot Nothing Then
                If _ChildrenSheets.ContainsKey(RemovedSheet.ID) Then _ChildrenSheets.Remove(RemovedSheet)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Overrides delete object method
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        ' A delete from a cut skips both the prompt and the removal of child graphical
        ' objects.
        If Not DeleteFromCutOperation Then
            ' The prompt appears only when a UI is active and confirmation is requested.
            ' Answering No cancels the whole delete.
            If Session.ActiveUI IsNot Nothing And ConfirmationMessage Then
                If Session.ShowMessage("All sheets and sub-folders will be deleted.<br><br>Do you wish to continue?", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                Else
                    Exit Sub
                End If
            End If

            'Delete all child graphical objects
            Dim ChildDisplayedObjects As New VeltaNoDictionary
            ' The children are copied into a separate list first, because deleting a child can
            ' change ChildrenGraphicalObjects while it is being enumerated.
            For Each ChildDO As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
                ChildDisplayedObjects.Add(ChildDO)
            Next
            For Each ChildDO As VeltaNoGraphicalObject In ChildDisplayedObjects.List
                ChildDO.DeleteObject(True, False, True)
            Next
        End If

        ' The base delete runs after the children in every path, including cut and
        ' cancelled-free paths.
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
    End Sub


    ''' <summary>
    ''' Overrides the simple copy operation are recursivelly call copy on children; keeping hirearchical structure
    ''' </summary>
    ''' <param name="ClearCopiedObjectList"></param>
    ''' <param name="ForceCTRLPressed"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)
        ' The folder copies itself first, then its sub-folders recursively, then its own
        ' sheets, so the hierarchy is copied depth-first.
        MyBase.Copy(ClearCopiedObjectList, ForceCTRLPressed)

        For Each ChildFolder As VeltaNoFolder In ChildrenFolders.List
            ChildFolder.Copy(False, True)
        Next

        For Each ChildSheet As VeltaNoSheet In ChildrenSheets.List
            ChildSheet.Copy(False, True)
        Next
    End Sub


    ''' <summary>
    ''' Create a new grouping window in the specified parent system
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CreateGrouping() As VeltaNoGraphicalGrouping
        'Obtain the object parent system
        Dim ParentSys As VeltaNoSystem = ParentSystem
        ' A folder that is not under a system cannot hold a grouping and returns Nothing.
        If ParentSys Is Nothing Then Return Nothing

        Return New VeltaNoGraphicalGrouping(Me)
    End Function

End Class
