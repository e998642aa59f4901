' Stores a named, string-valued property under a configuration-tools parent and lets it take part
' in revisions, undo, binary files and snapshots. The constructor attaches it to its parent,
' defines its system settings, binds it to the root's current configuration and records an undo
' state, in that order. Value writes go through SetValue, which refuses changes in packages or
' locked revisions and may hand the write to another editable object instead of this one. In every
' serialized form the name comes after the base data, so writing and reading must keep the same
' order.
Imports System.Runtime.InteropServices
Imports WW.Cad.Model.Entities

Public Class VeltaNoConfigurationToolsRevisionProperty
    Inherits VeltaNoProperty

    ''' <summary>
    ''' Kept apart from the base value and handled by the copy, save, load and snapshot overrides
    ''' below; it stays empty until a constructor or reader sets it.
    ''' </summary>
    Private _Name As String = ""

    ''' <summary>
    ''' Leaves the name empty and sets no IDs; the load and snapshot readers below can fill it
    ''' later.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoConfigurationTools, ByVal Name As String, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        ' The base is built blank, so the IDs and flags are set by hand right after.
        MyBase.New(New VeltaNoBlankObjectCreationFlag)

        _ObjectID = VeltaNoBaseObject.GenerateSubID()
        _CommonID = VeltaNoBaseObject.GenerateSubID()
        _ReadOnly = [ReadOnly]
        _IsSystem = IsSystem

        _Name = Name

        Parent.AddAsChild(Me, True, Nothing, Nothing)

        Me.DefineSystemSettings()

        ' The current configuration is looked up on the parent's root, not on this object.
        Dim CurrentRev As VeltaNoConfigurationTools = Parent.RootObject.ConfigurationTools(Nothing, False)
        AssignToCurrentRev(CurrentRev)

        ' Undo state is saved last, after the name, the flags and the revision binding are all
        ' set.
        SaveObjectForUndo(True)
    End Sub

    ''' <summary>
    ''' Has no configuration of its own: it asks the parent, passing the parent as the caller. It
    ''' yields Nothing when there is no parent, and FullConf is ignored.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property ConfigurationTools(Optional InitialCallerObject As VeltaNoBaseObject = Nothing, Optional FullConf As Boolean = False) As VeltaNoConfigurationTools
        Get
            If (Parent(False) IsNot Nothing) Then
                Return Parent(False).ConfigurationTools(Parent(False), False)
            End If
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property IsObjectTypeConfigurable() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Overrides ReadOnly Property IsCorrupted() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function ReadBasicValuesFromObject(ByVal SourceObject As VeltaNoBaseObject) As Boolean
        ' Base fields are copied first, and if that fails the name is left untouched.
        Dim DataRead As Boolean = MyBase.ReadBasicValuesFromObject(SourceObject)
        If (DataRead = False) Then Return False

        ' The cast throws if the source is of another type.
        Dim SourceProperty As VeltaNoConfigurationToolsRevisionProperty = CType(SourceObject, VeltaNoConfigurationToolsRevisionProperty)

        _Name = SourceProperty._Name

        Return DataRead
    End Function

    ''' <summary>
    ''' Returns the stored value as it is; neither the parent argument nor ProcessQuery is used.
    ''' </summary>
    Public Overrides Function GetValue(ByVal Parent As VeltaNoObject, Optional ByVal ProcessQuery As Boolean = True) As String
        Return _Value
    End Function

    Public Overrides Function SetValue(ByVal ParentObject As VeltaNoObject, ByVal Value As String, Optional ByVal DisplayUniquenessControlMessage As Boolean = True, Optional ByVal SkipUniquenessControl As Boolean = False) As VeltaNoInterfaces.IVeltaNoValueHolder
        ' Three early exits return this object unchanged and record no undo: an equal value, a
        ' root that is a package, or a locked revision.
        If (_Value = Value) Then Return Me

        If (RootObject IsNot Nothing AndAlso RootObject(True).IsPackage = True) Then Return Me

        If (IsObjectRevisionLocked(Me.ConfigurationTools(Nothing, False), False) = RevisionLockStatuses.Locked) Then
            Return Me
        End If

        ' Undo is recorded before the write, whether this object or another editable object ends
        ' up holding the value.
        SaveObjectForUndo(False)

        Dim ForceRevisionlessOV As Boolean = True
        Dim ConfigurationTools As VeltaNoConfigurationTools = Me.ConfigurationTools(Nothing, False)

        ' The editable object may be this property or another one. When it is another, the write
        ' is passed on with the same arguments. When it is Nothing, nothing is written, but the
        ' parent is still notified.
        Dim VO As VeltaNoProperty = GetEditableObject(ConfigurationTools, ForceRevisionlessOV)

        If (VO Is Me) Then
            _Value = Value

            Raise_ValueHolderChanged()
        ElseIf (VO IsNot Nothing) Then
            VO.SetValue(ParentObject, Value, DisplayUniquenessControlMessage, SkipUniquenessControl)
        End If

        ' The parent is told about the change through this object even when the value went
        ' elsewhere.
        If (Not Parent(False) Is Nothing) Then Parent(False).RaiseEvent_ObjectValueChanged(Me)

        Return VO
    End Function

    Public Overrides Function SaveToFile(ByRef Writer As System.IO.BinaryWriter) As Boolean
        Dim SaveOK As Boolean = MyBase.SaveToFile(Writer)

        ' The name follows the base data in the stream. BinaryWriter writes it with a length
        ' prefix, and LoadFromStream reads it back at the same point.
        Writer.Write(_Name)

        Return SaveOK
    End Function

    Public Overrides Function LoadFromStream(ByVal FileVersion As Integer, ByRef Reader As System.IO.BinaryReader, ByVal CurrentInstanceID As String) As VeltaNoIO.VeltaNoLoadedObjectStatuses
        Dim ObjectLoadStatus As VeltaNoIO.VeltaNoLoadedObjectStatuses = MyBase.LoadFromStream(FileVersion, Reader, CurrentInstanceID)

        ' Read whatever the base load status is, so the stream position stays aligned.
        _Name = Reader.ReadString()

        Return ObjectLoadStatus
    End Function

    Public Overrides Function MakeObjectSnapShot(Optional ByVal ObjectSnapShot As VeltaNoSnapShot = Nothing, Optional ByVal ForSaveOrCopy As Boolean = False, Optional ByVal VeltaNoMagic As Boolean = False) As VeltaNoSnapShot
        ObjectSnapShot = MyBase.MakeObjectSnapShot(ObjectSnapShot, ForSaveOrCopy, VeltaNoMagic)

        ' Appended after the base items; ReadObjectSnapShot takes it as the next item after the
        ' base reader has run, so the two orders must match.
        ObjectSnapShot.Add(_Name)

        Return ObjectSnapShot
    End Function

    Public Overrides Function ReadObjectSnapShot(ByVal ObjectSnapShot As VeltaNoSnapShot, ByVal VeltaNoMagic As Boolean, Optional ByVal ForLoadOrCopy As Boolean = False, Optional ByVal LoadedVeltaNoBaseObjects As VeltaNoDictionary = Nothing, Optional ByRef CurrentEnvironment As VeltaNoEnvironment = Nothing, Optional ByVal ReferencedInstanceID As String = "", Optional ByRef ExtendedObjectsCollection As VeltaNoDictionary = Nothing) As VeltaNoSnapShot
        Dim ReadSnapShot As VeltaNoSnapShot = MyBase.ReadObjectSnapShot(ObjectSnapShot, VeltaNoMagic, ForLoadOrCopy, LoadedVeltaNoBaseObjects, CurrentEnvironment, ReferencedInstanceID, ExtendedObjectsCollection)

        _Name = CStr(ObjectSnapShot.ReadItem)

        Return ReadSnapShot
    End Function
End Class
