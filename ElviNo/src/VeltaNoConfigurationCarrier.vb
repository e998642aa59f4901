''' <summary>
''' Holds option-ID conditions for a parent object and tests sets of option IDs against them. A set
''' matches when any inner list of Configurations is satisfied, and an inner list is satisfied when
''' each of its IDs is either in the set or unknown to the parent's higher-level configuration
''' tools. Conditions come from configuration tools, snapshots, binary streams or another carrier,
''' and are remapped or pruned when options are copied or removed. The set of known option IDs is
''' cached lazily and dropped by ResetCashedValues.
''' </summary>
Public Class VeltaNoConfigurationCarrier

    Public ReadOnly Property Type As Types
    ''' <summary>
    ''' The outer list works as OR and each inner list as AND: an OR operator yields one single-ID
    ''' list per option, while an AND operator yields one list holding all options.
    ''' </summary>
    Public ReadOnly Property Configurations As New List(Of List(Of String))
    ''' <summary>
    ''' Read only by MatchesForConfigurationSet, and only when Type is ForInvalidOptions; there, a
    ''' matching excluded list cancels a match.
    ''' </summary>
    Public ReadOnly Property ExcludedConfigurations As New List(Of List(Of String))
    Private ReadOnly Property Parent As VeltaNoBaseObject
    Public Sub New(Parent As VeltaNoBaseObject, ConfigurationType As Types)
        Me.Parent = Parent
        Me.Type = ConfigurationType
    End Sub

    ''' <summary>
    ''' Stays Nothing until first read, and also when the parent reports no higher-level tools; in
    ''' that case each read retries the lookup.
    ''' </summary>
    Private _ExistingOptionIDs As HashSet(Of String) = Nothing
    Private ReadOnly Property ExistingOptionIDs As HashSet(Of String)
        Get
            If _ExistingOptionIDs Is Nothing Then
                Dim ConfigurationToolsCollection = Parent.GetHigherLevelConfigurationTools(Nothing, Nothing)
                If ConfigurationToolsCollection.Count > 0 Then
                    _ExistingOptionIDs = New HashSet(Of String)
                    For Each ConfigurationTools As VeltaNoConfigurationTools In ConfigurationToolsCollection.List
                        For Each Option1 As VeltaNoOption In ConfigurationTools.GetOptionsList
                            If Not _ExistingOptionIDs.Contains(Option1.ObjectID) Then
                                _ExistingOptionIDs.Add(Option1.ObjectID)
                            End If
                        Next
                    Next
                End If
            End If
            Return _ExistingOptionIDs
        End Get
    End Property
    ''' <summary>
    ''' A ForValidOptions carrier with no configurations places no restriction and matches anything.
    ''' A ForInvalidOptions carrier with none matches nothing, because the loop finds no
    ''' alternative.
    ''' </summary>
    Public Function MatchesForConfigurationSet(ConfigurationSet As HashSet(Of String)) As Boolean
        If Me.Type = Types.ForValidOptions AndAlso Me.Configurations.Count = 0 Then
            Return True
        End If
        Dim myMatch = False
        For Each ConfigurationList In Configurations
            If Me.MatchesForSingleConfigurationSet(ConfigurationList, ConfigurationSet) Then
                myMatch = True
                Exit For
            End If
        Next
        ' Example: Configurations [[A]] with ExcludedConfigurations [[B]]; set {A} matches, but
        ' set {A, B} does not.
        If myMatch Then
            If Me.Type = Types.ForInvalidOptions Then
                For Each ConfigurationList In Me.ExcludedConfigurations
                    If Me.MatchesForSingleConfigurationSet(ConfigurationList, ConfigurationSet) Then
                        myMatch = False
                        Exit For
                    End If
                Next
            End If
        End If
        Return myMatch
    End Function

    Public Function MatchesForConfigurationSet(ConfigurationSet As List(Of String)) As Boolean
        Dim mySet As New HashSet(Of String)(ConfigurationSet)
        Return Me.MatchesForConfigurationSet(mySet)
    End Function

    ''' <summary>
    ''' Counts the IDs that are in the set or unknown to the parent's tools, and succeeds only when
    ''' every ID is counted, so an empty list always matches. Example: list [A, B] with set {A}: if
    ''' B is a known option the count is 1 of 2 and the result is False; if B stays unknown after a
    ''' refresh the count is 2 and the result is True.
    ''' </summary>
    Public Function MatchesForSingleConfigurationSet(ConfigurationList As List(Of String), ConfigurationSet As HashSet(Of String)) As Boolean
        Dim myValidOptionCounter As Integer
        For Each ConfigOptionID In ConfigurationList
            If ConfigurationSet.Contains(ConfigOptionID) Then
                myValidOptionCounter += 1
            ElseIf ExistingOptionIDs Is Nothing OrElse Not ExistingOptionIDs.Contains(ConfigOptionID) Then
                ' An ID missing from both the set and the cache may be an option added since the
                ' cache was built. The cache is therefore dropped, and the property read on the
                ' next line rebuilds it before deciding.
                _ExistingOptionIDs = Nothing
                If ExistingOptionIDs Is Nothing OrElse Not ExistingOptionIDs.Contains(ConfigOptionID) Then
                    myValidOptionCounter += 1
                End If
            End If
        Next
        If myValidOptionCounter = ConfigurationList.Count Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' ForValidOptions replaces its configurations, while ForInvalidOptions appends to them.
    ''' NotDefined adds nothing, which leaves a ForValidOptions carrier empty and therefore
    ''' unrestricted.
    ''' </summary>
    Public Sub SetConfiguration(CurrentConfigurationTools As VeltaNoConfigurationTools)
        If Me.Type = Types.ForValidOptions Then
            Me.Configurations.Clear()
        End If
        Dim CurrentOptionList = CurrentConfigurationTools.ActiveLeafOptions
        Select Case CurrentConfigurationTools.BooleanOperator
            Case VeltaNoConfigurationTools.BooleanOperators.VeltaNoConfigurationTools_AND
                Me.Configurations.Add(New List(Of String)(CurrentOptionList))
            Case VeltaNoConfigurationTools.BooleanOperators.VeltaNoConfigurationTools_OR
                For Each ConfigOptionID In CurrentOptionList
                    Dim myList As New List(Of String)
                    myList.Add(ConfigOptionID)
                    Me.Configurations.Add(myList)
                Next
            Case VeltaNoConfigurationTools.BooleanOperators.VeltaNoConfigurationTools_NotDefined
        End Select
    End Sub

    Public Enum ExclusionPurposes
        ForAssign
        ForRemove
    End Enum
    ''' <summary>
    ''' Each ID becomes its own single-ID list, so the IDs act as alternatives. ForAssign appends
    ''' them to Configurations; any other purpose appends them to ExcludedConfigurations.
    ''' </summary>
    Public Sub SetExcludedOptions(ExludedOptionIDList As List(Of String), ExclusionPurpose As ExclusionPurposes)
        Dim myConfigurationList As New List(Of List(Of String))
        Select Case ExclusionPurpose
            Case ExclusionPurposes.ForAssign
                myConfigurationList = Me.Configurations
            Case Else
                myConfigurationList = Me.ExcludedConfigurations
        End Select
        For Each OptionID In ExludedOptionIDList
            Dim myList As New List(Of String)
            myList.Add(OptionID)
            myConfigurationList.Add(myList)
        Next
    End Sub

    ''' <summary>
    ''' Walks up from the given tools through each parent's configuration tools and returns True at
    ''' the first compatible level; a level with an undefined operator is skipped. Any exception
    ''' ends the walk with False.
    ''' </summary>
    Public Function IsCompatibleWithCurrentOptions(ContextualConfigurationTools As VeltaNoConfigurationTools) As Boolean
        Try
            Do Until ContextualConfigurationTools Is Nothing
                Dim OptionIDsContextualConfiguration = ContextualConfigurationTools.ActiveLeafOptions
                Select Case ContextualConfigurationTools.BooleanOperator
                    Case VeltaNoConfigurationTools.BooleanOperators.VeltaNoConfigurationTools_AND
                        If Me.IsCompatibleWithCurrentOptionsForANDOperator(OptionIDsContextualConfiguration) Then
                            Return True
                        End If
                    Case VeltaNoConfigurationTools.BooleanOperators.VeltaNoConfigurationTools_OR
                        If Me.IsCompatibleWithCurrentOptionsForOROperator(OptionIDsContextualConfiguration) Then
                            Return True
                        End If
                End Select
                If ContextualConfigurationTools.Parent(False) IsNot Nothing Then
                    ContextualConfigurationTools = ContextualConfigurationTools.Parent(False).ConfigurationTools(ContextualConfigurationTools.Parent(False), False)
                Else
                    ContextualConfigurationTools = Nothing
                End If
            Loop
        Catch ex As Exception
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Every configuration must contain every current option. Example: [[A, B, C]] with [A, B]
    ''' gives True, while [[A], [B]] gives False because [A] lacks B. No configurations gives False.
    ''' </summary>
    Private Function IsCompatibleWithCurrentOptionsForANDOperator(CurrentOptions As List(Of String)) As Boolean
        If Configurations.Count = 0 Then
            Return False
        End If
        For Each configuration As List(Of String) In Configurations
            For Each CurrentOptionID In CurrentOptions
                If Not configuration.Contains(CurrentOptionID) Then
                    Return False
                End If
            Next
        Next
        Return True
    End Function
    ''' <summary>
    ''' Any configuration holding more than one ID gives False at once. Otherwise the result is True
    ''' when the number of configurations whose ID is among the current options equals the number of
    ''' current options. Example: [[A], [B]] with [A, B] counts 2 of 2 and gives True; [[A]] with
    ''' [A, B] counts 1 of 2 and gives False.
    ''' </summary>
    Private Function IsCompatibleWithCurrentOptionsForOROperator(CurrentOptions As List(Of String)) As Boolean
        Dim TempCounter As Integer = 0
        For Each configuration As List(Of String) In Configurations

            'when using or then this configuration should only contain a single option
            'and when this option is from the current list then okay
            If configuration.Count > 1 Then
                Return False
            End If
            Dim myMatch As Boolean = True
            For Each CurrentOptionID In CurrentOptions
                If configuration.Contains(CurrentOptionID) Then
                    TempCounter += 1
                    Exit For
                End If
            Next
        Next

        If TempCounter = CurrentOptions.Count Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsCompatibleWithExcludedOptions(ContextualConfigurationTools As VeltaNoConfigurationTools) As Boolean
        If ContextualConfigurationTools Is Nothing Then
            Return True
        End If
        Dim CurrentMatches As Integer
        For Each ContextualOptionID In ContextualConfigurationTools.ExcludedRootOptions
            For Each configuration As List(Of String) In Configurations
                If configuration.Contains(ContextualOptionID) Then
                    CurrentMatches += 1
                End If
            Next
        Next
        ' Counts each pair of an excluded root option and a configuration that contains it. For
        ' example, excluded X and Y with configurations [X] and [Y] give 2 >= 2, so the result is
        ' False. With no excluded root options nothing is excluded, so the result is True.
        If CurrentMatches > 0 AndAlso CurrentMatches >= ContextualConfigurationTools.ExcludedRootOptions.Count Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds a new outer list from the snapshot item, but the inner lists remain the item's own
    ''' list objects. ExcludedConfigurations is left unchanged.
    ''' </summary>
    Public Sub ReadConfigurationFromSnapShot(ByRef CurrentSnapShot As VeltaNoSnapShot)
        _Configurations = New List(Of List(Of String))(CType(CurrentSnapShot.ReadItem, List(Of List(Of String))))
    End Sub

    ''' <summary>
    ''' Rewrites each inner list in place and keeps its order, so holders of an inner list see the
    ''' new IDs. IDs with no entry in the dictionary are kept.
    ''' </summary>
    Public Sub UpdateOptionsID(ObjectsCorrespondenciesCollection As VeltaNoDictionary)
        For Each configuration As List(Of String) In Me.Configurations
            Dim NewConfiguration As New List(Of String)
            For Each OptionID In configuration
                If ObjectsCorrespondenciesCollection.ContainsKey(OptionID) Then
                    NewConfiguration.Add(ObjectsCorrespondenciesCollection(OptionID, -1).ObjectID)
                Else
                    NewConfiguration.Add(OptionID)
                End If
            Next
            configuration.Clear()
            configuration.AddRange(NewConfiguration)
        Next
    End Sub

    ''' <summary>
    ''' Takes an undo snapshot before each removal, then drops configurations left empty, scanning
    ''' backwards so removals don't shift unvisited indexes. An emptied ForValidOptions carrier
    ''' would match every set, so the parent is marked deleted instead.
    ''' </summary>
    Public Sub CleanOptionInfo(OptionID As String)
        Dim Deleted As Boolean = False
        For Each configuration As List(Of String) In Configurations
            If configuration.Contains(OptionID) Then
                Deleted = True
                Me.Parent.SaveObjectForUndo(False)
                configuration.Remove(OptionID)
            End If
        Next
        If Deleted Then
            For TempCounter = Configurations.Count - 1 To 0 Step -1
                Dim TestConfiguration = Configurations(TempCounter)
                If TestConfiguration.Count = 0 Then
                    Configurations.Remove(TestConfiguration)
                End If
            Next
        End If
        If Deleted AndAlso Me.Configurations.Count = 0 AndAlso Me.Type = Types.ForValidOptions Then
            Me.Parent.IsDeleted = True
        End If
    End Sub

    ''' <summary>
    ''' Only Configurations is searched, not ExcludedConfigurations.
    ''' </summary>
    Public Function IsOptionUsed(CurrentOption As VeltaNoOption) As Boolean
        For Each configuration As List(Of String) In Configurations
            If configuration.Contains(CurrentOption.ObjectID) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Layout: an Int32 count of lists, then for each list an Int32 count followed by its strings,
    ''' first for Configurations and then for ExcludedConfigurations. LoadFromStream reads this
    ''' exact order.
    ''' </summary>
    Public Sub SaveToFile(ByRef Writer As System.IO.BinaryWriter)
        Writer.Write(Me.Configurations.Count)
        For Each configuration As List(Of String) In Me.Configurations
            Writer.Write(configuration.Count)
            For Each Element In configuration
                Writer.Write(Element)
            Next
        Next
        Writer.Write(Me.ExcludedConfigurations.Count)
        For Each configuration As List(Of String) In Me.ExcludedConfigurations
            Writer.Write(configuration.Count)
            For Each Element In configuration
                Writer.Write(Element)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Appends to the existing lists rather than replacing them.
    ''' </summary>
    Public Sub LoadFromStream(ByRef Reader As System.IO.BinaryReader)
        Dim N1 = Reader.ReadInt32
        For C1 = 0 To N1 - 1
            Dim NewList As New List(Of String)
            Me.Configurations.Add(NewList)
            Dim N2 = Reader.ReadInt32
            For C2 = 0 To N2 - 1
                NewList.Add(Reader.ReadString)
            Next
        Next

        Dim N3 = Reader.ReadInt32
        For C1 = 0 To N3 - 1
            Dim NewList As New List(Of String)
            Me.ExcludedConfigurations.Add(NewList)
            Dim N2 = Reader.ReadInt32
            For C2 = 0 To N2 - 1
                NewList.Add(Reader.ReadString)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Copies only the source's Configurations. An ID is swapped for its copy's ID only when the
    ''' session flag is set, a cloning dictionary is given and the dictionary holds that ID.
    ''' </summary>
    Public Sub LoadFromConfigurationCarrier(SourceCarrier As VeltaNoConfigurationCarrier, Optional CopiedObjectsCollection As VeltaNoCloningDictionary = Nothing)
        For Each Configuration As List(Of String) In SourceCarrier._Configurations
            Dim NewConfigurationList As New List(Of String)
            Me.Configurations.Add(NewConfigurationList)
            For Each SourceOptionID In Configuration
                If VeltaNoSession.TargetsOptionReferenceAtContentLevel AndAlso CopiedObjectsCollection IsNot Nothing AndAlso CopiedObjectsCollection.ContainsKeyAsID(SourceOptionID) Then
                    NewConfigurationList.Add(CopiedObjectsCollection(SourceOptionID).ObjectID)
                Else
                    NewConfigurationList.Add(SourceOptionID)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The parameter hides the cached property of the same name, so the caller's set decides which
    ''' IDs survive. Both loops run backwards so removals don't disturb indexes still to be visited.
    ''' An emptied configuration is removed unless it is the first one, which stays and then matches
    ''' every set.
    ''' </summary>
    Public Sub MakeSureConfigurationSetIsValid(ExistingOptionIDs As HashSet(Of String))
        For Configurationcounter = Configurations.Count - 1 To 0 Step -1
            Dim COnfigurationList = Configurations(Configurationcounter)
            For OptioncounterX = COnfigurationList.Count - 1 To 0 Step -1
                Dim OptionID = COnfigurationList(OptioncounterX)
                If Not ExistingOptionIDs.Contains(OptionID) Then
                    COnfigurationList.Remove(OptionID)
                End If
            Next
            If Configurationcounter > 0 AndAlso COnfigurationList.Count = 0 Then
                Me.Configurations.Remove(COnfigurationList)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes ExistingOptionIDs rebuild from the parent's tools on its next read.
    ''' </summary>
    Public Sub ResetCashedValues()
        _ExistingOptionIDs = Nothing
    End Sub

    ''' <summary>
    ''' ForValidOptions lists where the parent applies, and an empty list means everywhere.
    ''' ForInvalidOptions lists matching sets, minus those matched by ExcludedConfigurations.
    ''' </summary>
    Public Enum Types
        ForValidOptions
        ForInvalidOptions
    End Enum

End Class
