
''' <summary>
''' Builds lookup tables for one terminal strip that map each connection port wired to the strip to
''' the strip junctions it reaches and to the strip side it was found on. It then uses these tables
''' to resolve a graphical junction to the strip junction it represents. The constructor fills the
''' tables once through SetCorrespondancies, and the two lookup methods only read them afterwards.
''' </summary>
Public Class VeltaNoDistTerminalIndexFinder

    Public Sub New(ParentTerminalstrip As VeltaNoTerminalStrip)
        ' With no strip the tables stay empty, so the lookups return Nothing or -1.
        If ParentTerminalstrip Is Nothing Then Exit Sub
        _ParentTerminalStrip = ParentTerminalstrip
        SetCorrespondancies()
    End Sub

    Private ReadOnly Property ParentTerminalStrip As VeltaNoTerminalStrip
    ''' <summary>
    ''' Port to strip junction to the graphical terminal junctions reached through bridge families;
    ''' the inner collections start empty and are filled only in the second pass.
    ''' </summary>
    Private ReadOnly Property ConnectedPortsByGraphicalJunction As New Dictionary(Of VeltaNoConnectionPort, Dictionary(Of VeltaNoTerminalJunction, VeltaNoDictionary))
    ''' <summary>
    ''' Holds the first side a port was seen on; later sightings do not overwrite it.
    ''' </summary>
    Private ReadOnly Property ConnectedPortsByTerminalStripSide As New Dictionary(Of VeltaNoConnectionPort, VeltaNoTerminalStrip.Sides)

    Private Sub SetCorrespondancies()
        If ParentTerminalStrip Is Nothing Then Exit Sub
        ' First pass: for each sub-junction, sides A then B, record every port GetConnectedTo
        ' returns, so a port wired to both sides keeps side A.
        For Each CurrentTSJunction As VeltaNoTerminalJunction In ParentTerminalStrip.AllSubJunctions.List
            For Each CurrentSide As VeltaNoTerminalStrip.Sides In {VeltaNoTerminalStrip.Sides.A, VeltaNoTerminalStrip.Sides.B}
                For Each CurrentPort As VeltaNoConnectionPort _
                In CurrentTSJunction.GetConnectedTo(CurrentSide, "", vbCrLf)
                    If Not ConnectedPortsByGraphicalJunction.ContainsKey(CurrentPort) Then
                        Dim NewDic = New Dictionary(Of VeltaNoTerminalJunction, VeltaNoDictionary)
                        ConnectedPortsByGraphicalJunction.Add(CurrentPort, NewDic)
                    End If
                    If Not ConnectedPortsByGraphicalJunction(CurrentPort).ContainsKey(CurrentTSJunction) Then _
                        ConnectedPortsByGraphicalJunction(CurrentPort).Add(CurrentTSJunction, New VeltaNoDictionary)
                    If Not ConnectedPortsByTerminalStripSide.ContainsKey(CurrentPort) Then _
                        ConnectedPortsByTerminalStripSide(CurrentPort) = CurrentSide
                Next
            Next
        Next


        ' Second pass: for each junction in every cached bridge family, each of its potential
        ' ports already recorded in the first pass receives all graphical terminal junctions
        ' linked to that junction, under every strip junction listed for the port.
        For Each CurrentBF As VeltaNoBridgeFamily In ParentTerminalStrip.CashedBridgeFamilies.Values
            For Each CurrentJunction As VeltaNoTerminalJunction In CurrentBF.List
                If CurrentBF.PotentalPortsOnJunctions.ContainsKey(CurrentJunction) Then
                    For Each KVPPort As VeltaNoConnectionPort In CurrentBF.PotentalPortsOnJunctions(CurrentJunction).List
                        If ConnectedPortsByGraphicalJunction.ContainsKey(KVPPort) Then
                            For Each KVPItem In ConnectedPortsByGraphicalJunction.Item(KVPPort)
                                For Each OtherJunctions As VeltaNoWorkBlock In CurrentJunction.LinkedWorkBlocks.List
                                    If TypeOf OtherJunctions Is VeltaNoGraphicalTerminalJunction Then
                                        KVPItem.Value.Add(TryCast(OtherJunctions, VeltaNoGraphicalTerminalJunction), "")
                                    End If
                                Next
                            Next
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    Public Function GetRepresentedGraphicalJunction(ByVal GraphicalJunction As VeltaNoGraphicalTerminalJunction) As VeltaNoTerminalJunction
        Try
            ' Nothing is returned when the represented junction is missing, belongs to another
            ' strip, has no cached bridge family or no potential ports; any exception also ends in
            ' Nothing.
            If GraphicalJunction.RepresentedJunction Is Nothing Then Return Nothing
            If GraphicalJunction.RepresentedJunction.ParentTerminalStrip IsNot ParentTerminalStrip Then Return Nothing
            Dim CurrentBF As VeltaNoBridgeFamily = ParentTerminalStrip.GetCashedBridgeFamily(GraphicalJunction.RepresentedJunction)
            If CurrentBF Is Nothing Then Return Nothing
            If Not CurrentBF.PotentalPortsOnJunctions.ContainsKey(GraphicalJunction.RepresentedJunction) Then _
                Return Nothing
            For Each KVPPort As VeltaNoConnectionPort In _
            CurrentBF.PotentalPortsOnJunctions(GraphicalJunction.RepresentedJunction).List
                If ConnectedPortsByGraphicalJunction.ContainsKey(KVPPort) Then
                    For Each KVPItem In ConnectedPortsByGraphicalJunction.Item(KVPPort)
                        ' The first strip junction whose collection holds exactly one graphical
                        ' junction wins. Example: if port P lists J1 with two entries and J2 with
                        ' one, J2 is returned.
                        If KVPItem.Value.Count = 1 Then Return KVPItem.Key
                    Next
                End If
            Next
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The stored side is returned as its integer enum value; -1 means Nothing or a port never seen
    ''' in the first pass.
    ''' </summary>
    Public Function GetConnectedTerminalStripSide(ByVal ConnectedPort As VeltaNoConnectionPort) As Integer
        If ConnectedPort Is Nothing Then Return -1
        If ConnectedPortsByTerminalStripSide.ContainsKey(ConnectedPort) Then _
            Return ConnectedPortsByTerminalStripSide.Item(ConnectedPort)
        Return -1
    End Function

End Class
