''' <summary>
''' Base for objects placed under an option. Construction attaches the object to its parent, then
''' assigns it to the current revision and the active leaf options using configuration tools derived
''' from the parent option, and finally saves it for undo.
''' </summary>
Public MustInherit Class VeltaNoOptionActivationObject
    Inherits VeltaNoObject


    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject)
        ' Starts from a blank object and sets the IDs and flags here instead of handing the parent
        ' to the base constructor.
        MyBase.New(New VeltaNoBlankObjectCreationFlag)
        _ObjectID = GenerateSubID()
        _CommonID = GenerateSubID()
        _ReadOnly = False
        _IsSystem = False

        'Add as subobject
        Parent.AddAsChild(Me, True, Nothing, Nothing)

        'Assign to current rev
        Dim tmpConfTools As VeltaNoConfigurationTools = ConfigurationTools(Nothing, False)
        ' This must follow AddAsChild, because ConfigurationTools reads the parent and returns
        ' Nothing without one.
        AssignToCurrentRev(tmpConfTools)

        AssignToActiveLeafOptions(tmpConfTools, True)

        'Save object
        SaveObjectForUndo(True)
    End Sub

    Public Overrides ReadOnly Property ConfigurationTools(Optional ByVal InitialCallerObject As VeltaNoBaseObject = Nothing, Optional ByVal FullConf As Boolean = False) As VeltaNoConfigurationTools
        Get
            If Parent(False) Is Nothing Then Return Nothing
            ' The parent must be a VeltaNoOption, or DirectCast throws.
            Dim Option_ As VeltaNoOption = DirectCast(Parent(False), VeltaNoOption)
            Dim OptionConfTools As VeltaNoConfigurationTools = Option_.ConfigurationTools(Nothing, False)
            ' The option's tools are asked for tools again, passing themselves as the caller.
            Return OptionConfTools.ConfigurationTools(OptionConfTools, False)
        End Get
    End Property
End Class
