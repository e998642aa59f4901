Partial Public Class VeltaNoConnectionPointBlock

    ''' <summary>
    ''' The terminal junction whose port the block's connection point represents (the port's
    ''' parent junction, or the junction the port is grouped in); Nothing when the point represents
    ''' no terminal port.
    ''' </summary>
    Public ReadOnly Property RepresentedTerminalJunction As VeltaNoTerminalJunction
        Get
            If ChildConnectionPoint Is Nothing Then Return Nothing
            Dim Port As VeltaNoConnectionPort = ChildConnectionPoint.RepresentedConnectionPort
            If Port Is Nothing Then Return Nothing
            If Port.ParentTerminalJunction IsNot Nothing Then Return Port.ParentTerminalJunction
            Return Port.AssociatedJunction
        End Get
    End Property

    ''' <summary>
    ''' Lets the user pick, in the explorer, the connection port the block's connection point
    ''' represents, and links the point with it in place of the port it represented so far. The
    ''' explorer comes back until a port not yet shown on the schematics is picked; a cancel keeps
    ''' the current link. Returns True when the point is linked with the picked port.
    ''' </summary>
    Public Function RequestLinkWithPort(Optional ByVal RaiseRefresh As Boolean = True) As Boolean
        If Session.ActiveUI Is Nothing Then Return False
        Dim ConnectionPoint As VeltaNoConnectionPoint = ChildConnectionPoint
        If ConnectionPoint Is Nothing Then Return False
        If RootObject Is Nothing Then Return False

        Dim ConnectionPort As VeltaNoConnectionPort = Nothing
        Do
            Dim Components As VeltaNoExplorerQuery = Nothing
            If RootObject.ExplorerQueries(Nothing).ContainsKey("Components") Then
                Components = RootObject.ExplorerQueries(Nothing)("Components")
            End If
            Dim Selection As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(RootObject, VeltaNoInterfaces.VeltaNoViewSetups.Window, VeltaNoInterfaces.TreeViewSetups.ExplorerMode, _
                                                                               "", Components, True)
            If Selection Is Nothing OrElse Selection.Count = 0 Then Return False

            ConnectionPort = TryCast(Selection(0), VeltaNoConnectionPort)
            Select Case True
                Case ConnectionPort Is Nothing
                    Session.ShowMessage("You must select a connection port object.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Case ConnectionPort Is ConnectionPoint.RepresentedConnectionPort
                    Return True
                Case ConnectionPort.LinkedConnectionPoint IsNot Nothing
                    Session.ShowMessage("The selected connection port is already represented on the schematics.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Case Else
                    Exit Do
            End Select
        Loop

        Dim PreviousWorkObject As VeltaNoWorkObject = RepresentedWorkObject
        ' Dropping the current port deletes the "Represents" links before the new one is made.
        If ConnectionPoint.RepresentedConnectionPort IsNot Nothing Then ConnectionPoint.RepresentedConnectionPort = Nothing
        ConnectionPoint.LinkWithConnectionPort(Nothing, ConnectionPort, False)
        ConnectionPoint.ResetCashedValues(False)
        ResetCashedValues(False)

        ' The connecting paths of both components change with the link.
        If PreviousWorkObject IsNot Nothing Then PreviousWorkObject.ResetCashedValues(False)
        If ConnectionPort.TopMostComponent IsNot Nothing Then ConnectionPort.TopMostComponent.ResetCashedValues(False)
        If RaiseRefresh Then Raise_UIRefresh()
        Return True
    End Function

End Class
