''' <summary>
''' Assignment of IOs to devices. An IO of the project's IO list (imported or typed in) lives
''' outside any PLC and is unassigned; the channels of a PLC module are IOs inside the PLC (assigned),
''' and a channel holds an IO once its description is filled (AssignExistingIOs copies the IO
''' information into a blank channel and deletes the list entry).
''' </summary>
Partial Public Class VeltaNoPLCIO

    ''' <summary>The IO comment, as Description(ProcessQueries).</summary>
    Public Property Tag(Optional ByVal ProcessQueries As Boolean = True) As String
        Get
            Return Description(ProcessQueries)
        End Get
        Set(ByVal Value As String)
            Description(ProcessQueries) = Value
        End Set
    End Property

    ''' <summary>True for an IO of a device: a channel inside a PLC (or one of its modules).</summary>
    Public ReadOnly Property IsAssigned As Boolean
        Get
            Return ParentPLC IsNot Nothing
        End Get
    End Property

    ''' <summary>True for an IO of the IO list, not yet given to a device channel.</summary>
    Public ReadOnly Property IsUnassignedIO As Boolean
        Get
            Return ParentPLC Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' The identification code read from an IO list (the IO's ID): reads and writes the work ID
    ''' of the IO.
    ''' </summary>
    Public ReadOnly Property IdentificationCode As IdentificationCodeValue
        Get
            Return New IdentificationCodeValue(Me)
        End Get
    End Property

    ''' <summary>The work ID of an IO, as a Value that can be read and written.</summary>
    Public NotInheritable Class IdentificationCodeValue
        Private ReadOnly _IO As VeltaNoPLCIO

        Friend Sub New(ByVal IO As VeltaNoPLCIO)
            _IO = IO
        End Sub

        ''' <summary>Empty when the IO's class has no ID property; writing is then ignored.</summary>
        Public Property Value As String
            Get
                Dim Holder As VeltaNoInterfaces.IVeltaNoValueHolder = _IO.WorkIDProperty
                If Holder Is Nothing Then Return ""
                Return Holder.GetValue(_IO, True)
            End Get
            Set(ByVal NewValue As String)
                Dim Holder As VeltaNoInterfaces.IVeltaNoValueHolder = _IO.WorkIDProperty
                If Holder Is Nothing Then Exit Property
                Holder.SetValue(_IO, NewValue, True, False)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class

    ''' <summary>
    ''' Gives this unassigned IO to a device: Device (or, when it is Nothing, the PLC or module the
    ''' user picks in the explorer) takes it in its first blank channel of a matching type, and this
    ''' list entry is then deleted (see AssignExistingIOs). Returns False when nothing was assigned.
    ''' </summary>
    Public Function AssignIOsToDevice(Optional ByVal Device As VeltaNoWorkObject = Nothing) As Boolean
        If Not IsUnassignedIO Then Return False
        If Session.GetViewerStatusForFunctionCall("AssignExistingIOs", False, 1) > -1 Then Return False
        Dim Root As VeltaNoWorkObject = RootWorkObject
        If Root Is Nothing Then Return False

        If Device Is Nothing Then
            If Session.ActiveUI Is Nothing Then Return False
            Dim Query As VeltaNoExplorerQuery = Nothing
            If Root.ExplorerQueries().ContainsKey("All PLCs") Then Query = Root.ExplorerQueries()("All PLCs")
            Dim Selection As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(Root, VeltaNoInterfaces.VeltaNoViewSetups.FullSelection,
                                                                              VeltaNoInterfaces.TreeViewSetups.MultipleSelection, "",
                                                                              Query, True, "", False, False, False, False)
            If Selection Is Nothing OrElse Selection.Count = 0 Then Return False
            Device = TryCast(Selection(0), VeltaNoWorkObject)
        End If
        If Device Is Nothing OrElse Device.ChildrenIOs.Count = 0 Then Return False

        Dim IOsToAssign As New VeltaNoDictionary
        IOsToAssign.Add(Me, "")
        If Not Device.AssignExistingIOs(IOsToAssign) Then Return False
        ' AssignExistingIOs deletes the list entry once a channel took its information.
        Return IsDeleted
    End Function

    ''' <summary>
    ''' Takes the IO back from its device: a new IO of the IO list (under the root work object) gets
    ''' this channel's information, and the channel is cleared so it is free again. Returns the new
    ''' list entry, or Nothing when this is not a filled device channel.
    ''' </summary>
    Public Function UnassignIOFromDevice() As VeltaNoPLCIO
        If Not IsAssigned Then Return Nothing
        If Description(False).Trim = "" Then Return Nothing
        Dim Root As VeltaNoWorkObject = RootWorkObject
        If Root Is Nothing Then Return Nothing

        Dim FreedIO As New VeltaNoPLCIO(Root, "I-O", False, False, False, False, Nothing)
        If FreedIO.CreationError Then Return Nothing
        FreedIO.CopyIOInfo(Me)
        ClearIOInfo()
        Return FreedIO
    End Function

End Class
