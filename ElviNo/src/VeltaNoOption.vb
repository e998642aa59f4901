' Models one node in a tree of configuration options that hangs under a configuration-tools
' object, and lets the user include, exclude or clear each node from a checkbox or the ribbon.
' Inclusion and exclusion are stored as child relationship objects of the option, so IsActive,
' IsExcluded and CheckBoxValue are worked out by walking children, sub-options and parent options
' rather than read from flags. Activate, Deactivate, Exclude and CancelExclusion add or delete
' those child objects. They pass NoUpdate True to nested calls so the outermost call raises one
' ConfigurationChanged notification. Cached lookups of the inclusion, exclusion and sub-option
' children are kept current by the child-cache add and remove overrides and dropped by
' ResetCashedValues. An option flagged as an option family makes its direct sub-options behave as
' radio buttons, where activating one deactivates its siblings.
Imports System.Drawing
Imports System.Windows.Forms
<Serializable()>
Public Class VeltaNoOption
    Inherits VeltaNoWorkObject

#Region "Constructors"

    ''' <summary>
    ''' Builds an option through the base blank-creation path; unlike the other constructor it sets
    ''' no name and raises no child-added events.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Creates a new option
    ''' </summary>
    ''' <param name="Parent"></param>
    ''' <param name="OptionName">Name of the option</param>
    ''' <param name="IsSystem">Defines if option is an internal VeltaNo option used to automatize specific VeltaNo functions</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Parent As VeltaNoObject,
                   Optional ByVal OptionName As String = "",
                   Optional ByVal IsSystem As Boolean = False,
                   Optional ByVal [ReadOnly] As Boolean = False,
                   Optional ByVal FromDerivedClass As Boolean = False)
        ' Every option is created with the class name "Option" and the remaining base arguments
        ' fixed, so callers only choose system and read-only status.
        MyBase.New(Parent, "Option", Nothing, IsSystem, [ReadOnly], True, Nothing, False, Nothing)
        ' A blank or whitespace-only name leaves in place whatever name the base constructor set.
        If Not OptionName.Trim = "" Then
            Me.Name = OptionName
        End If
        ' Derived classes pass True to skip both notifications here; otherwise the parent and the
        ' configuration tools found from the parent are both told about the new option.
        If FromDerivedClass = False Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
            Parent.ConfigurationTools(Nothing, False).RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

#End Region

#Region "VeltaNoOption Include Option Family flag"

    ''' <summary>
    ''' Stored as a string property. Any value other than cstVeltaNoTRUE, including an unset one,
    ''' reads as False.
    ''' </summary>
    Public Property IsOptionFamily As Boolean
        Get
            Dim StringValue As String = Me.Class("Option family", True).GetValue(Me, True)
            Select Case StringValue
                Case cstVeltaNoTRUE
                    Return True
                Case Else
                    Return False
            End Select
        End Get
        Set(value As Boolean)
            Select Case value
                Case True
                    Me.Class("Option family", True).SetValue(Me, cstVeltaNoTRUE, True, False)
                Case Else
                    Me.Class("Option family", True).SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select
        End Set
    End Property

#End Region

    ''' <summary>
    ''' An option counts as active in three ways: it sits directly under the configuration tools,
    ''' any sub-option is active (checked recursively down the tree), or it carries its own
    ''' inclusion object. CheckBoxValue tells the last case apart from the first two by testing
    ''' InclusionObject.
    ''' </summary>
    Public ReadOnly Property IsActive As Boolean
        Get
            Dim CurrentConfTool As VeltaNoConfigurationTools = Me.ConfigurationTools(Me)

            ' A detached option has no configuration tools and is never active.
            If CurrentConfTool Is Nothing Then Return False

            ' Top-level options, whose parent is the configuration tools itself, are active
            ' without any inclusion object.
            If Me.Parent(False) Is CurrentConfTool Then Return True

            'Checks if it carries leaf active options
            For Each CurrentOption As VeltaNoOption In Me.SubOptions.List
                ' The recursion ends at leaves, where SubOptions is empty and only the inclusion
                ' test below can make the leaf active.
                If CurrentOption.IsActive = True Then
                    Return True
                End If
            Next

            'Finaly checks for active option inclusion
            If Me.InclusionObject IsNot Nothing Then
                Return True
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Exclusion is inherited: an option is excluded if it, or any option above it, carries an
    ''' exclusion object. The upward walk stops at the first ancestor that is not an option, so the
    ''' configuration tools never make an option excluded.
    ''' </summary>
    Public ReadOnly Property IsExcluded() As Boolean
        Get
            If Me.ExclusionObject IsNot Nothing Then Return True
            If Me.ParentOption IsNot Nothing Then Return Me.ParentOption.IsExcluded
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh dictionary of the direct option children on every call, unlike
    ''' ChildrenSubOptions, which is cached. Because the result is a new collection, the loops in
    ''' Activate and Deactivate can delete inclusion objects without altering the collection they
    ''' iterate.
    ''' </summary>
    Public ReadOnly Property SubOptions As VeltaNoDictionary
        Get
            Dim LocalSubOptions As New VeltaNoDictionary
            For Each CurrentCompLink As VeltaNoBaseObject In Me.Children.List
                If VeltaNoObject.VeltaNoTypeTest(CurrentCompLink, GetType(VeltaNoOption)) Then
                    LocalSubOptions.Add(CType(CurrentCompLink, VeltaNoOption),
                                    "")
                End If
            Next
            Return LocalSubOptions
        End Get
    End Property

    ''' <summary>
    ''' The name is held as the "Name" property value of the option's class, not in a field, so
    ''' reads and writes go through GetValue and SetValue.
    ''' </summary>
    Public Property Name As String
        Get
            Return Me.Class("Name", True).GetValue(Me, True)
        End Get
        Set(value As String)
            Me.Class("Name", True).SetValue(Me,
                                     value,
                                     True,
                                     False)
        End Set
    End Property

    ''' <summary>
    ''' The label is always the plain name; UseExtendedLabel has no effect.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return Me.Name
        End Get
    End Property

    Public Overrides ReadOnly Property IsObjectTypeConfigurable As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Compares by reference with the configuration tools' BaseLineOption; Activate, Deactivate,
    ''' DeleteObject, CheckBoxValue and IsObjectEditableForUser all branch on it.
    ''' </summary>
    Public ReadOnly Property IsBaseLineOption As Boolean
        Get
            If Me Is Me.ConfigurationTools.BaseLineOption Then Return True
            Return False
        End Get
    End Property

    Private _InclusionObject As VeltaNoOptionInclusionObject
    ''' <summary>
    ''' Scanned from the children on first use and then cached; if several inclusion objects were
    ''' children, the scan keeps the last one found. The cache is updated by
    ''' AddObjectToChildrenCashes and RemoveObjectFromChildrenCashes and cleared by
    ''' ResetCashedValues.
    ''' </summary>
    Public ReadOnly Property InclusionObject As VeltaNoOptionInclusionObject
        Get
            ' A Nothing cache also stands for "none found last time", so an option without an
            ' inclusion rescans its children on every read.
            If _InclusionObject Is Nothing Then
                For Each RelationShip As VeltaNoObject In Me.Children.List
                    Dim InclusionObj As VeltaNoOptionInclusionObject = TryCast(RelationShip, VeltaNoOptionInclusionObject)
                    If InclusionObj IsNot Nothing Then _InclusionObject = InclusionObj
                Next
            End If
            Return _InclusionObject
        End Get
    End Property

    Private _ExclusionObject As VeltaNoOptionExclusionObject
    ''' <summary>
    ''' Same lazy scan and cache rules as InclusionObject, applied to the exclusion relationship.
    ''' </summary>
    Public ReadOnly Property ExclusionObject As VeltaNoOptionExclusionObject
        Get
            If _ExclusionObject Is Nothing Then
                For Each RelationShip As VeltaNoObject In Me.Children.List
                    Dim ExclusionObj As VeltaNoOptionExclusionObject = TryCast(RelationShip, VeltaNoOptionExclusionObject)
                    If ExclusionObj IsNot Nothing Then _ExclusionObject = ExclusionObj
                Next
            End If
            Return _ExclusionObject
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the parent is the configuration tools or any other non-option object; this ends
    ''' the upward walk in IsExcluded and marks a top-level option in Activate and CheckBoxValue.
    ''' </summary>
    Public ReadOnly Property ParentOption As VeltaNoOption
        Get
            Return TryCast(Me.Parent(False), VeltaNoOption)
        End Get
    End Property

    Private _ChildrenSubOptions As VeltaNoDictionary
    ''' <summary>
    ''' Cached counterpart of SubOptions; once built, the child-cache overrides update it in place
    ''' instead of rebuilding it.
    ''' </summary>
    Public ReadOnly Property ChildrenSubOptions As VeltaNoDictionary
        Get
            If _ChildrenSubOptions Is Nothing Then
                _ChildrenSubOptions = New VeltaNoDictionary
                For Each RelationShip As VeltaNoObject In Me.Children.List
                    Dim SubOption As VeltaNoOption = TryCast(RelationShip, VeltaNoOption)
                    If SubOption IsNot Nothing Then _ChildrenSubOptions.Add(SubOption, "")
                Next
            End If
            Return _ChildrenSubOptions
        End Get
    End Property

    Private _HighlightedColorCashed As Boolean
    Private _CashedHighlightedColor As Color
    ''' <summary>
    ''' A semi-transparent blue (alpha 100 of 255) computed once and kept until ResetCashedValues
    ''' clears the flag.
    ''' </summary>
    Public Overrides ReadOnly Property HighlightedColor As Drawing.Color
        Get
            If _HighlightedColorCashed = False Then
                _CashedHighlightedColor = Color.FromArgb(100, Color.Blue)
                _HighlightedColorCashed = True
            End If
            Return _CashedHighlightedColor
        End Get
    End Property

    ''' <summary>
    ''' Options can't be cut, copied or pasted; Cut and Copy below only show a message.
    ''' </summary>
    Public Overrides ReadOnly Property AllowCutCopyPaste As Boolean
        Get
            Return False
        End Get
    End Property

