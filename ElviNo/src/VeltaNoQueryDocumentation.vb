Imports System.Xml
''' <summary>
''' Documentation of a query parameter.
''' </summary>
''' <remarks>For efficieny reason this object is not supported by an actual xml file. Instead, it is constructed during the initialisation of the kernel, 
''' when all setting files are loaded. They are then discarded from memory when the object are created.</remarks>
Public Class VeltaNoQueryParameterDocumentation
    Inherits VeltaNoObject

    ''' <summary>
    ''' Initialises a blank instance to be created by the FromXml method.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' Initialises a new instance of the object.
    ''' </summary>
    ''' <param name="Parent">Parent containing object in the VeltaNo hierarchy.</param>
    ''' <param name="Name">Name of the parameter</param>
    ''' <param name="Description">Description of the parameter.</param>
    ''' <param name="Syntax">Syntax of the parameter.</param>
    ''' <param name="Examples">Examples of the parameter.</param>
    ''' <param name="Generic">Indicates whether the parameter accepts a generic value.</param>
    ''' <param name="FromDerivedClass">"FromDerivedClass" is used by the class factory to create an instance of the proper type when this class is inherited. If the instance of the class is being
    ''' created by a class deriving from this one (Eg: VeltaNoShape) then "FromDerivedClass" must be set to true. If the instance of an object is being created directly from this class
    ''' then "FromDerivedClass" must be set to false (default value).</param>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal Name As String, ByVal Description As String, ByVal Syntax As String, ByVal Examples As String, ByVal Generic As Boolean, _
                   Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, True, True, True, Nothing, False, "")

        ' Settings must be defined before the properties below are assigned. The setters look
        ' settings up by name without a Try, so they depend on these entries existing.
        DefineSystemSettings()
        Me.Name = Name
        Me.Description = Description
        Me.Syntax = Syntax
        Me.Examples = Examples
        Me.Generic = Generic
        ' Only a direct instance announces itself here. A derived class passes True and raises the
        ' event after its own setup, so listeners never see a half-built object.
        If FromDerivedClass = False Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub
    ''' <summary>
    ''' Specifies all system settings
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()
        AddSetting("Name", VeltaNoSetting.Types.Text, "", True, False, True, False)
        AddSetting("Description", VeltaNoSetting.Types.Text, "", True, False, True, False)
        AddSetting("Syntax", VeltaNoSetting.Types.Text, "", True, False, True, False)
        AddSetting("Example", VeltaNoSetting.Types.Text, "", True, False, True, False)
        ' The default "" reads back as False, because the getter only accepts cstVeltaNoTRUE.
        AddSetting("Generic", VeltaNoSetting.Types.Boolean, "", True, False, True, False)

    End Sub
    ''' <summary>
    ''' Gets or sets the name of the parameter.
    ''' </summary>
    Public Property Name() As String
        Get
            ' All getters in this class swallow any lookup or conversion error and return a
            ' neutral value. Only the setters let errors through.
            Try
                Return Me.GetSettingByName("Name").Value
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Me.GetSettingByName("Name").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the description of the parameter.
    ''' </summary>
    Public Property Description() As String
        Get
            Try
                Return Me.GetSettingByName("Description").Value
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Me.GetSettingByName("Description").Value = value

        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the syntax of the parameter.
    ''' </summary>
    Public Property Syntax() As String
        Get
            Try
                Return Me.GetSettingByName("Syntax").Value
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Me.GetSettingByName("Syntax").Value = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the examples for the parameter.
    ''' </summary>
    Public Property Examples() As String
        Get
            Try
                Return Me.GetSettingByName("Example").Value
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Me.GetSettingByName("Example").Value = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets whether the parameter is generic or not.
    ''' </summary>
    Public Property Generic() As Boolean
        Get
            Try
                ' Only the exact cstVeltaNoTRUE string means True. Empty, cstVeltaNoFALSE, or any
                ' other text reads as False.
                Select Case Me.GetSettingByName("Generic").Value
                    Case cstVeltaNoTRUE
                        Return True
                    Case Else
                        Return False
                End Select
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal value As Boolean)
            ' The first case compares against the current value, so it must stay first. An
            ' unchanged value exits without writing. On a new object with the "" default,
            ' assigning False writes nothing, and the stored value stays "" but still reads False.
            Select Case value
                Case Generic
                    Exit Property
                Case True
                    Me.GetSettingByName("Generic").Value = cstVeltaNoTRUE
                Case Else
                    Me.GetSettingByName("Generic").Value = cstVeltaNoFALSE
            End Select
        End Set
    End Property


