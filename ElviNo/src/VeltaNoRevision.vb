#Region "Imports"
Imports WW.Cad.Base
Imports WW.Cad.Model.Entities
Imports WW.Cad.Drawing

#End Region

' Class used to manage revisions
Public Class VeltaNoRevision
    Inherits VeltaNoWorkObject

#Region "Enums"
    Public Enum RevisionStatus
        Closed
        Open
        Draft = Open
    End Enum
#End Region

#Region "Constants"

#End Region

#Region "Variables"
    ''' <summary>
    ''' Shared by every revision in the process. It is raised only while a closing date is being
    ''' written.
    ''' </summary>
    Private Shared _RevisionBeingClosed As Boolean = False
#End Region


#Region "Constructors"
    ''' <summary>
    ''' Blank construction passes straight to the base class and raises no child-added event.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ' Constructor for the class VeltaNoRevision.
    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ClassName As String = "Revision")
        ' Call the constructor of the base class.
        MyBase.New(Parent, ClassName, Nothing, IsSystem, [ReadOnly], True, Nothing, True, Nothing)
        ' Revisions cannot be created under an object that has an InstanceID. Construction still
        ' continues, but _CreationError is set and a message is shown.
        If Parent.InstanceID <> "" Then
            _CreationError = True
            Session.ShowMessage("Can't create new revision on external references (sub-objects that comes from catalogue).", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        ' Indicate that a new object has been added to the list of children.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

#End Region

#Region "Overrides"
    ' Override of function HighlightedColor.
    Public Overrides ReadOnly Property HighlightedColor() As System.Drawing.Color
        Get
            ' Verify that the highlighted color is not cashed.
            If Not Me._HighlightedColorCashed Then
                ' Change the alpha value of the color to get a tranparent color.
                Me._CashedHighlightedColor = Color.FromArgb(100, Color.Yellow)
                ' Indicate that the highlighted color is now cashed.
                Me._HighlightedColorCashed = True
            End If

            ' Return the cashed highlighted color.
            Return Me._CashedHighlightedColor
        End Get
    End Property

    ' Read only property to get the ConfigurationTools parent object of a revision.
    Public ReadOnly Property ParentConfigurationTools() As VeltaNoConfigurationTools
        Get
            Return TryCast(Me.Parent(False), VeltaNoConfigurationTools)
        End Get
    End Property

    ' Read only property to get the complete displayed label of the object.
    Public Overrides ReadOnly Property DisplayedLabelV2(Optional ByVal DisplayedParent As VeltaNoObject = Nothing, Optional ByVal UseExtendedLabel As Boolean = True, Optional ByVal Separator As String = "-") As String
        Get
            Return Me.DisplayedLabel(False)
        End Get
    End Property

    ' Function called to get the result of a custom query applied to the object
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        ' Create a new empty list of objects.
        Dim ResultList As New List(Of VeltaNoObject)

        ' Verify the incoming base query.
        Select Case BaseQuery
            ' This path passes Nothing to GetRevisions, so the Restricted scope filter never
            ' applies here.
            Case "GETREVISIONS"
                ' Get the revision list as the result list.
                QueryResult.ResultList = Me.GetRevisions(Nothing)
            ' BaseQuery is compared case-sensitively, so callers must pass the upper-case form
            ' "GETIMMEDIATEREVISIONLIST".
            Case "GetImmediateRevisionList".ToUpper
                ' Get the immediate revision list as the result list
                QueryResult.ResultList = Me.GetImmediateRevisionList(QueryParameters)
            Case Else
                ' Call the method of the base class.
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select

        ' Return the query result.
        Return QueryResult

    End Function

    ' Function called to get the immediate revision list depending on the query parameters
    Public Overrides Function GetImmediateRevisionList(Optional ByVal QueryParameters As VeltaNoQueryParameters = Nothing) As List(Of VeltaNoObject)
        ' Create the list to return.
        Dim ResultList As New List(Of VeltaNoObject)

        ' Loop for all children.
        For Each CurrentObject As VeltaNoObject In Me.ChildrenWorkObjects.List
            ' Get the current child work object.
            Dim CurrentRevision As VeltaNoRevision = TryCast(CurrentObject, VeltaNoRevision)
            ' A Restricted scope (trimmed, any case) keeps only children whose class name is
            ' exactly "Revision". Derived revision classes created with another ClassName are left
            ' out.
            If Not CurrentRevision Is Nothing Then
                ' Verify the query parameters.
                If Not QueryParameters Is Nothing AndAlso QueryParameters.Scope.Trim.ToUpper = "Restricted".ToUpper Then
                    ' Verify the current child.
                    If CurrentRevision.Class.Name = "Revision" Then ResultList.Add(CurrentObject)
                Else
                    ResultList.Add(CurrentObject)
                End If
            End If
        Next

        ' Return the list of result.
        Return ResultList

    End Function

#End Region

#Region "Properties"
    ' Property to define the status of a revision
    Public Overridable Property Status As RevisionStatus
        ' Function called to get the status of a revision
        Get
            ' Declare a new RevisionStatus variable.
            Dim Result As New RevisionStatus
            ' Get the status of the revision in a temp variable.
            Dim RS As String = Me.Class("Status", True).GetValue(Me, True)
            ' Set the result depending on the revision status.
            Select Case RS.Trim.ToUpper
                ' The comparison ignores case and surrounding spaces. Any other stored text,
                ' including empty, reads as Open.
                Case cstRevisionClosed.Trim.ToUpper
                    Result = RevisionStatus.Closed
                Case Else
                    Result = RevisionStatus.Open
            End Select
            ' Return the revision status.
            Return Result
        End Get
        ' Function called to define the status of a revision
        Set(ByVal value As RevisionStatus)
            ' Verify the revision status.
            Select Case value
                Case RevisionStatus.Closed
                    ' Set the status of the revision.
                    Me.Class("Status", True).SetValue(Me, cstRevisionClosed, True, False)
                Case Else
                    ' Set the status of the revision.
                    Me.Class("Status", True).SetValue(Me, cstRevisionOpen, True, False)
            End Select
        End Set
    End Property

    ' Property to define the revision number
    Public Property Number() As String
        Get
            Return Me.Class("Number", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            Me.Class("Number", True).SetValue(Me, value, True, False)
        End Set
    End Property

    ' Override of the indexer used to get the displayed label of the object.
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Dim Result As String = ""
            ' For example, Number "B" on a closed revision gives "B (Closed)".
            Result = Me.Number + " (" + System.Enum.GetName(GetType(RevisionStatus), Me.Status) + ")"
            Return Result
        End Get
    End Property

    ' Function called to know if the revision is the current one
    Public ReadOnly Property IsCurrentRevision() As Boolean
        Get
            ' This is a reference comparison with the configuration tools' current revision.
            If Me.ConfigurationTools(Nothing, False).CurrentRevision Is Me Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property
    ' Function called to know if the class can be configured
    Public Overrides ReadOnly Property IsObjectTypeConfigurable() As Boolean
        Get
            Return False
        End Get
    End Property

    ' Function called to know if the instance of the family is valid for the configuration.
    Public Overrides ReadOnly Property IsValid(Optional ByVal FullConf As Boolean = False, Optional ByVal WithoutOverload As Boolean = False) As Boolean
        Get
            Return True
        End Get
    End Property


    ' Function to define if the object is read only or not
    Public Overrides Property [ReadOnly]() As Boolean
        Get
            Dim InputValue As Boolean = True

            ' InputValue is always True, so each Case matches exactly when its own condition is
            ' true. Only the first matching Case runs.
            Select Case True
                Case InputValue = (Me.Status = RevisionStatus.Closed)
                    Return True
                ' A revision under root-level configuration tools follows their read-only state.
                ' Any other open revision reads as read-only.
                Case InputValue = Me.ConfigurationTools(Nothing, False).Parent(False).IsRootObject()
                    Return TryCast(Me.ConfigurationTools(Nothing, False), VeltaNoObject).ReadOnly
                Case Else
                    Return True
            End Select
        End Get
        Set(ByVal value As Boolean)
            MyBase.ReadOnly = value
        End Set
    End Property

    ' Property to define who approved the revision closing
    Public Property ApprovedBy() As String
        Get
            Dim Result As String = ""

            ' Get the approved by property
            Dim AB As VeltaNoPropertyDefinition = Me.Class("Approved by", True)
            If Not AB Is Nothing Then Result = AB.GetValue(Me, True).Trim

            ' Get the result
            Return Result

        End Get
        Set(ByVal value As String)
            ' The new value is compared with the trimmed stored value, and nothing is written when
            ' they are equal.
            If value <> Me.ApprovedBy Then
                ' Get the approved by property
                Dim AB As VeltaNoPropertyDefinition = Me.Class("Approved by", True)
                If Not AB Is Nothing Then AB.SetValue(Me, value, True, False)
            End If
        End Set
    End Property


    ' Property to define the revision description says in derogation, forking question. (1.3.23.14339)
    Public Property Description() As String
        Get
            Dim Result As String = ""

            ' Get the description property
            Dim WD As VeltaNoPropertyDefinition = Me.Class("Description", True)
            If Not WD Is Nothing Then Result = WD.GetValue(Me, True).Trim

            ' Get the result
            Return Result

        End Get
        Set(ByVal value As String)
            If value <> Me.Description Then
                ' Get the description property
                Dim WD As VeltaNoPropertyDefinition = Me.Class("Description", True)
                If Not WD Is Nothing Then WD.SetValue(Me, value, True, False)
            End If
        End Set
    End Property

    ' Property to define the revision closing date. (1.3.23.14339)
    Public Property ClosedDate() As Date
        Get
            Dim Result As Date
            Dim Ticks As Long

            ' Get the date property
            Dim D As VeltaNoPropertyDefinition = Me.Class("Date", True)
            ' The date is stored as a tick count. A missing definition or an unreadable value both
            ' give New Date(0), which the closing logic treats as "not set".
            If Not D Is Nothing Then
                Try
                    Ticks = D.GetValue(Me, True)
                    Result = New Date(Ticks)
                Catch ex As Exception
                    Result = New Date(0)
                End Try
            End If


            ' Get the result
            Return Result

        End Get
        Set(ByVal value As Date)
            ' Assigning the current date writes nothing.
            If value = Me.ClosedDate Then Exit Property

            ' Set the date property
            Me.Class("Date", True).SetValue(Me, value.Ticks.ToString, True, False)
        End Set
    End Property

    ' Shared boolean property used to say that another revision is being closed
    Public Shared Property RevisionBeingClosed() As Boolean
        Get
            Return _RevisionBeingClosed
        End Get
        Set(ByVal value As Boolean)
            _RevisionBeingClosed = value
        End Set
    End Property
#End Region

#Region "Methods"
    ' Function called to close a revision.
    Public Function Close(ByVal ClosingComment As String, ByVal ApprovedBy As String) As VeltaNoRevision
        ' Description and approver are written before Status because the Status check in
        ' RaiseEvent_ObjectValueChanged refuses to close without them. A revision that is already
        ' closed is returned unchanged, and the comment is not applied.
        If Me.Status = RevisionStatus.Open Then
            ' Set its comment property.
            Me.Description = ClosingComment
            ' Set its ApprovedBy property
            Me.ApprovedBy = ApprovedBy
            ' Set its status to closed.
            Me.Status = RevisionStatus.Closed
        End If

        ' Return the closed revision.
        Return Me
    End Function

    ' Function called to reopen a revision
    Public Function ReOpen() As VeltaNoRevision
        ' Assign the status of the incoming revision to "Open"
        If Me.ExistingProperties.ContainsKey("Status") Then
            ' Status is set through the raw value, not the Status setter. The setter's change
            ' would run the closing check, which runs on any Status change.
            Dim StatusProperty As VeltaNoProperty = TryCast(Me.ExistingProperties("Status", -1), VeltaNoProperty)
            If Not StatusProperty Is Nothing Then
                StatusProperty.TransferRawValue(cstRevisionOpen)
                ' The cached values are reset right after the raw write so that Status reads Open
                ' again.
                StatusProperty.ResetCashedValues(False, Nothing)
                ' Initialise the description.
                Me.Description = ""
                Me.ApprovedBy = ""
                Me.Class("Date", True).SetValue(Me, "", True, False)
            End If
        End If

        ' Return the reopened revision.
        Return Me
    End Function

    ' Function called to get the revision list
    Public Overrides Function GetRevisions(Optional ByVal QueryParameters As VeltaNoQueryParameters = Nothing) As List(Of VeltaNoObject)
        ' Create the list to return.
        Dim ResultList As New List(Of VeltaNoObject)

        ' Loop for all children.
        For Each CurrentObject As VeltaNoObject In Me.Children.List
            ' Get the current child work object.
            Dim CurrentRevision As VeltaNoRevision = TryCast(CurrentObject, VeltaNoRevision)
            ' This method scans Children.List, whereas GetImmediateRevisionList scans
            ' ChildrenWorkObjects.List. The Restricted rule is the same in both.
            If Not CurrentRevision Is Nothing Then
                ' Verify the query parameters.
                If Not QueryParameters Is Nothing AndAlso QueryParameters.Scope.Trim.ToUpper = "Restricted".ToUpper Then
                    ' Verify the current child.
                    If CurrentRevision.Class.Name = "Revision" Then ResultList.Add(CurrentObject)
                Else
                    ResultList.Add(CurrentObject)
                End If
            End If
        Next

        ' Return the list of result.
        Return ResultList

    End Function

    ' Function called to get a revision from its ID
    Public Function GetRevisionFromID(ByVal RevisionID As String) As VeltaNoRevision
        ' Loop for all friend revisions.
        For Each CL As VeltaNoCompositionLink In _Children.List
            ' Get the current revision.
            Dim CurrentRevision As VeltaNoRevision = TryCast(CL.Child, VeltaNoRevision)
            ' If the current revision exists, we must verify the ID.
            If Not CurrentRevision Is Nothing Then
                ' Verify the current revision ID.
                If CurrentRevision.ObjectID = RevisionID Then Return CurrentRevision

                ' If nothing is found, we call recursively the current function.
                ' Create a temp variable to hold the result of the recursive function.
                Dim TempResult As VeltaNoRevision = CurrentRevision.GetRevisionFromID(RevisionID)
                ' The search is depth-first: each revision's own ID is checked before its
                ' sub-revisions. The first match wins, and Nothing means no revision anywhere
                ' below has that ID.
                If Not TempResult Is Nothing Then Return TempResult
            End If
        Next

        ' Return Nothing, indicating that no revision has been found with the ID.
        Return Nothing
    End Function
    ' Function used to get the check box value for an object 
    Public Overrides Function CheckBoxValue() As VeltaNoObject.CheckBoxValues
        If Me.ConfigurationTools(Nothing, False).CurrentRevision Is Me Then
            Return CheckBoxValues.CheckBoxCheckedGreen
        Else
            Return CheckBoxValues.CheckBoxUnchecked
        End If
    End Function

    ' Function called when a check box has been clicked.
    Public Overrides Sub CheckBoxClicked()
        ' Clicking the current revision changes nothing and opens no user function call.
        If Me.ConfigurationTools(Nothing, False).CurrentRevision Is Me Then
            Exit Sub
        End If

        ' Initialise a user function call.
        If Not Me.InitialiseUserFunctionCall("Revision CheckBox clicked", False) Then Exit Sub

        'Set it as the current revision, then refresh the tree

        Dim ParentConfigurationTools As VeltaNoConfigurationTools = _
            Me.ConfigurationTools(Nothing, False)
        ' When the configuration tools are missing, nothing is switched, but the user function
        ' call is still closed below.
        If Not ParentConfigurationTools Is Nothing Then
            ' Set the current revision.
            ParentConfigurationTools.CurrentRevision = Me

            ' Raise the event that the configuration tools have been modified.
            ParentConfigurationTools.Raise_ConfigurationChanged()
        End If

        ' Close a user function call.
        Me.CloseUserFunctionCall("Revision CheckBox clicked", False)

        ' Refresh the ribbon
        If Session.ActiveUI IsNot Nothing Then Session.ActiveUI.SetRibbon()
    End Sub

    ' Function called to get the ribbon template of the object
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        ' Verify the objects arguments
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        ' Inherited behaviour
        MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        ' (1.0.4.7601)
        ' Loop in the work object tabs
        For Each CurrentTab As VeltaNoRibbonTab In UIMenuAndRibbonTemplate.Tabs
            ' Loop in the sections of the current tab
            For SectionIndex As Integer = CurrentTab.Sections.Count - 1 To 0 Step -1
                ' Get the current section
                Dim CurrentSection As VeltaNoRibbonTabSection = CurrentTab.Sections(SectionIndex)

                ' Loop in the items of the current section
                For ItemIndex As Integer = CurrentSection.RibbonItems.Count - 1 To 0 Step -1
                    ' Items and sections are walked backwards so that Remove does not shift the
                    ' entries still to be visited.
                    Dim CurrentItem As VeltaNoRibbonItem = CurrentSection.RibbonItems(ItemIndex)
                    Select Case CurrentItem.FunctionCall
                        ' These commands match the Delete, Cut, Copy and Paste overrides, which
                        ' refuse to act on a revision.
                        Case cstDelete, cstCut, cstCopy, cstPaste, cstPasteWithOptions
                            ' Delete the current item
                            CurrentSection.RibbonItems.Remove(CurrentItem)
                    End Select
                Next
                ' A section left with no items is dropped from the tab.
                If CurrentSection.RibbonItems.Count = 0 Then
                    CurrentTab.Sections.Remove(CurrentSection)
                End If
            Next
        Next

        ' Return the ribbon template.
        Return UIMenuAndRibbonTemplate

    End Function


    ' Function used to check if a revision is being closed.
    Private Function CheckIfRevisionBeingClosed(ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder) As Boolean
        Return True
    End Function


    ' Function called to delete an object
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        ' Show a message saying that nothing has been done.
        Session.ShowMessage("You can not delete a revision.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    ' Function called to cut an object from the Kernel
    Public Overrides Sub Cut(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False, Optional ByVal ResetFunctionCall As Boolean = True)
        ' Show a message saying that nothing has been done.
        Session.ShowMessage("You can not cut a revision.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    ' Function called to copy an object
    Public Overrides Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)
        ' Show a message saying that nothing has been done.
        Session.ShowMessage("You can not copy a revision.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    ' Function called to know if a revision can be closed
    Private Function CanRevisionByClosed() As Boolean
        Dim Result As Boolean = True

        ' Verify that the revision is a root revision
        Select Case True
            ' Select Case True runs only the first matching case, so at most one message is shown.
            ' The sub-object check returns at once, before the approver and description are
            ' examined.
            Case Me.ConfigurationTools(Nothing, False) Is Nothing OrElse _
                Me.ConfigurationTools(Nothing, False).Parent(False) Is Nothing OrElse _
                Not Me.ConfigurationTools(Nothing, False).Parent(False).IsRootObject
                Session.ShowMessage( _
                    "You cannot close a revision of a sub-object.  Open the element itself in order to close its revision.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False

            ' An empty approver or description keeps Result False. The later case is not reached
            ' in that situation.
            Case Me.ApprovedBy = ""
                Session.ShowMessage(Session.Messages.GetMessage("VeltaNoRevision_CanRevisionByClosed_1"))
                Result = False

            Case Me.Description = ""
                Session.ShowMessage(Session.Messages.GetMessage("VeltaNoRevision_CanRevisionByClosed_2"))
                Result = False

            ' This is reached only when approver and description are both present. It returns
            ' False without a message when the configuration tools or their parent work object are
            ' missing, or when ControlSubElementsRevsions returns False.
            Case Me.ConfigurationTools(Nothing, False) Is Nothing OrElse _
                 Me.ConfigurationTools(Nothing, False).ParentWorkObject Is Nothing OrElse _
                 Not Me.ConfigurationTools(Nothing, False).ParentWorkObject.ControlSubElementsRevsions()
                Return False

        End Select

        Return Result
    End Function
    ' Function called to know if a revision can be forked
    Public Function CanRevisionByForked() As Boolean
        Dim Result As Boolean = True
        Select Case True
            ' Only the last revision in the parent's immediate list is refused. A revision with no
            ' parent, or one not in the list, can be forked.
            Case Me.IsLastRevision
                Return False
        End Select
        Return Result

    End Function
    Public Function IsLastRevision() As Boolean
        If Me.Parent(False) Is Nothing Then Return False

        Dim RevisionList As List(Of VeltaNoObject) = Me.Parent(False).GetImmediateRevisionList(Nothing)
        Select Case True
            ' A revision that is not in its parent's immediate list is not considered last.
            Case RevisionList.IndexOf(Me) < 0
                Return False

            Case RevisionList.IndexOf(Me) = RevisionList.Count - 1
                Return True

            Case Else
                Return False

        End Select
    End Function
    ' Function called to add a revision
    Public Overrides Function CanAddRevision() As Boolean
        ' A new revision is allowed only after the parent's last revision has been closed. No last
        ' revision means False.
        If Not Me.Parent(False) Is Nothing AndAlso Not Me.Parent(False).LastRevision Is Nothing AndAlso Me.Parent(False).LastRevision.Status = RevisionStatus.Closed Then
            Return True
        End If

        Return False

    End Function

    ' Function called to assign the object to the active leaf options. (1.1.1.7906)
    Public Overrides Sub AssignToActiveLeafOptions(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools, Optional ByVal Reset As Boolean = True)
    End Sub

    ' Function called to know if the object contains one or more locked revisions. (1.1.2.8074) (1.3.23.14354)
    ' Functions overriden regarding the revisions. (1.3.25.15969)
    Public Overrides Function IsObjectRevisionLocked(Optional ByVal CurrentConfigurationTools As VeltaNoConfigurationTools = Nothing, Optional ByVal ForInstance As Boolean = False) As VeltaNoBaseObject.RevisionLockStatuses
        ' Verify the revision.
        CurrentConfigurationTools = Me.ConfigurationTools(Me.Parent(False), False)
        ' The incoming arguments are ignored. The configuration tools are taken from the parent,
        ' and ForInstance is always passed as False.
        Return MyBase.IsObjectRevisionLocked(CurrentConfigurationTools, False)
    End Function

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        ' (1.3.22.14048)
        If Not Me.InstanceID.Trim = "" And ValueHolder IsNot Nothing Then
            ' A change on an external reference is undone.
            Session.ShowMessage("Can't modify a revision on an external reference (when sub-object comes from the catalogue).", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Session.Undo(True)
            Exit Sub
        End If
        ' Verify the information provided by the Incoming value holder
        If Not Me.CheckIfRevisionBeingClosed(ValueHolder) Then
            Session.Undo(True)
        Else
            ' Declare and set the property
            Dim WorkObjectProperty As VeltaNoProperty = TryCast(ValueHolder, VeltaNoProperty)
            ' Verify that the property has been defined
            If Not WorkObjectProperty Is Nothing AndAlso WorkObjectProperty.Name = "Status" Then
                If Not Me.CanRevisionByClosed Then
                    ' The refused change is undone. The base event, raised without the undone
                    ' holder, has the rows read the open revision again: what they read while the
                    ' refusal was shown was the closed one.
                    Session.Undo(True)
                    MyBase.RaiseEvent_ObjectValueChanged(Nothing)
                    Exit Sub
                End If
                ' Modify the closing date only if it is not defined
                Try
                    ' The flag stays raised only while the date is written. Finally clears it even
                    ' if the write throws.
                    VeltaNoRevision.RevisionBeingClosed = True
                    ' The date is stamped only when it was never set, so an existing date is kept.
                    If Me.ClosedDate = New Date(0) Then Me.ClosedDate = Today
                Catch ex As Exception

                Finally
                    VeltaNoRevision.RevisionBeingClosed = False
                End Try
            End If

            ' Reset the cashed values of the sheets.
            ' (1.3.26.16176)
            If WorkObjectProperty IsNot Nothing AndAlso Me.RootWorkObject IsNot Nothing Then
                ' Any property change resets the cached values of every sheet under the root work
                ' object.
                For Each CurrentSheet As VeltaNoObject In Me.RootWorkObject.GetAllSheets(True)
                    Dim SheetObject As VeltaNoSheet = TryCast(CurrentSheet, VeltaNoSheet)
                    If SheetObject IsNot Nothing Then SheetObject.ResetCashedValues(True, Nothing)
                Next
            End If

            ' Reached only when the closing check did not undo the change.
            MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
        End If

    End Sub

#End Region

End Class
