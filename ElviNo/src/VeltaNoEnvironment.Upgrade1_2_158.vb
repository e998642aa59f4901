' Applies a one-time upgrade step to the environment's "Project" and "System" classes. Once the
' gate allows it, the step reorders System's class queries to match the order of Project's
' queries, comparing them by cleaned name. It then writes the same "Wire list" tree-view column
' layout to both classes. Both classes must be found before anything is changed, and any exception
' ends the step silently, keeping whatever moves were already made.
Partial Public Class VeltaNoEnvironment
    Inherits VeltaNoObject

    Private Sub V1_2_158_Upgrade()
        ' The step is gated by the version string; when ShouldUpgrade returns False, nothing is
        ' read or changed.
        If Me.ShouldUpgrade("1.2.158") = False Then Exit Sub
        Try
            ' Either class being absent ends the step before any query is moved or any layout is
            ' written.
            Dim Project As VeltaNoClass = Me.GetClassByName("Project")
            If Project Is Nothing Then Exit Sub
            Dim System As VeltaNoClass = Me.GetClassByName("System")
            If System Is Nothing Then Exit Sub
            ' Rearrange the order of the system queries to follow the project queries, in case they have been modified by user

            Dim VeltaNoSetupClass As VeltaNoDictionary = New VeltaNoDictionary
            ' Indexes Project's queries by cleaned name; when two queries clean to the same name,
            ' only the first one met is kept.
            For Each q As VeltaNoExplorerQuery In Project.SpecificClassQueries.Values
                Dim CleanName As String = VeltaNoSetting.GetCleanName(q.Name)
                If VeltaNoSetupClass.ContainsKey(CleanName) = False Then VeltaNoSetupClass.Add(q, CleanName)
            Next q

            ' System's queries get the same name-based index so that Project's names can be looked
            ' up in it; duplicates are again dropped after the first.
            Dim QueriesToLookAt As VeltaNoDictionary = New VeltaNoDictionary
            For Each q As VeltaNoExplorerQuery In System.SpecificClassQueries.Values
                Dim CleanName As String = VeltaNoSetting.GetCleanName(q.Name)
                If QueriesToLookAt.ContainsKey(CleanName) = False Then QueriesToLookAt.Add(q, CleanName)
            Next q
            ' With no System queries there is no anchor to move against, so the reordering is
            ' skipped while the column layouts are still written.
            If QueriesToLookAt.Count > 0 Then
                ' The anchor starts as the last System query by position.
                Dim LastQueryToOffset As VeltaNoExplorerQuery = TryCast(QueriesToLookAt.List(QueriesToLookAt.Count - 1), VeltaNoExplorerQuery)
                ' Walks Project's queries from last to first so each match is placed relative to
                ' the one handled just before it. Example: Project holds A, B, C and System holds
                ' B, X, C, so the anchor starts at C. At index 2, C is matched and moved against
                ' the anchor, and the anchor becomes C. At index 1, B is moved relative to C, and
                ' the anchor becomes B. At index 0, A has no System counterpart and is skipped.
                For index As Integer = VeltaNoSetupClass.Count - 1 To 0 Step -1
                    Dim VeltaNoSetupQuery As VeltaNoExplorerQuery = TryCast(VeltaNoSetupClass.List(index), VeltaNoExplorerQuery)
                    If VeltaNoSetupQuery Is Nothing = False Then
                        Dim CleanName As String = VeltaNoSetting.GetCleanName(VeltaNoSetupQuery.Name)
                        ' Looks up the System query by the Project query's cleaned name; names
                        ' missing from System give Nothing and are skipped.
                        Dim QuiQuery As VeltaNoExplorerQuery = TryCast(QueriesToLookAt(CleanName, -1), VeltaNoExplorerQuery)
                        If QuiQuery Is Nothing = False Then
                            System.MoveChild(QuiQuery, LastQueryToOffset, True)
                            ' Chaining the anchor to the query just moved keeps the moved queries
                            ' in the relative order they had in Project.
                            LastQueryToOffset = QuiQuery
                        End If
                    End If
                Next index
            End If

            ' Each vbCrLf-separated entry gives one column's name, an Index and its Hidden,
            ' Inclusive and BridgeColumn flags. Entries are not listed in Index order: Net carries
            ' Index 5 but comes eighth, and Cable and Reference carry Indexes 4 and 3 near the
            ' end.
            Project.SetTreeViewColumnOrderAndDisplay("Wire list", _
                "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Number;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Length;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Virtual part;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Source;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Destination;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Net;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Wire size;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Part number;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Manufacturer;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Source location;Index:13;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Destination location;Index:14;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Cable;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Reference;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Image;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Displayed in catalogue;Index:16;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Number/Color;Index:17;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Structure;Index:18;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Material;Index:19;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Tag frozen;Index:20;Hidden:True;Inclusive:FALSE;BridgeColumn:False")

            ' System receives a string identical to Project's, so both classes end with the same
            ' Wire list layout; a change to one string would need the same change in the other to
            ' keep them matching.
            System.SetTreeViewColumnOrderAndDisplay("Wire list", _
                "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Number;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Length;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Virtual part;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Source;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Destination;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Net;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Wire size;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Part number;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Manufacturer;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Source location;Index:13;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Destination location;Index:14;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Cable;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Reference;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Image;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Displayed in catalogue;Index:16;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Number/Color;Index:17;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Structure;Index:18;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Material;Index:19;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                "Name:Tag frozen;Index:20;Hidden:True;Inclusive:FALSE;BridgeColumn:False")
        Catch ex As Exception
        End Try
    End Sub

End Class
