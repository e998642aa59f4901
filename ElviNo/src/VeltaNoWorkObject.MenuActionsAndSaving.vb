' Implements the menu and ribbon actions of a work object and its saving and numbering into the
' class catalogue. Exports, root renumbering and similar long jobs are handed to threading-process
' objects. Interactive choices go through Session.ActiveUI.ShowExplorer, and only the first
' returned object is used. SaveAs fixes the catalogue ID and a relative FilePath before calling
' Save. Save writes the structure through VeltaNoIO, which fills a cloning dictionary, and then
' swaps this instance in its parent for the saved copy. Renumber and RenumberForCatalogue both get
' new IDs from GetNextValidIDValue, checked against a dictionary of IDs already taken.
Imports System.IO
Imports System.Windows.Forms

Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject

#Region "Functions exposed in objects menus"

    ''' <summary>
    ''' Cuts the revision history of a root object down to its current revision. It does nothing
    ''' unless this is a root object with configuration tools and a current revision. Any exception
    ''' is swallowed, so a failure midway leaves the reset partly applied.
    ''' </summary>
    Public Sub ResetRevisionsForThreadingProcess()
        Try
            If IsRootObject = False Then Exit Sub
            If ConfigurationTools Is Nothing Then Exit Sub
            If ConfigurationTools.CurrentRevision Is Nothing Then Exit Sub

            Dim SelectedRevision As VeltaNoRevision = ConfigurationTools.CurrentRevision
            Dim RevisionsList As VeltaNoDictionary = ConfigurationTools.AllRevisions


            ' Only sub-objects whose context is this root are touched, so objects under a nested
            ' context keep their own revision state. Objects not valid for the current revision
            ' are flagged deleted, and the rest are reset to it.
            For Each SubObject As VeltaNoBaseObject In GetSubObjectsCollection(Me).List
                If SubObject.ContextObject Is Me Then
                    If SubObject Is Me Then Continue For
                    If SubObject.IsValidForCurrentRevision(SubObject.ConfigurationTools) = False Then
                        SubObject.IsDeleted = True
                    Else
                        SubObject.ResetForCurrentRevision(SelectedRevision)
                    End If
                End If
            Next

            ' Every other revision is unlinked from each of its parents before it leaves the
            ' data-structure scope, so no parent keeps a child link to a removed revision.
            For Each Rev As VeltaNoRevision In RevisionsList.List
                If Rev Is SelectedRevision Then Continue For
                For Each Link As VeltaNoCompositionLink In Rev._Parents.List
                    If Not Link.Parent Is Nothing Then Link.Parent.RemoveChildLink(Link)
                Next
                Rev.RemoveFromDataStructureScope()
            Next


            ' The current revision is added as a child only when it is not already one, which
            ' avoids a second link to the same parent.
            If SelectedRevision.Parent Is ConfigurationTools = False Then ConfigurationTools.AddAsChild(SelectedRevision)
            SelectedRevision.ReOpen()

            ResetValidationStatus(Nothing, Nothing)
            ' The revision's work ID is unfrozen before Renumber runs, so the renumbering works on
            ' an unfrozen ID.
            SelectedRevision.WorkIDFrozen = False
            SelectedRevision.Renumber()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the export process for this object with the DWG type and then closes it. The result
    ''' is always True, whatever the process did.
    ''' </summary>
    Public Function ExportToDWG() As Boolean
        Dim TheProcess As VeltaNoDWGExportThreadingProcess = New VeltaNoDWGExportThreadingProcess(Me, VeltaNoDWGTools.ExportTypes.DWG )
        TheProcess.Close()
        Return True
    End Function
    
    ''' <summary>
    ''' Same as ExportToDWG, except that the export type passed to the process is DXF.
    ''' </summary>
    Public Function ExportToDXF() As Boolean
        Dim TheProcess As VeltaNoDWGExportThreadingProcess = New VeltaNoDWGExportThreadingProcess(Me, VeltaNoDWGTools.ExportTypes.DXF )
        TheProcess.Close()
        Return True
    End Function


    ''' <summary>
    ''' A root object records the renumber user call and runs the work in a threading process that
    ''' receives RenumberStage. Any other object calls Renumber directly with no arguments, so
    ''' RenumberStage has no effect on it.
    ''' </summary>
    Private Sub ProcessRenumberUserRequest(Optional RenumberStage As String = Nothing)
        Select Case IsRootObject
            Case True
                InitialiseUserFunctionCall(cstRenumber, True)
                Dim ThreadingProcess As New VeltaNoRenumberingThreadingProcess(Me,RenumberStage)
                ThreadingProcess.Close
            Case Else
                Renumber
        End Select
    End Sub

    Public Overridable Sub ExploreClass()
        If Session.ActiveUI Is Nothing Then Exit Sub
        Session.ActiveUI.ShowExplorer([Class])
    End Sub

    ''' <summary>
    ''' Picks a part to add in two steps. The "Compatible classes" query either returns a work
    ''' object, which is used as it is, or a class, whose catalogue is then browsed. That second
    ''' step uses the "Catalogue" query of this object's class, not of the picked class. The part
    ''' must get Allow from CanPasteOn, and is then copied internally and pasted onto this object.
    ''' </summary>
    Public Sub AddAssemblySubPart()
        If IsAssembly = False Then Exit Sub
        Dim Query As VeltaNoExplorerQuery = [Class].ExplorerQueries()("Compatible classes")
        Dim ReturnedObjects As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer([Class], 0, 2, , Query)
        If ReturnedObjects Is Nothing OrElse ReturnedObjects.Count = 0 Then Exit Sub
        Dim SelectedItem As VeltaNoWorkObject = TryCast(ReturnedObjects(0), VeltaNoWorkObject)
        If SelectedItem Is Nothing Then
            Dim CatalogueClass As VeltaNoClass = TryCast(ReturnedObjects(0), VeltaNoClass)
            If CatalogueClass Is Nothing Then Exit Sub
            Dim CatalogueQuery As VeltaNoExplorerQuery = [Class].ExplorerQueries()("Catalogue")
            ReturnedObjects = Session.ActiveUI.ShowExplorer(CatalogueClass, 0, 2, , CatalogueQuery)
            If ReturnedObjects Is Nothing OrElse ReturnedObjects.Count = 0 Then Exit Sub
            SelectedItem = TryCast(ReturnedObjects(0), VeltaNoWorkObject)
            If SelectedItem Is Nothing Then Exit Sub
        End If
        If SelectedItem.CanPasteOn(Me) <> AllowAsChildStatuses.Allow Then Exit Sub
        SelectedItem.InternalCopy()
        Paste
    End Sub

#End Region

    ''' <summary>
    ''' Mirrors the ribbon toggle: an Active status sets IsAssembly, and any other status clears it.
    ''' </summary>
    Public Sub MakeAssembly(RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Active
                IsAssembly = True
            Case Else
                IsAssembly = False
        End Select
    End Sub

    ''' <summary>
    ''' After setting ModifyBuiltSystem from the toggle, it walks up from the ribbon item to its
    ''' owning form and rebuilds the ribbon, so other items can show the new state.
    ''' </summary>
    Private Sub SetModifyState(RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Active
                ModifyBuiltSystem = True
            Case Else
                ModifyBuiltSystem = False
        End Select
        RibbonItem.ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.ParentRibbon.ParentVeltaNoForm.SetRibbon
    End Sub

    ''' <summary>
    ''' Works only for a root object when a UI is open. The location explorer keeps reopening until
    ''' the user picks a VeltaNoLocation. Cancelling or returning nothing gives Nothing, and any
    ''' other kind of pick shows the prompt again.
    ''' </summary>
    Public Function CreateTerminalStrip() As VeltaNoTerminalStrip
        If IsRootObject = False Then Return Nothing
        If Session.ActiveUI Is Nothing Then Return Nothing
        Session.ShowMessage(Session.Messages.GetMessage("VeltaNoWorkObject_CreateTerminalStrip1"))
        Dim SelectedLocation As VeltaNoLocation = Nothing
        Do
            Dim LocationQuery As VeltaNoExplorerQuery = [Class].AllClassQueries()("All Locations")
            Dim ReturnedObjects As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(Me, 1, 2, , LocationQuery)
            If ReturnedObjects Is Nothing OrElse ReturnedObjects.Count = 0 Then Return Nothing
            SelectedLocation = TryCast ( ReturnedObjects(0) , VeltaNoLocation)
            If SelectedLocation Is Nothing Then
                Session.ShowMessage(Session.Messages.GetMessage("VeltaNoWorkObject_CreateTerminalStrip1"))

            Else
                Exit Do
            End If
        Loop 

        ' The new strip is created with the chosen location and the fixed label "Terminal Strip".
        Return New VeltaNoTerminalStrip(SelectedLocation,"Terminal Strip")
    End Function

    ''' <summary>
    ''' Rebuilds Session.ObjectsToPrint from the table-of-contents explorer and keeps only graphical
    ''' objects, so other picks are dropped silently. Exceptions are swallowed.
    ''' </summary>
    Public Sub PrintDocument()
        Try
            Session.ObjectsToPrint.Clear()
            Dim Query As VeltaNoExplorerQuery = [Class].AllClassQueries()("Table of contents")
            Dim ReturnedObjects As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(Me,1,2,,Query,True,"",True)
            If ReturnedObjects Is Nothing OrElse ReturnedObjects.Count = 0 Then Exit Sub
            For Each ReturnedObject As VeltaNoObject In ReturnedObjects
                Dim TheGraphicalObject As VeltaNoGraphicalObject = TryCast(ReturnedObject,VeltaNoGraphicalObject)
                If TheGraphicalObject Is Nothing Then Continue For
                Session.ObjectsToPrint.Add(TheGraphicalObject)
            Next
            If Session.ObjectsToPrint.Count > 0 Then
                ' The orientation for the whole print job follows the first object only. A
                ' displayed area 420 wide and 297 high gives landscape, while a square or taller
                ' area gives portrait.
                If Session.ObjectsToPrint(0).DisplayedArea.Width > Session.ObjectsToPrint(0).DisplayedArea.Height = True Then
                    Session.CurrentPrintDocument.DefaultPageSettings.Landscape = True
                Else
                    Session.CurrentPrintDocument.DefaultPageSettings.Landscape = False
                End If
                ' The document name is set to the number of queued objects, so three pages are
                ' named "3".
                Session.CurrentPrintDocument.DocumentName = Session.ObjectsToPrint.Count.ToString
                Session.Session.CurrentPrintDocument.Print
            End If
        Catch ex As Exception
        End Try
    End Sub
    
    ''' <summary>
    ''' Opens a graphical representation of this object in the editor that is currently open. The
    ''' source block, if one is given, is left out of the candidates, so navigating from a block
    ''' never leads back to it.
    ''' </summary>
    Public Overridable Sub Navigate(Optional SourceBlock As VeltaNoGraphicalElement = Nothing)
        If Session.ActiveUI Is Nothing Then Exit Sub
        Dim TheEditor As VeltaNoInterfaces.IVeltaNoUI = Session.ActiveUI.GetOpenedEditor
        If TheEditor Is Nothing Then Exit Sub
        Dim CurrentFocusedItem As VeltaNoInterfaces.IVeltaNoUIItem = Nothing
        If Session.ActiveUI.SelectedVeltaNoUIItems.Count > 0 = True Then CurrentFocusedItem = Session.ActiveUI.SelectedVeltaNoUIItems.InnerList(0)
        Session.ActiveUI.SourceNavigationObject = Me
        Dim NavigationList As VeltaNoDictionary = New VeltaNoDictionary(NavigationObjects)
        If SourceBlock Is Nothing = False Then
            If NavigationList.ContainsKey(SourceBlock.ID) = True Then NavigationList.Remove(SourceBlock)
        End If
        ' With no candidates left, the user gets a message and nothing is opened.
        If NavigationList.Count = 0 Then
            Dim Message As VeltaNoMessage = Session.Messages.GetMessage("VeltaNoWorkObject_Navigate")
            Session.ShowMessage(Message)
            Exit Sub
        End If
        ' In a modal UI, the explorer is shown and nothing is opened directly, even when there is
        ' only one candidate.
        If Session.ActiveUI.Modal = True Then
            If ExplorerQueries.ContainsKey ("Show graphical representations") =True  Then
                Dim Query As VeltaNoExplorerQuery = ExplorerQueries()("Show graphical representations")
                VeltaNoGlobalStuff.Session.ActiveUI.ShowExplorer(Me,1,2,,Query,True,"",False,False)
            End If
            Exit Sub
        End If
        ' A single candidate opens at once. With several, the user picks from the "Show graphical
        ' representations" query, and the first pick is opened only if it is a graphical element.
        Select Case NavigationList.Count
            Case Is = 1
                Dim NavigatedObject As VeltaNoGraphicalElement = TryCast(NavigationList.List(0), VeltaNoGraphicalElement)
                TheEditor.OpenView(NavigatedObject)
            Case Else
                If ExplorerQueries.ContainsKey ("Show graphical representations") = True Then
                Dim Query As VeltaNoExplorerQuery = ExplorerQueries()("Show graphical representations")
                Dim Result As List(Of VeltaNoObject) = VeltaNoGlobalStuff.Session.ActiveUI.ShowExplorer(Me,1,2,,Query,True,"",False,False)
                    If  Not Result Is Nothing AndAlso Result.Count > 0 Then
                        Dim NavigatedObject As VeltaNoGraphicalElement = TryCast(Result(0), VeltaNoGraphicalElement)
                        If NavigatedObject Is Nothing = False Then TheEditor.OpenView (NavigatedObject)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Closes only a root object. Undo snapshots are turned off while it is deleted, so closing
    ''' does not add an undo step, and are turned back on afterwards.
    ''' </summary>
    Public Sub CloseObject(Optional ConfirmationMessage As Boolean = True)
        If IsRootObject = False Then Exit Sub
        VeltaNoGlobalStuff.Session.UndoSnapShotCreationEnabled = False
        DeleteObject(True, ConfirmationMessage)
        VeltaNoGlobalStuff.Session.UndoSnapShotCreationEnabled = True
        If Session.CurrentEditor Is Nothing = False Then Session.CurrentEditor.SelectSession
    End Sub

    ''' <summary>
    ''' The normalised link value is handed to Process.Start, which opens it with its default
    ''' handler. Any failure is shown to the user together with the exception message.
    ''' </summary>
    Private Sub BrowseLink()
        Try
            Dim TheProperty As VeltaNoInterfaces.IVeltaNoValueHolder = Me.GetFilledLinkTypeProperty
            System.Diagnostics.Process.Start(VeltaNoSetting.GetFullyNormalisedLinkValue(Me, TheProperty))
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser." & vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#Region "Overriden"

    ''' <summary>Save the object structure on disk</summary>
    ''' <param name="Overwrite">True to overwrite existing similar object in the catalogue</param>
    ''' <returns>True on save ok, False otherwise</returns>
    Public Overridable Function Save(Optional Overwrite As Boolean = True, Optional RaiseRefresh As Boolean = True, Optional ShowMessageSavedOK As Boolean = True, Optional ForSaveAs As Boolean = False, Optional SkipReplace As Boolean = False) As Boolean
        ' When the object is saved while it is not its own context, a closed child revision blocks
        ' the save. The user may open the element in edit mode from its file path, but this call
        ' returns False either way.
        If Not ContextObject Is Me Then
            If ChildConfigurationTools Is Nothing = False Then
                If ChildConfigurationTools.CurrentRevision Is Nothing = False Then
                    If ChildConfigurationTools.CurrentRevision.Status = VeltaNoRevision.RevisionStatus.Closed Then
                        If Session.ShowMessage("The revision for this element is <strong>closed</strong>, thus cannot be saved in the context of context<strong> " & RootObject.DisplayedLabel & "</strong>." & "<br><br>" & "You will need to open the element in edition mode to make sure it has an open revision" & "<br>" & "and make the modifications in that context." & "<br><br>" & "Double you wish to open it in edition mode now?", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                            If Session.ActiveUI Is Nothing = False Then Session.ActiveUI.OpenView(GetFullFilePath)
                        End If
                        Return False
                    End If
                End If
            End If

        End If

        If CatalogueIDProperty Is Nothing Then
            Session.ShowMessage("Can not save object: no index property was define for class '" & [Class].Name & "'.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        If CatalogueIDProperty Is Nothing = True Then Return False
        ' An empty catalogue ID makes the user confirm or edit a proposed file name. Cancelling
        ' aborts the save, and otherwise the ID is taken from the entered name.
        If CatalogueIDProperty.GetValue(Me,True).Trim = "" Then
            Dim NewIDValue  As String = GetNextFileName
            Dim NewFileName As String = Session.GetUserInput_OLD("Enter new " & CatalogueIDProperty.Name & " value:", NewIDValue)
            If NewFileName Is Nothing Then
                Return False
            Else
                SetCatalogueIDValueFromFileName(NewFileName)
            End If
        End If
        Dim FilePath As String = GetFullFilePath

        ' When there is no file path, or the ID no longer matches the file name, the path is
        ' rebuilt from the ID. ForSaveAs becomes True if the object already had a path: renaming
        ' the ID of a file saved as "A" to "B" writes a new "B" file.
        If FilePath.Trim = "" OrElse DoesCatalogueIDValueMatchesFileName() = False Then
            FilePath = Me.GetFilePathOrNameFromCatalogueID
            ForSaveAs = Not Me.FilePath.Trim = ""
        End If

        FlagCurrentVersionUsed

        Dim ObjectsClones As VeltaNoCloningDictionary = New VeltaNoCloningDictionary
        ' SaveObjectStructure fills ObjectsClones with each original object mapped to its saved
        ' copy. A failed write returns False before any replacement happens.
        Dim ObjectSaved As Boolean = VeltaNoIO.SaveObjectStructure(Me,, FilePath, Overwrite, False, True, ObjectsClones, ForSaveAs)
        If ObjectSaved = False Then Return False
        If ObjectsClones Is Nothing Then ObjectsClones = New VeltaNoCloningDictionary

        ' The clone of this object is marked load-resolved. It is added to the catalogue's loaded
        ' items only when that catalogue's content is already loaded.
        Dim NewCopy As VeltaNoWorkObject = TryCast(ObjectsClones.ItemByObject(Me), VeltaNoWorkObject)

        If NewCopy Is Nothing = False Then
            NewCopy.MarkLoadResolvedOnObjects()
            If [Class].Catalogue.ContentLoaded = True Then [Class].Catalogue.AddToLoadedItemsIfNeeded(NewCopy)
        End If

        Dim ReplacementOrderList As Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject) = New Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject)
        ' Only pairs whose original is a work object are kept. The paired value is Nothing when
        ' the clone is not a work object.
        For Each Kvp As KeyValuePair (Of VeltaNoBaseObject, VeltaNoBaseObject) In ObjectsClones.DictionaryByObject
            Dim Original As VeltaNoBaseObject = Kvp.Key
            Dim Origin As VeltaNoWorkObject = TryCast(Original, VeltaNoWorkObject)
            If Origin Is Nothing Then Continue For
            Dim Result As VeltaNoBaseObject = Kvp.Value
            Dim ResultObject As VeltaNoWorkObject= TryCast(Result, VeltaNoWorkObject)
            ReplacementOrderList.Add(Origin, ResultObject)
        Next
        Dim ResultingObject As VeltaNoWorkObject = Nothing
        ' When there is a parent and SkipReplace is False, the instance in the tree is replaced by
        ' the saved copy, and that result is used in the message. Otherwise this object is used.
        If Not ParentWorkObject Is Nothing AndAlso SkipReplace = False Then
            ResultingObject = ParentWorkObject.ReplaceChildWithCatalogueItem(Me, NewCopy, ReplacementOrderList, RaiseRefresh,True)
        Else
            ResultingObject = Me
        End If

        If ObjectSaved And ShowMessageSavedOK = True  Then

            ' The prompt variables are filled before the message is fetched. A catalogue-relative
            ' path reports only the catalogue ID, and any other path also reports the full file
            ' path.
            If VeltaNoFileSystem.IsCatalogueRelativePath(Me.FilePath) = True Then
                Session.Prompts.Variables.Add ("CatalogueID",ResultingObject.CatalogueIDProperty.GetValue(ResultingObject,True))
                Session.ShowMessage(Session.Messages.GetMessage("VeltaNoWorkObject_SaveMessage"))
            Else
                Session.Prompts.Variables.Add ("CatalogueID",ResultingObject.CatalogueIDProperty.GetValue(ResultingObject,True))
                Session.Prompts.Variables.Add ("FilePath",GetFullFilePath)
                Session.ShowMessage(Session.Messages.GetMessage("VeltaNoWorkObject_SaveMessage2"))
            End If

        End If
        If VeltaNoGlobalStuff.Session.ActiveUI Is Nothing = False Then VeltaNoGlobalStuff.Session.ActiveUI.SetRibbon
        Return ObjectSaved
    End Function

    ''' <summary>
    ''' Fills an empty catalogue ID with the next available name and makes sure the catalogue folder
    ''' exists before the save dialog opens. Cancelling the dialog returns False.
    ''' </summary>
    Public Function SaveAs(Optional ShowMessageSavedOK As Boolean = True) As Boolean
        If CatalogueIDProperty Is Nothing Then Return False
        If CatalogueIDProperty.GetValue(Me,True).Trim = "" Then CatalogueIDProperty.SetValue (Me,[Class].Catalogue.GetNextAvailableItemName,True)
        Dim NewIDValue As String = CatalogueIDProperty.GetValue(Me,True)
        Directory.CreateDirectory ([Class].Catalogue.Path)
        Dim NewFilePath As String = Session.ActiveUI.ShowSaveAsFileDialog([Class].Catalogue.Path,NewIDValue)
        If NewFilePath Is Nothing Then Return False
        Dim NewCatalogueIDValue As String = Path.GetFileNameWithoutExtension(NewFilePath)
        ' The name check ignores case and surrounding spaces. With ID "PUMP01", picking "pump01"
        ' keeps the identity and gives ForSaveAs False. Picking "PUMP02" creates new object IDs
        ' and sets the ID to PUMP02, with ForSaveAs True.
        If Not NewCatalogueIDValue.Trim.ToUpper = NewIDValue.Trim.ToUpper = True OrElse DoesCatalogueIDValueMatchesFileName() = False Then
            GenerateNewObjectID
            CatalogueIDProperty.SetValue(Me, NewCatalogueIDValue, True)
        End If

        ' The path is stored relative to the environment, and Save then runs with its default
        ' Overwrite of True.
        FilePath = Environment(True).GetRelativePath(NewFilePath)
        Dim ForSaveAs As Boolean = True
        If NewCatalogueIDValue.Trim.ToUpper = NewIDValue.Trim.ToUpper Then ForSaveAs = False

        Dim Result As Boolean = Save(,, ShowMessageSavedOK, ForSaveAs)
        If Session.ActiveUI Is Nothing = False Then Session.ActiveUI.SetRibbon
        If VeltaNoGlobalStuff.Session.ActiveUI Is Nothing = False Then VeltaNoGlobalStuff.Session.ActiveUI.SetRibbon
        Return Result
    End Function

    ''' <summary>
    ''' Gives the object a new identity by drawing both the object ID and the common ID from
    ''' GenerateSubID.
    ''' </summary>
    Private Sub GenerateNewObjectID()
        _ObjectID = GenerateSubID
        _CommonID = GenerateSubID
    End Sub


    ''' <summary>
    ''' Creates children of the named class, or of a subclass the user picks when the class has
    ''' subclasses. Holding Ctrl asks for a count, and the key state is read before the explorer can
    ''' change it.
    ''' </summary>
    Public Function AddWorkObject(ClassName As String) As VeltaNoWorkObject
        Dim WorkClass As VeltaNoClass = Environment(True).GetClassByName(ClassName)
        If WorkClass Is Nothing Then Return Nothing

        Dim IsCtlPressed As Boolean = My.Computer.Keyboard.CtrlKeyDown
        
        If WorkClass.SubClasses(True).Count > 0 Then
            Dim Query As VeltaNoExplorerQuery = WorkClass.Environment(True).GetNativeQueryForObjet(WorkClass, Nothing).Item("SubClassList")
            Dim ReturnedObjects As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(WorkClass,0,2,,Query)
            If ReturnedObjects Is Nothing OrElse ReturnedObjects.Count = 0 Then Return Nothing
            WorkClass = TryCast(ReturnedObjects(0), VeltaNoClass)
            If WorkClass Is Nothing Then Return Nothing
        End If
        Dim NbObjectsToCreate As Integer = 1
        If IsCtlPressed = True Then
            Do
                Dim LineInput As String = Session.GetUserInput_OLD ("Enter number of items you wish to create: ","",MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
                If LineInput Is Nothing Then Return Nothing
                ' Input that CInt cannot convert shows a message and asks again. A value like
                ' "2.6" is rounded to 3.
                Try
                    NbObjectsToCreate = CInt (LineInput)
                Catch ex As Exception
                    Session.ShowMessage(Session.Messages.GetMessage ("VeltaNoWorkObject_AddWorkObject"))
                    Continue Do
                End Try
                Exit Do
            Loop
        End If
        Dim CpIndex As Integer = 0
        Dim NewWorkObject As VeltaNoWorkObject

        ' The exit test comes after each creation, so at least one object is created even for a
        ' count of 0 or less. A count of 3 exits when CpIndex reaches 3, and the last object
        ' created is returned.
        Do
            NewWorkObject = CreateNewWorkObject(Me, WorkClass.Name)
            CpIndex += 1
            If CpIndex >= NbObjectsToCreate Then Exit Do
        Loop 

        Return NewWorkObject
    End Function

    ''' <summary>Renumber this object and its children if necessary</summary>
    ''' <param name="ReferenceObject">Reference object that caused the need for renumbering (used by the Origin numbering format)</param>
    ''' <param name="CurrentNumberingFormat">Current numbering format. Used when global renumering of the tree is ongoing</param>
    ''' <returns>The rendered ID value or Nothing if something wrong occured</returns>
    Public Overridable Function Renumber(Optional ReferenceObject As VeltaNoWorkObject = Nothing, Optional CurrentNumberingFormat As VeltaNoNumberingFormat = Nothing) As String
        ' NumberedItem is set before any early exit. Three different failure values are possible:
        ' "" when the ID property is missing, the object is invalid or an exception occurs, and
        ' Nothing when there is no format or cache.
        NumberedItem = Me

        If WorkIDProperty Is Nothing Then Return ""

        Try
            If IsValid = False Then Return ""
            ' The class format is the default, and a current library's format for the class
            ' replaces it.
            If CurrentNumberingFormat Is Nothing Then
                Dim TheClass As VeltaNoClass = Nothing
                CurrentNumberingFormat = [Class].GetNumberingFormat(TheClass)
                If CurrentLibrary Is Nothing = False Then
                    CurrentNumberingFormat = CurrentLibrary.GetNumberingFormatForClass([Class], TheClass)
                End If
            End If
            If CurrentNumberingFormat Is Nothing = True Then Return Nothing

            Dim Cashed As Dictionary(Of String, VeltaNoWorkObject)
            ' The cache maps each ID value in use to its owner. It comes from the root for global
            ' uniqueness and from Parent for local uniqueness.
            Select Case CurrentNumberingFormat.UniquenessScope
                Case VeltaNoNumberingFormat.UniquenessScopes.Global
                    Cashed = RootObject.CashedGlobalSubObjectsIDValues(Me, CurrentNumberingFormat)
                Case VeltaNoNumberingFormat.UniquenessScopes.Local
                    Cashed = Parent.CashedLocalSubObjectsIDValues(Me, CurrentNumberingFormat)
                Case Else
                    Return Nothing
            End Select
            If Cashed Is Nothing Then Return Nothing
            ' A frozen ID is kept when this object already owns it, or when the ID is free and
            ' this object claims it. If another object owns it, the ID is unfrozen and renumbered:
            ' of two frozen "M1" objects, the second one to arrive gets a new value.
            If WorkIDFrozen = True Or Not IsValid = True Then
                Dim WorkID As String = WorkIDProperty.GetValue(Me,True)
                If Cashed.ContainsKey (WorkID) = True Then
                    If Cashed.Item(WorkID) Is Me Then Return WorkIDProperty.GetValue(Me,True)
                    WorkIDFrozen = False
                Else
                    Cashed.Add (WorkID,Me)
                    Return WorkIDProperty.GetValue(Me,True)
                End If
            End If
            ' The raw previous value is saved first so that the cache entry can afterwards be
            ' moved from the old ID to the new one.
            Dim CashedID As String = WorkIDProperty.GetValue(Me,False)
            If CashedID Is Nothing = True Then CashedID = ""
            If WorkIDFrozen = False Then
                ' The renumbering flag is set only around SetValue. The order number passed to the
                ' generator is written back to StoredOrderNumber afterwards.
                WorkIDProperty.FromRenumberingProcess = True
                Dim OrderNumber As String = StoredOrderNumber
                Dim NewValue As String = GetNextValidIDValue(WorkIDProperty, CurrentNumberingFormat, Cashed, ReferenceObject, OrderNumber)
                WorkIDProperty.SetValue(Me, NewValue, True)
                WorkIDProperty.FromRenumberingProcess = False
                StoredOrderNumber = OrderNumber
            End If

            ' The cache update goes to the parent work object for local scope and to the root work
            ' object otherwise.
            Dim ParentElement As VeltaNoWorkObject
            Select Case CurrentNumberingFormat.UniquenessScope
                Case VeltaNoNumberingFormat.UniquenessScopes.Local
                    ParentElement = ParentWorkObject
                Case Else
                    ParentElement = RootWorkObject
            End Select
            If ParentElement Is Nothing = False Then ParentElement.ReplaceCashedIDValue(CashedID, Me, CurrentNumberingFormat.UniquenessScope)
            Return WorkIDProperty.GetValue(Me,True)
        Catch ex As Exception 
            Return ""
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Collects the catalogue IDs already taken: file names in the catalogue folder, then open
    ''' objects of this class, then loaded catalogue children, keeping the first owner of each ID.
    ''' If the folder holds P001 and P002, the generator must avoid both values. It then sets and
    ''' returns the next valid ID.
    ''' </summary>
    Public Function RenumberForCatalogue() As String
        Dim Cashed As New Dictionary (Of String, VeltaNoWorkObject)
        If Directory.Exists([Class].Catalogue.Path) = True Then
            Dim ItemList As List (Of String) = New List(Of String)(Directory.EnumerateFiles ([Class].Catalogue.Path))
            For Each File As String In ItemList
                If Cashed.ContainsKey(Path.GetFileNameWithoutExtension(File)) = False Then
                    Cashed.Add (Path.GetFileNameWithoutExtension(File),Nothing)
                End If
            Next
        End If
        For Each WorkObject As VeltaNoWorkObject In Session.OpenedWorkObjects ([Class]).List
            If WorkObject.CatalogueIDProperty Is Nothing = False Then
                If Cashed.ContainsKey(WorkObject.CatalogueIDProperty.GetValue(WorkObject,True)) = False Then
                    Cashed.Add (WorkObject.CatalogueIDProperty.GetValue(WorkObject,True),WorkObject)
                End If
            End If

        Next
        If [Class].Catalogue.ContentLoaded = True Then
            For Each WorkObject As VeltaNoWorkObject In [Class].Catalogue.ChildrenWorkObject.List
                If WorkObject.CatalogueIDProperty Is Nothing = False Then
                    If Cashed.ContainsKey(WorkObject.CatalogueIDProperty.GetValue(WorkObject,True)) = False Then
                        Cashed.Add (WorkObject.CatalogueIDProperty.GetValue(WorkObject,True),WorkObject)
                    End If
                End If
            Next
        End If

        ' The class's default numbering format is used, with no reference object and an empty
        ' order number.
        Dim NumberingFormat As VeltaNoNumberingFormat = [Class].GetNumberingFormat(Nothing)
        Dim NewCatalogueIDValue As String = GetNextValidIDValue(CatalogueIDProperty, NumberingFormat, Cashed, Nothing, "")
        CatalogueIDProperty.SetValue(Me,NewCatalogueIDValue,True)
        Return NewCatalogueIDValue
    End Function
    
End Class