End Class

''' <summary>
''' Documentation of one possible query with multiple parameters.
''' </summary>
Partial Public Class VeltaNoQueryDocumentation
    Inherits VeltaNoObject

    ''' <summary>
    ''' Initialises a blank instance to be created by the FromXml method.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' Initialises a new instance of the object.
    ''' </summary>
    ''' <param name="Parent">Parent containing object in the VeltaNo hierarchy.</param>
    ''' <param name="FromDerivedClass">"FromDerivedClass" is used by the class factory to create an instance of the proper type when this class is inherited. If the instance of the class is being
    ''' created by a class deriving from this one (Eg: VeltaNoShape) then "FromDerivedClass" must be set to true. If the instance of an object is being created directly from this class
    ''' then "FromDerivedClass" must be set to false (default value).</param>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal Query As String, ByVal ResultType As ResultTypes, ByVal Description As String, _
                   Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, True, True, True, Nothing, False, "")


        ' Must run before the assignments below, whose setters require the settings to exist.
        DefineSystemSettings()
        Me.Query = Query
        Me.ResultType = ResultType
        Me.Description = Description

        ' Same rule as the parameter documentation: derived classes raise the child-added event
        ' themselves once fully constructed.
        If FromDerivedClass = False Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub
    ''' <summary>
    ''' Specifies all system settings
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()
        AddSetting("Query", VeltaNoSetting.Types.Text, "", True, False, True, False)
        AddSetting("Result type", VeltaNoSetting.Types.Text, "", True, False, True, False)
        AddSetting("Description", VeltaNoSetting.Types.Text, "", True, False, True, False)
        ' The constructor never assigns this setting, so it keeps this default text.
        AddSetting("Owner class", VeltaNoSetting.Types.Text, "<r:GetParent.GetParent.Name>", True, False, True, False)


    End Sub
    ''' <summary>
    ''' Gets or sets the Query string.
    ''' </summary>
    Public Property Query() As String
        Get
            Try
                Return Me.GetSettingByName("Query").Value
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Me.GetSettingByName("Query").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the ResultType.
    ''' </summary>
    Public Property ResultType() As ResultTypes
        Get
            Try
                ' Any text other than the two single-type constants falls through to the combined
                ' type. That includes the "" default and cstTextValueANDListOfObjectsResulttype.
                Select Case Me.GetSettingByName("Result type").Value
                    Case cstListOfObjectsResulttype
                        Return ResultTypes.ListOfObjects
                    Case cstTextValueResulttype
                        Return ResultTypes.TextValue
                    Case Else
                        Return ResultTypes.ListOfObjectsANDTextValue
                End Select
            Catch ex As Exception
                Return ResultTypes.ListOfObjectsANDTextValue
            End Try
        End Get
        Set(ByVal value As ResultTypes)
            ' The current-value case must stay first. On a new object, "" already reads as
            ' ListOfObjectsANDTextValue, so constructing with that type writes nothing and the
            ' stored text stays "".
            Select Case value
                Case ResultType
                    Exit Property
                Case ResultTypes.ListOfObjects
                    Me.GetSettingByName("Result type").Value = cstListOfObjectsResulttype
                Case ResultTypes.TextValue
                    Me.GetSettingByName("Result type").Value = cstTextValueResulttype
                Case Else
                    Me.GetSettingByName("Result type").Value = cstTextValueANDListOfObjectsResulttype
            End Select

        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the Description.
    ''' </summary>
    Public Property Description() As String
        Get
            Try
                Return Me.GetSettingByName("Description").Value
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Me.GetSettingByName("Description").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Gets  the object name to be displayed in the explorer or in the console.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            ' The query string is the label whether or not the extended label is requested.
            Return Query
        End Get
    End Property

End Class