#Region "Ribbon Item Section"

    Private _OptionsToVariantsRibbonItem As VeltaNoRibbonItem
    ''' <summary>
    ''' GetRibbonTemplate sets this the first time the ribbon is built and reuses it afterwards; it
    ''' stays Nothing until then, which SetOptionsToVariantsRibbonItemStatus checks.
    ''' </summary>
    Public ReadOnly Property OptionsToVariantsRibbonItem As VeltaNoRibbonItem
        Get
            Return _OptionsToVariantsRibbonItem
        End Get
    End Property

#End Region

    ''' <summary>
    ''' An option is editable only when its configuration tools hang directly under a root object;
    ''' anywhere else it reads as read-only, whatever value is stored. The setter always stores the
    ''' value, and the getter returns it in the root-level case.
    ''' </summary>
    Public Overrides Property [ReadOnly] As Boolean
        Get
            If Me.ConfigurationTools.Parent(False).IsRootObject = True Then
                Return MyBase.ReadOnly
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            MyBase.ReadOnly = value
        End Set
    End Property

    ''' <summary>
    ''' All three parameters are ignored; the label is the option name, as for DisplayedLabel.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabelV2(Optional ByVal DisplayedParent As VeltaNoObject = Nothing,
                                                        Optional ByVal UseExtendedLabel As Boolean = True,
                                                        Optional ByVal Separator As String = "-") As String
        Get
            Return Me.DisplayedLabel(False)
        End Get
    End Property

    ''' <summary>
    ''' Nothing changes while the root object's revision is locked; the user only gets a message.
    ''' Otherwise the option first clears earlier state, then lifts its own exclusion. A
    ''' non-baseline option also lifts its parent's exclusion, turns off its siblings when the
    ''' parent is an option family, and adds a new inclusion object.
    ''' </summary>
    Public Sub Activate(Optional ByVal NoUpdate As Boolean = False, Optional ByVal AllowMultiActivation As Boolean = False)
        Dim CurrentConfTool As VeltaNoConfigurationTools
        Dim NewInclusionObject As VeltaNoOptionInclusionObject
        If Me.IsObjectRevisionLocked(Me.RootObject.ConfigurationTools(Nothing, False), False) = VeltaNoBaseObject.RevisionLockStatuses.Locked Then
            Session.ShowMessage(Me.RootObject.DisplayedLabel(False) & " is revision locked.  Can't change option state.",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation)
        Else
            ' Ctrl-click or AllowMultiActivation keeps other selections: only this option's own
            ' subtree is cleared before it is re-included. Without either, the baseline option's
            ' active sub-options are deactivated, so earlier selections under the baseline are
            ' dropped.
            If My.Computer.Keyboard.CtrlKeyDown Or AllowMultiActivation Then
                Me.Deactivate(True)
            Else
                Me.ConfigurationTools.BaseLineOption.Deactivate(True)
            End If
            ' Passes True so no notification is raised yet; the notification comes at the end of
            ' the branch below.
            Me.CancelExclusion(True)
            CurrentConfTool = Nothing
            ' The baseline option gets no inclusion object; activating it only raises
            ' ConfigurationChanged, and it does so even when NoUpdate is True.
            If Me.IsBaseLineOption Then
                CurrentConfTool = Me.ConfigurationTools(Me)
                If CurrentConfTool IsNot Nothing Then CurrentConfTool.Raise_ConfigurationChanged()
            Else
                ' Only the direct parent's exclusion is lifted, and with NoUpdate False, so this
                ' step raises its own change notification whenever the parent is excluded. An
                ' exclusion held further up still reaches this option through IsExcluded.
                If Me.ParentOption IsNot Nothing Then Me.ParentOption.CancelExclusion(False)
                ' In an option family the sub-options act as radio buttons: every sibling is
                ' deactivated before this one is included. Example: family F with sub-options X, Y
                ' and Z, where Y is active; activating X deactivates Y and Z, leaving X as the one
                ' active member.
                If Me.ParentOption IsNot Nothing AndAlso Me.ParentOption.IsOptionFamily Then
                    For Each SiblingOption As VeltaNoOption In Me.ParentOption.SubOptions.List
                        If Not SiblingOption Is Me Then SiblingOption.Deactivate(True)
                    Next
                End If
                ' Creating an inclusion object for this option records the activation;
                ' InclusionObject and IsActive look for such an object among the option's
                ' children.
                NewInclusionObject = New VeltaNoOptionInclusionObject(Me, False)
                CurrentConfTool = Me.ConfigurationTools(Me)
                ' Unlike the baseline branch, NoUpdate suppresses the notification here.
                If Not NoUpdate Then CurrentConfTool.Raise_ConfigurationChanged()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the whole subtree: every active sub-option is deactivated recursively with NoUpdate
    ''' True, then this option's own inclusion object is deleted. No inclusion object is deleted for
    ''' the baseline option. Validation status is always reset, and one ConfigurationChanged is
    ''' raised unless NoUpdate is set.
    ''' </summary>
    Public Sub Deactivate(Optional ByVal NoUpdate As Boolean = False)
        Dim CurrentConfTool As VeltaNoConfigurationTools
        If Me.IsObjectRevisionLocked(Me.RootObject.ConfigurationTools(Nothing, False), False) = VeltaNoBaseObject.RevisionLockStatuses.Locked Then
            Session.ShowMessage(Me.RootObject.DisplayedLabel(False) & " is revision locked.  Can't change option state.",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation)
        Else
            Dim CurrentSubOption As VeltaNoOption
            For Each CurrentSubOption In Me.SubOptions.List
                ' Only active sub-options are visited; an inactive one can have no active
                ' descendant, because any active descendant would make it active too.
                If CurrentSubOption.IsActive Then CurrentSubOption.Deactivate(True)
            Next
            CurrentConfTool = Me.ConfigurationTools(Me)
            If Not Me Is CurrentConfTool.BaseLineOption Then
                If Me.InclusionObject IsNot Nothing Then Me.InclusionObject.DeleteObject(True, True, False, False)
            End If
            CurrentConfTool.ResetValidationStatus()
            If Not NoUpdate Then CurrentConfTool.Raise_ConfigurationChanged()
        End If
    End Sub

    ''' <summary>
    ''' Returns at once only when this option has its own exclusion object, so an option excluded
    ''' only through a parent still gets one. The option is deactivated first, so its inclusion and
    ''' those of its sub-options are removed before the exclusion object is added.
    ''' </summary>
    Public Sub Exclude(Optional ByVal NoUpdate As Boolean = False)
        If Me.ExclusionObject IsNot Nothing Then Return
        Me.Deactivate(True)
        Dim NewExclusionObject As New VeltaNoOptionExclusionObject(Me, False)
        ' With NoUpdate False, the configuration tools recompute their excluded options (called
        ' with Nothing) before listeners are told of the change.
        If Not NoUpdate Then
            Dim CurrentConfTool As VeltaNoConfigurationTools = Me.ConfigurationTools(Me)
            CurrentConfTool.SetExcludedOptions(Nothing)
            CurrentConfTool.Raise_ConfigurationChanged()
        End If
    End Sub

    ''' <summary>
    ''' Returns when the option isn't excluded at all. When the exclusion is only inherited from a
    ''' parent option, there is no own exclusion object to delete, yet the update step below still
    ''' runs; lifting the parent's exclusion takes CancelExclusion on the parent, as Activate does.
    ''' </summary>
    Public Sub CancelExclusion(Optional ByVal NoUpdate As Boolean = False)
        If Not Me.IsExcluded Then Return
        If Me.ExclusionObject IsNot Nothing Then Me.ExclusionObject.DeleteObject(True, True, False, False)
        If Not NoUpdate Then
            Dim CurrentConfTool As VeltaNoConfigurationTools = Me.ConfigurationTools(Me)
            CurrentConfTool.SetExcludedOptions(Nothing)
            CurrentConfTool.Raise_ConfigurationChanged()
        End If
    End Sub

    ''' <summary>
    ''' Returns a comma-separated list of IDs of the deepest active options under this one, or this
    ''' option's own ID when no sub-option is active; an inactive option returns an empty string.
    ''' Example: active A with active sub-options B (ID 5, no active children) and C, whose only
    ''' active child D has ID 7, gives "5,7".
    ''' </summary>
    Public Function GetActiveLeafOptions() As String
        Dim LeafOptions As String
        If Not Me.IsActive Then
            Return ""
        Else
            LeafOptions = ""
            For Each CurrentSubOption As VeltaNoOption In Me.SubOptions.List
                If CurrentSubOption.IsActive Then
                    ' The trim test decides whether a separator is needed, so the list never
                    ' starts with a comma.
                    If LeafOptions.Trim = "" Then
                        LeafOptions = CurrentSubOption.GetActiveLeafOptions
                    Else
                        LeafOptions = LeafOptions & "," & CurrentSubOption.GetActiveLeafOptions
                    End If
                End If
            Next
            ' Reached when no sub-option is active, which makes this option a leaf of the active
            ' set even if it has inactive sub-options.
            If LeafOptions.Trim = "" Then LeafOptions = Me.ID.ToString
            Return LeafOptions
        End If
    End Function

    ''' <summary>
    ''' Maps the option's state to a glyph: radio buttons for members of an option family,
    ''' checkboxes otherwise. Blue marks state that comes from elsewhere (active only through
    ''' sub-options or as a top-level option, excluded only through a parent). Green or red marks
    ''' the option's own inclusion or exclusion, and orange replaces green when the root
    ''' configuration's boolean operator is OR.
    ''' </summary>
    Public Overrides Function CheckBoxValue() As VeltaNoObject.CheckBoxValues
        Dim CurrentConfTool As VeltaNoConfigurationTools = Me.ConfigurationTools(Me)
        Dim IsInOptionFamily As Boolean = False
        If Me.ParentOption IsNot Nothing Then
            If Me.ParentOption.IsOptionFamily Then IsInOptionFamily = True
        End If

        If IsInOptionFamily Then
            ' Select Case True runs the first case whose test is True, so order matters: an option
            ' that is both active and excluded gets an active glyph before the exclusion cases are
            ' reached.
            Select Case True
                Case Not Me.IsActive And Not Me.IsExcluded
                    Return VeltaNoObject.CheckBoxValues.RadioButtonUnchecked
                Case Me.IsActive And Me.InclusionObject Is Nothing
                    Return VeltaNoObject.CheckBoxValues.RadioButtonCheckedBlue
                Case Me.IsActive
                    ' The boolean operator is read from the root object's configuration tools, not
                    ' from the ones found through this option's parents.
                    If Me.RootObject.ConfigurationTools(Nothing, False).BooleanOperator = VeltaNoConfigurationTools.BooleanOperators.[OR] Then Return VeltaNoObject.CheckBoxValues.RadioButtonCheckedOrange
                    Return VeltaNoObject.CheckBoxValues.RadioButtonCheckedGreen
                Case Me.IsExcluded And Me.ExclusionObject Is Nothing
                    Return VeltaNoObject.CheckBoxValues.RadioButtonExcludeBlue
                Case Me.IsExcluded
                    Return VeltaNoObject.CheckBoxValues.RadioButtonExcludeRed
                Case Else
                    Return VeltaNoObject.CheckBoxValues.None
            End Select
        End If

        Select Case True
            ' The baseline option always shows green. This test comes before any activity check,
            ' so the baseline shows as checked even when IsActive would be False.
            Case CurrentConfTool.BaseLineOption Is Me
                Return VeltaNoObject.CheckBoxValues.CheckBoxCheckedGreen
            Case Not Me.IsActive And Not Me.IsExcluded
                Return VeltaNoObject.CheckBoxValues.CheckBoxUnchecked
            Case Me.IsActive And Me.InclusionObject Is Nothing
                Return VeltaNoObject.CheckBoxValues.CheckBoxCheckedBlue
            Case Me.IsActive
                If Me.IsBaseLineOption Then
                    Return VeltaNoObject.CheckBoxValues.CheckBoxCheckedGreen
                Else
                    Select Case Me.RootObject.ConfigurationTools(Nothing, False).BooleanOperator
                        Case VeltaNoConfigurationTools.BooleanOperators.[OR]
                            Return VeltaNoObject.CheckBoxValues.CheckBoxCheckedOrange
                    End Select
                    Return VeltaNoObject.CheckBoxValues.CheckBoxCheckedGreen
                End If
            Case Me.IsExcluded And Me.ExclusionObject Is Nothing
                Return VeltaNoObject.CheckBoxValues.CheckBoxExcludeBlue
            Case Me.IsExcluded
                Return VeltaNoObject.CheckBoxValues.CheckBoxExcludeRed
            Case Else
                Return VeltaNoObject.CheckBoxValues.None
        End Select
    End Function

    ''' <summary>
    ''' Alt-click toggles exclusion. A plain click deactivates an option that carries its own
    ''' inclusion and activates it in every other case, including an option shown blue because it is
    ''' active only through sub-options or at top level.
    ''' </summary>
    Public Overrides Sub CheckBoxClicked()
        Session.ShowSpaceOccupation = False
        If Not Me.InitialiseUserFunctionCall("Option checkbox clicked", False) Then Return
        If My.Computer.Keyboard.AltKeyDown Then
            If Me.IsExcluded Then
                Me.CancelExclusion(False)
            Else
                Me.Exclude(False)
            End If
        Else
            Select Case True
                Case Me.IsActive And Me.InclusionObject IsNot Nothing
                    Me.Deactivate(False)
                Case Me.IsActive And Me.InclusionObject Is Nothing
                    Me.Activate(False, False)
                Case Else
                    Me.Activate(False, False)
            End Select
        End If
        Me.CloseUserFunctionCall("Option checkbox clicked", False)
    End Sub

    ''' <summary>
    ''' Routes ribbon commands by their function-call constant and passes unmatched ones to the base
    ''' class. Creating an option is refused with a message when the root object is in a package or
    ''' the revision is locked. Each other handled command runs only when InitialiseUserFunctionCall
    ''' agrees.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstCreateOption
                If Me.RootObject IsNot Nothing AndAlso Me.RootObject(True).IsPackage Then
                    VeltaNoGlobalStuff.Session.ShowMessage(Me.RootObject.DisplayedLabel(False) & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.",
                                                          MessageBoxButtons.OK,
                                                          MessageBoxIcon.Exclamation)
                    Return
                End If
                If Me.IsObjectRevisionLocked(Nothing, False) = VeltaNoBaseObject.RevisionLockStatuses.Locked Then
                    VeltaNoGlobalStuff.Session.ShowMessage("The current item revision is locked.  Can't create new option.",
                                                          MessageBoxButtons.OK,
                                                          MessageBoxIcon.Exclamation)
                    Return
                End If
                Me.CreateOption()
            Case cstDelete
                ' The call name includes the class name, so each class gets its own delete call
                ' name.
                If Me.InitialiseUserFunctionCall("DeleteObject:" & Me.Class.Name, True) Then
                    Me.DeleteObject(True, True, False, False)
                    Me.CloseUserFunctionCall("DeleteObject:" & Me.Class.Name, False)
                End If
            Case cstActivateDeactivate
                If Me.InitialiseUserFunctionCall(cstActivateDeactivate, True) Then
                    Me.CheckBoxClicked()
                    Me.CloseUserFunctionCall(cstActivateDeactivate, False)
                End If
            Case cstExclude
                If Me.InitialiseUserFunctionCall(cstExclude, True) Then
                    Me.ExcludeRibbonItemClicked()
                    Me.CloseUserFunctionCall(cstExclude, False)
                End If
            Case cstOptionsToVariants
                If Me.InitialiseUserFunctionCall(cstOptionsToVariants, True) Then
                    Me.ConvertOptionToOptionFamily(RibbonItem)
                    Me.CloseUserFunctionCall(cstOptionsToVariants, False)
                Else
                    ' When the toggle is refused, the ribbon item is reset from the stored
                    ' IsOptionFamily, so it doesn't show a state that was never applied.
                    Me.SetOptionsToVariantsRibbonItemStatus()
                End If
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, False)
        End Select
    End Sub

    ''' <summary>
    ''' The ribbon toggle's state drives the property: an Active item marks the option as a family,
    ''' and any other status clears the flag. GUIs are refreshed afterwards because the sub-options'
    ''' glyphs switch between checkboxes and radio buttons according to the parent's family flag.
    ''' </summary>
    Private Sub ConvertOptionToOptionFamily(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Active
                Me.IsOptionFamily = True
            Case Else
                Me.IsOptionFamily = False
        End Select
        Session.RefreshGUIs()
        Me.CloseUserFunctionCall(RibbonItem.FunctionCall, False)
    End Sub

    ''' <summary>
    ''' Toggles exclusion the same way an Alt-click on the checkbox does.
    ''' </summary>
    Private Sub ExcludeRibbonItemClicked()
        If Not Me.IsExcluded Then
            Me.Exclude(False)
        Else
            Me.CancelExclusion(False)
        End If
        Me.CloseUserFunctionCall("Option checkbox clicked", False)
    End Sub

    ''' <summary>
    ''' Adds an unnamed sub-option under this one, and its constructor raises the child-added
    ''' events. For ribbon calls, the package and revision-lock checks are done in
    ''' ExecuteFunctionCall before this runs.
    ''' </summary>
    Public Overrides Sub CreateOption()
        Dim NewOption As New VeltaNoOption(Me, "", False, False, False)
    End Sub

    ''' <summary>
    ''' Adds a "Configuration Management" tab to the base ribbon template, with an "Options to
    ''' variants" section holding the family toggle. The ribbon item is created once and kept in the
    ''' field; later calls add the same item object to the section again instead of creating a new
    ''' one, so its status carries over between template builds.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        'First, build default Ribbon template
        Call MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        'Adds configuration tab
        Dim ConfigurationTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.
                                                  GetOrCreateTab("Configuration Management")
        'Creates new Section
        Dim CurrentSection As VeltaNoRibbonTabSection = ConfigurationTab.
                                                       GetOrCreateSection("Options to variants", "") 'Options to variant couples

        'Convert Options to variants
        If Me.OptionsToVariantsRibbonItem Is Nothing Then
            _OptionsToVariantsRibbonItem = CurrentSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed,
                                                                                True,
                                                                                cstOptionsToVariants,
                                                                                VeltaNoRibbonItem.Sizes.Large,
                                                                                "Convert option to option family",
                                                                                Me,
                                                                                cstOptionsToVariants,
                                                                                True,
                                                                                True,
                                                                                Nothing,
                                                                                False,
                                                                                "")
        Else
            'Renew added ribbons
            CurrentSection.AddToRibbonItems(Me.OptionsToVariantsRibbonItem)
        End If

        'Creates new Section
        Dim CheckBoxSection As VeltaNoRibbonTabSection = ConfigurationTab.
                                                       GetOrCreateSection("CheckBox", "")


        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Depth-first search by ObjectID through this option and every sub-option below it, stopping
    ''' at the first match.
    ''' </summary>
    Public Function CarriesThisOption(ByVal OptionObjectID As String) As Boolean
        If OptionObjectID = Me.ObjectID Then
            Return True
        Else
            For Each CurrentSubOption As VeltaNoOption In Me.SubOptions.List
                If CurrentSubOption.CarriesThisOption(OptionObjectID) Then Return True
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' The baseline option can't be deleted. If objects in the data scope are assigned to the
    ''' option, the user must confirm. The option is then deactivated, which deletes the inclusions
    ''' in its subtree and raises a change, and its ID is cleaned from the data scope's objects
    ''' before the base deletion runs. The base call always receives ConfirmationMessage True and
    ''' DeleteFromCutOperation False, whatever was passed in.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True,
                                      Optional ByVal ConfirmationMessage As Boolean = True,
                                      Optional ByVal OverrideSystemObject As Boolean = False,
                                      Optional ByVal DeleteFromCutOperation As Boolean = False)
        If Me.IsBaseLineOption Then
            Session.ShowMessage("You can't delete a baseline option.",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation)
        Else
            If Me.IsOptionAssigned() Then
                If Not Session.ShowMessage("Existing data is depending on this option.  Are you sure you wish to delete it?",
                                           MessageBoxButtons.YesNo,
                                           MessageBoxIcon.Question) = DialogResult.Yes Then Return
            End If
            Me.Deactivate(False)
            Me.RemoveOptionFromDataScope()
            MyBase.DeleteObject(RaiseRefresh, True, OverrideSystemObject, False)
        End If
    End Sub

    ''' <summary>
    ''' Cutting is refused outright and all arguments are ignored; Copy below behaves the same way.
    ''' </summary>
    Public Overrides Sub Cut(Optional ByVal ClearCopiedObjectList As Boolean = False,
                             Optional ByVal ForceCTRLPressed As Boolean = False,
                             Optional ByVal ResetFunctionCall As Boolean = True)
        Session.ShowMessage("You can not cut an option.",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
    End Sub

    Public Overrides Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False,
                              Optional ByVal ForceCTRLPressed As Boolean = False)
        Session.ShowMessage("You can not copy an option.",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
    End Sub

    ''' <summary>
    ''' The data scope is the object that owns the configuration tools. Each object in its
    ''' sub-object collection is asked whether it is assigned to this option, and the first True
    ''' ends the scan. An option without a data scope counts as unassigned.
    ''' </summary>
    Public Function IsOptionAssigned() As Boolean
        Dim DataScopeObject As VeltaNoObject = Me.ConfigurationTools.Parent(False)
        Dim SubObjects As VeltaNoDictionary
        If DataScopeObject Is Nothing Then
            Return False
        Else
            SubObjects = DataScopeObject.GetSubObjectsCollection(DataScopeObject, Nothing, False, False, False)
            For Each CurrentObject As VeltaNoBaseObject In SubObjects.List
                If CurrentObject.IsAssignedToOption(Me) Then Return True
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' Walks the same sub-object collection as IsOptionAssigned, clears this option's ObjectID from
    ''' each object's option info, then resets the data scope's validation status. DeleteObject
    ''' calls it before the option itself is removed.
    ''' </summary>
    Public Sub RemoveOptionFromDataScope()
        Dim DataScopeObject As VeltaNoObject = Me.ConfigurationTools.Parent(False)
        If DataScopeObject Is Nothing Then Return
        Dim SubObjects As VeltaNoDictionary = DataScopeObject.GetSubObjectsCollection(DataScopeObject, Nothing, False, False, False)
        Dim CurrentObject As VeltaNoBaseObject
        For Each CurrentObject In SubObjects.List
            CurrentObject.CleanOptionInfo(Me.ObjectID)
        Next
        DataScopeObject.ResetValidationStatus()
    End Sub

    ''' <summary>
    ''' Without a loaded add-on every object is refused and a fixed message replaces
    ''' MessageToDisplay. With one, a read-only option is refused with the caller's message, except
    ''' the baseline option, which stays editable.
    ''' </summary>
    Public Overrides Function IsObjectEditableForUser(ByVal MessageToDisplay As String) As Boolean
        If Session.Addon IsNot Nothing Then
            If Me.ReadOnly And Not Me.IsBaseLineOption Then
                Session.ShowMessage(MessageToDisplay,
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Exclamation)
                Return False
            End If
        Else
            Session.ShowMessage("VeltaNo has no valid add-on loaded.  All objects and values are in read-only mode.",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Walks up through parent options until a VeltaNoConfigurationTools parent is reached. Both
    ''' parameters are ignored. A detached option returns Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property ConfigurationTools(Optional ByVal InitialCallerObject As VeltaNoBaseObject = Nothing,
                                                          Optional ByVal FullConf As Boolean = False) As VeltaNoConfigurationTools
        Get
            If Me.Parent(False) Is Nothing Then
                Return Nothing
            Else
                Dim ParentConfTool As VeltaNoConfigurationTools = TryCast(Me.Parent(False), VeltaNoConfigurationTools)
                If ParentConfTool IsNot Nothing Then
                    Return ParentConfTool
                Else
                    ' Delegates to the parent, which for a parent option runs this same property.
                    ' Example: under tools T sits option A with sub-option B; B's parent A isn't
                    ' T, so A is asked, and A's parent T is returned.
                    Return Me.Parent(False).ConfigurationTools(Nothing, False)
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Local caches are cleared only when the base reset reports True; otherwise they are left as
    ''' they are and False is passed on. Clearing the highlight flag makes the colour be rebuilt on
    ''' the next read.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean,
                                                Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then
            Return False
        Else
            _InclusionObject = Nothing
            _ExclusionObject = Nothing
            _ChildrenSubOptions = Nothing
            _HighlightedColorCashed = False
            Return True
        End If
    End Function

    ''' <summary>
    ''' Keeps the cached lookups current when a child is added, so InclusionObject and
    ''' ExclusionObject see a new relationship without a rescan. The sub-option cache is only
    ''' extended once it exists, since an unbuilt cache scans the children anyway, and the ID check
    ''' stops a sub-option being listed twice.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        Dim AddedInclusionObject As VeltaNoOptionInclusionObject = TryCast(AddedObject, VeltaNoOptionInclusionObject)
        If AddedInclusionObject IsNot Nothing Then _InclusionObject = AddedInclusionObject
        Dim AddedExclusionObject As VeltaNoOptionExclusionObject = TryCast(AddedObject, VeltaNoOptionExclusionObject)
        If AddedExclusionObject IsNot Nothing Then _ExclusionObject = AddedExclusionObject
        If _ChildrenSubOptions IsNot Nothing Then
            Dim AddedOption As VeltaNoOption = TryCast(AddedObject, VeltaNoOption)
            If AddedOption IsNot Nothing AndAlso Not _ChildrenSubOptions.ContainsKey(AddedOption.ID) Then _ChildrenSubOptions.Add(AddedOption, "")
        End If
    End Sub

    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        Dim RemovedInclusionObject As VeltaNoOptionInclusionObject = TryCast(RemovedObject, VeltaNoOptionInclusionObject)
        ' The comparison is by reference. When the removed object is of another type, the cast
        ' gives Nothing, which matches only an already empty cache, so no cached relationship is
        ' lost.
        If RemovedInclusionObject Is _InclusionObject Then _InclusionObject = Nothing
        Dim RemovedExclusionObject As VeltaNoOptionExclusionObject = TryCast(RemovedObject, VeltaNoOptionExclusionObject)
        If RemovedExclusionObject Is _ExclusionObject Then _ExclusionObject = Nothing
        If _ChildrenSubOptions IsNot Nothing Then
            Dim RemovedOption As VeltaNoOption = TryCast(RemovedObject, VeltaNoOption)
            If RemovedOption IsNot Nothing AndAlso _ChildrenSubOptions.ContainsKey(RemovedOption.ID) Then _ChildrenSubOptions.Remove(CType(RemovedOption, VeltaNoBaseObject))
        End If
    End Sub

    ''' <summary>
    ''' Flattens this option and every option below it into one dictionary in pre-order. Example: A
    ''' with sub-options B and C, where B has sub-option D, yields A, B, D, C.
    ''' </summary>
    Public Function GetOptionsList(Optional ByVal OptionsSoFar As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If OptionsSoFar Is Nothing Then OptionsSoFar = New VeltaNoDictionary
        OptionsSoFar.Add(Me, Me.ObjectID)
        For Each CurrentSubOption As VeltaNoOption In Me.SubOptions.List
            OptionsSoFar = CurrentSubOption.GetOptionsList(OptionsSoFar)
        Next
        Return OptionsSoFar
    End Function

    ''' <summary>
    ''' Searches descendants through the composition links, testing each child option before
    ''' descending into it. This option's own ObjectID is not tested, and Nothing is returned when
    ''' no descendant matches.
    ''' </summary>
    Public Function GetOptionFromID(ByVal OptionID As String) As VeltaNoOption
        For Each CurrentCompLink As VeltaNoCompositionLink In Me._Children.List
            Dim CurrentOption As VeltaNoOption = TryCast(CurrentCompLink.Child, VeltaNoOption)
            If CurrentOption IsNot Nothing Then
                If CurrentOption.ObjectID = OptionID Then Return CurrentOption
                Dim FoundOption As VeltaNoOption = CurrentOption.GetOptionFromID(OptionID)
                If FoundOption IsNot Nothing Then Return FoundOption
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Collects the ObjectIDs of this option and every option below it into one set. The HashSet
    ''' keeps each ID once, even when the same set is passed through several calls.
    ''' </summary>
    Public Function GetAbsoluteOptionList(Optional ByVal AlreadyListedOptionIDs As HashSet(Of String) = Nothing) As HashSet(Of String)
        If AlreadyListedOptionIDs Is Nothing Then AlreadyListedOptionIDs = New HashSet(Of String)
        If Not AlreadyListedOptionIDs.Contains(Me.ObjectID) Then AlreadyListedOptionIDs.Add(Me.ObjectID)
        For Each CurrentCompLink As VeltaNoCompositionLink In Me._Children.List
            Dim CurrentOption As VeltaNoOption = TryCast(CurrentCompLink.Child, VeltaNoOption)
            If CurrentOption IsNot Nothing Then AlreadyListedOptionIDs = CurrentOption.GetAbsoluteOptionList(AlreadyListedOptionIDs)
        Next
        Return AlreadyListedOptionIDs
    End Function

    ''' <summary>
    ''' Both "GETOPTIONS" and "GETSUBOPTIONS" return the direct option children from GetOptions. The
    ''' query text is compared as given, so it must already be upper case to match.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String,
                                            ByVal QueryParameters As VeltaNoQueryParameters,
                                            ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ResultList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "GETOPTIONS", "GetSubOptions".ToUpper
                QueryResult.ResultList = Me.GetOptions()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' Unlike the overridable CreateOption, a failed creation is reported and rolled back: the
    ''' half-built option is deleted and Nothing is returned, so callers must check the result.
    ''' </summary>
    Public Overloads Function CreateOption(ByVal Name As String) As VeltaNoOption
        Dim NewOption As New VeltaNoOption(Me, Name, False, False, False)
        If NewOption.CreationError Then
            MessageBox.Show("An error occured while trying to create a new option.",
                            "VeltaNo",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Hand)
            NewOption.DeleteObject(True, True, False, False)
            NewOption = Nothing
        End If
        Return NewOption
    End Function

    ''' <summary>
    ''' Only direct children are listed; GetOptionsList and GetAbsoluteOptionList cover the whole
    ''' subtree.
    ''' </summary>
    Public Overrides Function GetOptions() As List(Of VeltaNoObject)
        Dim OptionsList As New List(Of VeltaNoObject)
        For Each CurrentChild As VeltaNoObject In Me.Children.List
            If VeltaNoObject.VeltaNoTypeTest(CurrentChild, GetType(VeltaNoOption)) Then OptionsList.Add(CurrentChild)
        Next
        Return OptionsList
    End Function

    ''' <summary>
    ''' Mirrors the stored IsOptionFamily onto the ribbon toggle, and does nothing until
    ''' GetRibbonTemplate has created the item.
    ''' </summary>
    Private Sub SetOptionsToVariantsRibbonItemStatus()
        If Me.OptionsToVariantsRibbonItem Is Nothing Then Return
        If Me.IsOptionFamily Then
            Me.OptionsToVariantsRibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
        Else
            Me.OptionsToVariantsRibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End If
        Me.CloseUserFunctionCall("SetOptionsToVariantsRibbonItemStatus", False)
    End Sub

    ''' <summary>
    ''' An option stays a family only if at most one of its sub-options is active, matching the
    ''' one-active-member rule that Activate keeps for families. Counting stops at two. Example:
    ''' sub-options X, Y and Z with X and Z active reach a count of 2 at Z, so the user is warned
    ''' and IsOptionFamily is set back to False.
    ''' </summary>
    Private Sub VerifyOptionConversion()
        Dim ActiveSubOptionsCount As Integer
        If Me.IsOptionFamily Then
            For Each CurrentSubOption As VeltaNoOption In Me.SubOptions.List
                If CurrentSubOption.IsActive Then
                    ActiveSubOptionsCount += 1
                    If ActiveSubOptionsCount > 1 Then
                        Exit For
                    End If
                End If
            Next
            If ActiveSubOptionsCount > 1 Then
                Session.ShowMessage("The option '" & Me.DisplayedLabel(False) & "' can not be converted to and option family as more than one of its sub-options is included in the current configuration (checked).",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Exclamation)
                Me.IsOptionFamily = False
            End If
        End If
    End Sub

    Public Overrides Sub AssignToActiveLeafOptions(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools,
                                                   Optional ByVal Reset As Boolean = True)
    End Sub

    ''' <summary>
    ''' Guards value changes before the base event runs. A visible change on an option with a
    ''' non-blank InstanceID is undone after a message. A property change is undone, and the method
    ''' returns, when the viewer status for editing the parent work object is above -1. A change to
    ''' "Option family" is checked by VerifyOptionConversion.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As IVeltaNoValueHolder = Nothing)
        ' A non-blank InstanceID marks an option taken from an external reference, as the message
        ' states.
        If Me.InstanceID.Trim <> "" AndAlso ValueHolder IsNot Nothing AndAlso ValueHolder.IsVisibleValueHolder Then
            Session.ShowMessage("Can't modify an option on an external reference (when sub-object comes from the catalogue).",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation)
            Session.Undo(True)
        End If
        Dim ChangedProperty As VeltaNoProperty = TryCast(ValueHolder, VeltaNoProperty)
        If ChangedProperty IsNot Nothing Then
            If Me.ParentWorkObject IsNot Nothing AndAlso
               Session.GetViewerStatusForFunctionCall("EditObject:" & Me.ParentWorkObject.Class.Name, True, 1) > -1 Then
                Session.Undo(True)
                Return
            End If
            ' VerifyOptionConversion reads IsOptionFamily itself, so it acts only when the flag
            ' now reads True.
            If ChangedProperty.Name = "Option family" Then Me.VerifyOptionConversion()
        End If
        ' Reached for every change not rejected above, so the ribbon toggle keeps following the
        ' family flag, including after VerifyOptionConversion has reset it.
        Me.SetOptionsToVariantsRibbonItemStatus()
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
    End Sub

End Class
