Imports WW.Cad.Base
Imports WW.Cad.Model.Entities
Imports WW.Cad.Drawing
Imports WW.Cad.Geometry

''' <summary>
''' Values is one text setting that holds entries separated by CrLf.
''' </summary>
<Serializable()> _
Public Class VeltaNoListOfValues
    Inherits VeltaNoObject

#Region "Variables"
#End Region

#Region "Constructors"
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ' Constructor for the class VeltaNoListOfValues
    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        ' Call the constructor of the base class.
        MyBase.New(Parent, IsSystem, [ReadOnly], True, Nothing, False, "")

        ' Set the session last created object.
        If Not Me.Session Is Nothing Then Me.Session.LastCreatedObject = Me

        ' Indicates that a new object has been added to the list of children.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub
#End Region

#Region "Overrides"
    ' Function used to define all the system settings
    Protected Overrides Sub DefineSystemSettings()
        ' Call the function of the base class.
        MyBase.DefineSystemSettings()

        ' Define all the new settings of the object.
        Me.AddSetting("Name", VeltaNoSetting.Types.Text, "", False, True, True, False)
        ' Values holds every entry in one text, separated by CrLf.
        Me.AddSetting("Values", VeltaNoSetting.Types.Text, "", False, True, True, False)

    End Sub

#End Region

#Region "Properties"
    ' Property to define the name of the list of values.
    Public Property Name() As String
        Get
            Return Me.GetSettingByName("Name").Value(True)
        End Get
        Set(ByVal value As String)
            Me.GetSettingByName("Name").Value(True) = value
        End Set
    End Property

    Public Property Values() As String
        Get
            Return Me.GetSettingByName("Values").Value(True)
        End Get
        Set(ByVal value As String)
            Me.GetSettingByName("Values").Value(True) = value
        End Set
    End Property

    ' Property to define the label that has to be displayed for this object.
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        ' (1.2.12.10357)
        Get
            Return Me.Name
        End Get
    End Property

    ' Property to define the small menu icon name of the list of values.
    Public Overrides ReadOnly Property IconName() As String
        ' (1.3.22.13280)
        Get
            Return "ListOfValuesSmall"
        End Get
    End Property

    ' Property to get the list of values as an array.
    Public ReadOnly Property ValuesArray() As String()
        Get
            Dim Result() As String
            Dim SplittersArray() As String = New String() {ControlChars.CrLf}
            ' Only CrLf splits entries, and empty entries are dropped. For example, "A" CrLf CrLf
            ' "B" gives {"A", "B"}, and an empty Values gives an empty array.
            Result = Me.Values.Split(SplittersArray, StringSplitOptions.RemoveEmptyEntries)
            Return Result
        End Get
    End Property

#End Region

#Region "Methods"
    ' Function called to get the result of a custom query applied to the object 
    ' (1.2.3.8872)
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        ' Create a new empty list of objects.
        Dim ResultList As New List(Of VeltaNoObject)

        ' Verify the incoming base query.
        Select Case BaseQuery
            ' NAME returns this object in the result list, with its name as the requested type.
            ' VALUES returns the raw CrLf text, not the array.
            Case "NAME"
                ' Set the name in the list of result.
                QueryResult.ResultList.Add(Me)
                ' Set the requested type.
                QueryResult.RequestedType(True) = Me.Name
            Case "VALUES", "GETVALUES"
                ' Set the requested type.
                QueryResult.RequestedType(True) = Me.Values
            Case Else
                ' Call the method of the base class.
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select

        ' Return the query result.
        Return QueryResult

    End Function

    ' Sub called to add a new value to the list
    Public Sub AddValue(ByVal NewValue As String)
        ' Presence is an exact match against each entry. For example, with Values "Red" CrLf
        ' "Blue", AddValue("Red") adds nothing.
        If Array.IndexOf(Me.ValuesArray, NewValue) < 0 Then
            ' The separator is added only when text already exists, so adding "B" to "A" gives "A"
            ' CrLf "B".
            If Not Me.Values.Trim = "" Then Me.Values += ControlChars.CrLf
            Me.Values += NewValue
        End If
    End Sub

    ' Function used to package the object.
    ' (1.3.25.16104)
    Public Overrides Function Package(ByVal SourceObjectToPackage As VeltaNoWorkObject, Optional ByVal PackagedObjects As VeltaNoDictionary = Nothing) As VeltaNoDictionary

        ' Verify the objects arguments.
        PackagedObjects = MyBase.Package(SourceObjectToPackage, PackagedObjects)
        ' An ID that is already packaged is returned at once, so repeated packaging does not
        ' duplicate this list.
        If PackagedObjects.ContainsKey(Me.ID) Then Return PackagedObjects

        ' Get the environment in which the list of values is stored.
        Dim ParentEnvironment As VeltaNoEnvironment = TryCast(Me.Parent(False), VeltaNoEnvironment)
        ' A list that is not stored in an environment returns the dictionary as it is.
        If ParentEnvironment Is Nothing Then Return PackagedObjects

        ' Package the parent environment.
        PackagedObjects = ParentEnvironment.Package(SourceObjectToPackage, PackagedObjects)

        ' Get the previously created root package.
        Dim RootPackage As VeltaNoPackage = _
            TryCast(PackagedObjects.List(0), VeltaNoPackage)

        If RootPackage Is Nothing Then Return PackagedObjects

        ' Create the package object for the list of values.
        If Not RootPackage.ListOfValues.ContainsKey(Me.Name) Then
            ' Create the list of values.
            Dim PackagedListOfValues As New VeltaNoListOfValues(RootPackage, False, Me.ReadOnly, False)
            ' Assign all properties
            PackagedListOfValues.Name = Me.Name
            PackagedListOfValues.Values = Me.Values

            ' Add the packaged list of values to the list of objects.
            PackagedObjects.Add(PackagedListOfValues, "")
        End If

        Return PackagedObjects

    End Function

#End Region
End Class
