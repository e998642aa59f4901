' Migrates a stored environment from older beta and 1.x formats by rewriting class definitions,
' settings, tree-view column layouts, explorer queries and catalogue files, one version step at a
' time. Most steps open with a ShouldUpgrade version check and return at once when it fails, so a
' step does nothing unless that check passes. Upgrade runs the beta and 1.1.2 steps in ascending
' version order, adds a sheet numbering setting for 1.2.35, and calls the base Upgrade last. The
' UpgradeAfterLoad steps work on files in class catalogue folders: they load each file into
' Session, change it, save it and detach it again. All steps share this environment's classes,
' looked up by name through GetClassByName or by walking ClassList.
Partial Public Class VeltaNoEnvironment
    Inherits VeltaNoObject

    ''' <summary>
    ''' Rewrites the tree-view column layouts for terminal strip elements, terminal strips and
    ''' layout blocks. Each layout line is a Name, Index, Hidden, Inclusive and BridgeColumn record,
    ''' and lines are joined with vbCrLf.
    ''' </summary>
    Private Sub V1_1_47_Upgrade()
        If Not ShouldUpgrade("1.1.47") Then Return

        ' The result is used without a Nothing check, so the "Terminal Strip Element" class must
        ' exist when this step runs.
        Dim TerminalElementClass As VeltaNoClass = Me.GetClassByName("Terminal Strip Element")

        ' The Index values here run 0 to 9 with no gaps or repeats, and the listed order differs
        ' from the Index order. By Index, the visible columns are Wired Side A (3), Available Side
        ' A (4), Bridge (5), Available Side B (6), Wired Side B (7), Wire number (8) and Wire type
        ' (9). Bridge is the only entry flagged as the bridge column.
        TerminalElementClass.SetTreeViewColumnOrderAndDisplay("Terminal junctions", _
        "Name:Bridge;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:True" & vbCrLf & _
        "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Flow Through;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Available Side A;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Available Side B;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Wired Side A;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Wired Side B;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Wire number;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Wire type;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False")

        ' Applies the same "Terminal junctions" layout to every class that GetClassList returns
        ' for the element class. The base class itself was set just above, separately from this
        ' loop.
        For Each tempClass As VeltaNoClass In TerminalElementClass.GetClassList()
            tempClass.SetTreeViewColumnOrderAndDisplay("Terminal junctions", _
        "Name:Bridge;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:True" & vbCrLf & _
        "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Flow Through;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Available Side A;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Available Side B;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Wired Side A;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Wired Side B;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Wire number;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Wire type;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
        Next

        ' Unlike the 1.1.30 layout of the same view, this one adds a visible "Wire type" at Index
        ' 7. That pushes Part number from 7 to 8, Manufacturer from 8 to 9, Web from 9 to 10 and
        ' Virtual part from 10 to 11.
        Dim terminalStripClass As VeltaNoClass = Me.GetClassByName("Terminal Strip")
        terminalStripClass.SetTreeViewColumnOrderAndDisplay("Single level view", _
        "Name:Class name;Index:0;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Image;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Part number;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Manufacturer;Index:9;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Web;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Bridge;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:True" & vbCrLf & _
        "Name:Virtual part;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Connected Side A;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Connected Side B;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Wire Number;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Wire type;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False")

        ' The layout block view lists Indexes 0 to 32 without gaps. Only the last three, Part
        ' number, Manufacturer and Part description, have Hidden set to False.
        Dim layoutblockClass As VeltaNoClass = Me.GetClassByName("Layout block")
        layoutblockClass.SetTreeViewColumnOrderAndDisplay("Elements to layout", _
        "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Angle;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Displayed;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Background object;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Sub-selectable;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Name;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Use drawing color;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Drawing color;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Draw contour;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Contour color;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Contour width;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Contour line Style;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Work object class;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Sheet position;Index:14;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Default part number;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Representation block;Index:16;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:AutoCreation Channel spacing;Index:17;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Width;Index:18;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Height;Index:19;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Insertion point X offset;Index:20;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Insertion point Y offset;Index:21;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Active layer;Index:22;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Left clearance;Index:23;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Right clearance;Index:24;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Top clearance;Index:25;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Bottom clearance;Index:26;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Expand query;Index:27;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Show dimensions;Index:28;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Opaque background;Index:29;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Part number;Index:30;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Manufacturer;Index:31;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Part description;Index:32;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
    End Sub

    ''' <summary>
    ''' The version string carries four parts, while the 1.1.47 step above passes three.
    ''' </summary>
    Private Sub V_1_1_39_Upgrade()
        If Not ShouldUpgrade("1.1.39.0") Then Return

        ' Registers a text setting whose default value is "Symbol library". That matches the file
        ' name UpgradeAfterLoadV1_1_9 gives the library catalogue file.
        AddSetting("Default library name", VeltaNoSetting.Types.Text, "Symbol library", True, True, False, False)
    End Sub

    ''' <summary>
    ''' Removes two property definitions from the "Terminal Strip" class where they exist.
    ''' </summary>
    Private Sub V1_1_35_Upgrade()
        If Not ShouldUpgrade("1.1.35.0") Then Return

        Dim terminalStripClass As VeltaNoClass = Me.GetClassByName("Terminal Strip")
        ' The class's default indexer is called with a name and True. Its result is checked for
        ' Nothing before deletion, so a definition that is already absent is skipped.
        Dim communicationLayoutQuery As VeltaNoPropertyDefinition = terminalStripClass("Levels", True)
        If communicationLayoutQuery IsNot Nothing Then communicationLayoutQuery.DeleteObject(True, False, True, False)
        Dim connectionLayoutQuery As VeltaNoPropertyDefinition = terminalStripClass("Junction numbering method", True)
        If connectionLayoutQuery IsNot Nothing Then connectionLayoutQuery.DeleteObject(True, False, True, False)
    End Sub

    ''' <summary>
    ''' Gives the Project and System classes the same five-column "Table of content" layout. Class
    ''' name and Description are hidden; Folder, Number and Title are shown, in that Index order.
    ''' </summary>
    Private Sub V1_1_31_Upgrade()
        If Not ShouldUpgrade("1.1.31.0") Then Return

        Dim projectClass As VeltaNoClass = Me.GetClassByName("Project")
        projectClass.SetTreeViewColumnOrderAndDisplay("Table of content", _
        "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Description;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Number;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Title;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Folder;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
        ' GetClassByName results are used without a Nothing check, so both "Project" and "System"
        ' must be defined.
        Dim systemClass As VeltaNoClass = Me.GetClassByName("System")
        systemClass.SetTreeViewColumnOrderAndDisplay("Table of content", _
        "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Description;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Number;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Title;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Folder;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
    End Sub

    ''' <summary>
    ''' This is the earlier "Single level view" layout for terminal strips, with eleven columns
    ''' indexed 0 to 10 and no Wire type column.
    ''' </summary>
    Private Sub V1_1_30_Upgrade()
        If Not ShouldUpgrade("1.1.30.0") Then Return

        Dim terminalStripClass As VeltaNoClass = Me.GetClassByName("Terminal Strip")
        terminalStripClass.SetTreeViewColumnOrderAndDisplay("Single level view", _
        "Name:Class name;Index:0;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Image;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Part number;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Manufacturer;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Web;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Bridge;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:True" & vbCrLf & _
        "Name:Virtual part;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Connected Side A;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Connected Side B;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Wire Number;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
    End Sub

    ''' <summary>
    ''' Maps a root code to another code by exact match after trimming. " PB " gives "S", any other
    ''' input gives the empty string, and the match is case-sensitive, so "pb" gives "". A Nothing
    ''' argument fails at Trim.
    ''' </summary>
    Private Function GetRootCorrespondency(ByVal IEEERootValue As String) As String
        Select Case IEEERootValue.Trim
            Case "PB" : Return "S"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Removes the wire color and wire gauge property definitions from the "Control" class,
    ''' skipping each one that does not exist.
    ''' </summary>
    Private Sub V1_1_26_Upgrade()
        If Not ShouldUpgrade("1.1.26.0") Then Return

        Dim controlElementClass As VeltaNoClass = Me.GetClassByName("Control")


        Dim WireColorProperty As VeltaNoPropertyDefinition = controlElementClass("Wire color", True)
        If WireColorProperty IsNot Nothing Then WireColorProperty.DeleteObject(True, False, True, False)

        Dim WireGaugeProperty As VeltaNoPropertyDefinition = controlElementClass("Wire Gauge", True)
        If WireGaugeProperty IsNot Nothing Then WireGaugeProperty.DeleteObject(True, False, True, False)

    End Sub

    Public Sub UpgradeAfterLoadV_1_1_26()
        If Not ShouldUpgrade("1.1.26.0") Then Return

        Dim terminalJunctionClass As VeltaNoClass = GetClassByName("Graphical terminal junction")
        Dim filePath As String
        ' The path is built from the catalogue folder, the platform separator, a fixed file name
        ' and the ".VeltaNoFile" extension. A missing file is skipped.
        filePath = terminalJunctionClass.Catalogue.Path & System.IO.Path.DirectorySeparatorChar & "Fuse Terminal - Position" & ".VeltaNoFile"
        If IO.File.Exists(filePath) Then
            ' TryCast gives Nothing when the loaded structure is not a work block, and the check
            ' below then leaves that file untouched.
            Dim pDTWBlock As VeltaNoWorkBlock = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Session, filePath, False, "", False, False, False), VeltaNoWorkBlock)

            If pDTWBlock IsNot Nothing Then
                Dim connectionPointGroup As VeltaNoConnectionPointGroup
                ' Turns off FlowThrough on every connection point group of the loaded block.
                For Each connectionPointGroup In pDTWBlock.ConnectionPointGroups.List
                    connectionPointGroup.FlowThrough = False
                Next
                ' The block is saved before it is detached from Session, so the change is written
                ' to the file before the in-memory object is released.
                pDTWBlock.Save(True, True, False, False, False)
                pDTWBlock.RemoveParent(Session, True)
            End If
        End If

        ' Repeats the same load, clear FlowThrough, save and detach sequence for the wire variant
        ' of the fuse terminal.
        filePath = terminalJunctionClass.Catalogue.Path & System.IO.Path.DirectorySeparatorChar & "Fuse Terminal - Wire" & ".VeltaNoFile"
        If IO.File.Exists(filePath) Then
            Dim pDTWBlock As VeltaNoWorkBlock = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Session, filePath, False, "", False, False, False), VeltaNoWorkBlock)

            If pDTWBlock IsNot Nothing Then
                Dim connectionPointGroup As VeltaNoConnectionPointGroup
                For Each connectionPointGroup In pDTWBlock.ConnectionPointGroups.List
                    connectionPointGroup.FlowThrough = False
                Next
                pDTWBlock.Save(True, True, False, False, False)
                pDTWBlock.RemoveParent(Session, True)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Changes the "Work ID" text template of layout blocks so it is not filled but has an opaque
    ''' background.
    ''' </summary>
    Private Sub V1_1_25_Upgrade()
        If Not ShouldUpgrade("1.1.25.0") Then Return

        Dim layoutBlockClass As VeltaNoClass = Me.GetClassByName("Layout block")

        ' The lookup result is used directly, so a layout block class without a "Work ID" template
        ' would fail on the next line.
        Dim workIDTextTemplate As VeltaNoTextTemplate = layoutBlockClass.SpecificTextTemplates("Work ID", -1)
        workIDTextTemplate.Fill = False
        workIDTextTemplate.OpaqueBackground = True
    End Sub

    ''' <summary>
    ''' Sets the Cable class's "Root" setting and its "Wire numbers" column layout.
    ''' </summary>
    Private Sub V1_1_23_Upgrade()
        If Not ShouldUpgrade("1.1.23.0") Then Return

        Dim cableClass As VeltaNoClass = Me.GetClassByName("Cable")
        Dim rootSetting As VeltaNoSetting = cableClass.GetSettingByName("Root")
        ' Writes "Cable" through the setting's indexed property with True as the argument.
        rootSetting(True) = "Cable"
        ' Shows Number, Wire Gauge, Wire color and Connected elements, at Indexes 2 to 5, and
        ' hides the first two columns.
        cableClass.SetTreeViewColumnOrderAndDisplay("Wire numbers", _
        "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Number;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Wire Gauge;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Wire color;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
        "Name:Connected elements;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
    End Sub

    Private Sub VBETA104_Upgrade()
        If Not ShouldUpgrade("1.0.4.0") Then Return
        UpdateDisallowAsChildSettingForCompositionRules()
    End Sub

    ''' <summary>
    ''' The version check comes before the base call, so when it fails the base class's 1.0.6 step
    ''' is skipped as well. When it passes, the base step runs first and the four local updates
    ''' follow in a fixed order.
    ''' </summary>
    Public Overrides Sub VBETA106_Upgrade()
        If Not ShouldUpgrade("1.0.6.0") Then Return
        MyBase.VBETA106_Upgrade()
        UpdateExplorerQueries()
        UpdateCompositionRules()
        UpdatePropertyDefinition()
        UpdateQueryCells()
    End Sub


    ''' <summary>
    ''' Runs only behind the 1.0.11 gate. The helper it calls has no gate of its own.
    ''' </summary>
    Public Sub VBETA1011_Upgrade()
        If Not ShouldUpgrade("1.0.11.0") Then Return
        UpdateWorkObjectClassPropertyInWorkBlockClass()
    End Sub

    ''' <summary>
    ''' The gate is kept here because DeleteUnnecessaryControlUniquenessSetting does no version
    ''' check of its own.
    ''' </summary>
    Public Sub VBETA1020_Upgrade()
        If Not ShouldUpgrade("1.0.20.0") Then Return
        DeleteUnnecessaryControlUniquenessSetting()
    End Sub

    ''' <summary>
    ''' Calls the steps in ascending version order, from 1.0.4 to 1.1.2, and each step decides for
    ''' itself whether to act. The other step methods in this class are not invoked here.
    ''' </summary>
    Public Overrides Sub Upgrade()
        VBETA104_Upgrade()
        VBETA106_Upgrade()
        VBETA1011_Upgrade()
        VBETA1020_Upgrade()
        VBETA1032_Upgrade()
        VBETA1033_Upgrade()
        VBETA1063_Upgrade()
        V1_1_2_Upgrade()
        ' The 1.2.35 step is inline. It adds a forced-list text setting that uses the class's
        ' orientation list and its top-down-then-left-right default.
        If ShouldUpgrade("1.2.35") Then
            AddSetting("Numbering orientation in sheets", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, cstNumberingOrientationsPerPages, cstTopDownThenLeftRightOrientation, False, True, True, False)
        End If
        ' The base class upgrade runs after every step in this class.
        MyBase.Upgrade()
    End Sub

    ''' <summary>
    ''' Renames the default library file in the catalogue folder and then turns on contour drawing
    ''' in every title block file.
    ''' </summary>
    Public Sub UpgradeAfterLoadV1_1_9()
        If Not ShouldUpgrade("1.1.9") Then Return

        Dim libraryClass As VeltaNoClass = GetClassByName("Library")
        ' The catalogue is checked for Nothing here, so an environment without a library catalogue
        ' skips the rename.
        If libraryClass.Catalogue IsNot Nothing Then
            If System.IO.File.Exists(libraryClass.Catalogue.Path & "\Default library" & ".VeltaNoFile") = True Then
                ' Copying with overwrite set to True and then deleting the source acts as a
                ' rename. Any existing "Symbol library.VeltaNoFile" is replaced.
                System.IO.File.Copy(libraryClass.Catalogue.Path & "\Default library" & ".VeltaNoFile", libraryClass.Catalogue.Path & "\Symbol library.VeltaNoFile", True)
                System.IO.File.Delete(libraryClass.Catalogue.Path & "\Default library" & ".VeltaNoFile")
            End If
        End If


        Dim titleBlockClass As VeltaNoClass = GetClassByName("Title block")
        If titleBlockClass.Catalogue IsNot Nothing Then
            ' Directory.GetFiles returns every file directly in the folder, whatever its
            ' extension, and does not look in subfolders.
            Dim filePaths As String() = IO.Directory.GetFiles(titleBlockClass.Catalogue.Path)
            Dim pmFilePath As String

            For Each pmFilePath In filePaths
                ' A file that does not load as a title block gives Nothing and is passed over.
                Dim pTitleBlock As VeltaNoTitleBlock = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Session, pmFilePath, False, "", False, False, False), VeltaNoTitleBlock)
                If pTitleBlock IsNot Nothing Then
                    pTitleBlock.DrawContour = True
                    pTitleBlock.Save(True, True, False, False, False)
                    ' After the save, the title block is removed from Session so the loaded
                    ' objects do not stay attached.
                    Session.RemoveChild(pTitleBlock, True)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Removes the "Control uniqueness" setting from the Power, Control and "Control - Line
    ''' numbering" classes. Each class, and each setting, is skipped if it is absent.
    ''' </summary>
    Private Sub DeleteUnnecessaryControlUniquenessSetting()
        Dim powerClass As VeltaNoClass = Me.GetClassByName("Power")
        If powerClass IsNot Nothing Then
            Dim controlUniquenessSetting As VeltaNoSetting = powerClass.GetSettingByName("Control uniqueness")
            ' Uses DeleteFromLoad, whereas the sheet subclass step uses DeleteObject for the same
            ' setting name.
            If controlUniquenessSetting IsNot Nothing Then controlUniquenessSetting.DeleteFromLoad()
        End If

        Dim controlClass As VeltaNoClass = Me.GetClassByName("Control")
        If controlClass IsNot Nothing Then
            Dim controlUniquenessSetting As VeltaNoSetting = controlClass.GetSettingByName("Control uniqueness")
            If controlUniquenessSetting IsNot Nothing Then controlUniquenessSetting.DeleteFromLoad()
        End If


        Dim controlLineNumberingClass As VeltaNoClass = Me.GetClassByName("Control - Line numbering")
        If controlLineNumberingClass IsNot Nothing Then
            Dim controlUniquenessSetting As VeltaNoSetting = controlLineNumberingClass.GetSettingByName("Control uniqueness")
            If controlUniquenessSetting IsNot Nothing Then controlUniquenessSetting.DeleteFromLoad()
        End If
        ' Validation status is reset once, after all three removals.
        Me.ResetValidationStatus(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Delegates to a helper that has no version check of its own.
    ''' </summary>
    Private Sub VBETA1032_Upgrade()
        If Not ShouldUpgrade("1.0.32.0") Then Return
        RemoveRailsAndWireductQueriesFromLocationClass()
    End Sub

    ''' <summary>
    ''' Clears the system flag on the "Lettre (horizontal)" symbol class and the read-only flag on
    ''' each property definition the class defines itself. A missing class is skipped.
    ''' </summary>
    Private Sub VBETA1033_Upgrade()
        If Not ShouldUpgrade("1.0.33.0") Then Return
        Dim backLetterSymbolClass As VeltaNoClass = GetClassByName("Lettre (horizontal)")
        If backLetterSymbolClass IsNot Nothing Then
            RemoveSystemFlagForObject(backLetterSymbolClass)
            For Each symbolPropertyDefinition As VeltaNoPropertyDefinition In backLetterSymbolClass.SpecificPropertyDefinitions.List
                symbolPropertyDefinition.RemoveReadOnlyFlag()
            Next
        End If
    End Sub


    ''' <summary>
    ''' Constructing the process object with this environment is the whole step, and nothing else is
    ''' called on it here. V1_1_6_Upgrade does the same behind its own gate.
    ''' </summary>
    Public Sub VBETA1040_Upgrade()
        If Not ShouldUpgrade("1.0.40.0") Then Return

        Dim pThreadingProcess As New VeltaNoCatalogueUpdgradeThreadingProcess(Me)
    End Sub

    Public Sub V1_1_6_Upgrade()
        If Not ShouldUpgrade("1.1.6") Then Return

        Dim pThreadingProcess As New VeltaNoCatalogueUpdgradeThreadingProcess(Me)
    End Sub

    ''' <summary>
    ''' Removes the "Control uniqueness" setting from each class that Sheet's SubClasses(True) list
    ''' returns. This step assumes the "Sheet" class exists.
    ''' </summary>
    Public Sub VBETA1063_Upgrade()
        If Not ShouldUpgrade("1.0.63.0") Then Return
        Dim sheetClass As VeltaNoClass = Me.GetClassByName("Sheet")

        For Each subClass As VeltaNoClass In sheetClass.SubClasses(True).List
            Dim controlUniquenessSetting As VeltaNoSetting = subClass.GetSettingByName("Control uniqueness")
            If controlUniquenessSetting IsNot Nothing Then controlUniquenessSetting.DeleteObject(True, False, True, False)
        Next
    End Sub


    ''' <summary>
    ''' Moves a fixed list of explorer queries to the front of the System class's children, then
    ''' does the same for Project.
    ''' </summary>
    Public Sub VBETA1066_Upgrade()
        If Not ShouldUpgrade("1.0.66.0") Then Return

        Dim pClass As VeltaNoClass = Me.GetClassByName("System")

        ' Entries are added with an empty string as the value, so only their insertion order
        ' matters here. The class must contain each named query.
        Dim pCustomQueryDictionary As New VeltaNoDictionary
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Sheets"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Sub-diagrams"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Components"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Locations"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Extended locations"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Functions"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Terminal Strips"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("PLCs"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("IOs"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("UnassignedIOs"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Layed out elements"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Location layouts"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Cables"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Systems"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Location layouts"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Parts list"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("BOM"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Wiring list"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Table of content"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Connection nets"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Located components"), "")
        pCustomQueryDictionary.Add(pClass.SpecificClassQueries("Unlocated components"), "")
        ' The first current child serves as the anchor, so the class needs at least one child.
        Dim Head As VeltaNoObject = pClass.Children.List(0)
        ' Walks the entries from last to first, and each query it moves becomes the anchor for the
        ' next. With entries A, B and C, C is moved relative to the first child, then B relative
        ' to C, then A relative to B, so the queries end up chained in dictionary order.
        For i As Integer = pCustomQueryDictionary.Count - 1 To 0 Step -1
            Dim query As VeltaNoExplorerQuery = pCustomQueryDictionary.List(i)
            pClass.MoveChild(query, Head, False)
            Head = query
        Next

        ' Project gets the same treatment, with the list of System queries minus "Sub-diagrams".
        Dim pProjectClass As VeltaNoClass = Me.GetClassByName("Project")

        Dim pProjectCustomQueryDictionary As New VeltaNoDictionary
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Sheets"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Components"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Locations"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Extended locations"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Functions"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Terminal Strips"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("PLCs"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("IOs"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("UnassignedIOs"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Layed out elements"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Location layouts"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Cables"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Systems"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Location layouts"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Parts list"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("BOM"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Wiring list"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Table of content"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Connection nets"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Located components"), "")
        pProjectCustomQueryDictionary.Add(pProjectClass.SpecificClassQueries("Unlocated components"), "")

        ' Head is reused, and it is re-anchored on Project's first child.
        Head = pProjectClass.Children.List(0)
        For i As Integer = pProjectCustomQueryDictionary.Count - 1 To 0 Step -1
            Dim QueryProject As VeltaNoExplorerQuery = pProjectCustomQueryDictionary.List(i)
            pProjectClass.MoveChild(QueryProject, Head, False)
            Head = QueryProject
        Next
    End Sub

    ''' <summary>
    ''' Deletes the "Allow renumber" setting from every class in ClassList that has one.
    ''' </summary>
    Public Sub VBETA1068_Upgrade()
        If Not ShouldUpgrade("1.0.68.0") Then Return

        For Each classValue As KeyValuePair(Of String, VeltaNoClass) In ClassList
            Dim pClass As VeltaNoClass = classValue.Value
            Dim AllowRenumberingSetting As VeltaNoSetting = pClass.GetSettingByName("Allow renumber")
            If AllowRenumberingSetting IsNot Nothing Then AllowRenumberingSetting.DeleteObject(True, False, True, False)
        Next
    End Sub

    ''' <summary>
    ''' Hides the "Icon" setting on every class that has one. The setting is kept and only stops
    ''' being displayed.
    ''' </summary>
    Public Sub VBETA1071_Upgrade()
        If Not ShouldUpgrade("1.0.71.0") Then Return

        For Each classValue As KeyValuePair(Of String, VeltaNoClass) In ClassList
            Dim pClass As VeltaNoClass = classValue.Value
            Dim ObjectSetting As VeltaNoSetting = pClass.GetSettingByName("Icon")
            If ObjectSetting IsNot Nothing Then
                ObjectSetting.Displayed = False
            End If
        Next
    End Sub


    ''' <summary>
    ''' Hides the "Default value" setting on each property definition that a class defines itself.
    ''' Inherited definitions are visited through their own class.
    ''' </summary>
    Public Sub VBETA1073_Upgrade()
        If Not ShouldUpgrade("1.0.73.0") Then Return

        For Each classValue As KeyValuePair(Of String, VeltaNoClass) In ClassList
            Dim pClass As VeltaNoClass = classValue.Value
            For Each objectPropertyDefinition As VeltaNoPropertyDefinition In pClass.SpecificPropertyDefinitions.List
                Dim ObjectSetting As VeltaNoSetting = objectPropertyDefinition.GetSettingByName("Default value")
                If ObjectSetting IsNot Nothing Then
                    ObjectSetting.Displayed = False
                End If
            Next
        Next
    End Sub


    ''' <summary>
    ''' Detaches file-backed work objects, then deletes the System class's "Graphical grouping"
    ''' composition rules and every custom query on every class.
    ''' </summary>
    Public Sub V1_1_2_Upgrade()
        If Not ShouldUpgrade("1.1.2.0") Then Return

        ' The collection is taken from this environment itself, and it holds the objects that the
        ' later loop checks for a file path.
        Dim directObjectReferences As VeltaNoDictionary = Me.GetSubObjectsCollection(Me, Nothing, False, False, False)

        For Each obj As VeltaNoBaseObject In directObjectReferences.List
            Dim workObject As VeltaNoWorkObject = TryCast(obj, VeltaNoWorkObject)
            ' Only work objects with a non-blank file path are taken out of the load. Objects of
            ' any other type are ignored.
            If workObject IsNot Nothing AndAlso workObject.FilePath.Trim <> "" Then
                workObject.DeleteFromLoad()
                Dim graphicalObject As VeltaNoGraphicalObject = TryCast(obj, VeltaNoGraphicalObject)
                If workObject.InstanceID <> workObject.InstanceID AndAlso graphicalObject IsNot Nothing AndAlso Not graphicalObject.Class.IsSubClassOf("text template", True) Then
                    graphicalObject.DeleteFromLoad()
                End If
            End If
        Next

        Dim systemClass As VeltaNoClass = GetClassByName("System")
        ' Walks the children from the end, so the positions of children not yet visited stay valid
        ' if a deletion removes an item from the list.
        For i As Integer = systemClass.Children.Count - 1 To 0 Step -1
            Dim CompositionRule As VeltaNoCompositionRule = TryCast(systemClass.Children.List(i), VeltaNoCompositionRule)
            ' Composition rules are matched by exact class name, so a rule with any other name is
            ' kept.
            If CompositionRule IsNot Nothing AndAlso CompositionRule.ClassName = "Graphical grouping" Then
                CompositionRule.DeleteObject(True, False, True, False)
            End If
        Next

        For Each classValue As KeyValuePair(Of String, VeltaNoClass) In ClassList
            Dim pClass As VeltaNoClass = classValue.Value
            ' Uses the same backward walk as above. Children that are not custom queries give
            ' Nothing and are left in place.
            For i As Integer = pClass.Children.Count - 1 To 0 Step -1
                Dim pCustomQuery As VeltaNoCustomQuery = TryCast(pClass.Children.List(i), VeltaNoCustomQuery)
                If pCustomQuery IsNot Nothing Then pCustomQuery.DeleteObject(True, False, True, False)
            Next
        Next
    End Sub

End Class
