' Upgrade steps for an existing environment, one private method per version, each of which first
' asks ShouldUpgrade with its own version string and returns at once when the answer is False. A
' step that runs changes objects the environment already holds: settings, the class list, explorer
' queries, a list of values and numbering formats. One step also assigns InitialRevisionClass.
' Most changes go through SetTreeViewColumnOrderAndDisplay, which takes a view name and a layout
' text of vbCrLf-separated entries of the form Name;Index;Hidden;Inclusive;BridgeColumn. Every
' step except V1_2_198_Upgrade wraps its work in Try blocks with empty Catch handlers, so a
' failure ends that block quietly instead of reaching the caller.
Public Partial Class VeltaNoEnvironment
    Inherits VeltaNoObject

#Region "All upgrades"
#Region "Modifications done in 1.3.16"

    ''' <summary>
    ''' Step for 1.3.16: adds a wire crossing setting, hides the Back color setting and rewrites
    ''' tree view column layouts on five classes. Its three Try blocks are independent, so a failure
    ''' in one still lets the following ones run.
    ''' </summary>
    Private Sub V1_3_16_Upgrade()
        ' Nothing in the body tests whether the setting or the layouts already exist, so whenever
        ' ShouldUpgrade returns True the whole body runs.
        If Not ShouldUpgrade("1.3.16") Then Exit Sub

        Try
            ' The setting is created as a Forced Text setting, with cstWireCrossingList and
            ' cstWireCrossingStandard passed in. An exception here is swallowed, and the Back
            ' color and layout blocks below still run.
            Dim lsttings As VeltaNoSetting = AddSetting("Wire crossing display", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, cstWireCrossingList, cstWireCrossingStandard, False, False, True, False)
        Catch ex As Exception

        End Try

        Try
            ' A missing Back color setting yields Nothing, and the If below then leaves everything
            ' as it is. A found setting is only marked not displayed; it is not removed.
            Dim background As VeltaNoSetting = GetSettingByName("Back color")
            If background IsNot Nothing Then
                background.Displayed = False
            End If
        Catch ex As Exception

        End Try

        ' One Try covers all five layout changes, so an exception on any class skips the classes
        ' after it. A class that GetClassByName cannot find returns Nothing and is skipped without
        ' an error.
        Try
            Dim component As VeltaNoClass = GetClassByName("Component")
            ' Component and PLC receive the identical Terminals per channels layout. Entries are
            ' not listed in Index order: Connector comes last but carries Index 5, between Label
            ' (4) and Channel name (6). Class name, Description and Connected wire numbering
            ' format are Hidden:True, and the other five entries are Hidden:False.
            If component IsNot Nothing Then
                '"Terminals per channels"
                component.SetTreeViewColumnOrderAndDisplay("Terminals per channels", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wire numbering format;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Channel name;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Channel type;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connector;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            End If

            Dim plc As VeltaNoClass = GetClassByName("PLC")
            ' Same layout text as for Component. Changing one without the other would make the two
            ' classes' views differ.
            If plc IsNot Nothing Then
                '"Terminals per channels"
                plc.SetTreeViewColumnOrderAndDisplay("Terminals per channels", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wire numbering format;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Channel name;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Channel type;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connector;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            End If

            Dim terminal_strip As VeltaNoClass = GetClassByName("Terminal strip")
            If terminal_strip IsNot Nothing Then
                ' In the Single level view layout, Bridge is the only entry with
                ' BridgeColumn:True. Its Index 4 sits between Connected Side A (3) and Connected
                ' Side B (5). The 19 entries use each index from 0 to 18 exactly once, though Net
                ' Number (6) and Net type (7) are listed near the end.
                terminal_strip.SetTreeViewColumnOrderAndDisplay("Single level view", "Name:Class name;Index:0;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Image;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Part number;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Manufacturer;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Web;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Bridge;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:True" & vbCrLf & "Name:Virtual part;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected Side A;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected Side B;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Quantity;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label Side A;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label Side B;Index:14;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Displayed in catalogue;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Show Work ID value on sub-parts;Index:16;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Assembly;Index:17;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net Number;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net type;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:18;Hidden:True;Inclusive:FALSE;BridgeColumn:False")
            End If

            Dim terminal As VeltaNoClass = GetClassByName("Terminal")
            If terminal IsNot Nothing Then
                ' Terminal junctions layout with 13 entries using indexes 0 to 12, and again
                ' Bridge (Index 4) is the only bridge column. Net Number (7) and Net type (8) are
                ' listed last but rank before Label Side A (9) and Label Side B (10).
                terminal.SetTreeViewColumnOrderAndDisplay("Terminal junctions", "Name:Bridge;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:True" & vbCrLf & "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Flow Through;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Available Side A;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Available Side B;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label Side A;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label Side B;Index:10;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Function;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Tag frozen;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net Number;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net type;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            End If

            Dim terminal_strip_element As VeltaNoClass = GetClassByName("Terminal strip element")
            If terminal_strip_element IsNot Nothing Then
                ' Same text as given to Terminal just above. The 1.3.24 step copies it again onto
                ' each subclass of this class.
                terminal_strip_element.SetTreeViewColumnOrderAndDisplay("Terminal junctions", "Name:Bridge;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:True" & vbCrLf & "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Flow Through;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Available Side A;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Available Side B;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label Side A;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label Side B;Index:10;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Function;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Tag frozen;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net Number;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net type;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            End If
        Catch ex As Exception

        End Try

    End Sub
#End Region

#Region "Modifications done in 1.3.24"
    ''' <summary>
    ''' Step for 1.3.24: applies the Terminal junctions layout that 1.3.16 set on Terminal strip
    ''' element to every entry of that class's SubClassList.
    ''' </summary>
    Private Sub V1_3_24_Upgrade()
        If Not ShouldUpgrade("1.3.24") Then Exit Sub

        Try
            Dim terminal_strip_element As VeltaNoClass = GetClassByName("Terminal strip element")
            If terminal_strip_element IsNot Nothing Then
                ' Only the entries of SubClassList.Values are visited, and the element class
                ' itself is not touched here. An empty list changes nothing. An exception on one
                ' subclass stops the loop and leaves the later subclasses unchanged.
                For Each cad_class As VeltaNoClass In terminal_strip_element.SubClassList.Values
                    ' Same text as given to Terminal and Terminal strip element in the 1.3.16
                    ' step.
                    cad_class.SetTreeViewColumnOrderAndDisplay("Terminal junctions", "Name:Bridge;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:True" & vbCrLf & "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Flow Through;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Available Side A;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Available Side B;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label Side A;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label Side B;Index:10;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Function;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Tag frozen;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net Number;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net type;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Modifications done in 1.3.9"
    ''' <summary>
    ''' Step for 1.3.9: sets three layouts (All wired terminal ports, All wired component ports, All
    ''' wired connector pins) on both the Project and the System class.
    ''' </summary>
    Private Sub V1_3_9_Upgrade()
        If Not ShouldUpgrade("1.3.9") Then Exit Sub

        Try
            Dim ProjectClass As VeltaNoClass = GetClassByName("Project")
            ' A missing Project class still lets System be checked, but an exception while setting
            ' Project's layouts skips System. In the terminal ports layout, Label is listed fifth
            ' but has Index 8, after Connected to (7). In the component ports layout, Label has
            ' Index 6. In the connector pins layout, Label is Hidden:True, which leaves only
            ' Connected wires, Net number and Connected to visible.
            If ProjectClass IsNot Nothing Then
                '"All wired terminal ports"
                ProjectClass.SetTreeViewColumnOrderAndDisplay("All wired terminal ports", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wire numbering format;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Terminal strip side;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wires;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net number;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected to;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
                '"All wired component ports"
                ProjectClass.SetTreeViewColumnOrderAndDisplay("All wired component ports", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wire numbering format;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wires;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net number;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected to;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
                '"All wired connector pins"
                ProjectClass.SetTreeViewColumnOrderAndDisplay("All wired connector pins", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wire numbering format;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wires;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net number;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected to;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            End If

            Dim SystemClass As VeltaNoClass = GetClassByName("System")
            ' System receives the same three layout texts as Project.
            If SystemClass IsNot Nothing Then
                '"All wired terminal ports"
                SystemClass.SetTreeViewColumnOrderAndDisplay("All wired terminal ports", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wire numbering format;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Terminal strip side;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wires;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net number;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected to;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
                '"All wired component ports"
                SystemClass.SetTreeViewColumnOrderAndDisplay("All wired component ports", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wire numbering format;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wires;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net number;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected to;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
                '"All wired connector pins"
                SystemClass.SetTreeViewColumnOrderAndDisplay("All wired connector pins", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wire numbering format;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected wires;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net number;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Connected to;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Modifications done in 1.2.198"
    ''' <summary>
    ''' Step for 1.2.198: makes sure an Allowed file extensions list exists and holds five
    ''' extensions, then sets ProcessQueries on the Type and Start value settings of each numbering
    ''' format. It has no Try, so an exception from any call here reaches the caller.
    ''' </summary>
    Private Sub V1_2_198_Upgrade()
        If Not ShouldUpgrade("1.2.198") Then Exit Sub
        ' An existing list with this name is reused; a new one is built only when none is found.
        Dim lov As VeltaNoListOfValues = GetListOfValuesByName("Allowed file extensions")
        If lov Is Nothing Then
            lov = New VeltaNoListOfValues(Me, True, False, False)
            ' When construction reports CreationError, the method exits before the
            ' numbering-format loop as well, so those settings also stay unchanged.
            If lov Is Nothing OrElse lov.CreationError Then Exit Sub
            ' The name is assigned only after the CreationError check, so a failed list never
            ' receives it.
            lov.Name = "Allowed file extensions"
        End If
        ' Contains uses InvariantCultureIgnoreCase, so an existing ".pdf" or ".Pdf" counts as
        ' present and no second entry differing only in case is added. A missing extension is
        ' added in upper case. Each extension is checked on its own, so a list already holding
        ' ".PDF" and ".DOC" gains only ".DOCX", ".XLS" and ".XLSX".
        If Not lov.ValuesArray.Contains(".PDF", StringComparer.InvariantCultureIgnoreCase) Then
            lov.AddValue(".PDF")
        End If
        If Not lov.ValuesArray.Contains(".DOC", StringComparer.InvariantCultureIgnoreCase) Then
            lov.AddValue(".DOC")
        End If
        If Not lov.ValuesArray.Contains(".DOCX", StringComparer.InvariantCultureIgnoreCase) Then
            lov.AddValue(".DOCX")
        End If
        If Not lov.ValuesArray.Contains(".XLS", StringComparer.InvariantCultureIgnoreCase) Then
            lov.AddValue(".XLS")
        End If
        If Not lov.ValuesArray.Contains(".XLSX", StringComparer.InvariantCultureIgnoreCase) Then
            lov.AddValue(".XLSX")
        End If
        ' Runs for every numbering format in NumberingFormats, including when the list of values
        ' was found rather than created. A format lacking the Type or the Start value setting is
        ' skipped for that setting only.
        For Each numbering_format As VeltaNoNumberingFormat In NumberingFormats.Values
            Dim format_type As VeltaNoSetting = numbering_format.GetSettingByName("Type")
            If format_type IsNot Nothing Then
                format_type.ProcessQueries = True
            End If
            Dim format_start_value As VeltaNoSetting = numbering_format.GetSettingByName("Start value")
            If format_start_value IsNot Nothing Then
                format_start_value.ProcessQueries = True
            End If
        Next
    End Sub
