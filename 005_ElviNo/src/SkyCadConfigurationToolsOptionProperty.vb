Imports System.IO
Imports SkyCadInterfaces
Imports WW.Cad.IO
Imports WW.Cad.Model
Imports RalraRia

''' <summary>
''' Option property whose name is held in a local field and is stored after the base data in files
''' and snapshots.
''' </summary>
Public Class SkyCadConfigurationToolsOptionProperty
    Inherits SkyCadProperty

#Region "Constructors"

    Public Sub New(ByVal BlankCreationFlag As SkyCadBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    Public Sub New(ByVal Parent As SkyCadConfigurationTools, ByVal Name As String, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        ' Built through the blank constructor, then the IDs, flags and name are set by hand before
        ' the object is attached to its parent.
        MyBase.New(New SkyCadBlankObjectCreationFlag)

        Me._ObjectID = GenerateSubID()
        Me._CommonID = GenerateSubID()
        Me._ReadOnly = [ReadOnly]
        Me._IsSystem = IsSystem
        Me._Name = Name
        Parent.AddAsChild(Me)
        DefineSystemSettings()

        Dim ParentConfTools As SkyCadConfigurationTools = Parent.RootObject.ConfigurationTools()
        AssignToCurrentRev(ParentConfTools)
        AssignToActiveLeafOptions(ParentConfTools)
        ' The initial undo record is taken last, so it holds the object after its revision and
        ' leaf-option assignment.
        SaveObjectForUndo(True)

    End Sub

#End Region

    Public Overloads Overrides ReadOnly Property ConfigurationTools(Optional ByVal InitialCallerObject As SkyCadBaseObject = Nothing, Optional ByVal FullConf As Boolean = False) As SkyCadConfigurationTools
        Get
            ' A detached property has no configuration tools.
            If Parent Is Nothing Then

                Return Nothing
            End If

            Return Parent.ConfigurationTools(Parent)
        End Get
    End Property


#Region "Properties"

    Private _Name As String = ""
    Public Overrides Property Name() As String
        Get
            Return _Name
        End Get

        Set(ByVal value As String)
            _Name = value

        End Set
    End Property

    Public Overrides ReadOnly Property IsCorrupted() As Boolean
        Get
            Return False
        End Get
    End Property


#End Region

#Region "Methods"


#Region "Property Value Set/Get"


    Public Overrides Function ReadBasicValuesFromObject(SourceObject As SkyCadBaseObject) As Boolean
        Dim ReturnValue As Boolean = MyBase.ReadBasicValuesFromObject(SourceObject)
        If ReturnValue = False Then
            Return False
        End If

        ' SourceObject must be of this type, otherwise the implicit conversion throws.
        Dim Prop As SkyCadConfigurationToolsOptionProperty = SourceObject
        _Name = Prop._Name
        Return ReturnValue

    End Function
    Public Overrides Function GetValue(ByVal Parent As SkyCadObject, Optional ProcessQuery As Boolean = True) As String
        ' Returns the stored value as is. Parent and ProcessQuery are ignored and no query is
        ' evaluated.
        Return _Value
    End Function

    Public Overrides Function SetValue(ByVal ParentObject As SkyCadObject, ByVal Value As String, Optional ByVal DisplayUniquenessControlMessage As Boolean = True, Optional ByVal SkipUniquenessControl As Boolean = False) As ISkyCadValueHolder

        ' An unchanged value returns early, with no undo record and no events.
        If _Value = Value Then Return Me
        If Me.RootObject IsNot Nothing Then

            ' Packages and revision-locked objects ignore the write and return Me.
            If Me.RootObject(True).IsPackage = True Then Return Me
        End If

        If Me.IsObjectRevisionLocked = SkyCadBaseObject.RevisionLockStatuses.Locked Then Return Me

        ' The undo record is saved before any value changes.
        SaveObjectForUndo()

        Dim ValueChanged As Boolean = True
        Dim ConfTools As SkyCadConfigurationTools = ContextObject.ConfigurationTools(ContextObject)
        Dim EditableObject As SkyCadProperty = GetEditableObject(ConfTools)

        ' The write goes to the editable object for the current configuration. When that is
        ' another object, it is delegated. When it is Nothing, nothing is stored but the change
        ' event is still raised and Nothing is returned.
        If EditableObject Is Me Then
            _Value = Value
            Raise_ValueHolderChanged()

        ElseIf EditableObject IsNot Nothing Then

            EditableObject.SetValue(ParentObject, Value, DisplayUniquenessControlMessage, SkipUniquenessControl)
        End If
        If Parent IsNot Nothing Then
            Parent.RaiseEvent_ObjectValueChanged(Me)
        End If

        Return EditableObject
    End Function


#End Region

#Region "Save & Load"

    Public Overrides Function SaveToFile(ByRef Writer As System.IO.BinaryWriter) As Boolean
        Dim ReturnValue As Boolean = MyBase.SaveToFile(Writer)

        ' The name is written after the base data, and LoadFromStream must read it back in the
        ' same position.
        Writer.Write(_Name)

        Return ReturnValue
    End Function

    Public Overrides Function LoadFromStream(FileVersion As Integer, ByRef Reader As System.IO.BinaryReader, CurrentInstanceID As String) As SkyCadIO.SkyCadLoadedObjectStatuses
        Dim RetValue As SkyCadIO.SkyCadLoadedObjectStatuses
        RetValue = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)


        _Name = Reader.ReadString

        Return RetValue
    End Function

#End Region

#Region "Snapshots"

    Public Overrides Function MakeObjectSnapShot(Optional ByVal ObjectSnapShot As SkyCADSnapShot = Nothing, Optional ByVal ForSaveOrCopy As Boolean = False, Optional ByVal SkyCadMagic As Boolean = False) As SkyCADSnapShot
        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, SkyCadMagic)

        ' The name is appended after the base snapshot items, and ReadObjectSnapShot reads it
        ' last.
        ObjectSnapShot.Add(_Name)

        Return ObjectSnapShot
    End Function

    Public Overrides Function ReadObjectSnapShot(ObjectSnapShot As SkyCADSnapShot, ByVal SkyCadMagic As Boolean, Optional ByVal ForLoadOrCopy As Boolean = False, Optional ByVal LoadedSkyCadBaseObjects As SkyCadDictionary = Nothing,
                                                 Optional ByRef CurrentEnvironment As SkyCadEnvironment = Nothing, Optional ByVal ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As SkyCadDictionary = Nothing) As SkyCADSnapShot
        Dim ReturnedSnapShot As SkyCADSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, SkyCadMagic, ForLoadOrCopy, LoadedSkyCadBaseObjects,
                                                   CurrentEnvironment,
                                                   ReferencedInstanceID, ExtendedObjectsCollection)
        _Name = ObjectSnapShot.ReadItem

        Return ReturnedSnapShot
    End Function

#End Region

#End Region




End Class
