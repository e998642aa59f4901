' Represents a named option held under a configuration-tools object; its value sits in the
' inherited _Value field and its name in a private field rather than in a setting. The full
' constructor attaches the instance to its parent, registers it with the root's configuration
' tools, and only then records an undo point. SetValue routes each change through the editable
' object that those configuration tools choose, so a write may land on another property. The name
' is written after the base data in files and snapshots, and it is read back from that same
' position.
Imports System.IO
Imports WW.Cad.IO
Imports WW.Cad.Model
Imports RalraRia

Public Class VeltaNoConfigurationToolsOptionProperty
    Inherits VeltaNoProperty

#Region "Constructors"

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' The base is built blank, and the IDs, flags and name are filled in here. The object becomes
    ''' a child before the root's configuration tools are looked up through Parent.RootObject, and
    ''' the undo point is saved only after the revision and leaf-option assignments.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoConfigurationTools, ByVal Name As String, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(New VeltaNoBlankObjectCreationFlag)

        Me._ObjectID = GenerateSubID()
        Me._CommonID = GenerateSubID()
        Me._ReadOnly = [ReadOnly]
        Me._IsSystem = IsSystem
        Me._Name = Name
        Parent.AddAsChild(Me)
        DefineSystemSettings()

        Dim ParentConfTools As VeltaNoConfigurationTools = Parent.RootObject.ConfigurationTools()
        AssignToCurrentRev(ParentConfTools)
        AssignToActiveLeafOptions(ParentConfTools)
        SaveObjectForUndo(True)

    End Sub

#End Region

    ''' <summary>
    ''' Resolves through the parent, passing the parent as the initial caller, so both arguments
    ''' given here are ignored; with no parent the result is Nothing.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property ConfigurationTools(Optional ByVal InitialCallerObject As VeltaNoBaseObject = Nothing, Optional ByVal FullConf As Boolean = False) As VeltaNoConfigurationTools
        Get
            If Parent Is Nothing Then

                Return Nothing
            End If

            Return Parent.ConfigurationTools(Parent)
        End Get
    End Property


#Region "Properties"

    ''' <summary>
    ''' Kept outside the settings list, so the save, load and snapshot methods below must carry it
    ''' explicitly.
    ''' </summary>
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


    ''' <summary>
    ''' Base values are copied first, and a False from the base stops the copy before the name.
    ''' SourceObject is converted implicitly to this type, so it has to be an instance of it.
    ''' </summary>
    Public Overrides Function ReadBasicValuesFromObject(SourceObject As VeltaNoBaseObject) As Boolean
        Dim ReturnValue As Boolean = MyBase.ReadBasicValuesFromObject(SourceObject)
        If ReturnValue = False Then
            Return False
        End If

        Dim Prop As VeltaNoConfigurationToolsOptionProperty = SourceObject
        _Name = Prop._Name
        Return ReturnValue

    End Function
    ''' <summary>
    ''' Returns the stored value directly; neither argument affects the result.
    ''' </summary>
    Public Overrides Function GetValue(ByVal Parent As VeltaNoObject, Optional ProcessQuery As Boolean = True) As String
        Return _Value
    End Function

    ''' <summary>
    ''' Returns Me unchanged when the value is equal, the root is a package, or the revision is
    ''' locked. Otherwise it records undo, then stores the value here or forwards it to the editable
    ''' object. The parent is notified in either case, and the editable object, possibly Nothing, is
    ''' returned.
    ''' </summary>
    Public Overrides Function SetValue(ByVal ParentObject As VeltaNoObject, ByVal Value As String, Optional ByVal DisplayUniquenessControlMessage As Boolean = True, Optional ByVal SkipUniquenessControl As Boolean = False) As IVeltaNoValueHolder

        If _Value = Value Then Return Me
        If Me.RootObject IsNot Nothing Then

            If Me.RootObject(True).IsPackage = True Then Return Me
        End If

        If Me.IsObjectRevisionLocked = VeltaNoBaseObject.RevisionLockStatuses.Locked Then Return Me

        SaveObjectForUndo()

        Dim ValueChanged As Boolean = True
        Dim ConfTools As VeltaNoConfigurationTools = ContextObject.ConfigurationTools(ContextObject)
        Dim EditableObject As VeltaNoProperty = GetEditableObject(ConfTools)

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

    ''' <summary>
    ''' The name follows the base fields, which is the order LoadFromStream reads them in; changing
    ''' one side alone misaligns every later read.
    ''' </summary>
    Public Overrides Function SaveToFile(ByRef Writer As System.IO.BinaryWriter) As Boolean
        Dim ReturnValue As Boolean = MyBase.SaveToFile(Writer)

        Writer.Write(_Name)

        Return ReturnValue
    End Function

    Public Overrides Function LoadFromStream(FileVersion As Integer, ByRef Reader As System.IO.BinaryReader, CurrentInstanceID As String) As VeltaNoIO.VeltaNoLoadedObjectStatuses
        Dim RetValue As VeltaNoIO.VeltaNoLoadedObjectStatuses
        RetValue = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)


        _Name = Reader.ReadString

        Return RetValue
    End Function

#End Region

#Region "Snapshots"

    Public Overrides Function MakeObjectSnapShot(Optional ByVal ObjectSnapShot As VeltaNoSnapShot = Nothing, Optional ByVal ForSaveOrCopy As Boolean = False, Optional ByVal VeltaNoMagic As Boolean = False) As VeltaNoSnapShot
        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, VeltaNoMagic)

        ObjectSnapShot.Add(_Name)

        Return ObjectSnapShot
    End Function

    Public Overrides Function ReadObjectSnapShot(ObjectSnapShot As VeltaNoSnapShot, ByVal VeltaNoMagic As Boolean, Optional ByVal ForLoadOrCopy As Boolean = False, Optional ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing,
                                                 Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, Optional ByVal ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot
        Dim ReturnedSnapShot As VeltaNoSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects,
                                                   CurrentEnvironment,
                                                   ReferencedInstanceID, ExtendedObjectsCollection)
        ' The name is read after the base has consumed its items, mirroring the order used by
        ' MakeObjectSnapShot.
        _Name = ObjectSnapShot.ReadItem

        Return ReturnedSnapShot
    End Function

#End Region

#End Region




End Class
