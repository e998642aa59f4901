''' <summary>
''' The Harness branch class represents a branch of the harness network.
''' It can be linked to cables, wires and sleevings.
''' </summary>
Public Class VeltaNoHarnessBranch
    Inherits VeltaNoNetBranch

#Region "Constructors"

    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ParentHarness As VeltaNoHarness, Optional ClassName As String = "Harness branch", Optional ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, Optional IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional FromDerivedClass As Boolean = False)
        ' Passes True as the base constructor's last argument so the net-branch constructor does
        ' not announce the child; this constructor raises ObjectChildAdded itself once the base
        ' has built the object, unless it is in turn called from a further derived class.
        MyBase.New(ParentHarness, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], True)
        If CreationError Then Exit Sub
        If Not FromDerivedClass Then Parent(False).RaiseEvent_ObjectChildAdded(Me)
    End Sub

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Returns a reference to the parent Harness.
    ''' </summary>
    Public ReadOnly Property ParentHarness As VeltaNoHarness
        Get
            ' Nothing when the parent is missing or is not a VeltaNoHarness.
            Return TryCast(Parent(False), VeltaNoHarness)
        End Get
    End Property

    ''' <summary>
    ''' True as soon as one connection point of any associated connection shares a position with a
    ''' point whose work block represents a VeltaNoHarnessSleeving; the search stops at the first
    ''' hit and nothing is cached, so each read walks the connections again.
    ''' </summary>
    Public ReadOnly Property HasSleeving As Boolean
        Get
            For Each assocConn As VeltaNoConnection In AssociatedConnections.List
                For Each assocPort As VeltaNoConnectionPoint In assocConn.ConnectionPoints.List
                    ' Positions are looked up on the connection's top-level graphical object by
                    ' the port's index within the top-level graphical element, unlike GetSleeving,
                    ' which asks the point for its overlapping points; a Nothing result is
                    ' skipped.
                    Dim CablePortPosList As VeltaNoDictionary = assocConn.TopLevelParentGraphicalObject.ConnectionPointPositionList(assocPort.Index(assocConn.TopLevelParentGraphicalElement))
                    If CablePortPosList IsNot Nothing Then
                        For Each overlappingPort As VeltaNoConnectionPoint In CablePortPosList.List
                            If overlappingPort.ParentWorkBlock IsNot Nothing Then
                                Dim sleeving As VeltaNoHarnessSleeving = TryCast(overlappingPort.ParentWorkBlock.RepresentedWorkObject, VeltaNoHarnessSleeving)
                                If sleeving IsNot Nothing Then
                                    Return True
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            Return False
        End Get
    End Property

#End Region

