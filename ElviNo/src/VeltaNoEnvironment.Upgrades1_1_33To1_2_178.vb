' Upgrades an environment's classes, view layouts, numbering formats and catalogue files to newer
' layouts, one version step per method. Each method first calls ShouldUpgrade with its own version
' string and returns at once when that check says no, so a step runs only when the check allows
' it. Most steps look up a class by name with GetClassByName and rewrite one named tree view's
' column layout through SetTreeViewColumnOrderAndDisplay, passing one line per column joined by
' vbCrLf. Other steps change numbering formats, text templates, settings or property order.
' Several load catalogue files from disk, edit them, save them and detach them from the session.
' Some steps wrap their work in Try blocks that catch and ignore every exception, which ends that
' step at the first failure.
Imports System.IO
Imports System.IO.Compression
Imports WW



Partial Public Class VeltaNoEnvironment
    Inherits VeltaNoObject

    ''' <summary>
    ''' Sets the same "All sub-graphical groupings" layout on the Project class and then on the
    ''' System class. Project is done first, and when Project is missing the method returns before
    ''' System is touched.
    ''' </summary>
    Private Sub V1_2_173_Upgrade()
        If Not ShouldUpgrade("1.2.173") Then Exit Sub

        ' Any exception from either call lands in the empty Catch, so a failure on Project also
        ' skips System, and nothing is raised to the caller.
        Try

            Dim UnderC As VeltaNoClass = Me.GetClassByName("Project")
            If UnderC Is Nothing Then
                Exit Sub
            End If
            ' Each column is one line of the form
            ' "Name:...;Index:n;Hidden:...;Inclusive:...;BridgeColumn:..." and the lines are
            ' joined with vbCrLf. Line order and Index differ: Owner is given last but has Index
            ' 1. Mixing & and + does not change the text, because & binds looser than +, so "a" &
            ' vbCrLf + "b" becomes "a" & (vbCrLf + "b"), which is the same string.
            UnderC.SetTreeViewColumnOrderAndDisplay("All sub-graphical groupings", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                                   "Name:Description;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                                   "Name:Angle;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                                   "Name:Printable;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                                   "Name:Displayed;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                                   "Name:Background object;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                                   "Name:Sub-selectable;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                                    "Name:Name;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                                    "Name:Owner;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False")

            ' This is the same string as for Project, so both classes end with the same visible
            ' columns, Owner, Description and Name, and every other column hidden.
            UnderC = Me.GetClassByName("System")
            If UnderC Is Nothing Then
                Exit Sub
            End If

            UnderC.SetTreeViewColumnOrderAndDisplay("All sub-graphical groupings", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                                   "Name:Description;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                                   "Name:Angle;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                                   "Name:Printable;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                                   "Name:Displayed;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                                   "Name:Background object;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                                   "Name:Sub-selectable;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                                    "Name:Name;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                                    "Name:Owner;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False")

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Rewrites the Value of two numbering formats found by name. The format objects and their
    ''' names stay as they are; only the expression text changes.
    ''' </summary>
    Private Sub V1_2_178_Upgrade()

        If Not ShouldUpgrade("1.2.178") Then Exit Sub

        Try

            ' This variable is reused for both lookups. It stays Nothing when neither key exists,
            ' and then nothing is changed.
            Dim NumberingFormat As VeltaNoNumberingFormat = Nothing

            ' Testing the key first means a missing format is skipped instead of being passed to
            ' the indexer.
            If NumberingFormats.ContainsKey("Numbering format for IO Connection w/out slot") Then
                NumberingFormat = NumberingFormats("Numbering format for IO Connection w/out slot")
                ' The expression gives Parent.WorkID, a hyphen, the port Name and then <#>, with
                ' each part taken from connected ports whose GroupedIn class is I-O.
                NumberingFormat.Value = "<r:GetConnectedPorts(Where:GroupedIn.Class=I-O).Parent.WorkID>-<r:GetConnectedPorts(Where:GroupedIn.Class=I-O).Name><#>"
            End If

            If NumberingFormats.ContainsKey("Numbering format for IO Connection with slot") Then
                NumberingFormat = NumberingFormats("Numbering format for IO Connection with slot")
                ' This matches the expression without a slot, except that a Parent.Slot part and a
                ' second hyphen sit between WorkID and Name.
                NumberingFormat.Value = "<r:GetConnectedPorts(Where:GroupedIn.Class=I-O).Parent.WorkID>-<r:GetConnectedPorts(Where:GroupedIn.Class=I-O).Parent.Slot>-<r:GetConnectedPorts(Where:GroupedIn.Class=I-O).Name><#>"
            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Does two things: it sets a "Harness wire list" layout on the Harness class, then switches
    ''' two fixed catalogue connection files to partial orthogonal mode and re-saves them. Both
    ''' parts are in one Try, so a throw in the layout call also skips the files.
    ''' </summary>
    Private Sub V1_2_167_Upgrade()
        If Not ShouldUpgrade("1.2.167") Then Exit Sub

        Try

            Dim UnderC As VeltaNoClass = Me.GetClassByName("Harness")
            If UnderC Is Nothing Then
                Exit Sub
            End If

            ' The layout has twenty-one columns with Index 0 to 20. The visible ones are Reference
            ' 3, Cable 4, Net 5, Length 6, Source 8, Destination 9, Source location 13 and
            ' Destination location 14.
            UnderC.SetTreeViewColumnOrderAndDisplay("Harness wire list", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                         "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                         "Name:Number;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                         "Name:Length;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Virtual part;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                         "Name:Source;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Destination;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Net;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Wire size;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Part number;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Manufacturer;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Source location;Index:13;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Destination location;Index:14;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Cable;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Reference;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Image;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Displayed in catalogue;Index:16;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Number/Color;Index:17;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Structure;Index:18;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Material;Index:19;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                         "Name:Tag frozen;Index:20;Hidden:True;Inclusive:FALSE;BridgeColumn:False")


            ' The paths are fixed and built under EnvironmentPath. A path whose file does not
            ' exist is skipped without an error.
            Dim LList As New List(Of String)
            LList.Add(EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\Connection\Harness branch.VeltaNoFile")
            LList.Add(EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\Connection\Wire Harness branch.VeltaNoFile")
            For Each FileName As String In LList

                If File.Exists(FileName) Then
                    ' TryCast gives Nothing when the file does not load as a VeltaNoConnection.
                    ' The next line then throws, the outer Catch swallows it, and any later file
                    ' in LList is not processed.
                    Dim Connection As VeltaNoConnection = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Me.Session, FileName, False, "", False, False, False), VeltaNoConnection)

                    ' Save(True, True, False, False, False) writes the change back, and
                    ' CloseObject(False) then closes the loaded object. The other file steps here
                    ' instead detach with RemoveChild or RemoveParent.
                    Connection.Orthogonal = VeltaNoGraphicalObject.OrthogonalModes.Partial
                    Connection.Save(True, True, False, False, False)
                    Connection.CloseObject(False)

                End If

            Next

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Rewrites three column layouts on the Harness class. When Harness is missing, none of the
    ''' three is touched.
    ''' </summary>
    Private Sub V1_2_166_Upgrade()
        If Not ShouldUpgrade("1.2.166") Then Exit Sub


        Try

            Dim UnderC As VeltaNoClass = Me.GetClassByName("Harness")
            If UnderC Is Nothing Then
                Exit Sub
            End If

            ' Four columns with Index in line order, of which only Length is visible.
            UnderC.SetTreeViewColumnOrderAndDisplay("Harness branches", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                        "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                        "Name:Number;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                        "Name:Length;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False")

            ' The same four columns as "Harness branches", except that Number is also shown.
            UnderC.SetTreeViewColumnOrderAndDisplay("Branch list", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                   "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                   "Name:Number;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                   "Name:Length;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False")

            ' Line order and Index differ most in this layout. Located in is 0, Class name 1,
            ' Reference 2, Part number 3, Manufacturer 4 and Description 5, and these six are the
            ' visible columns. The other eight, with Index 6 to 13, are hidden.
            UnderC.SetTreeViewColumnOrderAndDisplay("Parts list", "Name:Class name;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                  "Name:Description;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                  "Name:Image;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                  "Name:Virtual part;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                  "Name:Displayed in catalogue;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                  "Name:Show Work ID value on sub-parts;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                  "Name:Tag;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                  "Name:Part number;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                  "Name:Manufacturer;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                  "Name:Located in;Index:0;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                  "Name:Web;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                  "Name:Quantity;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                  "Name:Tag frozen;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                  "Name:Reference;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False")

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Sets the Folder class's "Table of content" layout. There is no Try here, so an exception
    ''' from these calls goes to whoever called this step.
    ''' </summary>
    Private Sub V1_2_88_Upgrade()
        If Not ShouldUpgrade("1.2.88") Then Exit Sub

        Dim UnderC As VeltaNoClass = Me.GetClassByName("Folder")

        ' The visible order is Number 1, Title 2 and Description 3, while Class name 0 and Tag
        ' frozen 4 are hidden.
        UnderC.SetTreeViewColumnOrderAndDisplay("Table of content", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                    "Name:Description;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                    "Name:Number;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                    "Name:Title;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                    "Name:Tag frozen;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False")

    End Sub


    ''' <summary>
    ''' Sets the Cable class's "Cable list" layout, again with no Try around the call.
    ''' </summary>
    Private Sub V1_2_87_Upgrade()
        If Not ShouldUpgrade("1.2.87") Then Exit Sub

        Dim UnderC As VeltaNoClass = Me.GetClassByName("Cable")

        ' Fourteen columns with Index in line order, 0 to 13. The visible ones are Description,
        ' Name, Part number, Manufacturer, Length and Conductor size.
        UnderC.SetTreeViewColumnOrderAndDisplay("Cable list", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                               "Name:Description;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                               "Name:Image;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                               "Name:Virtual part;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                               "Name:Name;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                               "Name:Part number;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                               "Name:Manufacturer;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                               "Name:Tag frozen;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                               "Name:Web;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                               "Name:Quantity;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                               "Name:Wire numbering type;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                               "Name:Flip;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                               "Name:Length;Index:12;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                               "Name:Conductor size;Index:13;Hidden:False;Inclusive:FALSE;BridgeColumn:False")

    End Sub


    ''' <summary>
    ''' Reorders two property definitions of the Connection class. When the class or either
    ''' definition is missing, nothing is moved.
    ''' </summary>
    Private Sub V1_2_86_Upgrade()
        If Not ShouldUpgrade("1.2.86") Then Exit Sub


        Dim UnderC As VeltaNoClass = Me.GetClassByName("Connection")
        If UnderC IsNot Nothing Then
            ' The class's default indexer takes the property name and a Boolean and returns the
            ' definition, or Nothing, which is what the check below tests for.
            Dim DrawingColor As VeltaNoPropertyDefinition = UnderC("Drawing color", True)
            Dim LineStyle As VeltaNoPropertyDefinition = UnderC("Line style", True)
            If DrawingColor IsNot Nothing AndAlso LineStyle IsNot Nothing Then
                ' The pair is moved twice with the arguments swapped. The final order of Drawing
                ' color and Line style therefore comes from how MovePropertyDefinition places its
                ' first argument against its second, applied in both directions.
                UnderC.MovePropertyDefinition(LineStyle, DrawingColor, True)
                UnderC.MovePropertyDefinition(DrawingColor, LineStyle, True)
            End If
        End If


    End Sub


    ''' <summary>
    ''' Adds an "ANSI Legal" class under Sheet with its own Width and Height, then places it against
    ''' ANSI E. This step passes the same "1.2.75" string as UpgradeAfterLoadV1_2_75.
    ''' </summary>
    Private Sub V1_2_75_Upgrade()
        If Not ShouldUpgrade("1.2.75") Then Exit Sub


        Dim UnderC As VeltaNoClass = Me.GetClassByName("Sheet")

        If UnderC IsNot Nothing Then
            ' The returned class is used directly by the calls below, and each new item is given a
            ' fixed identifier string that ends in a slash.
            Dim ANSILegal As VeltaNoClass = Me.GetOrCreateClass(UnderC, "ANSI Legal", True, "539b3988-3441-469f-a808-58c6f9957a5d/")
            ' Width is created with "36000", then both its default value (through
            ' PropertyDefaultValue(True)) and its initial value are set to "35600", so the two
            ' values differ by 400. Height follows the same pattern, from 22000 to 21600.
            Dim LegalWidth As VeltaNoPropertyDefinition = ANSILegal.AddPropertyDefinition("Width", VeltaNoSetting.Types.Measurement, "36000", True, False, False, "e25583f0-b954-4e0f-a592-5b1b98cf9c33/")
            LegalWidth.PropertyDefaultValue(True) = "35600"
            LegalWidth.InitialValue = "35600"

            Dim LegalHeight As VeltaNoPropertyDefinition = ANSILegal.AddPropertyDefinition("Height", VeltaNoSetting.Types.Measurement, "22000", True, False, False, "21e0fefa-234f-462f-9bb7-aa4088f79288/")
            LegalHeight.PropertyDefaultValue(True) = "21600"
            LegalHeight.InitialValue = "21600"


            ' ANSI E is looked up by name across the whole environment, but MoveChild is called on
            ' UnderC. When ANSI E is absent, ANSI Legal stays wherever GetOrCreateClass put it.
            Dim ANSIE As VeltaNoClass = Me.GetClassByName("ANSI E")
            If ANSIE IsNot Nothing Then
                ' As with the property move above, the two MoveChild calls swap their arguments,
                ' so the result depends on how MoveChild orders its first argument against its
                ' second.
                UnderC.MoveChild(ANSILegal, ANSIE, True)
                UnderC.MoveChild(ANSIE, ANSILegal, True)
            End If

        End If

    End Sub

    Private Sub V1_2_4_Upgrade()
        If Not ShouldUpgrade("1.2.4.0") Then Exit Sub

        ' Walks every sub-object and acts only on those that are a VeltaNoClass.
        For Each ob As VeltaNoBaseObject In Me.GetSubObjectsCollection(Me, Nothing, False, False, False).List
            Dim UnderC As VeltaNoClass = TryCast(ob, VeltaNoClass)
            If UnderC IsNot Nothing Then
                ' The Try is per class, so a class that throws only skips itself and the loop goes
                ' on to the next sub-object.
                Try
                    Dim Root As VeltaNoSetting = UnderC.GetSettingByName("Root")
                    If Root IsNot Nothing Then
                        ' Root(True) reads the setting's value through its default indexer, and
                        ' the result of GetRootCorrespondency on that value is passed as the new
                        ' setting's value argument.
                        Dim IECRoot As VeltaNoSetting = UnderC.AddSetting("IEC Root", VeltaNoSetting.Types.Text, GetRootCorrespondency(Root(True)), False, False, True, False)
                        ' The same swapped pair of MoveChild calls used for the sheet classes,
                        ' here applied to the two settings.
                        UnderC.MoveChild(IECRoot, Root, True)
                        UnderC.MoveChild(Root, IECRoot, True)
                    End If
                Catch ex As Exception

                End Try
            End If
        Next


    End Sub

    ''' <summary>
    ''' Deletes the "Wiring list" query from the Project class when it is present. A missing class
    ''' or query leaves nothing to do.
    ''' </summary>
    Sub UpgradeAfterLoadV1_2_30()
        If Not ShouldUpgrade("1.2.30.0") Then Exit Sub
        Dim UnderC As VeltaNoClass = Nothing

        UnderC = GetClassByName("Project")
        If UnderC IsNot Nothing Then

            ' AllClassQueries(Nothing) is called twice, once to test for the key and once to fetch
            ' the query.
            If UnderC.AllClassQueries(Nothing).ContainsKey("Wiring list") Then
                Dim QuryObject As VeltaNoExplorerQuery = UnderC.AllClassQueries(Nothing)("Wiring list")
                QuryObject.DeleteObject(True, False, True, False)
            End If
        End If


    End Sub


    ''' <summary>
    ''' Rewrites two layouts, "Single level view" on Terminal strip and "Terminal junctions" on
    ''' Terminal, with no Try around either call.
    ''' </summary>
    Sub UpgradeAfterLoadV1_2_63()
        If Not ShouldUpgrade("1.2.63") Then Exit Sub

        Dim UnderC As VeltaNoClass = GetClassByName("Terminal strip")

        ' Bridge is the only column with BridgeColumn:True. The visible columns by Index are Class
        ' name 0, Connected Side A 3, Bridge 4, Connected Side B 5, Wire Number 6, Wire type 7,
        ' Part number 8, Manufacturer 9, Label Side A 13 and Label Side B 14.
        UnderC.SetTreeViewColumnOrderAndDisplay("Single level view", "Name:Class name;Index:0;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                     "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                     "Name:Image;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                     "Name:Part number;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                     "Name:Manufacturer;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                     "Name:Web;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                     "Name:Bridge;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:True" & vbCrLf + _
                                                                     "Name:Virtual part;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                     "Name:Connected Side A;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                     "Name:Connected Side B;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                     "Name:Wire Number;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                     "Name:Wire type;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                     "Name:Quantity;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                     "Name:Label Side A;Index:13;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                     "Name:Label Side B;Index:14;Hidden:False;Inclusive:FALSE;BridgeColumn:False")

        UnderC = GetClassByName("Terminal")

        ' Bridge is given first but keeps Index 4 and BridgeColumn:True. It sits between Available
        ' Side A 3 and Available Side B 5, just as it sits between the Connected sides in the
        ' strip view.
        UnderC.SetTreeViewColumnOrderAndDisplay("Terminal junctions", "Name:Bridge;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:True" & vbCrLf + _
                                                                      "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                      "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                      "Name:Flow Through;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                      "Name:Available Side A;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                      "Name:Available Side B;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                      "Name:Wire number;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                      "Name:Wire type;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                      "Name:Name;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                      "Name:Label Side A;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                      "Name:Label Side B;Index:10;Hidden:False;Inclusive:FALSE;BridgeColumn:False")

    End Sub


    ''' <summary>
    ''' Gives the same "Catalogue" layout to every class returned by GetClassList of "Work field
    ''' classes". When that class is missing, the step does nothing.
    ''' </summary>
    Sub UpgradeAfterLoadV1_2_75()
        If Not ShouldUpgrade("1.2.75") Then Exit Sub

        Dim UnderC As VeltaNoClass = Me.GetClassByName("Work field classes")

        If UnderC IsNot Nothing Then
            For Each ob As VeltaNoObject In UnderC.GetClassList()
                ' Only Description (Index 2) and Displayed in catalogue (Index 10) are visible.
                ' Manufacturer is listed fifth but has Index 1.
                ob.SetTreeViewColumnOrderAndDisplay("Catalogue", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                 "Name:Description;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                 "Name:Image;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                 "Name:Part number;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                 "Name:Manufacturer;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                 "Name:Web;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                 "Name:Voltage;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                 "Name:Virtual part;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                 "Name:Current range;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                 "Name:Fault level;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                 "Name:Displayed in catalogue;Index:10;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                                                                  "Name:Tag frozen;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False")
            Next
        End If

    End Sub

    ''' <summary>
    ''' Makes three changes in order: Cable's "Wires" layout, Connector's "Connector table" layout,
    ''' and the Component class's CanCarryIOs flag.
    ''' </summary>
    Sub UpgradeAfterLoadV1_2_28()
        If Not ShouldUpgrade("1.2.28.0") Then Exit Sub

        Dim UnderC As VeltaNoClass = Me.GetClassByName("Cable")

        ' Only Wire number, Source and Destination, with Index 11 to 13, are shown, and the eleven
        ' columns before them are hidden.
        UnderC.SetTreeViewColumnOrderAndDisplay("Wires", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                         "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                         "Name:Image;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                         "Name:Virtual part;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                         "Name:Number/Color;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                         "Name:Gauge;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                         "Name:Structure;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                         "Name:Material;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                         "Name:Length;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                         "Name:Part number;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                         "Name:Manufacturer;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                         "Name:Wire number;Index:11;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                         "Name:Source;Index:12;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                         "Name:Destination;Index:13;Hidden:False;Inclusive:FALSE;BridgeColumn:False")

        UnderC = GetClassByName("Connector")
        ' The visible columns are Number 2, Cable 5, Wire 6 and Wire number 7.
        UnderC.SetTreeViewColumnOrderAndDisplay("Connector table", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf + _
                                                                   "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                   "Name:Number;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                   "Name:Part Number;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                   "Name:Manufacturer;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                   "Name:Cable;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                   "Name:Wire;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" + vbCrLf + _
                                                                   "Name:Wire number;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False")

        UnderC = GetClassByName("Component")

        ' This flag is set after both layout calls, so an exception in either call leaves it
        ' unchanged.
        UnderC.CanCarryIOs = True

    End Sub

    ''' <summary>
    ''' Assigns the "Cable wire numbering format" to the Wire class. The format is fetched with
    ''' GetNumberingFormatByName, not from the NumberingFormats dictionary used in V1_2_178_Upgrade.
    ''' </summary>
    Sub UpgradeAfterLoadV1_2_22()
        If Not ShouldUpgrade("1.2.22.0") Then Exit Sub

        Dim UnderC As VeltaNoClass = GetClassByName("Wire")
        Dim NumberingFormat As VeltaNoNumberingFormat = GetNumberingFormatByName("Cable wire numbering format")

        UnderC.SetNumberingFormat(NumberingFormat, True)

    End Sub

    ''' <summary>
    ''' Re-saves every file in the Connection catalogue folder, then turns the class's "Net ID" text
    ''' template into "Connection text". Returning early when Connection is missing skips both
    ''' parts.
    ''' </summary>
    Sub UpgradeAfterLoadV1_2_21()
        If Not ShouldUpgrade("1.2.21.0") Then Exit Sub

        Dim UnderC As VeltaNoClass = GetClassByName("Connection")

        If UnderC Is Nothing Then
            Exit Sub
        End If

        If UnderC.Catalogue IsNot Nothing Then
            ' Directory.GetFiles lists every file in the top folder only, with no extension
            ' filter. Each file is loaded, re-saved and removed from the session. A file that does
            ' not load as a VeltaNoConnection leaves Connection as Nothing and is skipped.
            Dim ConnectionFiles() As String = Directory.GetFiles(UnderC.Catalogue.Path)
            For Each FileName As String In ConnectionFiles
                Dim Connection As VeltaNoConnection = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Me.Session, FileName, False, "", False, False, False), VeltaNoConnection)

                If Connection IsNot Nothing Then
                    ' Save writes the loaded connection back to its file, and RemoveChild then
                    ' detaches it from Me.Session before the next file is loaded.
                    Connection.Save(True, True, False, False, False)
                    Me.Session.RemoveChild(Connection, True)
                End If

            Next
        End If

        Dim NewConnectionTextTemplate As VeltaNoTextTemplate = Nothing
        ' UnderC is known to be non-Nothing here because of the check above. The "Net ID" template
        ' is renamed in place to "Connection text" with an empty value, not replaced by a new
        ' object. DirectCast throws if the entry is not a VeltaNoTextTemplate.
        If UnderC.AllTextTemplates.ContainsKey("Net ID") Then
            NewConnectionTextTemplate = DirectCast(UnderC.AllTextTemplates("Net ID"), VeltaNoTextTemplate)
            NewConnectionTextTemplate.Name(True) = "Connection text"
            NewConnectionTextTemplate.Value(True) = ""
            ' AddAtCreation is set to True on the renamed template, whatever its earlier value
            ' was.
            NewConnectionTextTemplate.AddAtCreation = True


            ' This runs only when the template was changed, after its name, value and
            ' AddAtCreation have all been set.
            UnderC.ResetCashedValues(False, Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Re-saves every Title block catalogue file with the same load, save and detach loop as the
    ''' Connection part of UpgradeAfterLoadV1_2_21. A missing class or Catalogue makes this step do
    ''' nothing.
    ''' </summary>
    Sub UpgradeAfterLoadV1_2_14()
        If Not ShouldUpgrade("1.2.14.0") Then Exit Sub

        Dim UnderC As VeltaNoClass = GetClassByName("Title block")

        If UnderC Is Nothing Then
            Exit Sub
        End If

        If UnderC.Catalogue IsNot Nothing Then
            ' Same pattern as the Connection catalogue: every file in the top folder is loaded,
            ' re-saved and detached. A file that is not a VeltaNoTitleBlock makes Title Nothing
            ' and is skipped.
            Dim TitleBlockFiles() As String = Directory.GetFiles(UnderC.Catalogue.Path)
            For Each FileName As String In TitleBlockFiles
                Dim Title As VeltaNoTitleBlock = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Me.Session, FileName, False, "", False, False, False), VeltaNoTitleBlock)

                If Title IsNot Nothing Then
                    Title.Save(True, True, False, False, False)
                    Me.Session.RemoveChild(Title, True)
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Adds a flipped, hidden copy of the first polyline to each of four fixed OPR catalogue files,
    ''' one file per orientation.
    ''' </summary>
    Sub UpgradeAfterLoadV1_1_33()

        If Not ShouldUpgrade("1.1.33.0") Then Exit Sub

        ' This counter drives the Select Case below: values 0 to 3 pick a file and a flip mode,
        ' and 4 reaches Case Else.
        Dim OPRCount As Integer = 0

        ' The loop has no condition of its own. It ends only through Exit Sub in Case Else, after
        ' four passes.
        Do

            Dim FileName As String = ""
            ' The flip mode is Horizontal for the Left and Right files and Vertical for the Top
            ' and Bottom files.
            Dim FlipMode As VeltaNoGraphicalElement.FlipOrientations

            Select Case OPRCount

                Case 0 : FileName = EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\opr\Horizontal-Left OPR\Horizontal-Left OPR 1.VeltaNoFile"
                    FlipMode = VeltaNoGraphicalElement.FlipOrientations.Horizontal

                Case 1 : FileName = EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\opr\Horizontal-Right OPR\Horizontal-Right OPR 1.VeltaNoFile"
                    FlipMode = VeltaNoGraphicalElement.FlipOrientations.Horizontal

                Case 2 : FileName = EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\opr\Vertical-Top OPR\Vertical-Top OPR 1.VeltaNoFile"
                    FlipMode = VeltaNoGraphicalElement.FlipOrientations.Vertical

                Case 3 : FileName = EnvironmentPath & "\Catalogue\root class\VeltaNo specific Classes\Graphical Element\graphical object\graphical block\opr\Vertical-Bottom OPR\Vertical-Bottom OPR 1.VeltaNoFile"
                    FlipMode = VeltaNoGraphicalElement.FlipOrientations.Vertical

                ' Exit Sub leaves the method as well as the loop. With OPRCount = 4 this is the
                ' normal way out.
                Case Else
                    Exit Sub

            End Select

            ' A missing file is skipped, and OPRCount still advances, so the next file is tried.
            If File.Exists(FileName) Then

                Dim PlainOPR As VeltaNoOPR = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Me.Session, FileName, False, "", False, False, False), VeltaNoOPR)
                ' A file that does not load as a VeltaNoOPR is neither edited nor saved.
                If PlainOPR IsNot Nothing Then

                    ' Only the first VeltaNoPolylineObject found is handled, because of the Exit
                    ' For below. Other child objects are passed over.
                    For Each Graph As VeltaNoGraphicalObject In PlainOPR.ChildrenGraphicalObjects.List
                        If TypeOf Graph Is VeltaNoPolylineObject Then

                            Dim Poly As VeltaNoPolylineObject = DirectCast(Graph, VeltaNoPolylineObject)

                            ' InternalCopy followed by Paste(True, True, True, Nothing) on the OPR
                            ' makes the duplicate, and the first item of the returned list is
                            ' taken as the new polyline.
                            Poly.InternalCopy()

                            Dim NewList As List(Of VeltaNoObject) = PlainOPR.Paste(True, True, True, Nothing)

                            If NewList IsNot Nothing AndAlso NewList.Count > 0 Then

                                Dim NewPoly As VeltaNoPolylineObject = TryCast(NewList(0), VeltaNoPolylineObject)

                                If NewPoly IsNot Nothing Then
                                    ' The copy is flipped within PlainOPR by FlipMode and then
                                    ' hidden with Displayed = False. Nothing here touches the
                                    ' original polyline after it is copied.
                                    NewPoly.Flip(PlainOPR, FlipMode, Nothing)
                                    NewPoly.Displayed = False
                                End If
                            End If

                            ' This stops the enumeration right after Paste, so the loop does not
                            ' move on over a children list that the paste may have added to.
                            Exit For

                        End If
                    Next

                    ' The OPR is saved and detached from Me.Session even when no polyline was
                    ' found or the paste returned nothing.
                    PlainOPR.Save(True, True, False, False, False)
                    PlainOPR.RemoveParent(Me.Session, True)

                End If

            End If

            OPRCount += 1
        Loop

    End Sub

    ''' <summary>
    ''' For each connection in the Connection catalogue folder, copies the primary line segment's
    ''' width into Width, sets EquipotentialClass from WorkObjectClass, and saves the file.
    ''' </summary>
    Sub UpgradeAfterLoadV_1_1_53()
        If Not ShouldUpgrade("1.1.53") Then Exit Sub

        Dim UnderC As VeltaNoClass = Me.GetClassByName("Connection")
        ' Neither UnderC nor its Catalogue is checked for Nothing, unlike UpgradeAfterLoadV1_2_21.
        ' Objects are loaded into VeltaNoGlobalStuff.Session, not Me.Session, and detached from
        ' that same session.
        For Each FileName As String In Directory.GetFiles(UnderC.Catalogue.Path)
            Dim Ob As VeltaNoConnection = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, VeltaNoGlobalStuff.Session, FileName, False, "", False, False, False), VeltaNoConnection)
            ' A file that does not load as a connection, or a connection with no
            ' PrimaryLineSegment, is neither changed nor saved, and RemoveParent is reached only
            ' inside this If.
            If Ob IsNot Nothing AndAlso Ob.PrimaryLineSegment IsNot Nothing Then
                Ob.Width = Ob.PrimaryLineSegment.LineWidth
                Dim eClass As VeltaNoClass = Ob.WorkObjectClass
                ' When WorkObjectClass is Nothing, the existing EquipotentialClass is left alone,
                ' but the Width change and the save still happen.
                If eClass IsNot Nothing Then Ob.EquipotentialClass = eClass
                Ob.Save(True, True, False, False, False)
                Ob.RemoveParent(VeltaNoGlobalStuff.Session, True)
            End If
        Next

    End Sub

End Class
