
' Provides a connection's user commands: exploring its wires, replacing its type, assigning
' catalogue items to one or many connections, editing its net class and numbering format, toggling
' display flags, and unlinking it from wires or nets. Most commands go through Session.ActiveUI
' and stop without changes when there is no active UI or the user closes a picker, and they take
' the first returned object as the user's answer. Commands that act on several objects first
' gather them into a VeltaNoDictionary and then work through its List. Net-level work goes through
' VeltaNoConnectionGroup.GetConnectionGroup, whose group supplies the connected connections and
' their net.
Partial Public Class VeltaNoConnection
    Inherits VeltaNoGraphicalBlock
    Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier

    ''' <summary>
    ''' The path depends on the number of associated branches. With none it does nothing. With
    ''' exactly one it opens that branch's own explorer. With two or more it opens an explorer on
    ''' this connection using its "Associated wires" query, so all branches appear in one list.
    ''' </summary>
    Private Sub ExploreNetBranches()
        Select Case AssociatedNetBranches.Count
            Case 0
                Return
            Case 1
                Dim NetBranch = TryCast(AssociatedNetBranches.List(0), VeltaNoNetBranch)
                If NetBranch IsNot Nothing Then NetBranch.Explore("")
            Case Else
                Dim CurrentSession = Session.ActiveUI
                ' Only the multi-branch path needs the active UI; the single-branch path calls
                ' Explore directly and runs even without one.
                If CurrentSession Is Nothing Then Return
                CurrentSession.ShowExplorer(Me, VeltaNoInterfaces.VeltaNoViewSetups.Experimental, VeltaNoInterfaces.TreeViewSetups.ExploreAsUserListTreeView, "", Me.ExplorerQueries(Nothing)("Associated wires"), True, "", False, False, False, False)
        End Select

    End Sub

    ''' <summary>
    ''' Steps run in this order: confirm loss of wire numbers, ask for a thumbnail connection as the
    ''' new type, collect the selected connections, ask whether to extend across flow-through
    ''' elements, then replace every connection in each selected connection's group.
    ''' </summary>
    Private Sub ReplaceConnectionType()
        If Session.ActiveUI Is Nothing Then Return
        If Session.ShowMessage("Wire numbers will be lost for this connection (and all others connected to it.)<br><br>Do you wish to continue?", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.No Then Return
        Dim NewConnection = TryCast(Session.ActiveUI.AskForThumbnail, VeltaNoConnection)
        Dim dic As New VeltaNoDictionary
        For Each UIItem In Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
            Dim SelectedConnection = TryCast(UIItem.SourceVeltaNoObject, VeltaNoConnection)
            ' Items that are not connections give Nothing here; the loop below skips Nothing
            ' entries and invalid connections.
            dic.Add(SelectedConnection, "")
        Next
        Dim Extend As Boolean = False
        If Session.ShowMessage("Extend selection across flow-through elements?  (Terminals, connector pins, etc.)", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then Extend = True

        For Each SelectedConnection As VeltaNoConnection In dic.List
            If SelectedConnection IsNot Nothing AndAlso SelectedConnection.IsValid(False, False) Then
                ' Extend, taken from the prompt above, is passed as the third argument. It decides
                ' whether the group reaches past terminals and similar elements.
                Dim cg = VeltaNoConnectionGroup.GetConnectionGroup(SelectedConnection, False, Extend)
                ' The pick is checked only here, inside the loop. If the user cancels the
                ' thumbnail pick, the command ends at the first valid connection, after both
                ' prompts, and nothing is replaced.
                If NewConnection Is Nothing Then Return
                For Each Connection In cg.Connections
                    Connection.ReplaceWith(NewConnection)
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Copies the template connection, pastes the copy into this connection's parent, places the
    ''' first pasted object where this connection was, and then deletes this connection. It returns
    ''' Nothing when the paste yields no objects or the first object is not a connection, and in
    ''' that case this connection is not deleted.
    ''' </summary>
    Public Function ReplaceWith(ByVal ConnectionToreplaceWith As VeltaNoConnection) As VeltaNoConnection
        ConnectionToreplaceWith.InternalCopy()
        Dim NewObjects = Me.Parent(False).Paste(False, True, True, Nothing)
        If NewObjects Is Nothing OrElse NewObjects.Count = 0 Then Return Nothing
        Dim NewConnection = TryCast(NewObjects(0), VeltaNoConnection)
        If NewConnection Is Nothing Then Return Nothing
        ' Both the connection's own stored position and its Point1 position are carried over, so
        ' the new connection is anchored where the old one was.
        NewConnection.StoredPosition = StoredPosition
        NewConnection.Point1.StoredPosition = Point1.StoredPosition
        ' The flag is set only for the duration of the delete and is cleared right after. Code
        ' that reacts to the deletion can use it to tell a type replacement from an ordinary
        ' removal.
        ReplacingConnectionType = True
        Me.DeleteObject(True, False, True, False)
        ReplacingConnectionType = False
        Return NewConnection
    End Function

    ''' <summary>
    ''' Validates the selection, has the user pick one catalogue item from the relevant class, and
    ''' then passes that item to each connection's AssignFromCatalogue, so no per-connection picker
    ''' appears.
    ''' </summary>
    Private Sub MultipleAssignFromCatalogue()
        If Session.ActiveUI Is Nothing Then Return
        Dim Dic As New VeltaNoDictionary
        For Each UIItem In Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
            If UIItem.SourceVeltaNoObject IsNot Nothing Then
                Dim SelectedConnection = TryCast(UIItem.SourceVeltaNoObject, VeltaNoConnection)
                If SelectedConnection IsNot Nothing Then
                    Dic.Add(SelectedConnection, "")
                Else
                    ' A single selected object that is not a connection aborts the whole command
                    ' before anything is assigned.
                    Session.ShowMessage("Only connections should be selected.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If
            End If
        Next
        Dim HasCable As Boolean = False
        Dim HasWire As Boolean = False
        For Each SelectedConnection As VeltaNoConnection In Dic.List
            ' Select Case True runs only the first matching case, so a cable connection counts as
            ' cable even if its net branch class also has a catalogue ID property. Example:
            ' selecting a wire and then a cable sets HasWire first, and the cable case then stops
            ' the command with the warning. Connections that match neither case pass this check.
            Select Case True
                Case SelectedConnection.IsCableConnection
                    If HasWire Then
                        Session.ShowMessage("You must make sure connections of the same nature are selected.<br><br>Do not mix standard connections and cable connections in your multiple selection.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return
                    Else : HasCable = True
                    End If
                Case SelectedConnection.NetBranchClass IsNot Nothing AndAlso SelectedConnection.NetBranchClass.CatalogueIDPropertyExists
                    If HasCable Then
                        Session.ShowMessage("You must make sure connections of the same nature are selected.<br><br>Do not mix standard connections and cable connections in your multiple selection.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return
                    Else : HasWire = True
                    End If
            End Select
        Next

        ' If the selection set neither flag, CurrentCatalogueItem stays Nothing and the command
        ' ends at the check before the final loop.
        Dim CurrentCatalogueItem As VeltaNoWorkObject = Nothing
        Select Case True
            Case HasCable
                Dim CatClass As VeltaNoClass = Nothing
                For Each cnx As VeltaNoConnection In Dic.List
                    ' There is no Exit For here, so the last connection with an equipotential
                    ' class supplies CatClass. The wire case below takes the first one instead.
                    If cnx.EquipotentialClass IsNot Nothing Then CatClass = cnx.EquipotentialClass
                Next
                If CatClass Is Nothing Then Return
                Dim queryForCat = CatClass.ExplorerQueries(Nothing)("Catalogue")
                Dim UncastObjects = Session.ActiveUI.ShowExplorer(Me.EquipotentialClass, VeltaNoInterfaces.VeltaNoViewSetups.Experimental, VeltaNoInterfaces.TreeViewSetups.ExploreAsUserListTreeView, "", queryForCat, True, "", False, False, False, False)
                If UncastObjects Is Nothing OrElse UncastObjects.Count = 0 Then Return
                Dim PickedCatalogueItem = TryCast(UncastObjects(0), VeltaNoWorkObject)
                If PickedCatalogueItem Is Nothing Then Return
                ' The picked item's class must descend from CatClass; otherwise a message is shown
                ' and nothing is assigned.
                If Not PickedCatalogueItem.Class.IsSubClassOf(CatClass.Name, True) Then
                    Session.ActiveUI.ShowMessage("The catalogue object you selected it incompatible with current object.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If
                CurrentCatalogueItem = PickedCatalogueItem
            Case HasWire
                Dim CatClass As VeltaNoClass = Nothing
                For Each cnx As VeltaNoConnection In Dic.List
                    If cnx.NetBranchClass IsNot Nothing Then
                        CatClass = cnx.NetBranchClass
                        Exit For
                    End If
                Next
                If CatClass Is Nothing Then Return
                Dim queryForCat = CatClass.ExplorerQueries(Nothing)("Catalogue")
                Dim UncastObjects = Session.ActiveUI.ShowExplorer(CatClass, VeltaNoInterfaces.VeltaNoViewSetups.Experimental, VeltaNoInterfaces.TreeViewSetups.ExploreAsUserListTreeView, "", queryForCat, True, "", False, False, False, False)
                If UncastObjects Is Nothing OrElse UncastObjects.Count = 0 Then Return
                Dim PickedCatalogueItem = TryCast(UncastObjects(0), VeltaNoWorkObject)
                If PickedCatalogueItem Is Nothing Then Return
                If Not PickedCatalogueItem.Class.IsSubClassOf(CatClass.Name, True) Then
                    Session.ActiveUI.ShowMessage("The catalogue object you selected it incompatible with current object.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If
                CurrentCatalogueItem = PickedCatalogueItem
        End Select

        If CurrentCatalogueItem Is Nothing Then Return
        For Each cnx As VeltaNoConnection In Dic.List
            ' Passing the item makes each connection skip its own picker. Connections that matched
            ' neither case above still receive the call.
            cnx.AssignFromCatalogue(CurrentCatalogueItem)
        Next

    End Sub

    ''' <summary>
    ''' Returns at once when there is no equipotential class, and this applies to the wire case as
    ''' well. A cable connection gets the item on the cable it represents. A connection whose net
    ''' branch class has a catalogue ID gets the item on each associated net branch. When no item is
    ''' passed in, the user picks one from the matching class.
    ''' </summary>
    Public Overrides Sub AssignFromCatalogue(Optional CurrentCatalogueItem As VeltaNoWorkObject = Nothing)
        If EquipotentialClass Is Nothing Then Return
        Select Case True
            Case IsCableConnection
                Try
                    If CurrentCatalogueItem Is Nothing Then
                        Dim queryForCat = Me.EquipotentialClass.ExplorerQueries(Nothing)("Catalogue")
                        Dim UncastObjects = Session.ActiveUI.ShowExplorer(Me.EquipotentialClass, VeltaNoInterfaces.VeltaNoViewSetups.Experimental, VeltaNoInterfaces.TreeViewSetups.ExploreAsUserListTreeView, "", queryForCat, True, "", False, False, False, False)
                        If UncastObjects Is Nothing OrElse UncastObjects.Count = 0 Then Return
                        Dim PickedCatalogueItem = TryCast(UncastObjects(0), VeltaNoWorkObject)
                        If PickedCatalogueItem Is Nothing Then Return
                        If Not PickedCatalogueItem.Class.IsSubClassOf(Me.EquipotentialClass.Name, True) Then
                            Session.ActiveUI.ShowMessage("The catalogue object you selected it incompatible with current object.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Return
                        End If
                        CurrentCatalogueItem = PickedCatalogueItem
                    End If
                    If Me.RepresentedCable Is Nothing Then
                        ' RepresentedCable is checked again after this, so if building the group's
                        ' net leaves it Nothing, no assignment happens.
                        Dim ConnexNet = VeltaNoConnectionGroup.GetConnectionGroup(Me, True, True)
                        ConnexNet.GetOrCreateNet(Me)
                    End If
                Catch ex As Exception
                    ' Errors from the picker or from creating the net are reported and end the
                    ' command. The assignment below runs outside the Try, so any exception it
                    ' raises reaches the caller.
                    Session.ShowMessage("The catalogue item could not be assigned to this cable connection." + vbCrLf + vbCrLf + "Error detail: " + ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End Try
                If Me.RepresentedCable IsNot Nothing AndAlso CurrentCatalogueItem IsNot Nothing Then
                    ' File paths are compared after Trim and ToUpper. For example, " Lib\Cable1"
                    ' and "lib\CABLE1 " count as equal, and the cable is left as it is.
                    If Me.RepresentedCable.FilePath.Trim.ToUpper <> CurrentCatalogueItem.FilePath.Trim.ToUpper Then Me.RepresentedCable.AssignFromCatalogue(CurrentCatalogueItem)
                End If
            Case Me.NetBranchClass IsNot Nothing AndAlso NetBranchClass.CatalogueIDPropertyExists
                ' When there are no branches, ProcessWires is called once to build them. If there
                ' are still none, there is nothing to assign to.
                If Me.AssociatedNetBranches.Count = 0 Then Me.ProcessWires()
                If Me.AssociatedNetBranches.Count = 0 Then Return
                ' Unlike the cable case, exceptions here are swallowed silently. The item then
                ' stays as it was passed in, and the loop below is skipped when it is Nothing.
                Try
                    If CurrentCatalogueItem Is Nothing Then
                        Dim queryForCat = Me.NetBranchClass.ExplorerQueries(Nothing)("Catalogue")
                        Dim UncastObjects = Session.ActiveUI.ShowExplorer(Me.NetBranchClass, VeltaNoInterfaces.VeltaNoViewSetups.Experimental, VeltaNoInterfaces.TreeViewSetups.ExploreAsUserListTreeView, "", queryForCat, True, "", False, False, False, False)
                        If UncastObjects Is Nothing OrElse UncastObjects.Count = 0 Then Return
                        Dim PickedCatalogueItem = TryCast(UncastObjects(0), VeltaNoWorkObject)
                        If PickedCatalogueItem Is Nothing Then Return
                        If Not PickedCatalogueItem.Class.IsSubClassOf(Me.NetBranchClass.Name, True) Then
                            Session.ActiveUI.ShowMessage("The catalogue object you selected it incompatible with current object.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Return
                        End If
                        CurrentCatalogueItem = PickedCatalogueItem
                    End If

                Catch ex As Exception
                End Try
                If CurrentCatalogueItem IsNot Nothing Then
                    ' Each branch whose file path already equals the item's, ignoring case and
                    ' surrounding spaces, is skipped.
                    For Each NetBranch As VeltaNoNetBranch In AssociatedNetBranches.List
                        If NetBranch IsNot Nothing AndAlso CurrentCatalogueItem.FilePath.Trim.ToUpper <> NetBranch.FilePath.Trim.ToUpper Then NetBranch.AssignFromCatalogue(CurrentCatalogueItem)
                    Next
                End If
        End Select
    End Sub

    Private Sub AccessConnectionToolsTutorial()
        ' A usage statistic is recorded before the browser is started, so it is counted even when
        ' starting the browser fails.
        VeltaNoGlobalStuff.SetUserStat(VeltaNoGlobalStuff.UserStatsLabels.RibbonTutorialLinkedClicked)
        Try
            ' Process.Start opens the tutorial page in the default browser. A failure shows the
            ' error text instead of raising it.
            Process.Start("https://tutorials.example/forums/all-tutorials/creating-new-connection-types")
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser to reach the tutorial page." + vbCrLf + vbCrLf + "Error detail: " + ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the net class's numbering format with True as the second argument. When that yields
    ''' nothing, the lookup with False supplies the value and uniqueness scope for a new format. If
    ''' that also yields nothing, the new format uses "&lt;#&gt;" with Local scope. The format is
    ''' then opened for editing.
    ''' </summary>
    Private Sub SetConnectionNumberingFormat()
        If Session.ActiveUI Is Nothing Then Return
        Dim NetClass = EquipotentialClass
        If NetClass Is Nothing Then Return
        Dim NumberingFormat = NetClass.GetNumberingFormat(Nothing, True)
        Dim NewFormat As Boolean = False
        If NumberingFormat Is Nothing Then
            Dim nfc = NetClass.GetNumberingFormat(Nothing, False)
            If nfc IsNot Nothing Then
                NumberingFormat = New VeltaNoNumberingFormat(Me.Environment(True), False, False, False, "")
                NumberingFormat.Name = "Numbering format for " + NetClass.Name
                NumberingFormat.Value = nfc.Value
                NumberingFormat.UniquenessScope = nfc.UniquenessScope
            Else
                NumberingFormat = New VeltaNoNumberingFormat(Me.Environment(True), False, False, False, "")
                NumberingFormat.Name = "Numbering format for " + NetClass.Name
                NumberingFormat.Value = "<#>"
                NumberingFormat.UniquenessScope = VeltaNoNumberingFormat.UniquenessScopes.Local
            End If
            NewFormat = True
        End If
        Dim Reply = Session.ActiveUI.ShowExplorer(NumberingFormat, VeltaNoInterfaces.VeltaNoViewSetups.FollowInContextOfCurrentView, VeltaNoInterfaces.TreeViewSetups.ExploreAsExplorer, "", Nothing, True, "", False, False, False, False)
        ' On cancel, only a format created by this call is deleted. An existing format is left as
        ' it is.
        If NewFormat AndAlso Reply Is Nothing Then
            If NumberingFormat IsNot Nothing Then NumberingFormat.DeleteObject(True, False, False, False)
        End If
        ' Because a reply is required, cancelling never changes the class's format. A format that
        ' is no longer valid after editing is not assigned either.
        If Reply IsNot Nothing AndAlso NumberingFormat IsNot Nothing AndAlso NumberingFormat.IsValid(False, False) Then NetClass.SetNumberingFormat(NumberingFormat, True)
    End Sub

    ''' <summary>
    ''' Lists the subclasses of "Net" and sets the first pick as this connection's equipotential
    ''' class if it descends from "Net". Any exception is swallowed, so a failure leaves the class
    ''' unchanged without a message.
    ''' </summary>
    Private Sub SetConnectionType()
        Try
            If Session.ActiveUI Is Nothing Then Return
            Dim NetClass = Me.Environment(True).GetClassByName("Net")
            If NetClass Is Nothing Then Return
            Dim queryForSubC = NetClass.ExplorerQueries(Nothing)("SubClassList")
            Dim RelevantClass = Session.ActiveUI.ShowExplorer(NetClass, VeltaNoInterfaces.VeltaNoViewSetups.FollowInContextOfCurrentView, VeltaNoInterfaces.TreeViewSetups.ExploreAsUserListTreeView, "", queryForSubC, True, "", False, False, False, False)
            If RelevantClass Is Nothing OrElse RelevantClass.Count = 0 Then Return
            Dim Catalog = TryCast(RelevantClass(0), VeltaNoClass)
            If Catalog Is Nothing OrElse Not Catalog.IsSubClassOf("Net", True) Then Return
            EquipotentialClass = Catalog
        Catch ex As Exception
        End Try


    End Sub

    Private Sub ExploreConnectionProperties()
        If Session.ActiveUI Is Nothing Then Return
        ' Opens this connection's own property explorer, not its net's as Explore does.
        Session.ActiveUI.ShowExplorer(Me, VeltaNoInterfaces.VeltaNoViewSetups.Experimental, VeltaNoInterfaces.TreeViewSetups.ExploreAsExplorer, "", Nothing, True, "", False, False, False, False)
    End Sub

    Private Sub SetConnectionTextProperties()
        If Session.ActiveUI Is Nothing Then Return
        ' Without a connection text nothing opens.
        If ConnectionText IsNot Nothing Then Session.ActiveUI.ShowExplorer(ConnectionText, VeltaNoInterfaces.VeltaNoViewSetups.Experimental, VeltaNoInterfaces.TreeViewSetups.ExploreAsExplorer, "", Nothing, True, "", False, False, False, False)
    End Sub

    Private Sub RenumberEquipotential()
        ' The net of the whole connected group is renumbered, so every connection sharing the net
        ' is affected. A group without a net is left untouched.
        Dim Connex = VeltaNoConnectionGroup.GetConnectionGroup(Me, True, True)
        If Connex.Net IsNot Nothing Then Connex.Net.Renumber(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Toggles the direction arrow for all calling connections together. Each hidden arrow
    ''' subtracts one from Countdown and each shown arrow adds one, and the final sign decides the
    ''' state applied to all.
    ''' </summary>
    Private Sub ShowOrHideConnectionDirection(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim Countdown = 0
        Dim dic As New VeltaNoDictionary
        For Each item In RibbonItem.CallerObjects
            Dim cnx = TryCast(item, VeltaNoConnection)
            If cnx IsNot Nothing Then
                dic.Add(cnx, "")
                If cnx.HideArrow Then Countdown -= 1 Else Countdown += 1
            End If
        Next
        For Each cnx As VeltaNoConnection In dic.List
            ' Example: two hidden and one shown give -1, so all arrows are shown. One hidden and
            ' one shown give 0, and a tie hides all.
            If Countdown < 0 Then cnx.HideArrow = False Else cnx.HideArrow = True
        Next
    End Sub

    ''' <summary>
    ''' Uses the same majority rule as the arrow toggle, applied to connection numbers.
    ''' </summary>
    Private Sub ShowOrHideConnectionNumber(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim Countdown = 0
        Dim dic As New VeltaNoDictionary
        For Each item In RibbonItem.CallerObjects
            Dim cnx = TryCast(item, VeltaNoConnection)
            If cnx IsNot Nothing Then
                dic.Add(cnx, "")
                If cnx.HideConnectionNumber Then Countdown -= 1 Else Countdown += 1
            End If
        Next
        For Each cnx As VeltaNoConnection In dic.List
            If Countdown < 0 Then cnx.HideConnectionNumber = False Else cnx.HideConnectionNumber = True
        Next
    End Sub

    ''' <summary>
    ''' Uses the same majority rule as the arrow toggle, applied to cabling info.
    ''' </summary>
    Private Sub ShowOrHideCablingInfo(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim Countdown = 0
        Dim dic As New VeltaNoDictionary
        For Each item In RibbonItem.CallerObjects
            Dim cnx = TryCast(item, VeltaNoConnection)
            If cnx IsNot Nothing Then
                dic.Add(cnx, "")
                If cnx.HideCablingInfo Then Countdown -= 1 Else Countdown += 1
            End If
        Next
        For Each cnx As VeltaNoConnection In dic.List
            If Countdown < 0 Then cnx.HideCablingInfo = False Else cnx.HideCablingInfo = True
        Next
    End Sub

    Public Overrides Sub Explore(Optional ByVal PropertyName As String = "")
        ' For a placed connection without an associated equipotential, the group's net is fetched
        ' or created first, so exploring can show a net even on a connection that had none. If no
        ' net results, the base explorer runs.
        Dim Net As VeltaNoEquipotential = Nothing
        If Me.ParentGraphicalObject IsNot Nothing Then
            If Me.AssociatedEquipotential Is Nothing Then
                Dim ConnexNet = VeltaNoConnectionGroup.GetConnectionGroup(Me, False, True)
                Net = ConnexNet.GetOrCreateNet(Me)
            End If
        End If
        If Net Is Nothing Then Net = Me.AssociatedEquipotential
        If Net IsNot Nothing Then Net.Explore(PropertyName) Else MyBase.Explore(PropertyName)
    End Sub
    '----------------------------------------------------------------------------------------------------
    Protected Overridable Sub SetEquipotentialClassAfterCreation(ByVal EquipotentialClassName As String)
        ' A message is shown first. The class is then looked up by name; if no class has that
        ' name, the user picks a subclass of "Net" instead. The local EquipotentialClass shadows
        ' the property, so assignments to the property go through Me.
        Session.ShowMessage(Session.Messages.GetMessage("VeltaNoConnection_SetEquipotentialClassAfterCreation"))
        Dim EquipotentialClass = Me.Environment(True).GetClassByName(EquipotentialClassName)
        If EquipotentialClass IsNot Nothing Then
            Me.EquipotentialClass = EquipotentialClass
        Else
            Dim NetClass = Me.Environment(True).GetClassByName("Net")
            Dim queries = Me.Environment(True).GetNativeQueryForObjet(NetClass, Nothing)
            ' If the native queries have no "SubClassList" entry, no picker is shown and the class
            ' stays unset.
            If queries.ContainsKey("SubClassList") Then
                Dim query = queries("SubClassList")
                Dim UncastObjects = Session.ActiveUI.ShowExplorer(NetClass, VeltaNoViewSetups.FollowInContextOfCurrentView, TreeViewSetups.ExploreAsUserListTreeView, "", query, True, "", False, False, False, False)
                If UncastObjects IsNot Nothing AndAlso UncastObjects.Count <> 0 Then
                    EquipotentialClass = TryCast(UncastObjects(0), VeltaNoClass)
                    ' Here IsSubClassOf is called with False, unlike the True used by the other
                    ' pickers in this class.
                    If EquipotentialClass IsNot Nothing AndAlso EquipotentialClass.IsSubClassOf(NetClass.Name, False) Then Me.EquipotentialClass = EquipotentialClass
                End If
            End If
        End If
    End Sub
    '----------------------------------------------------------------------------------------------------
    Private Function GetConnectionRegion(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As System.Drawing.Drawing2D.GraphicsPath
        ' Builds a band 20 units tall around the connection's length, with 10 units of margin at
        ' each end. Example: a Length of 100.6 gives CInt 101 and a width of 121, spanning x from
        ' -10 to 111 and y from -10 to 10.
        Dim G As New Drawing2D.GraphicsPath
        Dim R = New Rectangle
        R.X = -10
        R.Y = -10
        R.Height = 20
        R.Width = CInt(Length) + 20
        G.AddRectangle(R)
        Using M = New Drawing2D.Matrix
            ' The shape is rotated before it is translated, so it turns about the connection's own
            ' origin. Reversing the two transforms would swing it around the root element's
            ' origin.
            M.Rotate(Me.Orientation(RootGraphicalElement, Nothing))
            G.Transform(M)
        End Using
        Using M = New Drawing2D.Matrix
            M.Translate(Me.Position(RootGraphicalElement, False, True, 0).X, Me.Position(RootGraphicalElement, False, True, 0).Y)
            G.Transform(M)
        End Using
        Return G
    End Function
    '----------------------------------------------------------------------------------------------------
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        ' A connection pasted inside a graphical block is deleted right away and the user is told
        ' why. Only pastes outside a block reach the base handling.
        If ParentGraphicalBlock IsNot Nothing Then
            Me.DeleteObject(True, False, True, False)
            Session.ShowMessage("You cannot add a connection within a graphical block.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
        End If
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub UnlinkFromNetBranches()
        If AssociatedNetBranches.Count = 0 Then Return
        ' The loop runs over a copy, so unlinking, which may change AssociatedNetBranches, does
        ' not disturb the iteration.
        Dim LinkedNetBranches As New VeltaNoDictionary(Me.AssociatedNetBranches)
        For Each NetBranch As VeltaNoNetBranch In LinkedNetBranches.List
            UnlinkFrom(NetBranch, VeltaNoRelationalLink.LinkDirections.NONE, "", False)
        Next
        ' Cached values are reset once, after all links are removed.
        Me.ResetCashedValues(True, Nothing)
    End Sub
    '----------------------------------------------------------------------------------------------------
    Public Overridable Function UnlinkFromNetAfterPaste(ByVal Net As VeltaNoEquipotential) As Boolean
        ' A missing net counts as success. Otherwise the function returns True only when a link to
        ' the net existed, and only the first such link is deleted.
        If Net Is Nothing Then Return True
        Dim Success As Boolean = False
        Dim Links = Me.GetLinksWithObject(Net, VeltaNoRelationalLink.LinkDirections.NONE, "").List
        If Links.Count > 0 Then
            Dim Link = DirectCast(Links(0), VeltaNoRelationalLink)

            Link.DeleteObject(True)
            Success = True
            ' After deleting the link, the caches of the link, the net and this connection are
            ' reset so that later lookups do not return the removed link.
            Link.ResetCashedValues(True, Nothing)
            Net.ResetCachedLinksAndObjects(Nothing)
            Net.ResetCashedValues(True, Nothing)

            Me.ResetCashedValues(True, Nothing)
            Me.ResetCachedLinksAndObjects(Nothing)
        End If
        Return Success
    End Function

End Class