#Region "Elements of that branch."

    ' All the wires or cables routed through the branch.
    Private _CashedRoutedElements As VeltaNoDictionary = Nothing
    ''' <summary>
    ''' Built once from the objects linked to this branch by TO links of type "RoutedThrough" and
    ''' kept until ResetCachedLinksAndObjects clears it, so links added later are seen only after
    ''' that reset.
    ''' </summary>
    Public ReadOnly Property RoutedElements As VeltaNoDictionary
        Get
            If _CashedRoutedElements Is Nothing Then
                _CashedRoutedElements = New VeltaNoDictionary(LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "RoutedThrough"))
            End If
            Return _CashedRoutedElements
        End Get
    End Property

#End Region

#Region "Length management"

    ''' <summary>
    ''' The length cache is valid only while this definition field is set; the setter,
    ''' UpdateCashedProperty and ResetCashedValues clear it, which makes the next read fetch the
    ''' value again.
    ''' </summary>
    Private _CashedLengthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedLength As Integer
    ''' <summary>
    ''' Returns the length of the branch.
    ''' </summary>
    Public Property Length As Integer
        Get
            If _CashedLengthPropertyDefinition Is Nothing Then
                ' With no class or no "Length" definition the getter returns 0 without caching
                ' anything, so it looks again on every read.
                If [Class] Is Nothing Then Return 0
                _CashedLengthPropertyDefinition = [Class]("Length", True)
                If _CashedLengthPropertyDefinition Is Nothing Then Return 0
                ' A value that CInt cannot convert is stored as 0, and that 0 stays cached until
                ' the definition field is cleared.
                Try
                    _CashedLength = CInt(_CashedLengthPropertyDefinition.GetValue(Me, True))
                Catch ex As Exception
                    _CashedLength = 0
                End Try
            End If
            Return _CashedLength
        End Get
        Set(value As Integer)
            ' Reading Length here may refresh the cache first; assigning the current value writes
            ' nothing.
            If Length = value Then Exit Property
            Try
                If [Class] Is Nothing Then Exit Property
                _CashedLengthPropertyDefinition = [Class]("Length", True)
                If _CashedLengthPropertyDefinition Is Nothing Then Exit Property
                _CashedLengthPropertyDefinition.SetValue(Me, value.ToString, True, False)
                ' Dropping the definition after the write makes the next read go back to the
                ' property instead of returning the old number; exceptions during the write are
                ' caught and ignored.
                _CashedLengthPropertyDefinition = Nothing
            Catch ex As Exception

            End Try
        End Set
    End Property

#End Region

#Region "Query Management"

    ''' <summary>
    ''' Cases are upper-cased literals, so BaseQuery is expected upper-cased, e.g. "GETSLEEVING";
    ''' names not handled here go to VeltaNoNetBranch, which answers the connector, connection,
    ''' source and destination queries.
    ''' </summary>
    Public Overrides Function EvaluateQuery(BaseQuery As String, QueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Select Case BaseQuery
            Case "GetRoutedElements".ToUpper
                QueryResult.ResultList = GetRoutedElements()
            Case "GetSleeving".ToUpper
                QueryResult.ResultList = GetSleeving()
            Case "GetAllRoutedWires".ToUpper
                QueryResult.ResultList = GetAllRoutedWires()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' Flattens the routed elements into wires: a cable adds everything from GetAllWires, a single
    ''' wire adds itself, and any other routable element adds nothing. Every entry of RoutedElements
    ''' must implement IVeltaNoRoutableElement for this loop, and nothing here catches an exception.
    ''' </summary>
    Private Function GetAllRoutedWires() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        For Each RoutedElement As VeltaNoInterfaces.IVeltaNoRoutableElement In RoutedElements.List
            Dim RoutedCable As VeltaNoCable = TryCast(RoutedElement, VeltaNoCable)
            Dim RoutedSingleWire As VeltaNoSingleWire = TryCast(RoutedElement, VeltaNoSingleWire)

            Select Case True
                Case RoutedCable IsNot Nothing
                    Result.AddRange(RoutedCable.GetAllWires)
                Case RoutedSingleWire IsNot Nothing
                    Result.Add(RoutedSingleWire)
            End Select
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Collects the sleevings represented by work blocks of points that overlap any connection
    ''' point of any associated connection, each once in first-found order; any exception yields an
    ''' empty list rather than a partial one.
    ''' </summary>
    Private Function GetSleeving() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        Try
            For Each AssociatedConnection As VeltaNoConnection In AssociatedConnections.List
                For Each GraphicalObject As VeltaNoConnectionPoint In AssociatedConnection.ConnectionPoints.List
                    ' Get all the overlapping connection points.
                    For Each ConnectionPoint As VeltaNoConnectionPoint In GraphicalObject.GetOverlappingConnectionPoints.List
                        If ConnectionPoint.ParentWorkBlock Is Nothing Then Continue For
                        If ConnectionPoint.ParentWorkBlock.RepresentedWorkObject Is Nothing Then Continue For
                        Dim SleevingParent As VeltaNoHarnessSleeving = TryCast(ConnectionPoint.ParentWorkBlock.RepresentedWorkObject, VeltaNoHarnessSleeving)
                        If SleevingParent IsNot Nothing Then
                            If Result.Contains(SleevingParent) Then Continue For
                            Result.Add(SleevingParent)
                        End If
                    Next
                Next
            Next
        Catch ex As Exception
            Return New List(Of VeltaNoObject)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns a new list, so callers changing it do not touch the cached RoutedElements
    ''' dictionary.
    ''' </summary>
    Private Function GetRoutedElements() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)
        For Each RoutedElement As VeltaNoObject In RoutedElements.List
            Result.Add(RoutedElement)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' The routed-element cache is cleared only if the base reset succeeded; a False from the base
    ''' is passed on.
    ''' </summary>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) Then Return False
        _CashedRoutedElements = Nothing
        Return True
    End Function

    Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        ' Only the length cache reacts here, and only when the changed definition is the exact
        ' instance cached; the number cache is handled by the base override.
        If ReferencePropertyDefinition Is _CashedLengthPropertyDefinition Then _CashedLengthPropertyDefinition = Nothing
    End Sub

    ''' <summary>
    ''' Clears the length cache after the base reset; RoutedElements stays cached, since only
    ''' ResetCachedLinksAndObjects clears it.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        ' Reset the cash of the properties.
        _CashedLengthPropertyDefinition = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Will compute the adjusted length of the harness branch. This length represents the real length of the branch when 
    ''' segments outside the current sheet are not taken into account.
    ''' </summary>
    Public Function GetAdjustedLength(RoutedThroughConnections As VeltaNoDictionary) As Integer
        Try
            ' If every associated connection's ID is in RoutedThroughConnections, the full Length
            ' is returned unchanged.
            Dim HasNonLocalConnection As Boolean = False
            For Each Connection As VeltaNoConnection In AssociatedConnections.List
                If Not RoutedThroughConnections.ContainsKey(Connection.ID) Then
                    HasNonLocalConnection = True
                    Exit For
                End If
            Next
            If Not HasNonLocalConnection Then Return Length

            ' Otherwise Length is scaled by the share of connection length that is local. Example:
            ' Length 100, connections of length 30 and 70 with only the first in the dictionary,
            ' gives 100 * (30 / 100) = 30.
            Dim TotalLength As Double = 0
            Dim LocalLength As Double = 0
            For Each Connection As VeltaNoConnection In AssociatedConnections.List
                TotalLength += Connection.Length
                If RoutedThroughConnections.ContainsKey(Connection.ID) Then LocalLength += Connection.Length
            Next

            ' A zero total gives 0/0 = NaN, which CInt rejects with an exception, so the catch
            ' returns the full Length; CInt rounds halves to even, so 2.5 becomes 2.
            Return CInt(Length * (LocalLength / TotalLength))
        Catch ex As Exception
            Return Length
        End Try
    End Function

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        If ValueHolder IsNot Nothing Then
            ' Only a value holder whose trimmed name is "LENGTH" in any letter case triggers the
            ' resets; a call with no holder goes straight to the base.
            If ValueHolder.Name.Trim.ToUpper = "LENGTH" Then
                ' Reset the length of all the elements routed through the branch and of its sleevings.
                For Each RoutedElement As VeltaNoInterfaces.IVeltaNoRoutableElement In RoutedElements.List
                    RoutedElement.ResetLength()
                Next
                ' Sleevings come from GetSleeving's overlap search rather than from a link, and an
                ' empty result, including one caused by an error there, resets none.
                For Each Sleeving As VeltaNoHarnessSleeving In GetSleeving()
                    Sleeving.ResetLength()
                Next
            End If
        End If
        ' The base notification runs after the resets, for every value holder, including Nothing.
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
    End Sub

#End Region

End Class
