' Upgrades an environment's class definitions to the 1.2.157 layout through one private routine.
' Once ShouldUpgrade clears the version, a decimal setting with default text "1" is registered on
' Me. Fixed column specs are then pushed into named tree views of the classes that GetClassByName
' returns for Accessory, Project and System. Control runs as a chain of guarded lookups: Accessory
' gates everything after it and Project gates System, so a missing class cuts off all later writes
' while the earlier ones stand. No existing layout is read or compared first, because each
' SetTreeViewColumnOrderAndDisplay call is given the whole spec for its view.
Partial Public Class VeltaNoEnvironment
    Inherits VeltaNoObject

    ''' <summary>
    ''' Upgrade step for environments older than 1.2.157. It adds the text size setting, then
    ''' rewrites the tree view column layouts for Accessory, Project and System.
    ''' </summary>
    Private Sub V1_2_157_Upgrade()
        ' ShouldUpgrade decides whether the step runs. When it returns False nothing below runs,
        ' not even the new setting.
        If Me.ShouldUpgrade("1.2.157") = False Then Exit Sub
        ' New setting
        Me.AddSetting("Text Size Adjustment", VeltaNoSetting.Types.Decimal, "1", False, False, True, False)
        ' AddSetting sits outside this Try, so an error there still reaches the caller. Errors
        ' inside are swallowed by the empty Catch. A failure partway leaves the earlier layouts
        ' applied and the later ones not.
        Try
            ' GetClassByName is called on Me, and its result is tested against Nothing before any
            ' use, the same pattern used for Project and System below. The first Accessory view it
            ' feeds, "Terminals per channels", has seven columns with Index 0 to 6 in listing
            ' order. Tracing its Hidden flags leaves Name (2), Label (4), Channel name (5) and
            ' Channel type (6) on screen. Class name (0), Description (1) and Connected wire
            ' numbering format (3) are hidden.
            Dim Accessory As VeltaNoClass = Me.GetClassByName("Accessory")
            ' This is Exit Sub, not a skip. Without Accessory, the Project and System layouts
            ' below are never written either.
            If Accessory Is Nothing Then Exit Sub
            ' Each layout string holds one column per vbCrLf-separated line. Each line gives Name,
            ' Index, Hidden, Inclusive and BridgeColumn. Column names must match the class's
            ' column names as written, including case and punctuation such as "Show '(N/C)' for
            ' not connected".
            Accessory.SetTreeViewColumnOrderAndDisplay("Terminals per channels", _
                             "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                             "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                             "Name:Name;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                             "Name:Connected wire numbering format;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                             "Name:Label;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                             "Name:Channel name;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                             "Name:Channel type;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            ' Indexes run 0 to 17 in listing order. Only Description, Connected element and
            ' Through terminal strip are visible.
            Accessory.SetTreeViewColumnOrderAndDisplay("IOs", _
                     "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Description;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Type;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Name;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Address;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Requires terminals;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Connected to;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Module block;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Required item tag;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Required wire numbers;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Required Location;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Required Owner PLC;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Required Module;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Required Junction Box;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Required Terminals;Index:14;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Required location for connected item;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Connected element;Index:16;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                     "Name:Through terminal strip;Index:17;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            ' Project and System are looked up only after both Accessory layouts are written. A
            ' missing class here stops the step but keeps the Accessory changes.
            Dim Project As VeltaNoClass = Me.GetClassByName("Project")
            ' Exit Sub inside the Try leaves normally, so the empty Catch never runs and the
            ' caller gets the same result as a full success. By this point the Text Size
            ' Adjustment setting and both Accessory views have already been written, and nothing
            ' here undoes them. The caller therefore cannot tell from this method how far it got.
            ' A second run that passes ShouldUpgrade would rewrite the Accessory views with the
            ' same specs before reaching this check again.
            If Project Is Nothing Then Exit Sub
            ' Listing order and Index differ here. Owner is listed last but has Index 1, so
            ' Description moves to 2 and the rest follow up to 12. Visible columns are
            ' Description, Owner, Part number, Manufacturer and Located in.
            Project.SetTreeViewColumnOrderAndDisplay("All Connectors", _
                    "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Description;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Image;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Virtual part;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Displayed in catalogue;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Part number;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Manufacturer;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Located in;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Web;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Quantity;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag frozen;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Owner;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            ' Locations has no Tag column. Owner takes Index 6, between Name at 5 and Part number
            ' at 7, so indexes still cover 0 to 12 with no gap.
            Project.SetTreeViewColumnOrderAndDisplay("All Locations", _
                    "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Description;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Image;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Virtual part;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Displayed in catalogue;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Name;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Part number;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Manufacturer;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Located in;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Web;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Quantity;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag frozen;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Owner;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            ' Same layout as All Connectors, plus a hidden Slot column at Index 13. Owner again
            ' takes Index 1.
            Project.SetTreeViewColumnOrderAndDisplay("All PLCs", _
                    "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Description;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Image;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Virtual part;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Displayed in catalogue;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Part number;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Manufacturer;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Located in;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Web;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Quantity;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag frozen;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Slot;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Owner;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            ' Class name is the only leading column left visible here; the other reports hide it.
            ' Owner takes Index 1, and Name, Part number and Manufacturer shift to 5, 6 and 7.
            Project.SetTreeViewColumnOrderAndDisplay("All Cables", _
                    "Name:Class name;Index:0;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Description;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Image;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Virtual part;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Name;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Part number;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Manufacturer;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag frozen;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Web;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Quantity;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Wire numbering type;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Flip;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Length;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Conductor size;Index:14;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:List of values for wire numbering;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Displayed in catalogue;Index:16;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Twisted group;Index:17;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Owner;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            ' Here Owner keeps its listed place at the end (Index 16). Located in is hidden,
            ' unlike the other Project reports.
            Project.SetTreeViewColumnOrderAndDisplay("All Terminal strips", _
                    "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Description;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Image;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Virtual part;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Displayed in catalogue;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Name;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Side A label;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Side B label;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Invert sides;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Located in;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Color;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag frozen;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Filter by locations;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Show unresolved connectivity info;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Show '(N/C)' for not connected;Index:14;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Allow terminal numbering;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Owner;Index:16;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            ' Without a System class, the Project layouts above stay applied and the System ones
            ' are skipped.
            Dim System As VeltaNoClass = Me.GetClassByName("System")
            ' Because this local is named System, a System.xxx reference inside this method
            ' resolves to this VeltaNoClass rather than to the .NET System namespace. The five
            ' calls below rely on that, and a framework type added here would need Global.System
            ' to reach the namespace. When the class is absent, Exit Sub returns with all five
            ' Project views already applied, and the System views keep whatever layout they had
            ' before.
            If System Is Nothing Then Exit Sub
            ' The five System layouts below are identical to the Project ones above. An edit to
            ' one set needs the same edit in the other, or the two trees will show different
            ' columns.
            System.SetTreeViewColumnOrderAndDisplay("All Connectors", _
                    "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Description;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Image;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Virtual part;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Displayed in catalogue;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Part number;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Manufacturer;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Located in;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Web;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Quantity;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag frozen;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Owner;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            ' Traced by Index, this view reads Class name 0, Description 1, Image 2, Virtual part
            ' 3, Displayed in catalogue 4, Name 5, Owner 6, Part number 7, Manufacturer 8, Located
            ' in 9, Web 10, Quantity 11, Tag frozen 12. Five of the thirteen are shown:
            ' Description, Owner, Part number, Manufacturer and Located in. Inserting a new column
            ' means renumbering every later Index in both this call and the Project "All
            ' Locations" call, so that each Index is still used once, as in every spec here.
            System.SetTreeViewColumnOrderAndDisplay("All Locations", _
                    "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Description;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Image;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Virtual part;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Displayed in catalogue;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Name;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Part number;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Manufacturer;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Located in;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Web;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Quantity;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag frozen;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Owner;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            ' This view has fourteen columns, Index 0 to 13: Class name 0, Owner 1, Description 2,
            ' then Image through Tag frozen at 3 to 12 in listing order, and Slot 13 last. The
            ' visible set matches All Connectors (Description, Owner, Part number, Manufacturer
            ' and Located in), so Slot adds a hidden column without moving any shown one. A
            ' further column would take Index 14, both here and in the Project "All PLCs" call.
            System.SetTreeViewColumnOrderAndDisplay("All PLCs", _
                    "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Description;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Image;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Virtual part;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Displayed in catalogue;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Part number;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Manufacturer;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Located in;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Web;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Quantity;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag frozen;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Slot;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Owner;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            ' This view has eighteen columns, Index 0 to 17. Traced by Index: Class name 0, Owner
            ' 1, Description 2, Image 3, Virtual part 4, Name 5, Part number 6, Manufacturer 7,
            ' Tag frozen 8, Web 9, Quantity 10, Wire numbering type 11, Flip 12, Length 13,
            ' Conductor size 14, List of values for wire numbering 15, Displayed in catalogue 16,
            ' Twisted group 17. Only 0, 1, 2, 6 and 7 are shown. Unlike the other four views, it
            ' has no Located in column, and Displayed in catalogue sits near the end at 16 rather
            ' than right after Virtual part.
            System.SetTreeViewColumnOrderAndDisplay("All Cables", _
                    "Name:Class name;Index:0;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Description;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Image;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Virtual part;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Name;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Part number;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Manufacturer;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag frozen;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Web;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Quantity;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Wire numbering type;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Flip;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Length;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Conductor size;Index:14;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:List of values for wire numbering;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Displayed in catalogue;Index:16;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Twisted group;Index:17;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Owner;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
            ' This is the last write in the Try, and once it returns, the setting and all twelve
            ' views have been applied. The view has seventeen columns, Index 0 to 16, and here
            ' listing order equals Index order, which holds for no other Project or System view in
            ' this method. Only Description (1) and Owner (16) are visible, so Owner is the
            ' rightmost shown column. In the Connectors and PLCs views, by contrast, Owner is the
            ' leftmost shown column.
            System.SetTreeViewColumnOrderAndDisplay("All Terminal strips", _
                    "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Description;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Image;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Virtual part;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Displayed in catalogue;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Name;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Side A label;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Side B label;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Invert sides;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Located in;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Color;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag frozen;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Filter by locations;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Show unresolved connectivity info;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Show '(N/C)' for not connected;Index:14;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Allow terminal numbering;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Owner;Index:16;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
        Catch ex As Exception
        End Try
    End Sub

End Class