#End Region

#Region "Modifications done in 1.2.193"
    ''' <summary>
    ''' Step for 1.2.193: stores the Revision class in InitialRevisionClass, then adds a Boolean
    ''' setting to the class-specific property definitions of every class.
    ''' </summary>
    Private Sub V1_2_193_Upgrade()
        If Not ShouldUpgrade("1.2.193") Then Exit Sub
        Try
            Dim revision_class As VeltaNoClass = GetClassByName("Revision")
            ' Without a Revision class the method exits before the loop, so no property definition
            ' receives the new setting either.
            If revision_class Is Nothing Then Exit Sub
            ' The assignment comes before the loop. If the loop then throws, InitialRevisionClass
            ' stays set while the setting may have been added to only some definitions.
            InitialRevisionClass = revision_class
            For Each sky_class As VeltaNoClass In ClassList.Values
                For Each property_definition As VeltaNoPropertyDefinition In sky_class.SpecificPropertyDefinitions.List
                    ' Every class-specific property definition gets this Boolean setting with
                    ' cstVeltaNoFALSE as its value. The loop runs for all classes, not only the
                    ' Revision class.
                    property_definition.AddSetting("Force initial value as default value", VeltaNoSetting.Types.Boolean, cstVeltaNoFALSE, False, False, True, False)
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Modifications done in 1.2.190"
    ''' <summary>
    ''' Step for 1.2.190: turns the Show index as row value setting of each class's explorer queries
    ''' into a displayed Boolean, then sets the Location BOM layout.
    ''' </summary>
    Private Sub V1_2_190_Upgrade()
        If Not ShouldUpgrade("1.2.190") Then Exit Sub

        Try
            Dim list_of_classes As List(Of VeltaNoObject) = GetClassList()
            ' GetClassList returns VeltaNoObject items, and this loop casts each one to
            ' VeltaNoClass. An item of another type would throw InvalidCastException. The empty
            ' Catch swallows it, which also skips the Location BOM layout below.
            For Each sky_class As VeltaNoClass In list_of_classes
                ' Only queries in SpecificClassQueries are visited. A query without the setting is
                ' left alone.
                For Each explorer_query As VeltaNoExplorerQuery In sky_class.SpecificClassQueries.Values
                    Dim show_index_as_row_value As VeltaNoSetting = explorer_query.GetSettingByName("Show index as row value")
                    If show_index_as_row_value IsNot Nothing Then
                        ' Only the value type and the Displayed flag change; the setting's current
                        ' value is not rewritten here.
                        show_index_as_row_value.SetValueType(VeltaNoSetting.Types.Boolean)
                        show_index_as_row_value.Displayed = True
                    End If
                Next
            Next


            ' In the Location BOM layout, only Part number (1), Manufacturer (2), Qty (3) and
            ' Description (4) are visible, though Qty is listed second to last. A separate
            ' Quantity entry (12) stays hidden. The 19 entries use indexes 0 to 18.
            Dim location_class As VeltaNoClass = GetClassByName("Location")
            If location_class IsNot Nothing Then
                location_class.SetTreeViewColumnOrderAndDisplay("Location BOM", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Image;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Label;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Virtual part;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Tag;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Part number;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Manufacturer;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Located in;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Web;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Assembly;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Quantity;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Displayed in catalogue;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Show Work ID value on sub-parts;Index:14;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Tag frozen;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Current;Index:16;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Coil Voltage;Index:17;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Qty;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Where used;Index:18;Hidden:True;Inclusive:FALSE;BridgeColumn:False")
            End If
        Catch ex As Exception

        End Try

    End Sub
#End Region

#Region "Modifications done in 1.2.180"
    ''' <summary>
    ''' Step for 1.2.180: reorders the explorer queries of the Harness class through a chain of
    ''' MoveChild calls.
    ''' </summary>
    Private Sub V1_2_180_Upgrade()
        If Not ShouldUpgrade("1.2.180") Then Exit Sub
        Try
            Dim harness_class As VeltaNoClass = GetClassByName("Harness")
            ' Each lookup in this method that returns Nothing exits the method at once.
            If harness_class Is Nothing Then Exit Sub
            Dim branch_class As VeltaNoExplorerQuery = harness_class.GetExplorerQueryByName("Harness branches")
            If branch_class Is Nothing Then Exit Sub
            Dim wire_query As VeltaNoExplorerQuery = harness_class.GetExplorerQueryByName("Wires")
            If wire_query Is Nothing Then Exit Sub
            ' Each pair calls MoveChild twice with the same two queries in swapped order, with
            ' True both times. The chain moves one query forward per pair: Harness branches,
            ' Wires, Splices, Full harness content, Harness elements to implement, Implemented
            ' harness elements, Accessories, Branch list, Parts list, Harness wire list. Each
            ' newly found query is paired with the one found just before it.
            harness_class.MoveChild(wire_query, branch_class, True)
            harness_class.MoveChild(branch_class, wire_query, True)
            Dim splice_query As VeltaNoExplorerQuery = harness_class.GetExplorerQueryByName("Splices")
            ' A missing query ends the method here. Moves already made for earlier queries are not
            ' undone, so the order is then only partly applied.
            If splice_query Is Nothing Then Exit Sub
            harness_class.MoveChild(splice_query, wire_query, True)
            harness_class.MoveChild(wire_query, splice_query, True)
            Dim full_harness_content_query As VeltaNoExplorerQuery = harness_class.GetExplorerQueryByName("Full harness content")
            If full_harness_content_query Is Nothing Then Exit Sub
            harness_class.MoveChild(full_harness_content_query, splice_query, True)
            harness_class.MoveChild(splice_query, full_harness_content_query, True)
            Dim harness_elements_to_implement_query As VeltaNoExplorerQuery = harness_class.GetExplorerQueryByName("Harness elements to implement")
            If harness_elements_to_implement_query Is Nothing Then Exit Sub
            harness_class.MoveChild(harness_elements_to_implement_query, full_harness_content_query, True)
            harness_class.MoveChild(full_harness_content_query, harness_elements_to_implement_query, True)
            Dim implemented_harness_elements_query As VeltaNoExplorerQuery = harness_class.GetExplorerQueryByName("Implemented harness elements")
            If implemented_harness_elements_query Is Nothing Then Exit Sub
            harness_class.MoveChild(implemented_harness_elements_query, harness_elements_to_implement_query, True)
            harness_class.MoveChild(harness_elements_to_implement_query, implemented_harness_elements_query, True)
            Dim accessories_query As VeltaNoExplorerQuery = harness_class.GetExplorerQueryByName("Accessories")
            If accessories_query Is Nothing Then Exit Sub
            harness_class.MoveChild(accessories_query, implemented_harness_elements_query, True)
            harness_class.MoveChild(implemented_harness_elements_query, accessories_query, True)
            Dim branch_list_query As VeltaNoExplorerQuery = harness_class.GetExplorerQueryByName("Branch list")
            If branch_list_query Is Nothing Then Exit Sub
            harness_class.MoveChild(branch_list_query, accessories_query, True)
            harness_class.MoveChild(accessories_query, branch_list_query, True)
            Dim parts_list_query As VeltaNoExplorerQuery = harness_class.GetExplorerQueryByName("Parts list")
            If parts_list_query Is Nothing Then Exit Sub
            harness_class.MoveChild(parts_list_query, branch_list_query, True)
            harness_class.MoveChild(branch_list_query, parts_list_query, True)
            Dim harness_wire_list_query As VeltaNoExplorerQuery = harness_class.GetExplorerQueryByName("Harness wire list")
            If harness_wire_list_query Is Nothing Then Exit Sub
            harness_class.MoveChild(harness_wire_list_query, parts_list_query, True)
            harness_class.MoveChild(parts_list_query, harness_wire_list_query, True)
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Modifications done in 1.2.177"
    ''' <summary>
    ''' Step for 1.2.177: sets the Unlinked OPRs layout on the Project and System classes.
    ''' </summary>
    Private Sub V1_2_177_Upgrade()
        If Not ShouldUpgrade("1.2.177") Then Exit Sub
        Try
            Dim ProjectClass As VeltaNoClass = GetClassByName("Project")
            ' Unlike the 1.3.9 step, a missing Project class exits here, so System is not updated
            ' either.
            If ProjectClass Is Nothing Then Exit Sub
            ' Of the 18 entries, only Sheet position (Index 3) and Net (Index 17) are
            ' Hidden:False. Here the listing order matches the Index order from 0 to 17.
            ProjectClass.SetTreeViewColumnOrderAndDisplay("Unlinked OPRs", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Angle;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Sheet position;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Printable;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Displayed;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Background object;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Sub-selectable;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Use drawing color;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Drawing color;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Draw contour;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Contour color;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Contour width;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Contour line Style;Index:14;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Contour offset;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Allow multi-links;Index:16;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net;Index:17;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            Dim SystemClass As VeltaNoClass = GetClassByName("System")
            If SystemClass Is Nothing Then Exit Sub
            ' Same layout text as given to Project.
            SystemClass.SetTreeViewColumnOrderAndDisplay("Unlinked OPRs", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Angle;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Sheet position;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Printable;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Displayed;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Background object;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Sub-selectable;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Name;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Use drawing color;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Drawing color;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Draw contour;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Contour color;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Contour width;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Contour line Style;Index:14;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Contour offset;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Allow multi-links;Index:16;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & "Name:Net;Index:17;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
        Catch ex As Exception

        End Try
    End Sub
#End Region

#End Region

End Class
