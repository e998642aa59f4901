''' <summary>
''' Stores a named query text as an object in the settings tree, with the name in a "Name" setting
''' and the query in a "Value" setting. The constructors attach it to a parent and announce it once
''' through the parent's ObjectChildAdded event. Package copies the query into a package dictionary:
''' it packages the parent class first, then builds a fresh query under that packaged class and
''' copies every setting across.
''' </summary>
<Serializable()> _
Public Class VeltaNoCustomQuery
    Inherits VeltaNoObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)

        MyBase.New(BlankCreationFlag)

    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False)

        MyBase.New(Parent, IsSystem, [ReadOnly], True, Nothing, False, "")

        If Session IsNot Nothing Then Session.LastCreatedObject = Me

        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)

    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, _
                   ByVal Name As String, _
                   Optional ByVal Query As String = "", _
                   Optional ByVal FromDerivedClass As Boolean = False)

        ' FromDerivedClass is passed as True so the chained constructor does not announce the
        ' object before Name and Query are set; the event is raised once below instead.
        Me.New(Parent, False, False, True)

        Me.Name = Name
        Me.Query = Query

        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)

    End Sub

    Protected Overrides Sub DefineSystemSettings()

        MyBase.DefineSystemSettings()

        AddSetting("Name", VeltaNoSetting.Types.Text, "", False, True, True, False)

        AddSetting("Value", VeltaNoSetting.Types.Text, "", False, True, True, False)

    End Sub

    Public Property Name() As String
        Get
            Return GetSettingByName("Name").Value
        End Get
        Set(ByVal Value As String)
            GetSettingByName("Name").Value = Value
        End Set
    End Property

    Public Property Query() As String
        Get
            Return GetSettingByName("Value").Value
        End Get
        Set(ByVal Value As String)
            GetSettingByName("Value").Value = Value
        End Set
    End Property

    Public Overloads Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return Name
        End Get
    End Property


    Public Overrides ReadOnly Property IconName() As String
        Get
            Return "CustomQueriesSmall"
        End Get
    End Property

    Public Overrides Function Package(ByVal SourceObjectToPackage As VeltaNoWorkObject, _
                                      Optional ByVal PackagedObjects As VeltaNoDictionary = Nothing) As VeltaNoDictionary

        Dim NewCustomQuery As VeltaNoCustomQuery


        ' The base packaging may return Nothing, so a new dictionary is started and the rest of
        ' the method always has one to fill.
        PackagedObjects = MyBase.Package(SourceObjectToPackage, PackagedObjects)
        If PackagedObjects Is Nothing Then PackagedObjects = New VeltaNoDictionary()


        Dim ParentClass As VeltaNoClass = TryCast(Parent(False), VeltaNoClass)
        ' A query whose parent is not a class is left out, and the dictionary is returned as the
        ' base call left it.
        If ParentClass Is Nothing Then Return PackagedObjects

        'Add packaged class
        PackagedObjects = ParentClass.Package(SourceObjectToPackage, PackagedObjects)

        ' The packaged copy of the parent class is looked up by the original class's ObjectID; if
        ' there is none, no query is created.
        Dim PackagedClass As VeltaNoClass = TryCast(PackagedObjects(ParentClass.ObjectID, -1), VeltaNoClass)
        If PackagedClass Is Nothing Then Return PackagedObjects

        NewCustomQuery = New VeltaNoCustomQuery(PackagedClass, False, Me.ReadOnly, False)
        If NewCustomQuery Is Nothing OrElse NewCustomQuery.CreationError Then Return PackagedObjects
        PackagedObjects.Add(NewCustomQuery, "")

        Dim NewSetting As VeltaNoSetting
        ' Every setting, Name and Value included, is recreated on the copy with its name, type,
        ' value, read-only and displayed flags, and each new setting is added to the dictionary.
        For Each ExistingSetting As VeltaNoSetting In Settings.List
            NewSetting = NewCustomQuery.AddSetting(ExistingSetting.Name, ExistingSetting.ValueType, ExistingSetting.Value, ExistingSetting.ReadOnly, True, ExistingSetting.Displayed, False)
            PackagedObjects.Add(NewSetting, "")
        Next

        'Reset cash
        PackagedClass.ResetCashedValues(True)

        Return PackagedObjects

    End Function


End Class
