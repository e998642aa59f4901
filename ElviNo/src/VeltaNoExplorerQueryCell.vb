''' <summary>
''' One column of an explorer query: name, query, header text and edit flag, with
''' VeltaNoCustomRibbonItem children.
''' </summary>
Public Class VeltaNoExplorerQueryCell
    Inherits VeltaNoObject
    ''' <summary>
    ''' This function creates a blank object.
    ''' The blank object is used for pasting purposes.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' Creates a new instance in the environment
    ''' </summary>
    ''' <param name="Name">The name of the instance</param>
    ''' <param name="Query">The actual search query</param>
    Public Sub New(ByVal ParentQuery As VeltaNoExplorerQuery, _
                   Optional ByVal Name As String = "", _
                   Optional ByVal Query As String = "", _
                   Optional ByVal FromDerivedClass As Boolean = False, _
                   Optional ByVal ColumnHeaderText As String = "", _
                   Optional ByVal IsSystem As Boolean = False)

        'Call parent constructor
        MyBase.New(ParentQuery, IsSystem, False, True, Nothing, False, "")

        ' These go through the setters. In VB an empty string equals Nothing, so the default "" on
        ' a fresh cell writes nothing and the setting keeps its "" default.
        Me.Name = Name
        Me.Query = Query
        Me.ColumnHeaderText = ColumnHeaderText

        If FromDerivedClass = False Then
            'Raise child created event
            Parent(False).RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub
    ''' <summary>
    ''' Define system settings
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()
        'Call parent method
        MyBase.DefineSystemSettings()

        'Add settings to the instance
        AddSetting("Name", VeltaNoSetting.Types.Text, "", False, False, True, False)
        AddSetting("Query", VeltaNoSetting.Types.Text, "", False, False, True, False)
        AddSetting("Column Header Text", VeltaNoSetting.Types.Text, "", False, False, True, False)
        AddSetting("Allow edit", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True, False)
        AddSetting("Source object query", VeltaNoSetting.Types.Text, "", False, False, True, False)
    End Sub
    ''' <summary>
    ''' The query run on a row's object to find the object the cell's custom ribbon items act on;
    ''' "" means the row's object itself.
    ''' </summary>
    Public ReadOnly Property SourceObjectQuery As String
        Get
            Dim SourceObjectQuerySetting As VeltaNoSetting = GetSettingByName("Source object query")
            If SourceObjectQuerySetting Is Nothing Then Return ""
            Return SourceObjectQuerySetting.Value
        End Get
    End Property
    Public Property Name As String
        Get
            ' The cached value is read once and cleared only by ResetCashedValues.
            If _CashedName Is Nothing Then _CashedName = GetSettingByName("Name").Value
            Return _CashedName
        End Get
        Set(value As String)
            ' Compared against the cache, not the setting. An unloaded cache (Nothing) matches
            ' only "", so any other value is written.
            If value = _CashedName Then Exit Property

            GetSettingByName("Name").Value = value
            RaiseEvent_ObjectValueChanged(Nothing)
        End Set
    End Property
    Public Property Query As String
        Get
            If _CashedQuery Is Nothing Then _CashedQuery = GetSettingByName("Query").Value
            Return _CashedQuery
        End Get
        Set(value As String)
            If value = _CashedQuery Then Exit Property

            GetSettingByName("Query").Value = value
            RaiseEvent_ObjectValueChanged(Nothing)
        End Set
    End Property
    Public Property ColumnHeaderText As String
        Get
            If _ColumnHeaderText Is Nothing Then _ColumnHeaderText = GetSettingByName("Column Header Text").Value(False)
            Return _ColumnHeaderText
        End Get
        Set(value As String)
            If value = _ColumnHeaderText Then Exit Property

            GetSettingByName("Column Header Text").Value = value
            RaiseEvent_ObjectValueChanged(Nothing)
        End Set
    End Property
    Public ReadOnly Property CustomRibbonItems As VeltaNoDictionary
        Get
            ' Built lazily from children. The cache is dropped when a child is added or removed,
            ' or when caches are reset.
            If _CashedCustomRibbonItems Is Nothing Then
                _CashedCustomRibbonItems = New VeltaNoDictionary

                For Each Child As VeltaNoObject In Children.List
                    Dim CustomRibbonItem As VeltaNoCustomRibbonItem = TryCast(Child, VeltaNoCustomRibbonItem)
                    If CustomRibbonItem Is Nothing Then Continue For
                    ' For a repeated name only the first item, in child order, is kept.
                    If _CashedCustomRibbonItems.ContainsKey(CustomRibbonItem.Name) = True Then Continue For

                    'If we get here then add the custom ribbon item
                    _CashedCustomRibbonItems.Add(CustomRibbonItem, CustomRibbonItem.Name)
                Next
            End If
            Return _CashedCustomRibbonItems
        End Get
    End Property
    Public Property AllowEdit As Boolean
        Get
            If _CashedAllowEditSetting Is Nothing Then
                _CashedAllowEditSetting = GetSettingByName("Allow edit")
                ' Only an exact cstVeltaNoTRUE reads as True. Any other stored value, including
                ' empty, reads as False.
                Select Case _CashedAllowEditSetting.Value
                    Case cstVeltaNoTRUE
                        _CashedAllowEdit = True
                    Case Else
                        _CashedAllowEdit = False
                End Select
            End If
            Return _CashedAllowEdit
        End Get
        Set(value As Boolean)
            ' The getter loads the cache first if needed, so the comparison is against the stored
            ' value.
            If value = AllowEdit Then Exit Property

            _CashedAllowEditSetting = GetSettingByName("Allow edit")
            Select Case value
                Case True
                    _CashedAllowEditSetting.Value = cstVeltaNoTRUE
                Case Else
                    _CashedAllowEditSetting.Value = cstVeltaNoFALSE
            End Select
            ' Clearing the setting reference forces the next read to reparse the stored value and
            ' refresh _CashedAllowEdit.
            _CashedAllowEditSetting = Nothing
        End Set
    End Property
    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return Name
        End Get
    End Property
    ''' <summary>
    ''' Reset cashed values
    ''' </summary>
    ''' <param name="ResetChildrenCash">Indicates if the children cash should be reset</param>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, _
                                           Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' When the base declines, these caches are left as they are and False is returned.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        _CashedName = Nothing
        _CashedQuery = Nothing
        _ColumnHeaderText = Nothing
        _CashedCustomRibbonItems = Nothing
        Return True
    End Function
    ''' <summary>
    ''' (Overrides VeltaNoObject.AddObjectToChildrenCashes)
    ''' </summary>
    ''' <param name="AddedObject">The object that is added</param>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)

        'Reset cashed values
        _CashedCustomRibbonItems = Nothing
    End Sub
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)

        'Reset cashed values
        _CashedCustomRibbonItems = Nothing
    End Sub
    ''' <summary>
    ''' Returns the existing item whose name matches ignoring case and surrounding spaces, or
    ''' creates one. Name must not be Nothing when any ribbon item child exists, since it is
    ''' trimmed.
    ''' </summary>
    Public Function AddCustomRibbonItem(ByVal Name As String) As VeltaNoCustomRibbonItem
        Dim NewCustomRibbonItem As VeltaNoCustomRibbonItem = Nothing
        For Each Child As VeltaNoObject In Children.List
            NewCustomRibbonItem = TryCast(Child, VeltaNoCustomRibbonItem)
            If NewCustomRibbonItem IsNot Nothing Then
                If NewCustomRibbonItem.Name.Trim.ToUpper = Name.Trim.ToUpper Then
                    Exit For
                Else
                    ' Cleared so that after the loop a non-Nothing value always means a match.
                    NewCustomRibbonItem = Nothing
                End If
            End If
        Next
        If NewCustomRibbonItem Is Nothing Then NewCustomRibbonItem = New VeltaNoCustomRibbonItem(Me, Name, False, False, False)

        Return NewCustomRibbonItem
    End Function
    Public Overrides Sub Upgrade()
        MyBase.Upgrade()

        'Version 1.2.56 - Add allow edit to explorer query cell
        If RootObject.ShouldUpgrade("1.2.56") = True Then
            ' Cells stored before this setting existed get it with a False default, so AllowEdit
            ' reads False for them.
            AddSetting("Allow edit", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True, False)
        End If
    End Sub
    Public Overrides Function CanPasteOn(ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses
        ' Pasting onto an explorer query is always allowed. Other targets follow the base rules.
        If TypeOf (ObjectToPasteOn) Is VeltaNoExplorerQuery Then Return AllowAsChildStatuses.Allow

        Return MyBase.CanPasteOn(ObjectToPasteOn)
    End Function
    ''' <summary>
    ''' Package an object for export, this process makes a package object for all workobjects that 
    ''' perform a table connection
    ''' </summary>
    ''' <param name="SourceObjectToPackage">The object that is being packaged</param>
    ''' <param name="PackagedObjects">A dictionary already prepared or that will
    ''' be filled with objects that have already been packaged. The key is the
    ''' object id as defined in the source object starting from which the 
    ''' packaging happens. 
    ''' </param>
    Public Overrides Function Package(ByVal SourceObjectToPackage As VeltaNoWorkObject, _
                             Optional ByVal PackagedObjects As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        'Call parent function
        PackagedObjects = MyBase.Package(SourceObjectToPackage, PackagedObjects)

        'Check that the object has not been already packaged
        If PackagedObjects.ContainsKey(ID) = True Then Return PackagedObjects

        'Package parent object
        Dim CurrentQuery As VeltaNoExplorerQuery = TryCast(Parent(False), VeltaNoExplorerQuery)
        ' A cell without an explorer query parent is not packaged.
        If CurrentQuery Is Nothing Then Return PackagedObjects
        ' The parent is packaged first so its packaged copy exists to receive this cell.
        PackagedObjects = CurrentQuery.Package(SourceObjectToPackage, PackagedObjects)

        'Now create sub package stuff
        Dim CurrentQueryPackage As VeltaNoExplorerQuery = TryCast(PackagedObjects(CurrentQuery.ID, -1), VeltaNoExplorerQuery)
        ' If the parent produced no packaged query, the cell is skipped.
        If CurrentQueryPackage Is Nothing Then Return PackagedObjects
        Dim ExplorerQueryCellPackage As VeltaNoExplorerQueryCell = CurrentQueryPackage.AddQueryCell(Name, ColumnHeaderText, "")
        If ExplorerQueryCellPackage Is Nothing Then Return PackagedObjects
        ExplorerQueryCellPackage.Query = Query
        PackagedObjects.Add(ExplorerQueryCellPackage, ID)

        'Return packaged objects
        Return PackagedObjects
    End Function
    Private _CashedAllowEditSetting As VeltaNoSetting = Nothing
    Private _CashedName As String
    Private _CashedQuery As String
    Private _ColumnHeaderText As String
    Private _CashedAllowEdit As Boolean
    Private _CashedCustomRibbonItems As VeltaNoDictionary
End Class
