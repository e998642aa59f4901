''' <summary>
''' A named rule with a source and a destination cardinality, each limited to the list values N
''' and 1.
''' </summary>
Public Class VeltaNoCardinalityRule
    Inherits VeltaNoObject

    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub


    ''' <summary>
    ''' Both cardinalities default to N. With FromDerivedClass True, the parent is not notified
    ''' of the new child here.
    ''' </summary>
    Sub New(ByVal Parent As VeltaNoObject, ByVal Name As String, Optional SourceCardinality As String = "N", Optional DestinationCardinality As String = "N", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ObjectID As String = "")
        MyBase.New(Parent, IsSystem, [ReadOnly], False, Nothing, False, ObjectID)
        ' Name is written to the setting directly, since the Name property is read-only and
        ' cached.
        Me.GetSettingByName("Name").Value = Name
        Me.SourceCardinality = SourceCardinality
        Me.DestinationCardinality = DestinationCardinality
        If Session IsNot Nothing Then Session.LastCreatedObject = Me
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub

    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()

        AddSetting("Name", VeltaNoSetting.Types.Text, "", False, False)
        ' The allowed values are a CRLF-separated list, N and 1, with N as the default.
        AddSetting("Source cardinality", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, "N" & vbCrLf & "1", "N")
        AddSetting("Destination cardinality", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, "N" & vbCrLf & "1", "N")

    End Sub

    Public ReadOnly Property Name As String
        Get
            ' The name is read once and cached until ResetCashedValues. A missing Name setting
            ' caches an empty string.
            If _CashedName Is Nothing Then
                Dim NameSetting As VeltaNoSetting = Me.GetSettingByName("Name")
                If Not NameSetting Is Nothing Then
                    _CashedName = NameSetting.Value
                Else
                    _CashedName = ""
                End If
            End If
            Return _CashedName
        End Get
    End Property

    Public Property SourceCardinality As String
        Get
            Return Me.GetSettingByName("Source cardinality").Value
        End Get
        Set(ByVal value As String)
            Dim Cardinality As VeltaNoSetting = Me.GetSettingByName("Source cardinality")
            ' An equal value returns at once. Otherwise the value is matched against the list,
            ' trimmed and case-insensitive, but stored exactly as passed: " n " is accepted
            ' and stored as " n ".
            If value = Cardinality.Value Then Return
            For Each ValueInList As String In Cardinality.List(Me)
                If ValueInList.Trim.ToUpper = value.Trim.ToUpper Then
                    Cardinality.Value = value
                    Return
                End If
            Next
            ' An unmatched value shows a message and leaves the setting unchanged. No
            ' exception is raised.
            Session.ShowMessage("Invalid value ('" & value & "') for cardinality.  Must be 'N' or '1'.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End Set
    End Property

    Public Property DestinationCardinality As String
        Get
            Return Me.GetSettingByName("Destination cardinality").Value
        End Get
        Set(ByVal value As String)
            Dim Cardinality As VeltaNoSetting = Me.GetSettingByName("Destination cardinality")
            If value = Cardinality.Value Then Return
            For Each ValueInList As String In Cardinality.List(Me)
                If ValueInList.Trim.ToUpper = value.Trim.ToUpper Then
                    Cardinality.Value = value
                    Return
                End If
            Next
            Session.ShowMessage("Invalid value ('" & value & "') for cardinality.  Must be 'N' or '1'.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End Set
    End Property

    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return Name
        End Get
    End Property

    Public Overrides ReadOnly Property IconName As String
        Get
            Return "CardinalityRuleSmall"
        End Get
    End Property

    Private _CashedName As String

    ''' <summary>
    ''' resets all cashedvalues, or all cashed values including children cashed values
    ''' </summary>
    ''' <param name="ResetChildrenCash"></param>
    ''' <returns>True if successful</returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        'Call base method
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedName = Nothing
        Return True

    End Function


#Region "Packaged Object"
    ''' <summary>
    ''' Each early return leaves the rule out of the collection, which marks it as not packaged:
    ''' already present by ID, no package at List(0), or a package value with the same name.
    ''' </summary>
    Public Overrides Function Package(SourceObjectToPackage As VeltaNoWorkObject, Optional PackagedObjects As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        'Call base method

        PackagedObjects = MyBase.Package(SourceObjectToPackage, PackagedObjects)

        'if this object is already packaged, return
        If PackagedObjects.ContainsKey(ID) Then Return PackagedObjects

        'Check if there is a Package object in PackagedObjectsCollection.List(0)
        Dim PackagedPackage = TryCast(PackagedObjects.List(0), VeltaNoPackage)

        'If we don't have a package, return so that this object is detected as not packaged.
        If PackagedPackage Is Nothing Then Return PackagedObjects

        'Now we have a package object in the collection.

        'If the package constains a value with same name as the catalogue item, return so that this object is detected as not packaged.
        If PackagedPackage.ListOfValues.ContainsKey(Name) Then Return PackagedObjects

        'Now create the card in the package and add it to the PackagedObjectsCollection and return the collection
        Dim NewCardinality As New VeltaNoCardinalityRule(PackagedPackage, Name, SourceCardinality, DestinationCardinality, False, [ReadOnly], False, ObjectID)
        ' A copy that failed to create is not added, so the rule counts as not packaged.
        If NewCardinality.CreationError Then Return PackagedObjects
        PackagedObjects.Add(NewCardinality, "")
        Return PackagedObjects

    End Function
#End Region

End Class
